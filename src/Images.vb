Module Images

    ' This module contains various functions that manipulate images and webpages of images.

    ' ********** INDEX **********
    ' Public Function b_ImagesAreSimilar(ByRef imgImage1 As Image, ByRef imgImage2 As Image, ByRef bProportionDifferenceAllowed As Single) As Boolean
    ' Public Function b_ImageDifferenceStatistics(ByRef imgImage1 As Image, ByRef imgImage2 As Image, ByRef iTotPixelDiff As Integer, ByRef iNumPixelDiff As Integer, _
    '                                             ByRef iMaxColourDiff As Integer, ByVal iPixels As Integer) As Boolean
    ' Public Function b_SubtractImage(ByRef imgImage1 As Image, ByRef imgImage2 As Image, _
    '                               ByRef sSaveFile As String) As Boolean
    ' Public Sub MakeImageNegative(ByRef imgImage As Image)
    ' Public Sub GetListOfImagesFromFolder(ByRef sImageFolder As String, ByRef sFileName() As String, ByRef iFileSize() As Integer, _
    '                             ByRef iFileNameCount As Integer)
    ' Public Sub IdentifyDuplicateSavedPictures(ByRef sImageFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)
    ' Public Sub SaveIDsOfDuplicateImages(ByRef sImageFolder As String, ByRef sFileName() As String, ByRef iFileSize() As Integer, _
    '                               ByRef iFileCount As Integer, ByRef sListOfDuplicates() As String, ByRef sSaveFile As String)
    ' Public Sub CheckForDuplicateImages(ByRef sFileName() As String, ByRef iFileSize() As Integer, _
    '                                   ByRef iFileCount As Integer, ByRef sListOfDuplicateIDs() As String, _
    '                                   ByRef sListOfDuplicateFiles() As String, ByRef frmSearch As Search)
    ' Public Sub GetImageDimentions(ByRef sImageFilename As String, ByRef iWidth As Integer, ByRef iHeight As Integer)
    ' Public Sub GroupTogetherIdenticalImages(ByRef iListOfSameSizeFiles() As Integer, iListOfSameSizeFilesCount As Integer, _
    '                                         ByRef sFileName() As String, ByRef sListOfDuplicateIDs() As String, _
    '                                         ByRef sListOfDuplicateFiles() As String)
    ' Public Function b_AreSameImage(ByRef imgImage1 As Image, ByRef imgImage2 As Image) As Boolean
    ' Public Function b_SubtractImage(ByRef imgImage1 As Image, ByRef imgImage2 As Image, ByRef imgImageDif As Image) As Boolean
    ' Public Sub MakeTopNPicsWebpage(ByRef sPicLogFile As String, ByRef sPicfile As String, ByVal iPicsToGet As Integer, _
    '                                    iTweetCol As Integer, iDateCol As Integer, iAuthorURLCol As Integer, iAuthorNameCol As Integer, ByRef frmSearch As Search)
    ' Public Sub MakeRandNPicsWebpage(ByRef sPicLogFile As String, ByRef sPicfile As String, ByVal iPicsToGet As Integer, _
    '                                 iTweetCol As Integer, iDateCol As Integer, iAuthorURLCol As Integer, iAuthorNameCol As Integer, ByRef frmSearch As Search)
    ' Private Function i_GetRandNPicsCheckingForDuplicateImages(ByRef sPicLogFile As String, ByRef sPicFolder As String, ByRef sPicURL() As String, _
    '                                                          ByRef sPicFile() As String, ByRef iPicNumber() As Integer, ByRef iPicNumberLessPtr() As Integer, _
    '                                                          ByRef iPicNumberMorePtr() As Integer, ByRef iPicTweets() As Integer, ByRef sPicDuplicates() As String, _
    '                                                          ByRef iPicsToGet As Integer, ByRef frmSearch As Search) As Integer
    ' Public Function s_ListOfPictureNumbers(ByRef sListOfDuplicates As String) As String
    ' Public Sub GetInfoAboutTopNPics(ByRef sPicfile As String, ByRef iPicNumber() As Integer, ByRef iPicNumberLessPtr() As Integer, ByRef iPicNumberMorePtr() As Integer, ByRef iPicsToGet As Integer, _
    '                                 ByRef sListOfDuplicates() As String, iTweetCol As Integer, iDateCol As Integer, iAuthorURLCol As Integer, iAuthorNameCol As Integer, ByRef sbTweetInfo() As System.Text.StringBuilder)
    ' Private Sub GetTopNPics(ByRef sPicLogFile As String, ByRef sPicURL() As String, ByRef iPicNumber() As Integer, ByRef iPicNumberLessPtr() As Integer, ByRef iPicNumberMorePtr() As Integer, ByRef iPicTweets() As Integer, ByRef iPicsToGet As Integer)
    ' Private Sub GetTopNPicsCheckingForDuplicateImages(ByRef sPicLogFile As String, ByRef sPicFolder As String, ByRef sPicURL() As String, _
    '                                                   ByRef sPicFile() As String, ByRef iPicNumber() As Integer, ByRef iPicNumberLessPtr() As Integer, _
    '                                                   ByRef iPicNumberMorePtr() As Integer, ByRef iPicTweets() As Integer, ByRef sPicDuplicates() As String, _
    '                                                   ByRef iPicsToGet As Integer, ByRef frmSearch As Search)
    ' Private Sub AdjustCountsForDuplicateImages(ByRef sListOfDuplicates() As String, ByRef iPicIDFreq() As Integer, iPicCount As Integer)
    ' Public Sub CalculateAverageOfListOfSameDimensionImages(ByRef sImageURLs() As String, iImageCount As Integer, ByRef sSaveImageFile As String)
    ' Public Sub AverageImagesInFolder(ByRef sSourceFolder As String, iWidth As Integer, iHeight As Integer, ByRef sTargetFile As String)
    ' Private Sub CalculateAverageOfListOfSameDimensionImages(ByRef sImageURLs() As String, iImageCount As Integer, ByRef bmBitMapAverage As Bitmap)
    ' Private Sub LockBitmap(ByRef bmBitmapToLock As Bitmap, ByRef bmdBitmapData As Imaging.BitmapData, ByRef byPixBytes() As Byte)
    ' Private Sub UnlockBitmap(ByRef byPixBytes() As Byte, ByRef bmdBitmapData As Imaging.BitmapData, ByVal bmBitmapToUnlock As Bitmap)
    ' Public Sub ResizeImage(ByRef sSourceImageFile As String, fScale As Single, ByRef sDestImageFile As String)
    ' Private Sub ResizeImageIfNecessary(ByRef bmImage As Bitmap, iDestWidth As Integer, iDestHeight As Integer)
    ' Public Sub ResizeImage(ByRef sSourceImageFile As String, iDestWidth As Integer, iDestHeight As Integer, ByRef sDestImageFile As String)
    ' Public Sub ImageEdgeDetection(ByRef sSourceImageFile As String, iMinDifferenceToKeep As Integer, ByRef sTargetImageFile As String)
    ' Public Sub InvertImage(ByRef sSourceImageFile As String, ByRef sTargetImageFile As String)
    ' Private Sub LockBitsEdgeDetectBitmap(ByRef bmBitmap As Bitmap, iMinDifferenceToKeep As Integer)
    ' Private Function i_ComparePixelToSurroundings(ByRef byPixBytes() As Byte, iHeight As Integer, iWidth As Integer, X As Integer, Y As Integer) As Integer
    ' Private Function i_PixelRedPosition(iWidth As Integer, X As Integer, Y As Integer) As Integer
    ' Private Sub LockBitsInvertBitmap(ByRef bmBitmap As Bitmap)
    ' Private Function i_GetImgNumberFromText(ByRef sText As String) As Integer
    ' Private Function i_GetImageNumberFromText(ByRef sText As String) As Integer
    ' Public Function i_MakeListOfImagesInTextFileForClassifications(ByRef sInputFile As String, ByRef sOutputFile As String) As Integer


    ' ********** CODE **********

    ' ********** START OF FUNCTIONS TO CALCULATE SIMILARITY OF TWO IMAGES **********

    ' Percents:
    '
    ' Tot diff 100% if tot image pixel values are total difference
    '
    ' ie. if width * height * (255 * 3)
    ' AND fMaxColourDiffTotDiffApportionment = 0
    '
    ' Num diff 100% = width * height
    ' Considered 100% different if 255 * 3 difference between pixels
    '
    ' ie. fMaxColourDiffTotDiffApportionment is what proportion to give max
    '      Col Diff if Tot diff & num diff applied to imagea and the other 1-  for
    '      tot diff + num Diff
    '
    ' Weighted average of the three ways to calculate to get a result -
    ' and adjust so - say - 30% is very different.


    Public Function b_ImagesAreSimilar(ByRef imgImage1 As Drawing.Image, _
                                        ByRef imgImage2 As Drawing.Image, _
                                        ByRef bProportionDifferenceAllowed As Single) As Boolean

        'Returns true if the two images are similar.
        'Returns false if images are different or if error.

        Dim iTotPixelDiff As Integer = Nothing
        Dim iNumPixelDiff As Integer = Nothing
        Dim iMaxColDiff As Integer = Nothing
        Dim iNumPixels As Integer = Nothing

        If b_ImageDifferenceStatistics(imgImage1, imgImage2, iTotPixelDiff, iNumPixelDiff, _
                                        iMaxColDiff, iNumPixels) = False Then
            Return False
        End If

        'The number of pixels is not passed back, so work it out here:
        iNumPixels = imgImage1.Width * imgImage1.Height

        Try
            Dim bProportionDifferent As Single

            bProportionDifferent = (iTotPixelDiff / 765) / iNumPixels

            If bProportionDifferent < bProportionDifferenceAllowed Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            Return False
        End Try

    End Function

    Public Function b_ImageDifferenceStatistics(ByRef imgImage1 As Drawing.Image, ByRef imgImage2 As Drawing.Image, _
                                    ByRef iTotPixelDiff As Integer, ByRef iNumPixelDiff As Integer, _
                                    ByRef iMaxColourDiff As Integer, ByVal iPixels As Integer) As Boolean

        'PURPOSE: Given two images, return true and some statistics about their relative differences
        '         - the total pixel differences
        '         - the number of pixels that are different
        '         - the biggest pixel difference (0-765)
        '         Return those statistics. Only returns true if successfull and can complete statistics.
        ' Numbers may become inaccurate if numbers get too big.

        'Set initial values:
        iTotPixelDiff = 0
        iNumPixelDiff = 0
        iMaxColourDiff = 0

        'If images are not the same size return false.
        If imgImage1.Width <> imgImage2.Width Or Not imgImage1.Height = imgImage2.Height Then Return False

        'The actual comparision will be on bitmaps of the images
        Dim bmpImage1 As Bitmap
        Dim bmpImage2 As Bitmap
        bmpImage1 = CType(imgImage1, Bitmap)
        bmpImage2 = CType(imgImage2, Bitmap)

        'Find out th enumber of pixels:
        iPixels = bmpImage1.Width * bmpImage1.Height

        Try
            'Now go through every single pixel checking the difference between the images
            'If different count that in the number of different pixels
            'Get actual difference and add to the total difference

            Dim pixImage1 As Color
            Dim pixImage2 As Color
            Dim iW As Integer
            Dim iH As Integer
            Dim iR1 As Integer
            Dim iG1 As Integer
            Dim iB1 As Integer
            Dim iR2 As Integer
            Dim iG2 As Integer
            Dim iB2 As Integer
            Dim iThisPixelDiff As Integer

            For iW = 0 To bmpImage1.Width - 1
                For iH = 0 To bmpImage2.Height - 1

                    pixImage1 = bmpImage1.GetPixel(iW, iH)
                    pixImage2 = bmpImage2.GetPixel(iW, iH)

                    iR1 = Convert.ToInt16(pixImage1.R)
                    iG1 = Convert.ToInt16(pixImage1.G)
                    iB1 = Convert.ToInt16(pixImage1.B)
                    iR2 = Convert.ToInt16(pixImage2.R)
                    iG2 = Convert.ToInt16(pixImage2.G)
                    iB2 = Convert.ToInt16(pixImage2.B)

                    If iR1 <> iR2 Or iG1 <> iG2 Or iB1 <> iB2 Then
                        iThisPixelDiff = Math.Abs(iR1 - iR2) + Math.Abs(iG1 - iG2) + Math.Abs(iB1 - iB2)
                        iTotPixelDiff += iThisPixelDiff
                        iNumPixelDiff += 1
                        If iThisPixelDiff > iMaxColourDiff Then iMaxColourDiff = iThisPixelDiff
                    End If
                Next
            Next

        Catch ex As Exception
            Return False
        End Try

        Return True

    End Function

    Public Function b_SubtractImage(ByRef imgImage1 As Drawing.Image, _
                                    ByRef imgImage2 As Drawing.Image, _
                                    ByRef sSaveFile As String) As Boolean

        'Create the image and save it:
        Dim imgSave As Image

        If Not b_SubtractImage(imgImage1, imgImage2, imgSave) Then Return False
        imgSave.Save(sSaveFile)
        Return True

    End Function

    Public Sub MakeImageNegative(ByRef imgImage As Drawing.Image)

        'Modifies the image to make it negative

        Try
            Dim newBitmap As New Bitmap(imgImage)
            Dim pixImage As Color
            Dim iHorizontal As Integer = 0

            While (iHorizontal < newBitmap.Width)
                Dim iVertical As Integer = 0
                While (iVertical < newBitmap.Height)
                    pixImage = newBitmap.GetPixel(iHorizontal, iVertical)

                    Dim iRValue As Integer = 0
                    iRValue = Convert.ToInt16(pixImage.R)
                    Dim iGValue As Integer = 0
                    iGValue = Convert.ToInt16(pixImage.G)
                    Dim iBValue As Integer = 0
                    iBValue = Convert.ToInt16(pixImage.B)

                    Dim iNewRValue As Integer = 0
                    iNewRValue = 255 - iRValue
                    Dim iNewGValue As Integer = 0
                    iNewGValue = 255 - iGValue
                    Dim iNewBValue As Integer = 0
                    iNewBValue = 255 - iBValue

                    pixImage = Color.FromArgb(iNewRValue, iNewGValue, iNewBValue)
                    newBitmap.SetPixel(iHorizontal, iVertical, pixImage)

                    iVertical += 1
                End While
                iHorizontal += 1
            End While

            imgImage = newBitmap

        Catch ex As Exception
            MessageBox.Show(ex.Message)
        End Try
    End Sub

    Public Function b_AreSameImage(ByRef imgImage1 As Drawing.Image, ByRef imgImage2 As Drawing.Image) As Boolean

        'Returns true if the two images have the same size and identical pixels.

        If imgImage1.Width <> imgImage2.Width Or Not imgImage1.Height = imgImage2.Height Then Return False

        Dim bmpImage1 As Bitmap = CType(imgImage1, Bitmap)
        Dim bmpImage2 As Bitmap = CType(imgImage2, Bitmap)
        Dim iW As Integer
        Dim iH As Integer

        For iW = 0 To bmpImage1.Width - 1
            For iH = 0 To bmpImage2.Height - 1
                If bmpImage1.GetPixel(iW, iH) <> bmpImage2.GetPixel(iW, iH) Then Return False
            Next
        Next

        Return True

    End Function

    Public Function b_SubtractImage(ByRef imgImage1 As Drawing.Image, _
                                    ByRef imgImage2 As Drawing.Image, _
                                    ByRef imgImageDif As Drawing.Image) As Boolean

        'Puts into imgImageDif an image showing the difference between the two images:
        'each colour is 255 less the difference between the two images for that colour.
        'Returns false if the images are not the same size.

        If imgImage1.Width <> imgImage2.Width Or Not imgImage1.Height = imgImage2.Height Then Return False

        Dim bmpImage1 As Bitmap = CType(imgImage1, Bitmap)
        Dim bmpImage2 As Bitmap = CType(imgImage2, Bitmap)
        Dim pixImage1 As Color
        Dim pixImage2 As Color
        Dim pixDif As Color
        Dim iW As Integer
        Dim iH As Integer
        Dim iR1 As Integer
        Dim iG1 As Integer
        Dim iB1 As Integer
        Dim iR2 As Integer
        Dim iG2 As Integer
        Dim iB2 As Integer
        Dim iRDif As Integer
        Dim iGDif As Integer
        Dim iBDif As Integer

        For iW = 0 To bmpImage1.Width - 1
            For iH = 0 To bmpImage2.Height - 1

                pixImage1 = bmpImage1.GetPixel(iW, iH)
                pixImage2 = bmpImage2.GetPixel(iW, iH)

                iR1 = Convert.ToInt16(pixImage1.R)
                iG1 = Convert.ToInt16(pixImage1.G)
                iB1 = Convert.ToInt16(pixImage1.B)
                iR2 = Convert.ToInt16(pixImage2.R)
                iG2 = Convert.ToInt16(pixImage2.G)
                iB2 = Convert.ToInt16(pixImage2.B)

                iRDif = 255 - Math.Abs(iR2 - iR1)
                iGDif = 255 - Math.Abs(iG2 - iG1)
                iBDif = 255 - Math.Abs(iB2 - iB1)

                pixDif = Color.FromArgb(iRDif, iGDif, iBDif)
                bmpImage1.SetPixel(iW, iH, pixDif)
            Next
        Next

        imgImageDif = bmpImage1
        Return True

    End Function

    ' ********** END OF FUNCTIONS TO CALCULATE SIMILARITY OF TWO IMAGES **********

    ' ********** START OF FUNCTIONS TO FIND DUPLICATE IMAGES IN A FOLDER OF IMAGES **********


    Public Sub GetListOfImagesFromFolder(ByRef sImageFolder As String, _
                                         ByRef sFileName() As String, _
                                         ByRef iFileSize() As Integer, _
                                         ByRef iFileNameCount As Integer)

        'This function reads through a folder of images and 
        'fills the arrays filename and filesize with the name and sizes of
        'all files in the folder.

        Dim CurrentFiles() As String = IO.Directory.GetFiles(sImageFolder)
        Dim info As IO.FileInfo
        Dim iCounter As Integer

        iFileNameCount = UBound(CurrentFiles) + 1

        ReDim sFileName(iFileNameCount)
        ReDim iFileSize(iFileNameCount)

        iFileNameCount = 0

        For iCounter = 0 To UBound(CurrentFiles)
            Try
                iFileNameCount += 1
                info = New IO.FileInfo(CurrentFiles(iCounter))
                sFileName(iFileNameCount) = CurrentFiles(iCounter)
                iFileSize(iFileNameCount) = CInt(info.Length)
            Catch ex As Exception
                iFileNameCount -= 1
            End Try
        Next

    End Sub

    Public Sub IdentifyDuplicateSavedPictures(ByRef sImageFolder As String, ByRef sSaveFile As String, ByRef frmSearch As Search)

        'PURPOSE:
        'Goes through the directory sImageFolder
        'Produces a file with a list, with each line in the file being where
        'images are identical, such as
        '10151	10398|10400
        'This indicates that file 10151 is the same as both 10398 and 10400


        Dim sFileName() As String
        Dim iFileSize() As Integer
        Dim iFileCount As Integer

        'Get a list of all the files in the image directory and their size:
        GetListOfImagesFromFolder(sImageFolder, sFileName, iFileSize, iFileCount)

        'Set up matrix with list of duplicates
        Dim sListOfDuplicateIDs(iFileCount) As String ' Contents, 10151	10398|10400
        Dim sListOfDuplicateFiles(iFileCount) As String ' Contents, 10151	10398|10400

        'Now look for duplicate files.
        CheckForDuplicateImages(sFileName, iFileSize, iFileCount, sListOfDuplicateIDs, sListOfDuplicateFiles, frmSearch)

        'Save the Duplicates list with original file size and filename.
        SaveIDsOfDuplicateImages(sImageFolder, sFileName, iFileSize, iFileCount, sListOfDuplicateIDs, sSaveFile)

    End Sub

    Public Sub SaveIDsOfDuplicateImages(ByRef sImageFolder As String, ByRef sFileName() As String, ByRef iFileSize() As Integer, _
                                                                       ByRef iFileCount As Integer, ByRef sListOfDuplicates() As String, ByRef sSaveFile As String)

        'Saves a list of images if there are duplicates.
        'Eg
        '10151	10398|10400
        'Would mean that 10151 is the same as 10398 and 10400

        Dim iCounter As Integer
        Dim objOutput As IO.StreamWriter

        objOutput = New IO.StreamWriter(sSaveFile)

        objOutput.WriteLine("File ID" & vbTab & "Filename" & vbTab & "File Size" & vbTab & "IDs of identical images")

        For iCounter = 1 To iFileCount


            objOutput.WriteLine(iCounter & vbTab & sFileName(iCounter) & vbTab & _
                                iFileSize(iCounter) & vbTab & sListOfDuplicates(iCounter))

        Next iCounter

        objOutput.Close()
    End Sub

    Public Sub CheckForDuplicateImages(ByRef sFileName() As String, ByRef iFileSize() As Integer, _
                                        ByRef iFileCount As Integer, ByRef sListOfDuplicateIDs() As String, _
                                        ByRef sListOfDuplicateFiles() As String, ByRef frmSearch As Search)

        'For every file it checks if there are other files with identical size in the
        'array of files with file size, sFileName.

        'Deals with the situation where more than two files have the same size by checking one against
        'all further ones and so on. So if there are four we are working through the list it will check
        '1 against 2, 3 and 4, 2 against 3 and 4 and 3 against 4.

        'As the files are sorted by size, files with the same size are consecutive, and the numbers
        'of the files in each such group are held in iSizeGroupStartPosition() so that only files
        'within a group are compared.

        Dim iCounter As Integer
        Dim iSortIndex() As Integer
        Dim iSizeGroupStartPosition(iFileCount) As Integer
        Dim iPositionOfLastOfGroupOfIdenticalSizeFiles As Integer
        Dim iSortedFileCounter As Integer

        'Firstly sort the file size array by size getting a resulting sort index number:
        ReDim iSortIndex(iFileCount)

        For iCounter = 1 To iFileCount
            iSortIndex(iCounter) = iCounter
        Next

        ' Given iFileSize() contains the list of file sizes, and iSortIndex()
        ' contains the item numbers 1 to count, sorts the index array iSortIndex(),
        ' keeping iFileSize() unchanged, such that iFileSize(iSortIndex(i))
        ' is sorted smallest to highest as i goes from 1 to count.
        ' It actually only sorts iSortIndex() from item 1 to item iFilecount

        Sort.QuickSortNumbersViaIndex(iFileSize, iSortIndex, 1, iFileCount)

        'Now for each group with iFileSize() the same work through looking for duplicates.

        iPositionOfLastOfGroupOfIdenticalSizeFiles = 1

        ' put the first of the files with the same size in iSizeGroupStartPosition()
        iSizeGroupStartPosition(iPositionOfLastOfGroupOfIdenticalSizeFiles) = iSortIndex(1)

        For iSortedFileCounter = 2 To iFileCount

            If iSortedFileCounter Mod 100 = 0 Then
                frmSearch.Text = iSortedFileCounter & "/" & iFileCount & " " & Format(iSortedFileCounter / iFileCount, "0.0%") & " checking for duplicate pictures"
                Application.DoEvents()
            End If

            If iFileSize(iSortIndex(iSortedFileCounter)) = iFileSize(iSortIndex(iSortedFileCounter - 1)) Then

                iPositionOfLastOfGroupOfIdenticalSizeFiles += 1
                iSizeGroupStartPosition(iPositionOfLastOfGroupOfIdenticalSizeFiles) = iSortIndex(iSortedFileCounter)

            Else

                If iPositionOfLastOfGroupOfIdenticalSizeFiles > 0 Then
                    GroupTogetherIdenticalImages(iSizeGroupStartPosition, _
                                                 iPositionOfLastOfGroupOfIdenticalSizeFiles, sFileName, _
                                                 sListOfDuplicateIDs, sListOfDuplicateFiles)
                End If

                iPositionOfLastOfGroupOfIdenticalSizeFiles = 1
                iSizeGroupStartPosition(iPositionOfLastOfGroupOfIdenticalSizeFiles) = iSortIndex(iSortedFileCounter)

            End If

        Next

        If iPositionOfLastOfGroupOfIdenticalSizeFiles > 0 Then
            GroupTogetherIdenticalImages(iSizeGroupStartPosition, _
                                         iPositionOfLastOfGroupOfIdenticalSizeFiles, sFileName, _
                                         sListOfDuplicateIDs, sListOfDuplicateFiles)
        End If

    End Sub

    Public Sub GetImageDimentions(ByRef sImageFilename As String, ByRef iWidth As Integer, ByRef iHeight As Integer)

        Dim newBitmap As Bitmap = CType(Drawing.Image.FromFile(sImageFilename), Bitmap)
        iWidth = newBitmap.Width
        iHeight = newBitmap.Height

    End Sub

    Public Sub GroupTogetherIdenticalImages(ByRef iListOfSameSizeFiles() As Integer, iListOfSameSizeFilesCount As Integer, _
                                             ByRef sFileName() As String, ByRef sListOfDuplicateIDs() As String, _
                                             ByRef sListOfDuplicateFiles() As String)

        ' Given a list of files iListOfSameSizeFiles() and the number of files in that list,
        ' working through them compares all with the same native dimentions and if identical
        ' adds the information on those to match numbers and names in the relevant global arrays.

        If iListOfSameSizeFilesCount < 2 Then Exit Sub

        Dim imgImage(iListOfSameSizeFilesCount) As Drawing.Image
        Dim iCount1 As Integer
        Dim iCount2 As Integer
        Dim sMatchNumbers As String
        Dim sMatchNames As String
        Dim iMatchNumbers(iListOfSameSizeFilesCount) As Integer
        Dim iMatchCount As Integer

        ' Load up the list of images into an array. (Stops the need to continually
        ' open and close images from disk when checking against which are identical.)

        For iCount1 = 1 To iListOfSameSizeFilesCount
            Try
                imgImage(iCount1) = Drawing.Image.FromFile(sFileName(iListOfSameSizeFiles(iCount1)))
            Catch ex As Exception
                imgImage(iCount1) = Nothing
            End Try
        Next

        ' Now compare each of those with all images of higher number in that array.
        ' Where they are the same add the details into the global arrays.
        ' Images already recorded as duplicates of an earlier image are not checked again.

        For iCount1 = 1 To iListOfSameSizeFilesCount - 1
            If sListOfDuplicateIDs(iListOfSameSizeFiles(iCount1)) Is Nothing _
                    OrElse sListOfDuplicateIDs(iListOfSameSizeFiles(iCount1)) = "" Then
                iMatchCount = 0
                For iCount2 = iCount1 + 1 To iListOfSameSizeFilesCount
                    If imgImage(iCount1) IsNot Nothing AndAlso _
                        imgImage(iCount2) IsNot Nothing AndAlso _
                        b_AreSameImage(imgImage(iCount1), imgImage(iCount2)) Then

                        iMatchCount += 1
                        iMatchNumbers(iMatchCount) = iListOfSameSizeFiles(iCount2)

                    End If
                Next

                If iMatchCount > 0 Then
                    sMatchNumbers = CStr(iListOfSameSizeFiles(iCount1))
                    sMatchNames = s_FileNameOfFileWithoutExtension(sFileName(iListOfSameSizeFiles(iCount1)))

                    For iCount2 = 1 To iMatchCount
                        sMatchNumbers = sMatchNumbers & "|" & iMatchNumbers(iCount2)
                        sMatchNames = sMatchNames & "|" & s_FileNameOfFileWithoutExtension(sFileName(iMatchNumbers(iCount2)))
                    Next

                    sListOfDuplicateIDs(iListOfSameSizeFiles(iCount1)) = sMatchNumbers
                    sListOfDuplicateFiles(iListOfSameSizeFiles(iCount1)) = sMatchNames

                    For iCount2 = 1 To iMatchCount
                        sListOfDuplicateIDs(iMatchNumbers(iCount2)) = sMatchNumbers
                        sListOfDuplicateFiles(iMatchNumbers(iCount2)) = sMatchNames
                    Next

                End If

            End If

        Next

    End Sub

    ' ********** END OF FUNCTIONS TO FIND DUPLICATE IMAGES IN A FOLDER OF IMAGES **********

    ' ********** START OF FUNCTIONS TO MAKE A WEBPAGE OF N IMAGES **********

    Public Sub MakeTopNPicsWebpage(ByRef sPicLogFile As String, ByRef sPicfile As String, ByVal iPicsToGet As Integer, _
                                   iTweetCol As Integer, iDateCol As Integer, iAuthorURLCol As Integer, iAuthorNameCol As Integer, ByRef frmSearch As Search)

        ' Purpose is to take a PicLog file and a Picfile
        ' from a Tweets20150304-185837alltweetsURLs.pajek#_picrefs.txt file
        ' and generate a webpage of the top iPicsToGet number of pictures
        ' in the first named file.

        Dim sImageFolder As String = sPicLogFile.Substring(0, sPicLogFile.Length - 11) & "_pics" & IO.Path.DirectorySeparatorChar
        Dim sPicURL() As String
        Dim sPicFiles() As String
        Dim sLine As String
        Dim iPtr As Integer
        Dim iPtr2 As Integer
        Dim iPicNumber() As Integer
        Dim iPicNumberLessPtr() As Integer
        Dim iPicNumberMorePtr() As Integer
        Dim iPicTweets() As Integer
        Dim iCount As Integer
        Dim sbReportLines(iPicsToGet) As Text.StringBuilder
        Dim sDuplicates() As String ' Contents here lists of files identical to the one at the same point in sPicURL()
        Dim objOutput As IO.StreamWriter
        Dim objOutput2 As IO.StreamWriter


        For iCount = 1 To iPicsToGet
            sbReportLines(iCount) = New Text.StringBuilder
        Next

        'first lets get the information on the top N pictures:
        GetTopNPicsCheckingForDuplicateImages(sPicLogFile, sImageFolder, sPicURL, sPicFiles, iPicNumber, iPicNumberLessPtr, _
                                iPicNumberMorePtr, iPicTweets, sDuplicates, iPicsToGet, frmSearch)

        'Now to get the table of results:
        GetInfoAboutTopNPics(sPicfile, iPicNumber, iPicNumberLessPtr, iPicNumberMorePtr, iPicsToGet, sDuplicates, _
                                 iTweetCol, iDateCol, iAuthorURLCol, iAuthorNameCol, sbReportLines)

        'Now make the webpages
        objOutput = New IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sPicLogFile) & " top" & iPicsToGet & "alltweets.html", False, System.Text.Encoding.UTF8)
        objOutput2 = New IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sPicLogFile) & " top" & iPicsToGet & " 2tweets.html", False, System.Text.Encoding.UTF8)

        objOutput.WriteLine(ResultsFilesProcessing.sgStandardHTMLStartUpToTitleLine)
        objOutput2.WriteLine(ResultsFilesProcessing.sgStandardHTMLStartUpToTitleLine)

        frmSearch.Text = "Making webpages...."

        Application.DoEvents()

        objOutput.WriteLine("<title>Top pictures</title><body><h1>Top pictures, all tweets</h1>")
        objOutput2.WriteLine("<title>Top pictures, 2 tweets per picture</title><body><h1>Top pictures, 2 tweets per picture</h1>")

        For iCount = 1 To iPicsToGet
            Try
                If Not sDuplicates(iCount) Is Nothing AndAlso sDuplicates(iCount) <> "" Then
                    sDuplicates(iCount) = s_ListOfPictureNumbers(sDuplicates(iCount))
                End If

                objOutput.WriteLine("<h2>Image number " & System.Net.WebUtility.HtmlEncode(s_FileNameOfFileWithoutExtension(sPicFiles(iCount)) & sDuplicates(iCount)) _
                                                                            & ", ranked " & iCount & "</h2>")
                objOutput2.WriteLine("<h2>Image number " & System.Net.WebUtility.HtmlEncode(s_FileNameOfFileWithoutExtension(sPicFiles(iCount)) & sDuplicates(iCount)) _
                                                                            & ", ranked " & iCount & "</h2>")
                sLine = "<p>" & CStr(iPicTweets(iCount)) & " tweets of pic. URL <a href=""" & System.Net.WebUtility.HtmlEncode(sPicURL(iCount)) & """>" & System.Net.WebUtility.HtmlEncode(sPicURL(iCount)) & "</a></p>"

                objOutput.WriteLine(sLine)
                objOutput2.WriteLine(sLine)

                sLine = "<p><img src=""" & System.Net.WebUtility.HtmlEncode(sPicFiles(iCount)) & """></p>"

                objOutput.WriteLine(sLine)
                objOutput2.WriteLine(sLine)

                objOutput.WriteLine("<ul>")
                objOutput2.WriteLine("<ul>")

                sLine = sbReportLines(iCount).ToString

                objOutput.WriteLine(sLine)

                ' Retrieve the first line - if it exists:
                iPtr = sLine.IndexOf("</li>")

                ' Only if there is a first line retrieve the second as well:
                If iPtr > 0 Then
                    iPtr2 = sLine.IndexOf("</li>", iPtr + 3)
                    If iPtr2 > iPtr Then iPtr = iPtr2
                End If

                ' Only if there is a first line put out first line only, otherwise normal:
                If iPtr > 0 Then
                    objOutput2.WriteLine(sLine.Substring(0, iPtr + 5))
                Else
                    objOutput2.WriteLine(sLine)
                End If

                objOutput.WriteLine("</ul>")
                objOutput2.WriteLine("</ul>")
            Catch ex As Exception
            End Try

        Next

        objOutput.WriteLine("</body></html>")
        objOutput2.WriteLine("</body></html>")

        objOutput.Close()
        objOutput2.Close()

    End Sub

    Public Sub MakeRandNPicsWebpage(ByRef sPicLogFile As String, ByRef sPicfile As String, ByVal iPicsToGet As Integer, _
                               iTweetCol As Integer, iDateCol As Integer, iAuthorURLCol As Integer, iAuthorNameCol As Integer, ByRef frmSearch As Search)

        ' Purpose is to take a PicLog file and a Picfile
        ' from a Tweets20150304-185837alltweetsURLs.pajek#_picrefs.txt file
        ' and generate a webpage of random pictures
        ' in the first named file.

        Dim sImageFolder As String = sPicLogFile.Substring(0, sPicLogFile.Length - 11) & "_pics" & IO.Path.DirectorySeparatorChar
        Dim sPicURL() As String
        Dim sPicFiles() As String
        Dim sLine As String
        Dim iPtr As Integer
        Dim iPtr2 As Integer
        Dim iPicNumber() As Integer
        Dim iPicNumberLessPtr() As Integer
        Dim iPicNumberMorePtr() As Integer
        Dim iPicTweets() As Integer
        Dim iCount As Integer
        Dim sbReportLines(iPicsToGet) As Text.StringBuilder
        Dim sDuplicates() As String ' Contents here lists of files identical to the one at the same point in sPicURL()
        Dim iNonDupicates As Integer
        Dim objOutput As IO.StreamWriter
        Dim objOutput2 As IO.StreamWriter


        For iCount = 1 To iPicsToGet
            sbReportLines(iCount) = New Text.StringBuilder
        Next

        'first lets get the information on the random N pictures:
        iNonDupicates = i_GetRandNPicsCheckingForDuplicateImages(sPicLogFile, sImageFolder, sPicURL, sPicFiles, iPicNumber, iPicNumberLessPtr, _
                                iPicNumberMorePtr, iPicTweets, sDuplicates, iPicsToGet, frmSearch)

        'Now to get the table of results:
        GetInfoAboutTopNPics(sPicfile, iPicNumber, iPicNumberLessPtr, iPicNumberMorePtr, iPicsToGet, sDuplicates, _
                                 iTweetCol, iDateCol, iAuthorURLCol, iAuthorNameCol, sbReportLines)

        'Now make the webpages
        objOutput = New IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sPicLogFile) & " rand" & iPicsToGet & "alltweets.html", False, System.Text.Encoding.UTF8)
        objOutput2 = New IO.StreamWriter(modSiteNameExtractionAndSiteADMs.s_ChopFileNameExtension(sPicLogFile) & " rand" & iPicsToGet & " 2tweets.html", False, System.Text.Encoding.UTF8)

        objOutput.WriteLine(ResultsFilesProcessing.sgStandardHTMLStartUpToTitleLine)
        objOutput2.WriteLine(ResultsFilesProcessing.sgStandardHTMLStartUpToTitleLine)

        frmSearch.Text = "Making webpages...."

        Application.DoEvents()

        objOutput.WriteLine("<title>Random pictures</title><body><h1>Random pictures out of " & iNonDupicates & " non-duplicates, all tweets</h1>")
        objOutput2.WriteLine("<title>Random pictures, 2 tweets per picture</title><body><h1>Random pictures out of " & iNonDupicates & " non-duplicates, 2 tweets per picture</h1>")

        For iCount = 1 To iPicsToGet
            Try
                If Not sDuplicates(iCount) Is Nothing AndAlso sDuplicates(iCount) <> "" Then
                    sDuplicates(iCount) = s_ListOfPictureNumbers(sDuplicates(iCount))
                End If

                objOutput.WriteLine("<h2>Image number " & System.Net.WebUtility.HtmlEncode(s_FileNameOfFileWithoutExtension(sPicFiles(iCount)) & sDuplicates(iCount)) _
                                                                            & ", Random ID " & iCount & "</h2>")
                objOutput2.WriteLine("<h2>Image number " & System.Net.WebUtility.HtmlEncode(s_FileNameOfFileWithoutExtension(sPicFiles(iCount)) & sDuplicates(iCount)) _
                                                                            & ", random order " & iCount & "</h2>")
                sLine = "<p>" & CStr(iPicTweets(iCount)) & " tweets of pic. URL <a href=""" & System.Net.WebUtility.HtmlEncode(sPicURL(iCount)) & """>" & System.Net.WebUtility.HtmlEncode(sPicURL(iCount)) & "</a></p>"

                objOutput.WriteLine(sLine)
                objOutput2.WriteLine(sLine)

                sLine = "<p><img src=""" & System.Net.WebUtility.HtmlEncode(sPicFiles(iCount)) & """></p>"

                objOutput.WriteLine(sLine)
                objOutput2.WriteLine(sLine)

                objOutput.WriteLine("<ul>")
                objOutput2.WriteLine("<ul>")

                sLine = sbReportLines(iCount).ToString

                objOutput.WriteLine(sLine)

                ' Retrieve the first line - if it exists:
                iPtr = sLine.IndexOf("</li>")

                ' Only if there is a first line retrieve the second as well:
                If iPtr > 0 Then
                    iPtr2 = sLine.IndexOf("</li>", iPtr + 3)
                    If iPtr2 > iPtr Then iPtr = iPtr2
                End If

                ' Only if there is a first line put out first line only, otherwise normal:
                If iPtr > 0 Then
                    objOutput2.WriteLine(sLine.Substring(0, iPtr + 5))
                Else
                    objOutput2.WriteLine(sLine)
                End If

                objOutput.WriteLine("</ul>")
                objOutput2.WriteLine("</ul>")
            Catch ex As Exception
            End Try

        Next

        objOutput.WriteLine("</body></html>")
        objOutput2.WriteLine("</body></html>")

        objOutput.Close()
        objOutput2.Close()

    End Sub

    Private Function i_GetRandNPicsCheckingForDuplicateImages(ByRef sPicLogFile As String, _
                                            ByRef sPicFolder As String, _
                                            ByRef sPicURL() As String, _
                                            ByRef sPicFile() As String, _
                                            ByRef iPicNumber() As Integer, _
                                            ByRef iPicNumberLessPtr() As Integer, _
                                            ByRef iPicNumberMorePtr() As Integer, _
                                            ByRef iPicTweets() As Integer, _
                                            ByRef sPicDuplicates() As String, _
                                            ByRef iPicsToGet As Integer, _
                                            ByRef frmSearch As Search) As Integer

        'GRAB A RANDOM SAMPLE OF N images from the PiCLog file sPicLogFile
        'But only include one of a group of identcial files.
        'Save the files in the arrays
        '   sPicURL                 - Url of the picture (actually one of its tweets)
        '   sPicFile                - Filename of the picture (actually one of its tweets)
        '   iPicNumber              - Unique ID of the picture
        '   iPicNumberLessPtr/MorePtr - Used for Trie work
        '   iPicTweets              - Number of tweets for picture
        '   sPicDuplicates          - Array of other picture numbers that seem identical to this (zero length if it if a one-off)
        ' Additionally it returns the number of non-duplicate files

        Dim iMaxRows As Integer = i_CountLinesInFile(sPicLogFile, False) + 1 ' +1 for ordinary extra lines in the file
        Dim iPicNumber2(iMaxRows) As Integer ' Picture numbers
        Dim iPicTweets2(iMaxRows) As Integer ' Count of tweets including each picture
        Dim iPicNumber2Ptr(iMaxRows) As Integer ' Temporary pointer storage to speed random ranking up.

        Dim iPicLoop As Integer
        Dim iPicNumberCount As Integer
        Dim iPicPtr As Integer
        Dim iPicTotal As Integer
        Dim iReturnValue As Integer
        Dim iTotActuallyAdded As Integer
        Dim iPtrVal As Integer

        Dim sPicURL2(iMaxRows) As String
        Dim iFileSize2(iMaxRows) As Integer ' Array with the filesize of each picture in the order they are found in the piclog file
        Dim sPicFile2(iMaxRows) As String ' Array with the filename of each picture in the order they are found in the piclog file
        Dim sPicLine As String
        Dim sPicStrings() As String
        Dim objImageFile As IO.FileInfo

        ' First the barebones of the pics - loading the basic stuff into the array:

        Dim objInput As New IO.StreamReader(sPicLogFile)

        frmSearch.Text = "Reading PicLog file information for up to " & iMaxRows & " files..."
        Application.DoEvents()

        sPicLine = objInput.ReadLine
        If Not sPicLine Is Nothing Then sPicLine = objInput.ReadLine

        While sPicLine IsNot Nothing

            ' Ignore blank lines:
            If sPicLine <> "" Then
                sPicStrings = sPicLine.Split(ControlChars.Tab)

                If UBound(sPicStrings) >= 2 Then
                    iPicNumberCount += 1
                    iPicNumber2Ptr(iPicNumberCount) = iPicNumberCount
                    iPicNumber2(iPicNumberCount) = CInt(Val(sPicStrings(0))) ' The image ID number from the Tweetlog
                    sPicURL2(iPicNumberCount) = sPicStrings(1) ' The URL of the image (actually one of its tweets)
                    iPicTweets2(iPicNumberCount) = CInt(Val(sPicStrings(2))) ' The current number of tweets it is listed in
                    ' The pictures as stored can be checked this way as they have unique numbers.
                    sPicFile2(iPicNumberCount) = sPicFolder & sPicStrings(0) & ".jpg"
                    Try
                        objImageFile = New IO.FileInfo(sPicFile2(iPicNumberCount))
                        iFileSize2(iPicNumberCount) = CInt(objImageFile.Length)
                    Catch ex As Exception
                        iFileSize2(iPicNumberCount) = -1
                    End Try

                End If
            End If

            sPicLine = objInput.ReadLine
        End While

        objInput.Close()

        ' ***************************************************************************************************************************************
        ' OK, now we have the information about the pictures, but we have to weed out dupliatess
        ' ***************************************************************************************************************************************

        ' Create some temporary arrays to hold the information reported via the called procedures so we can throw the used part away:
        Dim sListOfDuplicateIDs(iPicNumberCount) As String
        Dim sListOfDuplicateFiles(iPicNumberCount) As String

        CheckForDuplicateImages(sPicFile2, iFileSize2, iPicNumberCount, sListOfDuplicateIDs, sListOfDuplicateFiles, frmSearch)

        ' Add the tweet counts of duplicates on to the first of each group and set the duplicates to zero:
        AdjustCountsForDuplicateImages(sListOfDuplicateIDs, iPicTweets2, iPicNumberCount)

        Dim dRandomNumber(iPicNumberCount) As Double

        ' Seed the random number generator from the system timer:

        Randomize()

        For iPicLoop = 1 To iPicNumberCount
            dRandomNumber(iPicLoop) = Rnd()
        Next

        Sort.QuickSortDoubleViaIndex(dRandomNumber, iPicNumber2Ptr, 1, iPicNumberCount)
        ' iPicNumber2Ptr() now lists the pictures in the random order of dRandomNumber()

        ' If there are fewer pictures than iPicsToGet then get them all:

        If iPicNumberCount < iPicsToGet Then iPicsToGet = iPicNumberCount


        ReDim sPicURL(iPicsToGet)
        ReDim sPicFile(iPicsToGet)
        ReDim iPicNumber(iPicsToGet)
        ReDim iPicNumberLessPtr(iPicsToGet)
        ReDim iPicNumberMorePtr(iPicsToGet)
        ReDim iPicTweets(iPicsToGet)
        ReDim sPicDuplicates(iPicsToGet)

        For iPicLoop = 1 To iPicNumberCount

            iPicPtr = iPicNumber2Ptr(iPicNumberCount - iPicLoop + 1)

            ' Pictures with no tweets are skipped - the tweets of duplicates have been added to another picture
            If iPicTweets2(iPicPtr) > 0 Then
                iPtrVal += 1
                If iTotActuallyAdded < iPicsToGet Then
                    iTotActuallyAdded += 1
                    iReturnValue = Trie.i_GetTriePositionForInteger(iPicNumber2(iPicPtr), iPicNumber, _
                                                                    iPicNumberLessPtr, iPicNumberMorePtr, iPicTotal, 0)
                    sPicURL(iReturnValue) = sPicURL2(iPicPtr)
                    sPicFile(iReturnValue) = sPicFile2(iPicPtr)
                    iPicTweets(iReturnValue) = iPicTweets2(iPicPtr)
                    ' Put the information on other pictures idential into the global array
                    sPicDuplicates(iReturnValue) = sListOfDuplicateFiles(iPicPtr)

                End If
            End If

        Next

        If iTotActuallyAdded < iPicsToGet Then iPicsToGet = iTotActuallyAdded

        Return iPtrVal

    End Function

    Public Function s_ListOfPictureNumbers(ByRef sListOfDuplicates As String) As String

        ' Given a list of pictures numbers separated by | return with a full stop the first preceded by " (Full list: " and separated by " or "
        ' Add picture or pic in front of s_ListOfPictureNumbers() to get grammatically precise.

        Dim sList() As String = sListOfDuplicates.Split("|"c)
        Dim iCount As Integer

        Try
            s_ListOfPictureNumbers = " (full list: " & sList(0)
            For iCount = 1 To UBound(sList)
                s_ListOfPictureNumbers = s_ListOfPictureNumbers & " or " & sList(iCount)
            Next

        Catch ex As Exception
            MsgBox("Error in s_ListOfPictureNumbers at " & sListOfDuplicates & vbNewLine & ex.Message)
        End Try

        Return s_ListOfPictureNumbers & ")"

    End Function

    Public Sub GetInfoAboutTopNPics(ByRef sPicfile As String, ByRef iPicNumber() As Integer, ByRef iPicNumberLessPtr() As Integer, ByRef iPicNumberMorePtr() As Integer, ByRef iPicsToGet As Integer, _
                                     ByRef sListOfDuplicates() As String, iTweetCol As Integer, iDateCol As Integer, iAuthorURLCol As Integer, iAuthorNameCol As Integer, ByRef sbTweetInfo() As Text.StringBuilder)

        ' PURPOSE: Given a PicFile and the results of GetTopNPicsCheckingForDuplicatesImages (i.e. a list of pic no.s
        ' ranked from highest to lowest by no of tweets) go through and get the Tweet, Date, Author & Author Url of all tweets featured
        ' in the top N pictures.

        ' First convert column numbers to start at zero:

        iTweetCol -= 1
        iDateCol -= 1
        iAuthorURLCol -= 1
        iAuthorNameCol -= 1

        Dim sPicLine As String
        Dim sPicStrings() As String
        Dim iPicNumberCount As Integer
        Dim iPtr As Integer
        Dim iFound2 As Integer
        Dim iPicCount As Integer
        Dim iFound As Integer
        Dim iAddLimit As Integer
        Dim iAddCount As Integer

        ' So the Dim is for the maximum number of pictures and their duplicates:

        iAddLimit = 10 + iPicsToGet * 3
        Dim iPicNumberToAdd(iAddLimit) As Integer
        Dim iPicPtrToAdd(iAddLimit) As Integer
        Dim iPicPtrLessThenIt(iAddLimit) As Integer
        Dim iPicPtrMorethanIt(iAddLimit) As Integer

        ' So now we can load the trie up:
        For iPicCount = 1 To iPicsToGet
            If Not sListOfDuplicates(iPicCount) Is Nothing AndAlso sListOfDuplicates(iPicCount) <> "" Then
                sPicStrings = sListOfDuplicates(iPicCount).Split("|"c)

                For iFound = 0 To UBound(sPicStrings)

                    If iAddCount = iAddLimit Then
                        iAddLimit = iAddLimit * 2
                        ReDim Preserve iPicNumberToAdd(iAddLimit)
                        ReDim Preserve iPicPtrToAdd(iAddLimit)
                        ReDim Preserve iPicPtrLessThenIt(iAddLimit)
                        ReDim Preserve iPicPtrMorethanIt(iAddLimit)
                    End If

                    ' Add the picture number to the trie and record the first picture of its group (the one in the top list):
                    iPtr = Trie.i_GetTriePositionForInteger(CInt(Val(sPicStrings(iFound))), iPicNumberToAdd, _
                                                       iPicPtrLessThenIt, iPicPtrMorethanIt, iAddCount, 0)
                    iPicPtrToAdd(iPtr) = CInt(Val(sPicStrings(0)))

                Next

            End If

        Next

        ' Now read the file with the tweets of each picture and add the information for the top pictures:

        Dim objInput As New IO.StreamReader(sPicfile) ' This is the full file of listing of pic numbers to tweets

        sPicLine = objInput.ReadLine
        If Not sPicLine Is Nothing Then sPicLine = objInput.ReadLine

        While sPicLine IsNot Nothing

            ' Ignore blank lines:
            If sPicLine <> "" Then
                sPicStrings = sPicLine.Split(ControlChars.Tab)

                If UBound(sPicStrings) >= 12 Then
                    iPicNumberCount = CInt(Val(sPicStrings(0))) ' The image ID number from the Tweetlog


                    iPtr = Trie.i_GetTriePositionForInteger(iPicNumberCount, iPicNumber, iPicNumberLessPtr, iPicNumberMorePtr, iPicsToGet, -1)
                    If iPtr < 1 Then ' < 1 means not found - This will happen if it is a duplicate of one of the top pictures
                        iFound2 = Trie.i_GetTriePositionForInteger(iPicNumberCount, iPicNumberToAdd, iPicPtrLessThenIt, iPicPtrMorethanIt, iAddCount, -1)
                        If iFound2 > 0 Then
                            iPtr = Trie.i_GetTriePositionForInteger(iPicPtrToAdd(iFound2), iPicNumber, iPicNumberLessPtr, iPicNumberMorePtr, iPicsToGet, -1)
                        End If
                    End If

                    If iPtr > 0 Then
                        If sPicStrings(iAuthorURLCol).IndexOf("://") > 0 Then
                            sbTweetInfo(iPtr).AppendLine("<li>" & System.Net.WebUtility.HtmlEncode(sPicStrings(iTweetCol)) & " [" & System.Net.WebUtility.HtmlEncode(sPicStrings(iDateCol)) & "] <a href=""" & System.Net.WebUtility.HtmlEncode(sPicStrings(iAuthorURLCol)) & """>" & System.Net.WebUtility.HtmlEncode(sPicStrings(iAuthorNameCol)) & "</a></li>")
                        Else
                            sbTweetInfo(iPtr).AppendLine("<li>" & System.Net.WebUtility.HtmlEncode(sPicStrings(iTweetCol)) & " [" & System.Net.WebUtility.HtmlEncode(sPicStrings(iDateCol)) & "] <a href=""https://twitter.com/" & System.Net.WebUtility.HtmlEncode(sPicStrings(iAuthorURLCol)) & """>" & System.Net.WebUtility.HtmlEncode(sPicStrings(iAuthorNameCol)) & "</a></li>")
                        End If
                    End If
                End If
            End If

            sPicLine = objInput.ReadLine

        End While

        objInput.Close()


    End Sub

    Private Sub GetTopNPics(ByRef sPicLogFile As String, _
                                ByRef sPicURL() As String, _
                                ByRef iPicNumber() As Integer, _
                                ByRef iPicNumberLessPtr() As Integer, _
                                ByRef iPicNumberMorePtr() As Integer, _
                                ByRef iPicTweets() As Integer, _
                                ByRef iPicsToGet As Integer)

        'PURPOSE: Given a piclog file gets the URLs and numbers of tweets of 
        '         the top iPicsToGet pictures.


        Dim iMaxRows As Integer = i_CountLinesInFile(sPicLogFile, False) + 1 ' +1 for ordinary extra lines in the file
        Dim iPicNumber2(iMaxRows) As Integer '
        Dim iPicTweets2(iMaxRows) As Integer ' Count of tweets including each picture
        Dim iPicNumber2Ptr(iMaxRows) As Integer ' Temporary pointer storage to speed sorting 
        Dim iPicLoop As Integer
        Dim iPicNumberCount As Integer
        Dim iPicPtr As Integer
        Dim iPicTotal As Integer
        Dim iTriePos As Integer
        Dim sPicURL2(iMaxRows) As String
        Dim sPicLine As String
        Dim sPicStrings() As String

        ' First the barebones of the toppics - loading the basic stuff into the array:

        Dim objInput As New IO.StreamReader(sPicLogFile)

        sPicLine = objInput.ReadLine
        If Not sPicLine Is Nothing Then sPicLine = objInput.ReadLine

        While sPicLine IsNot Nothing

            ' Ignore blank lines:
            If sPicLine <> "" Then
                sPicStrings = sPicLine.Split(ControlChars.Tab)

                If UBound(sPicStrings) >= 2 Then
                    iPicNumberCount += 1
                    iPicNumber2Ptr(iPicNumberCount) = iPicNumberCount
                    iPicNumber2(iPicNumberCount) = CInt(Val(sPicStrings(0))) ' The image ID number from the Tweetlog
                    sPicURL2(iPicNumberCount) = sPicStrings(1) ' The URL of the image (actually one of its tweets)
                    iPicTweets2(iPicNumberCount) = CInt(Val(sPicStrings(2))) ' The current number of tweets it is listed in
                End If
            End If

            sPicLine = objInput.ReadLine
        End While

        objInput.Close()

        ' OK, now we have the information about the pictures, but we have to reduce the down the top pics
        ' effectively - if there are fewer than iPicsToGet pics then iPicsToGet becomes the number of possible
        ' pictures, but they are not necessarily in the correct order for this.

        Sort.QuickSortNumbersViaIndex(iPicTweets2, iPicNumber2Ptr, 1, iPicNumberCount)

        ' Now iPicNumber2Ptr() lists the pictures in ascending order of iPicTweets2(),
        ' so the most tweeted picture is iPicNumber2Ptr(iPicNumberCount)

        If iPicNumberCount < iPicsToGet Then iPicsToGet = iPicNumberCount


        ReDim sPicURL(iPicsToGet)
        ReDim iPicNumber(iPicsToGet)
        ReDim iPicNumberLessPtr(iPicsToGet)
        ReDim iPicNumberMorePtr(iPicsToGet)
        ReDim iPicTweets(iPicsToGet)

        For iPicLoop = 1 To iPicsToGet

            iPicPtr = iPicNumber2Ptr(iPicNumberCount - iPicLoop + 1)

            iTriePos = Trie.i_GetTriePositionForInteger(iPicNumber2(iPicPtr), iPicNumber, iPicNumberLessPtr, iPicNumberMorePtr, iPicTotal, 0)

            ' This index position iTriePos now owns the information on the picture
            sPicURL(iTriePos) = sPicURL2(iPicPtr)
            iPicTweets(iTriePos) = iPicTweets2(iPicPtr)

        Next
    End Sub

    Private Sub GetTopNPicsCheckingForDuplicateImages(ByRef sPicLogFile As String, _
                                            ByRef sPicFolder As String, _
                                            ByRef sPicURL() As String, _
                                            ByRef sPicFile() As String, _
                                            ByRef iPicNumber() As Integer, _
                                            ByRef iPicNumberLessPtr() As Integer, _
                                            ByRef iPicNumberMorePtr() As Integer, _
                                            ByRef iPicTweets() As Integer, _
                                            ByRef sPicDuplicates() As String, _
                                            ByRef iPicsToGet As Integer, _
                                            ByRef frmSearch As Search)

        'PURPOSE: Given a piclog file that is a tab delimeted list with columns:
        ' - Number of pic in the log
        ' - URL of the pic
        ' - Number of tweets with this pic
        ' Given also the name of the folder with the file names of the pics listed by the number in the piclog file.
        ' Also given the number of pictures that you want the top ones of.

        ' Produces same-sized arrays of information about the iPicsToGet number of top
        ' pictures in the piclog.
        '   sPicURL                 - Url of the picture (actually one of its tweets)
        '   sPicFile                - Filename of the picture (actually one of its tweets)
        '   iPicNumber              - Unique ID of the picture
        '   iPicNumberLessPtr/MorePtr - Used for Trie work
        '   iPicTweets              - Number of tweets for picture
        '   sPicDuplicates          - Array of other picture numbers that seem identical to this (zero length if it if a one-off)


        ' First get a list of all the pictures, all the files and sort them by number of tweets.

        Dim iMaxPictures As Integer = i_CountLinesInFile(sPicLogFile, False) + 1 ' +1 for ordinary extra lines in the file
        Dim iPicNumber2(iMaxPictures) As Integer ' Picture numbers
        Dim iPicTweets2(iMaxPictures) As Integer ' Count of tweets including each picture
        Dim iPicNumber2Ptr(iMaxPictures) As Integer ' Temporary pointer storage to speed sorting 

        Dim sPicURL2(iMaxPictures) As String
        Dim sPicLine As String
        Dim sPicStrings() As String
        Dim iPicNumberCount As Integer

        Dim sPicFile2(iMaxPictures) As String ' Array with the filename of each picture in the order they are found in the piclog file
        Dim iFileSize2(iMaxPictures) As Integer ' Array with the filesize of each picture in the order they are found in the piclog file
        Dim objImageFile As IO.FileInfo

        ' First the barebones of the top pics - loading the basic stuff into the array:

        Dim objInput As New IO.StreamReader(sPicLogFile)

        frmSearch.Text = "Reading file information for up to " & iMaxPictures & " files..."
        Application.DoEvents()

        sPicLine = objInput.ReadLine
        If Not sPicLine Is Nothing Then sPicLine = objInput.ReadLine

        While sPicLine IsNot Nothing

            ' Ignore blank lines:
            If sPicLine <> "" Then
                sPicStrings = sPicLine.Split(ControlChars.Tab)

                If UBound(sPicStrings) >= 2 Then
                    iPicNumberCount += 1
                    iPicNumber2Ptr(iPicNumberCount) = iPicNumberCount
                    iPicNumber2(iPicNumberCount) = CInt(Val(sPicStrings(0))) ' The image ID number from the Tweetlog
                    sPicURL2(iPicNumberCount) = sPicStrings(1) ' The URL of the image (actually one of its tweets)
                    iPicTweets2(iPicNumberCount) = CInt(Val(sPicStrings(2))) ' The current number of tweets it is listed in
                    ' The pictures as stored can be checked this way as they have unique numbers.
                    sPicFile2(iPicNumberCount) = sPicFolder & sPicStrings(0) & ".jpg"
                    Try
                        objImageFile = New IO.FileInfo(sPicFile2(iPicNumberCount))
                        iFileSize2(iPicNumberCount) = CInt(objImageFile.Length)
                    Catch ex As Exception
                        iFileSize2(iPicNumberCount) = -1
                    End Try

                End If
            End If

            sPicLine = objInput.ReadLine
        End While

        objInput.Close()

        ' ***************************************************************************************************************************************
        ' OK, now we have the information about the pictures, but we have to reduce the down the top pics
        ' but first some of our pics may actually be identical to other ones, and they should be treated as one.
        ' ***************************************************************************************************************************************

        ' Create some temporary arrays to hold the information reported via the called procedures so we can throw the used part away:
        Dim sListOfDuplicateIDs(iPicNumberCount) As String
        Dim sListOfDuplicateFiles(iPicNumberCount) As String

        CheckForDuplicateImages(sPicFile2, iFileSize2, iPicNumberCount, sListOfDuplicateIDs, sListOfDuplicateFiles, frmSearch)

        ' Add the tweet counts of duplicates on to the first of each group and set the duplicates to zero:
        AdjustCountsForDuplicateImages(sListOfDuplicateIDs, iPicTweets2, iPicNumberCount)

        ' Now sort the pictures by number of tweets from lowest to highest:

        Sort.QuickSortNumbersViaIndex(iPicTweets2, iPicNumber2Ptr, 1, iPicNumberCount)

        ' Now we know (if it is still > 1) how many pictures we have - is there less than iPicsToGet?

        If iPicNumberCount < iPicsToGet Then iPicsToGet = iPicNumberCount

        ' Now we reduced the number of pictures down to iPicsToGet we need to make others match this

        ReDim sPicURL(iPicsToGet)
        ReDim sPicFile(iPicsToGet)
        ReDim iPicNumber(iPicsToGet)
        ReDim iPicNumberLessPtr(iPicsToGet)
        ReDim iPicNumberMorePtr(iPicsToGet)
        ReDim iPicTweets(iPicsToGet)
        ReDim sPicDuplicates(iPicsToGet)
        Dim iPicLoop As Integer
        Dim iPicPtr As Integer
        Dim iPicTotal As Integer
        Dim iTriePos As Integer
        Dim iReturnValue As Integer

        For iPicLoop = 1 To iPicsToGet

            iPicPtr = iPicNumber2Ptr(iPicNumberCount - iPicLoop + 1)

            iTriePos = Trie.i_GetTriePositionForInteger(iPicNumber2(iPicPtr), iPicNumber, iPicNumberLessPtr, iPicNumberMorePtr, iPicTotal, 0)

            ' This index position iTriePos now owns the information on the picture
            sPicURL(iTriePos) = sPicURL2(iPicPtr)
            sPicFile(iTriePos) = sPicFile2(iPicPtr)
            iPicTweets(iTriePos) = iPicTweets2(iPicPtr)
            ' This is added by the Checking for duplicates routine
            ' Put the information on other pictures idential into the global array
            sPicDuplicates(iTriePos) = sListOfDuplicateFiles(iPicPtr)

            If iReturnValue = iPicsToGet Or iPicLoop = iPicNumberCount Then Return
        Next



    End Sub

    Private Sub AdjustCountsForDuplicateImages(ByRef sListOfDuplicates() As String, ByRef iPicIDFreq() As Integer, iPicCount As Integer)

        ' Given a global list of duplicates sListOfDuplicates() and the original frequency of pic numbers in the PicLog file iPicIDFreq() and the count of items in the PicLog
        ' adjust the frequencies to add the frequencies of duplicates on to the original and set duplicates to zero frequency.


        Dim sPictures() As String
        Dim iPtr As Integer
        Dim iPicNumberToAdd As Integer
        Dim iCount As Integer


        For iCount = 1 To iPicCount
            If Not sListOfDuplicates(iCount) Is Nothing AndAlso sListOfDuplicates(iCount) <> "" Then
                sPictures = sListOfDuplicates(iCount).Split("|"c)
                For iPtr = 1 To UBound(sPictures)
                    iPicNumberToAdd = CInt(Val(sPictures(iPtr))) ' The number of a duplicate picture
                    iPicIDFreq(CInt(Val(sPictures(0)))) += iPicIDFreq(iPicNumberToAdd)
                    iPicIDFreq(iPicNumberToAdd) = 0
                    sListOfDuplicates(iPicNumberToAdd) = ""
                Next
            End If
        Next iCount

    End Sub


    ' ********** END OF FUNCTIONS TO MAKE A WEBPAGE OF N IMAGES **********

    ' ********** START OF FUNCTIONS TO MAKE AN AVERAGE PICTURE FROM A SET OF IMAGES **********

    Public Sub CalculateAverageOfListOfSameDimensionImages(ByRef sImageURLs() As String, iImageCount As Integer, _
                                                     ByRef sSaveImageFile As String)

        ' Given an array of image URLS sImageURLs() averages them all to produce the average
        ' bitmap, which is saved as sSaveImageFile
        ' iImageCount reports the number of images in that list. (This function assumes all are
        ' the same dimensions).

        ' Note the limit of RAM memory - it could overflow on larger images or if too many images.
        ' and the average will be rounded so there could be losses therefore.

        If iImageCount < 1 Then Exit Sub

        Dim bmAverageBitmap As Bitmap
        CalculateAverageOfListOfSameDimensionImages(sImageURLs, iImageCount, bmAverageBitmap)
        bmAverageBitmap.Save(sSaveImageFile)
        bmAverageBitmap = Nothing
    End Sub

    Public Sub AverageImagesInFolder(ByRef sSourceFolder As String, iWidth As Integer, iHeight As Integer, _
                                     ByRef sTargetFile As String)

        Dim sFiles() As String = IO.Directory.GetFiles(sSourceFolder, "*.*")
        Dim bmBitmap As New Bitmap(sFiles(0))
        ResizeImageIfNecessary(bmBitmap, iWidth, iHeight)
        Dim bmdBitmapData As System.Drawing.Imaging.BitmapData
        Dim byPixels() As Byte
        LockBitmap(bmBitmap, bmdBitmapData, byPixels)

        Dim iSumTotal As Integer = bmdBitmapData.Stride * bmdBitmapData.Height
        Dim iSumPixels(iSumTotal) As Integer
        Dim iCount As Integer
        Dim iCount2 As Integer
        Dim bmNext As Bitmap
        Dim bmdBitmapDataNext As System.Drawing.Imaging.BitmapData
        Dim byPixelsNext() As Byte

        For iCount = 0 To iSumTotal - 1
            iSumPixels(iCount) = byPixels(iCount)
        Next

        For iCount2 = 1 To UBound(sFiles)

            bmNext = New Bitmap(sFiles(iCount2))
            ResizeImageIfNecessary(bmNext, iWidth, iHeight)
            LockBitmap(bmNext, bmdBitmapDataNext, byPixelsNext)

            For iCount = 0 To iSumTotal - 1
                iSumPixels(iCount) += byPixelsNext(iCount)
            Next
            bmNext = Nothing
            bmdBitmapDataNext = Nothing
            byPixelsNext = Nothing
        Next

        For iCount = 0 To iSumTotal - 1
            byPixels(iCount) = CByte(iSumPixels(iCount) / (UBound(sFiles) + 1))
        Next

        UnlockBitmap(byPixels, bmdBitmapData, bmBitmap)

        bmBitmap.Save(sTargetFile)
        byPixels = Nothing
        bmdBitmapData = Nothing
    End Sub

    Private Sub CalculateAverageOfListOfSameDimensionImages(ByRef sImageURLs() As String, iImageCount As Integer, _
                                                     ByRef bmBitMapAverage As Bitmap)

        ' Given an array of image URLS sImageURLs() averages them all to produce the average
        ' bitmap, which is passed as bmBitmapAverage
        ' iImageCount reports the number of images in that list. (This function assumes all are
        ' the same dimensions).

        ' Note the limit of RAM memory - it could overflow on larger images or if too many images.
        ' and the average will be rounded so there could be losses therefore.

        'Load up the first image into the average
        bmBitMapAverage = New Bitmap(sImageURLs(1))
        'We need the dimensions so just to call the lock bitmap sub let's do this as well:
        Dim bmdBitmapData As System.Drawing.Imaging.BitmapData
        Dim byPixels() As Byte
        LockBitmap(bmBitMapAverage, bmdBitmapData, byPixels)

        Dim iSumTotal As Integer = bmdBitmapData.Stride * bmdBitmapData.Height

        ' Now we have the size we can deal with summation of the values in the image map for each of the file values
        ' - one for each byte of each channel:
        Dim iSumPixels(iSumTotal) As Integer
        Dim iCount As Integer
        Dim iCount2 As Integer
        Dim bmNext As Bitmap
        Dim bmdBitmapDataNext As System.Drawing.Imaging.BitmapData
        Dim byPixelsNext() As Byte

        For iCount = 0 To iSumTotal - 1
            iSumPixels(iCount) = byPixels(iCount)
        Next

        For iCount2 = 2 To iImageCount

            ' Load up subsequent image
            'We need the dimensions so just to call the lock bitmap sub let's do this as well:
            bmNext = New Bitmap(sImageURLs(iCount2))
            LockBitmap(bmNext, bmdBitmapDataNext, byPixelsNext)

            For iCount = 0 To iSumTotal - 1
                iSumPixels(iCount) += byPixelsNext(iCount)
            Next
            bmNext = Nothing
            bmdBitmapDataNext = Nothing
            byPixelsNext = Nothing
        Next

        For iCount = 0 To iSumTotal - 1
            byPixels(iCount) = CByte(iSumPixels(iCount) / iImageCount)
        Next


        UnlockBitmap(byPixels, bmdBitmapData, bmBitMapAverage)

        byPixels = Nothing
        bmdBitmapData = Nothing

    End Sub

    Private Sub LockBitmap(ByRef bmBitmapToLock As Bitmap, ByRef bmdBitmapData As Imaging.BitmapData, ByRef byPixBytes() As Byte)

        Dim iPixelCount As Integer
        Dim rectBoundsRectangle As New Rectangle(0, 0, bmBitmapToLock.Width, bmBitmapToLock.Height)
        If bmBitmapToLock.PixelFormat <> Imaging.PixelFormat.Format24bppRgb Then
            Dim bmCopy As New Bitmap(bmBitmapToLock.Width, bmBitmapToLock.Height, Imaging.PixelFormat.Format24bppRgb)
            Graphics.FromImage(bmCopy).DrawImage(bmBitmapToLock, rectBoundsRectangle)
            bmBitmapToLock = bmCopy
        End If
        bmdBitmapData = bmBitmapToLock.LockBits(rectBoundsRectangle, System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
        iPixelCount = bmdBitmapData.Stride * bmdBitmapData.Height
        ReDim byPixBytes(iPixelCount)
        System.Runtime.InteropServices.Marshal.Copy(bmdBitmapData.Scan0, byPixBytes, 0, iPixelCount)

        ' now it is an array of bytes that can be analysed and modified
        ' 3 bytes per pixel (assumes 24 bit)

    End Sub

    Private Sub UnlockBitmap(ByRef byPixBytes() As Byte, ByRef bmdBitmapData As Imaging.BitmapData, ByVal bmBitmapToUnlock As Bitmap)

        Dim iPixelCount As Integer
        iPixelCount = bmdBitmapData.Stride * bmdBitmapData.Height
        System.Runtime.InteropServices.Marshal.Copy(byPixBytes, 0, bmdBitmapData.Scan0, iPixelCount)
        bmBitmapToUnlock.UnlockBits(bmdBitmapData)
        byPixBytes = Nothing
        bmdBitmapData = Nothing
    End Sub

    Public Sub ResizeImage(ByRef sSourceImageFile As String, fScale As Single, ByRef sDestImageFile As String)

        'PURPOSE: Given a source image and a destimage and a scale, rescale the image so it is fScale bigger in is width and height dimensions, then saves it
        ' E.g. with a value of 2 it will be twice the length and height or 4 times as many pixels, with a scale of 0.5 it will be 1/4th the number of pixels.

        Dim bmSourceBitmap As New Bitmap(sSourceImageFile)
        Dim bmDestBitmap As New Bitmap(CInt(bmSourceBitmap.Width * fScale), CInt(bmSourceBitmap.Height * fScale))
        Dim gxDestGraphic As Graphics = Graphics.FromImage(bmDestBitmap)

        gxDestGraphic.DrawImage(bmSourceBitmap, 0, 0, bmDestBitmap.Width + 1, bmDestBitmap.Height + 1)
        bmDestBitmap.Save(sDestImageFile)
        bmDestBitmap = Nothing
        bmSourceBitmap = Nothing
        gxDestGraphic = Nothing

    End Sub

    Private Sub ResizeImageIfNecessary(ByRef bmImage As Bitmap, iDestWidth As Integer, iDestHeight As Integer)

        'PURPOSE: Given a file check if the height and width are iDestWidth and iDestHeight and resize it not if necessary

        If bmImage.Width = iDestWidth And bmImage.Height = iDestHeight Then Exit Sub

        Dim bmDestBitmap As New Bitmap(iDestWidth, iDestHeight)
        Dim gxDestGraphic As Graphics = Graphics.FromImage(bmDestBitmap)

        gxDestGraphic.DrawImage(bmImage, 0, 0, iDestWidth + 1, iDestHeight + 1)
        bmImage = bmDestBitmap
        gxDestGraphic = Nothing
        bmDestBitmap = Nothing

    End Sub

    Public Sub ResizeImage(ByRef sSourceImageFile As String, iDestWidth As Integer, iDestHeight As Integer, ByRef sDestImageFile As String)

        'PURPOSE: Given a source image and a destimage and a scale, rescale the image so it is iDestWidth Wide and iDestHeight High then saves it
        Dim bmSourceBitmap As New Bitmap(sSourceImageFile)
        Dim bmDestBitmap As New Bitmap(iDestWidth, iDestHeight)
        Dim gxDestGraphic As Graphics = Graphics.FromImage(bmDestBitmap)

        gxDestGraphic.DrawImage(bmSourceBitmap, 0, 0, bmDestBitmap.Width + 1, bmDestBitmap.Height + 1)
        bmDestBitmap.Save(sDestImageFile)
        bmDestBitmap = Nothing
        bmSourceBitmap = Nothing
        gxDestGraphic = Nothing

    End Sub

    ' ********** END OF FUNCTIONS TO MAKE AN AVERAGE PICTURE FROM A SET OF IMAGES **********


    ' ********** START OF FUNCTIONS TO MAKE PATTERN OUTPUT FROM IMAGES **********

    Public Sub ImageEdgeDetection(ByRef sSourceImageFile As String, iMinDifferenceToKeep As Integer, ByRef sTargetImageFile As String)

        ' Given an image file and an integer between 0 and 765 make an image file showing the edges where the pixel differs
        ' from surrounding pixels.

        Dim bmBitmap As New Bitmap(sSourceImageFile)
        LockBitsEdgeDetectBitmap(bmBitmap, iMinDifferenceToKeep)
        bmBitmap.Save(sTargetImageFile)
        bmBitmap = Nothing

    End Sub

    Public Sub InvertImage(ByRef sSourceImageFile As String, ByRef sTargetImageFile As String)

        ' Given an image file make an image file with the colours inverted.

        Dim bmBitmap As New Bitmap(sSourceImageFile)
        LockBitsInvertBitmap(bmBitmap)
        bmBitmap.Save(sTargetImageFile)
        bmBitmap = Nothing

    End Sub

    Private Sub LockBitsEdgeDetectBitmap(ByRef bmBitmap As Bitmap, iMinDifferenceToKeep As Integer)

        Dim bmdBitmapData As System.Drawing.Imaging.BitmapData
        Dim byPixels() As Byte
        LockBitmap(bmBitmap, bmdBitmapData, byPixels)
        Dim byOriginalPixels() As Byte = CType(byPixels.Clone(), Byte())

        Dim iHorizontal As Integer
        Dim iVertical As Integer
        Dim iCount As Integer
        Dim iNewRedPos As Integer

        For iVertical = 0 To bmBitmap.Height - 1
            iNewRedPos = iVertical * bmdBitmapData.Stride
            For iHorizontal = 0 To bmBitmap.Width - 1

                If i_ComparePixelToSurroundings(byOriginalPixels, bmBitmap.Height, bmBitmap.Width, iHorizontal, iVertical) < iMinDifferenceToKeep Then
                    ' If not pixel is white - this is the operative part of the code!
                    For iCount = 0 To 2
                        byPixels(iNewRedPos) = 255
                        iNewRedPos += 1
                    Next iCount

                Else
                    iNewRedPos += 3
                End If
            Next iHorizontal
        Next iVertical

        UnlockBitmap(byPixels, bmdBitmapData, bmBitmap)

    End Sub

    Private Function i_ComparePixelToSurroundings(ByRef byPixBytes() As Byte, iHeight As Integer, iWidth As Integer, X As Integer, Y As Integer) As Integer

        ' Given an image array of colour bytes and a width and an X,Y point will answer the
        ' largest difference between that point and any other point in the surrounding eight pixels


        ' First get the current pixel's red value:
        Dim iNewRedPos As Integer
        Dim iXtest As Integer
        Dim iYtest As Integer
        Dim iNextRedPos As Integer
        Dim iMaxDif As Integer
        Dim iDif As Integer
        Dim iRed As Integer
        Dim iGreen As Integer
        Dim iBlue As Integer
        Dim iRedTest As Integer
        Dim iGreenTest As Integer
        Dim iBlueTest As Integer
        Dim iStartX As Integer
        Dim iEndX As Integer
        Dim iStartY As Integer
        Dim iEndY As Integer

        iNewRedPos = i_PixelRedPosition(iWidth, X, Y)
        iRed = byPixBytes(iNewRedPos)
        iGreen = byPixBytes(iNewRedPos + 1)
        iBlue = byPixBytes(iNewRedPos + 2)

        ' First look at a maximum of 3 by 3 pixels if possible unless at a border

        iStartX = X - 1
        If iStartX < 0 Then iStartX = 0
        iEndX = X + 1
        If iEndX > iWidth - 1 Then iEndX = iWidth - 1
        iStartY = Y - 1
        If iStartY < 0 Then iStartY = 0
        iEndY = Y + 1
        If iEndY > iHeight - 1 Then iEndY = iHeight - 1

        For iXtest = iStartX To iEndX
            For iYtest = iStartY To iEndY
                If Not (iXtest = X And iYtest = Y) Then
                    iNextRedPos = i_PixelRedPosition(iWidth, iXtest, iYtest)
                    iRedTest = byPixBytes(iNextRedPos)
                    iGreenTest = byPixBytes(iNextRedPos + 1)
                    iBlueTest = byPixBytes(iNextRedPos + 2)

                    iDif = Math.Abs(iRed - iRedTest)
                    If iDif > iMaxDif Then iMaxDif = iDif
                    iDif = Math.Abs(iGreen - iGreenTest)
                    If iDif > iMaxDif Then iMaxDif = iDif
                    iDif = Math.Abs(iBlue - iBlueTest)
                    If iDif > iMaxDif Then iMaxDif = iDif

                End If
            Next iYtest
        Next iXtest

        Return iMaxDif

    End Function

    Private Function i_PixelRedPosition(iWidth As Integer, X As Integer, Y As Integer) As Integer

        ' Given the dimentions of the image and an X Y return the bitmap Red Bit, Green bit is +1 and blue is +2
        ' Each row of 3 bytes a pixel is padded to a multiple of 4 bytes.

        i_PixelRedPosition = Y * ((3 * iWidth + 3) \ 4 * 4) + X * 3

    End Function

    Private Sub LockBitsInvertBitmap(ByRef bmBitmap As Bitmap)

        Dim bmdBitmapData As System.Drawing.Imaging.BitmapData
        Dim byPixels() As Byte
        LockBitmap(bmBitmap, bmdBitmapData, byPixels)

        Dim iHorizontal As Integer
        Dim iVertical As Integer
        Dim iCount As Integer
        Dim iNewRedPos As Integer

        For iVertical = 0 To bmBitmap.Height - 1
            iNewRedPos = iVertical * bmdBitmapData.Stride
            For iHorizontal = 0 To bmBitmap.Width - 1

                For iCount = 0 To 2
                    byPixels(iNewRedPos) = CByte(255 - byPixels(iNewRedPos))
                    iNewRedPos += 1
                Next iCount
            Next iHorizontal
        Next iVertical

        UnlockBitmap(byPixels, bmdBitmapData, bmBitmap)

    End Sub

    Private Function i_GetImgNumberFromText(ByRef sText As String) As Integer
        'PURPOSE: Given a text string find the number of the first occurence from it and return it.
        ' sText should be of form whatever 'Img 5,' whatever... where the words between Img and , must be numeric, spaces are allowed
        ' Returns -1 if there is not an 'Img ' in the text followed by a ',' with values between.
        ' returns -1 if Img was found but the text between Img and a comma is not numeric.

        Dim iPtr As Integer
        Dim iPtr2 As Integer
        Dim iVal As Integer

        iPtr = sText.IndexOf("Img ")
        If iPtr < 0 Then Return -1
        iPtr2 = sText.IndexOf(",", iPtr)
        If iPtr2 < 0 Then Return -1

        Try
            iVal = CInt(Val(sText.Substring(iPtr + 4, iPtr2 - iPtr - 4)))
        Catch ex As Exception
            Return -1
        End Try

        Return iVal
    End Function

    Private Function i_GetImageNumberFromText(ByRef sText As String) As Integer
        'PURPOSE: Given a text string find the number of the first occurence from it and return it.
        ' sText should be of form whatever 'Image number 5 (full list:' whatever... where the numbers have to follow Image number
        ' Returns -1 if there is not an 'Image number ' in the text followed by a space followed by (full list stopping them)
        ' If that didnt work tries again just for a comma stopping them
        ' returns -1 if Image number was found but the text between it and the end is not numeric.

        Dim iPtr As Integer
        Dim iPtr2 As Integer
        Dim iVal As Integer

        iPtr = sText.IndexOf("Image number ")
        If iPtr < 0 Then Return -1
        iPtr2 = sText.IndexOf(" (full list", iPtr)
        If iPtr2 < 0 Then
            iPtr2 = sText.IndexOf(",", iPtr)
            If iPtr2 < 0 Then Return -1
        End If

        Try
            iVal = CInt(Val(sText.Substring(iPtr + 13, iPtr2 - iPtr - 13)))
        Catch ex As Exception
            Return -1
        End Try

        Return iVal
    End Function

    Public Function i_MakeListOfImagesInTextFileForClassifications(ByRef sInputFile As String, ByRef sOutputFile As String) As Integer

        'PURPOSE: given an input file sImputfile that is a textfile with a .html extension that has been produced as
        'A report sent to output giving a summary and image results and outputs a single column text file with a
        'header row of Picture. Each line eg in both cases may look like
        '[-7controversies-]	1200px-Piltdown_outdated.jpg	7	<tweet URL>
        'or
        '1120118198231_pics/4734.jpg Links to piclogcapbeige2016-02-25-20-17-33 top200 2tweets.html

        Dim sOutputLine As String = ""
        Dim sLine As String
        Dim iTotalFound As Integer


        'Return number of images found and text file in format:
        '1120118198231_pics/4734.jpg Links to piclogcorcapbeige2016-02-25-20-17-33 top200 2tweets.html

        Dim objInput As New IO.StreamReader(sInputFile)
        Dim objOutput As New IO.StreamWriter(sOutputFile, False, System.Text.Encoding.UTF8)

        objOutput.WriteLine("Picture")

        sLine = objInput.ReadLine

        While Not sLine Is Nothing

            ' Each topic resets the last - so we keep them going until we find more than one pic reference.
            If sLine.IndexOf("<h2>") = 0 Then
                ' No carry
                If sOutputLine <> "" Then
                    objOutput.WriteLine(sOutputLine.Replace("] <a href=", "]" & vbTab & "<a href="))
                    iTotalFound += 1
                End If
                Try
                    sOutputLine = sLine.Substring(4, sLine.Length - 9)
                Catch ex As Exception
                    sOutputLine = sLine
                End Try
            Else

                If sOutputLine <> "" Then

                    If Not sLine = "<ul>" AndAlso Not sLine = "</ul>" AndAlso Not sLine.IndexOf("<p><img ") = 0 AndAlso Not sLine = "" AndAlso Not sLine.IndexOf("</body>") = 0 Then

                        Try
                            If sLine.IndexOf("<p>") = 0 Then
                                ' No carry
                            Else

                                ' Carry as concatenation

                                sOutputLine = sOutputLine & "|" & sLine.Substring(4, sLine.Length - 9)
                            End If

                        Catch ex As Exception
                            ' Carry as concatenation
                            sOutputLine = sOutputLine & "|" & sLine
                        End Try

                    End If
                End If
            End If

            sLine = objInput.ReadLine

        End While

        If sOutputLine <> "" Then
            objOutput.WriteLine(sOutputLine.Replace("] <a href=", "]" & vbTab & "<a href="))
            iTotalFound += 1
        End If

        objInput.Close()
        objOutput.Close()

        Return iTotalFound

    End Function

    ' ********** END OF FUNCTIONS TO MAKE PATTERN OUTPUT FROM IMAGES **********


End Module
