''' <summary>
''' The main window: draws the puzzle of one Yubotu, plays it by clicks and calls the engine from
''' its menu. Each action is a method that returns the message to show ("" for none), which the
''' menu shows, so that a test reaches it without a dialog.
''' </summary>
Friend Class MainForm
    Inherits Form

    Private Const CELL As Integer = 20
    Friend ReadOnly Game As New Yubotu
    Private WithEvents clock As New Timer With {.Interval = 1000}
    Private WithEvents mnuCancel As New MenuItem("Cancel")

    Public Sub New()
        Dim mnuNew As New MenuItem("New")
        For Each lvl As Short In New Short() {0, 1, 2, 5, 6, 7}
            mnuNew.MenuItems.Add(LevelName(lvl), Sub() Say(NewPuzzle(lvl)))
        Next
        mnuCancel.Enabled = False
        Menu = New MainMenu(New MenuItem() {
            New MenuItem("Game", New MenuItem() {mnuNew, mnuCancel,
                New MenuItem("Puzzle number...", AddressOf AskNumber),
                New MenuItem("Open...", AddressOf AskOpen),
                New MenuItem("Save...", AddressOf AskSave),
                New MenuItem("Exit", Sub() Close())}),
            New MenuItem("Solve", New MenuItem() {
                New MenuItem("Hint", Sub() Say(Hint())),
                New MenuItem("Check", Sub() Say(Check())),
                New MenuItem("Solve", Sub() Say(SolveAll())),
                New MenuItem("Clear", Sub() Say(ClearCells()))})})
        BackColor = Color.White
        DoubleBuffered = True
        Game.InitializeNewPuzzle()
        NewPuzzle(Yubotu.level.Beginner)
    End Sub

    Friend Function NewPuzzle(ByVal lvl As Short, Optional ByVal number As Long = 0) As String
        ' A puzzle that is not made leaves the one before it in place.
        Dim old As String = Game.XML()
        clock.Stop()
        mnuCancel.Enabled = True
        Dim made As Boolean = Game.GenerateNew(lvl, number)
        mnuCancel.Enabled = False
        If made Then Game.ElapsedSeconds = 0 Else Game.Load(old)
        Started()
        Return If(made, "", "No puzzle was made.")
    End Function

    Friend Function PuzzleNumber(ByVal text As String) As String
        Dim n As Integer
        ' The last digit of a puzzle number is its level.
        If Not Integer.TryParse(text, n) OrElse n <= 0 OrElse Not [Enum].IsDefined(GetType(Yubotu.level), CShort(n Mod 10)) Then
            Return text & " is not a puzzle number."
        End If
        Return NewPuzzle(0, n)
    End Function

    Friend Function OpenPuzzle(ByVal path As String) As String
        Try
            Game.Load(path)
        Catch ex As ApplicationException
            Return ex.Message
        End Try
        Return Started()
    End Function

    Friend Function SavePuzzle(ByVal path As String) As String
        Try
            Game.Save(path)
        Catch ex As ApplicationException
            Return ex.Message
        End Try
        Return ""
    End Function

    ''' <summary>
    ''' A cell that is not a given goes Undefined, Water, Segment, Undefined.
    ''' </summary>
    Friend Function ClickCell(ByVal row As Short, ByVal col As Short) As String
        Dim cell As GridCell = Game(row, col)
        If cell.Fixed Then Return ""
        Select Case cell.Value
            Case Gridval.Undefined : cell.Value = Gridval.Water
            Case Gridval.Water : cell.Value = Gridval.Segment
            Case Else : cell.Value = Gridval.Undefined
        End Select
        Return Changed()
    End Function

    Friend Function Hint() As String
        Dim res As String = Game.SolveCells(True)
        If res = "" Then Return "The puzzle is complete."
        If res.StartsWith("error=") Then Return res.Substring(6)
        Dim doc As New Xml.XmlDocument
        doc.LoadXml(res)
        Dim cell As Xml.XmlElement = XMLFunctions.SelectSingleNode(doc.DocumentElement, "cell")
        If cell Is Nothing Then Return "No hint was found."
        Game(XMLFunctions.GetNumAttrib(cell, "row"), XMLFunctions.GetNumAttrib(cell, "col")).Value = XMLFunctions.GetNumAttrib(cell, "value")
        Return (XMLFunctions.GetAttrib(cell, "mess") & vbCrLf & Changed()).TrimEnd()
    End Function

    Friend Function Check() As String
        Dim n As Short = Game.NumberIncorrect()
        Return If(n = 0, "No cell is wrong.", n & " cell(s) wrong.")
    End Function

    Friend Function SolveAll() As String
        Game.SolveBasicStrategy()
        Return Changed()
    End Function

    Friend Function ClearCells() As String
        Game.ClearDerivedCells()
        Return Started()
    End Function

    ' Fits the window to the puzzle now in the engine and runs its clock while it is unsolved.
    Private Function Started() As String
        ClientSize = New Size((Game.GridSize + 2) * CELL, (Game.GridSize + 2) * CELL)
        clock.Enabled = Not Game.PuzzleSolved()
        ShowStatus()
        Invalidate()
        Return ""
    End Function

    ' Redraws after a move, and stops the clock with a message when the puzzle is solved.
    Private Function Changed() As String
        Invalidate()
        If Not clock.Enabled OrElse Not Game.PuzzleSolved() Then Return ""
        clock.Stop()
        Return "Solved in " & TimeText() & "."
    End Function

    Private Sub ShowStatus()
        Text = "Yubotu " & Game.PuzzleNumber & " " & LevelName(Game.OrigLevel) & " " & TimeText()
    End Sub

    Private Function TimeText() As String
        Return TimeSpan.FromSeconds(Game.ElapsedSeconds).ToString()
    End Function

    Private Shared Function LevelName(ByVal lvl As Short) As String
        Return CType(lvl Mod 5, Yubotu.level).ToString & If(lvl > 2, " 12x12", " 10x10")
    End Function

    Private Sub Say(ByVal msg As String)
        If msg <> "" Then MsgBox(msg, MsgBoxStyle.OkOnly, "Yubotu")
    End Sub

    Private Sub clock_Tick(ByVal sender As Object, ByVal e As EventArgs) Handles clock.Tick
        Game.ElapsedSeconds += 1
        ShowStatus()
    End Sub

    Private Sub mnuCancel_Click(ByVal sender As Object, ByVal e As EventArgs) Handles mnuCancel.Click
        Game.Cancel = True
    End Sub

    Private Sub AskNumber(ByVal sender As Object, ByVal e As EventArgs)
        Dim text As String = InputBox("Puzzle number:", "Yubotu", Game.PuzzleNumber.ToString)
        If text <> "" Then Say(PuzzleNumber(text))
    End Sub

    Private Sub AskOpen(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New OpenFileDialog With {.Filter = "Puzzles (*.xml)|*.xml|All files|*.*"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then Say(OpenPuzzle(dlg.FileName))
        End Using
    End Sub

    Private Sub AskSave(ByVal sender As Object, ByVal e As EventArgs)
        Using dlg As New SaveFileDialog With {.Filter = "Puzzles (*.xml)|*.xml", .DefaultExt = "xml"}
            If dlg.ShowDialog(Me) = DialogResult.OK Then Say(SavePuzzle(dlg.FileName))
        End Using
    End Sub

    Protected Overrides Sub OnMouseDown(ByVal e As MouseEventArgs)
        ' Cell (row, col) starts half a cell in from the corner.
        Dim row As Short = (e.Y + CELL \ 2) \ CELL, col As Short = (e.X + CELL \ 2) \ CELL
        If Not mnuCancel.Enabled AndAlso row >= 1 AndAlso col >= 1 AndAlso row <= Game.GridSize AndAlso col <= Game.GridSize Then Say(ClickCell(row, col))
    End Sub

    Protected Overrides Sub OnPaint(ByVal e As PaintEventArgs)
        ' While a new puzzle is being made (Cancel is enabled), its cells are not there yet.
        If mnuCancel.Enabled Then Return
        Dim n As Short = Game.GridSize
        For row As Short = 1 To n
            For col As Short = 1 To n
                Dim r As New Rectangle(CELL \ 2 + (col - 1) * CELL, CELL \ 2 + (row - 1) * CELL, CELL, CELL)
                DrawCell(e.Graphics, Game(row, col).Value, r)
                e.Graphics.DrawRectangle(Pens.Gray, r)
                If Game(row, col).Fixed Then e.Graphics.DrawRectangle(Pens.Red, Rectangle.Inflate(r, -1, -1))
            Next
            ' The totals: each row's beside it, each column's under it.
            e.Graphics.DrawString(Game.RowTotal(row).ToString, Font, Brushes.Black, CELL \ 2 + n * CELL + 3, CELL \ 2 + (row - 1) * CELL + 3)
            e.Graphics.DrawString(Game.ColTotal(row).ToString, Font, Brushes.Black, CELL \ 2 + (row - 1) * CELL + 5, CELL \ 2 + n * CELL + 3)
        Next
    End Sub

    Private Shared Sub DrawCell(ByVal g As Graphics, ByVal v As Gridval, ByVal r As Rectangle)
        Dim ship As Rectangle = Rectangle.Inflate(r, -3, -3)
        Dim half As Integer = ship.Width \ 2
        Select Case v
            Case Gridval.Water : g.FillRectangle(Brushes.LightBlue, r)
            Case Gridval.Submarine : g.FillEllipse(Brushes.Black, ship)
            Case Gridval.Middle : g.FillRectangle(Brushes.Black, ship)
            Case Gridval.Segment : g.FillRectangle(Brushes.Gray, Rectangle.Inflate(r, -6, -6))
            Case Gridval.Left, Gridval.Right, Gridval.Top, Gridval.Bottom
                ' An end is round on its own side and square on the side that the ship goes on.
                g.FillEllipse(Brushes.Black, ship)
                If v = Gridval.Left Then g.FillRectangle(Brushes.Black, ship.X + half, ship.Y, ship.Width - half, ship.Height)
                If v = Gridval.Right Then g.FillRectangle(Brushes.Black, ship.X, ship.Y, half, ship.Height)
                If v = Gridval.Top Then g.FillRectangle(Brushes.Black, ship.X, ship.Y + half, ship.Width, ship.Height - half)
                If v = Gridval.Bottom Then g.FillRectangle(Brushes.Black, ship.X, ship.Y, ship.Width, half)
        End Select
    End Sub

End Class
