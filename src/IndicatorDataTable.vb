' Holds one indicator's counts for one set and group, read from a column of a tab-separated file,
' and derives statistics and normalised scores from them. b_Initialise takes the set and group
' from the file name and then fills icRawData through b_ReadDataFile, with valid values packed
' into slots 1 to icDataCount. ConvertAllCountsToBinary may then be called, followed by
' CalculateNormalisedScores, which stores the world figures and fills fcNormalisedData. The
' confidence-interval methods for normalised data, the cited proportion ratio and the printing
' methods depend on that step. The log methods use the natural log of count plus one throughout.
Option Strict Off
Option Explicit On
Public Class IndicatorDataTable
    ''Class to store a data table on one of the indicators for a subset of
    ''of the current site and to calculate the normalised scores, together
    ''with basic statistical analysis.

    ''Basic data
    Public icDataCount As Integer   'Number of valid rows in the data table
    ''' <summary>
    ''' Counts every line of the file, including any header, and is used only to size icRawData, so
    ''' the array always has room for every row.
    ''' </summary>
    Public icDataCountMax As Integer 'Number of all rows in the data table
    Public scRawDataFile As String  'Name of the data file
    Public scSetName As String      'Name of set, before the final -
    Public scGroupName As String    'Name of group, after the final -

    ''A table to store the raw data for the indicator concerned for this subset
    ''with scores for rows in the web data file that are not applicable set to
    ''-1.
    Public icRawData() As Integer 'Data array  (NOT Dimensioned here!)
    ''' <summary>
    ''' Stays Nothing until CalculateNormalisedScores runs with a non-zero count and a non-zero
    ''' world mean; the normalised statistics then return NaN and PrintAllData leaves the score
    ''' column empty.
    ''' </summary>
    Public fcNormalisedData() As Double 'Normalised data  (NOT Dimensioned here!)

    ''Details of the world's average for this subset
    Public fcWorldMean As Double 'The mean log(count + 1) for the world
    ''' <summary>
    ''' Stored by CalculateNormalisedScores and passed to Stats by
    ''' ConfidenceIntervalForNormalisedData_SampleVersion; it stays zero until that call.
    ''' </summary>
    Public fcWorldSD As Double 'The standard deviation of log(count + 1) for the world
    ''The number of cases with a non-zero count, noyt of non-zero counts
    Public icWorldNumberOfNonZeroValues As Integer
    ''' <summary>
    ''' Stored alongside icWorldNumberOfNonZeroValues by CalculateNormalisedScores so the cited
    ''' proportion ratio can compare this subset with the world.
    ''' </summary>
    Public icWorldSampleSize As Integer 'The sample size of the World

    ''If True, then data values of -1 can be converted should be treated as zero.
    Public bgTreatMinus1AsZero As Boolean = True


    ''Initialise by reading in the data file and converting to integer
    Public Function b_Initialise(ByRef sRawDataFilename As String, _
            ByRef iIndicatorCol As Integer) As Boolean

        ''Initialise
        icDataCount = 0
        ' icDataCount is reset first so rows from an earlier read are not counted again.
        scRawDataFile = sRawDataFilename

        ''Get the set and group
        Dim sName As String
        Dim iHyphenPos As Integer
        Dim sRawDataName As String

        sRawDataName = modBasicFileOperations.s_FileNameOfFile(sRawDataFilename)

        sName = modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sRawDataName)

        ' Splits on the last hyphen, so the name "a-b-c" gives set "a-b" and group "c"; a hyphen
        ' at position 0 or no hyphen leaves the whole name as the set and an empty group.
        iHyphenPos = sName.LastIndexOf("-")
        If iHyphenPos > 0 Then
            scSetName = sName.Substring(0, iHyphenPos)
            scGroupName = sName.Substring(iHyphenPos + 1)
        Else
            scSetName = sName
            scGroupName = ""
        End If

        'Read the data
        If b_ReadDataFile(sRawDataFilename, iIndicatorCol) = False Then Return False

        Return True
    End Function

    ''Read the indicator column of the data file into icRawData
    Private Function b_ReadDataFile(ByRef sRawDataFilename As String, _
            ByVal iIndicatorCol As Integer) As Boolean
        ''Columns are numbered from 1 but the split array starts at 0
        iIndicatorCol -= 1

        ' The caller's column number is not changed by the decrement above, because b_ReadDataFile
        ' takes it ByVal while b_Initialise passes its own copy on.
        icDataCountMax = modBasicFileOperations.i_CountLinesInFile(sRawDataFilename, False)
        ' An empty file still counts as success; icRawData is then left unsized and icDataCount is
        ' zero, so the statistics return NaN, or 0 for the raw mean.
        If icDataCountMax = 0 Then
            Return True
        Else
            ' Slot 0 is never filled; rows are stored from index 1 up to icDataCount.
            ReDim icRawData(icDataCountMax)
            Dim srIn As New System.IO.StreamReader(sRawDataFilename)
            Dim sLine As String = srIn.ReadLine()
            Dim sData() As String

            ''Skip the first line if it is a header rather than data
            If sLine IsNot Nothing Then
                sData = sLine.Split(ControlChars.Tab)
                ' The first line is kept as data only if it has the column and its trimmed cell
                ' starts with "-" or a digit; otherwise it is treated as a header and replaced by
                ' the next line.
                If UBound(sData, 1) >= iIndicatorCol AndAlso sData(iIndicatorCol) <> "" Then
                    sData(iIndicatorCol) = sData(iIndicatorCol).Trim()
                    ' A cell made only of spaces becomes "error" so that Substring(0, 1) has a
                    ' character to test, and the line is then treated as a header.
                    If sData(iIndicatorCol) = "" Then sData(iIndicatorCol) = "error"
                    Select Case sData(iIndicatorCol).Substring(0, 1)
                        Case "-", "0" To "9"
                            ''Data line, so keep it
                        Case Else
                            sLine = srIn.ReadLine()
                    End Select
                Else
                    sLine = srIn.ReadLine()
                End If
            End If

            Do While sLine IsNot Nothing
                ' Blank lines and lines too short to reach the column are skipped without taking a
                ' slot.
                If sLine <> "" Then
                    sData = sLine.Split(ControlChars.Tab)
                    If Not UBound(sData, 1) < iIndicatorCol Then
                        icDataCount += 1
                        Try
                            ' Val reads only the leading number, so "12abc" gives 12 and "abc"
                            ' gives 0, which is stored as a zero count; CInt rounds halves to
                            ' even, so "12.5" gives 12.
                            icRawData(icDataCount) = CInt(Val(sData(iIndicatorCol).Trim()))
                            If icRawData(icDataCount) < 0 Then
                                If bgTreatMinus1AsZero Then
                                    icRawData(icDataCount) = 0
                                Else
                                    ' Lowering the count lets the next valid row overwrite this
                                    ' slot, which keeps slots 1 to icDataCount free of gaps.
                                    icDataCount -= 1 'Do not include in a global average.
                                End If
                            End If
                        Catch ex As Exception
                            ' A value outside the Integer range fails here and is dropped the same
                            ' way.
                            icDataCount -= 1
                        End Try
                    End If
                End If
                sLine = srIn.ReadLine()
            Loop
            srIn.Close()
            Return True
        End If
    End Function

    ''Set all positive counts to 1
    Public Sub ConvertAllCountsToBinary()
        Dim icDatar As Integer
        ' After this, every log(count + 1) is either 0 or log 2 (about 0.693), so later means
        ' measure presence rather than size.
        For icDatar = 1 To icDataCount
            If icRawData(icDatar) > 0 Then icRawData(icDatar) = 1
        Next icDatar
    End Sub

    ''' <summary>
    ''' Uses the natural log of count + 1 so zero counts give 0; counts 0, 1 and 3 give logs 0,
    ''' 0.693 and 1.386, a mean of 0.693.
    ''' </summary>
    Public Function f_ArithmeticMeanOfLogCountPlusOne() As Double
        Dim fTotal As Double
        If icDataCount = 0 Then
            Return Double.NaN
        Else
            Dim icDatar As Integer
            For icDatar = 1 To icDataCount
                fTotal += Math.Log(1 + icRawData(icDatar))
            Next icDatar
            Return fTotal / icDataCount
        End If
    End Function

    Public Function f_ArithmeticMeanOfRawData() As Double
        Dim icDatar, iTotal As Integer
        If icDataCount = 0 Then
            ' Returns 0 on an empty table, where the other means return NaN.
            Return 0
        Else
            For icDatar = 1 To icDataCount
                iTotal += icRawData(icDatar)
            Next icDatar
            ' The total is an Integer but "/" returns a Double, so counts 1 and 2 give 1.5.
            Return iTotal / icDataCount
        End If
    End Function

    Public Function f_ArithmeticMeanOfNormalisedData() As Double
        Dim icDatar As Integer
        Dim fTotal As Double
        If icDataCount = 0 OrElse fcNormalisedData Is Nothing Then
            Return Double.NaN
        Else
            For icDatar = 1 To icDataCount
                fTotal += fcNormalisedData(icDatar)
            Next icDatar
            Return fTotal / icDataCount
        End If
    End Function

    Public Function f_StandardDeviationOfNormalisedData() As Double
        Dim icDatar As Integer
        Dim fSumOfSquares As Double
        ' Uses the sample formula with n - 1, so fewer than two rows gives NaN; scores 1 and 3
        ' give mean 2, squares summing to 2, and a standard deviation of about 1.414.
        If icDataCount < 2 OrElse fcNormalisedData Is Nothing Then
            Return Double.NaN
        Else
            Dim fMean As Double = f_ArithmeticMeanOfNormalisedData()
            For icDatar = 1 To icDataCount
                fSumOfSquares += (fcNormalisedData(icDatar) - fMean) ^ 2
            Next icDatar
            Return Math.Sqrt(fSumOfSquares / (icDataCount - 1))
        End If
    End Function

    Public Function f_ProportionOfNonZeroValues() As Double
        Dim icDatar, iNonZero As Integer
        If icDataCount < 1 OrElse icRawData Is Nothing Then
            Return Double.NaN
        Else
            For icDatar = 1 To icDataCount
                ' Only counts above zero are counted; negative values were already set to zero or
                ' dropped during reading.
                If icRawData(icDatar) > 0 Then iNonZero += 1
            Next icDatar
            Return iNonZero / icDataCount
        End If
    End Function

    Public Function i_NumberOfNonZeroValues() As Integer
        Dim icDatar, iNonZero As Integer
        If icDataCount < 1 OrElse icRawData Is Nothing Then
            Return 0
        Else
            For icDatar = 1 To icDataCount
                If icRawData(icDatar) > 0 Then iNonZero += 1
            Next icDatar
            Return iNonZero
        End If
    End Function

    ''Wilson score interval for the proportion of non-zero values
    Public Sub ConfidenceIntervalForProportion(ByRef fAlpha As Double, ByRef fSampleProportion As Double, _
            ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        ' All three outputs become NaN on an empty table so callers see no stale values.
        If icDataCount = 0 Or icRawData Is Nothing Then
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fSampleProportion = Double.NaN
        Else
            fSampleProportion = f_ProportionOfNonZeroValues()
            Dim fZ As Double = Stats.f_NormalTabulatedCritcalValue(fAlpha)
            Dim fN As Double = icDataCount
            Dim fP As Double = fSampleProportion
            ' Wilson interval: with 100 rows, proportion 0.5 and a critical value of 1.96, the
            ' centre is 0.519208 and the half-width 0.099864, both divided by 1.038416, giving
            ' limits of about 0.404 and 0.596.
            fLowerLimit = 1 / (1 + 1 / fN * fZ * fZ) * (fP + 1 / (2 * fN) * fZ * fZ - _
                fZ * Math.Sqrt(1 / fN * fP * (1 - fP) + 1 / (4 * fN * fN) * fZ * fZ))
            fUpperLimit = 1 / (1 + 1 / fN * fZ * fZ) * (fP + 1 / (2 * fN) * fZ * fZ + _
                fZ * Math.Sqrt(1 / fN * fP * (1 - fP) + 1 / (4 * fN * fN) * fZ * fZ))
        End If
    End Sub

    Public Function f_StandardDeviationOfLogCountPlusOne() As Double
        Dim icDatar As Integer
        Dim fSumOfSquares As Double
        If icDataCount < 2 Then
            Return Double.NaN
        Else
            Dim fMean As Double = f_ArithmeticMeanOfLogCountPlusOne()
            For icDatar = 1 To icDataCount
                fSumOfSquares += (Math.Log(icRawData(icDatar) + 1) - fMean) ^ 2
            Next icDatar
            Return Math.Sqrt(fSumOfSquares / (icDataCount - 1))
        End If
    End Function

    ''' <summary>
    ''' A t interval for the mean normalised score: mean plus or minus the Stats.f_TTabulated value
    ''' for n - 1 degrees of freedom times the standard deviation over the square root of n.
    ''' </summary>
    Public Sub ConfidenceIntervalForNormalisedData_PopulationVersion(ByVal fAlpha As Double, ByRef fMean As Double, _
            ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        If icDataCount = 0 Then
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fMean = Double.NaN
        Else
            fMean = f_ArithmeticMeanOfNormalisedData()
            If icDataCount = 1 Then
                fLowerLimit = Double.NaN
                fUpperLimit = Double.NaN
            Else
                Dim fSD As Double = f_StandardDeviationOfNormalisedData()
                fLowerLimit = fMean - Stats.f_TTabulated(icDataCount - 1, fAlpha) * fSD / Math.Sqrt(icDataCount)
                fUpperLimit = fMean + Stats.f_TTabulated(icDataCount - 1, fAlpha) * fSD / Math.Sqrt(icDataCount)
            End If
        End If
    End Sub

    Public Sub ConfidenceIntervalForNormalisedProportionCited(ByVal fAlpha As Double, ByRef fProportionRatio As Double, _
            ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        ' Uses the world counts stored by CalculateNormalisedScores, so that method must run first
        ' or the world figures are zero.
        Stats.ConfidenceIntervalForSampleProportionRatio(i_NumberOfNonZeroValues(), icDataCount, _
            icWorldNumberOfNonZeroValues, icWorldSampleSize, fAlpha, fProportionRatio, fLowerLimit, fUpperLimit, True)
    End Sub

    Public Sub ConfidenceIntervalForNormalisedData_SampleVersion(ByVal fAlpha As Double, ByRef fMean As Double, _
            ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        If icDataCount = 0 Then
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fMean = Double.NaN
        Else
            ' The mean returned is for the normalised scores, but the limits come from the
            ' log-count mean and standard deviation of this subset and the world figures stored by
            ' CalculateNormalisedScores.
            fMean = f_ArithmeticMeanOfNormalisedData()
            If icDataCount = 1 Then
                fLowerLimit = Double.NaN
                fUpperLimit = Double.NaN
            Else
                Stats.ConfidenceIntervalForSampleQuotient(f_ArithmeticMeanOfLogCountPlusOne(), _
                    f_StandardDeviationOfLogCountPlusOne(), icDataCount, fcWorldMean, fcWorldSD, _
                    icWorldSampleSize, fAlpha, fLowerLimit, fUpperLimit)
            End If
        End If
    End Sub

    Public Sub ConfidenceIntervalForLogCountPlusOne(ByRef fAlpha As Double, ByRef fMean As Double, _
            ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        If icDataCount = 0 Then
            fLowerLimit = Double.NaN
            fUpperLimit = Double.NaN
            fMean = Double.NaN
        Else
            fMean = f_ArithmeticMeanOfLogCountPlusOne()
            If icDataCount = 1 Then
                fLowerLimit = Double.NaN
                fUpperLimit = Double.NaN
            Else
                Dim fSD As Double = f_StandardDeviationOfLogCountPlusOne()
                ' Same t interval as the normalised version, but on log(count + 1); a single row
                ' gives a mean with NaN limits.
                fLowerLimit = fMean - Stats.f_TTabulated(icDataCount - 1, fAlpha) * fSD / Math.Sqrt(icDataCount)
                fUpperLimit = fMean + Stats.f_TTabulated(icDataCount - 1, fAlpha) * fSD / Math.Sqrt(icDataCount)
            End If
        End If
    End Sub

    Public Sub ConfidenceIntervalForRawDataGeometricMean(ByRef fAlpha As Double, ByRef fMean As Double, _
            ByRef fLowerLimit As Double, ByRef fUpperLimit As Double)
        ' Transforms the log interval back with exp(x) - 1: counts 0 and 3 give a mean log of
        ' 0.693 and a result of 1, the geometric mean of count + 1 less one.
        ConfidenceIntervalForLogCountPlusOne(fAlpha, fMean, fLowerLimit, fUpperLimit)
        Try
            fMean = Math.Exp(fMean) - 1
        Catch ex As Exception
        End Try
        Try
            fLowerLimit = Math.Exp(fLowerLimit) - 1
        Catch ex As Exception
        End Try
        Try
            fUpperLimit = Math.Exp(fUpperLimit) - 1
        Catch ex As Exception
        End Try
    End Sub

    Public Sub CalculateNormalisedScores(ByVal fWorldFieldAndYearMeanLogToDivideBy As Double, _
            ByVal fWorldFieldAndYearStandardDeviation As Double, _
            ByVal iWorldFieldAndYearNumberOfNonZeroValues As Integer, _
            ByVal iWorldFieldAndYearSampleSize As Integer)
        ' Static in an instance method keeps one flag per object, so choosing Cancel silences the
        ' message for this object's later calls only.
        Static bShowErrors As Boolean = True
        Dim i As Integer

        ' The world figures are stored before the guard below, so the interval methods can use
        ' them even when no scores are computed.
        fcWorldMean = fWorldFieldAndYearMeanLogToDivideBy
        fcWorldSD = fWorldFieldAndYearStandardDeviation
        icWorldSampleSize = iWorldFieldAndYearSampleSize
        icWorldNumberOfNonZeroValues = iWorldFieldAndYearNumberOfNonZeroValues

        ' A world mean of zero would make every score a division by zero, so scores are skipped
        ' and fcNormalisedData keeps whatever it held before.
        If icDataCount = 0 OrElse fWorldFieldAndYearMeanLogToDivideBy = 0 Then Exit Sub

        ReDim fcNormalisedData(icDataCount)
        For i = 1 To icDataCount
            Try
                ' A score above 1 means the row's log(count + 1) exceeds the world mean; a count
                ' of 4 with a world mean of 0.8047 gives 1.6094 / 0.8047 = 2.0.
                fcNormalisedData(i) = Math.Log(1 + icRawData(i)) / fWorldFieldAndYearMeanLogToDivideBy
            Catch ex As Exception
                If bShowErrors Then
                    Select Case MsgBox("Fatal error trying to calculate" & vbCrLf & vbCrLf & _
                            "fcNormalisedData(i) = Math.Log(1 + icRawData(i)) / fWorldFieldAndYearMeanLogToDivideBy" & _
                            vbCrLf & vbCrLf & "with values" & vbCrLf & vbCrLf & _
                            "fcNormalisedData(i) = Math.Log(1 + " & icRawData(i) & ") / " & _
                            Format(fWorldFieldAndYearMeanLogToDivideBy, "0.000000") & vbCrLf & vbCrLf & _
                            "World sample size: " & icWorldSampleSize & vbCrLf & vbCrLf & _
                            ex.Message & vbCrLf & vbCrLf & _
                            "Quit? Yes to quit, No to continue, Cancel to not show this message again", _
                            MsgBoxStyle.YesNoCancel)
                        ' Yes ends the whole application at once; No leaves this score at zero and
                        ' continues.
                        Case MsgBoxResult.Yes
                            End
                        Case MsgBoxResult.Cancel
                            bShowErrors = False
                    End Select
                End If
            End Try
        Next i

    End Sub

    ''' <summary>
    ''' Writes the four column names that PrintAllData's rows follow.
    ''' </summary>
    Public Sub PrintDataHeader(ByRef swOut As System.IO.StreamWriter)
        ''Print table header
        swOut.WriteLine("Set" & vbTab & "Group" & vbTab & _
            "RawData" & vbTab & "RawDataNormLogTrans")

    End Sub

    Public Sub PrintAllData(ByRef swOut As System.IO.StreamWriter)
        ''This could be for the data on a single site or for the aggregate score for all sites
        Dim icDatar As Integer

        ''Print the data
        If fcNormalisedData Is Nothing Then
            For icDatar = 1 To icDataCount
                ' The trailing tab keeps four columns when there are no scores, matching the
                ' header.
                swOut.WriteLine(scSetName & vbTab & scGroupName & vbTab & _
                   icRawData(icDatar) & vbTab)
            Next icDatar
        Else
            For icDatar = 1 To icDataCount
                swOut.WriteLine(scSetName & vbTab & scGroupName & vbTab & _
                   icRawData(icDatar) & vbTab & Format(fcNormalisedData(icDatar), "0.000000"))
            Next icDatar
        End If

    End Sub

End Class
