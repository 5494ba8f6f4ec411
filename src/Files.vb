Option Strict Off
Option Explicit On

Imports System.IO

''' <summary>
''' Reading simple tab-separated files into arrays.
''' </summary>
Partial Module Files

    ''' <summary>
    ''' Reads a file whose first line is a header, kept in sNotes, and whose other lines are a text,
    ''' a tab and a number, such as an institution and its article count. Each text goes into the
    ''' trie sText / iLessPtr / iMorePtr (iCount texts, from index 1) and its number into iNumber at
    ''' the same position; the arrays grow when needed. A text that appears twice keeps its last
    ''' number.
    ''' </summary>
    Public Sub ReadTextPlusNumbersIntoArrays(ByRef sFile As String, ByRef sNotes As String, ByRef sText() As String, ByRef iNumber() As Integer, ByRef iLessPtr() As Integer, ByRef iMorePtr() As Integer, ByRef iCount As Integer)
        Dim sLine As String
        Dim sFields() As String
        Dim iPos As Integer

        iCount = 0
        Using srFile As New StreamReader(sFile)
            sNotes = srFile.ReadLine
            If sNotes Is Nothing Then sNotes = ""
            sLine = srFile.ReadLine
            Do While sLine IsNot Nothing
                sFields = sLine.Split(ControlChars.Tab)
                If UBound(sFields) >= 1 AndAlso sFields(0).Trim <> "" Then
                    If iCount + 1 >= UBound(sText) Then
                        ReDim Preserve sText(iCount * 2 + 10), iNumber(iCount * 2 + 10), iLessPtr(iCount * 2 + 10), iMorePtr(iCount * 2 + 10)
                    End If
                    iPos = i_GetTriePositionForString(sFields(0).Trim, sText, iLessPtr, iMorePtr, iCount, False)
                    iNumber(iPos) = CInt(Val(sFields(1)))
                End If
                sLine = srFile.ReadLine
            Loop
        End Using
    End Sub

End Module
