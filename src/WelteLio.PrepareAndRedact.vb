' Runs three native image-preparation passes and one native read over image handles held by the
' class: the current work image m_pWorkImage and slots 0 to 9 of m_pImageArray. The three Prepare
' methods share one buffer protocol. A buffer number of -1 means the work image, 0 to 9 means a
' slot, and any other number throws. The destination image is created to match the source depth,
' the native pass runs, and the code at GetOut settles which handle is kept and which is freed.
' ReadAutoRedact reads the work image and stores its results in m_ampMICRInfo and m_RedactResult;
' the GetRedact subs only read m_RedactResult, so they are meant to follow it. Each Prepare method
' and ReadAutoRedact returns 1 when no work image is loaded.
Imports System.Security.Permissions

Partial Public Class WelteLio


    ''' <summary>
    ''' ampReadMicrAutoRedact fills this block in ReadAutoRedact. The GetRedact subs copy fields out
    ''' of it without checking whether that read succeeded, so their values are whatever the latest
    ''' ReadAutoRedact left.
    ''' </summary>
    Protected m_RedactResult As ZalleFenAPI.ampREDACTINFO

#Region "ClassMICRFunctions"
    ''' <summary>
    ''' Prepares the source buffer into the destination buffer with ampPrepMicr and returns its
    ''' status, or 1 when no work image is loaded. Illegal buffer numbers and an unreadable source
    ''' depth throw before any image is created or freed. Unlike the other Prepare methods, it
    ''' accepts every depth, including depth 1. pdblSkewDetected receives PrepInfo.SkewDetected on
    ''' success and 0 on any failure status.
    ''' </summary>
    Public Function PrepareMICRImage(ByVal nSourceBuffer As Integer, ByVal nDestinationBuffer As Integer, ByVal nBlackEdges As Integer, ByVal nRotate As Integer, ByVal nResolution As Integer, ByRef pdblSkewDetected As Double) As Integer
        'SET SOURCE INFO ****************************************************************************
        Dim Status As Integer = 0
        Dim pSourceWorkimage As System.IntPtr = IntPtr.Zero
        Dim pDestWorkimage As System.IntPtr = IntPtr.Zero
        Dim nSkewDetected As Double = 0
        Dim nMaxHeight As Integer
        Dim nMaxWidth As Integer
        Dim pixelDepth As Integer
        Dim PrepInfo As New ZalleFenAPI.ampPrepInfo
        Dim nWidth, nHeight As Integer
        Dim nLeft, nTop As Integer

        If (m_nDebugTraceEnable <> 0) Then DbgPrint("You have called PrepareMICRImage!" & vbCrLf)

        ' A work image is required even when both buffers are slots. Without one, the method
        ' returns 1 and leaves every slot and the work image in place.
        If m_pWorkImage = IntPtr.Zero Then
            Status = 1
        Else
            Status = 0
            ' PrepInfo is reset with ZeroMemory before the three inputs are set. SkewDetected is
            ' an output of ampPrepMicr and is read back at GetOut.
            PrepInfo.ZeroMemory()
            PrepInfo.BlackEdges = nBlackEdges
            PrepInfo.Resolution = nResolution
            PrepInfo.Rotate = nRotate
            PrepInfo.SkewDetected = 0F
            If m_nDebugTraceEnable <> 0 Then
                DbgPrint("      Input Buffer image: " & nSourceBuffer.ToString & " " & vbCrLf)
                DbgPrint("      Output Buffer image: " & nDestinationBuffer.ToString & " " & vbCrLf)
            End If

            ' A slot source is taken as it stands; nothing here checks that the slot holds an
            ' image.
            If nSourceBuffer = -1 Then
                pSourceWorkimage = m_pWorkImage
            ElseIf nSourceBuffer >= 0 And nSourceBuffer <= 9 Then
                pSourceWorkimage = m_pImageArray(nSourceBuffer)
            Else
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - Illegal source input buffer. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareMICRImage - illegal source input buffer.")
            End If


            ' Of the metrics, only pixelDepth is used, and it picks the kind of destination image.
            ' A nonzero status throws before anything is allocated.
            Status = ZalleFenAPI.ampGetGrayImageMetrics(pSourceWorkimage, nWidth, nHeight, nLeft, nTop, nMaxWidth, nMaxHeight, pixelDepth)

            If Status <> 0 Then
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - unable to determine pixel depth of the source image. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareMICRImage - source input buffer of unknown pixel depth.")
            ElseIf nDestinationBuffer = -1 Then
                ' The destination kind follows the source depth: depth 1 uses ampCreateWorkImage,
                ' other depths up to 8 use the gray create, and deeper ones use the color create
                ' (depth 24, for example, goes to ampCreateColorWorkImage). For destination -1,
                ' the new handle lives only in pDestWorkimage until GetOut decides whether it
                ' replaces the work image.
                If (pixelDepth = 1) Then
                    Status = ZalleFenAPI.ampCreateWorkImage(pDestWorkimage, 0, 0)
                ElseIf (pixelDepth <= 8) Then
                    Status = ZalleFenAPI.ampCreateGrayWorkImage(pDestWorkimage, 0, 0)
                Else
                    Status = ZalleFenAPI.ampCreateColorWorkImage(pDestWorkimage, 0, 0, 0)
                End If
            ElseIf nDestinationBuffer >= 0 And nDestinationBuffer <= 9 Then
                ' A slot destination always ends up with a freshly created image. An occupied slot
                ' is freed first unless it is also the source, then refilled.
                pDestWorkimage = m_pImageArray(nDestinationBuffer)
                If pDestWorkimage <> IntPtr.Zero Then
                    ' The slot is cleared right after the free. If the free or the create
                    ' below fails and the method leaves through GetOut, the slot then holds
                    ' IntPtr.Zero and never a handle that has already been freed. A slot that
                    ' is also the source is freed only after the prep, at GetOut.
                    If nDestinationBuffer <> nSourceBuffer Then Status = ZalleFenAPI.ampFreeImage(pDestWorkimage)
                    m_pImageArray(nDestinationBuffer) = IntPtr.Zero
                    If Status <> 0 Then
                        GoTo GetOut
                    End If
                    If (pixelDepth = 1) Then
                        Status = ZalleFenAPI.ampCreateWorkImage(pDestWorkimage, 0, 0)
                    ElseIf (pixelDepth <= 8) Then
                        Status = ZalleFenAPI.ampCreateGrayWorkImage(pDestWorkimage, 0, 0)
                    Else
                        Status = ZalleFenAPI.ampCreateColorWorkImage(pDestWorkimage, 0, 0, 0)
                    End If

                    If Status <> 0 Then
                        GoTo GetOut
                    End If
                    m_pImageArray(nDestinationBuffer) = pDestWorkimage
                Else
                    ' For an empty slot, the new image is stored at once. If ampPrepMicr then
                    ' fails, that image stays in the slot; GetOut frees only the destinations for
                    ' -1.
                    If (pDestWorkimage = IntPtr.Zero) Then
                        If (pixelDepth = 1) Then
                            Status = ZalleFenAPI.ampCreateWorkImage(pDestWorkimage, 0, 0)
                        ElseIf (pixelDepth <= 8) Then
                            Status = ZalleFenAPI.ampCreateGrayWorkImage(pDestWorkimage, 0, 0)
                        Else
                            Status = ZalleFenAPI.ampCreateColorWorkImage(pDestWorkimage, 0, 0, 0)
                        End If
                        If Status <> 0 Then
                            GoTo GetOut
                        End If
                        m_pImageArray(nDestinationBuffer) = pDestWorkimage
                    End If
                End If
            Else
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - Illegal output buffer. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareMICRImage - illegal output buffer.")
            End If

            If m_nDebugTraceEnable <> 0 Then DbgPrint("      Input workimage: " & pSourceWorkimage.ToString & " " & vbCrLf)
            If m_nDebugTraceEnable <> 0 Then DbgPrint("      Output workimage: " & pDestWorkimage.ToString & " " & vbCrLf)

            If m_nDebugTraceEnable <> 0 Then
                DbgPrint("      Input nBlackEdges: " & PrepInfo.BlackEdges & " " & vbCrLf)
                DbgPrint("      Input nResolution: " & PrepInfo.Resolution & " " & vbCrLf)
                DbgPrint("      Input nRotate: " & PrepInfo.Rotate & " " & vbCrLf)
            End If
            ' ampPrepMicr writes into pDestWorkimage and sets PrepInfo.SkewDetected. Its status
            ' decides the ownership steps at GetOut.
            Status = ZalleFenAPI.ampPrepMicr(pSourceWorkimage, pDestWorkimage, PrepInfo)
        End If
GetOut:
        PrepareMICRImage = Status
        ' For destination -1, success frees the old work image and installs the new one. Failure
        ' frees only the new handle, so the work image is unchanged. When the source slot equals
        ' the destination slot, the old source handle is freed below in both cases, leaving the
        ' slot with the new image, or IntPtr.Zero if creating it failed.
        If Status = 0 Then
            nSkewDetected = PrepInfo.SkewDetected
            If nDestinationBuffer = -1 Then
                ZalleFenAPI.ampFreeImage(m_pWorkImage)
                m_pWorkImage = pDestWorkimage
            End If
        Else
            If nDestinationBuffer = -1 Then
                ZalleFenAPI.ampFreeImage(pDestWorkimage)
            End If
        End If
        ' A slot that was both source and destination now holds the new image.
        If nDestinationBuffer = nSourceBuffer And nSourceBuffer >= 0 Then ZalleFenAPI.ampFreeImage(pSourceWorkimage)

        If (m_nDebugTraceEnable <> 0) Then
            DbgPrint("Post PrepareMICRImage Parameters" & vbCrLf)
            DbgPrint("      Status = " & Status.ToString & vbCrLf)
            DbgPrint("      SkewDetected = " & nSkewDetected.ToString & vbCrLf)
        End If

        ' Reached on every non-throwing path, so callers get 0 whenever the status is nonzero.
        pdblSkewDetected = nSkewDetected

        Return Status

    End Function

#End Region

#Region "ClassPrepFunctions"
    ''' <summary>
    ''' Runs ampSobelEdgePrepEx from source to destination with the same buffer rules and GetOut
    ''' ownership steps as PrepareMICRImage, and returns its status, or 1 without a work image.
    ''' Minimum sizes, minimum glyph count, glyph type and the corner quadrilateral all go in as
    ''' zeros. Only the glyph count, position and size come back to the caller; the quadrilateral
    ''' and the four strength values appear only in the trace. The result is set through the
    ''' function name, with no Return statement.
    ''' </summary>
    Public Function PrepareImage(ByVal nSourceBuffer As Integer, ByVal nDestinationBuffer As Integer, ByVal nImageType As Integer, ByVal nBlackEdges As Integer, ByVal nRotate As Integer, ByVal nResolution As Integer, ByRef pnFoundGlyphCount As Integer, ByRef pnGlyphX As Integer, ByRef pnGlyphY As Integer, ByRef pnGlyphDX As Integer, ByRef pnGlyphDY As Integer) As Integer
        'SET SOURCE INFO ****************************************************************************
        Dim Status As Integer = 0
        Dim VirtCoord As ZalleFenAPI.ampQUAD = New ZalleFenAPI.ampQUAD
        Dim nMaxHeight As Integer
        Dim nMaxWidth As Integer
        Dim pixelDepth As Integer
        Dim PrepInfo As New ZalleFenAPI.ampPrepInfo
        Dim nWidth As Integer
        Dim nHeight As Integer
        Dim nLeft As Integer
        Dim nTop As Integer
        Dim pSourceWorkImage As System.IntPtr = IntPtr.Zero
        Dim pDestWorkImage As System.IntPtr = IntPtr.Zero
        Dim nFoundGlyphCount As Integer
        Dim nMinGlyphs As Integer
        Dim nMinDx As Integer
        Dim nMinDy As Integer
        Dim nTypeGlyph As Integer
        Dim nGlyphX As Integer
        Dim nGlyphY As Integer
        Dim nGlyphDX As Integer
        Dim nGlyphDY As Integer
        Dim nStrengthLeftOut As Integer
        Dim nStrengthRightOut As Integer
        Dim nStrengthTopOut As Integer
        Dim nStrengthBottomOut As Integer


        PrepareImage = 0
        ' Every output local starts at 0, so callers receive zeros whenever the native call is not
        ' reached.
        nFoundGlyphCount = 0
        nMinDx = 0
        nMinDy = 0
        nMinGlyphs = 0
        nTypeGlyph = 0
        nGlyphX = 0
        nGlyphY = 0
        nGlyphDX = 0
        nGlyphDY = 0
        nStrengthLeftOut = 0
        nStrengthRightOut = 0
        nStrengthTopOut = 0
        nStrengthBottomOut = 0

        ' PrepInfo is built from the three scalar arguments here, whereas PrepareCouponImage takes
        ' it from the caller.
        PrepInfo.ZeroMemory()
        PrepInfo.BlackEdges = nBlackEdges
        PrepInfo.Resolution = nResolution
        PrepInfo.Rotate = nRotate
        PrepInfo.SkewDetected = 0F

        ' The quadrilateral goes in zeroed, and what the native call leaves in it is only traced.
        VirtCoord.llcX = 0
        VirtCoord.llcY = 0
        VirtCoord.lrcX = 0
        VirtCoord.lrcY = 0
        VirtCoord.ulcX = 0
        VirtCoord.ulcY = 0
        VirtCoord.urcX = 0
        VirtCoord.urcY = 0

        If (m_nDebugTraceEnable <> 0) Then DbgPrint("You have called PrepareImage!" & vbCrLf)

        If m_pWorkImage = IntPtr.Zero Then
            Status = 1
        Else
            Status = 0
            If m_nDebugTraceEnable <> 0 Then
                DbgPrint("      Input Buffer image: " & nSourceBuffer.ToString & " " & vbCrLf)
                DbgPrint("      Output Buffer image: " & nDestinationBuffer.ToString & " " & vbCrLf)
            End If
            If nSourceBuffer = -1 Then
                pSourceWorkImage = m_pWorkImage
            ElseIf nSourceBuffer >= 0 And nSourceBuffer <= 9 Then
                pSourceWorkImage = m_pImageArray(nSourceBuffer)
            Else
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - Illegal source input buffer. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareImage - illegal source input buffer.")
            End If

            Status = ZalleFenAPI.ampGetGrayImageMetrics(pSourceWorkImage, nWidth, nHeight, nLeft, nTop, nMaxWidth, nMaxHeight, pixelDepth)

            If Status <> 0 Then
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - unable to determine pixel depth of the source image. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareImage - source input buffer of unknown pixel depth.")
            ElseIf (pixelDepth < 8) Then
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - bilevel image used as input. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareImage - source input buffer is bilevel and not grayscale.")
            ElseIf nDestinationBuffer = -1 Then
                ' A depth of 8 gets a gray destination and deeper sources get a color one; a depth
                ' of 24 takes ampCreateColorWorkImage.
                If (pixelDepth = 8) Then
                    Status = ZalleFenAPI.ampCreateGrayWorkImage(pDestWorkImage, 0, 0)
                Else
                    Status = ZalleFenAPI.ampCreateColorWorkImage(pDestWorkImage, 0, 0, 0)
                End If
            ElseIf nDestinationBuffer >= 0 And nDestinationBuffer <= 9 Then
                ' Slot handling matches PrepareMICRImage. The slot is cleared after any free, so a
                ' failed create leaves IntPtr.Zero rather than a freed handle. A slot that is also
                ' the source is freed only at GetOut.
                pDestWorkImage = m_pImageArray(nDestinationBuffer)
                If pDestWorkImage <> IntPtr.Zero Then
                    If nDestinationBuffer <> nSourceBuffer Then Status = ZalleFenAPI.ampFreeImage(pDestWorkImage)
                    m_pImageArray(nDestinationBuffer) = IntPtr.Zero
                    If Status <> 0 Then
                        GoTo GetOut
                    End If
                    If (pixelDepth = 8) Then
                        Status = ZalleFenAPI.ampCreateGrayWorkImage(pDestWorkImage, 0, 0)
                    Else
                        Status = ZalleFenAPI.ampCreateColorWorkImage(pDestWorkImage, 0, 0, 0)
                    End If
                    If Status <> 0 Then
                        GoTo GetOut
                    End If
                    m_pImageArray(nDestinationBuffer) = pDestWorkImage
                Else
                    If (pDestWorkImage = IntPtr.Zero) Then
                        If (pixelDepth = 8) Then
                            Status = ZalleFenAPI.ampCreateGrayWorkImage(pDestWorkImage, 0, 0)
                        Else
                            Status = ZalleFenAPI.ampCreateColorWorkImage(pDestWorkImage, 0, 0, 0)
                        End If
                        If Status <> 0 Then
                            GoTo GetOut
                        End If
                        m_pImageArray(nDestinationBuffer) = pDestWorkImage
                    End If
                End If
            Else
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - Illegal output buffer. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareImage - illegal output buffer.")
            End If

            If m_nDebugTraceEnable <> 0 Then DbgPrint("      Input workimage: " & pSourceWorkImage.ToString & " " & vbCrLf)
            If m_nDebugTraceEnable <> 0 Then DbgPrint("      Output workimage: " & pDestWorkImage.ToString & " " & vbCrLf)

            If m_nDebugTraceEnable <> 0 Then DbgPrint("      Input nImageType: " & nImageType.ToString & " " & vbCrLf)
            If m_nDebugTraceEnable <> 0 Then DbgPrint("      Input nBlackEdges: " & PrepInfo.BlackEdges.ToString & " " & vbCrLf)
            If m_nDebugTraceEnable <> 0 Then DbgPrint("      Input nRotate: " & PrepInfo.Rotate.ToString & " " & vbCrLf)
            If m_nDebugTraceEnable <> 0 Then DbgPrint("      Input nResolution: " & PrepInfo.Resolution.ToString & " " & vbCrLf)
            ' nImageType passes through unchanged. The zero limits and zero glyph type fill the
            ' arguments that PrepareCouponImage lets its caller choose.
            Status = ZalleFenAPI.ampSobelEdgePrepEx(pSourceWorkImage, pDestWorkImage, PrepInfo, nImageType, VirtCoord, nMinDx, nMinDy, nMinGlyphs, nTypeGlyph, nFoundGlyphCount, nGlyphX, nGlyphY, nGlyphDX, nGlyphDY, nStrengthLeftOut, nStrengthRightOut, nStrengthTopOut, nStrengthBottomOut)
        End If
GetOut:
        PrepareImage = Status
        ' The ownership steps are those of PrepareMICRImage: on success with -1 the work image is
        ' replaced; on failure only the new handle is freed.
        If Status = 0 Then
            If nDestinationBuffer = -1 Then
                ZalleFenAPI.ampFreeImage(m_pWorkImage)
                m_pWorkImage = pDestWorkImage
            End If
        Else
            If nDestinationBuffer = -1 Then
                ZalleFenAPI.ampFreeImage(pDestWorkImage)
            End If
        End If
        ' A slot that was both source and destination now holds the new image.
        If nDestinationBuffer = nSourceBuffer And nSourceBuffer >= 0 Then ZalleFenAPI.ampFreeImage(pSourceWorkImage)

        If (m_nDebugTraceEnable <> 0) Then
            DbgPrint("Post PrepareImage Parameters" & vbCrLf)
            DbgPrint("      Status = " & Status.ToString & vbCrLf)
            DbgPrint("      nFoundGlyphCount = " & nFoundGlyphCount.ToString & vbCrLf)
            DbgPrint("      nGlyphX = " & nGlyphX.ToString & vbCrLf)
            DbgPrint("      nGlyphY = " & nGlyphY.ToString & vbCrLf)
            DbgPrint("      nGlyphDX = " & nGlyphDX.ToString & vbCrLf)
            DbgPrint("      nGlyphDY = " & nGlyphDY.ToString & vbCrLf)
            DbgPrint("      ULCX = " & VirtCoord.ulcX.ToString & vbCrLf)
            DbgPrint("      ULCY = " & VirtCoord.ulcY.ToString & vbCrLf)
            DbgPrint("      URCX = " & VirtCoord.urcX.ToString & vbCrLf)
            DbgPrint("      URCY = " & VirtCoord.urcY.ToString & vbCrLf)
            DbgPrint("      LLCX = " & VirtCoord.llcX.ToString & vbCrLf)
            DbgPrint("      LLCY = " & VirtCoord.llcY.ToString & vbCrLf)
            DbgPrint("      LRCX = " & VirtCoord.lrcX.ToString & vbCrLf)
            DbgPrint("      LRCY = " & VirtCoord.lrcY.ToString & vbCrLf)
        End If

        ' The glyph outputs are copied on every non-throwing path. This includes the return of 1
        ' for a missing work image, where all of them are 0.
        pnFoundGlyphCount = nFoundGlyphCount
        pnGlyphX = nGlyphX
        pnGlyphY = nGlyphY
        pnGlyphDX = nGlyphDX
        pnGlyphDY = nGlyphDY

    End Function

    ''' <summary>
    ''' Exposes the full ampSobelEdgePrepEx argument list. The caller supplies PrepInfo, image type,
    ''' minimum sizes, minimum glyph count and glyph type, and receives by reference the
    ''' quadrilateral, glyph results and four strength values. PrepInfo is used exactly as the
    ''' caller filled it and is not reset here. Buffer rules, depth checks and ownership at GetOut
    ''' match PrepareImage, and the status is returned through the function name.
    ''' </summary>
    Public Function PrepareCouponImage(ByVal nSourceBuffer As Integer, ByVal nDestinationBuffer As Integer, ByRef PrepInfo As ZalleFenAPI.ampPrepInfo, ByVal nImageType As Integer, ByRef pVirtualCoord As ZalleFenAPI.ampQUAD, ByVal nMinDx As Integer, ByVal nMinDy As Integer, ByVal nMinGlyphs As Integer, ByVal nTypeGlyphs As Integer, ByRef pnFoundGlyphs As Integer, ByRef pnGlyphX As Integer, ByRef pnGlyphY As Integer, ByRef pnGlyphDX As Integer, ByRef pnGlyphDY As Integer, ByRef pnStrengthLeftOut As Integer, ByRef pnStrengthRightOut As Integer, ByRef pnStrengthTopOut As Integer, ByRef pnStrengthBottomOut As Integer) As Integer
        'SET SOURCE INFO ****************************************************************************
        Dim Status As Integer = 0
        Dim nMaxHeight As Integer
        Dim nMaxWidth As Integer
        Dim pixelDepth As Integer
        Dim nWidth As Integer
        Dim nHeight As Integer
        Dim nLeft As Integer
        Dim nTop As Integer
        Dim pSourceWorkImage As System.IntPtr = IntPtr.Zero
        Dim pDestWorkImage As System.IntPtr = IntPtr.Zero

        ' All outputs are zeroed first. A return of 1 for a missing work image, or a failed create
        ' that jumps to GetOut, therefore hands back zeros.
        pVirtualCoord.llcX = 0
        pVirtualCoord.llcY = 0
        pVirtualCoord.lrcX = 0
        pVirtualCoord.lrcY = 0
        pVirtualCoord.ulcX = 0
        pVirtualCoord.ulcY = 0
        pVirtualCoord.urcX = 0
        pVirtualCoord.urcY = 0
        pnFoundGlyphs = 0
        pnGlyphX = 0
        pnGlyphY = 0
        pnGlyphDX = 0
        pnGlyphDY = 0
        pnStrengthLeftOut = 0
        pnStrengthRightOut = 0
        pnStrengthTopOut = 0
        pnStrengthBottomOut = 0

        If (m_nDebugTraceEnable <> 0) Then DbgPrint("You have called PrepareCouponImage!" & vbCrLf)

        If m_pWorkImage = IntPtr.Zero Then
            Status = 1
        Else
            Status = 0
            If m_nDebugTraceEnable <> 0 Then
                DbgPrint("      Input Buffer image: " & nSourceBuffer.ToString & " " & vbCrLf)
                DbgPrint("      Output Buffer image: " & nDestinationBuffer.ToString & " " & vbCrLf)
            End If
            If nSourceBuffer = -1 Then
                pSourceWorkImage = m_pWorkImage
            ElseIf nSourceBuffer >= 0 And nSourceBuffer <= 9 Then
                pSourceWorkImage = m_pImageArray(nSourceBuffer)
            Else
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - Illegal source input buffer. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareCouponImage - illegal source input buffer.")
            End If

            Status = ZalleFenAPI.ampGetGrayImageMetrics(pSourceWorkImage, nWidth, nHeight, nLeft, nTop, nMaxWidth, nMaxHeight, pixelDepth)

            If Status <> 0 Then
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - unable to determine pixel depth of the source image. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareCouponImage - source input buffer of unknown pixel depth.")
            ElseIf (pixelDepth < 8) Then
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - bilevel image used as input. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareCouponImage - source input buffer is bilevel and not grayscale.")
            ElseIf nDestinationBuffer = -1 Then
                ' An 8-bit source gets a gray destination; deeper sources get a color destination.
                If (pixelDepth = 8) Then
                    Status = ZalleFenAPI.ampCreateGrayWorkImage(pDestWorkImage, 0, 0)
                Else
                    Status = ZalleFenAPI.ampCreateColorWorkImage(pDestWorkImage, 0, 0, 0)
                End If
            ElseIf nDestinationBuffer >= 0 And nDestinationBuffer <= 9 Then
                ' Slot destinations follow the same order as the other Prepare methods: free
                ' unless it is the source, clear, create, then store.
                pDestWorkImage = m_pImageArray(nDestinationBuffer)
                If pDestWorkImage <> IntPtr.Zero Then
                    If nDestinationBuffer <> nSourceBuffer Then Status = ZalleFenAPI.ampFreeImage(pDestWorkImage)
                    m_pImageArray(nDestinationBuffer) = IntPtr.Zero
                    If Status <> 0 Then
                        GoTo GetOut
                    End If
                    If (pixelDepth = 8) Then
                        Status = ZalleFenAPI.ampCreateGrayWorkImage(pDestWorkImage, 0, 0)
                    Else
                        Status = ZalleFenAPI.ampCreateColorWorkImage(pDestWorkImage, 0, 0, 0)
                    End If
                    If Status <> 0 Then
                        GoTo GetOut
                    End If
                    m_pImageArray(nDestinationBuffer) = pDestWorkImage
                Else
                    If (pDestWorkImage = IntPtr.Zero) Then
                        If (pixelDepth = 8) Then
                            Status = ZalleFenAPI.ampCreateGrayWorkImage(pDestWorkImage, 0, 0)
                        Else
                            Status = ZalleFenAPI.ampCreateColorWorkImage(pDestWorkImage, 0, 0, 0)
                        End If
                        If Status <> 0 Then
                            GoTo GetOut
                        End If
                        m_pImageArray(nDestinationBuffer) = pDestWorkImage
                    End If
                End If
            Else
                If m_nDebugTraceEnable <> 0 Then DbgPrint("      Error - Illegal output buffer. " & vbCrLf)
                Throw New System.Exception("ampImage: PrepareCouponImage - illegal output buffer.")
            End If

            If m_nDebugTraceEnable <> 0 Then DbgPrint("      Input workimage: " & pSourceWorkImage.ToString & " " & vbCrLf)
            If m_nDebugTraceEnable <> 0 Then DbgPrint("      Output workimage: " & pDestWorkImage.ToString & " " & vbCrLf)

            If m_nDebugTraceEnable <> 0 Then
                DbgPrint("      Input nImageType: " & nImageType.ToString & " " & vbCrLf)
                DbgPrint("      Input nBlackEdges: " & PrepInfo.BlackEdges.ToString & " " & vbCrLf)
                DbgPrint("      Input nRotate: " & PrepInfo.Rotate.ToString & " " & vbCrLf)
                DbgPrint("      Input nResolution: " & PrepInfo.Resolution.ToString & " " & vbCrLf)
                DbgPrint("      Input nMinDx: " & nMinDx.ToString & " " & vbCrLf)
                DbgPrint("      Input nMinDy: " & nMinDy.ToString & " " & vbCrLf)
                DbgPrint("      Input nMinGlyphs: " & nMinGlyphs.ToString & " " & vbCrLf)
            End If
            ' The caller's ByRef outputs go straight to the native call, with no locals in
            ' between. The trace after GetOut reads them as that call left them.
            Status = ZalleFenAPI.ampSobelEdgePrepEx(pSourceWorkImage, pDestWorkImage, PrepInfo, nImageType, pVirtualCoord, nMinDx, nMinDy, nMinGlyphs, nTypeGlyphs, pnFoundGlyphs, pnGlyphX, pnGlyphY, pnGlyphDX, pnGlyphDY, pnStrengthLeftOut, pnStrengthRightOut, pnStrengthTopOut, pnStrengthBottomOut)
        End If
GetOut:
        PrepareCouponImage = Status
        ' Ownership works as in PrepareImage. No copy-out step is needed, because the outputs were
        ' written in place.
        If Status = 0 Then
            If nDestinationBuffer = -1 Then
                ZalleFenAPI.ampFreeImage(m_pWorkImage)
                m_pWorkImage = pDestWorkImage
            End If
        Else
            If nDestinationBuffer = -1 Then
                ZalleFenAPI.ampFreeImage(pDestWorkImage)
            End If
        End If
        ' A slot that was both source and destination now holds the new image.
        If nDestinationBuffer = nSourceBuffer And nSourceBuffer >= 0 Then ZalleFenAPI.ampFreeImage(pSourceWorkImage)

        If (m_nDebugTraceEnable <> 0) Then
            DbgPrint("Post PrepareCouponImage Parameters" & vbCrLf)
            DbgPrint("      Status = " & Status.ToString & vbCrLf)
            DbgPrint("      nFoundGlyphs = " & pnFoundGlyphs.ToString & vbCrLf)
            DbgPrint("      nGlyphX = " & pnGlyphX.ToString & vbCrLf)
            DbgPrint("      nGlyphY = " & pnGlyphY.ToString & vbCrLf)
            DbgPrint("      nGlyphDX = " & pnGlyphDX.ToString & vbCrLf)
            DbgPrint("      nGlyphDY = " & pnGlyphDY.ToString & vbCrLf)
            DbgPrint("      nRotate: " & PrepInfo.Rotate.ToString & " " & vbCrLf)
            DbgPrint("      nResolution: " & PrepInfo.Resolution.ToString & " " & vbCrLf)
            DbgPrint("      ULCX = " & pVirtualCoord.ulcX.ToString & vbCrLf)
            DbgPrint("      ULCY = " & pVirtualCoord.ulcY.ToString & vbCrLf)
            DbgPrint("      URCX = " & pVirtualCoord.urcX.ToString & vbCrLf)
            DbgPrint("      URCY = " & pVirtualCoord.urcY.ToString & vbCrLf)
            DbgPrint("      LLCX = " & pVirtualCoord.llcX.ToString & vbCrLf)
            DbgPrint("      LLCY = " & pVirtualCoord.llcY.ToString & vbCrLf)
            DbgPrint("      LRCX = " & pVirtualCoord.lrcX.ToString & vbCrLf)
            DbgPrint("      LRCY = " & pVirtualCoord.lrcY.ToString & vbCrLf)
            DbgPrint("      nStrengthLeftOut = " & pnStrengthLeftOut.ToString & vbCrLf)
            DbgPrint("      nStrengthRightOut = " & pnStrengthRightOut.ToString & vbCrLf)
            DbgPrint("      nStrengthTopOut = " & pnStrengthTopOut.ToString & vbCrLf)
            DbgPrint("      nStrengthBottomOut = " & pnStrengthBottomOut.ToString & vbCrLf)
        End If

    End Function

#End Region

#Region "ClassAutoRedactFunctions"
    ''' <summary>
    ''' Copies the engine and count fields of m_RedactResult. Like the other GetRedact subs, it
    ''' reflects only the latest ReadAutoRedact.
    ''' </summary>
    Public Sub GetRedactInfo(ByRef nEngineVersion As Integer, ByRef nInputStyle As Integer, ByRef nCheckStyle As Integer, ByRef nEstDPI As Integer, ByRef nPayerRegionCount As Integer, ByRef nPayeeRegionCount As Integer)

        nEngineVersion = m_RedactResult.nEngineVersion
        nInputStyle = m_RedactResult.nInputStyle
        nCheckStyle = m_RedactResult.nCheckStyle
        nEstDPI = m_RedactResult.nEstDPI
        nPayerRegionCount = m_RedactResult.nPayerRegionCount
        nPayeeRegionCount = m_RedactResult.nPayeeRegionCount

    End Sub

    ''' <summary>
    ''' Returns the MICR box from m_RedactResult as stored by the latest ReadAutoRedact: X and Y,
    ''' then DX and DY.
    ''' </summary>
    Public Sub GetRedactMICRInfo(ByRef nMicrXRoi As Integer, ByRef nMicrYRoi As Integer, ByRef nMicrDXRoi As Integer, ByRef nMicrDYRoi As Integer)

        nMicrXRoi = m_RedactResult.nMicrXRoi
        nMicrYRoi = m_RedactResult.nMicrYRoi
        nMicrDXRoi = m_RedactResult.nMicrDXRoi
        nMicrDYRoi = m_RedactResult.nMicrDYRoi

    End Sub

    ''' <summary>
    ''' Same pattern as GetRedactMICRInfo for the payer box, plus its confidence value.
    ''' </summary>
    Public Sub GetRedactPayerInfo(ByRef nPayerXRoi As Integer, ByRef nPayerYRoi As Integer, ByRef nPayerDXRoi As Integer, ByRef nPayerDYRoi As Integer, ByRef nPayerConfidence As Integer)

        nPayerXRoi = m_RedactResult.nPayerXRoi
        nPayerYRoi = m_RedactResult.nPayerYRoi
        nPayerDXRoi = m_RedactResult.nPayerDXRoi
        nPayerDYRoi = m_RedactResult.nPayerDYRoi
        nPayerConfidence = m_RedactResult.nPayerConfidence

    End Sub

    ''' <summary>
    ''' Same pattern for the payee box and its confidence value.
    ''' </summary>
    Public Sub GetRedactPayeeInfo(ByRef nPayeeXRoi As Integer, ByRef nPayeeYRoi As Integer, ByRef nPayeeDXRoi As Integer, ByRef nPayeeDYRoi As Integer, ByRef nPayeeConfidence As Integer)

        nPayeeXRoi = m_RedactResult.nPayeeXRoi
        nPayeeYRoi = m_RedactResult.nPayeeYRoi
        nPayeeDXRoi = m_RedactResult.nPayeeDXRoi
        nPayeeDYRoi = m_RedactResult.nPayeeDYRoi
        nPayeeConfidence = m_RedactResult.nPayeeConfidence

    End Sub

    ''' <summary>
    ''' Same pattern for the signature box and its confidence value.
    ''' </summary>
    Public Sub GetRedactSignatureInfo(ByRef nSignatureXRoi As Integer, ByRef nSignatureYRoi As Integer, ByRef nSignatureDXRoi As Integer, ByRef nSignatureDYRoi As Integer, ByRef nSignatureConfidence As Integer)

        nSignatureXRoi = m_RedactResult.nSignatureXRoi
        nSignatureYRoi = m_RedactResult.nSignatureYRoi
        nSignatureDXRoi = m_RedactResult.nSignatureDXRoi
        nSignatureDYRoi = m_RedactResult.nSignatureDYRoi
        nSignatureConfidence = m_RedactResult.nSignatureConfidence

    End Sub

    ''' <summary>
    ''' Reads the work image with ampReadMicrAutoRedact, which also fills m_RedactResult for the
    ''' GetRedact subs, and returns the native status, or 1 when no work image is loaded. strMICR
    ''' always comes from m_ampMICRInfo, which takes this read's result only on success.
    ''' nRedactCount is the count reported by the native call.
    ''' </summary>
    Public Function ReadAutoRedact(ByRef strMICR As String, ByRef nStyle As Integer, ByRef nRedactCount As Integer) As Integer

        Dim micrInfo As New ZalleFenAPI.ampMICRINFO
        Dim Status As Integer
        Dim i As Integer
        Dim DoneImageUpdate As Integer
        Dim DoneCombo As Integer
        Dim MicrResults As String = ""
        Dim intMicrCount As Integer = 0
        Dim currentChar As Byte
        Dim RejectCount As Integer
        Dim CharCount As Integer
        Dim nTotalGood As Integer
        Dim nCharRedactCount As Integer
        Dim nFoundRedactCount As Integer
        Dim nStrength As Integer
        Dim pImage As System.IntPtr = IntPtr.Zero

        ReadAutoRedact = 0
        ' The per-read skew and flag members are reset at entry. After a failed read they
        ' therefore read 0 rather than values from an earlier image.
        m_micr_dblSkew = 0
        m_micr_nDone180 = 0
        m_micr_nDoneRepair = 0
        m_micr_nDoneUpdate = 0
        m_micr_nDoneCombo = 0

        If (m_nDebugTraceEnable <> 0) Then DbgPrint("You have called ReadAutoRedact!" & vbCrLf)

        nInitMicrInfo(m_ampMICRInfo)
        micrInfo.Initialize()
        micrInfo.ZeroMemory()
        ' The input path is m_micr_szAppDirectory plus a backslash and storage.dat, written into
        ' the infile byte field.
        StringToBytes(m_micr_szAppDirectory & "\storage.dat", micrInfo.infile)
        StringToBytes("", micrInfo.outfile)
        ' pImage is copied before the null check, and on the null path it is never used.
        pImage = m_pWorkImage

        If m_pWorkImage = IntPtr.Zero Then
            Status = 1
        Else
            Status = 0
            DoneImageUpdate = 1
            DoneCombo = 0
            nStrength = 0
            nTotalGood = TOTALGOODINIT
            CharCount = 0
            RejectCount = 0
            nCharRedactCount = 0
            intMicrCount = 0
            ' nSetupMICRParam runs after Initialize and ZeroMemory and before the read. Moving the
            ' reset after it would clear whatever it set.
            nSetupMICRParam(micrInfo)
            ' nStyle is passed by reference straight to the native call. nFoundRedactCount is the
            ' value later returned as nRedactCount.
            Status = ZalleFenAPI.ampReadMicrAutoRedact(pImage, micrInfo, m_RedactResult, nStyle, nFoundRedactCount)

            'Store off the regions that were last used...
            m_micr_nRegionLeft = micrInfo.percent(MICR_XROI_INDEX)
            ' Region bounds are saved whatever the status: right is left plus width and bottom is
            ' top plus height, in the percent values of micrInfo. For a left of 10 and a width of
            ' 60, the right edge is 70.
            m_micr_nRegionRight = m_micr_nRegionLeft + micrInfo.percent(MICR_DXROI_INDEX)
            m_micr_nRegionTop = micrInfo.percent(MICR_YROI_INDEX)
            m_micr_nRegionBottom = m_micr_nRegionTop + micrInfo.percent(MICR_DYROI_INDEX)

            ' Only a zero status terminates the text, counts characters and stores micrInfo into
            ' m_ampMICRInfo, which GetOut and the caller then read.
            If Status = 0 Then
                'Terminate the MicrResults with a Null   ' must to do this here
                i = micrInfo.lastchar
                ' lastchar is clamped before it indexes resultchar. A negative value, or one at or
                ' past the end, puts the terminator in the last byte instead. With a 64-byte array
                ' and lastchar 70, byte 63 becomes 0.
                If i < 0 Or i >= micrInfo.resultchar.Length Then
                    i = micrInfo.resultchar.Length - 1
                End If
                micrInfo.resultchar(i) = 0

                ' The loop below stops at Math.Min(lastchar, length) - 1, which keeps reads inside
                ' the array. With lastchar at 0 or below it does not run, and both counts stay 0.
                CharCount = 0
                RejectCount = 0
                ' Bytes equal to &H2A are counted in RejectCount, spaces are skipped, and every
                ' other byte before lastchar counts in CharCount. For "12 34*" that gives a
                ' CharCount of 4 and a RejectCount of 1.
                For i = 0 To Math.Min(micrInfo.lastchar, micrInfo.resultchar.Length) - 1
                    currentChar = micrInfo.resultchar(i)
                    If currentChar = &H2A Then
                        RejectCount = RejectCount + 1
                    ElseIf currentChar = &H20 Then
                    Else
                        CharCount = CharCount + 1
                    End If
                Next i

                ' Rejects were already kept out of CharCount, so this subtracts them a second
                ' time. For the "12 34*" case that is 4 - 1, giving 3.
                nCharRedactCount = CharCount - RejectCount

                'Store off the MICR results for later reference.
                m_ampMICRInfo = micrInfo
                intMicrCount = 0
            End If
        End If
GetOut:
        ReadAutoRedact = Status
        ' Skew, Done180 and DoneRepair are taken from m_ampMICRInfo only on success; after a
        ' failure they keep the 0 set at entry.
        If Status = 0 Then
            m_micr_dblSkew = m_ampMICRInfo.Skew
            m_micr_nDone180 = m_ampMICRInfo.Done180
            m_micr_nDoneRepair = m_ampMICRInfo.DoneRepair
        End If

        ' The DoneCombo and DoneImageUpdate lines print the members reset at entry, not the locals
        ' of the same purpose set above.
        If m_nDebugTraceEnable <> 0 Then
            DbgPrint("Post ReadAutoRedact Parameters" & vbCrLf)
            DbgPrint("      MICR Results = " & BytesToString(m_ampMICRInfo.resultchar) & vbCrLf)
            DbgPrint("      DoneRepair = " & m_ampMICRInfo.DoneRepair.ToString & vbCrLf)
            DbgPrint("      Done180 = " & m_ampMICRInfo.Done180.ToString & vbCrLf)
            DbgPrint("      DoneCombo = " & m_micr_nDoneCombo.ToString & vbCrLf)
            DbgPrint("      DoneImageUpdate = " & m_micr_nDoneUpdate.ToString & vbCrLf)
            DbgPrint("      Skew = " & m_ampMICRInfo.Skew.ToString & vbCrLf)
        End If

        ' strMICR is built from m_ampMICRInfo on every path, failures included. On failure it does
        ' not contain this read's result.
        strMICR = BytesToString(m_ampMICRInfo.resultchar)
        ' nFoundRedactCount stays 0 when no work image is loaded, because the native call is
        ' skipped.
        nRedactCount = nFoundRedactCount
        Return Status
    End Function
#End Region

End Class
