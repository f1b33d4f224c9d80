' Reads the MICR line of the current page image (m_pWorkImage) through ZalleFenAPI, using up to
' two passes. An optional first pass reads the page as it is, and a second pass reads a prepared
' copy that may be scaled, prepped, copied and despeckled. Each reading is scored as its non-blank
' characters minus its asterisk rejects, and the winner is copied into m_ampMICRInfo, which feeds
' the outputs and the skew and flag fields. The region the engine reports is kept in
' m_micr_nRegion* for GetMICRRegion, so ReadMICRPage must run first. The remit getters and
' properties only return stored fields and compute nothing.
Option Strict Off
Option Explicit On

Partial Public Class WelteLio
#Region "Private Constants and Data"

    ''' <summary>
    ''' Starting value of nGoodScore when the first pass is skipped or fails. A prepared score must
    ''' drop below -240 to lose to it, so with a prepared score of 5, -240 &gt; 5 is false and the
    ''' second reading is kept.
    ''' </summary>
    Protected Const TOTALGOODINIT As Integer = -240

    ' Define internal variables

    'Global parameters set by VB/ASP wrapper

    Protected m_remitAmount_nRegionLeft As Integer
    ''' <summary>
    ''' The remit amount, date and check-number groups are only read in this file, by the properties
    ''' and the GetRemit*Region subs below. Each group holds region edges, a confidence and an
    ''' alternate value.
    ''' </summary>
    Protected m_remitAmount_nRegionRight As Integer
    Protected m_remitAmount_nRegionTop As Integer
    Protected m_remitAmount_nRegionBottom As Integer
    Protected m_remitAmount_nConfidence As Integer
    Protected m_remitAmount_szAltValue As String

    Protected m_remitDate_nRegionLeft As Integer
    Protected m_remitDate_nRegionRight As Integer
    Protected m_remitDate_nRegionTop As Integer
    Protected m_remitDate_nRegionBottom As Integer
    Protected m_remitDate_nConfidence As Integer
    Protected m_remitDate_szAltValue As String

    Protected m_remitNumber_nRegionLeft As Integer
    Protected m_remitNumber_nRegionRight As Integer
    Protected m_remitNumber_nRegionTop As Integer
    Protected m_remitNumber_nRegionBottom As Integer
    Protected m_remitNumber_nConfidence As Integer
    Protected m_remitNumber_szAltValue As String

#End Region

#Region "Properties"
    ''' <summary>
    ''' These six properties return the stored confidence or alternate-value fields as they are,
    ''' with no check or conversion.
    ''' </summary>
    Public ReadOnly Property remitAmountConfidence() As Integer
        Get
            remitAmountConfidence = m_remitAmount_nConfidence

        End Get
    End Property

    Public ReadOnly Property remitDateConfidence() As Integer
        Get
            remitDateConfidence = m_remitDate_nConfidence
        End Get
    End Property

    Public ReadOnly Property remitCheckNumberConfidence() As Integer
        Get
            remitCheckNumberConfidence = m_remitNumber_nConfidence
        End Get
    End Property


    Public ReadOnly Property remitAlternateAmount() As String
        Get
            remitAlternateAmount = m_remitAmount_szAltValue
        End Get
    End Property

    Public ReadOnly Property remitAlternateDate() As String
        Get
            remitAlternateDate = m_remitDate_szAltValue
        End Get
    End Property

    Public ReadOnly Property remitAlternateCheckNumber() As String
        Get
            remitAlternateCheckNumber = m_remitNumber_szAltValue
        End Get
    End Property

#End Region

#Region "Public Methods"

    ''' <summary>
    ''' Returns retcode. It is 1 when there is no page image, otherwise the last engine code along
    ''' the path taken, and 0 when the read succeeded. pVal and nCount are filled from m_ampMICRInfo
    ''' even on failure. In that case they come from the structure cleared at the start, or from a
    ''' reading chosen earlier in the call.
    ''' </summary>
    Public Function ReadMICRPage(ByRef pVal As String, ByRef nCount As Integer) As Integer
        ''*****************************************************************************
        '		FUNCTION:	ReadMICRPage
        '	DESCRIPTION:	Read MICR on the current page
        ' PARAMETERS
        ''       pVal   Return Parameter ReadMICRPage MICR result characters
        ''       nCount Return Parameter ReadMICRPage number of result characters
        ''*****************************************************************************

        'Local variables
        Dim retcode As Integer
        ' One structure per pass, so both readings can be scored before the winner is copied into
        ' m_ampMICRInfo.
        Dim ampMICRInfo1, ampMICRInfo2 As ZalleFenAPI.ampMICRINFO
        ampMICRInfo1 = New ZalleFenAPI.ampMICRINFO()
        ampMICRInfo2 = New ZalleFenAPI.ampMICRINFO()

        Dim bytevar As Byte
        Dim nIndex As Integer


        Dim nRejectCount, nCharacterCount, nPendingRejectCount As Integer
        Dim nPreparedScore As Integer
        Dim nPendingCharacterCount As Integer

        Dim nGoodScore As Integer


        Dim nPendingChars As Integer
        Dim nLeft, nTop, nWidth, nHeight As Integer
        Dim ampPrep As ZalleFenAPI.ampPrepInfo
        ampPrep = New ZalleFenAPI.ampPrepInfo()
        Dim nMICRAreaRetCode As Integer

        Dim nImagePassed As Integer

        Dim nLeft2 As Integer
        Dim nTop2 As Integer
        Dim nImageResolutionX, nImageResolutionY As Integer
        Dim nMaxWidth2 As Integer
        Dim nMaxHeight2 As Integer

        Dim nWidth2, nHeight2, nBPP As Integer
        Dim nBPP2 As Integer

        Dim pWorkImage2 As IntPtr
        Dim pWorkImage3 As IntPtr



        ' Outputs and done-flags are reset so that after the call they describe only this call,
        ' including when it fails early.
        nLeft = 0
        nTop = 0
        nWidth = 0
        nHeight = 0
        nImagePassed = 0
        ReadMICRPage = 0
        m_micr_dblSkew = 0
        m_micr_nDone180 = 0
        m_micr_nDoneRepair = 0
        m_micr_nDoneUpdate = 0
        m_micr_nDoneCombo = 0
        If m_nDebugTraceEnable Then
            DbgPrint("You have called ReadMICRPage!" & vbNewLine)
        End If

        ' Cleared so that a call that fails before any reading is chosen does not hand back the
        ' previous page's characters.
        m_ampMICRInfo.ZeroMemory()

        ' Builds the path to storage.dat and adds a trailing backslash when it is missing. For
        ' example, "D:\App" becomes "D:\App\storage.dat". An empty directory falls back to the
        ' fixed install folder.
        Dim str As String = m_micr_szAppDirectory
        If (str.Length > 0) Then
            If (str.Chars(str.Length - 1) <> "\") Then
                str = str & "\"

            End If
        Else
            str = "C:\Program Files\MelsaRia\ZalleFen\bin\"
        End If

        str = str + "storage.dat"

        StringToBytes(str, m_ampMICRInfo.infile)
        StringToBytes("", m_ampMICRInfo.outfile)

        'Copy some parameters to MICR structure
        For i2 As Integer = 0 To 16
            ' Copies 17 translator entries (indexes 0 to 16) as character codes.
            ' m_micr_szTranslator needs at least 17 entries, or the indexing fails.
            m_ampMICRInfo.translator(i2) = Asc(m_micr_szTranslator(i2))
        Next i2

        ' Each option flag is normalised to 0 or 1: any positive setting gives 1, and zero or a
        ' negative value gives 0.
        If (m_micr_nDoRepair > 0) Then
            m_ampMICRInfo.Dorepair = 1
        Else
            m_ampMICRInfo.Dorepair = 0
        End If

        m_ampMICRInfo.DoImageRepair = 0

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

        m_ampMICRInfo.NoBlanks = m_micr_nNoBlanks
        m_ampMICRInfo.Code = 1
        m_ampMICRInfo.MinCon = m_micr_nMinCon
        m_ampMICRInfo.NoRules = m_micr_nNoRules
        m_ampMICRInfo.Rules = 0 ' Always think they call reserved
        m_ampMICRInfo.MaxTime = m_micr_lMaxTime
        m_ampMICRInfo.StartTime = 0

        ' The configured resolution is passed only when forcing is enabled. Otherwise -1 goes to
        ' the engine.
        If (m_micr_nForceResolution > 0) Then
            m_ampMICRInfo.Resolution = m_micr_nResolution
        Else
            m_ampMICRInfo.Resolution = -1
        End If

        ' pWorkImage3 starts at zero, so paths that exit before the copy is created have nothing
        ' to free.
        pWorkImage3 = IntPtr.Zero

        'MICR Info structure has character tables. Initialize them
        ampMICRInfo1.Initialize()
        ampMICRInfo2.Initialize()

        'Zero out the MICR Info structures
        ampMICRInfo1.ZeroMemory()
        ampMICRInfo2.ZeroMemory()

        StringToBytes(str, ampMICRInfo2.infile)
        StringToBytes("", ampMICRInfo2.outfile)

        ' pWorkImage2 is only another handle to the page image. It is read from and never freed in
        ' this method.
        pWorkImage2 = m_pWorkImage

        ' With no page image, no reading is attempted. The method returns 1, and pVal comes from
        ' the cleared m_ampMICRInfo.
        If m_pWorkImage = IntPtr.Zero Then
            retcode = 1
        Else
            retcode = 0
            nMICRAreaRetCode = 1
            nPendingCharacterCount = 0
            nPendingRejectCount = 0
            nGoodScore = TOTALGOODINIT
            nCharacterCount = 0
            nRejectCount = 0
            nPreparedScore = 0
            nImagePassed = 0


            ' The first pass runs only when m_micr_nCombo is -1. Otherwise nMICRAreaRetCode stays
            ' 1 and control goes straight to the second pass. If the first read returns an error,
            ' the second pass also still runs.
            If m_micr_nCombo = -1 Then

                nSetupMICRParam(ampMICRInfo1)
                retcode = ZalleFenAPI.ampReadMicrPage(pWorkImage2, ampMICRInfo1, nLeft, nTop, nWidth, nHeight)
                ' Capture the returned coordinates irrespective of the rerult( in case of GetMicr this will typically
                ' overwrite the previously learnt coordinates). The learnt coordinates will be used in doing GetMicr
                m_micr_nRegionLeft = nLeft
                m_micr_nRegionTop = nTop
                m_micr_nRegionRight = nLeft + nWidth
                m_micr_nRegionBottom = nTop + nHeight
                If retcode = 0 Then
                    nPendingChars = ampMICRInfo1.lastchar
                    ' Clamps the terminator index into the buffer. For example, with a 100-byte
                    ' buffer and lastchar 100, the zero is written at index 99 and replaces the
                    ' last result byte.
                    If (nPendingChars < 0) Or (nPendingChars >= ampMICRInfo1.resultchar.Length) Then

                        nPendingChars = ampMICRInfo1.resultchar.Length - 1

                    End If

                    'make sure the next byte to read after pending characters is null (possible instruction on read)
                    ampMICRInfo1.resultchar(nPendingChars) = 0
                    ' The bound is the smaller of lastchar and the buffer length, so a negative
                    ' lastchar leaves the loop empty. For example, "12 34*5" gives 5 characters
                    ' and 1 reject.
                    For nIndex = 0 To Math.Min(ampMICRInfo1.lastchar, ampMICRInfo1.resultchar.Length) - 1
                        bytevar = ampMICRInfo1.resultchar(nIndex)
                        ' Byte 42 is an asterisk and counts as a reject. Byte 32 is a space and
                        ' is ignored. Every other byte adds to the character count.
                        If bytevar = 42 Then
                            nPendingRejectCount = nPendingRejectCount + 1
                        ElseIf bytevar <> 32 Then
                            nPendingCharacterCount = nPendingCharacterCount + 1
                        End If
                    Next nIndex
                    nGoodScore = nPendingCharacterCount - nPendingRejectCount
                    ' The first reading is accepted outright when it has more than
                    ' m_micr_nComboChars characters and no rejects. It is also accepted when it
                    ' read nothing at all while filtering and rotation are both off. With
                    ' m_micr_nComboChars = 20, 25 characters and 0 rejects is accepted, but 25
                    ' characters and 1 reject goes on to the second pass.
                    If (nPendingCharacterCount > m_micr_nComboChars And nPendingRejectCount = 0) Or (nPendingCharacterCount = 0 And nPendingRejectCount = 0 And m_micr_nMICRFilterEnable = 0 And m_micr_nRotate = 0) Then
                        nMICRAreaRetCode = 0
                    End If

                End If
                ' An accepted first reading becomes the result and the whole second pass is
                ' skipped. pWorkImage3 is still zero here, so the image-update block cannot run.
                If nMICRAreaRetCode = 0 Then
                    m_ampMICRInfo = ampMICRInfo1
                    m_micr_nDoneCombo = 1
                    GoTo ExitTag
                End If
            End If
            ' Second pass: a working copy of the page is built in pWorkImage3 with the same
            ' depth as the source. 1 bit per pixel gives a bilevel image, up to 8 gives gray,
            ' and anything deeper gives colour.
            If nMICRAreaRetCode <> 0 Then
                ' The bit depth chooses which kind of copy is created, and the X resolution
                ' decides prescaling.
                retcode = ZalleFenAPI.ampGetGrayImageMetrics(pWorkImage2, nWidth2, nHeight2, nLeft2, nTop2, nMaxWidth2, nMaxHeight2, nBPP)
                If retcode = 0 Then
                    retcode = ZalleFenAPI.ampGetImageResolution(pWorkImage2, nImageResolutionX, nImageResolutionY)
                End If
                ' Failures before pWorkImage3 is created leave it zero, so there is nothing
                ' to free on this jump.
                If retcode <> 0 Then GoTo ExitTag
                If nBPP = 1 Then
                    retcode = ZalleFenAPI.ampCreateWorkImage(pWorkImage3, 0, 0)
                ElseIf nBPP <= 8 Then
                    retcode = ZalleFenAPI.ampCreateGrayWorkImage(pWorkImage3, 0, 0)
                Else
                    retcode = ZalleFenAPI.ampCreateColorWorkImage(pWorkImage3, 0, 0, 0)
                End If
                If retcode <> 0 Then GoTo ExitTag
                Dim pWorkImage As IntPtr = IntPtr.Zero
                ' Prescaling applies only when it is enabled and the X resolution is below 151. So
                ' 150 dpi is doubled and 200 dpi is not. Bilevel images are scaled to twice the
                ' width and height, and deeper images are interpolated.
                If (m_micr_nMICRPrescale <> 0) And nImageResolutionX < 151 Then
                    ' When prep is also enabled, the doubled image goes into a temporary image, is
                    ' prepped into pWorkImage3, and the temporary image is then released.
                    If m_micr_nMICRImagePrep <> 0 Then
                        If nBPP = 1 Then
                            retcode = ZalleFenAPI.ampCreateWorkImage(pWorkImage, 0, 0)
                        ElseIf nBPP <= 8 Then
                            retcode = ZalleFenAPI.ampCreateGrayWorkImage(pWorkImage, 0, 0)
                        Else
                            retcode = ZalleFenAPI.ampCreateColorWorkImage(pWorkImage, 0, 0, 0)
                        End If
                        If retcode = 0 Then
                            If nBPP = 1 Then
                                retcode = ZalleFenAPI.ampScaleImage(pWorkImage2, pWorkImage, 0, nWidth2, (2 * nWidth2), nHeight2, (2 * nHeight2))
                            Else
                                retcode = ZalleFenAPI.ampGrayInterpolate(pWorkImage2, pWorkImage)
                            End If
                        End If
                        If retcode <> 0 Then
                            ZalleFenAPI.ampFreeImage(pWorkImage)
                            ZalleFenAPI.ampFreeImage(pWorkImage3)
                            pWorkImage3 = IntPtr.Zero
                            GoTo ExitTag
                        End If

                        nSetupMICRPrep(ampPrep)
                        retcode = ZalleFenAPI.ampPrepMicr(pWorkImage, pWorkImage3, ampPrep)
                        ' The temporary image is released whatever ampPrepMicr returned. The
                        ' retcode check below then handles pWorkImage3.
                        ZalleFenAPI.ampFreeImage(pWorkImage)
                    Else
                        If nBPP = 1 Then
                            retcode = ZalleFenAPI.ampScaleImage(pWorkImage2, pWorkImage3, 0, nWidth2, (2 * nWidth2), nHeight2, (2 * nHeight2))
                        Else
                            retcode = ZalleFenAPI.ampGrayInterpolate(pWorkImage2, pWorkImage3)
                        End If
                    End If
                ElseIf m_micr_nMICRImagePrep <> 0 Then
                    nSetupMICRPrep(ampPrep)
                    retcode = ZalleFenAPI.ampPrepMicr(pWorkImage2, pWorkImage3, ampPrep)
                Else
                    retcode = ZalleFenAPI.ampCopyImage(pWorkImage2, pWorkImage3)
                End If

                ' Each failure frees pWorkImage3 and resets it to zero, so the image-update
                ' block at the end skips it.
                If retcode <> 0 Then
                    ZalleFenAPI.ampFreeImage(pWorkImage3)
                    pWorkImage3 = IntPtr.Zero
                    GoTo ExitTag
                End If
                If m_micr_nMICRFilterEnable <> 0 Then
                    ' Despeckles the working copy in place, using the configured filter type and
                    ' threshold.
                    retcode = nDespeckleImage(pWorkImage3, m_micr_nMICRFilterType, m_micr_nMICRFilterThresh)
                    If retcode <> 0 Then
                        ZalleFenAPI.ampFreeImage(pWorkImage3)
                        pWorkImage3 = IntPtr.Zero
                        GoTo ExitTag
                    End If
                End If

                nSetupMICRParam(ampMICRInfo2)
                ' The second read overwrites the region fields again. The stored region therefore
                ' comes from the prepared image even when the first reading is kept below.
                retcode = ZalleFenAPI.ampReadMicrPage(pWorkImage3, ampMICRInfo2, nLeft, nTop, nWidth, nHeight)
                ' Capture the returned coordinates irrespective of the rerult( in case of GetMicr this will typically
                ' overwrite the previously learnt coordinates). The learnt coordinates will be used in doing GetMicr
                m_micr_nRegionLeft = nLeft
                m_micr_nRegionTop = nTop
                m_micr_nRegionRight = nLeft + nWidth
                m_micr_nRegionBottom = nTop + nHeight
                If retcode = 0 Then
                    nPendingChars = ampMICRInfo2.lastchar
                    If (nPendingChars < 0) Or (nPendingChars >= ampMICRInfo2.resultchar.Length) Then

                        nPendingChars = ampMICRInfo2.resultchar.Length - 1

                    End If

                    'make sure the next byte to read after pending characters is null (possible instruction on read)
                    ampMICRInfo2.resultchar(nPendingChars) = 0

                    nCharacterCount = 0
                    nRejectCount = 0
                    For nIndex = 0 To Math.Min(ampMICRInfo2.lastchar, ampMICRInfo2.resultchar.Length) - 1
                        bytevar = ampMICRInfo2.resultchar(nIndex)
                        If bytevar = 42 Then
                            nRejectCount = nRejectCount + 1
                        ElseIf bytevar <> 32 Then
                            nCharacterCount = nCharacterCount + 1
                        End If
                    Next nIndex
                    ' For example, a first score of 8 and a prepared score of 8 keep the prepared
                    ' reading, while 9 against 8 keeps the first.
                    nPreparedScore = nCharacterCount - nRejectCount

                    ' Ties go to the second reading, because only a strictly higher first
                    ' score keeps ampMICRInfo1. nImagePassed records that the prepared image
                    ' produced the kept reading, and only then can the page image be replaced
                    ' below.
                    If nGoodScore > nPreparedScore Then
                        m_ampMICRInfo = ampMICRInfo1
                        nImagePassed = 0
                        ' DoneCombo is set here only when the first reading wins the comparison.
                        m_micr_nDoneCombo = 1
                    Else
                        m_ampMICRInfo = ampMICRInfo2
                        nImagePassed = 1
                    End If
                ElseIf retcode = 67 Then
                    ZalleFenAPI.ampFreeImage(pWorkImage3)
                    pWorkImage3 = IntPtr.Zero
                    GoTo ExitTag
                Else
                    ZalleFenAPI.ampFreeImage(pWorkImage3)
                    pWorkImage3 = IntPtr.Zero
                    GoTo ExitTag
                End If
            End If

            ' pWorkImage3 is still set here only when the second read succeeded.
            If (pWorkImage3 <> IntPtr.Zero) Then
                ' The page image is replaced only when updating is enabled and the prepared
                ' reading was kept. The steps are: read the copy's depth, release m_pWorkImage,
                ' create a bilevel image when the depth is below 8 (gray otherwise), then copy
                ' into it. The retcode from these steps becomes the method's result.
                If m_micr_nDoImageUpdate > 0 And nImagePassed > 0 Then
                    'replace the original with mircrepair
                    retcode = ZalleFenAPI.ampGetGrayImageMetrics(pWorkImage3, nWidth2, nHeight2, nLeft2, nTop2, nMaxWidth2, nMaxHeight2, nBPP2)
                    If retcode = 0 Then retcode = ZalleFenAPI.ampFreeImage(m_pWorkImage)

                    If (retcode = 0) Then

                        If nBPP2 < 8 Then
                            retcode = ZalleFenAPI.ampCreateWorkImage(m_pWorkImage, 0, 0)
                        Else
                            retcode = ZalleFenAPI.ampCreateGrayWorkImage(m_pWorkImage, 0, 0)
                        End If
                    End If

                    If (retcode = 0) Then
                        retcode = ZalleFenAPI.ampCopyImage(pWorkImage3, m_pWorkImage)
                    End If
                    nImagePassed = 0
                    m_micr_nDoneUpdate = 1
                End If
                ' The working copy is always released once the result has been taken.
                ZalleFenAPI.ampFreeImage(pWorkImage3)
                pWorkImage3 = IntPtr.Zero

            End If

' Every jump lands here with pWorkImage3 already released and zeroed.
ExitTag:
        End If

        ReadMICRPage = retcode
        ' Skew, Done180 and DoneRepair are taken from the chosen reading only on success.
        ' Otherwise they keep the zeros set at the start.
        If retcode = 0 Then
            m_micr_dblSkew = m_ampMICRInfo.Skew
            m_micr_nDone180 = m_ampMICRInfo.Done180
            m_micr_nDoneRepair = m_ampMICRInfo.DoneRepair
        End If
        ' str is reused here for the trace only, and the path it held earlier is no longer needed.
        str = BytesToString(m_ampMICRInfo.resultchar)
        If m_nDebugTraceEnable Then
            DbgPrint("Post ReadMICRPage Parameters" & vbNewLine)
            DbgPrint("      MICR Results = " & str & vbNewLine)
            DbgPrint("      DoneRepair = " & m_ampMICRInfo.DoneRepair.ToString() & vbNewLine)
            DbgPrint("      Done180 = " & m_ampMICRInfo.Done180.ToString() & vbNewLine)
            DbgPrint("      DoneCombo = " & m_micr_nDoneCombo.ToString() & vbNewLine)
            DbgPrint("      DoneImageUpdate = " & m_micr_nDoneUpdate.ToString() & vbNewLine)
            DbgPrint("      Skew = " & m_ampMICRInfo.Skew.ToString() & vbNewLine)
            DbgPrint("      MICR region margins: " & vbNewLine)
            DbgPrint("      Left = " & m_micr_nRegionLeft.ToString() & vbNewLine)
            DbgPrint("      Top = " & m_micr_nRegionTop.ToString() & vbNewLine)
            DbgPrint("      Right = " & m_micr_nRegionRight.ToString() & vbNewLine)
            DbgPrint("      Bottom = " & m_micr_nRegionBottom.ToString() & vbNewLine)
        End If
        pVal = BytesToString(m_ampMICRInfo.resultchar)
        ' nCount is the engine's raw lastchar, not the clamped index or the counted characters. It
        ' can therefore differ from the number of usable characters in pVal.
        nCount = m_ampMICRInfo.lastchar

    End Function

    ' end of ReadMICRPage

    Public Sub GetMICRRegion(ByRef pnTop As Integer, ByRef pnLeft As Integer, ByRef pnRight As Integer, ByRef pnBottom As Integer)

        ' Returns the region found by the most recent ReadMICRPage, where right is left plus width
        ' and bottom is top plus height. The output order is top, left, right, bottom.
        pnTop = m_micr_nRegionTop
        pnLeft = m_micr_nRegionLeft
        pnRight = m_micr_nRegionRight
        pnBottom = m_micr_nRegionBottom

    End Sub

    Public Sub GetRemitAmountRegion(ByRef pnTop As Integer, ByRef pnLeft As Integer, ByRef pnRight As Integer, ByRef pnBottom As Integer)

        ' Copies the stored remit-amount edges in the order top, left, right, bottom, without any
        ' check.
        pnTop = m_remitAmount_nRegionTop
        pnLeft = m_remitAmount_nRegionLeft
        pnRight = m_remitAmount_nRegionRight
        pnBottom = m_remitAmount_nRegionBottom

    End Sub

    Public Sub GetRemitDateRegion(ByRef pnTop As Integer, ByRef pnLeft As Integer, ByRef pnRight As Integer, ByRef pnBottom As Integer)
        '*****************************************************************************
        '	FUNCTION:	GetRemitDateRegion
        '	DESCRIPTION: get the remit date region
        ' PARAMETERS:
        ''       pnTop Return Parameter GetRemitDateRegion top coordinate
        ''		pnLeft Return Parameter GetRemitDateRegion left coordinate
        ''		pnRight Return Parameter GetRemitDateRegion right coordinate
        ''		pnBottom Return Parameter GetRemitDateRegion bottom coordinate
        '*****************************************************************************
        pnTop = m_remitDate_nRegionTop
        pnLeft = m_remitDate_nRegionLeft
        pnRight = m_remitDate_nRegionRight
        pnBottom = m_remitDate_nRegionBottom

    End Sub

    Public Sub GetRemitCheckNumberRegion(ByRef pnTop As Integer, ByRef pnLeft As Integer, ByRef pnRight As Integer, ByRef pnBottom As Integer)
        '*****************************************************************************
        '	FUNCTION:	GetRemitCheckNumberRegion
        '	DESCRIPTION: get the remit check number region
        ' PARAMETERS:
        ''       pnTop Return Parameter GetRemitCheckNumberRegion top coordinate
        ''		pnLeft Return Parameter GetRemitCheckNumberRegion left coordinate
        ''		pnRight Return Parameter GetRemitCheckNumberRegion right coordinate
        ''		pnBottom Return Parameter GetRemitCheckNumberRegion bottom coordinate
        '*****************************************************************************
        pnTop = m_remitNumber_nRegionTop
        pnLeft = m_remitNumber_nRegionLeft
        pnRight = m_remitNumber_nRegionRight
        pnBottom = m_remitNumber_nRegionBottom

    End Sub

    Public Sub GetRemitCheckRegion(ByRef pnTop As Integer, ByRef pnLeft As Integer, ByRef pnRight As Integer, ByRef pnBottom As Integer)
        ' Reads the m_nRemitRegion* fields, which are a separate set from the amount, date and
        ' check-number regions above.
        pnTop = m_nRemitRegionTop
        pnLeft = m_nRemitRegionLeft
        pnRight = m_nRemitRegionRight
        pnBottom = m_nRemitRegionBottom

    End Sub
#End Region

End Class
