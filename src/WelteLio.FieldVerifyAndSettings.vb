' Verifies a MICR code line against an image through an external verify engine (m_AMPVerify) and
' the ZalleFenAPI field helpers, and holds the reader settings the rest of the class uses.
' VerifyMICRField splits the given hardware line into fields and loads them into the hardware info
' structure. It then sets the confidence thresholds, hands the info, read-info and hardware-info
' structures to the engine, runs it on the work image, and copies the three structures back. The
' results stay in the shared members m_ampMICRInfo, m_ampMRI and m_ampMHI, which getMICRData,
' getVerifyMICRData, setMICRData and getMICRFields later read or change, so those calls act on
' whatever the last run left there. The other Set methods and properties only store values in
' m_micr_ fields, except SetFieldVerifyMinConf, which also pushes its thresholds to the engine at
' once.
Option Strict Off
Option Explicit On

Partial Public Class WelteLio
	
	''' <summary>
	''' The usual COM invalid-argument HRESULT, which is negative when read as a signed Integer; the
	''' character accessors return it for an out-of-range position, while success returns 0.
	''' </summary>
	Protected Const E_INVALIDARG As Integer = &H80070057
	
	''' <summary>
	''' Returns 0 on success. It returns 47 for a mode above 1, a hardware line of MAXMICRLEN
	''' characters or more, or a line whose check, route, account and amount fields all parse empty.
	''' Any other nonzero status from the field parser or the engine is passed back unchanged. On
	''' every path the four ByRef outputs are filled from m_ampMICRInfo and m_ampMRI, so a failed
	''' call reports empty strings with counts of 0.
	''' </summary>
	Public Function VerifyMICRField(ByVal nMode As Integer, ByVal nHardwareCount As Integer, ByVal pHardwareMICR As String, ByRef pReadMICR As String, ByRef nReadCount As Integer, ByRef pVerifyMICR As String, ByRef nVerifyCount As Integer) As Integer
		
		Dim nStatus As Integer
		nStatus = 0
        ' These confidence values and the engine level are local and only feed the trace output at
        ' the end; callers get the same engine values through GetFieldVerifyResultMinConf and
        ' GetFieldVerifyResultData.
        Dim nEngineLevel, nCheckConfidence, nRouteConfidence, nAccountConfidence, nAmountConfidence, nTotalConfidence As Integer
        Dim nFilter, nCheckLen, nRouteLen, nAccountLen, nAmountLen As Integer
        nEngineLevel = 0
        nCheckConfidence = 0
        nRouteConfidence = 0
        nAccountConfidence = 0
        nAmountConfidence = 0
        nTotalConfidence = 0
        nFilter = 0
        nCheckLen = 0
        nRouteLen = 0
        nAccountLen = 0
        nAmountLen = 0
		
        Dim pszCheckField, pszEPCField, pszRouteField, pszAccountField, pszAmountField As String
		Dim pCheckField, pEPCField, pRouteField, pAccountField, pAmountField As String
		pszCheckField = ""
		pszEPCField = ""
		pszRouteField = ""
		pszAccountField = ""
		pszAmountField = ""
		
		' The outcome members are cleared first so a failed call leaves skew and the done flags at
		' zero instead of the previous item's values. Only the success branch at GETOUT refills
		' skew, Done180 and DoneRepair; DoneUpdate and DoneCombo stay zero after this method.
		m_micr_dblSkew = 0
		m_micr_nDone180 = 0
		m_micr_nDoneRepair = 0
		m_micr_nDoneUpdate = 0
		m_micr_nDoneCombo = 0
		
		' All three structures start from zero so no characters, fields or counts from an earlier
		' item can mix into this one.
		m_ampMICRInfo.ZeroMemory()
        m_ampMHI.ZeroMemory()
		m_ampMRI.ZeroMemory()
		
		If (m_nDebugTraceEnable <> 0) Then
			Call DbgPrint("You have called VerifyMICRField!" & vbCrLf)
			Call DbgPrint("      Input mode = " & nMode.ToString() & vbCrLf)
			Call DbgPrint("      Hardware Count = " & nHardwareCount.ToString() & vbCrLf)
			Call DbgPrint("      Check Min. Conf. = " & m_nFieldCheckMC.ToString() & vbCrLf)
			Call DbgPrint("      Route Min. Conf. = " & m_nFieldRouteMC.ToString() & vbCrLf)
			Call DbgPrint("      Account Min. Conf. = " & m_nFieldAccountMC.ToString() & vbCrLf)
			Call DbgPrint("      Amount Min. Conf. = " & m_nFieldAmountMC.ToString() & vbCrLf)
			Call DbgPrint("      MICR Read Min. Conf. = " & m_nFieldMinConf.ToString() & vbCrLf)
		End If
		
        ' This call comes after the zeroing above so the parameters it places in m_ampMICRInfo are
        ' not wiped.
        nSetupMICRParam(m_ampMICRInfo)
		
		' set the Application Directory.
		m_AMPVerify.amptpSetAppDirectory(m_micr_szAppDirectory)
		
		' Any mode above 1, or a hardware line too long for resultchar, ends here with status 47,
		' before the hardware line is loaded.
		If (nMode > 1) Or (pHardwareMICR.Length >= MAXMICRLEN) Then
			' Error
			nStatus = 47
			GoTo GETOUT
		End If
		
		' The raw line goes into the hardware resultchar with a zero byte right after it. For
		' example, a 40-character line fills bytes 0 to 39, sets lastchar to 40 and puts 0 at byte
		' 40. The length check above keeps that index below MAXMICRLEN.
		Call StringToBytes(pHardwareMICR, m_ampMHI.resultchar)
		m_ampMHI.lastchar = pHardwareMICR.Length
		m_ampMHI.resultchar(m_ampMHI.lastchar) = 0
		If (m_nDebugTraceEnable <> 0) Then
			Call DbgPrint("      Hardware/937 Input = " & pHardwareMICR & vbCrLf)
		End If
		Dim pszOutput As String
		
		' Parse out the fields from the MICR input
		
        nStatus = ZalleFenAPI.ampFormatMICRFields(pHardwareMICR, nFilter, Nothing, pszOutput, pszCheckField, pszEPCField, pszRouteField, pszAccountField, pszAmountField)
		
		' A nonzero parse status skips the engine entirely and jumps to GETOUT with the parser's
		' status as the result.
		If (nStatus = 0) Then
			nCheckLen = pszCheckField.Length
			nRouteLen = pszRouteField.Length
			nAccountLen = pszAccountField.Length
			nAmountLen = pszAmountField.Length
			' The run goes on if at least one of the four fields is present. The EPC field alone
			' is not enough, so a line that yields only an EPC value ends with status 47.
			If (nAccountLen = 0 And nRouteLen = 0 And nCheckLen = 0 And nAmountLen = 0) Then
				' Error
				If (m_nDebugTraceEnable <> 0) Then
					Call DbgPrint("      Parsing Error - all input check fields were missing." & vbCrLf)
				End If
				nStatus = 47
				GoTo GETOUT
			End If
			
			If (m_nDebugTraceEnable <> 0) Then
				Call DbgPrint("      Parsed check field = " & pszCheckField & vbCrLf)
				Call DbgPrint("      Parsed epc field = " & pszEPCField & vbCrLf)
				Call DbgPrint("      Parsed route field = " & pszRouteField & vbCrLf)
				Call DbgPrint("      Parsed account field = " & pszAccountField & vbCrLf)
				Call DbgPrint("      Parsed amount field = " & pszAmountField & vbCrLf)
			End If
			
            ' Each of the five fields goes through the same three steps. The current field bytes
            ' (zero after ZeroMemory) are read out as a string. nNumericStringCopy is given the
            ' parsed text and that string. The string is then written back into the same byte
            ' field, so the hardware structure holds whatever the copy leaves in the string.
            pCheckField = BytesToString(m_ampMHI.check)
            nNumericStringCopy(pszCheckField, pCheckField)
            Call StringToBytes(pCheckField, m_ampMHI.check)
			
            pEPCField = BytesToString(m_ampMHI.epc)
            nNumericStringCopy(pszEPCField, pEPCField)
            Call StringToBytes(pEPCField, m_ampMHI.epc)
			
            pRouteField = BytesToString(m_ampMHI.route)
            nNumericStringCopy(pszRouteField, pRouteField)
            Call StringToBytes(pRouteField, m_ampMHI.route)
			
            pAccountField = BytesToString(m_ampMHI.account)
            nNumericStringCopy(pszAccountField, pAccountField)
            Call StringToBytes(pAccountField, m_ampMHI.account)
			
            pAmountField = BytesToString(m_ampMHI.amount)
            nNumericStringCopy(pszAmountField, pAmountField)
            Call StringToBytes(pAmountField, m_ampMHI.amount)
			
			If (m_nDebugTraceEnable <> 0) Then
				Call DbgPrint("      Input check field = " & pCheckField & vbCrLf)
				Call DbgPrint("      Input epc field = " & pEPCField & vbCrLf)
				Call DbgPrint("      Input route field = " & pRouteField & vbCrLf)
				Call DbgPrint("      Input account field = " & pAccountField & vbCrLf)
				Call DbgPrint("      Input amount field = " & pAmountField & vbCrLf)
			End If
			
			' The engine retry count is fixed at 1 here and does not come from
			' m_micr_nVerifyRetry. The stored thresholds are pushed again on every run, so each
			' verify uses the values last given to SetFieldVerifyMinConf.
			m_AMPVerify.amptpSetVerifyRetry(1)
            ' set the minimum confidence for the fields
            m_AMPVerify.amptpSetVerifyFieldMinConfidence(m_nFieldMinConf)
            m_AMPVerify.amptpSetVerifyAccountMinConfidence(m_nFieldAccountMC)
            m_AMPVerify.amptpSetVerifyRouteMinConfidence(m_nFieldRouteMC)
            m_AMPVerify.amptpSetVerifyCheckMinConfidence(m_nFieldCheckMC)
            m_AMPVerify.amptpSetVerifyAmountMinConfidence(m_nFieldAmountMC)
			nStatus = 0
			' The engine gets the three structures and the work image as input. The file name and
			' item sequence number are blank because the source is the work image, not a file.
			m_AMPVerify.amptpSetVerifyInfoStructure(m_ampMICRInfo)
			m_AMPVerify.amptpSetVerifyReadInfoStructure(m_ampMRI)
			m_AMPVerify.amptpSetVerifyHardwareInfoStructure(m_ampMHI)
			m_AMPVerify.amptpSetInputWorkImage(m_pWorkImage)
			m_AMPVerify.amptpSetInputFilename("")
			m_AMPVerify.amptpSetVerifyItemSeqNumber("")

            ' Mode 0 is traced as MICR field verify and mode 1 as IRD field verify; the mode
            ' reaches the engine unchanged.
            If (m_nDebugTraceEnable <> 0) Then
                If (nMode = 0) Then
                    Call DbgPrint("Performing MICR Field Verify " & vbCrLf)
                ElseIf (nMode = 1) Then
                    Call DbgPrint("Performing IRD Field Verify " & vbCrLf)
                Else
                    Call DbgPrint("Performing Unknown Verify " & vbCrLf)
                End If
            End If
			' The engine's status becomes the method result. Only a status of 0 leads to copying
			' the structures back.
			nStatus = m_AMPVerify.amptpRunVerify(nMode, ZalleFenVerify.VPSOURCE_WORKIMAGE)
			If (m_nDebugTraceEnable <> 0) Then
				Call DbgPrint("      Verify output status = " & nStatus.ToString() & vbCrLf)
			End If
			' On success the three structures are read back into the same members that were passed
			' in, so later calls to getMICRData, getVerifyMICRData and getMICRFields see this
			' run's output.
			If (nStatus = 0) Then
				Call m_AMPVerify.amptpGetVerifyOpInfoStructure(m_ampMICRInfo)
				If (m_nDebugTraceEnable <> 0) Then
					Call DbgPrint("      Retrieving verify results ... " & vbCrLf)
				End If
				Call m_AMPVerify.amptpGetVerifyOpReadInfoStructure(m_ampMRI)
				If (m_nDebugTraceEnable <> 0) Then
					Call DbgPrint("      Retrieving hardware input ... " & vbCrLf)
				End If
				Call m_AMPVerify.amptpGetVerifyOpHardwareInfoStructure(m_ampMHI)
			Else
				GoTo GETOUT
			End If
		Else
			' Error
			If (m_nDebugTraceEnable <> 0) Then
				Call DbgPrint("      Parsing Error - ampFormatMICRFields status = " & nStatus.ToString() & "." & vbCrLf)
			End If
			GoTo GETOUT
		End If
		
' Every exit path, including the early status-47 checks, lands here, and nStatus at this point is
' what the caller receives.
GETOUT: 
		VerifyMICRField = nStatus
		' The skew and repair results are copied into the members behind the skew, done180 and
		' doneRepair properties, so the caller can read them after a successful call.
		If (nStatus = 0) Then
			' setup skew and other corrections to the image.
			' this should be done here so information is ready
			' for the application to correct the image using
			' the image library if it is needed.
			
			m_micr_dblSkew = m_ampMICRInfo.Skew
			m_micr_nDone180 = m_ampMICRInfo.Done180
			m_micr_nDoneRepair = m_ampMICRInfo.DoneRepair
			
		End If
		' On success the per-field and total confidences come from the engine. On failure they are
		' zeroed and both result structures get lastchar 0. As a result, getMICRData and
		' getVerifyMICRData then reject every position, since no charPos can be both at least 0
		' and below 0.
		If (nStatus = 0) Then
			nAccountConfidence = m_AMPVerify.amptpGetVerifyOpAccountFieldConfidence()
			nRouteConfidence = m_AMPVerify.amptpGetVerifyOpRouteFieldConfidence()
			nCheckConfidence = m_AMPVerify.amptpGetVerifyOpCheckFieldConfidence()
			nAmountConfidence = m_AMPVerify.amptpGetVerifyOpAmountFieldConfidence()
			Call m_AMPVerify.amptpGetVerifyOpEngineLevel(nEngineLevel)
			nTotalConfidence = m_AMPVerify.amptpGetVerifyOpTotalConfidence()
		Else
			nAccountConfidence = 0
			nRouteConfidence = 0
			nCheckConfidence = 0
			nAmountConfidence = 0
			nEngineLevel = 0
			nTotalConfidence = 0
			Call StringToBytes("", m_ampMRI.resultchar)
			m_ampMRI.lastchar = 0
			Call StringToBytes("", m_ampMICRInfo.resultchar)
			m_ampMICRInfo.lastchar = 0
		End If
		
		If (m_nDebugTraceEnable <> 0) Then
			Call DbgPrint("Post VerifyMICRField Parameters" & vbCrLf)
			Call DbgPrint("      MICR Results = " & BytesToString(m_ampMICRInfo.resultchar) & vbCrLf)
            Call DbgPrint("      Hardware Input = " & BytesToString(m_ampMHI.resultchar) & vbCrLf)
			Call DbgPrint("      Verify Results = " & BytesToString(m_ampMRI.resultchar) & vbCrLf)
			Call DbgPrint("      DoneRepair = " & m_ampMICRInfo.DoneRepair.ToString() & vbCrLf)
			Call DbgPrint("      Done180 = " & m_ampMICRInfo.Done180.ToString() & vbCrLf)
			Call DbgPrint("      DoneCombo = " & m_micr_nDoneCombo.ToString() & vbCrLf)
			Call DbgPrint("      DoneImageUpdate = " & m_micr_nDoneUpdate.ToString() & vbCrLf)
            Call DbgPrint("      Skew = " & m_ampMICRInfo.Skew.ToString() & vbCrLf)
            Call DbgPrint("      Engine Level = " & nEngineLevel.ToString() & vbCrLf)
            Call DbgPrint("      Min. Total Conf. = " & nTotalConfidence.ToString() & vbCrLf)
            Call DbgPrint("      Check Conf. = " & nCheckConfidence.ToString() & vbCrLf)
            Call DbgPrint("      Route Conf. = " & nRouteConfidence.ToString() & vbCrLf)
            Call DbgPrint("      Account Conf. = " & nAccountConfidence.ToString() & vbCrLf)
            Call DbgPrint("      Amount Conf. = " & nAmountConfidence.ToString() & vbCrLf)
		End If
		
		' The outputs are taken from the structures on both paths, so the counts equal each
		' structure's lastchar.
		pReadMICR = BytesToString(m_ampMICRInfo.resultchar)
		nReadCount = m_ampMICRInfo.lastchar
		pVerifyMICR = BytesToString(m_ampMRI.resultchar)
		nVerifyCount = m_ampMRI.lastchar
		
	End Function
	
	''' <summary>
	''' Writes the same two fields that the enableComboMode and comboChars properties expose.
	''' </summary>
	Public Sub SetComboMode(ByVal nEnableCombo As Integer, ByVal nComboChars As Integer)
        m_micr_nCombo = nEnableCombo
        m_micr_nComboChars = nComboChars
	End Sub
	
	Public Sub SetNoRules(ByVal nNoRules As Integer)
        m_micr_nNoRules = nNoRules
	End Sub
	
	Public Sub SetDo180(ByVal nDo180 As Integer)
        m_micr_nDo180 = nDo180
	End Sub
	
	''' <summary>
	''' Writes the same fields as the forceMICRResolution and resolution properties.
	''' </summary>
	Public Sub SetResolution(ByVal nForceResolution As Integer, ByVal nResolution As Integer)
        m_micr_nForceResolution = nForceResolution
        m_micr_nResolution = nResolution
	End Sub
	
	Public Sub SetNoBlanks(ByVal nNoBlanks As Integer)
        m_micr_nNoBlanks = nNoBlanks
	End Sub
	
	''' <summary>
	''' Stores m_micr_nMinCon, which is separate from m_nFieldMinConf; VerifyMICRField passes only
	''' m_nFieldMinConf to the engine as the field read minimum.
	''' </summary>
	Public Sub SetMICRMinConf(ByVal nMinConf As Integer)
		
        m_micr_nMinCon = nMinConf
	End Sub
	
	''' <summary>
	''' Each threshold is both stored and sent to the engine at once. VerifyMICRField sends the
	''' stored copies again before every run, so the two stay in step.
	''' </summary>
	Public Sub SetFieldVerifyMinConf(ByVal nCheck As Integer, ByVal nRoute As Integer, ByVal nAccount As Integer, ByVal nAmount As Integer, ByVal nFieldMICRMinConf As Integer)
		
		m_nFieldCheckMC = nCheck
		Call m_AMPVerify.amptpSetVerifyCheckMinConfidence(nCheck)
		m_nFieldRouteMC = nRoute
		Call m_AMPVerify.amptpSetVerifyRouteMinConfidence(nRoute)
		m_nFieldAccountMC = nAccount
		Call m_AMPVerify.amptpSetVerifyAccountMinConfidence(nAccount)
		m_nFieldAmountMC = nAmount
		Call m_AMPVerify.amptpSetVerifyAmountMinConfidence(nAmount)
        m_nFieldMinConf = nFieldMICRMinConf
        Call m_AMPVerify.amptpSetVerifyFieldMinConfidence(nFieldMICRMinConf)
		
	End Sub
	
	''' <summary>
	''' Reads the per-field confidences from the engine's last run. These values come from the
	''' engine and not from the locals VerifyMICRField zeroes when it fails.
	''' </summary>
	Public Sub GetFieldVerifyResultMinConf(ByRef pnCheck As Integer, ByRef pnRoute As Integer, ByRef pnAccount As Integer, ByRef pnAmount As Integer)
		
		pnCheck = m_AMPVerify.amptpGetVerifyOpCheckFieldConfidence()
		pnRoute = m_AMPVerify.amptpGetVerifyOpRouteFieldConfidence()
		pnAccount = m_AMPVerify.amptpGetVerifyOpAccountFieldConfidence()
		pnAmount = m_AMPVerify.amptpGetVerifyOpAmountFieldConfidence()
		
	End Sub
	
    ''' <summary>
    ''' The engine level is filled through the ByRef argument, and the total confidence is read with
    ''' a separate call.
    ''' </summary>
    Public Sub GetFieldVerifyResultData(ByRef pnEngineLevel As Integer, ByRef pnMinTotalConf As Integer)

        m_AMPVerify.amptpGetVerifyOpEngineLevel(pnEngineLevel)
        Dim nMinConf As Integer = m_AMPVerify.amptpGetVerifyOpTotalConfidence()

        pnMinTotalConf = nMinConf

    End Sub

    ''' <summary>
    ''' Positions run from 0 to lastchar - 1 of the verify read structure. For example, with
    ''' lastchar 30, positions 0 to 29 return 0 with the four values filled, and position 30 or -1
    ''' returns E_INVALIDARG with the outputs untouched.
    ''' </summary>
    Public Function getVerifyMICRData(ByVal charPos As Integer, ByRef pbyResult As Byte, ByRef pbyBestAlternate As Byte, ByRef nConfidence As Integer, ByRef nXPos As Integer) As Integer

        If ((charPos < 0) Or (charPos >= m_ampMRI.lastchar)) Then

            getVerifyMICRData = E_INVALIDARG
            Exit Function
        End If

        pbyResult = m_ampMRI.resultchar(charPos)
        pbyBestAlternate = m_ampMRI.bestchar(charPos)
        nConfidence = m_ampMRI.percent(charPos)
        nXPos = m_ampMRI.char_x(charPos)

        getVerifyMICRData = 0

    End Function
	
	Public Sub SetTimeout(ByVal dblTimeout As Double)
		
        m_micr_dblTimeout = dblTimeout
	End Sub
	
	Public Sub SetDoRepair(ByVal nDoRepair As Integer)
        m_micr_nDoRepair = nDoRepair
	End Sub
	
	Public Sub SetDoImageRepair(ByVal nDoImageRepair As Integer)
		
        m_micr_nDoImageRepair = nDoImageRepair
	End Sub
	
	''' <summary>
	''' The stored path is sent to the engine at the start of each VerifyMICRField call, so a change
	''' takes effect on the next verify.
	''' </summary>
	Public Sub SetAppDirectory(ByVal pszAppDirectory As String)
		
		' This function should set the application path
		' of the executable.
		
        m_micr_szAppDirectory = pszAppDirectory
	End Sub
	
	Public Sub SetBottomCropDistance(ByVal dblCropDistance As Double)
		
        m_micr_dblCropDistance = dblCropDistance
	End Sub
	
	''' <summary>
	''' Stores the value only; nothing in this method passes it on.
	''' </summary>
	Public Sub SetMICRCode(ByVal nMICRCode As Integer)
		
		' This function defines which code line font to be read.
        m_micr_nCode = nMICRCode
	End Sub
	
	Public Sub SetMICRRules(ByVal nMICRRules As Integer)
		
        m_micr_nRules = nMICRRules
	End Sub
	
	Public Sub SetDoSubDirectories(ByVal nSubDir As Integer)
		
		' This function determines whether other directories should be read.
		
        m_micr_nMICRSubDir = nSubDir
	End Sub
	
	Public Sub SetDoPrescale(ByVal nPrescale As Integer)
		' This function determines whether the front image
		' should be prescaled.
		
        m_micr_nMICRPrescale = nPrescale
	End Sub
	
	Public Sub SetRoutingSort(ByVal nRoutingSort As Integer)
		
        m_micr_nMICRRoutingSort = nRoutingSort
	End Sub
	
	''' <summary>
	''' Writes the same fields as the imagePrep and blackEdge properties.
	''' </summary>
	Public Sub SetDoImagePrep(ByVal nImagePrep As Integer, ByVal nBlackEdge As Integer)
		
        m_micr_nMICRImagePrep = nImagePrep
        m_micr_nBlackEdge = nBlackEdge
	End Sub
	
	''' <summary>
	''' Same bounds rule as getVerifyMICRData, but checked against m_ampMICRInfo.lastchar, so it
	''' reads the main read result rather than the verify result.
	''' </summary>
	Public Function getMICRData(ByVal charPos As Integer, ByRef pbyResult As Byte, ByRef pbyBestAlternate As Byte, ByRef nConfidence As Integer, ByRef nXPos As Integer) As Integer
		If ((charPos < 0) Or (charPos >= m_ampMICRInfo.lastchar)) Then
			getMICRData = E_INVALIDARG
			Exit Function
		End If
		
		pbyResult = m_ampMICRInfo.resultchar(charPos)
		pbyBestAlternate = m_ampMICRInfo.bestchar(charPos)
		nConfidence = m_ampMICRInfo.percent(charPos)
		nXPos = m_ampMICRInfo.char_x(charPos)
		
		getMICRData = 0
		
	End Function
	
	''' <summary>
	''' Bounds are checked against the lengths of all four arrays, not lastchar, and lastchar is
	''' never changed. For example, with lastchar 20, writing position 25 can succeed, but
	''' getMICRData(25) still returns E_INVALIDARG until lastchar covers it. Written characters also
	''' show up in later getMICRFields output, since that method parses m_ampMICRInfo.
	''' </summary>
	Public Function setMICRData(ByVal charPos As Integer, ByRef pbyResult As Byte, ByRef pbyBestAlternate As Byte, ByRef nConfidence As Integer, ByRef nXPos As Integer) As Integer
		
		If (charPos < 0) Then
			setMICRData = E_INVALIDARG
			Exit Function
		End If
		If (charPos >= m_ampMICRInfo.resultchar.Length) Then
			setMICRData = E_INVALIDARG
			Exit Function
		End If
		If (charPos >= m_ampMICRInfo.bestchar.Length) Then
			setMICRData = E_INVALIDARG
			Exit Function
		End If
		If (charPos >= m_ampMICRInfo.percent.Length) Then
			setMICRData = E_INVALIDARG
			Exit Function
		End If
		If (charPos >= m_ampMICRInfo.char_x.Length) Then
			setMICRData = E_INVALIDARG
			Exit Function
		End If
		
		m_ampMICRInfo.resultchar(charPos) = pbyResult
		m_ampMICRInfo.bestchar(charPos) = pbyBestAlternate
		m_ampMICRInfo.percent(charPos) = nConfidence
		m_ampMICRInfo.char_x(charPos) = nXPos
		
		setMICRData = 0
		
	End Function
	
	''' <summary>
	''' Stores the value only; VerifyMICRField gives the engine a retry count of 1 directly.
	''' </summary>
	Public Sub SetVerifyRetry(ByVal nVerifyRetry As Integer)
		
        m_micr_nVerifyRetry = nVerifyRetry
	End Sub
	
	''' <summary>
	''' Writes the same three fields as the enableImageFilter, imageFilterType and
	''' imageFilterThreshold properties.
	''' </summary>
	Public Sub SetImageFilter(ByVal nEnable As Integer, ByVal nType As Integer, ByVal nThreshold As Integer)
		
        m_micr_nMICRFilterEnable = nEnable
        m_micr_nMICRFilterType = nType
        m_micr_nMICRFilterThresh = nThreshold
	End Sub
	
	''' <summary>
	''' OCRA and OCRB share one numeric field, so whichever of SetOCRAEnable and SetOCRBEnable runs
	''' last sets it for both.
	''' </summary>
	Public Sub SetOCRAEnable(ByVal nEnable As Integer, ByVal nNumeric As Integer)
		
		' This function determines whether the OCRA line
		' should be read.
		
        m_micr_nMICROCRAEnable = nEnable
        m_micr_nMICROCRNumeric = nNumeric
	End Sub
	
	Public Sub SetOCRBEnable(ByVal nEnable As Integer, ByVal nNumeric As Integer)
		
		' This function determines whether the OCRB line
		' should be read.
		
        m_micr_nMICROCRBEnable = nEnable
        m_micr_nMICROCRNumeric = nNumeric
	End Sub
	
	Public Sub SetCMC7Enable(ByVal nEnable As Integer)
		
		' This function determines whether CMC7 characters
		' should also be read.
		
        m_micr_nMICRCMC7Enable = nEnable
	End Sub
	
	Public Sub SetRotate(ByVal nRotate As Integer)
		
        m_micr_nRotate = nRotate
	End Sub
	
	Public Property enableComboMode() As Integer
		Get
            enableComboMode = m_micr_nCombo
		End Get
		Set(ByVal Value As Integer)
            m_micr_nCombo = Value
		End Set
	End Property
	
	Public Property comboChars() As Integer
		Get
            comboChars = m_micr_nComboChars
		End Get
		Set(ByVal Value As Integer)
            m_micr_nComboChars = Value
		End Set
	End Property
	
	Public Property forceMICRResolution() As Integer
		Get
            forceMICRResolution = m_micr_nForceResolution
		End Get
		Set(ByVal Value As Integer)
            m_micr_nForceResolution = Value
		End Set
	End Property
	
	Public Property resolution() As Integer
		Get
            resolution = m_micr_nResolution
		End Get
		Set(ByVal Value As Integer)
            m_micr_nResolution = Value
		End Set
	End Property
	
	Public Property imagePrep() As Integer
		Get
            imagePrep = m_micr_nMICRImagePrep
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICRImagePrep = Value
		End Set
	End Property
	
	Public Property blackEdge() As Integer
		Get
            blackEdge = m_micr_nBlackEdge
		End Get
		Set(ByVal Value As Integer)
            m_micr_nBlackEdge = Value
		End Set
	End Property
	
	Public Property enableImageFilter() As Integer
		Get
            enableImageFilter = m_micr_nMICRFilterEnable
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICRFilterEnable = Value
		End Set
	End Property
	
	Public Property enableFullPage() As Integer
		Get
            enableFullPage = m_micr_nMICRReadPage
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICRReadPage = Value
		End Set
	End Property
	
	Public Property enableCameraMode() As Integer
		Get
            enableCameraMode = m_micr_nMICRCameraMode
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICRCameraMode = Value
		End Set
	End Property
	
	Public Property enableScannerMode() As Integer
		Get
            enableScannerMode = m_micr_nMICRScannerMode
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICRScannerMode = Value
		End Set
	End Property
	
	Public Property imageFilterType() As Integer
		Get
            imageFilterType = m_micr_nMICRFilterType
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICRFilterType = Value
		End Set
	End Property
	
	Public Property imageFilterThreshold() As Integer
		Get
            imageFilterThreshold = m_micr_nMICRFilterThresh
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICRFilterThresh = Value
		End Set
	End Property
	
	Public Property OCRAEnable() As Integer
		Get
            OCRAEnable = m_micr_nMICROCRAEnable
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICROCRAEnable = Value
		End Set
	End Property
	
	Public Property OCRBEnable() As Integer
		Get
            OCRBEnable = m_micr_nMICROCRBEnable
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICROCRBEnable = Value
		End Set
	End Property
	
	Public Property OCRNumeric() As Integer
		Get
            OCRNumeric = m_micr_nMICROCRNumeric
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICROCRNumeric = Value
		End Set
	End Property
	
	''' <summary>
	''' Setting the code to 0 also clears the OCRA, OCRB, CMC7 and numeric flags. Any other value
	''' leaves those flags as they were.
	''' </summary>
	Public Property OCRCode() As Integer
		Get
            OCRCode = m_micr_nMICROCRCode
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICROCRCode = Value
            If (m_micr_nMICROCRCode = 0) Then
                m_micr_nMICROCRAEnable = 0
                m_micr_nMICROCRBEnable = 0
                m_micr_nMICRCMC7Enable = 0
                m_micr_nMICROCRNumeric = 0
			End If
		End Set
	End Property
	
	Public Property CMC7Enable() As Integer
		Get
            CMC7Enable = m_micr_nMICRCMC7Enable
		End Get
		Set(ByVal Value As Integer)
            m_micr_nMICRCMC7Enable = Value
		End Set
	End Property
	
	Public Property cropDistance() As Double
		Get
            cropDistance = m_micr_dblCropDistance
		End Get
		Set(ByVal Value As Double)
            m_micr_dblCropDistance = Value
		End Set
	End Property
	
	''' <summary>
	''' VerifyMICRField sets this to zero at the start of every call and refills it from the engine
	''' only on success, so a value set here lasts only until the next verify.
	''' </summary>
	Public Property skew() As Double
		Get
            skew = m_micr_dblSkew
		End Get
		Set(ByVal Value As Double)
            m_micr_dblSkew = Value
		End Set
	End Property
	
	Public Property done180() As Integer
		Get
            done180 = m_micr_nDone180
		End Get
		Set(ByVal Value As Integer)
            m_micr_nDone180 = Value
		End Set
	End Property
	
	Public Property doneRepair() As Integer
		Get
            doneRepair = m_micr_nDoneRepair
		End Get
		Set(ByVal Value As Integer)
            m_micr_nDoneRepair = Value
		End Set
	End Property
	
	''' <summary>
	''' VerifyMICRField sets this to zero and never refills it; in this class only this setter gives
	''' it another value.
	''' </summary>
	Public Property doneImageUpdate() As Integer
		Get
            doneImageUpdate = m_micr_nDoneUpdate
		End Get
		Set(ByVal Value As Integer)
            m_micr_nDoneUpdate = Value
		End Set
	End Property
	
	''' <summary>
	''' Like doneImageUpdate, VerifyMICRField resets this to zero and only the setter changes it
	''' afterwards.
	''' </summary>
	Public Property doneCombo() As Integer
		Get
            doneCombo = m_micr_nDoneCombo
		End Get
		Set(ByVal Value As Integer)
            m_micr_nDoneCombo = Value
		End Set
	End Property
	
	Public Sub SetDoImageUpdate(ByVal nDoImageUpdate As Integer)
		
        m_micr_nDoImageUpdate = nDoImageUpdate
	End Sub
	
	''' <summary>
	''' An empty translation string is passed to the API as a literal empty string, and any other
	''' value is passed as given; the API's status is returned unchanged. A Nothing translation
	''' string throws on the Length check before the API is reached.
	''' </summary>
	Public Function FormatMICRFields(ByVal strSource As String, ByVal nFilter As Integer, ByVal strTranslate As String, ByRef pszOutput As String, ByRef pszAuxOnUs As String, ByRef pszEPC As String, ByRef pszRoute As String, ByRef pszOnUs As String, ByRef pszAmount As String) As Integer
		Dim nStatus As Integer
		If (strTranslate.Length = 0) Then
            nStatus = ZalleFenAPI.ampFormatMICRFields(strSource, nFilter, "", pszOutput, pszAuxOnUs, pszEPC, pszRoute, pszOnUs, pszAmount)
		Else
            nStatus = ZalleFenAPI.ampFormatMICRFields(strSource, nFilter, strTranslate, pszOutput, pszAuxOnUs, pszEPC, pszRoute, pszOnUs, pszAmount)
		End If
		Return nStatus
		
	End Function
	
	''' <summary>
	''' Builds a code line from the separate fields through the API and returns its status
	''' unchanged; the result comes back through pstrOutputMICR.
	''' </summary>
	Public Function AssembleMICR(ByVal strAuxOnUs As String, ByVal strEPC As String, ByVal strRoute As String, ByVal strOnUs As String, ByVal strAmount As String, ByVal strTranslation As String, ByRef pstrOutputMICR As String) As Integer
		Dim nStatus As Integer = 0
		nStatus = ZalleFenAPI.ampAssembleMICR(strAuxOnUs, strEPC, strRoute, strOnUs, strAmount, strTranslation, pstrOutputMICR)
		Return nStatus
		
	End Function
	
	''' <summary>
	''' Parses the current m_ampMICRInfo, which may hold the last engine result or edits made with
	''' setMICRData, into a freshly initialized structure. On a nonzero status it returns at once
	''' and leaves every output untouched. On success pszAll is the whole result line, and the other
	''' five outputs are the matching parsed fields.
	''' </summary>
	Public Function getMICRFields(ByRef pszAll As String, ByRef pszAccount As String, ByRef pszEPC As String, ByRef pszRoute As String, ByRef pszCheck As String, ByRef pszAmount As String) As Integer
		Dim ampMicrAlias As New ZalleFenAPI.ampMICRINFO
		Dim nStatus As Integer = 0
		ampMicrAlias.Initialize()
		nStatus = ZalleFenAPI.ampParseMicr(m_ampMICRInfo, ampMicrAlias)
		If (nStatus <> 0) Then
			getMICRFields = nStatus
			Exit Function
		End If
		
		pszAll = BytesToString(m_ampMICRInfo.resultchar)
		pszAccount = BytesToString(ampMicrAlias.account)
		pszEPC = BytesToString(ampMicrAlias.epc)
		pszRoute = BytesToString(ampMicrAlias.route)
		pszCheck = BytesToString(ampMicrAlias.check)
		pszAmount = BytesToString(ampMicrAlias.amount)
		getMICRFields = nStatus
		
	End Function
End Class
