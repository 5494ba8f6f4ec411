' Builds spelling variants of university names for matching, loads one country's institution names
' and IDs from a tab-separated file, collects the affiliation IDs found in a tab-separated Scopus
' download and saves them sorted by name, and chains two routines that count Scopus results by
' subscriber status. Name variants come from a deduplicated copy of a pipe-separated list,
' normalised first by RemoveDiacritics and StandardiseHyphens, with AddUniNameVariantIfUnique
' appending each new form and moving the shared last-used index. s_ListScopusAffiliationIDs must
' run ListScopusAffiliationIDs before SaveScopusAffiliationIDs, because the save reads the
' parallel name, country and ID arrays that the first routine fills at slots 1 to the returned
' count. No module fields are declared; all state passes through ByRef arrays and counters.
Option Strict Off
Option Explicit On

Imports System.IO

Module WoSandScopus


    ''' <summary>
    ''' Takes a pipe-separated list of names and a country, and returns through
    ''' sUniversityNameListFull an array holding each distinct original name followed by the
    ''' generated variants, with iUniversityNameListFullLast set to the last used index as text.
    ''' Slots beyond that index are Nothing, so callers must bound their loops by it, not by UBound.
    ''' Variants are built only from originals, never from other variants. Example: "University of
    ''' Leeds" with country "UK" ends as "University of Leeds", "The University of Leeds", "Leeds
    ''' University", "The Leeds University", with last index "3".
    ''' </summary>
    Public Sub UniversityNamesAddAlternativesNoDiacritics(ByRef sUniversityNameList As String, ByRef sCountry As String, ByRef sUniversityNameListFull() As String, ByRef iUniversityNameListFullLast As String)
        'This is an updated version of UniversityNamesAddAlternatives, modified as the program is being used to search index for Dutch-language and
        'English-language university names. All diacritics are therefore removed in this procedure.

        Dim i_UniversityNameListFullInitialPtr, i_UniversityNameListFullMax As Integer
        Dim s_University() As String
        Dim i_UniversityCount, i_University, i_Univ2, i_Last, iUniversityNameListFullFirst As Integer
        Dim bAlreadyOnList As Boolean
        Dim s_LastUniversityCount, s_Prefix, s_UniversityAltName As String

        ' Normalisation happens before the split, so the dedupe below and every prefix or suffix
        ' test compare normalised text. The caller's string is passed ByRef to both calls, so any
        ' change they make also reaches the caller.
        Call RemoveDiacritics(sUniversityNameList)
        Call StandardiseHyphens(sUniversityNameList)

        'First split out and add to list the original items (create a dimensioned list)
        sUniversityNameListFull = sUniversityNameList.Split("|")

        'Now add variants to the list of these original items
        'Set the last non-null name, "z" and at the same time set the UBound
        i_UniversityNameListFullMax = System.Math.Max(50, Microsoft.VisualBasic.UBound(sUniversityNameListFull))
        ' At least 51 slots, enough for all originals. Originals and every variant added below share
        ' this space, and AddUniNameVariantIfUnique doubles it when it is full.
        Dim sUniversityNameListFullCopy(i_UniversityNameListFullMax) As String

        ' -1 marks the copy as empty: the inner scan below then runs no times and the first
        ' original lands in slot 0.
        i_Last = -1
        ' Keeps the first occurrence of each original, comparing exactly and case-sensitively
        ' against those already kept, so "A|B|A" leaves A in slot 0, B in slot 1 and i_Last at 1.
        ' An empty input string splits to one empty element, which is kept and later yields the
        ' variant "The ".
        For i_University = 0 To Microsoft.VisualBasic.UBound(sUniversityNameListFull)
            bAlreadyOnList = False
            For i_Univ2 = 0 To i_Last
                If sUniversityNameListFull(i_University) = sUniversityNameListFullCopy(i_Univ2) Then
                    bAlreadyOnList = True
                    Exit For
                End If
            Next
            If Not bAlreadyOnList Then
                i_Last = i_Last + 1
                sUniversityNameListFullCopy(i_Last) = sUniversityNameListFull(i_University)
            End If
        Next

        Dim i As Boolean
        i = False

        'Now add standard name variants
        s_LastUniversityCount = CStr(i_Last)

        ' The bound is the last original's index, fixed before any variant is added. i_Last grows
        ' as variants are appended, but every loop below reads only slots 0 to this bound, so
        ' variants never spawn further variants and each country block works on the same
        ' originals.
        For i_University = 0 To CInt(s_LastUniversityCount)

            'Remove "The " prefix if there, otherwise add "The"
            If sUniversityNameListFullCopy(i_University).IndexOf("The ") = 0 Then
                s_UniversityAltName = sUniversityNameListFullCopy(i_University).Substring(4)
            Else
                s_UniversityAltName = "The " & sUniversityNameListFullCopy(i_University)
            End If
            ' The array is passed ByRef because the helper may replace it with a larger one; the
            ' helper advances i_Last only when the variant is new.
            Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
        Next

        'Now remove commas
        For i_University = 0 To CInt(s_LastUniversityCount)
            ' Commas are deleted rather than replaced by spaces, so "University of California,
            ' Davis" becomes "University of California Davis". Variants from the earlier "The"
            ' step are not revisited, so no comma-free "The" form is made here.
            If sUniversityNameListFullCopy(i_University).IndexOf(",") >= 0 Then
                s_UniversityAltName = sUniversityNameListFullCopy(i_University).Replace(",", "")
                Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
            End If
        Next

        'First assume that all names are in 'University of xxxxxxxx' form and add abbreviated name
        For i_University = 0 To CInt(s_LastUniversityCount)
            ' 14 is the length of "University of ", so "University of Leeds" yields "Leeds
            ' University". Names that start with "The University of" fail the position-0 test and
            ' get no variant here.
            If sUniversityNameListFullCopy(i_University).IndexOf("University of ") = 0 Then
                s_UniversityAltName = sUniversityNameListFullCopy(i_University).Substring(14) & " University"
                Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
            End If
        Next

        For i_University = 0 To CInt(s_LastUniversityCount)
            If sUniversityNameListFullCopy(i_University).IndexOf("University of ") = 0 Then
                ' Same match as the previous loop, producing "The Leeds University" from
                ' "University of Leeds".
                s_UniversityAltName = "The " & sUniversityNameListFullCopy(i_University).Substring(14) & " University"
                Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
            End If
        Next

        'Now assume that all names are in 'xxxxxxxx University' form and add full name
        For i_University = 0 To CInt(s_LastUniversityCount)
            ' 11 is the length of " University". The test accepts the suffix only when its first
            ' occurrence sits at the end, so "Leeds University" (length 16, found at 5) yields
            ' "University of Leeds". The Length > 11 guard matters for two cases: a 10-character
            ' name without the word gives IndexOf -1, which equals 10 - 11, and the 11-character
            ' name " University" on its own would leave an empty place name.
            If sUniversityNameListFullCopy(i_University).IndexOf(" University") = sUniversityNameListFullCopy(i_University).Length - 11 _
            AndAlso sUniversityNameListFullCopy(i_University).Length > 11 Then
                s_UniversityAltName = "University of " & sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
            End If
        Next

        For i_University = 0 To CInt(s_LastUniversityCount)
            ' Same suffix test as the loop above, producing "The University of Leeds" from "Leeds
            ' University".
            If sUniversityNameListFullCopy(i_University).IndexOf(" University") = sUniversityNameListFullCopy(i_University).Length - 11 _
            AndAlso sUniversityNameListFullCopy(i_University).Length > 11 Then
                s_UniversityAltName = "The University of " & sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
            End If
        Next

        'Now do the same for the Netherlands/Dutch universities
        If sCountry.IndexOf("Netherlands") >= 0 Or sCountry = "Belgium" Then
            ' The Netherlands test uses IndexOf, so any country string containing "Netherlands"
            ' qualifies, while "Belgium" must match exactly. Belgium also enters the French block
            ' further down, and both blocks read only the originals.
            For i_University = 0 To CInt(s_LastUniversityCount)
                ' 13 is the length of "Universiteit ", so "Universiteit Utrecht" gives the place
                ' "Utrecht". From it come the four English forms "The University of Utrecht",
                ' "University of Utrecht", "Utrecht University" and "The Utrecht University".
                If sUniversityNameListFullCopy(i_University).IndexOf("Universiteit ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(13)
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' Suffix form: " Universiteit" is also 13 characters, so "Leiden Universiteit"
                ' leaves "Leiden" and the same four English forms. EndsWith with Ordinal compares
                ' exactly, case included.
                If sUniversityNameListFullCopy(i_University).EndsWith(" Universiteit", StringComparison.Ordinal) Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 13)
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' English to Dutch: "University of Leiden" yields "Universiteit Leiden" and
                ' "Leiden Universiteit". A name starting with "The University of" fails this
                ' position-0 test, so the next test handles it with the 18-character prefix.
                If sUniversityNameListFullCopy(i_University).IndexOf("University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(14)
                    s_UniversityAltName = "Universiteit " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universiteit"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' 18 is the length of "The University of ", so "The University of Amsterdam" gives
                ' "Universiteit Amsterdam" and "Amsterdam Universiteit".
                If sUniversityNameListFullCopy(i_University).IndexOf("The University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(18)
                    s_UniversityAltName = "Universiteit " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universiteit"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' Uses the same first-occurrence suffix test as the English loops. Length > 12
                ' makes at least two characters precede " University" and also excludes a short
                ' name whose IndexOf of -1 equals Length - 11. "Leiden University" yields
                ' "Universiteit Leiden" and "Leiden Universiteit".
                If sUniversityNameListFullCopy(i_University).Length > 12 _
                AndAlso sUniversityNameListFullCopy(i_University).IndexOf(" University") = sUniversityNameListFullCopy(i_University).Length - 11 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                    s_UniversityAltName = "Universiteit " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universiteit"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If
            Next
        End If

        'Do the same for the Spanish/Portuguese universities
        If sCountry = "Spain" Or sCountry = "Argentina" Or sCountry = "Mexico" Then
            ' Spain, Argentina and Mexico only, matched exactly. 15 is the length of "Universidad
            ' de ", so "Universidad de Sevilla" gives "Sevilla" and the four English forms; this
            ' prefix form leaves any inner " de " unchanged.
            For i_University = 0 To CInt(s_LastUniversityCount)
                If sUniversityNameListFullCopy(i_University).IndexOf("Universidad de ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(15)
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' 12 is the length of " Universidad". Inside the remaining text " de " becomes "
                ' of ", so "Catolica de Chile Universidad" gives "Catolica of Chile" and then
                ' "University of Catolica of Chile" among the four forms.
                If sUniversityNameListFullCopy(i_University).EndsWith(" Universidad", StringComparison.Ordinal) Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 12).Replace(" de ", " of ")
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' English to Spanish: "University of Granada" yields "Universidad de Granada" and
                ' "Granada Universidad". The "The University of" and "... University" forms follow
                ' the same pattern below.
                If sUniversityNameListFullCopy(i_University).IndexOf("University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(14)
                    s_UniversityAltName = "Universidad de " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universidad"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).IndexOf("The University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(18)
                    s_UniversityAltName = "Universidad de " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universidad"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).Length > 12 _
                AndAlso sUniversityNameListFullCopy(i_University).IndexOf(" University") = sUniversityNameListFullCopy(i_University).Length - 11 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                    s_UniversityAltName = "Universidad de " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universidad"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If
            Next
        End If

        'Do the same for the Portuguese/Brazilian universities
        If sCountry = "Portugal" Or sCountry = "Brazil" Then
            ' Portugal and Brazil only. 16 is the length of "Universidade do ", so "Universidade
            ' do Porto" gives "Porto" and the four English forms. Names starting "Universidade de
            ' " or "Universidade da " do not match this test.
            For i_University = 0 To CInt(s_LastUniversityCount)
                If sUniversityNameListFullCopy(i_University).IndexOf("Universidade do ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(16)
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' 13 is the length of " Universidade". " do " inside the remaining text becomes "
                ' of ", mirroring the Spanish suffix case.
                If sUniversityNameListFullCopy(i_University).EndsWith(" Universidade", StringComparison.Ordinal) Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 13).Replace(" do ", " of ")
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' English to Portuguese, always using the "Universidade do " form, so "University
                ' of Porto" yields "Universidade do Porto" and "Porto Universidade".
                If sUniversityNameListFullCopy(i_University).IndexOf("University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(14)
                    s_UniversityAltName = "Universidade do " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universidade"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).IndexOf("The University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(18)
                    s_UniversityAltName = "Universidade do " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universidade"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).Length > 12 _
                AndAlso sUniversityNameListFullCopy(i_University).IndexOf(" University") = sUniversityNameListFullCopy(i_University).Length - 11 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                    s_UniversityAltName = "Universidade do " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universidade"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If
            Next
        End If

        'Do the same for the German/Austrian/Swiss universities
        If sCountry = "Germany" Or sCountry = "Austria" Or sCountry = "Switzerland" Then
            ' Germany, Austria and Switzerland. Only the unaccented 12-character "Universitat "
            ' prefix is tested, so "Universitat Wien" gives "Wien" and the four English forms.
            For i_University = 0 To CInt(s_LastUniversityCount)
                If sUniversityNameListFullCopy(i_University).IndexOf("Universitat ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(12)
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' Suffix form with the 12-character " Universitat". Unlike the Spanish and
                ' Portuguese suffix cases, no word inside the name is replaced here.
                If sUniversityNameListFullCopy(i_University).EndsWith(" Universitat", StringComparison.Ordinal) Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 12)
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' English to German: "University of Bern" yields "Universitat Bern" and "Bern
                ' Universitat". Switzerland also passes through the French and Italian blocks,
                ' each adding its own forms from the same originals.
                If sUniversityNameListFullCopy(i_University).IndexOf("University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(14)
                    s_UniversityAltName = "Universitat " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universitat"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).IndexOf("The University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(18)
                    s_UniversityAltName = "Universitat " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universitat"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).Length > 12 _
                AndAlso sUniversityNameListFullCopy(i_University).IndexOf(" University") = sUniversityNameListFullCopy(i_University).Length - 11 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                    s_UniversityAltName = "Universitat " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universitat"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If
            Next
        End If

        'Do the same for the French/Flemish/Swiss-French universities
        If sCountry = "France" Or sCountry = "Belgium" Or sCountry = "Canada" Or sCountry = "Switzerland" Then
            ' France, Belgium, Canada and Switzerland. The accented and unaccented prefixes are
            ' both 11 characters long, so one Substring(11) serves both, and " de " inside the
            ' remainder becomes " of ". "Universite Laval" gives "Laval" and the four English
            ' forms.
            For i_University = 0 To CInt(s_LastUniversityCount)
                If sUniversityNameListFullCopy(i_University).IndexOf("Universite ") = 0 OrElse sUniversityNameListFullCopy(i_University).IndexOf("Université ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(11).Replace(" de ", " of ")
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' Suffix form: " Universite" and " Université" are both 11 characters, so Length -
                ' 11 strips either. "Laval Universite" gives "Laval" and the four English forms.
                If sUniversityNameListFullCopy(i_University).EndsWith(" Universite", StringComparison.Ordinal) OrElse sUniversityNameListFullCopy(i_University).EndsWith(" Université", StringComparison.Ordinal) Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' English to French, always producing the unaccented "Universite de " form:
                ' "University of Lyon" yields "Universite de Lyon" and "Lyon Universite".
                If sUniversityNameListFullCopy(i_University).IndexOf("University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(14)
                    s_UniversityAltName = "Universite de " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universite"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).IndexOf("The University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(18)
                    s_UniversityAltName = "Universite de " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universite"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).Length > 12 _
                AndAlso sUniversityNameListFullCopy(i_University).IndexOf(" University") = sUniversityNameListFullCopy(i_University).Length - 11 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                    s_UniversityAltName = "Universite de " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universite"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If
            Next
        End If

        'Do the same for the Scandinavian/Finnish universities
        If sCountry = "Sweden" OrElse sCountry = "Denmark" OrElse sCountry = "Norway" OrElse sCountry = "Finland" Then
            ' Sweden, Denmark, Norway and Finland. 12 is the length of "Universitet ", so
            ' "Universitet Oslo" gives "Oslo" and the four English forms.
            For i_University = 0 To CInt(s_LastUniversityCount)
                If sUniversityNameListFullCopy(i_University).IndexOf("Universitet ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(12)
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' 12 is the length of " Universitet". "Lunds Universitet" gives "Lunds", then
                ' "University of Lunds", "Lunds University" and their "The" versions; no
                ' grammatical ending is stripped.
                If sUniversityNameListFullCopy(i_University).EndsWith(" Universitet", StringComparison.Ordinal) Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 12)
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' English to Scandinavian: "University of Bergen" yields "Universitet Bergen" and
                ' "Bergen Universitet".
                If sUniversityNameListFullCopy(i_University).IndexOf("University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(14)
                    s_UniversityAltName = "Universitet " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universitet"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).IndexOf("The University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(18)
                    s_UniversityAltName = "Universitet " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universitet"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).Length > 12 _
                AndAlso sUniversityNameListFullCopy(i_University).IndexOf(" University") = sUniversityNameListFullCopy(i_University).Length - 11 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                    s_UniversityAltName = "Universitet " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universitet"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If
            Next
        End If

        'Do the same for the Italian/Swiss-Italian universities
        If sCountry = "Italy" Or sCountry = "Switzerland" Then
            ' Italy and Switzerland. 26 is the length of "Universita degli Studi di ", so
            ' "Universita degli Studi di Milano" gives "Milano" and the four English forms. Any "
            ' di " in the remainder is turned into " of ".
            For i_University = 0 To CInt(s_LastUniversityCount)
                If sUniversityNameListFullCopy(i_University).IndexOf("Universita degli Studi di ") = 0 OrElse sUniversityNameListFullCopy(i_University).IndexOf("Université ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(26).Replace(" di ", " of ")
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' Suffix form: " Universita" and " Université" are both 11 characters, so Length -
                ' 11 strips either ending.
                If sUniversityNameListFullCopy(i_University).EndsWith(" Universita", StringComparison.Ordinal) OrElse sUniversityNameListFullCopy(i_University).EndsWith(" Université", StringComparison.Ordinal) Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                    s_UniversityAltName = "The University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "University of " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = "The " & s_Prefix & " University"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' English to Italian: "University of Padova" yields "Universita degli Studi di
                ' Padova" and "Padova Universita".
                If sUniversityNameListFullCopy(i_University).IndexOf("University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(14)
                    s_UniversityAltName = "Universita degli Studi di " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universita"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                If sUniversityNameListFullCopy(i_University).IndexOf("The University of ") = 0 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(18)
                    s_UniversityAltName = "Universita degli Studi di " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universita"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If

                ' Same first-occurrence " University" test as the other blocks: "Bologna
                ' University" yields "Universita degli Studi di Bologna" and "Bologna Universita".
                If sUniversityNameListFullCopy(i_University).Length > 12 _
                AndAlso sUniversityNameListFullCopy(i_University).IndexOf(" University") = sUniversityNameListFullCopy(i_University).Length - 11 Then
                    s_Prefix = sUniversityNameListFullCopy(i_University).Substring(0, sUniversityNameListFullCopy(i_University).Length - 11)
                    s_UniversityAltName = "Universita degli Studi di " & s_Prefix
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)

                    s_UniversityAltName = s_Prefix & " Universita"
                    Call AddUniNameVariantIfUnique(s_UniversityAltName, sUniversityNameListFullCopy, i_Last)
                End If
            Next
        End If

        ' The working copy, possibly enlarged by the helper, replaces the caller's array. It holds
        ' the originals in slots 0 to the captured bound and the variants after them, in the order
        ' the blocks ran.
        sUniversityNameListFull = sUniversityNameListFullCopy
        ' Returned as text because the parameter is a String; for the Leeds example the caller
        ' gets "3".
        iUniversityNameListFullLast = CStr(i_Last)
    End Sub

    ''' <summary>
    ''' Appends sNameVariant at iUniNameFullLast + 1 unless an exact, case-sensitive match already
    ''' exists in slots 0 to iUniNameFullLast. The ByRef index is how callers learn the new end. The
    ''' array is doubled in size when full.
    ''' </summary>
    Private Sub AddUniNameVariantIfUnique(ByRef sNameVariant As String, ByRef sUniNameFull() As String, ByRef iUniNameFullLast As Integer)
        'This procedure adds the new variant if it is not already on the list
        Dim i As Integer

        ' The scan stops at iUniNameFullLast because slots past it hold Nothing, and VB's = treats
        ' Nothing and an empty string as equal, so an empty variant would otherwise be dropped.
        ' Each call is a linear scan, so adding n variants costs about n squared comparisons.
        For i = 0 To iUniNameFullLast
            If sNameVariant = sUniNameFull(i) Then
                Exit Sub
            End If
        Next

        ' Grows only when the last slot is in use. UBound 50 becomes 2 * 50 + 1 = 101, so 51 slots
        ' become 102, exactly double. ReDim Preserve copies the contents into the new array, which
        ' reaches the caller through ByRef.
        If iUniNameFullLast = UBound(sUniNameFull) Then
            ReDim Preserve sUniNameFull(2 * UBound(sUniNameFull) + 1)
        End If

        ' Advancing before storing keeps iUniNameFullLast pointing at the newest entry, which the
        ' next call's scan and growth check rely on.
        iUniNameFullLast = iUniNameFullLast + 1

        sUniNameFull(iUniNameFullLast) = sNameVariant

    End Sub

    ''' <summary>
    ''' Reads a tab-separated file with one header row and keeps the rows whose country column
    ''' equals sCountryToExtract exactly. Each kept name is normalised and stored with its ID at
    ''' slots 1 to iInstitutionCount of the parallel arrays; slot 0 is not written, and earlier
    ''' contents are overwritten because the count restarts at 0. The arrays must already have a
    ''' UBound of at least iInstitutionMax, and arrays and max grow together by doubling. Column
    ''' numbers are zero-based indices into the split row.
    ''' </summary>
    Public Sub LoadInstitutionNamesAndIdsNoDiacritics(ByRef sIdNameAndCountryFile As String, ByVal iInacIdCol As Integer,
                         ByVal iInacNameCol As Integer, ByVal iInacCountryCol As Integer, ByRef sCountryToExtract As String,
                         ByRef sInstitution() As String, ByRef iInstitutionId() As Integer,
                         ByRef iInstitutionCount As Integer, ByRef iInstitutionMax As Integer)
        'This procedure loads the institution names and IDs for one country, removing diacritics from the names

        Dim s_FileContentsAsString As String
        Dim s_FileAsArray() As String
        Dim i_ColumnCountMinusOne As Integer
        Dim sr_IdNameAndCountryFile As StreamReader

        'Initialise list of institution names
        iInstitutionCount = 0

        'Find the largest column number
        i_ColumnCountMinusOne = System.Math.Max(System.Math.Max(iInacIdCol, iInacNameCol), iInacCountryCol)

        'Open the institution file
        sr_IdNameAndCountryFile = New StreamReader(sIdNameAndCountryFile)
        ' The Finally closes the reader even when a conversion or index error is thrown mid-file.
        Try

        'Load headers of institution file
        s_FileContentsAsString = sr_IdNameAndCountryFile.ReadLine()

        'Get first line of institution names file
        If s_FileContentsAsString IsNot Nothing Then s_FileContentsAsString = sr_IdNameAndCountryFile.ReadLine()

        ' ReadLine returns Nothing at end of file, which ends the loop. A file that is empty or
        ' holds only a header loads nothing and leaves iInstitutionCount at 0.
        While s_FileContentsAsString IsNot Nothing

            ' Fields are split on tabs only, with no quote handling, so a tab inside a name would
            ' shift the later columns.
            s_FileAsArray = s_FileContentsAsString.Split(vbTab)

            ' Testing UBound against the largest of the three column indices stops short rows from
            ' raising an index error, and AndAlso reads the country field only after that check
            ' passes. The country comparison is exact and case-sensitive.
            If UBound(s_FileAsArray) >= i_ColumnCountMinusOne _
            AndAlso s_FileAsArray(iInacCountryCol) = sCountryToExtract Then

                'Allow for more names than anticipated
                If iInstitutionCount = iInstitutionMax Then
                    ' Doubling happens before the increment. With a max of 100 and a count of 100,
                    ' the arrays grow to UBound 200 and the next row goes to slot 101; the caller
                    ' sees the larger max through ByRef.
                    iInstitutionMax = iInstitutionMax * 2
                    ReDim Preserve sInstitution(iInstitutionMax)
                    ReDim Preserve iInstitutionId(iInstitutionMax)
                End If

                ' Incrementing first makes the list one-based: the first kept row lands in slot 1.
                iInstitutionCount = iInstitutionCount + 1
                sInstitution(iInstitutionCount) = s_FileAsArray(iInacNameCol)
                ' The array element is passed by reference, so the normalised text is written
                ' straight back into the list.
                Call RemoveDiacritics(sInstitution(iInstitutionCount))
                Call StandardiseHyphens(sInstitution(iInstitutionCount))
                ' Val reads the leading number and ignores what follows, so "123abc" becomes 123
                ' and a non-numeric field becomes 0. CInt then raises an error for values outside
                ' the Integer range.
                iInstitutionId(iInstitutionCount) = CInt(Val(s_FileAsArray(iInacIdCol)))
            End If

            s_FileContentsAsString = sr_IdNameAndCountryFile.ReadLine()

        End While

        Finally
            sr_IdNameAndCountryFile.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Allocates parallel arrays of 100001 slots, fills them from the Scopus file, writes the key
    ''' file sorted by name and returns a summary such as "250 institutions found". Every argument
    ''' is passed ByRef, so if the first call enlarges the arrays, the save call receives the
    ''' enlarged ones.
    ''' </summary>
    Public Function s_ListScopusAffiliationIDs(ByRef sScopusFile As String, ByRef sInstitutionKeyFile As String) As String
        'This procedure lists the institution names and their Scopus IDs.

        Dim i_InstitutionMax As Integer = 100000
        Dim s_Institution(i_InstitutionMax) As String
        Dim s_InstitutionCountry(i_InstitutionMax) As String
        Dim i_InstitutionId(i_InstitutionMax) As Integer
        Dim i_InstitutionIdLessPtr(i_InstitutionMax), i_InstitutionIdMorePtr(i_InstitutionMax) As Integer
        ' Starts at 0 by default. ListScopusAffiliationIDs stores each new entry at the advanced
        ' count, giving one-based slots.
        Dim i_InstitutionCount As Integer

        'First count the affiliation IDs
        Call ListScopusAffiliationIDs(sScopusFile, s_Institution, s_InstitutionCountry, i_InstitutionId, _
            i_InstitutionIdLessPtr, i_InstitutionIdMorePtr, i_InstitutionCount, i_InstitutionMax)

        'Then make the list
        Call SaveScopusAffiliationIDs(s_Institution, s_InstitutionCountry, i_InstitutionId, i_InstitutionCount, sInstitutionKeyFile)

        ' The count is the one left by ListScopusAffiliationIDs, so it reports entries added, not
        ' rows read.
        s_ListScopusAffiliationIDs = CStr(i_InstitutionCount) & " institutions found"

    End Function


    ''' <summary>
    ''' Reads a tab-separated Scopus download with one header row. For each record with a non-empty
    ''' affiliation-ID field, it pairs the i-th ID with the i-th name and i-th country from the
    ''' pipe-separated fields. IDs go through i_GetTriePositionForInteger, which receives the ID
    ''' array and both pointer arrays; when it raises the count, the name and country are stored at
    ''' the new count. The five arrays must stay equal in size, and iInstitutionIdCount must start
    ''' at the number already stored, 0 for a fresh list.
    ''' </summary>
    Public Sub ListScopusAffiliationIDs(ByRef sScopusFile As String, ByRef sInstitution() As String,
            ByRef sInstitutionCountry() As String, ByRef iInstitutionId() As Integer,
            ByRef iInstitutionIdLessPtr() As Integer, ByRef iInstitutionIdMorePtr() As Integer,
            ByRef iInstitutionIdCount As Integer, ByRef iInstitutionMax As Integer)
        'This procedure lists the full-record institution names and their IDs.

        Dim sScopusFileContentsAsString As String
        Dim sScopusFileAsArray() As String
        Dim sInstitutionList() As String
        Dim sInstitutionCountryList() As String
        Dim sAffiliationIdList() As String
        Dim i, iCurrentInstitutionIdCount As Integer
        Dim sr_ScopusFile As StreamReader

        'Open file with raw Scopus downloads
        sr_ScopusFile = New StreamReader(sScopusFile)
        ' Closing in Finally releases the file even when a record throws, for example on an
        ' out-of-range column index.
        Try

        'Load headers of Scopus file
        sScopusFileContentsAsString = sr_ScopusFile.ReadLine()

        'Read the first line of Scopus data
        If sScopusFileContentsAsString IsNot Nothing Then sScopusFileContentsAsString = sr_ScopusFile.ReadLine()

        'Split data into records - field delmiters in this file are tabs
        While sScopusFileContentsAsString IsNot Nothing
            ' Tabs separate the fields. Within the three affiliation fields, pipes separate one
            ' affiliation from the next.
            sScopusFileAsArray = sScopusFileContentsAsString.Split(vbTab)

            ' Only the country column index is checked against the field count, so the ID and name
            ' columns can be read only if their indices do not exceed it. AndAlso keeps the ID
            ' field from being read on short rows.
            If UBound(sScopusFileAsArray) >= igScopusApiCountryCol _
                    AndAlso sScopusFileAsArray(igScopusApiAffiliationIdsCol) <> "" Then
                'Only include records that have an full list of non-null affiliation names

                'Break down affiliations in record to component names
                sAffiliationIdList = sScopusFileAsArray(igScopusApiAffiliationIdsCol).Split("|")
                sInstitutionList = sScopusFileAsArray(igScopusApiAffiliationNamesCol).Split("|")
                sInstitutionCountryList = sScopusFileAsArray(igScopusApiCountryCol).Split("|")

                ' Position is the only link between an ID, its name and its country, so records
                ' whose three lists differ in length are skipped whole. IDs "11|22", names "A|B"
                ' and countries "UK|France" add two entries, but a single country would drop the
                ' record.
                If UBound(sAffiliationIdList) = UBound(sInstitutionList) And UBound(sInstitutionList) = UBound(sInstitutionCountryList) Then

                    'Record all the constituent university/institute names in the lists
                    For i = 0 To UBound(sAffiliationIdList)
                        'Allow for more institution names than anticipated and increase the threshold if required
                        If iInstitutionIdCount = iInstitutionMax Then
                            ' All five arrays are doubled at once to keep them the same size. The
                            ' insertion call writes into the ID and pointer arrays, and the name
                            ' and country writes below use the same index.
                            iInstitutionMax = 2 * iInstitutionMax

                            ReDim Preserve sInstitution(iInstitutionMax)
                            ReDim Preserve sInstitutionCountry(iInstitutionMax)
                            ReDim Preserve iInstitutionId(iInstitutionMax)
                            ReDim Preserve iInstitutionIdLessPtr(iInstitutionMax)
                            ReDim Preserve iInstitutionIdMorePtr(iInstitutionMax)

                        End If

                        'Add the institution to the lists, noting the location of where it was added
                        iCurrentInstitutionIdCount = iInstitutionIdCount

                        ' Val turns a non-numeric ID into 0 and ignores trailing text. The count
                        ' is compared before and after this call to detect whether an entry was
                        ' added.
                        Call i_GetTriePositionForInteger(CInt(Val(sAffiliationIdList(i))), iInstitutionId,
                                                iInstitutionIdLessPtr, iInstitutionIdMorePtr,
                                                iInstitutionIdCount, 0)

                        ' An unchanged count is treated as an ID already on the list. Only the
                        ' first name and country seen for each ID are kept, and later spellings in
                        ' other records are discarded.
                        If iCurrentInstitutionIdCount <> iInstitutionIdCount Then
                            sInstitution(iInstitutionIdCount) = sInstitutionList(i)
                            sInstitutionCountry(iInstitutionIdCount) = sInstitutionCountryList(i)
                        End If

                    Next
                End If
            End If

            sScopusFileContentsAsString = sr_ScopusFile.ReadLine()

        End While

        Finally
            sr_ScopusFile.Close()
        End Try

    End Sub

    ''' <summary>
    ''' Writes a header and one row per entry, ordered by institution name, from slots 1 to
    ''' iInstitutionIdCount of the three parallel arrays. Sorting goes through an index array, and
    ''' each row reads the name, country and ID at the same sorted index, so rows keep their
    ''' matching values as long as the sort permutes only the index array. StreamWriter overwrites
    ''' any existing file at sSaveFile.
    ''' </summary>
    Public Sub SaveScopusAffiliationIDs(ByRef sInstitution() As String, ByRef sInstitutionCountry() As String, _
            ByRef iInstitutionId() As Integer, ByRef iInstitutionIdCount As Integer, ByRef sSaveFile As String)
        'This procedure saves the full-record institution names and their IDs WITHOUT A PROGRESS REPORT

        Dim i_InstitutionIndex(iInstitutionIdCount) As Integer
        Dim i As Integer
        Dim sw_SaveKeyFile As StreamWriter

        'Create indices
        For i = 1 To iInstitutionIdCount
            'And initialise indices
            i_InstitutionIndex(i) = i
        Next
        'Sort
        Call QuickSortStringsViaIndex(sInstitution, i_InstitutionIndex, 1, iInstitutionIdCount)

        'Open the save file
        sw_SaveKeyFile = New StreamWriter(sSaveFile)
        ' With a count of 0 only this header row is written, since the loop below then runs no
        ' times.
        sw_SaveKeyFile.WriteLine("Institution" & vbTab & "Country" & vbTab & "ID")

        ' i walks the sorted positions, and i_InstitutionIndex(i) gives the slot holding the i-th
        ' name in sort order.
        For i = 1 To iInstitutionIdCount
            sw_SaveKeyFile.WriteLine(sInstitution(i_InstitutionIndex(i)) & vbTab & sInstitutionCountry(i_InstitutionIndex(i)) & vbTab & CStr(iInstitutionId(i_InstitutionIndex(i))))
        Next

        sw_SaveKeyFile.Close()

    End Sub

    ''' <summary>
    ''' Loads the subscriber-status file into parallel arrays of 50001 slots. Those arrays and the
    ''' loaded count then go to ConsolidateScopusResultsFileBySubscriberStatus, which also receives
    ''' the Scopus file, iMinYear and sSaveFile. The two calls must run in this order because the
    ''' second takes the count and arrays that the first fills.
    ''' </summary>
    Public Sub CountScopusResultsByGaleStatus(ByRef sScopusFile As String, ByVal iMinYear As Integer,
            ByRef sInstitutionalIdAndSubcriberFile As String, ByVal iInstitutionalIdCol As Integer, ByVal iSubscriberCol As Integer,
            ByRef sSaveFile As String)
        'This procedure assumes that the raw file is output from GetScopusResultsFromIdsFromApiCalls.
        'It is assumed that institution ids are 9 characters or shorter so only one column contains the ids
        'of institution in an affilaition

        Dim i_InstitutionAndSubcriberMax As Integer = 50000
        Dim s_InstitutionalIdKey(i_InstitutionAndSubcriberMax) As String
        Dim i_InstitutionalIdIndex(i_InstitutionAndSubcriberMax) As Integer
        Dim i_SubscriberIdIndex(i_InstitutionAndSubcriberMax) As Integer
        ' Starts at 0 by default before the reading call receives it along with the four arrays of
        ' shared capacity.
        Dim i_InstitutionalAndSubscriberCount As Integer
        Dim i_SubscriberStatus(i_InstitutionAndSubcriberMax) As Integer

        Call ReadGaleSubscriberStatus(sInstitutionalIdAndSubcriberFile, iInstitutionalIdCol,
            iSubscriberCol, s_InstitutionalIdKey, i_InstitutionalIdIndex, i_SubscriberIdIndex,
            i_InstitutionalAndSubscriberCount, i_SubscriberStatus, i_InstitutionAndSubcriberMax)

        Call ConsolidateScopusResultsFileBySubscriberStatus(sScopusFile, iMinYear,
            s_InstitutionalIdKey, i_InstitutionalIdIndex, i_SubscriberIdIndex,
            i_InstitutionalAndSubscriberCount, i_SubscriberStatus, sSaveFile)

    End Sub

End Module
