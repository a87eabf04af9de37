' The window as Sub Main makes it once the licence check has passed.
Public Class MainFormTests

    <Fact>
    Public Sub NewAt12x12GivesA12x12GridWithItsTotals()
        ' Shown, as the program shows it: the engine lets the window paint while it makes the grid.
        Dim w As New MainForm
        w.Show()
        ' The constructor has already made a Beginner puzzle, which is 10x10.
        Assert.Equal(10, w.Game.GridSize)
        Assert.Equal("", w.NewPuzzle(Yubotu.level.Advanced_12))
        Assert.Equal(12, w.Game.GridSize)
        ' A 12x12 puzzle holds 35 ship cells, so the row totals and the column totals each add up
        ' to 35.
        Assert.Equal(35, Enumerable.Range(1, 12).Sum(Function(i) w.Game.RowTotal(i)))
        Assert.Equal(35, Enumerable.Range(1, 12).Sum(Function(i) w.Game.ColTotal(i)))
        ' Started puts the new puzzle's number into the window title.
        Assert.Contains(w.Game.PuzzleNumber.ToString(), w.Text)
        Assert.True(w.Visible)
        w.Close()
    End Sub

    <Fact>
    Public Sub ANewPuzzleThatIsCancelledLeavesTheOneBefore()
        Dim w As New MainForm
        Dim before As String = w.Game.XML()
        Dim cancel As New Windows.Forms.Timer With {.Interval = 1}
        AddHandler cancel.Tick, Sub() w.Game.Cancel = True
        ' Due by the time GenerateNew first lets the window's events run.
        cancel.Start()
        ' Gives the 1 ms timer time to come due, so its tick sets Cancel as soon as the window's
        ' events run.
        Threading.Thread.Sleep(50)
        Assert.Equal("No puzzle was made.", w.NewPuzzle(Yubotu.level.Advanced))
        cancel.Stop()
        ' NewPuzzle reloaded the XML it saved before generating, so the game matches that XML
        ' exactly.
        Assert.Equal(before, w.Game.XML())
    End Sub

    <Fact>
    Public Sub AClickCyclesACellAndLeavesAGivenAlone()
        Dim w As New MainForm
        Dim cell As GridCell = Cells(w.Game).First(Function(c) Not c.Fixed)
        Dim seen As New List(Of Gridval)
        For i As Integer = 1 To 3
            w.ClickCell(cell.Row, cell.Col)
            seen.Add(cell.Value)
        Next
        ' A fresh puzzle shows only its givens, so the chosen cell starts Undefined and three
        ' clicks bring it back there.
        Assert.Equal({Gridval.Water, Gridval.Segment, Gridval.Undefined}, seen.ToArray())
        Dim given As GridCell = Cells(w.Game).First(Function(c) c.Fixed)
        w.ClickCell(given.Row, given.Col)
        Assert.Equal(given.Ans, given.Value)
    End Sub

    <Fact>
    Public Sub HintSetsOneCellAndGivesItsMessage()
        Dim w As New MainForm
        Dim known As Short = w.Game.NumberKnownCells()
        Assert.StartsWith("Cell in row ", w.Hint())
        ' Exactly one cell becomes known, and it gets its right value.
        Assert.Equal(known + 1, w.Game.NumberKnownCells())
        Assert.Equal(0, w.Game.NumberIncorrect())
    End Sub

    <Fact>
    Public Sub CheckCountsAWrongCell()
        Dim w As New MainForm
        Assert.Equal("No cell is wrong.", w.Check())
        Dim water As GridCell = Cells(w.Game).First(Function(c) Not c.Fixed AndAlso c.Ans = Gridval.Water)
        ' Two clicks take the cell from Undefined through Water to Segment; one click would leave
        ' Water, which is right.
        w.ClickCell(water.Row, water.Col)
        w.ClickCell(water.Row, water.Col)
        Assert.Equal("1 cell(s) wrong.", w.Check())
    End Sub

    <Fact>
    Public Sub SolveEndsInASolvedPuzzleAndClearKeepsTheGivens()
        Dim w As New MainForm
        ' The clock runs on the fresh puzzle, so solving it returns the time message.
        Assert.StartsWith("Solved in ", w.SolveAll())
        Assert.True(w.Game.PuzzleSolved())
        w.ClearCells()
        Assert.Equal(w.Game.NumberFixed(), w.Game.NumberKnownCells())
        Assert.False(w.Game.PuzzleSolved())
    End Sub

    <Fact>
    Public Sub SaveThenOpenGivesTheSamePuzzle()
        Dim w As New MainForm
        w.NewPuzzle(Yubotu.level.Intermediate_12)
        ' The hint gives the saved puzzle a played cell besides its givens.
        w.Hint()
        Dim file As String = IO.Path.GetTempFileName()
        Assert.Equal("", w.SavePuzzle(file))
        Dim other As New MainForm
        Assert.Equal("", other.OpenPuzzle(file))
        Assert.Equal(w.Game.XML(), other.Game.XML())
        ' The titles match as well, since the loaded number, level and time build the title.
        Assert.Equal(w.Text, other.Text)
        ' For a missing file, Load's ApplicationException comes back as the message.
        Assert.NotEqual("", other.OpenPuzzle(file & ".missing"))
    End Sub

    <Fact>
    Public Sub APuzzleNumberRebuildsTheSameGrid()
        Dim w As New MainForm, other As New MainForm
        Assert.Equal("", w.PuzzleNumber("24681"))
        other.PuzzleNumber("24681")
        Assert.Equal(w.Game.XML(), other.Game.XML())
        Assert.Equal("abc is not a puzzle number.", w.PuzzleNumber("abc"))
        ' Its last digit, 3, is not a defined level, so it is refused before any puzzle is made.
        Assert.Equal("24683 is not a puzzle number.", w.PuzzleNumber("24683"))
        Assert.Equal(24681L, w.Game.PuzzleNumber)
    End Sub

End Class
