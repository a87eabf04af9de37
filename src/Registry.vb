Imports System.Runtime.InteropServices
Public Class Registry
    ''' <summary>
    ''' These are the predefined Windows root-key handles, passed unchanged to RegOpenKeyEx as the
    ''' parent key.
    ''' </summary>
    Public Enum RootKey As Integer
        ClassesRoot = &H80000000
        CurrentUser = &H80000001
        LocalMachine = &H80000002
        Users = &H80000003
    End Enum


    Public Class WinApi
        <DllImport("coredll.dll")> _
        Public Shared Function RegOpenKeyEx(ByVal hKey As Integer, _
                    ByVal lpSubKey As String, _
                    ByVal ulOptions As Integer, _
                    ByVal samDesired As Integer, _
                    ByRef phkResult As Integer) As Integer
        End Function

        <DllImport("coredll.dll")> _
        Public Shared Function RegCloseKey(ByVal hKey As Integer) As Integer
        End Function

        <DllImport("coredll.dll")> _
        Public Shared Function RegQueryValueEx(ByVal hKey As Integer, _
                    ByVal lpValueName As String, _
                    ByVal lpReserved As Integer, _
                    ByRef lpType As Integer, _
                    ByVal lpData As Byte(), _
                    ByRef lpcbData As Integer) As Integer
        End Function
    End Class

    ' Retrieve a string from the registry
    Public Shared Function GetString(ByVal rootKey As RootKey, _
                ByVal keyName As String, ByVal valueName As String) As String
        ' The raw bytes are decoded as UTF-16 and copying stops at the first character below 32,
        ' such as the NUL terminator, so a stored "abc" plus terminator yields "abc". Any failure
        ' leaves the text gathered so far, or "" if the value is missing.
        Dim value As String = ""
        Dim ch As Char
        Try
            Dim buf As Byte() = GetValue(rootKey, keyName, valueName)
            If buf IsNot Nothing Then
                ' Convert the byte array to a string
                Dim s As String = System.Text.Encoding.Unicode.GetString(buf, 0, buf.Length)
                For i As Short = 0 To buf.Length - 1
                    ch = CChar(s.Substring(i, 1))
                    If ch < Chr(32) Then Exit For
                    value += ch
                Next i
            End If
        Catch
        End Try
        Return value
    End Function

    ' Retrieve an int32 from the registry
    Public Shared Function GetInt(ByVal rootKey As RootKey, _
                ByVal keyName As String, ByVal valueName As String) As Integer
        ' The first four bytes of the value are read as an Int32. A missing value gives 0, and so
        ' does a buffer shorter than four bytes, because the exception is swallowed.
        Dim value As Integer = 0
        Try
            Dim buf As Byte() = GetValue(rootKey, keyName, valueName)
            If buf IsNot Nothing Then
                ' Convert the byte array to an int32
                value = BitConverter.ToInt32(buf, 0)
            End If
        Catch
        End Try
        Return value
    End Function

    Private Shared Function GetValue(ByVal rootKey As RootKey, _
                ByVal keyName As String, ByVal valueName As String) As Byte()
        Dim buf As Byte() = Nothing

        Dim handle As Integer = 0
        Try
            ' An options value of 0 and an access mask of 0 are passed. A return of 0 means the
            ' key opened and handle now holds it.
            If WinApi.RegOpenKeyEx(rootKey, keyName, 0, 0, handle) = 0 Then
                ' Determine the size of the array to allocate
                Dim length As Integer = 0
                Dim valueType As Integer
                ' The first query passes no buffer, only to learn the value's byte size in length.
                WinApi.RegQueryValueEx(handle, valueName, 0, valueType, Nothing, length)
                ' A missing or empty value leaves buf as Nothing, which GetString and GetInt turn
                ' into their defaults.
                If length <> 0 Then
                    buf = New Byte(length - 1) {}
                    WinApi.RegQueryValueEx(handle, valueName, 0, valueType, buf, length)
                End If
            End If
        Finally
            ' The Finally block closes the key whenever it was opened, even if a query throws.
            If handle <> 0 Then WinApi.RegCloseKey(handle)
        End Try
        Return buf
    End Function
End Class
