' Reads the results of Python classifier runs from files in a folder and, optionally, its
' subfolders, then writes them out as tab-separated text files in that folder. The two public
' entry subs share the same opening steps. Each sizes a set of five-dimensional result arrays
' (method, dataset, year, feature set, training size), fills nine of them with a missing-value
' marker, presets the dataset order for Rutra runs, and passes everything ByRef to a shared
' reader. The reader fills the result arrays together with per-dataset baselines and article
' counts. One sub then writes a grid of feature set against training size for each year, method
' and dataset, using the table writer in this file. The other passes the same data to a
' top-results writer, and two private helpers find the best cell in one dataset, method and year
' slice.
Option Strict Off
Option Explicit On

Imports VB = Microsoft.VisualBasic
Imports System.Runtime.InteropServices
Imports System.IO
Imports System.Math
Imports System.Security
Imports System.Security.Permissions
Imports System.Reflection

Partial Module WoSandScopus

    ''' <summary>
    ''' Writes four grid files (accuracy, accuracy relative to baseline, MAD, MAD relative to
    ''' baseline) into sFolder. bIsRutra adds a ninth year slot and presets the dataset order.
    ''' bAlsoSubfolders and frmSearch go only to the reader. The order of steps matters: year bound,
    ''' ReDim, priming, optional Rutra setup, read, count, save.
    ''' </summary>
    Public Sub PythonScopusAiAccuracySummariseFeaturesAndTrainsizeByDataSetAndMethodFromFilesInFolderAndSubfolders(ByRef sFolder As String, ByVal bIsRutra As Boolean, ByVal bAlsoSubfolders As Boolean, ByRef frmSearch As Search)
        ' Marks cells that no result has filled. It is not above zero, so the table writer's gate
        ' ignores it, and it is below -999, so both best-cell helpers skip it.
        Const fUNASSIGNED = -99999
        ' VB array bounds are inclusive, so these fixed capacities give 41 datasets, 41 methods,
        ' 31 feature sets and 21 training sizes, each indexed from 0.
        Const iDatasetMax = 40
        Const iMethodMax = 40
        Const iFeatureMax = 30
        Const iTrainMax = 20
        Dim sDataset(iDatasetMax) As String
        ' Kept with sDataset and its count and handed on as a set. This method never reads them
        ' itself.
        Dim iDatasetLessPtr(iDatasetMax), iDatasetMorePtr(iDatasetMax) As Integer
        Dim iDatasetCount As Integer
        Dim sMethod(iMethodMax) As String
        Dim iMethodLessPtr(iMethodMax), iMethodMorePtr(iMethodMax) As Integer
        Dim iMethodCount As Integer
        ' Year index y stands for calendar year y + iYearZero. Indexes 0 to 7 give 2013 to 2020,
        ' and the Rutra bound of 8 gives 2013 to 2021.
        Dim iYearMax As Integer = 7
        Dim iYearZero As Integer = 2013
        Dim sFeatures(iFeatureMax) As String         'Eg, features 7 en 5 (words+POS)
        Dim sTrainSize(iTrainMax) As String          'Eg, train = 1000 (sample with replace)
        Dim fAccuracy(,,,,) As Double                'Accuracy by dataset, method, year, feature, train
        Dim fAccuracySd(,,,,) As Double
        Dim fAccuracyL95(,,,,) As Double             'Accuracy 95% low by dataset, method, year, feature, train
        Dim fAccuracyU95(,,,,) As Double
        Dim fAccuracyL(,,,,) As Double               'Accuracy 99% low by dataset, method, year, feature, train
        Dim fAccuracyU(,,,,) As Double
        Dim fMad(,,,,) As Double
        Dim fMadSd(,,,,) As Double
        Dim fMadL95(,,,,) As Double             'MAD 95% low by dataset, method, year, feature, train
        Dim fMadU95(,,,,) As Double
        Dim fMadL(,,,,) As Double               'MAD 99% low by dataset, method, year, feature, train
        Dim fMadU(,,,,) As Double
        Dim fTime(,,,,) As Double
        Dim fDatasetBaselineAcc(,) As Double
        Dim fDatasetBaselineMad(,) As Double
        Dim iDatasetArticles(,) As Integer
        Dim sSaveFile As String
        Dim iFeatureCount, iTrainCount As Integer
        ' Must come before the ReDims, because every array's year dimension is sized from
        ' iYearMax.
        If bIsRutra Then
            iYearMax = 8
        End If
        ' Each of the 13 result arrays holds 41*41*(iYearMax+1)*31*21 doubles. That is 8,754,648
        ' cells (about 70 MB) normally, or 9,848,979 cells (about 79 MB) for Rutra. The first two
        ' bounds are both 40, so later code can index either of them by method or by dataset.
        ReDim fAccuracy(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fAccuracySd(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fAccuracyL95(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fAccuracyU95(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fAccuracyL(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fAccuracyU(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMad(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMadSd(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMadL95(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMadU95(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMadL(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMadU(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fTime(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ' The baselines and article counts are kept per dataset and year only, with no method or
        ' feature axis.
        ReDim fDatasetBaselineAcc(iDatasetMax, iYearMax)
        ReDim fDatasetBaselineMad(iDatasetMax, iYearMax)
        ReDim iDatasetArticles(iDatasetMax, iYearMax)
        If bIsRutra Then    'For Rutra has 10pct to 90pct in deciles ordered by pct prop, then 5 pct
            ' Without Rutra, the dataset names, links and count go into the reader at their
            ' default values (Nothing strings and zeros).
            Call SetupRutraFileOrder(sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount)
        End If
        ' Nine arrays are primed here. fAccuracyL95, fAccuracyU95, fAccuracyL and fAccuracyU,
        ' along with the baseline arrays, get no such call and keep the zeros that ReDim gave
        ' them.
        Call SetMissingValuesInQuintupleArray(fAccuracy, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMad, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fAccuracySd, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMadSd, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fTime, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMadL95, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMadU95, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMadL, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMadU, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)

        'Need to use a modified folder import loop to import the python output from using Sklearn
        Call PythonScopusAiAccuracyReadFromFilesInFoldersAndSubfolders(sFolder, bIsRutra, bAlsoSubfolders, iYearZero, iYearMax, _
                                                                       sMethod, iMethodLessPtr, iMethodMorePtr, iMethodCount, _
                                                                       sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, _
                                                                       sFeatures, sTrainSize, _
                                                                       fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, _
                                                                       fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, _
                                                                       fTime, _
                                                                       fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, frmSearch)
        ' The value is passed to the writers as iFeatureMax and iTrainMax, and they loop from 0 up
        ' to and including it.
        iFeatureCount = i_LastNonEmpty(sFeatures)
        iTrainCount = i_LastNonEmpty(sTrainSize)

        'accuracy
        sSaveFile = sFolder + "\Accuracy for methods and datasets by features and trainset sizes.txt"
        ' The first argument picks the writer's Select Case branch. A new StreamWriter on the same
        ' path overwrites any earlier file of that name.
        Call PythonScopusAiAccuracySaveFeatureTrainsetTablesByDatasetAndMethod("accuracy", iYearZero, _
                                                                                  iYearMax, sMethod, _
                                                                                  iMethodLessPtr, iMethodMorePtr, iMethodCount, _
                                                                                  sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, _
                                                                                  sFeatures, sTrainSize, _
                                                                                  iFeatureCount, iTrainCount, fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, _
                                                                                  fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, _
                                                                                  fTime, _
                                                                                  fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, sSaveFile)

        'accuracy_prop_above_baseline
        sSaveFile = sFolder + "\Accuracy above baseline prop for methods and datasets by features and trainset sizes.txt"
        ' Each cell is the accuracy set against the baseline for that dataset and year, so one
        ' baseline serves every method, feature set and training size in that slice.
        Call PythonScopusAiAccuracySaveFeatureTrainsetTablesByDatasetAndMethod("accuracy_prop_above_baseline", iYearZero, _
                                                                                  iYearMax, sMethod, _
                                                                                  iMethodLessPtr, iMethodMorePtr, iMethodCount, _
                                                                                  sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, _
                                                                                  sFeatures, sTrainSize, _
                                                                                  iFeatureCount, iTrainCount, fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, _
                                                                                  fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, _
                                                                                  fTime, _
                                                                                  fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, sSaveFile)

        'MAD
        sSaveFile = sFolder + "\MAD for methods and datasets by features and trainset sizes.txt"
        ' Writes the raw fMad values. Cells the reader never filled print as the primed marker.
        Call PythonScopusAiAccuracySaveFeatureTrainsetTablesByDatasetAndMethod("mad", iYearZero, _
                                                                                  iYearMax, sMethod, _
                                                                                  iMethodLessPtr, iMethodMorePtr, iMethodCount, _
                                                                                  sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, _
                                                                                  sFeatures, sTrainSize, _
                                                                                  iFeatureCount, iTrainCount, fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, _
                                                                                  fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, _
                                                                                  fTime, _
                                                                                  fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, sSaveFile)

        'mad below baseline prop, ie, baseline-mad, basially the reduction in error
        sSaveFile = sFolder + "\MAD below baseline prop for methods and datasets by features and trainset sizes.txt"
        ' Uses the MAD baseline for each dataset and year, in the same way as the relative
        ' accuracy table.
        Call PythonScopusAiAccuracySaveFeatureTrainsetTablesByDatasetAndMethod("mad_below_baseline", iYearZero, _
                                                                                  iYearMax, sMethod, _
                                                                                  iMethodLessPtr, iMethodMorePtr, iMethodCount, _
                                                                                  sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, _
                                                                                  sFeatures, sTrainSize, _
                                                                                  iFeatureCount, iTrainCount, fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, _
                                                                                  fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, _
                                                                                  fTime, _
                                                                                  fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, sSaveFile)

    End Sub

    ''' <summary>
    ''' Runs the same sizing, priming, Rutra setup and read steps as the grid summary above. It
    ''' differs only in sending the filled arrays to the top-results writer and in its four output
    ''' file names.
    ''' </summary>
    Public Sub PythonScopusAiAccuracyFindTopByDataSetAndMethodFromFilesInFolderAndSubfolders(ByRef sFolder As String, ByVal bIsRutra As Boolean, ByVal bAlsoSubfolders As Boolean, ByRef frmSearch As Search)
        Const fUNASSIGNED = -99999
        Const iDatasetMax = 40
        Const iMethodMax = 40
        Const iFeatureMax = 30
        Const iTrainMax = 20
        Dim sDataset(iDatasetMax) As String
        Dim iDatasetLessPtr(iDatasetMax), iDatasetMorePtr(iDatasetMax) As Integer
        Dim iDatasetCount As Integer
        Dim sMethod(iMethodMax) As String
        Dim iMethodLessPtr(iMethodMax), iMethodMorePtr(iMethodMax) As Integer
        Dim iMethodCount As Integer
        ' Year slot y again stands for 2013 + y, with one more slot when bIsRutra is set.
        Dim iYearMax As Integer = 7
        Dim iYearZero As Integer = 2013
        Dim sFeatures(iFeatureMax) As String         'Eg, features 7 en 5 (words+POS)
        Dim sTrainSize(iTrainMax) As String          'Eg, train = 1000 (sample with replace)
        Dim fAccuracy(,,,,) As Double                'Accuracy by dataset, method, year, feature, train
        Dim fAccuracySd(,,,,) As Double
        Dim fAccuracyL95(,,,,) As Double             'Accuracy 95% low by dataset, method, year, feature, train
        Dim fAccuracyU95(,,,,) As Double
        Dim fAccuracyL(,,,,) As Double               'Accuracy 99% low by dataset, method, year, feature, train
        Dim fAccuracyU(,,,,) As Double
        Dim fMad(,,,,) As Double
        Dim fMadSd(,,,,) As Double
        Dim fMadL95(,,,,) As Double             'MAD 95% low by dataset, method, year, feature, train
        Dim fMadU95(,,,,) As Double
        Dim fMadL(,,,,) As Double               'MAD 99% low by dataset, method, year, feature, train
        Dim fMadU(,,,,) As Double
        Dim fTime(,,,,) As Double
        Dim fDatasetBaselineAcc(,) As Double
        Dim fDatasetBaselineMad(,) As Double
        Dim iDatasetArticles(,) As Integer
        Dim sSaveFile As String
        Dim iFeatureCount, iTrainCount As Integer
        ' The year bound has to be raised before the ReDims below size the year dimension.
        If bIsRutra Then
            iYearMax = 8
        End If
        ' The bounds match the grid summary, so the writers and helpers index these arrays in the
        ' same way.
        ReDim fAccuracy(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fAccuracySd(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fAccuracyL95(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fAccuracyU95(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fAccuracyL(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fAccuracyU(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMad(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMadSd(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMadL95(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMadU95(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMadL(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fMadU(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fTime(iMethodMax, iDatasetMax, iYearMax, iFeatureMax, iTrainMax)
        ReDim fDatasetBaselineAcc(iDatasetMax, iYearMax)
        ReDim fDatasetBaselineMad(iDatasetMax, iYearMax)
        ReDim iDatasetArticles(iDatasetMax, iYearMax)
        ' Fixes the dataset names and their order before reading, so the output follows the Rutra
        ' order and not the order in which the files are found.
        If bIsRutra Then    'For Rutra has 10pct to 90pct in deciles ordered by pct prop, then 5 pct
            Call SetupRutraFileOrder(sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount)
        End If
        ' Unfilled cells in these nine arrays hold the marker. The four accuracy interval arrays
        ' stay at zero.
        Call SetMissingValuesInQuintupleArray(fAccuracy, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMad, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fAccuracySd, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMadSd, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fTime, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMadL95, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMadU95, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMadL, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)
        Call SetMissingValuesInQuintupleArray(fMadU, 0, iMethodMax, 0, iDatasetMax, 0, iYearMax, 0, iFeatureMax, 0, iTrainMax, fUNASSIGNED)

        'Need to use a modified folder import loop to import the python output from using Sklearn
        Call PythonScopusAiAccuracyReadFromFilesInFoldersAndSubfolders(sFolder, bIsRutra, bAlsoSubfolders, iYearZero, iYearMax, _
                                                                       sMethod, iMethodLessPtr, iMethodMorePtr, iMethodCount, _
                                                                       sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, _
                                                                       sFeatures, sTrainSize, _
                                                                       fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, _
                                                                       fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, _
                                                                       fTime, _
                                                                       fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, frmSearch)
        ' Highest filled index for each axis, which the top-results writer uses as an inclusive
        ' loop bound.
        iFeatureCount = i_LastNonEmpty(sFeatures)
        iTrainCount = i_LastNonEmpty(sTrainSize)

        'accuracy
        sSaveFile = sFolder + "\top features and trainset sizes accuracy.txt"
        ' Like the grid summary, the four calls differ only in the type string and the output file
        ' name, and all of them read the same filled arrays.
        Call PythonScopusAiAccuracySaveTopResultsByDatasetAndMethod("accuracy", iYearZero, _
                                                                                  iYearMax, sMethod, _
                                                                                  iMethodLessPtr, iMethodMorePtr, iMethodCount, _
                                                                                  sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, _
                                                                                  sFeatures, sTrainSize, _
                                                                                  iFeatureCount, iTrainCount, fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, _
                                                                                  fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, _
                                                                                  fTime, _
                                                                                  fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, sSaveFile)

        'accuracy_prop_above_baseline
        sSaveFile = sFolder + "\top features and trainset sizes accuracy above baseline p.txt"
        ' Accuracy relative to the dataset and year baseline.
        Call PythonScopusAiAccuracySaveTopResultsByDatasetAndMethod("accuracy_prop_above_baseline", iYearZero, _
                                                                                  iYearMax, sMethod, _
                                                                                  iMethodLessPtr, iMethodMorePtr, iMethodCount, _
                                                                                  sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, _
                                                                                  sFeatures, sTrainSize, _
                                                                                  iFeatureCount, iTrainCount, fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, _
                                                                                  fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, _
                                                                                  fTime, _
                                                                                  fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, sSaveFile)

        'MAD
        sSaveFile = sFolder + "\top features and trainset sizes mad.txt"
        ' Raw MAD, where a lower value is better. This is the case that the lowest-value helper
        ' handles.
        Call PythonScopusAiAccuracySaveTopResultsByDatasetAndMethod("mad", iYearZero, _
                                                                                  iYearMax, sMethod, _
                                                                                  iMethodLessPtr, iMethodMorePtr, iMethodCount, _
                                                                                  sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, _
                                                                                  sFeatures, sTrainSize, _
                                                                                  iFeatureCount, iTrainCount, fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, _
                                                                                  fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, _
                                                                                  fTime, _
                                                                                  fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, sSaveFile)

        'mad below baseline prop, ie, baseline-mad, basially the reduction in error
        sSaveFile = sFolder + "\top features and trainset sizes mad below baseline p.txt"
        ' MAD relative to the dataset and year MAD baseline.
        Call PythonScopusAiAccuracySaveTopResultsByDatasetAndMethod("mad_below_baseline", iYearZero, _
                                                                                  iYearMax, sMethod, _
                                                                                  iMethodLessPtr, iMethodMorePtr, iMethodCount, _
                                                                                  sDataset, iDatasetLessPtr, iDatasetMorePtr, iDatasetCount, _
                                                                                  sFeatures, sTrainSize, _
                                                                                  iFeatureCount, iTrainCount, fAccuracy, fAccuracySd, fAccuracyL95, fAccuracyU95, fAccuracyL, fAccuracyU, _
                                                                                  fMad, fMadSd, fMadL95, fMadU95, fMadL, fMadU, _
                                                                                  fTime, _
                                                                                  fDatasetBaselineAcc, fDatasetBaselineMad, iDatasetArticles, sSaveFile)
    End Sub

    ''' <summary>
    ''' Finds the feature set and training size of the largest value in the slice (iDataset,
    ''' iMethod, iYear), scanning every feature from 0 to iFeatureMax and every size from 0 to
    ''' iTrainMax.
    ''' </summary>
    Private Sub PythonScopusAiHighestValueForDataSetAndMethod(ByRef fAccuracy(,,,,) As Double, ByVal iDataset As Integer, ByVal iMethod As Integer, ByVal iYear As Integer, ByVal iFeatureMax As Integer, ByVal iTrainMax As Integer, _
                                                              ByRef iFeatureSet As Integer, ByRef iTrainSize As Integer)
        ' The value starts at -999, so cells at or below -999, such as unassigned ones, never win.
        ' If every cell in the slice is that low, both outputs stay at -1, and callers must treat
        ' -1 as "none".
        Dim fTempMax As Double = -999
        Dim f, t As Integer
        iTrainSize = -1
        iFeatureSet = -1
        For f = 0 To iFeatureMax
            For t = 0 To iTrainMax
                ' Strict > keeps the first maximum found, with feature sets outer and sizes inner.
                ' For example, with 0.8 at (f=0, t=3) and also at (f=2, t=0), the result is f=0,
                ' t=3.
                If fAccuracy(iDataset, iMethod, iYear, f, t) > fTempMax Then
                    iTrainSize = t
                    iFeatureSet = f
                    fTempMax = fAccuracy(iDataset, iMethod, iYear, f, t)
                End If
            Next
        Next
    End Sub

    Private Sub PythonScopusAiLowestValueForDataSetAndMethod(ByRef fMad(,,,,) As Double, ByVal iDataset As Integer, ByVal iMethod As Integer, ByVal iYear As Integer, ByVal iFeatureMax As Integer, ByVal iTrainMax As Integer, _
                                                              ByRef iFeatureSet As Integer, ByRef iTrainSize As Integer)
        ' Strict < keeps the first minimum met, scanning features outer and sizes inner. Cells at
        ' or below -999, such as unassigned ones, are skipped. If no other cell is below 999, both
        ' outputs stay -1.
        Dim fTempMin As Double = 999
        Dim f, t As Integer
        iTrainSize = -1
        iFeatureSet = -1
        For f = 0 To iFeatureMax
            For t = 0 To iTrainMax
                ' For example, with 0.30 at (f=0, t=1), the marker at (f=1, t=0) and 0.25 at (f=2,
                ' t=0), the marker is skipped and the result is f=2, t=0.
                If fMad(iDataset, iMethod, iYear, f, t) > -999 AndAlso fMad(iDataset, iMethod, iYear, f, t) < fTempMin Then
                    iTrainSize = t
                    iFeatureSet = f
                    fTempMin = fMad(iDataset, iMethod, iYear, f, t)
                End If
            Next
        Next
    End Sub


    ''' <summary>
    ''' Writes one block for each year, method and dataset that has any positive accuracy. Each
    ''' block has a header line, a row of feature-set labels, one row per training size, and a blank
    ''' line after it. sSaveType chooses which array, or which baseline-relative value, fills the
    ''' cells.
    ''' </summary>
    Public Sub PythonScopusAiAccuracySaveFeatureTrainsetTablesByDatasetAndMethod(ByRef sSaveType As String, _
                                                                                 ByVal iYearZero As Integer, ByVal iYearMax As Integer, _
                                                                                 ByRef sMethod() As String, _
                                                                                 ByRef iMethodLessPtr() As Integer, ByRef iMethodMorePtr() As Integer, ByRef iMethodCount As Integer, _
                                                                                 ByRef sDataset() As String, ByRef iDatasetLessPtr() As Integer, ByRef iDatasetMorePtr() As Integer, ByRef iDatasetCount As Integer, _
                                                                                 ByRef sFeatures() As String, ByRef sTrainSize() As String, ByVal iFeatureMax As Integer, _
                                                                                 ByVal iTrainMax As Integer, _
                                                                                 ByRef fAccuracy(,,,,) As Double, _
                                                                                 ByRef fAccuracySd(,,,,) As Double, _
                                                                                 ByRef fAccuracyL95(,,,,) As Double, ByRef fAccuracyU95(,,,,) As Double, _
                                                                                 ByRef fAccuracyL(,,,,) As Double, ByRef fAccuracyU(,,,,) As Double, _
                                                                                 ByRef fMad(,,,,) As Double, _
                                                                                 ByRef fMadSd(,,,,) As Double, _
                                                                                 ByRef fMadL95(,,,,) As Double, ByRef fMadU95(,,,,) As Double, _
                                                                                 ByRef fMadL(,,,,) As Double, ByRef fMadU(,,,,) As Double, _
                                                                                 ByRef fTime(,,,,) As Double, _
                                                                                 ByRef fDatasetBaselineAcc(,) As Double, ByRef fDatasetBaselineMad(,) As Double, ByRef iDatasetArticles(,) As Integer, _
                                                                                 ByRef sSaveFile As String)
        ' Creates the file or overwrites an existing one.
        Dim srOutput As StreamWriter = New StreamWriter(sSaveFile)
        Dim i3, i4, y As Integer
        Dim bValueFound As Boolean
        Dim f, t As Integer
        ' The file opens with a blank line before the first block.
        srOutput.WriteLine()
        ' The loops run year outermost, then method, then dataset, so blocks are grouped by year
        ' and then by method. The method and dataset loops include the index equal to their count.
        For y = 0 To iYearMax
            For i3 = 0 To iMethodCount
                For i4 = 0 To iDatasetCount
                    ' The flag starts True and is cleared at the first positive accuracy. A False
                    ' value is what triggers output.
                    bValueFound = True
                    For f = 0 To iFeatureMax
                        For t = 0 To iTrainMax
                            ' The gate always reads fAccuracy, whatever sSaveType is, so a MAD
                            ' block appears only where some accuracy cell is above zero. Zero
                            ' cells and marker cells never open a block.
                            If fAccuracy(i4, i3, y, f, t) > 0 Then
                                bValueFound = False
                                ' This leaves only the training-size loop. The check after it
                                ' leaves the feature loop as well.
                                Exit For
                            End If
                        Next
                        If bValueFound = False Then Exit For
                    Next
                    If bValueFound = False Then
                        ' For example, at y=2 the header reads the method name, tab, 2015, tab,
                        ' the dataset name, tab, and the type string.
                        srOutput.WriteLine(sMethod(i3) + Chr(9) + CStr(y + iYearZero) + Chr(9) + sDataset(i4) + Chr(9) + sSaveType)
                        ' The top-left cell labels the axes: training sizes run down the rows and
                        ' feature sets across the columns.
                        srOutput.Write("Training size\Features")
                        For f = 0 To iFeatureMax
                            srOutput.Write(Chr(9) & sFeatures(f))
                        Next
                        srOutput.WriteLine()
                        ' There is one row for each training size up to the inclusive bound, with
                        ' the label first and one cell per feature set after it.
                        For t = 0 To iTrainMax
                            srOutput.Write(sTrainSize(t))
                            For f = 0 To iFeatureMax
                                ' A type string that matches no Case writes only the row labels,
                                ' leaving the cells empty.
                                Select Case sSaveType
                                    Case "accuracy"
                                        ' Format rounds to six decimals using the current
                                        ' culture's decimal separator. For example, 0.8123456
                                        ' becomes 0.812346, and the marker prints as
                                        ' -99999.000000.
                                        srOutput.Write(Chr(9) & Format(fAccuracy(i4, i3, y, f, t), "0.000000"))
                                    Case "accuracy_prop_above_baseline"
                                        ' The baseline is looked up by dataset and year only, so
                                        ' the same baseline applies across the whole grid.
                                        srOutput.Write(Chr(9) & Format(f_RelativeAccuracy(fAccuracy(i4, i3, y, f, t), fDatasetBaselineAcc(i4, y)), "0.000000"))
                                    Case "accuracy sd"
                                        srOutput.Write(Chr(9) & Format(fAccuracySd(i4, i3, y, f, t), "0.000000"))
                                    Case "accuracy L"
                                        srOutput.Write(Chr(9) & Format(fAccuracyL(i4, i3, y, f, t), "0.000000"))
                                    Case "accuracy L95"
                                        srOutput.Write(Chr(9) & Format(fAccuracyL95(i4, i3, y, f, t), "0.000000"))
                                    Case "accuracy U"
                                        srOutput.Write(Chr(9) & Format(fAccuracyU(i4, i3, y, f, t), "0.000000"))
                                    Case "accuracy U95"
                                        srOutput.Write(Chr(9) & Format(fAccuracyU95(i4, i3, y, f, t), "0.000000"))
                                    Case "time"
                                        srOutput.Write(Chr(9) & Format(fTime(i4, i3, y, f, t), "0.000000"))
                                    Case "mad"
                                        srOutput.Write(Chr(9) & Format(fMad(i4, i3, y, f, t), "0.000000"))
                                    Case "mad_below_baseline"
                                        ' f_RelativeMad receives the raw MAD and the MAD baseline
                                        ' for that dataset and year.
                                        srOutput.Write(Chr(9) & Format(f_RelativeMad(fMad(i4, i3, y, f, t), fDatasetBaselineMad(i4, y)), "0.000000"))
                                End Select
                            Next
                            srOutput.WriteLine()
                        Next
                        ' The blank line separates this block from the next one.
                        srOutput.WriteLine()
                    End If
                Next
            Next
        Next
        ' Closing flushes the buffered text to disk. Until this runs, the file may be incomplete.
        srOutput.Close()
    End Sub



End Module
