Imports System.Xml
Imports System.Drawing
Imports System.IO
Public Class XMLFunctions

    ''' <summary>
    ''' SLASH separates path steps for SelectSingleNode, and COMMA separates rectangle fields.
    ''' </summary>
    Const SLASH As Char = "/"c
    Const COMMA As Char = ","c

    ''' <summary>
    ''' Returns "" when the base is Nothing or the path matches nothing. The result is cast to
    ''' XmlElement, so a path that ends on a non-element node raises InvalidCastException.
    ''' </summary>
    Public Shared Function GetNodeText(ByVal BaseNode As System.Xml.XmlElement, ByVal path As String) As String
        Dim val As String
        Dim subnode As XmlElement
        val = ""
        If (BaseNode Is Nothing) Then
            Return val
        End If
        subnode = CType(SelectSingleNode(BaseNode, path), XmlElement)
        If Not subnode Is Nothing Then
            val = subnode.InnerText
        End If

        Return val
    End Function

    ''' <summary>
    ''' Only an existing element is changed. A missing path is silently ignored, and no nodes are
    ''' created.
    ''' </summary>
    Public Shared Sub SetNodeText(ByVal BaseNode As System.Xml.XmlElement, ByVal path As String, ByVal newval As String)
        Dim subnode As XmlElement
        If (BaseNode Is Nothing) Then
            Return
        End If
        subnode = CType(SelectSingleNode(BaseNode, path), XmlElement)
        If Not subnode Is Nothing Then
            subnode.InnerText = newval
        End If

    End Sub 'SetNodeText

    Public Shared Function GetAttrib(ByVal Node As System.Xml.XmlElement, ByVal attr As String) As String
        If Node Is Nothing Then Return ""
        If IsDBNull(Node.GetAttribute(attr)) Then Return ""
        Return Node.GetAttribute(attr)
    End Function

    ''' <summary>
    ''' An empty Value removes the attribute instead of storing "". GetAttrib then reads it back as
    ''' "" either way. A Nothing Value fails on Length.
    ''' </summary>
    Public Shared Sub SetAttrib(ByVal Node As System.Xml.XmlElement, ByVal attr As String, ByVal Value As String)
        If Node Is Nothing Then
            Return
        End If
        If Value.Length = 0 Then
            Node.RemoveAttribute(attr)
            Return
        End If
        Node.SetAttribute(attr, Value)
    End Sub

    ''' <summary>
    ''' A missing attribute gives 0, and so does text that VB cannot convert to Integer.
    ''' </summary>
    Public Shared Function GetNumAttrib(ByVal Node As System.Xml.XmlElement, ByVal attr As String) As Integer
        Dim val As String
        val = GetAttrib(Node, attr)
        If val.Length = 0 Then Return 0
        Try
            Return CType(val, Integer)
        Catch ex As System.Exception
            Return 0
        End Try
    End Function

    ''' <summary>
    ''' The path is walked one segment at a time, taking the first child whose Name equals the
    ''' segment exactly. There is no XPath support. "a/b/" drops its trailing empty segment and
    ''' returns the first b under the first a. If any step misses, or the path is "/" or has a
    ''' leading slash, the result is Nothing.
    ''' </summary>
    Shared Function SelectSingleNode(ByVal BaseNode As XmlNode, ByVal path As String) As XmlNode
        Dim n As XmlNode
        Dim i As Int16
        Dim b As Int16
        Dim found As Boolean
        n = BaseNode
        Dim sl() As String = path.Split(SLASH)
        b = sl.GetUpperBound(0)
        If path.EndsWith("/") Then b -= 1
        For i = 0 To b
            found = False
            For Each n2 As XmlNode In n.ChildNodes
                If n2.Name = sl(i) Then
                    n = n2
                    found = True
                    Exit For
                End If
            Next
            If Not found Then
                Exit For
            End If
        Next
        If found Then Return n
        Return Nothing
    End Function 'SelectSingleNode


    ''' <summary>
    ''' CBool accepts "True"/"False" and numeric text, where nonzero means True. Missing or
    ''' unconvertible text gives False.
    ''' </summary>
    Public Shared Function GetBoolAttrib(ByVal Node As System.Xml.XmlElement, ByVal attr As String) As Boolean

        Dim val As String
        val = GetAttrib(Node, attr)
        If val.Length = 0 Then Return False
        Try
            Return CBool(val)
        Catch ex As System.Exception
            Return False
        End Try
    End Function
    ''' <summary>
    ''' Text is split at the first comma, so "10,20" gives Point(10, 20). A missing comma or
    ''' unconvertible halves give Point(0, 0).
    ''' </summary>
    Public Shared Function GetPointAttrib(ByVal Node As System.Xml.XmlElement, ByVal attr As String) As Point
        Dim s As String
        Dim i As Int16 'Location of comma
        s = GetAttrib(Node, attr)
        'split string
        i = s.IndexOf(",")
        If i < 0 Then Return New Point
        Try
            Return New Point(CType(s.Substring(0, i), Integer), _
                CType(s.Substring(i + 1), Integer))
        Catch ex As System.Exception
            Return New Point
        End Try

    End Function
    ''' <summary>
    ''' Exactly four comma-separated parts, each trimmed, are required. "1, 2, 30, 40" becomes X=1,
    ''' Y=2, Width=30, Height=40, and any other shape gives an empty Rectangle.
    ''' </summary>
    Public Shared Function GetRectAttrib(ByVal Node As System.Xml.XmlElement, ByVal attr As String) As Rectangle
        Dim s As String
        Dim sr() As String
        s = GetAttrib(Node, attr)
        'split string by commas
        sr = s.Split(COMMA)
        'We should now have 4 elements:
        If sr.GetUpperBound(0) <> 3 Then
            Return New Rectangle
        End If
        Try
            Return New Rectangle( _
                CType(sr(0).Trim, Integer), _
                CType(sr(1).Trim, Integer), _
                CType(sr(2).Trim, Integer), _
                CType(sr(3).Trim, Integer))
        Catch ex As System.Exception
            Return New Rectangle
        End Try

    End Function
    ''' <summary>
    ''' Commas and spaces both act as separators, so "255, 0 ,128" gives R=255, G=0, B=128. Anything
    ''' other than three parts gives Color.Empty. Non-numeric parts or values outside 0-255 throw,
    ''' since nothing here catches them.
    ''' </summary>
    Public Shared Function ConvertToColor(ByVal colorstr As String) As System.Drawing.Color
        If colorstr.Length = 0 Then Return Color.Empty
        Dim s() As String = colorstr.Replace(",", " ").Split(New Char() {" "c}, StringSplitOptions.RemoveEmptyEntries)
        If UBound(s) <> 2 Then Return Color.Empty
        Return Color.FromArgb(CType(s(0), Integer), CType(s(1), Integer), CType(s(2), Integer))
    End Function

    ''' <summary>
    ''' Alpha is not written. A fully transparent colour such as Color.Empty becomes "", which
    ''' SetAttrib turns into a removed attribute, and ConvertToColor maps "" back to Color.Empty.
    ''' </summary>
    Public Shared Function ColorToString(ByVal col As System.Drawing.Color) As String
        If col.A = 0 Then Return ""
        Return col.R & " " & col.G & " " & col.B
    End Function

    Public Shared Function SizeToString(ByVal siz As Size) As String
        Return siz.Width & "," & siz.Height
    End Function

    Public Shared Function PointToString(ByVal pt As Point) As String
        Return pt.X & "," & pt.Y
    End Function

    Public Shared Function RectToString(ByVal rect As Rectangle) As String
        Return rect.X & "," & rect.Y & "," & _
            rect.Width & "," & rect.Height
    End Function

    ''' <summary>
    ''' The caller's font variable is replaced with a new Font that keeps its style. Name and size
    ''' are overridden only where the fontname or fontsize attribute exists. fontsize is parsed with
    ''' the current culture.
    ''' </summary>
    Public Shared Sub SetFont(ByVal node As XmlElement, ByRef font As Font)
        If node Is Nothing Then Return

        Dim name As String
        Dim Size As Single

        If node.HasAttribute("fontname") Then
            name = node.GetAttribute("fontname")
        Else
            name = font.Name
        End If

        If node.HasAttribute("fontsize") Then
            Size = Convert.ToSingle(node.GetAttribute("fontsize"))
        Else
            Size = font.Size
        End If

        Dim fs As FontStyle = font.Style
        font = New Font(name, Size, fs)


    End Sub

End Class
