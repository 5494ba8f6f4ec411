' Strips section headings, labels and stock phrases out of a journal abstract, then removes
' bracketed spans, all on one string passed by reference. RemoveStandardHeadingsFromAbstract works
' through a long, fixed, ordered list of phrases and turns every occurrence of each into a single
' space. At its end it hands the same string to CleanSquareBracketsFromAbstract and then
' CleanRoundBracketsFromAbstract, so heading removal always runs before the bracket passes. No
' state is kept between calls; the caller's variable is overwritten with the cleaned text at each
' step. The order of the phrase checks matters: longer phrases come before the shorter ones they
' contain.
Partial Module WoSandScopus

    ''' <summary>
    ''' Every occurrence of each phrase anywhere in the text is replaced, not only a heading at the
    ''' start, because String.Replace acts on the whole string; for example a bare "RESULTS" inside
    ''' a sentence goes too. Matching is case-sensitive, which is why uppercase and mixed-case forms
    ''' are listed separately, and Replace treats each phrase as literal text, not a pattern. A
    ''' Nothing argument throws at the first IndexOf because the string is dereferenced; an empty
    ''' string passes through every check unchanged.
    ''' </summary>
    Public Sub RemoveStandardHeadingsFromAbstract(ByRef sAbstract As String)
        Dim sFind As String
        ' Uppercase headings are handled first and mixed-case ones later. Each phrase becomes one
        ' space rather than nothing so the words on either side stay apart: "word RESULTS:Mean"
        ' becomes "word  Mean", not "wordMean". Runs of spaces left behind are not collapsed here.
        ' The IndexOf test before each Replace only skips a call that would change nothing.
        sFind = "RESEARCH LETTER"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "Research letter"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "Text:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "ABSTRACT:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' The outer test on the bare stem skips the whole group when the stem is absent. Every
        ' inner phrase contains the stem, so none of them could match without it. The same pattern
        ' is used by each grouped block below.
        If sAbstract.IndexOf("BACKGROUND") >= 0 Then
            sFind = "BACKGROUND:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "BACKGROUND."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "BACKGROUND "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "RECENT FINDINGS"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "AIMS:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        If sAbstract.IndexOf("OBJECTIVE") >= 0 Then
            ' The colon form must go before the bare word. "OBJECTIVES: To assess" becomes "  To
            ' assess" here; with the bare word first, the text would be left as " : To assess".
            sFind = "OBJECTIVES:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "OBJECTIVES"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "OBJECTIVE:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            ' The trailing space and the trailing "." keep these singular forms from matching
            ' inside "OBJECTIVES", which the two checks above have already handled.
            sFind = "OBJECTIVE "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "OBJECTIVE."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "RATIONALE"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "IMPORTANCE"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        If sAbstract.IndexOf("PURPOSE") >= 0 Then
            ' The whole phrase "PURPOSE OF REVIEW" is taken first; none of the shorter forms below
            ' would match it because they need ":" or "." right after the word.
            sFind = "PURPOSE OF REVIEW"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "PURPOSE:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "PURPOSE."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' Only these two compound headings are listed under "DESIGN". "RESEARCH DESIGN AND
        ' METHODS" is left for the METHOD group so it can be removed whole there.
        If sAbstract.IndexOf("DESIGN") >= 0 Then
            sFind = "DESIGN, SETTING, AND PARTICIPANTS"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "DESIGN, TIME AND SETTING"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "INTERVENTIONS:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "STUDY DESIGN:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "MATERIALS:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "CASE REPORT:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        If sAbstract.IndexOf("METHOD") >= 0 Then
            ' Placed before the "METHODS" forms so the full heading goes at once; otherwise
            ' "RESEARCH DESIGN AND" would be left in front of a space.
            sFind = "RESEARCH DESIGN AND METHODS"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "METHOD:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "METHODS:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            ' The bare word is tried last, after the colon forms, and removes every remaining
            ' uppercase "METHODS" in the text.
            sFind = "METHODS"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "MAIN OUTCOME MEASURES:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "MAIN OUTCOMES AND MEASURES:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "OUTCOMES AND MEASURES:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "OBSERVATIONS"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' "RESULTS:" goes before "RESULTS" so the colon is removed along with the word.
        If sAbstract.IndexOf("RESULTS") >= 0 Then
            sFind = "RESULTS:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "RESULTS"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "DISCUSSION"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        If sAbstract.IndexOf("CONCLUSION") >= 0 Then
            sFind = "CONCLUSION:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "CONCLUSION."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            ' "CONCLUSION:", "CONCLUSION." and "CONCLUSION " cannot match inside the plural,
            ' because the next character there is "S". The plural compound and colon forms are
            ' then taken before the bare plural word.
            sFind = "CONCLUSION "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "CONCLUSIONS AND RELEVANCE"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "CONCLUSIONS:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "CONCLUSIONS"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' Removes the uppercase word wherever it occurs; the mixed-case "Summary" forms are
        ' handled further down.
        sFind = "SUMMARY"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "COPYRIGHT"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' The trailing ":", "." or space limits these to heading-like uses; "Abstracts" is not
        ' touched because an "s" follows the "t".
        If sAbstract.IndexOf("Abstract") >= 0 Then
            sFind = "Abstract:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Abstract."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Abstract "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        If sAbstract.IndexOf("Summary") >= 0 Then
            ' Ordered from longest to shortest. "Summary & objectives" is removed whole before
            ' "Summary:", and the bare "Summary" last removes every remaining occurrence of the
            ' word.
            sFind = "Summary & objectives"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Summary:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Summary"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "Graphical abstract:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' Each of the five phrases begins with "Aim", so the guard covers them all. "Aim:" does
        ' not match inside "Aims:", since the colon must follow the "m" directly.
        If sAbstract.IndexOf("Aim") >= 0 Then
            sFind = "Aims and objectives:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Aims:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Aim:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Aim of the study:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Aims."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' The stem leaves out the first letter, so the guard is also true for a lowercase
        ' "introduction" in running text. In that case the capitalised checks below simply find
        ' nothing.
        If sAbstract.IndexOf("ntroduction") >= 0 Then
            sFind = "Introduction:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Introduction."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Introduction "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        If sAbstract.IndexOf("Background") >= 0 Then
            sFind = "Background:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Background."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            ' The combined "Background and ..." headings must precede "Background " at the end of
            ' this group. "Background and objectives We ..." would otherwise become " and
            ' objectives We ...".
            sFind = "Background and Objectives"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Background and objectives"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Background/aims:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Background aims:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Background "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' Testing for greater than zero is enough here, because each phrase below starts with "O".
        ' Any match therefore puts "bjective" at index 1 or later.
        If sAbstract.IndexOf("bjective") > 0 Then
            sFind = "Objectives:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Objectives "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Objectives."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Objective "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Objective."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Objective:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "Problem statement:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' "Purpose -" is checked before "Purpose ". "Purpose - To test" becomes "  To test"; in
        ' the other order it would become " - To test".
        If sAbstract.IndexOf("Purpose") >= 0 Then
            sFind = "Purpose:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Purpose-"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Purpose -"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Purpose "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "Research purposes:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' The stem has no first letter, so it matches both "Clinical" and "clinical". The compound
        ' with "Conclusion" is removed here, before the conclusion group near the end. That
        ' group's "Conclusion " would otherwise leave "and clinical relevance" behind.
        If sAbstract.IndexOf("linical relevance") >= 0 Then
            sFind = "Conclusion and clinical relevance"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Clinical relevance "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        If sAbstract.IndexOf("Context") >= 0 Then
            sFind = "Context."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Context:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Context and objective"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "Motivation:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' The guard includes the trailing space, and every phrase in this group starts with "Data
        ' ", so an ordinary word beginning with "Data" does not trigger it.
        If sAbstract.IndexOf("Data ") >= 0 Then
            sFind = "Data Descriptor:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Data descriptor:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Data Collection and Analyses:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Data Collection and Analysis:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' This group runs before the Methods group, so "Study Design/Methods" is removed whole
        ' rather than leaving "Study Design/". Within the group, longer forms come first. The
        ' plural "& measurements" precedes the singular "& measurement", so no stray "s" is left.
        ' "Study Design." precedes "Design.", so the word "Study" goes with it.
        If sAbstract.IndexOf("Design") >= 0 Then
            sFind = "Design/methodology/approach"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design-methodology-approach"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design/methodology/ approach"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design -"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design and methods."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design, Sample, and Setting"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design, Setting, Participants, and Measurements"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design, Setting, Participants, & Measurements"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design, setting, participants, & measurements"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            ' Reached only if the plural form above was absent. Otherwise its prefix would already
            ' have gone, and "s" would remain if the order were reversed.
            sFind = "Design, setting, participants, & measurement"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design, settings, participants, & measurements"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design, time and setting:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design, Time and Setting"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design and methods:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design and setting:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            ' These "Study Design" forms are tried before the bare "Design." at the end of the
            ' group. "Study Design: cohort" becomes "  cohort" instead of "Study  cohort".
            sFind = "Study Design."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Study Design:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Study Design/Methods"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Study Design"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Design."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' Lowercase "design" is a separate guard because matching is case-sensitive. These phrases
        ' all contain "design" in lowercase, so the capitalised group above cannot catch them.
        If sAbstract.IndexOf("design") >= 0 Then
            sFind = "Research design and methods:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Study design and setting:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Study design:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' "Case Report:" cannot match inside "Case Reports:", so both forms are listed.
        If sAbstract.IndexOf("Case Report") >= 0 Then
            sFind = "Case Report:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Case Reports:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "Paticipants:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "Main Outcome Measures"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' The Materials and Material groups run before the Methods group. "Materials and Methods:"
        ' is therefore removed whole instead of "Methods:" leaving "Materials and". "Material."
        ' and "Material:" in the next group cannot match inside the plural forms.
        If sAbstract.IndexOf("Materials") >= 0 Then
            sFind = "Materials and methods:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Materials and Methods:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Materials."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Materials:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        If sAbstract.IndexOf("Material") >= 0 Then
            sFind = "Material and methods:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Material and Methods:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Material."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Material:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Material and methods "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' The guard keeps the leading space, and both phrases below contain " and methods:"
        ' exactly.
        If sAbstract.IndexOf(" and methods:") >= 0 Then
            sFind = "Patients and methods:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Subjects and methods:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        sFind = "Methodology:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "Main methods:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' "Methods." and "Methods:" go before "Methods ". Any compound ending in "Methods" has
        ' been handled by the earlier groups, so what remains is the standalone heading.
        If sAbstract.IndexOf("Methods") >= 0 Then
            sFind = "Methods."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Methods:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Methods "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        If sAbstract.IndexOf("Study Design") >= 0 Then
            sFind = "Study Design:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Study Design/Methods"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' The parentheses in "Measure(s)" are matched literally, since Replace does no pattern
        ' matching. "Measurements and Main Results:" contains "Main " but matches none of these
        ' phrases. It is left for the Results group.
        If sAbstract.IndexOf("Main ") >= 0 Then
            sFind = "Main Outcome Measure(s):"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Main Outcome Measurements"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Main outcome measures:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        If sAbstract.IndexOf("Key ") >= 0 Then
            sFind = "Key findings:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Key Points:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        If sAbstract.IndexOf("Findings") >= 0 Then
            sFind = "Findings:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Findings-"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Findings -"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' The compound "Measurements and Main Results:" and "Results and discussion:" are removed
        ' before "Results:". "Results " is removed last, so no fragment of a longer heading is
        ' left around a space.
        If sAbstract.IndexOf("Results") >= 0 Then
            sFind = "Measurements and Main Results:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Results and discussion:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Results:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Results."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Results "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' "Practical implications:" and "Practical implications -" are checked before "Practical
        ' implications ". "Practical implications - X" would otherwise become " - X". The
        ' capitalised "Implications" variant is listed separately because matching is
        ' case-sensitive.
        If sAbstract.IndexOf("mplications") >= 0 Then
            sFind = "Practical implications:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Practical implications -"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Practical implications "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Practical Implications"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Research limitations/implications"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Research limitations-implications"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Implications for practice:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Conclusion and implications for practice:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' "Limitations:" goes first so its colon is removed too; the bare word then removes any
        ' other "Limitations" left in the text.
        If sAbstract.IndexOf("Limitations") >= 0 Then
            sFind = "Limitations:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Limitations"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        If sAbstract.IndexOf("Discussion") >= 0 Then
            sFind = "Discussion:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Discussion."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' Long compound headings come before the short forms, since "Conclusion " or
        ' "Conclusions:" could otherwise cut a compound apart. The singular forms need ":", "." or
        ' a space right after the "n", so they never match inside "Conclusions".
        If sAbstract.IndexOf("onclusion") >= 0 Then
            sFind = "Research conclusions:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Key conclusions"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Conclusions and relevance to clinical practice:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Conclusion:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Conclusion."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Conclusion "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Conclusions:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Conclusions."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Conclusions "
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        If sAbstract.IndexOf("Statement") >= 0 Then
            sFind = "Statement of relevance"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Statement of significance"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Statement of Significance"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Statement of problem:"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            ' "Statement of problem:" and "Statement of problem." are removed before the bare
            ' phrase so their punctuation goes with them.
            sFind = "Statement of problem."
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Statement of problem"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        If sAbstract.IndexOf("Originality") >= 0 Then
            sFind = "Originality/value"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
            sFind = "Originality-value"
            If sAbstract.IndexOf(sFind) >= 0 Then
                sAbstract = sAbstract.Replace(sFind, " ")
            End If
        End If
        ' Whole question headings are matched exactly, including the apostrophe and question mark
        ' as written.
        sFind = "What's already known about this topic?"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "What does this study add?"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "Significance:"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' The mixed-case "Purpose." is outside the Purpose group above, and that group does not
        ' list this form, so it is removed here.
        sFind = "Purpose."
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' Only this exact wording is removed. The words before it in the same sentence stay in the
        ' text.
        sFind = "has a financial or proprietary interest in any material or method mentioned."
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "Supplementary materials for this article are available online."
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' The leading space is part of the match, so the letters are removed only when a space
        ' precedes them.
        sFind = " IJER"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        sFind = "Anat Rec,"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' Only the scheme prefix is replaced. The rest of any link after it stays in the text.
        sFind = "http://"
        If sAbstract.IndexOf(sFind) >= 0 Then
            sAbstract = sAbstract.Replace(sFind, " ")
        End If
        ' The bracket passes run after all phrase removal, on the already-cleaned string, and each
        ' updates the same ByRef variable in turn.
        CleanSquareBracketsFromAbstract(sAbstract)
        CleanRoundBracketsFromAbstract(sAbstract)
    End Sub

    ''' <summary>
    ''' Removes one bracketed span per pass: from the first "[" to the first "]" after it. Passes
    ''' repeat while the text keeps getting shorter. For example "see [1][2]." becomes "see[2]." on
    ''' the first pass and "see." on the second; the third pass finds no "[" and exits. A "]" that
    ''' comes before every "[" is never paired.
    ''' </summary>
    Public Sub CleanSquareBracketsFromAbstract(ByRef sAbstract As String)
        Dim iStart, iEnd As Integer
        ' Holds the length at the start of the pass; the loop condition compares against it to
        ' decide whether another pass is worth running.
        Dim lOldLength As Integer
        Do
            lOldLength = sAbstract.Length
            iStart = sAbstract.IndexOf("[")
            ' With no "[" left, the work is done and the method returns at once.
            If iStart < 0 Then Exit Sub
            iEnd = sAbstract.IndexOf("]", iStart)
            ' An opening bracket with no closing bracket after it ends the method, leaving that
            ' "[" and everything after it as they are.
            If iEnd < 0 Then Exit Sub
            ' If anything in the pass throws, the exception is swallowed and the string stays as
            ' it was for that pass. Its length then does not fall, so the Loop While test ends the
            ' loop.
            Try
                If (iEnd > sAbstract.Length) = 3 Then
                    sAbstract = sAbstract.Substring(0, iStart - 1).Trim
                End If
                ' When "[" sits at index 0 or 1, everything up to and including "]" is dropped,
                ' including a single character before the bracket. For example " [1] Text" becomes
                ' "Text".
                If iStart < 2 Then
                    sAbstract = sAbstract.Substring(iEnd + 1).Trim
                Else
                    ' The kept prefix has its trailing spaces before "[" trimmed, and the text after
                    ' "]" is trimmed. For example, "see [1]." becomes "see.".
                    sAbstract = sAbstract.Substring(0, iStart).TrimEnd & sAbstract.Substring(iEnd + 1).Trim
                End If
            Catch ex As Exception

            End Try
        Loop While sAbstract.Length < lOldLength
    End Sub


End Module
