Imports System

Module Sudoku
    Private MULTIPLE_VALUES As Integer = 1
    Private CORRECT As Integer = 2
    Private INCORRECT As Integer = 4
    ''' <summary>
    ''' Set by every guess call just before it returns; callers must read it right after the call,
    ''' before another guess call overwrites it.
    ''' </summary>
    Dim lastGuessResult As Integer
    Dim DEBUG As Boolean = False

    Private NeighborMap(80) As Hashtable

    ' Our version of Monte Carlo - initialize the neighbor map
    ' once at beginning of program
    Private Sub constructNeighborMap()
        Dim i As Integer
        Dim row, col As Integer
        Dim rowOffset, colOffset As Integer
        Dim rowOuter, rowInner As Integer
        Dim colOuter, colInner As Integer

        ' Each cell i = 9 * row + col gets the set of the 20 other cells sharing its row, column
        ' or 3x3 box; e.g. row 4, col 7 is cell 43.
        For i = 0 To 80
            NeighborMap(i) = New Hashtable
        Next

        ' First populate with row/col
        For row = 0 To 8
            For col = 0 To 8
                For i = 0 To 8
                    ' Add all in same row
                    If (col <> i) AndAlso _
                        (NeighborMap(9 * row + col).ContainsKey(9 * row + i) = False) Then
                        NeighborMap(9 * row + col).Add(9 * row + i, True)
                    End If

                    ' Add all in same column
                    If (9 * i <> 9 * row) AndAlso _
                        (NeighborMap(9 * row + col).ContainsKey(9 * i + col) = False) Then
                        ' 9 * i <> 9 * row is just i <> row, so the cell is not its own neighbor.
                        NeighborMap(9 * row + col).Add(9 * i + col, True)
                    End If
                Next
            Next
        Next

        For Each colOffset In New Integer() {0, 3, 6}
            For Each rowOffset In New Integer() {0, 27, 54}
                For rowOuter = 0 To 2
                    For Each rowInner In New Integer() {0, 9, 18}
                        For colOuter = 0 To 2
                            For Each colInner In New Integer() {0, 9, 18}

                                ' rowOffset + colOffset is a box's top-left cell and rowOuter +
                                ' rowInner a position within it; e.g. 27 + 3 = 30, and 2 + 18 then
                                ' gives cell 50. Cells already added as row or column neighbors
                                ' are skipped, since Hashtable.Add throws on a duplicate key.
                                If (rowOuter + rowInner <> colOuter + colInner) AndAlso _
                                    (NeighborMap(rowOffset + colOffset + rowOuter + rowInner). _
                                    ContainsKey(rowOffset + colOffset + colOuter + colInner) = False) Then

                                    NeighborMap(rowOffset + colOffset + rowInner + rowOuter). _
                                        Add(rowOffset + colOffset + colOuter + colInner, True)
                                End If
                            Next
                        Next
                    Next
                Next
            Next
        Next
    End Sub

    ' Load puzzle from standard input, loading 81 non-space
    ' separated values.  All values must be 0-9.  
    Private Function readPuzzle() As Hashtable()
        Dim i As Integer
        Dim j As Integer
        Dim puzzle((81 - 1)) As Integer
        Dim sep() As Char = (" " & vbTab).ToCharArray
        Dim cnt As Integer = 0
        Dim line As String
        Dim values() As String
        Dim value As String

        ' Read puzzle
        line = Console.In.ReadLine()
        ' Values may be spread over any number of lines; consecutive spaces or tabs give empty
        ' tokens, which are skipped.
        While Not line Is Nothing
            line.Trim()
            values = line.Split(sep)

            For Each value In values
                If (value.Trim() <> "") Then
                    Try
                        ' An 82nd value fails on the array index, and that too surfaces as Invalid
                        ' puzzle.
                        puzzle(cnt) = Integer.Parse(value.Trim())
                        If (puzzle(cnt) < 0) OrElse (puzzle(cnt) > 9) Then
                            Throw New Exception("Invalid puzzle")
                        End If
                        cnt = cnt + 1

                    Catch
                        Throw New Exception("Invalid puzzle")
                    End Try
                End If
            Next

            line = Console.In.ReadLine()
        End While

        ' Empty input also ends here.
        If cnt <> 81 Then Throw New Exception("Not enough values")

        ' Convert from standard form puzzle to Hashtable form
        Dim h((81 - 1)) As Hashtable
        For i = LBound(puzzle) To UBound(puzzle)
            h(i) = New Hashtable

            ' Each cell becomes a set of candidate values held as keys; a given value starts as
            ' its only candidate.
            If puzzle(i) = 0 Then
                ' empty cell, make list of all possible values
                For j = 1 To 9
                    h(i).Add(j, True)
                Next
            Else
                ' Specified value
                h(i).Add(puzzle(i), True)
            End If
        Next

        Return h
    End Function

    ' Take the standard Hashtable form puzzle and reduce it
    ' until further reduction is not possible.  Reduction is
    ' removing possibilities from cell lists that can not be
    ' solutions based on other values already known for a cell.
    Private Sub reduce(ByRef puzzle() As Hashtable)
        Dim i, neighbor As Integer
        Dim ValueToRemove As Object
        Dim ShouldLoop As Boolean = True

        ' Repeats until a full pass removes nothing. Each repeating pass removes at least one of
        ' at most 729 candidates, so the loop ends. A cell may be left with no values; check
        ' reports that as INCORRECT.
        While ShouldLoop
            ' Clear flag
            ShouldLoop = False

            ' Check all cells for single valued cells
            For i = LBound(puzzle) To UBound(puzzle)
                If puzzle(i).Keys.Count = 1 Then
                    ' We have single valued cell.  Get value.
                    Dim [enum] As System.Collections.IEnumerator = puzzle(i).Keys.GetEnumerator()
                    [enum].MoveNext()
                    ValueToRemove = [enum].Current

                    For Each neighbor In NeighborMap(i).Keys
                        If puzzle(neighbor).ContainsKey(ValueToRemove) = True Then
                            puzzle(neighbor).Remove(ValueToRemove)

                            ' When asymmetric we have to check again that
                            ' the neighbor cell is not now a single value
                            ' cell.
                            ShouldLoop = True
                        End If
                    Next
                End If
            Next
        End While
    End Sub

    Private Sub printPuzzle(ByVal puzzle() As Hashtable)
        Dim i As Integer

        For i = LBound(puzzle) To UBound(puzzle)

            ' Handle single value cells, cells with multiple values
            ' and impossible cells (have no values)
            If puzzle(i).Keys.Count = 1 Then
                Dim [enum] As System.Collections.IEnumerator = puzzle(i).Keys.GetEnumerator
                [enum].MoveNext()
                Console.Write([enum].Current.ToString() + " ")
            ElseIf puzzle(i).Keys.Count = 0 Then
                Console.Write("! ")
            Else
                Console.Write("* ")
            End If

            ' Add extra linefeed to break the puzzle into
            ' 9x9 rectangle
            If ((i + 1) Mod 9) = 0 Then Console.WriteLine("")
        Next
    End Sub

    ' Check the housekeeping of the puzzle.  Puzzle can have 3 values
    ' CORRECT, MULTIPLE_VALUES, or INCORRECT which it returns
    Private Function check(ByVal puzzle() As Hashtable) As Integer
        Dim i As Integer
        Dim retval As Integer = CORRECT

        ' An empty cell wins over multi-valued ones: INCORRECT is returned at once,
        ' MULTIPLE_VALUES only after all 81 cells are seen.
        For i = LBound(puzzle) To UBound(puzzle)
            If puzzle(i).Keys.Count > 1 Then
                retval = MULTIPLE_VALUES
            ElseIf puzzle(i).Keys.Count = 0 Then
                Return INCORRECT
            End If
        Next

        Return retval
    End Function

    ' Duplicate a puzzle.  We find guesses from here
    Private Function duplicate(ByVal puzzle() As Hashtable) As Hashtable()
        Dim i As Integer
        Dim j As Integer
        Dim retval((UBound(puzzle) - LBound(puzzle))) As Hashtable

        ' Each cell's table is copied so a guess can change the copy without touching the
        ' candidates it was made from.
        For i = LBound(puzzle) To UBound(puzzle)
            retval(i) = New Hashtable
            For Each j In puzzle(i).Keys
                retval(i).Add(j, True)
            Next
        Next

        Return retval
    End Function

    ' Solve a bigger puzzle by a guess and reduce approach.
    ' We take a puzzle and loop applying two concepts to the whole
    ' puzzle.  (1) We reduce the puzzle until it won't reduce any
    ' further.  Reduce is defined above.  (2) Find a cell with
    ' multiple values.  Take the first value of that cell, apply
    ' it to the cell creating a version of the puzzle save that cell's
    ' value, reduce the whole puzzle, make a recursive call.
    ' The whole trick to this is that the difference between the puzzle
    ' and the copy falls exponentialy to zero. Otherwise this is an
    ' exponential version of puzzle because each recursive call calls
    ' itself for each possible value of that cell. Ouch.
    ' Note that right now it returns the first solution it finds.
    Private Function guess(ByVal puzzle() As Hashtable) As Hashtable()
        Dim KeyList As System.Collections.ICollection
        Dim EnumerateValues As System.Collections.IEnumerator
        Dim GuessValue, Col As Integer
        Dim ProphylacticCopy() As Hashtable
        Dim RemainingValue As Object

        ' Debug print puzzle before reduction.
        If DEBUG = True Then
            Console.WriteLine("BEFORE REDUCE:")
            Call printPuzzle(puzzle)
            Console.WriteLine("----")
        End If

        ' Reduce edits the Hashtables in place, so the caller's cells change too; callers here
        ' either pass a copy or replace their array with the result.
        Call reduce(puzzle)

        If DEBUG = True Then
            Console.WriteLine("AFTER REDUCE:")
            Call printPuzzle(puzzle)
            Console.WriteLine("----")
        End If

        ' Checking only after reduce is what lets CORRECT mean solved: if two related cells held
        ' the same single value, reduce would have emptied one of them, so a grid of single values
        ' left here has no conflicts.
        lastGuessResult = check(puzzle)
        If lastGuessResult <> MULTIPLE_VALUES Then
            Return puzzle
        End If

        ProphylacticCopy = duplicate(puzzle)

        ' Look for cells with multiple values
        For Col = LBound(ProphylacticCopy) To UBound(ProphylacticCopy)
            KeyList = ProphylacticCopy(Col).Keys
            If KeyList.Count > 1 Then

                ' Loop though possible values at cell
                While True
                    KeyList = ProphylacticCopy(Col).Keys

                    EnumerateValues = KeyList.GetEnumerator()
                    ' Hashtable keys come in no defined order, so the value tried first is not
                    ' necessarily the smallest.
                    EnumerateValues.MoveNext()

                    ' Copy out guess value because it can be removed
                    ' from the list...
                    GuessValue = EnumerateValues.Current
                    If DEBUG = True Then Console.WriteLine("Testing guess " & GuessValue & " at " & Col)

                    ' Eliminate all other possibilities for the value
                    ProphylacticCopy(Col) = New Hashtable
                    ProphylacticCopy(Col).Add(GuessValue, True)

                    ' Call self to see if puzzle can be solved
                    ' by using guessValue for the cell list in index Col
                    ProphylacticCopy = guess(ProphylacticCopy)

                    ' OK.  Really silly.  The guess could result in any
                    ' fo the 3 possibilities Correct, Multiple Values, or
                    ' Incorrect.
                    If lastGuessResult = CORRECT Then
                        ' The puzzle is correct, the last guess call is
                        ' the result passed up to the user.
                        Return ProphylacticCopy
                    ElseIf (lastGuessResult = MULTIPLE_VALUES) Then
                        ' We got multiple errors which should not happen
                        ' by design of the algorithm.
                        Throw New Exception("Logical error is guess routine.")
                    Else
                        ' The puzzle is incorrect.  The guess routine
                        ' got our puzzle with the wrong value in the
                        ' spot, so this value can not be in this spot.
                        ' Since the puzzle is only reduced if a value 
                        ' MUST be in a spot, if there are other possible
                        ' values for the spot (the case otherwise we would 
                        ' not be here), then we can delete the bad value
                        ' and try again.
                        If DEBUG = True Then Console.WriteLine("Deleting " & GuessValue & " at " & Col)
                        puzzle(Col).Remove(GuessValue)

                        ' Protection against infinate loop
                        If puzzle(Col).Keys.Count = 0 Then
                            If DEBUG = True Then Console.WriteLine("No valid values at " & Col)

                            ' This is bad.  The last guess returned
                            ' a legal result.  This means that the
                            ' only possible values in the spot have been
                            ' removed, so we return to the next previous
                            ' lowest level in the recursive call chain.
                            lastGuessResult = INCORRECT
                            ' An empty cell marks this branch as unsolvable; the caller sees
                            ' INCORRECT and drops its own guess.
                            Return puzzle
                        End If

                        If DEBUG = True Then
                            Console.Write("Remaining values at index:")
                            For Each RemainingValue In puzzle(Col).Keys
                                Console.Write(" " + RemainingValue.ToString())
                            Next
                            Console.WriteLine()
                        End If

                        ' Start over with the reduced puzzle
                        ProphylacticCopy = duplicate(puzzle)
                    End If
                End While
            End If
        Next

        ' No multiple cell values, so if it is incorrect, return
        ' nothing, check had it right the first time.
        lastGuessResult = INCORRECT
        Return puzzle
    End Function

    Sub Main()
        Dim puzzle() As Hashtable

        ' Must run before guess, since reduce reads NeighborMap.
        Call constructNeighborMap

        ' Read puzzle
        Try
            puzzle = readPuzzle()
        Catch e As Exception
            Console.WriteLine(e.ToString)
            Return
        End Try

        ' Solve it
        puzzle = guess(puzzle)

        ' Cell has incorrect data, puzzle is not solvable.
        If (lastGuessResult = INCORRECT) Then
            ' The grid is still printed; the cell left with no values shows as !.
            Console.WriteLine("Puzzle cannot be solved")
        End If

        Call printPuzzle(puzzle)
    End Sub

End Module
