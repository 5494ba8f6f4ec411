' Classifies a free-text data availability statement from a research article into three integer
' codes by substring matching: whether data are shared at all, where they are held, and what
' reason limits sharing. A single subroutine lowercases the statement once and then runs long
' chains of independent If tests. Each test overwrites an output when its phrase occurs, so the
' last matching test in source order decides each code. Some later groups run only while the
' source is still unset or a refusal, which lets them fill gaps without overriding a stronger
' match. A final step clears source and issues whenever the statement says no data exist.
Partial Module WoSandScopus

    ''' <summary>
    ''' All three results come back through the ByRef integer parameters. The statement is also
    ''' ByRef but is only read, never reassigned. Callers must pass a non-Nothing string, since the
    ''' first real test reads its Length and a Nothing reference throws there. No state is kept
    ''' between calls, so statements can be classified in any order.
    ''' </summary>
    Public Sub DataAvailabilityStatementClassify(ByRef sDataAvailabilityStatement As String, ByRef iSharingType As Integer, ByRef iSharingSource As Integer, ByRef iIssues As Integer)

        Dim sDAS As String

        'SharingType - how is data shared?

        Const iNoData As Integer = 0
        ' iNoData (0) means no sharing phrase was recognised at all, whereas iNone (-1) means the
        ' statement positively says there is no data, for example a review or a protocol. iAll (1)
        ' means a phrase describing the study's data was found. These three are the only values
        ' iSharingType can take.
        Const iNone As Integer = -1
        Const iAll As Integer = 1

        'SharingSource - where is the data (if any shared)? 
        Const iNotShared As Integer = 0
        ' Source codes run 0 to 8. iNotShared (0) is the unset state and iNotAvailable (8) a
        ' refusal. Both count as having no usable source yet in the guarded override blocks near
        ' the end, and only these two values can be replaced there by request, contact or URL
        ' matches.
        Const iRequest As Integer = 1
        Const iPeerReview As Integer = 2
        Const iFileInPaper As Integer = 3
        Const iRepository As Integer = 4
        Const iPaper As Integer = 5
        Const iContact As Integer = 6
        Const iURL As Integer = 7
        Const iNotAvailable As Integer = 8

        'Issues
        Const iNoIssues As Integer = 0
        ' Issue codes are independent of the source, with one exception: iLimit is only set when
        ' the source is iNotAvailable. The privacy, ethics and law groups are tested on every
        ' statement.
        Const iEthics As Integer = 1
        Const iLaw As Integer = 2
        Const iPrivacy As Integer = 3
        Const iLimit As Integer = 4

        ' Defaults are written before the length check, so a too-short statement still returns
        ' well-defined codes (0, 0, 0) rather than whatever the caller passed in.
        iSharingType = iNoData 'default
        iSharingSource = iNotShared 'default
        iIssues = iNoIssues

        ' Statements of zero or one character are skipped. Two characters is enough to reach the
        ' exact test for 'na', so 'NA' yields iSharingType = -1, while 'N' or an empty string
        ' stays 0.
        If sDataAvailabilityStatement.Length < 2 Then
            Return
        End If

        ' One lowercase copy serves nearly all tests, which makes matching case-insensitive. A few
        ' tests search the original text instead, so they fire only on a particular
        ' capitalisation, typically a sentence start. ToLower uses the current culture.
        sDAS = sDataAvailabilityStatement.ToLower

        'Check sharing type	
        If sDAS.IndexOf("the research in this article did not generate any raw data") >= 0 Then iSharingType = iNone
        ' No-data phrases come first, so any data phrase tested afterwards overrides them. For
        ' example, 'Not applicable. All data are in the paper' sets -1 at 'not applicable.' and
        ' then 1 at 'all data are'. This test is case-sensitive and position-bound: only a
        ' statement that literally begins with upper-case 'NA.' matches.
        If sDataAvailabilityStatement.IndexOf("NA.") = 0 Then iSharingType = iNone
        ' 'n/a' is matched anywhere, but bare 'na' only as the entire statement, since as a
        ' substring it would hit words such as 'dna' or 'analysis'.
        If sDAS.IndexOf("n/a") >= 0 Then iSharingType = iNone
        If sDAS = "na" Then iSharingType = iNone
        If sDAS.IndexOf("no applicable.") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf("non applicable.") >= 0 Then iSharingType = iNone
        ' With a trailing full stop, 'not applicable.' matches anywhere. Without punctuation the
        ' phrase counts only as the whole statement, or when followed by 'to this'.
        If sDAS.IndexOf("not applicable.") >= 0 Then iSharingType = iNone
        If sDAS = "not applicable" Then iSharingType = iNone
        If sDAS.IndexOf("not applicable to this") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf("not applicable&") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf("not a data-based article") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf("no data sets were generated") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf("no data was generated") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf("no data were generated") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf("no data were used") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf("no data are associated with this") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf("no datasets were generated") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf("no empirical datasets were used") >= 0 Then iSharingType = iNone
        ' A statement describing the article as a meta-analysis, systematic review, protocol or
        ' theoretical work is classed as having no data of its own. The leading space keeps these
        ' phrases from matching mid-word.
        If sDAS.IndexOf(" is a meta-analysis") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf(" is a systematic review") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf(" is a study protocol") >= 0 Then iSharingType = iNone
        If sDAS.IndexOf(" is a theoretical") >= 0 Then iSharingType = iNone
        ' These three search the original text, so only the capitalised sentence-start forms
        ' match. A lower-case 'there is no data' in mid-sentence is not caught by them.
        If sDataAvailabilityStatement.IndexOf("No data is associated") >= 0 Then iSharingType = iNone
        If sDataAvailabilityStatement.IndexOf("There is no data") >= 0 Then iSharingType = iNone
        If sDataAvailabilityStatement.IndexOf("There is no raw data") >= 0 Then iSharingType = iNone

        ' From here every test sets iAll, and a match anywhere in the statement is enough to
        ' override an earlier no-data match. iSharingType only records that the statement talks
        ' about the study's data. Whether the data can be obtained is decided by the source tests
        ' further down, so 'All data are available on request' gives type 1 here and source 1
        ' later.
        If sDAS.IndexOf("all data analysed") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data analyzed") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data and") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data are") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data can") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data collected") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data contained in") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data created") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data described") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data discussed") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data extracted") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data files") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data generated") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data has") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data is") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data presented") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data produced") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data related to this study") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data relevant to this paper") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data relevant to this study") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data reported") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data sets") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data sources") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data supporting") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data that support") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data supporting") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data underlying") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data used") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data are fully available") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all data underlying") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("all datasets on which") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all datasets supporting") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all datasets used") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("all input data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all of the data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all original data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all raw data") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("all relevant data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all relevant original data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all relevant supporting data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all supporting data ") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("all raw data is available in") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("all relevant data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all relevant information ") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all relevant experimental data ") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all relevant files ") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all relevant raw data") >= 0 Then iSharingType = iAll


        If sDAS.IndexOf("all source data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all the data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all the relevant data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all the required data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all the source data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("all the supporting data") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("all underlying data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("complete data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("complete datasets") >= 0 Then iSharingType = iAll


        ' The leading space restricts this test to mid-sentence use. A statement that starts with
        ' 'Our data' is caught instead by the case-sensitive test on the original text further
        ' down.
        If sDAS.IndexOf(" our data") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("raw data has been uploaded") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the analysed data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the analyzed data") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the anonymous data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the anonymised data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the anonymized data") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the code and data used") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the data collected") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data generated") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data is") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data sets supporting the result") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data sets used ") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data sets were ") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data sets within ") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting its conclusion") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting the conclusion") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting our conclusion") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting the finding") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting these finding") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting our finding") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting the result") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting the study") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting this") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data that support the conclusion") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data that support the finding") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data that support the plots within this paper and other findings") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data underlying") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data used") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data was deposited") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data were deposited") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the data supporting this") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting this") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting this") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data supporting this") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the database is") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the database on which") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the database supporting") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the database used") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the databases") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the dataset analysed") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset analyzed") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset and") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset for the current") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset for this") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset from this") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset from the current") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset generated") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset that support") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset is ") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset of the current study") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset of the present study") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset of this") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset on which the conclusions") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset supporting") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset underlying") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset used") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset was") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset utilized") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset used") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset will") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset(s) supporting") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset(s) used") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the dataset,") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the datasets") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the data-sets") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the de-identified data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the de-identified raw data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the de-identified study data") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the experimental data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the experimental raw data") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the entire data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the final dataset") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the full data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the materials and data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the original data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the primary data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the raw data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the relevant data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the relevant raw data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the research data") >= 0 Then iSharingType = iAll

        If sDAS.IndexOf("the study data") >= 0 Then iSharingType = iAll
        If sDAS.IndexOf("the underlying data") >= 0 Then iSharingType = iAll

        ' These five search the original text, so capitalised sentence openings match,
        ' complementing the lowercase tests above. For 'The data ' the trailing space stops it
        ' from matching 'The database' or 'The dataset'.
        If sDataAvailabilityStatement.IndexOf("Our data") >= 0 Then iSharingType = iAll
        If sDataAvailabilityStatement.IndexOf("Our raw data") >= 0 Then iSharingType = iAll
        If sDataAvailabilityStatement.IndexOf("These data ") >= 0 Then iSharingType = iAll 'sentence start
        If sDataAvailabilityStatement.IndexOf("The data ") >= 0 Then iSharingType = iAll 'sentence start
        If sDataAvailabilityStatement.IndexOf("The data and materials") >= 0 Then iSharingType = iAll


        'Check sharing source
        If sDAS.IndexOf("previously published") >= 0 Then iSharingSource = iPaper
        ' Source groups run in this order: published sources, the paper itself, supplements,
        ' refusals, repositories and finally requests to the authors. Each later match overwrites
        ' an earlier one. 'Data were obtained from a previously published study; extracted values
        ' are in the supplementary file' is first iPaper (5) and ends as iPeerReview (2).
        If sDAS.IndexOf("data are from the") >= 0 Then iSharingSource = iPaper
        If sDAS.IndexOf("data for this study were sourced from") >= 0 Then iSharingSource = iPaper
        If sDAS.IndexOf("data were obtained from") >= 0 Then iSharingSource = iPaper
        If sDAS.IndexOf("datasets are in the public domain") >= 0 Then iSharingSource = iPaper

        ' Both phrases must be present. Either one alone does not set iPaper.
        If (sDAS.IndexOf("references have been provided") >= 0 And sDAS.IndexOf("are freely available") >= 0) Then iSharingSource = iPaper

        If sDAS.IndexOf("in the references") >= 0 Then iSharingSource = iPaper
        If sDAS.IndexOf("in the reference section") >= 0 Then iSharingSource = iPaper
        If sDAS.IndexOf("was taken from reference") >= 0 Then iSharingSource = iPaper

        ' Data held in the article's own figures, tables, appendices or text count as iFileInPaper
        ' (3). The leading spaces on the ' in the ...' and ' within ...' phrases keep them from
        ' matching inside longer words. These tests come after the published-source tests, so
        ' 'previously published ... as shown in this article' ends as 3, not 5.
        If sDAS.IndexOf("all the raw data are present in the figures") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf("all the raw data are presented in the figures") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" appendix") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" appendices") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf("data is included as tables") >= 0 Then iSharingSource = iFileInPaper

        If sDAS.IndexOf("data are all in figures") >= 0 Then iSharingSource = iFileInPaper

        If sDAS.IndexOf(" in the article") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in the current manuscript") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in the main paper") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in the paper") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in the publication") >= 0 Then iSharingSource = iFileInPaper

        If sDAS.IndexOf(" in the main manuscript") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in the manuscript") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in the submitted manuscript") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in the published article") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in the published manuscript") >= 0 Then iSharingSource = iFileInPaper

        If sDAS.IndexOf(" in the research article") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in the text") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in this article") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in this current manuscript") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in this document") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in this manuscript") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in this paper") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" in this published article") >= 0 Then iSharingSource = iFileInPaper

        If sDAS.IndexOf(" part of the article") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" part of this article") >= 0 Then iSharingSource = iFileInPaper

        If sDAS.IndexOf(" within the article") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" within the manuscript") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" within the paper") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" within the text") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" within this paper") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" within this manuscript") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" within this current manuscript") >= 0 Then iSharingSource = iFileInPaper
        If sDAS.IndexOf(" within this article") >= 0 Then iSharingSource = iFileInPaper

        ' Supplementary material is coded iPeerReview (2). Because these tests follow the in-paper
        ' tests, they override them: 'included in this article and its supplementary information
        ' files' gives 3 at ' in this article' and then 2.
        If sDAS.IndexOf("additional file") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("data supplement") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supporting file") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supporting information") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supplemental data") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supplemental information") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supplemental material") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supplemental file") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supplementary data") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supplementary information") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supplementary-material") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supplementary material") >= 0 Then iSharingSource = iPeerReview
        If sDAS.IndexOf("supplementary file") >= 0 Then iSharingSource = iPeerReview
        ' A DOI or URL containing this path segment is coded iPeerReview here. The source is then
        ' no longer 0 or 8, so the URL block near the end does not turn it into iURL.
        If sDAS.IndexOf("/f1000research.") >= 0 Then iSharingSource = iPeerReview

        ' Refusal phrases set iNotAvailable (8). They sit before the repository and request
        ' groups. So 'data are not publicly available but have been deposited in a
        ' controlled-access repository' is 8 at first and ends as iRepository (4).
        If sDAS.IndexOf("are unable to share") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("cannot be made available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("cannot be made fully available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("cannot be made publicly available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("cannot be shared") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("cannot share") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("can not be shared") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data are not available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data are not publicly available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("dataset has not been made publically available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data files are not available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data that support the findings of this study are not publically available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data is not available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data is not being provided") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data is not being shared") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data is not shared") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data sets are not available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data will not be available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data will not be made available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("data will not be share") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("dataset is not available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("dataset will not be shared") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("datasets are currently unavailable") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("do not allow for the sharing") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("do not allow public sharing") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("do not wish to share") >= 0 Then iSharingSource = iNotAvailable
        ' The leading space lets this catch refusals whose subject is not the word 'data', e.g.
        ' 'the dataset is not publicly available'.
        If sDAS.IndexOf(" is not publicly available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("no authorization to release the data") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("not able to share the data") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("not possible to share") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("not authorized to provide the data") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("prevent us from sharing") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("unable to publish this data ") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("were not available to share") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("will not be shared") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("will not be made available") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("wish not to share") >= 0 Then iSharingSource = iNotAvailable
        If sDAS.IndexOf("would not share the data") >= 0 Then iSharingSource = iNotAvailable
        ' This test is case-sensitive on the original text, so only a capitalised 'Data not
        ' available' matches.
        If sDataAvailabilityStatement.IndexOf("Data not available") >= 0 Then iSharingSource = iNotAvailable

        ' Named archives, databases and generic deposit wording all map to iRepository (4). Each
        ' is a plain substring test, so a short name matches wherever it occurs, including inside
        ' a URL.
        If sDAS.IndexOf("biobank") >= 0 Then iSharingSource = iRepository 'UK Biobank
        If sDAS.IndexOf("bioproject") >= 0 Then iSharingSource = iRepository 'NCBI
        If sDAS.IndexOf("clinicaltrials.gov") >= 0 Then iSharingSource = iRepository
        ' These two use the original text, so only the title-cased forms 'Data Centre' and 'Data
        ' Center' count as a repository.
        If sDataAvailabilityStatement.IndexOf("Data Centre") >= 0 Then iSharingSource = iRepository
        If sDataAvailabilityStatement.IndexOf("Data Center") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("datasus") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("dataverse") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("dans database") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("dbgap") >= 0 Then iSharingSource = iRepository 'NCBI database of genotypes and phenotypes
        If sDAS.IndexOf("dryad") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("equity in athletics database") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("european nucleotide archive") >= 0 Then iSharingSource = iRepository 'https://en.wikipedia.org/wiki/European_Nucleotide_Archive
        If sDAS.IndexOf("figshare") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("github") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("genbank") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("gene expression omnibus") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("geo database") >= 0 Then iSharingSource = iRepository
        ' 'geo' alone is a very common substring, occurring in words such as 'geographic'. It
        ' therefore counts only when 'gse' also appears somewhere in the statement. The two need
        ' not be adjacent.
        If sDAS.IndexOf("geo") >= 0 Then
            If sDAS.IndexOf("gse") >= 0 Then 'geo
                iSharingSource = iRepository
            End If
        End If

        If sDAS.IndexOf("griidc") >= 0 Then iSharingSource = iRepository
        ' The space or opening parenthesis before 'imex' requires it to start a word.
        If sDAS.IndexOf(" imex") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("(imex") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("japanese adverse drug event report database") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("national archive") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("national center for health statistics website") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("ncbi") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("nhird") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("open data portal") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("open science framework") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("pangaea") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("pride database") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("protein data bank") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("proteomexchange") >= 0 Then iSharingSource = iRepository
        ' The bare word 'repository' is enough, so any mention, such as 'an institutional
        ' repository', sets 4.
        If sDAS.IndexOf("repository") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("research data deposit") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("research data online database") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("research data service") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("research manager") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("seer website") >= 0 Then iSharingSource = iRepository 'Surveillance, Epidemiology, and End Results Program. https://seer.cancer.gov/
        If sDAS.IndexOf("uk data archive") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("united kingdom data archive") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("uk data service") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("ukdataservice") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("university of york data catalogue") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("zenodo") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("mendeley data") >= 0 Then iSharingSource = iRepository

        ' Accession and deposit wording sets iRepository even when no archive is named, e.g.
        ' 'sequences have been deposited under accession number X'.
        If sDAS.IndexOf("accession:") >= 0 Then iSharingSource = iRepository 'https://www.ncbi.nlm.nih.gov/geo/info/seq.html
        If sDAS.IndexOf("accession code") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("accession number") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("accession submission") >= 0 Then iSharingSource = iRepository

        If sDAS.IndexOf("has been deposited in") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("was deposited") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("has been deposited") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("have been deposited") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("were deposited") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("has been uploaded") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("have been uploaded") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("will be available through") >= 0 Then iSharingSource = iRepository
        If sDAS.IndexOf("accession number") >= 0 Then iSharingSource = iRepository

        ' Author-request phrases come last among the unconditional source tests, so they override
        ' every earlier category. 'Raw data were deposited in a repository; code is available from
        ' the corresponding author' ends as iRequest (1). Phrases such as 'from the author' also
        ' match the plural 'from the authors'.
        If sDAS.IndexOf("authors are happy to share") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("authors are pleased to share") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("author is pleased to share") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("author can be contacted") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("author could be contacted") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("author may be contacted") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("author upon request") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("authors may be contacted") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("authors upon request") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("authors will provide them") >= 0 Then iSharingSource = iRequest
        ' These two need a full stop right after 'request'. With it they override any earlier
        ' source. The same wording without the stop is tested only in the guarded block below,
        ' where it cannot replace a repository or supplement match.
        If sDAS.IndexOf("available by request.") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("available on request.") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("available to other researchers upon request") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("by the author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("by the corresponding author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("contact author for data") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("contact corresponding author for") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("contact the author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("contact the corresponding author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("contact the first author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("contact with the author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("contact with the corresponding author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("contacting the author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("contacting the corresponding author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("contacting the first author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("email the author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("email the corresponding author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("email the first author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("emailing the author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("emailing the corresponding author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("emailing the first author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("from author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("from corresponding author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("from the author") >= 0 Then iSharingSource = iRequest 'These daa may be requested from the authors < We would gladly provide the original image data to any interested researcher upon request to the authors.
        If sDAS.IndexOf("from the corresponding author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("from the first author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("from the primary author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf("made available by the authors") >= 0 Then iSharingSource = iRequest
        ' Leading spaces require a word boundary before 'on', 'under' and 'to'. The ' to the ...'
        ' forms also match longer phrases such as ' to the authors'.
        If sDAS.IndexOf(" on request.") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf(" under request.") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf(" to the author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf(" to the corresponding author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf(" to the first author") >= 0 Then iSharingSource = iRequest
        If sDAS.IndexOf(" to the principal investigator") >= 0 Then iSharingSource = iRequest
        ' These are case-sensitive tests on the original text. They catch a statement or sentence
        ' that opens with 'Upon request'.
        If sDataAvailabilityStatement.IndexOf("Upon request.") >= 0 Then iSharingSource = iRequest
        If sDataAvailabilityStatement.IndexOf("Upon request, ") >= 0 Then iSharingSource = iRequest

        ' From here the tests are guarded and change only a source that is still unset (0) or a
        ' refusal (8). 'The data are not available publicly but are available upon reasonable
        ' request' is 8 after the refusal group and becomes 1 here. 'Deposited in a repository and
        ' available upon reasonable request' keeps 4.
        If iSharingSource = iNotShared Or iSharingSource = iNotAvailable Then
            If sDAS.IndexOf("available on reasonable request") >= 0 Then iSharingSource = iRequest
            If sDAS.IndexOf("available on request") >= 0 Then iSharingSource = iRequest
            If sDAS.IndexOf("available upon reasonable request") >= 0 Then iSharingSource = iRequest
            If sDAS.IndexOf("available upon request") >= 0 Then iSharingSource = iRequest
            If sDAS.IndexOf("can be requested from") >= 0 Then iSharingSource = iRequest
            If sDAS.IndexOf("shared by request") >= 0 Then iSharingSource = iRequest
            If sDAS.IndexOf("shared on request") >= 0 Then iSharingSource = iRequest
            If sDAS.IndexOf("shared upon request") >= 0 Then iSharingSource = iRequest
            If sDAS.IndexOf("upon request by") >= 0 Then iSharingSource = iRequest
            If sDAS.IndexOf("via a request") >= 0 Then iSharingSource = iRequest
        End If

        '  190805 Add another overwrite, controversial though
        If iSharingSource = iNotShared Or iSharingSource = iNotAvailable Then
            If sDAS.IndexOf("data are available by contacting") >= 0 Then iSharingSource = iContact
            ' Any '@' is taken as an e-mail address and sets iContact (6). This block runs before
            ' the URL block, and once the source is 6 the URL guard fails. So a statement holding
            ' both an address and a web link ends as 6, not 7.
            If sDAS.IndexOf("@") >= 0 Then iSharingSource = iContact
        End If

        ' Only a refusal, not an unset source, is turned into iContact by 'are available from'.
        ' For example, 'Data are not publicly available but are available from the steering
        ' committee' goes from 8 to 6. An unset source with this wording falls through to the URL
        ' tests.
        If iSharingSource = iNotAvailable Then
            If sDAS.IndexOf("are available from") >= 0 Then iSharingSource = iContact
        End If

        If iSharingSource = iNotShared Or iSharingSource = iNotAvailable Then
            If sDAS.IndexOf("://") >= 0 Then iSharingSource = iURL
            If sDAS.IndexOf("www.") >= 0 Then iSharingSource = iURL
            If sDAS.IndexOf("our ftp site") >= 0 Then iSharingSource = iURL
            If sDAS.IndexOf("doi:") >= 0 Then iSharingSource = iURL
        End If


        'Check issues
        If iSharingSource = iNotAvailable Then

            If sDAS.IndexOf("data will be used") >= 0 Then iIssues = iLimit
            ' These are plain substrings, so 'for further research' and 'further studies are
            ' planned' both count.
            If sDAS.IndexOf("further research") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("further studies") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("further study") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("future publications") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("not yet published") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("not published yet") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("ongoing research") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("other findings") >= 0 Then iIssues = iLimit 'Sci Rep 5 1-7. 2015. 
            If sDAS.IndexOf("other publications") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("shared in the future") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("shared in future") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("still being used") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("still analysing") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("still analyzing") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("still used") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("still using") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("still working") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("used for future") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("used for follow-up") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("upcoming studies") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("will be studied") >= 0 Then iIssues = iLimit
            If sDAS.IndexOf("will prepare") >= 0 Then iIssues = iLimit

        End If

        ' The privacy, ethics and law groups run on every statement regardless of source, and each
        ' later match overwrites the issue code. So law beats ethics, which beats privacy.
        ' 'Confidential patient data; ethics committee approval is required' gives iEthics (1),
        ' and adding 'legal restrictions' gives iLaw (2).
        If sDAS.IndexOf("contain personal information") >= 0 Then iIssues = iPrivacy
        If sDAS.IndexOf("maintain participant anonymity") >= 0 Then iIssues = iPrivacy
        If sDAS.IndexOf("identifying information") >= 0 Then iIssues = iPrivacy
        If sDAS.IndexOf("identifyies individuals") >= 0 Then iIssues = iPrivacy
        If sDAS.IndexOf("guaranteed anonymity") >= 0 Then iIssues = iPrivacy
        If sDAS.IndexOf("maintain anonymity") >= 0 Then iIssues = iPrivacy
        If sDAS.IndexOf("maintain the anonymity") >= 0 Then iIssues = iPrivacy
        ' 'privacy' and 'private' are bare substrings and also match longer forms such as
        ' 'privately'.
        If sDAS.IndexOf("privacy") >= 0 Then iIssues = iPrivacy
        If sDAS.IndexOf("private") >= 0 Then iIssues = iPrivacy
        If sDAS.IndexOf("confidential") >= 0 Then iIssues = iPrivacy

        ' 'consent' matches any form containing it, such as 'informed consent' or 'consented'.
        If sDAS.IndexOf("consent") >= 0 Then iIssues = iEthics
        If sDAS.IndexOf("protect the participant") >= 0 Then iIssues = iEthics
 
        If sDAS.IndexOf("ethical") >= 0 Then iIssues = iEthics
        If sDAS.IndexOf("ethics") >= 0 Then iIssues = iEthics
        If sDAS.IndexOf("institutional review board") >= 0 Then iIssues = iEthics
        If sDAS.IndexOf("permission") >= 0 Then iIssues = iEthics
        ' This test is upper-case only, run on the original text.
        If sDataAvailabilityStatement.IndexOf("IRB") >= 0 Then iIssues = iEthics

        If sDAS.IndexOf("data protection") >= 0 Then iIssues = iLaw
        ' 'law' must be preceded by a space and followed by a space or a full stop. So 'lawful'
        ' and 'law,' do not match, and neither does 'law' at the very start of the statement.
        If sDAS.IndexOf(" law ") >= 0 Then iIssues = iLaw
        If sDAS.IndexOf(" law.") >= 0 Then iIssues = iLaw
        If sDAS.IndexOf("legal") >= 0 Then iIssues = iLaw

        ' A statement classed as having no data has its source and issue codes cleared, discarding
        ' anything matched above; the source becomes 0, the same value as iNotShared. The iAll
        ' tests run after the no-data tests, so this happens only when no data phrase matched at
        ' all. For example, 'Not applicable.' returns (-1, 0, 0).
        If iSharingType = iNone Then
            iSharingSource = iNoData
            iIssues = iNoIssues
        End If

    End Sub


End Module
