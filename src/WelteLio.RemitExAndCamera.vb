' Reads check and remittance data through the native imaging API: ReadMICRRemitEx extracts the
' MICR line plus the amount, date and check-number fields from the current work image, and
' ReadCamera runs a camera read over chosen image buffers. Both methods copy shared configuration
' into a local MICR structure, pass it to the native call, and copy it back into m_ampMICRInfo
' only once the call has been made. Skew, rotation and repair flags are published from
' m_ampMICRInfo only on success. Both methods jump to a single end label on error, so the ByRef
' outputs are always assigned. Both need m_pWorkImage to be loaded first; without it they return
' status 1.
Option Strict Off
Option Explicit On

Imports System
Imports System.Runtime.InteropServices
Imports System.Security.Permissions

Partial Public Class WelteLio

#Region "Camera results"





    '// Remittance methods


    Protected m_CameraResult2 As ZalleFenAPI.ampCameraRes2

#End Region


#Region "Remittance and camera methods"


    ''' <summary>
    ''' Returns 0 on success or the first nonzero native status. The returned strings and counts
    ''' come from the cached result fields, so on failure the caller gets empty field strings.
    ''' </summary>
    Public Function ReadMICRRemitEx(ByVal nRetry As Integer, ByRef pMicr As String, ByRef nMicrCount As Integer, ByRef pAmount As String, ByRef nAmountCount As Integer, ByRef pDate As String, ByRef nDateCount As Integer, ByRef pCheckNumber As String, ByRef nCheckNumberCount As Integer) As Integer

        Dim i As Integer
        Dim nRetStatus As Integer = 0
        Dim amp_carinfodat As ZalleFenAPI.ampCARINFO
        Dim nError As Integer

        Dim nWidth As Integer
        Dim nHeight As Integer
        Dim nLeftOffset As Integer
        Dim nTopOffset As Integer
        Dim nMaxWidth As Integer
        Dim nMaxHeight As Integer
        Dim nDPIx As Integer
        Dim nDPIy As Integer
        Dim nPixelBitDepth As Integer

        Dim ampMicrInfoWork As ZalleFenAPI.ampMICRINFO
        Dim ampMicrInfo2 As ZalleFenAPI.ampMICRINFO
        Dim pWorkImage As IntPtr
        Dim pWorkImageScale As IntPtr
        Dim pInputImage As IntPtr
        ' Set to 1 whenever the work copy differs from the input image through scaling, prep or
        ' filtering; only then can the input image be replaced later.
        Dim nPrescaleDone As Integer

        ' The native read reports the remittance region as origin plus size; these are turned into
        ' right and bottom edges after the call.
        Dim nRemitRegionLeft As Integer = 0
        Dim nRemitRegionTop As Integer = 0
        Dim nRemitRegionWidth As Integer = 0
        Dim nRemitRegionHeight As Integer = 0
        Dim ampWorkPrepInfo As ZalleFenAPI.ampPrepInfo


        ampWorkPrepInfo = New ZalleFenAPI.ampPrepInfo

        amp_carinfodat = New ZalleFenAPI.ampCARINFO

        amp_carinfodat.Initialize()

        ' Every result field is reset before any work, so an early exit leaves zeros and empty
        ' strings rather than values from a previous document.
        nPrescaleDone = 0

        m_micr_nRegionLeft = 0
        m_micr_nRegionTop = 0
        m_micr_nRegionRight = 0
        m_micr_nRegionBottom = 0
        m_micr_dblSkew = 0.0
        m_micr_nDone180 = 0
        m_micr_nDoneRepair = 0
        m_micr_nDoneUpdate = 0
        m_micr_nDoneCombo = 0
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

        If (m_nDebugTraceEnable) Then

            DbgPrint("You have called ReadMICRRemitEx!" + vbCrLf)
        End If


        ' Clears the shared MICR structure before it is configured, so no result bytes from the
        ' last read reach pMicr if this call fails.
        m_ampMICRInfo.ZeroMemory()

        m_micr_szAppDirectory = BytesToString(m_ampMICRInfo.infile)


        amp_carinfodat.ZeroMemory()

        Dim csstring As String
        csstring = m_micr_szAppDirectory
        Dim slen As Integer

        slen = csstring.Length
        ' Ensures exactly one separator before the file name, e.g. a directory ending in "data"
        ' becomes "data\storage.dat", while one already ending in a backslash is used as is; an
        ' empty directory falls back to a fixed install path.
        If slen > 0 Then
            If (csstring.Chars(slen - 1) <> "\") Then
                csstring = csstring & "\"

            End If
        Else
            csstring = "C:\Program Files\MelsaRia\ZalleFen\bin\"
        End If

        csstring = csstring + "storage.dat"
        StringToBytes(csstring, m_ampMICRInfo.infile)

        ' An empty output file name is written so no stale name stays in the cleared structure.
        StringToBytes("", m_ampMICRInfo.outfile)

        i = 0
        ' Copies 17 translator characters (indices 0 to 16) byte by byte, so m_micr_szTranslator
        ' must hold at least 17 characters or Chars throws.
        Do While (i <= 16)
            m_ampMICRInfo.translator(i) = CByte(Asc(m_micr_szTranslator.Chars(i)))
            i = i + 1
        Loop

        ' Any positive setting becomes exactly 1 and anything else 0, e.g. a stored value of 5 is
        ' passed as 1; the next two flags are normalized the same way.
        If (m_micr_nDoRepair > 0) Then m_ampMICRInfo.Dorepair = 1 Else m_ampMICRInfo.Dorepair = 0

        '// target with remitrepair to true but normal repair to false
        m_ampMICRInfo.DoImageRepair = 0

        If (m_micr_nDo180 > 0) Then m_ampMICRInfo.Do180 = 1 Else m_ampMICRInfo.Do180 = 0

        If (m_micr_nUseTranslator > 0) Then m_ampMICRInfo.UseTranslator = 1 Else m_ampMICRInfo.UseTranslator = 0

        m_ampMICRInfo.NoBlanks = m_micr_nNoBlanks

        m_ampMICRInfo.Code = 1  ' lets fake it for now - ampMICR will come back with a def value

        m_ampMICRInfo.MinCon = m_micr_nMinCon
        m_ampMICRInfo.NoRules = m_micr_nNoRules
        m_ampMICRInfo.Rules = 0
        m_ampMICRInfo.MaxTime = m_micr_lMaxTime
        m_ampMICRInfo.StartTime = 0

        ' When resolution is not forced, -1 is passed so the resolution is left to the native
        ' library.
        If (m_micr_nForceResolution > 0) Then
            m_ampMICRInfo.Resolution = m_micr_nResolution
        Else
            m_ampMICRInfo.Resolution = -1
        End If


        ' The work image handle starts at zero, so the failure paths below can free it or test it
        ' without relying on an unset value.
        pWorkImage = IntPtr.Zero
        ampMicrInfoWork = New ZalleFenAPI.ampMICRINFO
        ampMicrInfo2 = New ZalleFenAPI.ampMICRINFO
        ampMicrInfoWork.Initialize()
        ampMicrInfo2.Initialize()

        '// Stick this up here so the stack does not get borked when we exit
        '// Leave it here because this complex object should be in scope during
        '// the call to the ampAPI call!!
        ampMicrInfoWork.ZeroMemory()
        ampMicrInfo2.ZeroMemory()


        ' The local structure gets its own path and empty output name because it, not
        ' m_ampMICRInfo, is the one passed to the native read.
        StringToBytes(m_micr_szAppDirectory + "\" + "storage.dat", ampMicrInfoWork.infile)
        StringToBytes("", ampMicrInfoWork.outfile)
        pInputImage = m_pWorkImage
        ' With no loaded work image there is nothing to read, and the method returns status 1
        ' without touching native code.
        If (m_pWorkImage = IntPtr.Zero) Then
            nError = 1
            GoTo ENDREADMICRREMITEX
        Else
            nError = 0
        End If

        '// We need to get the images resolution
        nError = ZalleFenAPI.ampGetGrayImageMetrics(pInputImage, nWidth, nHeight, nLeftOffset, nTopOffset, nMaxWidth, nMaxHeight, nPixelBitDepth)

        ' Resolution is fetched only when the metrics call succeeded, so the first failing status
        ' is the one reported.
        If (nError = 0) Then nError = ZalleFenAPI.ampGetImageResolution(pInputImage, nDPIx, nDPIy)

        If (nError <> 0) Then GoTo ENDREADMICRREMITEX

        '// Now lets create the work image
        If (nPixelBitDepth = 1) Then
            ' The work image type follows the input depth: 1 bit gets a bilevel image, 2 to 8 bits
            ' a gray image, and deeper input (e.g. 24 bits) a color image.
            nError = ZalleFenAPI.ampCreateWorkImage(pWorkImage, 0, 0)
        ElseIf (nPixelBitDepth <= 8) Then
            nError = ZalleFenAPI.ampCreateGrayWorkImage(pWorkImage, 0, 0)
        Else
            nError = ZalleFenAPI.ampCreateColorWorkImage(pWorkImage, 0, 0, 0)
        End If

        If (nError = 0) Then

            ' Prescaling applies only to low-resolution input, e.g. 100 dpi qualifies but 200 dpi
            ' does not; an 800 by 300 bilevel image is scaled to 1600 by 600.
            If ((m_micr_nMICRPrescale <> 0) And (nDPIx < 151)) Then ' do we need to prescale
                nPrescaleDone = 1

                ' With prep enabled, the image is first scaled into a temporary image, then
                ' prepped from that into pWorkImage.
                If (m_micr_nMICRImagePrep <> 0) Then
                    If (nPixelBitDepth = 1) Then
                        nError = ZalleFenAPI.ampCreateWorkImage(pWorkImageScale, 0, 0)
                    ElseIf (nPixelBitDepth <= 8) Then
                        nError = ZalleFenAPI.ampCreateGrayWorkImage(pWorkImageScale, 0, 0)
                    Else
                        nError = ZalleFenAPI.ampCreateColorWorkImage(pWorkImageScale, 0, 0, 0)
                    End If

                    ' The scale step runs only if the temporary image was created; bilevel images
                    ' use explicit 2x scaling and other depths use interpolation.
                    If (nError = 0) Then

                        If (nPixelBitDepth = 1) Then
                            nError = ZalleFenAPI.ampScaleImage(pInputImage, pWorkImageScale, 0, nWidth, 2 * nWidth, nHeight, 2 * nHeight)
                        Else
                            nError = ZalleFenAPI.ampGrayInterpolate(pInputImage, pWorkImageScale)
                        End If
                    End If

                    ' A scale failure frees both native images before leaving, since neither is
                    ' stored anywhere else.
                    If (nError <> 0) Then
                        ZalleFenAPI.ampFreeImage(pWorkImageScale)
                        ZalleFenAPI.ampFreeImage(pWorkImage)
                        GoTo ENDREADMICRREMITEX
                    End If

                    ' Prep parameters are filled just before prepping, from the scaled temporary
                    ' image into pWorkImage.
                    nSetupMICRPrep(ampWorkPrepInfo)

                    nError = ZalleFenAPI.ampPrepMicr(pWorkImageScale, pWorkImage, ampWorkPrepInfo)

                    ' The temporary scaled image is freed whether or not prep succeeded; only
                    ' pWorkImage survives, and the status check below handles a prep failure.
                    ZalleFenAPI.ampFreeImage(pWorkImageScale)

                ElseIf (nPixelBitDepth = 1) Then
                    nError = ZalleFenAPI.ampScaleImage(pInputImage, pWorkImage, 0, nWidth, 2 * nWidth, nHeight, 2 * nHeight)
                Else
                    nError = ZalleFenAPI.ampGrayInterpolate(pInputImage, pWorkImage)
                End If

            ElseIf (m_micr_nMICRImagePrep <> 0) Then

                ' Without prescaling, prep reads the input image directly; the result still
                ' differs from the input, so it counts as a change for the later image update.
                nSetupMICRPrep(ampWorkPrepInfo)

                nError = ZalleFenAPI.ampPrepMicr(pInputImage, pWorkImage, ampWorkPrepInfo)

                nPrescaleDone = 1
            Else
                ' With neither prescale nor prep, the work image is a plain copy so the input
                ' buffer is never changed by the read.
                nError = ZalleFenAPI.ampCopyImage(pInputImage, pWorkImage)
            End If

            ' Any failure in the scale, prep or copy steps frees the work image and clears the
            ' handle before jumping to the end.
            If (nError <> 0) Then
                ZalleFenAPI.ampFreeImage(pWorkImage)
                pWorkImage = IntPtr.Zero
                GoTo ENDREADMICRREMITEX
            End If

            If (m_micr_nMICRFilterEnable <> 0) Then
                nPrescaleDone = 1
                ' Despeckling works in place on the work image and also marks it as changed from
                ' the input.
                nError = nDespeckleImage(pWorkImage, m_micr_nMICRFilterType, m_micr_nMICRFilterThresh)

                If (nError <> 0) Then
                    ZalleFenAPI.ampFreeImage(pWorkImage)
                    pWorkImage = IntPtr.Zero
                    GoTo ENDREADMICRREMITEX
                End If
            End If


            ' Fills the local MICR structure from the current settings; this structure, not
            ' m_ampMICRInfo, receives the native results.
            nSetupMICRParam(ampMicrInfoWork)

            ZalleFenAPI.ampForceToChangePoint(pWorkImage)

            ' The retry count is passed straight through; the remittance region comes back in the
            ' four ByRef locals and the field data in amp_carinfodat.
            nError = ZalleFenAPI.ampReadMicrRemitEx(pWorkImage, ampMicrInfoWork, amp_carinfodat, nRetry, nRemitRegionLeft, nRemitRegionTop, nRemitRegionWidth, nRemitRegionHeight)

            '// Now populate all of the vars
            ZalleFenAPI.ampForceToChangePoint(pWorkImage)

            If (nError = 0) Then

                m_nRemitRegionLeft = nRemitRegionLeft
                m_nRemitRegionTop = nRemitRegionTop

                ' Native regions are origin plus size; e.g. left 100 with width 250 gives a right
                ' edge of 350. The MICR, amount, date and check-number regions below are converted
                ' the same way.
                m_nRemitRegionRight = nRemitRegionLeft + nRemitRegionWidth
                m_nRemitRegionBottom = nRemitRegionTop + nRemitRegionHeight


                m_micr_nRegionLeft = amp_carinfodat.nMicrXRoi
                m_micr_nRegionTop = amp_carinfodat.nMicrYRoi
                m_micr_nRegionRight = amp_carinfodat.nMicrXRoi + amp_carinfodat.nMicrDXRoi
                m_micr_nRegionBottom = amp_carinfodat.nMicrYRoi + amp_carinfodat.nMicrDYRoi

                m_remitAmount_nRegionLeft = amp_carinfodat.nCarXRoi
                m_remitAmount_nRegionRight = amp_carinfodat.nCarXRoi + amp_carinfodat.nCarDXRoi
                m_remitAmount_nRegionTop = amp_carinfodat.nCarYRoi
                m_remitAmount_nRegionBottom = amp_carinfodat.nCarYRoi + amp_carinfodat.nCarDYRoi
                m_remitAmount_nConfidence = amp_carinfodat.nCarConfidence
                ' Each field keeps both a primary and an alternate recognized string; only the
                ' primary value is returned to the caller.
                m_remitAmount_szValue = BytesToString(amp_carinfodat.szAmount)
                m_remitAmount_szAltValue = BytesToString(amp_carinfodat.szAltAmount)

                m_remitDate_nRegionLeft = amp_carinfodat.nDateXRoi
                m_remitDate_nRegionRight = amp_carinfodat.nDateXRoi + amp_carinfodat.nDateDXRoi
                m_remitDate_nRegionTop = amp_carinfodat.nDateYRoi
                m_remitDate_nRegionBottom = amp_carinfodat.nDateYRoi + amp_carinfodat.nDateDYRoi
                m_remitDate_nConfidence = amp_carinfodat.nDateConfidence
                m_remitDate_szValue = BytesToString(amp_carinfodat.szDate)
                m_remitDate_szAltValue = BytesToString(amp_carinfodat.szAltDate)

                m_remitNumber_nRegionLeft = amp_carinfodat.nCheckNoXRoi
                m_remitNumber_nRegionRight = amp_carinfodat.nCheckNoXRoi + amp_carinfodat.nCheckNoDXRoi
                m_remitNumber_nRegionTop = amp_carinfodat.nCheckNoYRoi
                m_remitNumber_nRegionBottom = amp_carinfodat.nCheckNoYRoi + amp_carinfodat.nCheckNoDYRoi
                m_remitNumber_nConfidence = amp_carinfodat.nCheckNoConfidence
                m_remitNumber_szValue = BytesToString(amp_carinfodat.szCheckNumber)
                m_remitNumber_szAltValue = BytesToString(amp_carinfodat.szAltCheckNumber)

                ' // Restore the conventional MICR back into here
                m_ampMICRInfo = ampMicrInfoWork
            ElseIf (nError = 67) Then

                ' Both failure branches free the work image and clear its handle, so the end label
                ' never sees a live local image.
                ZalleFenAPI.ampFreeImage(pWorkImage)
                pWorkImage = IntPtr.Zero
                GoTo ENDREADMICRREMITEX

            Else

                ZalleFenAPI.ampFreeImage(pWorkImage)
                pWorkImage = IntPtr.Zero
                GoTo ENDREADMICRREMITEX

            End If

            ' On success the work image is still allocated here and must be freed below, after any
            ' image update.
            If (pWorkImage <> IntPtr.Zero) Then

                ' The stored input image is replaced only when updates are enabled and the work
                ' copy actually differs from it; a plain copy is never written back.
                If ((m_micr_nDoImageUpdate > 0) And (nPrescaleDone > 0)) Then ' Update the image

                    nError = ZalleFenAPI.ampGetGrayImageMetrics(pWorkImage, nWidth, nHeight, nLeftOffset, nTopOffset, nMaxWidth, nMaxHeight, nPixelBitDepth)

                    If (nError = 0) Then
                        ' The old input image is freed before a new one is created into the same
                        ' field, so the handle is overwritten and not leaked.
                        nError = ZalleFenAPI.ampFreeImage(m_pWorkImage)
                    End If

                    If (nError = 0) Then

                        ' The new image is bilevel for depths below 8 and gray otherwise, so a
                        ' color work image is stored into a gray image.
                        If (nPixelBitDepth < 8) Then
                            nError = ZalleFenAPI.ampCreateWorkImage(m_pWorkImage, 0, 0)
                        Else
                            nError = ZalleFenAPI.ampCreateGrayWorkImage(m_pWorkImage, 0, 0)
                        End If


                    End If

                    If (nError = 0) Then
                        nError = ZalleFenAPI.ampCopyImage(pWorkImage, m_pWorkImage)
                    End If
                    nPrescaleDone = 0

                    m_micr_nDoneUpdate = 1
                End If

                ' Refreshes the cached image metrics from the stored image, whether or not it was
                ' replaced, so the size fields match what m_pWorkImage now holds.
                If (nError = 0) Then
                    nError = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, m_imageWidth, m_imageHeight, m_imageLeftOffset, m_imageTopOffset, m_imageMaxWidth, m_imageMaxHeight, m_nPixelBitDepth)
                    nPrescaleDone = 0
                    m_micr_nDoneUpdate = 1
                End If

                ' The local work image is always freed here; any update has already copied its
                ' pixels into m_pWorkImage.
                ZalleFenAPI.ampFreeImage(pWorkImage)
                pWorkImage = IntPtr.Zero

            End If

        End If

ENDREADMICRREMITEX:
        ' Every path ends here; a failure during the image update also becomes the return status
        ' even though the read itself succeeded and the fields were set.
        nRetStatus = nError

        ' Skew and the rotation and repair flags are published only on success, so a failed read
        ' leaves the zeros set at the start.
        If (nError = 0) Then
            m_micr_dblSkew = m_ampMICRInfo.Skew
            m_micr_nDone180 = m_ampMICRInfo.Done180
            m_micr_nDoneRepair = m_ampMICRInfo.DoneRepair
        End If
        If (m_nDebugTraceEnable) Then

            DbgPrint("Post ReadMICRRemitEx Parameters" + vbCrLf)
            DbgPrint("      MICR Results = " + BytesToString(m_ampMICRInfo.resultchar) + vbCrLf)
            DbgPrint("      Amount Results = " + m_remitAmount_szValue + vbCrLf)
            DbgPrint("      Amount Confidence = " + m_remitAmount_nConfidence.ToString + vbCrLf)
            DbgPrint("      Date Results = " + m_remitDate_szValue + vbCrLf)
            DbgPrint("      Date Confidence = " + m_remitDate_nConfidence.ToString + vbCrLf)
            DbgPrint("      CheckNumber Results = " + m_remitNumber_szValue + vbCrLf)
            DbgPrint("      CheckNumber Confidence = " + m_remitNumber_nConfidence.ToString + vbCrLf)
            DbgPrint("      DoneRepair = " + m_ampMICRInfo.DoneRepair.ToString + vbCrLf)
            DbgPrint("      Done180 = " + m_ampMICRInfo.Done180.ToString + vbCrLf)
            DbgPrint("      DoneCombo = " + m_micr_nDoneCombo.ToString + vbCrLf)
            DbgPrint("      DoneImageUpdate = " + m_micr_nDoneUpdate.ToString + vbCrLf)
            DbgPrint("      Skew = " + m_ampMICRInfo.Skew.ToString + vbCrLf)
            DbgPrint("      MICR region margins: " + vbCrLf)
            DbgPrint("        Left = " + m_micr_nRegionLeft.ToString + vbCrLf)
            DbgPrint("        Top = " + m_micr_nRegionTop.ToString + vbCrLf)
            DbgPrint("        Right = " + m_micr_nRegionRight.ToString + vbCrLf)
            DbgPrint("        Bottom = " + m_micr_nRegionBottom.ToString + vbCrLf)
            DbgPrint("      Amount region margins: " + vbCrLf)
            DbgPrint("        Left = " + m_remitAmount_nRegionLeft.ToString + vbCrLf)
            DbgPrint("        Top = " + m_remitAmount_nRegionTop.ToString + vbCrLf)
            DbgPrint("        Right = " + m_remitAmount_nRegionRight.ToString + vbCrLf)
            DbgPrint("        Bottom = " + m_remitAmount_nRegionBottom.ToString + vbCrLf)
            DbgPrint("      Date region margins: " + vbCrLf)
            DbgPrint("        Left = " + m_remitDate_nRegionLeft.ToString + vbCrLf)
            DbgPrint("        Top = " + m_remitDate_nRegionTop.ToString + vbCrLf)
            DbgPrint("        Right = " + m_remitDate_nRegionRight.ToString + vbCrLf)
            DbgPrint("        Bottom = " + m_remitDate_nRegionBottom.ToString + vbCrLf)
            DbgPrint("      Check Number region margins: " + vbCrLf)
            DbgPrint("        Left = " + m_remitNumber_nRegionLeft.ToString + vbCrLf)
            DbgPrint("        Top = " + m_remitNumber_nRegionTop.ToString + vbCrLf)
            DbgPrint("        Right = " + m_remitNumber_nRegionRight.ToString + vbCrLf)
            DbgPrint("        Bottom = " + m_remitNumber_nRegionBottom.ToString + vbCrLf)


        End If

        ' Outputs are assigned on every path. The MICR count comes from the native last-character
        ' index, while the field counts are string lengths, e.g. an amount of "125.00" gives 6.
        pMicr = BytesToString(m_ampMICRInfo.resultchar)

        nMicrCount = m_ampMICRInfo.lastchar
        pAmount = m_remitAmount_szValue
        nAmountCount = m_remitAmount_szValue.Length
        pDate = m_remitDate_szValue
        nDateCount = m_remitDate_szValue.Length
        pCheckNumber = m_remitNumber_szValue
        nCheckNumberCount = m_remitNumber_szValue.Length

        ReadMICRRemitEx = nRetStatus

    End Function

    ''' <summary>
    ''' Runs a camera read from chosen image buffers and returns 0 or a native status. Buffer
    ''' indices are -1 or 0 to 9, and other values throw instead of returning a status. Output
    ''' buffers are recreated on every call, and pVal and nCount always come from m_ampMICRInfo.
    ''' </summary>
    Public Function ReadCamera(ByVal nFrontInput As Integer, ByVal nBackInput As Integer, ByVal nFrontOutput As Integer, ByVal nBackOutput As Integer, ByVal options As String, ByRef pVal As String, ByRef nCount As Integer) As Integer


        Dim nRetStatus As Integer = 0
        Dim nLastChar As Integer

        Dim nError As Integer

        Dim pInputFrontImage As IntPtr = IntPtr.Zero
        Dim pInputBackImage As IntPtr = IntPtr.Zero

        Dim pOutputFrontImage As IntPtr = IntPtr.Zero
        Dim pOutputBackImage As IntPtr = IntPtr.Zero
        Dim szResults As String = ""

        Dim ampMicrInfoWork As ZalleFenAPI.ampMICRINFO

        ampMicrInfoWork = New ZalleFenAPI.ampMICRINFO

        If (m_nDebugTraceEnable <> 0) Then

            DbgPrint("You have called ReadCamera!" + vbCrLf)
        End If

        ' Resets the shared MICR structure first, so a call that fails before the read reports no
        ' characters from an earlier read.
        nInitMicrInfo(m_ampMICRInfo)

        ampMicrInfoWork.Initialize()

        '// Stick this up here so the stack does not get borked when we exit
        '// Leave it here because this complex object should be in scope during
        '// the call to the ampAPI call!!
        ampMicrInfoWork.ZeroMemory()

        m_CameraResult2.ZeroMemory()

        ' Like the remittance read, the local structure gets the storage file path and an empty
        ' output name before the parameters are set.
        StringToBytes(m_micr_szAppDirectory + "\" + "storage.dat", ampMicrInfoWork.infile)

        StringToBytes("", ampMicrInfoWork.outfile)


        ' A missing work image returns status 1 before any buffer is checked, so invalid indices
        ' only throw once an image is loaded.
        If (m_pWorkImage = IntPtr.Zero) Then
            nError = 1
            GoTo ENDREADCAMERA
        Else
            nError = 0
        End If

        nSetupMICRParam(ampMicrInfoWork)


        If (m_nDebugTraceEnable <> 0) Then

            DbgPrint("      Input Buffer images - front: " + nFrontInput.ToString + ", back: " + nBackInput.ToString + " " + vbCrLf)
            DbgPrint("      Output Buffer images - front: " + nFrontOutput.ToString + ", back: " + nBackOutput.ToString + " " + vbCrLf)

        End If

        ' For the front input, -1 selects the current work image; for the back input below, -1
        ' means no back image is passed.
        If (nFrontInput = -1) Then
            pInputFrontImage = m_pWorkImage
        ElseIf ((nFrontInput >= 0) And (nFrontInput <= 9)) Then
            pInputFrontImage = m_pImageArray(nFrontInput)
        Else

            If (m_nDebugTraceEnable) Then
                DbgPrint("      Error - Illegal front input buffer. " + vbCrLf)

            End If

            Throw New Exception("ampImage: ReadCamera - illegal front input buffer.")

        End If

        If (nBackInput = -1) Then
            pInputBackImage = IntPtr.Zero
        ElseIf ((nBackInput >= 0) And (nBackInput <= 9)) Then
            pInputBackImage = m_pImageArray(nBackInput)
        Else

            If (m_nDebugTraceEnable) Then
                DbgPrint("      Error - Illegal back input buffer. " + vbCrLf)

            End If

            Throw New Exception("ampImage: ReadCamera - illegal back input buffer.")
        End If


        ' For an output slot, -1 means no image is produced; otherwise the slot always receives a
        ' newly created image.
        If (nFrontOutput = -1) Then
            pOutputFrontImage = IntPtr.Zero
        ElseIf ((nFrontOutput >= 0) And (nFrontOutput <= 9)) Then
            pOutputFrontImage = m_pImageArray(nFrontOutput)
            If (pOutputFrontImage <> IntPtr.Zero) Then

                ' The slot is cleared right after the free, so if creation fails it never keeps a
                ' handle to the freed image.
                nError = ZalleFenAPI.ampFreeImage(pOutputFrontImage)
                m_pImageArray(nFrontOutput) = IntPtr.Zero
                If (nError <> 0) Then GoTo ENDREADCAMERA

                nError = ZalleFenAPI.ampCreateWorkImage(pOutputFrontImage, 0, 0)
                If (nError <> 0) Then GoTo ENDREADCAMERA

                m_pImageArray(nFrontOutput) = pOutputFrontImage

            ElseIf (pOutputFrontImage = IntPtr.Zero) Then

                nError = ZalleFenAPI.ampCreateWorkImage(pOutputFrontImage, 0, 0)
                If (nError <> 0) Then GoTo ENDREADCAMERA

                m_pImageArray(nFrontOutput) = pOutputFrontImage

            End If
        Else

            If (m_nDebugTraceEnable) Then
                DbgPrint("      Error - Illegal front output buffer. " + vbCrLf)

            End If

            Throw New Exception("ampImage: ReadCamera - illegal front output buffer.")

        End If

        ' The back output buffer follows the same free, clear and recreate sequence as the front
        ' output.
        If (nBackOutput = -1) Then
            pOutputBackImage = IntPtr.Zero
        ElseIf ((nBackOutput >= 0) And (nBackOutput <= 9)) Then
            pOutputBackImage = m_pImageArray(nBackOutput)
            If (pOutputBackImage <> IntPtr.Zero) Then

                nError = ZalleFenAPI.ampFreeImage(pOutputBackImage)
                m_pImageArray(nBackOutput) = IntPtr.Zero
                If (nError <> 0) Then GoTo ENDREADCAMERA

                nError = ZalleFenAPI.ampCreateWorkImage(pOutputBackImage, 0, 0)
                If (nError <> 0) Then GoTo ENDREADCAMERA

                m_pImageArray(nBackOutput) = pOutputBackImage

            Else

                nError = ZalleFenAPI.ampCreateWorkImage(pOutputBackImage, 0, 0)
                If (nError <> 0) Then GoTo ENDREADCAMERA

                m_pImageArray(nBackOutput) = pOutputBackImage

            End If
        Else

            If (m_nDebugTraceEnable) Then
                DbgPrint("      Error - Illegal back output buffer. " + vbCrLf)

            End If

            Throw New Exception("ampImage: ReadCamera - illegal back output buffer.")
        End If


        If (m_nDebugTraceEnable <> 0) Then

            DbgPrint("      Input workimages - front: " + pInputFrontImage.ToString + ", back: " + pInputBackImage.ToString + " " + vbCrLf)
            DbgPrint("      Output workimages - front: " + pOutputFrontImage.ToString + ", back: " + pOutputBackImage.ToString + " " + vbCrLf)

        End If

        If (m_nDebugTraceEnable <> 0) Then

            DbgPrint("      Input options: " + options + " " + vbCrLf)

        End If

        ' The work structure and m_CameraResult2 receive the MICR and quality results; the output
        ' images are filled into the buffers prepared above.
        nError = ZalleFenAPI.ampReadCameraEx(pInputFrontImage, pInputBackImage, options, szResults, pOutputFrontImage, pOutputBackImage, m_CameraResult2, ampMicrInfoWork, IntPtr.Zero, IntPtr.Zero)

        If (nError = 0) Then

            ' The last-character index is clamped into the result array before terminating, e.g.
            ' with an 80-byte array an index of 120 or -3 becomes 79.
            nLastChar = ampMicrInfoWork.lastchar

            If ((nLastChar < 0) Or (nLastChar >= ampMicrInfoWork.resultchar.Length)) Then
                nLastChar = (ampMicrInfoWork.resultchar.Length - 1)
            End If
            ampMicrInfoWork.resultchar(nLastChar) = 0

        End If


        ' The MICR region comes from the percent array as origin plus size; this is reached
        ' whether or not the camera call succeeded.
        m_micr_nRegionLeft = ampMicrInfoWork.percent(MICR_XROI_INDEX)
        m_micr_nRegionRight = m_micr_nRegionLeft + ampMicrInfoWork.percent(MICR_DXROI_INDEX)
        m_micr_nRegionTop = ampMicrInfoWork.percent(MICR_YROI_INDEX)
        m_micr_nRegionBottom = m_micr_nRegionTop + ampMicrInfoWork.percent(MICR_DYROI_INDEX)

        ' /* bring back the MICR struct */
        m_ampMICRInfo = ampMicrInfoWork

ENDREADCAMERA:

        ' Status is either the camera call's result or the first failing buffer step; exceptions
        ' for illegal indices never reach here.
        nRetStatus = nError

        If (nError = 0) Then
            m_micr_dblSkew = m_ampMICRInfo.Skew
            m_micr_nDone180 = m_ampMICRInfo.Done180
            m_micr_nDoneRepair = m_ampMICRInfo.DoneRepair
        End If

        If (m_nDebugTraceEnable <> 0) Then

            DbgPrint("Post ReadCamera Parameters" + vbCrLf)
            DbgPrint("      Status = " + nError.ToString + vbCrLf)
            DbgPrint("      MICR Results = " + szResults + vbCrLf)
            DbgPrint("      DoneRepair = " + m_ampMICRInfo.DoneRepair.ToString + vbCrLf)
            DbgPrint("      Done180 = " + m_ampMICRInfo.Done180.ToString + vbCrLf)
            DbgPrint("      DoneCombo = " + m_micr_nDoneCombo.ToString + vbCrLf)
            DbgPrint("      DoneImageUpdate = " + m_micr_nDoneUpdate.ToString + vbCrLf)
            DbgPrint("      Skew = " + m_ampMICRInfo.Skew.ToString + vbCrLf)
            DbgPrint("      MicrOK = " + m_CameraResult2.MICROK.ToString + vbCrLf)
            DbgPrint("      MicrConfidence = " + m_CameraResult2.MICRCONF.ToString + vbCrLf)
            DbgPrint("      ImagesOK = " + m_CameraResult2.IMAGESOK.ToString + vbCrLf)
            DbgPrint("      ImageTooDark = " + m_CameraResult2.IMG2DARK.ToString + vbCrLf)
            DbgPrint("      ImageTooLight = " + m_CameraResult2.IMG2LIGHT.ToString + vbCrLf)
            DbgPrint("      ImageNotSize = " + m_CameraResult2.IMGNOTSIZE.ToString + vbCrLf)
            DbgPrint("      RearMissing = " + m_CameraResult2.REARMISSING.ToString + vbCrLf)
            DbgPrint("      FrontMissing = " + m_CameraResult2.FRONTMISSING.ToString + vbCrLf)
            DbgPrint("      Orientation = " + m_CameraResult2.ORIENTATION.ToString + vbCrLf)
            DbgPrint("      nResX = " + m_CameraResult2.nResX.ToString + vbCrLf)
            DbgPrint("      nResY = " + m_CameraResult2.nResY.ToString + vbCrLf)
            DbgPrint("      nSpare4 = " + m_CameraResult2.nSpare4.ToString + vbCrLf)
            DbgPrint("      nSpare5 = " + m_CameraResult2.nSpare5.ToString + vbCrLf)
            DbgPrint("      nSpare6 = " + m_CameraResult2.nSpare6.ToString + vbCrLf)
            DbgPrint("      nSpare7 = " + m_CameraResult2.nSpare7.ToString + vbCrLf)
            DbgPrint("      nSpare8 = " + m_CameraResult2.nSpare8.ToString + vbCrLf)

        End If

        ' pVal is built from the result bytes, so it stops at the byte terminated above when the
        ' read succeeded.
        pVal = BytesToString(m_ampMICRInfo.resultchar)
        nCount = m_ampMICRInfo.lastchar

        ReadCamera = nRetStatus


    End Function

#End Region

End Class
