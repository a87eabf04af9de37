Imports System.Runtime.InteropServices


Public Class DeviceID
    Private Const ERROR_NOT_SUPPORTED As Integer = 50
    Private Const ERROR_INSUFFICIENT_BUFFER As Integer = 122

    'marshal pinvoke for KernelIoControl Function
    Declare Function KernelIoControl Lib "CoreDll.dll" (ByVal dwIoControlCode As Integer, _
                                ByVal lpInBuf As IntPtr, _
                                ByVal nInBufSize As Integer, _
                                ByVal lpOutBuf() As Byte, _
                                ByVal nOutBufSize As Integer, _
                                ByRef lpBytesReturned As Integer) As Boolean

    Private Shared METHOD_BUFFERED As Integer = 0
    Private Shared FILE_ANY_ACCESS As Integer = 0
    Private Shared FILE_DEVICE_HAL As Integer = &H101
    'IOCTL_HAL_GET_DEVICEID is defined as follows
    'CTL_CODE(FILE_DEVICE_HAL, 21, METHOD_BUFFERED, FILE_ANY_ACCESS),
    'It calculates 0x01010000 | 0x00000000 | (21 << 2) | 0,
    'which should be 0x01010054
    Private Shared IOCTL_HAL_GET_DEVICEID As Integer = FILE_DEVICE_HAL * &H10000 _
                                 Or FILE_ANY_ACCESS * &H4000 _
                                 Or &H54 _
                                 Or METHOD_BUFFERED

    Public Shared Function GetDeviceID() As String
        Dim success As Boolean
        Dim bytesReturned As Integer

        Dim deviceIdData As Byte()

        Dim deviceIdDataSize As Integer
        Dim outputBufferSize As Integer
        Dim retVal As String
        Dim success2 As Boolean

        Dim index As Integer
        Dim size As Integer

        'Necessary to convert the bytes into strings
        Dim bytesToString As System.Text.StringBuilder

        success = False
        deviceIdDataSize = 20
        ReDim deviceIdData(deviceIdDataSize - 1)

        'To make it easy when used with the KernelIoControl function
        'the first four bytes of the deviceIdData array is set to the size
        'of the array
        outputBufferSize = deviceIdDataSize
        BitConverter.GetBytes(outputBufferSize).CopyTo(deviceIdData, 0)
        bytesReturned = 0

        While Not (success)
            success2 = False
            success2 = (KernelIoControl(IOCTL_HAL_GET_DEVICEID, IntPtr.Zero, _
                             0, deviceIdData, _
                             outputBufferSize, bytesReturned))

            If (success2) Then
                'It worked, no more work to do
                success = True
            Else
                Select Case (Marshal.GetLastWin32Error())
                    Case ERROR_NOT_SUPPORTED
                        Throw New Exception("IOCTL_HAL_GET_DEVICEID is not " _
                                            + "supported on this device")
                    Case ERROR_INSUFFICIENT_BUFFER
                        'The buffer is not big enough for the data.
                        'The required size can be found in the first four
                        'bytes of the buffer
                        outputBufferSize = BitConverter.ToInt32(deviceIdData, 0)
                        ReDim deviceIdData(outputBufferSize)
                        BitConverter.GetBytes(outputBufferSize).CopyTo(deviceIdData, 0)
                    Case Else
                        Throw New Exception("Unexpected error")
                End Select
            End If
        End While

        'Pull the data out of the array
        Dim dwPresetIDOffset As Integer
        Dim dwPresetIDSize As Integer
        Dim dwPlatformIDOffset As Integer
        Dim dwPlatformIDSize As Integer

        dwPresetIDOffset = BitConverter.ToInt32(deviceIdData, 4)
        dwPresetIDSize = BitConverter.ToInt32(deviceIdData, 8)
        dwPlatformIDOffset = BitConverter.ToInt32(deviceIdData, 12)
        dwPlatformIDSize = BitConverter.ToInt32(deviceIdData, 16)

        'Convert the bytes into string.  There may be other ways to do this but
        'this works with the StringBuilder class
        bytesToString = New System.Text.StringBuilder

        'PresetID
        index = dwPresetIDOffset
        size = dwPresetIDOffset + dwPresetIDSize - 1
        While index <= size
            bytesToString.Append( _
                    String.Format("{0:X2}", deviceIdData(index)))
            index = index + 1
        End While

        bytesToString.Append("-")

        'PlatformID
        index = dwPlatformIDOffset
        size = dwPlatformIDOffset + dwPlatformIDSize - 1
        While index <= size
            bytesToString.Append( _
                    String.Format("{0:X2}", deviceIdData(index)))
            index = index + 1
        End While

        'Clean up and return
        retVal = bytesToString.ToString()
        GetDeviceID = retVal
    End Function 'GetDeviceID

End Class
