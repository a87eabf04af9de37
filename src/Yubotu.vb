Imports System.Xml
Imports System.Text
Imports System.IO


Friend Class Yubotu
    Friend Enum level As Short
        Beginner = 0
        Intermediate = 1
        Advanced = 2
        Beginner_12 = 5
        Intermediate_12 = 6
        Advanced_12 = 7
    End Enum
    Friend Structure ship
        Friend len As Short
        Friend startPos As Short
        Friend unknown As Short
    End Structure

    ''' <summary>
    ''' pGridSize1 is the grid size plus one. Every grid array runs from 0 to pGridSize1, and
    ''' the outer ring is a border of water cells. Because of that ring, lookups at row ± 1 or
    ''' col ± 1 from any playing cell stay inside the array, and ship runs always end on water.
    ''' </summary>
    Private pGridSize, pGridSize1 As Short
    Private pGrid(,) As Gridval
    Private pPuzzle(,), pBackup(,) As GridCell
    Private pPuzzleNumber As Long 'last digit is the difficulty level
    Private pDifficulty As level 'rating of the puzzle
    Private pOrigLevel As level 'original level of the puzzle - could be a larger grid level
    Private rnd As Random
    Private rowSegCnt() As Short 'number of ship segments associated with each row
    Private colSegCnt() As Short 'number of ship segments associated with each column
    Private answerGrid() As String 'used for a quick check of the answer for placement of ship segments
    Private maxSegments As Short


    Private solveCellList As New GridCellList 'list of cells filled in while solving
    Private solveCellMessages As New Collection
    Private recordCells As Boolean 'FALSE while creating puzzle, just true while solving
    Private numToPlace As Short 'for checking placement of ships longer than 2
    Private pElapsedSeconds As Long
    Private attempt As Short 'number of grid creation attempts to create a puzzle
    Private pCancel As Boolean
    Private usedDifficulty As Boolean

    Friend Property GridSize() As Short
        Get
            Return pGridSize
        End Get
        Set(ByVal value As Short)
            ' Resizing happens only on a real change. It replaces every array, so all cell
            ' objects are dropped.
            If pGridSize <> value Then
                pGridSize = value
                ResizeGridArrays()
            End If
        End Set
    End Property
    ''' <summary>
    ''' Rows and columns run from 0 to GridSize + 1, where 0 and GridSize + 1 are the water
    ''' border.
    ''' </summary>
    Default Friend ReadOnly Property Puzzle(ByVal row As Short, ByVal col As Short) As GridCell
        Get
            Return pPuzzle(row, col)
        End Get
    End Property
    Friend ReadOnly Property RowTotal(ByVal row As Short) As Short
        Get
            Return rowSegCnt(row)
        End Get
    End Property
    Friend ReadOnly Property ColTotal(ByVal col As Short) As Short
        Get
            Return colSegCnt(col)
        End Get
    End Property
    Friend ReadOnly Property PuzzleNumber() As Long
        Get
            Return pPuzzleNumber
        End Get
    End Property
    Friend ReadOnly Property Difficulty() As level
        Get
            Return pDifficulty
        End Get
    End Property
    Friend ReadOnly Property OrigLevel() As level
        Get
            Return pOrigLevel
        End Get
    End Property
    Friend Property ElapsedSeconds() As Long
        Get
            Return pElapsedSeconds
        End Get
        Set(ByVal value As Long)
            pElapsedSeconds = value
        End Set
    End Property
    Friend ReadOnly Property Attempts() As Short
        Get
            Return attempt
        End Get
    End Property
    Friend WriteOnly Property Cancel() As Boolean
        Set(ByVal value As Boolean)
            pCancel = value
        End Set
    End Property

    '============================================================================================
    'grid generation

    'set up the object. Only optional parameter is grid size, need to initialize the grid arrays
    Public Sub New(Optional ByVal size As Short = 10)
        ' The size is stored directly so the arrays are built even when it matches the
        ' default.
        pGridSize = size
        ResizeGridArrays()
    End Sub

    'generate a new puzzle - 10 x 10 or 12 x 12 grid. Difficulty is 0, 1, 2 standard coding
    'If a difficulty greater 2 is used, the grid is always 12 x 12, and the difficulty is reduced by 5.
    Public Function GenerateNew(Optional ByVal difficulty As Short = 0, Optional ByVal seed As Long = 0) As Boolean
        Dim row, col, cnt As Short

        Dim seedText As String

        pCancel = False
        If seed > 0 Then
            pPuzzleNumber = seed
            seedText = seed.ToString
            pDifficulty = seedText.Substring(seedText.Length - 1, 1)
        Else
            ' The puzzle number is the seconds since midnight times ten, plus the level. For
            ' example, 13:05:20 gives 47120, so the number is 471201 at level 1. The largest
            ' possible value, 863997, fits the CInt seed below.
            pPuzzleNumber = (Now.Hour * 3600) + (Now.Minute * 60) + Now.Second
            pPuzzleNumber = (pPuzzleNumber * 10) + difficulty
            pDifficulty = difficulty
        End If
        ' Seeding Random with the puzzle number means the same number rebuilds the same layout
        ' and the same fixed cells.
        rnd = New Random(CInt(pPuzzleNumber))

        pOrigLevel = pDifficulty
        ' Level digits 5 to 7 select the 12 × 12 grid and are mapped back to 0 to 2 for the
        ' solving strategies. pOrigLevel keeps the digit as given.
        If Me.pDifficulty > level.Advanced Then
            GridSize = 12
            pDifficulty -= 5
        Else
            GridSize = 10
        End If


        attempt = 0
        Do
            'clear the grid
            For row = 0 To pGridSize1
                For col = 0 To pGridSize1
                    If row = 0 Or row = pGridSize1 Or col = 0 Or col = pGridSize1 Then
                        pGrid(row, col) = Gridval.Water
                    Else
                        pGrid(row, col) = Gridval.Undefined
                    End If
                Next
            Next

            'place the ships
            If pGridSize = 10 Then
                col = 4
            Else
                col = 5
            End If
            ' Ship lengths are counted down from the longest. On 10 × 10 (col = 4) this places
            ' 1 of length 4, 2 of 3, 3 of 2 and 4 of 1, which is 4 + 6 + 6 + 4 = 20 segments.
            ' On 12 × 12 (col = 5) it places 5, 4×2, 3×3, 2×4 and 1×5, which is 35 segments.
            ' These totals must match maxSegments.
            For row = col To 1 Step -1
                For cnt = 0 To col - row
                    PlaceShip(row)
                Next
            Next

            'fill in the undefined with water
            For row = 1 To pGridSize
                For col = 1 To pGridSize
                    If pGrid(row, col) = Gridval.Undefined Then pGrid(row, col) = Gridval.Water
                Next
            Next
            ' DoEvents lets the UI set Cancel during the long generate loop.
            Application.DoEvents()
            If pCancel Then Return False

            'count the total segments in each row and column, and build a checking string for each row
            For col = 1 To pGridSize
                colSegCnt(col) = 0
            Next
            Dim cell As GridCell
            For row = 0 To pGridSize1
                rowSegCnt(row) = 0
                answerGrid(row) = ""
                For col = 0 To pGridSize1
                    cell = pPuzzle(row, col)
                    If cell Is Nothing Then
                        cell = New GridCell()
                        cell.Col = col
                        cell.Row = row
                        pPuzzle(row, col) = cell
                    Else
                        cell.Value = Gridval.Undefined
                        cell.Fixed = False
                    End If
                    cell.Ans = pGrid(row, col)
                    ' Border cells are shown from the start, so neighbour checks always see
                    ' them as water.
                    If col = 0 Or col = pGridSize1 Or row = 0 Or row = pGridSize1 Then cell.Value = cell.Ans
                    If cell.Ans > Gridval.Water Then
                        rowSegCnt(row) += 1
                        colSegCnt(col) += 1
                    End If
                    ' Each row string also holds the two border cells. So a character index in
                    ' answerGrid(row) equals the column number, and IndexOf returning 0 can
                    ' only mean the border.
                    answerGrid(row) &= CInt(cell.Ans)
                Next
            Next

            'count the number of segments. Standard puzzles have 20.
            cnt = 0
            For row = 1 To pGridSize
                For col = 1 To pGridSize
                    If pPuzzle(row, col).Ans > Gridval.Water Then cnt += 1
                Next
            Next

            ' PlaceShip gives up on a ship after 100 random tries without placing it. The
            ' segment total then falls short, and this grid is thrown away for a new attempt.
            If cnt = maxSegments Then

                Application.DoEvents()
                If pCancel Then Return False


                If DetermineFixedCells(attempt) Then
                    Exit Do
                End If
            End If

            attempt += 1
            Application.DoEvents()
            If pCancel Then Return False

        Loop While attempt < 200
        ' After 200 attempts without a solvable set of givens, generation fails.
        If attempt >= 200 Then Return False

        ' Only the fixed givens stay visible for the player.
        ClearDerivedCells()
        Return True

    End Function

    'create a new puzzle to just set the character positions. GenerateNew() must be called later
    'before trying to solve or save the puzzle
    Public Sub InitializeNewPuzzle()
        Dim cell As GridCell
        Dim row, col As Short

        For row = 0 To pGridSize1
            For col = 0 To pGridSize1
                cell = pPuzzle(row, col)
                If cell Is Nothing Then cell = New GridCell()
                cell.Ans = Gridval.Undefined
                cell.Value = Gridval.Undefined
                cell.Fixed = False
                cell.Possible = ""
                cell.Col = col : cell.Row = row
                pPuzzle(row, col) = cell
            Next
        Next
        ' A number of 0 marks a grid that has not been generated.
        pPuzzleNumber = 0

    End Sub

    '============================================================================================
    'load, create, save and convert to xml puzzle file
    Public Function Load(ByVal fname As String) As Boolean
        Dim cell As GridCell
        Dim row, cnt, col As Short
        Dim doc As New XmlDocument
        Dim gridTag As XmlElement
        Dim ele As XmlElement
        Dim ele1 As XmlElement
        Dim tmp As String

        Try
            ' With no resolver, no external DTD or entity is fetched while loading.
            doc.XmlResolver = Nothing
            ' A string starting with "<" is parsed as XML text. Anything else is read as a
            ' file path.
            If fname.StartsWith("<") Then
                doc.LoadXml(fname)
            Else
                doc.Load(fname)
            End If
            gridTag = SelectSingleNode(doc.DocumentElement, "Grid")
            ' The grid size comes from the number of GridRow elements, and the arrays are
            ' resized only when it changes.
            If gridTag.ChildNodes.Count <> pGridSize Then
                GridSize = CShort(gridTag.ChildNodes.Count)
            End If

            For Each ele In gridTag.ChildNodes
                row = CShort(ele.GetAttribute("row"))
                cnt = 0
                For Each ele1 In ele.ChildNodes
                    cnt += 1
                    cell = New GridCell()
                    ' The row comes from the attribute, while the column is the cell's
                    ' position among its siblings, starting at 1.
                    cell.Col = cnt : cell.Row = row
                    cell.Ans = CShort(ele1.GetAttribute("ans"))
                    cell.Value = CShort(ele1.GetAttribute("value"))
                    cell.Fixed = CBool(ele1.GetAttribute("fixed"))

                    pPuzzle(row, cnt) = cell
                Next
            Next

            tmp = GetNodeText(doc.DocumentElement, "Info/number")
            If tmp.Length Then
                pPuzzleNumber = CLng(tmp)
                ' The last digit of the number gives the level. As in GenerateNew, pOrigLevel
                ' keeps it, and larger-grid digits 5 to 7 map back to 0 to 2.
                pDifficulty = CShort(tmp.Substring(tmp.Length - 1, 1))
                pOrigLevel = pDifficulty
                If pDifficulty > level.Advanced Then pDifficulty -= 5
            Else
                pPuzzleNumber = 0
            End If

            tmp = GetNodeText(doc.DocumentElement, "Info/elapsed")
            If tmp.Length Then
                pElapsedSeconds = tmp
            Else
                pElapsedSeconds = 0
            End If

            ' The border ring is rebuilt as water after loading, replacing any cells left from
            ' before.
            For row = 0 To pGridSize1
                For col = 0 To pGridSize1 Step pGridSize1
                    pPuzzle(row, col) = New GridCell
                    pPuzzle(row, col).Value = Gridval.Water
                Next
            Next
            For col = 0 To pGridSize1
                For row = 0 To pGridSize1 Step pGridSize1
                    pPuzzle(row, col) = New GridCell
                    pPuzzle(row, col).Value = Gridval.Water
                Next
            Next

            'build the number of segments required check and check string
            For col = 1 To pGridSize : colSegCnt(col) = 0 : Next
            For row = 1 To pGridSize
                rowSegCnt(row) = 0
                For col = 1 To pGridSize
                    If pPuzzle(row, col).Ans > Gridval.Water Then
                        rowSegCnt(row) += 1
                        colSegCnt(col) += 1
                    End If
                Next
            Next
        Catch ex As Exception
            ' Every load failure reaches the caller as an ApplicationException that carries
            ' only the original message.
            Throw New ApplicationException(ex.Message)
        End Try

        Return True
    End Function

    'Load from an xml file

    '-------------------------------------------------------------------------------------
    'grid save and convert to xml data
    Public Sub Save(ByVal fname As String)
        Try
            ' An existing file is overwritten. Using closes it also when writing fails.
            Using sw As New StreamWriter(fname, False)
                sw.Write(XML())
            End Using
        Catch ex As Exception
            Throw New ApplicationException("Unable to write file " & fname)
        End Try
    End Sub
    'convert the puzzle to xml data
    Public Function XML(Optional ByVal comment As String = "") As String
        ' Single quotes are used while building and all are turned into double quotes at the
        ' end. The comment and stored text must therefore not contain an apostrophe. The
        ' comment is inserted as it is, without escaping.
        Dim sb As New StringBuilder("<YubotuPuzzle>")
        Dim row, col As Short
        Dim sf As String
        sb.Append(vbCrLf & "<Grid>")
        For row = 1 To pGridSize
            sb.Append(vbCrLf & "<GridRow row='" & row & "'>")
            For col = 1 To pGridSize
                sb.Append("<cell ans='" & CInt(pPuzzle(row, col).Ans) & "' value='" & CInt(pPuzzle(row, col).Value) & "' fixed='" & pPuzzle(row, col).Fixed.ToString & "'")
                ' Possible is written only when not empty, and Load does not read it back.
                If pPuzzle(row, col).Possible.Length Then sb.Append(" possible='" & pPuzzle(row, col).Possible & "'")
                sb.Append("/>")
            Next
            sb.Append("</GridRow>")
        Next
        sb.Append(vbCrLf & "</Grid>")
        sb.Append(vbCrLf & "<Info><number>" & pPuzzleNumber & "</number>")
        If comment.Length Then sb.Append(vbCrLf & "<comment>" & comment & "</comment>")
        ' Elapsed time is left out at zero, and Load reads a missing value as zero.
        If pElapsedSeconds > 0 Then sb.Append(vbCrLf & "<elapsed>" & pElapsedSeconds.ToString & "</elapsed>")
        sb.Append(vbCrLf & "</Info>" & vbCrLf & "</YubotuPuzzle>")
        sf = sb.Replace("'"c, """"c).ToString
        Return sf
    End Function

    '--------------------------------------------------------------------------------------------
    'solve strategy entry points and current puzzle status

    'get 1 or all cells in xml format that can be set next. This is used by
    'the PDA to display the grid, and does not change the puzzle state.
    'If a move can be solved it is the first cell element.
    'Then all other moves that become derived moves after the first
    'move is made follow, up to the next pass through the solution
    'routine.
    'If oneOnly is true, just provides the next move.
    Public Function SolveCells(Optional ByVal oneOnly As Boolean = False) As String
        Dim cell As GridCell, test As String
        Dim cnt As Short
        Dim sb As StringBuilder
        Dim sf As String
        Dim tmp As String

        solveCellList.Clear()

        While solveCellMessages.Count
            solveCellMessages.Remove(1)
        End While
        ' An empty string means the grid is complete.
        If NumberKnownCells() = (pGridSize * pGridSize) Then
            sf = ""
        Else
            cnt = NumberIncorrect()
            ' While any cell is wrong, an error message is returned instead of hints.
            If cnt > 0 Then
                If cnt = 1 Then
                    tmp = "There is one incorrect cell."
                Else
                    tmp = "There are " & cnt & " incorrect cells."
                End If
                sf = "error=" & tmp
            Else
                ' Solving changes the live cells, so the grid is copied first and restored
                ' after the hint list is built. The caller's puzzle is left exactly as it was.
                BackupPuzzle()
                Me.recordCells = True
                ' With oneStep, each strategy runs once. The hints then cover only what one
                ' pass can deduce from the current state.
                SolveBasicStrategy(True)
                Me.recordCells = False

                sb = New StringBuilder("<SolvedCells>")
                ' The message Collection is 1-based, so the count starts at 1 and follows the
                ' order of solveCellList.
                cnt = 1
                For Each cell In solveCellList
                    test = cell.Value.ToString
                    If cell.Value >= Gridval.Left And cell.Value <= Gridval.Middle Then test &= " Segment"
                    tmp = "Cell in row " & cell.Row & ", col " & cell.Col & " is " & test & " - " & solveCellMessages.Item(cnt)
                    sb.Append(vbCrLf & "<cell value='" & CInt(cell.Value) & "' row='" & cell.Row & "' col='" & cell.Col & "' mess='" & tmp & "'/>")
                    ' With oneOnly set, only the first recorded cell is written out.
                    If oneOnly Then Exit For
                    cnt += 1
                Next
                sb.Append(vbCrLf & "</SolvedCells>")
                sf = sb.Replace("'"c, """"c).ToString
                RestorePuzzle()
            End If
        End If
        Return sf
    End Function

    'use the basic solve strategy until no further cells can be discovered if possible
    Public Sub SolveBasicStrategy(Optional ByVal oneStep As Boolean = False)
        Dim knowncells, cell As Short
        knowncells = NumberKnownCells()
        ' The strategies repeat until a full pass adds no known cell or the whole grid is
        ' known. The loop ends because known cells only ever increase.
        Do
            FillAdjacentCells()
            FillWaterWhereSegsInPlace()
            FillShipSegments()
            ConvertSegsToShips()

            ' Stronger levels add rules on top of the basic ones. Advanced adds the
            ' hypothetical-water test, and Intermediate and above add the long-ship rule, with
            ' the longest ships tried first.
            If pDifficulty = level.Advanced Then FillIllegalWithWater()
            If pDifficulty >= level.Intermediate Then
                If pGridSize > 10 Then
                    FillLongShip(5)
                    FillLongShip(4)
                    FillLongShip(3)
                Else
                    FillLongShip(4)
                    FillLongShip(3)
                End If
            End If
            If oneStep Then Exit Do

            cell = NumberKnownCells()
            If cell = knowncells Or cell = (pGridSize * pGridSize) Then Exit Do
            knowncells = cell
        Loop
    End Sub

    Public Sub ClearDerivedCells()
        For row As Short = 1 To pGridSize
            For col As Short = 1 To pGridSize
                ' Fixed givens keep their value. Everything else goes back to undefined.
                If pPuzzle(row, col).Fixed = False Then pPuzzle(row, col).Value = Gridval.Undefined
            Next
        Next
    End Sub

    'how many segments are known in the current state
    Public Function NumberKnownSegments() As Short
        Dim cnt As Short = 0

        For row As Short = 1 To pGridSize
            For col As Short = 1 To pGridSize
                If pPuzzle(row, col).Value > Gridval.Water Then cnt += 1
            Next
        Next
        Return cnt
    End Function

    'how many cells are known in the state of solving
    Public Function NumberKnownCells() As Short
        Dim cnt As Short = 0

        For row As Short = 1 To pGridSize
            For col As Short = 1 To pGridSize
                If pPuzzle(row, col).Value >= Gridval.Water Then cnt += 1
            Next
        Next
        Return cnt
    End Function

    'number of cells currently marked as fixed
    Public Function NumberFixed() As Short
        Dim cnt As Short = 0

        For row As Short = 1 To pGridSize
            For col As Short = 1 To pGridSize
                If pPuzzle(row, col).Fixed Then cnt += 1
            Next
        Next
        Return cnt
    End Function

    'used for checking for illegal cells and for validate in the PDA program
    Public Function NumberIncorrect() As Short
        Dim cnt As Short = 0

        For row As Short = 1 To pGridSize
            For col As Short = 1 To pGridSize
                ' An undefined cell is never counted. A plain segment is wrong only where the
                ' answer is water, because any ship part fits it. Every other value must equal
                ' the answer exactly.
                If pPuzzle(row, col).Value > Gridval.Undefined Then
                    If pPuzzle(row, col).Value = Gridval.Segment Then
                        If pPuzzle(row, col).Ans = Gridval.Water Then cnt += 1
                    Else
                        If pPuzzle(row, col).Value <> pPuzzle(row, col).Ans Then cnt += 1
                    End If
                End If
            Next
        Next
        Return cnt
    End Function

    Public Function PuzzleSolved() As Boolean
        If NumberIncorrect() > 0 Then
            Return False
        End If
        ' Solved means nothing is wrong and all 20 or 35 ship cells are shown.
        Return NumberKnownSegments() = maxSegments
    End Function
    '============================================================================================
    'filling the puzzle by certain means

    'set the passed cell to the passed value, and save it if solving puzzle is being recorded
    Private Sub SetCellValue(ByVal cell As GridCell, ByVal val As Gridval, Optional ByVal mess As String = "")
        ' An unchanged value is neither written nor recorded. A rule that re-derives a known
        ' cell therefore adds no hint and makes no progress.
        If cell.Value = val Then Exit Sub
        cell.Value = val
        If Me.recordCells Then
            Dim gridcell As New GridCell
            gridcell.Row = cell.Row : gridcell.Col = cell.Col : gridcell.Value = cell.Value

            ' solveCellList and solveCellMessages are filled together, one entry each, so the
            ' nth cell lines up with the nth message.
            solveCellList.Add(gridcell)
            If mess = "" Then
                If val = Gridval.Segment Then
                    mess = "Must contain part of a ship"
                Else
                    mess = "Can only be " & val.ToString & " segment"
                End If
            End If
            solveCellMessages.Add(mess)
        End If
    End Sub

    Private Sub FillAdjacentCells()
        'fill all cells adjacent to known cells.
        For row As Short = 1 To pGridSize
            For col As Short = 1 To pGridSize
                Select Case pPuzzle(row, col).Value
                    Case Gridval.Undefined, Gridval.Water
                    Case Gridval.Submarine
                        ChangeToWater(AdjacentCells(row, col))
                    Case Gridval.Left 'ship is horizontal, check for right
                        If pPuzzle(row, col + 1).Value = Gridval.Undefined Then
                            ' The neighbour must be ship. If the row needs exactly one more
                            ' segment, this neighbour is that last one and shows its exact
                            ' part. Otherwise it is marked only as a plain segment.
                            If KnownInRow(row) = rowSegCnt(row) - 1 Then
                                SetCellValue(pPuzzle(row, col + 1), pPuzzle(row, col + 1).Ans)
                            Else
                                SetCellValue(pPuzzle(row, col + 1), Gridval.Segment)
                            End If
                        End If
                        ' Every other neighbour of a ship end is water, except the cell that
                        ' continues the ship.
                        ChangeToWater(AdjacentCells(row, col), pPuzzle(row, col + 1))
                    Case Gridval.Right 'ship is horizontal, check for left
                        If pPuzzle(row, col - 1).Value = Gridval.Undefined Then
                            If KnownInRow(row) = rowSegCnt(row) - 1 Then
                                SetCellValue(pPuzzle(row, col - 1), pPuzzle(row, col - 1).Ans)
                            Else
                                SetCellValue(pPuzzle(row, col - 1), Gridval.Segment)
                            End If
                        End If
                        ChangeToWater(AdjacentCells(row, col), pPuzzle(row, col - 1))
                    Case Gridval.Top 'ship is vertical, check for bottom
                        If pPuzzle(row + 1, col).Value = Gridval.Undefined Then
                            If KnownInCol(col) = colSegCnt(col) - 1 Then
                                SetCellValue(pPuzzle(row + 1, col), pPuzzle(row + 1, col).Ans)
                            Else
                                SetCellValue(pPuzzle(row + 1, col), Gridval.Segment)
                            End If
                        End If
                        ChangeToWater(AdjacentCells(row, col), pPuzzle(row + 1, col))
                    Case Gridval.Bottom 'ship is vertical, check for top
                        If pPuzzle(row - 1, col).Value = Gridval.Undefined Then
                            If KnownInCol(col) = colSegCnt(col) - 1 Then
                                SetCellValue(pPuzzle(row - 1, col), pPuzzle(row - 1, col).Ans)
                            Else
                                SetCellValue(pPuzzle(row - 1, col), Gridval.Segment)
                            End If
                        End If
                        ChangeToWater(AdjacentCells(row, col), pPuzzle(row - 1, col))
                    Case Gridval.Middle
                        ' A middle cell on the top or bottom row cannot run vertically, so
                        ' both horizontal neighbours are ship. The same holds for the left and
                        ' right columns with the vertical neighbours.
                        If row = 1 Or row = pGridSize Then 'horiz
                            If pPuzzle(row, col - 1).Value = Gridval.Undefined Then SetCellValue(pPuzzle(row, col - 1), Gridval.Segment)
                            If pPuzzle(row, col + 1).Value = Gridval.Undefined Then SetCellValue(pPuzzle(row, col + 1), Gridval.Segment)
                        ElseIf col = 1 Or col = pGridSize Then 'vert
                            If pPuzzle(row - 1, col).Value = Gridval.Undefined Then SetCellValue(pPuzzle(row - 1, col), Gridval.Segment)
                            If pPuzzle(row + 1, col).Value = Gridval.Undefined Then SetCellValue(pPuzzle(row + 1, col), Gridval.Segment)
                        Else    'check left and right, or top and bottom
                            ' Inside the grid, the direction is taken from a shown end on the
                            ' opposite side, or from water above the cell, which rules out a
                            ' vertical ship.
                            If pPuzzle(row, col - 1).Value = Gridval.Undefined AndAlso (pPuzzle(row, col + 1).Value = Gridval.Right Or pPuzzle(row - 1, col).Value = Gridval.Water) Then SetCellValue(pPuzzle(row, col - 1), Gridval.Segment)
                            If pPuzzle(row, col + 1).Value = Gridval.Undefined AndAlso (pPuzzle(row, col - 1).Value = Gridval.Left Or pPuzzle(row - 1, col).Value = Gridval.Water) Then SetCellValue(pPuzzle(row, col + 1), Gridval.Segment)
                            If pPuzzle(row - 1, col).Value = Gridval.Undefined AndAlso (pPuzzle(row + 1, col).Value = Gridval.Bottom Or pPuzzle(row, col - 1).Value = Gridval.Water) Then SetCellValue(pPuzzle(row - 1, col), Gridval.Segment)
                            If pPuzzle(row + 1, col).Value = Gridval.Undefined AndAlso (pPuzzle(row - 1, col).Value = Gridval.Top Or pPuzzle(row, col - 1).Value = Gridval.Water) Then SetCellValue(pPuzzle(row + 1, col), Gridval.Segment)
                        End If
                        ' Ships never touch diagonally, so the diagonals of any ship cell are
                        ' water.
                        ChangeToWater(DiagonalCells(row, col))
                    Case Gridval.Segment
                        ChangeToWater(DiagonalCells(row, col))
                End Select
            Next
        Next
    End Sub

    Private Sub FillWaterWhereSegsInPlace()
        For row As Short = 1 To pGridSize
            ' A plain segment counts as known here, so a line can be closed with water before
            ' its exact parts are shown.
            If KnownInRow(row) = rowSegCnt(row) Then
                'fill all undefined in row with water
                For col As Short = 1 To pGridSize
                    If pPuzzle(row, col).Value = Gridval.Undefined Then SetCellValue(pPuzzle(row, col), Gridval.Water, "All ship segments known in row")
                Next
            End If
        Next
        For col As Short = 1 To pGridSize
            If KnownInCol(col) = colSegCnt(col) Then
                'fill all undefined in column with water
                For row As Short = 1 To pGridSize
                    If pPuzzle(row, col).Value = Gridval.Undefined Then SetCellValue(pPuzzle(row, col), Gridval.Water, "All ship segments known in column")
                Next
            End If
        Next
    End Sub
    Private Sub FillShipSegments()
        For row As Short = 1 To pGridSize
            ' When the missing segments equal the undefined cells, every undefined cell is
            ' ship. For example, a total of 4 with 2 known and 2 undefined fills both.
            If rowSegCnt(row) - KnownInRow(row) = UndefinedInRow(row) Then
                'if the difference in ship parts and known ship parts equal undefined cells, all undefined in the row are ship
                For col As Short = 1 To pGridSize
                    If pPuzzle(row, col).Value = Gridval.Undefined Then SetCellValue(pPuzzle(row, col), Gridval.Segment, "Must be part of ship in this row")
                Next
            End If
        Next
        For col As Short = 1 To pGridSize
            If colSegCnt(col) - KnownInCol(col) = UndefinedInCol(col) Then
                'if the difference in ship parts and known ship parts equal undefined cells, all undefined in the column are ship
                For row As Short = 1 To pGridSize
                    If pPuzzle(row, col).Value = Gridval.Undefined Then SetCellValue(pPuzzle(row, col), Gridval.Segment, "Must be part of ship in this column")
                Next
            End If
        Next
    End Sub
    Private Sub ConvertSegsToShips()
        Dim row, col As Short
        Dim Zship As ship
        For row = 1 To pGridSize
            'replace all known segments in this row (undefined segments) with solid ship parts
            Zship = UndefinedShipInRow(row)
            col = Zship.startPos
            While Zship.len
                ' A complete run is exactly one ship, so each cell can show its exact part
                ' from the answer.
                SetCellValue(pPuzzle(row, col), pPuzzle(row, col).Ans, "Setting segment to known ship part")
                col += 1 : Zship.len -= 1
            End While
        Next
        For col = 1 To pGridSize
            Zship = UndefinedShipInCol(col)
            row = Zship.startPos
            While Zship.len
                SetCellValue(pPuzzle(row, col), pPuzzle(row, col).Ans, "Setting segment to known ship part")
                row += 1 : Zship.len -= 1
            End While
        Next
    End Sub
    Private Sub FillIllegalWithWater()
        Dim ix As Short
        Dim xCells As GridCellList
        Dim val(4) As Gridval
        For row As Short = 1 To pGridSize
            For col As Short = 1 To pGridSize
                If pPuzzle(row, col).Value = Gridval.Undefined Then
                    'must mark all recorded spaces (diagonals) undefined so row and col data is correct
                    'puzzle will be reset anyway, so remember value and then reset it
                    xCells = DiagonalCells(row, col)
                    For ix = 0 To xCells.Count - 1
                        val(ix) = xCells(ix).Value
                        If xCells(ix).Value = Gridval.Undefined Then xCells(ix).Value = Gridval.Water
                    Next
                    ' If that test leaves a neighbouring row or column unable to reach its
                    ' segment total, the cell cannot be a ship. The border rows and columns
                    ' have a total of 0 and no undefined cells, so they never report invalid.
                    If RowDataInvalid(row - 1) Then
                        SetCellValue(pPuzzle(row, col), Gridval.Water, "If ship segment then previous row invalid")
                        usedDifficulty = True
                    ElseIf RowDataInvalid(row + 1) Then
                        SetCellValue(pPuzzle(row, col), Gridval.Water, "If ship segment then next row invalid")
                        usedDifficulty = True
                    ElseIf ColDataInvalid(col - 1) Then
                        SetCellValue(pPuzzle(row, col), Gridval.Water, "If ship segment then previous column invalid")
                        usedDifficulty = True
                    ElseIf ColDataInvalid(col + 1) Then
                        SetCellValue(pPuzzle(row, col), Gridval.Water, "If ship segment then next column invalid")
                        usedDifficulty = True
                    End If
                    ' The diagonals get back their saved values, so the test leaves no trace.
                    ' DiagonalCells returns at most four cells, which fits val(0 to 4).
                    For ix = 0 To xCells.Count - 1
                        xCells(ix).Value = val(ix)
                    Next
                End If
            Next
        Next
    End Sub
    Private Sub FillLongShip(ByVal len As Short)
        'part of strategy is to fill any ship of just one possible spot, then call again
        Dim spots As ShipSpotList
        Dim spot As ShipSpot
        ' PossiblePlaces returns Nothing when there are more candidate places than ships still
        ' to place, or when every ship of this length is already shown. It also sets
        ' numToPlace.
        spots = PossiblePlaces(len)
        If spots Is Nothing Then Exit Sub
        'always return with list less than current allowed number. Just compare count to 
        'allowed amount
        If spots.Count > numToPlace Then Exit Sub
        ' The rule acts only when the candidates exactly equal the ships left to place. Then
        ' every candidate must hold one of them.
        If spots.Count < numToPlace Then Exit Sub
        'a list at the allowed level
        For Each spot In spots
            ' Extra is the slack in a space. Zero means the space fits the ship exactly, so
            ' every cell can be revealed.
            If spot.Extra = 0 Then  'full place for a ship
                If spot.horizontal Then
                    PlaceShipInRow(spot)
                Else
                    PlaceShipInCol(spot)
                End If
            Else
                If spot.horizontal Then
                    PlacePartShipInRow(spot)
                Else
                    PlacePartShipInCol(spot)
                End If
            End If
        Next
        If pDifficulty = level.Intermediate Then usedDifficulty = True
    End Sub
    Private Sub PlaceShipInRow(ByVal spot As ShipSpot)
        Dim col As Short
        Dim messg As String = "Only place for "
        If spot.Len = 4 Then
            messg &= "battleship"
        ElseIf spot.Len = 3 Then
            messg &= "cruiser"
        Else
            messg &= "carrier"
        End If
        'set all cells in a space that is only big enough for a longer ship
        For col = spot.Col To spot.Col + spot.Len - 1
            SetCellValue(pPuzzle(spot.Row, col), pPuzzle(spot.Row, col).Ans, messg)
        Next
    End Sub
    Private Sub PlaceShipInCol(ByVal spot As ShipSpot)
        Dim row As Short
        Dim messg As String = "Only place for "
        If spot.Len = 4 Then
            messg &= "battleship"
        ElseIf spot.Len = 3 Then
            messg &= "cruiser"
        Else
            messg &= "carrier"
        End If
        'set all cells in a space that is only big enough for a longer ship
        For row = spot.Row To spot.Row + spot.Len - 1
            SetCellValue(pPuzzle(row, spot.Col), pPuzzle(row, spot.Col).Ans, messg)
        Next
    End Sub
    Private Sub PlacePartShipInRow(ByVal spot As ShipSpot)
        Dim offset As Short
        Dim xcol As Short
        ' A space with Extra positions of slack allows starts from .Col to .Col + Extra. When
        ' Extra reaches Len, no cell lies under every placement.
        If spot.Extra >= spot.Len Then Exit Sub
        Dim messg As String = "Must be part of "
        If spot.Len = 4 Then
            messg &= "battleship"
        ElseIf spot.Len = 3 Then
            messg &= "cruiser"
        Else
            messg &= "carrier"
        End If
        With spot
            'mark the cells that every possible position of the ship covers
            For offset = .Extra To .Len - 1
                'must make sure we don't change a ship cell to cell marked segment
                xcol = .Col + offset
                ' Only undefined cells are marked. This stops a cell that already shows its
                ' exact part from being turned back into a plain segment.
                If pPuzzle(.Row, xcol).Value = Gridval.Undefined Then SetCellValue(pPuzzle(.Row, xcol), Gridval.Segment, messg)
            Next
        End With
    End Sub
    Private Sub PlacePartShipInCol(ByVal spot As ShipSpot)
        Dim offset As Short
        Dim xrow As Short
        If spot.Extra >= spot.Len Then Exit Sub
        Dim messg As String = "Must be part of "
        If spot.Len = 4 Then
            messg &= "battleship"
        ElseIf spot.Len = 3 Then
            messg &= "cruiser"
        Else
            messg &= "carrier"
        End If
        With spot
            'mark the cells that every possible position of the ship covers
            For offset = .Extra To .Len - 1
                xrow = .Row + offset
                If pPuzzle(xrow, .Col).Value = Gridval.Undefined Then SetCellValue(pPuzzle(xrow, .Col), Gridval.Segment, messg)
            Next
        End With
    End Sub
    Private Function PossiblePlaces(ByVal len As Short) As ShipSpotList
        'Check rows using a regex search for a string of digits, then check columns with a string of digits
        Dim row, col As Short
        Dim match As System.Text.RegularExpressions.Match
        Dim ix As Short
        Dim place As New ShipSpotList
        Dim spot As ShipSpot
        Dim rowPattern, colPattern As String
        Dim rowShip, colShip As String
        Dim cnt As Short
        Dim st As String

        'set up the strings to check the possible placement of the ship
        Select Case len
            Case 3 'cruiser
                If pGridSize = 10 Then 'two in any grid, three on a big grid
                    numToPlace = 2
                Else
                    numToPlace = 3
                End If
                rowPattern = "(0|1)(0|8|3)(0|8|7)(0|8|4)(0|1)"
                colPattern = "(0|1)(0|8|5)(0|8|7)(0|8|6)(0|1)"
                rowShip = "374"
                colShip = "576"
            Case 4 'battleship
                If pGridSize = 10 Then 'one in small grid, two on a big grid
                    numToPlace = 1
                Else
                    numToPlace = 2
                End If
                rowPattern = "(0|1)(0|8|3)(0|8|7)(0|8|7)(0|8|4)(0|1)"
                colPattern = "(0|1)(0|8|5)(0|8|7)(0|8|7)(0|8|6)(0|1)"
                rowShip = "3774"
                colShip = "5776"
            Case 5 'carrier
                numToPlace = 1
                rowPattern = "(0|1)(0|8|3)(0|8|7)(0|8|7)(0|8|7)(0|8|4)(0|1)"
                colPattern = "(0|1)(0|8|5)(0|8|7)(0|8|7)(0|8|7)(0|8|6)(0|1)"
                rowShip = "37774"
                colShip = "57776"
        End Select

        'check rows first
        For row = 1 To pGridSize
            ' A line whose total is below the ship length cannot hold this ship.
            If rowSegCnt(row) < len Then Continue For
            st = ""
            For col = 0 To pGridSize1
                st &= CShort(pPuzzle(row, col).Value)
            Next
            'any placed ship in st is not for this ship, converted to xx
            Do While st.IndexOf(rowShip) > 0
                numToPlace -= 1
                If numToPlace = 0 Then Return Nothing
                ix = st.IndexOf(rowShip)
                st = st.Substring(0, ix) & "XX" & st.Substring(ix + 2)
            Loop
            match = System.Text.RegularExpressions.Regex.Match(st, rowPattern)
            If match.Success Then
                ' The match starts at the flanking cell before the run. Since a string index
                ' equals a column, the ship starts at match index + 1. For example, a match at
                ' index 3 means a ship in columns 4 and up.
                col = match.Index + 1   'index is zero based and includes ship in front of index
                'first check if ship can fit here, by checking non-main-ship
                spot = New ShipSpot(row, col, len, True)
                cnt = len
                For ix = 1 To pGridSize
                    ' The candidate is rejected if its len cells plus the ship cells already
                    ' shown elsewhere in the row exceed the row total.
                    If (ix < col Or ix >= col + len) AndAlso pPuzzle(row, ix).Value > Gridval.Water Then
                        cnt += 1
                    End If
                Next
                If cnt <= rowSegCnt(row) Then
                    place.Add(spot)
                    If place.Count > numToPlace Then Return Nothing
                End If
                'if this is cul-de-sac, current has a 0 at the beginning but answer doesn't,
                'match.index value is 1. increment to beginning of cul-de-sac or beyond
                'and add in extra amount by extending the Spot created last time
                Do
                    ' The search goes on past the last start. A match at index 0 means the
                    ' window has only moved one cell inside the same open space.
                    match = System.Text.RegularExpressions.Regex.Match(st.Substring(col), rowPattern)
                    If match.Success = True Then
                        col += match.Index + 1
                        If match.Index = 0 Then
                            spot.Extra += 1 'extend the ship object already built
                        Else
                            spot = New ShipSpot(row, col, len, True)
                            'check if there are too many of the main cell together with this spot
                            cnt = len
                            For ix = 1 To pGridSize
                                If (ix < col Or ix >= col + len) AndAlso pPuzzle(row, ix).Value > Gridval.Water Then
                                    cnt += 1
                                End If
                            Next
                            If cnt <= rowSegCnt(row) Then
                                place.Add(spot)
                                If place.Count > numToPlace Then Return Nothing
                            End If
                        End If
                    Else
                        Exit Do
                    End If
                Loop
            End If
        Next

        'now check columns
        For col = 1 To pGridSize
            ' Rows use rowPattern and rowShip, and columns use colPattern and colShip. The two
            ' pattern pairs differ only in their end-part digits.
            If colSegCnt(col) < len Then Continue For
            st = ""
            For row = 0 To pGridSize1
                st &= CShort(pPuzzle(row, col).Value)
            Next
            'any placed ship in st is not for this ship, converted to xx
            Do While st.IndexOf(colShip) > 0
                numToPlace -= 1
                If numToPlace = 0 Then Return Nothing
                ix = st.IndexOf(colShip)
                st = st.Substring(0, ix) & "XX" & st.Substring(ix + 2)
            Loop
            match = System.Text.RegularExpressions.Regex.Match(st, colPattern)
            If match.Success Then
                row = match.Index + 1   'index is zero based and includes ship in front of index
                'first check if ship can fit here, by checking non-main-ship
                spot = New ShipSpot(row, col, len, False)
                cnt = len
                For ix = 1 To pGridSize
                    If (ix < row Or ix >= row + len) AndAlso pPuzzle(ix, col).Value > Gridval.Water Then
                        cnt += 1
                    End If
                Next
                If cnt <= colSegCnt(col) Then
                    place.Add(spot)
                    If place.Count > numToPlace Then Return Nothing
                End If
                Do
                    match = System.Text.RegularExpressions.Regex.Match(st.Substring(row), colPattern)
                    If match.Success Then
                        row += match.Index + 1
                        If match.Index = 0 Then
                            spot.Extra += 1 'extend the ship object already built
                        Else
                            spot = New ShipSpot(row, col, len, False)
                            'check if there are too many of the main cell together with this spot
                            cnt = len
                            For ix = 1 To pGridSize
                                If (ix < row Or ix >= row + len) AndAlso pPuzzle(ix, col).Value > Gridval.Water Then
                                    cnt += 1
                                End If
                            Next
                            If cnt <= colSegCnt(col) Then
                                place.Add(spot)
                                If place.Count > numToPlace Then Return Nothing
                            End If
                        End If
                    Else
                        Exit Do
                    End If
                Loop
            End If
        Next

        Return place
    End Function

    'find a ship with unknown segments in this row.
    Private Function UndefinedShipInRow(ByVal row As Short) As ship
        Dim col As Short
        Dim Zship As ship
        ' The scan runs through the border cell at pGridSize1, so a run that touches the last
        ' column is still closed by water.
        For col = 1 To pGridSize1
            If pPuzzle(row, col).Value > Gridval.Water Then
                If Zship.len = 0 Then
                    If pPuzzle(row, col - 1).Value = Gridval.Water Then
                        Zship.startPos = col : Zship.len = 1 : Zship.unknown = 0
                        If pPuzzle(row, col).Value = Gridval.Segment Then Zship.unknown += 1
                    End If
                Else
                    Zship.len += 1 : If pPuzzle(row, col).Value = Gridval.Segment Then Zship.unknown += 1
                End If
            ElseIf pPuzzle(row, col).Value = Gridval.Water Then
                If Zship.len And Zship.unknown > 0 Then
                    ' A run of two or more between water is a complete ship. A single cell is
                    ' a whole ship only if the cells above and below it are also water.
                    If Zship.len > 1 Then Return Zship
                    'must check for undefined diagonals
                    If pPuzzle(row - 1, col - 1).Value = Gridval.Water And _
                    pPuzzle(row + 1, col - 1).Value = Gridval.Water Then
                        Return Zship
                    End If
                End If
                Zship.len = 0
            ElseIf pPuzzle(row, col).Value = Gridval.Undefined Then
                Zship.len = 0
            End If
        Next
        ' Runs made only of exact parts are ignored. Only a run that still holds a plain
        ' segment is worth revealing.
        If Zship.unknown = 0 Then Zship.len = 0
        Return Zship
    End Function

    'find a ship with unknown segments in this col
    Private Function UndefinedShipInCol(ByVal col As Short) As ship
        Dim row As Short
        Dim Zship As ship
        For row = 1 To pGridSize1
            If pPuzzle(row, col).Value > Gridval.Water Then
                If Zship.len = 0 Then
                    If pPuzzle(row - 1, col).Value = Gridval.Water Then
                        Zship.startPos = row : Zship.len = 1 : Zship.unknown = 0
                        If pPuzzle(row, col).Value = Gridval.Segment Then Zship.unknown += 1
                    End If
                Else
                    Zship.len += 1 : If pPuzzle(row, col).Value = Gridval.Segment Then Zship.unknown += 1
                End If
            ElseIf pPuzzle(row, col).Value = Gridval.Water Then
                If Zship.len And Zship.unknown > 0 Then
                    If Zship.len > 1 Then Return Zship
                    'must check for undefined diagonals
                    If pPuzzle(row - 1, col - 1).Value = Gridval.Water And _
                    pPuzzle(row - 1, col + 1).Value = Gridval.Water Then
                        Return Zship
                    End If
                End If
                Zship.len = 0
            ElseIf pPuzzle(row, col).Value = Gridval.Undefined Then
                Zship.len = 0
            End If
        Next
        If Zship.unknown = 0 Then Zship.len = 0
        Return Zship
    End Function

    Private Function KnownInRow(ByVal row As Short) As Short
        Dim cnt As Short = 0

        For col As Short = 1 To pGridSize
            If pPuzzle(row, col).Value > Gridval.Water Then cnt += 1
        Next
        Return cnt
    End Function
    Private Function KnownInCol(ByVal col As Short) As Short
        Dim cnt As Short = 0

        For row As Short = 1 To pGridSize
            If pPuzzle(row, col).Value > Gridval.Water Then cnt += 1
        Next
        Return cnt
    End Function
    Private Function UndefinedInRow(ByVal row As Short) As Short
        Dim cnt As Short = 0

        For col As Short = 1 To pGridSize
            If pPuzzle(row, col).Value = Gridval.Undefined Then cnt += 1
        Next
        Return cnt
    End Function
    Private Function UndefinedInCol(ByVal col As Short) As Short
        Dim cnt As Short = 0

        For row As Short = 1 To pGridSize
            If pPuzzle(row, col).Value = Gridval.Undefined Then cnt += 1
        Next
        Return cnt
    End Function

    Private Function AdjacentCells(ByVal row As Short, ByVal col As Short) As GridCellList
        Dim firstrow As Short
        Dim lastrow As Short
        Dim firstcol As Short
        Dim lastcol As Short
        Dim cells As New GridCellList
        Dim x, y As Short

        ' Neighbours are clamped to the playing area, so border cells are never returned. That
        ' gives at most 8 cells.
        If row > 1 Then firstrow = row - 1 Else firstrow = row
        If row < pGridSize Then lastrow = row + 1 Else lastrow = row
        If col > 1 Then firstcol = col - 1 Else firstcol = col
        If col < pGridSize Then lastcol = col + 1 Else lastcol = col
        For x = firstrow To lastrow
            For y = firstcol To lastcol
                If (x <> row) Or (y <> col) Then 'don't want to include self
                    cells.Add(pPuzzle(x, y))
                End If
            Next
        Next
        Return cells
    End Function
    Private Function DiagonalCells(ByVal row As Short, ByVal col As Short) As GridCellList
        Dim d2 As Short
        Dim cells As New GridCellList

        d2 = row - 1
        If d2 > 0 Then
            If col > 1 Then cells.Add(pPuzzle(d2, col - 1))
            If col < pGridSize Then cells.Add(pPuzzle(d2, col + 1))
        End If
        d2 = row + 1
        If d2 <= pGridSize Then
            If col > 1 Then cells.Add(pPuzzle(d2, col - 1))
            If col < pGridSize Then cells.Add(pPuzzle(d2, col + 1))
        End If
        Return cells
    End Function
    Private Function PuzzleInvalid() As Boolean
        For i As Short = 1 To pGridSize
            If RowDataInvalid(i) Then Return True
        Next
        For i As Short = 1 To pGridSize
            If ColDataInvalid(i) Then Return True
        Next
        Return False
    End Function
    Private Function RowDataInvalid(ByVal row As Short) As Boolean
        Dim col As Short
        Dim known As Short
        Dim undef As Short
        For col = 1 To pGridSize
            If pPuzzle(row, col).Value > Gridval.Water Then
                known += 1
            ElseIf pPuzzle(row, col).Value = Gridval.Undefined Then
                undef += 1
            End If
        Next
        ' A line is impossible when its undefined cells cannot supply the missing segments, or
        ' when it already shows too many. For example, a total of 3 with 1 known and 1
        ' undefined fails because 1 < 2.
        If undef < (rowSegCnt(row) - known) Or known > rowSegCnt(row) Then Return True
        Return False
    End Function
    Private Function ColDataInvalid(ByVal col As Short) As Boolean
        Dim row As Short
        Dim known As Short
        Dim undef As Short
        For row = 1 To pGridSize
            If pPuzzle(row, col).Value > Gridval.Water Then
                known += 1
            ElseIf pPuzzle(row, col).Value = Gridval.Undefined Then
                undef += 1
            End If
        Next
        If undef < (colSegCnt(col) - known) Or known > colSegCnt(col) Then Return True
        Return False
    End Function

    Private Sub BackupPuzzle()
        Dim row, col As Short
        ' The backup cells are created the first time only and reused after that. A grid
        ' resize empties pBackup, so they are created again.
        If pBackup(1, 1) Is Nothing Then
            For row = 1 To pGridSize
                For col = 1 To pGridSize
                    pBackup(row, col) = New GridCell
                    With pBackup(row, col)
                        .Ans = pPuzzle(row, col).Ans
                        .Value = pPuzzle(row, col).Value
                        .Fixed = pPuzzle(row, col).Fixed
                    End With
                Next
            Next
        Else
            For row = 1 To pGridSize
                For col = 1 To pGridSize
                    With pBackup(row, col)
                        .Ans = pPuzzle(row, col).Ans
                        .Value = pPuzzle(row, col).Value
                        .Fixed = pPuzzle(row, col).Fixed
                    End With

                Next
            Next
        End If
    End Sub
    Private Sub RestorePuzzle()
        Dim row, col As Short
        For row = 1 To pGridSize
            For col = 1 To pGridSize
                ' Values are copied into the existing cell objects. References to these cells
                ' held by the caller stay valid.
                With pPuzzle(row, col)
                    .Ans = pBackup(row, col).Ans
                    .Value = pBackup(row, col).Value
                    .Fixed = pBackup(row, col).Fixed
                End With
            Next
        Next
    End Sub

    Private Sub ChangeToWater(ByVal cells As GridCellList, Optional ByVal excludeCell As GridCell = Nothing)
        Dim cell As GridCell
        For Each cell In cells
            ' The cell that continues a ship is skipped so it is never turned into water.
            If cell Is excludeCell Then Continue For
            If cell.Value = Gridval.Undefined Then
                SetCellValue(cell, Gridval.Water, "Adjacent to ship")
            End If
        Next
    End Sub
    '============================================================================================
    'puzzle generation
    Private Sub PlaceShip(ByVal len As Short)
        Dim row, col, row2, col2 As Short
        Dim horiz As Boolean
        Dim cnt As Short = 0
        If len = 1 Then
            ' The single cell needs no fit test. Placed ships are already surrounded by water,
            ' so any undefined cell is free.
            While cnt < 100
                row = RandomRange(1, pGridSize)
                col = RandomRange(1, pGridSize)
                If pGrid(row, col) = Gridval.Undefined Then
                    pGrid(row, col) = Gridval.Submarine
                    Exit While
                End If
                cnt += 1
            End While
            ' After every ship, its neighbours, diagonals included, become water. Later ships,
            ' which need all undefined cells, can then never touch it.
            FillInWater()
        Else
            While cnt < 100
                ' This is an even chance of horizontal or vertical.
                horiz = rnd.Next(0, 20) < 10
                If horiz Then
                    row = RandomRange(1, pGridSize)
                    ' The start is limited so the whole ship stays inside the grid. On 10 × 10
                    ' a 4-cell ship starts no later than column 7.
                    col = RandomRange(1, CShort(pGridSize - len + 1))
                    If UndefinedLocation(row, col, horiz, len) Then
                        pGrid(row, col) = Gridval.Left
                        For col2 = 2 To len - 1
                            col += 1
                            pGrid(row, col) = Gridval.Middle
                        Next
                        pGrid(row, col + 1) = Gridval.Right
                        Exit While
                    End If
                Else
                    col = RandomRange(1, pGridSize)
                    row = RandomRange(1, CShort(pGridSize - len + 1))
                    If UndefinedLocation(row, col, horiz, len) Then
                        pGrid(row, col) = Gridval.Top
                        For row2 = 2 To len - 1
                            row += 1
                            pGrid(row, col) = Gridval.Middle
                        Next
                        pGrid(row + 1, col) = Gridval.Bottom
                        Exit While
                    End If
                End If
                cnt += 1
            End While
            FillInWater()
        End If
    End Sub
    Private Function UndefinedLocation(ByVal row As Short, ByVal col As Short, ByVal horizontal As Boolean, ByVal len As Short) As Boolean
        ' The whole length must be undefined, which also keeps it off water left around
        ' earlier ships.
        If pGrid(row, col) <> Gridval.Undefined Then Return False
        If len = 1 Then Return True
        For i As Short = 2 To len
            If horizontal Then
                col += 1
            Else
                row += 1
            End If
            If pGrid(row, col) <> Gridval.Undefined Then Return False
        Next
        Return True
    End Function
    Private Sub FillInWater()
        For row As Short = 1 To pGridSize
            For col As Short = 1 To pGridSize
                ' Looking one cell beyond the grid lands on the border ring, which is already
                ' water and is left alone.
                If pGrid(row, col) > Gridval.Water Then 'not water and not undefined
                    For row2 As Short = row - 1 To row + 1
                        For col2 As Short = col - 1 To col + 1
                            If pGrid(row2, col2) = Gridval.Undefined Then
                                pGrid(row2, col2) = Gridval.Water
                            End If
                        Next
                    Next
                End If
            Next
        Next
    End Sub
    '============================================================================================
    'fixed cells for the solve strategy

    Private Function DetermineFixedCells(ByVal attempt As Short) As Boolean
        Dim cnt, fixedBefore, halt, maxFixed, fails As Short
        ' halt is how many fixed cells are chosen as segments before water is fixed instead.
        ' maxFixed caps the total fixed cells. For example, on 10 × 10 Beginner the first 3
        ' givens are segments, and the puzzle must be solved by the 4th.
        If pGridSize = 10 Then
            If pDifficulty = level.Beginner Then
                halt = 3 : maxFixed = 4
            Else
                halt = 2 : maxFixed = 4
            End If
        Else
            If pDifficulty = level.Beginner Then
                halt = 6 : maxFixed = 8
            Else
                halt = 5 : maxFixed = 8
            End If
        End If
        ' After 20 failed grids, one more segment and one more fixed cell are allowed, and
        ' more after 30 and 40.
        If attempt > 40 Then 'take no prisoners
            halt += 3 : maxFixed += 5
        ElseIf attempt > 30 Then 'more aggressive
            halt += 2 : maxFixed += 3
        ElseIf attempt > 20 Then
            halt += 1 : maxFixed += 1
        End If


        fails = 0
        Do
            cnt = 0
            Do
                ' This keeps the fixed count from before this step. If solving leaves that
                ' count unchanged, no cell could be fixed, and the grid is given up.
                fixedBefore = cnt
                If fixedBefore >= halt Then
                    FixWaterCell()
                ElseIf Not FixASegment() Then
                    FixWaterCell()
                End If
                usedDifficulty = False
                SolveBasicStrategy()
                ' Solved with the current givens, so no more cells need fixing.
                If PuzzleSolved() Then Exit Do
                cnt = NumberFixed()
                If cnt = fixedBefore Or cnt >= maxFixed Then
                    Return False
                End If
            Loop
            Application.DoEvents()
            If pCancel Then Return False

            'beginner and level 1 don't repeat
            If pDifficulty = level.Beginner Or usedDifficulty Then
                Exit Do
            End If
            fails += 1
            If fails > 10 Then Return False
            ' Fixed cells stay, so the next round adds givens on top of them.
            ClearDerivedCells()
        Loop
        Return True
    End Function

    Private Function AddToFixed(ByVal row As Short, ByVal col As Short) As Boolean
        Dim cell As GridCell
        If pPuzzle(row, col).Fixed Then Return False
        ' Only an unshown ship cell is fixed, and only one with no shown or fixed neighbour.
        ' This keeps the givens from touching one another.
        If pPuzzle(row, col).Ans <= Gridval.Water Or pPuzzle(row, col).Value > Gridval.Undefined Then Return False
        For Each cell In AdjacentCells(row, col)
            If cell.Fixed Then Return False
            If cell.Value > Gridval.Undefined Then Return False
        Next
        ' A fixed cell shows its answer as a given.
        pPuzzle(row, col).Fixed = True
        pPuzzle(row, col).Value = pPuzzle(row, col).Ans
        Return True
    End Function
    Private Function FixASegment() As Boolean
        Dim fail As Short
        ' Up to five random picks among the six targeted rules are tried before falling back
        ' to any ship cell.
        While fail < 5
            Select Case RandomRange(1, 6)
                Case 1 'determine where there are only 2 ships to fill - must depend on location
                    If FixOneOfTwo() Then Return True
                Case 2 'a middle segment on a border can be immediately determined
                    If FixMiddleOnBorder() Then Return True
                Case 3 'get a cell in a row or column with one segment
                    If FixOneOfOne() Then Return True
                Case 4 'if a destroyer is against the side or bottom of the puzzle, fix a cell at the available half
                    If FixHalfDestroyer() Then Return True
                Case 5
                    If FixMiddleSegment() Then Return True
                Case 6
                    If FixSubmarine() Then Return True
            End Select
            fail += 1
        End While
        Return FixRandomSegment()
    End Function
    Private Function FixOneOfTwo() As Boolean
        Dim IX As Short
        For row As Short = 1 To pGridSize
            If rowSegCnt(row) = 2 And KnownInRow(row) = 0 Then
                'ignoring already known singles even if they eliminate one of the two, solve at a higher level
                IX = answerGrid(row).IndexOf(CStr(Gridval.Left))
                ' IX is the column of the chosen part in the row string. A random offset of 0
                ' or 1 fixes that cell or the cell after it.
                If IX > 0 Then
                    'in this case, adjacent cells will not be fixed already because there are no knowns
                    If AddToFixed(row, IX + RandomRange(0, 1)) Then Return True
                End If
            End If
        Next
        For col As Short = 1 To pGridSize
            If colSegCnt(col) = 2 And KnownInCol(col) = 0 Then
                ' answerGrid holds rows only, so IX is found as the row of the column's Top part.
                IX = 0
                For row As Short = 1 To pGridSize
                    If pPuzzle(row, col).Ans = Gridval.Top Then IX = row
                Next
                If IX > 0 Then
                    'in this case, adjacent cells will not be fixed already because there are no knowns
                    If AddToFixed(IX + RandomRange(0, 1), col) Then Return True
                End If
            End If
        Next
        Return False
    End Function
    Private Function FixOneOfOne() As Boolean
        Dim row2, col2 As Short
        For row As Short = 1 To pGridSize
            If rowSegCnt(row) = 1 And KnownInRow(row) = 0 Then
                'ignoring already known singles even if they eliminate one of the two, solve at a higher level
                For col2 = 1 To pGridSize
                    'in this case, adjacent cells will not be fixed already  because there is only one segment
                    If AddToFixed(row, col2) Then Return True
                Next
            End If
        Next
        For col As Short = 1 To pGridSize
            If colSegCnt(col) = 1 And KnownInCol(col) = 0 Then
                For row2 = 1 To pGridSize
                    'in this case, adjacent cells will not be fixed already because there is only one segment
                    If AddToFixed(row2, col) Then Return True
                Next
            End If
        Next
        Return False
    End Function
    Private Function FixMiddleOnBorder() As Boolean
        Dim ix As Short
        For row As Short = 1 To pGridSize
            If row = 1 Or row = pGridSize Then  'horizontal, look for col
                ix = answerGrid(row).IndexOf(CStr(Gridval.Middle))
            Else                                                                            'vertical, look for row
                ' Inside rows, only columns 1 and pGridSize are checked for a middle part,
                ' because there it must run vertically.
                If answerGrid(row).Substring(1, 1) = CStr(Gridval.Middle) Then ix = 1
                If answerGrid(row).Substring(pGridSize, 1) = CStr(Gridval.Middle) Then ix = pGridSize
            End If
            If ix > 0 Then
                'must check adjacent cells are not already fixed, and don't create connecting segments
                If AddToFixed(row, ix) Then Return True
                ' ix is reset so a failed cell from this row is not tried again on a later
                ' row.
                ix = 0
            End If
        Next
        Return False
    End Function
    Private Function FixHalfDestroyer() As Boolean
        Dim ix As Short
        ix = answerGrid(2).IndexOf(CStr(Gridval.Bottom))
        If ix > 0 AndAlso AddToFixed(2, ix) Then
            Return True
        Else
            ix = answerGrid(pGridSize - 1).IndexOf(CStr(Gridval.Top))
            If ix > 0 AndAlso AddToFixed(pGridSize - 1, ix) Then Return True

            For row As Short = 1 To pGridSize
                ' A Right part in column 2 or a Left part in column pGridSize − 1 is a
                ' two-cell ship against the side edge.
                If pPuzzle(row, 2).Ans = Gridval.Right AndAlso AddToFixed(row, 2) Then Return True
                If pPuzzle(row, pGridSize - 1).Ans = Gridval.Left AndAlso AddToFixed(row, pGridSize - 1) Then Return True
            Next
        End If
        Return False
    End Function
    Private Function FixSubmarine() As Boolean
        Dim row, row2, col, col2 As Short
        Dim cells As GridCellList

        'start in a random cell and go through all cells to find a submarine
        row = RandomRange(1, pGridSize)
        col = RandomRange(1, pGridSize)
        row2 = row
        Do
            If pPuzzle(row, col).Value = Gridval.Undefined And _
            pPuzzle(row, col).Ans = Gridval.Submarine Then
                'make sure no adjacent cells would be fixed
                cells = AdjacentCells(row, col)
                For col2 = 0 To cells.Count - 1
                    If cells(col2).Value > Gridval.Undefined Then Exit For
                Next
                ' col2 reaches the list count only when no neighbour is already shown.
                If col2 >= cells.Count Then
                    If AddToFixed(row, col) Then Return True
                End If
            End If


            col += 1
            If col > pGridSize Then
                col = 1
                row += 1
                If row > pGridSize Then row = 1
                If row = row2 Then Return False 'went through whole puzzle and no submarines left
            End If
        Loop
    End Function
    Private Function FixMiddleSegment() As Boolean
        Dim row, col, row2 As Short
        'start in a random cell and go through all cells to find a middle segment
        row = RandomRange(1, pGridSize)
        col = RandomRange(1, pGridSize)
        row2 = row

        Do

            If pPuzzle(row, col).Ans = Gridval.Middle Then
                If AddToFixed(row, col) Then Return True
            End If


            col += 1
            If col > pGridSize Then
                col = 1
                row += 1
                If row > pGridSize Then row = 1
                If row = row2 Then Return False
            End If
        Loop
    End Function
    Private Function FixRandomSegment() As Boolean
        Dim row, col, row2 As Short
        'don't want to fix a border because those are eliminated elsewhere, minimum increment is 2
        row = RandomRange(2, pGridSize)
        col = RandomRange(2, pGridSize)
        row2 = row

        Do
            If pPuzzle(row, col).Ans > Gridval.Water Then
                If AddToFixed(row, col) Then Return True
            End If
            col += 1
            If col > pGridSize Then
                ' The wrap goes back to 2, so row 1 and column 1 are never fixed here.
                col = 2
                row += 1
                If row > pGridSize Then row = 2
                If row = row2 Then Return False
            End If
        Loop
    End Function
    Private Sub FixWaterCell()
        Dim col, row, num As Short
        'first, see if a column has one undefined cell more than the number of
        'required ship parts - fixing its water leaves only ship
        For col = pGridSize To 1 Step -1
            num = colSegCnt(col) - KnownInCol(col)
            ' When the undefined cells are one more than the missing segments, exactly one
            ' undefined cell is water. For example, needing 3 with 4 undefined, fixing that
            ' water leaves the 3 ship cells for FillShipSegments.
            If UndefinedInCol(col) = num + 1 Then
                'One water within col. Look for it.
                For row = 1 To pGridSize
                    If pPuzzle(row, col).Value = Gridval.Undefined And _
                    pPuzzle(row, col).Ans = Gridval.Water Then
                        pPuzzle(row, col).Fixed = True
                        pPuzzle(row, col).Value = pPuzzle(row, col).Ans
                        Exit Sub
                    End If
                Next
            End If
        Next
        'if not undefined in Col, look for it in Row. Reverse for loop to better your chances
        'of finding an enclosed 1 or 2 ship to make a long ship.
        For row = pGridSize To 1 Step -1
            num = rowSegCnt(row) - KnownInRow(row)
            If UndefinedInRow(row) = num + 1 Then
                'One water within row. Look for it.
                For col = 1 To pGridSize
                    If pPuzzle(row, col).Value = Gridval.Undefined And _
                    pPuzzle(row, col).Ans = Gridval.Water Then
                        pPuzzle(row, col).Fixed = True
                        pPuzzle(row, col).Value = pPuzzle(row, col).Ans
                        Exit Sub
                    End If
                Next
            End If
        Next

        'Next check the segment count to boost the first ship strategy (row or col)
        row = RowMostSegments()
        col = ColMostSegments()
        If rowSegCnt(row) > colSegCnt(col) Then
            'we should check cols
            For col = 2 To pGridSize - 1
                If pPuzzle(row, col).Value = Gridval.Undefined And _
                pPuzzle(row, col).Ans = Gridval.Water Then
                    pPuzzle(row, col).Fixed = True
                    pPuzzle(row, col).Value = pPuzzle(row, col).Ans
                    Exit Sub
                End If
            Next
        Else
            For row = 2 To pGridSize - 1
                If pPuzzle(row, col).Value = Gridval.Undefined And _
                pPuzzle(row, col).Ans = Gridval.Water Then
                    pPuzzle(row, col).Fixed = True
                    pPuzzle(row, col).Value = pPuzzle(row, col).Ans
                    Exit Sub
                End If
            Next
        End If
        'if every cell is already known there is nothing left to fix
        If NumberKnownCells() = (pGridSize * pGridSize) Then Exit Sub

        'Next, just do the classic random and hope for the best. Make sure there are
        'ships remaining in both the row and the column
        row = RandomRange(1, pGridSize)
        ' The scan starts at a random cell and wraps around the grid. It keeps only water
        ' answers in a line whose row and column both have ships.
        col = RandomRange(1, pGridSize)
        Do
            If pPuzzle(row, col).Value = Gridval.Undefined And _
                pPuzzle(row, col).Ans = Gridval.Water And _
            rowSegCnt(row) > 0 And colSegCnt(col) > 0 Then
                pPuzzle(row, col).Fixed = True
                pPuzzle(row, col).Value = pPuzzle(row, col).Ans
                Exit Sub
            End If
            col += 1        'loop at end of each row, resetting the row if necessary
            If col > pGridSize Then
                col = 1
                row += 1
                If row > pGridSize Then row = 1
            End If
        Loop
    End Sub
    Private Function RowMostSegments() As Short
        Dim val, row, prev As Short
        prev = 0
        For row = 1 To pGridSize
            ' Ties keep the first line found. When every total is zero the result is 0.
            If rowSegCnt(row) > prev Then
                prev = rowSegCnt(row) : val = row
            End If
        Next
        Return val
    End Function
    Private Function ColMostSegments() As Short
        Dim val, col, prev As Short
        prev = 0
        For col = 1 To pGridSize
            If colSegCnt(col) > prev Then
                prev = colSegCnt(col) : val = col
            End If
        Next
        Return val
    End Function

    '============================================================================================
    'general use methods
    Private Sub ResizeGridArrays()

        pGridSize1 = pGridSize + 1
        If pGridSize = 10 Then
            ' These are the segment totals of the ship sets placed in GenerateNew.
            maxSegments = 20
        Else
            maxSegments = 35
        End If
        'resize all global arrays
        ReDim pGrid(pGridSize1, pGridSize1)
        ' ReDim discards the old contents. Cells are created again by GenerateNew, Load or
        ' InitializeNewPuzzle.
        ReDim pPuzzle(pGridSize1, pGridSize1)
        ReDim pBackup(pGridSize1, pGridSize1)
        ReDim rowSegCnt(pGridSize1)
        ReDim colSegCnt(pGridSize1)
        ReDim answerGrid(pGridSize1)

    End Sub
    Private Function RandomRange(ByVal min As Short, ByVal max As Short) As Short
        ' The upper bound of Next is exclusive, so one is added to make max inclusive.
        RandomRange = CShort(rnd.Next(min, max + 1))
    End Function
    Public Function GetNodeText(ByVal BaseNode As System.Xml.XmlElement, ByVal path As String) As String

        Dim NewNode As XmlElement

        ' An empty string is returned for a missing base node or path.
        GetNodeText = ""

        If BaseNode Is Nothing Then
            Exit Function
        End If

        NewNode = SelectSingleNode(BaseNode, path)

        If Not (NewNode Is Nothing) Then
            Return NewNode.InnerText
        End If

    End Function
    Private Function SelectSingleNode(ByVal BaseNode As System.Xml.XmlNode, ByVal path As String) As System.Xml.XmlNode

        Dim NewNode As System.Xml.XmlNode
        Dim Ename As System.Xml.XmlNode
        Dim i As Short
        Dim pathArray() As String
        Dim bolFound As Boolean
        Dim upperband As Short

        NewNode = BaseNode

        'Split the path up into its component parts
        pathArray = path.Split("/"c)

        'get the max element number in the array
        upperband = pathArray.GetUpperBound(0)


        'If path ends with "/" then ...upperband = upperband - 1
        If path.EndsWith("/") Then
            upperband = upperband - 1
        End If

        'loop thru the array to get to the desired node
        For i = 0 To pathArray.GetUpperBound(0)
            ' Each path part must match the name of a direct child, in order. The first
            ' missing part stops the walk.
            bolFound = False
            For Each Ename In NewNode.ChildNodes
                'XmlNode has property Name for tag name
                If Ename.Name = pathArray(i) Then
                    'If found... assign it to basenode for next search level
                    NewNode = Ename
                    'Set trap flag so we know we found it
                    bolFound = True
                    'Get out of for... we found it
                    Exit For
                End If
            Next
            'If the node was not found... get out
            If Not bolFound Then Exit For
        Next

        'If the node was found then return it
        If bolFound Then Return NewNode
        ' Nothing is returned when any step of the path is not found.
        Return Nothing

    End Function

End Class
