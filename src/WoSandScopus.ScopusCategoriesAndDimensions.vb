' Maps numeric subject category codes to their names and code ranges, and runs batch jobs over
' tab-delimited bibliographic files. The category helpers share one pipe-delimited table, held in
' a static array that is built on first use. The broad-name and range functions build on the xx00
' and xx01 codes of that table. The extraction and merge routines read and write tab-delimited
' text files and skip each input's header line. DimensionsRunSearchesRepeatedly schedules calls to
' DimensionsRunSearches, then post-processes each result file in a fixed order: duplicate
' filtering, an optional altmetrics lookup, then an optional MendeleyV1 search that reuses token
' fields across runs.
Option Strict Off
Option Explicit On

Imports System.IO
Imports VB = Microsoft.VisualBasic
Imports System
Imports System.Text
Imports System.Collections
Imports System.Diagnostics
Partial Module WoSandScopus

    ''' <summary>
    ''' Finds the name for a category code by a linear search of the cached table, and returns an
    ''' empty string when the code is absent. The code is compared as text, so 1100 matches the
    ''' entry "1100" and yields "Agricultural and Biological Sciences (all)".
    ''' </summary>
    Public Function s_ScopusCategoryName(ByVal iCategoryNumber As Integer) As String

        ' bFilled, sCategoryArray and iArrayLen are Static, so the table is split once per process
        ' and reused by every later call.
        Static bFilled As Boolean = False
        ' Entries alternate name then code, separated by "|". After splitting, each name sits at
        ' an even index and its code at the next odd index. New entries must keep this pairing, or
        ' every later lookup shifts.
        Static sCategories As String = "Multidisciplinary|1000|Agricultural and Biological Sciences (all)|1100|Agricultural and " & _
            "Biological Sciences (miscellaneous)|1101|Agronomy and Crop Science|1102|Animal Science and Zoology|1103|Aquatic Science|1104|Ecology, Evolution, " & _
            "Behavior and Systematics|1105|Food Science|1106|Forestry|1107|Horticulture|1108|Insect Science|1109|Plant Science|1110|Soil Science|1111|Arts and " & _
            "Humanities (all)|1200|Arts and Humanities (miscellaneous)|1201|History|1202|Language and Linguistics|1203|Archeology (arts and humanities)|1204|" & _
            "Classics|1205|Conservation|1206|History and Philosophy of Science|1207|Literature and Literary Theory|1208|Museology|1209|Music|1210|Philosophy|1211|" & _
            "Religious Studies|1212|Visual Arts and Performing Arts|1213|Biochemistry, Genetics and Molecular Biology (all)|1300|" & _
            "Biochemistry, Genetics and Molecular Biology (miscellaneous)|1301|Aging|1302|Biochemistry|1303|Biophysics|1304|Biotechnology|1305|Cancer Research|1306|" & _
            "Cell Biology|1307|Clinical Biochemistry|1308|Developmental Biology|1309|Endocrinology|1310|Genetics|1311|Molecular Biology|1312|Molecular Medicine|1313|" & _
            "Physiology|1314|Structural Biology|1315|Business, Management and Accounting (all)|1400|Business, Management and Accounting (miscellaneous)|1401|" & _
            "Accounting|1402|Business and International Management|1403|Management Information Systems|1404|Management of Technology and Innovation|1405|Marketing|1406|" & _
            "Organizational Behavior and Human Resource Management|1407|Strategy and Management|1408|Tourism, Leisure and Hospitality Management|1409|Industrial Relations|1410|" & _
            "Chemical Engineering (all)|1500|Chemical Engineering (miscellaneous)|1501|Bioengineering|1502|Catalysis|1503|Chemical Health and Safety|1504|" & _
            "Colloid and Surface Chemistry|1505|Filtration and Separation|1506|Fluid Flow and Transfer Processes|1507|Process Chemistry and Technology|1508|" & _
            "Chemistry (all)|1600|Chemistry (miscellaneous)|1601|Analytical Chemistry|1602|Electrochemistry|1603|Inorganic Chemistry|1604|Organic Chemistry|1605|" & _
            "Physical and Theoretical Chemistry|1606|Spectroscopy|1607|Computer Science (all)|1700|Computer Science (miscellaneous)|1701|Artificial Intelligence|1702|" & _
            "Computational Theory and Mathematics|1703|Computer Graphics and Computer-Aided Design|1704|Computer Networks and Communications|1705|" & _
            "Computer Science Applications|1706|Computer Vision and Pattern Recognition|1707|Hardware and Architecture|1708|Human-Computer Interaction|1709|" & _
            "Information Systems|1710|Signal Processing|1711|Software|1712|Decision Sciences (all)|1800|Decision Sciences (miscellaneous)|1801|" & _
            "Information Systems and Management|1802|Management Science and Operations Research|1803|Statistics, Probability and Uncertainty|1804|Earth and Planetary " & _
            "Sciences (all)|1900|Earth and Planetary Sciences (miscellaneous)|1901|Atmospheric Science|1902|Computers in Earth Sciences|1903|Earth-Surface Processes|1904|" & _
            "Economic Geology|1905|Geochemistry and Petrology|1906|Geology|1907|Geophysics|1908|Geotechnical Engineering and Engineering Geology|1909|Oceanography|1910|" & _
            "Paleontology|1911|Space and Planetary Science|1912|Stratigraphy|1913|Economics, Econometrics and Finance (all)|2000|Economics, Econometrics and Finance " & _
            "(miscellaneous)|2001|Economics and Econometrics|2002|Finance|2003|Energy (all)|2100|Energy (miscellaneous)|2101|Energy Engineering and Power Technology|2102|" & _
            "Fuel Technology|2103|Nuclear Energy and Engineering|2104|Renewable Energy, Sustainability and the Environment|2105|Engineering (all)|2200|Engineering " & _
            "(miscellaneous)|2201|Aerospace Engineering|2202|Automotive Engineering|2203|Biomedical Engineering|2204|Civil and Structural Engineering|2205|Computational " & _
            "Mechanics|2206|Control and Systems Engineering|2207|Electrical and Electronic Engineering|2208|Industrial and Manufacturing Engineering|2209|Mechanical " & _
            "Engineering|2210|Mechanics of Materials|2211|Ocean Engineering|2212|Safety, Risk, Reliability and Quality|2213|Media Technology|2214|Building and " & _
            "Construction|2215|Architecture|2216|Environmental Science (all)|2300|Environmental Science (miscellaneous)|2301|Ecological Modeling|2302|Ecology|2303|" & _
            "Environmental Chemistry|2304|Environmental Engineering|2305|Global and Planetary Change|2306|Health, Toxicology and Mutagenesis|2307|" & _
            "Management, Monitoring, Policy and Law|2308|Nature and Landscape Conservation|2309|Pollution|2310|Waste Management and Disposal|2311|Water Science and " & _
            "Technology|2312|Immunology and Microbiology (all)|2400|Immunology and Microbiology (miscellaneous) |2401|Applied Microbiology and " & _
            "Biotechnology|2402|Immunology|2403|Microbiology|2404|Parasitology|2405|Virology|2406|Materials Science (all)|2500|Materials Science (miscellaneous)|2501|" & _
            "Biomaterials|2502|Ceramics and Composites|2503|Electronic, Optical and Magnetic Materials|2504|Materials Chemistry|2505|Metals and Alloys|2506|" & _
            "Polymers and Plastics|2507|Surfaces, Coatings and Films|2508|Nanoscience and Nanotechnology|2509|Mathematics (all)|2600|Mathematics " & _
            "(miscellaneous)|2601|Algebra and Number Theory|2602|Analysis|2603|Applied Mathematics|2604|Computational Mathematics|2605|Control and " & _
            "Optimization|2606|Discrete Mathematics and Combinatorics|2607|Geometry and Topology|2608|Logic|2609|Mathematical Physics|2610|Modeling and " & _
            "Simulation|2611|Numerical Analysis|2612|Statistics and Probability|2613|Theoretical Computer Science|2614|Medicine (all)|2700|Medicine (miscellaneous)|2701|" & _
            "Anatomy|2702|Anesthesiology and Pain Medicine|2703|Biochemistry (medical)|2704|Cardiology and Cardiovascular Medicine|2705|Critical Care and Intensive " & _
            "Care Medicine|2706|Complementary and Alternative Medicine|2707|Dermatology|2708|Drug Guides|2709|Embryology|2710|Emergency Medicine|2711|Endocrinology, " & _
            "Diabetes and Metabolism|2712|Epidemiology|2713|Family Practice|2714|Gastroenterology|2715|Genetics (clinical)|2716|Geriatrics and Gerontology|2717|Health " & _
            "Informatics|2718|Health Policy|2719|Hematology|2720|Hepatology|2721|Histology|2722|Immunology and Allergy|2723|Internal Medicine|2724|Infectious " & _
            "Diseases|2725|Microbiology (medical)|2726|Nephrology|2727|Neurology (clinical)|2728|Obstetrics and Gynecology|2729|Oncology|2730|Ophthalmology|2731|" & _
            "Orthopedics and Sports Medicine|2732|Otorhinolaryngology|2733|Pathology and Forensic Medicine|2734|Pediatrics, Perinatology and Child Health|2735|" & _
            "Pharmacology (medical)|2736|Physiology (medical)|2737|Psychiatry and Mental Health|2738|Public Health, Environmental and Occupational Health|2739|" & _
            "Pulmonary and Respiratory Medicine|2740|Radiology, Nuclear Medicine and Imaging|2741|Rehabilitation|2742|Reproductive Medicine|2743|Reviews and References " & _
            "(medical)|2744|Rheumatology|2745|Surgery|2746|Transplantation|2747|Urology|2748|Neuroscience (all)|2800|Neuroscience (miscellaneous)|2801|" & _
            "Behavioral Neuroscience|2802|Biological Psychiatry|2803|Cellular and Molecular Neuroscience|2804|Cognitive Neuroscience|2805|Developmental Neuroscience|2806|" & _
            "Endocrine and Autonomic Systems|2807|Neurology|2808|Sensory Systems|2809|Nursing (all)|2900|Nursing (miscellaneous)|2901|Advanced and Specialized Nursing|2902|" & _
            "Assessment and Diagnosis|2903|Care Planning|2904|Community and Home Care|2905|Critical Care Nursing|2906|Emergency Nursing|2907|Fundamentals and Skills|2908|" & _
            "Gerontology|2909|Issues, Ethics and Legal Aspects|2910|Leadership and Management|2911|LPN and LVN|2912|Maternity and Midwifery|2913|Medical and Surgical " & _
            "Nursing|2914|Nurse Assisting|2915|Nutrition and Dietetics|2916|Oncology (nursing)|2917|Pathophysiology|2918|Pediatrics|2919|Pharmacology (nursing)|2920|" & _
            "Psychiatric Mental Health|2921|Research and Theory|2922|Review and Exam Preparation|2923|Pharmacology, Toxicology and Pharmaceutics (all)|3000|" & _
            "Pharmacology, Toxicology and Pharmaceutics (miscellaneous)|3001|Drug Discovery|3002|Pharmaceutical Science|3003|Pharmacology|3004|Toxicology|3005|Physics and " & _
            "Astronomy (all)|3100|Physics and Astronomy (miscellaneous)|3101|Acoustics and Ultrasonics|3102|Astronomy and Astrophysics|3103|Condensed Matter " & _
            "Physics|3104|Instrumentation|3105|Nuclear and High Energy Physics|3106|Atomic and Molecular Physics, and Optics|3107|Radiation|3108|Statistical and Nonlinear " & _
            "Physics|3109|Surfaces and Interfaces|3110|Psychology (all)|3200|Psychology (miscellaneous)|3201|Applied Psychology|3202|Clinical Psychology|3203|" & _
            "Developmental and Educational Psychology|3204|Experimental and Cognitive Psychology|3205|Neuropsychology and Physiological Psychology|3206|Social Psychology|3207|" & _
            "Social Sciences (all)|3300|Social Sciences (miscellaneous)|3301|Archeology|3302|Development|3303|Education|3304|Geography, Planning and Development|3305|" & _
            "Health (social science)|3306|Human Factors and Ergonomics|3307|Law|3308|Library and Information Sciences|3309|Linguistics and Language|3310|Safety Research|3311|" & _
            "Sociology and Political Science|3312|Transportation|3313|Anthropology|3314|Communication|3315|Cultural Studies|3316|Demography|3317|Gender Studies|3318|" & _
            "Life-span and Life-course Studies|3319|Political Science and International Relations|3320|Public Administration|3321|Urban Studies|3322|Social Work|3323|" & _
            "Veterinary (all)|3400|Veterinary (miscellaneous)|3401|Equine|3402|Food Animals|3403|Small Animals|3404|Dentistry (all)|3500|Dentistry (miscellaneous)|3501|" & _
            "Dental Assisting|3502|Dental Hygiene|3503|Oral Surgery|3504|Orthodontics|3505|Periodontics|3506|Health Professions  (all)|3600|" & _
            "Health Professions (miscellaneous)|3601|Chiropractics|3602|Complementary and Manual Therapy|3603|Emergency Medical Services|3604|Health Information Management|3605|" & _
            "Medical Assisting and Transcription|3606|Medical Laboratory Technology|3607|Medical Terminology|3608|Occupational Therapy|3609|Optometry|3610|Pharmacy|3611|" & _
            "Physical Therapy, Sports Therapy and Rehabilitation|3612|Podiatry|3613|Radiological and Ultrasound Technology|3614|Respiratory Care|3615|Speech and Hearing|3616|" & _
            "Sports Science|3699"
        Static sCategoryArray() As String
        Static iArrayLen As Integer
        Dim iPair As Integer
        Dim sCategoryNumber As String

        ' Option Strict Off allows this implicit Integer-to-String conversion. Because the
        ' comparison below is textual, a code must appear in the table exactly as the integer
        ' prints.
        sCategoryNumber = iCategoryNumber
        If bFilled = False Then
            ' Runs only on the first call; later calls go straight to the search loop.
            sCategoryArray = sCategories.Split("|"c)
            bFilled = True
            iArrayLen = UBound(sCategoryArray)
        End If
        ' Steps over the code positions 1, 3, 5 and so on, and returns the name just before the
        ' first matching code. The last index is odd because the table ends with a code.
        For iPair = 1 To iArrayLen Step 2
            If sCategoryNumber = sCategoryArray(iPair) Then Return (sCategoryArray(iPair - 1))
        Next iPair
        ' Reached for any code with no entry, such as 999 or a negative number.
        Return ""

    End Function

    ''' <summary>
    ''' Returns a broad area name without its " (all)" suffix. Two-digit area numbers are first
    ''' scaled by 100, so 27 becomes 2700, which is found as "Medicine (all)" and returned as
    ''' "Medicine". A code with no entry gives an empty string.
    ''' </summary>
    Public Function s_ScopusBroadCategoryName(ByVal iCategoryNumber As Integer) As String

        If iCategoryNumber < 100 Then iCategoryNumber = iCategoryNumber * 100
        Return s_ScopusCategoryName(iCategoryNumber).Replace(" (all)", "")

    End Function
    ''' <summary>
    ''' Returns the last narrow code of the area whose opening code (xx00 or xx01) is passed, so a
    ''' caller can walk from the opening code up to this bound. For example, 2700 and 2701 both give
    ''' 2748. 1000 has no narrow codes and maps to itself. Any other input, including a narrow code
    ''' such as 2705, falls through to 3616.
    ''' </summary>
    Public Function i_FinalScopusCategory(ByVal iFirstScopusCategory As Integer) As Integer

        Select Case iFirstScopusCategory
            Case 1000
                Return (1000)
            Case 1100
                Return (1111)
            Case 1200
                Return (1213)
            Case 1300
                Return (1315)
            Case 1400
                Return (1410)
            Case 1500
                Return (1508)
            Case 1600
                Return (1607)
            Case 1700
                Return (1712)
            Case 1800
                Return (1804)
            Case 1900
                Return (1913)
            Case 2000
                Return (2003)
            Case 2100
                Return (2105)
            Case 2200
                Return (2216)
            Case 2300
                Return (2312)
            Case 2400
                Return (2406)
            Case 2500
                Return (2509)
            Case 2600
                Return (2614)
            Case 2700
                Return (2748)
            Case 2800
                Return (2809)
            Case 2900
                Return (2923)
            Case 3000
                Return (3005)
            Case 3100
                Return (3110)
            Case 3200
                Return (3207)
            Case 3300
                Return (3323)
            Case 3400
                Return (3404)
            Case 3500
                Return (3506)
            Case 3600
                Return (3616)
            Case 1101
                Return (1111)
            Case 1201
                Return (1213)
            Case 1301
                Return (1315)
            Case 1401
                Return (1410)
            Case 1501
                Return (1508)
            Case 1601
                Return (1607)
            Case 1701
                Return (1712)
            Case 1801
                Return (1804)
            Case 1901
                Return (1913)
            Case 2001
                Return (2003)
            Case 2101
                Return (2105)
            Case 2201
                Return (2216)
            Case 2301
                Return (2312)
            Case 2401
                Return (2406)
            Case 2501
                Return (2509)
            Case 2601
                Return (2614)
            Case 2701
                Return (2748)
            Case 2801
                Return (2809)
            Case 2901
                Return (2923)
            Case 3001
                Return (3005)
            Case 3101
                Return (3110)
            Case 3201
                Return (3207)
            Case 3301
                Return (3323)
            Case 3401
                Return (3404)
            Case 3501
                Return (3506)
            Case 3601
                Return (3616)
        End Select
        ' The fall-through value is the final code of the highest area, not an error marker.
        Return (3616)

    End Function
    ''' <summary>
    ''' Writes a one-column UTF-8 list of first names taken from tab-delimited export files. Every
    ''' row after each file's header is split on tabs. A row is used only if it has both columns and
    ''' its affiliation field begins with sCountry, and only names longer than two characters are
    ''' written.
    ''' </summary>
    Public Sub ExtractFirstAuthorFirstNamesFromAllScopusOrMendeleyFilesInfolder(ByRef sScopusOrMendeleyFiles() As String, ByVal iFirstNameCol As Integer, ByVal iAffiliationCol As Integer, ByRef sCountry As String, ByRef sFirstNamesFile As String)

        Dim k As Integer
        Dim sLine As String
        Dim sFields() As String
        ' Rows with fewer columns than the larger of the two indexes are skipped rather than
        ' indexed out of range.
        Dim iMaxColn As Integer = Math.Max(iFirstNameCol, iAffiliationCol)
        Dim sOutput As String
        Dim srInput As StreamReader
        ' Opened before the Try so that the Finally can close it; False overwrites any previous
        ' output file.
        Dim swOutput As New StreamWriter(sFirstNamesFile, False, System.Text.Encoding.UTF8)
        Try

        ' Header written once, before the rows from all input files.
        swOutput.WriteLine("FirstName")
        For k = 0 To UBound(sScopusOrMendeleyFiles)
            srInput = New StreamReader(sScopusOrMendeleyFiles(k))
            sLine = srInput.ReadLine
            ' Discards the first line of each input file as its header; the second read starts the
            ' data rows.
            If Not sLine Is Nothing Then sLine = srInput.ReadLine
            Do While Not sLine Is Nothing
                sFields = sLine.Split(vbTab)
                If UBound(sFields) >= iMaxColn Then
                    ' IndexOf = 0 requires the country text at the very start of the affiliation
                    ' field, not merely somewhere inside it.
                    If sFields(iAffiliationCol).IndexOf(sCountry) = 0 Then
                        sOutput = s_FirstNameOfFirstScopusAuthor(sFields(iFirstNameCol))
                        ' The length test drops the empty strings returned for rejected names, and
                        ' bare initials: "J." is cut to "J" and is not written.
                        If Len(sOutput) > 2 Then swOutput.WriteLine(sOutput)
                    End If
                End If
                sLine = srInput.ReadLine
            Loop
            srInput.Close()
            ' Lets the form repaint and handle events between files while this long loop runs.
            Application.DoEvents()
        Next k

        Finally
            swOutput.Close()
            If Not srInput Is Nothing Then srInput.Close()
        End Try

    End Sub
    ''' <summary>
    ''' Cuts a name list down to the first token of the first entry: the text before the first "|",
    ''' then before the first ".", then before the first space. For "John A.|Mary" that gives "John
    ''' A.", then "John A", then "John". Null or short input, any cut at position 0, and any result
    ''' containing "¿" all yield an empty string.
    ''' </summary>
    Public Function s_FirstNameOfFirstScopusAuthor(ByRef sScopusAuthorFirstNameList As String) As String

        Dim iPointerToBar As Integer
        Dim iPointerToDot As Integer
        Dim iPointerToSpace As Integer
        Dim sFirstAuthorFirstName As String

        ' Inputs under three characters are rejected before any searching.
        If sScopusAuthorFirstNameList Is Nothing OrElse sScopusAuthorFirstNameList.Length < 3 Then
            Return ""
        End If
        sFirstAuthorFirstName = sScopusAuthorFirstNameList
        iPointerToBar = sFirstAuthorFirstName.IndexOf("|")
        ' A negative index (no bar) leaves the whole text for the next cuts. A bar in the first
        ' position means the first entry is empty, so nothing is returned.
        Select Case iPointerToBar
            Case Is > 0
                sFirstAuthorFirstName = sFirstAuthorFirstName.Substring(0, iPointerToBar)
            Case 0
                Return ("")
        End Select
        iPointerToDot = sFirstAuthorFirstName.IndexOf(".")
        If iPointerToDot > 0 Then sFirstAuthorFirstName = sFirstAuthorFirstName.Substring(0, iPointerToDot)
        If iPointerToDot = 0 Then Return ("")
        iPointerToSpace = sFirstAuthorFirstName.IndexOf(" ")
        If iPointerToSpace > 0 Then sFirstAuthorFirstName = sFirstAuthorFirstName.Substring(0, iPointerToSpace)
        If iPointerToSpace = 0 Then Return ("")
        ' A result containing this character is dropped entirely rather than cleaned.
        If sFirstAuthorFirstName.IndexOf("¿") >= 0 Then Return ("")
        Return sFirstAuthorFirstName

    End Function
    ''' <summary>
    ''' Merges source files into one output per two-digit prefix, creating the target folder if
    ''' needed. For i = 27, every file matching "27*.txt" is merged into "&lt;target&gt;\27.txt"
    ''' through MergeTextFilesExceptColumnDuplicate, which is passed column 0 and the full index
    ''' range of the file list. Prefixes with no matching files produce no output.
    ''' </summary>
    Public Sub MergeScopusNarrowFields(ByRef sSourceFolder As String, ByRef sTargetFolder As String, ByRef frmSearch As Search)

        Dim i As Integer
        Dim sSourceFiles() As String
        Dim sTargetFile As String

        If Directory.Exists(sTargetFolder) = False Then Directory.CreateDirectory(sTargetFolder)

        ' 11 to 36 are the broad areas 1100 through 3600 of the category table divided by 100;
        ' area 10 is not included.
        For i = 11 To 36
            sSourceFiles = Directory.GetFiles(sSourceFolder, i & "*.txt")
            If Not sSourceFiles Is Nothing AndAlso UBound(sSourceFiles) >= 0 Then
                sTargetFile = sTargetFolder & "\" & i & ".txt"
                MergeTextFilesExceptColumnDuplicate(sSourceFiles, 0, UBound(sSourceFiles), 0, sTargetFile, frmSearch)
            End If
        Next i

    End Sub
    ''' <summary>
    ''' Runs the search batch once, or repeatedly on a daily, weekly or monthly schedule, and
    ''' post-processes each result file. Each run is timed from the first run time, not from the end
    ''' of the previous run, so a slow run does not push later runs back. Column settings for
    ''' MendeleyV1 are asked for once, and its token fields are carried over to the next run's
    ''' object.
    ''' </summary>
    Public Sub DimensionsRunSearchesRepeatedly(ByRef sBaseURL As String, ByRef sUsername As String, ByRef sPassword As String, ByRef sQueryFile As String, _
        ByVal iRepeat As Integer, ByVal bOneResultPerQuery As Boolean, ByVal bAlsoGetAltmetrics As Boolean, ByRef sAltmetricKey As String, _
        ByVal bGetMendeleyToo As Boolean, ByRef sBaseTabDelimitedSaveFile As String, ByRef frmSearch As Search)

        ' Column of the deduplicated file that is passed as the ID column for the altmetrics
        ' lookup.
        Dim iAltmetricsIDCol As Integer = 2
        Dim bCheckDOIsFirst As Boolean = True
        Dim iSourceCol As Integer
        Dim iDoiCol As Integer
        Dim iScopusCol As Integer
        Dim iPubMedCol As Integer
        Dim iMaxResultsPerQuery As Integer
        Dim bReversed As Boolean = False
        Dim bSourceInQuery As Boolean = False
        Dim sQueryCol As String
        ' Default column guesses; SelectDataSource and the options dialog replace them on the
        ' first MendeleyV1 pass.
        Dim iQueryCol As Integer = 0
        Dim iTitleCol As Integer = 2
        Dim iAuthorCol As Integer = 3
        Dim iDateCol As Integer = 4

        ' Token fields copied out of each MendeleyV1 object and into the next one, so later runs
        ' start from the earlier login state.
        Dim sAccess_Token As String
        Dim sToken_Type As String
        Dim sExpires_In As String
        Dim sRefresh_Token As String
        Dim dgTokenExpires As DateTime

        ' Anchor for the schedule; every due time is an offset from this moment.
        Dim dgFirstRunTime As DateTime = Now
        Dim dgLastRunTime As DateTime = Now
        Dim dgNextRunTime As DateTime
        Dim lDiff As Long
        ' Counts runs and serves as the multiplier for the schedule offset.
        Dim iTimes As Integer = 0

        ' Stays False until the first MendeleyV1 pass finishes. While it is False, the column
        ' dialog is shown and no token fields are copied in.
        Dim bFirst As Boolean

        ' This loop runs until the process ends, or once when iRepeat is 0.
        Do While 1 = 1

            ' Run n is due at first + n days, first + 7n days or first + n months. On the first
            ' pass iTimes is 0, so the due time equals the start time and there is no wait. Weekly
            ' with iTimes = 2 gives a due time 14 days after the first run. With iRepeat = 0 no
            ' case matches, so dgNextRunTime keeps its default and lDiff comes out negative.
            Select Case iRepeat
                Case 1              '  daily
                    dgNextRunTime = dgFirstRunTime.AddDays(iTimes)
                Case 2              '   weekly
                    dgNextRunTime = dgFirstRunTime.AddDays(iTimes * 7)
                Case 3
                    dgNextRunTime = dgFirstRunTime.AddMonths(iTimes)
            End Select
            ' Seconds left until the due time; zero or a negative value means the run is already
            ' due.
            lDiff = DateDiff(DateInterval.Second, Now, dgNextRunTime)

            frmSearch.Text = iTimes & " queries sent since " & Format(dgFirstRunTime, "d M yyy") & ". Next at " & Format(dgNextRunTime, "General date")
            Application.DoEvents()
            ' Waits only when the due time is in the future. The seconds are scaled to
            ' milliseconds, so a run due in 90 seconds waits 90000.
            If lDiff > 0 Then ResponsiveSleepLong((lDiff * 1000), 1000)

            ' The run's save file name combines the base name, a space and the due date in d M yyy
            ' form, so runs due on different days write different files.
            Dim sTabDelimitedSaveFile As String = s_ChopFileNameExtension(sBaseTabDelimitedSaveFile) & " " & Format(dgNextRunTime, "d M yyy") & ".txt"
            ' A failure here is outside the Try below and ends the whole schedule; only the
            ' post-processing steps are guarded.
            DimensionsRunSearches(sBaseURL, sUsername, sPassword, sQueryFile, bOneResultPerQuery, sTabDelimitedSaveFile, frmSearch)

            ' Any exception in the steps below is swallowed, so the schedule moves on to its next
            ' run.
            Try
                ' All derived file names are built from the run's save file, so each run's
                ' deduplicated, altmetrics and search outputs sit together.
                Dim sNodupFile As String = s_ChopFileNameExtension(sTabDelimitedSaveFile) & "Nodup.txt"
                Dim sAltmetricNodupfile As String = s_ChopFileNameExtension(sTabDelimitedSaveFile) & "NodupAltmetrics.txt"
                ' Must run before the lookups below, which read sNodupFile rather than the raw
                ' save file; column 0 is the key column passed.
                s_CopyLinesWithColnValueNew(sTabDelimitedSaveFile, 0, sNodupFile)
                If bAlsoGetAltmetrics = True Then GetAltmetricInfoForFileOfIDs(sNodupFile, iAltmetricsIDCol, sAltmetricKey, 9, True, sAltmetricNodupfile, frmSearch)
                If bGetMendeleyToo Then

                    Dim mMendeleyObject As MendeleyV1

                    ' Column setup runs only on the first MendeleyV1 pass. The chosen columns and
                    ' iMaxResultsPerQuery are declared outside the loop, so later runs reuse them
                    ' unchanged.
                    If bFirst = False Then
                        Dim sAllTabSSColumnHeadings As String = s_ColumnHeaders(sNodupFile, 0, 13, 150)
                        SelectDataSource(sNodupFile, sAllTabSSColumnHeadings, iAuthorCol, iSourceCol, iDateCol, iTitleCol, iScopusCol, _
                                         iPubMedCol, iDoiCol, iQueryCol, bReversed, sQueryCol, True)
                        ' When the heading text has no "2 ", every suggested column is cleared to
                        ' 0 before the dialog opens, leaving the user to enter them.
                        If sAllTabSSColumnHeadings.IndexOf("2 ") < 0 Then
                            iTitleCol = 0
                            iAuthorCol = 0
                            iDateCol = 0
                            iSourceCol = 0
                            iDoiCol = 0
                            iScopusCol = 0
                            iPubMedCol = 0
                        End If
                        ' The dialog is modal. Its values are parsed with Val, so blank or
                        ' non-numeric text becomes 0.
                        With New frmMendeleyOptionsDialog()
                            .lblFileColumnsInfo.Text = sAllTabSSColumnHeadings
                            .txtQueryCol.Text = iQueryCol
                            .txtTitleCol.Text = iTitleCol
                            .txtAuthorCol.Text = iAuthorCol
                            .txtYearCol.Text = iDateCol
                            .txtSourceCol.Text = iSourceCol
                            .txtDoiCol.Text = iDoiCol
                            .txtScopusCol.Text = iScopusCol
                            .txtPubMedCol.Text = iPubMedCol
                            ' Default offered for the results-per-query limit.
                            .txtMaxResultsPerQuery.Text = "10"
                            .ShowDialog()
                            iQueryCol = Val(.txtQueryCol.Text)
                            iTitleCol = Val(.txtTitleCol.Text)
                            iAuthorCol = Val(.txtAuthorCol.Text)
                            iDateCol = Val(.txtYearCol.Text)
                            iSourceCol = Val(.txtSourceCol.Text)
                            iDoiCol = Val(.txtDoiCol.Text)
                            iScopusCol = Val(.txtScopusCol.Text)
                            iPubMedCol = Val(.txtPubMedCol.Text)
                            iMaxResultsPerQuery = Val(.txtMaxResultsPerQuery.Text)
                        End With
                    End If
                    mMendeleyObject = New MendeleyV1(frmSearch)
                    frmSearch.sbrStatusBar.Text = sTabDelimitedSaveFile & " started " & Format(Now, "General Date")
                    ' On later runs the previous object's token fields are copied in before
                    ' searching, so the new object starts with the prior login state.
                    If bFirst Then
                        With mMendeleyObject
                            .access_token = sAccess_Token
                            .token_type = sToken_Type
                            .expires_in = sExpires_In
                            .refresh_token = sRefresh_Token
                            .dgTokenExpires = dgTokenExpires
                        End With
                    End If

                    With mMendeleyObject
                        ' Output names take the deduplicated file's name plus "_pubsFound.txt" and
                        ' "_searchResults.txt". The title-word minimum, the source and quoting
                        ' options and the author limit are read from the form at the time of each
                        ' run.
                        .SearchForPublications(sNodupFile, bCheckDOIsFirst, False, iMaxResultsPerQuery, iQueryCol, iTitleCol, iAuthorCol, iDateCol, _
                                iSourceCol, iDoiCol, iScopusCol, iPubMedCol, bReversed, bSourceInQuery, Val(frmSearch.txtMinTitleWordsToRunQuery.Text), _
                                frmSearch.chkMendeleyIncludeSourceInQuery.Checked, s_ChopFileNameExtension(sNodupFile) & "_pubsFound.txt", _
                                s_ChopFileNameExtension(sNodupFile) & "_searchResults.txt", frmSearch.chkTitleInQuotes.Checked, _
                                frmSearch.chkMendeleyUseAuthorLastNameOnly.Checked, Val(frmSearch.txtMaxAuthors.Text))
                    End With
                    ' Copied back after each search, so the next run starts from whatever token
                    ' values this object ended with.
                    sAccess_Token = mMendeleyObject.access_token
                    sToken_Type = mMendeleyObject.token_type
                    sExpires_In = mMendeleyObject.expires_in
                    sRefresh_Token = mMendeleyObject.refresh_token
                    dgTokenExpires = mMendeleyObject.dgTokenExpires
                    bFirst = True
                End If
            Catch ex As Exception

            End Try

            dgLastRunTime = dgNextRunTime
            ' Advanced even when post-processing failed, so the next due time moves on by one
            ' period.
            iTimes += 1
            ' iRepeat = 0 means a single run.
            If iRepeat = 0 Then Exit Do

        Loop

    End Sub
    ''' <summary>
    ''' Logs in, then sends each query line of sQueryFile and writes the results to
    ''' sTabDelimitedSaveFile through a shared writer. The first line of the query file is skipped
    ''' as a header. A later line is sent only if, after trimming, it is non-empty and contains
    ''' "search" in any letter case. Each query's JSON file name is placed in a json folder beside
    ''' the save file, and a tab-delimited log line records its counts.
    ''' </summary>
    Public Sub DimensionsRunSearches(ByRef sBaseURL As String, ByRef sUsername As String, ByRef sPassword As String, ByRef sQueryFile As String, _
            ByVal bOneResultPerQuery As Boolean, ByRef sTabDelimitedSaveFile As String, ByRef frmSearch As Search)

        Dim iQueries As Integer
        Dim i As Integer = 0
        Dim sLine As String
        Dim j As Integer = 0
        Dim srInput As StreamReader
        Dim swOutput As StreamWriter
        Dim swLogFile As StreamWriter
        Dim iReturn As Integer
        Dim iAvailable As Integer
        Dim sJson As String
        Dim sJsonSaveFolder As String
        Dim sDimensionsLoginToken As String

        ' Total for the progress display: one less than the line count, leaving out the header
        ' line.
        iQueries = i_CountLinesInFile(sQueryFile, False) - 1
        Application.DoEvents()
        sDimensionsLoginToken = s_DimensionsLoginToken(sBaseURL, sUsername, sPassword)
        ' An empty token ends the run before any file is opened, so no output, log or json folder
        ' is produced.
        If sDimensionsLoginToken = "" Then Exit Sub
        frmSearch.sbrStatusBar.Text = "Dimensions token: " & sDimensionsLoginToken
        Try
        srInput = New StreamReader(sQueryFile)
        swOutput = New StreamWriter(sTabDelimitedSaveFile)
        ' The log is opened in append mode, so repeated runs with the same save name add rows
        ' under a new header line each time.
        swLogFile = New StreamWriter(s_ChopFileNameExtension(sTabDelimitedSaveFile) & ".log", True)
        sJsonSaveFolder = s_FolderOfFile(sTabDelimitedSaveFile) & "\json"
        If Directory.Exists(sJsonSaveFolder) = False Then Directory.CreateDirectory(sJsonSaveFolder)
        swLogFile.WriteLine("Query" & vbTab & "MatchingDocumentsFound" & vbTab & "MatchingDocumentsAvailable")
        ' The column header is written before any call that receives swOutput.
        DimensionsWriteHeader(swOutput)
        sLine = srInput.ReadLine
        If Not sLine Is Nothing Then sLine = srInput.ReadLine
        Do While Not sLine Is Nothing
            sLine = sLine.Trim
            If Not sLine = "" AndAlso Not sLine.ToLower.IndexOf("search") < 0 Then
                ' i counts accepted queries for the progress display. j numbers the JSON files and
                ' trails i by one, so the third accepted query writes "<name>_2_.json".
                i += 1
                LookBusyAgain(sLine, frmSearch, i, iQueries)
                sJson = sJsonSaveFolder & "\" & s_FileNameOfFileWithoutExtension(sTabDelimitedSaveFile) & "_" & j & "_.json"
                DimensionsRunQuery(sBaseURL, sLine, sUsername, sPassword, sDimensionsLoginToken, bOneResultPerQuery, sJson, swOutput, iReturn, iAvailable, frmSearch)
                j += 1
                ' iReturn and iAvailable are logged after the call as the found and available
                ' counts named in the log header.
                swLogFile.WriteLine(sLine & vbTab & iReturn & vbTab & iAvailable)
            End If
            sLine = srInput.ReadLine
        Loop
        Finally
            ' Each stream is closed only if it was opened, since an exception can stop the Try
            ' between opens.
            If Not srInput Is Nothing Then srInput.Close()
            If Not swOutput Is Nothing Then swOutput.Close()
            If Not swLogFile Is Nothing Then swLogFile.Close()
        End Try

    End Sub

End Module
