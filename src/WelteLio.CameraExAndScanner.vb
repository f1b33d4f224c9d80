' Reads MICR text and image-quality results for a check by passing images held in this class to
' native ZalleFenAPI routines. ReadCameraEx and ReadScanner each turn small buffer indices into
' image pointers, taken from m_pWorkImage or the slots of m_pImageArray. They recreate any
' requested output images in their slots, run the native read, and store the MICR structure,
' region and skew state in shared m_ampMICRInfo and m_micr_* fields. The Get* methods do not call
' native code; they only copy fields out of m_CameraResult2 or m_ScannerResult. They are
' meaningful only after the matching read has filled that structure.
Option Explicit On

Imports System.Runtime.InteropServices.Marshal
Imports System.Runtime.InteropServices
Partial Public Class WelteLio


    Inherits ZalleFenEnums


    'Zallefen MICR variables

    'Zallefen MICR Results

    Protected m_ScannerResult As ZalleFenAPI.ampCameraRes

    ''' <summary>
    ''' Each buffer index is either -1 or a slot 0..9 of m_pImageArray; any other value throws. For
    ''' the front input, -1 means the current work image; for every other buffer, -1 means none
    ''' (IntPtr.Zero). Returns 0 on success, 47 when output slots collide, 1 when there is no work
    ''' image, or the native status otherwise. pVal and nCount are filled from m_ampMICRInfo on
    ''' every path, including paths that jump past the point where this call's results replace it.
    ''' </summary>
    Public Function ReadCameraEx(ByVal nFrontInput As Integer, ByVal nBackInput As Integer, ByVal nFrontOutput As Integer, ByVal nBackOutput As Integer, ByVal options As String, ByRef pVal As String, ByRef nCount As Integer, ByVal nFrontGrayOutput As Integer, ByVal nBackGrayOutput As Integer) As Integer
        ReadCameraEx = 0
        Dim hr As Integer
        Dim nResultsLen As Integer

        Dim pInputImage As IntPtr = IntPtr.Zero
        Dim pInputImageBack As IntPtr = IntPtr.Zero
        Dim pOutputImage As IntPtr = IntPtr.Zero
        Dim pOutputImageBack As IntPtr = IntPtr.Zero
        Dim pOutputGrayImage As IntPtr = IntPtr.Zero
        Dim pOutputGrayImageBack As IntPtr = IntPtr.Zero

        Dim Results As String = ""

        Dim MICRResults As New ZalleFenAPI.ampMICRINFO


        If Me.m_nDebugTraceEnable <> 0 Then
            DbgPrint("You have called ReadCameraEx!" & vbCrLf)
        End If

        'Check to see if user wants to reuse buffers for front and back gray output images - this is illegal
        If ((nFrontOutput <> -1) AndAlso ((nFrontOutput = nFrontGrayOutput) Or (nFrontOutput = nBackGrayOutput))) Then
            ' Status 47 rejects a colour front output that shares a slot with either gray output,
            ' e.g. nFrontOutput = 3 and nBackGrayOutput = 3. Only output indices are compared
            ' here; input indices take no part in these checks.
            hr = 47
        ElseIf ((nBackOutput <> -1) AndAlso ((nBackOutput = nFrontGrayOutput) Or (nBackOutput = nBackGrayOutput))) Then
            ' Same rule for the colour back output: it may not reuse the slot of either gray
            ' output.
            hr = 47
        ElseIf ((nFrontOutput <> -1) AndAlso (nFrontOutput = nBackOutput)) Then
            ' Front and back colour outputs must use different slots when the front one is in use;
            ' -1 on both sides passes because of the <> -1 guard.
            hr = 47
        ElseIf ((nFrontGrayOutput <> -1) AndAlso (nFrontGrayOutput = nBackGrayOutput)) Then
            ' Two gray outputs may not share a slot unless both are -1.
            hr = 47
        Else

            'Setup the MICR recognition parameters and MICR textfile 
            Call nInitMicrInfo(Me.m_ampMICRInfo)
            ' The local MICR structure starts cleared, so fields that nSetupMICRParam does not set
            ' go to the native call as zeros.
            MICRResults.Initialize()
            MICRResults.ZeroMemory()
            ' From this point on, GetReadCameraResults and GetMoreReadCameraResults see zeros
            ' rather than an earlier read's values, even if the native read is never reached.
            Me.m_CameraResult2.ZeroMemory()

            ' StringToBytes writes the paths into the fixed byte fields: the input file is
            ' storage.dat under the app directory, and the output file name is left empty.
            StringToBytes(Me.m_micr_szAppDirectory & "\storage.dat", MICRResults.infile)
            StringToBytes("", MICRResults.outfile)



            ' A work image must exist even when the caller picks a numbered slot as front input;
            ' without one, the call returns 1 and touches no buffers.
            If (Me.m_pWorkImage = IntPtr.Zero) Then
                hr = 1
            Else
                hr = 0

                ' Save MICR parameters to the Zallefen input structure
                Call nSetupMICRParam(MICRResults)

                ' look for ampimage specified input buffers for front and back images
                If (Me.m_nDebugTraceEnable <> 0) Then
                    DbgPrint("      Input Buffer images - front: " & nFrontInput.ToString() & ", back: " & nBackInput.ToString() & " " & vbCrLf)
                    DbgPrint("      Output Buffer images - front: " & nFrontOutput.ToString() & ", back: " & nBackOutput.ToString() & " " & vbCrLf)
                    DbgPrint("      Output Gray Buffer images - front: " & nFrontGrayOutput.ToString() & ", back: " & nBackGrayOutput.ToString() & " " & vbCrLf)
                End If

                ' The front input defaults to the work image. A chosen slot is passed as stored,
                ' without checking it for IntPtr.Zero.
                If (nFrontInput = -1) Then
                    pInputImage = Me.m_pWorkImage
                ElseIf ((nFrontInput >= 0) And (nFrontInput <= 9)) Then
                    pInputImage = Me.m_pImageArray(nFrontInput)
                Else
                    If (Me.m_nDebugTraceEnable <> 0) Then
                        DbgPrint("      Error - Illegal front input buffer. " & vbCrLf)
                    End If
                    Throw New System.Exception("ampImage: ReadCameraEx - illegal front input buffer.")
                End If

                ' A back input of -1 sends IntPtr.Zero, so the native read gets no back image.
                If (nBackInput = -1) Then
                    pInputImageBack = IntPtr.Zero
                ElseIf ((nBackInput >= 0) And (nBackInput <= 9)) Then
                    pInputImageBack = Me.m_pImageArray(nBackInput)
                Else
                    If (Me.m_nDebugTraceEnable <> 0) Then
                        DbgPrint("      Error - Illegal back input buffer. " & vbCrLf)
                    End If
                    Throw New System.Exception("ampImage: ReadCameraEx - illegal back input buffer.")
                End If

                ' look for ampimage specified output buffers for front and back images
                If (nFrontOutput = -1) Then
                    pOutputImage = IntPtr.Zero
                ElseIf ((nFrontOutput >= 0) And (nFrontOutput <= 9)) Then
                    ' The slot's image is released and a new empty work image (0, 0) is created in
                    ' its place. The slot is cleared right after the free and before hr is tested.
                    ' As a result, a failed free or create leaves the slot at IntPtr.Zero, never
                    ' pointing at the released handle. If (hr) treats any nonzero status as True
                    ' and jumps to ErrorExit, skipping the read; slots already recreated by
                    ' earlier steps stay recreated.
                    pOutputImage = Me.m_pImageArray(nFrontOutput)
                    If (pOutputImage <> IntPtr.Zero) Then
                        hr = ZalleFenAPI.ampFreeImage(pOutputImage)
                        Me.m_pImageArray(nFrontOutput) = IntPtr.Zero
                        If (hr) Then GoTo ErrorExit
                        hr = ZalleFenAPI.ampCreateWorkImage(pOutputImage, 0, 0)
                        If (hr) Then GoTo ErrorExit
                        Me.m_pImageArray(nFrontOutput) = pOutputImage
                    ElseIf (pOutputImage = IntPtr.Zero) Then
                        ' An empty slot only needs the new work image; ampCreateWorkImage fills
                        ' pOutputImage by reference before the handle is stored in the slot.
                        hr = ZalleFenAPI.ampCreateWorkImage(pOutputImage, 0, 0)
                        If (hr) Then GoTo ErrorExit
                        Me.m_pImageArray(nFrontOutput) = pOutputImage
                    End If
                Else
                    If (Me.m_nDebugTraceEnable <> 0) Then
                        DbgPrint("      Error - Illegal front output buffer. " & vbCrLf)
                    End If
                    Throw New System.Exception("ampImage: ReadCameraEx - illegal front output buffer.")
                End If

                If (nBackOutput = -1) Then
                    pOutputImageBack = IntPtr.Zero
                ElseIf ((nBackOutput >= 0) And (nBackOutput <= 9)) Then
                    ' The back colour output follows the same free, clear, recreate order as the
                    ' front output.
                    pOutputImageBack = Me.m_pImageArray(nBackOutput)
                    If (pOutputImageBack <> IntPtr.Zero) Then
                        hr = ZalleFenAPI.ampFreeImage(pOutputImageBack)
                        Me.m_pImageArray(nBackOutput) = IntPtr.Zero
                        If (hr) Then GoTo ErrorExit
                        hr = ZalleFenAPI.ampCreateWorkImage(pOutputImageBack, 0, 0)
                        If (hr) Then GoTo ErrorExit
                        Me.m_pImageArray(nBackOutput) = pOutputImageBack
                    Else
                        ' The empty back slot receives a fresh work image.
                        hr = ZalleFenAPI.ampCreateWorkImage(pOutputImageBack, 0, 0)
                        If (hr) Then GoTo ErrorExit
                        Me.m_pImageArray(nBackOutput) = pOutputImageBack
                    End If
                Else
                    If (Me.m_nDebugTraceEnable <> 0) Then
                        DbgPrint("      Error - Illegal back output buffer. " & vbCrLf)
                    End If
                    Throw New System.Exception("ampImage: ReadCameraEx - illegal back output buffer.")
                End If

                ' look for ampimage specified output buffers for front and back gray images
                If (nFrontGrayOutput = -1) Then
                    pOutputGrayImage = IntPtr.Zero
                ElseIf ((nFrontGrayOutput >= 0) And (nFrontGrayOutput <= 9)) Then
                    ' Gray outputs use ampCreateGrayWorkImage instead of ampCreateWorkImage.
                    ' Otherwise they follow the same free, clear and recreate sequence.
                    pOutputGrayImage = Me.m_pImageArray(nFrontGrayOutput)
                    If (pOutputGrayImage <> IntPtr.Zero) Then
                        hr = ZalleFenAPI.ampFreeImage(pOutputGrayImage)
                        Me.m_pImageArray(nFrontGrayOutput) = IntPtr.Zero
                        If (hr) Then GoTo ErrorExit
                        hr = ZalleFenAPI.ampCreateGrayWorkImage(pOutputGrayImage, 0, 0)
                        If (hr) Then GoTo ErrorExit
                        Me.m_pImageArray(nFrontGrayOutput) = pOutputGrayImage
                    ElseIf (pOutputGrayImage = IntPtr.Zero) Then
                        ' An empty front gray slot gets a new gray work image.
                        hr = ZalleFenAPI.ampCreateGrayWorkImage(pOutputGrayImage, 0, 0)
                        If (hr) Then GoTo ErrorExit
                        Me.m_pImageArray(nFrontGrayOutput) = pOutputGrayImage
                    End If
                Else
                    If (Me.m_nDebugTraceEnable <> 0) Then
                        DbgPrint("      Error - Illegal front gray output buffer. " & vbCrLf)
                    End If
                    Throw New System.Exception("ampImage: ReadCameraEx - illegal front gray output buffer.")
                End If

                If (nBackGrayOutput = -1) Then
                    pOutputGrayImageBack = IntPtr.Zero
                ElseIf ((nBackGrayOutput >= 0) And (nBackGrayOutput <= 9)) Then
                    ' The back gray output repeats the gray pattern for its own slot.
                    pOutputGrayImageBack = Me.m_pImageArray(nBackGrayOutput)
                    If (pOutputGrayImageBack <> IntPtr.Zero) Then
                        hr = ZalleFenAPI.ampFreeImage(pOutputGrayImageBack)
                        Me.m_pImageArray(nBackGrayOutput) = IntPtr.Zero
                        If (hr) Then GoTo ErrorExit
                        hr = ZalleFenAPI.ampCreateGrayWorkImage(pOutputGrayImageBack, 0, 0)
                        If (hr) Then GoTo ErrorExit
                        Me.m_pImageArray(nBackGrayOutput) = pOutputGrayImageBack
                    ElseIf (pOutputGrayImageBack = IntPtr.Zero) Then
                        ' An empty back gray slot gets a new gray work image.
                        hr = ZalleFenAPI.ampCreateGrayWorkImage(pOutputGrayImageBack, 0, 0)
                        If (hr) Then GoTo ErrorExit
                        Me.m_pImageArray(nBackGrayOutput) = pOutputGrayImageBack
                    End If
                Else
                    If (Me.m_nDebugTraceEnable <> 0) Then
                        DbgPrint("      Error - Illegal back gray output buffer. " & vbCrLf)
                    End If
                    Throw New System.Exception("ampImage: ReadCameraEx - illegal back gray output buffer.")
                End If

                If (Me.m_nDebugTraceEnable <> 0) Then
                    DbgPrint("      Input workimages - front: " & pInputImage.ToString() & ", back: " & pInputImageBack.ToString() & " " & vbCrLf)
                    DbgPrint("      Output workimages - front: " & pOutputImage.ToString() & ", back: " & pOutputImageBack.ToString() & " " & vbCrLf)
                    DbgPrint("      Output gray workimages - front: " & pOutputGrayImage.ToString() & ", back: " & pOutputGrayImageBack.ToString() & " " & vbCrLf)
                End If

                If (Me.m_nDebugTraceEnable <> 0) Then
                    DbgPrint("      Input options: " & options & " " & vbCrLf)
                End If

                ' All six image pointers go to the native read, along with the options string, the
                ' Results string, m_CameraResult2 and the MICR structure. Zero pointers mark
                ' images that are not supplied or not wanted. Results is used afterwards only in
                ' the debug trace.
                hr = ZalleFenAPI.ampReadCameraEx(pInputImage, pInputImageBack, options, Results, pOutputImage, pOutputImageBack, Me.m_CameraResult2, MICRResults, pOutputGrayImage, pOutputGrayImageBack)

                If (hr = 0) Then

                    ' lastchar from the native structure is used as the terminator position,
                    ' clamped into the array. For an array of N bytes, a lastchar of -1 or of N or
                    ' more becomes N - 1. A lastchar of 12 writes the zero at index 12.
                    nResultsLen = MICRResults.lastchar
                    If (nResultsLen < 0 Or nResultsLen >= MICRResults.resultchar.Length) Then
                        nResultsLen = (MICRResults.resultchar.Length - 1)
                    End If

                    MICRResults.resultchar(nResultsLen) = 0
                End If

                ' The region comes from the percent array: right = left + width and bottom = top +
                ' height. For example, X 10 and DX 60 give left 10 and right 70. This runs even
                ' when the native read returned a nonzero status.
                Me.m_micr_nRegionLeft = MICRResults.percent(MICR_XROI_INDEX)
                Me.m_micr_nRegionRight = Me.m_micr_nRegionLeft + MICRResults.percent(MICR_DXROI_INDEX)
                Me.m_micr_nRegionTop = MICRResults.percent(MICR_YROI_INDEX)
                Me.m_micr_nRegionBottom = Me.m_micr_nRegionTop + MICRResults.percent(MICR_DYROI_INDEX)

                ' Once the read has been attempted, the local results become the shared
                ' m_ampMICRInfo, whatever hr is. Paths that jumped to ErrorExit keep the previous
                ' contents.
                Me.m_ampMICRInfo = MICRResults
            End If

        End If

' Reached by falling through or by GoTo after a failed free or create. In both cases the status in
' hr becomes the return value.
ErrorExit:
        ReadCameraEx = hr

        ' Skew and the Done flags are refreshed only on success, so after a failure they keep the
        ' values from the last successful read.
        If (hr = 0) Then
            Me.m_micr_dblSkew = Me.m_ampMICRInfo.Skew
            Me.m_micr_nDone180 = Me.m_ampMICRInfo.Done180
            Me.m_micr_nDoneRepair = Me.m_ampMICRInfo.DoneRepair

        End If

        ' DoneCombo and DoneImageUpdate are traced but not set by this method.
        If (Me.m_nDebugTraceEnable <> 0) Then
            DbgPrint("Post ReadCameraEx Parameters" & vbCrLf)
            DbgPrint("      Status = " & hr.ToString() & vbCrLf)
            DbgPrint("      MICR Results = " & Results & vbCrLf)
            DbgPrint("      DoneRepair = " & Me.m_ampMICRInfo.DoneRepair.ToString() & vbCrLf)
            DbgPrint("      Done180 = " & Me.m_ampMICRInfo.Done180.ToString() & vbCrLf)
            DbgPrint("      DoneCombo = " & Me.m_micr_nDoneCombo.ToString() & vbCrLf)
            DbgPrint("      DoneImageUpdate = " & Me.m_micr_nDoneUpdate.ToString() & vbCrLf)
            DbgPrint("      Skew = " & Me.m_ampMICRInfo.Skew.ToString() & vbCrLf)
            DbgPrint("      MicrOK = " & Me.m_CameraResult2.MICROK.ToString() & vbCrLf)
            DbgPrint("      MicrConfidence = " & Me.m_CameraResult2.MICRCONF.ToString() & vbCrLf)
            DbgPrint("      ImagesOK = " & Me.m_CameraResult2.IMAGESOK.ToString() & vbCrLf)
            DbgPrint("      ImageTooDark = " & Me.m_CameraResult2.IMG2DARK.ToString() & vbCrLf)
            DbgPrint("      ImageTooLight = " & Me.m_CameraResult2.IMG2LIGHT.ToString() & vbCrLf)
            DbgPrint("      ImageNotSize = " & Me.m_CameraResult2.IMGNOTSIZE.ToString() & vbCrLf)
            DbgPrint("      RearMissing = " & Me.m_CameraResult2.REARMISSING.ToString() & vbCrLf)
            DbgPrint("      FrontMissing = " & Me.m_CameraResult2.FRONTMISSING.ToString() & vbCrLf)
            DbgPrint("      Orientation = " & Me.m_CameraResult2.ORIENTATION.ToString() & vbCrLf)
            DbgPrint("      nResX = " & Me.m_CameraResult2.nResX.ToString() & vbCrLf)
            DbgPrint("      nResY = " & Me.m_CameraResult2.nResY.ToString() & vbCrLf)
            DbgPrint("      nSpare4 = " & Me.m_CameraResult2.nSpare4.ToString() & vbCrLf)
            DbgPrint("      nSpare5 = " & Me.m_CameraResult2.nSpare5.ToString() & vbCrLf)
            DbgPrint("      nSpare6 = " & Me.m_CameraResult2.nSpare6.ToString() & vbCrLf)
            DbgPrint("      nSpare7 = " & Me.m_CameraResult2.nSpare7.ToString() & vbCrLf)
            DbgPrint("      nSpare8 = " & Me.m_CameraResult2.nSpare8.ToString() & vbCrLf)
        End If

        ' get the results value and the last ID used to ID the field in MICRResults for mapping purpose
        pVal = BytesToString(Me.m_ampMICRInfo.resultchar)
        ' nCount is the raw lastchar, not the clamped index used for the terminator, so it can be
        ' negative or past the end of resultchar.
        nCount = Me.m_ampMICRInfo.lastchar

        ' Returns the same status already assigned to the function name at ErrorExit.
        Return hr
    End Function


    ''' <summary>
    ''' Copies the MICR and image-quality flags, plus the AuxOnUs, Route and OnUs fields, out of
    ''' m_CameraResult2 as the last ReadCameraEx left it. If no read has run since that call cleared
    ''' the structure, every value is zero or empty. It makes no native call and always returns 0.
    ''' </summary>
    Public Function GetReadCameraResults(ByRef strAuxOnUs As String, ByRef strRoute As String, ByRef strOnUs As String, ByRef pnMicrOK As Integer, ByRef pnMicrConf As Integer, ByRef pnImagesOK As Integer, ByRef pnImagesTooDark As Integer, ByRef pnImagesTooLight As Integer, ByRef pnImgNotSize As Integer, ByRef pnRearMissing As Integer, ByRef pnFrontMissing As Integer) As Integer
        GetReadCameraResults = 0
        Dim nMicrOK, nMicrConf, nImagesOK, nImagesTooDark, nImagesTooLight, nImgNotSize, nRearMissing, nFrontMissing As Integer
        Dim strChar As String = ""
        Dim strOn, strRt As String
        strOn = ""
        strRt = ""
        nMicrOK = 0
        nMicrConf = 0
        nImagesOK = 0
        nImagesTooDark = 0
        nImagesTooLight = 0
        nImgNotSize = 0
        nRearMissing = 0
        nFrontMissing = 0

        If (Me.m_nDebugTraceEnable <> 0) Then
            DbgPrint("ReadCamera Results: " & vbCrLf)
        End If

        ' The flags are copied into locals first so that the trace and the ByRef outputs show
        ' identical values.
        nMicrOK = Me.m_CameraResult2.MICROK
        nMicrConf = Me.m_CameraResult2.MICRCONF
        nImagesOK = Me.m_CameraResult2.IMAGESOK
        nImagesTooDark = Me.m_CameraResult2.IMG2DARK
        nImagesTooLight = Me.m_CameraResult2.IMG2LIGHT
        nImgNotSize = Me.m_CameraResult2.IMGNOTSIZE
        nRearMissing = Me.m_CameraResult2.REARMISSING
        nFrontMissing = Me.m_CameraResult2.FRONTMISSING


        If (Me.m_nDebugTraceEnable <> 0) Then
            DbgPrint("      MicrOK = " & nMicrOK.ToString & vbCrLf)
            DbgPrint("      MicrConfidence = " & nMicrConf.ToString & vbCrLf)
            DbgPrint("      ImagesOK = " & nImagesOK.ToString & vbCrLf)
            DbgPrint("      ImageTooDark = " & nImagesTooDark.ToString & vbCrLf)
            DbgPrint("      ImageTooLight = " & nImagesTooLight.ToString & vbCrLf)
            DbgPrint("      ImageNotSize = " & nImgNotSize.ToString & vbCrLf)
            DbgPrint("      RearMissing = " & nRearMissing.ToString & vbCrLf)
            DbgPrint("      FrontMissing = " & nFrontMissing.ToString & vbCrLf)
        End If


        pnMicrOK = nMicrOK
        pnMicrConf = nMicrConf
        pnImagesOK = nImagesOK
        pnImagesTooDark = nImagesTooDark
        pnImagesTooLight = nImagesTooLight
        pnImgNotSize = nImgNotSize
        pnRearMissing = nRearMissing
        pnFrontMissing = nFrontMissing

        ' The three MICR fields are fixed byte arrays in the result structure; BytesToString
        ' converts each to text.
        strChar = BytesToString(Me.m_CameraResult2.AUXONUS)
        strRt = BytesToString(Me.m_CameraResult2.ROUTE)
        strOn = BytesToString(Me.m_CameraResult2.ONUS)

        If (Me.m_nDebugTraceEnable <> 0) Then
            DbgPrint("AuxOnus: " & strChar & " " & vbCrLf)
            DbgPrint("Route: " & strRt & " " & vbCrLf)
            DbgPrint("OnUs: " & strOn & " " & vbCrLf)
        End If

        ' The outputs are assigned only after conversion, so each of the three ByRef strings is
        ' always overwritten, possibly with empty text.
        strAuxOnUs = strChar
        strRoute = strRt
        strOnUs = strOn

        ' The function name was set to 0 at entry and never changed, so this always returns 0.
        Return GetReadCameraResults
    End Function

    ''' <summary>
    ''' Gives geometry and spare fields from the last ReadCameraEx: orientation, check origin and
    ''' size, resolution, and spare values 4..8. It reads only m_CameraResult2, so it reports
    ''' nothing from ReadScanner, and it always returns 0.
    ''' </summary>
    Public Function GetMoreReadCameraResults(ByRef pnOrientation As Integer, ByRef pnOriginX As Integer, ByRef pnOriginY As Integer, ByRef pnCheckWidth As Integer, ByRef pnCheckHeight As Integer, ByRef pnResX As Integer, ByRef pnResY As Integer, ByRef pnSpare4 As Integer, ByRef pnSpare5 As Integer, ByRef pnSpare6 As Integer, ByRef pnSpare7 As Integer, ByRef pnSpare8 As Integer) As Integer
        GetMoreReadCameraResults = 0
        Dim nOrientation, nOriginX, nOriginY, nCheckWidth, nCheckHeight As Integer
        Dim nResX, nResY As Integer
        Dim nSpare4, nSpare5, nSpare6, nSpare7, nSpare8 As Integer
        nOrientation = 0
        nOriginX = 0
        nOriginY = 0
        nCheckWidth = 0
        nCheckHeight = 0
        nResX = 0
        nResY = 0
        nSpare4 = 0
        nSpare5 = 0
        nSpare6 = 0
        nSpare7 = 0
        nSpare8 = 0

        If (Me.m_nDebugTraceEnable <> 0) Then
            DbgPrint("More ReadCamera Results: " & vbCrLf)
        End If

        ' Every field is read straight from the structure, with no range checks or unit
        ' conversion.
        nOrientation = Me.m_CameraResult2.ORIENTATION
        nOriginX = Me.m_CameraResult2.ORIGINX
        nOriginY = Me.m_CameraResult2.ORIGINY
        nCheckWidth = Me.m_CameraResult2.CHECKWIDTH
        nCheckHeight = Me.m_CameraResult2.CHECKHEIGHT
        nResX = Me.m_CameraResult2.nResX
        nResY = Me.m_CameraResult2.nResY
        nSpare4 = Me.m_CameraResult2.nSpare4
        nSpare5 = Me.m_CameraResult2.nSpare5
        nSpare6 = Me.m_CameraResult2.nSpare6
        nSpare7 = Me.m_CameraResult2.nSpare7
        nSpare8 = Me.m_CameraResult2.nSpare8


        If (Me.m_nDebugTraceEnable <> 0) Then
            DbgPrint("      Orientation = " & nOrientation.ToString & vbCrLf)
            DbgPrint("      OriginX = " & nOriginX.ToString & vbCrLf)
            DbgPrint("      OriginY = " & nOriginY.ToString & vbCrLf)
            DbgPrint("      CheckWidth = " & nCheckWidth.ToString & vbCrLf)
            DbgPrint("      CheckHeight = " & nCheckHeight.ToString & vbCrLf)
            DbgPrint("      nResX = " & nResX.ToString & vbCrLf)
            DbgPrint("      nResY = " & nResY.ToString & vbCrLf)
            DbgPrint("      Spare4 = " & nSpare4.ToString & vbCrLf)
            DbgPrint("      Spare5 = " & nSpare5.ToString & vbCrLf)
            DbgPrint("      Spare6 = " & nSpare6.ToString & vbCrLf)
            DbgPrint("      Spare7 = " & nSpare7.ToString & vbCrLf)
            DbgPrint("      Spare8 = " & nSpare8.ToString & vbCrLf)
        End If


        ' All twelve ByRef outputs are overwritten on every call.
        pnOrientation = nOrientation
        pnOriginX = nOriginX
        pnOriginY = nOriginY
        pnCheckWidth = nCheckWidth
        pnCheckHeight = nCheckHeight
        pnResX = nResX
        pnResY = nResY
        pnSpare4 = nSpare4
        pnSpare5 = nSpare5
        pnSpare6 = nSpare6
        pnSpare7 = nSpare7
        pnSpare8 = nSpare8


        ' Always 0, since the function name is set only at entry.
        Return GetMoreReadCameraResults
    End Function


    ''' <summary>
    ''' Same flow as ReadCameraEx, with no gray outputs and results stored in m_ScannerResult
    ''' through ampReadScannerForChecks. This method has no status-47 check, so equal front and back
    ''' output slots are not rejected. Statuses: 0 on success, 1 with no work image, otherwise the
    ''' native or free/create status.
    ''' </summary>
    Public Function ReadScanner(ByVal nFrontInput As Integer, ByVal nBackInput As Integer, ByVal nFrontOutput As Integer, ByVal nBackOutput As Integer, ByVal options As String, ByRef pVal As String, ByRef nCount As Integer) As Integer
        ReadScanner = 0
        Dim hr As Integer
        Dim nResultsLen As Integer

        Dim pInputImage As IntPtr = IntPtr.Zero
        Dim pInputImageBack As IntPtr = IntPtr.Zero
        Dim pOutputImage As IntPtr = IntPtr.Zero
        Dim pOutputImageBack As IntPtr = IntPtr.Zero

        Dim Results As String = ""

        Dim MICRResults As New ZalleFenAPI.ampMICRINFO


        If Me.m_nDebugTraceEnable <> 0 Then
            DbgPrint("You have called ReadScanner!" & vbCrLf)
        End If

        'Setup the MICR recognition parameters and MICR textfile 
        Call nInitMicrInfo(Me.m_ampMICRInfo)
        MICRResults.Initialize()
        MICRResults.ZeroMemory()
        ' m_ScannerResult is cleared before the work-image test, so GetReadScannerResults returns
        ' zeros after a call that stops early.
        Me.m_ScannerResult.ZeroMemory()

        ' Same storage.dat input path and empty output name as ReadCameraEx.
        StringToBytes(Me.m_micr_szAppDirectory & "\storage.dat", MICRResults.infile)
        StringToBytes("", MICRResults.outfile)


        ' Without a work image the call returns 1, and nothing further is touched except the
        ' structures cleared above.
        If (Me.m_pWorkImage = IntPtr.Zero) Then
            hr = 1
        Else
            hr = 0

            ' Save MICR parameters to the Zallefen input structure
            Call nSetupMICRParam(MICRResults)

            ' look for ampimage specified input buffers for front and back images
            If (Me.m_nDebugTraceEnable <> 0) Then
                DbgPrint("      Input Buffer images - front: " & nFrontInput.ToString() & ", back: " & nBackInput.ToString() & " " & vbCrLf)
                DbgPrint("      Output Buffer images - front: " & nFrontOutput.ToString() & ", back: " & nBackOutput.ToString() & " " & vbCrLf)
            End If

            ' Input selection: -1 gives the work image for the front and no image for the back;
            ' 0..9 gives that slot as stored.
            If (nFrontInput = -1) Then
                pInputImage = Me.m_pWorkImage
            ElseIf ((nFrontInput >= 0) And (nFrontInput <= 9)) Then
                pInputImage = Me.m_pImageArray(nFrontInput)
            Else
                If (Me.m_nDebugTraceEnable <> 0) Then
                    DbgPrint("      Error - Illegal front input buffer. " & vbCrLf)
                End If
                Throw New System.Exception("ampImage: ReadScanner - illegal front input buffer.")
            End If

            If (nBackInput = -1) Then
                pInputImageBack = IntPtr.Zero
            ElseIf ((nBackInput >= 0) And (nBackInput <= 9)) Then
                pInputImageBack = Me.m_pImageArray(nBackInput)
            Else
                If (Me.m_nDebugTraceEnable <> 0) Then
                    DbgPrint("      Error - Illegal back input buffer. " & vbCrLf)
                End If
                Throw New System.Exception("ampImage: ReadScanner - illegal back input buffer.")
            End If

            ' look for ampimage specified output buffers for front and back images
            If (nFrontOutput = -1) Then
                pOutputImage = IntPtr.Zero
            ElseIf ((nFrontOutput >= 0) And (nFrontOutput <= 9)) Then
                ' An occupied output slot is freed, cleared, and given a fresh work image. A
                ' failure at either step jumps to ErrorExit with that status.
                pOutputImage = Me.m_pImageArray(nFrontOutput)
                If (pOutputImage <> IntPtr.Zero) Then
                    hr = ZalleFenAPI.ampFreeImage(pOutputImage)
                    Me.m_pImageArray(nFrontOutput) = IntPtr.Zero
                    If (hr) Then GoTo ErrorExit
                    hr = ZalleFenAPI.ampCreateWorkImage(pOutputImage, 0, 0)
                    If (hr) Then GoTo ErrorExit
                    Me.m_pImageArray(nFrontOutput) = pOutputImage
                ElseIf (pOutputImage = IntPtr.Zero) Then
                    hr = ZalleFenAPI.ampCreateWorkImage(pOutputImage, 0, 0)
                    If (hr) Then GoTo ErrorExit
                    Me.m_pImageArray(nFrontOutput) = pOutputImage
                End If
            Else
                If (Me.m_nDebugTraceEnable <> 0) Then
                    DbgPrint("      Error - Illegal front output buffer. " & vbCrLf)
                End If
                Throw New System.Exception("ampImage: ReadScanner - illegal front input buffer.")
            End If

            If (nBackOutput = -1) Then
                pOutputImageBack = IntPtr.Zero
            ElseIf ((nBackOutput >= 0) And (nBackOutput <= 9)) Then
                ' The back output slot is recreated the same way; an empty slot just gets a new
                ' work image.
                pOutputImageBack = Me.m_pImageArray(nBackOutput)
                If (pOutputImageBack <> IntPtr.Zero) Then
                    hr = ZalleFenAPI.ampFreeImage(pOutputImageBack)
                    Me.m_pImageArray(nBackOutput) = IntPtr.Zero
                    If (hr) Then GoTo ErrorExit
                    hr = ZalleFenAPI.ampCreateWorkImage(pOutputImageBack, 0, 0)
                    If (hr) Then GoTo ErrorExit
                    Me.m_pImageArray(nBackOutput) = pOutputImageBack
                Else
                    hr = ZalleFenAPI.ampCreateWorkImage(pOutputImageBack, 0, 0)
                    If (hr) Then GoTo ErrorExit
                    Me.m_pImageArray(nBackOutput) = pOutputImageBack
                End If
            Else
                If (Me.m_nDebugTraceEnable <> 0) Then
                    DbgPrint("      Error - Illegal back output buffer. " & vbCrLf)
                End If
                Throw New System.Exception("ampImage: ReadScanner - illegal back input buffer.")
            End If

            If (Me.m_nDebugTraceEnable <> 0) Then
                DbgPrint("      Input workimages - front: " & pInputImage.ToString() & ", back: " & pInputImageBack.ToString() & " " & vbCrLf)
                DbgPrint("      Output workimages - front: " & pOutputImage.ToString() & ", back: " & pOutputImageBack.ToString() & " " & vbCrLf)
            End If

            If (Me.m_nDebugTraceEnable <> 0) Then
                DbgPrint("      Input options: " & options & " " & vbCrLf)
            End If

            ' Only four image pointers are passed; scanner results go to m_ScannerResult and MICR
            ' data to the local structure.
            hr = ZalleFenAPI.ampReadScannerForChecks(pInputImage, pInputImageBack, options, Results, pOutputImage, pOutputImageBack, Me.m_ScannerResult, MICRResults)

            If (hr = 0) Then
                ' Same clamping as in ReadCameraEx: a lastchar outside 0..N-1 puts the terminator
                ' at the last byte instead.
                nResultsLen = MICRResults.lastchar
                If (nResultsLen < 0 Or nResultsLen >= MICRResults.resultchar.Length) Then
                    nResultsLen = (MICRResults.resultchar.Length - 1)
                End If
                MICRResults.resultchar(nResultsLen) = 0
            End If


            ' The region and m_ampMICRInfo are updated once the native read has been attempted,
            ' even on a nonzero status.
            Me.m_micr_nRegionLeft = MICRResults.percent(MICR_XROI_INDEX)
            Me.m_micr_nRegionRight = Me.m_micr_nRegionLeft + MICRResults.percent(MICR_DXROI_INDEX)
            Me.m_micr_nRegionTop = MICRResults.percent(MICR_YROI_INDEX)
            Me.m_micr_nRegionBottom = Me.m_micr_nRegionTop + MICRResults.percent(MICR_DYROI_INDEX)
            Me.m_ampMICRInfo = MICRResults

        End If

' Both the normal path and the GoTo jumps after a failed free or create arrive here with hr as the
' result.
ErrorExit:
        ReadScanner = hr


        ' Skew and the Done flags change only when the whole call succeeded.
        If (hr = 0) Then
            Me.m_micr_dblSkew = Me.m_ampMICRInfo.Skew
            Me.m_micr_nDone180 = Me.m_ampMICRInfo.Done180
            Me.m_micr_nDoneRepair = Me.m_ampMICRInfo.DoneRepair

        End If

        If (Me.m_nDebugTraceEnable <> 0) Then
            DbgPrint("Post ReadScanner Parameters" & vbCrLf)
            DbgPrint("      Status = " & hr.ToString() & vbCrLf)
            DbgPrint("      MICR Results = " & Results & vbCrLf)
            DbgPrint("      DoneRepair = " & Me.m_ampMICRInfo.DoneRepair.ToString() & vbCrLf)
            DbgPrint("      Done180 = " & Me.m_ampMICRInfo.Done180.ToString() & vbCrLf)
            DbgPrint("      DoneCombo = " & Me.m_micr_nDoneCombo.ToString() & vbCrLf)
            DbgPrint("      DoneImageUpdate = " & Me.m_micr_nDoneUpdate.ToString() & vbCrLf)
            DbgPrint("      Skew = " & Me.m_ampMICRInfo.Skew.ToString() & vbCrLf)
            DbgPrint("      MicrOK = " & Me.m_ScannerResult.MICROK.ToString() & vbCrLf)
            DbgPrint("      MicrConfidence = " & Me.m_ScannerResult.MICRCONF.ToString() & vbCrLf)
            DbgPrint("      ImagesOK = " & Me.m_ScannerResult.IMAGESOK.ToString() & vbCrLf)
            DbgPrint("      ImageTooDark = " & Me.m_ScannerResult.IMG2DARK.ToString() & vbCrLf)
            DbgPrint("      ImageTooLight = " & Me.m_ScannerResult.IMG2LIGHT.ToString() & vbCrLf)
            DbgPrint("      ImageNotSize = " & Me.m_ScannerResult.IMGNOTSIZE.ToString() & vbCrLf)
            DbgPrint("      RearMissing = " & Me.m_ScannerResult.REARMISSING.ToString() & vbCrLf)
            DbgPrint("      FrontMissing = " & Me.m_ScannerResult.FRONTMISSING.ToString() & vbCrLf)
        End If

        ' get the results value and the last ID used to ID the field in MICRResults for mapping purpose
        pVal = BytesToString(Me.m_ampMICRInfo.resultchar)
        ' As in ReadCameraEx, nCount is the unclamped lastchar from m_ampMICRInfo, and it is set
        ' on every path.
        nCount = Me.m_ampMICRInfo.lastchar

        Return hr
    End Function


    ''' <summary>
    ''' Reads the same flag and MICR text fields as GetReadCameraResults, but from m_ScannerResult
    ''' as the last ReadScanner left it. It does no native work and always returns 0.
    ''' </summary>
    Public Function GetReadScannerResults(ByRef strAuxOnUs As String, ByRef strRoute As String, ByRef strOnUs As String, ByRef pnMicrOK As Integer, ByRef pnMicrConf As Integer, ByRef pnImagesOK As Integer, ByRef pnImagesTooDark As Integer, ByRef pnImagesTooLight As Integer, ByRef pnImgNotSize As Integer, ByRef pnRearMissing As Integer, ByRef pnFrontMissing As Integer) As Integer
        GetReadScannerResults = 0
        Dim nMicrOK, nMicrConf, nImagesOK, nImagesTooDark, nImagesTooLight, nImgNotSize, nRearMissing, nFrontMissing As Integer
        nMicrOK = 0
        nMicrConf = 0
        nImagesOK = 0
        nImagesTooDark = 0
        nImagesTooLight = 0
        nImgNotSize = 0
        nRearMissing = 0
        nFrontMissing = 0

        If (Me.m_nDebugTraceEnable <> 0) Then
            DbgPrint("ReadScanner Results: " & vbCrLf)
        End If

        nMicrOK = Me.m_ScannerResult.MICROK
        nMicrConf = Me.m_ScannerResult.MICRCONF
        nImagesOK = Me.m_ScannerResult.IMAGESOK
        nImagesTooDark = Me.m_ScannerResult.IMG2DARK
        nImagesTooLight = Me.m_ScannerResult.IMG2LIGHT
        nImgNotSize = Me.m_ScannerResult.IMGNOTSIZE
        nRearMissing = Me.m_ScannerResult.REARMISSING
        nFrontMissing = Me.m_ScannerResult.FRONTMISSING


        If (Me.m_nDebugTraceEnable <> 0) Then
            ' The trace reads the structure directly rather than the locals; both hold the same
            ' values, since nothing runs in between.
            DbgPrint("      MicrOK = " & Me.m_ScannerResult.MICROK.ToString & vbCrLf)
            DbgPrint("      MicrConfidence = " & Me.m_ScannerResult.MICRCONF.ToString & vbCrLf)
            DbgPrint("      ImagesOK = " & Me.m_ScannerResult.IMAGESOK.ToString & vbCrLf)
            DbgPrint("      ImageTooDark = " & Me.m_ScannerResult.IMG2DARK.ToString & vbCrLf)
            DbgPrint("      ImageTooLight = " & Me.m_ScannerResult.IMG2LIGHT.ToString & vbCrLf)
            DbgPrint("      ImageNotSize = " & Me.m_ScannerResult.IMGNOTSIZE.ToString & vbCrLf)
            DbgPrint("      RearMissing = " & Me.m_ScannerResult.REARMISSING.ToString & vbCrLf)
            DbgPrint("      FrontMissing = " & Me.m_ScannerResult.FRONTMISSING.ToString & vbCrLf)
        End If


        pnMicrOK = nMicrOK
        pnMicrConf = nMicrConf
        pnImagesOK = nImagesOK
        pnImagesTooDark = nImagesTooDark
        pnImagesTooLight = nImagesTooLight
        pnImgNotSize = nImgNotSize
        pnRearMissing = nRearMissing
        pnFrontMissing = nFrontMissing

        ' The ByRef strings are converted directly from the structure's byte arrays, then traced.
        strAuxOnUs = BytesToString(Me.m_ScannerResult.AUXONUS)
        strRoute = BytesToString(Me.m_ScannerResult.ROUTE)
        strOnUs = BytesToString(Me.m_ScannerResult.ONUS)

        If (Me.m_nDebugTraceEnable <> 0) Then
            DbgPrint("AuxOnus: " & strAuxOnUs & " " & vbCrLf)
            DbgPrint("Route: " & strRoute & " " & vbCrLf)
            DbgPrint("OnUs: " & strOnUs & " " & vbCrLf)
        End If

        ' Always 0; the function name is never reassigned after entry.
        Return GetReadScannerResults
    End Function


End Class
