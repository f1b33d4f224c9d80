' Wraps the MICR engine's verification calls in a class that keeps its state between calls.
' Callers store inputs through the amptpSet methods, call amptpRunVerify, then read results
' through the amptpGet methods. amptpRunVerify copies the member inputs into a tpControl structure
' and creates a scratch output image. It then passes the structure by reference to
' nTPFieldVerifyFilenameProt for the field modes, or to nTPVerifyFilenameProt for the MICR and IRD
' modes. The workers write strings, confidences, error counts and elapsed time back into that
' structure, and amptpRunVerify moves them into the m_nOp, m_strOp and m_fvOp members. Flags such
' as m_nIRDMode, m_nVerifyBestOK and m_lCropDist are read from members rather than passed, so they
' must be set before a worker runs.
Imports FenvoRo.ZalleFenAPI

''' <summary>
''' Holds one verification's inputs and outputs as protected members, so a derived class can read or
''' preset any of them between calls.
''' </summary>
Public Class ZalleFenVerify


    ''' <summary>
    ''' amptpRunVerify returns AMPTPERR_INVARG when the image source is not a work image or when the
    ''' input work image handle is zero.
    ''' </summary>
    Public Const AMPTPERR_POOLCREATE As Integer = 1
    Public Const AMPTPERR_INVARG As Integer = 2

    '  Verify modes
    Public Const VP_FIELDVERIFYMODE As Integer = 0
    ''' <summary>
    ''' Modes 0 and 1 go to the field-verify worker and modes 2 and 3 go to the MICR vote worker.
    ''' The IRD variants (1 and 3) set m_nIRDMode to 1, which makes the workers call the Ird engine
    ''' entry points. Only modes 0 to 3 have a case in amptpRunVerify.
    ''' </summary>
    Public Const VP_FIELDIRDVERIFYMODE As Integer = 1
    Public Const VP_MICRVERIFYMODE As Integer = 2
    Public Const VP_IRDVERIFYMODE As Integer = 3
    Public Const VP_NSFVERIFYMODE As Integer = 4
    Public Const VP_READMICRMODE As Integer = 5

    'verify image source
    Public Const VPSOURCE_FILE As Integer = 0
    ''' <summary>
    ''' amptpRunVerify accepts only VPSOURCE_WORKIMAGE. A file or buffer source is rejected with
    ''' AMPTPERR_INVARG before any member is changed.
    ''' </summary>
    Public Const VPSOURCE_BUFFER As Integer = 1
    Public Const VPSOURCE_WORKIMAGE As Integer = 2

    'VP control operations
    Public Const VPOP_INITIAL As Integer = 0
    ''' <summary>
    ''' Apart from VPOP_INITIAL, each operation is a distinct power of two, so several can be
    ''' combined with Or and tested with And. VPOP_INITIAL is stored in m_nLastOutputState at the
    ''' start of every run.
    ''' </summary>
    Public Const VPOP_CONTINUE As Integer = 1
    Public Const VPOP_WRITEDATA As Integer = 2
    Public Const VPOP_READDATA As Integer = 4
    Public Const VPOP_TERMINATE As Integer = 8
    Public Const VPOP_ERROREXIT As Integer = 16
    Public Const VPOP_GOODEXIT As Integer = 32
    Public Const VPOP_PROTOCOLERROR As Integer = 64
    Public Const VPOP_HOLDREADDATA As Integer = 128
    '
    '//  return values
    Public Const TPVUSERCANCEL As Integer = 1
    ''' <summary>
    ''' TPVFINALERROR is what nTPVerifyFilenameProt returns when its vote pass fails. amptpRunVerify
    ''' does not return that value itself; it returns the engine status the worker left in nAmpStat.
    ''' </summary>
    Public Const TPVNOMEMORY As Integer = 2
    Public Const TPVNOIMAGE As Integer = 3
    Public Const TPVIMAGEMETRICS1 As Integer = 4
    Public Const TPVROUTINGNONCHECK As Integer = 5
    Public Const TPVCREATEWORKIMG1 As Integer = 6
    Public Const TPVCREATEWORKIMG2 As Integer = 7
    Public Const TPVLOADIMAGE As Integer = 8
    Public Const TPVCREATEWORKIMG3 As Integer = 9
    Public Const TPVMICRPREP As Integer = 10
    Public Const TPVIMAGEFILTER As Integer = 11
    Public Const TPVTIMEOUT As Integer = 12
    Public Const TPVREADERROR As Integer = 13
    Public Const TPVFINALERROR As Integer = 14
    Public Const TPVFINALGOOD As Integer = 15
    Public Const TPVEXCEPTIONERROR As Integer = 16

    '  completion status in tpControl
    Public Const TSINITIAL As Integer = 0
    ''' <summary>
    ''' Both workers set nCompletionStatus to TSWORKING as they start.
    ''' </summary>
    Public Const TSWORKING As Integer = 1
    Public Const TSCOMPLETE As Integer = 2

    Protected Const MAXSTRING As Integer = 304
    ''' <summary>
    ''' nTPSetupMICRParam copies exactly CODEMAX entries from m_translator, which holds 17
    ''' characters, so the constant and the array length must change together.
    ''' </summary>
    Protected Const CODEMAX As Integer = 17

    'defines for image filtering
    Protected Const FILTERTYPEMIN As Integer = 200
    ''' <summary>
    ''' nTPDespeckleImage rejects any filter type outside 200 to 202 inclusive, returning status 47.
    ''' </summary>
    Protected Const FILTERTYPEMAX As Integer = 202

    ''' <summary>
    ''' Ends the one-line status text that both workers build in szMsg.
    ''' </summary>
    Protected Const CRLF As String = Chr(13) & Chr(10)

    '  Field sizes
    Protected Const RTLENGTH As Integer = 8
    ''' <summary>
    ''' The field-verify worker left-pads the on-us string to ACCLENGTH, the aux on-us string to
    ''' SNLENGTH and the amount to AMTLENGTH with zeros. Routing is passed unpadded.
    ''' </summary>
    Protected Const ACCLENGTH As Integer = 10
    Protected Const SNLENGTH As Integer = 15
    Protected Const AMTLENGTH As Integer = 10

    '     TP Thread status returns
    Protected Const TPCONTINUE As Integer = 0
    Protected Const TPDATAREADY As Integer = 1
    Protected Const TPERROREXIT As Integer = 2
    Protected Const TPOKDONE As Integer = 3
    Protected Const TPHOLDREADDATA As Integer = 4

    Protected Const MAXMICRLEN As Integer = 120

    ''' <summary>
    ''' Seeds nCounts1 in nTPVerifyFilenameProt. The seed is still in place when the first-pass and
    ''' second-pass results are compared.
    ''' </summary>
    Protected Const TOTALGOODINIT As Integer = -240

    '
    '***************************************************************************
    '
    '   Public Member Variables
    '
    '***************************************************************************
    '
    '
    '
    ' Globals for input parameters
    '
    Protected m_nLastOutputState As Integer = 0
    ''' <summary>
    ''' Set from the argument of amptpRunVerify. Both workers switch on it, and only the work-image
    ''' case does anything.
    ''' </summary>
    Protected m_nImageSource As Integer = 0
    Protected m_nVerifyMode As Integer = 0
    Protected m_nPoolSize As Integer = 1
    Protected m_nInputCount As Integer = 0
    Protected m_nTotalCount As Integer = 0
    Protected m_nGoodCount As Integer = 0
    ''' <summary>
    ''' Rows removed by the last nTPBottomCrop. Zero means no crop is pending, so nTPBottomUnCrop
    ''' does nothing.
    ''' </summary>
    Protected m_lCropDist As Integer = 0
    ''' <summary>
    ''' Copied from dwTime, which is measured in hundredths of a second (a value of 1234 means 12.34
    ''' seconds).
    ''' </summary>
    Protected m_nElapsedTime As Integer = 0
    Protected m_nThreadTime As Integer = 0
    Protected m_nCompleteThreads As Integer = 0
    Protected m_nWorkingThreads As Integer = 0
    ''' <summary>
    ''' Reset to 0 by every amptpRunVerify. nTPVerifyFilenameProt runs its extra first vote pass
    ''' only when this member is -1.
    ''' </summary>
    Protected m_nCombo As Integer = 0
    Protected m_nComboChars As Integer = 12
    Protected m_nNoRules As Integer = 0     '  number of rules
    'input parameters
    Protected m_nDo180 As Integer = 0           '//  Rotate 180 degrees?
    Protected m_nForceResolution As Integer = 0 '//  Force a specific resolution
    ''' <summary>
    ''' Used only when m_nForceResolution is nonzero. Otherwise the MICR parameters get -1 and the
    ''' prep parameters get 0.
    ''' </summary>
    Protected m_nResolution As Integer = 200    '//  Resolution value
    Protected m_nNoBlanks As Integer = 0        '//  No Blanks for read
    ''' <summary>
    ''' Passed to the engine as MinCon in the structure built by nTPSetupMICRParam.
    ''' </summary>
    Protected m_nMinConf As Integer = 80        '//  Minimum confidence for read
    Protected m_nDoRepair As Integer = 1        '//  Do microrepair on output
    Protected m_nDoImageRepair As Integer = 0        '//  Do image repair on output
    Protected m_nCode As Integer = 1            '//  Type of code line to read
    Protected m_nRules As Integer = 0           '//  amprules.h
    ''' <summary>
    ''' Given in seconds. nTPSetupMICRParam multiplies it by 100 and adds 0.5 for MaxTime, so the
    ''' default of 2.0 gives 200.5 before it is converted to the field's type.
    ''' </summary>
    Protected m_dblTimeout As Double = 2.0      '//  Timeout value
    ''' <summary>
    ''' Zero disables the bottom crop. Any other value is multiplied by the image's vertical
    ''' resolution to give the number of rows to hide during a vote.
    ''' </summary>
    Protected m_dblCropDistance As Double = 0.0 '//  Distance to crop before verification
    '
    '
    ' Protected Member Variables
    '
    '
    '//  for now we setup allowable input for background.
    Protected m_nCustomTrans As Integer = 0 '//  Using a customer translator table
    ''' <summary>
    ''' Copied entry by entry, as character codes, into the engine structure's translator. The
    ''' engine is told to use it only when m_nCustomTrans is nonzero.
    ''' </summary>
    Protected m_translator() As Char = {"0"c, _
                                        "1"c, _
                                        "2"c, _
                                        "3"c, _
                                        "4"c, _
                                        "5"c, _
                                        "6"c, _
                                        "7"c, _
                                        "8"c, _
                                        "9"c, _
                                        ":"c, _
                                        ";"c, _
                                        "<"c, _
                                        "="c, _
                                        " "c, _
                                        "@"c, _
                                        "g"c}

    Protected m_nRotate As Integer = 0
    ''' <summary>
    ''' nTPSetupMICRParam appends a backslash, if one is missing, and the name storage.dat to this
    ''' directory to form the engine's infile.
    ''' </summary>
    Protected m_strAppDirectory As String = "c:\Program Files\MelsaRia\Zallefen\bin\"
    Protected m_nMICRSubDir As Integer = 0
    Protected m_nInputPage As Integer = 1        '//  Multipage input
    Protected m_nVerifyRoutingSort As Integer = 0  '//  Verify routing vs sort Cash?
    ''' <summary>
    ''' When nonzero, nTPVerifyFilenameProt calls the Retry vote entry points; when zero, it calls
    ''' the Repair ones. Set by amptpSetVerifyRetry.
    ''' </summary>
    Protected m_nVerifyBestOK As Integer = 0       '//  Qualified OK correction
    ''' <summary>
    ''' When nonzero, the vote worker runs ampPrepMicr into its second image instead of a plain copy
    ''' of the input.
    ''' </summary>
    Protected m_nMICRImagePrep As Integer = 0
    ''' <summary>
    ''' Normalised to 0 or 1 as BlackEdges by nTPSetupMICRPrep.
    ''' </summary>
    Protected m_nBlackEdge As Integer = 0          '//  Black Edge detection
    Protected m_strInputFilename As String = ""       '//  Input filename
    Protected m_lpbyInputBuffer As IntPtr = 0          '//  Memory image input
    ''' <summary>
    ''' amptpRunVerify reads this handle, not m_lpbyInputBuffer. It must be nonzero, and it is also
    ''' the target when a MICR-mode result image is copied back.
    ''' </summary>
    Protected m_pWInput As IntPtr = 0         '//  Either pW must be loaded or szInputFilename or buffer
    Protected m_strAuxOnUs As String = ""
    ''' <summary>
    ''' The expected field strings are copied into the control structure. In the field modes,
    ''' routing, aux on-us and amount first pass through nNumericStringCopy.
    ''' </summary>
    Protected m_strEPC As String = ""
    Protected m_strRoute As String = ""
    Protected m_strOnUs As String = ""
    Protected m_strAmount As String = ""
    '
    Protected m_nFieldMinConf As Integer = 94       '//  Minimum confidence for a field
    Protected m_nFieldRouteMC As Integer = 94
    Protected m_nFieldAmountMC As Integer = 94
    Protected m_nFieldAccountMC As Integer = 94
    Protected m_nFieldCheckMC As Integer = 94
    ''' <summary>
    ''' After a run, these hold whatever the worker left in the per-field input minimums of the
    ''' control structure.
    ''' </summary>
    Protected m_nOpInputFieldAccountMC As Integer = 0
    Protected m_nOpInputFieldAmountMC As Integer = 0
    Protected m_nOpInputFieldCheckMC As Integer = 0
    Protected m_nOpInputFieldRouteMC As Integer = 0
    '
    Protected m_strSpareStringA As String = ""   '//  Spare string property
    Protected m_strSpareStringB As String = ""   '//  Spare string property
    Protected m_strOpSpareStringA As String = ""   '//  Spare string property
    Protected m_strOpSpareStringB As String = ""   '//  Spare string property
    '
    Protected m_nMICRRoutingSort As Integer = 0
    ''' <summary>
    ''' Passed to the engine as iFilter by nTPSetupMICRParam.
    ''' </summary>
    Protected m_nFilterEnable As Integer = 0
    Protected m_nMICROCRAEnable As Integer = 0
    Protected m_nMICROCRBEnable As Integer = 0
    Protected m_nMICROCRNumeric As Integer = 0
    ''' <summary>
    ''' When enabled, the type and threshold go to nTPDespeckleImage, which accepts types 200 to 202
    ''' and thresholds 0 to 9.
    ''' </summary>
    Protected m_nMICRFilterEnable As Integer = 0    '//  Enable image filtering
    Protected m_nMICRFilterType As Integer = 0      '//  Filter type
    Protected m_nMICRFilterThresh As Integer = 0    '//  Filter threshold
    ''' <summary>
    ''' Expected MICR line, copied into the control structure as strMICRInput.
    ''' </summary>
    Protected m_strMICRInput As String = ""
    Protected m_nMICRPrescale As Integer = 0
    Protected m_strNSFAppend As String = ""
    ''' <summary>
    ''' Overwritten by each mode case in amptpRunVerify. A value of 1 selects the Ird engine entry
    ''' points in both workers.
    ''' </summary>
    Protected m_nIRDMode As Integer = 0
    '//  for virtual cash letter support
    Protected m_nCashLetter As Integer = 0
    Protected m_nBundle As Integer = 0
    Protected m_nItem As Integer = 0
    '//
    '//  for arbitrary blobs
    Protected m_nBlobOffset As Integer = 0
    Protected m_nBlobLength As Integer = 0
    '//
    '//  for arbitrary back blobs
    Protected m_nBlobBackOffset As Integer = 0
    Protected m_nBlobBackLength As Integer = 0
    '
    ' Status
    '
    Protected m_nActiveThreads As Integer = 0
    ''' <summary>
    ''' After a run, m_nThreadStatus holds the control structure's nStat, and m_nOpStatus holds
    ''' nAmpStat, which is also the return value of amptpRunVerify.
    ''' </summary>
    Protected m_nThreadStatus As Integer = 0
    Protected m_nOpStatus As Integer = 0
    '
    ' Output Values
    '
    Protected m_nOpMinTotalConf As Integer = 0   '//  Minimum confidence for a string
    Protected m_nOpFieldMinConf As Integer = 0       '//  Minimum confidence for a field
    Protected m_nOpFieldRouteMC As Integer = 0
    Protected m_nOpFieldAmountMC As Integer = 0
    Protected m_nOpFieldAccountMC As Integer = 0
    Protected m_nOpFieldCheckMC As Integer = 0
    ''' <summary>
    ''' Set to 1 by the field worker when the engine's resulting minimum confidence is not below the
    ''' requested minimum.
    ''' </summary>
    Protected m_nOpAllVerify As Integer = 0       '//  Verify result: 1 for all verified
    ''' <summary>
    ''' amptpRunVerify takes the control structure's page from this member, not from m_nInputPage.
    ''' </summary>
    Protected m_nOpInputPage As Integer = 1         '//  Multipage input
    Protected m_nOpCount As Integer = 0
    Protected m_nOpCashLetter As Integer = 0
    '
    ' Virtual cash letter support
    Protected m_nOpBundle As Integer = 0
    Protected m_nOpItem As Integer = 0
    Protected m_nOpBlobOffset As Integer = 0
    Protected m_nOpBlobLength As Integer = 0
    Protected m_nOpBlobBackOffset As Integer = 0
    Protected m_nOpBlobBackLength As Integer = 0

    Protected m_pWOpOutput As IntPtr = 0        '//  Created by ZALLEFEN.  Passed back to
    Protected m_nOpEngineLevel As Integer = 0     '//  User.  Don't free it!
    ''' <summary>
    ''' The three input info structures are handed to the engine through the control structure. The
    ''' three m_fvOp structures receive what the worker put back.
    ''' </summary>
    Protected m_fvInfo As ampMICRINFO
    Protected m_fvHInfo As ampMICRINFO
    Protected m_fvRInfo As ampMICRINFO
    Protected m_fvOpInfo As ampMICRINFO
    Protected m_fvOpHInfo As ampMICRINFO
    Protected m_fvOpRInfo As ampMICRINFO
    Protected m_strOpInputFilename As String = ""
    Protected m_strOpFilename As String = ""
    Protected m_strOpDetail As String = ""
    Protected m_strOpAuxOnUs As String = ""
    Protected m_strOpEPC As String = ""
    Protected m_strOpRouting As String = ""
    Protected m_strOpOnUs As String = ""
    Protected m_strOpAmount As String = ""
    Protected m_strOpMICRResults As String = ""
    Protected m_strOpCodes As String = ""
    Protected m_strItemSeqNumber As String = ""
    ''' <summary>
    ''' Copied from the worker after each run. Together with m_nDoImageUpdate, they decide whether a
    ''' MICR-mode output image is copied back onto the input.
    ''' </summary>
    Protected m_nCatErrors As Integer = 0
    Protected m_nMinorErrors As Integer = 0
    Protected m_nDoImageUpdate As Integer = 0

    ''' <summary>
    ''' Carries one item's inputs into a worker and its results back out. The workers take it ByRef,
    ''' so their writes reach amptpRunVerify.
    ''' </summary>
    Public Structure tpControl
        Dim ampMI As ampMICRINFO            '//  amperror in Microinfo
        Dim fvInfo As ampMICRINFO
        Dim fvHInfo As ampMICRINFO
        Dim fvRInfo As ampMICRINFO
        Dim pW As IntPtr                    '//  if pW is null then load lpbyBuffer
        Dim pWOutput As IntPtr              '//  Location to put the output image
        Dim strMOC As String                '//  Operator corrected condition code
        Dim strCMP As String                '//  Compressed data for final output
        Dim strInputFilename As String      '//  Input file to open, include path if necessary
        Dim strImageFile As String
        '
        Dim strMICRResults As String
        Dim strMICRInput As String
        Dim strNSFAppend As String
        Dim strSpareStringA As String       '//  Spare string property
        Dim strSpareStringB As String       '//  Spare string property
        Dim strAuxOnUs As String
        Dim strEPC As String
        Dim strRouting As String
        Dim strOnUs As String
        Dim strAmount As String
        Dim strItemSeqNumber As String
        Dim nCashLetter As Integer
        Dim nBundle As Integer
        Dim nItem As Integer
        Dim nBlobOffset As Integer
        Dim nBlobLength As Integer
        '
        Dim nBlobBackOffset As Integer
        Dim nBlobBackLength As Integer
        Dim nCatErrors As Integer
        Dim nMinorErrors As Integer

        Dim nMinConfidenceInput As Integer
        Dim nMinTotalConfidence As Integer
        Dim nFieldRouteMinConf As Integer
        Dim nFieldAmountMinConf As Integer
        Dim nFieldAccountMinConf As Integer
        Dim nFieldCheckMinConf As Integer
        Dim nOpFieldRouteMC As Integer
        Dim nOpFieldAmountMC As Integer
        Dim nOpFieldAccountMC As Integer
        Dim nOpFieldCheckMC As Integer
        Dim nOpAllVerify As Integer
        Dim lpbyBuffer As IntPtr        '//  Can be input or output image buffer
        Dim nImageCount As Integer
        Dim nIRDMode As Integer         '//  36cr
        Dim nPage As Integer            '//  multipage tiff file
        '//
        '//  Data Returned to the Main Thread
        Dim nStat As Integer               '//  return value from enginge
        Dim nAmpStat As Integer          '//  First processed error
        Dim nThreadNumber As Integer
        Dim nCompletionStatus As Integer
        Dim dwTime As Integer
        Dim dwThreadTime As Integer
        Dim nOpEngineLevel As Integer


        ''' <summary>
        ''' amptpRunVerify calls this before ZeroMemory on a new structure. It applies Initialize to
        ''' each of the four info structures.
        ''' </summary>
        Public Sub Initialize()
            ampMI.Initialize()
            fvInfo.Initialize()
            fvHInfo.Initialize()
            fvRInfo.Initialize()
        End Sub

        ''' <summary>
        ''' Resets every member. Strings become empty rather than Nothing, so the workers' later
        ''' Length and Split calls on them do not throw when a caller never set a value.
        ''' </summary>
        Public Sub ZeroMemory()
            ampMI.ZeroMemory()
            fvInfo.ZeroMemory()
            fvHInfo.ZeroMemory()
            fvRInfo.ZeroMemory()
            pW = IntPtr.Zero                            '//  if pW is null then load lpbyBuffer
            pWOutput = IntPtr.Zero                      '//  Location to put the output image
            strMOC = ""
            strCMP = ""                                 '//  Compressed data for final output
            strInputFilename = ""      '//  Input file to open, include path if necessary
            strImageFile = ""
            '
            strMICRResults = ""
            strMICRInput = ""
            strNSFAppend = ""
            strSpareStringA = ""       '//  Spare string property
            strSpareStringB = ""       '//  Spare string property
            strAuxOnUs = ""
            strEPC = ""
            strRouting = ""
            strOnUs = ""
            strAmount = ""
            strItemSeqNumber = ""
            nCashLetter = 0
            nBundle = 0
            nItem = 0
            nBlobOffset = 0
            nBlobLength = 0
            '
            nBlobBackOffset = 0
            nBlobBackLength = 0
            nCatErrors = 0
            nMinorErrors = 0
            nMinConfidenceInput = 0
            nMinTotalConfidence = 0
            nFieldRouteMinConf = 0
            nFieldAmountMinConf = 0
            nFieldAccountMinConf = 0
            nFieldCheckMinConf = 0
            nOpFieldRouteMC = 0
            nOpFieldAmountMC = 0
            nOpFieldAccountMC = 0
            nOpFieldCheckMC = 0
            nOpAllVerify = 0
            lpbyBuffer = IntPtr.Zero        '//  Can be input or output image buffer
            nImageCount = 0
            nIRDMode = 0         '//  36cr
            nPage = 0           '//  Multipage tiff file
            '//
            '//  Data Returned to the Main Thread
            nStat = 0                '//  Return value from enginge
            nAmpStat = 0          '//  First processed error
            nThreadNumber = 0
            nCompletionStatus = 0
            dwTime = 0
            dwThreadTime = 0
            nOpEngineLevel = 0
        End Sub
    End Structure


    ''' <summary>
    ''' Read only when nTPSetupMICRParam builds the engine structure, so a change takes effect on
    ''' the next run.
    ''' </summary>
    Public Sub amptpSetAppDirectory(ByVal pstrAppDirectory As String)
        m_strAppDirectory = pstrAppDirectory
    End Sub
    ''' <summary>
    ''' Any nonzero value switches the vote worker from the Repair entry points to the Retry ones.
    ''' </summary>
    Public Sub amptpSetVerifyRetry(ByVal nVerifyRetry As Integer)
        m_nVerifyBestOK = nVerifyRetry
    End Sub

    Public Sub amptpSetInputFilename(ByVal pstrInputFilename As String)
        m_strInputFilename = pstrInputFilename
    End Sub

    ''' <summary>
    ''' This handle is what the vote or field verify actually reads, and it is also the copy target
    ''' when m_nDoImageUpdate is positive.
    ''' </summary>
    Public Sub amptpSetInputWorkImage(ByVal pWInput As IntPtr)
        m_pWInput = pWInput
    End Sub

    Public Sub amptpSetVerifyFieldMinConfidence(ByVal nFieldMinConf As Integer)
        m_nFieldMinConf = nFieldMinConf
    End Sub

    ''' <summary>
    ''' A positive value lets amptpRunVerify copy a clean MICR or IRD result image back over the
    ''' input work image.
    ''' </summary>
    Public Sub amptpSetVerifyImageUpdate(ByVal nDoImageUpdate As Integer)
        m_nDoImageUpdate = nDoImageUpdate
    End Sub
    ''' <summary>
    ''' The per-field minimums go into the field verifier's fvInfo. They have no effect on the MICR
    ''' vote modes.
    ''' </summary>
    Public Sub amptpSetVerifyCheckMinConfidence(ByVal nFieldMinConf As Integer)
        m_nFieldCheckMC = nFieldMinConf
    End Sub

    Public Sub amptpSetVerifyRouteMinConfidence(ByVal nFieldMinConf As Integer)
        m_nFieldRouteMC = nFieldMinConf
    End Sub

    Public Sub amptpSetVerifyAccountMinConfidence(ByVal nFieldMinConf As Integer)
        m_nFieldAccountMC = nFieldMinConf
    End Sub

    Public Sub amptpSetVerifyAmountMinConfidence(ByVal nFieldMinConf As Integer)
        m_nFieldAmountMC = nFieldMinConf
    End Sub


    ''' <summary>
    ''' Copied into strItemSeqNumber of the control structure at the start of every run.
    ''' </summary>
    Public Sub amptpSetVerifyItemSeqNumber(ByVal pstrItem As String)
        m_strItemSeqNumber = pstrItem
    End Sub

    ''' <summary>
    ''' This structure, and the hardware and read structures set below, are the ones the workers
    ''' actually pass to the engine calls.
    ''' </summary>
    Public Sub amptpSetVerifyInfoStructure(ByRef pampInfo As ampMICRINFO)
        m_fvInfo = pampInfo
    End Sub

    Public Sub amptpSetVerifyHardwareInfoStructure(ByRef pampInfo As ampMICRINFO)
        m_fvHInfo = pampInfo
    End Sub

    Public Sub amptpSetVerifyReadInfoStructure(ByRef pampInfo As ampMICRINFO)
        m_fvRInfo = pampInfo
    End Sub

    ''' <summary>
    ''' In the field modes this is the engine's resulting minimum confidence; the MICR modes leave
    ''' it 0.
    ''' </summary>
    Public Function amptpGetVerifyOpTotalConfidence() As Integer
        Return m_nOpMinTotalConf
    End Function


    ''' <summary>
    ''' The four field confidences come from the field verifier's fvOutput. The MICR modes set all
    ''' of them to 0.
    ''' </summary>
    Public Function amptpGetVerifyOpCheckFieldConfidence() As Integer
        Return m_nOpFieldCheckMC
    End Function

    Public Function amptpGetVerifyOpRouteFieldConfidence() As Integer
        Return m_nOpFieldRouteMC
    End Function

    Public Function amptpGetVerifyOpAccountFieldConfidence() As Integer
        Return m_nOpFieldAccountMC
    End Function

    Public Function amptpGetVerifyOpAmountFieldConfidence() As Integer
        Return m_nOpFieldAmountMC
    End Function

    ''' <summary>
    ''' Engine level reported by the field verifier. The MICR modes report 0.
    ''' </summary>
    Public Sub amptpGetVerifyOpEngineLevel(ByRef pnEngineLevel As Integer)
        pnEngineLevel = m_nOpEngineLevel
    End Sub

    ''' <summary>
    ''' Returns the structures the worker placed back in the control structure after the engine
    ''' call.
    ''' </summary>
    Public Sub amptpGetVerifyOpInfoStructure(ByRef pampInfo As ampMICRINFO)
        pampInfo = m_fvOpInfo
    End Sub

    Public Sub amptpGetVerifyOpHardwareInfoStructure(ByRef pampInfo As ampMICRINFO)
        pampInfo = m_fvOpHInfo
    End Sub

    Public Sub amptpGetVerifyOpReadInfoStructure(ByRef pampInfo As ampMICRINFO)
        pampInfo = m_fvOpRInfo
    End Sub
    '/* ************************************************************/
    '///  \brief   Verify MICR data
    '///
    '///  \param nVerifyMode - VP modes
    '///  \param nImageSource - VPSOURCE modes
    '///
    '///  \return   Returns an integer.  Zero for success, ZalleFen error code for failure.
    '/****************************************************************/
    Public Function amptpRunVerify(ByVal nVerifyMode As Integer, ByVal nImageSource As Integer) As Integer

        ' Out parameters of ampGetFileVersion.
        Dim nMinC As Integer
        Dim nFieldMinConfidence As Integer = -1
        Dim nMinTC As Integer
        Dim nField1 As Integer
        Dim nField2 As Integer
        Dim nError As Integer = 0
        Dim strVersion As String = ""
        Dim pW As IntPtr
        Dim pWO As IntPtr
        Dim nInputPage As Integer
        Dim nTemp As Integer
        Dim nFirstError As Integer = 0
        Dim nReturnStat As Integer
        ' Built fresh on every call, so nothing from an earlier run leaks into the workers except
        ' what is in members.
        Dim schVerifyControl As New tpControl
        '
        '  Worker thread globals
        '
        nInputPage = 1
        ' Starting pW and pWO at zero keeps the final ampFreeImage from running when no mode case
        ' created a scratch image.
        pW = 0
        pWO = 0
        nError = 0
        '/*
        ' * Simple error check on inputs
        ' */

        If (nImageSource <> VPSOURCE_WORKIMAGE) Then
            ' This check runs before any member is reset, so a rejected call leaves the previous
            ' results readable.
            Return AMPTPERR_INVARG
        End If
        '
        ' Check version
        '
        nError = ampGetFileVersion(strVersion, nMinC, nFieldMinConfidence, nField1, nField2)

        ' The version call acts as a gate: a nonzero status returns before members are reset. Its
        ' outputs are not used later; nFieldMinConfidence is overwritten.
        If (nError <> 0) Then
            Return nError
        End If

        ' Counters and state are reset only after the version gate passes.
        m_nImageSource = nImageSource
        m_nVerifyMode = nVerifyMode
        m_nLastOutputState = VPOP_INITIAL
        m_nInputCount = 0
        m_nGoodCount = 0
        m_nTotalCount = 0
        m_nActiveThreads = 0
        m_nCompleteThreads = 0
        m_nWorkingThreads = 0
        m_nCombo = 0
        '
        '
        schVerifyControl.Initialize()
        ' ZeroMemory runs after Initialize, so every string and handle in the structure starts
        ' empty or zero.
        schVerifyControl.ZeroMemory()
        ' Initialize the Info structures

        schVerifyControl.nCompletionStatus = 0
        ' Inputs flow from members into the structure here, and the workers read only the
        ' structure for them.
        schVerifyControl.strMICRInput = m_strMICRInput
        schVerifyControl.strNSFAppend = m_strNSFAppend
        schVerifyControl.strInputFilename = m_strInputFilename
        schVerifyControl.strItemSeqNumber = m_strItemSeqNumber
        schVerifyControl.strEPC = m_strEPC
        schVerifyControl.nOpEngineLevel = 0

        ' The field modes pass routing, aux on-us and amount through nNumericStringCopy, while
        ' on-us is copied as is. The MICR modes copy all four unchanged.
        If ((m_nVerifyMode = VP_FIELDVERIFYMODE) Or (m_nVerifyMode = VP_FIELDIRDVERIFYMODE)) Then

            nNumericStringCopy(m_strRoute, schVerifyControl.strRouting)

            schVerifyControl.strOnUs = m_strOnUs

            nNumericStringCopy(m_strAuxOnUs, schVerifyControl.strAuxOnUs)

            nNumericStringCopy(m_strAmount, schVerifyControl.strAmount)

        Else
            ' Used for the MICR and IRD vote modes.
            schVerifyControl.strRouting = m_strRoute
            schVerifyControl.strOnUs = m_strOnUs
            schVerifyControl.strAuxOnUs = m_strAuxOnUs
            schVerifyControl.strAmount = m_strAmount
        End If
        schVerifyControl.nCashLetter = m_nCashLetter
        schVerifyControl.nBundle = m_nBundle
        schVerifyControl.nItem = m_nItem
        schVerifyControl.nBlobOffset = m_nBlobOffset
        schVerifyControl.nBlobLength = m_nBlobLength
        schVerifyControl.nBlobBackOffset = m_nBlobBackOffset
        schVerifyControl.nBlobBackLength = m_nBlobBackLength
        ' The page number comes from m_nOpInputPage.
        schVerifyControl.nPage = m_nOpInputPage

        ' A zero input handle fails with AMPTPERR_INVARG. The run counters above have already been
        ' reset by this point.
        Select Case m_nImageSource
            Case VPSOURCE_WORKIMAGE
                schVerifyControl.pW = m_pWInput
                schVerifyControl.lpbyBuffer = Nothing
                If (m_pWInput = IntPtr.Zero) Then
                    Return AMPTPERR_INVARG
                End If
                '
        End Select
        schVerifyControl.strNSFAppend = m_strNSFAppend
        schVerifyControl.strMOC = ""
        schVerifyControl.strCMP = ""
        schVerifyControl.strMICRResults = ""
        ' The workers read m_nIRDMode, which the mode cases below set, rather than this copy.
        schVerifyControl.nIRDMode = m_nIRDMode
        schVerifyControl.nThreadNumber = 0

        ' The overall and per-field minimum confidences travel in the structure. The field worker
        ' reads them, and amptpRunVerify copies them back out afterwards.
        schVerifyControl.nMinConfidenceInput = m_nFieldMinConf
        schVerifyControl.nFieldAccountMinConf = m_nFieldAccountMC
        schVerifyControl.nFieldRouteMinConf = m_nFieldRouteMC
        schVerifyControl.nFieldCheckMinConf = m_nFieldCheckMC
        schVerifyControl.nFieldAmountMinConf = m_nFieldAmountMC

        schVerifyControl.strSpareStringA = m_strSpareStringA
        schVerifyControl.strSpareStringB = m_strSpareStringB

        ' The caller's three info structures, set through the amptpSet methods, are handed to the
        ' worker.
        schVerifyControl.fvInfo = m_fvInfo
        schVerifyControl.fvRInfo = m_fvRInfo
        schVerifyControl.fvHInfo = m_fvHInfo
        ' Each mode creates an empty scratch output image, stores it as pWOutput, sets m_nIRDMode,
        ' then calls its worker. If the image cannot be created, the engine status is returned
        ' directly and no worker runs.
        Select Case nVerifyMode

            Case VP_FIELDVERIFYMODE

                ' Field verify without IRD uses ampFieldVerify.
                m_nIRDMode = 0

                '

                nError = ampCreateWorkImage(pWO, 0, 0)

                If (nError <> 0) Then
                    Return nError
                End If

                schVerifyControl.pWOutput = pWO

                ' nError receives the worker's return value, but the caller gets nAmpStat from the
                ' structure below.
                nError = nTPFieldVerifyFilenameProt(schVerifyControl)

            Case VP_FIELDIRDVERIFYMODE

                ' Field verify with IRD uses ampFieldVerifyIrd.
                m_nIRDMode = 1
                nError = ampCreateWorkImage(pWO, 0, 0)

                If (nError <> 0) Then
                    Return nError
                End If

                schVerifyControl.pWOutput = pWO

                nError = nTPFieldVerifyFilenameProt(schVerifyControl)

            Case VP_MICRVERIFYMODE

                nError = ampCreateWorkImage(pWO, 0, 0)

                If (nError <> 0) Then
                    Return nError
                End If
                schVerifyControl.pWOutput = pWO
                ' Set after the scratch image is created but before the call, because
                ' nTPVerifyFilenameProt reads this member to pick MICR or Ird voting.
                m_nIRDMode = 0

                nError = nTPVerifyFilenameProt(schVerifyControl)

            Case VP_IRDVERIFYMODE


                nError = ampCreateWorkImage(pWO, 0, 0)
                If (nError <> 0) Then
                    Return nError
                End If
                schVerifyControl.pWOutput = pWO
                ' IRD vote mode: the same worker as MICR mode, switched to the Ird entry points by
                ' this flag.
                m_nIRDMode = 1
                nError = nTPVerifyFilenameProt(schVerifyControl)

        End Select
        '
        m_nCatErrors = schVerifyControl.nCatErrors
        m_nMinorErrors = schVerifyControl.nMinorErrors
        ' The vote output image is copied back over the caller's input only when all of these
        ' hold: a MICR or IRD mode, engine status 0, zero catastrophic and zero minor errors,
        ' image update enabled, and both handles nonzero. This must happen before pWO, the same
        ' handle as pWOutput, is freed below.
        If (((nVerifyMode = VP_MICRVERIFYMODE) Or (nVerifyMode = VP_IRDVERIFYMODE)) And (schVerifyControl.nAmpStat = 0) And (m_nCatErrors = 0) And (m_nMinorErrors = 0) And (m_nDoImageUpdate > 0) And (schVerifyControl.pWOutput <> IntPtr.Zero) And (m_pWInput <> IntPtr.Zero)) Then
            nTemp = ampCopyImage(schVerifyControl.pWOutput, m_pWInput)
        End If

        ' Whatever the field worker left in the input confidences becomes the reported input
        ' minimums.
        nFieldMinConfidence = schVerifyControl.nMinConfidenceInput

        m_nOpFieldMinConf = nFieldMinConfidence
        m_nOpInputFieldAccountMC = schVerifyControl.nFieldAccountMinConf
        m_nOpInputFieldAmountMC = schVerifyControl.nFieldAmountMinConf
        m_nOpInputFieldCheckMC = schVerifyControl.nFieldCheckMinConf
        m_nOpInputFieldRouteMC = schVerifyControl.nFieldRouteMinConf
        ' The field worker sets this to its final nMinConf. The MICR worker sets it to 0.
        nMinTC = schVerifyControl.nMinTotalConfidence
        m_nOpMinTotalConf = nMinTC
        m_nOpFieldRouteMC = schVerifyControl.nOpFieldRouteMC
        m_nOpFieldAmountMC = schVerifyControl.nOpFieldAmountMC
        m_nOpFieldAccountMC = schVerifyControl.nOpFieldAccountMC
        m_nOpFieldCheckMC = schVerifyControl.nOpFieldCheckMC

        '
        m_nElapsedTime = schVerifyControl.dwTime
        ' dwTime is in hundredths of a second, measured from the worker's start.
        m_nThreadTime = schVerifyControl.dwThreadTime

        '//
        '//  Clean up allocated and used resources
        '//
        Select Case m_nImageSource

            Case VPSOURCE_WORKIMAGE
                ' m_pWOpOutput receives the input handle pW, not the scratch output image.
                m_pWOpOutput = schVerifyControl.pW
        End Select

        '
        If pWO <> IntPtr.Zero Then
            ' The scratch output is always freed here, so pWOutput in the control structure must
            ' not be used after this line.
            ampFreeImage(pWO)
            pWO = 0
        End If
        m_nOpEngineLevel = schVerifyControl.nOpEngineLevel
        ' The engine-updated structures become readable through amptpGetVerifyOpInfoStructure and
        ' the two related getters.
        m_fvOpInfo = schVerifyControl.fvInfo
        m_fvOpRInfo = schVerifyControl.fvRInfo
        m_fvOpHInfo = schVerifyControl.fvHInfo
        nReturnStat = schVerifyControl.nStat
        m_nThreadStatus = nReturnStat
        nFirstError = schVerifyControl.nAmpStat
        m_nOpStatus = nFirstError
        ' Returns the engine status from nAmpStat. For example, a failed vote makes the worker
        ' return TPVFINALERROR (14), but the caller receives the engine's own code.
        Return nFirstError
    End Function
    '*************************************************************************
    '***
    '***    nTPVerifyFilenameProt( PTPCONTROL pmtCtrl )
    '***
    '*************************************************************************
    Public Function nTPVerifyFilenameProt(ByRef pmtCtrl As tpControl) As Integer

        ' ampMI, ampMIHARDWARE and ampMIREADINFO feed the main vote pass. ampI, ampIHARDWARE and
        ' ampIREADINFO feed the optional first pass on the unprepared image.
        Dim ampMI As ampMICRINFO
        Dim ampMIHARDWARE As ampMICRINFO
        Dim ampMIREADINFO As ampMICRINFO
        Dim ampI As ampMICRINFO
        Dim ampIHARDWARE As ampMICRINFO
        Dim ampIREADINFO As ampMICRINFO
        Dim ampPI As ampPrepInfo
        Dim nCounts1 As Integer
        Dim nTChars As Integer
        Dim nOK1Errors As Integer
        Dim nOK2Errors As Integer
        Dim nTemp As Integer
        Dim nError As Integer
        Dim nIndex As Integer
        Dim nReturnStat As Integer
        Dim nCatastrophicErrors As Integer
        Dim nMinorErrors As Integer
        Dim nInputPage As Integer
        Dim pWOutput As IntPtr
        Dim pWImage As IntPtr
        Dim pW2Image As IntPtr
        Dim szMsg As String = ""
        Dim szInputFilename As String = ""
        Dim szMICRInput As String = ""
        Dim szTemp As String = ""
        Dim chResults As Byte
        ' Times
        Dim dwEndTime As Long
        Dim dwCurrentTime As Long
        Dim dwStartTime As Long
        Dim dblElapsedTime As Double
        ' String tokenizer variables
        Dim dt As DateTime
        Dim szToken As String = ""
        Dim words() As String

        ' Initialize is applied to all six structures, although each is replaced by a structure
        ' from pmtCtrl before any vote call.
        ampMI.Initialize()
        ampMIHARDWARE.Initialize()
        ampMIREADINFO.Initialize()
        ampI.Initialize()
        ampIHARDWARE.Initialize()
        ampIREADINFO.Initialize()

        dt = DateTime.UtcNow()
        ' Converts UTC now to hundredths of a second since the Unix epoch. For example, 1,000 ms
        ' becomes 100, rounded into a Long. Each exit path subtracts this start value to fill
        ' dwTime.
        dwStartTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
        '//
        pmtCtrl.nCompletionStatus = TSWORKING
        nCatastrophicErrors = 0      '//  Catastrophic error count
        nMinorErrors = 0             '//  Minor error count
        pmtCtrl.nCatErrors = nCatastrophicErrors
        pmtCtrl.nMinorErrors = nMinorErrors
        szInputFilename = pmtCtrl.strInputFilename
        szMICRInput = pmtCtrl.strMICRInput
        pW2Image = IntPtr.Zero
        pWImage = IntPtr.Zero

        ' Takes the text after the last forward slash as the image file name. For example,
        ' "in/a/b.tif" gives "b.tif", while a name with no forward slash is kept whole.
        words = szInputFilename.Split("/"c)
        szTemp = words(words.Length - 1)
        pmtCtrl.strImageFile = szTemp

        nInputPage = pmtCtrl.nPage

        Select Case m_nImageSource

            Case VPSOURCE_WORKIMAGE
                ' A zero handle sets nAmpStat to 1 and returns 1. Nothing has been allocated yet,
                ' so there is nothing to free.
                pWImage = pmtCtrl.pW
                If (pmtCtrl.pW = IntPtr.Zero) Then

                    dt = DateTime.UtcNow()
                    dwCurrentTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
                    dwEndTime = dwCurrentTime - dwStartTime
                    pmtCtrl.dwTime = dwEndTime
                    pmtCtrl.nAmpStat = 1
                    Return 1

                End If
                '
        End Select

        ' The vote calls write their output image into this handle, which is the scratch image
        ' created by amptpRunVerify.
        pWOutput = pmtCtrl.pWOutput
        If (nError <> 0) Then


            dt = DateTime.UtcNow()
            dwCurrentTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
            dwEndTime = dwCurrentTime - dwStartTime
            pmtCtrl.dwTime = dwEndTime
            Select Case m_nImageSource

                Case VPSOURCE_WORKIMAGE
            End Select

            pmtCtrl.nAmpStat = nError

            Return (nError)
        End If

        ' A second work image receives the prepared or copied input. Image prep and despeckling
        ' then work on it rather than on the caller's image.
        nError = ampCreateWorkImage(pW2Image, 0, 0)

        ' This failure needs no free, since pW2Image is the only allocation and it was not
        ' created.
        If (nError <> 0) Then

            dt = DateTime.UtcNow()
            dwCurrentTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
            dwEndTime = dwCurrentTime - dwStartTime
            pmtCtrl.dwTime = dwEndTime
            Select Case m_nImageSource

                Case VPSOURCE_WORKIMAGE

            End Select

            pmtCtrl.nAmpStat = nError
            Return (nError)
        End If

        ' nOK2Errors = 1 means no first-pass result has been accepted. It stays 1 unless the first
        ' pass below runs and is clean, so the prepared-image pass runs by default.
        nOK2Errors = 1
        nCounts1 = TOTALGOODINIT

        ' The first pass votes directly on the input image, inside a temporary bottom crop, using
        ' the caller's three info structures.
        If (m_nCombo = -1) Then

            nTPSetupMICRParam(ampI)

            ampIREADINFO = ampI
            ampIHARDWARE = ampI

            StringToBytes(szMICRInput, ampIHARDWARE.resultchar)

            ampIHARDWARE.lastchar = szMICRInput.Length

            ampI = pmtCtrl.fvInfo

            ampIHARDWARE = pmtCtrl.fvHInfo

            ampIREADINFO = pmtCtrl.fvRInfo
            '
            nTPBottomCrop(pWImage)
            ' Four entry points are possible: m_nIRDMode picks MICR or Ird voting, and
            ' m_nVerifyBestOK picks Retry or Repair.
            If (m_nIRDMode <> 1) Then
                If (m_nVerifyBestOK <> 0) Then
                    nError = ampVoteMICRRetry(pWImage, pWOutput, ampI, ampIHARDWARE, ampIREADINFO)
                Else
                    nError = ampVoteMICRRepair(pWImage, pWOutput, ampI, ampIHARDWARE, ampIREADINFO)
                End If

            Else
                If (m_nVerifyBestOK <> 0) Then
                    nError = ampVoteIrdRetry(pWImage, pWOutput, ampI, ampIHARDWARE, ampIREADINFO)
                Else
                    nError = ampVoteIrdRepair(pWImage, pWOutput, ampI, ampIHARDWARE, ampIREADINFO)
                End If
            End If
            ' Restores the input image's height right after the vote, so the caller's image leaves
            ' with its original metrics.
            nTPBottomUnCrop(pWImage)
            '
            If (nError = 0) Then
                ' lastchar is clamped to the buffer before the terminator is written. For example,
                ' with an 80-byte resultchar, a lastchar of 95 or -1 becomes 79.
                nTChars = ampIREADINFO.lastchar
                If ((nTChars < 0) Or (nTChars >= ampIREADINFO.resultchar.Length)) Then
                    nTChars = ampIREADINFO.resultchar.Length - 1
                End If
                ampIREADINFO.resultchar(nTChars) = 0
                nIndex = 0
                nReturnStat = 0

                ' Counts characters whose percent code is 1, 5 or 2. If every one of the nTChars
                ' characters qualifies, the first pass is accepted and prep and the second vote
                ' are skipped. An empty read (nTChars = 0) also qualifies, since 0 equals 0.
                While (nIndex <= (nTChars - 1))
                    If ((ampIREADINFO.percent(nIndex) = 1) Or (ampIREADINFO.percent(nIndex) = 5) Or (ampIREADINFO.percent(nIndex) = 2)) Then
                        nReturnStat += 1
                    End If
                    nIndex += 1

                End While

                If (nTChars = nReturnStat) Then nOK2Errors = 0

            End If
        End If
        '
        If (nOK2Errors = 0) Then

            ' The accepted first-pass structures become the final ones, and nError is cleared for
            ' the common tail below.
            ampMI = ampI
            ampMIHARDWARE = ampIHARDWARE
            ampMIREADINFO = ampIREADINFO
            nError = 0
            '
        Else
            '/*
            ' * Image preparation
            ' */
            If (m_nMICRImagePrep <> 0) Then
                ' With prep enabled, ampPrepMicr writes the prepared image into pW2Image. Without
                ' it, the input is simply copied there.
                nTPSetupMICRPrep(ampPI)
                '


                nError = ampPrepMicr(pWImage, pW2Image, ampPI)

            Else
                nError = ampCopyImage(pWImage, pW2Image)
            End If

            ' A prep or copy failure frees pW2Image, records the elapsed time, and returns the
            ' engine status, which is also stored in nAmpStat.
            If (nError <> 0) Then
                ampFreeImage(pW2Image)
                pW2Image = 0
                dt = DateTime.UtcNow()
                dwCurrentTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
                dwEndTime = dwCurrentTime - dwStartTime
                pmtCtrl.dwTime = dwEndTime

                Select Case m_nImageSource

                    Case VPSOURCE_WORKIMAGE
                End Select

                pmtCtrl.nAmpStat = nError
                Return nError
            End If

            ' Despeckle errors, including the 3, 47 and 29 statuses from nTPDespeckleImage, end
            ' the worker the same way as a prep failure.
            If (m_nMICRFilterEnable <> 0) Then
                nError = nTPDespeckleImage(pW2Image, m_nMICRFilterType, m_nMICRFilterThresh)
                If (nError <> 0) Then

                    ampFreeImage(pW2Image)
                    pW2Image = 0

                    dt = DateTime.UtcNow()
                    dwCurrentTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
                    dwEndTime = dwCurrentTime - dwStartTime
                    pmtCtrl.dwTime = dwEndTime

                    Select Case m_nImageSource


                        Case VPSOURCE_WORKIMAGE
                    End Select

                    pmtCtrl.nAmpStat = nError
                    Return nError
                End If

            End If

            ' The main pass gets the same setup as the first pass. The vote call itself receives
            ' the caller's structures taken from pmtCtrl.
            nTPSetupMICRParam(ampMI)

            ampMIREADINFO = ampMI
            ampMIHARDWARE = ampMI
            StringToBytes(szMICRInput, ampMIHARDWARE.resultchar)
            ampMIHARDWARE.lastchar = szMICRInput.Length

            ampMI = pmtCtrl.fvInfo

            ampMIHARDWARE = pmtCtrl.fvHInfo

            ampMIREADINFO = pmtCtrl.fvRInfo
            ' The crop and uncrop here act on the prepared image, not the caller's input.
            nTPBottomCrop(pW2Image)
            If (m_nIRDMode <> 1) Then
                If (m_nVerifyBestOK <> 0) Then
                    nError = ampVoteMICRRetry(pW2Image, pWOutput, ampMI, ampMIHARDWARE, ampMIREADINFO)
                Else
                    nError = ampVoteMICRRepair(pW2Image, pWOutput, ampMI, ampMIHARDWARE, ampMIREADINFO)
                End If
            Else
                If (m_nVerifyBestOK <> 0) Then
                    nError = ampVoteIrdRetry(pW2Image, pWOutput, ampMI, ampMIHARDWARE, ampMIREADINFO)
                Else
                    nError = ampVoteIrdRepair(pW2Image, pWOutput, ampMI, ampMIHARDWARE, ampMIREADINFO)
                End If

            End If
            nTPBottomUnCrop(pW2Image)
            '

            nCatastrophicErrors = 0
            nOK1Errors = 0
            ' Scans resultchar up to lastchar. A '*' (code 42) counts toward nOK1Errors, and any
            ' byte other than a space (code 32) counts toward nCatastrophicErrors. For example,
            ' the bytes " * X" give 1 and 1.
            If (nError = 0) Then

                nTChars = ampMI.lastchar
                If ((nTChars < 0) Or (nTChars >= ampMI.resultchar.Length)) Then
                    nTChars = ampMI.resultchar.Length - 1
                End If
                ampMI.resultchar(nTChars) = 0

                nIndex = 0

                While (nIndex <= (ampMI.lastchar - 1))
                    chResults = ampMI.resultchar(nIndex)
                    If (chResults = 42) Then        ' "*"
                        nOK1Errors += 1
                    ElseIf (chResults <> 32) Then   ' " "
                        nCatastrophicErrors += 1
                    End If
                    nIndex += 1

                End While

            End If
        End If
        '
        '//  Workimage failed
        '//
        If (nError <> 0) Then

            ' On a vote failure, pW2Image is freed and TPVFINALERROR is returned, while nAmpStat
            ' carries the engine's own status.
            If ((pW2Image = IntPtr.Zero) = False) Then
                ampFreeImage(pW2Image)
                pW2Image = 0
            End If

            dt = DateTime.UtcNow()
            dwCurrentTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
            dwEndTime = dwCurrentTime - dwStartTime
            pmtCtrl.dwTime = dwEndTime

            Select Case m_nImageSource

                Case VPSOURCE_WORKIMAGE


            End Select

            pmtCtrl.nAmpStat = nError
            Return TPVFINALERROR
        End If

        ' nCounts1 still holds TOTALGOODINIT (-240) here. The first-pass results therefore replace
        ' the second-pass ones only when nOK1Errors exceeds nCatastrophicErrors by more than 240.
        If ((nOK2Errors > 0) And (m_nCombo = -1)) Then

            nTemp = (nCatastrophicErrors - nOK1Errors)
            If (nCounts1 > nTemp) Then

                ampMI = ampI
                ampMIHARDWARE = ampIHARDWARE
                ampMIREADINFO = ampIREADINFO
            End If
        End If
        ' The final read structure decides the result string and error counts. Its lastchar is
        ' clamped and a terminator is written before conversion.
        nTChars = ampMIREADINFO.lastchar
        If ((nTChars < 0) Or (nTChars >= ampMIREADINFO.resultchar.Length)) Then
            nTChars = ampMIREADINFO.resultchar.Length - 1
        End If
        ampMIREADINFO.resultchar(nTChars) = 0

        szTemp = BytesToString(ampMIREADINFO.resultchar)

        ' Spaces are dropped and lower-case a to d are raised to upper case in the reported MICR
        ' string.
        nTPStrcpyNoBlanks(pmtCtrl.strMICRResults, szTemp)
        '
        nCatastrophicErrors = 0
        ' The counts are rebuilt from the final read structure's percent codes, discarding the
        ' scan done after the second vote.
        nMinorErrors = 0
        nCounts1 = 0

        ' An empty read counts as one catastrophic error.
        If (nTChars = 0) Then

            nCatastrophicErrors = nCatastrophicErrors + 1
        Else

            nIndex = 0

            While (nIndex <= (nTChars - 1))
                If (ampMIREADINFO.percent(nIndex) = 1) Then
                    nCounts1 = nCounts1 + 1
                End If
                nIndex = nIndex + 1
            End While
            ' Suppose nTChars is 30. If 27 characters have code 1, three miss, 27 is at least 15
            ' and 3 is at most 4, so the result is one minor error. If 25 have code 1, five miss,
            ' which is catastrophic. If 10 have code 1, 10 is below 15, which is catastrophic.
            If (nTChars <> nCounts1) Then
                If ((nCounts1) < (Math.Floor(nTChars / 2))) Then
                    nCatastrophicErrors = nCatastrophicErrors + 1
                ElseIf ((nTChars - nCounts1) > 4) Then
                    nCatastrophicErrors = nCatastrophicErrors + 1
                Else
                    nMinorErrors = nMinorErrors + 1
                End If
            End If
        End If
        '
        pmtCtrl.strAuxOnUs = BytesToString(ampMIREADINFO.check)
        ' The field strings come from the final read structure, and the aux on-us string comes
        ' from its check field.
        pmtCtrl.strEPC = BytesToString(ampMIREADINFO.epc)
        pmtCtrl.strRouting = BytesToString(ampMIREADINFO.route)
        pmtCtrl.strOnUs = BytesToString(ampMIREADINFO.account)
        pmtCtrl.strAmount = BytesToString(ampMIREADINFO.amount)


        ' The MICR modes report zero for every field confidence, zero for all-verify and zero for
        ' engine level, so the getters read 0 after these modes.
        pmtCtrl.nOpFieldRouteMC = 0

        pmtCtrl.nOpFieldAmountMC = 0

        pmtCtrl.nOpFieldAccountMC = 0

        pmtCtrl.nOpFieldCheckMC = 0

        pmtCtrl.nOpAllVerify = 0

        pmtCtrl.nOpEngineLevel = 0


        pmtCtrl.nAmpStat = nError
        pmtCtrl.nMinTotalConfidence = 0
        ' The engine-updated structures go back to amptpRunVerify, which exposes them through the
        ' m_fvOp members.
        pmtCtrl.fvInfo = ampMI
        pmtCtrl.fvRInfo = ampMIREADINFO
        pmtCtrl.fvHInfo = ampMIHARDWARE
        '
        dt = DateTime.UtcNow()

        ' The time is taken before pW2Image is freed. It is taken again below, and that later
        ' value is the one kept.
        dwCurrentTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
        dwEndTime = dwCurrentTime - dwStartTime
        pmtCtrl.dwTime = dwEndTime
        dblElapsedTime = dwEndTime
        ' Converts hundredths to seconds. For example, 1234 becomes 12.34, which the "000.##"
        ' format prints as "012.34".
        dblElapsedTime /= 100


        If (nError <> 0) Then
            szMsg = szToken & ", Status:" & nError & ", Time:" & dblElapsedTime.ToString("000.##") & CRLF
        Else
            ' For example: "Catastrophic Errors: 0, Minor Errors: 1, Time: 012.34" followed by
            ' CRLF.
            szMsg = "Catastrophic Errors: " & nCatastrophicErrors & ", Minor Errors: " & nMinorErrors & ", Time: " & dblElapsedTime.ToString("000.##") & CRLF
        End If
        '
        pmtCtrl.nCatErrors = nCatastrophicErrors
        ' amptpRunVerify reads these two counts to decide whether the output image may be copied
        ' back.
        pmtCtrl.nMinorErrors = nMinorErrors
        '  free the work image


        If ((pW2Image = IntPtr.Zero) = False) Then
            ' Frees the prepared copy on the success path. The caller's input and the scratch
            ' output are not freed here.
            ampFreeImage(pW2Image)
            pW2Image = 0
        End If

        dt = DateTime.UtcNow()
        dwCurrentTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
        dwEndTime = dwCurrentTime - dwStartTime
        ' The final dwTime includes the time spent freeing pW2Image.
        pmtCtrl.dwTime = dwEndTime

        Select Case m_nImageSource


        End Select
        '
        pmtCtrl.nAmpStat = nError
        '
        Return (nError)
    End Function


    '*************************************************************************
    '***
    '***    nTPFieldVerifyFilenameProt( PTPCONTROL pmtCtrl )
    '***
    '*************************************************************************

    Protected Function nTPFieldVerifyFilenameProt(ByRef pmtCtrl As tpControl) As Integer

        ' The three structures are passed to the field verifier. After the call they are returned
        ' to the caller through pmtCtrl.
        Dim ampMI As ampMICRINFO
        Dim ampMIHARDWARE As ampMICRINFO
        Dim ampMIREADINFO As ampMICRINFO
        ' fvInfo holds the requested per-field minimums. fvOutput starts at zero and receives the
        ' confidences the engine reports.
        Dim fvInfo As ampFIELDCONFIDENCE
        Dim fvOutput As ampFIELDCONFIDENCE
        Dim nMinConf As Integer
        Dim nError As Integer
        Dim nLen As Integer
        Dim nIndex As Integer
        Dim nEngineLevel As Integer
        Dim nInputPage As Integer
        Dim pW2Image As IntPtr
        Dim szMsg As String = ""
        Dim szInputFilename As String = ""
        Dim szTemp As String = ""
        Dim szToken As String = ""
        ' Times
        Dim dwEndTime As Long
        Dim dwCurrentTime As Long
        Dim dwStartTime As Long
        Dim dblElapsedTime As Double
        ' String tokenizer variables
        Dim dt As DateTime

        Dim nAllVerify As Integer
        Dim nTempCount As Integer
        Dim szAAccount As String = ""
        Dim szACheck As String = ""
        Dim szAAmount As String = ""

        ampMI.Initialize()
        ampMIHARDWARE.Initialize()
        ampMIREADINFO.Initialize()

        dt = DateTime.UtcNow()
        ' Hundredths of a second since the Unix epoch, the same time base the vote worker uses.
        dwStartTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10

        '//
        pmtCtrl.nCompletionStatus = TSWORKING
        ' dwTime and both error counts are cleared at the start, so an early return reports zero
        ' for each.
        pmtCtrl.dwTime = 0
        pmtCtrl.nCatErrors = 0      '//  Catastrophic error count
        pmtCtrl.nMinorErrors = 0
        szInputFilename = pmtCtrl.strInputFilename
        pW2Image = IntPtr.Zero
        If (m_nMICRSubDir <> 0) Then
            szTemp = szInputFilename
        Else
            szTemp = szToken
        End If

        ' The image file name is the text after the last forward slash of the input file name.
        Dim words() As String = szInputFilename.Split("/"c)
        szTemp = words(words.Length - 1)
        pmtCtrl.strImageFile = szTemp

        nInputPage = pmtCtrl.nPage

        Select Case m_nImageSource

            Case VPSOURCE_WORKIMAGE
                ' The field verifier reads the caller's input image directly, with no copy and no
                ' crop. A zero handle sets nAmpStat to 1 but returns 2.
                pW2Image = pmtCtrl.pW
                If (pmtCtrl.pW = IntPtr.Zero) Then

                    dt = DateTime.UtcNow()
                    dwCurrentTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
                    dwEndTime = dwCurrentTime - dwStartTime
                    pmtCtrl.dwTime = dwEndTime
                    pmtCtrl.nAmpStat = 1
                    Return 2
                End If

                '
        End Select

        ' ZeroMemory is applied before nTPSetupMICRParam replaces the whole structure with its
        ' local one.
        ampMI.ZeroMemory()

        '
        '/* ------------------------------------------------------------
        '   Setup for MICRREPAIR
        '------------------------------------------------------------*/
        nTPSetupMICRParam(ampMI)

        ampMIREADINFO = ampMI
        ampMIHARDWARE = ampMI

        ' The expected MICR line is written into the hardware structure's resultchar, with
        ' lastchar set to its length in characters.
        StringToBytes(pmtCtrl.strMICRInput, ampMIHARDWARE.resultchar)

        ampMIHARDWARE.lastchar = pmtCtrl.strMICRInput.Length

        StringToBytes(pmtCtrl.strRouting, ampMIHARDWARE.route)

        ' Empty on-us stays empty; otherwise it is left-padded with zeros to ACCLENGTH. For
        ' example, "12345" becomes "0000012345". A value longer than 10 characters makes the pad
        ' count negative, so the loop adds nothing.
        nLen = pmtCtrl.strOnUs.Length
        If (nLen = 0) Then

            StringToBytes("", ampMIHARDWARE.account)

        Else
            nIndex = ACCLENGTH - nLen
            szAAccount = ""

            For nTempCount = 0 To nIndex - 1
                szAAccount += "0"
            Next

            szAAccount += pmtCtrl.strOnUs
            StringToBytes(szAAccount, ampMIHARDWARE.account)

        End If

        ' Aux on-us is padded the same way to SNLENGTH. For example, "789" becomes twelve zeros
        ' followed by "789".
        nLen = pmtCtrl.strAuxOnUs.Length
        If (nLen = 0) Then

            StringToBytes("", ampMIHARDWARE.check)

        Else
            nIndex = SNLENGTH - nLen
            szACheck = ""

            For nTempCount = 0 To nIndex - 1
                szACheck += "0"
            Next

            szACheck += pmtCtrl.strAuxOnUs
            StringToBytes(szACheck, ampMIHARDWARE.check)

        End If

        ' The amount is padded to AMTLENGTH. For example, "1250" becomes "0000001250"; an empty
        ' amount stays empty.
        nLen = pmtCtrl.strAmount.Length
        If (nLen = 0) Then

            StringToBytes("", ampMIHARDWARE.amount)

        Else
            nIndex = AMTLENGTH - nLen
            szAAmount = ""

            For nTempCount = 0 To nIndex - 1
                szAAmount += "0"
            Next

            szAAmount += pmtCtrl.strAmount
            StringToBytes(szAAmount, ampMIHARDWARE.amount)

        End If
        ' nMinConf starts as the requested overall minimum. The value it holds after the verify
        ' call is what is compared and reported below.
        nMinConf = pmtCtrl.nMinConfidenceInput
        fvInfo.account = pmtCtrl.nFieldAccountMinConf
        fvInfo.amount = pmtCtrl.nFieldAmountMinConf
        fvInfo.check = pmtCtrl.nFieldCheckMinConf
        fvInfo.route = pmtCtrl.nFieldRouteMinConf

        fvOutput.account = 0
        fvOutput.amount = 0
        fvOutput.check = 0
        fvOutput.route = 0

        nEngineLevel = 0
        ' The engine receives the caller's three info structures taken from pmtCtrl.
        ampMI = pmtCtrl.fvInfo

        ampMIHARDWARE = pmtCtrl.fvHInfo

        ampMIREADINFO = pmtCtrl.fvRInfo
        ' m_nIRDMode, set by amptpRunVerify from the mode, picks between ampFieldVerify and
        ' ampFieldVerifyIrd.
        If (m_nIRDMode <> 1) Then
            nError = ampFieldVerify(pW2Image, ampMI, ampMIHARDWARE, ampMIREADINFO, fvInfo, fvOutput, nEngineLevel, nMinConf)
        Else
            nError = ampFieldVerifyIrd(pW2Image, ampMI, ampMIHARDWARE, ampMIREADINFO, fvInfo, fvOutput, nEngineLevel, nMinConf)
        End If

        ' If the requested minimum is 94, a resulting nMinConf of 90 gives nOpAllVerify = 0, while
        ' 94 or above gives 1.
        If (nMinConf < pmtCtrl.nMinConfidenceInput) Then
            nAllVerify = 0
        Else
            nAllVerify = 1
        End If
        pmtCtrl.nOpAllVerify = nAllVerify
        pmtCtrl.nOpEngineLevel = nEngineLevel

        ' Unlike the vote worker, the MICR string is taken from ampMI rather than the read
        ' structure, and blanks are kept.
        pmtCtrl.strMICRResults = BytesToString(ampMI.resultchar)

        pmtCtrl.strAuxOnUs = BytesToString(ampMIREADINFO.check)

        pmtCtrl.strEPC = BytesToString(ampMIREADINFO.epc)

        pmtCtrl.strRouting = BytesToString(ampMIREADINFO.route)

        pmtCtrl.strOnUs = BytesToString(ampMIREADINFO.account)

        pmtCtrl.strAmount = BytesToString(ampMIREADINFO.amount)

        ' The field confidences reported by the engine reach the caller through the
        ' amptpGetVerifyOp getters.
        pmtCtrl.nOpFieldRouteMC = fvOutput.route

        pmtCtrl.nOpFieldAmountMC = fvOutput.amount

        pmtCtrl.nOpFieldAccountMC = fvOutput.account

        pmtCtrl.nOpFieldCheckMC = fvOutput.check


        pmtCtrl.nAmpStat = nError
        ' The resulting nMinConf is reported as the minimum total confidence.
        pmtCtrl.nMinTotalConfidence = nMinConf
        pmtCtrl.fvInfo = ampMI
        pmtCtrl.fvRInfo = ampMIREADINFO
        pmtCtrl.fvHInfo = ampMIHARDWARE

        dt = DateTime.UtcNow()
        dwCurrentTime = (dt - New Date(1970, 1, 1, 0, 0, 0, 0)).TotalMilliseconds / 10
        dwEndTime = dwCurrentTime - dwStartTime
        pmtCtrl.dwTime = dwEndTime
        dblElapsedTime = dwEndTime
        ' Converts hundredths of a second to seconds for the message.
        dblElapsedTime /= 100
        If (nError <> 0) Then
            szMsg = szToken & ", Status:" & nError & ", Time:" & dblElapsedTime.ToString("000.##") & CRLF
        Else

            ' The message lists the minimum confidence, the check, route, account and amount
            ' confidences, the engine level and the time. It is returned in strCMP; the MICR vote
            ' worker does not write strCMP.
            szMsg = szToken & ", Min Conf. " & nMinConf & ", CRAA: " & pmtCtrl.nOpFieldCheckMC & ", " & pmtCtrl.nOpFieldRouteMC & ", " & pmtCtrl.nOpFieldAccountMC & ", " & pmtCtrl.nOpFieldAmountMC & ", EL: " & nEngineLevel & ", Time: " & dblElapsedTime.ToString("000.##") & CRLF

        End If
        '
        pmtCtrl.strCMP = szMsg

        Select Case m_nImageSource


        End Select
        '
        pmtCtrl.nAmpStat = nError
        '
        Return (nError)
    End Function
    '
    '***************************************************************************
    '
    '   Protected Member Functions
    '
    '***************************************************************************
    '/* ************************************************************/
    '///  \brief   Setup MICR fuzzy and other info based on input params
    '///
    '///  \param pampMI - receives the prepared ampMI
    '/****************************************************************/
    Protected Sub nTPSetupMICRParam(ByRef pampMI As ampMICRINFO)

        Dim nIndex As Integer
        '
        '//
        '//  Initialize to default values
        '//
        Dim localMI As New ampMICRINFO
        ' The structure is built in a local and assigned to pampMI at the end, so the caller's
        ' structure is replaced as a whole.
        localMI.Initialize()
        localMI.ZeroMemory()
        ' The directory is stored into infile and read back, and only then is a backslash appended
        ' (if missing) followed by storage.dat. The file name is then written back into infile.
        StringToBytes(m_strAppDirectory, localMI.infile)
        '
        '//  Set the appropriate file names from input params
        '//
        Dim appDir As String = BytesToString(localMI.infile)
        nTPDirAppendSlash(appDir)
        appDir += "storage.dat"
        StringToBytes(appDir, localMI.infile)
        ' The output file name is set to an empty string.
        StringToBytes("", localMI.outfile)
        '
        For nIndex = 0 To CODEMAX - 1

            ' Each translator character is stored as its character code, for example "0" as 48.
            localMI.translator(nIndex) = Asc(m_translator(nIndex))
        Next

        '//  Put parameters to new ampMICRINFO structure
        '//
        localMI.Dorepair = m_nDoRepair
        localMI.DoImageRepair = m_nDoImageRepair
        localMI.Do180 = m_nDo180
        ' UseTranslator becomes exactly 0 or 1, whatever nonzero value m_nCustomTrans holds.
        If ((m_nCustomTrans) <> 0) = False Then
            localMI.UseTranslator = 0

        Else
            localMI.UseTranslator = 1
        End If

        '
        localMI.iFilter = m_nFilterEnable
        ' The remaining read options are copied straight from the members without checking their
        ' range.
        localMI.NoBlanks = m_nNoBlanks
        localMI.Code = m_nCode
        localMI.MinCon = m_nMinConf
        localMI.NoRules = m_nNoRules
        localMI.Rules = m_nRules
        ' Scales the timeout by 100 and adds 0.5 before assigning it to MaxTime.
        Dim temp As Double = 100.0
        temp *= m_dblTimeout
        temp += 0.5
        localMI.MaxTime = temp
        localMI.StartTime = 0
        '//
        '//  Setup resolution override in localMI
        '//
        If ((m_nForceResolution) <> 0) = False Then
            ' -1 here means no forced resolution. nTPSetupMICRPrep uses 0 for the same case.
            localMI.Resolution = -1

        Else
            localMI.Resolution = m_nResolution
        End If
        pampMI = localMI
    End Sub
    '
    '***************************************************************************
    '
    ' nTPDirAppendSlash( ByRef strSrc )
    '
    ' Appends a slash to a string if one is not there already.
    '
    '***************************************************************************
    Protected Sub nTPDirAppendSlash(ByRef strSrc As String)
        ' A single trailing backslash is appended. For example, "D:\app" becomes "D:\app\", and
        ' "D:\app\" is left unchanged.
        Dim nLen As Integer
        nLen = strSrc.Length
        ' An empty string stays empty, so the appended file name then has no directory in front of
        ' it.
        If (nLen > 0) Then
            If (strSrc.Chars(nLen - 1) <> "\") Then
                strSrc = (strSrc & "\")
            End If
        End If
    End Sub

    '/* ************************************************************/
    '///  \brief   Call ampImageCrop on bottom of an image
    '///
    '///  \date 2/8/2002
    '///
    '///  \param pWSrc - source workimage
    '///
    '///  \return   Integer
    '/****************************************************************/
    Protected Function nTPBottomCrop(ByRef pWSrc As IntPtr) As Integer
        ' Both metrics calls fill the same variables. The height written back comes from the
        ' second call.
        Dim nHeight As Integer
        Dim nLeft As Integer
        Dim nWidth As Integer
        Dim nMaxWidth As Integer
        Dim nTop As Integer
        Dim nMaxHeight As Integer
        Dim nError As Integer
        Dim nXRes As Integer
        Dim nYRes As Integer
        Dim nCropDist As Integer
        Dim dCropDistance As Double
        '
        If (m_dblCropDistance = 0.0) = True Then
            ' Clearing m_lCropDist here makes the matching nTPBottomUnCrop return without touching
            ' the image.
            m_lCropDist = 0
            Return 0
        End If
        '

        nError = ampGetImageMetrics(pWSrc, nWidth, nHeight, nLeft, nTop, nMaxWidth, nMaxHeight)

        ' Any failure sets m_lCropDist to zero, so a failed crop is never undone by adding rows to
        ' the image.
        If (nError <> 0) Then
            m_lCropDist = 0
            Return nError
        End If
        '
        ' Figure the crop distance from
        ' the input parameters
        '
        nError = ampGetImageResolution(pWSrc, nXRes, nYRes)


        If (nError <> 0) Then
            m_lCropDist = 0
            Return nError
        End If

        ' Rows = vertical resolution × distance. For example, 200 dpi × 0.25 gives 50 rows. A zero
        ' resolution is treated as 200.
        If (nYRes <> 0) Then

            dCropDistance = nYRes
            dCropDistance *= m_dblCropDistance
        Else
            '
            ' No resolution, assume 200 dpi
            '
            dCropDistance = 200
            dCropDistance *= m_dblCropDistance
        End If
        ' The Double is rounded to an Integer. For example, 200 × 0.333 = 66.6 becomes 67.
        nCropDist = dCropDistance
        '
        ' Load image metrics
        '
        nError = ampGetImageMetrics(pWSrc, nWidth, nHeight, nLeft, nTop, nMaxWidth, nMaxHeight)

        If (nError <> 0) Then
            m_lCropDist = 0
            Return nError
        End If
        ' Crops only when the distance is less than half the height. For example, a height of 600
        ' and 50 rows gives 50 < 300, so the height becomes 550; 300 or more rows crops nothing.
        If (nCropDist < CInt(nHeight / 2)) Then
            '
            ' Adjust image metrics to crop
            '
            nError = ampSetImageMetrics(pWSrc, nWidth, (nHeight - nCropDist), nLeft, nTop)
            ' Only the height is changed; width, left and top are written back as read.
            ' m_lCropDist records the rows removed so nTPBottomUnCrop can add exactly that back.
            ' It is shared member state, so each crop must be undone before the next one, as both
            ' vote sequences do.
            m_lCropDist = nCropDist
        Else
            m_lCropDist = 0
        End If
        '

        If (nError <> 0) Then
            ' A failed metrics write clears the recorded distance, so uncrop will not add rows
            ' that were never removed.
            m_lCropDist = 0
        End If
        Return nError

    End Function

    '/* ************************************************************/
    '///  @brief   Set ampImageCrop amount back to 0
    '///
    '///  @date 2/8/2002
    '///
    '///  @param pWSrc - source workimage
    '///
    '///  @return   Integer
    '/****************************************************************/
    Protected Function nTPBottomUnCrop(ByRef pWSrc As IntPtr) As Integer
        Dim nHeight As Integer
        Dim nLeft As Integer
        Dim nWidth As Integer
        Dim nMaxWidth As Integer
        Dim nTop As Integer
        Dim nMaxHeight As Integer
        Dim nError As Integer
        '
        If (m_lCropDist = 0) Then
            ' With nothing recorded, the image is left exactly as it is.
            Return 0
        End If
        '
        ' Load image metrics
        '
        nError = ampGetImageMetrics(pWSrc, nWidth, nHeight, nLeft, nTop, nMaxWidth, nMaxHeight)

        ' A metrics failure still clears m_lCropDist, so it cannot be applied to a later image.
        If (nError <> 0) Then
            m_lCropDist = 0
            Return nError
        End If
        ' Adjust image metrics to uncrop
        '
        nError = ampSetImageMetrics(pWSrc, nWidth, (nHeight + m_lCropDist), nLeft, nTop)
        ' The crop is cleared even when the metrics write fails, so at most one uncrop follows
        ' each crop.
        m_lCropDist = 0

        Return nError
    End Function
    '
    '***************************************************************************
    '
    ' Function:  nTPSetupMICRPrep
    '
    ' Purpose:
    '   Setup MICR prep info based on input params.
    '
    '***************************************************************************
    '
    Protected Sub nTPSetupMICRPrep(ByRef piInfo As ampPrepInfo)
        ' Cleared first, so any prep field not set below is zero.
        piInfo.ZeroMemory()
        If (m_nBlackEdge <> 0) Then
            ' Any nonzero m_nBlackEdge becomes exactly 1.
            piInfo.BlackEdges = 1

        Else
            piInfo.BlackEdges = 0
        End If

        ' m_nRotate is passed unchanged, and SkewDetected always starts at 0.
        piInfo.Rotate = m_nRotate

        piInfo.SkewDetected = 0

        ' When resolution is not forced, 0 is passed here, whereas the MICR parameters use -1 for
        ' the same case.
        If ((m_nForceResolution) <> 0) Then
            piInfo.Resolution = m_nResolution

        Else
            piInfo.Resolution = 0
        End If

    End Sub
    '/* ************************************************************/
    '///  \brief   Call an ampFilterImage operation
    '///
    '///  \date 5/30/1997
    '///
    '///  \param pWSrc
    '///  \param nType - majority filter flags
    '///  \param nThreshold - count of pixels before setting the bin black
    '///
    '///  \return   Returns an integer.
    '/****************************************************************/
    Protected Function nTPDespeckleImage(ByRef pWSrc As IntPtr, ByVal nType As Integer, ByVal nThreshold As Integer) As Integer

        Dim nTop As Integer
        Dim nLeft As Integer
        Dim nHeight As Integer
        Dim nWidth As Integer
        Dim nMaxHeight As Integer
        Dim nError As Integer = 0
        Dim pWDest As IntPtr
        Dim nMaxWidth As Integer
        Dim szType As String
        Dim nDepth As Integer
        '
        '  Filter it
        '
        If (pWSrc = IntPtr.Zero) Then
            ' Checks run in order: a zero handle gives 3, a filter type outside 200 to 202 gives
            ' 47, a threshold outside 0 to 9 gives 47, and a depth above 1 gives 29.
            nError = 3
            Return nError
        End If
        If ((nType < FILTERTYPEMIN) Or (nType > FILTERTYPEMAX)) Then
            nError = 47

            Return nError

        End If
        '
        If (((nThreshold > 9) Or (nThreshold < 0))) Then
            nError = 47
            Return nError
        End If

        nError = ampGetGrayImageMetrics(pWSrc, nWidth, nHeight, nLeft, nTop, nMaxWidth, nMaxHeight, nDepth)

        If (nError <> 0) Then

            Return nError
        End If

        ' Only images reported with a depth of 0 or 1 are filtered.
        If (nDepth > 1) Then
            nError = 29

            Return (nError)
        End If
        '
        '  Filter work image
        '
        nError = ampCreateWorkImage(pWDest, 0, 0)
        ' If the destination image cannot be created, the source is left untouched and the engine
        ' status is returned.
        If (nError <> 0) Then

            Return nError
        End If

        ' The filter type is passed as decimal text. For example, 201 becomes "201".
        szType = nType.ToString()

        nError = ampFilterImage(pWSrc, pWDest, "major", szType, nThreshold)

        ' The filtered result replaces the source only when filtering succeeded. A failure leaves
        ' the source as it was.
        If (nError = 0) Then

            nError = ampCopyImage(pWDest, pWSrc)
        End If

        ' The temporary destination is freed on both the success and the failure path.
        ampFreeImage(pWDest)

        Return nError
    End Function
    '
    '***************************************************************************
    '
    ' nTPStrcpyNoBlanks( ByRef strDest, ByRef strSrc )
    '
    '***************************************************************************
    Protected Sub nTPStrcpyNoBlanks(ByRef strDest As String, ByRef strSrc As String)


        Dim nLen As Integer
        Dim nIndex As Integer
        Dim ch As Char
        ' strDest is rebuilt from empty on each call, so its earlier content is discarded.
        strDest = ""
        nLen = strSrc.Length

        For nIndex = 0 To nLen - 1
            ch = strSrc.Chars(nIndex)
            ' Spaces are skipped and only a, b, c and d are raised to upper case. For example,
            ' "a12 3b" becomes "A123B", while other letters keep their case.
            If (ch = " ") = False Then

                If (ch = "a") Then
                    ch = "A"

                ElseIf (ch = "b") Then

                    ch = "B"

                ElseIf (ch = "c") Then

                    ch = "C"

                ElseIf (ch = "d") Then

                    ch = "D"
                End If
                strDest &= ch

            End If


        Next

    End Sub

End Class
