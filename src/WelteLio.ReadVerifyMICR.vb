' Reads the MICR line of the current working image (m_pWorkImage) through ZalleFenAPI and checks a
' hardware-supplied MICR string against that image through the ZalleFenVerify object m_AMPVerify.
' ReadMICR picks one of three paths: a camera or scanner read, a single upright read, or a second
' read on a prepared scratch copy whose character count is compared with the upright count.
' VerifyMICR loads three ampMICRINFO structures and the work image into m_AMPVerify, runs the
' verify, then reads the structures back. Both methods reset the skew and Done fields first, copy
' Skew, Done180 and DoneRepair from m_ampMICRInfo only when the return code is 0, and hand result
' strings back through ByRef parameters.
Partial Public Class WelteLio
    'Class members

#Region " MICR Properties "
    'MICR Properties
    Protected m_micr_dblSkew As Double
    ''' <summary>
    ''' Each Done field is reset to 0 at the start of ReadMICR and VerifyMICR. Done180 and
    ''' DoneRepair are copied from m_ampMICRInfo only after a call that returned 0.
    ''' </summary>
    Protected m_micr_nDone180 As Int32
    Protected m_micr_nDoneRepair As Int32
    ''' <summary>
    ''' Set to 1 by ReadMICR when the block that replaces m_pWorkImage with the read's output image
    ''' runs.
    ''' </summary>
    Protected m_micr_nDoneUpdate As Int32
    ''' <summary>
    ''' Set to 1 by ReadMICR when the upright result is kept, either because no software combo pass
    ''' is needed or because the upright count beats the second pass.
    ''' </summary>
    Protected m_micr_nDoneCombo As Int32

#End Region

#Region " Structure Properties "
    'Structure Properties for larger structures
    Protected m_ampMICRInfo As ZalleFenAPI.ampMICRINFO
    ''' <summary>
    ''' Holds the hardware MICR string given to VerifyMICR, and afterwards the hardware structure
    ''' returned by m_AMPVerify.
    ''' </summary>
    Protected m_ampMHI As ZalleFenAPI.ampMICRINFO
    ''' <summary>
    ''' Receives the verify read structure from m_AMPVerify. On a verify error its string is cleared
    ''' and lastchar is set to 0.
    ''' </summary>
    Protected m_ampMRI As ZalleFenAPI.ampMICRINFO
    ''' <summary>
    ''' Gets the application directory, the three structures and the work image before
    ''' amptpRunVerify is called.
    ''' </summary>
    Protected m_AMPVerify As ZalleFenVerify

#End Region

#Region " MICR Methods "
    'Method Declarations
    'Following base indices are followed by four elements each
    Protected Const MICR_XROI_INDEX As Int32 = 86
    ''' <summary>
    ''' ampReadMicr and the camera/scanner reads return the region in percent(86..89) as X, width, Y
    ''' and height. Right and bottom are built by adding, so percent(86)=100 and percent(87)=400
    ''' give left 100 and right 500.
    ''' </summary>
    Protected Const MICR_DXROI_INDEX As Int32 = 87
    Protected Const MICR_YROI_INDEX As Int32 = 88
    Protected Const MICR_DYROI_INDEX As Int32 = 89

    ''' <summary>
    ''' Returns 0 on success, 1 when there is no working image, or the nonzero code of the library
    ''' call that failed. pVal and nCount are always taken from m_ampMICRInfo, so on an early exit
    ''' they show whatever nInitMicrInfo left there.
    ''' </summary>
    Public Function ReadMICR( _
          ByRef pVal As String, _
          ByRef nCount As Int32) _
          As Int32

        '*******************************************************
        '* Declare local variables
        '*******************************************************
        'Declare required data types
        Dim nUpsideDownCharCount As Int32
        ' The upside-down counters are filled only by the second-pass read and are compared
        ' against the upright good count.
        Dim nUpsideDownWhiteCount As Int32
        Dim byChar As Byte
        Dim ampMICRInfoUpright As New ZalleFenAPI.ampMICRINFO
        Dim ampMICRInfoUpsideDown As New ZalleFenAPI.ampMICRINFO
        Dim nMICRCount As Int32
        Dim nRetVal As Int32
        Dim ampCamRes As New ZalleFenAPI.ampCameraRes
        Dim ampCamMult As New ZalleFenAPI.ampCameraRes2
        Dim i As Int32
        Dim nComboIncrement As Int32
        ' Image handles use zero to mean no image allocated. The cleanup branches test for zero
        ' before freeing and reset the handle to zero afterwards.
        Dim pWorkImage As IntPtr = 0
        Dim pScratchImage As IntPtr = 0
        Dim pRepairScratchImage As IntPtr = 0
        Dim MICRPrepInfo As New ZalleFenAPI.ampPrepInfo
        Dim MICROCRInfo As New ZalleFenAPI.ampOCRINFO

        'Declare scanner/camera required data types
        Dim nX As Int32
        Dim nY As Int32

        'Declare MICR page region data types
        Dim nPageLeft As Int32
        Dim nPageTop As Int32
        Dim nPageWidth As Int32
        Dim nPageHeight As Int32

        'Declare image metric required data types
        Dim nMaxHeight As Int32
        Dim nBitsPerPixel As Int32
        Dim nTop As Int32
        Dim nMaxWidth As Int32

        Dim nLeft As Int32
        Dim nWidth As Int32
        Dim nHeight As Int32

        '*******************************************************
        '* Initialize local variables
        '*******************************************************
        nMICRCount = 0
        nRetVal = 0
        ampCamRes.Initialize()
        ampCamMult.Initialize()

        '*******************************************************
        '* Clear additional needed properties
        '*******************************************************
        m_micr_dblSkew = 0.0
        m_micr_nDone180 = 0
        m_micr_nDoneRepair = 0
        m_micr_nDoneUpdate = 0
        m_micr_nDoneCombo = 0

        ' csCameraMode stays empty. csMICRMode and csReadMode are built only on the camera/scanner
        ' path.
        Dim csCameraMode As String = ""
        Dim csMICRMode As String = ""
        Dim csReadMode As String = ""
        ' Trace output is written only when m_nDebugTraceEnable is nonzero. The same check guards
        ' every DbgPrint in both methods.
        If Not (m_nDebugTraceEnable = 0) Then
            Call DbgPrint("You have called ReadMICR!" & vbCrLf)
        End If

        ' Reinitializes the stored result before any path runs, so a result from an earlier call
        ' is not carried into this one.
        nInitMicrInfo(m_ampMICRInfo)
        pScratchImage = 0
        ampMICRInfoUpright.Initialize()
        ampMICRInfoUpsideDown.Initialize()
        ampMICRInfoUpright.ZeroMemory()
        ampMICRInfoUpsideDown.ZeroMemory()
        ' The upside-down structure gets storage.dat from the application directory as its infile
        ' and an empty outfile. Later, nSetupMICRParam is called on this structure before it is
        ' read.
        StringToBytes(m_micr_szAppDirectory & "\storage.dat", ampMICRInfoUpsideDown.infile)
        StringToBytes("", ampMICRInfoUpsideDown.outfile)
        nRetVal = 0

        '*******************************************************
        '* Get an uncorrected copy of the working image
        '*******************************************************
        pWorkImage = m_pWorkImage

        '*******************************************************
        '* Check to see if a working image is present
        '*******************************************************
        If m_pWorkImage = 0 Then

            'Return failure code if no image is present
            nRetVal = 1
            ' A missing working image is reported as 1 and skips all reads.
            GoTo ExitTag

        Else
            '*******************************************************
            '* Do a special setup for the MICR params on the camera
            '* and scanner for all other modes the MICR params are 
            '* setup in the Points (drop down only)
            '*******************************************************
            Dim nDoComboInSoftware As Int32
            Dim nFrontMissingFlag As Int32
            Dim nImagePassed As Int32
            Dim nComboCharCount As Int32
            Dim nTotalUprightCharCount As Int32
            Dim nTotalUprightWhiteCount As Int32
            Dim nTotalUprightGoodCount As Int32

            ' TOTALGOODINIT is the upright good count that stays in effect when the single upright
            ' read is skipped. In that case the comparison with the second pass starts from this
            ' value.
            nTotalUprightGoodCount = TOTALGOODINIT
            nTotalUprightCharCount = 0
            nTotalUprightWhiteCount = 0
            nImagePassed = 0
            ' Starts at 1, which means a software combo (second pass) is needed. It is cleared by
            ' the camera/scanner path, or when the upright read is judged good enough.
            nDoComboInSoftware = 1
            nComboCharCount = 0

            '*******************************************************
            '* Is camera or scanner present
            '*******************************************************
            If (m_micr_nMICRScannerMode > 0) Or (m_micr_nMICRCameraMode > 0) Then

                '******************************************************
                '* Basically call AMPReadMICR a few times
                '*******************************************************
                'Copy shared params into MICR specific params
                Call nSetupMICRParam(ampMICRInfoUpright)

                'Create an empty work image
                nRetVal = ZalleFenAPI.ampCreateWorkImage(pScratchImage, 0, 0)
                If nRetVal = 0 Then

                    'Set camera or scanner specific parameters
                    csCameraMode = ""
                    ' The MinCon value set by nSetupMICRParam is turned into text and placed in
                    ' the read-mode string.
                    csMICRMode = ampMICRInfoUpright.MinCon.ToString
                    If m_micr_nMICRCameraMode > 0 Then

                        '*******************************************************
                        '* Set camera options
                        '*******************************************************
                        csReadMode = "CAM=" & csMICRMode
                        If m_micr_nDoImageUpdate > 0 Then
                            ' The two calls differ only in whether pScratchImage or 0 is passed as
                            ' the output image, depending on m_micr_nDoImageUpdate.
                            nRetVal = ZalleFenAPI.ampReadCameraEx( _
                                   pWorkImage, _
                                   0, _
                                   csReadMode, _
                                   csCameraMode, _
                                   pScratchImage, _
                                   0, _
                                   ampCamMult, _
                                   ampMICRInfoUpright, _
                                   0, _
                                   0)
                        Else
                            nRetVal = ZalleFenAPI.ampReadCameraEx( _
                                   pWorkImage, _
                                   0, _
                                   csReadMode, _
                                   csCameraMode, _
                                   0, _
                                   0, _
                                   ampCamMult, _
                                   ampMICRInfoUpright, _
                                   0, _
                                   0)
                        End If

                    ElseIf m_micr_nMICRScannerMode > 0 Then

                        '*******************************************************
                        '* Set scanner options
                        '*******************************************************
                        csReadMode = "Q=-1" & "M=" & csMICRMode
                        If m_micr_nDoImageUpdate > 0 Then
                            nRetVal = ZalleFenAPI.ampReadScannerForChecks( _
                                   pWorkImage, _
                                   0, _
                                   csReadMode, _
                                   csCameraMode, _
                                   pScratchImage, _
                                   0, _
                                   ampCamRes, _
                                   ampMICRInfoUpright)
                        Else
                            ' As on the camera path, the output image argument is 0 when image
                            ' update is off.
                            nRetVal = ZalleFenAPI.ampReadScannerForChecks( _
                                   pWorkImage, _
                                   0, _
                                   csReadMode, _
                                   csCameraMode, _
                                   0, _
                                   0, _
                                   ampCamRes, _
                                   ampMICRInfoUpright)
                        End If
                    End If

                    ' The region is taken from percent() only when the scratch image was created;
                    ' otherwise the region fields keep their previous values.
                    m_micr_nRegionLeft = ampMICRInfoUpright.percent(MICR_XROI_INDEX)
                    m_micr_nRegionRight = m_micr_nRegionLeft + ampMICRInfoUpright.percent(MICR_DXROI_INDEX)
                    m_micr_nRegionTop = ampMICRInfoUpright.percent(MICR_YROI_INDEX)
                    m_micr_nRegionBottom = m_micr_nRegionTop + ampMICRInfoUpright.percent(MICR_DYROI_INDEX)
                End If

                'Set additional parameters under these conditions
                If nRetVal = 0 Then
                    ' Writes a zero byte at lastchar to terminate the string. An index outside the
                    ' array is clamped to the last element, so lastchar -1 with a 100-byte array
                    ' writes at index 99.
                    i = ampMICRInfoUpright.lastchar
                    If i < 0 Or i >= ampMICRInfoUpright.resultchar.Length Then i = ampMICRInfoUpright.resultchar.Length - 1
                    ampMICRInfoUpright.resultchar(i) = 0

                    'MICR read successful
                    If m_micr_nMICRCameraMode > 0 Then
                        ' FRONTMISSING is read from whichever result structure the device call
                        ' filled: ampCamMult for the camera, ampCamRes for the scanner.
                        nFrontMissingFlag = ampCamMult.FRONTMISSING
                    Else
                        nFrontMissingFlag = ampCamRes.FRONTMISSING
                    End If

                    'Update the image
                    If (nFrontMissingFlag = 0) AndAlso (m_micr_nDoImageUpdate > 0) Then
                        ' The scratch image's bit depth decides what kind of work image is
                        ' recreated. The old work image is freed first, and then the scratch
                        ' contents are copied into the new one.
                        nRetVal = ZalleFenAPI.ampGetGrayImageMetrics(pScratchImage, nWidth, nHeight, nLeft, nTop, nMaxWidth, nMaxHeight, nBitsPerPixel)

                        If nRetVal = 0 Then nRetVal = ZalleFenAPI.ampFreeImage(m_pWorkImage)

                        If nRetVal = 0 Then
                            ' Depths below 8 get a bilevel work image. Any depth of 8 or more gets
                            ' a gray work image.
                            If (nBitsPerPixel < 8) Then
                                nRetVal = ZalleFenAPI.ampCreateWorkImage(m_pWorkImage, 0, 0)
                            Else
                                nRetVal = ZalleFenAPI.ampCreateGrayWorkImage(m_pWorkImage, 0, 0)
                            End If
                        End If

                        If nRetVal = 0 Then nRetVal = ZalleFenAPI.ampCopyImage(pScratchImage, m_pWorkImage)

                        'Set additional parameters under these conditions
                        nImagePassed = 0
                        m_micr_nDoneUpdate = 1
                    End If
                End If

                'Clean up memory
                If pScratchImage <> IntPtr.Zero Then
                    ' The scratch handle is freed whether or not the read succeeded.
                    ZalleFenAPI.ampFreeImage(pScratchImage)
                    pScratchImage = 0
                End If

                ' This path never runs the software combo. The upright structure is stored
                ' whatever nRetVal is, and the exit code reads Skew and the Done fields from it
                ' only when nRetVal is 0.
                nDoComboInSoftware = 0
                m_ampMICRInfo = ampMICRInfoUpright

            Else
                ' A single upright read is done only when combo is -1 and every OCR and CMC7
                ' option is off. Otherwise nDoComboInSoftware stays 1 and the upright good count
                ' stays at TOTALGOODINIT.
                If ((m_micr_nCombo = -1) And _
                    (m_micr_nMICROCRCode = 0) And _
                    (m_micr_nMICROCRAEnable = 0) And _
                    (m_micr_nMICROCRBEnable = 0) And _
                    (m_micr_nMICRCMC7Enable = 0)) Then

                    '******************************************************
                    '* Do a single read and return
                    '*******************************************************
                    'Copy shared params into MICR specific params
                    Call nSetupMICRParam(ampMICRInfoUpright)
                    ' With ReadPage 0, the image is cropped to its bottom part, read, and
                    ' uncropped again, and the region comes from percent(). Otherwise a full page
                    ' read returns the region as a rectangle.
                    If m_micr_nMICRReadPage = 0 Then
                        'Crop the bottom portion of the image
                        Call nBottomCrop(pWorkImage)

                        'Read MICR in upright orientation
                        nRetVal = ZalleFenAPI.ampReadMicr(pWorkImage, ampMICRInfoUpright)

                        'UnCrop the image
                        Call nBottomUnCrop(pWorkImage)
                        m_micr_nRegionLeft = ampMICRInfoUpright.percent(MICR_XROI_INDEX)
                        m_micr_nRegionRight = m_micr_nRegionLeft + ampMICRInfoUpright.percent(MICR_DXROI_INDEX)
                        m_micr_nRegionTop = ampMICRInfoUpright.percent(MICR_YROI_INDEX)
                        m_micr_nRegionBottom = m_micr_nRegionTop + ampMICRInfoUpright.percent(MICR_DYROI_INDEX)

                    Else
                        ' The page rectangle becomes the region: left 50 and width 600 give right
                        ' 650.
                        nRetVal = ZalleFenAPI.ampReadMicrPage(pWorkImage, ampMICRInfoUpright, nPageLeft, nPageTop, nPageWidth, nPageHeight)
                        m_micr_nRegionLeft = nPageLeft
                        m_micr_nRegionTop = nPageTop
                        m_micr_nRegionRight = nPageLeft + nPageWidth
                        m_micr_nRegionBottom = nPageTop + nPageHeight
                    End If

                    'Set additional parameters under these conditions
                    If nRetVal = 0 Then
                        i = ampMICRInfoUpright.lastchar
                        If i < 0 Or i >= ampMICRInfoUpright.resultchar.Length Then i = ampMICRInfoUpright.resultchar.Length - 1
                        ampMICRInfoUpright.resultchar(i) = 0
                        ' Counts bytes up to lastchar or the array length, whichever is smaller.
                        ' Bytes equal to 42 add to the white count, 32 is skipped, and anything
                        ' else adds to the character count. For the bytes 49,50,42,52,32,53 this
                        ' gives 4 characters and 1 white.
                        For nComboIncrement = 0 To Math.Min(ampMICRInfoUpright.lastchar, ampMICRInfoUpright.resultchar.Length) - 1
                            byChar = ampMICRInfoUpright.resultchar(nComboIncrement)
                            If byChar = 42 Then
                                nTotalUprightWhiteCount += 1
                            ElseIf byChar <> 32 Then
                                nTotalUprightCharCount += 1
                            End If
                        Next
                        ' Good count is characters minus whites, so the example gives 3. Whites
                        ' are subtracted even though they were never counted as characters.
                        nTotalUprightGoodCount = nTotalUprightCharCount - nTotalUprightWhiteCount
                        ' The second pass is skipped when the read found more than
                        ' m_micr_nComboChars characters with no whites. It is also skipped when
                        ' the read found nothing at all while filtering and rotation are both off.
                        ' With ComboChars 20, a read of 25 characters and 0 whites is kept as is.
                        If (nTotalUprightCharCount > m_micr_nComboChars And nTotalUprightWhiteCount = 0) Or _
                           (nTotalUprightCharCount = 0 And nTotalUprightWhiteCount = 0 And m_micr_nMICRFilterEnable = 0 And m_micr_nRotate = 0) Then
                            nDoComboInSoftware = 0
                        End If
                    End If
                End If

                '******************************************************
                '* Handle these conditions where nDoComboInSoftware has
                '* a specific condition
                '*******************************************************
                If nDoComboInSoftware = 0 Then
                    'Return the results from the read
                    m_ampMICRInfo = ampMICRInfoUpright
                    ' The upright result is returned directly and recorded as a combo decision.
                    m_micr_nDoneCombo = 1
                Else
                    If nDoComboInSoftware <> 0 Then

                        'Gather working image information for the next action
                        nRetVal = ZalleFenAPI.ampGetGrayImageMetrics(pWorkImage, nWidth, nHeight, nLeft, nTop, nMaxWidth, nMaxHeight, nBitsPerPixel)
                        If nRetVal = 0 Then
                            nRetVal = ZalleFenAPI.ampGetImageResolution(pWorkImage, nX, nY)
                        End If

                        'Scale image to at least 200 DPI (registering as if it was scaled to 200 DPI)
                        If nRetVal <> 0 Then
                            GoTo ExitTag
                        Else
                            ' The scratch image matches the source depth: 1 bit gives bilevel, up
                            ' to 8 bits gives gray, and anything deeper gives color.
                            If nBitsPerPixel = 1 Then
                                nRetVal = ZalleFenAPI.ampCreateWorkImage(pScratchImage, 0, 0)
                            ElseIf nBitsPerPixel <= 8 Then
                                nRetVal = ZalleFenAPI.ampCreateGrayWorkImage(pScratchImage, 0, 0)
                            Else
                                nRetVal = ZalleFenAPI.ampCreateColorWorkImage(pScratchImage, 0, 0, 0)
                            End If
                        End If
                        If nRetVal <> 0 Then
                            GoTo ExitTag
                        Else

                            ' Prescaling runs when m_micr_nMICRPrescale is set and the X
                            ' resolution nX is below 151. Bilevel images are doubled with
                            ' ampScaleImage, so 800x300 becomes 1600x600, and deeper images go
                            ' through ampGrayInterpolate.
                            If CBool(m_micr_nMICRPrescale And (nX < 151)) Then
                                'Use MICR repair to get the best images during the scale from the original
                                If (m_micr_nMICRImagePrep) Then
                                    ' With image prep on, the scaled copy goes into a second
                                    ' scratch image that feeds ampPrepMicr. That second image is
                                    ' freed after the prep and also when scaling fails.
                                    If (nBitsPerPixel = 1) Then
                                        nRetVal = ZalleFenAPI.ampCreateWorkImage(pRepairScratchImage, 0, 0)
                                    ElseIf (nBitsPerPixel <= 8) Then
                                        nRetVal = ZalleFenAPI.ampCreateGrayWorkImage(pRepairScratchImage, 0, 0)
                                    Else
                                        nRetVal = ZalleFenAPI.ampCreateColorWorkImage(pRepairScratchImage, 0, 0, 0)
                                    End If

                                    If nRetVal = 0 Then
                                        If nBitsPerPixel = 1 Then
                                            nRetVal = ZalleFenAPI.ampScaleImage(pWorkImage, pRepairScratchImage, 0, nWidth, 2 * nWidth, nHeight, 2 * nHeight)
                                        Else
                                            nRetVal = ZalleFenAPI.ampGrayInterpolate(pWorkImage, pRepairScratchImage)
                                        End If
                                    End If

                                    If nRetVal <> 0 Then
                                        ' The scratch image is freed below, under Clean up memory.
                                        Call ZalleFenAPI.ampFreeImage(pRepairScratchImage)
                                    Else
                                        ' nSetupMICRPrep must fill MICRPrepInfo before ampPrepMicr
                                        ' uses it. The prep writes into pScratchImage.
                                        Call nSetupMICRPrep(MICRPrepInfo)
                                        nRetVal = ZalleFenAPI.ampPrepMicr(pRepairScratchImage, pScratchImage, MICRPrepInfo)
                                        Call ZalleFenAPI.ampFreeImage(pRepairScratchImage)
                                    End If

                                    'Scale from the repaired image
                                ElseIf (nBitsPerPixel = 1) Then
                                    ' Without image prep, the scaling writes straight into
                                    ' pScratchImage.
                                    nRetVal = ZalleFenAPI.ampScaleImage(pWorkImage, pScratchImage, 0, nWidth, 2 * nWidth, nHeight, 2 * nHeight)
                                Else
                                    nRetVal = ZalleFenAPI.ampGrayInterpolate(pWorkImage, pScratchImage)
                                End If

                            Else
                                'Otherwise do the MICR prep now, free the input puts result in the output
                                If (m_micr_nMICRImagePrep) Then
                                    ' Without prescaling, the prep or a plain copy fills
                                    ' pScratchImage. All later second-pass steps therefore work on
                                    ' the scratch copy, not on m_pWorkImage.
                                    Call nSetupMICRPrep(MICRPrepInfo)
                                    nRetVal = ZalleFenAPI.ampPrepMicr(pWorkImage, pScratchImage, MICRPrepInfo)
                                Else
                                    'Otherwise copy the original image in the working image
                                    nRetVal = ZalleFenAPI.ampCopyImage(pWorkImage, pScratchImage)
                                End If

                            End If
                        End If
                    End If

                    'Clean up memory
                    If nRetVal <> 0 Then
                        ' If any creation, scaling, prep or copy step failed, the scratch image is
                        ' released and its error code is returned.
                        Call ZalleFenAPI.ampFreeImage(pScratchImage)
                        pScratchImage = 0
                        GoTo ExitTag
                    Else

                        '*******************************************************
                        '* Perform imaging on upsidedown path pScratchImage
                        '*******************************************************
                        'Do MICR Despeckling if requested
                        If (m_micr_nMICRFilterEnable <> 0) Then
                            ' Despeckling runs on the scratch copy with the configured filter type
                            ' and threshold. On failure the scratch image is freed and the method
                            ' exits.
                            nRetVal = nDespeckleImage(pScratchImage, m_micr_nMICRFilterType, m_micr_nMICRFilterThresh)
                            If nRetVal <> 0 Then
                                Call ZalleFenAPI.ampFreeImage(pScratchImage)
                                pScratchImage = 0
                                GoTo ExitTag
                            End If
                        End If

                        'MICR Read the image
                        Call nSetupMICRParam(ampMICRInfoUpsideDown)

                        ' Any OCR or CMC7 option sends the second pass through ampReadOCR. This
                        ' check comes before the ReadPage choice.
                        If (m_micr_nMICROCRCode > 0) Or _
                             (m_micr_nMICROCRAEnable <> 0) Or _
                             (m_micr_nMICROCRBEnable <> 0) Or _
                             (m_micr_nMICRCMC7Enable <> 0) Then

                            'Crop the bottom portion of the image so that OCR
                            'can be done faster
                            Call nBottomCrop(pScratchImage)

                            'Do OCR in upsidedown orientation
                            Call nSetupOCRParam(MICROCRInfo)
                            ' The OCR characters and lastchar are copied into the upside-down MICR
                            ' structure. Its route, account, amount and check strings are cleared,
                            ' and DoneRepair, Done180, Resolution and iFilter are set to 0,
                            ' because the OCR read does not set them.
                            nRetVal = ZalleFenAPI.ampReadOCR(pScratchImage, MICROCRInfo)

                            'Set ampMICRInfo fields based on OCR results
                            ampMICRInfoUpsideDown.resultchar = MICROCRInfo.resultchar
                            ampMICRInfoUpsideDown.lastchar = MICROCRInfo.lastchar
                            StringToBytes("", ampMICRInfoUpsideDown.route)
                            StringToBytes("", ampMICRInfoUpsideDown.account)
                            StringToBytes("", ampMICRInfoUpsideDown.amount)
                            StringToBytes("", ampMICRInfoUpsideDown.check)
                            'Default the following fields to 0
                            ampMICRInfoUpsideDown.DoneRepair = 0
                            ampMICRInfoUpsideDown.Done180 = 0
                            ampMICRInfoUpsideDown.Resolution = 0
                            ampMICRInfoUpsideDown.iFilter = 0

                            ' nSentinal is the OCR character count. A count of 0 sets the region
                            ' to all zeros.
                            Dim nSentinal As Int32
                            nSentinal = MICROCRInfo.lastchar
                            If (nSentinal = 0) Then
                                m_micr_nRegionLeft = 0
                                m_micr_nRegionTop = 0
                                m_micr_nRegionRight = 0
                                m_micr_nRegionBottom = 0
                            Else
                                'Calculate ROI params based on cropped image
                                i = 0
                                ' Left comes from the first character's x, and right is the last
                                ' character's x plus dx. Top and bottom start from the first
                                ' character, then widen over all characters: one box at y 10, dy
                                ' 20 and another at y 8, dy 25 give top 8 and bottom 33.
                                m_micr_nRegionLeft = MICROCRInfo.char_x(i)
                                i = nSentinal - 1
                                m_micr_nRegionRight = MICROCRInfo.char_x(i) + MICROCRInfo.char_dx(i)
                                i = 0
                                m_micr_nRegionTop = MICROCRInfo.char_y(i)
                                m_micr_nRegionBottom = MICROCRInfo.char_y(i) + MICROCRInfo.char_dy(i)
                                For i = 0 To nSentinal - 1
                                    If MICROCRInfo.char_y(i) < m_micr_nRegionTop Then
                                        m_micr_nRegionTop = MICROCRInfo.char_y(i)
                                    End If
                                    ' nFrontMissingFlag is reused here only to hold each
                                    ' character's bottom edge.
                                    nFrontMissingFlag = MICROCRInfo.char_y(i) + MICROCRInfo.char_dy(i)
                                    If nFrontMissingFlag > m_micr_nRegionBottom Then
                                        m_micr_nRegionBottom = nFrontMissingFlag
                                    End If
                                Next
                            End If

                            'Uncrop the bottom portion of the image
                            Call nBottomUnCrop(pScratchImage)

                        ElseIf m_micr_nMICRReadPage = 0 Then
                            'Crop the bottom portion of the image
                            Call nBottomCrop(pScratchImage)

                            'Read MICR in upsidedown orientation
                            nRetVal = ZalleFenAPI.ampReadMicr(pScratchImage, ampMICRInfoUpsideDown)

                            'UnCrop the image
                            Call nBottomUnCrop(pScratchImage)
                            ' Same percent() region layout as the upright read, taken from the
                            ' upside-down structure.
                            m_micr_nRegionLeft = ampMICRInfoUpsideDown.percent(MICR_XROI_INDEX)
                            m_micr_nRegionRight = m_micr_nRegionLeft + ampMICRInfoUpsideDown.percent(MICR_DXROI_INDEX)
                            m_micr_nRegionTop = ampMICRInfoUpsideDown.percent(MICR_YROI_INDEX)
                            m_micr_nRegionBottom = m_micr_nRegionTop + ampMICRInfoUpsideDown.percent(MICR_DYROI_INDEX)

                        Else
                            'Do a MICR full page read on the image
                            nRetVal = ZalleFenAPI.ampReadMicrPage(pScratchImage, ampMICRInfoUpsideDown, nPageLeft, nPageTop, nPageWidth, nPageHeight)
                            m_micr_nRegionLeft = nPageLeft
                            m_micr_nRegionTop = nPageTop
                            m_micr_nRegionRight = nPageLeft + nPageWidth
                            m_micr_nRegionBottom = nPageTop + nPageHeight
                        End If

                        'Set additional parameters under these conditions
                        If nRetVal = 0 Then
                            ' Terminates and counts the second-pass string the same way as the
                            ' upright one. The result is a good count of characters minus whites.
                            i = ampMICRInfoUpsideDown.lastchar
                            If i < 0 Or i >= ampMICRInfoUpsideDown.resultchar.Length Then i = ampMICRInfoUpsideDown.resultchar.Length - 1
                            ampMICRInfoUpsideDown.resultchar(i) = 0
                            nUpsideDownCharCount = 0
                            nUpsideDownWhiteCount = 0
                            For nComboIncrement = 0 To Math.Min(ampMICRInfoUpsideDown.lastchar, ampMICRInfoUpsideDown.resultchar.Length) - 1
                                byChar = ampMICRInfoUpsideDown.resultchar(nComboIncrement)
                                If byChar = 42 Then
                                    nUpsideDownWhiteCount += 1
                                ElseIf byChar <> 32 Then
                                    nUpsideDownCharCount += 1
                                End If
                            Next
                            nComboCharCount = nUpsideDownCharCount - nUpsideDownWhiteCount
                            ' Upright wins only when its good count is strictly greater, so a tie
                            ' of 10 and 10 returns the second pass and sets nImagePassed to 1.
                            ' When the upright read was skipped, the comparison is against
                            ' TOTALGOODINIT.
                            If nTotalUprightGoodCount > nComboCharCount Then
                                m_ampMICRInfo = ampMICRInfoUpright
                                nImagePassed = 0
                                m_micr_nDoneCombo = 1
                            Else
                                m_ampMICRInfo = ampMICRInfoUpsideDown
                                nImagePassed = 1
                            End If
                        Else
                            'Partial results are discarded as well
                            If nRetVal = 67 Then
                                Call ZalleFenAPI.ampFreeImage(pScratchImage)
                                pScratchImage = 0
                                GoTo ExitTag
                            End If
                            Call ZalleFenAPI.ampFreeImage(pScratchImage)
                            pScratchImage = 0
                            GoTo ExitTag
                        End If
                    End If

                    '*******************************************************
                    '* Ending condition for the function -- at this point
                    '* we have a valid working image and both passes have
                    '* been processed.
                    '*******************************************************
                    If Not (pScratchImage = 0) Then
                        'Are we changing the image?
                        If (m_micr_nDoImageUpdate > 0) And _
                        (nImagePassed > 0) Then
                            ' The work image is replaced with a copy of the scratch image only
                            ' when image update is on and the second pass won. A 1-bit scratch
                            ' gives a bilevel work image, and 8 bits or more give a gray one.
                            nRetVal = ZalleFenAPI.ampGetGrayImageMetrics(pScratchImage, nWidth, nHeight, nLeft, nTop, nMaxWidth, nMaxHeight, nBitsPerPixel)
                            If nRetVal = 0 Then nRetVal = ZalleFenAPI.ampFreeImage(m_pWorkImage)
                            If nRetVal = 0 Then
                                If nBitsPerPixel < 8 Then
                                    nRetVal = ZalleFenAPI.ampCreateWorkImage(m_pWorkImage, 0, 0)
                                Else
                                    nRetVal = ZalleFenAPI.ampCreateGrayWorkImage(m_pWorkImage, 0, 0)
                                End If
                            End If
                            If (nRetVal = 0) Then nRetVal = ZalleFenAPI.ampCopyImage(pScratchImage, m_pWorkImage)

                            'Set additional parameters under these conditions
                            nImagePassed = 0
                            m_micr_nDoneUpdate = 1
                        End If

                        'Get rid of other structures
                        Call ZalleFenAPI.ampFreeImage(pScratchImage)
                        ' The scratch handle is freed here on every route that reaches this point
                        ' with a scratch image.
                        pScratchImage = 0
                    End If
                End If
            End If
        End If

        '*******************************************************
        '* ExitTag Code
        '*******************************************************
ExitTag:
        ' Set function return value
        nMICRCount = nRetVal

        ' On success the skew and Done values come from the stored result; on failure they stay at
        ' the 0 set at entry.
        If CBool(nRetVal) Then
        Else
            m_micr_dblSkew = m_ampMICRInfo.Skew
            m_micr_nDone180 = m_ampMICRInfo.Done180
            m_micr_nDoneRepair = m_ampMICRInfo.DoneRepair
        End If

        '*******************************************************
        '* Set string values
        '*******************************************************
        If Not (m_nDebugTraceEnable = 0) Then
            Call DbgPrint("Post ReadMICR Parameters" & vbCrLf)
            Call DbgPrint("      MICR Results = " & BytesToString(m_ampMICRInfo.resultchar) & vbCrLf)
            Call DbgPrint("      DoneRepair = " & m_ampMICRInfo.DoneRepair.ToString & vbCrLf)
            Call DbgPrint("      Done180 = " & m_ampMICRInfo.Done180.ToString & vbCrLf)
            Call DbgPrint("      DoneCombo = " & m_micr_nDoneCombo.ToString & vbCrLf)
            Call DbgPrint("      DoneImageUpdate = " & m_micr_nDoneUpdate.ToString & vbCrLf)
            Call DbgPrint("      Skew = " & m_ampMICRInfo.Skew.ToString & vbCrLf)
        End If

        ' The result string and count are taken from m_ampMICRInfo on every exit, including
        ' failures.
        pVal = BytesToString(m_ampMICRInfo.resultchar)
        nCount = m_ampMICRInfo.lastchar
        Return nMICRCount

    End Function

    ''' <summary>
    ''' nMode 0 runs a MICR verify and 1 an IRD verify; a higher mode, or a hardware string of
    ''' MAXMICRLEN or more, returns 47 without verifying. Otherwise the return value is
    ''' amptpRunVerify's code, with 0 meaning success.
    ''' </summary>
    Public Function VerifyMICR( _
          ByVal nMode As Int32, _
          ByVal nHardwareCount As Int32, _
          ByVal pHardwareMICR As String, _
          ByRef pReadMICR As String, _
          ByRef nReadCount As Int32, _
          ByRef pVerifyMICR As String, _
          ByRef nVerifyCount As Int32) _
          As Int32

        '*******************************************************
        '* Declare local variables
        '*******************************************************
        'Declare ampVerify specific property types
        Dim nReturnValue As Int32 = 0
        Dim nCount As Int32

        'Get verify output properies
        Dim nVerifyStatus As Int32 = 0

        'Declare ampReadMICR specific property types
        Dim nComboCharacters As Int32 = 0
        Dim uprightCount As Int32 = 0
        Dim uprightWhiteCount As Int32 = 0
        Dim upsideDownCount As Int32 = 0
        Dim upsideDownWhiteCount As Int32 = 0
        Dim nFinalUprightCount As Int32 = 0
        Dim nFinalUpSideDownCount As Int32 = 0

        '*******************************************************
        '* Initialize local variables
        '*******************************************************
        nReturnValue = 0

        '*******************************************************
        '* Clear additional needed properties
        '*******************************************************
        m_micr_dblSkew = 0.0
        m_micr_nDone180 = 0
        m_micr_nDoneRepair = 0
        m_micr_nDoneUpdate = 0
        m_micr_nDoneCombo = 0
        ' All three structures are cleared so that no data from an earlier call reaches the
        ' verify.
        m_ampMICRInfo.ZeroMemory()
        m_ampMHI.ZeroMemory()
        m_ampMRI.ZeroMemory()

        If Not (m_nDebugTraceEnable = 0) Then
            Call DbgPrint("You have called VerifyMICR!" & vbCrLf)
            Call DbgPrint("      Input mode = " & nMode.ToString & vbCrLf)
            Call DbgPrint("      Hardware Count = " & nHardwareCount.ToString & vbCrLf)
        End If

        'Copy shared params into MICR specific params
        Call nSetupMICRParam(m_ampMICRInfo)

        'Copy shared ample params into ampVerify specific params
        m_AMPVerify.amptpSetAppDirectory(m_micr_szAppDirectory)

        'Make sure hardware input is not longer than allowed
        If nMode > 1 Or pHardwareMICR.Length >= MAXMICRLEN Then
            ' Rejected input skips the verify, and the error path below clears the read and verify
            ' strings.
            nReturnValue = 47
            GoTo VerifyEnding
        Else

            'Copy input data as hardware input data
            StringToBytes(pHardwareMICR, m_ampMHI.resultchar)
            ' lastchar is the string length, and a zero byte is written just after the string. The
            ' MAXMICRLEN check above keeps this index below MAXMICRLEN.
            m_ampMHI.lastchar = pHardwareMICR.Length
            m_ampMHI.resultchar(m_ampMHI.lastchar) = &H0S
            If Not (m_nDebugTraceEnable = 0) Then
                Call DbgPrint("      Hardware/937 Input = " & BytesToString(m_ampMHI.resultchar) & vbCrLf)
            End If

            'Setup verify input structures
            nVerifyStatus = 0
            nCount = 0

            '*******************************************************
            '* Set verify input structures
            '*******************************************************
            m_AMPVerify.amptpSetVerifyInfoStructure(m_ampMICRInfo)          'Set structure of type ampMICRINFO
            m_AMPVerify.amptpSetVerifyReadInfoStructure(m_ampMRI)           'Set structure of type ampMICRINFO
            m_AMPVerify.amptpSetVerifyHardwareInfoStructure(m_ampMHI)       'Set structure of type ampMICRINFO


            ' The verify reads from the current work image, matching the VPSOURCE_WORKIMAGE source
            ' passed to amptpRunVerify.
            m_AMPVerify.amptpSetInputWorkImage(m_pWorkImage)
            m_AMPVerify.amptpSetInputFilename("")                           'no filename has to be passed (70428)
            m_AMPVerify.amptpSetVerifyItemSeqNumber("")
            ' Image update and retry settings are passed on unchanged from the shared MICR
            ' properties.
            m_AMPVerify.amptpSetVerifyImageUpdate(m_micr_nDoImageUpdate)
            m_AMPVerify.amptpSetVerifyRetry(m_micr_nVerifyRetry)
            If Not (m_nDebugTraceEnable = 0) Then
                Call DbgPrint("      Image Update = " & m_micr_nDoImageUpdate.ToString & vbCrLf)
                Call DbgPrint("      Retry = " & m_micr_nVerifyRetry.ToString & vbCrLf)
            End If

            'Get verify output decision structure
            If Not (m_nDebugTraceEnable = 0) Then
                If nMode = 0 Then
                    Call DbgPrint("Performing MICR Verify " & vbCrLf)
                ElseIf nMode = 1 Then
                    Call DbgPrint("Performing IRD Verify " & vbCrLf)
                Else
                    Call DbgPrint("Performing Unknown Verify " & vbCrLf)
                End If
            End If

            ' The mode is shifted onto the verify modes, so 0 becomes VP_MICRVERIFYMODE and 1
            ' becomes VP_IRDVERIFYMODE.
            nReturnValue = m_AMPVerify.amptpRunVerify(nMode + ZalleFenVerify.VP_MICRVERIFYMODE, ZalleFenVerify.VPSOURCE_WORKIMAGE)
            If Not (m_nDebugTraceEnable = 0) Then
                Call DbgPrint("      Verify output status = " & nReturnValue.ToString & vbCrLf)
            End If
            If CBool(nReturnValue) Then GoTo VerifyEnding

            'Get verify output decision structure
            Call m_AMPVerify.amptpGetVerifyOpInfoStructure(m_ampMICRInfo)
            If Not (m_nDebugTraceEnable = 0) Then
                Call DbgPrint("      Retrieving verify results ... " & vbCrLf)
            End If

            'Get verify operation result according to type is done here
            Call m_AMPVerify.amptpGetVerifyOpReadInfoStructure(m_ampMRI)

            'Get verify output decision structure
            If Not (m_nDebugTraceEnable = 0) Then
                Call DbgPrint("      Retrieving hardware input ... " & vbCrLf)
            End If
            ' The hardware structure is read back last, after the decision and read structures.
            Call m_AMPVerify.amptpGetVerifyOpHardwareInfoStructure(m_ampMHI)

        End If

        '*******************************************************
        '* ExitTag Code
        '*******************************************************
VerifyEnding:
        ' Set function return value
        nCount = nReturnValue

        ' As in ReadMICR, skew and Done values are copied only when the verify returned 0.
        If CBool(nReturnValue) Then
        Else
            m_micr_dblSkew = m_ampMICRInfo.Skew
            m_micr_nDone180 = m_ampMICRInfo.Done180
            m_micr_nDoneRepair = m_ampMICRInfo.DoneRepair
        End If

        'MICRVerify - Default Case
        If nReturnValue = 0 Then
            'MICR
            uprightCount = 0
            uprightWhiteCount = 0
            upsideDownCount = 0
            upsideDownWhiteCount = 0
            nFinalUprightCount = 0
            nFinalUpSideDownCount = 0

            'IRD
            nComboCharacters = 0
        Else
            'MICRVerify - Error Case
            'MICR
            uprightCount = 0
            uprightWhiteCount = 0
            upsideDownCount = 0
            upsideDownWhiteCount = 0
            nFinalUpSideDownCount = 0
            nFinalUprightCount = 0

            'Cleanup not needed results
            StringToBytes("", m_ampMRI.resultchar)
            m_ampMRI.lastchar = 0
            StringToBytes("", m_ampMICRInfo.resultchar)
            m_ampMICRInfo.lastchar = 0
        End If


        '********************************************************
        '* Set string values
        '********************************************************
        If Not (m_nDebugTraceEnable = 0) Then
            Call DbgPrint("Post VerifyMICR Parameters" & vbCrLf)
            Call DbgPrint("      MICR Results = " & BytesToString(m_ampMICRInfo.resultchar) & vbCrLf)
            Call DbgPrint("      Hardware Input = " & BytesToString(m_ampMHI.resultchar) & vbCrLf)
            Call DbgPrint("      Verify Results = " & BytesToString(m_ampMRI.resultchar) & vbCrLf)
            Call DbgPrint("      DoneRepair = " & m_ampMICRInfo.DoneRepair.ToString & vbCrLf)
            Call DbgPrint("      Done180 = " & m_ampMICRInfo.Done180.ToString & vbCrLf)
            Call DbgPrint("      DoneCombo = " & m_micr_nDoneCombo.ToString & vbCrLf)
            Call DbgPrint("      DoneImageUpdate = " & m_micr_nDoneUpdate.ToString & vbCrLf)
            Call DbgPrint("      Skew = " & m_ampMICRInfo.Skew.ToString & vbCrLf)
        End If

        ' Read results come from the decision structure m_ampMICRInfo, and verify results from
        ' m_ampMRI.
        pReadMICR = BytesToString(m_ampMICRInfo.resultchar)
        nReadCount = m_ampMICRInfo.lastchar
        pVerifyMICR = BytesToString(m_ampMRI.resultchar)
        nVerifyCount = m_ampMRI.lastchar

        Return nReturnValue

    End Function

#End Region

End Class
