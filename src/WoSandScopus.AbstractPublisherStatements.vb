Imports System.IO
Partial Module WoSandScopus

    ''' <summary>
    ''' Applies a long, fixed sequence of clue-based cuts and deletions to the abstract. Each step
    ''' works on the result of the one before, so a cut made early changes the lengths and positions
    ''' that later steps compare against. Steps that set iPos to -1 do so to keep an earlier
    ''' position from triggering a later cut.
    ''' </summary>
    Private Sub RemoveMiscTexts(ByRef sAbstract As String)
        Dim iPos As Int32
        Dim sClue As String

        ' This whole license sentence is deleted wherever it occurs, and the remainder is trimmed.
        sClue = "Author(s) Then retain copyright, but ASIS & T receives an exclusive publication license"
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "").Trim
        End If
        '---- Licensee
        iPos = sAbstract.IndexOf("Licensee ")
        ' The clues are tried in order, and the first one found wins. The later, more specific
        ' forms are only searched when the earlier ones are absent.
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("licensee BioMed ")
        End If
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("licensee Springer")
        End If
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("; licensee")
        End If
        ' A licensee statement counts only when it sits within the first 10 characters. The text
        ' is then cut just after the first ". ", but only if that point lies in the first quarter.
        ' For example, with a length of 400, a ". " at 60 is under 100, so the abstract restarts
        ' at index 61.
        If iPos >= 0 AndAlso iPos <= 10 Then
            Dim iPos1 As Int32 = sAbstract.IndexOf(". ")
            If iPos1 > 0 AndAlso iPos1 < sAbstract.Length / 4 Then
                sAbstract = sAbstract.Substring(iPos1 + 1)
            End If
        End If

        iPos = sAbstract.IndexOf("Ltd.")
        ' "Ltd." must open the text at index 0 or 1. The first "." then falls at index 3 or 4,
        ' under 10, so only the leading fragment through that period is dropped. The length test
        ' keeps very short strings from being emptied.
        If iPos = 0 Or iPos = 1 Then
            Dim iPos2 As Int32 = sAbstract.IndexOf(".")
            If iPos2 > 0 AndAlso iPos2 < 10 AndAlso sAbstract.Length > 10 Then
                sAbstract = sAbstract.Substring(iPos2 + 1)
            End If
        End If
        '---------- Obsolete
        iPos = sAbstract.IndexOf("[Article copies available")
        ' A late note is cut off only when it begins in the second half. Substring(0, iPos - 1)
        ' also drops the character just before the clue, normally a space.
        If iPos > 0 AndAlso iPos > (sAbstract.Length / 2) Then
            sAbstract = sAbstract.Substring(0, iPos - 1).Trim
        End If

        iPos = sAbstract.IndexOf("This article originally published")
        If iPos > 0 AndAlso iPos > (sAbstract.Length / 2) Then
            sAbstract = sAbstract.Substring(0, iPos - 1).Trim
        End If
        '---------- Copyightm but earltier No C
        If sAbstract.IndexOf("ight") >= 0 Then
            sClue = "All rights reserved."
            If sAbstract.IndexOf(sClue) >= 0 Then
                sAbstract = sAbstract.Replace(sClue, "").Trim
            End If
            sClue = "All right sreserved."
            If sAbstract.IndexOf(sClue) >= 0 Then
                sAbstract = sAbstract.Replace(sClue, "").Trim
            End If
            sClue = "All Rights reserved."
            If sAbstract.IndexOf(sClue) >= 0 Then
                sAbstract = sAbstract.Replace(sClue, "").Trim
            End If
            sClue = "All rights Reserved."
            If sAbstract.IndexOf(sClue) >= 0 Then
                sAbstract = sAbstract.Replace(sClue, "").Trim
            End If
            sClue = "All right resevered."
            If sAbstract.IndexOf(sClue) >= 0 Then
                sAbstract = sAbstract.Replace(sClue, "").Trim
            End If
            sClue = "All Rights Resreved."
            If sAbstract.IndexOf(sClue) >= 0 Then
                sAbstract = sAbstract.Replace(sClue, "").Trim
            End If
            sClue = "All rights resrerved."
            If sAbstract.IndexOf(sClue) >= 0 Then
                sAbstract = sAbstract.Replace(sClue, "").Trim
            End If
        End If
        '----- Copyright at the end, No C
        iPos = sAbstract.IndexOf("Copyright:  ")
        ' The label must start within the last 20 characters. With a length of 100, iPos has to
        ' exceed 80, so only a trailing label is cut, together with whatever follows it.
        If iPos > 0 AndAlso iPos > sAbstract.Length - 20 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If

        iPos = sAbstract.IndexOf(" copyright")
        If iPos > 0 AndAlso iPos > sAbstract.Length - 13 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- Copyright followed by various publishers, No C
        iPos = sAbstract.LastIndexOf(" Elsevier Science ")
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf(" John Wiley ")
        End If
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf(" Blackwell Publishers Ltd")
        End If
        If iPos >= 0 AndAlso iPos >= (sAbstract.Length / 4) Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If

        iPos = sAbstract.LastIndexOf("Availability And implementation")
        ' After a cut, iPos is reset to -1 so this stale position cannot satisfy the checks in the
        ' supplementary block that follows.
        If iPos >= 0 AndAlso iPos >= (sAbstract.Length / 2) Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
            iPos = -1
        End If
        '----- No C
        If sAbstract.IndexOf("upplement") >= 0 Then
            iPos = sAbstract.LastIndexOf("Supplementary Material Is available")
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("Supplemental materials are available for this")
            End If
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("Supplementary information")
            End If
        End If
        ' If there is no supplementary clue, or it lies in the first half, iPos is below half the
        ' length and the next trailer labels are tried instead. A clue in the second half skips
        ' them and goes straight to the cut below.
        If iPos < sAbstract.Length / 2 Then
            iPos = sAbstract.LastIndexOf("Bibliography:")
        End If
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf("Video:")
        End If
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf("Video For")
        End If
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf("MSC:")
        End If
        ' Everything from the label on is removed only when the label starts in the second half.
        ' iPos is then reset so the following sections start clean.
        If iPos >= 0 AndAlso iPos >= sAbstract.Length / 2 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
            iPos = -1
        End If
        '---- No C
        If sAbstract.IndexOf("resented") >= 0 Then
            'A figure Is presented.
            If sAbstract.IndexOf("Figure Presented") >= 0 Then
                ' These placeholder phrases are removed only when "resented" occurs at all, which
                ' avoids three extra searches on most abstracts.
                sAbstract = sAbstract.Replace("Figure Presented", "").Trim
            End If
            If sAbstract.IndexOf("Figure presented") >= 0 Then
                sAbstract = sAbstract.Replace("Figure presented", "").Trim
            End If
            If sAbstract.IndexOf("(Formula presented.)") >= 0 Then
                sAbstract = sAbstract.Replace("(Formula presented.)", "").Trim
            End If
        End If
        '------ Beware of No C. Commons is not a word, and no license can appear after the copyyright statement to cause confusion with the last section.
        If sAbstract.IndexOf("Commons") < 0 Then
            ' Without "Commons", none of the Creative Commons phrasings can match, so iPos is
            ' forced to -1 and the checks fall through to the non-Commons clues below.
            iPos = -1
        Else
            '-- Use "Commons" to anchor, usually with Open Access, which is now moved to the end.
            iPos = sAbstract.LastIndexOf("Creative Commons Attribution (CC-BY)")
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("Creative Commons Attribution License (CC BY)")
            End If
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("licensed under Creative Commons Licenses")
            End If
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("Creative Commons Attribution (CC BY)")
            End If
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("Creative Commons Attribution License")
            End If
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("Creative Commons CC0")
            End If
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("terms of the Creative Commons Attribution")
            End If
        End If
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf("under the terms of the CC BY ")
        End If
        '--- No C: without "Commons"
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf("This Is an open-access article distributed ")
        End If
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf("which permits unrestricted use, provided the original ")
        End If
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf("Further distribution of this work ")
        End If
        ' A license statement in the first half is taken to precede the abstract proper. The
        ' search for the ending ". " starts 20 characters past the clue so it lands after the
        ' phrase's start. Text through that period is dropped only if the period is also in the
        ' first half.
        If iPos >= 0 AndAlso iPos <= (sAbstract.Length / 2) Then
            Dim iPos1 As Int32 = sAbstract.IndexOf(". ", iPos + 20)
            If iPos1 > 0 AndAlso iPos1 <= sAbstract.Length / 2 Then
                sAbstract = sAbstract.Substring(iPos1 + 1).Trim
            End If
        End If
        '---
        If sAbstract.IndexOf("open") >= 0 OrElse sAbstract.IndexOf("Open") >= 0 Then
            'The terms of the Open Database License apply to the actual database.
            iPos = sAbstract.LastIndexOf("This Is an open-access article")
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("This Is an open access article")
            End If
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("This open access article")
            End If
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("This article Is an open access")
            End If
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("This Is an Open Access article")
            End If
            If iPos < 0 Then
                iPos = sAbstract.LastIndexOf("Open Access article distributed under")
            End If
            If iPos > (sAbstract.Length / 2) Then
                sAbstract = sAbstract.Substring(0, iPos).Trim
            End If
        End If
        '---------- No C
        iPos = sAbstract.IndexOf("The use, distribution")
        ' A terms-of-use paragraph opening the text, at index 5 or less, is removed through the
        ' end of its closing clause. The search starts 10 characters in so it cannot match before
        ' the clue.
        If iPos >= 0 AndAlso iPos <= 5 Then
            sClue = " comply with these terms."
            Dim iPos1 As Int32 = sAbstract.IndexOf(sClue, iPos + 10)
            If iPos1 > 0 Then
                sAbstract = sAbstract.Substring(iPos1 + sClue.Length).Trim
            End If
        End If
        '---------- Titles No C
        iPos = sAbstract.IndexOf("IOP Publishing Ltd")
        ' A clue found more than 15 characters in does not count, so the chain keeps trying the
        ' next clue until one appears near the start.
        If iPos < 0 OrElse iPos > 15 Then
            iPos = sAbstract.IndexOf("Universita di Padova")
        End If
        If iPos < 0 OrElse iPos > 15 Then
            iPos = sAbstract.IndexOf("And  Pub.")
        End If
        If iPos < 0 OrElse iPos > 15 Then
            iPos = sAbstract.IndexOf("&  Pub.")
        End If
        If iPos < 0 OrElse iPos > 15 Then
            iPos = sAbstract.IndexOf("& Sons Ltd.")
        End If
        If iPos < 0 OrElse iPos > 15 Then
            iPos = sAbstract.IndexOf("&  Sons Ltd.")
        End If
        If iPos < 0 OrElse iPos > 15 Then
            iPos = sAbstract.IndexOf("ICES Journal ")
        End If
        ' The text is cut after the first ". " following the clue. Starting the search at iPos + 2
        ' skips a period at the clue's own position.
        If iPos >= 0 AndAlso iPos <= 15 Then
            Dim iPos1 As Int32 = sAbstract.IndexOf(". ", iPos + 2)
            If iPos1 > 0 Then
                sAbstract = sAbstract.Substring(iPos1 + 1).Trim
            End If
        End If
        '------- J Polym Sci, No C
        iPos = sAbstract.IndexOf("J.Polym.Sci.,")
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("J. Polym. Sci.")
        End If
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("J.Appl.Polym.Sci.")
        End If
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("J. Appl. Polym. Sci.")
        End If
        ' A journal citation near the start is skipped by finding the next "10" within the first
        ' 40 characters, then the following "." after it. The cut starts at that period, and
        ' leading dots are trimmed off.
        If iPos >= 0 AndAlso iPos <= 15 Then
            Dim iPos01 As Int32 = sAbstract.IndexOf("10", iPos + 4)
            If iPos01 > 0 AndAlso iPos01 < 40 Then
                Dim iPos1 As Int32 = sAbstract.IndexOf(".", iPos01 + 1)
                If iPos1 > 0 Then
                    sAbstract = sAbstract.Substring(iPos1).Trim(".".ToCharArray).Trim
                End If
            End If
        End If
        '---------20 dates;  No C
        iPos = sAbstract.IndexOf("Maney & Son Ltd")
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("Maney  &  Son Ltd")
        End If
        ' A "20" within 40 characters anchors the end of a year. Without one, the search for the
        ' ending period starts from the clue itself.
        If iPos >= 0 AndAlso iPos <= 20 Then
            Dim iPos01 As Int32 = sAbstract.IndexOf("20", iPos + 4)
            If iPos01 < 0 OrElse iPos01 > 40 Then
                iPos01 = iPos
            End If
            Dim iPos1 As Int32 = sAbstract.IndexOf(".", iPos01 + 1)
            If iPos1 > 0 Then
                sAbstract = sAbstract.Substring(iPos1).Trim
            End If
        End If
        '------- US Government  No C
        iPos = sAbstract.IndexOf("This Is a work of the U.S. Government")
        ' A government-work notice at the start is removed through the sentence ending in the
        ' given clause. The text after it becomes the abstract.
        If iPos >= 0 AndAlso iPos <= 5 Then
            sClue = " copyrights may apply."
            Dim iPos1 As Int32 = sAbstract.IndexOf(sClue, iPos + 10)
            If iPos1 > 0 Then
                sAbstract = sAbstract.Substring(iPos1 + sClue.Length).Trim
            End If
        End If
        ' This statement follows the same pattern: it must start within 5 characters, and the text
        ' through the closing clause is dropped.
        iPos = sAbstract.IndexOf("In accordance with 17 ")
        If iPos >= 0 AndAlso iPos <= 5 Then
            sClue = " under US Law."
            Dim iPos1 As Int32 = sAbstract.IndexOf(sClue, iPos + 10)
            If iPos1 > 0 Then
                sAbstract = sAbstract.Substring(iPos1 + sClue.Length).Trim
            End If
        End If
        '-------- No c
        iPos = sAbstract.IndexOf(" public domain dedication.")
        ' The pattern is repeated for a dedication notice at the start, with the same closing
        ' clause as the government notice.
        If iPos >= 0 AndAlso iPos <= 5 Then
            sClue = " copyrights may apply."
            Dim iPos1 As Int32 = sAbstract.IndexOf(sClue, iPos + 10)
            If iPos1 > 0 Then
                sAbstract = sAbstract.Substring(iPos1 + sClue.Length).Trim
            End If
        End If
        '------- copyright then for permission, no C
        iPos = sAbstract.IndexOf("For permissions")
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("For Permissions")
        End If
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("No commercial use")
        End If
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("No commercial re-use")
        End If
        If iPos < 0 Then
            iPos = sAbstract.IndexOf("Re-use permitted under")
        End If
        ' A permission or re-use notice must open the text, at index 0 or 1. It is removed through
        ' the first ". " found 10 or more characters later, provided that point is in the first
        ' half.
        If iPos = 0 Or iPos = 1 Then
            Dim iPos1 As Int32 = sAbstract.IndexOf(". ", iPos + 10)
            If iPos1 > 0 AndAlso iPos1 <= sAbstract.Length / 2 Then
                sAbstract = sAbstract.Substring(iPos1 + 1).Trim
            End If
        End If
        '-----------
        sClue = "License And terms: see end of document."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "See rights And permissions."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "New York."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "Springer-Verlag London Ltd."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "Elsevier Masson SAS."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "Karger AG, Basel."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        ' The longer form is removed first so its trailing place name goes with it. The bare form
        ' next then removes any remaining occurrences.
        sClue = "KGaA, Weinheim"
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "KGaA"
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "The authors have indicated no significant interest with commercial supporters."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        '-------- Publisher "rl"
        sClue = "y AEDV."    '---------AEDV rl- Wolters Kluwer España, S.A.,
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = " et al."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "Entomol. Soc. Wash."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "AIP Publishing LLC."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "J. Mech. Eng. Rob. Res."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "Petersburg Polytechnic University."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = " & Pub. "
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "And Medicalhelplines.com Inc."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        '------------ The next one has period at the end because it is printed in a new line.
        sClue = "A figure Is presented."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "").Trim
        End If
        '------- Statements that often occur thereafter, no C. peer review included here as it does not have company name, though often to be included.
        sClue = "This article has been peer-reviewed."
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        '-----------Unique, No C
        iPos = sAbstract.LastIndexOf("J Drugs Dermatol")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- Lasers in Surgery and Medicine No C
        iPos = sAbstract.LastIndexOf("Lasers Surg.")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- No C
        iPos = sAbstract.LastIndexOf("This article Is part of ")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- No C
        iPos = sAbstract.LastIndexOf("Graphic abstract:  ")
        ' These supplementary and graphic-abstract labels use a looser test than the labels around
        ' them. Anything from the second half onward is cut.
        If iPos > 0 AndAlso iPos >= (sAbstract.Length / 2) Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- See also the supplementary .. No C
        iPos = sAbstract.LastIndexOf("Supplement information:")
        If iPos > 0 AndAlso iPos >= (sAbstract.Length / 2) Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- See also the supplementary .. No C
        iPos = sAbstract.LastIndexOf("Electronic supplementary material ")
        If iPos > 0 AndAlso iPos >= (sAbstract.Length / 2) Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- No C
        iPos = sAbstract.LastIndexOf(". J ")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- J Elastomers & Plastics No C
        iPos = sAbstract.LastIndexOf("POLYM. ENG. SCI.")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- No C
        iPos = sAbstract.LastIndexOf("POLYM. COMPOS.")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- Bone Marrow Transplantation No C
        iPos = sAbstract.LastIndexOf("Bone Marrow Transplantation")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- Journal of Fish Biology No C
        iPos = sAbstract.LastIndexOf("Journal of Fish Biology")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--No C
        iPos = sAbstract.LastIndexOf("Journal compilation")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- Received and No C
        iPos = sAbstract.LastIndexOf("Received ")
        ' A "Received" line is cut only if "accepted" also appears somewhere in the text. That
        ' pair marks a submission history rather than ordinary prose.
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 AndAlso sAbstract.LastIndexOf("accepted") >= 0 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- Cited by and No C
        iPos = sAbstract.LastIndexOf("To cite this article:")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- Editorial, No C
        iPos = sAbstract.LastIndexOf("See editorial by ")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '--- Liver Transplantation and LT no c
        iPos = sAbstract.LastIndexOf("Liver Transplantation ")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        iPos = sAbstract.LastIndexOf("Liver Transpl ")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '------ No C
        iPos = sAbstract.LastIndexOf("Keywords")
        If iPos > 0 AndAlso iPos >= (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '---------- Run-together words
        sClue = "fromthe"
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "herewe"
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "aswell"
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "showthat"
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "BackgroundThe"
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        sClue = "This journal Is"
        If sAbstract.IndexOf(sClue) >= 0 Then
            sAbstract = sAbstract.Replace(sClue, "")
        End If
        '----No C
        iPos = sAbstract.IndexOf(" Copyrigh")
        ' IndexOf looks at the first occurrence, so this cut happens only when even the first "
        ' Copyrigh" lies in the final fifth. For example, with a length of 500 it must start at
        ' 400 or later.
        If iPos >= 0 AndAlso iPos >= (4 * sAbstract.Length) / 5 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
        '------ No C
        iPos = sAbstract.IndexOf("ickiego.")
        ' When this clue appears in the first third, everything through the next ". " after it is
        ' dropped.
        If iPos >= 0 AndAlso iPos <= sAbstract.Length / 3 Then
            Dim iPos1 As Int32 = sAbstract.IndexOf(". ", iPos)
            If iPos1 > 0 Then
                sAbstract = sAbstract.Substring(iPos1 + 1).Trim
            End If
        End If
        '----------- No C
        iPos = sAbstract.IndexOf(" figs, ")
        ' Only a figure count in the last 10 characters is treated as a trailing note and removed.
        If iPos >= 0 AndAlso iPos >= sAbstract.Length - 10 Then
            sAbstract = sAbstract.Substring(0, iPos).Trim
        End If
    End Sub
    ''' <summary>
    ''' Removes at most one publisher statement and returns True when a cut was made. It tries, in
    ''' order: a trailing statement in the final quarter, a leading one starting within about 60
    ''' characters, and an inline one in the first quarter.
    ''' </summary>
    Private Function b_RemovePublisherStatement(ByRef sAbstract As String) As Boolean
        '==================== Explicit Publisher ===================
        Dim iPos As Int32 = sAbstract.LastIndexOf("Published with license by")
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf("Published by ")
        End If
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf("Communicated by ")
        End If
        ' iPos is -1 when nothing matched, which always fails this test. A match in the final
        ' quarter is cut along with the character before it.
        If iPos > (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos - 1)
            Return True
        End If
        '=====================
        iPos = sAbstract.LastIndexOf("Published with ")
        ' A clue starting beyond index 50 does not count as leading, so the next clue is tried.
        If iPos < 0 OrElse iPos > 50 Then
            iPos = sAbstract.LastIndexOf("Published by ")
        End If
        If iPos < 0 OrElse iPos > 50 Then
            iPos = sAbstract.LastIndexOf("Published under exclusive license")
        End If
        ' The limit of 60 allows the last fallback clue to pass even when it starts slightly
        ' later. The abstract then restarts after the first ". " found at least 11 characters past
        ' the clue.
        If iPos >= 0 AndAlso iPos <= 60 Then
            Dim iPos1 As Int32 = sAbstract.IndexOf(". ", iPos + 11)
            If iPos1 > 0 AndAlso iPos1 < sAbstract.Length Then
                sAbstract = sAbstract.Substring(iPos1 + 1).Trim
                Return True
            End If
        End If
        '-----
        iPos = sAbstract.LastIndexOf(" published by ")
        ' The lowercase form with spaces matches a mid-sentence statement. It is cut through its
        ' sentence end only if it starts in the first quarter.
        If iPos >= 0 AndAlso iPos <= (sAbstract.Length / 4) Then
            Dim iPos1 As Int32 = sAbstract.IndexOf(". ", iPos + 11)
            If iPos1 > 0 AndAlso iPos1 < sAbstract.Length Then
                sAbstract = sAbstract.Substring(iPos1 + 1).Trim
                Return True
            End If
        End If
        Return False
    End Function

    Private Function b_RemoveCopyrightStatementWithOutC(ByRef sAbstract As String) As Boolean
        Dim iPos As Int32
        Dim iPos1 As Int32
        Dim sClue As String
        '------- Must be before C etc
        iPos = sAbstract.LastIndexOf("Author(s) retain copyright")
        ' When the author-rights sentence opens the text, everything through the end of the
        ' license clause is dropped. If that clause is absent, everything through the first ". "
        ' is dropped instead.
        If iPos = 0 Or iPos = 1 Then
            sClue = "publication license"
            iPos1 = sAbstract.IndexOf(sClue)
            If iPos1 > 0 Then
                sAbstract = sAbstract.Substring(iPos1 + sClue.Length).Trim
            Else
                iPos1 = sAbstract.IndexOf(". ")
                If iPos1 > 0 Then
                    sAbstract = sAbstract.Substring(iPos1 + 1).Trim
                End If
            End If
        End If
        '================ No C
        '---- work: Copyright
        iPos = sAbstract.LastIndexOf("Copyright")
        If iPos > (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos - 1)
            Return True
        ElseIf iPos >= 0 And iPos < 10 Then
            iPos1 = sAbstract.IndexOf(".")
            If iPos1 > 0 AndAlso iPos1 < sAbstract.Length Then
                sAbstract = sAbstract.Substring(iPos1 + 1)
                Return True
            End If
        ElseIf iPos > 0 Then
            sClue = "All rights reserved."
            iPos1 = sAbstract.IndexOf(sClue, iPos)
            If iPos1 >= 0 Then
                sAbstract = sAbstract.Substring(0, iPos) & sAbstract.Substring(iPos1 + sClue.Length)
            End If
        End If
        '------ Other copyright without "C " No C
        iPos = sAbstract.LastIndexOf("copyright")
        ' The lowercase form follows the same position rules, except that the leading case cuts at
        ' ". " rather than at any ".".
        If iPos > (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos - 1)
            Return True
        ElseIf iPos >= 0 And iPos < 10 Then
            iPos1 = sAbstract.IndexOf(". ")
            If iPos1 > 0 AndAlso iPos1 < sAbstract.Length Then
                sAbstract = sAbstract.Substring(iPos1 + 1)
                Return True
            End If
        End If
        '====== Copyright then the author name to be deleted in a separate procedure. No C.
        iPos = sAbstract.LastIndexOf("copyright The Author")
        ' This phrase is reached only when the lowercase rules above did not return. A match past
        ' the midpoint cuts the tail, and a match in the first 10 characters drops text through
        ' the first ".".
        If iPos > sAbstract.Length / 2 Then
            sAbstract = sAbstract.Substring(0, iPos - 1)
            Return True
        ElseIf iPos >= 0 And iPos < 10 Then
            iPos1 = sAbstract.IndexOf(".")
            If iPos1 > 0 AndAlso iPos1 < sAbstract.Length Then
                sAbstract = sAbstract.Substring(iPos1 + 1)
                Return True
            End If
        End If
        '======
        iPos = sAbstract.LastIndexOf("Springer-Verlag ")
        If iPos > (3 * sAbstract.Length) / 4 Then
            sAbstract = sAbstract.Substring(0, iPos - 1)
            Return True
        End If
        '================== with or withoutC
        iPos = sAbstract.LastIndexOf(" (C) ")
        If iPos < 0 Then
            iPos = sAbstract.LastIndexOf(" (c) ")
        End If
        If iPos >= (3 * sAbstract.Length) / 4 AndAlso sAbstract.LastIndexOf(" (B) ") < 0 AndAlso sAbstract.LastIndexOf(" (b) ") < 0 Then
            sAbstract = sAbstract.Substring(0, iPos - 1)
            Return True
        End If
        '-----------
        Return False
    End Function

    Private Function b_RemoveCopyrightStatementWithC(ByRef sAbstract As String) As Boolean
        Dim iPos As Int32
        iPos = sAbstract.LastIndexOf("©")
        If iPos < 0 Then
            Return False
        End If
        Dim sClue As String
        Dim iPos1 As Int32
        If iPos = 0 OrElse iPos = 1 Then
            '© medical advice. Please consult your GP in all matters relating to your health.
            '... All rights reserved.
            sClue = "All rights reserved."
            ' Each rights-reserved variant must end within the first half. The abstract then
            ' resumes just after that phrase, and the first variant found wins.
            Dim iPos2 As Int32 = sAbstract.IndexOf(sClue)
            If iPos2 > 0 AndAlso iPos2 < sAbstract.Length / 2 Then
                sAbstract = sAbstract.Substring(iPos2 + sClue.Length).Trim
                Return True
            End If
            sClue = "All Rights Reserved."
            iPos2 = sAbstract.IndexOf(sClue)
            If iPos2 > 0 AndAlso iPos2 < sAbstract.Length / 2 Then
                sAbstract = sAbstract.Substring(iPos2 + sClue.Length).Trim
                Return True
            End If
            sClue = "All rights reserved "
            iPos2 = sAbstract.IndexOf(sClue)
            If iPos2 > 0 AndAlso iPos2 < sAbstract.Length / 2 Then
                sAbstract = sAbstract.Substring(iPos2 + sClue.Length).Trim
                Return True
            End If
            sClue = "All right reserved."
            iPos2 = sAbstract.IndexOf(sClue)
            If iPos2 > 0 AndAlso iPos2 < sAbstract.Length / 2 Then
                sAbstract = sAbstract.Substring(iPos2 + sClue.Length).Trim
                Return True
            End If
            '------------ WILEY
            '<copyright>© 2009, Wiley Periodicals, Inc.</copyright><cpyname><PLevel3>Blackwell Publishing Ltd</PLevel3></cpyname>
            '© 2013 Wiley Periodicals, Inc.
            '©  2003 Wiley-Liss, Inc.All rights reserved.
            Dim iPosWiley As Int32 = sAbstract.IndexOf(" Wiley ")
            ' Publisher-specific end markers are tried only when the publisher name appears. An
            ' "on behalf of" clause ends at the next "." after it.
            If iPosWiley > 0 Then
                iPos1 = sAbstract.IndexOf(" on behalf of ")
                If iPos1 > 0 Then
                    iPos2 = sAbstract.IndexOf(".", iPos1)
                    If iPos2 > 0 AndAlso iPos2 < sAbstract.Length Then
                        sAbstract = sAbstract.Substring(iPos2 + 1)
                        Return True
                    End If
                End If
                sClue = "Wiley Periodicals, Inc."
                iPos1 = sAbstract.IndexOf(sClue)
                If iPos1 > sAbstract.Length / 2 Then
                    'Copyright ©  1991 Wiley-Liss, Inc
                    ' 2003 Wiley-Liss, Inc
                    sAbstract = sAbstract.Substring(0, iPos).Trim
                    Return True
                End If
                sClue = " Sons Ltd"
                iPos1 = sAbstract.IndexOf(sClue)
                ' For the leading statement, the company suffix must lie in the first half. The
                ' abstract then resumes right after it.
                If iPos1 > 0 AndAlso iPos1 < sAbstract.Length / 2 Then
                    '© 2011 John Wiley  &  Sons Ltd/Biodiversity Research Centre
                    sAbstract = sAbstract.Substring(iPos1 + sClue.Length).Trim
                    Return True
                End If
                sClue = " Sons, Ltd"
                iPos1 = sAbstract.IndexOf(sClue)
                If iPos1 > 0 AndAlso iPos1 < sAbstract.Length / 2 Then
                    ',John Wiley  &  Sons, Ltd
                    sAbstract = sAbstract.Substring(iPos1 + sClue.Length).Trim
                    Return True
                End If
                sClue = "Periodicals, Inc.,"
                iPos1 = sAbstract.IndexOf(sClue)
                If iPos1 > 0 AndAlso iPos1 < sAbstract.Length / 2 Then
                    'Copyright © 2003 Wiley-Liss, Inc., A Wiley Company.
                    iPos2 = sAbstract.IndexOf(". ", iPos1 + 10)
                    If iPos2 > 0 Then
                        sAbstract = sAbstract.Substring(iPos2 + 1).Trim
                        Return True
                    End If
                End If
            End If
            '------------- Springer Nature
            'Copyright ©  2010 The Author(s).
            'Copyright © Springer-Verlag 2002
            'Copyright © Springer-Verlag Berlin Heidelberg 2013
            'C Springer Nature Singapore Pte Ltd. 2016
            'Copyright © Springer Nature B.V.,Copyright © Springer Nature B.V., 1974-2015
            'Copyright 1995 by Kluwer Academic Publishers. Printed in Belgium. Copyright © 2013 Massachusetts Medical Society. This article was published In the Journal of the American Medical Association and originally published online on March 28, 2013.
            '© 1995 New York
            If sAbstract.IndexOf(" Springer") > 0 Then
                sClue = "art of Springer Nature."
                iPos1 = sAbstract.IndexOf(sClue)
                If iPos1 > 0 AndAlso iPos1 < sAbstract.Length / 2 Then
                    'Copyright © Springer-Verlag Berlin Heidelberg 2013
                    sAbstract = sAbstract.Substring(iPos1 + sClue.Length)
                    Return True
                End If
                sClue = "New York"
                iPos1 = sAbstract.IndexOf(sClue)
                If iPos1 > 0 AndAlso iPos1 < sAbstract.Length / 2 Then
                    'Copyright © by Kluwer Academic Publishers. Printed in Belgium. Copyright © 2013 Massachusetts Medical Society. This article was published In the Journal of the American Medical Association and originally published online on March 28, 2013.
                    '© 1995 New York
                    sAbstract = sAbstract.Substring(iPos1 + sClue.Length)
                    Return True
                End If
                sClue = " Springer Nature B.V."
                iPos1 = sAbstract.IndexOf(sClue)
                If iPos1 > 0 AndAlso iPos1 < sAbstract.Length / 2 Then
                    'Copyright © 2015, Springer Science+Business Media Dordrecht
                    'Copyright © Springer Nature B.V.,Copyright © Springer Nature B.V., 1974-2015
                    sAbstract = sAbstract.Substring(iPos1 + sClue.Length).Trim
                    Return True
                End If
            End If
            '-
            sClue = "Elsevier B.V."
            iPos1 = sAbstract.IndexOf(sClue)
            If iPos1 > 0 AndAlso iPos1 < sAbstract.Length / 2 Then
                sAbstract = sAbstract.Substring(iPos1 + sClue.Length).Trim
                Return True
            End If
            '--
            sClue = "Comm. Corp."
            iPos1 = sAbstract.IndexOf(sClue)
            If iPos1 > 0 AndAlso iPos1 < sAbstract.Length / 2 Then
                sAbstract = sAbstract.Substring(iPos1 + sClue.Length).Trim
                Return True
            End If
            '------ No c
            iPos1 = sAbstract.IndexOf(". ")
            ' A ". " within the first 9 characters usually belongs to an abbreviation inside the
            ' statement, so the next one is used. For example, in "© J. Doe 2003. Text", the first
            ' ". " is at 3 and the next at 13, leaving " Text".
            If iPos1 >= 0 AndAlso iPos1 < 9 AndAlso iPos1 < sAbstract.Length - 3 Then
                iPos1 = sAbstract.IndexOf(". ", iPos1 + 1)
            End If
            If iPos1 > 0 AndAlso iPos1 < sAbstract.Length Then
                sAbstract = sAbstract.Substring(iPos1 + 1)
                Return True
            End If
            ' This deletion is reached only when no ". " exists at all. In that case, the function
            ' returns False even if the phrase was removed.
            If sAbstract.IndexOf("All rights reserved.") >= 0 Then
                sAbstract = sAbstract.Replace("All rights reserved.", "").Trim
            End If
        ElseIf iPos > 0 Then
            ' A © past the midpoint marks a trailing statement, which is cut along with the
            ' character before it. An earlier © drops everything through the first ". " that
            ' follows it.
            If iPos > sAbstract.Length / 2 Then
                sAbstract = sAbstract.Substring(0, iPos - 1)
                Return True
            End If
            iPos1 = sAbstract.IndexOf(". ", iPos)
            If iPos1 > 0 AndAlso iPos1 < sAbstract.Length Then
                sAbstract = sAbstract.Substring(iPos1 + 1)
                Return True
            End If
        End If
        Return False
    End Function

    ''' <summary>
    ''' Copies a tab-separated file, replacing four-character numeric fields with names looked up
    ''' through s_ScopusCategoryName. The first line is written unchanged as a header. The output is
    ''' produced by TextProcessing.WriteArrayToTabSeparatedFile, one input line at a time.
    ''' </summary>
    Public Sub ScopusReplaceFieldCodesWithNamesInTabFile(ByRef sInFile As String, ByRef sOutFile As String)
        Dim oReader As New System.IO.StreamReader(sInFile)
        Dim oWriter As New System.IO.StreamWriter(sOutFile)
        Dim sLine As String
        Dim sLineAr() As String
        Dim i As Int32, j As Int32

        sLine = oReader.ReadLine
        If sLine IsNot Nothing Then
            oWriter.WriteLine(sLine)
            sLine = oReader.ReadLine
        End If

        Do While sLine IsNot Nothing
            sLineAr = sLine.Split(vbTab)
            For i = 0 To UBound(sLineAr, 1)
                ' Only fields of exactly four characters with no period are candidates. Val reads
                ' leading digits and yields 0 for non-numeric text, so a field like "abcd" becomes
                ' 0 and stays as it is.
                If sLineAr(i).Length = 4 AndAlso sLineAr(i).IndexOf(".") < 0 Then
                    Try
                        j = CInt(Val(sLineAr(i)))
                    Catch ex As Exception
                        j = 0
                    End Try
                    ' Only values from 1000 to 3999 are replaced. A field such as "0500" parses to
                    ' 500 and keeps its original text.
                    If j > 999 AndAlso j < 4000 Then
                        sLineAr(i) = s_ScopusCategoryName(j)
                    End If
                End If
            Next i
            TextProcessing.WriteArrayToTabSeparatedFile(sLineAr, oWriter)
            sLine = oReader.ReadLine
        Loop

        oReader.Close()
        oWriter.Close()

    End Sub
    ''' <summary>
    ''' Returns the first four characters of the file name without its extension. A name shorter
    ''' than four characters makes Substring throw ArgumentOutOfRangeException.
    ''' </summary>
    Public Function s_ScopusFileFieldCode(ByRef sScopusFilenameAndPath As String) As String
        Return modBasicFileOperations.s_FileNameOfFileWithoutExtension(sScopusFilenameAndPath).Substring(0, 4)
    End Function

End Module
