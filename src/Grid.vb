' Holds the data for a grid puzzle: an enum of cell values, a cell class with a current value, an
' answer value, a fixed flag, a possibilities string and its position, and typed lists of cells
' and of spots given by row, column, length and direction. Each list wraps CollectionBase and
' casts items back from its untyped storage.
Option Explicit On 
Option Strict On
''' <summary>
''' The value of a cell, written as its digit in the puzzle XML and the row strings.
''' </summary>
Friend Enum Gridval As Short
    Undefined = 0
    Water = 1
    Submarine = 2
    Left = 3
    Right = 4
    Top = 5
    Bottom = 6
    Middle = 7
    Segment = 8
End Enum
Friend Class GridCell

    ''' <summary>
    ''' Neither value field is initialised, so both start as Undefined (0) until set.
    ''' </summary>
    Private pValue As Gridval
    Private pAns As Gridval
    ''' <summary>
    ''' A new cell starts unfixed with an empty possibilities string.
    ''' </summary>
    Private pFixed As Boolean = False
    Private pPossible As String = ""
    ''' <summary>
    ''' Positions are stored as Short and are never checked against any grid size.
    ''' </summary>
    Private pCol As Short
    Private pRow As Short

    Friend Property Ans() As Gridval
        Get
            Ans = pAns
        End Get
        Set(ByVal Val As Gridval)
            pAns = Val
        End Set
    End Property
    Friend Property Value() As Gridval
        Get
            Value = pValue
        End Get
        Set(ByVal Val As Gridval)
            pValue = Val
        End Set
    End Property
    Friend Property Fixed() As Boolean
        Get
            Fixed = pFixed
        End Get
        Set(ByVal Val As Boolean)
            pFixed = Val
        End Set
    End Property
    Friend Property Col() As Short
        Get
            Col = pCol
        End Get
        Set(ByVal Val As Short)
            pCol = Val
        End Set
    End Property
    Friend Property Row() As Short
        Get
            Row = pRow
        End Get
        Set(ByVal Val As Short)
            pRow = Val
        End Set
    End Property
    Friend Property Possible() As String
        Get
            Possible = pPossible
        End Get
        Set(ByVal Val As String)
            pPossible = Val
        End Set
    End Property

End Class

Friend Class GridCellList
    Inherits CollectionBase

    Friend Sub Add(ByVal cell As GridCell)
        ' Duplicates are accepted, so the same cell can be added more than once.
        List.Add(cell)
    End Sub

    Friend Sub Remove(ByVal cell As GridCell)
        ' Removes only the first entry equal to the cell, by reference since GridCell does not
        ' override Equals; CollectionBase throws ArgumentException if it is absent.
        List.Remove(cell)
    End Sub

    Friend Sub Insert(ByVal index As Integer, ByVal cell As GridCell)
        List.Insert(index, cell)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As GridCell
        Get
            ' An index outside 0 to Count - 1 throws ArgumentOutOfRangeException.
            Item = CType(List.Item(index), GridCell)
        End Get
    End Property

    Friend Function Last() As GridCell

        ' On an empty list the function returns Nothing, its default result.
        If List.Count > 0 Then
            Last = CType(List(List.Count - 1), GridCell)
        End If
    End Function

End Class

Friend Class ShipSpot
    Friend horizontal As Boolean
    Friend Col As Short
    Friend Row As Short
    Friend Len As Short
    ''' <summary>
    ''' The constructor does not set Extra, so it stays 0 until assigned.
    ''' </summary>
    Friend Extra As Short

    ''' <summary>
    ''' Row comes before column here, the reverse of the field order.
    ''' </summary>
    Public Sub New(ByVal r As Short, ByVal c As Short, ByVal l As Short, ByVal horiz As Boolean)
        Row = r
        Col = c
        Len = l
        horizontal = horiz
    End Sub

End Class

Friend Class ShipSpotList
    Inherits CollectionBase

    Friend Sub Add(ByVal spot As ShipSpot)
        List.Add(spot)
    End Sub

    Friend Sub Remove(ByVal spot As ShipSpot)
        List.Remove(spot)
    End Sub

    Friend Sub Insert(ByVal index As Integer, ByVal spot As ShipSpot)
        List.Insert(index, spot)
    End Sub

    Default Public ReadOnly Property Item(ByVal index As Integer) As ShipSpot
        Get
            Item = CType(List.Item(index), ShipSpot)
        End Get
    End Property
End Class
