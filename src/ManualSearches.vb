''' <summary>
''' Turns a tab-separated list of search queries into either a framed HTML page of search links or a
''' plain text list of search URLs. Each query is placed between a prefix and a suffix taken from
''' two text boxes, which the engine drop-down fills in. The web page button first writes a frameset
''' file and then writes the list page it points to. In that frameset, the left frame loads the link
''' list and the right frame, named results, receives each clicked link. Both buttons read the same
''' source format: queries sit in the first tab column, separated by pipes, and blank lines are
''' skipped.
''' </summary>
Public Class ManualSearches

    ''' <summary>
    ''' Creates or overwrites the named file, writes the frameset into it through the stream
    ''' overload, then closes it.
    ''' </summary>
    Sub WriteFrameset(ByRef sFilename As String, ByRef sTitle As String, ByRef sFrameListPage As String)
        Dim swOut As New IO.StreamWriter(sFilename)
        Me.WriteFrameset(swOut, sTitle, sFrameListPage)
        swOut.Close()
    End Sub

    Sub WriteFrameset(ByRef swOut As IO.StreamWriter, ByRef sTitle As String, ByRef sFrameListPage As String)
        ' The 20%/80% split puts the link list on the left. The right frame's name must match the
        ' target attribute on the list page's links, or clicked searches will not load into it.
        swOut.WriteLine("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01 Frameset//EN""" & _
         "   ""http://www.w3.org/TR/html4/frameset.dtd"">" & vbCrLf & _
         "<HTML>" & vbCrLf & _
         "<HEAD>" & vbCrLf & _
         "<TITLE>" & sTitle & "</TITLE>" & vbCrLf & _
         "</HEAD>" & vbCrLf & _
         "<FRAMESET cols=""20%, 80%"">" & vbCrLf & "  <FRAME src=""" & sFrameListPage & """>" & vbCrLf & _
         "  <FRAME name =""results"">" & vbCrLf & _
         "</FRAMESET>" & vbCrLf & _
         "</HTML>" & vbCrLf)
    End Sub

    Sub WriteWebPageStart(ByRef swOut As IO.StreamWriter)
        swOut.WriteLine("<!DOCTYPE HTML PUBLIC ""-//W3C//DTD HTML 4.01 Transitional//EN"">" & vbCrLf & _
            "<html>" & vbCrLf & _
            "<head></head>" & vbCrLf & _
            "<body><p>" & vbCrLf)


    End Sub
    Private Sub cmdWebPage_Click(sender As Object, e As EventArgs) Handles cmdWebPage.Click
        ' This first pass over the source only decides whether any line holds a pipe. If one does,
        ' each source line's group of links is followed by a horizontal rule in the second pass.
        Dim bUseURL As Boolean = False
        Dim swIn As New IO.StreamReader(txtSource.Text)
        Dim sLine As String = swIn.ReadLine
        Do Until sLine Is Nothing
            If sLine.IndexOf("|") > 0 Then
                bUseURL = True
            End If
            sLine = swIn.ReadLine
        Loop
        swIn.Close()
        Application.DoEvents()

        Dim swOut As New IO.StreamWriter(txtTargetMain.Text)
        ' Only the file name after the last backslash is used as the frame source, so the list
        ' page must sit in the same folder as the frameset file. With no backslash, LastIndexOf
        ' gives -1, so +1 keeps the whole text.
        Me.WriteFrameset(swOut, "Manual Queries " & cboSearchEngine.Text, txtTargetList.Text.Substring(txtTargetList.Text.LastIndexOf("\") + 1))
        swOut.Close()
        Application.DoEvents()

        swIn = New IO.StreamReader(txtSource.Text)
        ' If the list file cannot be opened, the reader is closed before the error is rethrown, so
        ' the source file is not left open.
        Try
            swOut = New IO.StreamWriter(txtTargetList.Text)
        Catch
            swIn.Close()
            Throw
        End Try
        Me.WriteWebPageStart(swOut)
        sLine = swIn.ReadLine
        Do While Not sLine Is Nothing
            If Not sLine = "" Then
                Dim saLine As String() = sLine.Split(vbTab)
                Dim saQueries As String() = saLine(0).Split("|")
                For Each sQuery In saQueries
                    ' The empty check matters: IndexOf of an empty string returns 0, which would
                    ' cut every query to nothing. Otherwise the query is cut at the first match;
                    ' for example, ignore text " site:" turns "cats site:x" into "cats".
                    If Not txtIgnoreQuery.Text = "" Then
                        If (Not sQuery.IndexOf(txtIgnoreQuery.Text) < 0) Then
                            sQuery = sQuery.Substring(0, sQuery.IndexOf(txtIgnoreQuery.Text))
                        End If
                    End If

                    ' Any double quotes left after encoding become %22 so they cannot end the href
                    ' attribute early. The visible link text is HTML-encoded separately from the
                    ' URL.
                    swOut.WriteLine("<a href=""" & txtURLBeforeQuery.Text & _
                                    s_URLEncode(sQuery).Replace("""", "%22") & _
                                    txtURLAfterQuery.Text & """ target=""results"">" & System.Net.WebUtility.HtmlEncode(sQuery) & _
                                    "</a><br>")
                Next
                If bUseURL = True Then
                    swOut.WriteLine("<hr>")
                End If
            End If
            sLine = swIn.ReadLine
        Loop
        swOut.WriteLine("</p></body></html>")
        swIn.Close()
        swOut.Close()
        MsgBox("Done")
    End Sub

    Private Sub cboSearchEngine_SelectedIndexChanged(sender As Object, e As EventArgs) Handles cboSearchEngine.SelectedIndexChanged
        ' Each case sets the text placed before and after the encoded query, so the final URL is
        ' prefix, encoded query, then suffix. An unlisted choice clears both boxes.
        Select Case cboSearchEngine.Text
            Case "Bing"
                txtURLBeforeQuery.Text = "http://www.bing.com/search?q="
                txtURLAfterQuery.Text = ""
            Case "Microsoft Academic"
                txtURLBeforeQuery.Text = "http://academic.research.microsoft.com/Search?query="
                txtURLAfterQuery.Text = ""
            Case "Google"
                txtURLBeforeQuery.Text = "http://www.google.co.uk/#sclient=psy&hl=en&source=hp&q="
                txtURLAfterQuery.Text = ""
            Case "Google Scholar"
                txtURLBeforeQuery.Text = "http://scholar.google.co.uk/scholar?q="
                txtURLAfterQuery.Text = "&hl=en&btnG=Search&as_sdt=1%2C5&as_sdtp=on"
            Case "Google Books"
                txtURLBeforeQuery.Text = "https://www.google.com/search?q="
                txtURLAfterQuery.Text = "&btnG=Search+Books&tbm=bks&tbo=1"
            Case "Google Blogs"
                txtURLBeforeQuery.Text = "https://www.google.com/search?tbm=blg&hl=en&source=hp&biw=1145&bih=951&q="
                txtURLAfterQuery.Text = "&gbv=2&oq=jdoe&aq=f&aqi=g10&aql=&gs_l=blog-hp.12..0l10.1023.5182.0.7032.9.8.0.1.1.0.107.623.5j2.7.0...0.0.2Z3DUPw_B_U"
            Case "Yahoo"
                txtURLBeforeQuery.Text = "http://search.yahoo.com/search?p="
                txtURLAfterQuery.Text = ""
            Case Else
                txtURLBeforeQuery.Text = ""
                txtURLAfterQuery.Text = ""
        End Select

    End Sub

    Private Sub cmdMakeSearchURLList_Click(sender As Object, e As EventArgs) Handles cmdMakeSearchURLList.Click
        Dim bUseURL As Boolean
        Dim swIn As New IO.StreamReader(txtSource.Text)
        Dim swOut As IO.StreamWriter
        Try
            swOut = New IO.StreamWriter(txtTargetText.Text)
        Catch
            swIn.Close()
            Throw
        End Try

        Dim sLine As String = swIn.ReadLine
        Do Until sLine Is Nothing
            If Not sLine = "" Then
                Dim saLine As String() = sLine.Split(vbTab)
                Dim saQueries As String() = saLine(0).Split("|")
                For Each sQuery In saQueries
                    If Not txtIgnoreQuery.Text = "" Then
                        If (Not sQuery.IndexOf(txtIgnoreQuery.Text) < 0) Then
                            sQuery = sQuery.Substring(0, sQuery.IndexOf(txtIgnoreQuery.Text))
                        End If
                    End If

                    ' Writes one output line per query: the full URL, a tab, then the whole
                    ' unsplit first column. So a first column of "a|b" yields two lines, both
                    ' ending in "a|b".
                    swOut.WriteLine(txtURLBeforeQuery.Text & _
                                    s_URLEncode(sQuery).Replace("""", "%22") & _
                                    txtURLAfterQuery.Text & vbTab & saLine(0))
                Next
                If bUseURL = True Then
                    swOut.WriteLine("<hr>")
                End If
            End If
            sLine = swIn.ReadLine
        Loop
        swIn.Close()
        swOut.Close()
        MsgBox("Done")

    End Sub

    Private Sub ManualSearches_Load(sender As Object, e As EventArgs) Handles MyBase.Load

    End Sub
End Class
