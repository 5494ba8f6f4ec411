Partial Module TextProcessing

	'Word parsing options

	Public Sub MakeWordFrequencyArrayOfTermFrequenciesForTermsInFiles(ByRef sFilenames() As String, ByRef iTextColList() As Integer, ByRef sDelimterList() As String,
																	  ByVal iCitationCol As Integer, ByRef sWord() As String, ByRef iWordLessPtr() As Integer, ByRef iWordMorePtr() As Integer, ByRef iWordCount As Integer, ByRef iWordFreq() As Integer,
																	  ByRef iFreqSampleSize() As Integer, ByRef fFreqNormalisedTransformedSum() As Double, ByRef fFreqNormalisedTransformedSumSq() As Double, ByRef fLogMean() As Double, ByRef iArticles() As Integer)
		'------------------------------------------------------
		'Make a trie {sWordTrie()} from {iTextColList()} in tab-delimited files in {sFilenames()}
		'Use {sDelimterList()} to delimit extracted text strings (each row in {iTextColList()} has a delimter).
		'This version collects the term frequency statistics for all terms in the trie for a set of files, using citations {iCitationCol} as measures of importance

		Dim iArtWordMax As Integer
		Dim SelectedWords_WordsInArtTag() As String
		Dim iArtWordLessPtr() As Integer
		Dim iArtWordMorePtr() As Integer
		Dim iArtWordCount As Integer
		Dim j As Integer
		Dim i As Integer
		Dim k As Integer
		Dim iSearchWordPosInDoc As Integer
		Dim m As Integer 'LARGEST field number
		Dim r As Integer
		Dim iWordPosInDoc As Integer
		Dim DocLine As String
		Dim DocLineBroken() As String
		Dim DocLineBroken2() As String
		Dim Doc As IO.StreamReader

		iArtWordMax = 10000
		ReDim SelectedWords_WordsInArtTag(iArtWordMax)
		ReDim iArtWordLessPtr(iArtWordMax)
		ReDim iArtWordMorePtr(iArtWordMax)

		' m is the largest column index read from a row, citation column included, so the length
		' check below guards every index used.
		m = iCitationCol
		For j = 0 To UBound(iTextColList)
			If iTextColList(j) > m Then m = iTextColList(j)
		Next j

		'MAKE TRIE STRUC OF ALL WORDS
		For r = 0 To UBound(sFilenames)

			' Rows are later divided by this mean, so files where it is not positive are skipped
			' entirely, which also avoids dividing by zero, and their iArticles entry stays 0.
			fLogMean(r) = f_LogMean(sFilenames(r), iCitationCol, 1, True, True)
			iArticles(r) = 0
			If fLogMean(r) <= 0 Then
				'No variance in citations so skip this file
			Else

				'Create a stream reader for the file
				Doc = New IO.StreamReader(sFilenames(r)) 'Create a stream reader for the file to be consolidated

				'scan for <ART> tags until the file end is encountered.
				DocLine = Doc.ReadLine
				' A non-empty first line is taken as a header row and skipped; an empty first line
				' is left to the loop, where it fails the column check unless m is 0.
				If DocLine <> "" Then DocLine = Doc.ReadLine
				Do While DocLine IsNot Nothing

					'For each <art> tag in the target doc
					DocLineBroken = DocLine.Split(vbTab)

					'Check that the row has enough columns
					If UBound(DocLineBroken) >= m Then

						'Get the value in iCitationCol and if necessary convert it to log form
						Dim fCitation As Double
						Dim fCitationSq As Double
						Dim bSuccess As Boolean
						Try
							fCitation = Val(DocLineBroken(iCitationCol))
							'If the citation count is negative (for no citations) then make it zero
							If fCitation < 0 Then fCitation = 0
							' Negative counts become 0, which maps to Log(1) = 0. Example: 9
							' citations with a log mean of 1.15 gives Log(10) / 1.15 = 2.3026 /
							' 1.15, about 2.0.
							fCitation = Math.Log(fCitation + 1) / fLogMean(r)
							fCitationSq = (fCitation * fCitation)
							bSuccess = True
						Catch ex As Exception
							bSuccess = False
						End Try

						If bSuccess = True Then

							' Counts every row whose citation was converted, even rows that yield
							' no indexable words.
							iArticles(r) += 1
							'For each selected column in the target tab-delimited file.
							For j = 0 To UBound(iTextColList) 'j goes thro each delimited element of each line in the file
								'Split the element into words
								If sDelimterList(j) <> "" Then i = DocLineBroken(iTextColList(j)).IndexOf(sDelimterList(j)) Else i = -1
								' The text is cut before the first delimiter; if the delimiter is
								' at position 0, the text is kept whole.
								If i > 0 Then DocLineBroken(iTextColList(j)) = DocLineBroken(iTextColList(j)).Substring(0, i)
								DocLineBroken2 = DocLineBroken(iTextColList(j)).Split(" ")
								For k = 0 To UBound(DocLineBroken2)
									'Add each word to a binary tree
									If iArtWordCount = iArtWordMax Then
										'Increase the size of the arrays
										iArtWordMax *= 2
										ReDim Preserve SelectedWords_WordsInArtTag(iArtWordMax)
										ReDim Preserve iArtWordLessPtr(iArtWordMax)
										ReDim Preserve iArtWordMorePtr(iArtWordMax)
									End If
									DocLineBroken2(k) = DocLineBroken2(k).ToLower
									If b_MakeWordValidToIndex(DocLineBroken2(k)) = True Then
										' The row's words go into a separate small tree first, so
										' the totals below are updated once per entry of that tree
										' rather than once per occurrence in the text.
										i_GetTriePositionForString(DocLineBroken2(k).ToLower, SelectedWords_WordsInArtTag, iArtWordLessPtr, iArtWordMorePtr, iArtWordCount, False)
									End If
								Next k
							Next j
							For k = 1 To iArtWordCount
								iSearchWordPosInDoc = i_GetTriePositionForString(SelectedWords_WordsInArtTag(k), sWord, iWordLessPtr, iWordMorePtr, iWordCount, True)
								' iWordFreq maps a tree position to a statistics slot, so the
								' statistics arrays must be large enough for every value stored in
								' it.
								iWordPosInDoc = iWordFreq(iSearchWordPosInDoc)
								iFreqSampleSize(iWordPosInDoc) += 1
								' Together with the sample size, the sum and sum of squares give a
								' mean and variance without keeping each value. Example: values 1
								' and 3 give sum 4 and sum of squares 10, so mean 2 and variance
								' 10/2 - 2*2 = 1.
								fFreqNormalisedTransformedSum(iWordPosInDoc) += fCitation
								fFreqNormalisedTransformedSumSq(iWordPosInDoc) += fCitationSq
							Next k
							' The row tree is reused, so it must be reset before the next row or
							' this row's words would be counted again.
							If iArtWordCount > 0 Then SetTrieToZero(iArtWordLessPtr, iArtWordMorePtr, iArtWordCount)
						End If
					End If

					DocLine = Doc.ReadLine
				Loop
				Doc.Close()
				' Lets the form process events between files during long runs.
				Application.DoEvents()
			End If
		Next
	End Sub

	Public Sub MakeWordFrequencyArrayOfTermsInFiles(ByRef sFilenames() As String, ByVal iTextColList() As Integer, ByRef sDelimterList() As String,
													ByRef sWord() As String, ByRef iWordLessPtr() As Integer, ByRef iWordMorePtr() As Integer,
													ByRef iWordCount As Integer, ByRef iWordCountMax As Integer, ByRef iWordFreq() As Integer)
		'This version is for subsequent iteration that simply count the number of times each term occurs in the source files; it resets array sizes to 10000
		'------------------------------------------------------
		'Make a trie {sWordTrie()} from {iTextColList()} in tab-delimited files in {sFilenames()}
		'Use {sDelimterList()} to delimit extracted text strings (each row in {iTextColList()} has a delimter).

		Dim iArtWordMax As Integer
		Dim SelectedWords_WordsInArtTag() As String
		Dim iArtWordLessPtr() As Integer
		Dim iArtWordMorePtr() As Integer
		Dim iArtWordCount As Integer
		Dim j As Integer
		Dim i As Integer
		Dim k As Integer
		Dim m As Integer 'LARGEST field number
		Dim r As Integer
		Dim DocLine As String
		Dim DocLineBroken() As String
		Dim DocLineBroken2() As String
		Dim Doc As IO.StreamReader

		iArtWordMax = 10000
		ReDim SelectedWords_WordsInArtTag(iArtWordMax)
		ReDim iArtWordLessPtr(iArtWordMax)
		ReDim iArtWordMorePtr(iArtWordMax)
		' A zero maximum means start a new vocabulary; otherwise the existing arrays are kept and
		' counts add to those from earlier calls.
		If iWordCountMax = 0 Then 'Start a new vocabulary file
			iWordCountMax = 100000
			iWordCount = 0
			ReDim sWord(iWordCountMax)
			ReDim iWordLessPtr(iWordCountMax)
			ReDim iWordMorePtr(iWordCountMax)
			ReDim iWordFreq(iWordCountMax)
		End If

		m = iTextColList(0)
		For j = 1 To UBound(iTextColList)
			If iTextColList(j) > m Then m = iTextColList(j)
		Next j

		'MAKE TRIE STRUC OF ALL WORDS
		For r = 0 To UBound(sFilenames)

			'Create a stream reader for the file
			Doc = New IO.StreamReader(sFilenames(r))

			'scan for <ART> tags until the file end is encountered.
			DocLine = Doc.ReadLine
			If DocLine <> "" Then DocLine = Doc.ReadLine
			Do While DocLine IsNot Nothing

				'For each <art> tag in the target doc
				DocLineBroken = DocLine.Split(vbTab)

				'Check that the row has enough columns
				If UBound(DocLineBroken) >= m Then

					'For each selected column in the target tab-delimited file.
					For j = 0 To UBound(iTextColList)
						'Split the element into words
						If sDelimterList(j) <> "" Then i = DocLineBroken(iTextColList(j)).IndexOf(sDelimterList(j)) Else i = -1
						If i > 0 Then DocLineBroken(iTextColList(j)) = DocLineBroken(iTextColList(j)).Substring(0, i)
						DocLineBroken2 = DocLineBroken(iTextColList(j)).Split(" ")
						For k = 0 To UBound(DocLineBroken2)
							'Add each word to a binary tree
							If iArtWordCount = iArtWordMax Then
								'Increase the size of the arrays
								iArtWordMax *= 2
								ReDim Preserve SelectedWords_WordsInArtTag(iArtWordMax)
								ReDim Preserve iArtWordLessPtr(iArtWordMax)
								ReDim Preserve iArtWordMorePtr(iArtWordMax)
							End If
							DocLineBroken2(k) = DocLineBroken2(k).ToLower
							If b_MakeWordValidToIndex(DocLineBroken2(k)) = True Then
								i_GetTriePositionForString(DocLineBroken2(k).ToLower, SelectedWords_WordsInArtTag, iArtWordLessPtr, iArtWordMorePtr, iArtWordCount, False)
							End If
						Next k
					Next j
					' Grows the global arrays before inserting, leaving room for every word of
					' this row to be new.
					If iWordCount >= iWordCountMax - iArtWordCount Then
						iWordCountMax *= 2
						ReDim Preserve sWord(iWordCountMax)
						ReDim Preserve iWordLessPtr(iWordCountMax)
						ReDim Preserve iWordMorePtr(iWordCountMax)
						ReDim Preserve iWordFreq(iWordCountMax)
					End If
					For k = 1 To iArtWordCount
						i_GetTriePositionForStringAndRecordCount(SelectedWords_WordsInArtTag(k), 1, sWord, iWordFreq, iWordLessPtr, iWordMorePtr, iWordCount)
					Next k
					If iArtWordCount > 0 Then SetTrieToZero(iArtWordLessPtr, iArtWordMorePtr, iArtWordCount)
				End If

				DocLine = Doc.ReadLine
			Loop
			Doc.Close()
			Application.DoEvents()
		Next
	End Sub

	''' <summary>
	''' sWord is changed in place, so the caller's array element receives the cleaned form.
	''' </summary>
	Public Function b_MakeWordValidToIndex(ByRef sWord As String) As Boolean
		'----------------------------------------------------
		'Removes accents from a word and reports whether it should be indexed given indexing options
		Dim bWordContainsNonAphabeticChars As Boolean

		'Definitely skip the word if {bgOnlyIndexWordsContainingASCIICharacters} is true AND the word contains characters outside the standard 60 ASCII English language ones
		If bgOnlyIndexWordsContainingASCIICharacters = True And b_WordContainsOnlyAllowedASCIICharacters(sWord, bWordContainsNonAphabeticChars) = False Then

			'Skip the word (can't do anything with it unless we can index non-roman characters which is for later...)
			Return False

		Else

			'Must index the word unless some criterion fails, etc.
			If bWordContainsNonAphabeticChars = True Then
				' The flag tested above is set even when bgOnlyIndexWordsContainingASCIICharacters
				' is False, because And evaluates both operands; words of plain letters skip all
				' of these cleaning steps.
				If bgIgnoreWordsContainingURLs = True Then
					If InStr(sWord, "://") > 0 Then Return False
				End If

				If bgIgnoreEscapedWords = True Then 'Ie. ignore ALL words containing these symbols
					If InStr(sWord, "&") > 0 Then Return False
					' The added letter means the symbol is no longer at the start of the word.
					If InStr(sWord, "#") = 1 Then sWord = "h" & sWord
					If Left(sWord, 1) = "@" Then sWord = "a" & sWord
					If InStr(sWord, ";") > 0 Then Return False
				Else
					If Left(sWord, 1) = "&" Then Return False
					If Left(sWord, 1) = "#" Then
						If bgIncludeAtAndHashAtWordStart = True Then
							sWord = "h" & sWord
						Else
							Return False
						End If
					End If
					If Left(sWord, 1) = "@" Then
						If bgIncludeAtAndHashAtWordStart = True Then
							sWord = "a" & sWord
						Else
							Return False
						End If
					End If
					If Left(sWord, 1) = ";" Then Return False

					'Try removing escaped characters
					ReplaceEscapedCharactersInWordFairlyComplete(sWord)
				End If

				'Index words containing numbers if they aren't numbers
				If bgIgnoreWordsContainingNumbers Then
					'Numbers are to be ignored completely => so throw away words that contain numbers or words that start with a number
					If b_TextContainsDigit(sWord) = False Then Return False
				Else
					'Don't ignore numbers => so only only throw away a word if it starts with a number
					Select Case Left(sWord, 1)
						' Left returns one character, so this range matches any word beginning
						' with a digit.
						Case "0" To "9" : Return False
					End Select
				End If

				'Clean and trim edges to remove punctuation etc
				TrimWordEdges(sWord)
				'Skip empty words
				If sWord = "" Then Return False
				If sWord = "" Then Return False

				'Get rid of words just containing full stops (periods to Americans)
				If bgRemovePunctuationFromWords = True Then
					' Each trim can leave nothing when the word is all punctuation, so emptiness
					' is checked after each one.
					RemovePunctuationFromRHS(sWord)
					If sWord = "" Then Return False
					RemovePunctuationFromLHS(sWord)
					If sWord = "" Then Return False
					If b_WordContainsPunctuation(sWord) Then
						'Get rid of all words containing punctuation (other than full point...)
						Return False
					End If
				End If
			End If

			'Convert possessive plurals to singularised possessives
			If bgBasicStemmingNoPlurals = True Then
				' Plural removal runs before Porter stemming, and both can apply to the same word.
				RemovePlurals(sWord)
			End If

			'Stem words using full Porter algorythm
			If bgPorterWordStemming = True Then
				PorterAlgorithm(sWord)
			End If

			'Skip empty words
			If sWord = "" Then Return False Else Return True

		End If

	End Function

	Private Function b_WordContainsOnlyAllowedASCIICharacters(ByRef sWord As String, ByRef bWordContainsNonAphabeticChars As Boolean) As Boolean
		'Returns true if the word contains no ASCII characters other than accepted punctuation marks or alphanumeric characters
		'Desired allowed punctuation marks are straight quotes, &, ;, : ! ?

		Dim i As Integer
		Dim sChar As String
		For i = 1 To Len(sWord)
			sChar = Mid(sWord, i, 1)
			Select Case sChar
				' These characters are allowed but mark the word for the cleaning steps in
				' b_MakeWordValidToIndex.
				Case "'", """", "&", ";", ":", ",", ".", "-", "(", ")", """, """, "?", "!", "0" To "9"
					bWordContainsNonAphabeticChars = True
				Case "a" To "z", "_"
				Case "¡", "¿"
					bWordContainsNonAphabeticChars = True
					If bgIndexWordsContainingNonUKASCIICharacters = False Then Return False
				Case "#", "@"
					' # and @ are accepted only as the first character, and only when
					' bgIncludeAtAndHashAtWordStart is set.
					If (i > 1) Or (bgIncludeAtAndHashAtWordStart = False) Then Return False
					bWordContainsNonAphabeticChars = True
				Case Else
					' Char.IsLetter also accepts accented and non-Latin letters, which are allowed
					' only when bgIndexWordsContainingNonUKASCIICharacters is set.
					If Char.IsLetter(CChar(sChar)) Then
						If bgIndexWordsContainingNonUKASCIICharacters = False Then Return False
					Else
						'Exclude all other ASCII characters (ie in the bottom 128 ASCII codes)
						Return False
					End If
			End Select
		Next
		Return True
	End Function

	Private Function b_TextContainsDigit(ByRef sText As String) As Boolean
		'Returns TRUE if {sText} contains no digits.

		If InStr(sText, "0") > 0 Then Return False
		If InStr(sText, "1") > 0 Then Return False
		If InStr(sText, "2") > 0 Then Return False
		If InStr(sText, "3") > 0 Then Return False
		If InStr(sText, "4") > 0 Then Return False
		If InStr(sText, "5") > 0 Then Return False
		If InStr(sText, "6") > 0 Then Return False
		If InStr(sText, "7") > 0 Then Return False
		If InStr(sText, "8") > 0 Then Return False
		If InStr(sText, "9") > 0 Then Return False

		Return True
	End Function

	Public Function b_TextContainsWord(ByRef sText As String, ByRef sWord As String, ByVal bCaseSensitive As Boolean) As Boolean

		' Nothing or empty input, or text shorter than the word, always gives False.
		If sWord Is Nothing OrElse sWord.Length = 0 OrElse sText Is Nothing OrElse sText.Length < sWord.Length Then Return False

		If bCaseSensitive = False Then
			' Case-insensitive matching lowercases both strings and repeats the search as
			' case-sensitive.
			Return b_TextContainsWord(sText.ToLower, sWord.ToLower, True)
		End If
		'Does the text contain ANY occurrence of this target word?
		Dim iStartPtr As Integer = sText.IndexOf(sWord)
		Do While iStartPtr >= 0
			'Is the word boundary on the LHS of the occurrence of the target word determined?
			Dim bStartBoundaryFound As Boolean
			If iStartPtr = 0 Then
				'At the start of the text
				bStartBoundaryFound = True
			Else
				'Check word boundary on the LHS
				Select Case sText.Substring(iStartPtr - 1, 1)
					' Left boundaries differ from right ones: opening brackets count here, while
					' closing punctuation counts only on the right.
					Case " ", vbTab, vbCr, vbLf, vbCrLf, ";", """", "'", "(", "["
						bStartBoundaryFound = True
					Case Else
						bStartBoundaryFound = False
				End Select
			End If

			If bStartBoundaryFound = True Then
				'End of text?
				If iStartPtr + sWord.Length = sText.Length Then
					Return True
				End If
				'Check the RHS word boundary
				Select Case sText.Substring(iStartPtr + sWord.Length, 1)
					Case " ", vbTab, vbCr, vbLf, vbCrLf, ":", ";", ",", ".", "?", "!", ")", "]", """", "'", "&" : Return True
				End Select
			End If

			' Searching again from the next character lets a later occurrence match when an
			' earlier one lies inside a longer word. Example: "cat" in "concat. cat." fails at 3
			' (preceded by "n") and matches at 8 (space before, "." after).
			iStartPtr = sText.IndexOf(sWord, iStartPtr + 1)
		Loop

		Return False

	End Function


	Public Sub ReplaceEscapedCharactersInWordFairlyComplete(ByRef sWord As String)

		'Check for escaped characters
		If InStr(sWord, "&") > 0 Then
			' Both & and ; must be present before any entity handling is attempted.
			If InStr(sWord, ";") > 0 Then
				'Try removing escaped characters
				ReplaceEscapedCharactersInWordOrTextFairlyComplete(sWord)
				'Split words where necessary
				If InStr(sWord, "&lt;") > 0 Then sWord = Left(sWord, InStr(sWord, "&lt;") - 1)
				If InStr(sWord, "&nbsp;") > 0 Then sWord = Left(sWord, InStr(sWord, "&nbsp;") - 1)
				If InStr(sWord, "&mdash;") > 0 Then sWord = Left(sWord, InStr(sWord, "&mdash;") - 1)
				If InStr(sWord, "&ndash;") > 0 Then sWord = Left(sWord, InStr(sWord, "&ndash;") - 1)
				If InStr(sWord, "&#160;") > 0 Then sWord = Left(sWord, InStr(sWord, "&#160;") - 1)
				If InStr(sWord, "&gt;") > 0 Then sWord = Mid(sWord, InStrRev(sWord, "&gt;") + 4)
			End If
		End If
	End Sub

	Public Sub ReplaceEscapedCharactersInTextFairlyComplete(ByRef sText As String)

		'Check for escaped characters
		If InStr(sText, "&") > 0 Then
			If InStr(sText, ";") > 0 Then
				'Try removing escaped characters
				TextProcessing.ReplaceEscapedCharactersInWordOrTextFairlyComplete(sText)
				'Split words where necessary
				If InStr(sText, "&lt;") > 0 Then sText = Replace(sText, "&lt;", "<")
				If InStr(sText, "&nbsp;") > 0 Then sText = Replace(sText, "&nbsp;", " ")
				If InStr(sText, "&mdash;") > 0 Then sText = Replace(sText, "&mdash;", "-")
				If InStr(sText, "&ndash;") > 0 Then sText = Replace(sText, "&ndash;", "-")
				If InStr(sText, "&#160;") > 0 Then sText = Replace(sText, "&#160;", " ")
				If InStr(sText, "&gt;") > 0 Then sText = Replace(sText, "&gt;", ">")
			End If
		End If
	End Sub

End Module
