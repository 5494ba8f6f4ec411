' Keeps a random subset of the distinct values in one tab-separated column, writing the header
' plus each line whose value is in the subset. ReadColumnOfFileAndCountFreq collects the distinct
' terms and lookup tables, which i_GetTriePositionForString later uses to map each line's value
' back to a term slot. Random keys sorted by QuickSortDoubleViaIndex pick which slots survive.
Imports System.IO

Partial Module modBasicFileOperations

    Public Sub RandomlySelectNofColMEntriesAndCopyLines(ByRef sInFile As String, ByVal iColToCheck As Integer, ByVal iEntriesToSelect As Integer, ByRef sSaveFile As String)

        Const iMinExists As Integer = 0
        Dim i As Integer
        Dim iMaxItemsToFindInFile As Integer = 100000
        Dim sUniqueTerms(iMaxItemsToFindInFile) As String
        Dim iTermOffset(iMaxItemsToFindInFile) As Integer
        Dim iReturnTerms(iMaxItemsToFindInFile) As Integer
        Dim iInTermIndex(iMaxItemsToFindInFile) As Integer
        Dim iNumberOfTerms As Integer

        ReadColumnOfFileAndCountFreq(sInFile, iColToCheck, sUniqueTerms, iTermOffset, iReturnTerms, iInTermIndex, iNumberOfTerms, iMaxItemsToFindInFile)

        ' With no more distinct values than requested, every line qualifies, so the file is copied
        ' whole; File.Copy without overwrite fails if sSaveFile already exists.
        If iNumberOfTerms <= iEntriesToSelect Then
            File.Copy(sInFile, sSaveFile)
            Exit Sub
        End If

        Dim dRandom(iNumberOfTerms) As Double
        Dim iIndex(iNumberOfTerms) As Integer

        For i = 1 To iNumberOfTerms
            iIndex(i) = i
            dRandom(i) = Rnd() ' Random number between 0 and 1
        Next i

        ' Sorting random keys with their indices shuffles the term numbers; e.g. with 5 terms and
        ' 2 to select, terms at sorted positions 3 to 5 get iMinExists, leaving 2.
        QuickSortDoubleViaIndex(dRandom, iIndex, 1, iNumberOfTerms)
        For i = iEntriesToSelect + 1 To iNumberOfTerms
            iInTermIndex(iIndex(i)) = iMinExists
        Next i

        Dim oInStream As New StreamReader(sInFile)
        Dim oOutStream As New StreamWriter(sSaveFile)
        Dim sContentsOfLine As String
        Dim sContentsSplit() As String
        sContentsOfLine = oInStream.ReadLine
        If sContentsOfLine IsNot Nothing Then
            oOutStream.WriteLine(sContentsOfLine) ' Copy the header
            sContentsOfLine = oInStream.ReadLine()
        End If
        Do Until sContentsOfLine Is Nothing
            sContentsSplit = sContentsOfLine.Split(Microsoft.VisualBasic.vbTab)
            ' Lines too short to have the column are never written.
            If UBound(sContentsSplit) >= iColToCheck Then
                If iInTermIndex(i_GetTriePositionForString(sContentsSplit(iColToCheck), sUniqueTerms, iTermOffset, iReturnTerms, iNumberOfTerms, False)) <> iMinExists Then
                    oOutStream.WriteLine(sContentsOfLine)
                End If
            End If
            sContentsOfLine = oInStream.ReadLine()
        Loop
        oInStream.Close()
        oOutStream.Close()
    End Sub

End Module
