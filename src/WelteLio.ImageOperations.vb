' Wraps a native image library around one shared work image, m_pWorkImage. It exposes saving to
' memory or the clipboard, scaling for display, filtering, thresholding, gray promotion,
' interpolation, annotation, resolution access, and version and license queries. Most operations
' first validate the image with CheckWorkImage or a zero-handle test, then call amp* functions
' that report an integer status where 0 means success. Several image-changing methods build a new
' native image, write into it, and only on success free the old work image, store the new handle
' and refresh the cached m_image* metrics and m_nPixelBitDepth. A second handle,
' m_pScaledWorkImage, holds the display copy made by GetScaledImageAddress and lives until the
' next such call.
Imports System.Runtime.InteropServices

Partial Public Class WelteLio


#Region "Private member constants WelteLio"

  ''' <summary>
  ''' Operation code passed to ampGreyImageProcess by style 2 of ThresholdGrayImage; its meaning is
  ''' defined by that native call.
  ''' </summary>
  Protected Const GREYOP_EDGETHRESH As Integer = 19

#End Region

#Region "Private member variables WelteLio"

  ''' <summary>
  ''' Handle to the display copy built by GetScaledImageAddress. The pixel address given to callers
  ''' points into it, and the next call frees and replaces it, so an earlier address must not be
  ''' used after calling again. Zero means no copy exists.
  ''' </summary>
  Protected m_pScaledWorkImage As IntPtr
  ''' <summary>
  ''' Native trace flag, forwarded to ampTraceEnable every time traceEnable is set.
  ''' </summary>
  Protected m_nTraceEnable As Integer
  ''' <summary>
  ''' Trace destination passed with the flag when traceEnable is set; its value at that moment is
  ''' what the native side receives.
  ''' </summary>
  Protected m_szTraceFile As String
  ''' <summary>
  ''' Destination named in the DbgPrint announcement when debugTraceEnable or debugTraceFile is set
  ''' while debug tracing is on.
  ''' </summary>
  Protected m_szDebugTraceFile As String

#End Region


#Region "Public Interface Members"

  ''' <summary>
  ''' Writes the work image into the caller's memory buffer in the requested file type and reports
  ''' the bytes used through pdwBufferUsed. Images below 8 bits per pixel are saved as they are.
  ''' Deeper images are thresholded into a temporary bi-level copy first, so the work image itself
  ''' is not altered by the save. Returns the native status, 0 on success.
  ''' </summary>
  Public Function SaveImageBuffer(ByVal dwBufferAddress As IntPtr, _
                              ByVal dwBufferSize As Integer, _
                              ByVal options As String, _
                              ByVal fileType As String, _
                              ByRef pdwBufferUsed As Integer) As Integer

    Dim rcVal As Integer = 0
    Dim zallefenStatus As Integer
    Dim bitDepth As Integer
    Dim hBilevelImage As IntPtr = IntPtr.Zero
    Dim hGrayImage As IntPtr
    Dim imageWidth As Integer
    Dim imageHeight As Integer
    Dim leftOffset As Integer
    Dim topOffset As Integer
    Dim maxWidth As Integer
    Dim maxHeight As Integer

    hGrayImage = IntPtr.Zero
    bitDepth = 0

    ' A null destination is rejected before any native call, by exception rather than by status
    ' code.
    If (dwBufferAddress = IntPtr.Zero) Then
      Throw New System.Exception("ampImage: SaveImageToMemory")
    End If

    ' Only a 0 status from CheckWorkImage reaches the save; the Else branch below handles every
    ' other value.
    rcVal = CheckWorkImage()

    If (rcVal = 0) Then
      If (m_nDebugTraceEnable) Then
        DbgPrint("SaveImageToMemory: CheckWorkImage passed." + vbCrLf)
      End If

      ' Depth is read only to choose the save path. If this call fails, bitDepth stays 0, which is
      ' below 8, so the work image is saved directly, and m_nPixelBitDepth keeps its old value.
      zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                             imageWidth, _
                                             imageHeight, _
                                             leftOffset, _
                                             topOffset, _
                                             maxWidth, _
                                             maxHeight, _
                                             bitDepth)

      If (zallefenStatus = 0) Then
        m_nPixelBitDepth = bitDepth
      End If

      ' Example: a 1-bit image takes this branch, while an 8-bit grayscale image takes the Else
      ' branch and is reduced to 1 bit before saving.
      If (bitDepth < 8) Then
        rcVal = ampSaveImageBuffer(m_pWorkImage, _
                                    options, _
                                    fileType, _
                                    0, _
                                    dwBufferAddress, _
                                    dwBufferSize, _
                                    pdwBufferUsed)
      Else
        ' convert to bi-level image and save that one to file instead
        If (m_nDebugTraceEnable) Then
          DbgPrint("SaveImageToMemory: source image grayscale." + vbCrLf)
        End If

        ' Both temporaries are created with zero size. If the second creation fails, the first is
        ' freed before throwing so neither handle is left allocated.
        zallefenStatus = ampCreateWorkImage(hBilevelImage, 0, 0)

        If (zallefenStatus <> 0) Then
          Throw New System.Exception("ampImage: SaveImageToMemory - unable to create temp bilevel image")
        End If

        zallefenStatus = ampCreateGrayWorkImage(hGrayImage, 0, 0)

        If (zallefenStatus <> 0) Then
          ampFreeImage(hBilevelImage)
          Throw New System.Exception("ampImage: SaveImageToMemory - unable to create temp grayscale image")
        End If

        ' The work is done on a gray copy because the threshold step changes pixels in place and
        ' must not touch m_pWorkImage. Each later step runs only if every earlier one returned 0,
        ' and the first failing status is carried forward.
        zallefenStatus = ampCopyImage(m_pWorkImage, _
                                    hGrayImage)

        If (zallefenStatus = 0) Then
          ' The enhanced-threshold flag prepares the gray copy for the conversion to 1 bit that
          ' follows.
          zallefenStatus = ampGreyImageProcess(hGrayImage, ampGrayFlags.ampGrayConvertEnhancedThreshold)
          If (zallefenStatus = 0) Then
            zallefenStatus = ampConvertImage(hGrayImage, _
                                            hBilevelImage, _
                                            0, _
                                            0)
            If (zallefenStatus = 0) Then
              ' ampForceToChangePoint is applied to the bi-level result as the last step before
              ' saving.
              zallefenStatus = ampForceToChangePoint(hBilevelImage)
            End If
          End If
        End If

        ' On a conversion failure, rcVal takes that first failing status, the save is skipped, and
        ' the status is returned.
        rcVal = zallefenStatus
        If (zallefenStatus = 0) Then
          rcVal = ampSaveImageBuffer(hBilevelImage, _
                                      options, _
                                      fileType, _
                                      0, _
                                      dwBufferAddress, _
                                      dwBufferSize, _
                                      pdwBufferUsed)
        End If

        ' Both temporary images are freed on success and failure alike. Their free statuses
        ' overwrite zallefenStatus but never rcVal.
        zallefenStatus = ampFreeImage(hBilevelImage)
        zallefenStatus = ampFreeImage(hGrayImage)
      End If

      ' Status 24 from the save is only logged as a possibly undersized buffer; it is still
      ' returned to the caller unchanged.
      If ((rcVal = 24) And (m_nDebugTraceEnable > 0)) Then
        DbgPrint("ampSaveImageToMemory: the buffer size of " + dwBufferSize.ToString + " bytes may have been too small. " & vbCrLf)
      End If

      If (rcVal = 0) Then
        If (m_nDebugTraceEnable) Then
          DbgPrint("SaveImageToMemory: ampSaveImageBuffer passed." + vbCrLf)
        End If
      End If

    Else
      ' Maps CheckWorkImage failures: 96 throws a not-found exception, and 47 or 71 throws an
      ' invalid-argument exception. Any other nonzero code falls through to the return as a plain
      ' status.
      If rcVal = 96 Then
        Throw New System.Exception("ampImage: SaveImageToMemory - file not found")
      End If

      If rcVal = 47 Or rcVal = 71 Then
        Throw New System.Exception("ampImage: SaveImageToMemory - invalid argument")
      End If
    End If

    Return (rcVal)

  End Function

  ''' <summary>
  ''' Produces a display copy of the work image at nDestWidth by nDestHeight and returns its pixel
  ''' address and row pitch for direct reading. nFormat is a bit mask: value 2 selects the gray path
  ''' instead of bi-level scaling, and value 1 inverts the result. An 8-bit result is converted to
  ''' 32-bit color before the address is taken. Returns 0 on success or the first failing native
  ''' status.
  ''' </summary>
  Public Function GetScaledImageAddress(ByVal nDestWidth As Integer, _
                              ByVal nDestHeight As Integer, _
                              ByVal nFormat As Integer, _
                              ByRef pdwBytePitch As Integer, _
                              ByRef pdwAddress As IntPtr) As Integer

    Dim zallefenStatus As Integer = 0
    Dim imageWidth As Integer
    Dim imageHeight As Integer
    Dim imageLeftOffset As Integer
    Dim imageTopOffset As Integer
    Dim imageMaxWidth As Integer
    Dim imageMaxHeight As Integer
    Dim pixelBitDepth As Integer
    Dim hWorkDIB As IntPtr
    Dim tagRect As ampRECT
    Dim pAddress As IntPtr = IntPtr.Zero

    ' Releases the previous display copy first. The handle is cleared even if the free fails, and
    ' a failed free ends the call with that status.
    If (m_pScaledWorkImage <> 0) Then
      zallefenStatus = ampFreeImage(m_pScaledWorkImage)
      m_pScaledWorkImage = New IntPtr(0)
    End If

    If (zallefenStatus <> 0) Then
      Return (zallefenStatus)
    End If

    zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                            imageWidth, _
                                            imageHeight, _
                                            imageLeftOffset, _
                                            imageTopOffset, _
                                            imageMaxWidth, _
                                            imageMaxHeight, _
                                            pixelBitDepth)

    If (zallefenStatus <> 0) Then
      Return (zallefenStatus)
    End If

    ' A zero in any dimension means there are no usable pixels. In that case
    ' CreateCheckSizedImage(1200, 600) is called and the metrics of m_pWorkImage are read again,
    ' so the steps below use the values read after that call.
    If ((imageMaxWidth = 0) Or (imageMaxHeight = 0) Or (imageWidth = 0) Or (imageHeight = 0)) Then
      zallefenStatus = CreateCheckSizedImage(1200, 600)
      If (zallefenStatus <> 0) Then
        Return (zallefenStatus)
      End If

      zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                      imageWidth, _
                                      imageHeight, _
                                      imageLeftOffset, _
                                      imageTopOffset, _
                                      imageMaxWidth, _
                                      imageMaxHeight, _
                                      pixelBitDepth)

      If (zallefenStatus <> 0) Then
        Return (zallefenStatus)
      End If
    End If

    ' Example of the destination choice: nFormat 0 or 1 creates a bi-level image at the
    ' destination size. nFormat 2 or 3 creates a gray image, sized to the destination only when
    ' the source depth is 8 and created with zero size otherwise.
    If ((nFormat And 2) = 0) Then
      zallefenStatus = ampCreateWorkImage(m_pScaledWorkImage, _
                  nDestWidth, _
                  nDestHeight)
    Else
      If (pixelBitDepth = 8) Then
        zallefenStatus = ampCreateGrayWorkImage(m_pScaledWorkImage, _
                      nDestWidth, _
                      nDestHeight)
      Else
        zallefenStatus = ampCreateGrayWorkImage(m_pScaledWorkImage, _
                          0, 0)
      End If
    End If

    If (zallefenStatus <> 0) Then
      Return (zallefenStatus)
    End If

    If ((nFormat And 2) = 0) Then
      ' On the bi-level path, the image is scaled from the source width and height to the
      ' destination size; the constant 50 is passed to ampScaleImage as it stands.
      zallefenStatus = ampScaleImage(m_pWorkImage, _
                  m_pScaledWorkImage, _
                  50, _
                  imageWidth, _
                  nDestWidth, _
                  imageHeight, _
                  nDestHeight)
    Else

      ' With the gray flag set, a 1-bit source is scaled into a device-independent bitmap bounded
      ' by the rectangle from 0,0 to the destination size. That bitmap is then loaded into the
      ' display image.
      If (pixelBitDepth = 1) Then
        ' --- Scale to a DIB
        tagRect.iTop = 0
        tagRect.iLeft = 0
        tagRect.iRight = nDestWidth
        tagRect.iBottom = nDestHeight
        zallefenStatus = ampCreateScaledDIB(m_pWorkImage, _
                        hWorkDIB, _
                        tagRect)
        If (zallefenStatus <> 0) Then
          Return (zallefenStatus)
        End If

        zallefenStatus = ampLoadDIBHandle(m_pScaledWorkImage, _
                         hWorkDIB, _
                         0, _
                         0)

        If (m_nDebugTraceEnable) Then
          DbgPrint("DIB load status = " + zallefenStatus.ToString + vbCrLf)
        End If

      Else
        ' The sizes and depth read here are overwritten by the metrics read after scaling, so no
        ' later step depends on them.
        zallefenStatus = ampGetGrayImageMetrics(m_pScaledWorkImage, _
                                          imageWidth, _
                                          imageHeight, _
                                          imageLeftOffset, _
                                          imageTopOffset, _
                                          imageMaxWidth, _
                                          imageMaxHeight, _
                                          pixelBitDepth)

        ' Grey sources are quick-scaled and then mirrored about the X axis. The mirror step
        ' runs only if the scale succeeded.
        zallefenStatus = ampGrayQuickScaleImage(m_pWorkImage, m_pScaledWorkImage)
        If (zallefenStatus = 0) Then
          zallefenStatus = ampGrayMirrorImage(m_pScaledWorkImage, Asc("X"))
        End If
      End If
    End If

    If (zallefenStatus <> 0) Then
      Return (zallefenStatus)
    End If

    ' Bit value 1 of nFormat inverts the display copy after scaling, so nFormat 3 gives a
    ' gray-path scale followed by inversion.
    If ((nFormat And 1) > 0) Then
      zallefenStatus = ampInvertImage(m_pScaledWorkImage)
      If (zallefenStatus <> 0) Then
        Return (zallefenStatus)
      End If
    End If


    ' Metrics are read from the final display image because the pitch and the color conversion
    ' depend on its depth and allocated width, not on the source's.
    zallefenStatus = ampGetGrayImageMetrics(m_pScaledWorkImage, _
                                           imageWidth, _
                                           imageHeight, _
                                           imageLeftOffset, _
                                           imageTopOffset, _
                                           imageMaxWidth, _
                                           imageMaxHeight, _
                                           pixelBitDepth)

    If (m_nDebugTraceEnable) Then
      DbgPrint(" Metrics status = " + zallefenStatus.ToString + vbCrLf)
    End If

    If (zallefenStatus <> 0) Then
      Return (zallefenStatus)
    End If

    If (m_nDebugTraceEnable) Then
      DbgPrint(" Height  = " + imageHeight.ToString + vbCrLf)
      DbgPrint(" Width   = " + imageWidth.ToString + vbCrLf)
      DbgPrint(" Gray depth   = " + pixelBitDepth.ToString + vbCrLf)
    End If

    ' Pitch is bytes per row. For 1 bit it is imageMaxWidth / 8 rounded up, so 1600 pixels gives
    ' 200 bytes and 1601 gives 201. Any other depth is treated as 4 bytes per pixel.
    If (pixelBitDepth = 1) Then
      pdwBytePitch = (imageMaxWidth + 7) \ 8
    Else
      pdwBytePitch = imageMaxWidth * 4
    End If

    Dim colorBuffer As IntPtr
    ' The status is reset so that images whose depth is not 8 pass straight to the address lookup
    ' below.
    zallefenStatus = 0
    ' --- Check the gray depth, convert processed 256 images to color images
    If (pixelBitDepth = 8) Then
      ' Example: an 8-bit display copy 640 pixels wide is converted into a new color image. On
      ' success the gray copy is freed, the color image becomes m_pScaledWorkImage, and the pitch
      ' is recomputed from the color image as 640 * 4 = 2560 bytes. On any failure the color
      ' buffer is freed and the gray copy is kept, but the call still returns the error status.
      zallefenStatus = ampCreateColorWorkImage(colorBuffer, 0, 0, 0)

      If (zallefenStatus = 0) Then
        zallefenStatus = ampConvertImage(m_pScaledWorkImage, _
                              colorBuffer, _
                              0, _
                              0)
      End If

      If (zallefenStatus = 0) Then
        zallefenStatus = ampGetGrayImageMetrics(colorBuffer, _
                                          imageWidth, _
                                          imageHeight, _
                                          imageLeftOffset, _
                                          imageTopOffset, _
                                          imageMaxWidth, _
                                          imageMaxHeight, _
                                          pixelBitDepth)
      End If

      If (zallefenStatus = 0) Then
        ampFreeImage(m_pScaledWorkImage)
        m_pScaledWorkImage = colorBuffer
        If (m_nDebugTraceEnable) Then
          DbgPrint(" Using 32-bit color.")
        End If
        pdwBytePitch = imageMaxWidth * 4
      Else
        ampFreeImage(colorBuffer)
      End If

    End If

    ' pdwAddress is set only when every step succeeds, but pdwBytePitch may already have been
    ' written before an earlier failure return.
    If (zallefenStatus = 0) Then
      ' The address is taken from whatever m_pScaledWorkImage now holds, which is the color copy
      ' when the conversion succeeded.
      zallefenStatus = ampGetImageAddress(m_pScaledWorkImage, _
                        pAddress)
    End If

    If (m_nDebugTraceEnable) Then
      DbgPrint(" Address status = " + zallefenStatus.ToString + vbCrLf)
      DbgPrint(" Pixel Address = " + pAddress.ToString + vbCrLf)
    End If

    If (zallefenStatus <> 0) Then
      Return (zallefenStatus)
    End If

    pdwAddress = pAddress
    Return (0)

  End Function

  ''' <summary>
  ''' Runs a named native filter from the work image into a temporary image, copies the result back
  ''' into m_pWorkImage, and frees the temporary. Returns CheckWorkImage's or the filter's status. A
  ''' filter status of 47 and any failure to create or copy the temporary throw instead.
  ''' </summary>
  Public Function FilterImage(ByVal filterStyle As String, _
                                ByVal filterSubcode As String, _
                                ByVal threshold As Integer) As Integer

    Dim rcVal As Integer = 0
    Dim zallefenStatus As Integer
    Dim hFilterImage As IntPtr

    ' The temporary is created before validation, so it exists even when CheckWorkImage fails.
    ' That path skips the filter and the copy, and the free at the end releases it.
    zallefenStatus = ampCreateWorkImage(hFilterImage, 0, 0)

    If (zallefenStatus <> 0) Then
      Throw New System.Exception("ampImage: FilterImage - create image error")
    End If

    rcVal = CheckWorkImage()

    If (rcVal = 0) Then
      If (m_nDebugTraceEnable) Then
        DbgPrint("FilterImage: CheckWorkImage passed." + vbCrLf)
      End If

      rcVal = ampFilterImage(m_pWorkImage, _
                               hFilterImage, _
                               filterStyle, _
                               filterSubcode, _
                               threshold)

      If (rcVal = 0) Then
        If (m_nDebugTraceEnable) Then
          DbgPrint("FilterImage: ampFilterImage passed." + vbCrLf)
        End If
      Else
        ' Only 47 becomes an exception. Any other filter failure is returned as a status after the
        ' temporary is freed at the end.
        If rcVal = 47 Then
          ampFreeImage(hFilterImage)
          Throw New System.Exception("ampImage: FilterImage - invalid argument")
        End If
      End If
    End If

    ' The copy back runs only when CheckWorkImage and the filter succeeded. A copy failure throws.
    If (rcVal = 0) Then zallefenStatus = ampCopyImage(hFilterImage, _
                                 m_pWorkImage)

    If (zallefenStatus <> 0) Then
      ampFreeImage(hFilterImage)
      Throw New System.Exception("ampImage: FilterImage - copy image error")
    End If

    zallefenStatus = ampFreeImage(hFilterImage)

    Return (rcVal)

  End Function

  ''' <summary>
  ''' Horizontal resolution of the loaded image. The getter returns 0 when CheckWorkImage fails and
  ''' throws when no image is flagged as loaded.
  ''' </summary>
  Public Property xResolution() As Integer
    Get
      Dim rcVal As Integer
      Dim zallefenStatus As Integer
      Dim resolutionX As Integer
      Dim resolutionY As Integer

      rcVal = CheckWorkImage()

      If (rcVal = 0) Then
        If (m_nDebugTraceEnable) Then
          DbgPrint("get_xResolution: CheckWorkImage passed." + vbCrLf)
        End If

        If (m_bImageIsLoaded = True) Then
          If (m_nDebugTraceEnable) Then
            DbgPrint("get_xResolution: Image Is Loaded." + vbCrLf)
          End If

          zallefenStatus = ampGetImageResolution(m_pWorkImage, _
                                                resolutionX, _
                                                resolutionY)
        Else
          Throw New System.Exception("ampImage: xResolution - no image loaded.")
        End If
      End If

      Return (resolutionX)
    End Get
    Set(ByVal Value As Integer)
      ' Both axes are read first so the vertical value can be written back unchanged alongside the
      ' new horizontal one. When CheckWorkImage fails, the set does nothing.
      Dim rcVal As Integer
      Dim zallefenStatus As Integer
      Dim resolutionX As Integer
      Dim resolutionY As Integer

      rcVal = CheckWorkImage()

      If (rcVal = 0) Then
        If (m_nDebugTraceEnable) Then
          DbgPrint("put_xResolution: CheckWorkImage passed." + vbCrLf)
        End If

        If (m_bImageIsLoaded = True) Then

          If (m_nDebugTraceEnable) Then
            DbgPrint("put_xResolution: Image Is Loaded." + vbCrLf)
          End If

          zallefenStatus = ampGetImageResolution(m_pWorkImage, _
                                                resolutionX, _
                                                resolutionY)

          zallefenStatus = ampSetImageResolution(m_pWorkImage, _
                                                Value, _
                                                resolutionY)
        Else
          Throw New System.Exception("ampImage: xResolution - no image loaded.")
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Vertical counterpart of xResolution with the same checks: it returns 0 when CheckWorkImage
  ''' fails and throws when nothing is loaded.
  ''' </summary>
  Public Property yResolution() As Integer
    Get
      Dim rcVal As Integer
      Dim zallefenStatus As Integer
      Dim resolutionX As Integer
      Dim resolutionY As Integer

      rcVal = CheckWorkImage()

      If (rcVal = 0) Then
        If (m_nDebugTraceEnable) Then
          DbgPrint("get_yResolution: CheckWorkImage passed." + vbCrLf)
        End If

        If (m_bImageIsLoaded = True) Then

          If (m_nDebugTraceEnable) Then
            DbgPrint("get_yResolution: Image Is Loaded." + vbCrLf)
          End If

          zallefenStatus = ampGetImageResolution(m_pWorkImage, _
                                                resolutionX, _
                                                resolutionY)

        Else
          Throw New System.Exception("ampImage: yResolution - no image loaded.")
        End If
      End If
      Return (resolutionY)
    End Get
    Set(ByVal Value As Integer)
      ' Mirrors the xResolution setter: the horizontal value is kept and the vertical one
      ' replaced.
      Dim rcVal As Integer
      Dim zallefenStatus As Integer
      Dim resolutionX As Integer
      Dim resolutionY As Integer

      rcVal = CheckWorkImage()

      If (rcVal = 0) Then
        If (m_nDebugTraceEnable) Then
          DbgPrint("put_yResolution: CheckWorkImage passed." + vbCrLf)
        End If

        If (m_bImageIsLoaded = True) Then

          If (m_nDebugTraceEnable) Then
            DbgPrint("put_yResolution: Image Is Loaded." + vbCrLf)
          End If

          zallefenStatus = ampGetImageResolution(m_pWorkImage, _
                                                resolutionX, _
                                                resolutionY)

          zallefenStatus = ampSetImageResolution(m_pWorkImage, _
                                                resolutionX, _
                                                Value)
        Else
          Throw New System.Exception("ampImage: yResolution - no image loaded.")
        End If

      End If
    End Set
  End Property

  ''' <summary>
  ''' Returns the image window through the ByRef arguments as width, height, left and top, read by
  ''' ampGetImageMetrics with zeros for its last two arguments. A CheckWorkImage failure is returned
  ''' as a status with the outputs untouched; an unloaded image throws.
  ''' </summary>
  Public Function GetWindow(ByRef left As Integer, _
                              ByRef top As Integer, _
                              ByRef width As Integer, _
                              ByRef height As Integer) As Integer

    Dim rcVal As Integer

    rcVal = CheckWorkImage()

    If (rcVal = 0) Then
      If (m_bImageIsLoaded = True) Then
        rcVal = ampGetImageMetrics(m_pWorkImage, _
                                    width, _
                                    height, _
                                    left, _
                                    top, _
                                    0, _
                                    0)
      Else
        Throw New System.Exception("ampImage::GetWindow - no image loaded.")
      End If
    End If

    Return (rcVal)
  End Function

  ''' <summary>
  ''' Puts the work image on the clipboard through the given window handle. With no work image it
  ''' returns status 3 without calling the native function; otherwise it returns ampSaveClipboard's
  ''' status.
  ''' </summary>
  Public Function SaveImageToClipboard(ByVal hWnd As Integer) As Integer
    Dim rcVal As Integer = 0
    Dim zallefenStatus As Integer

    If (m_pWorkImage = 0) Then
      If (m_nDebugTraceEnable) Then
        DbgPrint("SaveImageToClipboard: Image does not exist" + vbCrLf)
      End If
      rcVal = 3
    Else
      zallefenStatus = ampSaveClipboard(m_pWorkImage, hWnd)
      rcVal = zallefenStatus
    End If

    Return (rcVal)
  End Function

  ''' <summary>
  ''' Reports the native library file version as four numbers. The outputs are zeroed first, so a
  ''' failed query leaves all four at 0. The version text is logged either way when debug tracing is
  ''' on.
  ''' </summary>
  Public Function GetZallefenVersion(ByRef pMajor1 As Integer, ByRef pMajor2 As Integer, ByRef pMinor1 As Integer, ByRef pMinor2 As Integer) As Integer
    Dim rc As Integer
    Dim strVersion As String = ""
    Dim lMajor1 As Integer
    Dim lMajor2 As Integer
    Dim lMinor1 As Integer
    Dim lMinor2 As Integer

    pMajor1 = 0
    pMajor2 = 0
    pMinor1 = 0
    pMinor2 = 0

    rc = ZalleFenAPI.ampGetFileVersion(strVersion, lMajor1, lMajor2, lMinor1, lMinor2)

    If (rc = 0) Then
      pMajor1 = lMajor1
      pMajor2 = lMajor2
      pMinor1 = lMinor1
      pMinor2 = lMinor2
    End If

    If m_nDebugTraceEnable Then
      DbgPrint("GetZallefenVersion: " + strVersion + vbCrLf)
    End If

    Return (rc)
  End Function

  Public Function GetCOMVersion(ByRef strVersion As String, ByRef major1 As Integer, ByRef major2 As Integer, ByRef minor1 As Integer, ByRef minor2 As Integer) As Integer
    Dim rcVal As Integer = 0

    major1 = __AMP_COMFILE_VERSION(0)
    major2 = __AMP_COMFILE_VERSION(1)
    minor1 = __AMP_COMFILE_VERSION(2)
    minor2 = __AMP_COMFILE_VERSION(3)

    strVersion = "MelsaRia, Inc. ZalleFen NET - " + major1.ToString + "." + major2.ToString + "." + minor1.ToString + "." + minor2.ToString

    If (m_nDebugTraceEnable) Then
      DbgPrint("GetCOMVersion: " + strVersion + vbCrLf)
    End If

    Return (rcVal)
  End Function

  ''' <summary>
  ''' Returns the license expiry text and license bits from ampGetLicenseInfo. pAMPLicenseBits is
  ''' zeroed first and stays 0 when the status is positive. strExpDate is set only when the status
  ''' is 0.
  ''' </summary>
  Public Function GetLicenseInfo(ByRef strExpDate As String, ByRef pAMPLicenseBits As Integer) As Integer
    Dim rc As Integer
    Dim expDate As Integer = 0
    Dim bits As Integer
    Dim dateTime As Integer = 0
    Dim licenseKeys As Integer = 0
    Dim strLicenseInfo As String = ""

    pAMPLicenseBits = 0

    rc = ZalleFenAPI.ampGetLicenseInfo(expDate, bits)
    If (rc = 0) Then
      ' An expiry value of -1 means no expiry; any other value is a count of seconds added to the
      ' origin below. Example: 86400 adds exactly one day. The result is written as a two-digit
      ' month, a two-digit day and a four-digit year, separated by slashes.
      If (expDate = "-1") Then
        strExpDate = "Does not expire"
      Else
        Dim timeOrigin As DateTime = New DateTime(1970, 1, 1)
        Dim timeUSA As DateTime
        Dim seconds As Integer
        seconds = CInt(expDate)
        timeUSA = timeOrigin.AddSeconds(seconds)
        strExpDate = "Expires " + timeUSA.Month.ToString("00") + "/" + timeUSA.Day.ToString("00") + "/" + timeUSA.Year.ToString("0000")
      End If
    End If
    ' Only a positive status returns early. A zero status, or a negative one, falls through and
    ' copies the bits.
    If (rc > 0) Then
      Return (rc)
    End If

    pAMPLicenseBits = bits

    Return (rc)

  End Function

  ''' <summary>
  ''' Fetches the native message text for a status code returned by these methods. strMessage is
  ''' filled by the native call, and the lookup's own status is returned.
  ''' </summary>
  Public Function GetMessage(ByVal rcVal As Integer, _
                               ByRef strMessage As String) As Integer
    Dim zallefenStatus As Integer = 0

    zallefenStatus = ampGetMessageText(rcVal, strMessage)

    Return (zallefenStatus)
  End Function

  ''' <summary>
  ''' Draws text inside a rectangle of the work image with the given font settings. The arguments
  ''' arrive as top, left, right and bottom and are regrouped into an ampRECT. A CheckWorkImage
  ''' failure is returned as a status, while any annotation failure throws.
  ''' </summary>
  Public Function AnnotateImage(ByVal outputText As String, _
                                ByVal fontStyle As String, _
                                ByVal fontOptions As String, _
                                ByVal rectTop As Integer, _
                                ByVal rectLeft As Integer, _
                                ByVal rectRight As Integer, _
                                ByVal rectBottom As Integer) As Integer

    Dim rcVal As Integer = 0
    Dim tagRect As ampRECT

    rcVal = CheckWorkImage()

    If (rcVal = 0) Then
      If (m_nDebugTraceEnable) Then
        DbgPrint("AnnotateImage: CheckWorkImage passed." + vbCrLf)
      End If

      tagRect.iLeft = rectLeft
      tagRect.iTop = rectTop
      tagRect.iRight = rectRight
      tagRect.iBottom = rectBottom
      rcVal = ampAnnotateImage(m_pWorkImage, _
                                outputText, _
                                fontStyle, _
                                fontOptions, _
                                tagRect)

      If (rcVal = 0) Then
        If (m_nDebugTraceEnable) Then
          DbgPrint("AnnotateImage: ampAnnotateImage passed." + vbCrLf)
        End If
      Else
        Throw New System.Exception("AnnotateImage: General error")
      End If

    End If

    Return (rcVal)
  End Function

  ''' <summary>
  ''' Replaces the work image with an interpolated grayscale version. A 1-bit image is first
  ''' promoted through PromoteBilevelImage, which itself swaps m_pWorkImage, so the interpolation
  ''' reads the promoted image. On success the old image is freed, the new one is stored, and the
  ''' cached sizes, offsets and depth are refreshed.
  ''' </summary>
  Public Function InterpolateGrayImage() As Integer

    Dim rcVal As Integer = 0
    Dim maxWidth As Integer
    Dim maxHeight As Integer
    Dim imageWidth As Integer
    Dim imageHeight As Integer
    Dim imageLeftOffset As Integer
    Dim imageTopOffset As Integer
    Dim pixelBitDepth As Integer
    Dim zallefenStatus As Integer = 0

    ' --- Verify we have an image loaded
    If (m_pWorkImage = 0) Then
      Throw New System.Exception("ampImage: InterpolateGrayImage - no image loaded.")
    End If

    zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                           imageWidth, _
                                           imageHeight, _
                                           imageLeftOffset, _
                                           imageTopOffset, _
                                           maxWidth, _
                                           maxHeight, _
                                           pixelBitDepth)

    ' --- If this is a bilevel image load it with zero padded grayscale pixel data
    If (pixelBitDepth = 1) And (zallefenStatus = 0) Then
      zallefenStatus = PromoteBilevelImage()
    End If

    ' Any failure from the metrics read or the promotion is returned without creating a
    ' destination image.
    If (zallefenStatus <> 0) Then
      rcVal = zallefenStatus
    Else
      ' --- Create a destination image
      Dim pDestImage As IntPtr
      ' The destination is created with zero size; ampGrayInterpolate writes into it.
      zallefenStatus = ampCreateGrayWorkImage(pDestImage, 0, 0)

      If (zallefenStatus <> 0) Then
        rcVal = zallefenStatus
      Else
        zallefenStatus = ampGrayInterpolate(m_pWorkImage, _
                                           pDestImage)

        If (zallefenStatus = 0) Then
          ampFreeImage(m_pWorkImage)
          m_pWorkImage = pDestImage
          ' The status of this refresh becomes the return value, so a metrics failure is reported
          ' even though the swap has already happened.
          zallefenStatus = ampGetGrayImageMetrics(pDestImage, _
                                                 imageWidth, _
                                                 imageHeight, _
                                                 m_imageLeftOffset, _
                                                 m_imageTopOffset, _
                                                 m_imageMaxWidth, _
                                                 m_imageMaxHeight, _
                                                 pixelBitDepth)
          m_imageWidth = imageWidth
          m_imageHeight = imageHeight
          m_nPixelBitDepth = pixelBitDepth
        Else
          ampFreeImage(pDestImage)
        End If
        rcVal = zallefenStatus
      End If
    End If

    Return (rcVal)

  End Function

  ''' <summary>
  ''' Converts the work image into a new 8-bit gray image and makes that the work image. An image
  ''' already reporting depth 8 is left as it is and 0 is returned. Any other case, including a
  ''' failed metrics read, goes through the conversion. On success it sets m_nGrayImageEnable to 1,
  ''' which makes the pixelBitDepth property report the real depth instead of thresholding to
  ''' bi-level.
  ''' </summary>
  Public Function PromoteBilevelImage() As Integer

    Dim rcVal As Integer = 0
    Dim maxWidth As Integer
    Dim maxHeight As Integer
    Dim imageWidth As Integer
    Dim imageHeight As Integer
    Dim imageLeftOffset As Integer
    Dim imageTopOffset As Integer
    Dim pixelBitDepth As Integer
    Dim zallefenStatus As Integer = 0

    ' --- Verify we have an image loaded
    If (m_pWorkImage = 0) Then
      Throw New System.Exception("ampImage: PromoteBilevelImage - no image loaded.")
    End If

    zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                           imageWidth, _
                                           imageHeight, _
                                           imageLeftOffset, _
                                           imageTopOffset, _
                                           maxWidth, _
                                           maxHeight, _
                                           pixelBitDepth)

    ' --- If this is a bilevel image load it with zero padded grayscale pixel data
    If (pixelBitDepth = 8) And (zallefenStatus = 0) Then
      rcVal = 0
    Else
      ' --- Create a destination image
      Dim pDestImage As IntPtr
      zallefenStatus = ampCreateGrayWorkImage(pDestImage, 0, 0)

      If (zallefenStatus <> 0) Then
        rcVal = zallefenStatus
      Else
        ' The original is freed only after the conversion succeeds. On failure the new image is
        ' freed and m_pWorkImage is unchanged.
        zallefenStatus = ampConvertImage(m_pWorkImage, _
                                            pDestImage, _
                                            0, _
                                            0)

        If (zallefenStatus = 0) Then
          ampFreeImage(m_pWorkImage)
          m_pWorkImage = pDestImage
          zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                                 imageWidth, _
                                                 imageHeight, _
                                                 m_imageLeftOffset, _
                                                 m_imageTopOffset, _
                                                 m_imageMaxWidth, _
                                                 m_imageMaxHeight, _
                                                 pixelBitDepth)
          m_imageWidth = imageWidth
          m_imageHeight = imageHeight
          m_nPixelBitDepth = pixelBitDepth
          m_nGrayImageEnable = 1
        Else
          ampFreeImage(pDestImage)
        End If
        rcVal = zallefenStatus
      End If
    End If

    Return (rcVal)

  End Function

  ''' <summary>
  ''' Reduces a non-bi-level work image to bi-level by one of four methods chosen by nStyle, then
  ''' refreshes the cached metrics. A work image already reporting depth 1 is left unchanged and 0
  ''' is returned. Each style produces its result in a new bi-level destination that is swapped in
  ''' only on success.
  ''' </summary>
  Public Function ThresholdGrayImage(ByVal nStyle As Integer, _
                                      ByVal nValue1 As Integer, _
                                      ByVal nValue2 As Integer) As Integer

    Dim rcVal As Integer = 0
    Dim maxWidth As Integer
    Dim maxHeight As Integer
    Dim imageWidth As Integer
    Dim imageHeight As Integer
    Dim imageLeftOffset As Integer
    Dim imageTopOffset As Integer
    Dim pixelBitDepth As Integer
    Dim zallefenStatus As Integer = 0

    ' --- Verify we have an image loaded
    If (m_pWorkImage = 0) Then
      Throw New System.Exception("ampImage: ThresholdGrayImage - no image loaded.")
    End If

    zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                           imageWidth, _
                                           imageHeight, _
                                           imageLeftOffset, _
                                           imageTopOffset, _
                                           maxWidth, _
                                           maxHeight, _
                                           pixelBitDepth)


    ' --- If this is a bilevel image load it with zero padded grayscale pixel data
    If (pixelBitDepth = 1) And (zallefenStatus = 0) Then
      rcVal = 0
    Else
      ' --- Create a destination image
      Dim pDestImage As IntPtr
      ' A single zero-sized bi-level destination serves every style. Styles 1 to 3 fill it through
      ' ampConvertImage, and style 0 fills it through ampDynamicThreshold.
      zallefenStatus = ampCreateWorkImage(pDestImage, 0, 0)

      If (zallefenStatus <> 0) Then
        rcVal = zallefenStatus
      Else
        ' Style 0: nValue1 picks a preset and nValue2 is passed as the third argument, in
        ' DynamicThresholdGrayImage's order of dblPCS, nAbsoluteBlackThreshold, nHistogramEnable
        ' and nLowPassEnable. Value 0 uses 0.07 with histogram 0 and low-pass 1; value 1 uses
        ' 0.15, 1, 1; value 2 uses 0.07, 0, 0; value 3 uses 0.15, 1, 0. Any other value passes 0,
        ' 0, 1, 1 and ignores nValue2.
        Select Case (nStyle)
          Case 0
            Select Case (nValue1)
              Case 0
                zallefenStatus = ampDynamicThreshold(m_pWorkImage, _
                                                    pDestImage, _
                                                    0.07, _
                                                    nValue2, _
                                                    0, _
                                                    1)
              Case 1
                zallefenStatus = ampDynamicThreshold(m_pWorkImage, _
                                                    pDestImage, _
                                                    0.15, _
                                                    nValue2, _
                                                    1, _
                                                    1)
              Case 2
                zallefenStatus = ampDynamicThreshold(m_pWorkImage, _
                                                    pDestImage, _
                                                    0.07, _
                                                    nValue2, _
                                                    0, _
                                                    0)
              Case 3
                zallefenStatus = ampDynamicThreshold(m_pWorkImage, _
                                                    pDestImage, _
                                                    0.15, _
                                                    nValue2, _
                                                    1, _
                                                    0)
              Case Else
                zallefenStatus = ampDynamicThreshold(m_pWorkImage, _
                                                    pDestImage, _
                                                    0, _
                                                    0, _
                                                    1, _
                                                    1)
            End Select
            ' On success the original is freed and the destination becomes the work image. On
            ' failure the destination is freed here, which is why the cleanup after the Select
            ' skips style 0.
            If (zallefenStatus = 0) Then
              ampFreeImage(m_pWorkImage)
              m_pWorkImage = pDestImage
            Else
              ampFreeImage(pDestImage)
            End If
          ' Styles 1 to 3 first process the gray work image in place and then convert it into the
          ' bi-level destination. If the in-place step succeeds but the conversion fails, the work
          ' image stays gray but already processed. Style 1 passes 0 for nValue1 = 0 and 1 for any
          ' other value.
          Case 1
            If (nValue1 = 0) Then
              zallefenStatus = ampGrayAdaptiveThreshold(m_pWorkImage, 0)
            Else
              zallefenStatus = ampGrayAdaptiveThreshold(m_pWorkImage, 1)
            End If
            If (zallefenStatus = 0) Then
              zallefenStatus = ampConvertImage(m_pWorkImage, _
                                              pDestImage, _
                                              0, _
                                              0)
              If (zallefenStatus = 0) Then
                ampFreeImage(m_pWorkImage)
                m_pWorkImage = pDestImage
              End If
            End If
          Case 2
            zallefenStatus = ampGreyImageProcess(m_pWorkImage, GREYOP_EDGETHRESH)
            If (zallefenStatus = 0) Then
              zallefenStatus = ampConvertImage(m_pWorkImage, _
                                              pDestImage, _
                                              0, _
                                              0)
              If (zallefenStatus = 0) Then
                ampFreeImage(m_pWorkImage)
                m_pWorkImage = pDestImage
              End If
            End If
          Case 3
            ' nValue1 values 0, 1 and any other value select GREYOP_LOTHRESH, GREYOP_MEDTHRESH and
            ' GREYOP_HITHRESH respectively.
            If (nValue1 = 0) Then
              zallefenStatus = ampGreyImageProcess(m_pWorkImage, GREYOP_LOTHRESH)
            ElseIf (nValue1 = 1) Then
              zallefenStatus = ampGreyImageProcess(m_pWorkImage, GREYOP_MEDTHRESH)
            Else
              zallefenStatus = ampGreyImageProcess(m_pWorkImage, GREYOP_HITHRESH)
            End If

            If (zallefenStatus = 0) Then
              zallefenStatus = ampConvertImage(m_pWorkImage, _
                                              pDestImage, _
                                              0, _
                                              0)
              If (zallefenStatus = 0) Then
                ampFreeImage(m_pWorkImage)
                m_pWorkImage = pDestImage
              End If
            End If
        End Select
        ' Style 0 has freed its unused destination already; the others free it here.
        If (nStyle <> 0) And (m_pWorkImage <> pDestImage) Then ampFreeImage(pDestImage)

        ' Worked case: nStyle 7 matches no branch. The status stays 0 from the create, the unused
        ' destination is freed above, and only the cached metrics are refreshed, so the refresh
        ' status is returned with no pixels changed.
        If (zallefenStatus = 0) Then
          zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                                 imageWidth, _
                                                 imageHeight, _
                                                 m_imageLeftOffset, _
                                                 m_imageTopOffset, _
                                                 m_imageMaxWidth, _
                                                 m_imageMaxHeight, _
                                                 pixelBitDepth)
          m_imageWidth = imageWidth
          m_imageHeight = imageHeight
          m_nPixelBitDepth = pixelBitDepth
        End If
        rcVal = zallefenStatus
      End If
    End If

    Return (rcVal)

  End Function

  ''' <summary>
  ''' Thresholds a non-bi-level work image into a new bi-level image, passing the caller's four
  ''' settings straight to ampDynamicThreshold in the same order. It swaps the result in on success
  ''' and refreshes the cached metrics. An image already at depth 1 is left as it is and 0 is
  ''' returned.
  ''' </summary>
  Public Function DynamicThresholdGrayImage(ByRef dblPCS As Double, _
                                    ByRef nAbsoluteBlackThreshold As Integer, _
                                    ByRef nHistogramEnable As Integer, _
                                    ByRef nLowPassEnable As Integer) As Integer

    Dim rcVal As Integer = 0
    Dim maxWidth As Integer
    Dim maxHeight As Integer
    Dim imageWidth As Integer
    Dim imageHeight As Integer
    Dim imageLeftOffset As Integer
    Dim imageTopOffset As Integer
    Dim pixelBitDepth As Integer
    Dim zallefenStatus As Integer = 0

    ' --- Verify we have an image loaded
    If (m_pWorkImage = 0) Then
      Throw New System.Exception("ampImage: DynamicThresholdGrayImage - no image loaded.")
    End If

    zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                           imageWidth, _
                                           imageHeight, _
                                           imageLeftOffset, _
                                           imageTopOffset, _
                                           maxWidth, _
                                           maxHeight, _
                                           pixelBitDepth)


    ' --- If this is a bilevel image load it with zero padded grayscale pixel data
    If (pixelBitDepth = 1) And (zallefenStatus = 0) Then
      rcVal = 0
    Else
      ' --- Create a destination image
      Dim pDestImage As IntPtr
      zallefenStatus = ampCreateWorkImage(pDestImage, 0, 0)

      If (zallefenStatus <> 0) Then
        rcVal = zallefenStatus
      Else
        zallefenStatus = ampDynamicThreshold(m_pWorkImage, _
                                            pDestImage, _
                                            dblPCS, _
                                            nAbsoluteBlackThreshold, _
                                            nHistogramEnable, _
                                            nLowPassEnable)

        ' On failure the destination is freed and the original work image is kept, and the failing
        ' status is returned without refreshing the metrics.
        If (zallefenStatus = 0) Then
          ampFreeImage(m_pWorkImage)
          m_pWorkImage = pDestImage
        Else
          ampFreeImage(pDestImage)
        End If

        If (zallefenStatus = 0) Then
          zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                                 imageWidth, _
                                                 imageHeight, _
                                                 m_imageLeftOffset, _
                                                 m_imageTopOffset, _
                                                 m_imageMaxWidth, _
                                                 m_imageMaxHeight, _
                                                 pixelBitDepth)
          m_imageWidth = imageWidth
          m_imageHeight = imageHeight
          m_nPixelBitDepth = pixelBitDepth
        End If
        rcVal = zallefenStatus
      End If
    End If

    Return (rcVal)

  End Function


  ''' <summary>
  ''' Applies the native gray operation nOperation to the work image in place. A 1-bit image is
  ''' promoted to gray first through PromoteBilevelImage, which also sets m_nGrayImageEnable. After
  ''' a successful operation the cached metrics are refreshed, and the refresh status is returned.
  ''' </summary>
  Public Function ProcessGrayImage(ByVal nOperation As Integer) As Integer

    Dim rcVal As Integer = 0
    Dim maxWidth As Integer
    Dim maxHeight As Integer
    Dim imageWidth As Integer
    Dim imageHeight As Integer
    Dim imageLeftOffset As Integer
    Dim imageTopOffset As Integer
    Dim pixelBitDepth As Integer
    Dim zallefenStatus As Integer = 0

    ' --- Verify we have an image loaded
    If (m_pWorkImage = 0) Then
      Throw New System.Exception("ampImage: ProcessGrayImage - no image loaded.")
    End If

    zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                           imageWidth, _
                                           imageHeight, _
                                           imageLeftOffset, _
                                           imageTopOffset, _
                                           maxWidth, _
                                           maxHeight, _
                                           pixelBitDepth)

    ' --- If this is a bilevel image load it with zero padded grayscale pixel data
    If (pixelBitDepth = 1) And (zallefenStatus = 0) Then
      zallefenStatus = PromoteBilevelImage()
    End If

    ' A failed metrics read or promotion is returned without running the operation.
    If (zallefenStatus <> 0) Then
      rcVal = zallefenStatus
    Else
      zallefenStatus = ampGrayProcesses(m_pWorkImage, nOperation)
      If (zallefenStatus = 0) Then
        zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                               imageWidth, _
                                               imageHeight, _
                                               m_imageLeftOffset, _
                                               m_imageTopOffset, _
                                               m_imageMaxWidth, _
                                               m_imageMaxHeight, _
                                               pixelBitDepth)
        m_imageWidth = imageWidth
        m_imageHeight = imageHeight
        m_nPixelBitDepth = pixelBitDepth
      End If
      rcVal = zallefenStatus
    End If

    Return (rcVal)
  End Function

  Public Property autoPrepEnable() As Integer
    Get
      Return (m_nAutoPrepEnable)
    End Get
    Set(ByVal Value As Integer)
      m_nAutoPrepEnable = Value
    End Set
  End Property

  ''' <summary>
  ''' Read by pixelBitDepth: 0 makes that property threshold deeper images to bi-level, and any
  ''' other value reports the real depth. PromoteBilevelImage sets it to 1.
  ''' </summary>
  Public Property grayImageEnable() As Integer
    Get
      Return (m_nGrayImageEnable)
    End Get
    Set(ByVal Value As Integer)
      m_nGrayImageEnable = Value
    End Set
  End Property

  ''' <summary>
  ''' Reading this property can replace the work image. When m_nGrayImageEnable is 0 and the image
  ''' is deeper than 1 bit, it is thresholded into a new bi-level image with a threshold of 0.0, the
  ''' old image is freed, and 1 is returned. With gray enabled it returns the actual depth. It
  ''' returns -1 when the metrics read, the creation or the thresholding fails, and throws when no
  ''' image is loaded.
  ''' </summary>
  Public ReadOnly Property pixelBitDepth() As Integer
    Get
      Dim rc As Integer = 0
      Dim maxWidth As Integer = 0
      Dim maxHeight As Integer = 0
      Dim imageWidth As Integer = 0
      Dim imageHeight As Integer = 0
      Dim imageLeftOffset As Integer = 0
      Dim imageTopOffset As Integer = 0
      Dim bitDepth As Integer = 0
      Dim threshold As Double = 0.0
      Dim pBilevelImage As IntPtr = 0
      Dim zallefenStatus As Integer = 0

      If (m_bImageIsLoaded = True) Then
        zallefenStatus = ampGetGrayImageMetrics(m_pWorkImage, _
                                            imageWidth, _
                                            imageHeight, _
                                            imageLeftOffset, _
                                            imageTopOffset, _
                                            maxWidth, _
                                            maxHeight, _
                                            bitDepth)

        If (zallefenStatus <> 0) Then
          rc = -1
          Return (rc)
        End If

        ' Example: an 8-bit image with gray disabled becomes a 1-bit work image on this read,
        ' while an image that is already 1 bit only updates m_nPixelBitDepth.
        If (m_nGrayImageEnable = 0) Then
          If (bitDepth > 1) Then
            zallefenStatus = ampCreateWorkImage(pBilevelImage, 0, 0)
            If (zallefenStatus <> 0) Then
              rc = -1
              Return (rc)
            End If
            zallefenStatus = ampThresholdImage(m_pWorkImage, _
                                              pBilevelImage, _
                                              0, threshold, 0.0, 0)
            m_nPixelBitDepth = 1
            rc = m_nPixelBitDepth
            ' If thresholding fails, the new bi-level image is freed and -1 is returned; the
            ' work image is kept.
            If (zallefenStatus <> 0) Then
              ampFreeImage(pBilevelImage)
              rc = -1
              Return (rc)
            Else
              ampFreeImage(m_pWorkImage)
              m_pWorkImage = pBilevelImage
            End If
          Else
            ' --- Bilevel means get bi-level for real
            m_nPixelBitDepth = 1
            rc = m_nPixelBitDepth
          End If
        Else
          ' --- Implement a gray level suitable for your non-gray platform version 17 feb 2004
          m_nPixelBitDepth = bitDepth
          rc = m_nPixelBitDepth
        End If
      Else
        Throw New System.Exception("ampImage: pixelBitDepth - no image loaded.")
      End If

      Return (rc)
    End Get
  End Property

  ''' <summary>
  ''' Setting a nonzero value announces the current debug trace file through DbgPrint. Setting 0
  ''' turns off the DbgPrint calls guarded by this flag.
  ''' </summary>
  Public Property debugTraceEnable() As Integer
    Get
      Return (m_nDebugTraceEnable)
    End Get
    Set(ByVal Value As Integer)
      m_nDebugTraceEnable = Value

      If (m_nDebugTraceEnable) Then
        DbgPrint("COM object trace messages are now enabled and being sent to: " + m_szDebugTraceFile + vbCrLf)
      End If

    End Set
  End Property

  ''' <summary>
  ''' Changing the file while debug tracing is on logs an announcement naming the new file.
  ''' </summary>
  Public Property debugTraceFile() As String
    Get
      Return (m_szDebugTraceFile)
    End Get
    Set(ByVal Value As String)
      m_szDebugTraceFile = Value

      If (m_nDebugTraceEnable) Then
        DbgPrint("COM object trace messages are now enabled and being sent to: " + m_szDebugTraceFile + vbCrLf)
      End If

    End Set
  End Property

  ''' <summary>
  ''' Each set forwards the flag and the current m_szTraceFile to ampTraceEnable. The announcement
  ''' is logged only when both this flag and debug tracing are on.
  ''' </summary>
  Public Property traceEnable() As Integer
    Get
      Return (m_nTraceEnable)
    End Get
    Set(ByVal Value As Integer)
      Dim rcVal As Integer

      m_nTraceEnable = Value

      rcVal = ZalleFenAPI.ampTraceEnable(m_nTraceEnable, m_szTraceFile)

      If (m_nTraceEnable) Then
        If (m_nDebugTraceEnable) Then
          DbgPrint("ZalleFen trace messages are now enabled and being sent to: " + m_szTraceFile + vbCrLf)
        End If

      End If

    End Set
  End Property

#End Region



End Class
