' Classifies short strings as US state codes, dotted or shortened state abbreviations, or text
' that contains a full state name, and joins strings with an optional separator. It also splits a
' tab-separated record file into eleven output files, depending on whether field 1 or field 11 of
' each record matches word lists for women, men and people. The string tests are independent of
' each other and share no state. The file routine keeps its counters, flags and writers in locals.
' It depends on s_ChopFileNameExtension to build output names and on b_FindAnyStringGrep for term
' matching, and it reports progress through the Text of the form passed in.
Option Strict Off
Option Explicit On
Imports Microsoft.VisualBasic
Imports System
Imports System.IO
Imports System.Math
Imports VB = Microsoft.VisualBasic
Partial Module WoSandScopus

    ''' <summary>
    ''' Only a string of exactly two characters can return True, and only when it equals one of the
    ''' listed literals. The list also accepts DC, PR and VI as well as state codes. The argument is
    ''' passed ByRef but is never changed.
    ''' </summary>
    Public Function b_AddressIsUsStateCode(ByRef sAddress As String) As Boolean
        '***Returns true sAddress contains a two-letter character US State code (2012-11-13)
        If sAddress Is Nothing Then
            Return False
        ElseIf sAddress.Length <> 2 Then
            'not a state code
            Return False
        Else
            ' No trimming or case folding is done first, so " NY" with a leading space has three
            ' characters and is rejected by the length test before reaching this Select.
            Select Case sAddress
                Case "NY", "AL", "TX", "AK", "AZ", "AR", "MN", "VT", "CA", "CO", "CT", "DC", "DE", "FL", "GA", "HI", "ID", "IL", "IN", "IA", "KS", "KY", "LA", "ME", "MD", "MA", "MI", "MS", "MT", "MO", "NE", "NC", "NV", "NH", "NJ", "NM", "ND", "OH", "OK", "OR", "PA", "PR", "RI", "SC", "SD", "TN", "UT", "VA", "VI", "WA", "WV", "WI", "WY"
                    Return True
                Case Else
                    Return False
            End Select
        End If
    End Function

    ''' <summary>
    ''' Every entry in the list is 3 to 6 characters long, from "Ark" up to "N. Dak", so the two
    ''' length tests below only skip the Select for strings that could never match.
    ''' </summary>
    Public Function b_AddressIsUsStateAbbreviation(ByRef sAddress As String) As Boolean
        '***Returns true if input address is a US state abbreviation (2012-12-11)
        If sAddress Is Nothing OrElse sAddress.Length > 6 Then
            Return False
        ElseIf sAddress.Length < 3 Then
            Return False
        Else
            ' The entries carry no trailing period, so an input such as "N.Y." (4 characters)
            ' falls through to False, while "N.Y" returns True.
            Select Case sAddress
                Case "Ariz", _
                "Ark", _
                "Calif", _
                "Colo", _
                "Conn", _
                "D.C", _
                "Del", _
                "Fla", _
                "Ill", _
                "Ind", _
                "Kans", _
                "Mass", _
                "Mich", _
                "Minn", _
                "Miss", _
                "Mont", _
                "N. Dak", _
                "N. Mex", _
                "N.C", _
                "N.H", _
                "N.J", _
                "N.Y", _
                "Nebr", _
                "Nev", _
                "Ohio", _
                "Okla", _
                "Oreg", _
                "R.I", _
                "S. Dak", _
                "S.C", _
                "Tenn", _
                "Tex", _
                "W. Va", _
                "Wash", _
                "Wis", _
                "Wyo"
                    Return True
                Case Else
                    Return False
            End Select
        End If
    End Function

    ''' <summary>
    ''' Returns True as soon as any full state name appears anywhere inside the string as a
    ''' substring. For example, "Indianapolis" contains "Indiana" and returns True, and "Washington
    ''' Street" returns True through "Washington".
    ''' </summary>
    Public Function b_AddressMentionsUsState(ByRef sAddress As String) As Boolean
        '***Address includes fuZZy name of a US state (2013-03-08)
        If sAddress Is Nothing Then
            Return False
        ElseIf sAddress.Length < 4 Then
            'no room for any state name
            Return False
        ElseIf sAddress.IndexOf("Alabama") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Alaska") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Arizona") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Arkansas") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("California") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Colorado") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Connecticut") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Delaware") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Florida") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Georgia") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Hawaii") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Idaho") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Illinois") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Indiana") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Iowa") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Kansas") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Kentucky") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Louisiana") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Maine") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Maryland") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Massachusetts") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Michigan") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Minnesota") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Mississippi") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Missouri") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Montana") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Nebraska") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Nevada") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("New Hampshire") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("New Jersey") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("New Mexico") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("New York") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("North Carolina") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("North Dakota") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Ohio") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Oklahoma") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Oregon") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Pennsylvania") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Rhode Island") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("South Carolina") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("South Dakota") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Tennessee") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Texas") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Utah") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Vermont") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Virginia") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Washington") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("West Virginia") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Wisconsin") >= 0 Then
            Return True
        ElseIf sAddress.IndexOf("Wyoming") >= 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' A start string of Nothing also counts as empty in the VB "" comparison below. For example,
    ''' ("", "; ", "x") gives "x" and ("a", "; ", "x") gives "a; x", so the spacer never leads the
    ''' result.
    ''' </summary>
    Public Function s_StartOrAppendString(ByRef sStartString As String, _
    ByRef sSpacer As String, ByRef sAppendString As String) As String
        '***Concatenates sAppendString without appending sSpacer when sStartString="" (2013-04-08)
        If sStartString = "" Then
            Return sAppendString
        Else
            Return sStartString & sSpacer & sAppendString
        End If
    End Function

    ''' <summary>
    ''' Treats the first line as a header and copies it into every output. Each later line with at
    ''' least 12 tab-separated fields is tested on fields 1 and 11 against the women, men and people
    ''' patterns, then written to every file whose rule it meets. Records can therefore appear in
    ''' several outputs.
    ''' </summary>
    Public Sub CopyScopusFileByMetadataTermMatch(ByRef sSourceFile As String, _
    ByRef frmSearch As Search)
        'split records into files by whether the title or abstract mentions women, men or people
        Dim sw As New System.IO.StreamReader(sSourceFile)
        Dim recordnum As Integer, intMen As Integer
        Dim intWomen As Integer, intPeople As Integer

        Dim sFields() As String
        Dim bRecordContainsAnyTerms As Boolean
        Dim bMenInTitleOrAbstract As Boolean
        Dim bWomenInTitleOrAbstract As Boolean

        Dim sRecordLine As String

        sRecordLine = sw.ReadLine()

        ' An empty source file produces no output files at all.
        If sRecordLine Is Nothing Then
            sw.Close()
            Return
        End If

        'examine every record for no TA and only TA words
        Dim sPersonTaFile As String
        Dim sNoPersonTaFile As String
        Dim sNoTaButPersonFile As String
        Dim swPersonTalk As System.IO.StreamWriter
        Dim swNoPersonTalk As System.IO.StreamWriter
        Dim swNoTaButPerson As System.IO.StreamWriter
        Dim sWomenTAFile As String
        Dim sWomenNotMenTAFile As String
        Dim sWomenOrNoMenTAFile As String
        Dim sMenTAFile As String
        Dim sMenNotWomenTAFile As String
        Dim sMenOrNoWomenTAFile As String
        Dim swWomenTA As System.IO.StreamWriter
        Dim swWomenNotMenTA As System.IO.StreamWriter
        Dim swWomenOrNoMenTA As System.IO.StreamWriter
        Dim swMenTA As System.IO.StreamWriter
        Dim swMenNotWomenTA As System.IO.StreamWriter
        Dim swMenOrNoWomenTA As System.IO.StreamWriter
        Dim swNotMenTA As System.IO.StreamWriter
        Dim swNotWomenTA As System.IO.StreamWriter
        Dim sNotMenTAFile As String
        Dim sNotWomenTAFile As String

        ' There is no Catch, so any exception still propagates. The Finally closes whichever
        ' writers were already opened, since the unopened ones are still Nothing, and then closes
        ' the reader.
        Try
        'set filenames and open output streams
        sWomenTAFile = s_ChopFileNameExtension(sSourceFile) & "_womenTA.txt"
        sWomenNotMenTAFile = s_ChopFileNameExtension(sSourceFile) & "_womenNotMenTA.txt"
        sWomenOrNoMenTAFile = s_ChopFileNameExtension(sSourceFile) & "_womenOrNoMenTA.txt"
        sMenTAFile = s_ChopFileNameExtension(sSourceFile) & "_menTA.txt"
        sMenNotWomenTAFile = s_ChopFileNameExtension(sSourceFile) & "_menNotWomenTA.txt"
        sMenOrNoWomenTAFile = s_ChopFileNameExtension(sSourceFile) & "_menOrNoWomenTA.txt"
        sPersonTaFile = s_ChopFileNameExtension(sSourceFile) & "_peopleTA.txt"
        sNoPersonTaFile = s_ChopFileNameExtension(sSourceFile) & "_noPeopleTA.txt"
        sNoTaButPersonFile = s_ChopFileNameExtension(sSourceFile) & "_noneTA.txt"
        sNotMenTAFile = s_ChopFileNameExtension(sSourceFile) & "_notMenTA.txt"
        sNotWomenTAFile = s_ChopFileNameExtension(sSourceFile) & "_notWomenTA.txt"

        swWomenTA = New System.IO.StreamWriter(sWomenTAFile)
        swWomenNotMenTA = New System.IO.StreamWriter(sWomenNotMenTAFile)
        swWomenOrNoMenTA = New System.IO.StreamWriter(sWomenOrNoMenTAFile)
        swMenTA = New System.IO.StreamWriter(sMenTAFile)
        swMenNotWomenTA = New System.IO.StreamWriter(sMenNotWomenTAFile)
        swMenOrNoWomenTA = New System.IO.StreamWriter(sMenOrNoWomenTAFile)
        swPersonTalk = New System.IO.StreamWriter(sPersonTaFile)
        swNoPersonTalk = New System.IO.StreamWriter(sNoPersonTaFile)
        swNoTaButPerson = New System.IO.StreamWriter(sNoTaButPersonFile)
        swNotMenTA = New System.IO.StreamWriter(sNotMenTAFile)
        swNotWomenTA = New System.IO.StreamWriter(sNotWomenTAFile)

        'write all record fieldnames to output files
        swWomenTA.WriteLine(sRecordLine)
        swWomenNotMenTA.WriteLine(sRecordLine)
        swWomenOrNoMenTA.WriteLine(sRecordLine)
        swMenTA.WriteLine(sRecordLine)
        swMenNotWomenTA.WriteLine(sRecordLine)
        swMenOrNoWomenTA.WriteLine(sRecordLine)
        swPersonTalk.WriteLine(sRecordLine)
        swNoPersonTalk.WriteLine(sRecordLine)
        swNoTaButPerson.WriteLine(sRecordLine)
        swNotMenTA.WriteLine(sRecordLine)
        swNotWomenTA.WriteLine(sRecordLine)

        sRecordLine = sw.ReadLine()
        Do While Not sRecordLine Is Nothing
            sFields = sRecordLine.Split(vbTab)
            ' UBound greater than 10 means at least 12 fields, which is required because
            ' sFields(11) is read below. Shorter lines, including blank ones, are skipped without
            ' being counted or written anywhere.
            If UBound(sFields) > 10 Then
                'set element variables
                bRecordContainsAnyTerms = False
                bMenInTitleOrAbstract = False
                bWomenInTitleOrAbstract = False
                'number of records
                recordnum = recordnum + 1
                ' Every 1000th accepted record updates the form caption with the running totals.
                ' DoEvents lets the form repaint during a long run.
                If recordnum Mod 1000 = 0 Then
                    frmSearch.Text = recordnum & ", men:" & intMen & ", women: " & intWomen & ", peeps: " & intPeople
                    System.Windows.Forms.Application.DoEvents()
                End If

                ' The women, men and people tests run independently of one another. For example, a
                ' record whose field 1 contains both a women term and a men term goes to womenTA
                ' and menTA, and also to both "Or" files below, but to neither "Not" file.
                If b_FindAnyStringGrep("$Woman$|$woman$|$Women$|$women$", sFields(1)) _
                OrElse b_FindAnyStringGrep("$Woman$|$woman$|$Women$|$women$", sFields(11)) Then
                    'if record has any TA, then write it to the output file(s)
                    bRecordContainsAnyTerms = True
                    bWomenInTitleOrAbstract = True
                    intWomen = intWomen + 1
                    'write record in TAwomen file
                    swWomenTA.WriteLine(sRecordLine)
                Else
                    'record has no TA women
                    swNotWomenTA.WriteLine(sRecordLine)
                End If

                If b_FindAnyStringGrep("$Man$|$man$|$Men$|$men$", sFields(1)) _
                OrElse b_FindAnyStringGrep("$Man$|$man$|$Men$|$men$", sFields(11)) Then
                    'if record has any TA, then write it to the output file(s)
                    bRecordContainsAnyTerms = True
                    bMenInTitleOrAbstract = True
                    intMen = intMen + 1
                    'write record in menTA file
                    swMenTA.WriteLine(sRecordLine)
                Else
                    'record has no TA men
                    swNotMenTA.WriteLine(sRecordLine)
                End If

                ' The people test sets bRecordContainsAnyTerms but has no flag of its own, so it
                ' feeds only the peopleTA, noPeopleTA and noneTA outputs.
                If b_FindAnyStringGrep("$Person$|$person$|$People$|$people$", sFields(1)) _
                OrElse b_FindAnyStringGrep("$Person$|$person$|$People$|$people$", sFields(11)) Then
                    'if record has any TA, then write it to the output file(s)
                    bRecordContainsAnyTerms = True
                    intPeople = intPeople + 1
                    'write record in peopleTA file
                    swPersonTalk.WriteLine(sRecordLine)
                Else
                    'record has no TA people
                    swNoPersonTalk.WriteLine(sRecordLine)
                End If

                ' noneTA receives only the records that matched none of the three term lists.
                If Not bRecordContainsAnyTerms Then
                    swNoTaButPerson.WriteLine(sRecordLine)
                End If
                ' The four combined files are derived from the two flags. Tracing the cases: women
                ' only goes to womenNotMenTA and womenOrNoMenTA; men only goes to menNotWomenTA
                ' and menOrNoWomenTA; both, or neither, goes to womenOrNoMenTA and menOrNoWomenTA.
                If bMenInTitleOrAbstract = True And bWomenInTitleOrAbstract = False Then
                    swMenNotWomenTA.WriteLine(sRecordLine)
                End If
                If bWomenInTitleOrAbstract = True And bMenInTitleOrAbstract = False Then
                    swWomenNotMenTA.WriteLine(sRecordLine)
                End If
                ' This condition is False only when men matched and women did not, so
                ' womenOrNoMenTA holds every accepted record except the men-only ones.
                If bWomenInTitleOrAbstract = True Or bMenInTitleOrAbstract = False Then
                    swWomenOrNoMenTA.WriteLine(sRecordLine)
                End If
                ' By the same rule, menOrNoWomenTA holds every accepted record except the
                ' women-only ones.
                If bMenInTitleOrAbstract = True Or bWomenInTitleOrAbstract = False Then
                    swMenOrNoWomenTA.WriteLine(sRecordLine)
                End If

            End If
            sRecordLine = sw.ReadLine()
        Loop

        Finally
        'close output files
        If swWomenTA IsNot Nothing Then swWomenTA.Close()
        If swMenTA IsNot Nothing Then swMenTA.Close()
        If swPersonTalk IsNot Nothing Then swPersonTalk.Close()
        If swNoPersonTalk IsNot Nothing Then swNoPersonTalk.Close()
        If swWomenOrNoMenTA IsNot Nothing Then swWomenOrNoMenTA.Close()
        If swMenOrNoWomenTA IsNot Nothing Then swMenOrNoWomenTA.Close()
        If swNoTaButPerson IsNot Nothing Then swNoTaButPerson.Close()
        If swNotMenTA IsNot Nothing Then swNotMenTA.Close()
        If swNotWomenTA IsNot Nothing Then swNotWomenTA.Close()
        If swMenNotWomenTA IsNot Nothing Then swMenNotWomenTA.Close()
        If swWomenNotMenTA IsNot Nothing Then swWomenNotMenTA.Close()
        ' The reader is closed last, after all the writers.
        sw.Close()
        End Try
    End Sub

End Module
