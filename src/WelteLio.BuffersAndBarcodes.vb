' Wraps the native ZalleFen image and barcode library so that a single work image can be copied,
' pasted, scaled and rotated through ten numbered buffer slots, and so that barcodes can be
' scanned from it and read back one at a time. The buffer methods share one pattern: check the
' slot index, free whatever the slot holds, create a gray or binary image to match the source's
' bit depth, then let the native call fill it. Scanning uses the settings from the write-only
' properties, allocates unmanaged output buffers, and marks the results as scanned. The result
' getters and the index setter refuse to work until ScanBarCodes has run.
Imports System.Runtime.InteropServices

Partial Public Class WelteLio

    ''' <summary>
    ''' Unmanaged block that receives MaxBars ampBarOut records from ampReadBar; ScanBarCodes frees
    ''' and reallocates it on each scan and keeps it between scans.
    ''' </summary>
    Protected m_barcodeOutputDataAddress As IntPtr
    ''' <summary>
    ''' Page totals from the last scan; count, partialCount, numberTested and the index range check
    ''' all read it.
    ''' </summary>
    Protected m_pageInfo As ZalleFenAPI.ampBarPageInfo
    ''' <summary>
    ''' Unmanaged text buffer passed to ampReadBar; ScanBarCodes sizes it at MaxAscii + 1 bytes and
    ''' replaces it on each scan.
    ''' </summary>
    Protected m_asciiTextAddress As IntPtr
    ''' <summary>
    ''' Text of the current barcode. The text getter returns it and rejects it when it is empty.
    ''' </summary>
    Protected m_strBarcodeText As String
    ''' <summary>
    ''' Details of the current barcode, which the symbology, confidence, orientation, checksum, size
    ''' and origin getters return.
    ''' </summary>
    Protected m_barcodeInfo As ZalleFenAPI.ampBarCodeInfo

    ''' <summary>
    ''' Stores the trace file path and pushes it to the native library at once.
    ''' </summary>
    Public Property traceFile() As String
        Get
            Return m_szTraceFile
        End Get
        Set(ByVal Value As String)
            m_szTraceFile = Value
            ' Passes the current m_nTraceEnable with the new path, so setting the file also
            ' reapplies whatever enable state is already stored.
            ZalleFenAPI.ampTraceEnable(m_nTraceEnable, m_szTraceFile)
            If m_nDebugTraceEnable Then
                DbgPrint("ZalleFen trace messages are now being sent to: " & m_szTraceFile & vbNewLine)
            End If
        End Set
    End Property

    ''' <summary>
    ''' nTestValue is only written to the debug trace. The result is whatever
    ''' ampCheckDLLThreadAttach returns, passed through unchanged.
    ''' </summary>
    Public Function CheckZalleFenStart(ByVal nTestValue As Integer) As Integer
        Dim nResult As Integer = 0

        If m_nDebugTraceEnable Then
            DbgPrint("CheckZalleFenStart test value: " & nTestValue.ToString() & " " & vbCrLf)
            DbgPrint("Accessing ampCheckDLLThreadAttach to make sure ZALLEFEN.DLL initialization has been performed. " & vbCrLf)
        End If

        nResult = ZalleFenAPI.ampCheckDLLThreadAttach()

        Return nResult
    End Function

    ''' <summary>
    ''' Only records the region-of-interest settings in fields for other code to use, and always
    ''' returns 0. No native call is made and the values are not checked.
    ''' </summary>
    Public Function SetRegion(ByVal nRegionEnable As Integer, ByVal nTopOffset As Integer, ByVal nLeftOffset As Integer, ByVal nRoiX As Integer, ByVal nRoiY As Integer, ByVal nRoiDX As Integer, ByVal nRoiDY As Integer) As Integer
        Dim nResult As Integer = 0

        m_nRegionEnable = nRegionEnable
        m_nRoiTopOffset = nTopOffset
        m_nRoiLeftOffset = nLeftOffset
        m_nRoiX = nRoiX
        m_nRoiY = nRoiY
        m_nRoiDX = nRoiDX
        m_nRoiDY = nRoiDY

        Return nResult
    End Function

    ''' <summary>
    ''' Maps the native result to this class's status codes: 1 from ampSecurityEnableAppsFile
    ''' becomes 0 (success), and any other value becomes 104.
    ''' </summary>
    Public Function SecurityEnableAppsFile(ByVal fileName As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal P1 As UInteger, ByVal P2 As UInteger) As Integer
        Dim nResult As Integer
        ' The parameters are copied into local variables before the native call, so anything the
        ' call writes back through them never reaches the caller.
        Dim P1mutable As UInteger = P1
        Dim P2mutable As UInteger = P2

        nResult = ZalleFenAPI.ampSecurityEnableAppsFile(fileName, ProdNum, UserDefName, P1mutable, P2mutable)
        If nResult = 1 Then
            nResult = 0
        Else
            nResult = 104
        End If

        Return nResult
    End Function

    ''' <summary>
    ''' Same as SecurityEnableAppsFile but calls the Wc variant of the native entry point. Native 1
    ''' becomes 0, and anything else becomes 104.
    ''' </summary>
    Public Function SecurityEnableAppsFileWc(ByVal fileName As String, ByVal ProdNum As Integer, ByVal UserDefName As String, ByVal P1 As UInteger, ByVal P2 As UInteger) As Integer
        Dim nResult As Integer
        Dim P1mutable As UInteger = P1
        Dim P2mutable As UInteger = P2

        nResult = ZalleFenAPI.ampSecurityEnableAppsFileWc(fileName, ProdNum, UserDefName, P1mutable, P2mutable)
        If nResult = 1 Then
            nResult = 0
        Else
            nResult = 104
        End If

        Return nResult
    End Function

    ''' <summary>
    ''' Copies the current work image into slot nBufferIndex (0-9) and replaces any image already
    ''' there. It returns 47 for a bad index and throws if no work image is loaded. Otherwise it
    ''' returns the first nonzero native status, or the copy's status.
    ''' </summary>
    Public Function CopyImageToBuffer(ByVal nBufferIndex As Integer) As Integer
        Dim nResult As Integer = 0
        Dim nWidth As Integer
        Dim nHeight As Integer
        Dim nLeftOff As Integer
        Dim nTopOff As Integer
        Dim nMaxWidth As Integer
        Dim nMaxHeight As Integer
        Dim nBits As Integer

        'Check for a valid buffer index
        If nBufferIndex < 0 Or nBufferIndex > 9 Then
            ' An out-of-range slot is reported as status 47 rather than thrown, while a missing
            ' work image throws. Callers must handle both.
            nResult = 47
            Return nResult
        End If

        'Check for an image loaded first
        If (m_pWorkImage = IntPtr.Zero) Then
            Throw New Exception("ampImage: CopyImageToBuffer - no image loaded.")
        End If

        'Deallocate the existing image buffer if it already exists
        If Not m_pImageArray(nBufferIndex) = IntPtr.Zero Then
            'It exists (is not empty) so ... delete it first!
            nResult = ZalleFenAPI.ampFreeImage(m_pImageArray(nBufferIndex))
            ' The slot is cleared even when ampFreeImage reports an error, so a failed free never
            ' leaves a handle that a later call would free again.
            m_pImageArray(nBufferIndex) = 0
            ' VB treats any nonzero Integer as True, so each "If nResult Then" exits on any
            ' nonzero native status.
            If nResult Then GoTo Exit_Function
        End If

        'The image buffer has been deleted (if it existed) 
        'so ... lets get the metrics of the image to be copied
        nResult = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, nWidth, nHeight, nLeftOff, nTopOff, nMaxWidth, nMaxHeight, nBits)
        ' Only nBits is used from the metrics. It decides below whether the slot gets a gray or a
        ' binary image.
        If nResult Then GoTo Exit_Function

        'If our image has more than 1 bit per pixel then create a grey scale image
        'other wise create a binary image
        If nBits <> 1 Then
            ' The image is created with 0, 0 as its size arguments and is only filled by the copy
            ' that follows. For example, nBits = 8 takes this gray branch, and nBits = 1 takes the
            ' binary branch.
            nResult = ZalleFenAPI.ampCreateGrayWorkImage(m_pImageArray(nBufferIndex), 0, 0)
        Else
            nResult = ZalleFenAPI.ampCreateWorkImage(m_pImageArray(nBufferIndex), 0, 0)
        End If

        If nResult Then GoTo Exit_Function

        'The buffer image now exists so ... lets copy our work image into the buffer
        nResult = ZalleFenAPI.ampCopyImage(m_pWorkImage, m_pImageArray(nBufferIndex))

Exit_Function:
        Return nResult

    End Function

    ''' <summary>
    ''' Replaces the work image with a copy of slot nBufferIndex. The slot itself is kept, so the
    ''' same buffer can be pasted again. On success it refreshes the cached image metrics and marks
    ''' an image as loaded.
    ''' </summary>
    Public Function PasteImageFromBuffer(ByVal nBufferIndex As Integer) As Integer
        Dim nResult As Integer = 0
        Dim nWidth As Integer
        Dim nHeight As Integer
        Dim nLeftOff As Integer
        Dim nTopOff As Integer
        Dim nMaxWidth As Integer
        Dim nMaxHeight As Integer
        Dim nBits As Integer

        'Check for a valid buffer index
        If nBufferIndex < 0 Or nBufferIndex > 9 Then
            ' Bad slot index returns 47. A missing work image or an empty slot throws instead.
            nResult = 47
            Return nResult
        End If

        'Check to see if there is  work image to be replaced
        If (m_pWorkImage = IntPtr.Zero) Then
            Throw New Exception("ampImage: PasteImageFromBuffer - no image loaded.")
        End If

        'Check to see if the buffer image exists
        If (m_pImageArray(nBufferIndex) = IntPtr.Zero) Then
            Throw New Exception("ampImage: PasteImageFromBuffer - no image loaded.")
        End If

        'Both images exist so ...
        'Deallocate the work image we want to replace with our buffered image
        nResult = ZalleFenAPI.ampFreeImage(m_pWorkImage)
        If nResult Then GoTo Exit_Function
        ' From here on, any failure returns with m_pWorkImage at IntPtr.Zero. The buffer methods
        ' in this class then throw "no image loaded" until a new work image is provided.
        m_pWorkImage = IntPtr.Zero

        'Get the metrics of the image to be copied into work image
        nResult = ZalleFenAPI.ampGetGrayImageMetrics(m_pImageArray(nBufferIndex), nWidth, nHeight, nLeftOff, nTopOff, nMaxWidth, nMaxHeight, nBits)
        If nResult Then GoTo Exit_Function

        'If our image has more than 1 bit per pixel then create a grey scale image
        'other wise create a binary image
        If nBits <> 1 Then
            nResult = ZalleFenAPI.ampCreateGrayWorkImage(m_pWorkImage, 0, 0)
        Else
            nResult = ZalleFenAPI.ampCreateWorkImage(m_pWorkImage, 0, 0)
        End If

        If nResult Then GoTo Exit_Function

        'The work image now exists so ... lets copy our buffer image into the work image
        nResult = ZalleFenAPI.ampCopyImage(m_pImageArray(nBufferIndex), m_pWorkImage)
        If nResult Then GoTo Exit_Function

        ' Refreshes the cached size and offset fields from the new work image. m_bImageIsLoaded is
        ' set to True whatever this call returns, and its status becomes the method's result.
        nResult = ZalleFenAPI.ampGetImageMetrics(m_pWorkImage, m_imageWidth, m_imageHeight, m_imageLeftOffset, m_imageTopOffset, m_imageMaxWidth, m_imageMaxHeight)
        m_bImageIsLoaded = True

Exit_Function:
        Return nResult

    End Function

    ''' <summary>
    ''' Writes a rescaled copy of the work image into slot nBufferIndex and leaves the work image
    ''' itself unchanged. It uses the same index check, slot release and gray-or-binary choice as
    ''' CopyImageToBuffer.
    ''' </summary>
    Public Function ScaleImageToBuffer(ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nBufferIndex As Integer) As Integer
        Dim nResult As Integer = 0
        Dim nOldWidth As Integer
        Dim nOldHeight As Integer
        Dim nLeft As Integer
        Dim nTop As Integer
        Dim nMaxWidth As Integer
        Dim nMaxHeight As Integer
        Dim nBits As Integer

        If m_nDebugTraceEnable Then
            DbgPrint("ScaleImageToBuffer called with: " & _
                     "nWidth = " & nWidth.ToString() & ", " & _
                     "nHeight = " & nHeight.ToString() & ", " & _
                     "and " & "nBufferIndex = " & nBufferIndex.ToString() & vbNewLine)
        End If

        'Check for a valid buffer index
        If nBufferIndex < 0 Or nBufferIndex > 9 Then
            ' Index outside 0-9 gives status 47 before any image or slot is touched.
            nResult = 47
            Return nResult
        End If

        'Check to make sure we have a valid work image
        If (m_pWorkImage = IntPtr.Zero) Then
            Throw New Exception("ampImage: ScaleImageToBuffer - no image loaded.")
        End If

        'Does the image buffer index exist?
        'If it exists already then release the existing buffer image
        If Not m_pImageArray(nBufferIndex) = IntPtr.Zero Then
            nResult = ZalleFenAPI.ampFreeImage(m_pImageArray(nBufferIndex))
            ' Cleared even if the free failed, so the slot never keeps a freed handle.
            m_pImageArray(nBufferIndex) = 0
            If nResult Then GoTo Exit_Function
        End If

        'Get the metrics of the work image to be converted to the new scale.
        nResult = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, nOldWidth, nOldHeight, nLeft, nTop, nMaxWidth, nMaxHeight, nBits)

        If nResult Then GoTo Exit_Function

        'If our image has more than 1 bit per pixel then create a grey scale image
        'other wise create a binary image
        If nBits <> 1 Then
            nResult = ZalleFenAPI.ampCreateGrayWorkImage(m_pImageArray(nBufferIndex), 0, 0)
        Else
            nResult = ZalleFenAPI.ampCreateWorkImage(m_pImageArray(nBufferIndex), 0, 0)
        End If

        If nResult Then GoTo Exit_Function

        ' Native scale from the work image into the new slot image. The old and new widths are
        ' passed first, then the old and new heights. For example, a 1000x800 image with nWidth
        ' 500 and nHeight 400 is passed as 1000, 500, 800, 400. The constant 128 is passed through
        ' unchanged.
        nResult = ZalleFenAPI.ampScaleImage(m_pWorkImage, m_pImageArray(nBufferIndex), 128, nOldWidth, nWidth, nOldHeight, nHeight)

        If m_nDebugTraceEnable Then
            DbgPrint("Scale Image status = " & nResult.ToString() & vbNewLine)
        End If

Exit_Function:
        Return nResult

    End Function

    ''' <summary>
    ''' Writes into slot nBufferIndex a copy of the work image that ampScaleWidthResolution derives
    ''' from the X and Y resolutions and dblWidth. It follows the same check, free and create
    ''' sequence as the other buffer methods.
    ''' </summary>
    Public Function ScaleWidthResolutionToBuffer(ByVal nXResolution As Integer, ByVal nYResolution As Integer, ByVal dblWidth As Double, ByVal nBufferIndex As Integer) As Integer
        Dim nResult As Integer = 0
        Dim nWidth As Integer
        Dim nHeight As Integer
        Dim nLeftOff As Integer
        Dim nTopOff As Integer
        Dim nMaxWidth As Integer
        Dim nMaxHeight As Integer
        Dim nBits As Integer

        If m_nDebugTraceEnable Then
            DbgPrint("ScaleWidthResolutionToBuffer called with: " & _
            "nXRes = " & nXResolution.ToString() & ", " & _
            "nYRes = " & nYResolution.ToString() & ", " & _
            "dblWidth = " & dblWidth.ToString() & ", " & _
            "and " & "nBufferIndex = " & nBufferIndex.ToString() & vbNewLine)
        End If

        'Check for a valid buffer index
        If nBufferIndex < 0 Or nBufferIndex > 9 Then
            ' Index outside 0-9 gives status 47, with nothing freed or created.
            nResult = 47
            Return nResult
        End If

        'Check to make sure we have a valid work image
        If (m_pWorkImage = IntPtr.Zero) Then
            Throw New Exception("ampImage: ScaleWidthResolutionToBuffer - no image loaded.")
        End If

        'Does the image buffer index exist?
        'If it exists already then release the existing buffer image
        If Not m_pImageArray(nBufferIndex) = IntPtr.Zero Then
            nResult = ZalleFenAPI.ampFreeImage(m_pImageArray(nBufferIndex))
            m_pImageArray(nBufferIndex) = 0
            If nResult Then GoTo Exit_Function
        End If

        'The image buffer has been deleted (if it existed)
        'so ... lets get the metrics of the work image
        nResult = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, nWidth, nHeight, nLeftOff, nTopOff, nMaxWidth, nMaxHeight, nBits)
        If nResult Then GoTo Exit_Function

        'If our image has more than 1 bit per pixel then create a grey scale image
        'other wise create a binary image
        If nBits <> 1 Then
            nResult = ZalleFenAPI.ampCreateGrayWorkImage(m_pImageArray(nBufferIndex), 0, 0)
        Else
            nResult = ZalleFenAPI.ampCreateWorkImage(m_pImageArray(nBufferIndex), 0, 0)
        End If

        If nResult Then GoTo Exit_Function

        'The buffer image now exists so ... lets paste the changed work image
        nResult = ZalleFenAPI.ampScaleWidthResolution(m_pWorkImage, m_pImageArray(nBufferIndex), nXResolution, nYResolution, dblWidth)

        If m_nDebugTraceEnable Then
            DbgPrint("Scale Width Resolution status = " & nResult.ToString() & vbNewLine)
        End If

Exit_Function:
        Return nResult

    End Function

    ''' <summary>
    ''' Writes a copy of the work image rotated by nDegrees into slot nBufferIndex and leaves the
    ''' work image unchanged. nDegrees is passed to ampRotateImage without any range check.
    ''' </summary>
    Public Function RotateImageToBuffer(ByVal nDegrees As Integer, ByVal nBufferIndex As Integer) As Integer
        Dim nResult As Integer = 0
        Dim nWidth As Integer
        Dim nHeight As Integer
        Dim nLeftOff As Integer
        Dim nTopOff As Integer
        Dim nMaxWidth As Integer
        Dim nMaxHeight As Integer
        Dim nBits As Integer

        If m_nDebugTraceEnable Then
            DbgPrint("RotateImageToBuffer called with: " & _
                     "nDegrees = " & nDegrees.ToString() & _
                     " and " & "nBufferIndex = " & nBufferIndex.ToString() & vbNewLine)
        End If

        'Check for a valid buffer index
        If nBufferIndex < 0 Or nBufferIndex > 9 Then
            ' Index outside 0-9 gives status 47 before anything else happens.
            nResult = 47
            Return nResult
        End If

        'Check to make sure we have a valid work image
        If (m_pWorkImage = IntPtr.Zero) Then
            Throw New Exception("ampImage: RotateImageToBuffer -no image loaded.")
        End If

        'Does the image buffer index exist?
        'If it exists already then release the existing buffer image
        If Not m_pImageArray(nBufferIndex) = IntPtr.Zero Then
            nResult = ZalleFenAPI.ampFreeImage(m_pImageArray(nBufferIndex))
            ' Slot cleared even when the free fails, so the slot never holds a freed handle.
            m_pImageArray(nBufferIndex) = 0
            If nResult Then GoTo Exit_Function
        End If

        'The image buffer has been deleted (if it existed)
        'so ... lets get the metrics of the work image
        nResult = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, nWidth, nHeight, nLeftOff, nTopOff, nMaxWidth, nMaxHeight, nBits)
        If nResult Then GoTo Exit_Function

        'If our image has more than 1 bit per pixel then create a grey scale image
        'other wise create a binary image
        If nBits <> 1 Then
            nResult = ZalleFenAPI.ampCreateGrayWorkImage(m_pImageArray(nBufferIndex), 0, 0)
        Else
            nResult = ZalleFenAPI.ampCreateWorkImage(m_pImageArray(nBufferIndex), 0, 0)
        End If

        If nResult Then GoTo Exit_Function

        'The buffer image now exists so ... lets paste the changed work image
        nResult = ZalleFenAPI.ampRotateImage(m_pWorkImage, m_pImageArray(nBufferIndex), nDegrees)

        If m_nDebugTraceEnable Then
            DbgPrint("Rotate Image status = " & nResult.ToString() & vbNewLine)
        End If

Exit_Function:
        Return nResult

    End Function

    ''' <summary>
    ''' Stores the barcode width setting without any check. ScanBarCodes divides it by 1000 before
    ''' passing it to the reader.
    ''' </summary>
    Public WriteOnly Property width() As Integer
        Set(ByVal Value As Integer)
            If m_nDebugTraceEnable Then
                DbgPrint("You have set the width property!" & vbNewLine)
            End If
            m_barcodeWidth = Value
        End Set
    End Property

    ''' <summary>
    ''' Builds the reader's argument block from the stored settings, allocates both unmanaged output
    ''' buffers, runs ampReadBar on the work image, and marks results as available. It returns the
    ''' native status. The symbology mask is the only setting checked here. The other settings go
    ''' through as stored, including values never set.
    ''' </summary>
    Public Function ScanBarCodes() As Integer
        Dim nResult As Integer = 0
        Dim barArgs As ZalleFenAPI.ampBarArgs

        If m_nDebugTraceEnable Then
            DbgPrint("You have called ScanBarcodes!" & vbNewLine)
        End If

        'The symbology mask is the exception to our rule
        If m_barcodeSymbologyMask = 0 Then
            Throw New Exception("ampImage: ScanBarCodes - symbologyMask property not set")
        End If

        ' The / operator divides as Double, so a stored width of 2500 becomes 2.5 before it is
        ' assigned to the Width field.
        barArgs.Width = m_barcodeWidth / 1000
        barArgs.height = m_barcodeHeight / 1000
        barArgs.SymbologyMask = m_barcodeSymbologyMask
        barArgs.Orientation = m_barcodeOrientation
        barArgs.Quality = m_barcodeQuality
        barArgs.DoChecksum = m_barcodeDoChecksum
        barArgs.iFilter = m_barcodeFilter
        barArgs.PrLarge = m_barcodePrLarge
        barArgs.PrMedium = m_barcodePrMedium
        barArgs.PrSmall = m_barcodePrSmall
        barArgs.Number = m_barcodeNumberToFind
        barArgs.Length = m_barcodeMinLength
        barArgs.Fixed = m_barcodeFixedLength
        barArgs.iPartial = m_barcodeMinPartialLength
        barArgs.MaxBars = m_barcodeMaxToScan
        barArgs.MaxAscii = m_barcodeMaxCharCount
        barArgs.MaxTime = m_barcodeMaxScanTime
        barArgs.ForceResolution = m_barcodeForceResolution
        ' StartTime is always reset to 0 for each scan.
        barArgs.StartTime = 0

        If m_nDebugTraceEnable Then
            DbgPrint("ScanBarCodes: Barcode Parameters" & vbNewLine)
            DbgPrint("      Width = " & barArgs.Width.ToString() & vbNewLine)
            DbgPrint("      Height = " & barArgs.height.ToString() & vbNewLine)
            DbgPrint("      SymbologyMask = 0x" & barArgs.SymbologyMask.ToString("X8") & vbNewLine)
            DbgPrint("      Orientation = " & barArgs.Orientation.ToString() & vbNewLine)
            DbgPrint("      Quality = " & barArgs.Quality.ToString() & vbNewLine)
            DbgPrint("      DoChecksum = " & barArgs.DoChecksum.ToString() & vbNewLine)
            DbgPrint("      Filter = " & barArgs.iFilter.ToString() & vbNewLine)
            DbgPrint("      PrLarge = " & barArgs.PrLarge.ToString() & vbNewLine)
            DbgPrint("      PrMedium = " & barArgs.PrMedium.ToString() & vbNewLine)
            DbgPrint("      PrSmall = " & barArgs.PrSmall.ToString() & vbNewLine)
            DbgPrint("      Number = " & barArgs.Number.ToString() & vbNewLine)
            DbgPrint("      Length = " & barArgs.Length.ToString() & vbNewLine)
            DbgPrint("      Fixed = " & barArgs.Fixed.ToString() & vbNewLine)
            DbgPrint("      Partial = " & barArgs.iPartial.ToString() & vbNewLine)
            DbgPrint("      MaxAscii = " & barArgs.MaxAscii.ToString() & vbNewLine)
            DbgPrint("      MaxBars = " & barArgs.MaxBars.ToString() & vbNewLine)
            DbgPrint("      MaxTime = " & barArgs.MaxTime.ToString() & vbNewLine)
            DbgPrint("      ForceResolution = " & barArgs.ForceResolution.ToString() & vbNewLine)
        End If

        'If the output variable (handle) has already been allocated release the buffer and the handle
        If (m_asciiTextAddress <> IntPtr.Zero) Then
            If (m_nDebugTraceEnable) Then DbgPrint("ScanBarCodes: Releasing previously allocated m_asciiTextHandle" & vbNewLine)
            Marshal.FreeHGlobal(m_asciiTextAddress)
            m_asciiTextAddress = IntPtr.Zero
        End If

        'Now allocate the new object
        m_asciiTextAddress = Marshal.AllocHGlobal(barArgs.MaxAscii + 1)
        If m_asciiTextAddress = IntPtr.Zero Then
            Throw New Exception("ampImage: ScanBarcodes - memory allocation failure.")
        End If

        If (m_nDebugTraceEnable) Then DbgPrint("ScanBarCodes: m_asciiText is allocated = 0x" & m_asciiTextAddress.ToString("X8") & vbNewLine)

        'If the barcode data (handle) has already been allocated release the buffer and the handle
        If (m_barcodeOutputDataAddress <> IntPtr.Zero) Then
            If (m_nDebugTraceEnable) Then DbgPrint("ScanBarCodes: Releasing previously allocated m_barcodeOutputData" & vbNewLine)
            Marshal.FreeHGlobal(m_barcodeOutputDataAddress)
            m_barcodeOutputDataAddress = IntPtr.Zero
        End If


        'Now allocate the new object
        m_barcodeOutputDataAddress = Marshal.AllocHGlobal(barArgs.MaxBars * Marshal.SizeOf(GetType(ZalleFenAPI.ampBarOut)))
        If m_barcodeOutputDataAddress = IntPtr.Zero Then
            Throw New Exception("ampImage: ScanBarcodes - memory allocation failure.")
        End If

        If (m_nDebugTraceEnable) Then DbgPrint("ScanBarCodes: m_barcodeOutputData = 0x" & m_barcodeOutputDataAddress.ToString("X8") & vbNewLine)

        ' Both buffers stay allocated after the call and stay in their fields until the next scan
        ' replaces them. m_pageInfo is the structure that the count properties read afterwards.
        nResult = ZalleFenAPI.ampReadBar(m_pWorkImage, barArgs, m_barcodeOutputDataAddress, m_asciiTextAddress, m_pageInfo)

        If (m_nDebugTraceEnable) Then DbgPrint("ScanBarCodes: The ASCII data is " & m_strBarcodeText & vbNewLine)

        ' Results are marked as scanned whatever ampReadBar returned, so the getters stop throwing
        ' even after a failed scan.
        m_barcodeIndex = ampBARCODES_ARE_SCANNED

        Return nResult

    End Function

    ''' <summary>
    ''' Stores the barcode height without any check. ScanBarCodes divides it by 1000 when it builds
    ''' the reader's arguments.
    ''' </summary>
    Public WriteOnly Property height() As Integer
        Set(ByVal Value As Integer)
            If m_nDebugTraceEnable Then
                DbgPrint("You have set the height property!" & vbNewLine)
            End If
            m_barcodeHeight = Value
        End Set
    End Property

    Public WriteOnly Property symbologyMask() As UInteger
        Set(ByVal Value As UInteger)
            ' Any mask built from bits 0-27 (up to e_ALL) passes, and 0 is rejected because it
            ' would enable nothing.
            If (Value > 0 And Value <= e_ALL) Then
                ' a bit mask for each symbology
                ' the bit must be set to turn the symbology on
                m_barcodeSymbologyMask = Value
            Else
                Throw New Exception("ampImage: put_symbologyMask - symbologyMask is not valid")
            End If
        End Set
    End Property
    Public WriteOnly Property orientation() As Integer
        Set(ByVal Value As Integer)
            ' Accepts 0-5 inclusive and throws otherwise, leaving the previous orientation in
            ' place.
            If (Value < 0 Or Value > 5) Then
                Throw New Exception("ampImage: put_orientation - valid values are 0-5")
            Else
                m_barcodeOrientation = Value
            End If
        End Set
    End Property

    Public WriteOnly Property quality() As Integer
        Set(ByVal value As Integer)
            ' Accepts 0-10 inclusive. A rejected value leaves the stored quality unchanged.
            If (value < 0 Or value > 10) Then
                Throw New Exception("ampImage: put_quality - valid values are 0-10")
            Else
                m_barcodeQuality = value
            End If
        End Set
    End Property
    Public WriteOnly Property doCheckSum() As Boolean
        Set(ByVal value As Boolean)
            m_barcodeDoChecksum = value
        End Set
    End Property
    Public WriteOnly Property filter() As Integer
        Set(ByVal value As Integer)
            ' Accepts 0-9 inclusive and throws for anything else.
            If (value < 0 Or value > 9) Then
                Throw New Exception("ampImage: put_filter - valid values are 0-9")
            Else
                m_barcodeFilter = value
            End If
        End Set
    End Property
    Public WriteOnly Property prLarge() As Integer
        Set(ByVal value As Integer)
            ' And binds tighter than Or, so 0 is always accepted, and 1-3 is accepted only when it
            ' differs from both the medium and the small settings. For example, with prMedium 2
            ' and prSmall 0, setting prLarge to 2 throws and 3 is stored.
            If (value = 0 Or value <> m_barcodePrMedium And value <> m_barcodePrSmall And value > 0 And value < 4) Then
                m_barcodePrLarge = value
            Else
                Throw New Exception("ampImage: put_prLarge - prLarge is not 0-3 or not unique")
            End If
        End Set
    End Property
    Public WriteOnly Property prMedium() As Integer
        Set(ByVal value As Integer)
            ' Same rule as prLarge: 0 always passes, and 1-3 must not equal the current large or
            ' small value. For example, large 1 and small 3 leave only 0 or 2.
            If (value = 0 Or value <> m_barcodePrLarge And value <> m_barcodePrSmall And value > 0 And value < 4) Then
                m_barcodePrMedium = value
            Else
                Throw New Exception("ampImage: put_prMedium - prMedium is not 0-3 or not unique")
            End If
        End Set
    End Property
    Public WriteOnly Property prSmall() As Integer
        Set(ByVal value As Integer)
            ' Same rule: 0 always passes, and 1-3 must be unused by the large and medium settings.
            ' For example, large 1 and medium 2 leave only 0 or 3.
            If (value = 0 Or value <> m_barcodePrLarge And value <> m_barcodePrMedium And value > 0 And value < 4) Then
                m_barcodePrSmall = value
            Else
                Throw New Exception("ampImage: put_prSmall - prSmall is not 0-3 or not unique")
            End If
        End Set
    End Property
    Public WriteOnly Property numberToFind() As Integer
        Set(ByVal value As Integer)
            ' Zero is accepted, and only negative counts are rejected.
            If (value < 0) Then
                Throw New Exception("ampImage: put_numberToFind - values must be >= 0")
            Else
                m_barcodeNumberToFind = value
            End If
        End Set
    End Property
    Public WriteOnly Property minLength() As Integer
        Set(ByVal value As Integer)
            ' Values below 1 are rejected, so the minimum length is at least one.
            If (value < 1) Then
                Throw New Exception("ampImage: put_minLength - values must be > 0")
            Else
                m_barcodeMinLength = value
            End If
        End Set
    End Property
    Public WriteOnly Property fixedLength() As Boolean
        Set(ByVal value As Boolean)
            m_barcodeFixedLength = value
        End Set
    End Property
    Public WriteOnly Property minPartialLength() As Integer
        Set(ByVal value As Integer)
            ' Zero is accepted, and negatives throw.
            If (value < 0) Then
                Throw New Exception("ampImage: put_minPartialLength - values must be >= 0")
            Else
                m_barcodeMinPartialLength = value
            End If
        End Set
    End Property
    Public WriteOnly Property forceBarcodeResolution() As Integer
        Set(ByVal value As Integer)
            m_barcodeForceResolution = value
        End Set
    End Property

    ''' <summary>
    ''' Selects which scanned barcode the detail getters describe. It is valid only after
    ''' ScanBarCodes, and within the total of full and partial reads. For example, 3 bars plus 2
    ''' partials allow indexes 0-4.
    ''' </summary>
    Public WriteOnly Property index() As Integer
        Set(ByVal Value As Integer)
            If m_nDebugTraceEnable Then
                DbgPrint("put_index: newVal = " & Value.ToString() & vbNewLine)
                DbgPrint("put_index: m_barcodeIndex = " & m_barcodeIndex.ToString() & vbNewLine)
            End If

            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: put_index - barcodes not scanned.")
            End If

            ' The upper bound counts partial reads too, unlike the count property, which returns
            ' BarsRead only.
            If Value < 0 Or Value >= (m_pageInfo.BarsRead + m_pageInfo.PartialsRead) Then
                Throw New Exception("ampImage: put_index - index must be >= 0 and less than count")
            End If

            If (m_nDebugTraceEnable) Then DbgPrint("put_index: All exception tests passed - m_barcodeIndex = newVal" & vbNewLine)

            ' The index is stored before GetBarCodes runs, so it keeps the new value even if that
            ' call fails and the setter throws.
            m_barcodeIndex = Value
            Dim nResult As Integer = GetBarCodes()
            If (nResult <> 0) Then Throw New Exception("ampImage: put_index - " & "Setting index failed with ampResult = " & nResult.ToString())
        End Set
    End Property

    ''' <summary>
    ''' Trailing underscore on the name because Partial is a VB keyword. It returns m_barcodePartial
    ''' once a scan has run.
    ''' </summary>
    Public ReadOnly Property partial_() As Boolean
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_partial - barcodes not scanned.")
            End If
            Return m_barcodePartial
        End Get
    End Property
    Public ReadOnly Property count() As Integer
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_count - barcodes not scanned.")
            End If
            ' Only complete reads are counted here. Partial reads come from partialCount.
            Return m_pageInfo.BarsRead
        End Get
    End Property
    Public ReadOnly Property partialCount() As Integer
        Get
            If (m_barcodeIndex = ampBARCODES_NOT_SCANNED) Then Throw New Exception("ampImage: get_partialCount - barcodes not scanned.")
            If (m_nDebugTraceEnable) Then DbgPrint("get_partialCount: Returning m_pageInfo.PartialsRead = " & m_pageInfo.PartialsRead.ToString() & vbNewLine)
            Return m_pageInfo.PartialsRead
        End Get
    End Property
    Public ReadOnly Property numberTested() As Integer
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_numberTested - barcodes not scanned.")
            End If
            Return m_pageInfo.TestedBarComponents
        End Get
    End Property
    Public ReadOnly Property text() As String
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_text - barcodes not scanned.")
            End If
            ' An empty string is reported as an error rather than returned, so callers never get
            ' "" from this getter.
            If m_strBarcodeText = "" Then
                Throw New Exception("ampImage: get_text - barcode text is empty")
            End If
            Return m_strBarcodeText
        End Get
    End Property
    Public ReadOnly Property symbology() As Integer
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_symbology - barcodes not scanned.")
            End If
            Return m_barcodeInfo.Symbology
        End Get
    End Property
    Public ReadOnly Property confidence() As Integer
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_confidence - barcodes not scanned.")
            End If
            Return m_barcodeInfo.ConfValue
        End Get
    End Property
    Public ReadOnly Property reversed() As Boolean
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_reversed - barcodes not scanned.")
            End If
            ' Any nonzero native flag maps to True.
            Return m_barcodeInfo.Reversed <> 0
        End Get
    End Property
    Public ReadOnly Property rotated() As Boolean
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_rotated - barcodes not scanned.")
            End If
            ' Any nonzero native flag maps to True.
            Return m_barcodeInfo.rotated <> 0
        End Get
    End Property
    Public ReadOnly Property checkSum1() As Integer
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_checkSum1 - barcodes not scanned.")
            End If
            Return m_barcodeInfo.Check1
        End Get
    End Property
    Public ReadOnly Property checkSum2() As Integer
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_checkSum2 - barcodes not scanned.")
            End If
            Return m_barcodeInfo.Check2
        End Get
    End Property
    Public ReadOnly Property barWidth() As Integer
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_barWidth - barcodes not scanned.")
            End If
            Return m_barcodeInfo.dx
        End Get
    End Property
    Public ReadOnly Property barHeight() As Integer
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_barHeight - barcodes not scanned.")
            End If
            Return m_barcodeInfo.dy
        End Get
    End Property
    Public ReadOnly Property xOrigin() As Integer
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_xOrigin - barcodes not scanned.")
            End If
            Return m_barcodeInfo.X
        End Get
    End Property
    Public ReadOnly Property yOrigin() As Integer
        Get
            If m_barcodeIndex = ampBARCODES_NOT_SCANNED Then
                Throw New Exception("ampImage: get_yOrigin - barcodes not scanned.")
            End If
            Return m_barcodeInfo.Y
        End Get
    End Property

    ''' <summary>
    ''' Not checked. ScanBarCodes passes it as MaxAscii and sizes the text buffer at this value plus
    ''' one byte.
    ''' </summary>
    Public WriteOnly Property maxCharCount() As Integer
        Set(ByVal Value As Integer)
            m_barcodeMaxCharCount = Value
        End Set
    End Property
    ''' <summary>
    ''' Not checked. ScanBarCodes passes it as MaxBars and sizes the output buffer at this many
    ''' ampBarOut records.
    ''' </summary>
    Public WriteOnly Property maxToScan() As Integer
        Set(ByVal Value As Integer)
            m_barcodeMaxToScan = Value
        End Set
    End Property
    ''' <summary>
    ''' Stored without a check and passed to the reader as MaxTime on the next scan.
    ''' </summary>
    Public WriteOnly Property maxScanTime() As Integer
        Set(ByVal Value As Integer)
            m_barcodeMaxScanTime = Value
        End Set
    End Property

End Class
