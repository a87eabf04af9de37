' GenerateNew runs Application.DoEvents, and the window tests make forms: one thread at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Helpers shared by the engine tests and the window tests.
''' </summary>
Friend Module TestGrid
    ''' <summary>The puzzle that a puzzle number rebuilds.</summary>
    Function Made(ByVal number As Long) As Yubotu
        Dim y As New Yubotu
        ' Level 0 with a number lets the number's last digit choose the level, so each number
        ' gives one fixed puzzle.
        Assert.True(y.GenerateNew(0, number))
        Return y
    End Function

    ''' <summary>The playing cells, row by row.</summary>
    Function Cells(ByVal y As Yubotu) As List(Of GridCell)
        Dim n As Short = y.GridSize
        ' Cells are indexed from 1 to GridSize in both directions.
        Return (From r In Enumerable.Range(1, n) From c In Enumerable.Range(1, n) Select y(r, c)).ToList()
    End Function
End Module

Public Class YubotuTests

    <Theory>
    <InlineData(1S, 10S, 20)>
    <InlineData(7S, 12S, 35)>
    Public Sub GenerateNewMakesAPuzzleItsGivensSolve(ByVal lvl As Short, ByVal size As Short, ByVal ships As Integer)
        Dim y As New Yubotu
        Assert.True(y.GenerateNew(lvl))
        Assert.Equal(size, y.GridSize)
        Assert.Equal(lvl, CShort(y.OrigLevel))
        Assert.Equal(ships, Enumerable.Range(1, size).Sum(Function(i) y.RowTotal(i)))
        Assert.Equal(ships, Enumerable.Range(1, size).Sum(Function(i) y.ColTotal(i)))
        ' Only the givens show.
        Assert.Equal(y.NumberFixed(), y.NumberKnownCells())
        y.SolveBasicStrategy()
        ' The givens alone are enough for the basic strategy to finish the puzzle.
        Assert.True(y.PuzzleSolved())
    End Sub

    <Fact>
    Public Sub APuzzleNumberRebuildsThePuzzle()
        Dim y As Yubotu = Made(45672)
        Assert.Equal(45672L, y.PuzzleNumber)
        ' Building from a number is repeatable: a second build gives identical XML.
        Assert.Equal(y.XML(), Made(45672).XML())
    End Sub

    <Fact>
    Public Sub SaveThenLoadGivesTheSamePuzzle()
        ' The number ends in 7, a 12x12 level, hence the twelve rows compared below.
        Dim y As Yubotu = Made(33337)
        y.ElapsedSeconds = 75
        Dim file As String = IO.Path.GetTempFileName()
        y.Save(file)
        Dim z As New Yubotu
        Assert.True(z.Load(file))
        Assert.Equal(y.XML(), z.XML())
        Assert.Equal(75L, z.ElapsedSeconds)
        Assert.Equal(y.OrigLevel, z.OrigLevel)
        Assert.Equal(Enumerable.Range(1, 12).Select(Function(i) y.RowTotal(i)), Enumerable.Range(1, 12).Select(Function(i) z.RowTotal(i)))
        ' A loaded 12x12 puzzle keeps its level, so its givens still solve it.
        z.SolveBasicStrategy()
        Assert.True(z.PuzzleSolved())
        ' XML text loads as well as a file.
        Dim w As New Yubotu
        w.Load(y.XML())
        Assert.Equal(y.XML(), w.XML())
    End Sub

    <Fact>
    Public Sub LoadOfABrokenFileRaisesApplicationException()
        Dim file As String = IO.Path.GetTempFileName()
        ' Cut-off XML that cannot be parsed.
        IO.File.WriteAllText(file, "<YubotuPuzzle><Grid>")
        Assert.Throws(Of ApplicationException)(Function() New Yubotu().Load(file))
    End Sub

    <Fact>
    Public Sub SolveCellsGivesHintsAndLeavesThePuzzleAsItWas()
        Dim y As Yubotu = Made(24680)
        Dim before As String = y.XML()
        ' Without an argument, SolveCells lists every cell it can deduce; with True it stops at
        ' one, and neither run changes the grid.
        Dim all As String = y.SolveCells()
        Assert.Matches("<cell value=""\d"" row=""\d+"" col=""\d+"" mess=""Cell in row \d+, col \d+ is \w+( Segment)? - .+""/>", all)
        Assert.True(Text.RegularExpressions.Regex.Matches(all, "<cell ").Count > 1)
        Assert.Equal(1, Text.RegularExpressions.Regex.Matches(y.SolveCells(True), "<cell ").Count)
        Assert.Equal(before, y.XML())

        Cells(y).First(Function(c) Not c.Fixed AndAlso c.Ans = Gridval.Water).Value = Gridval.Segment
        ' One wrong cell turns the result into an error= string instead of hints, and
        ' MainForm.Hint strips those six characters to show the rest.
        Assert.Equal("error=There is one incorrect cell.", y.SolveCells())

        For Each c As GridCell In Cells(y)
            c.Value = c.Ans
        Next
        ' A grid filled with its answers gives an empty string, which Hint reports as complete.
        Assert.Equal("", y.SolveCells())
    End Sub

    <Fact>
    Public Sub NumberIncorrectTakesASegmentForAnyShipPart()
        Dim y As Yubotu = Made(13570)
        Dim ships = Cells(y).Where(Function(c) Not c.Fixed AndAlso c.Ans > Gridval.Water).ToList()
        ships(0).Value = Gridval.Segment
        ' A Segment counts as right on any ship part.
        Assert.Equal(0, y.NumberIncorrect())
        Cells(y).First(Function(c) Not c.Fixed AndAlso c.Ans = Gridval.Water).Value = Gridval.Segment
        ' On a water cell, a Segment counts as wrong.
        Assert.Equal(1, y.NumberIncorrect())
        ' Chooses Middle for a submarine and Submarine otherwise, so the value always differs from
        ' the answer.
        ships(1).Value = If(ships(1).Ans = Gridval.Submarine, Gridval.Middle, Gridval.Submarine)
        Assert.Equal(2, y.NumberIncorrect())

        y.ClearDerivedCells()
        ' Clearing leaves each given at its answer and every other cell Undefined.
        Assert.All(Cells(y), Sub(c) Assert.Equal(If(c.Fixed, c.Ans, Gridval.Undefined), c.Value))
    End Sub

End Class
