Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Partial Public Class WelteLio

    ' - coupon member variables

    ' ============================== Coupon methods ===========================

    ' ----------------------------- DetectCoupon --------------------------------
    '
    ' Detect and read coupon fields on the work image or input image.
    '
    ' Parameter information
    '
    '       nFrontInput -   [ in ] - Identifies the input image of the front of 
    '                               the coupon to be detected. A value of -1 specifies that
    '                               the work image is to be processed. A positive value is 
    '                               used to index into the input images array within the
    '                               Image Array Section
    '       nBackInput  -   [ in ] - Identifies the input image of the back of 
    '                               the coupon to be detected. A value of -1 specifies that
    '                               the back image is not provided. A positive value is 
    '                               used to index into the input images array within the
    '                               Image Array Section
    '       nForceResolution - [ in ] - specifies the force pitch to use for
    '                               the current detection process
    '       nFieldsCount  -  [ in ] - number of fields requiring detection, value specified
    '                               by this parameter determines which parameters participate
    '                               in the current detection call
    '       nDetected   -    [ ret ] - TRUE or FALSE, TRUE if coupon was detected and
    '                                 decoded
    '       nRotated180 -    [ ret ] - TRUE of FALSE, TRUE if coupon was detected as 
    '                                 rotated 180 degrees and the image was therefore
    '                                 remapped
    '       nSide       -    [ ret ] - 0 for FRONT, 1 for BACK, value is determined
    '                                  when part of the type of barcodes found
    '       nFieldType1 -    eFIELD_TYPE
    '       dwSymbologyMask1 - dwCODE_MASK - if specified returns the BarcodeFieldInfo  
    '                                        structure for each of the discovered fields  
    '                               for field 1 defined as one of the following symbology
    '                               type masks
    '       bChecksum1  -    T/F - if true check character will be processed
    '       nMinLength1 - minimum acceptable length of data field
    '                               for field 1
    '       nMaxLength1 - maximum acceptable length of data field
    '                               for field 1
    '       nFieldType2 -    eFIELD_TYPE
    '       dwSymbologyMask2 -  dwCODE_MASK
    '       bChecksum2 -    T/F - if true check character will be processed
    '       nMinLength2 - minimum acceptable length of data field
    '                               for field 2
    '       nMaxLength2 - maximum acceptable length of data field
    '                               for field 2
    '       nLengthField1 -   [ ret ] - The length of the first detected field 1 buffer
    '       nLengthField2 -   [ ret ] - The length of the first detected field 2 buffer
    '       pbyFieldResults1 - [ ret ] - The resulting decoded string data of the 
    '                                first field 1 discovered, for
    '                               now some field types will have syntax and values (MOLFile)
    '       pbyFieldResults2 - [ ret ] - The resulting decoded string data of the 
    '                                first field 2 discovered, for
    '                               now some field types will have syntax and values (MOLFile)
    '       nDx1        -   [ ret ] - Returns the symbology identifier
    '       nDy1        -   [ ret ] - Returns the checksum type
    '       nX1         -   [ ret ] - Returns the location of the barcode
    '       nY1         -   [ ret ] - Returns the location of the barcode
    '       nDx2        -   [ ret ] - Returns the symbology identifier
    '       nDy2        -   [ ret ] - Returns the checksum type
    '       nX2         -   [ ret ] - Returns the location of the barcode
    '       nY2         -   [ ret ] - Returns the location of the barcode
    '   
    '
    ' Return Code
    '
    '       Value according to the macro choice.
    '
    ' Special Notes
    '       The pnDetected, pnRotated180, pnSide, the nLengthField1 and nLengthField2
    '       parameters pbyFieldResults1 and pbyFieldResults2 are the outputs returning
    '       the value of the detection test.
    '
    '---------------------------------------------------------------------------

    Public Function DetectCoupon(ByVal nFrontInput As Integer, ByVal nBackInput As Integer, _
                                   ByVal nForceResolution As Integer, _
                                   ByVal nFieldsCount As Integer, _
                                   ByRef pnDetected As Integer, ByRef pnRotated180 As Integer, _
                                   ByRef pnSide As Integer, _
                                   ByVal nFieldType1 As Integer, _
                                   ByVal dwSymbologyMask1 As Integer, _
                                   ByVal bChecksum1 As Integer, _
                                   ByVal nMinLength1 As Integer, _
                                   ByVal nMaxLength1 As Integer, _
                                   ByVal nFieldType2 As Integer, _
                                   ByVal dwSymbologyMask2 As Integer, _
                                   ByVal bCheckSum2 As Integer, _
                                   ByVal nMinLength2 As Integer, _
                                   ByVal nMaxLength2 As Integer, _
                                   ByRef pnLengthField1 As Integer, _
                                   ByRef pnLengthField2 As Integer, _
                                   ByRef pbyFieldResults1() As Byte, _
                                   ByRef pbyFieldResults2() As Byte, _
                                   ByRef pnDx1 As Integer, _
                                   ByRef pnDy1 As Integer, _
                                   ByRef pnX1 As Integer, _
                                   ByRef pnY1 As Integer, _
                                   ByRef pnDx2 As Integer, _
                                   ByRef pnDy2 As Integer, _
                                   ByRef pnX2 As Integer, _
                                   ByRef pnY2 As Integer) As Integer


        ' Declare function local variables
        Dim nStatus As Integer

        ' Temporary variables
        Dim pWork As IntPtr
        ' The back image pointer, the second argument to the library. IntPtr.Zero tells the
        ' library that no back image is provided.
        Dim pBack As IntPtr

        ' initialize function local variables
        nStatus = 0

        pWork = IntPtr.Zero
        pBack = IntPtr.Zero

        ' Dump pre-call parameter values to the trace file

        If m_nDebugTraceEnable Then
            DbgPrint("You have called DetectCoupon!" & vbCrLf)

            DbgPrint("      Front Input Image = " & nFrontInput.ToString & vbCrLf)
            DbgPrint("      Back Input Image = " & nBackInput.ToString & vbCrLf)
            DbgPrint("      Fields Count = " & nFieldsCount.ToString & vbCrLf)

        End If

        If nFrontInput = -1 Then               ' -1 specifies use of work image
            pWork = m_pWorkImage
        ElseIf nFrontInput >= 0 And nFrontInput <= 9 Then ' otherwise specifies index into array
            ' Only indices 0 through 9 are accepted. Anything outside that range, other than -1,
            ' throws below before the library is called.
            pWork = m_pImageArray(nFrontInput)
        Else
            If m_nDebugTraceEnable Then
                DbgPrint("      Error - Illegal front input buffer. " & vbCrLf)
            End If

            ' Throwing here happens before the library call, so none of the ByRef outputs are
            ' touched.
            Throw New System.Exception _
                            ("ampImage: DetectCoupon - illegal front input buffer.")
        End If

        If nBackInput = -1 Then               ' -1 specifies no back image
            ' -1 for the back input is not an error. It passes IntPtr.Zero so the library works on
            ' the front image alone.
            pBack = IntPtr.Zero
        ElseIf nBackInput >= 0 And nBackInput <= 9 Then ' otherwise specifies index into array
            pBack = m_pImageArray(nBackInput)
        Else
            If m_nDebugTraceEnable Then
                DbgPrint("      Error - Illegal back input buffer. " & vbCrLf)
            End If

            Throw New System.Exception _
                            ("ampImage: DetectCoupon - illegal back input buffer.")
        End If

        ' Call the library
        nStatus = ZalleFenAPI.ampDetectCoupon(pWork, pBack, nForceResolution, _
                                         nFieldsCount, _
                                         pnDetected, pnRotated180, pnSide, _
                                         nFieldType1, _
                                         dwSymbologyMask1, _
                                         bChecksum1, _
                                         nMinLength1, _
                                         nMaxLength1, _
                                         nFieldType2, _
                                         dwSymbologyMask2, _
                                         bCheckSum2, _
                                         nMinLength2, _
                                         nMaxLength2, _
                                         pnLengthField1, pnLengthField2, _
                                         pbyFieldResults1, pbyFieldResults2, _
                                         pnDx1, pnDy1, _
                                         pnX1, pnY1, pnDx2, pnDy2, pnX2, pnY2)

        ' Dump post-call parameter values to the trace file
        If m_nDebugTraceEnable Then
            ' The post-call trace runs whatever the status. The result arrays are dumped through
            ' BytesToString even when nothing was detected.
            DbgPrint("Post DetectCoupon Parameters" & vbCrLf)
            DbgPrint("      Status = " & nStatus.ToString & vbCrLf)
            DbgPrint("      nDetected = " & pnDetected.ToString & vbCrLf)
            DbgPrint("      nRotated180 = " & pnRotated180.ToString & vbCrLf)
            DbgPrint("      nSide = " & pnSide.ToString & vbCrLf)
            DbgPrint("      nLengthField1 = " & pnLengthField1.ToString & vbCrLf)
            DbgPrint("      nLengthField2 = " & pnLengthField2.ToString & vbCrLf)
            DbgPrint("      Results1 = " & BytesToString(pbyFieldResults1) & vbCrLf)
            DbgPrint("      Results2 = " & BytesToString(pbyFieldResults2) & vbCrLf)
        End If

        ' The library status is returned as is. A nonzero status does not throw, so the caller
        ' must check it before trusting the outputs.
        Return nStatus

    End Function

    ' ----------------------------- GetRunsInfo --------------------------------
    '
    ' Accumulate the run width values between the parameters.
    '
    ' Parameter information
    '
    '       nMinWidth - [ in ] -     Minimum width of runs to evaluate and accumulate
    '       nMaxWidth - [ in ] -     Maximum width of runs to evaluate and accumulate
    '       nTotalBlackPixels -  [ ret ] - Total number of black pixels accumulated
    '                                       (based on all runs)
    '       nTotalBlackRuns -  [ ret ] - Total number of black runs accumulated
    '                                       (based on all runs)
    ' Return Code
    '
    '       Value according to the macro choice.
    '
    ' Special Notes
    '       The nMinWidth, nMaxWidth input parameters should be the same as used in
    '       the run length algorithm....the algorithm that produces histograms used
    '       by various analysis functions within the application, one such example is:
    '       DeterminePerfBox
    '
    '---------------------------------------------------------------------------

    Public Function GetRunsInfo(ByVal nMinWidth As Integer, _
                                ByVal nMaxWidth As Integer, _
                                ByRef nTotalBlackPixels As Integer, _
                                ByRef nTotalBlackRuns As Integer) As Integer

        Dim nStatus As Integer

        Dim work_nMaxHeight As Integer
        Dim work_nImageWidth As Integer
        Dim work_nImageHeight As Integer
        Dim work_nLeft As Integer
        Dim work_nTop As Integer
        Dim work_nMaxWidth As Integer
        Dim work_nBitDepth As Integer

        If m_nDebugTraceEnable Then
            DbgPrint("You have called GetRunsInfo!" & vbCrLf)

            DbgPrint("      Minimum Run Width = " & nMinWidth.ToString & vbCrLf)
            DbgPrint("      Maximum Run Width = " & nMaxWidth.ToString & vbCrLf)

        End If

        Dim stRunsInfo As ZalleFenAPI.ampRUNSINFO

        stRunsInfo.nMinWidth = nMinWidth
        stRunsInfo.nMaxWidth = nMaxWidth
        ' The caller's current totals are copied in as starting values. They are written back at
        ' the end, so on failure the caller gets the struct's values, which are these seeds unless
        ' the library changed them.
        stRunsInfo.nTotalBlackPixels = nTotalBlackPixels
        stRunsInfo.nTotalBlackRuns = nTotalBlackRuns

        Dim pWork As IntPtr

        pWork = m_pWorkImage
        ' With no work image this returns 1 without tracing the result. Both ByRef totals are left
        ' exactly as the caller passed them.
        If pWork = IntPtr.Zero Then
            GetRunsInfo = 1
            Exit Function
        End If

        ' get the image metrics
        nStatus = ZalleFenAPI.ampGetGrayImageMetrics(pWork, work_nImageWidth, _
                                                work_nImageHeight, _
                                                work_nLeft, work_nTop, _
                                                work_nMaxWidth, _
                                                work_nMaxHeight, work_nBitDepth)

        Dim pTempGrayImage As IntPtr
        Dim pTempBilevelImage As IntPtr

        ' Depths below 8 are analysed directly. Depths of 8 and above are treated as grayscale
        ' and go through a temporary copy. If the metrics call fails, its status is overwritten
        ' below and work_nBitDepth stays 0, so the direct path is taken.
        If work_nBitDepth < 8 Then
            ' -----
            ' Original process the image
            '       convert only if grayscale by thresholding (flags = 7, default)
            '       and change point forcing
            ' -----
            nStatus = ZalleFenAPI.ampGetRunsInfo(pWork, stRunsInfo)
        Else
            ' -----
            ' Make temporary bilevel and grayscale copy of the work image
            ' -----
            If m_nDebugTraceEnable Then
                DbgPrint("GetRunsInfo: source image grayscale." & vbCrLf)
            End If

            ' create bilevel image
            ' Failure here throws at once. Nothing has been allocated yet, so there is nothing to
            ' free.
            nStatus = ZalleFenAPI.ampCreateWorkImage(pTempBilevelImage, 0, 0)
            If nStatus Then
                Throw New System.Exception("GetRunsInfo - unable to create temp bilevel image")
            End If

            ' create grayscale image
            nStatus = ZalleFenAPI.ampCreateGrayWorkImage(pTempGrayImage, 0, 0)
            If nStatus Then
                ' The bilevel image already exists, so it is freed before throwing. Otherwise it
                ' would be lost.
                ZalleFenAPI.ampFreeImage(pTempBilevelImage)
                Throw New System.Exception("GetRunsInfo - unable to create temp grayscale image")
            End If

            ' copy work image to grayscale
            nStatus = ZalleFenAPI.ampCopyImage(m_pWorkImage, pTempGrayImage)
            ' Each step runs only if the previous one returned 0. The first nonzero status is kept
            ' and returned, and the later steps are skipped.
            If nStatus = 0 Then

                ' threshold into bilevel, with the default thresholding noted for the direct path
                nStatus = ZalleFenAPI.ampGreyImageProcess(pTempGrayImage, _
                                                    ampGrayFlags.ampGrayConvertEnhancedThreshold)
                If nStatus = 0 Then

                    ' convert to bilevel image
                    nStatus = ZalleFenAPI.ampConvertImage(pTempGrayImage, _
                                            pTempBilevelImage, _
                                              0, 0)
                    If nStatus = 0 Then

                        ' force change point
                        nStatus = ZalleFenAPI.ampForceToChangePoint(pTempBilevelImage)
                    End If
                End If
            End If

            ' run lengths analysis
            If nStatus = 0 Then
                ' Run analysis uses the thresholded bilevel copy, never the grayscale work image
                ' itself.
                nStatus = ZalleFenAPI.ampGetRunsInfo(pTempBilevelImage, stRunsInfo)
            End If

            ' free images
            ZalleFenAPI.ampFreeImage(pTempBilevelImage)
            ' Both temporary images are freed on every path past their creation, including failed
            ' conversion steps. The work image itself is never modified by this branch.
            ZalleFenAPI.ampFreeImage(pTempGrayImage)

        End If


        ' store the total black pixels and total black runs parameters
        nTotalBlackPixels = stRunsInfo.nTotalBlackPixels
        ' These are written back even when nStatus is nonzero.
        nTotalBlackRuns = stRunsInfo.nTotalBlackRuns

        ' Dump post-call parameter values to the trace file
        If m_nDebugTraceEnable Then
            DbgPrint("Post GetRunsInfo Parameters" & vbCrLf)
            DbgPrint("      Status = " & nStatus.ToString & vbCrLf)

            ' int parameters
            DbgPrint("      Minimum Run Width = " & nMinWidth.ToString & vbCrLf)
            DbgPrint("      Maximum Run Width = " & nMaxWidth.ToString & vbCrLf)
            DbgPrint("      Total Black Pixels = " & nTotalBlackPixels.ToString & vbCrLf)
            DbgPrint("      Total Black Runs = " & nTotalBlackRuns.ToString & vbCrLf)

        End If
        ' On the grayscale path this is the status of the first failing step, or of the run
        ' analysis if all steps succeeded.
        Return nStatus

    End Function

    ' Module Level Variables Used To Store Results Of Quality Algorithm ---

    ' ----------------------------- CheckImageQuality --------------------------------
    '
    ' Determine an approximate and qualitative value for the checked image.
    ' This value is used to indicate that an image is of sufficient quality
    ' to be used within current transaction or business rules.
    '
    ' Parameter information
    '
    '       nFrontInput  - [ in ]    The index or location of the input image.
    '       nCornerSampleXSize - IN - specifies the horizontal size of a corner
    '                               sample to be used for content detection
    '       nCornerSampleYSize - IN - specifies the vertical size of a corner
    '                               sample to be used for content detection
    '       nBlackBorders - IN - specifies the number of black lines to use for
    '                               border detection, corners are different than
    '                               edges
    '       nStreakDensity - IN - specifies the maximum pixel count in a row for
    '                               a streak, this value is specified as thousandths
    '                               of the total row count
    '       nSpeckleWidth - IN - specifies the width of the maximum noise speckle
    '                               allowable, speckles greater than this size
    '                               will cause detection error, specified in pixels
    '       nSpeckleHeight - IN - specifies the height of the maximum noise speckle
    '                               allowable, speckles greater than this size
    '                               will cause detection error, specified in pixels
    '       QInfo        - [ret]  IN/OUT structure containing detection specifiers
    '                               (IN) and detection results (OUT)
    '
    '       NOTE: Using -1 for the input index specifies the work image.
    '
    ' Return Code
    '
    '       Value according to the macro choice.
    '
    '---------------------------------------------------------------------------

    Public Function CheckImageQuality(ByVal nFrontInput As Integer, _
                        ByVal nCornerSampleXSize As Integer, _
                        ByVal nCornerSampleYSize As Integer, _
                        ByVal nBlackBorders As Integer, _
                        ByVal nStreakDensity As Integer, _
                        ByVal nSpeckleWidth As Integer, _
                        ByVal nSpeckleHeight As Integer, _
                        ByRef QInfo As ZalleFenAPI.ampQUALITYINFO) As Integer

        Dim nStatus As Integer
        Dim nReturn As Integer
        Dim pWork As IntPtr

        ' Temporary variables

        Dim nTempValue As Integer

        nStatus = 0
        nReturn = 0
        pWork = IntPtr.Zero

        ' Dump pre-call parameter values to the trace file

        If m_nDebugTraceEnable Then
            DbgPrint("You have called CheckImageQuality!" & vbCrLf)
            DbgPrint("      Front Input Image = " & nFrontInput.ToString & vbCrLf)
            DbgPrint("      Corner Sample X Size = " & nCornerSampleXSize.ToString & vbCrLf)
            DbgPrint("      Corner Sample Y Size = " & nCornerSampleYSize.ToString & vbCrLf)
            DbgPrint("      Black Borders = " & nBlackBorders.ToString & vbCrLf)
            DbgPrint("      Streak Density = " & nStreakDensity.ToString & vbCrLf)
            DbgPrint("      Speckle Width = " & nSpeckleWidth.ToString & vbCrLf)
            DbgPrint("      Speckle Height = " & nSpeckleHeight.ToString & vbCrLf)
        End If

        ' Dump pre-call parameter values to the trace file
        If m_nDebugTraceEnable Then
            DbgPrint("You have called CheckImageQuality!" & vbCrLf)
        End If

        ' Initialize output data in the returned object

        QInfo.ZeroMemory()

        ' handle default parameter values

        nTempValue = nCornerSampleXSize
        ' Only negative values select the default. Zero is passed through as zero, so a caller
        ' cannot use 0 to mean "default" for any of these six settings.
        If nTempValue < 0 Then nTempValue = 25
        QInfo.nCornerSampleXSize = nTempValue

        nTempValue = nCornerSampleYSize
        If nTempValue < 0 Then nTempValue = 25
        QInfo.nCornerSampleYSize = nTempValue

        nTempValue = nBlackBorders
        If nTempValue < 0 Then nTempValue = 1
        QInfo.nBlackBorders = nTempValue

        nTempValue = nStreakDensity
        ' The streak density is in thousandths, so the default of 990 is 99 percent. For a row
        ' count of 2000 that is 1980 pixels.
        If nTempValue < 0 Then nTempValue = 990
        QInfo.nStreakDensity = nTempValue

        nTempValue = nSpeckleWidth
        If nTempValue < 0 Then nTempValue = 3
        ' The speckle width goes into the nXPixelSize field, and the same field is read back after
        ' the call as the image width. The library overwrites the input with the result, so the
        ' caller sees the width there, not the speckle limit.
        QInfo.nXPixelSize = nTempValue

        nTempValue = nSpeckleHeight
        If nTempValue < 0 Then nTempValue = 3
        QInfo.nYPixelSize = nTempValue

        nReturn = 0

        If nFrontInput = -1 Then               ' -1 specifies use of work image
            pWork = m_pWorkImage
        ElseIf nFrontInput >= 0 And nFrontInput <= 9 Then ' otherwise specifies index into array
            ' The same 0 through 9 range and -1 rule as DetectCoupon apply here.
            pWork = m_pImageArray(nFrontInput)
        Else
            If m_nDebugTraceEnable Then
                DbgPrint("      Error - Illegal front input buffer. " & vbCrLf)
            End If

            ' QInfo has already been zeroed and filled with defaults at this point, so the
            ' caller's structure is changed even though this throws.
            Throw New System.Exception _
                            ("ampImage: CheckImageQuality - illegal front input buffer.")
        End If

        ' QInfo is both input and output. The library reads the settings filled in above and
        ' writes the measurements into the same structure.
        nReturn = ZalleFenAPI.ampCheckImageQuality(pWork, QInfo)

        ' Save/Use the image quality algorithm results -----

        If nReturn = 0 Then

            ' These cached members change only when the library returns 0. On 67 or any other
            ' nonzero result, they keep the values from the last successful call, while QInfo
            ' holds whatever the failed call left in it.
            m_qual_nXPixelSize = QInfo.nXPixelSize
            m_qual_nYPixelSize = QInfo.nYPixelSize
            m_qual_nXRes = QInfo.nXRes
            m_qual_nYRes = QInfo.nYRes
            m_qual_dwTotalG4Length = QInfo.dwTotalG4Length
            m_qual_dblTotalSkew = QInfo.dblTotalSkew
            m_qual_dwSpeckleCount = QInfo.dwSpeckleCount
            m_qual_dwStreakCount = QInfo.dwStreakCount
            m_qual_dwPeakRunLength = QInfo.dwPeakRunLength
            m_qual_dblAvgRunLength = QInfo.dblAvgRunLength
            m_qual_dblBlackDensity = QInfo.dblBlackDensity

        ElseIf nReturn = 67 Then

        Else
            ' Fall thru ... --- other results are returned to the caller
        End If

        nStatus = nReturn

        ' Dump post-call parameter values to the trace file
        If m_nDebugTraceEnable Then
            DbgPrint("Post CheckImageQuality Parameters" & vbCrLf)
            DbgPrint("        Result = " & nReturn.ToString & vbCrLf)

            ' After the call, nXPixelSize and nYPixelSize hold the image size, which is why they
            ' are labelled width and height here.
            DbgPrint("        Image Width = " & QInfo.nXPixelSize.ToString & vbCrLf)
            DbgPrint("        Image Height = " & QInfo.nYPixelSize.ToString & vbCrLf)
            DbgPrint("        Image X Resolution = " & QInfo.nXRes.ToString & vbCrLf)
            DbgPrint("        Image Y Resolution = " & QInfo.nYRes.ToString & vbCrLf)
            DbgPrint("        Compressed G4 Size = " & QInfo.dwTotalG4Length.ToString & vbCrLf)
            DbgPrint("        Image Skew = " & QInfo.dblTotalSkew.ToString & vbCrLf)
            DbgPrint("        Speckle Count = " & QInfo.dwSpeckleCount.ToString & vbCrLf)
            DbgPrint("        Streak Count = " & QInfo.dwStreakCount.ToString & vbCrLf)
            DbgPrint("        Dominant Run = " & QInfo.dwPeakRunLength.ToString & vbCrLf)
            DbgPrint("        Average Run = " & QInfo.dblAvgRunLength.ToString & vbCrLf)
            DbgPrint("        Average Density = " & QInfo.dblBlackDensity.ToString & vbCrLf)
        End If

        ' The library result is returned unchanged, including 67. Nonzero results are not turned
        ' into exceptions.
        Return nStatus

    End Function

End Class
