Partial Public Class WelteLio

    ' Parameters for the MICR reading and repair routines

    ' Important outputs from the CAR function for reading the amount
    Protected m_remitAmount_szValue As String ' amount (current best interpretation)

    ' Important outputs from the CAR function for reading the date
    Protected m_remitDate_szValue As String ' date (current best interpretation)

    ' Important outputs from the CAR function for reading the check number
    Protected m_remitNumber_szValue As String ' check number (current best interpretation)

    ' Optional rectangle containing the various read regions

    ' Parameters for the MICR and remit reading and repair routines
    ' This is connected with the storage.dat version for locating remit zones on checks

    '''*******************************************************************
    ''' $Description
    '''   Return MICR and remit check information from the current image
    '''   
    ''' $Parameters
    '''   pMicr   = returned MICR information from the image if available
    '''   nMicrCount = number of bytes in pMicr
    '''   pAmount = returned amount from the cash in remit region
    '''   nAmountCount = number of bytes in pAmount
    '''   pDate  = returned date from the cash in remit region
    '''   nDateCount = number of bytes in date
    '''   pCheckNumber  = returned number of the check from the check number region
    '''   nCheckNumberCount = number of bytes in pCheckNumber
    ''' 
    ''' $Remarks
    '''   This is going to read all of the MICR information and the remit information from the current
    '''   image. 
    '''
    ''' $See Also
    '''   Call ReadMICR, Call ReadCAR, Call GetImageStatistics, Call SetImages
    ''' 
    ''' $Returns
    '''   ZALLEFEN_SUCCESS = successful function
    '''   Other               = Fail (return code from the ReadMICRRemit call)
    ''' 
    '''*******************************************************************
    Public Function ReadMICRRemit(ByRef pMicr As String, ByRef nMicrCount As Integer, ByRef pAmount As String, ByRef nAmountCount As Integer, ByRef pDate As String, ByRef nDateCount As Integer, ByRef pCheckNumber As String, ByRef nCheckNumberCount As Integer) As Integer
        Dim pWorkImage As IntPtr
        Dim nImageWidth As Integer
        Dim nImageHeight As Integer
        Dim nBitDepth As Integer
        Dim nHorzRes, nVertRes As Integer
        Dim nImageLeftOffset As Integer
        Dim nImageTopOffset As Integer
        Dim nMaximumWorkWidth As Integer
        Dim nMaximumWorkHeight As Integer
        Dim nRemitRegionLeft As Integer
        Dim nRemitRegionTop As Integer
        Dim nRemitRegionRight As Integer
        Dim nRemitRegionBottom As Integer
        Dim nDidPrescaleImage As Integer

        Dim pWorkImage2 As IntPtr
        Dim pScaleImage As IntPtr
        Dim nBitDepth2 As Integer
        Dim nCurrentWorkWidth2 As Integer
        Dim nCurrentWorkHeight2 As Integer
        Dim nCurrentImageBPP2 As Integer

        Dim szAppDirectory As String
        Dim micrInfo As ZalleFenAPI.ampMICRINFO
        Dim nRetCode As Integer
        Dim prepInfo As ZalleFenAPI.ampPrepInfo
        Dim carInfo As ZalleFenAPI.ampCARINFO
        Dim nLength As Integer
        Dim i As Integer

        ' Initialize some stuff
        micrInfo = New ZalleFenAPI.ampMICRINFO
        prepInfo = New ZalleFenAPI.ampPrepInfo
        carInfo = New ZalleFenAPI.ampCARINFO
        carInfo.Initialize()

        ' Initialize the region information to nothing
        nRemitRegionLeft = 0
        nRemitRegionTop = 0
        nRemitRegionRight = 0
        nRemitRegionBottom = 0
        nDidPrescaleImage = 0

        ' Overall values of the MICR region on the check
        m_micr_nRegionLeft = 0
        m_micr_nRegionTop = 0
        m_micr_nRegionRight = 0
        m_micr_nRegionBottom = 0

        ' some private or protected globals are set by the evaluation routine
        m_micr_dblSkew = 0.0
        m_micr_nDone180 = 0
        m_micr_nDoneRepair = 0
        m_micr_nDoneUpdate = 0
        m_micr_nDoneCombo = 0  ' set each time this is called

        ' Overall values of the remit microline region on the check
        m_remitAmount_nRegionLeft = 0
        m_remitAmount_nRegionRight = 0
        m_remitAmount_nRegionTop = 0
        m_remitAmount_nRegionBottom = 0
        m_remitAmount_nConfidence = 0
        m_remitAmount_szValue = ""
        m_remitAmount_szAltValue = ""

        m_remitDate_nRegionLeft = 0
        m_remitDate_nRegionRight = 0
        m_remitDate_nRegionTop = 0
        m_remitDate_nRegionBottom = 0
        m_remitDate_nConfidence = 0
        m_remitDate_szValue = ""
        m_remitDate_szAltValue = ""

        m_remitNumber_nRegionLeft = 0
        m_remitNumber_nRegionRight = 0
        m_remitNumber_nRegionTop = 0
        m_remitNumber_nRegionBottom = 0
        m_remitNumber_nConfidence = 0
        m_remitNumber_szValue = ""
        m_remitNumber_szAltValue = ""

        If (m_nDebugTraceEnable <> 0) Then
            DbgPrint("You have called ReadMICRRemit!" & vbCrLf)
        End If

        ' Used to have this read the registry
        ' Now it's hard-coded...
        m_ampMICRInfo.ZeroMemory()
        m_micr_szAppDirectory = BytesToString(m_ampMICRInfo.infile)
        carInfo.ZeroMemory()
        szAppDirectory = m_micr_szAppDirectory

        ' add a trailing backslash if needed
        nLength = szAppDirectory.Length
        ' An empty directory falls back to the fixed install folder. Otherwise a trailing
        ' backslash is added before the file name is appended.
        If (nLength > 0) Then
            If (szAppDirectory(nLength - 1) <> "\") Then
                szAppDirectory = szAppDirectory & "\"
            End If
        Else
            szAppDirectory = "C:\Program Files\MelsaRia\ZalleFen\bin\"
        End If
        szAppDirectory = szAppDirectory & "storage.dat"

        StringToBytes(szAppDirectory, m_ampMICRInfo.infile)
        StringToBytes("", m_ampMICRInfo.outfile)

        ' copy the translator name into the structure
        For i = 0 To 16
            m_ampMICRInfo.translator(i) = Asc(m_micr_szTranslator.Chars(i))
        Next i

        ' Repair option flag
        If (m_micr_nDoRepair > 0) Then
            m_ampMICRInfo.Dorepair = 1
        Else
            m_ampMICRInfo.Dorepair = 0
        End If

        ' 180 degree option flag
        m_ampMICRInfo.DoImageRepair = 0
        ' As with repair, any positive value turns on the 180-degree check and zero or negative
        ' turns it off. The translator flag below works the same way.
        If (m_micr_nDo180 > 0) Then
            m_ampMICRInfo.Do180 = 1
        Else
            m_ampMICRInfo.Do180 = 0
        End If

        If (m_micr_nUseTranslator > 0) Then
            m_ampMICRInfo.UseTranslator = 1
        Else
            m_ampMICRInfo.UseTranslator = 0
        End If

        ' NoBlanks, MinCon and NoRules are passed through as given, not reduced to 0 or 1 like the
        ' flags above.
        m_ampMICRInfo.NoBlanks = m_micr_nNoBlanks

        ' Recognizing numbers only
        m_ampMICRInfo.Code = 1

        ' Minimum confidence of the CAR (alpha) recognition
        m_ampMICRInfo.MinCon = m_micr_nMinCon

        ' Sets the minimum match and just does it
        m_ampMICRInfo.NoRules = m_micr_nNoRules
        m_ampMICRInfo.Rules = 0

        ' Max. time to look
        m_ampMICRInfo.MaxTime = m_micr_lMaxTime
        m_ampMICRInfo.StartTime = 0

        ' If forcing the working resolution, we set this here
        If (m_micr_nForceResolution > 0) Then
            m_ampMICRInfo.Resolution = m_micr_nResolution
        Else
            m_ampMICRInfo.Resolution = -1 ' Set automatically
        End If

        pWorkImage = IntPtr.Zero

        micrInfo.Initialize()

        ' Then initialize the reader part
        micrInfo.ZeroMemory()
        StringToBytes(m_micr_szAppDirectory & "\storage.dat", micrInfo.infile)
        StringToBytes("", micrInfo.outfile)

        ' pWorkImage2 is the caller's image and is only read from. pWorkImage is a separate buffer
        ' that this call creates and releases.
        pWorkImage2 = m_pWorkImage
        ' Without a loaded image the call returns 1 and none of the reading below takes place.
        If (m_pWorkImage = IntPtr.Zero) Then
            nRetCode = 1
        Else
            nRetCode = 0

            nDidPrescaleImage = 0

            nRetCode = ZalleFenAPI.ampGetGrayImageMetrics(pWorkImage2, nImageWidth, nImageHeight, nImageLeftOffset, nImageTopOffset, nMaximumWorkWidth, nMaximumWorkHeight, nBitDepth)
            If (nRetCode = 0) Then
                nRetCode = ZalleFenAPI.ampGetImageResolution(pWorkImage2, nHorzRes, nVertRes)
            End If
            ' A failure here happens before any work image is created, so there is nothing to
            ' release.
            If (nRetCode <> 0) Then
                GoTo ReadMICRRemit_FINISHED
            End If

            ' Any old type of image will be OK here...
            If (nBitDepth = 1) Then
                nRetCode = ZalleFenAPI.ampCreateWorkImage(pWorkImage, 0, 0)
            ElseIf (nBitDepth <= 8) Then
                nRetCode = ZalleFenAPI.ampCreateGrayWorkImage(pWorkImage, 0, 0)
            Else
                nRetCode = ZalleFenAPI.ampCreateColorWorkImage(pWorkImage, 0, 0, 0)
            End If
            If (nRetCode <> 0) Then
                GoTo ReadMICRRemit_FINISHED
            End If

            ' If we're scaling images smaller than 150 dpi, then always allow it
            If (m_micr_nMICRPrescale And (nHorzRes < 151)) Then

                ' Gotta scale up first
                nDidPrescaleImage = 1
                If (m_micr_nMICRImagePrep <> 0) Then
                    ' Means we are image preping...then...
                    If (nBitDepth = 1) Then
                        nRetCode = ZalleFenAPI.ampCreateWorkImage(pScaleImage, 0, 0)
                    ElseIf (nBitDepth <= 8) Then
                        nRetCode = ZalleFenAPI.ampCreateGrayWorkImage(pScaleImage, 0, 0)
                    Else
                        nRetCode = ZalleFenAPI.ampCreateColorWorkImage(pScaleImage, 0, 0, 0)
                    End If
                    If (nRetCode <> 0) Then
                        ZalleFenAPI.ampFreeImage(pWorkImage)
                        GoTo ReadMICRRemit_FINISHED
                    End If
                    If (nBitDepth = 1) Then
                        ' Bilevel images are scaled to exactly twice each dimension, so 1200 by
                        ' 540 becomes 2400 by 1080. Deeper images go through interpolation
                        ' instead.
                        nRetCode = ZalleFenAPI.ampScaleImage(pWorkImage2, pScaleImage, 0, nImageWidth, 2 * nImageWidth, nImageHeight, 2 * nImageHeight)
                    Else
                        nRetCode = ZalleFenAPI.ampGrayInterpolate(pWorkImage2, pScaleImage)
                    End If
                    If (nRetCode <> 0) Then
                        ZalleFenAPI.ampFreeImage(pScaleImage)
                        ZalleFenAPI.ampFreeImage(pWorkImage)
                        GoTo ReadMICRRemit_FINISHED
                    End If
                    nSetupMICRPrep(prepInfo)
                    ' Prep reads the enlarged image and writes its result into pWorkImage. The
                    ' enlarged copy is freed right after, whatever the prep returned.
                    nRetCode = ZalleFenAPI.ampPrepMicr(pScaleImage, pWorkImage, prepInfo)
                    ZalleFenAPI.ampFreeImage(pScaleImage)
                Else
                    ' resolution upscaling...
                    If (nBitDepth = 1) Then
                        nRetCode = ZalleFenAPI.ampScaleImage(pWorkImage2, pWorkImage, 0, nImageWidth, 2 * nImageWidth, nImageHeight, 2 * nImageHeight)
                    Else
                        nRetCode = ZalleFenAPI.ampGrayInterpolate(pWorkImage2, pWorkImage)
                    End If
                End If
            ElseIf (m_micr_nMICRImagePrep <> 0) Then
                ' Do normal image repair step
                nSetupMICRPrep(prepInfo)
                nRetCode = ZalleFenAPI.ampPrepMicr(pWorkImage2, pWorkImage, prepInfo)
                ' Prep changes the image, so it counts toward the update below just as prescaling
                ' does.
                nDidPrescaleImage = 1
            Else
                ' Grab the working image and do the desired repairs
                nRetCode = ZalleFenAPI.ampCopyImage(pWorkImage2, pWorkImage)
            End If

            ' A failed scale, prep or copy releases the work image and falls through to the end
            ' with its error code.
            If (nRetCode <> 0) Then
                ZalleFenAPI.ampFreeImage(pWorkImage)
                pWorkImage = IntPtr.Zero
            Else
                ' Now if told to despeckle, then do it
                If (m_micr_nMICRFilterEnable <> 0) Then
                    ' Despeckling also counts as a change that allows the image update below.
                    nDidPrescaleImage = 1
                    nRetCode = nDespeckleImage(pWorkImage, m_micr_nMICRFilterType, m_micr_nMICRFilterThresh)
                    If (nRetCode <> 0) Then
                        ZalleFenAPI.ampFreeImage(pWorkImage)
                        pWorkImage = IntPtr.Zero
                        GoTo ReadMICRRemit_FINISHED
                    End If
                End If

                ' Setup the parameters needed for the call.
                nSetupMICRParam(micrInfo)
                ZalleFenAPI.ampForceToChangePoint(pWorkImage)
                nRetCode = ZalleFenAPI.ampReadMicrRemit(pWorkImage, micrInfo, carInfo, nRemitRegionLeft, nRemitRegionTop, nRemitRegionRight, nRemitRegionBottom)
                ZalleFenAPI.ampForceToChangePoint(pWorkImage)
                If (nRetCode = 0) Then
                    ' Set the REMIT region's subrectangle
                    m_nRemitRegionLeft = nRemitRegionLeft
                    m_nRemitRegionTop = nRemitRegionTop
                    ' The call returns width and height in the right and bottom slots, so both are
                    ' added to the origin. A left of 100 with a returned 300 gives a right edge of
                    ' 400.
                    m_nRemitRegionRight = nRemitRegionLeft + nRemitRegionRight
                    m_nRemitRegionBottom = nRemitRegionTop + nRemitRegionBottom

                    ' Get the MICR region's values from here
                    ' and put them into something coherent
                    ' and set them equal to the other ones so all companion function calls work
                    m_micr_nRegionLeft = carInfo.nMicrXRoi
                    m_micr_nRegionTop = carInfo.nMicrYRoi
                    ' Regions are stored as edges, not extents. An origin of 50 with a width of
                    ' 800 gives a right edge of 850, and the amount, date and check number boxes
                    ' use the same form.
                    m_micr_nRegionRight = carInfo.nMicrXRoi + carInfo.nMicrDXRoi
                    m_micr_nRegionBottom = carInfo.nMicrYRoi + carInfo.nMicrDYRoi

                    ' Amount region
                    m_remitAmount_nRegionLeft = carInfo.nCarXRoi
                    m_remitAmount_nRegionRight = carInfo.nCarXRoi + carInfo.nCarDXRoi
                    m_remitAmount_nRegionTop = carInfo.nCarYRoi
                    m_remitAmount_nRegionBottom = carInfo.nCarYRoi + carInfo.nCarDYRoi
                    m_remitAmount_nConfidence = carInfo.nCarConfidence
                    m_remitAmount_szValue = BytesToString(carInfo.szAmount)
                    m_remitAmount_szAltValue = BytesToString(carInfo.szAltAmount)

                    ' Date region
                    m_remitDate_nRegionLeft = carInfo.nDateXRoi
                    m_remitDate_nRegionRight = carInfo.nDateXRoi + carInfo.nDateDXRoi
                    m_remitDate_nRegionTop = carInfo.nDateYRoi
                    m_remitDate_nRegionBottom = carInfo.nDateYRoi + carInfo.nDateDYRoi
                    m_remitDate_nConfidence = carInfo.nDateConfidence
                    m_remitDate_szValue = BytesToString(carInfo.szDate)
                    m_remitDate_szAltValue = BytesToString(carInfo.szAltDate)

                    ' Check Number region
                    m_remitNumber_nRegionLeft = carInfo.nCheckNoXRoi
                    m_remitNumber_nRegionRight = carInfo.nCheckNoXRoi + carInfo.nCheckNoDXRoi
                    m_remitNumber_nRegionTop = carInfo.nCheckNoYRoi
                    m_remitNumber_nRegionBottom = carInfo.nCheckNoYRoi + carInfo.nCheckNoDYRoi
                    m_remitNumber_nConfidence = carInfo.nCheckNoConfidence
                    m_remitNumber_szValue = BytesToString(carInfo.szCheckNumber)
                    m_remitNumber_szAltValue = BytesToString(carInfo.szAltCheckNumber)

                    ' This is a hack solution to put the combo structure info
                    ' inside this combo structure..
                    m_ampMICRInfo = micrInfo

                Else
                    If (nRetCode = 67) Then
                        ZalleFenAPI.ampFreeImage(pWorkImage)
                        pWorkImage = IntPtr.Zero
                        GoTo ReadMICRRemit_FINISHED
                    Else
                        ZalleFenAPI.ampFreeImage(pWorkImage)
                        pWorkImage = IntPtr.Zero
                        GoTo ReadMICRRemit_FINISHED
                    End If
                End If

                ' If everything succeeded then we should update the image
                ' if we are supposed to and they did something to the image
                ' that would require the update...
                If (pWorkImage <> IntPtr.Zero) Then
                    ' The caller's image is replaced only when the update flag is set and
                    ' prescaling, prep or despeckling changed the work image. A plain copy never
                    ' replaces it.
                    If ((m_micr_nDoImageUpdate > 0) And (nDidPrescaleImage > 0)) Then
                        ' This reuses and overwrites the local size and offset variables that were
                        ' read from the source image earlier.
                        nRetCode = ZalleFenAPI.ampGetGrayImageMetrics(pWorkImage, nImageWidth, nImageHeight, nImageLeftOffset, nImageTopOffset, nMaximumWorkWidth, nMaximumWorkHeight, nBitDepth2)
                        If (nRetCode = 0) Then
                            ' m_pWorkImage is freed here and recreated below, so a handle to it
                            ' kept elsewhere no longer refers to the current image after this
                            ' block.
                            nRetCode = ZalleFenAPI.ampFreeImage(m_pWorkImage)
                        End If
                        If (nRetCode = 0) Then
                            ' Depths below 8 get a bilevel work image, and 8 or above get a gray
                            ' one.
                            If (nBitDepth2 < 8) Then
                                nRetCode = ZalleFenAPI.ampCreateWorkImage(m_pWorkImage, 0, 0)
                            Else
                                nRetCode = ZalleFenAPI.ampCreateGrayWorkImage(m_pWorkImage, 0, 0)
                            End If
                        End If

                        If (nRetCode = 0) Then
                            nRetCode = ZalleFenAPI.ampCopyImage(pWorkImage, m_pWorkImage)
                        End If
                        nDidPrescaleImage = 0
                        m_micr_nDoneUpdate = 1
                    End If

                    ' This runs after every successful read, whether or not an update happened.
                    ' The cached size, offset and depth fields therefore describe m_pWorkImage
                    ' afterward.
                    If (nRetCode = 0) Then
                        nRetCode = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, nCurrentWorkWidth2, nCurrentWorkHeight2, m_imageLeftOffset, m_imageTopOffset, m_imageMaxWidth, m_imageMaxHeight, nCurrentImageBPP2)
                        m_imageWidth = nCurrentWorkWidth2
                        m_imageHeight = nCurrentWorkHeight2
                        m_nPixelBitDepth = nCurrentImageBPP2
                        nDidPrescaleImage = 0
                        m_micr_nDoneUpdate = 1
                    End If
                    ZalleFenAPI.ampFreeImage(pWorkImage)
                    pWorkImage = IntPtr.Zero
                End If
            End If
        End If

ReadMICRRemit_FINISHED:
        ReadMICRRemit = nRetCode
        ' Skew and the done flags are refreshed only on success. On failure they keep the zeroes
        ' set at the start of the call.
        If (nRetCode = 0) Then
            m_micr_dblSkew = m_ampMICRInfo.Skew
            m_micr_nDone180 = m_ampMICRInfo.Done180
            m_micr_nDoneRepair = m_ampMICRInfo.DoneRepair
        End If

        If (m_nDebugTraceEnable <> 0) Then
            DbgPrint("Post ReadMICRRemit Parameters" & vbCrLf)
            DbgPrint("      MICR Results = " & BytesToString(m_ampMICRInfo.resultchar) & vbCrLf)
            DbgPrint("      Amount Results = " & m_remitAmount_szValue & vbCrLf)
            DbgPrint("      Amount Confidence = " & m_remitAmount_nConfidence.ToString & vbCrLf)
            DbgPrint("      Date Results = " & m_remitDate_szValue & vbCrLf)
            DbgPrint("      Date Confidence = " & m_remitDate_nConfidence.ToString & vbCrLf)
            DbgPrint("      CheckNumber Results = " & m_remitNumber_szValue & vbCrLf)
            DbgPrint("      CheckNumber Confidence = " & m_remitNumber_nConfidence.ToString & vbCrLf)
            DbgPrint("      DoneRepair = " & m_ampMICRInfo.DoneRepair.ToString & vbCrLf)
            DbgPrint("      Done180 = " & m_ampMICRInfo.Done180.ToString & vbCrLf)
            DbgPrint("      DoneCombo = " & m_micr_nDoneCombo.ToString & vbCrLf)
            DbgPrint("      DoneImageUpdate = " & m_micr_nDoneUpdate.ToString & vbCrLf)
            DbgPrint("      Skew = " & m_ampMICRInfo.Skew.ToString & vbCrLf)
            DbgPrint("      MICR region margins: " & vbCrLf)
            DbgPrint("        Left = " & m_micr_nRegionLeft.ToString & vbCrLf)
            DbgPrint("        Top = " & m_micr_nRegionTop.ToString & vbCrLf)
            DbgPrint("        Right = " & m_micr_nRegionRight.ToString & vbCrLf)
            DbgPrint("        Bottom = " & m_micr_nRegionBottom.ToString & vbCrLf)
            DbgPrint("      Amount region margins: " & vbCrLf)
            DbgPrint("        Left = " & m_remitAmount_nRegionLeft.ToString & vbCrLf)
            DbgPrint("        Top = " & m_remitAmount_nRegionTop.ToString & vbCrLf)
            DbgPrint("        Right = " & m_remitAmount_nRegionRight.ToString & vbCrLf)
            DbgPrint("        Bottom = " & m_remitAmount_nRegionBottom.ToString & vbCrLf)
            DbgPrint("      Date region margins: " & vbCrLf)
            DbgPrint("        Left = " & m_remitDate_nRegionLeft.ToString & vbCrLf)
            DbgPrint("        Top = " & m_remitDate_nRegionTop.ToString & vbCrLf)
            DbgPrint("        Right = " & m_remitDate_nRegionRight.ToString & vbCrLf)
            DbgPrint("        Bottom = " & m_remitDate_nRegionBottom.ToString & vbCrLf)
            DbgPrint("      Check Number region margins: " & vbCrLf)
            DbgPrint("        Left = " & m_remitNumber_nRegionLeft.ToString & vbCrLf)
            DbgPrint("        Top = " & m_remitNumber_nRegionTop.ToString & vbCrLf)
            DbgPrint("        Right = " & m_remitNumber_nRegionRight.ToString & vbCrLf)
            DbgPrint("        Bottom = " & m_remitNumber_nRegionBottom.ToString & vbCrLf)
        End If

        ' Outputs are written on every path, including failures, and the remit strings then hold
        ' the values reset at the start. The MICR count comes from lastchar, while the other
        ' counts are string lengths.
        pMicr = BytesToString(m_ampMICRInfo.resultchar)
        nMicrCount = m_ampMICRInfo.lastchar
        pAmount = m_remitAmount_szValue
        nAmountCount = m_remitAmount_szValue.Length
        pDate = m_remitDate_szValue
        nDateCount = m_remitDate_szValue.Length
        pCheckNumber = m_remitNumber_szValue
        nCheckNumberCount = m_remitNumber_szValue.Length

        Return (ReadMICRRemit)
    End Function

End Class
