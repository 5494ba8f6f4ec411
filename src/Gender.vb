' Guesses a first name's gender for a given country from word lists in a folder. Each country
' needs a pair of files, "Female names <Country>.txt" and "Male names <Country>.txt". The
' constructor first counts lines to size the arrays, then loads each country. Country names and
' given names are held in two separate structures built by i_GetTriePositionForString, and a
' two-dimensional table is indexed by country position and name position. Each table cell holds
' IsFemale, IsMale or the default 0, and i_Gender reads that cell after exact lookups of both
' strings.
Option Strict On
Option Explicit On

Public Class Gender

    Private sgGenderedName() As String
    Private igGenderedNameLessPtr() As Integer
    Private igGenderedNameMorePtr() As Integer
    Private igGenderedNameCount As Integer
    Private igGenderedNameMax As Integer

    Private igGenderCountriesMax As Integer
    ''' <summary>
    ''' The first index is the country position and the second is the name position. Names are
    ''' shared across countries, so one name position serves every country.
    ''' </summary>
    Private igGenderCountriesGender(,) As Integer 'Country, then Female relative genderedname position
    Private sgGenderCountryName() As String
    Private igGenderCountryNameLessPtr() As Integer
    Private igGenderCountryNameMorePtr() As Integer
    Private igGenderCountryNameCount As Integer
    Private igGenderCountryNameMax As Integer

    ''' <summary>
    ''' Table cells start at 0, which equals IsGenderUnknown, so a country-and-name pair found in
    ''' neither list reads as unknown.
    ''' </summary>
    Public IsMale As Integer = -1
    Public IsFemale As Integer = 1
    Public IsGenderUnknown As Integer = 0

    Public Sub New(ByRef sGenderFolder As String)

        InitialiseNameList(sGenderFolder)
    End Sub

    Private Sub InitialiseNameList(ByRef sGenderFolder As String)
        'Unicode Female First Names: Datafiniti
        'http://www.ssa.gov/oact/babynames/  male?

        igGenderedNameMax = i_GenderedNamesCountMax(sGenderFolder, igGenderCountriesMax)

        ReDim sgGenderedName(igGenderedNameMax)
        ReDim igGenderedNameLessPtr(igGenderedNameMax)
        ReDim igGenderedNameMorePtr(igGenderedNameMax)

        ' Rows cover every counted country and columns cover every name line. Duplicate names
        ' reuse a position, so the columns are an upper bound.
        ReDim igGenderCountriesGender(igGenderCountriesMax, igGenderedNameMax)

        ReDim sgGenderCountryName(igGenderCountriesMax)
        ReDim igGenderCountryNameLessPtr(igGenderCountriesMax)
        ReDim igGenderCountryNameMorePtr(igGenderCountriesMax)

        Dim sFemaleFiles() As String = System.IO.Directory.GetFiles(sGenderFolder, "*.txt")
        Dim iCountriesCount As Integer
        Dim sCountry As String
        For i As Integer = 0 To UBound(sFemaleFiles)
            ' Only files whose names contain "Female names " give a country; male files and other
            ' .txt files yield "" and are skipped.
            sCountry = s_TextInMiddle(sFemaleFiles(i), "Female names ", ".txt")
            If sCountry <> "" Then
                iCountriesCount = iCountriesCount + 1
                AddCountry(sFemaleFiles(i), sCountry)
            End If
        Next i

    End Sub

    Private Sub AddCountry(ByRef sFemaleFile As String, ByRef sCountry As String)
        'GB: https://www.nheritage.com/popular-british-boy-names-from-1800-to-the-present.htm
        'GB: https://www.nheritage.com/popular-british-girl-names-from-1800-to-the-present.htm
        If sCountry = "USA" Then sCountry = "United States"
        If sCountry = "UK" Then sCountry = "United Kingdom"

        ' Loading calls pass False, while i_Gender's lookups pass True.
        Const cInexact As Boolean = False
        Dim iCountryCodePosition As Integer =
            i_GetTriePositionForString(sCountry, sgGenderCountryName, igGenderCountryNameLessPtr, igGenderCountryNameMorePtr,
                                                igGenderCountryNameCount, cInexact)

        'Add Females
        Dim srGenderFemaleList As New IO.StreamReader(sFemaleFile)
        Dim sFemaleName As String = srGenderFemaleList.ReadLine
        Do While Not sFemaleName Is Nothing
            sFemaleName = sFemaleName.ToLower.Trim
            If sFemaleName <> "" Then
                ' Names are lowercased and trimmed before they are stored, which matches how
                ' i_Gender prepares its input.
                igGenderCountriesGender(iCountryCodePosition,
                                        i_GetTriePositionForString(sFemaleName, sgGenderedName, igGenderedNameLessPtr, igGenderedNameMorePtr,
                                                                   igGenderedNameCount, cInexact)) = IsFemale
            End If
            sFemaleName = srGenderFemaleList.ReadLine
        Loop
        srGenderFemaleList.Close()
        Application.DoEvents()

        'Add Males
        srGenderFemaleList = New IO.StreamReader(sFemaleFile.Replace("Female names ", "Male names "))
        Dim sMaleName As String = srGenderFemaleList.ReadLine
        Do While Not sMaleName Is Nothing
            sMaleName = sMaleName.ToLower.Trim
            If sMaleName <> "" Then
                ' Males are loaded after females, so a name in both lists for one country ends up
                ' as IsMale (-1), overwriting the earlier 1.
                igGenderCountriesGender(iCountryCodePosition,
                                        i_GetTriePositionForString(sMaleName, sgGenderedName, igGenderedNameLessPtr, igGenderedNameMorePtr,
                                                                   igGenderedNameCount, cInexact)) = IsMale
            End If
            sMaleName = srGenderFemaleList.ReadLine
        Loop
        srGenderFemaleList.Close()
        Application.DoEvents()

    End Sub

    Private Function i_GenderedNamesCountMax(ByRef sGenderFolder As String, ByRef iGenderCountriesMax As Integer) As Integer
        iGenderCountriesMax = 0
        Dim iGedererdNamesCount As Integer

        Dim sFemaleFiles() As String = System.IO.Directory.GetFiles(sGenderFolder, "*.txt")
        Dim sCountry As String
        For i As Integer = 0 To UBound(sFemaleFiles)
            sCountry = s_TextInMiddle(sFemaleFiles(i), "Female names ", ".txt")
            If sCountry <> "" Then
                ' Both files of each pair are counted, using the same Female-to-Male path swap
                ' that AddCountry relies on.
                iGedererdNamesCount = iGedererdNamesCount + i_CountLinesInFile(sFemaleFiles(i), False) +
                                      i_CountLinesInFile(sFemaleFiles(i).Replace("Female names ", "Male names "), False)
                iGenderCountriesMax = iGenderCountriesMax + 1
            End If
        Next i

        Return iGedererdNamesCount
    End Function

    Public Function i_Gender(ByRef sName As String, ByRef sCountry As String) As Integer
        Const cExact As Boolean = True

        Dim iCountryCode As Integer = i_GetTriePositionForString(sCountry, sgGenderCountryName, igGenderCountryNameLessPtr, igGenderCountryNameMorePtr,
                                                                 igGenderCountryNameCount, cExact)
        ' Positions start at 1, so a result of 0 or less means the country was not found. The
        ' country string is matched as given, with no trimming or case change.
        If iCountryCode <= 0 Then Return IsGenderUnknown

        Dim iGenderedName As Integer = i_GetTriePositionForString(sName.Trim.ToLower, sgGenderedName, igGenderedNameLessPtr, igGenderedNameMorePtr,
                                                                  igGenderedNameCount, cExact)
        If iGenderedName <= 0 Then Return IsGenderUnknown

        ' A name that is known only from other countries returns 0 here.
        Return igGenderCountriesGender(iCountryCode, iGenderedName)
    End Function

    Public Function s_Gender(ByRef sName As String, ByRef sCountry As String) As String
        Dim iIsMale As Integer = i_Gender(sName, sCountry)
        If iIsMale = IsMale Then Return "Male"
        If iIsMale = IsFemale Then Return "Female"
        Return "Unknown"
    End Function

    Public Function s_GenderCodeInBrackets(ByRef sName As String, ByRef sCountry As String) As String
        Dim iIsMale As Integer = i_Gender(sName, sCountry)
        If iIsMale = IsMale Then Return " [M]"
        If iIsMale = IsFemale Then Return " [F]"
        Return ""
    End Function

    ''' <summary>
    ''' Countries are listed in position order from 1. For example, it returns "United Kingdom,
    ''' United States: and 5000 names.", where the figure is the number of distinct names stored.
    ''' </summary>
    Public Function s_ListCountries() As String
        Dim sReturn As String = ""
        If igGenderCountryNameCount >= 1 Then sReturn = sgGenderCountryName(1)

        For i As Integer = 2 To igGenderCountryNameCount
            sReturn = sReturn & ", " & sgGenderCountryName(i)
        Next i

        Return sReturn & ": and " & CStr(igGenderedNameCount) & " names."
    End Function

    Public Function i_Countries() As Integer
        Return igGenderCountryNameCount
    End Function

End Class
