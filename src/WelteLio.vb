Option Strict Off
Option Explicit On

Imports System.Runtime.InteropServices
Imports Microsoft.VisualBasic.FileIO

Partial Public Class WelteLio

#Region "Declare Protected variables"
    '// Global variables
    Protected m_pWorkImage As IntPtr

    '// Debug - Trace Parameters

    '// MICR Engine Parameters
    Protected m_micr_szAppDirectory, m_micr_szTranslator As String
    ''' <summary>
    ''' Rows removed by the last nBottomCrop. Zero means there is nothing for nBottomUnCrop to
    ''' restore.
    ''' </summary>
    Protected m_lCropDist As Int32


#End Region


#Region "Protected functions"
    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Append a slash to a string if needed.
    '  Returns : 0 - Success
    '  Caution :
    '  Detail  : This function is used by various setup routines to create
    '            fully qualified filesnames. If the function is called with a
    '            directory string that does not end in a backslash, it modifies
    '            the parameter and adds a slash.
    '/////////////////////////////////////////////////////////////////////////////
    Protected Function nDirAppendSlash(ByRef szSrc As String) As Int32

        Dim nLen As Int32

        nLen = szSrc.Length
        ' An empty string is left empty, with no backslash added. Nothing throws
        ' NullReferenceException at Length.
        If (nLen > 0) Then
            If (szSrc(nLen - 1) <> "\") Then
                ' The caller's variable is replaced, because the parameter is ByRef.
                szSrc = szSrc + "\"
            End If
        End If

        ' Always returns 0. Callers do not need to check it.
        Return (0)
    End Function
    '/////////////////////////////////////////////////////////////////////////////

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Test LCV, Processing Payor or Downstream Payor Financial Institution for Exchange Directory
    '  Returns : 1 - success
    '            0 - failure
    '            n/a - negative number for error code
    '  Caution :
    '  Detail  : Used in an X9 preprocessing branch
    '/////////////////////////////////////////////////////////////////////////////
    Protected Function x9TestPayorRouting(ByVal PayorRouting As String) As Int32
        'test for valid x9.13 Payor and return as integer
        'http://www.dofi.org/dofi-x9.php 

        'split first two characters for testing
        Dim LCV As String
        ' A string shorter than two characters makes Substring throw here, outside the Try, so the
        ' caller sees an ArgumentOutOfRangeException and not the -1 status.
        LCV = PayorRouting.Substring(0, 2)

        Dim LCV_INT As Int32
        Try
            'test if integer - parse will throw exception if it cannot
            LCV_INT = Int32.Parse(LCV)

            'otherwise the LCV is not a valid type
        Catch ex As Exception : Return -1
        End Try

        'if the two characters are within these integer ranges
        'then a valid LCV or DFI for exchange directory entry "Processing Payor"

        'start
        If (LCV_INT >= 0) And (LCV_INT <= 12) Then
            Return 1
        End If
        'end

        'start
        If (LCV_INT >= 21) And (LCV_INT <= 32) Then
            Return 1
        End If
        'end

        'start
        If (LCV_INT >= 61) And (LCV_INT <= 72) Then
            Return 1
        End If
        'end

        'Return true if 80 for traveler's check 
        If LCV_INT = 80 Then
            Return 1
        End If

        'if none of the above return 0
        Return 0
    End Function
    '/////////////////////////////////////////////////////////////////////////////

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Crop bottom portion of check.
    '  Returns : 0 - Success
    '  Caution : Crop bottom portion of the image. The amount of the crop is
    '            based on an inch sized value which is controlled by the
    '            setting of micr_dblCropDistance.
    '/////////////////////////////////////////////////////////////////////////////
    Protected Function nBottomCrop(ByRef pWSrc As IntPtr) As Int32

        Dim dblNewCropDist As Double
        Dim lWidth, lHeight As Int32
        Dim nResult, nResolution, nHRes, nVRes As Int32
        Dim nLeft, nTop, nMaxDx, nMaxDy As Int32
        Dim lNewCropDist As Int32

        ' A zero crop distance skips every image call and clears any pending un-crop.
        If (m_micr_dblCropDistance = 0) Then
            m_lCropDist = 0
            Return (0)
        End If

        ' get image size
        nResult = ZalleFenAPI.ampGetImageMetrics(pWSrc, lWidth, lHeight, nLeft, nTop, nMaxDx, nMaxDy)
        If (nResult <> 0) Then
            m_lCropDist = 0
            Return (nResult)
        End If

        ' get image resolution
        nResult = ZalleFenAPI.ampGetImageResolution(pWSrc, nHRes, nVRes)
        If (nResult <> 0) Then
            m_lCropDist = 0
            Return (nResult)
        End If
        ' A zero vertical resolution falls back to 200 per inch, so the crop is never computed as
        ' zero rows because of a missing resolution.
        If (nVRes <> 0) Then
            nResolution = nVRes
            dblNewCropDist = nResolution
            dblNewCropDist = dblNewCropDist * m_micr_dblCropDistance
        Else
            nResolution = 200
            dblNewCropDist = nResolution
            dblNewCropDist = dblNewCropDist * m_micr_dblCropDistance
        End If
        ' CType from Double rounds to the nearest integer, with halves going to the even value.
        ' For example, 0.5 inch at the 200 default gives 100 rows, and 0.4025 inch at 200 gives
        ' 80.5, which is stored as 80.
        lNewCropDist = CType(dblNewCropDist, Int32)

        ' get image size
        nResult = ZalleFenAPI.ampGetImageMetrics(pWSrc, lWidth, lHeight, nLeft, nTop, nMaxDx, nMaxDy)
        If (nResult <> 0) Then
            m_lCropDist = 0
            Return (nResult)
        End If
        ' The / operator gives a Double, so the limit is the exact half height. With a height of
        ' 201 the limit is 100.5, and a crop of 100 rows is allowed. A crop of half the height or
        ' more leaves the image untouched and records no crop.
        If (lNewCropDist < (lHeight / 2)) Then

            ' crop the bottom portion of the image
            nResult = ZalleFenAPI.ampSetImageMetrics(pWSrc, lWidth, lHeight - lNewCropDist, nLeft, nTop)
            ' The recorded row count is what nBottomUnCrop adds back. It must match the rows
            ' actually removed, or the restored height will be wrong.
            m_lCropDist = lNewCropDist
        Else
            m_lCropDist = 0
        End If
        ' A failed resize clears the recorded crop, so a later nBottomUnCrop does not grow an
        ' image that was never shrunk. On the no-crop branch nResult still holds the 0 from the
        ' metrics read.
        If (nResult <> 0) Then
            m_lCropDist = 0
        End If
        Return (nResult)
    End Function
    '/////////////////////////////////////////////////////////////////////////////

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Un-Crop bottom portion of check.
    '  Returns : 0 - Success
    '  Caution : Un-Crop bottom portion of the image. The amount of the un-crop is
    '            based on the last crop dimension.
    '/////////////////////////////////////////////////////////////////////////////
    Protected Function nBottomUnCrop(ByRef pWSrc As IntPtr) As Int32

        Dim lWidth, lHeight As Int32
        Dim nResult As Int32
        Dim nLeft, nTop, nMaxDx, nMaxDy As Int32

        ' Without a pending crop, this returns 0 and does not touch the image.
        If (m_lCropDist = 0) Then
            Return (0)
        End If

        ' get image size and increase size by the amount
        ' needed to reverse the crop
        nResult = ZalleFenAPI.ampGetImageMetrics(pWSrc, lWidth, lHeight, nLeft, nTop, nMaxDx, nMaxDy)
        If (nResult <> 0) Then
            m_lCropDist = 0
            Return (nResult)
        End If
        ' increase the image size
        nResult = ZalleFenAPI.ampSetImageMetrics(pWSrc, lWidth, lHeight + m_lCropDist, nLeft, nTop)

        ' The recorded crop is cleared whatever the resize returned, so a second call is a no-op.
        m_lCropDist = 0
        Return (nResult)
    End Function
    '/////////////////////////////////////////////////////////////////////////////

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Setup MICR PrepInfo structure
    '  Returns : 0 - Success
    '  Caution :
    '  Detail  : Copy class template values into generic PrepInfo structure.
    '/////////////////////////////////////////////////////////////////////////////
    Protected Function nSetupMICRPrep(ByRef piInfo As ZalleFenAPI.ampPrepInfo) As Int32

        ' Reset the structure to zero
        piInfo = New ZalleFenAPI.ampPrepInfo

        ' Copy class members to structure
        If (m_micr_nBlackEdge <> 0) Then
            piInfo.BlackEdges = 1
        Else
            piInfo.BlackEdges = 0
        End If
        piInfo.Rotate = m_micr_nRotate
        piInfo.SkewDetected = 0.0
        ' Under Option Strict Off any nonzero Int32 counts as True here, so every nonzero value
        ' forces the resolution.
        If (m_micr_nForceResolution) Then
            piInfo.Resolution = m_micr_nResolution
        Else
            piInfo.Resolution = 0
        End If

        Return (0)
    End Function
    '/////////////////////////////////////////////////////////////////////////////

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Setup MICR Read Parameters
    '  Returns : 0 - Success
    '  Caution :
    '  Detail  : Copy class template values into generic MICRINFO structure.
    '/////////////////////////////////////////////////////////////////////////////
    Protected Function nSetupMICRParam(ByRef ampMI As ZalleFenAPI.ampMICRINFO) As Int32
        Dim nResult As Int32
        Dim nCnt As Int32
        Dim interimtime As Double

        nResult = 0

        ' The structure is cleared before it is filled, so any field this method does not assign
        ' keeps the cleared value.
        ampMI.ZeroMemory()

        Dim szSrc As String
        szSrc = m_micr_szAppDirectory
        ' The directory copy gets a trailing backslash if it lacks one. An empty directory leaves
        ' just "storage.dat", a path relative to the current directory.
        nDirAppendSlash(szSrc)
        szSrc = szSrc + "storage.dat"

        StringToBytes(szSrc, ampMI.infile)
        StringToBytes("", ampMI.outfile)

        ' Exactly 17 characters, indices 0 to 16, are read. A shorter m_micr_szTranslator throws
        ' IndexOutOfRangeException, and Nothing throws NullReferenceException. Characters past
        ' index 16 are ignored.
        For nCnt = 0 To 16
            ampMI.translator(nCnt) = Asc(m_micr_szTranslator(nCnt))
        Next nCnt

        ampMI.Dorepair = m_micr_nDoRepair
        ampMI.DoImageRepair = m_micr_nDoImageRepair
        ampMI.Do180 = m_micr_nDo180
        If (m_micr_nCustomTrans <> 0) Then
            ampMI.UseTranslator = 1
        Else
            ampMI.UseTranslator = 0
        End If
        ampMI.NoBlanks = m_micr_nNoBlanks
        ampMI.Code = m_micr_nCode
        ampMI.MinCon = m_micr_nMinCon
        ampMI.NoRules = m_micr_nNoRules
        ampMI.Rules = m_micr_nRules

        ' timeout value
        interimtime = 100
        ' The timeout is scaled by 100, and 0.5 is added before CType rounds. For example, 1.234
        ' gives 123.4 + 0.5 = 123.9, which is stored as 124.
        interimtime = interimtime * m_micr_dblTimeout
        interimtime += 0.5
        ampMI.MaxTime = CType(interimtime, Int32)
        ampMI.StartTime = 0

        If (m_micr_nForceResolution) Then
            ampMI.Resolution = m_micr_nResolution
        Else
            ' When resolution is not forced, the read parameters get -1, but nSetupMICRPrep sets
            ' the prep Resolution to 0 in the same case.
            ampMI.Resolution = (-1)
        End If

        ' Tracing only reads values. With tracing off, the structure built above is the same.
        If (m_nDebugTraceEnable <> 0) Then
            DbgPrint("MICR Read Parameters:" + vbCrLf)
            DbgPrint("      Infile = " + BytesToString(ampMI.infile) + vbCrLf)
            DbgPrint("      Outfile = " + BytesToString(ampMI.outfile) + vbCrLf)
            DbgPrint("      Outfile = " + BytesToString(ampMI.translator) + vbCrLf)
            DbgPrint("      Dorepair = " + ampMI.Dorepair.ToString + vbCrLf)
            DbgPrint("      Do180 = " + ampMI.Do180.ToString + vbCrLf)
            DbgPrint("      Filter = " + ampMI.iFilter.ToString + vbCrLf)
            DbgPrint("      Resolution = " + ampMI.Resolution.ToString + vbCrLf)
            DbgPrint("      Code = " + ampMI.Code.ToString + vbCrLf)
            DbgPrint("      NoBlanks = " + ampMI.NoBlanks.ToString + vbCrLf)
            DbgPrint("      UseTranslator = " + ampMI.UseTranslator.ToString + vbCrLf)
            DbgPrint("      NoRules = " + ampMI.NoRules.ToString + vbCrLf)
            DbgPrint("      Rules = " + ampMI.Rules.ToString + vbCrLf)
            DbgPrint("      MinCon = " + ampMI.MinCon.ToString + vbCrLf)
            DbgPrint("      DoImageRepair = " + ampMI.DoImageRepair.ToString + vbCrLf)
            DbgPrint("      MaxTime = " + ampMI.MaxTime.ToString + vbCrLf)
            DbgPrint("      StartTime = " + ampMI.StartTime.ToString + vbCrLf)
            DbgPrint("      Force Resolution = " + m_micr_nForceResolution.ToString + vbCrLf)
            DbgPrint("      Combo = " + m_micr_nCombo.ToString + vbCrLf)
            DbgPrint("      Combo Chars = " + m_micr_nComboChars.ToString + vbCrLf)
            DbgPrint("      Timeout = " + m_micr_dblTimeout.ToString + vbCrLf)
            DbgPrint("      CropDistance = " + m_micr_dblCropDistance.ToString + vbCrLf)
            DbgPrint("      Custom Trans = " + m_micr_nCustomTrans.ToString + vbCrLf)
            DbgPrint("      Rotate = " + m_micr_nRotate.ToString + vbCrLf)
            DbgPrint("      Black Edge = " + m_micr_nBlackEdge.ToString + vbCrLf)
            DbgPrint("      MICR Sub Dir = " + m_micr_nMICRSubDir.ToString + vbCrLf)
            DbgPrint("      Input Page = " + m_micr_nInputPage.ToString + vbCrLf)
            DbgPrint("      Verify Routing Sort = " + m_micr_nVerifyRoutingSort.ToString + vbCrLf)
            DbgPrint("      Verify Best OK = " + m_micr_nVerifyBestOK.ToString + vbCrLf)
            DbgPrint("      MICR Image Prep = " + m_micr_nMICRImagePrep.ToString + vbCrLf)
            DbgPrint("      MICR Filter Enable = " + m_micr_nMICRFilterEnable.ToString + vbCrLf)
            DbgPrint("      MICR Filter Threshold = " + m_micr_nMICRFilterThresh.ToString + vbCrLf)
            DbgPrint("      MICR Prescale = " + m_micr_nMICRPrescale.ToString + vbCrLf)
            DbgPrint("      MICR Routing Sort = " + m_micr_nMICRRoutingSort.ToString + vbCrLf)
            DbgPrint("      Filter Enable = " + m_micr_nFilterEnable.ToString + vbCrLf)
            DbgPrint("      Read Page Enable = " + m_micr_nMICRReadPage.ToString + vbCrLf)
            DbgPrint("      Camera Mode = " + m_micr_nMICRCameraMode.ToString + vbCrLf)
            DbgPrint("      Scanner Mode = " + m_micr_nMICRScannerMode.ToString + vbCrLf)
            DbgPrint("      MICR OCR Code = " + m_micr_nMICROCRCode.ToString + vbCrLf)
            DbgPrint("      MICR OCRA Enable = " + m_micr_nMICROCRAEnable.ToString + vbCrLf)
            DbgPrint("      MICR OCRB Enable = " + m_micr_nMICROCRBEnable.ToString + vbCrLf)
            DbgPrint("      MICR OCR Numeric = " + m_micr_nMICROCRNumeric.ToString + vbCrLf)
            DbgPrint("      MICR CMC7 Enable = " + m_micr_nMICRCMC7Enable.ToString + vbCrLf)
        End If

        Return (0)
    End Function
    '/////////////////////////////////////////////////////////////////////////////
#End Region

#Region "Metadata Get and Set Functions"
    Public ReadOnly Property imgWidth() As Int32
        Get
            ' Reading this before any successful load throws, not returning 0. The same applies to
            ' the other three properties.
            If (m_bImageIsLoaded) Then
                imgWidth = m_imageWidth
            Else
                Throw New System.Exception("ampImage: imgWidth - no image loaded.")
            End If
        End Get
    End Property

    Public ReadOnly Property imgHeight() As Int32
        Get
            If (m_bImageIsLoaded) Then
                imgHeight = m_imageHeight
            Else
                Throw New System.Exception("ampImage: imgHeight - no image loaded.")
            End If
        End Get
    End Property

    Public ReadOnly Property imgMaxWidth() As Int32
        Get
            If (m_bImageIsLoaded) Then
                imgMaxWidth = m_imageMaxWidth
            Else
                Throw New System.Exception("ampImage: imgMaxWidth - no image loaded.")
            End If
        End Get
    End Property

    Public ReadOnly Property imgMaxHeight() As Int32
        Get
            If (m_bImageIsLoaded) Then
                imgMaxHeight = m_imageMaxHeight
            Else
                Throw New System.Exception("ampImage: imgMaxHeight - no image loaded.")
            End If
        End Get
    End Property

#End Region

#Region "Image Decorator Setup Functions"
    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : ampImage_SetWindow function
    '  Returns : int result of decorator method
    '  Caution :
    '  Detail  : set the selection window within the work image
    '/////////////////////////////////////////////////////////////////////////////
    Function SetWindow(ByVal left As Int32, ByVal top As Int32, ByVal width As Int32, ByVal height As Int32) As Int32
        Dim tmpWidth As Int32
        Dim tmpHeight As Int32
        Dim tmpLeft As Int32
        Dim tmpTop As Int32
        Dim tmpMetaWidth As Int32
        Dim tmpMetaHeight As Int32
        Dim nResult As Int32

        nResult = CheckWorkImage()
        If (nResult = 0) Then
            If (m_bImageIsLoaded) Then
                ' get current metadata values
                nResult = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, tmpWidth, tmpHeight, tmpLeft, tmpTop, tmpMetaWidth, tmpMetaHeight, m_nPixelBitDepth)

                ' selection within working image
                If (left = 0 And top = 0 And width = 0 And height = 0) Then
                    tmpWidth = tmpMetaWidth
                    tmpHeight = tmpMetaHeight
                    tmpLeft = 0
                    tmpTop = 0
                Else
                    ' A width or height of zero or less means the full extent on that axis. A left
                    ' or top of zero or less is clamped to 0.
                    If (width <= 0) Then
                        tmpWidth = tmpMetaWidth
                    Else
                        tmpWidth = width
                    End If
                    If (height <= 0) Then
                        tmpHeight = tmpMetaHeight
                    Else
                        tmpHeight = height
                    End If
                    If (left <= 0) Then
                        tmpLeft = 0
                    Else
                        tmpLeft = left
                    End If
                    If (top <= 0) Then
                        tmpTop = 0
                    Else
                        tmpTop = top
                    End If

                    ' make sure selection isnt outside worked image
                    If (tmpLeft + tmpWidth > tmpMetaWidth) Then
                        tmpWidth = tmpMetaWidth
                        tmpLeft = 0
                    End If
                    If (tmpTop + tmpHeight > tmpMetaHeight) Then
                        tmpHeight = tmpMetaHeight
                        tmpTop = 0
                    End If

                End If
                ' set new metadata values
                nResult = ZalleFenAPI.ampSetImageMetrics(m_pWorkImage, tmpWidth, tmpHeight, tmpLeft, tmpTop)
                SetWindow = (nResult)
            Else
                ' A work image that exists but holds no loaded image is an error, not a status
                ' return.
                Throw New System.Exception("ampImage: SetWindow - no image loaded.")
            End If
        End If
        ' When CheckWorkImage fails, its status is returned and the window is left as it was.
        Return (nResult)
    End Function
    '/////////////////////////////////////////////////////////////////////////////
#End Region

#Region " Image Load Functions "
    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Load image from a disk file
    '  Returns : int 0 for success status
    '  Caution :
    '  Detail  :
    '/////////////////////////////////////////////////////////////////////////////
    Public Function LoadImage(ByVal filename As String, ByVal options As String, ByVal fileType As String, ByVal imageIndex As Int32) As Int32
        ' declarations
        Dim nResult As Int32
        Dim nSts As Int32

        ' defaults
        Const cFuncName As String = "LoadImage: "
        nResult = 0
        nSts = 0

        ' if we are not a new document, then clean up before load
        If (m_pWorkImage <> (IntPtr.Zero)) Then
            ' free workImage
            ZalleFenAPI.ampFreeImage(m_pWorkImage)
            m_pWorkImage = IntPtr.Zero
        End If
        '/////////////////////////////////////////////////////////////////////////////
        ' Create work POI
        nResult = CheckWorkImage()
        nSts = (nResult)
        If (nResult = 0) Then
            '/////////////////////////////////////////////////////////////////////////////
            If (m_nDebugTraceEnable <> 0) Then
                DbgPrint(cFuncName + "CheckWorkImage passed." + vbCrLf)
            End If

            ' load a file or set of files
            If (m_nAutoPrepEnable = False) Then
                nSts = ZalleFenAPI.ampLoadImage(m_pWorkImage, filename, options, fileType, imageIndex)
            Else
                nSts = ZalleFenAPI.ampLoadImage(m_pWorkImage, filename, options, fileType, imageIndex)
            End If
            If (nSts = 0) Then
                If (m_nDebugTraceEnable <> 0) Then
                    DbgPrint(cFuncName + "ampLoadImage passed." + vbCrLf)
                End If

                ' get initial metric values
                nSts = ZalleFenAPI.ampGetImageMetrics(m_pWorkImage, m_imageWidth, m_imageHeight, m_imageLeftOffset, m_imageTopOffset, m_imageMaxWidth, m_imageMaxHeight)

                ' load success - set flag
                m_bImageIsLoaded = True
                '/////////////////////////////////////////////////////////////////////////////
            Else
                ' error
                If (nSts = 96) Then
                    Throw New System.Exception(cFuncName + "file not found")
                ElseIf (nSts = 47) Then
                    Throw New System.Exception(cFuncName + "invalid argument")
                End If
            End If
        End If

        LoadImage = (nSts)
    End Function
    '/////////////////////////////////////////////////////////////////////////////

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Count the number of pages or images in TIFF/MODCA/PDF file.
    '  Returns : int 0 for success status
    '  Caution :
    '  Detail  :
    '/////////////////////////////////////////////////////////////////////////////
    Public Function CountImages(ByVal filename As String, ByVal options As String, ByVal fileType As String, ByRef pnImageCount As Int32) As Int32
        ' declarations
        Dim nResult As Int32
        Dim nSts As Int32
        Dim nImageCount As Int32

        ' defaults
        Const cFuncName As String = "CountImages: "
        nResult = 0
        nSts = 0
        nImageCount = 0

        ' load a file or set of files
        If (m_nDebugTraceEnable <> 0) Then
            DbgPrint(cFuncName + "started." + vbCrLf)
        End If
        nSts = ZalleFenAPI.ampCountImages(filename, options, fileType, nImageCount)
        If (nSts = 0) Then
            If (m_nDebugTraceEnable <> 0) Then
                DbgPrint(cFuncName + "ampCountImages." + vbCrLf)
            End If
        Else
            ' error
            If (nSts = 96) Then
                Throw New System.Exception(cFuncName + "file not found")
            ElseIf (nSts = 47) Then
                Throw New System.Exception(cFuncName + "invalid argument")
            End If
        End If
        ' The count is written on every path that does not throw, including failures that only
        ' return a status.
        pnImageCount = nImageCount

        CountImages = (nSts)
    End Function
    '/////////////////////////////////////////////////////////////////////////////

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : ampImage_ClearImage function
    '  Returns : int result of decorator method
    '  Caution :
    '  Detail  : clear the work image
    '/////////////////////////////////////////////////////////////////////////////
    Function ClearImage(ByVal nOptions As Int32) As Int32
        Dim nResult As Int32
        nResult = 0

        Dim result As Int32

        ' create work POI
        nResult = CheckWorkImage()
        If (nResult = 0) Then
            ' clear image
            If (m_nDebugTraceEnable <> 0) Then
                DbgPrint("ClearImage: CheckWorkImage passed." + vbCrLf)
            End If

            result = ZalleFenAPI.ampClearImage(m_pWorkImage)

            ' make sure the clear worked
            If (result <> 0) Then
                Throw New System.Exception("ampImage: SaveImage - unable to create temp bilevel image")
            End If
            If (nResult = 0) Then
                If (m_nDebugTraceEnable <> 0) Then
                    DbgPrint("ClearImage: ampClearImage passed." + vbCrLf)
                End If
            Else
                ' error
                If (nResult = 96) Then
                    Throw New System.Exception("ClearImage: file not found")
                ElseIf (nResult = 47 Or nResult = 71) Then
                    Throw New System.Exception("ClearImage: invalid argument")
                End If
            End If
        End If

        ClearImage = (nResult)
    End Function

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Load blank bilevel image used create application working image
    '  Returns : int 0 for success status
    '  Caution :
    '  Detail  :
    '/////////////////////////////////////////////////////////////////////////////
    Public Function LoadBlankImage(ByVal nWidth As Int32, ByVal nHeight As Int32) As Int32
        ' declarations
        Dim nResult As Int32
        Dim nSts As Int32
        Dim nHeightInt As Int32
        Dim nWidthInt As Int32

        ' defaults
        Const cFuncName As String = "LoadBlankImage: "
        nSts = 0
        nResult = 0
        nHeightInt = nHeight
        nWidthInt = nWidth
        ' If either dimension is 32 or less, both are replaced. For example, 2000 by 20 becomes
        ' 1200 by 600.
        If (nWidth <= 32) Then
            nWidthInt = 1200
            nHeightInt = 600
        End If
        If (nHeight <= 32) Then
            nWidthInt = 1200
            nHeightInt = 600
        End If
        '/////////////////////////////////////////////////////////////////////////////
        nSts = CreateCheckSizedImage(nWidthInt, nHeightInt)
        If (nSts = 0) Then
            If (m_nDebugTraceEnable <> 0) Then
                DbgPrint(cFuncName + "ampCreateWorkImage passed." + vbCrLf)
            End If
            ' get initial metric values
            nResult = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, m_imageWidth, m_imageHeight, m_imageLeftOffset, m_imageTopOffset, m_imageMaxWidth, m_imageMaxHeight, m_nPixelBitDepth)
            ' An 8-bit result is returned to bilevel, so the blank image is always 1-bit when this
            ' step succeeds.
            If (nResult = 0 And m_nPixelBitDepth = 8) Then
                ' return image to bilevel
                nResult = ZalleFenAPI.ampGrayProcesses(m_pWorkImage, ampProcess.ampRemoveGrayscale)
            End If
            nSts = nResult
            ' load success - set flag
            m_bImageIsLoaded = True
            '/////////////////////////////////////////////////////////////////////////////
        Else
            If (nSts = 47) Then
                Throw New System.Exception(cFuncName + "invalid argument")
            End If
        End If

        LoadBlankImage = (nSts)
    End Function
    '/////////////////////////////////////////////////////////////////////////////

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Load image from clipboard
    '  Returns : int 0 for success status
    '  Caution :
    '  Detail  :
    '/////////////////////////////////////////////////////////////////////////////
    Public Function LoadClipboardImage(ByVal hWnd As IntPtr) As Int32

        Const cFuncName As String = "LoadClipboardImage: "
        Dim nSts As Int32
        nSts = 0

        ' Unlike LoadImage, this does not create a work image. Without one it returns 3 and leaves
        ' the loaded flag as it was.
        If (m_pWorkImage = IntPtr.Zero) Then
            If (m_nDebugTraceEnable <> 0) Then
                DbgPrint(cFuncName + "Destination workimage does not exist" + vbCrLf)
            End If
            nSts = 3
        Else
            nSts = ZalleFenAPI.ampLoadClipboard(m_pWorkImage, hWnd)
            If (nSts = 0) Then
                If (m_nDebugTraceEnable <> 0) Then
                    DbgPrint(cFuncName + "ampLoadClipboard passed." + vbCrLf)
                End If

                ' get initial metric values
                nSts = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, m_imageWidth, m_imageHeight, m_imageLeftOffset, m_imageTopOffset, m_imageMaxWidth, m_imageMaxHeight, m_nPixelBitDepth)

                ' load success - set flag
                m_bImageIsLoaded = True
            End If
        End If

        LoadClipboardImage = (nSts)
    End Function

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Load image from Windows HBITMAP DIB
    '  Returns : int 0 for success status
    '  Caution :
    '  Detail  :
    '/////////////////////////////////////////////////////////////////////////////
    Public Function LoadHBitmapImage(ByVal hBitmap As IntPtr, ByVal nStyle As Int32, ByVal nThreshold As Int32) As Int32
        Const cFuncName As String = "LoadHBitmapImage: "
        Dim nSts As Int32
        nSts = 0

        ' This needs an existing work image, the same as the clipboard load. Without one it
        ' returns 3.
        If (m_pWorkImage = IntPtr.Zero) Then
            If (m_nDebugTraceEnable <> 0) Then
                DbgPrint(cFuncName + "Destination workimage does not exist" + vbCrLf)
            End If
            nSts = 3
        Else
            ' The image comes only from hBitmap, converted with the given style and threshold.
            nSts = ZalleFenAPI.ampLoadDIBSectionHandle(m_pWorkImage, hBitmap, nStyle, nThreshold)
            If (nSts = 0) Then
                If (m_nDebugTraceEnable <> 0) Then
                    DbgPrint(cFuncName + "ampLoadDIBSectionHandle passed." + vbCrLf)
                End If

                ' get initial metric values
                nSts = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, m_imageWidth, m_imageHeight, m_imageLeftOffset, m_imageTopOffset, m_imageMaxWidth, m_imageMaxHeight, m_nPixelBitDepth)

                ' load success - set flag
                m_bImageIsLoaded = True
            End If
        End If

        LoadHBitmapImage = (nSts)
    End Function

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Load image from a memory buffer
    '  Returns : int 0 for success status
    '  Caution :
    '  Detail  :
    '/////////////////////////////////////////////////////////////////////////////
    Public Function LoadImageFromMemory(ByRef byteBuffer As Byte(), ByVal options As String, ByVal fileType As String, ByVal imageIndex As Int32) As Int32
        'convert buffer into IntPtr
        Dim bufferLen As Int32 = Marshal.SizeOf(byteBuffer(0)) * byteBuffer.Length
        Dim ptr As IntPtr = Marshal.AllocHGlobal(bufferLen)
        ' The bytes are copied to unmanaged memory so the native loader gets a fixed address. That
        ' memory is freed once LoadImageBuffer returns or throws.
        Marshal.Copy(byteBuffer, 0, ptr, byteBuffer.Length)

        Dim result As Integer
        Try
            result = LoadImageBuffer(ptr, options, fileType, imageIndex, bufferLen)
        Finally
            Marshal.FreeHGlobal(ptr)
        End Try

        Return result
    End Function
    Public Function LoadImageBuffer(ByVal dwBufferAddress As IntPtr, ByVal options As String, ByVal fileType As String, ByVal imageIndex As Int32, ByVal nBufferSize As Int32) As Int32
        ' declarations
        Dim nResult As Int32
        Dim tempWidth As Int32
        Dim tempHeight As Int32
        Dim depth As Int32
        Dim left As Int32
        Dim top As Int32
        Dim nSts As Int32
        Dim metaWidth As Int32
        Dim metaHeight As Int32

        ' defaults
        Const cFuncName As String = "LoadImageFromMemory: "
        nResult = 0
        nSts = 0
        depth = 0

        '/////////////////////////////////////////////////////////////////////////////
        '' parameter check
        If (dwBufferAddress = IntPtr.Zero Or nBufferSize = 0) Then
            Throw New System.Exception("ampImage: LoadImageFromMemory - no image loaded.")
        End If

        ' if we are not a new document, then clean up before load
        If (m_pWorkImage <> (IntPtr.Zero)) Then
            ' free workImage
            ZalleFenAPI.ampFreeImage(m_pWorkImage)
            m_pWorkImage = IntPtr.Zero
        End If

        ' Create work POI
        nResult = CheckWorkImage()
        If (nResult = 0) Then
            '/////////////////////////////////////////////////////////////////////////////
            If (m_nDebugTraceEnable <> 0) Then
                DbgPrint(cFuncName + "CheckWorkImage passed." + vbCrLf)
                ' AutoPrep only changes the trace output in this method.
                If (m_nAutoPrepEnable > 0) Then
                    DbgPrint(cFuncName + "AutoPrep is enabled." + vbCrLf)
                End If
            End If

            '/////////////////////////////////////////////////////////////////////////////
            ' get initial pixel depth and resolution
            ' need to check here because a bug in ampGetGrayImageMetrics increasing from 4 to 16
            nSts = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, tempWidth, tempHeight, left, top, metaWidth, metaHeight, depth)
            If (nSts = 0) Then
                m_nPixelBitDepth = depth
            End If

            Dim HCopyImage As IntPtr
            ' The depth of the fresh work image picks the load path. Below 8 bits, the buffer
            ' loads straight into the work image. At 8 bits or more, it loads into a temporary
            ' grayscale image first and is then copied across.
            If (depth < 8) Then

                ' load image from buffer - this method uses the file extension
                nResult = ZalleFenAPI.ampLoadImageBuffer(m_pWorkImage, options, fileType, imageIndex, dwBufferAddress, nBufferSize)

            Else

                If (m_nDebugTraceEnable <> 0) Then
                    DbgPrint(cFuncName + "main workimage is grayscale." + vbCrLf)
                End If
                ' source image is grayscale
                ' create temporary grayscale image
                nSts = ZalleFenAPI.ampCreateGrayWorkImage(HCopyImage, 0, 0)
                ' make sure allocation worked
                If (nSts <> 0) Then
                    Throw New System.Exception("ampImage: LoadImageFromMemory - unable to create temp bilevel image")
                End If

                ' load image from buffer - this method uses the file extension
                nSts = ZalleFenAPI.ampLoadImageBuffer(HCopyImage, options, fileType, imageIndex, dwBufferAddress, nBufferSize)

                If (nSts = 0) Then
                    nSts = ZalleFenAPI.ampCopyImage(HCopyImage, m_pWorkImage)
                End If
                nResult = nSts

                ' free temp image
                ZalleFenAPI.ampFreeImage(HCopyImage)
            End If
            If (nResult = 0) Then
                If (m_nDebugTraceEnable <> 0) Then
                    DbgPrint(cFuncName + "ampLoadImageBuffer passed." + vbCrLf)
                End If

                ' get initial metric values
                nResult = ZalleFenAPI.ampGetImageMetrics(m_pWorkImage, m_imageWidth, m_imageHeight, m_imageLeftOffset, m_imageTopOffset, m_imageMaxWidth, m_imageMaxHeight)

                ' load success - set flag
                m_bImageIsLoaded = True
                '/////////////////////////////////////////////////////////////////////////////
            Else
                ' error
                If (nResult = 96) Then
                    Throw New System.Exception("ampImage: LoadImageFromMemory - file not found.")
                ElseIf (nResult = 47) Then
                    Throw New System.Exception("ampImage: LoadImageFromMemory - invalid argument.")
                End If
            End If
        End If
        LoadImageBuffer = (nResult)
    End Function
    '/////////////////////////////////////////////////////////////////////////////
#End Region

#Region " Image Save Functions "
    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Save image to a file
    '  Returns : int 0 for success status
    '  Caution :
    '  Detail  :
    '/////////////////////////////////////////////////////////////////////////////
    Public Function SaveImage(ByVal filename As String, ByVal options As String, ByVal fileType As String) As Int32
        ' declarations
        Dim nResult As Int32
        Dim nSts As Int32
        Dim depth As Int32

        Dim imageWidth As Int32
        Dim imageHeight As Int32
        Dim leftOffset As Int32
        Dim topOffset As Int32
        Dim imageMaxWidth As Int32
        Dim imageMaxHeight As Int32
        Dim loadResult As Int32

        ' temp image references
        Dim hTempImage As IntPtr = IntPtr.Zero
        Dim hTempImage2 As IntPtr = IntPtr.Zero

        ' defaults
        Const cFuncName As String = "SaveImage: "
        nResult = 0
        depth = 0
        nSts = 0
        loadResult = 0

        ' create work POI
        nResult = CheckWorkImage()
        If (nResult = 0) Then
            If (m_nDebugTraceEnable <> 0) Then
                DbgPrint(cFuncName + "CheckWorkImage passed." + vbCrLf)
            End If
            '/////////////////////////////////////////////////////////////////////////////
            ' get initial pixel depth and resolution
            ' need to check here because a bug in ampGetGrayImageMetrics increasing from 4 to 16
            loadResult = ZalleFenAPI.ampGetGrayImageMetrics(m_pWorkImage, imageWidth, imageHeight, leftOffset, topOffset, imageMaxWidth, imageMaxHeight, depth)
            If (loadResult = 0) Then
                m_nPixelBitDepth = depth
            End If
            Dim nFileDepth As Int32
            nFileDepth = depth

            ' These comparisons are case sensitive, because Option Compare defaults to Binary.
            ' "g4", for example, does not force 1-bit output.
            If (fileType = "G4" Or fileType = "G32" Or fileType = "G31" Or fileType = "TF2") Then
                nFileDepth = 1
            End If

            ' A grayscale work image saved to a 1-bit type is converted on temporary copies. The
            ' work image itself keeps its grayscale data.
            If (depth >= 8 And nFileDepth = 1) Then
                If (m_nDebugTraceEnable <> 0) Then
                    DbgPrint(cFuncName + "source image grayscale - destination bilevel" + vbCrLf)
                End If
                ' source image is grayscale and file save requires conversion to bilevel
                ' create temporary bilevel image
                nSts = ZalleFenAPI.ampCreateWorkImage(hTempImage, 0, 0)
                If (nSts <> 0) Then
                    Throw New System.Exception("ampImage: SaveImage - unable to create temp bilevel image")
                End If
                ' create temporary grayscale image
                nSts = ZalleFenAPI.ampCreateGrayWorkImage(hTempImage2, 0, 0)
                If (nSts <> 0) Then
                    ' When the second temporary fails, the first one is freed before the throw.
                    ZalleFenAPI.ampFreeImage(hTempImage)
                    Throw New System.Exception("ampImage: SaveImage - unable to create temp grayscale image")
                End If
                ' The grayscale copy is thresholded in place, then converted into the bilevel
                ' image. Only the bilevel image is written.
                nSts = ZalleFenAPI.ampCopyImage(m_pWorkImage, hTempImage2)
                If (nSts = 0) Then
                    ' use fixed dither here
                    nSts = ZalleFenAPI.ampGreyImageProcess(hTempImage2, ampGrayFlags.ampGrayConvertEnhancedThreshold)
                    If (nSts = 0) Then
                        ' convert image with thresholding to bilevel
                        nSts = ZalleFenAPI.ampConvertImage(hTempImage2, hTempImage, ZalleFenAPI.ampConvertFlags.ampConvertThreshold, 0)
                        If (nSts = 0) Then

                            ' check current polarity vs hardware polarity
                            ' force a flip if needed
                            nSts = ZalleFenAPI.ampForceToChangePoint(hTempImage)
                        End If
                        If (nSts = 0) Then
                            nSts = ZalleFenAPI.ampSaveImage(hTempImage, filename, options, fileType, 0)
                        End If
                    End If
                End If
                ' Both temporaries are freed after the last step whether it succeeded or not. The
                ' first failing step's status is the one returned.
                nResult = nSts
                ' free temp image
                ZalleFenAPI.ampFreeImage(hTempImage2)
                ZalleFenAPI.ampFreeImage(hTempImage)
            Else
                ' save image from the working image - this method uses the file extension
                nResult = ZalleFenAPI.ampSaveImage(m_pWorkImage, filename, options, fileType, 0)
            End If

            If (nResult = 0) Then
                If (m_nDebugTraceEnable <> 0) Then
                    DbgPrint(cFuncName + "ampSaveImage passed." + vbCrLf)
                End If
            Else
                ' error
                If (nResult = 96) Then
                    Throw New System.Exception("SaveImage: file not found")
                ElseIf (nResult = 47 Or nResult = 71) Then
                    Throw New System.Exception("SaveImage: invalid argument")
                End If
            End If
        End If

        SaveImage = (nResult)
    End Function

    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Save image to a file with extended options
    '  Returns : int 0 for success status
    '  Caution :
    '  Detail  :
    '/////////////////////////////////////////////////////////////////////////////
    Public Function SaveImageEx(ByVal filename As String, ByVal options As String, ByVal fileType As String, ByVal nNoAscii As Int32) As Int32
        Dim nResult As Int32
        nResult = CheckWorkImage()
        If (nResult = 0) Then
            If (m_nDebugTraceEnable <> 0) Then
                DbgPrint("SaveImageEx: CheckWorkImage passed." + vbCrLf)
            End If

            ' save image from a internal working image
            nResult = ZalleFenAPI.ampSaveImageEx(m_pWorkImage, filename, options, fileType, 0, nNoAscii)
            If (nResult = 0) Then
                If (m_nDebugTraceEnable <> 0) Then
                    DbgPrint("SaveImageEx: ampSaveImage passed." + vbCrLf)
                End If
            Else
                ' error
                If (nResult = 96) Then
                    Throw New System.Exception("SaveImageEx: file not found")
                ElseIf nResult = 47 Or nResult = 71 Then
                    Throw New System.Exception("SaveImageEx: invalid argument")
                End If
            End If
        End If

        SaveImageEx = (nResult)
    End Function

    '/////////////////////////////////////////////////////////////////////////////
    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Save image to a memory buffer
    '  Returns : int 0 for success status
    '  Caution :
    '  Detail  :
    '/////////////////////////////////////////////////////////////////////////////
    Public Function SaveImageToMemoryTest(ByVal filename As String, ByVal options As String, ByVal fileType As String) As Int32

        ' declarations
        Dim nResult As Int32
        Dim pdwBufferUsed As Int32
        Dim lpBufferStart As IntPtr

        ' defaults
        Const cFuncName As String = "SaveImageToMemoryTest: "
        Const cBufferSize As Int32 = &H80000
        Dim fStream As System.IO.FileStream

        nResult = 0
        pdwBufferUsed = 0
        lpBufferStart = IntPtr.Zero
        '/////////////////////////////////////////////////////////////////////////////

        ' allocate memory in unmanaged heap
        lpBufferStart = Marshal.AllocHGlobal(cBufferSize)
        If (lpBufferStart = IntPtr.Zero) Then
            nResult = 1
        Else
            nResult = CheckWorkImage()
            If nResult = 0 Then
                If (m_nDebugTraceEnable <> 0) Then
                    DbgPrint(cFuncName + "CheckWorkImage passed." + vbCrLf)
                End If

                nResult = SaveImageBuffer(lpBufferStart, cBufferSize, options, fileType, pdwBufferUsed)

                ' Status 24 is handled like success. The bytes reported as used are still written
                ' to the file, and 24 is returned without an exception.
                If (nResult = 0 Or nResult = 24) Then

                    If (nResult = 24 And m_nDebugTraceEnable > 0) Then
                        DbgPrint(cFuncName + "the default buffer size may have been too small. " + vbCrLf)
                    End If

                    ' Create managed byte array
                    Dim buffer(pdwBufferUsed) As Byte

                    Marshal.Copy(lpBufferStart, buffer, 0, pdwBufferUsed)

                    ' write managed byte array to disk
                    Try
                        fStream = New IO.FileStream(filename, IO.FileMode.Create)
                    Catch ex As Exception

                        If (m_nDebugTraceEnable <> 0) Then
                            DbgPrint(cFuncName + "CreateFile failed. " + vbCrLf)
                        End If
                        ' When the file cannot be created, the jump skips the status-to-exception
                        ' mapping, so 22 is returned rather than thrown. The unmanaged buffer is
                        ' still freed after the label.
                        nResult = 22
                        GoTo EXIT_SWITCH
                    End Try

                    Try
                        fStream.Write(buffer, 0, pdwBufferUsed)
                    Catch ex As Exception

                        If (m_nDebugTraceEnable <> 0) Then
                            DbgPrint(cFuncName + "WriteFile failed. " + vbCrLf)
                        End If
                        ' A failed write also sets 22, and the stream is still closed.
                        nResult = 22
                    End Try

                    fStream.Close()

                End If

                If (nResult = 0) Then
                    If (m_nDebugTraceEnable <> 0) Then
                        DbgPrint(cFuncName + "ampSaveImageBuffer passed." + vbCrLf)
                    End If
                Else

                    If (nResult = 96) Then
                        Marshal.FreeHGlobal(lpBufferStart)
                        Throw New System.IO.FileNotFoundException("ampImage: SaveImageToMemoryTest - file not found")
                    ElseIf (nResult = 47 Or nResult = 71) Then
                        Marshal.FreeHGlobal(lpBufferStart)
                        Throw New System.Exception("ampImage: SaveImageToMemoryTest - invalid argument")
                    End If
                End If
            End If

EXIT_SWITCH:

        End If

        ' free allocation
        Marshal.FreeHGlobal(lpBufferStart)

        SaveImageToMemoryTest = (nResult)

    End Function


#Region "SaveImageToMemory - CLR Managed Byte[] (Uses SaveImageBuffer)"
    '/////////////////////////////////////////////////////////////////////////////
    '  Purpose : Save image to a memory buffer
    '  Returns : int 0 for success status
    '  Caution :
    '  Detail  :
    '/////////////////////////////////////////////////////////////////////////////
    Public Function SaveImageToMemory(ByRef byteBuffer As Byte(), ByVal options As String, ByVal fileType As String, ByRef pdwBufferUsed As Int32) As Int32
        'convert buffer into IntPtr
        Dim bufferLen As Int32 = Marshal.SizeOf(byteBuffer(0)) * byteBuffer.Length
        Dim ptr As IntPtr = Marshal.AllocHGlobal(bufferLen)
        Marshal.Copy(byteBuffer, 0, ptr, byteBuffer.Length)

        Dim result As Int32
        Try
            result = SaveImageBuffer(ptr, bufferLen, options, fileType, pdwBufferUsed)

            'copy back into array
            Marshal.Copy(ptr, byteBuffer, 0, byteBuffer.Length)
        Finally
            Marshal.FreeHGlobal(ptr)
        End Try

        Return result

    End Function

#End Region

    '/////////////////////////////////////////////////////////////////////////////
#End Region

End Class
