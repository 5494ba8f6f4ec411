' Rejoins a tab-separated export whose records are broken across physical lines. The header is
' copied as is, a line whose first field is the next record number starts a new output line, and
' any other line is appended to the current one after a space, with output written as UTF-8.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports Microsoft.VisualBasic.FileIO.FileSystem
Imports System.IO
Imports System.Text
Imports System.Data.OleDb

Partial Module ResultsFilesProcessing

    '===================================================================================================
    Public Sub VelbenoProcessSentimentFormat(ByRef sInFile As String)
        Using swInFile As StreamReader = New StreamReader(sInFile, System.Text.Encoding.Default, True)
        Using swOutFile As StreamWriter = New StreamWriter(s_ChopFileNameExtension(sInFile) & "Out.txt", False, System.Text.Encoding.UTF8)
        Dim sLine As String = swInFile.ReadLine
        swOutFile.WriteLine(sLine)
        sLine = swInFile.ReadLine
        Do Until sLine Is Nothing
            ' Quotes are stripped before splitting, so a quoted first field such as "3" still
            ' parses as a number.
            sLine = sLine.Replace("""", "")
            Dim sA() As String = sLine.Split(CChar(vbTab))
            Dim iRecNum As Integer
            Try
                ' Val reads leading digits, so continuation text gives 0, which can never equal
                ' the expected number of 1 or more.
                iRecNum = CInt(Val(sA(0)))
            Catch excError As Exception
                iRecNum = 0
            End Try
            Dim iPrevRecNum As Integer
            If iRecNum = iPrevRecNum + 1 Then
                iPrevRecNum = iPrevRecNum + 1
                ' The line break comes before each record, which ends the header or the previous
                ' record, so the last record has no trailing newline.
                swOutFile.WriteLine()
                swOutFile.Write(sLine)
            Else
                swOutFile.Write(" " & sLine)
            End If
            sLine = swInFile.ReadLine
        Loop
        End Using
        End Using
    End Sub
    '===================================================================================================

End Module
