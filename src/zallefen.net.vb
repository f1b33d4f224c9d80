' Holds the settings and helper routines of a class that drives image, barcode, MICR and OCR calls
' through ZalleFenAPI. Protected fields keep default settings and results from library calls, and
' the constructor clears the image pointers and builds the result structures before any other
' method runs. CheckWorkImage and CreateCheckSizedImage manage m_pWorkImage, creating it as binary
' or gray according to m_nGrayImageEnable and caching its metrics in the m_image fields.
' GetBarCodes maps m_barcodeIndex onto full or partial results counted in m_pageInfo, while
' nInitMicrInfo and nSetupOCRParam copy the m_micr and region fields into parameter structures.
' Library calls here return an integer status that is tested against zero for success, and tracing
' goes through DbgPrint when m_nDebugTraceEnable is nonzero.
Imports System.Runtime.InteropServices

Partial Public Class WelteLio

    '//This section is for Defaulting paramertes 
    '//for the welteLio DLL

    '/* General Constants */
    Protected __AMP_COMFILE_VERSION As Integer() = {3, 4, 8, &HC}

    ''' <summary>
    ''' nNumericStringCopy checks the source length against MAXSTRING.
    ''' </summary>
    Protected Const MAXSTRING As Integer = 304      '/* Max file name length */
    ''' <summary>
    ''' CODEMAX is 17, the same number of characters nInitMicrInfo copies from m_micr_szTranslator
    ''' into pInfo.translator.
    ''' </summary>
    Protected Const CODEMAX As Integer = 17         '/* Max number of region hints    */

    ''' <summary>
    ''' nDespeckleImage rejects any filter type outside FILTERTYPEMIN to FILTERTYPEMAX, 200 to 202
    ''' inclusive, with status 47.
    ''' </summary>
    Protected Const FILTERTYPEMIN As Integer = 200  '/* AmpFilterImage type values     */
    Protected Const FILTERTYPEMAX As Integer = 202  '/* AmpFilterImage type values     */
    Protected Const MAXMICRLEN As Integer = 120     '/* Max micr region length       */


    '/* General Options */
    Protected Const ampERR_SUCCESS As Integer = 0

    '/* Bar code reader options */
    Protected Const ampBARCODES_ARE_SCANNED As Integer = -1
    Protected Const ampBARCODES_NOT_SCANNED As Integer = -2

    '//constants for despeckle filter (used in ampFilterImage())
    Protected Const GREYOP_LOTHRESH As Integer = 6
    ''' <summary>
    ''' GREYOP_LOTHRESH through GREYOP_HITHRESH, 6 to 8, all lie inside the 0 to 9 threshold range
    ''' that nDespeckleImage accepts.
    ''' </summary>
    Protected Const GREYOP_MEDTHRESH As Integer = 7
    Protected Const GREYOP_HITHRESH As Integer = 8

    ' * Authorized symbology constants
    Public Const e_Invalid As Integer = 0
    ''' <summary>
    ''' Each symbology constant is a distinct power of two, so several can be combined with Or into
    ''' one mask; e_3of9 is bit 0 and e_4STATEUSPS is bit 27.
    ''' </summary>
    Public Const e_3of9 As Integer = 1 ' 000000001 
    Public Const e_Codabar As Integer = 2 ' 000000010 
    Public Const e_I2of5 As Integer = 4 ' 000000100 
    Public Const e_A2of5 As Integer = 8 ' 000001000 
    Public Const e_128 As Integer = 16 ' 000010000 
    Public Const e_93 As Integer = 32 ' 000100000 
    Public Const e_2of5 As Integer = 64 ' 001000000 
    Public Const e_UPC_A As Integer = 128 ' 010000000 
    Public Const e_UPC_E As Integer = 256 ' 100000000 
    Public Const e_EAN_13 As Integer = 512
    Public Const e_EAN_8 As Integer = 1024
    Public Const e_Postnet As Integer = 2048
    Public Const e_PDF417 As Integer = 4096
    Public Const e_Patch As Integer = 8192
    Public Const e_UUC128 As Integer = 16384
    Public Const e_BCC32 As Integer = 32768
    Public Const e_39_NOSS As Integer = 65536
    Public Const e_Planet As Integer = 131072
    Public Const e_DMatrix As Integer = 262144
    Public Const e_FSB As Integer = 524288
    Public Const e_MAT25 As Integer = 1048576
    Public Const e_FSB_AUSN As Integer = 2097152
    Public Const e_FSB_AUSC As Integer = 4194304
    Public Const e_39_EXT23 As Integer = 8388608
    Public Const e_FSB_DK As Integer = 16777216
    Public Const e_QR As Integer = 33554432
    Public Const e_AZTEC As Integer = 67108864
    Public Const e_4STATEUSPS As Integer = 134217728


    ''' <summary>
    ''' &amp;HFFFFFFF is 2^28 - 1, which sets bits 0 through 27 and so includes every symbology
    ''' constant above; e_Invalid is 0 and sets none.
    ''' </summary>
    Public Const e_ALL As Integer = &HFFFFFFF

    '//Region identifier for OCR-A algorithms
    Public Const e_ampOCRE13B As Integer = &H1
    ''' <summary>
    ''' These region identifiers are not single bits: e_ampOCRMICR shares &amp;H1 with e_ampOCRE13B,
    ''' &amp;H3 equals &amp;H1 Or &amp;H2, and &amp;HC equals &amp;H4 Or &amp;H8; nSetupOCRParam
    ''' assigns exactly one of them to Code.
    ''' </summary>
    Public Const e_ampOCRMICR As Integer = &H1
    Public Const e_ampOCRCMC7 As Integer = &H2
    Public Const e_ampOCRCMC7LINE As Integer = &H3
    Public Const e_ampOCRANUM As Integer = &H4
    Public Const e_ampOCRANUMSPEC As Integer = &H8
    Public Const e_ampOCRAALPHANUM As Integer = &HC
    Public Const e_ampOCRAALPHANUMSPEC As Integer = &H10
    Public Const e_ampOCRAEURO As Integer = &H14

    '//Region identifier for OCR-B algorithms
    Public Const e_ampOCRBNUM As Integer = &H20
    Public Const e_ampOCRBNUMSPEC As Integer = &H40
    Public Const e_ampOCRBALPHANUM As Integer = &H60
    Public Const e_ampOCRBALPHANUMSPEC As Integer = &H80
    Public Const e_ampOCRBEURO As Integer = &HA0

    '//Region identifier for OCR-OMININUM algorithms
    Public Const e_ampOCROMNINUM As Integer = &H100

    Protected Const S_OK As Integer = 0

    '/* Work image pointers, barcode pointers and return data */
    ''' <summary>
    ''' A bound of 9 gives ten slots, 0 to 9, and the constructor clears all of them.
    ''' </summary>
    Protected m_pImageArray(9) As IntPtr

    ''' <summary>
    ''' The m_image fields cache the work image's size and offsets; CheckWorkImage and
    ''' CreateCheckSizedImage refresh them from the library.
    ''' </summary>
    Protected m_imageMaxWidth As Integer = 0
    Protected m_imageMaxHeight As Integer = 0
    Protected m_imageWidth As Integer = 0
    Protected m_imageHeight As Integer = 0
    Protected m_imageLeftOffset As Integer = 0
    Protected m_imageTopOffset As Integer = 0
    Protected m_bImageIsLoaded As Boolean = False

    Protected m_barcodeWidth As Integer = 0
    Protected m_barcodeHeight As Integer = 0
    Protected m_barcodeSymbologyMask As UInt32 = 0
    Protected m_barcodeOrientation As Integer = 0
    Protected m_barcodeQuality As Integer = 1
    Protected m_barcodeDoChecksum As Integer = 0
    Protected m_barcodeFilter As Integer = 0
    Protected m_barcodePrLarge As Integer = 3
    Protected m_barcodePrMedium As Integer = 2
    Protected m_barcodePrSmall As Integer = 1
    Protected m_barcodeNumberToFind As Integer = 0
    Protected m_barcodeMinLength As Integer = 1
    Protected m_barcodeFixedLength As Integer = 0
    Protected m_barcodeMinPartialLength As Integer = 0
    Protected m_barcodeForceResolution As Integer = 0
    ''' <summary>
    ''' Starts at ampBARCODES_NOT_SCANNED (-2); GetBarCodes compares this index with
    ''' m_pageInfo.BarsRead and adds one to it to choose between full and partial results.
    ''' </summary>
    Protected m_barcodeIndex As Integer = ampBARCODES_NOT_SCANNED
    ''' <summary>
    ''' GetBarCodes sets this only after a successful ampGetBarCodeData, copying the partial flag
    ''' used for that call.
    ''' </summary>
    Protected m_barcodePartial As Boolean = False

    'Variables for settings
    Protected m_barcodeMaxCharCount As Integer = 200
    Protected m_barcodeMaxToScan As Integer = 100
    Protected m_barcodeMaxScanTime As Integer = 200

    '/* Image status variables to control work flow in the DLL */
    Protected m_nAutoPrepEnable As Integer = 0
    ''' <summary>
    ''' Nonzero makes CheckWorkImage and CreateCheckSizedImage create a gray work image instead of a
    ''' binary one.
    ''' </summary>
    Protected m_nGrayImageEnable As Integer = 0
    ''' <summary>
    ''' CheckWorkImage refreshes this from the library whenever a work image already exists.
    ''' </summary>
    Protected m_nPixelBitDepth As Integer = 1
    ''' <summary>
    ''' Nonzero turns on the DbgPrint calls, which append to m_szDebugTraceFile.
    ''' </summary>
    Protected m_nDebugTraceEnable As Integer = 0   '// turn off/on debug capability

    '/* Image Region variables for AmpOCR functions */
    Protected m_nRegionEnable As Integer = 0
    Protected m_nRoiTopOffset As Integer = 0
    Protected m_nRoiLeftOffset As Integer = 0
    Protected m_nRoiX As Integer = 0
    Protected m_nRoiY As Integer = 0
    Protected m_nRoiDX As Integer = 0
    Protected m_nRoiDY As Integer = 0

    ''' <summary>
    ''' nInitMicrInfo collapses m_micr_nDoRepair, m_micr_nDo180 and m_micr_nUseTranslator to 1 when
    ''' positive and 0 otherwise, so negative values count as off.
    ''' </summary>
    Protected m_micr_nDoRepair As Integer = 0
    Protected m_micr_nDo180 As Integer = 0
    ''' <summary>
    ''' m_micr_nResolution reaches pInfo.Resolution only when m_micr_nForceResolution is positive;
    ''' otherwise nInitMicrInfo sends -1.
    ''' </summary>
    Protected m_micr_nForceResolution As Integer = 0
    Protected m_micr_nResolution As Integer = -1
    Protected m_micr_nCode As Integer = 1
    Protected m_micr_nNoBlanks As Integer = 1
    Protected m_micr_nUseTranslator As Integer = 0
    Protected m_micr_nNoRules As Integer = 0
    Protected m_micr_nRules As Integer = 0
    ''' <summary>
    ''' Copied as MinCon into the MICR parameters and into the OCR parameters, except in the region
    ''' branch of nSetupOCRParam.
    ''' </summary>
    Protected m_micr_nMinCon As Integer = 80
    Protected m_micr_nDoImageRepair As Integer = 0
    Protected m_micr_lMaxTime As Integer = 200
    Protected m_micr_StartTime As Integer = 0

    '//
    '//	Public Enhanced MICR stuff
    '//
    Protected m_micr_nCombo As Integer = 0
    Protected m_micr_nComboChars As Integer = 12
    Protected m_micr_dblTimeout As Double = 2.0
    Protected m_micr_dblCropDistance As Double = 0.0
    Protected m_micr_nCustomTrans As Integer = 0
    Protected m_micr_nRotate As Integer = 0
    Protected m_micr_nBlackEdge As Integer = 0
    Protected m_micr_nMICRSubDir As Integer = 0
    Protected m_micr_nInputPage As Integer = 1

    Protected m_micr_nVerifyRetry As Integer = 0
    Protected m_micr_nVerifyRoutingSort As Integer = 0
    Protected m_micr_nVerifyBestOK As Integer = 0

    Protected m_micr_nMICRImagePrep As Integer = 0
    Protected m_micr_nMICRFilterEnable As Integer = 0
    Protected m_micr_nMICRFilterType As Integer = 0
    Protected m_micr_nMICRFilterThresh As Integer = 0
    Protected m_micr_nMICRPrescale As Integer = 0
    Protected m_micr_nMICRRoutingSort As Integer = 0
    Protected m_micr_nFilterEnable As Integer = 0

    ''' <summary>
    ''' A positive value makes nSetupOCRParam take its Roi = 0 branch ahead of any region setting.
    ''' </summary>
    Protected m_micr_nMICRReadPage As Integer = 0
    Protected m_micr_nMICRCameraMode As Integer = 0
    Protected m_micr_nMICRScannerMode As Integer = 0
    ''' <summary>
    ''' nSetupOCRParam checks these flags in the order OCR-A, OCR-B, CMC7, so a later enabled flag
    ''' overrides an earlier one; a positive m_micr_nMICROCRCode bypasses them all.
    ''' </summary>
    Protected m_micr_nMICROCRAEnable As Integer = 0
    Protected m_micr_nMICROCRBEnable As Integer = 0
    Protected m_micr_nMICROCRNumeric As Integer = 0
    Protected m_micr_nMICROCRCode As Integer = 0
    Protected m_micr_nMICRCMC7Enable As Integer = 0

    Protected m_micr_nDoImageUpdate As Integer = 0

    Protected m_micr_nRegionLeft As Integer = 0
    Protected m_micr_nRegionRight As Integer = 0
    Protected m_micr_nRegionTop As Integer = 0
    Protected m_micr_nRegionBottom As Integer = 0

    '/* ampImageMetrics warning only */
    Protected m_nSaveWidth As Integer = 0
    Protected m_nSaveHeight As Integer = 0
    Protected m_nRemitRegionLeft As Integer = 0
    Protected m_nRemitRegionRight As Integer = 0
    Protected m_nRemitRegionTop As Integer = 0
    Protected m_nRemitRegionBottom As Integer = 0

    '/* Settings, not used in the API */
    Protected m_nFieldAccountMC As Integer = 94
    Protected m_nFieldRouteMC As Integer = 94
    Protected m_nFieldCheckMC As Integer = 94
    Protected m_nFieldAmountMC As Integer = 94
    Protected m_nFieldMinConf As Integer = 94


    '/* Image quality variables from ampGetQuality() */
    Protected m_qual_nXPixelSize As Integer = 0
    Protected m_qual_nYPixelSize As Integer = 0
    Protected m_qual_nXRes As Integer = 0
    Protected m_qual_nYRes As Integer = 0
    Protected m_qual_dwTotalG4Length As UInt32 = 0
    Protected m_qual_dblTotalSkew As Double = 0
    Protected m_qual_dwSpeckleCount As UInt32 = 0
    Protected m_qual_dwStreakCount As UInt32 = 0
    Protected m_qual_dwPeakRunLength As UInt32 = 0
    Protected m_qual_dblAvgRunLength As Double = 0
    Protected m_qual_dblBlackDensity As Double = 0

    '/* AmpOCR return parameters */

    '/* Barcode reulsts and barcode info from ampGetBarcodeData */

    'Verify stuff
    '//add verify barcode for combo barcode

#Region "Constructors/Destructors"
    '///////////////////////////////////////////////////////////////////////////
    '// Name:         WelteLio()
    '// Description:  WelteLio class CONSTRUCTOR
    '// Parameters:   none
    '// Returns:      none
    '// Created:      5/14/98
    '///////////////////////////////////////////////////////////////////////////

    Public Sub New()
        ' Every pointer starts at zero, which CheckWorkImage and CreateCheckSizedImage read as no
        ' work image allocated yet.
        m_pWorkImage = 0
        m_pScaledWorkImage = 0
        m_pImageArray(0) = 0
        m_pImageArray(1) = 0
        m_pImageArray(2) = 0
        m_pImageArray(3) = 0
        m_pImageArray(4) = 0
        m_pImageArray(5) = 0
        m_pImageArray(6) = 0
        m_pImageArray(7) = 0
        m_pImageArray(8) = 0
        m_pImageArray(9) = 0

        m_strBarcodeText = ""
        m_asciiTextAddress = 0
        m_barcodeOutputDataAddress = 0
        m_szDebugTraceFile = ""

        m_CameraResult2 = New ZalleFenAPI.ampCameraRes2
        m_ScannerResult = New ZalleFenAPI.ampCameraRes
        m_ampMICRInfo = New ZalleFenAPI.ampMICRINFO
        m_ampMHI = New ZalleFenAPI.ampMICRINFO
        m_ampMRI = New ZalleFenAPI.ampMICRINFO
        m_pageInfo = New ZalleFenAPI.ampBarPageInfo
        m_barcodeInfo = New ZalleFenAPI.ampBarCodeInfo
        m_RedactResult = New ZalleFenAPI.ampREDACTINFO

        ' The redaction result is zeroed, while the camera, scanner and MICR structures go through
        ' Initialize; m_pageInfo and m_barcodeInfo are only constructed.
        m_RedactResult.ZeroMemory()
        m_CameraResult2.Initialize()
        m_ScannerResult.Initialize()
        m_ampMICRInfo.Initialize()
        m_ampMHI.Initialize()
        m_ampMRI.Initialize()
        m_lCropDist = 0

        m_nTraceEnable = 0
        m_szTraceFile = ""

        m_micr_szAppDirectory = ""
        ' Exactly 17 characters, matching CODEMAX; nInitMicrInfo copies characters 0 to 16 into
        ' the translator bytes, so any replacement string needs at least that many or indexing
        ' throws.
        m_micr_szTranslator = "0123456789:;<= @g"

        m_micr_dblSkew = 0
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

        m_AMPVerify = New ZalleFenVerify()
    End Sub
#End Region

    ''' <summary>
    ''' On first use creates the work image and returns the creation status without reading metrics;
    ''' on later calls reads the current metrics into the cache fields and returns the metrics
    ''' status.
    ''' </summary>
    Protected Function CheckWorkImage() As Integer
        Dim ampResult As Integer
        Dim nWidth, nHeight, nLeftOffset, nTopOffset, nBitDepth As Integer
        Dim nMetricsResult As Integer = 0
        ampResult = 0
        If m_pWorkImage = IntPtr.Zero Then
            If m_nDebugTraceEnable <> 0 Then
                DbgPrint("CheckWorkImage: Creating Work Image" & vbCrLf)
            End If
            If m_nGrayImageEnable = 0 Then
                ampResult = ZalleFenAPI.ampCreateWorkImage(m_pWorkImage, 0, 0)
            Else
                ampResult = ZalleFenAPI.ampCreateGrayWorkImage(m_pWorkImage, 0, 0)
            End If
        Else
            ' m_imageMaxWidth and m_imageMaxHeight are passed straight into the call, while the
            ' other values go through locals and reach the fields only when the call returns zero.
            nMetricsResult = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, nWidth, nHeight, nLeftOffset, nTopOffset, m_imageMaxWidth, m_imageMaxHeight, nBitDepth)
            If nMetricsResult <> 0 Then
                Return nMetricsResult
            End If
            m_imageWidth = nWidth
            m_imageHeight = nHeight
            m_imageLeftOffset = nLeftOffset
            m_imageTopOffset = nTopOffset
            m_nPixelBitDepth = nBitDepth
        End If
        Return ampResult
    End Function

    ''' <summary>
    ''' Any existing work image is freed first, so the creation branch always runs and each call
    ''' gives a fresh image of nWidth by nHeight with zero offsets at 200 by 200 resolution.
    ''' </summary>
    Protected Function CreateCheckSizedImage(ByVal nWidth As Integer, ByVal nHeight As Integer) As Integer
        Dim ampResult As Integer = 0
        If Not (m_pWorkImage = IntPtr.Zero) Then
            ZalleFenAPI.ampFreeImage(m_pWorkImage)
            m_pWorkImage = 0
        End If
        If m_pWorkImage = IntPtr.Zero Then
            If m_nDebugTraceEnable <> 0 Then
                DbgPrint("CheckWorkImage: Creating Work Image" & vbCrLf)
            End If
            If m_nGrayImageEnable = 0 Then
                ampResult = ZalleFenAPI.ampCreateWorkImage(m_pWorkImage, 0, 0)
            Else
                ampResult = ZalleFenAPI.ampCreateGrayWorkImage(m_pWorkImage, 0, 0)
            End If
        End If
        ' Each step runs only if the one before returned zero, and the first failing status is the
        ' one returned.
        If ampResult = 0 Then
            ampResult = ZalleFenAPI.ampSetImageMetrics(m_pWorkImage, nWidth, nHeight, 0, 0)
            If ampResult = 0 Then
                ampResult = ZalleFenAPI.ampSetImageResolution(m_pWorkImage, 200, 200)
            End If
            If ampResult = 0 Then
                ampResult = ZalleFenAPI.ampGetImageMetrics(m_pWorkImage, m_imageWidth, m_imageHeight, m_imageLeftOffset, m_imageTopOffset, m_imageMaxWidth, m_imageMaxHeight)
                ' m_bImageIsLoaded is set once the size and resolution are applied, whatever
                ' ampGetImageMetrics returns; that status is still what the function returns.
                m_bImageIsLoaded = True
            End If
        End If
        Return ampResult
    End Function

    Protected Function GetBarCodes() As Integer
        Dim nIndex As Integer
        Dim ampResult As Integer = 0
        If m_nDebugTraceEnable <> 0 Then
            DbgPrint("GetBarCodes: Called" & vbCrLf)
        End If
        ' Indices at or past BarsRead address partial reads: with BarsRead = 3, m_barcodeIndex 1
        ' asks for full barcode 2, while m_barcodeIndex 4 gives 5 - 3 = 2 with bPartial True, the
        ' second partial result.
        Dim bPartial As Boolean = m_barcodeIndex >= m_pageInfo.BarsRead
        nIndex = m_barcodeIndex + 1
        If bPartial Then
            nIndex = nIndex - m_pageInfo.BarsRead
        End If
        If m_nDebugTraceEnable <> 0 Then
            DbgPrint("GetBarCodes: Calling ampGetBarCodeData with index = " & nIndex.ToString() & vbCrLf)
        End If
        ampResult = ZalleFenAPI.ampGetBarCodeData(m_barcodeOutputDataAddress, m_pageInfo, nIndex, bPartial, m_strBarcodeText, m_barcodeInfo)
        ' On failure m_barcodePartial keeps its earlier value and only the trace records the
        ' status.
        If ampResult = 0 Then
            m_barcodePartial = bPartial
            If m_nDebugTraceEnable <> 0 Then
                DbgPrint("GetBarCodes: ampGetBarCodeData returned string " & m_strBarcodeText & vbCrLf)
                DbgPrint("GetBarCodes: Returned data" & vbCrLf)
                DbgPrint("      m_barcodeInfo:" & vbCrLf)
                DbgPrint("            TextLen = " & m_barcodeInfo.TextLen.ToString() & vbCrLf)
                DbgPrint("            Symbology = 0x" & m_barcodeInfo.Symbology.ToString("X8") & vbCrLf)
                DbgPrint("            Reversed = " & m_barcodeInfo.Reversed.ToString() & vbCrLf)
                DbgPrint("            Rotated = " & m_barcodeInfo.rotated.ToString() & vbCrLf)
                DbgPrint("            ConfValue = " & m_barcodeInfo.ConfValue.ToString() & vbCrLf)
                DbgPrint("            Check1 = " & m_barcodeInfo.Check1.ToString() & vbCrLf)
                DbgPrint("            Check2 = " & m_barcodeInfo.Check2.ToString() & vbCrLf)
                DbgPrint("            dx = " & m_barcodeInfo.dx.ToString() & vbCrLf)
                DbgPrint("            dy = " & m_barcodeInfo.dy.ToString() & vbCrLf)
                DbgPrint("            x = " & m_barcodeInfo.X.ToString() & vbCrLf)
                DbgPrint("            y = " & m_barcodeInfo.Y.ToString() & vbCrLf)
            End If
        ElseIf m_nDebugTraceEnable <> 0 Then
            DbgPrint("GetBarCodes: Failed with ampResult = " & ampResult.ToString() & vbCrLf)
        End If
        Return ampResult
    End Function

    ''' <summary>
    ''' Writes one byte per character and then a terminating zero, so bytes must hold at least
    ''' str.Length + 1 entries; a character whose Asc code falls outside 0 to 255 makes CByte throw
    ''' an OverflowException.
    ''' </summary>
    Public Shared Sub StringToBytes(ByVal str As String, ByRef bytes() As Byte)
        Dim nLength As Integer = str.Length
        For i As Integer = 0 To nLength - 1
            bytes(i) = CByte(Asc(str(i)))
        Next
        bytes(nLength) = 0
    End Sub

    ''' <summary>
    ''' Stops at the first zero byte, or uses the whole array if there is none; bytes 65, 66, 0, 67
    ''' give "AB".
    ''' </summary>
    Public Shared Function BytesToString(ByVal bytes() As Byte) As String
        Dim nLength As Integer = bytes.Length
        Dim str As String = ""
        For i As Integer = 0 To nLength - 1
            If bytes(i) = 0 Then
                Exit For
            End If
            str &= Chr(bytes(i))
        Next
        Return str
    End Function

    ''' <summary>
    ''' Fills a MICR parameter structure from the m_micr fields and the translator string; it always
    ''' returns 0, so problems such as a short translator string surface only as exceptions.
    ''' </summary>
    Protected Function nInitMicrInfo(ByRef pInfo As ZalleFenAPI.ampMICRINFO) As Integer
        Dim i As Integer
        Dim szInFile As String = m_micr_szAppDirectory
        If m_nDebugTraceEnable <> 0 Then
            DbgPrint("Initializing a MICR pInfo structure. " & vbCrLf)
        End If
        pInfo.Initialize()
        pInfo.ZeroMemory()
        ' A directory of "D:\app" becomes "D:\app\storage.dat"; an empty m_micr_szAppDirectory
        ' falls back to a fixed install folder.
        If szInFile.Length > 0 Then
            If Not szInFile.EndsWith("\") Then
                szInFile &= "\"
            End If
        Else
            szInFile = "C:\Program Files\MelsaRia\ZalleFen\bin\"
        End If
        szInFile &= "storage.dat"
        StringToBytes(szInFile, pInfo.infile)
        ' The output file name receives only the terminating zero.
        StringToBytes("", pInfo.outfile)
        For i = 0 To 16
            pInfo.translator(i) = CByte(Asc(m_micr_szTranslator(i)))
        Next
        If m_micr_nDoRepair > 0 Then
            pInfo.Dorepair = 1
        Else
            pInfo.Dorepair = 0
        End If
        pInfo.DoImageRepair = 0
        If m_micr_nDo180 > 0 Then
            pInfo.Do180 = 1
        Else
            pInfo.Do180 = 0
        End If
        If m_micr_nUseTranslator > 0 Then
            pInfo.UseTranslator = 1
        Else
            pInfo.UseTranslator = 0
        End If
        pInfo.NoBlanks = m_micr_nNoBlanks
        ' Code, Rules and StartTime, like DoImageRepair above, are set to fixed values here and
        ' are not read from the m_micr fields of similar names.
        pInfo.Code = 1
        pInfo.MinCon = m_micr_nMinCon
        pInfo.NoRules = m_micr_nNoRules
        pInfo.Rules = 0
        pInfo.MaxTime = m_micr_lMaxTime
        pInfo.StartTime = 0
        If m_micr_nForceResolution > 0 Then
            pInfo.Resolution = m_micr_nResolution
        Else
            pInfo.Resolution = -1
        End If
        Return 0
    End Function

    ''' <summary>
    ''' Does nothing for an empty message; otherwise creates the trace file's folder if it is
    ''' missing and appends the message.
    ''' </summary>
    Protected Sub DbgPrint(ByVal strMessage As String)
        If strMessage.Length > 0 Then
            ' LastDllError is read before any file work and written back into Err.Number after it.
            Dim nLastError As UInteger = CUInt(Err.LastDllError)
            Dim szDirectory As String = System.IO.Path.GetDirectoryName(m_szDebugTraceFile)
            If Not System.IO.Directory.Exists(szDirectory) Then
                System.IO.Directory.CreateDirectory(szDirectory)
            End If
            Try
                ' BinaryWriter.Write on a Char array writes the characters in the writer's default
                ' UTF-8 encoding with no length prefix, so the file reads as plain text; any
                ' exception while opening or writing is swallowed.
                Dim writer As New System.IO.BinaryWriter(System.IO.File.Open(m_szDebugTraceFile, System.IO.FileMode.Append))
                writer.Write(strMessage.ToCharArray(0, strMessage.Length))
                writer.Close()
            Catch ex As Exception
            End Try
            Err.Number = CInt(nLastError)
        End If
    End Sub

    ''' <summary>
    ''' Resets szDest and then keeps only the characters 0 to 9, in order: "12-3a4" gives "1234"; it
    ''' always returns 0.
    ''' </summary>
    Public Shared Function nNumericStringCopy(ByRef szSource As String, ByRef szDest As String) As Integer
        Dim i As Integer
        Dim nLength As Integer = szSource.Length
        If nLength > MAXSTRING Then
            nLength = 60
        End If
        szDest = ""
        For i = 0 To nLength - 1
            If "0" <= szSource(i) And szSource(i) <= "9" Then
                szDest = szDest & szSource(i)
            End If
        Next
        Return 0
    End Function

    ''' <summary>
    ''' Replaces the caller's structure with a new instance, so nothing set on it beforehand
    ''' survives.
    ''' </summary>
    Protected Function nSetupOCRParam(ByRef pampOCRInfo As ZalleFenAPI.ampOCRINFO) As Integer
        pampOCRInfo = New ZalleFenAPI.ampOCRINFO
        pampOCRInfo.Initialize()
        pampOCRInfo.Singleline = 1
        If m_micr_nMICRReadPage > 0 Then
            pampOCRInfo.MinCon = m_micr_nMinCon
            pampOCRInfo.Roi = 0
            pampOCRInfo.RoiY = 0
            pampOCRInfo.RoiTopOffset = 0
            pampOCRInfo.RoiDX = -1
            pampOCRInfo.RoiDY = -1
        ElseIf m_nRegionEnable = 0 Then
            pampOCRInfo.Singleline = 1
            pampOCRInfo.MinCon = m_micr_nMinCon
            pampOCRInfo.Roi = 1
            pampOCRInfo.RoiY = 0
            pampOCRInfo.RoiTopOffset = 0
            pampOCRInfo.RoiDX = -1
            pampOCRInfo.RoiDY = 110
        Else
            pampOCRInfo.Singleline = 1
            pampOCRInfo.Roi = 1
            pampOCRInfo.RoiX = m_nRoiX
            pampOCRInfo.RoiY = m_nRoiY
            pampOCRInfo.RoiTopOffset = m_nRoiTopOffset
            pampOCRInfo.RoiLeftOffset = m_nRoiLeftOffset
            pampOCRInfo.RoiDX = m_nRoiDX
            pampOCRInfo.RoiDY = m_nRoiDY
        End If
        ' With OCR-A and OCR-B both enabled and numeric set, Code ends as e_ampOCRBNUM (&H20), and
        ' also enabling CMC7 gives e_ampOCRCMC7LINE (&H3); if no flag is on, Code keeps its
        ' Initialize value.
        If m_micr_nMICROCRCode > 0 Then
            pampOCRInfo.Code = m_micr_nMICROCRCode
        Else
            If m_micr_nMICROCRAEnable > 0 Then
                If m_micr_nMICROCRNumeric > 0 Then
                    pampOCRInfo.Code = e_ampOCRANUM
                Else
                    pampOCRInfo.Code = e_ampOCRAALPHANUMSPEC
                End If
            End If
            If m_micr_nMICROCRBEnable > 0 Then
                If m_micr_nMICROCRNumeric > 0 Then
                    pampOCRInfo.Code = e_ampOCRBNUM
                Else
                    pampOCRInfo.Code = e_ampOCRBALPHANUMSPEC
                End If
            End If
            If m_micr_nMICRCMC7Enable > 0 Then
                pampOCRInfo.Code = e_ampOCRCMC7LINE
            End If
        End If
        ' Always returns 0.
        Return 0
    End Function

    ''' <summary>
    ''' Filters a one-bit image in place through a scratch image, checking in order: null source
    ''' (3), type range (47), threshold 0 to 9 (47), metrics status, bit depth above one (29), then
    ''' creation of the scratch image.
    ''' </summary>
    Protected Function nDespeckleImage(ByRef pWSrc As IntPtr, ByVal nType As Integer, ByVal nThreshold As Integer) As Integer
        Dim nWidth, nHeight, nMaxHeight, nBitDepth As Integer
        Dim ampResult As Integer = 0
        If pWSrc = IntPtr.Zero Then
            Return 3
        End If
        If nType < FILTERTYPEMIN Or nType > FILTERTYPEMAX Then
            Return 47
        End If
        If nThreshold > 9 Or nThreshold < 0 Then
            Return 47
        End If
        Dim nMaxWidth As Integer
        Dim pWDest As IntPtr
        Dim szType As String
        Dim nLeftOffset, nTopOffset As Integer
        ampResult = ZalleFenAPI.ampGetGrayImageMetrics(pWSrc, nWidth, nHeight, nLeftOffset, nTopOffset, nMaxWidth, nMaxHeight, nBitDepth)
        If ampResult <> 0 Then
            Return ampResult
        End If
        If nBitDepth > 1 Then
            Return 29
        End If
        ampResult = ZalleFenAPI.ampCreateWorkImage(pWDest, 0, 0)
        If ampResult <> 0 Then
            Return ampResult
        End If
        szType = nType.ToString()
        ' nType is passed as decimal text, so 201 becomes "201".
        ampResult = ZalleFenAPI.ampFilterImage(pWSrc, pWDest, "major", szType, nThreshold)
        If ampResult = 0 Then
            ' The filtered result is copied back into pWSrc only when filtering succeeded, and the
            ' scratch image is freed on both paths once it has been created.
            ampResult = ZalleFenAPI.ampCopyImage(pWDest, pWSrc)
        End If
        ZalleFenAPI.ampFreeImage(pWDest)
        Return ampResult
    End Function

End Class
