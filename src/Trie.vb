Module Trie

	''' <summary>
	''' inserts a new string into the trie
	''' 
	''' Returns number of element in trie; zero if bDontAddNewString is true
	''' and string was not already in the list
	''' </summary>
	Function i_GetTriePositionForString(ByRef sText As String, ByRef sArray() As String, ByRef iLessPointer() As Integer, ByRef iMorePointer() As Integer, ByRef iLastElement As Integer, Optional ByRef bDontAddNewString As Boolean = False) As Integer

		' Walks the binary search tree from the root and either returns the index of an equal key
		' or appends a new node in the next free slot. With bDontAddNewString True it only looks
		' up, nothing changes, and 0 means not found. Keys are compared with the VB string
		' operators, so order follows the Option Compare setting in effect. Nodes are never
		' rebalanced, so keys inserted in sorted order form a single chain that every lookup walks
		' in full.
		Dim i As Integer 'extracted from linked list
		Dim iPrevious As Integer 'extracted from linked list

		' Trees live in parallel arrays: slot 1 is the root and each slot's less and more pointers
		' hold the indexes of its children, with 0 for none. The caller must size all three arrays
		' so index iLastElement + 1 exists before any insert.
		If iLastElement = 0 Then
			' trie is empty

			If bDontAddNewString = True Then
				' Lookup on an empty trie finds nothing.
				i_GetTriePositionForString = 0
			Else
				iLastElement = 1
				' The first node becomes the root at slot 1. Slot 0 stays unused, so 0 can mean
				' both "no child" and "not found".
				sArray(iLastElement) = sText
				iLessPointer(iLastElement) = 0
				iMorePointer(iLastElement) = 0

				i_GetTriePositionForString = iLastElement
			End If
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				' Equal keys fall through to the Else branch, so each key is stored only once.
				If sText < sArray(i) Then
					' resume search from less-pointer

					i = iLessPointer(i)
					' A zero pointer means there is no child on this side. iPrevious still holds
					' the parent, whose pointer is set to the new node below.
					If i = Nothing Then
						If bDontAddNewString = True Then
							'return zero since trie does not already have this string
							i_GetTriePositionForString = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							sArray(iLastElement) = sText
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iLessPointer(iPrevious) = iLastElement
							i_GetTriePositionForString = iLastElement
							Exit Function
						End If
					End If

					'resume search
				ElseIf sText > sArray(i) Then
					' resume search from more-pointer

					i = iMorePointer(i)
					If i = Nothing Then
						If bDontAddNewString = True Then
							'return zero since trie does not already have this string
							i_GetTriePositionForString = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							sArray(iLastElement) = sText
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iMorePointer(iPrevious) = iLastElement
							i_GetTriePositionForString = iLastElement
							Exit Function
						End If
					End If

					'resume search
				Else
					'string found
					i_GetTriePositionForString = i

					'return i
					Exit Function
				End If

			Loop
		End If

	End Function


	''' <summary>
	''' Easy way to remove last element added to the trie
	''' </summary>
	''' <remarks>Accessing an element of the trie directly using 
	''' i_GetTriePositionForString will add to the trie.
	''' This routine undoes that addition.</remarks>
	Sub RemoveLastElementFromTrie(ByRef iLessPointer() As Integer, ByRef iMorePointer() As Integer, ByRef iLastElement As Integer)
		Dim i As Integer 'loop through trie


		' An empty trie has nothing to remove.
		If iLastElement = 0 Then Exit Sub

		' A trie holding only the root has no slot that points to it.
		If iLastElement = 1 Then
			iLastElement = 0
			Exit Sub
		End If

		' The newest node is always a leaf, since nothing was inserted after it, so unlinking it
		' only needs the one slot that points to it. A parent always has a lower index than its
		' child because children are appended after their parents, so the search runs downward
		' from iLastElement.
		For i = iLastElement To 1 Step -1
			If iLessPointer(i) = iLastElement Then
				iLessPointer(i) = Nothing

				' The key in the value array is left in place; the next insert writes over that
				' slot.
				iLastElement = iLastElement - 1

				Exit Sub
			ElseIf iMorePointer(i) = iLastElement Then
				iMorePointer(i) = Nothing

				iLastElement = iLastElement - 1

				Exit Sub
			End If
		Next i
		' Reached only when no slot points to iLastElement; iLastElement is then left unchanged.
		MsgBox("Error! Could not remove last element from trie")

	End Sub

	''' <summary>
	''' inserts a new integer into the trie
	''' 
	''' Returns triepointer to position of string in trie.
	''' </summary>
	Function i_GetTriePositionForUInt64(ByRef iNew As UInt64, ByRef iArray() As UInt64, ByRef iLessPointer() As Integer, ByRef iMorePointer() As Integer, ByRef iLastElement As Integer, Optional ByRef iDontAddNewString As Integer = 0) As Integer

		' Uses the same layout and return values as i_GetTriePositionForString; a nonzero
		' iDontAddNewString means lookup only. Keys compare as unsigned numbers.
		Dim i As Integer 'extracted from linked list
		Dim iPrevious As Integer 'extracted from linked list

		If iLastElement = 0 Then
			' trie is empty

			If iDontAddNewString <> 0 Then
				i_GetTriePositionForUInt64 = 0
			Else
				iLastElement = 1
				iArray(iLastElement) = iNew

				iLessPointer(iLastElement) = 0
				iMorePointer(iLastElement) = 0

				i_GetTriePositionForUInt64 = iLastElement
			End If
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				If iNew < iArray(i) Then
					' resume search from less-pointer

					i = iLessPointer(i)
					If i = Nothing Then
						If iDontAddNewString <> 0 Then
							'return zero since trie does not already have this string
							i_GetTriePositionForUInt64 = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							iArray(iLastElement) = iNew
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iLessPointer(iPrevious) = iLastElement
							i_GetTriePositionForUInt64 = iLastElement
							Exit Function
						End If
					End If

					'resume search
				ElseIf iNew > iArray(i) Then
					' resume search from more-pointer

					i = iMorePointer(i)
					If i = Nothing Then
						If iDontAddNewString <> 0 Then
							'return zero since trie does not already have this string
							i_GetTriePositionForUInt64 = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							iArray(iLastElement) = iNew
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iMorePointer(iPrevious) = iLastElement
							i_GetTriePositionForUInt64 = iLastElement
							Exit Function
						End If
					End If

					'resume search
				Else
					'string found
					i_GetTriePositionForUInt64 = i

					'return i
					Exit Function
				End If

			Loop
		End If

	End Function

	''' <summary>
	''' inserts a new Date into the trie
	''' 
	''' Returns triepointer to position of string in trie.
	''' </summary>
	Function i_GetTriePositionForDate(ByRef dNew As Date, ByRef dArray() As Date, ByRef iLessPointer() As Integer, ByRef iMorePointer() As Integer, ByRef iLastElement As Integer, Optional ByRef bDontAddNewString As Boolean = False) As Integer

		' Uses the same layout as i_GetTriePositionForString. Dates compare by their full date and
		' time, so the same day at two different times gives two keys.
		Dim i As Integer 'extracted from linked list
		Dim iPrevious As Integer 'extracted from linked list

		If iLastElement = 0 Then
			' trie is empty

			If bDontAddNewString = True Then
				i_GetTriePositionForDate = 0
			Else
				iLastElement = 1
				dArray(iLastElement) = dNew

				iLessPointer(iLastElement) = 0
				iMorePointer(iLastElement) = 0

				i_GetTriePositionForDate = iLastElement
			End If
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				If dNew < dArray(i) Then
					' resume search from less-pointer

					i = iLessPointer(i)
					If i = Nothing Then
						If bDontAddNewString = True Then
							'return zero since trie does not already have this string
							i_GetTriePositionForDate = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							dArray(iLastElement) = dNew
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iLessPointer(iPrevious) = iLastElement
							i_GetTriePositionForDate = iLastElement
							Exit Function
						End If
					End If

					'resume search
				ElseIf dNew > dArray(i) Then
					' resume search from more-pointer

					i = iMorePointer(i)
					If i = Nothing Then
						If bDontAddNewString = True Then
							'return zero since trie does not already have this string
							i_GetTriePositionForDate = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							dArray(iLastElement) = dNew
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iMorePointer(iPrevious) = iLastElement
							i_GetTriePositionForDate = iLastElement
							Exit Function
						End If
					End If

					'resume search
				Else
					'string found
					i_GetTriePositionForDate = i

					'return i
					Exit Function
				End If

			Loop
		End If

	End Function

	''' <summary>
	''' inserts a new integer into the trie
	''' 
	''' Returns triepointer to position of string in trie.
	''' </summary>
	Function i_GetTriePositionForInt64(ByRef iNew As Long, ByRef iArray() As Long, ByRef iLessPointer() As Integer, ByRef iMorePointer() As Integer, ByRef iLastElement As Integer, Optional ByRef iDontAddNewInteger As Integer = 0) As Integer

		' Long is Int64 in VB. A nonzero iDontAddNewInteger means lookup only.
		Dim i As Integer 'extracted from linked list
		Dim iPrevious As Integer 'extracted from linked list

		If iLastElement = 0 Then
			' trie is empty

			If iDontAddNewInteger <> 0 Then
				i_GetTriePositionForInt64 = 0
			Else
				iLastElement = 1
				iArray(iLastElement) = iNew

				iLessPointer(iLastElement) = 0
				iMorePointer(iLastElement) = 0

				i_GetTriePositionForInt64 = iLastElement
			End If
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				If iNew < iArray(i) Then
					' resume search from less-pointer

					i = iLessPointer(i)
					If i = Nothing Then
						If iDontAddNewInteger <> 0 Then
							'return zero since trie does not already have this string
							i_GetTriePositionForInt64 = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							iArray(iLastElement) = iNew
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iLessPointer(iPrevious) = iLastElement
							i_GetTriePositionForInt64 = iLastElement
							Exit Function
						End If
					End If

					'resume search
				ElseIf iNew > iArray(i) Then
					' resume search from more-pointer

					i = iMorePointer(i)
					If i = Nothing Then
						If iDontAddNewInteger <> 0 Then
							'return zero since trie does not already have this string
							i_GetTriePositionForInt64 = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							iArray(iLastElement) = iNew
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iMorePointer(iPrevious) = iLastElement
							i_GetTriePositionForInt64 = iLastElement
							Exit Function
						End If
					End If

					'resume search
				Else
					'string found
					i_GetTriePositionForInt64 = i

					'return i
					Exit Function
				End If

			Loop
		End If

	End Function

	''' <summary>
	''' inserts a new integer into the trie
	''' 
	''' Returns triepointer to position of string in trie.
	''' </summary>
	Function i_GetTriePositionForLong(ByRef iNew As Long, ByRef iArray() As Long, ByRef iLessPointer() As Integer, ByRef iMorePointer() As Integer, ByRef iLastElement As Integer, Optional ByRef bDontAddNewInteger As Boolean = False) As Integer

		' Has the same key type as i_GetTriePositionForInt64; only the lookup-only flag differs,
		' here a Boolean.
		Dim i As Integer 'extracted from linked list
		Dim iPrevious As Integer 'extracted from linked list

		If iLastElement = 0 Then
			' trie is empty

			If bDontAddNewInteger = True Then
				i_GetTriePositionForLong = 0
			Else
				iLastElement = 1
				iArray(iLastElement) = iNew

				iLessPointer(iLastElement) = 0
				iMorePointer(iLastElement) = 0

				i_GetTriePositionForLong = iLastElement
			End If
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				If iNew < iArray(i) Then
					' resume search from less-pointer

					i = iLessPointer(i)
					If i = Nothing Then
						If bDontAddNewInteger = True Then
							'return zero since trie does not already have this string
							i_GetTriePositionForLong = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							iArray(iLastElement) = iNew
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iLessPointer(iPrevious) = iLastElement
							i_GetTriePositionForLong = iLastElement
							Exit Function
						End If
					End If

					'resume search
				ElseIf iNew > iArray(i) Then
					' resume search from more-pointer

					i = iMorePointer(i)
					If i = Nothing Then
						If bDontAddNewInteger = True Then
							'return zero since trie does not already have this string
							i_GetTriePositionForLong = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							iArray(iLastElement) = iNew
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iMorePointer(iPrevious) = iLastElement
							i_GetTriePositionForLong = iLastElement
							Exit Function
						End If
					End If

					'resume search
				Else
					'string found
					i_GetTriePositionForLong = i

					'return i
					Exit Function
				End If

			Loop
		End If

	End Function

	''' <summary>
	''' inserts a new integer into the trie
	''' 
	''' Returns zero if iDontAddNewInteger is not zero and integer was not already in list
	''' Returns triepointer to position of integer in trie.
	''' </summary>
	Function i_GetTriePositionForInteger(ByRef iNew As Integer, ByRef iArray() As Integer, ByRef iLessPointer() As Integer, ByRef iMorePointer() As Integer, ByRef iLastElement As Integer, Optional ByRef iDontAddNewInteger As Integer = 0) As Integer

		' A nonzero iDontAddNewInteger means lookup only, and 0 is then returned for a missing
		' key.
		Dim i As Integer 'extracted from linked list
		Dim iPrevious As Integer 'extracted from linked list

		If iLastElement = 0 Then
			' trie is empty

			If iDontAddNewInteger <> 0 Then
				i_GetTriePositionForInteger = 0
			Else
				iLastElement = 1
				iArray(iLastElement) = iNew

				iLessPointer(iLastElement) = 0
				iMorePointer(iLastElement) = 0

				i_GetTriePositionForInteger = iLastElement
			End If
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				If iNew < iArray(i) Then
					' resume search from less-pointer

					i = iLessPointer(i)
					If i = Nothing Then
						If iDontAddNewInteger <> 0 Then
							'return zero since trie does not already have this integer
							i_GetTriePositionForInteger = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							iArray(iLastElement) = iNew
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iLessPointer(iPrevious) = iLastElement
							i_GetTriePositionForInteger = iLastElement
							Exit Function
						End If
					End If

					'resume search
				ElseIf iNew > iArray(i) Then
					' resume search from more-pointer

					i = iMorePointer(i)
					If i = Nothing Then
						If iDontAddNewInteger <> 0 Then
							'return zero since trie does not already have this integer
							i_GetTriePositionForInteger = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							iArray(iLastElement) = iNew
							iLessPointer(iLastElement) = 0
							iMorePointer(iLastElement) = 0

							'insert new element in trie
							iMorePointer(iPrevious) = iLastElement
							i_GetTriePositionForInteger = iLastElement
							Exit Function
						End If
					End If

					'resume search
				Else
					'string found
					i_GetTriePositionForInteger = i

					'return i
					Exit Function
				End If

			Loop
		End If

	End Function

	''' <summary>
	''' Indexes and counts are Long, but every array access goes through CInt. An index above
	''' Integer.MaxValue therefore throws OverflowException instead of reaching a slot.
	''' </summary>
	Function i_GetTriePositionForStringLong(ByRef sText As String, ByRef sArray() As String, ByRef iLessPointer() As Long, ByRef iMorePointer() As Long, ByRef iLastElement As Long, Optional ByRef iDontAddNewString As Long = 0) As Long

		Dim i As Long 'extracted from linked list
		Dim iPrevious As Long 'extracted from linked list

		If iLastElement = 0 Then
			' trie is empty

			If iDontAddNewString <> 0 Then
				i_GetTriePositionForStringLong = 0
			Else
				iLastElement = 1
				sArray(CInt(iLastElement)) = sText
				iLessPointer(CInt(iLastElement)) = 0
				iMorePointer(CInt(iLastElement)) = 0

				i_GetTriePositionForStringLong = iLastElement
			End If
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				If sText < sArray(CInt(i)) Then
					' resume search from less-pointer

					i = iLessPointer(CInt(i))
					If i = Nothing Then
						If iDontAddNewString <> 0 Then
							'return zero since trie does not already have this string
							i_GetTriePositionForStringLong = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							sArray(CInt(iLastElement)) = sText
							iLessPointer(CInt(iLastElement)) = 0
							iMorePointer(CInt(iLastElement)) = 0

							'insert new element in trie
							iLessPointer(CInt(iPrevious)) = iLastElement
							i_GetTriePositionForStringLong = iLastElement
							Exit Function
						End If
					End If

					'resume search
				ElseIf sText > sArray(CInt(i)) Then
					' resume search from more-pointer

					i = iMorePointer(CInt(i))
					If i = Nothing Then
						If iDontAddNewString <> 0 Then
							'return zero since trie does not already have this string
							i_GetTriePositionForStringLong = 0
							Exit Function
						Else
							'make new position in trie for new item
							iLastElement = iLastElement + 1
							sArray(CInt(iLastElement)) = sText
							iLessPointer(CInt(iLastElement)) = 0
							iMorePointer(CInt(iLastElement)) = 0

							'insert new element in trie
							iMorePointer(CInt(iPrevious)) = iLastElement
							i_GetTriePositionForStringLong = iLastElement
							Exit Function
						End If
					End If

					'resume search
				Else
					'string found
					i_GetTriePositionForStringLong = i

					'return i
					Exit Function
				End If

			Loop
		End If

	End Function

	''' <summary>
	''' inserts a new string into the trie and accumulates a count
	''' 
	''' Returns triepointer to position of string in trie.
	''' </summary>
	Function i_GetTriePositionForStringAndRecordCount(ByRef sText As String, ByRef iFrequency As Integer, ByRef sArray() As String, ByRef iFreqArray() As Integer, ByRef iLessPointer() As Integer, ByRef iMorePointer() As Integer, ByRef iLastElement As Integer) As Integer

		' Keeps a running total per key in iFreqArray. A new node's total is assigned, so a stale
		' value in a reused slot is overwritten, while an existing key adds iFrequency. Example:
		' inserting "cat" with 2 and again with 3 leaves 5.
		Dim i As Integer 'extracted from linked list
		Dim iPrevious As Integer 'extracted from linked list

		If iLastElement = 0 Then
			' trie is empty

			iLastElement = 1
			sArray(iLastElement) = sText
			iFreqArray(iLastElement) = iFrequency

			iLessPointer(iLastElement) = 0
			iMorePointer(iLastElement) = 0

			i_GetTriePositionForStringAndRecordCount = iLastElement
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				If sText < sArray(i) Then
					' resume search from less-pointer

					i = iLessPointer(i)
					If i = Nothing Then
						'make new position in trie for new item
						iLastElement = iLastElement + 1
						sArray(iLastElement) = sText
						iLessPointer(iLastElement) = 0
						iMorePointer(iLastElement) = 0
						iFreqArray(iLastElement) = iFrequency

						'insert new element in trie
						iLessPointer(iPrevious) = iLastElement
						i_GetTriePositionForStringAndRecordCount = iLastElement
						Exit Function
					End If

					'resume search
				ElseIf sText > sArray(i) Then
					' resume search from more-pointer

					i = iMorePointer(i)
					If i = Nothing Then
						'make new position in trie for new item
						iLastElement = iLastElement + 1
						sArray(iLastElement) = sText
						iLessPointer(iLastElement) = 0
						iMorePointer(iLastElement) = 0
						iFreqArray(iLastElement) = iFrequency

						'insert new element in trie
						iMorePointer(iPrevious) = iLastElement
						i_GetTriePositionForStringAndRecordCount = iLastElement
						Exit Function
					End If

					'resume search
				Else
					'string found
					iFreqArray(i) = iFreqArray(i) + iFrequency
					i_GetTriePositionForStringAndRecordCount = i

					Exit Function
				End If

			Loop
		End If

	End Function

	''' <summary>
	''' inserts a new string into the trie and accumulates a count
	''' 
	''' Returns triepointer to position of string in trie.
	''' </summary>
	Function i_GetTriePositionForStringAndRecordCount_DoubleArray(ByRef sText As String, ByRef iFrequency As Integer, ByRef sArray(,) As String, ByRef iCountArray(,) As Integer, ByRef iArrayFirstIndex As Integer, ByRef iLessPointer(,) As Integer, ByRef iMorePointer(,) As Integer, ByRef iLastElement As Integer) As Integer

		' Works like i_GetTriePositionForStringAndRecordCount, but every array is two-dimensional
		' and iArrayFirstIndex picks the row, so several independent trees share one set of
		' arrays. iLastElement is the count for that row only, and the second dimension must reach
		' iLastElement + 1.
		Dim i As Integer 'extracted from linked list
		Dim iPrevious As Integer 'extracted from linked list

		If iLastElement = 0 Then
			' trie is empty

			iLastElement = 1
			sArray(iArrayFirstIndex, iLastElement) = sText
			iCountArray(iArrayFirstIndex, iLastElement) = iFrequency

			iLessPointer(iArrayFirstIndex, iLastElement) = 0
			iMorePointer(iArrayFirstIndex, iLastElement) = 0

			i_GetTriePositionForStringAndRecordCount_DoubleArray = iLastElement
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				If sText < sArray(iArrayFirstIndex, i) Then
					' resume search from less-pointer

					i = iLessPointer(iArrayFirstIndex, i)
					If i = Nothing Then
						'make new position in trie for new item
						iLastElement = iLastElement + 1
						sArray(iArrayFirstIndex, iLastElement) = sText
						iLessPointer(iArrayFirstIndex, iLastElement) = 0
						iMorePointer(iArrayFirstIndex, iLastElement) = 0
						iCountArray(iArrayFirstIndex, iLastElement) = iFrequency

						'insert new element in trie
						iLessPointer(iArrayFirstIndex, iPrevious) = iLastElement
						i_GetTriePositionForStringAndRecordCount_DoubleArray = iLastElement
						Exit Function
					End If

					'resume search
				ElseIf sText > sArray(iArrayFirstIndex, i) Then
					' resume search from more-pointer

					i = iMorePointer(iArrayFirstIndex, i)
					If i = Nothing Then
						'make new position in trie for new item
						iLastElement = iLastElement + 1
						sArray(iArrayFirstIndex, iLastElement) = sText
						iLessPointer(iArrayFirstIndex, iLastElement) = 0
						iMorePointer(iArrayFirstIndex, iLastElement) = 0
						iCountArray(iArrayFirstIndex, iLastElement) = iFrequency

						'insert new element in trie
						iMorePointer(iArrayFirstIndex, iPrevious) = iLastElement
						i_GetTriePositionForStringAndRecordCount_DoubleArray = iLastElement
						Exit Function
					End If

					'resume search
				Else
					'string found
					iCountArray(iArrayFirstIndex, i) = iCountArray(iArrayFirstIndex, i) + iFrequency
					i_GetTriePositionForStringAndRecordCount_DoubleArray = i

					Exit Function
				End If

			Loop
		End If

	End Function

	''' <summary>
	''' inserts a new string into the trie of format string1.string2
	''' and accumulates a count.
	'''  
	''' String1 and string2 by convention are integers set up as
	''' global variables
	'''  
	''' Returns triepointer to position of string in trie.
	''' </summary>
	Function i_GetTriePositionForTwoLongArraysAndRecordCount(ByRef iNumber1 As Integer, ByRef iNumber2 As Integer, ByRef iFrequency As Integer, ByRef iArray1() As Integer, ByRef iArray2() As Integer, ByRef iCountArray() As Integer, ByRef iLessPointer() As Integer, ByRef iMorePointer() As Integer, ByRef iLastElement As Integer) As Integer

		' Keys are pairs ordered first by iNumber1, then by iNumber2. Example: (3, 9) sorts before
		' (4, 1), and (4, 1) before (4, 2). A new pair's count is assigned, and a repeated pair
		' adds iFrequency to it.
		Dim i As Integer 'extracted from linked list
		Dim iPrevious As Integer 'extracted from linked list

		Dim iLessFlag As Integer 'true if new string less than current string; false if same or more
		Dim iMoreFlag As Integer 'true if new string more than current string; false if same or less

		If iLastElement = 0 Then
			' trie is empty

			iLastElement = 1
			iArray1(1) = iNumber1
			iArray2(1) = iNumber2
			iCountArray(1) = iFrequency

			iLessPointer(1) = 0
			iMorePointer(1) = 0

			i_GetTriePositionForTwoLongArraysAndRecordCount = 1
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				' Both flags are reset for every node. When neither is set the pairs are equal and
				' the Else branch is taken.
				iLessFlag = 0
				iMoreFlag = 0
				If iNumber1 < iArray1(i) Then
					iLessFlag = -1
				ElseIf iNumber1 > iArray1(i) Then
					iMoreFlag = -1
				ElseIf iNumber2 < iArray2(i) Then
					iLessFlag = -1
				ElseIf iNumber2 > iArray2(i) Then
					iMoreFlag = -1
				End If

				If iLessFlag <> 0 Then
					' resume search from less-pointer

					i = iLessPointer(i)
					If i = Nothing Then
						'make new position in trie for new item
						iLastElement = iLastElement + 1
						iArray1(iLastElement) = iNumber1
						iArray2(iLastElement) = iNumber2
						iLessPointer(iLastElement) = 0
						iMorePointer(iLastElement) = 0
						iCountArray(iLastElement) = iFrequency

						'insert new element in trie
						iLessPointer(iPrevious) = iLastElement
						i_GetTriePositionForTwoLongArraysAndRecordCount = iLastElement
						Exit Function
					End If

					'resume search
				ElseIf iMoreFlag <> 0 Then
					' resume search from more-pointer

					i = iMorePointer(i)
					If i = Nothing Then
						'make new position in trie for new item
						iLastElement = iLastElement + 1
						iArray1(iLastElement) = iNumber1
						iArray2(iLastElement) = iNumber2
						iLessPointer(iLastElement) = 0
						iMorePointer(iLastElement) = 0
						iCountArray(iLastElement) = iFrequency

						'insert new element in trie
						iMorePointer(iPrevious) = iLastElement
						i_GetTriePositionForTwoLongArraysAndRecordCount = iLastElement
						Exit Function
					End If

					'resume search
				Else
					'string found
					iCountArray(i) = iCountArray(i) + iFrequency
					i_GetTriePositionForTwoLongArraysAndRecordCount = i

					Exit Function
				End If
			Loop
		End If

	End Function

	''' <summary>
	''' inserts a new string into the trie of format string1.string2 
	'''  
	''' String1 and string2 by convention are integers set up as
	''' global variables
	'''  
	''' Returns triepointer to position of string in trie.
	''' </summary>
	Function i_GetTriePositionForTwoLongArrays(ByRef iNumber1 As Integer, ByRef iNumber2 As Integer, ByRef iArray1() As Integer, ByRef iArray2() As Integer, ByRef iLessPointer() As Integer, ByRef iMorePointer() As Integer, ByRef iLastElement As Integer) As Integer

		' Uses the same pair ordering as i_GetTriePositionForTwoLongArraysAndRecordCount, without
		' counts.
		Dim i As Integer 'extracted from linked list
		Dim iPrevious As Integer 'extracted from linked list

		Dim iLessFlag As Integer 'true if new string less than current string; false if same or more
		Dim iMoreFlag As Integer 'true if new string more than current string; false if same or less

		If iLastElement = 0 Then
			' trie is empty

			iLastElement = 1
			iArray1(1) = iNumber1
			iArray2(1) = iNumber2
			iLessPointer(1) = 0
			iMorePointer(1) = 0

			i_GetTriePositionForTwoLongArrays = 1
		Else
			i = 1
			Do
				' iPrevious set to previous value for i

				iPrevious = i
				' Both flags are reset for every node. When neither is set the pairs are equal and
				' the Else branch is taken.
				iLessFlag = 0
				iMoreFlag = 0
				If iNumber1 < iArray1(i) Then
					iLessFlag = -1
				ElseIf iNumber1 > iArray1(i) Then
					iMoreFlag = -1
				ElseIf iNumber2 < iArray2(i) Then
					iLessFlag = -1
				ElseIf iNumber2 > iArray2(i) Then
					iMoreFlag = -1
				End If

				If iLessFlag <> 0 Then
					' resume search from less-pointer

					i = iLessPointer(i)
					If i = Nothing Then
						'make new position in trie for new item
						iLastElement = iLastElement + 1
						iArray1(iLastElement) = iNumber1
						iArray2(iLastElement) = iNumber2
						iLessPointer(iLastElement) = 0
						iMorePointer(iLastElement) = 0

						'insert new element in trie
						iLessPointer(iPrevious) = iLastElement
						i_GetTriePositionForTwoLongArrays = iLastElement
						Exit Function
					End If

					'resume search
				ElseIf iMoreFlag <> 0 Then
					' resume search from more-pointer

					i = iMorePointer(i)
					If i = Nothing Then
						'make new position in trie for new item
						iLastElement = iLastElement + 1
						iArray1(iLastElement) = iNumber1
						iArray2(iLastElement) = iNumber2
						iLessPointer(iLastElement) = 0
						iMorePointer(iLastElement) = 0

						'insert new element in trie
						iMorePointer(iPrevious) = iLastElement
						i_GetTriePositionForTwoLongArrays = iLastElement
						Exit Function
					End If

					'resume search
				Else
					'string found
					i_GetTriePositionForTwoLongArrays = i

					Exit Function
				End If
			Loop
		End If

	End Function
	''' <summary>
	''' Places each entry in the base frequency table (or another datafile
	''' specified by sTextFile) into a trie and a corresponding sorted string array.
	''' </summary>
	''' <remarks>Here the values of sBaseLine are sorted alphabetically 
	''' and frequencies are ignored. If two items in sTextFile are
	''' the same these are put only once in the sorted list, 
	''' so the result is no repetitions. In comparison, the final
	''' trie should be the same even if sTextFile contains 
	''' repetitions or two lines contain elements in different
	''' orders.</remarks>
	Sub ReadFileIntoTrie(ByRef sTextFile As String, ByRef sBaseLineList() As String, ByRef iBaseLineListLessPtr() As Integer, ByRef iBaseLineListMorePtr() As Integer, ByRef iBaseLineListCount As Integer, ByRef iBaseLineListMax As Integer)

		Dim sBaseLine As String
		Dim iBaseRead As System.IO.StreamReader

		' Each non-blank line adds at most one node, at indexes 1 up to the line count, so this
		' upper bound always leaves room. Every call reallocates the arrays and discards any
		' earlier trie.
		iBaseLineListMax = modBasicFileOperations.i_CountLinesInFile(sTextFile, False) + 1
		ReDim sBaseLineList(iBaseLineListMax)
		ReDim iBaseLineListLessPtr(iBaseLineListMax)
		ReDim iBaseLineListMorePtr(iBaseLineListMax)
		iBaseLineListCount = 0


		'put each entry in sTextFile into trie and sorted array
		iBaseRead = New System.IO.StreamReader(sTextFile)
		' The first line is data here; no header is skipped. Duplicate lines return the existing
		' node, so each distinct line is stored once.
		sBaseLine = iBaseRead.ReadLine()

		' ReadLine returns Nothing only at end of file; blank lines come back as "" and are
		' skipped.
		Do While sBaseLine IsNot Nothing
			'add sBaseLine to trie if it is not blank
			If sBaseLine <> "" Then i_GetTriePositionForString(sBaseLine, sBaseLineList, iBaseLineListLessPtr, iBaseLineListMorePtr, iBaseLineListCount)

			sBaseLine = iBaseRead.ReadLine()
		Loop

		iBaseRead.Close()
	End Sub

	''' <summary>
	''' Sets the iLessPointer and iMorePointer arrays in the trie to zero.
	''' These hold array value "pointers" used to keep track of values in
	''' the sorted string list.
	''' </summary>
	''' <remarks>This effectively makes the trie "empty" which is useful if
	''' we want to delete the string values stored in our arrays in order
	''' to add new string values.
	''' 
	''' iCount is the number of strings or values added to the trie position
	''' in the arrays. To make the trie empty, iCount is set to zero.</remarks>
	Public Sub SetTrieToZero(ByRef iLessPtr() As Integer, ByRef iMorePtr() As Integer, ByRef iCount As Integer)
		Dim i As Integer

		Try
			' Clears one slot past iCount so the slot the next insert will use starts with zero
			' pointers. When iCount + 1 is beyond the array bound, the write throws only after
			' every valid slot is cleared, and the empty Catch ends the loop there.
			For i = 0 To iCount + 1
				iLessPtr(i) = Nothing
				iMorePtr(i) = Nothing
			Next i
		Catch ex As Exception

		End Try

		' Setting the count to zero is what empties the trie: the next insert becomes the root at
		' slot 1. Key and value arrays are not cleared and are overwritten as slots are reused.
		iCount = 0

	End Sub

	''' <summary>
	''' Sets the iLessPointer and iMorePointer arrays in the trie to zero.
	''' These hold array value "pointers" used to keep track of values in
	''' the sorted string list. Also sets the freq array to zero.
	''' </summary>
	''' <remarks>This effectively makes the trie "empty" which is useful if
	''' we want to delete the string values stored in our arrays in order
	''' to add new string values.
	''' 
	''' iCount is the number of strings or values added to the trie position
	''' in the arrays. To make the trie empty, iCount is set to zero.</remarks>
	Public Sub SetTrieAndFreqToZero(ByRef iLessPtr() As Integer, ByRef iMorePtr() As Integer, ByRef iFreq() As Integer, ByRef iCount As Integer)
		Dim i As Integer

		Try
			' Same bound handling as SetTrieToZero: the loop stops at the array bound through the
			' empty Catch.
			For i = 0 To iCount + 1
				iLessPtr(i) = Nothing
				iMorePtr(i) = Nothing
				' Frequencies are cleared because routines such as
				' ReadTrieOfColumnValuesAndFrequencies add to the count of a new slot instead of
				' assigning it, so stale counts would otherwise carry over.
				iFreq(i) = Nothing
			Next i
		Catch ex As Exception

		End Try

		iCount = 0

	End Sub


	''' <summary>
	''' Each value in column iNameCol in sTabSepDataFile is placed in a trie
	''' (with sName or Sort Array and iNameLessPtr & iNameMorePtr as the less
	''' and more pointers). 
	''' </summary>
	''' <remarks>In addition, the value of sNameLine is set equal to the entire
	''' row of cells in which the value sName is found in column iNameCol.
	''' The last row encountered for each value in iNameCol is retained
	''' in the sNameLine array. The first line of sTabSepDataFile is
	''' returned in sHeader.
	''' Rows of sTabSepDataFile with fewer entries than iNameCol + 1
	''' are ignored.</remarks>
	Public Sub ReadTrieOfColumnValuesAndLinesAndHeader(ByRef sTabSepDataFile As String, ByRef iNameCol As Integer, ByRef sHeader As String, _
		 ByRef sName() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef sNameLine() As String, _
		ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim sInputLine As String
		Dim sLine() As String
		Dim i As Integer

		Dim xRead As System.IO.StreamReader

		' Arrays are created only when iNameMax is below 1. Otherwise the caller's arrays and
		' count are kept, and new values join the existing trie.
		If iNameMax < 1 Then
			'begin with 1000 items in array
			iNameMax = 1000
			ReDim sName(iNameMax)
			ReDim iNameLessPtr(iNameMax)
			ReDim iNameMorePtr(iNameMax)
			ReDim sNameLine(iNameMax)
			iNameCount = 0
		End If

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sHeader = xRead.ReadLine()
		' For an empty file the header is Nothing and the loop is skipped.
		If sHeader Is Nothing Then
			sInputLine = sHeader
		Else
			sInputLine = xRead.ReadLine()
		End If

		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			' Rows with too few fields are skipped; with iNameCol 2 a row needs at least three
			' tab-separated fields.
			If Not UBound(sLine) < iNameCol Then
				' An insert writes to index iNameCount + 1, so once the count reaches the upper
				' bound the arrays must grow first. Example: bound 1000 with 1000 entries doubles
				' to 2000. A caller-supplied iNameMax of 1 or more must equal the real upper bound
				' of all the arrays.
				If iNameCount = iNameMax Then
					'double size of array
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
					ReDim Preserve sNameLine(iNameMax)
				End If

				'add value to trie
				i = i_GetTriePositionForString(sLine(iNameCol), sName, iNameLessPtr, iNameMorePtr, iNameCount)
				' A repeated key overwrites the stored line, so the last row for each key is kept.
				sNameLine(i) = sInputLine
			End If

			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub
	''' <summary>
	''' Reads every file in the folder matching sPattern. Each file's header is skipped, and counts
	''' accumulate across files in the same trie.
	''' </summary>
	Public Sub ReadTrieOfColumnValuesAndFrequenciesFolder(ByRef sTabSepDataFolder As String, ByRef sPattern As String, ByRef iNameCol As Integer, ByRef sName() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameFreq() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim sFiles() As String = System.IO.Directory.GetFiles(sTabSepDataFolder, sPattern)

		ReadTrieOfColumnValuesAndFrequenciesFiles(sFiles, iNameCol, sName, iNameLessPtr, iNameMorePtr, iNameFreq, iNameCount, iNameMax)
	End Sub
	''' <summary>
	''' Only the first call can create the arrays, when iNameMax is below 1. Later files add to the
	''' same count and frequencies.
	''' </summary>
	Public Sub ReadTrieOfColumnValuesAndFrequenciesFiles(ByRef sTabSepDataFiles() As String, ByRef iNameCol As Integer, ByRef sName() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameFreq() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim i As Integer

		'read in each file in sTabSepDataFiles
		For i = 0 To UBound(sTabSepDataFiles)
			ReadTrieOfColumnValuesAndFrequencies(sTabSepDataFiles(i), iNameCol, sName, iNameLessPtr, iNameMorePtr, iNameFreq, iNameCount, iNameMax)
		Next i

	End Sub
	''' <summary>
	''' Each value in column iNameCol in sTabSepDataFile is placed in a trie
	''' (with sName or Sort Array and iNameLessPtr & iNameMorePtr as the less
	''' and more pointers). The numeric values in column iScoreCol are summed
	''' for each value of column iNameCol and the total is stored in fNameScore
	''' at the position in the sort array corresponding to the position in the trie.
	''' </summary>
	Public Sub ReadTrieOfColumnValuesAndDouble(ByRef sTabSepDataFile As String, ByRef iNameCol As Integer, ByRef iScoreCol As Integer, ByRef sName() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef fNameScore() As Double, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim sInputLine As String
		Dim sLine() As String
		Dim i As Integer
		' Rows are checked against the highest column used, so both indexes below are valid.
		Dim iReadCol As Integer = Math.Max(iNameCol, iScoreCol)

		Dim xRead As System.IO.StreamReader

		If iNameMax < 1 Then
			'begin with one item in array for each line in file if value not input for iNameMax
			iNameMax = i_CountLinesInFile(sTabSepDataFile, False)
			ReDim sName(iNameMax)
			ReDim iNameLessPtr(iNameMax)
			ReDim iNameMorePtr(iNameMax)
			ReDim fNameScore(iNameMax)
			iNameCount = 0
		End If

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		' The first line is a header and is read past; an empty file skips the loop.
		If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			If Not UBound(sLine) < iReadCol Then
				If iNameCount = iNameMax Then
					'double size of array
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
					ReDim Preserve fNameScore(iNameMax)
				End If

				'add value to trie
				i = i_GetTriePositionForString(sLine(iNameCol), sName, iNameLessPtr, iNameMorePtr, iNameCount)
				' Val reads the leading number and ignores the rest, and gives 0 for text that
				' does not start with one. Example: "12abc" adds 12 and "n/a" adds 0. It always
				' uses a period as the decimal separator.
				fNameScore(i) += Val(sLine(iScoreCol))
			End If

			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub

	''' <summary>
	''' Each value in column iTrieCol in sTabSepDataFile is placed in a trie
	''' (with sName or Sort Array and iNameLessPtr & iNameMorePtr as the less
	''' and more pointers). Column iSecondCol is then treated as complementary
	''' information to attach to items in iTrieCol. The value of iSecondCol is
	''' kept in the array sNameScore at the position in the sort array 
	''' corresponding to the position of the item in the trie.
	''' </summary>
	Public Sub ReadTrieOfColumnValuesAndString(ByRef sTabSepDataFile As String, ByVal iTrieCol As Integer, ByVal iSecondCol As Integer, ByRef sName() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef sNameScore() As String, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim sInputLine As String
		Dim sLine() As String
		Dim i As Integer
		Dim iReadCol As Integer = Math.Max(iTrieCol, iSecondCol)

		Dim xRead As System.IO.StreamReader

		If iNameMax < 1 Then
			'begin with one item in array for each line in file if value not input for iNameMax
			iNameMax = i_CountLinesInFile(sTabSepDataFile, False)
			ReDim sName(iNameMax)
			ReDim iNameLessPtr(iNameMax)
			ReDim iNameMorePtr(iNameMax)
			ReDim sNameScore(iNameMax)
			iNameCount = 0
		End If

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			If Not UBound(sLine) < iReadCol Then
				If iNameCount = iNameMax Then
					'double size of array
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
					ReDim Preserve sNameScore(iNameMax)
				End If

				'add value to trie
				i = i_GetTriePositionForString(sLine(iTrieCol), sName, iNameLessPtr, iNameMorePtr, iNameCount)
				' A repeated key overwrites the attached value, so the last row wins.
				sNameScore(i) = sLine(iSecondCol)
			End If

			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub
	''' <summary>
	''' Each value in column iTrieCol in sTabSepDataFile is placed in a trie
	''' (with sName or Sort Array and iNameLessPtr & iNameMorePtr as the less
	''' and more pointers). Columns iSecondCol and iThirdCol are then treated as complementary
	''' information to attach to items in iTrieCol. The values of iSecondCol are 
	''' kept in the array sNameSecondCol and the values of iThirdCol are 
	''' kept in the array sNameThirdCol at the position in the sort array
	''' corresponding to the position of the item in the trie.
	''' </summary>
	Public Sub ReadTrieOfColumnValuesAndStringAndString(ByRef sTabSepDataFile As String, ByVal iTrieCol As Integer, ByVal iSecondCol As Integer, ByVal iThirdCol As Integer, ByRef sName() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef sNameSecondCol() As String, ByRef sNameThirdCol() As String, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim sInputLine As String
		Dim sLine() As String
		Dim i As Integer
		' A row is used only if all three columns exist.
		Dim iReadCol As Integer = Math.Max(Math.Max(iTrieCol, iSecondCol), iThirdCol)

		Dim xRead As System.IO.StreamReader

		If iNameMax < 1 Then
			'begin with one item in array for each line in file if value not input for iNameMax
			iNameMax = i_CountLinesInFile(sTabSepDataFile, False)
			ReDim sName(iNameMax)
			ReDim iNameLessPtr(iNameMax)
			ReDim iNameMorePtr(iNameMax)
			ReDim sNameSecondCol(iNameMax)
			ReDim sNameThirdCol(iNameMax)
			iNameCount = 0
		End If

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			If Not UBound(sLine) < iReadCol Then
				If iNameCount = iNameMax Then
					'double size of array
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
					ReDim Preserve sNameSecondCol(iNameMax)
					ReDim Preserve sNameThirdCol(iNameMax)
				End If

				'add value to trie
				i = i_GetTriePositionForString(sLine(iTrieCol), sName, iNameLessPtr, iNameMorePtr, iNameCount)
				sNameSecondCol(i) = sLine(iSecondCol)
				' Both attached values come from the same row, so they stay paired; the last row
				' for a key wins.
				sNameThirdCol(i) = sLine(iThirdCol)
			End If

			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub

	''' <summary>
	''' Each value in column iNameCol in sTabSepDataFile is placed in a trie
	''' (with sName or Sort Array and iNameLessPtr & iNameMorePtr as the less
	''' and more pointers). Each time the value in iNameCol is encountered,
	''' the value in iNameFreq at the position in the Sort Array corresponding
	''' to the position in the trie is incremented by one.
	''' </summary>
	Public Sub ReadTrieOfColumnValuesAndFrequencies(ByRef sTabSepDataFile As String, ByRef iNameCol As Integer, ByRef sName() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameFreq() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim sInputLine As String
		Dim sLine() As String
		Dim i As Integer

		Dim xRead As System.IO.StreamReader

		If iNameMax < 1 Then
			'begin with 100000 items in array
			iNameMax = 100000
			ReDim sName(iNameMax)
			ReDim iNameLessPtr(iNameMax)
			ReDim iNameMorePtr(iNameMax)
			ReDim iNameFreq(iNameMax)
			iNameCount = 0
		End If

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			If Not UBound(sLine) < iNameCol Then
				If iNameCount = iNameMax Then
					'double size of array
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
					ReDim Preserve iNameFreq(iNameMax)
				End If

				'add value to trie
				i = i_GetTriePositionForString(sLine(iNameCol), sName, iNameLessPtr, iNameMorePtr, iNameCount)
				' A new slot is incremented, not assigned, so it must start at 0. Arrays created
				' or enlarged here start at zero, but reused arrays must be cleared first, for
				' example with SetTrieAndFreqToZero.
				iNameFreq(i) += 1
			End If

			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub

	''' <summary> Each value/item in column iNameCol in sTabSepDataFile is 
	''' placed in a trie (with sName or Sort Array and iNameLessPtr & iNameMorePtr as the 
	''' less and more pointers). </summary>
	Public Sub ReadTrieOfColumnValues(ByRef sTabSepDataFile As String, ByRef iNameCol As Integer, ByRef sName() As String, _
		ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim sInputLine As String
		Dim sLine() As String
		Dim i As Integer

		Dim xRead As System.IO.StreamReader

		If iNameMax < 1 Then
			'begin with 1000 items in array
			iNameMax = 1000
			ReDim sName(iNameMax)
			ReDim iNameLessPtr(iNameMax)
			ReDim iNameMorePtr(iNameMax)
			iNameCount = 0
		End If

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			If Not UBound(sLine) < iNameCol Then
				If iNameCount = iNameMax Then
					'double size of array
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
				End If

				'add value to trie
				i = i_GetTriePositionForString(sLine(iNameCol), sName, iNameLessPtr, iNameMorePtr, iNameCount)
			End If

			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub

	''' <summary>Each unique value in column 0 of sTabSepDataFile is
	''' placed in a trie whose sorted string array and arrays of
	''' less and more pointers are given by sName(), iNameLessPtr(),
	''' and iNameMorePtr(). The values in columns 1, 2, and 3 are stored
	''' in sString2, fDouble3 and fDouble4.</summary>
	''' <remarks>It is assumed that the first row of sTabSepDataFile gives the
	''' column headers. Rows with fewer than four columns are ignored.</remarks>
	''' <param name="sTabSepDataFile">Path and filename of the tab-separated
	'''  data file with column headers in the first row.</param>
	''' <param name="sName">On output, an array of sorted strings equal to the unique
	''' elements in column 0 of sTabSepDataFile.</param>
	''' <param name="iNameLessPtr">An array of pointers to the trie of values in sName.
	''' On output, the less pointers from this trie are stored in iNameLessPtr.</param>
	''' <param name="iNameMorePtr">An array of pointers to the trie of values in sName.
	''' On output, the more pointers from this trie are stored in iNameMorePtr.</param>
	''' <param name="sString2">An array to contain the values of column 1 of sTabSepDataFile
	''' in the same order as the corresponding values in the first column. If column 0
	''' has repeated values, the last value encountered is kept.</param>
	''' <param name="fDouble3">An array containing the values of column 2 of sTabSepDataFile
	''' corresponding to the same order of the values in the first column. If column 0
	''' has repeated values, the last value encountered is kept.</param>
	''' <param name="fDouble4">An array containing the values of column 3 of sTabSepDataFile
	''' corresponding to the same order of the values in the first column. If column 0
	''' has repeated values, the last value encountered is kept.</param>
	Public Sub ReadTrieOfColumnValuesStringStringDoubleDouble(ByRef sTabSepDataFile As String, ByRef sName() As String, _
		ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer, _
		ByRef sString2() As String, ByRef fDouble3() As Double, ByRef fDouble4() As Double)

		Dim sInputLine As String
		Dim sLine() As String
		Dim i As Integer

		Dim xRead As System.IO.StreamReader

		If iNameMax < 1 Then
			'begin with 1000 items in array
			iNameMax = 1000
			ReDim sName(iNameMax)
			ReDim iNameLessPtr(iNameMax)
			ReDim iNameMorePtr(iNameMax)
			iNameCount = 0
		End If
		' These are recreated on every call without Preserve, so values for keys from an earlier
		' call are cleared while the trie keeps those keys.
		ReDim sString2(iNameMax)
		ReDim fDouble3(iNameMax)
		ReDim fDouble4(iNameMax)

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			' Columns 0 to 3 are fixed, so a row needs at least four fields.
			If Not UBound(sLine) < 3 Then
				If iNameCount = iNameMax Then
					'double size of array
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
					ReDim Preserve sString2(iNameMax)
					ReDim Preserve fDouble3(iNameMax)
					ReDim Preserve fDouble4(iNameMax)
				End If

				'add value to trie
				i = i_GetTriePositionForString(sLine(0), sName, iNameLessPtr, iNameMorePtr, iNameCount)
				sString2(i) = sLine(1)
				' Val gives 0 for text that does not start with a number.
				fDouble3(i) = Val(sLine(2))
				fDouble4(i) = Val(sLine(3))
			End If

			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub


	''' <summary> Each unique value in column iNameCol of sTabSepDataFile is
	''' placed in a trie (with sName or Sort Array and iNameLessPtr & iNameMorePtr
	''' as the less and more pointers)</summary>
	''' <remarks> If a cell in column iNameCol of sTabSepDataFile contains 
	''' the separator sSeparator, the cell is split on the first character of
	''' sSeparator and each value is entered separately into the trie.
	''' NOTE: Leading and trailing spaces are *not* removed from strings. </remarks>
	Public Sub ReadTrieOfMultipleColumnValues(ByRef sTabSepDataFile As String, ByRef iNameCol As Integer, ByRef sSeparator As String, ByRef sName() As String, _
		ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim sInputLine As String
		Dim sMultipleValues() As String
		Dim sLine() As String
		Dim i As Integer
		Dim j As Integer

		Dim xRead As System.IO.StreamReader

		If iNameMax < 1 Then
			'begin with 1000 items in array
			iNameMax = 1000
			ReDim sName(iNameMax)
			ReDim iNameLessPtr(iNameMax)
			ReDim iNameMorePtr(iNameMax)
			iNameCount = 0
		End If

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			If Not UBound(sLine) < iNameCol Then
				If iNameCount = iNameMax Then
					'double size of array
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
				End If

				' The test looks for the whole separator string, but the split below uses only its
				' first character.
				If sLine(iNameCol).IndexOf(sSeparator) < 0 Then
					'separator does not appear in cell

					'add value to trie
					i = i_GetTriePositionForString(sLine(iNameCol), sName, iNameLessPtr, iNameMorePtr, iNameCount)

				Else
					' cell contains separator, so add each sub-value to trie
					sMultipleValues = sLine(iNameCol).Split(CChar(sSeparator))

					' Reserves room for every part of the cell before any is inserted, since the
					' check above covers only one insert. Each part can add a node at index
					' iNameCount + 1, so k = UBound + 1 parts need iNameCount + k <= iNameMax.
					' Example: iNameMax 1000, iNameCount 998 and three parts (UBound 2) gives 998
					' >= 998, so the arrays double to 2000.
					If iNameCount >= iNameMax - UBound(sMultipleValues) Then
						'double size of array
						iNameMax = iNameMax * 2
						ReDim Preserve sName(iNameMax)
						ReDim Preserve iNameLessPtr(iNameMax)
						ReDim Preserve iNameMorePtr(iNameMax)
					End If

					For j = 0 To UBound(sMultipleValues)
						' Empty parts, such as those between two adjacent separators, are not
						' entered.
						If sMultipleValues(j) <> "" Then
							'add value to trie
							i = i_GetTriePositionForString(sMultipleValues(j), sName, iNameLessPtr, iNameMorePtr, iNameCount)
						End If
					Next j

				End If
			End If


			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub


	''' <summary>Each value in the column specified by iNameCol in sTabSepDataFile
	''' is placed in a trie (with sName or Sort Array, iNameLessPtr, iNameMorePtr
	''' as the less and more pointers). 
	''' Each time a value in column iNameCol is encountered, the value of
	''' iNameFreq at the position of sName in the trie is incremented by one.
	''' </summary>
	''' <remarks>If a cell in column iNameCol of sTabSepDataFile contains 
	''' the separator sSeparator, the cell is split on the first character of
	''' sSeparator and each value is entered separately into the trie and the
	''' value of iNameFreq is updated for each one that is encountered.
	''' NOTE: Leading and trailing spaces are *not* removed from strings.
	''' To remove them, use ReadTrieOfMultipleColumnValuesTrimmedFreq instead.
	''' </remarks>
	Public Sub ReadTrieOfMultipleColumnValuesFreq(ByRef sTabSepDataFile As String, ByRef iNameCol As Integer, ByRef sSeparator As String, ByRef sName() As String, _
		ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameFreq() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim sInputLine As String
		Dim sMultipleValues() As String
		Dim sLine() As String
		Dim j As Integer

		Dim xRead As System.IO.StreamReader

		If iNameMax < 1 Then
			'begin with 1000 items in array
			iNameMax = 1000
			ReDim sName(iNameMax)
			ReDim iNameLessPtr(iNameMax)
			ReDim iNameMorePtr(iNameMax)
			ReDim iNameFreq(iNameMax)
			iNameCount = 0
		End If

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			If Not UBound(sLine) < iNameCol Then
				If iNameCount = iNameMax Then
					'double size of array
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
					ReDim Preserve iNameFreq(iNameMax)
				End If

				If sLine(iNameCol).IndexOf(sSeparator) < 0 Then
					'separator does not appear in cell

					'update value trie and frequency array
					iNameFreq(i_GetTriePositionForString(sLine(iNameCol), sName, iNameLessPtr, iNameMorePtr, iNameCount)) += 1

				Else
					' cell contains separator, so add each sub-value to trie
					sMultipleValues = sLine(iNameCol).Split(CChar(sSeparator))

					' Same reservation as in ReadTrieOfMultipleColumnValues: room for UBound + 1
					' new nodes is made before the parts are inserted.
					If iNameCount >= iNameMax - UBound(sMultipleValues) Then
						'double size of array
						iNameMax = iNameMax * 2
						ReDim Preserve sName(iNameMax)
						ReDim Preserve iNameLessPtr(iNameMax)
						ReDim Preserve iNameMorePtr(iNameMax)
						ReDim Preserve iNameFreq(iNameMax)
					End If

					For j = 0 To UBound(sMultipleValues)
						If sMultipleValues(j) <> "" Then

							'update value trie and frequency array
							iNameFreq(i_GetTriePositionForString(sMultipleValues(j), sName, iNameLessPtr, iNameMorePtr, iNameCount)) += 1
						End If
					Next j


				End If
			End If

			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub


	''' <summary>Each value in the column specified by iNameCol in sTabSepDataFile
	''' is placed in a trie (with sName or Sort Array, iNameLessPtr, iNameMorePtr
	''' as the less and more pointers). 
	''' Each time a value in column iNameCol is encountered, the value of
	''' iNameFreq at the position of sName in the trie is incremented by one.
	''' </summary>
	''' <remarks>If a cell in column iNameCol of sTabSepDataFile contains 
	''' the separator sSeparator, the cell is split on the first character of
	''' sSeparator and each value is entered separately into the trie and the
	''' value of iNameFreq is updated for each one that is encountered.
	''' NOTE: Leading and trailing spaces are removed from strings.</remarks>
	Public Sub ReadTrieOfMultipleColumnValuesTrimmedFreq(ByRef sTabSepDataFile As String, ByRef iNameCol As Integer, ByRef sSeparator As String, ByRef sName() As String, _
		ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameFreq() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer)
		Dim sInputLine As String
		Dim sMultipleValues() As String
		Dim sLine() As String
		Dim j As Integer

		Dim xRead As System.IO.StreamReader

		If iNameMax < 1 Then
			'begin with 1000 items in array
			iNameMax = 1000
			ReDim sName(iNameMax)
			ReDim iNameLessPtr(iNameMax)
			ReDim iNameMorePtr(iNameMax)
			ReDim iNameFreq(iNameMax)
			iNameCount = 0
		End If

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			If Not UBound(sLine) < iNameCol Then
				If iNameCount = iNameMax Then
					'double size of array
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
					ReDim Preserve iNameFreq(iNameMax)
				End If

				If sLine(iNameCol).IndexOf(sSeparator) < 0 Then
					'separator does not appear in cell

					'update value trie and frequency array
					iNameFreq(i_GetTriePositionForString(sLine(iNameCol).Trim, sName, iNameLessPtr, iNameMorePtr, iNameCount)) += 1

				Else
					' cell contains separator, so add each sub-value to trie
					sMultipleValues = sLine(iNameCol).Split(CChar(sSeparator))

					' Same reservation as in ReadTrieOfMultipleColumnValues: room for UBound + 1
					' new nodes is made before the parts are inserted.
					If iNameCount >= iNameMax - UBound(sMultipleValues) Then
						'double size of array
						iNameMax = iNameMax * 2
						ReDim Preserve sName(iNameMax)
						ReDim Preserve iNameLessPtr(iNameMax)
						ReDim Preserve iNameMorePtr(iNameMax)
						ReDim Preserve iNameFreq(iNameMax)
					End If

					For j = 0 To UBound(sMultipleValues)
						' The empty test runs before Trim, so a part made only of spaces is
						' entered as the empty string.
						If sMultipleValues(j) <> "" Then

							'update value trie and frequency array
							iNameFreq(i_GetTriePositionForString(sMultipleValues(j).Trim, sName, iNameLessPtr, iNameMorePtr, iNameCount)) += 1
						End If
					Next j

				End If
			End If
			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub

	''' <summary> 
	''' Each unique value in iNameCol of sTabSepDataFile is placed in a trie
	''' whose sorted string list is sName; pointers for the less and more
	''' branches of the trie are held in the parallel array iNameLessPtr and
	''' iNameMorePtr. The value in column iValueCol of each row is recorded
	''' in iNameValue(iNameValueRow, pos), where pos is the position in the
	''' trie of the value in column iNameCol of that row. If the header is stated
	''' to be in the first row, this is ignored when reading the file.
	''' If bBlockNewValuesFromTrie is true, values not already in the trie
	''' are skipped.
	''' </summary>
	Public Sub ReadTrieOfColumnValueFrequenciesMultipleValues(ByRef sTabSepDataFile As String, ByRef bFirstLineIsHeader As Boolean, ByVal bBlockNewValuesFromTrie As Boolean, ByRef iNameCol As Integer, ByRef iValueCol As Integer, ByRef sName() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameCount As Integer, ByRef iNameValue(,) As Integer, ByRef iNameValueRow As Integer)
		' Nothing here enlarges any array. The second dimension of iNameValue must cover every
		' index the trie can return. Without blocking, sName and the pointer arrays must already
		' have room for the new keys.
		Dim sInputLine As String
		Dim sLine() As String
		Dim i As Integer

		Dim xRead As System.IO.StreamReader

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		' The first line is skipped only when bFirstLineIsHeader is True; otherwise it is read as
		' data.
		If bFirstLineIsHeader Then
			If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		End If
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			If Not UBound(sLine) < iNameCol Then

				'if bBlockNewValuesFromTrie = true, then i = 0 upon return and item not in trie
				i = i_GetTriePositionForString(sLine(iNameCol), sName, iNameLessPtr, iNameMorePtr, iNameCount, bBlockNewValuesFromTrie)
				' In blocked mode 0 means the key is not in the trie.
				If i > 0 Then
					' The row check covers only iNameCol, so a missing iValueCol, a value outside
					' Integer range for CInt, or an index outside iNameValue throws here, and the
					' empty Catch drops that one value.
					Try
						iNameValue(iNameValueRow, i) = CInt(Val(sLine(iValueCol)))
					Catch ex As Exception

					End Try
				End If
			End If
			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub

	''' <summary> 
	''' Each unique value in iNameCol of sTabSepDataFile is placed in a trie
	''' whose sorted string list is sName; pointers for the less and more
	''' branches of the trie are held in the parallel array iNameLessPtr and
	''' iNameMorePtr. The value in column iValueCol of each row is recorded
	''' in iFreq at the position in the trie of the value in column iNameCol
	''' of that row. If the header is stated to be in the first row, this is
	''' ignored when reading the file. If bBlockNewValuesFromTrie is true,
	''' values not already in the trie are skipped; otherwise the arrays are
	''' enlarged as needed.
	''' </summary>
	Public Sub ReadTrieOfColumnValueFrequencies(ByRef sTabSepDataFile As String, ByRef bFirstLineIsHeader As Boolean, ByVal bBlockNewValuesFromTrie As Boolean, ByRef iNameCol As Integer, ByRef iValueCol As Integer, ByRef sName() As String, ByRef iNameLessPtr() As Integer, ByRef iNameMorePtr() As Integer, ByRef iNameCount As Integer, ByRef iNameMax As Integer, ByRef iFreq() As Integer)
		Dim sInputLine As String
		Dim sLine() As String
		Dim i As Integer

		Dim xRead As System.IO.StreamReader

		xRead = New System.IO.StreamReader(sTabSepDataFile)
		sInputLine = xRead.ReadLine()
		If bFirstLineIsHeader Then
			If sInputLine IsNot Nothing Then sInputLine = xRead.ReadLine()
		End If
		Do While sInputLine IsNot Nothing
			sLine = sInputLine.Split(Chr(9))
			If Not UBound(sLine) < iNameCol Then
				' Growth is skipped in blocked mode because no node can be added then. iNameMax
				' must be at least 1, since doubling zero leaves the arrays at zero. It must also
				' match the real upper bound of the four arrays, because this routine never
				' creates them.
				If bBlockNewValuesFromTrie = False AndAlso iNameMax = iNameCount Then

					'make array larger
					iNameMax = iNameMax * 2
					ReDim Preserve sName(iNameMax)
					ReDim Preserve iNameLessPtr(iNameMax)
					ReDim Preserve iNameMorePtr(iNameMax)
					ReDim Preserve iFreq(iNameMax)

				End If

				'if bBlockNewValuesFromTrie = true, then i = 0 upon return and item not in trie
				i = i_GetTriePositionForString(sLine(iNameCol), sName, iNameLessPtr, iNameMorePtr, iNameCount, bBlockNewValuesFromTrie)
				' In blocked mode 0 means the key is not in the trie.
				If i > 0 Then
					' The row check covers only iNameCol, so a missing iValueCol or a value
					' outside Integer range throws here, and the empty Catch drops that one value.
					Try
						' The value is assigned, not summed, so the last row for each key wins.
						iFreq(i) = CInt(Val(sLine(iValueCol)))
					Catch ex As Exception

					End Try
				End If
			End If
			sInputLine = xRead.ReadLine()
		Loop

		xRead.Close()
	End Sub

End Module
