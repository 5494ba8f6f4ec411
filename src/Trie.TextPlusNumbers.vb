Option Strict Off
Option Explicit On

Imports System.IO

Partial Module Trie

    ''' <summary>
    ''' Reads a tab-delimited file of a text and a number on each line (e.g. institutions and their
    ''' article counts) into a trie: each text is added to sText (with the pointer arrays) and its number
    ''' stored at the same position of iNumber; a text seen again adds its number. The first line is the
    ''' header, returned in sNotes. The arrays grow when they are full.
    ''' </summary>
    Public Sub ReadTextPlusNumbersIntoArrays(ByRef sFile As String, ByRef sNotes As String, ByRef sText() As String, ByRef iNumber() As Integer, ByRef iLessPtr() As Integer, ByRef iMorePtr() As Integer, ByRef iCount As Integer)
        Dim srIn As New StreamReader(sFile)
        Dim sLine As String, sData() As String, iPos As Integer
        sNotes = srIn.ReadLine
        sLine = srIn.ReadLine
        Do While sLine IsNot Nothing
            sData = sLine.Split(vbTab)
            If sData(0).Trim <> "" Then
                If iCount + 1 >= UBound(sText) Then
                    Dim iNewMax As Integer = 2 * UBound(sText) + 1
                    ReDim Preserve sText(iNewMax), iNumber(iNewMax), iLessPtr(iNewMax), iMorePtr(iNewMax)
                End If
                iPos = i_GetTriePositionForString(sData(0).Trim, sText, iLessPtr, iMorePtr, iCount, False)
                If UBound(sData) >= 1 Then iNumber(iPos) += CInt(Val(sData(1)))
            End If
            sLine = srIn.ReadLine
        Loop
        srIn.Close()
    End Sub

End Module
