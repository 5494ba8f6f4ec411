' Turns journal article XML into plain-text files and tab-separated summaries, and measures how
' the length of each top-level section changes between two versions of an article.
' F1000ResearchCompareArticleVersions uses ExtractXmlDocumentSectionLengthsAndTitles on both
' versions and emits "title|old|new|" triples. CompareArticleVersionsStats reads triples in that
' format from one column of a tab-separated file, standardises the titles and writes one
' statistics row per distinct title. Both section walks jump from a section's opening tag to its
' own closing tag with the tag-pair matchers, so nested subsections are counted inside their
' parent. The text conversion filters articles by version, type and review count taken from the
' publication status note, and passes every extracted piece through F1000ResearchCleanXmlToText.
Option Strict Off
Option Explicit On
Imports VB = Microsoft.VisualBasic
Imports System.Windows.Forms
Imports System.Text.RegularExpressions
Imports System.IO

Partial Module PageScraping

	Private fn As String

	''' <summary>
	''' Gathers every "title|old|new" triple from rows whose type column equals sType, sorts the
	''' triples by title id, and writes median, mean, 95% bounds, standard deviation and proportion
	''' changed of the relative length change for each title.
	''' </summary>
	Public Sub CompareArticleVersionsStats(ByRef sFileName As String, ByVal iTypeCol As Integer, ByRef sType As String, ByVal iListCol As Integer, ByRef sStatsFileName As String)

		'Each row in the source file represents an article
		Dim p As Integer 'Pointer

		' Entries are stored from index 1, so at most 1,000,000 section triples can be held across
		' the whole input file.
		Dim iMaxTitles As Integer = 1000000
		Dim iTitleNumber(iMaxTitles) As Integer
		Dim iLCN1(iMaxTitles) As Integer 'Least current version length
		Dim iCVN1(iMaxTitles) As Integer 'Current version length
		Dim iTitlesChanged As Integer

		' These arrays are passed to the Trie lookup together; sLink is later indexed by the
		' returned position to write the title text.
		Dim iMaxLinks As Integer = 10000
		Dim sLink(iMaxLinks) As String
		Dim iHashTableLink As Integer = 0
		Dim iNextLink(iMaxLinks) As Integer
		Dim iPrevLink(iMaxLinks) As Integer
		Dim iTriePosition As Integer

		Dim objStreamReader As StreamReader
		objStreamReader = New StreamReader(sFileName) 'Open the file for reading

		Dim j() As String
		Dim Sections() As String
		' The first line is a header and is never parsed; an empty file leaves sData as Nothing
		' and skips the loop.
		Dim sData As String = objStreamReader.ReadLine 'Read header line
		If Not sData Is Nothing Then sData = objStreamReader.ReadLine 'Read first line of data
		Do While Not sData Is Nothing
			'Determine whether the publication is of the selected type
			j = sData.Split(vbTab)
			' Rows with too few tab-separated fields to reach the list column are ignored.
			If UBound(j) >= iListCol Then
				If j(iTypeCol) = sType Then
					' Lists of two characters or fewer hold no complete triple and are skipped.
					If j(iListCol).Length > 2 Then
						Sections = j(iListCol).Split("|")
						' The list ends with "|", so "method|100|150|" splits into 4 parts (UBound
						' 3) and p takes only the value 0; a trailing partial triple is never
						' read.
						For p = 0 To UBound(Sections) - 2 Step 3
							StandardiseSectionTitle(Sections(p))
							' Equal standardised titles get the same position, which serves as the
							' title id that the grouping below compares.
							iTriePosition = Trie.i_GetTriePositionForString(Sections(p), sLink, iNextLink, iPrevLink, iHashTableLink, False)
							iTitlesChanged = iTitlesChanged + 1
							iTitleNumber(iTitlesChanged) = iTriePosition
							' An empty length field leaves the stored length at 0.
							If Sections(p + 1).Length > 0 Then iLCN1(iTitlesChanged) = Val(Sections(p + 1))
							If Sections(p + 2).Length > 0 Then iCVN1(iTitlesChanged) = Val(Sections(p + 2))
						Next p
					End If
				End If
			End If

			sData = objStreamReader.ReadLine()
		Loop
		objStreamReader.Close()

		' iTitleRecd starts as the identity order 1..n, and the sort reorders it so equal title
		' ids become adjacent without moving the length arrays.
		Dim iTitleRecd(iTitlesChanged) As Integer
		For p = 1 To iTitlesChanged
			iTitleRecd(p) = p
		Next
		Sort.QuickSortNumbersViaIndex(iTitleNumber, iTitleRecd, 1, iTitlesChanged)

		Dim dChange(iTitlesChanged) As Double
		Dim [iN] As Integer

		Dim objStreamWriter As StreamWriter
		objStreamWriter = New StreamWriter(sStatsFileName)
		objStreamWriter.WriteLine("Title" & vbTab & "Papers" & vbTab & "MedianChange" & vbTab & "MeanChange" & vbTab & "L95" & vbTab & "U95" & vbTab & "StdDev" & vbTab & "ProportionChanged")
		' With no matching triples the output holds only the header row.
		If iTitlesChanged = 0 Then
			objStreamWriter.Close()
			Exit Sub
		End If

		Dim dMedian, dMean, L95, U95, dStdDev, dProportionChanged As Double
		Dim iChanges As Integer

		' The first sorted record opens the first group, so the loop below starts at 2.
		p = 1
		[iN] = 1
		' This is the change relative to the mean of the two lengths. For example, 100 to 150
		' gives 2*50/250 = 0.4. The range runs from -2 (the current length is 0) to +2 (the
		' earlier length is 0). Two zero lengths give 0, no change.
		If iCVN1(iTitleRecd(p)) + iLCN1(iTitleRecd(p)) = 0 Then dChange([iN]) = 0 Else dChange([iN]) = 2 * (iCVN1(iTitleRecd(p)) - iLCN1(iTitleRecd(p))) / (iCVN1(iTitleRecd(p)) + iLCN1(iTitleRecd(p)))
		' A record counts as changed when its two lengths differ, including a section that appears
		' in only one version.
		If iCVN1(iTitleRecd(p)) <> iLCN1(iTitleRecd(p)) Then iChanges = iChanges + 1

		For p = 2 To iTitlesChanged
			' A new title id closes the previous group, so its statistics are written before the
			' counters restart.
			If iTitleNumber(iTitleRecd(p)) <> iTitleNumber(iTitleRecd(p - 1)) Then
				dMedian = Stats.f_Median(dChange, [iN])
				dMean = Stats.f_SampleMean(dChange, 1, [iN])
				dStdDev = Stats.f_SampleStandardDeviation(dChange, dMean, 1, [iN])
				Stats.ConfidenceInterval(dMean, dStdDev, [iN], L95, U95)
				' For example, 3 changed records out of 4 in a group give 0.75.
				dProportionChanged = iChanges / [iN]
				objStreamWriter.WriteLine(sLink(iTitleNumber(iTitleRecd(p - 1))) & vbTab & [iN] & vbTab & Format(dMedian, "0.000000") & vbTab & Format(dMean, "0.000000") & vbTab & Format(L95, "0.000000") & vbTab & Format(U95, "0.000000") & vbTab & Format(dStdDev, "0.000000") & vbTab & Format(dProportionChanged, "0.000000"))

				' dChange is refilled from index 1 for the next group; values past iN from a
				' larger earlier group are left in place, and the statistics are passed the count
				' iN.
				[iN] = 0
				iChanges = 0
			End If
			[iN] = [iN] + 1
			If iCVN1(iTitleRecd(p)) + iLCN1(iTitleRecd(p)) = 0 Then dChange([iN]) = 0 Else dChange([iN]) = 2 * (iCVN1(iTitleRecd(p)) - iLCN1(iTitleRecd(p))) / (iCVN1(iTitleRecd(p)) + iLCN1(iTitleRecd(p)))
			If iCVN1(iTitleRecd(p)) <> iLCN1(iTitleRecd(p)) Then iChanges = iChanges + 1
		Next p

		' The last group never meets a title boundary inside the loop, so it is written here.
		dMedian = Stats.f_Median(dChange, [iN])
		dMean = Stats.f_SampleMean(dChange, 1, [iN])
		dStdDev = Stats.f_SampleStandardDeviation(dChange, dMean, 1, [iN])
		Stats.ConfidenceInterval(dMean, dStdDev, [iN], L95, U95)
		dProportionChanged = iChanges / [iN]
		objStreamWriter.WriteLine(sLink(iTitleNumber(iTitleRecd(iTitlesChanged))) & vbTab & [iN] & vbTab & Format(dMedian, "0.000000") & vbTab & Format(dMean, "0.000000") & vbTab & Format(L95, "0.000000") & vbTab & Format(U95, "0.000000") & vbTab & Format(dStdDev, "0.000000") & vbTab & Format(dProportionChanged, "0.000000"))

		objStreamWriter.Close()

	End Sub

	''' <summary>
	''' Reduces variants of a section title to one form: lower case, "&amp;amp;" as "and", one
	''' trailing "s" removed, "materials and methods" mapped to "method", and a leading single-digit
	''' number and its space dropped.
	''' </summary>
	Public Sub StandardiseSectionTitle(ByRef sSectionTitle As String)

		sSectionTitle = sSectionTitle.ToLower
		If sSectionTitle.IndexOf("&amp;") >= 0 Then
			sSectionTitle = sSectionTitle.Replace("&amp;", "and")
		End If
		If sSectionTitle.Length > 0 Then
			' Only one final "s" is removed, so "results" becomes "result" and "methods" becomes
			' "method".
			If sSectionTitle.Substring(sSectionTitle.Length - 1) = "s" Then
				sSectionTitle = sSectionTitle.Substring(0, sSectionTitle.Length - 1)
			End If
			' The plural was already cut above, so "materials and methods" arrives here as
			' "materials and method".
			Select Case sSectionTitle
				Case "materials and method"
					sSectionTitle = "method"
			End Select
			' For example "2 result" loses "2 " and becomes "result"; a leading "0 " stays because
			' Val gives 0.
			If sSectionTitle.IndexOf(" ") = 1 Then
				Try
					If Val(sSectionTitle.Substring(0, 1)) > 0 Then
						sSectionTitle = sSectionTitle.Substring(2)
					End If
				Catch ex As Exception
				End Try
			End If
		End If

	End Sub

	''' <summary>
	''' Builds sChanges as "title|length1|length2|" for each section, with 0 for a section absent
	''' from one version, and returns the article type of version 1.
	''' </summary>
	Public Sub F1000ResearchCompareArticleVersions(ByRef sVersion1File As String, ByRef sVersion2File As String, ByRef sVersion1ArticleType As String, ByRef sChanges As String)

		sChanges = ""
		Dim sVersion1XML As String = s_ReadFile(sVersion1File)
		Dim sVersion2XML As String = s_ReadFile(sVersion2File)
		Dim sSectionTitle1(), sSectionTitle2() As String
		Dim iSectionLength1(), iSectionLength2() As Integer
		Dim iSectionCount1, iSectionCount2 As Integer
		ExtractXmlDocumentSectionLengthsAndTitles(sVersion1XML, sSectionTitle1, iSectionLength1, iSectionCount1)
		ExtractXmlDocumentSectionLengthsAndTitles(sVersion2XML, sSectionTitle2, iSectionLength2, iSectionCount2)
		' The article type is taken from the first article-type attribute in the version 1 XML.
		sVersion1ArticleType = s_TextInMiddle(sVersion1XML, "article-type=""", """")

		Dim p, pp As Integer 'Pointers
		Dim i As Integer

		' Each version 1 title is matched against the first version 2 section with exactly the
		' same text; titles are not standardised here.
		For p = 1 To iSectionCount1
			i = 0
			For pp = 1 To iSectionCount2
				If sSectionTitle1(p) = sSectionTitle2(pp) Then
					i = pp
					Exit For
				End If
			Next
			If i > 0 Then
				sChanges = sChanges & sSectionTitle1(p) & "|" & iSectionLength1(p) & "|" & iSectionLength2(i) & "|"
				' Zeroing the matched length keeps that section out of the second pass; a repeated
				' version 1 title finds the same section again and now reports 0.
				iSectionLength2(i) = 0
			Else
				sChanges = sChanges & sSectionTitle1(p) & "|" & iSectionLength1(p) & "|0|"
			End If
		Next

		' Version 2 sections still holding a positive length had no version 1 match, so they are
		' reported as new with an old length of 0.
		For p = 1 To iSectionCount2
			If iSectionLength2(p) > 0 Then
				sChanges = sChanges & sSectionTitle2(p) & "|0|" & iSectionLength2(p) & "|"
			End If
		Next

	End Sub

	''' <summary>
	''' Fills slot 1 with the abstract and later slots with each top-level body section's title and
	''' character span; iSectionCount ends as the number of filled slots.
	''' </summary>
	Public Sub ExtractXmlDocumentSectionLengthsAndTitles(ByRef sXML As String, ByRef sSectionTitle() As String, ByRef iSectionLength() As Integer, ByRef iSectionCount As Integer)

	'Intended for counting words in intro, method, results and discussion
	'We just find the section title and the positions of the next section after it starts, ignoring any subsections
		Dim iNextSecPos, iNextSec2Pos, iBodyPos As Integer

		' Every section tag in the document is counted, nested ones included, so the arrays always
		' have room for the abstract plus all top-level sections.
		iSectionCount = i_CountMatchingStringsInString(sXML, "<sec>") + i_CountMatchingStringsInString(sXML, "<sec ")
		' A document with no section tags returns a count of 0, with no abstract and with the
		' arrays left unallocated.
		If iSectionCount < 1 Then
			Exit Sub
		End If
		ReDim sSectionTitle(iSectionCount + 1)
		ReDim iSectionLength(iSectionCount + 1)
		sSectionTitle(1) = "Abstract"
		' Lengths are character counts of the raw text, markup included, not word counts.
		iSectionLength(1) = s_TextInMiddle(sXML, "<meta name=""citation_abstract"" content=""", """>").Length
		iSectionCount = 1
		' When the citation meta tag gives nothing, the abstract element's content is measured
		' instead.
		If iSectionLength(iSectionCount) = 0 Then iSectionLength(iSectionCount) = s_TextInMiddle(sXML, "<abstract>", "</abstract>").Length

		iBodyPos = sXML.IndexOf("<body>")
		If iBodyPos < 0 Then Exit Sub

		Do
				iNextSecPos = sXML.IndexOf("<sec>", iBodyPos)
				iNextSec2Pos = sXML.IndexOf("<sec ", iBodyPos)
				' The earlier of the two opening forms, "<sec>" or "<sec " with attributes, is
				' taken.
				If iNextSec2Pos > 0 AndAlso (iNextSec2Pos < iNextSecPos OrElse iNextSecPos < 0) Then iNextSecPos = iNextSec2Pos
				If iNextSecPos < 0 Then Exit Sub

				' The search starts 4 characters in, past "<sec", so the section's own opening tag
				' is not counted as a nested one; the result is the index of its matching
				' "</sec>".
				iBodyPos = i_FindTagEndSkippingTagPairs_TwoStartTags(sXML, "<sec>", "<sec ", "</sec>", iNextSecPos + 4)
				' The next search starts from this closing tag, which skips every subsection
				' inside the section just measured.
				If iBodyPos < 0 Then Exit Sub

				iSectionCount = iSectionCount + 1
				' The title is the first title element between the section's start and its closing
				' tag.
				sSectionTitle(iSectionCount) = s_TextInMiddle(sXML, "<title>", "</title>", iNextSecPos, iBodyPos)
				StripLfCrTab(sSectionTitle(iSectionCount))
				StripMultipleSpaces(sSectionTitle(iSectionCount))
				sSectionTitle(iSectionCount) = sSectionTitle(iSectionCount).Trim
				' For example, a section opening at index 1000 whose closing tag is at 1505 gets
				' length 500.
				iSectionLength(iSectionCount) = iBodyPos - iNextSecPos - 5
		Loop

	End Sub

	''' <summary>
	''' Returns the index where the matching end tag starts, not the position after it, or -1 when
	''' the end tags run out; iLevel counts start tags opened since iSearchStartPos.
	''' </summary>
	Public Function i_FindTagEndSkippingTagPairs(ByRef sXML As String, ByRef sTagStart As String, ByRef sTagEnd As String, ByVal iSearchStartPos As Integer) As Integer
		'Find the position after the end of a certain type of tag, while allowing for repeats of the tag inside and not searching after the end of the document

		Dim iPos, iNextEndTag, iNextStartTag, iLevel As Integer

		Do
				iNextStartTag = sXML.IndexOf(sTagStart, iSearchStartPos)
				iNextEndTag = sXML.IndexOf(sTagEnd, iSearchStartPos)
				If iNextEndTag < 0 Then
					iPos = -1
					Exit Do
				End If
				' With no further start tag, any remaining end tag comes first.
				If iNextStartTag < 0 Then
					iNextStartTag = sXML.Length
				End If
				' For "<sec>a</sec>b</sec>" searched from the beginning, the inner pair raises
				' iLevel to 1 and lowers it to 0, and the index of the second "</sec>" is
				' returned.
				If iNextEndTag < iNextStartTag Then
					If iLevel = 0 Then
						iPos = iNextEndTag
						Exit Do
					End If
					iLevel = iLevel - 1
					iSearchStartPos = iNextEndTag + sTagEnd.Length
				Else
					iLevel = iLevel + 1
					iSearchStartPos = iNextStartTag + sTagStart.Length
				End If
		Loop

		Return iPos

	End Function

	''' <summary>
	''' Same level counting as i_FindTagEndSkippingTagPairs, but either of two start tag forms opens
	''' a nested level.
	''' </summary>
	Public Function i_FindTagEndSkippingTagPairs_TwoStartTags(ByRef sXML As String, ByRef sTagStart1 As String, ByRef sTagStart2 As String, ByRef sTagEnd As String, ByVal iSearchStartPos As Integer) As Integer
		'Find the position after the end of a certain type of tag, while allowing for repeats of the tag inside

		Dim iPos, iNextEndTag, iNextStartTag1, iNextStartTag2, iLevel As Integer

		Do
				iNextStartTag1 = sXML.IndexOf(sTagStart1, iSearchStartPos)
				iNextStartTag2 = sXML.IndexOf(sTagStart2, iSearchStartPos)
				' The nearer of the two start forms is used as the next opening.
				If iNextStartTag2 >= 0 AndAlso (iNextStartTag2 < iNextStartTag1 OrElse iNextStartTag1 < 0) Then iNextStartTag1 = iNextStartTag2
				iNextEndTag = sXML.IndexOf(sTagEnd, iSearchStartPos)
				If iNextEndTag < 0 Then
					iPos = -1
					Exit Do
				End If
				If iNextStartTag1 < 0 Then
					iNextStartTag1 = sXML.Length
				End If
				If iNextEndTag < iNextStartTag1 Then
					If iLevel = 0 Then
						iPos = iNextEndTag
						Exit Do
					End If
					iLevel = iLevel - 1
					iSearchStartPos = iNextEndTag + sTagEnd.Length
				Else
					iLevel = iLevel + 1
					iSearchStartPos = iNextStartTag1 + sTagStart1.Length
				End If
		Loop

		Return iPos

	End Function

	''' <summary>
	''' Writes one summary row per XML file in the folder and saves the article text into a "text"
	''' subfolder for files that pass the filters.
	''' </summary>
	Public Sub F1000ResearchConvertXMLToText(ByRef sFolder As String, ByRef sSaveFileName As String, ByRef frmSearch As Search)

	'Convert the XML files in the specified folder to text

		Dim objStreamWriter As StreamWriter
		Dim i As Integer
		Dim sTextFolder As String = sFolder & "\text"

		If Directory.Exists(sTextFolder) = False Then
			Directory.CreateDirectory(sTextFolder)
		End If
		sTextFolder = sTextFolder & "\"

		Dim sDoi, sArticleVersion, sUrl, sTitle, sArticleType As String
		Dim iApproved, iReservations, iNotApproved As Integer
		Dim bTextSaved As Boolean
		Dim sTextFile As String

		objStreamWriter = New StreamWriter(sSaveFileName, False, System.Text.Encoding.UTF8)
		objStreamWriter.WriteLine("Filename" & vbTab & "Doi" & vbTab & "ArticleVersion" & vbTab & "Approved" & vbTab & "Reservations" & vbTab & "Not approved" & vbTab & "URL" & vbTab & "Type" & vbTab & "Text saved" & vbTab & "Title")
		Dim sFile() As String = System.IO.Directory.GetFiles(sFolder, "*.xml")

		For i = 0 To UBound(sFile)
			sTextFile = sTextFolder & s_FileNameOfFileWithoutExtension(sFile(i)) & ".txt"
			' Only version 1 research articles with at least 2 reviews get a text file; the others
			' still get a summary row with "Text saved" False.
			F1000ResearchConvertXMLToPlainText(sFile(i), sDoi, sArticleVersion, sUrl, sTitle, sArticleType, iApproved, iReservations, iNotApproved, bTextSaved, True, True, 2, sTextFile)

			LookBusyDoingArray(i, sFile, frmSearch)
			' The reused output variables cannot carry over from an earlier file, because the
			' callee sets each of them before any early return.
			objStreamWriter.WriteLine(sFile(i) & vbTab & sDoi & vbTab & sArticleVersion & vbTab & iApproved & vbTab & iReservations & vbTab & iNotApproved & vbTab & sUrl & vbTab & sArticleType & vbTab & bTextSaved & vbTab & sTitle)
		Next i
		objStreamWriter.Close()

	End Sub

	''' <summary>
	''' Reads metadata and review counts from one XML file and, when the filters pass, writes the
	''' title, abstract and each kept top-level section as cleaned text to sTextFile.
	''' </summary>
	Public Sub F1000ResearchConvertXMLToPlainText(ByRef sXmlFile As String, ByRef sDoi As String, ByRef sArticleVersion As String, ByRef sURL As String, ByRef sTitle As String, ByRef sArticleType As String, ByRef iApproved As Integer, ByRef iReservations As Integer, ByRef iNotApproved As Integer, ByRef bTextSaved As Boolean, ByVal bOnlySaveV1 As Boolean, ByVal bOnlySaveResearchArticle As Boolean, ByVal iReviewsToSaveMin As Integer, ByRef sTextFile As String)
		Dim sXML, sAbstract, sData As String
		Dim iReviews As Integer
		Dim objStreamWriter As StreamWriter

		'Read the file
		sXML = s_ReadFile(sXmlFile)
		' Reset first so every early return below reports that no text was saved.
		bTextSaved = False

		sDoi = s_TextInMiddle(sXML, "<article-id pub-id-type=""doi"">", "</article-id>")
		sArticleVersion = s_TextInMiddle(sXML, "<fn-group content-type=""pub-status"">", "</fn-group>")
		sURL = s_TextInMiddle(sXML, "<self-uri content-type=""pdf"" xlink:href=""", """/>")
		F1000ResearchCleanXmlToText(sArticleVersion)
		sArticleType = s_TextInMiddle(sXML, "article-type=""", """")
		sTitle = s_TextInMiddle(sXML, "<article-title>", "</article-title>")
		F1000ResearchCleanXmlToText(sTitle)

		F1000ResearchCountReviewsByOutcome(sArticleVersion, iApproved, iReservations, iNotApproved)
		iReviews = iApproved + iReservations + iNotApproved
		' Version 1 is recognised by the text "[version 1; " in the cleaned publication status.
		If bOnlySaveV1 AndAlso sArticleVersion.IndexOf("[version 1; ") < 0 Then Exit Sub
		If bOnlySaveResearchArticle AndAlso sArticleType <> "research-article" Then Exit Sub
		If iReviews < iReviewsToSaveMin Then Exit Sub

		objStreamWriter = New StreamWriter(sTextFile)

		objStreamWriter.WriteLine(sTitle)

		sAbstract = s_TextInMiddle(sXML, "<abstract>", "</abstract>")
		F1000ResearchCleanXmlToText(sAbstract)
		objStreamWriter.WriteLine("Abstract")
		objStreamWriter.WriteLine(sAbstract)

		Dim iNextSecPos, iNextSec2Pos, iBodyPos As Integer
		Dim sSectionTitle As String

		' iBodyPos starts at 0, so sections anywhere in the document are scanned, not only those
		' inside the body element.
		Do
				iNextSecPos = sXML.IndexOf("<sec>", iBodyPos)
				iNextSec2Pos = sXML.IndexOf("<sec ", iBodyPos)
				If iNextSec2Pos > 0 AndAlso (iNextSec2Pos < iNextSecPos OrElse iNextSecPos < 0) Then iNextSecPos = iNextSec2Pos
				If iNextSecPos < 0 Then Exit Do

				iBodyPos = i_FindTagEndSkippingTagPairs_TwoStartTags(sXML, "<sec>", "<sec ", "</sec>", iNextSecPos + 4)
				If iBodyPos < 0 Then Exit Do

				sSectionTitle = s_TextInMiddle(sXML, "<title>", "</title>", iNextSecPos, iBodyPos)
				F1000ResearchCleanXmlToText(sSectionTitle)
				' Sections whose titles contain any of these administrative headings are left out;
				' the test is a case-sensitive substring match.
				If sSectionTitle.IndexOf("Ethics and consent statement") < 0 AndAlso sSectionTitle.IndexOf("Reporting guidelines") < 0 AndAlso sSectionTitle.IndexOf("Software availability") < 0 AndAlso sSectionTitle.IndexOf("Author contributions") < 0 AndAlso sSectionTitle.IndexOf("Data and software availability") < 0 AndAlso sSectionTitle.IndexOf("Supplementary material") < 0 AndAlso sSectionTitle.IndexOf("Editorial Note") < 0 AndAlso sSectionTitle.IndexOf("Data availability") < 0 AndAlso sSectionTitle.IndexOf("Amendments from Version") < 0 Then
					objStreamWriter.WriteLine(sSectionTitle)

					' The body is taken after the first closing title tag following the section
					' start; when that tag lies past the section end, no body text is written for
					' the section.
					iNextSecPos = sXML.IndexOf("</title>", iNextSecPos)
					If iNextSecPos < 0 Then Exit Do
					If iNextSecPos < iBodyPos Then
						' The 8 skips "</title>"; subsection titles and text fall inside this span
						' and are flattened into one cleaned line.
						sData = sXML.Substring(iNextSecPos + 8, iBodyPos - iNextSecPos - 8)
						F1000ResearchCleanXmlToText(sData)
						objStreamWriter.WriteLine(sData)
					End If
				End If
		Loop

		objStreamWriter.Close()
		bTextSaved = True

	End Sub

	''' <summary>
	''' Adds the leading number of each comma-separated part of the peer review note, so "peer
	''' review: 2 approved, 1 approved with reservations]" gives 3.
	''' </summary>
	Private Function i_F1000ResearchCountReviews(ByRef sArticleVersion As String) As Integer
		Dim sReviews, j() As String
		Dim i As Integer

		sReviews = s_TextInMiddle(sArticleVersion, "peer review: ", "]")
		j = sReviews.Split(",")
		For i = 0 To UBound(j)
			i_F1000ResearchCountReviews = i_F1000ResearchCountReviews + Val(j(i))
		Next

	End Function

	''' <summary>
	''' Reads each "count outcome" part of the peer review note into the matching counter; all three
	''' counters are 0 when the note is missing.
	''' </summary>
	Private Sub F1000ResearchCountReviewsByOutcome(ByRef sArticleVersion As String, ByRef iApproved As Integer, ByRef iReservations As Integer, ByRef iNotApproved As Integer)
		Dim sReviews, j() As String
		Dim i As Integer
		Dim iReviews As Integer

		iApproved = 0
		iReservations = 0
		iNotApproved = 0

		sReviews = s_TextInMiddle(sArticleVersion, "peer review: ", "]")
		If sReviews.Length = 0 Then Exit Sub
		j = sReviews.Split(",")
		For i = 0 To UBound(j)
			' Cutting two characters removes the digit and space of the first part, or the leading
			' space and digit of later parts, before the outcome text is compared.
			Select Case j(i).Substring(2).Trim
				Case "approved"
					iApproved = Val(j(i))
				Case "approved with reservations"
					iReservations = Val(j(i))
				Case "not approved"
					iNotApproved = Val(j(i))
				' These cases are status phrases without a count, cut by the same two characters,
				' and are accepted without adding to any counter.
				Case "er review discontinued"
				Case "aiting peer review"
				Case "t peer reviewed"
				Case "tracted"
				Case Else
					' An unknown outcome opens an input box showing the status text and the part,
					' pausing the run until it is closed.
					InputBox(sArticleVersion, , "<" & j(i) & ">")
			End Select
			iReviews = iReviews + Val(j(i))
		Next

	End Sub

	''' <summary>
	''' Flattens an XML fragment to one line of text in place.
	''' </summary>
	Private Sub F1000ResearchCleanXmlToText(ByRef sXML As String)

		'Strip non-XML tagged white space
		sXML = s_StripLfCrTab(sXML)
		' Tags are stripped after line breaks and tabs are removed, and multiple spaces are then
		' collapsed into single spaces.
		sXML = s_StripTagsFromHTML(sXML)
		StripMultipleSpaces(sXML)

		'Convert characters to unicode equivalents...
		If sXML.IndexOf("&#x") >= 0 Then ConvertUnicodeHexCharacterCode(sXML, True)

		' These replacements remove the spaces left beside brackets and punctuation where tags
		' were removed.
		If sXML.IndexOf("( ") >= 0 Then sXML = sXML.Replace("( ", "(")
		If sXML.IndexOf(" )") >= 0 Then sXML = sXML.Replace(" )", ")")
		If sXML.IndexOf(" . ") >= 0 Then sXML = sXML.Replace(" . ", ". ")
		If sXML.IndexOf(" , ") >= 0 Then sXML = sXML.Replace(" , ", ", ")
		' "&amp;" is decoded after the hex codes, so an escaped "&#x" sequence is not decoded
		' twice.
		If sXML.IndexOf("&amp;") >= 0 Then sXML = sXML.Replace("&amp;", "&")
		sXML = sXML.Trim

	End Sub

	''' <summary>
	''' Writes a UTF-8 tab-separated table with one header row and passes the same writer to
	''' F1000ResearchExtractFromXMLFile for every XML file in the folder.
	''' </summary>
	Public Sub F1000ResearchExtractFromXML(ByRef sFolder As String, ByRef sSaveFileName As String, ByRef frmSearch As Search)

		Dim objStreamWriter As StreamWriter
		objStreamWriter = New StreamWriter(sSaveFileName, False, System.Text.Encoding.UTF8)
		objStreamWriter.WriteLine("Doi" & vbTab & "Type" & vbTab & "ArticleVersion" & vbTab & "FirstAuthorName" & vbTab & "FirstAuthorFirstAffiliation" & vbTab & "FirstAuthorFirstAffiliationCountry" & vbTab & "ReportID" & vbTab & "ReportTitle" & vbTab & "CommentOrReviewAuthor" & vbTab & "CommentOrReviewAffiliation" & vbTab & "CommentOrReviewAffiliationCountry" & vbTab & "Role" & vbTab & "ReportRecommendation" & vbTab & "ReportText" & vbTab & "ReportDate" & vbTab & "PaperVersionDate" & vbTab & "Revisions")
		Dim sFile() As String = System.IO.Directory.GetFiles(sFolder, "*.xml")
		Dim i As Integer

		For i = 0 To UBound(sFile)
			F1000ResearchExtractFromXMLFile(sFile(i), objStreamWriter)
			frmSearch.Text = (i + 1) & " / " & (UBound(sFile) + 1)
			' The form title shows progress as "done / total", and DoEvents lets the form repaint
			' between files.
			Application.DoEvents()
		Next i
		objStreamWriter.Close()

	End Sub
End Module
