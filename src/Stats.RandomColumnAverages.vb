' Reads a tab-separated table of numbers, then writes one output line per column subset with a
' Spearman figure, passing each routine rows 1 to iRows and the final column index iLastCol.
' ReadTableOfNumbers fills the shared table first. The writer then covers single columns, every
' pair, 1000 random subsets per size from PickRandomNumbers, each leave-one-out set and finally
' all columns together. It updates LookBusyAgain before each stage.
Option Strict Off
Option Explicit On

Imports System.Math
Imports System.IO
Imports Microsoft.VisualBasic.DateAndTime

Partial Module Stats

    ''' <summary>
    ''' Candidate columns are iFirstCol to iLastCol - 1, so there are n = iLastCol - iFirstCol of
    ''' them, and the final column never enters a subset. Each output line holds the subset size,
    ''' the column list and the value to six decimals.
    ''' </summary>
    Public Sub RandomlyAverageColumnsAndCorrelate(ByRef sInFile As String, ByVal iFirstCol As Integer, ByVal fMissingValue As Double, ByRef sSaveFile As String, ByRef frmSearch As Search)

        Dim iRows As Integer
        Dim iLastCol As Integer
        Dim fScore(,) As Double
        ReadTableOfNumbers(sInFile, iFirstCol, iRows, iLastCol, fScore)

        Dim sgStatus As String = "Processing"
        LookBusyAgain(sgStatus, frmSearch, 0, iLastCol - iFirstCol)

        Dim i As Integer
        Dim j As Integer
        Dim k As Integer
        Dim swOutFile As New System.IO.StreamWriter(sSaveFile)
        swOutFile.WriteLine("Columns" & vbTab & "List" & vbTab & "Spearman")

        For i = iFirstCol To iLastCol - 1
            swOutFile.WriteLine("1" & vbTab & i & vbTab & Format(f_SpearmanCorrelationMatrix(fScore, 1, iRows, i, iLastCol, fMissingValue), "0.000000"))
        Next i

        sgStatus = "Processing"
        LookBusyAgain(sgStatus, frmSearch, 1, iLastCol - iFirstCol)

        Dim iColNumbers(1) As Integer
        For i = iFirstCol To iLastCol - 1
            iColNumbers(0) = i
            For j = i + 1 To iLastCol - 1
                iColNumbers(1) = j
                swOutFile.WriteLine("2" & vbTab & i & "," & j & vbTab & Format(f_SpearmanCorrelationMatrixAverage(fScore, 1, iRows, iColNumbers, iLastCol, fMissingValue), "0.000000"))
            Next j
        Next i

        ' Sampled sizes run from 3 to n - 2 because sizes n - 1 and n are listed exactly below;
        ' with n = 5 only size 3 is sampled, and with n below 5 none are. The draws are
        ' independent, so a subset can appear more than once.
        For m As Integer = 3 To iLastCol - iFirstCol - 2
            sgStatus = "Processing"
            LookBusyAgain(sgStatus, frmSearch, m, iLastCol - iFirstCol)
            ReDim iColNumbers(m - 1)
            For k = 1 To 1000
                PickRandomNumbers(m, iFirstCol, iLastCol - 1, iColNumbers)
                swOutFile.WriteLine(m & vbTab & s_listintegers(iColNumbers) & vbTab & Format(f_SpearmanCorrelationMatrixAverage(fScore, 1, iRows, iColNumbers, iLastCol, fMissingValue), "0.000000"))
            Next k
        Next m

        sgStatus = "Processing"
        LookBusyAgain(sgStatus, frmSearch, iLastCol - iFirstCol - 1, iLastCol - iFirstCol)
        ' Columns before i keep their offset from iFirstCol, and columns after i shift down one
        ' slot. With iFirstCol = 1, n = 5 and i = 3 the list is 1, 2, 4, 5, written as -3:1,2,4,5.
        ReDim iColNumbers(iLastCol - iFirstCol - 2)
        For i = iFirstCol To iLastCol - 1
            For j = iFirstCol To i - 1
                iColNumbers(j - iFirstCol) = j
            Next j
            For j = i + 1 To iLastCol - 1
                iColNumbers(j - iFirstCol - 1) = j
            Next
            swOutFile.WriteLine((iLastCol - iFirstCol - 1) & vbTab & (0 - i) & ":" & s_listintegers(iColNumbers) & vbTab & Format(f_SpearmanCorrelationMatrixAverage(fScore, 1, iRows, iColNumbers, iLastCol, fMissingValue), "0.000000"))
        Next i


        sgStatus = "Processing"
        LookBusyAgain(sgStatus, frmSearch, iLastCol - iFirstCol, iLastCol - iFirstCol)
        ReDim iColNumbers(iLastCol - iFirstCol - 1)
        For i = iFirstCol To iLastCol - 1
            iColNumbers(i - iFirstCol) = i
        Next i
        swOutFile.WriteLine((iLastCol - iFirstCol) & vbTab & "All:" & s_listintegers(iColNumbers) & vbTab & Format(f_SpearmanCorrelationMatrixAverage(fScore, 1, iRows, iColNumbers, iLastCol, fMissingValue), "0.000000"))
        swOutFile.Close()
    End Sub

    ''' <summary>
    ''' An empty array gives an empty string; otherwise the values are joined with commas and no
    ''' spaces.
    ''' </summary>
    Private Function s_ListIntegers(ByVal iNumber() As Integer) As String
        Select Case UBound(iNumber, 1)
            Case -1
                Return ("")
            Case 0
                Return (CStr(iNumber(0)))
            Case Else
                s_ListIntegers = iNumber(0)
                For i As Integer = 1 To UBound(iNumber, 1)
                    s_ListIntegers = s_ListIntegers & "," & iNumber(i)
                Next i
        End Select
    End Function

    ''' <summary>
    ''' Gives each offset 0 to iLast - iFirst a Rnd key and sorts the keys together with iPtrType,
    ''' so the first iNumberToPick offsets plus iFirst are distinct values in random order.
    ''' iNumberPicked must hold at least iNumberToPick slots, and iNumberToPick can't exceed iLast -
    ''' iFirst + 1.
    ''' </summary>
    Public Sub PickRandomNumbers(ByVal iNumberToPick As Integer, ByVal iFirst As Integer, ByVal iLast As Integer, ByRef iNumberPicked() As Integer)
        Dim i As Integer
        Dim j As Integer = iLast - iFirst
        Dim fInRandomOrder(j) As Double
        Dim iPtrType(j) As Integer
        For i = 0 To j
            iPtrType(i) = i
            fInRandomOrder(i) = Rnd()
        Next i
        Sort.QuickSortDoubleViaIndex(fInRandomOrder, iPtrType, 0, j)
        For i = 0 To iNumberToPick - 1
            iNumberPicked(i) = iFirst + iPtrType(i)
        Next i
    End Sub

    Private Function f_CorrelateListOfColsAverageWithOtherCol() As Double
    End Function

    ''' <summary>
    ''' iLastCol comes back as the column count minus one, which is the zero-based index of the
    ''' final column.
    ''' </summary>
    Public Sub ReadTableOfNumbers(ByRef sInFile As String, ByVal iFirstCol As Integer, ByRef iRows As Integer, ByRef iLastCol As Integer, ByRef fScore(,) As Double)
        iRows = i_CountLinesInFile(sInFile, False)
        iLastCol = i_CountColumnsInFile(sInFile, True, True) - 1
        ReDim fScore(iRows, iLastCol)
        Dim i As Integer
        Dim srInFile As New StreamReader(sInFile)
        Dim sLine As String = srInFile.ReadLine()
        ' The first line is discarded as a header.
        If sLine IsNot Nothing Then sLine = srInFile.ReadLine()
        iRows = 0
        Do While sLine IsNot Nothing
            Dim sData() As String = sLine.Split(CChar(vbTab))
            ' Lines with fewer than two fields are skipped without taking a row number, so data
            ' fills rows 1 to iRows and row 0 stays unused. Val turns a non-numeric field into 0.
            If Not UBound(sData, 1) < 1 Then
                iRows += 1
                For i = iFirstCol To UBound(sData, 1)
                    fScore(iRows, i) = Val(sData(i))
                Next i
            End If
            sLine = srInFile.ReadLine()
        Loop
        srInFile.Close()
    End Sub
End Module
