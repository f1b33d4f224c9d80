Imports System.Runtime.InteropServices

''' <summary>
''' Declarations of the ZALLEFEN.DLL functions and the structures they take. The C side of every
''' structure mirrors these field for field.
''' </summary>
Public Class ZalleFenAPI

    ''' <summary>
    ''' Byte length of the two inline path buffers at the head of ampMICRINFO. Marshalling reserves
    ''' exactly this many bytes in place for each buffer, so changing the value moves every later
    ''' field the native side reads.
    ''' </summary>
    Private Const MAXSTRING As Integer = 304
    ''' <summary>
    ''' Inline length of ampMICRINFO.translator. At 17 bytes the buffer ends at offset 624, so
    ''' default sequential layout inserts three padding bytes before the next Integer, which starts
    ''' at 628.
    ''' </summary>
    Private Const CODEMAX As Integer = 17
    ''' <summary>
    ''' Element count shared by every per-character and per-field array in these structures. A byte
    ''' array of this length takes 120 bytes inline and an Integer array takes 480.
    ''' </summary>
    Private Const MAXMICRLEN As Integer = 120

    ''' <summary>
    ''' The only member is for ampConvertImage's nFlags. That parameter is declared As Integer, so
    ''' the value is passed as CInt(ampConvertFlags.ampConvertThreshold).
    ''' </summary>
    Public Enum ampConvertFlags
        ampConvertThreshold = 1
    End Enum

    ''' <summary>
    ''' Holds only Integers, so it is blittable. Passed ByRef it goes to native code by address,
    ''' with the four values in declaration order.
    ''' </summary>
    Public Structure ampRECT
        Public iLeft As Integer
        Public iTop As Integer
        Public iRight As Integer
        Public iBottom As Integer
    End Structure

    ''' <summary>
    ''' Eight Integers in the order ulc, urc, llc, lrc, X before Y within each pair.
    ''' ampSobelEdgePrepEx takes it ByRef, so whatever it writes lands in the caller's variable.
    ''' </summary>
    Public Structure ampQUAD
        Public ulcX As Integer
        Public ulcY As Integer
        Public urcX As Integer
        Public urcY As Integer
        Public llcX As Integer
        Public llcY As Integer
        Public lrcX As Integer
        Public lrcY As Integer
    End Structure

    ''' <summary>
    ''' With no StructLayout attribute a VB Structure is laid out sequentially, and the ByValArray
    ''' fields sit inline rather than as pointers. Worked offsets: infile 0–303, outfile 304–607,
    ''' translator 608–624, padding to 628, thirteen Integers to 679, and Skew at 680. Because it
    ''' holds arrays it is not blittable, so each ByRef call copies it to native memory and back.
    ''' </summary>
    Public Structure ampMICRINFO
        ''' <summary>
        ''' These are Byte arrays, not Strings. Text placed here has to be encoded to bytes by the
        ''' caller and decoded after the call, for example with an ANSI Encoding.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXSTRING)> Public infile() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXSTRING)> Public outfile() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=CODEMAX)> Public translator() As Byte
        ''' <summary>
        ''' Flag-like fields are plain 4-byte Integers with no Boolean marshalling. A VB True stored
        ''' here becomes -1, not 1.
        ''' </summary>
        Public Dorepair As Integer
        Public DoImageRepair As Integer
        Public Do180 As Integer
        Public UseTranslator As Integer
        Public NoBlanks As Integer
        Public Code As Integer
        Public MinCon As Integer
        Public NoRules As Integer
        Public Rules As Integer
        Public MaxTime As Integer
        Public StartTime As Integer
        Public Resolution As Integer
        Public iFilter As Integer
        ''' <summary>
        ''' Skew is the only Double. Its offset of 680 is already a multiple of 8, so no padding
        ''' precedes it. Adding one 4-byte field anywhere above it would add four padding bytes and
        ''' move everything after it by 8.
        ''' </summary>
        Public Skew As Double
        Public DoneRepair As Integer
        Public Done180 As Integer
        Public lastchar As Integer
        ''' <summary>
        ''' From here on every array has MAXMICRLEN elements. percent and char_x hold Integers (480
        ''' bytes each); the other seven hold bytes (120 each).
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public resultchar() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public bestchar() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public percent() As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public char_x() As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public check() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public epc() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public route() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public account() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public amount() As Byte

        ''' <summary>
        ''' Gives every array its fixed size, filled with zeros.
        ''' </summary>
        Public Sub Initialize()
            ' VB array bounds are upper indices, so New Byte(MAXSTRING - 1) gives 304 elements,
            ' matching SizeConst. Dropping the "- 1" would allocate one element more than the
            ' declared layout.
            infile = New Byte(MAXSTRING - 1) {}
            outfile = New Byte(MAXSTRING - 1) {}
            translator = New Byte(CODEMAX - 1) {}
            resultchar = New Byte(MAXMICRLEN - 1) {}
            bestchar = New Byte(MAXMICRLEN - 1) {}
            percent = New Integer(MAXMICRLEN - 1) {}
            char_x = New Integer(MAXMICRLEN - 1) {}
            check = New Byte(MAXMICRLEN - 1) {}
            epc = New Byte(MAXMICRLEN - 1) {}
            route = New Byte(MAXMICRLEN - 1) {}
            account = New Byte(MAXMICRLEN - 1) {}
            amount = New Byte(MAXMICRLEN - 1) {}
        End Sub

        ''' <summary>
        ''' Sets all seventeen scalar fields to zero and gets fresh arrays through Initialize. The
        ''' old arrays are replaced, not cleared, so any other reference to them keeps its contents.
        ''' The result equals a New ampMICRINFO followed by Initialize.
        ''' </summary>
        Public Sub ZeroMemory()
            ' Arrays and scalars are independent, so calling Initialize first rather than last
            ' changes nothing.
            Initialize()
            Dorepair = 0
            DoImageRepair = 0
            Do180 = 0
            UseTranslator = 0
            NoBlanks = 0
            Code = 0
            MinCon = 0
            NoRules = 0
            Rules = 0
            MaxTime = 0
            StartTime = 0
            Resolution = 0
            iFilter = 0
            Skew = 0
            DoneRepair = 0
            Done180 = 0
            lastchar = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Eleven Integers followed by one inline byte array and four inline Integer arrays: 44 + 120 +
    ''' 4 × 480 = 2084 bytes. There is no ZeroMemory here, so scalar values left by an earlier call
    ''' stay until the caller resets them.
    ''' </summary>
    Public Structure ampOCRINFO
        Public Code As Integer
        Public Singleline As Integer
        Public MinCon As Integer
        Public Roi As Integer
        Public RoiX As Integer
        Public RoiY As Integer
        Public RoiTopOffset As Integer
        Public RoiLeftOffset As Integer
        Public RoiDX As Integer
        Public RoiDY As Integer
        Public lastchar As Integer
        ''' <summary>
        ''' Like ampMICRINFO, this structure is non-blittable because of these arrays, so each ByRef
        ''' call to ampReadOCR copies it out to native memory and back.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public resultchar() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public char_x() As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public char_y() As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public char_dx() As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public char_dy() As Integer

        ''' <summary>
        ''' Gives the five arrays their declared lengths so marshalling finds them the expected
        ''' size. The eleven scalar fields are left as they are.
        ''' </summary>
        Public Sub Initialize()
            resultchar = New Byte(MAXMICRLEN - 1) {}
            char_x = New Integer(MAXMICRLEN - 1) {}
            char_y = New Integer(MAXMICRLEN - 1) {}
            char_dx = New Integer(MAXMICRLEN - 1) {}
            char_dy = New Integer(MAXMICRLEN - 1) {}
        End Sub
    End Structure

    ''' <summary>
    ''' Blittable: three Integers fill offsets 0–11, then four padding bytes under default packing
    ''' put SkewDetected at offset 16, for 24 bytes in all.
    ''' </summary>
    Public Structure ampPrepInfo
        Public BlackEdges As Integer
        Public Rotate As Integer
        Public Resolution As Integer
        Public SkewDetected As Double

        ''' <summary>
        ''' Holds no arrays, so this is the same as assigning New ampPrepInfo.
        ''' </summary>
        Public Sub ZeroMemory()
            BlackEdges = 0
            Rotate = 0
            Resolution = 0
            SkewDetected = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Nineteen Integers occupy offsets 0–75. Six inline byte arrays of 120 bytes follow, running
    ''' from 76 to 795.
    ''' </summary>
    Public Structure ampCARINFO
        Public nMicrXRoi As Integer
        Public nMicrYRoi As Integer
        Public nMicrDXRoi As Integer
        Public nMicrDYRoi As Integer
        Public nCarXRoi As Integer
        Public nCarYRoi As Integer
        Public nCarDXRoi As Integer
        Public nCarDYRoi As Integer
        Public nCarConfidence As Integer
        Public nDateXRoi As Integer
        Public nDateYRoi As Integer
        Public nDateDXRoi As Integer
        Public nDateDYRoi As Integer
        Public nDateConfidence As Integer
        Public nCheckNoXRoi As Integer
        Public nCheckNoYRoi As Integer
        Public nCheckNoDXRoi As Integer
        Public nCheckNoDYRoi As Integer
        Public nCheckNoConfidence As Integer
        ''' <summary>
        ''' Text results are returned as raw bytes. The caller decodes them, and any bytes after the
        ''' text within the 120 are part of the buffer, not the value.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public szAmount() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public szAltAmount() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public szDate() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public szAltDate() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public szCheckNumber() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public szAltCheckNumber() As Byte

        ''' <summary>
        ''' Allocates only the six byte arrays. The nineteen Integers keep their values, so call
        ''' ZeroMemory when both should be reset.
        ''' </summary>
        Public Sub Initialize()
            szAmount = New Byte(MAXMICRLEN - 1) {}
            szAltAmount = New Byte(MAXMICRLEN - 1) {}
            szDate = New Byte(MAXMICRLEN - 1) {}
            szAltDate = New Byte(MAXMICRLEN - 1) {}
            szCheckNumber = New Byte(MAXMICRLEN - 1) {}
            szAltCheckNumber = New Byte(MAXMICRLEN - 1) {}
        End Sub

        ''' <summary>
        ''' Clears the scalars before replacing the arrays. This is the reverse of the order in
        ''' ampMICRINFO.ZeroMemory, with the same effect because the two groups do not overlap.
        ''' </summary>
        Public Sub ZeroMemory()
            nMicrXRoi = 0
            nMicrYRoi = 0
            nMicrDXRoi = 0
            nMicrDYRoi = 0
            nCarXRoi = 0
            nCarYRoi = 0
            nCarDXRoi = 0
            nCarDYRoi = 0
            nCarConfidence = 0
            nDateXRoi = 0
            nDateYRoi = 0
            nDateDXRoi = 0
            nDateDYRoi = 0
            nDateConfidence = 0
            nCheckNoXRoi = 0
            nCheckNoYRoi = 0
            nCheckNoDXRoi = 0
            nCheckNoDYRoi = 0
            nCheckNoConfidence = 0
            Initialize()
        End Sub
    End Structure

    ''' <summary>
    ''' Eight Integers (32 bytes) followed by three inline byte arrays (360 bytes), 392 bytes in
    ''' all. ampReadScannerForChecks takes this type, while ampReadCameraEx takes ampCameraRes2.
    ''' </summary>
    Public Structure ampCameraRes
        Public MICROK As Integer
        Public MICRCONF As Integer
        Public IMAGESOK As Integer
        Public IMG2DARK As Integer
        Public IMG2LIGHT As Integer
        Public IMGNOTSIZE As Integer
        Public REARMISSING As Integer
        Public FRONTMISSING As Integer
        ''' <summary>
        ''' These three buffers hold bytes, not Strings, so the caller turns them into text after
        ''' the call.
        ''' </summary>
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public AUXONUS() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public ROUTE() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public ONUS() As Byte

        ''' <summary>
        ''' Sizes only the three byte arrays to MAXMICRLEN. The eight status Integers are untouched.
        ''' </summary>
        Public Sub Initialize()
            AUXONUS = New Byte(MAXMICRLEN - 1) {}
            ROUTE = New Byte(MAXMICRLEN - 1) {}
            ONUS = New Byte(MAXMICRLEN - 1) {}
        End Sub

        ''' <summary>
        ''' Zeroes the eight Integers and then replaces the arrays through Initialize. After this
        ''' call every field reads as zero.
        ''' </summary>
        Public Sub ZeroMemory()
            MICROK = 0
            MICRCONF = 0
            IMAGESOK = 0
            IMG2DARK = 0
            IMG2LIGHT = 0
            IMGNOTSIZE = 0
            REARMISSING = 0
            FRONTMISSING = 0
            Initialize()
        End Sub
    End Structure

    ''' <summary>
    ''' ampCameraRes followed by the placement, orientation and resolution of the check.
    ''' </summary>
    Public Structure ampCameraRes2
        ''' <summary>
        ''' The first eleven fields repeat ampCameraRes with the same types and order, so their
        ''' offsets match exactly. The added Integers begin at offset 32 + 360 = 392.
        ''' </summary>
        Public MICROK As Integer
        Public MICRCONF As Integer
        Public IMAGESOK As Integer
        Public IMG2DARK As Integer
        Public IMG2LIGHT As Integer
        Public IMGNOTSIZE As Integer
        Public REARMISSING As Integer
        Public FRONTMISSING As Integer
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public AUXONUS() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public ROUTE() As Byte
        <MarshalAs(UnmanagedType.ByValArray, SizeConst:=MAXMICRLEN)> Public ONUS() As Byte
        ''' <summary>
        ''' These fifteen Integers take offsets 392–451, making the structure 452 bytes. That size
        ''' differs from ampCameraRes, so each reading function has to get the type it is declared
        ''' with.
        ''' </summary>
        Public ORIENTATION As Integer
        Public ORIGINX As Integer
        Public ORIGINY As Integer
        Public CHECKWIDTH As Integer
        Public CHECKHEIGHT As Integer
        Public nResX As Integer
        Public nResY As Integer
        ''' <summary>
        ''' nSpare4 through nSpare8 carry no meaning on the managed side, but they still take 20
        ''' bytes of the layout. Removing them would change the structure's size.
        ''' </summary>
        Public nSpare4 As Integer
        Public nSpare5 As Integer
        Public nSpare6 As Integer
        Public nSpare7 As Integer
        Public nSpare8 As Integer

        ''' <summary>
        ''' Allocates only the three inline byte arrays; none of the Integer fields change.
        ''' </summary>
        Public Sub Initialize()
            AUXONUS = New Byte(MAXMICRLEN - 1) {}
            ROUTE = New Byte(MAXMICRLEN - 1) {}
            ONUS = New Byte(MAXMICRLEN - 1) {}
        End Sub

        ''' <summary>
        ''' Zeroes all twenty Integer fields and then replaces the arrays, so the whole structure
        ''' reads as zero afterwards.
        ''' </summary>
        Public Sub ZeroMemory()
            MICROK = 0
            MICRCONF = 0
            IMAGESOK = 0
            IMG2DARK = 0
            IMG2LIGHT = 0
            IMGNOTSIZE = 0
            REARMISSING = 0
            FRONTMISSING = 0
            ORIENTATION = 0
            ORIGINX = 0
            ORIGINY = 0
            CHECKWIDTH = 0
            CHECKHEIGHT = 0
            nResX = 0
            nResY = 0
            nSpare4 = 0
            nSpare5 = 0
            nSpare6 = 0
            nSpare7 = 0
            nSpare8 = 0
            Initialize()
        End Sub
    End Structure

    ''' <summary>
    ''' Blittable mix of Integer, UInt32 and Double. Eight Integers take 0–31 and dwTotalG4Length
    ''' takes 32–35. Padding moves dblTotalSkew to 40. The three UInt32 fields take 48–59, padding
    ''' moves dblAvgRunLength to 64, and dblBlackDensity takes 72, for 80 bytes in all.
    ''' </summary>
    Public Structure ampQUALITYINFO
        Public nCornerSampleXSize As Integer
        Public nCornerSampleYSize As Integer
        Public nBlackBorders As Integer
        Public nStreakDensity As Integer
        Public nXPixelSize As Integer
        Public nYPixelSize As Integer
        Public nXRes As Integer
        Public nYRes As Integer
        ''' <summary>
        ''' UInt32 is VB's UInteger, a 4-byte unsigned value. Values above Int32.MaxValue fit here
        ''' but would overflow a CInt conversion.
        ''' </summary>
        Public dwTotalG4Length As UInt32
        Public dblTotalSkew As Double
        Public dwSpeckleCount As UInt32
        Public dwStreakCount As UInt32
        Public dwPeakRunLength As UInt32
        Public dblAvgRunLength As Double
        Public dblBlackDensity As Double

        ''' <summary>
        ''' No arrays, so this matches assigning New ampQUALITYINFO.
        ''' </summary>
        Public Sub ZeroMemory()
            nCornerSampleXSize = 0
            nCornerSampleYSize = 0
            nBlackBorders = 0
            nStreakDensity = 0
            nXPixelSize = 0
            nYPixelSize = 0
            nXRes = 0
            nYRes = 0
            dwTotalG4Length = 0
            dblTotalSkew = 0
            dwSpeckleCount = 0
            dwStreakCount = 0
            dwPeakRunLength = 0
            dblAvgRunLength = 0
            dblBlackDensity = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Twenty-five Integers, so it is blittable and 100 bytes long; ampReadMicrAutoRedact receives
    ''' it ByRef. ZeroMemory below gives the same result as New ampREDACTINFO.
    ''' </summary>
    Public Structure ampREDACTINFO
        Public nEngineVersion As Integer
        Public nInputStyle As Integer
        Public nCheckStyle As Integer
        Public nEstDPI As Integer
        Public nPayerRegionCount As Integer
        Public nPayeeRegionCount As Integer
        Public nMicrXRoi As Integer
        Public nMicrYRoi As Integer
        Public nMicrDXRoi As Integer
        Public nMicrDYRoi As Integer
        Public nPayerXRoi As Integer
        Public nPayerYRoi As Integer
        Public nPayerDXRoi As Integer
        Public nPayerDYRoi As Integer
        Public nPayerConfidence As Integer
        Public nPayeeXRoi As Integer
        Public nPayeeYRoi As Integer
        Public nPayeeDXRoi As Integer
        Public nPayeeDYRoi As Integer
        Public nPayeeConfidence As Integer
        Public nSignatureXRoi As Integer
        Public nSignatureYRoi As Integer
        Public nSignatureDXRoi As Integer
        Public nSignatureDYRoi As Integer
        Public nSignatureConfidence As Integer

        Public Sub ZeroMemory()
            nEngineVersion = 0
            nInputStyle = 0
            nCheckStyle = 0
            nEstDPI = 0
            nPayerRegionCount = 0
            nPayeeRegionCount = 0
            nMicrXRoi = 0
            nMicrYRoi = 0
            nMicrDXRoi = 0
            nMicrDYRoi = 0
            nPayerXRoi = 0
            nPayerYRoi = 0
            nPayerDXRoi = 0
            nPayerDYRoi = 0
            nPayerConfidence = 0
            nPayeeXRoi = 0
            nPayeeYRoi = 0
            nPayeeDXRoi = 0
            nPayeeDYRoi = 0
            nPayeeConfidence = 0
            nSignatureXRoi = 0
            nSignatureYRoi = 0
            nSignatureDXRoi = 0
            nSignatureDYRoi = 0
            nSignatureConfidence = 0
        End Sub
    End Structure

    ''' <summary>
    ''' Four Integers, 16 bytes, with no reset method. A New ampRUNSINFO already has all four at
    ''' zero before ampGetRunsInfo fills them ByRef.
    ''' </summary>
    Public Structure ampRUNSINFO
        Public nMinWidth As Integer
        Public nMaxWidth As Integer
        Public nTotalBlackPixels As Integer
        Public nTotalBlackRuns As Integer
    End Structure

    ''' <summary>
    ''' Width sits at offset 0 and height at 8, SymbologyMask at 16, then sixteen Integers from 20
    ''' to 83. The total is rounded up to 88 for Double alignment. There is no reset method, so New
    ''' ampBarArgs is the zeroed starting point.
    ''' </summary>
    Public Structure ampBarArgs
        Public Width As Double
        Public height As Double
        ''' <summary>
        ''' Declared unsigned here, while ampDetectCoupon takes its symbology masks As Integer. A
        ''' mask with the top bit set cannot go through CInt between the two; it needs a
        ''' bit-preserving conversion.
        ''' </summary>
        Public SymbologyMask As UInt32
        Public Orientation As Integer
        Public Quality As Integer
        Public DoChecksum As Integer
        Public iFilter As Integer
        Public PrLarge As Integer
        Public PrMedium As Integer
        Public PrSmall As Integer
        Public Number As Integer
        Public Length As Integer
        Public Fixed As Integer
        Public iPartial As Integer
        Public MaxBars As Integer
        Public MaxAscii As Integer
        Public MaxTime As Integer
        Public ForceResolution As Integer
        Public StartTime As Integer
    End Structure

    ''' <summary>
    ''' One record per barcode found by ampReadBar; the text lies at TextOffset in the text
    ''' buffer that pText points to.
    ''' </summary>
    Public Structure ampBarOut
        ''' <summary>
        ''' pText is pointer-sized, so one record is 44 bytes in a 32-bit process (4 + 10 × 4) and
        ''' 48 in a 64-bit one (8 + 10 × 4). Code stepping through an array of records should use
        ''' Marshal.SizeOf(GetType(ampBarOut)) rather than a fixed stride.
        ''' </summary>
        Public pText As IntPtr
        Public Symbology As Integer
        Public X As Integer
        Public Y As Integer
        Public dx As Integer
        Public dy As Integer
        Public Angle As Integer
        Public ConfValue As Integer
        Public iPartial As Integer
        Public TextOffset As Integer
        Public TextLen As Integer
    End Structure

    ''' <summary>
    ''' Three Integers, blittable. Both ampReadBar and ampGetBarCodeData take this type ByRef.
    ''' </summary>
    Public Structure ampBarPageInfo
        Public BarsRead As Integer
        Public PartialsRead As Integer
        Public TestedBarComponents As Integer
    End Structure

    ''' <summary>
    ''' Eleven Integers, blittable. Filled ByRef by ampGetBarCodeData alongside its ByRef text.
    ''' </summary>
    Public Structure ampBarCodeInfo
        Public TextLen As Integer
        Public Symbology As Integer
        Public Reversed As Integer
        Public rotated As Integer
        Public ConfValue As Integer
        Public Check1 As Integer
        Public Check2 As Integer
        Public dx As Integer
        Public dy As Integer
        Public X As Integer
        Public Y As Integer
    End Structure

    ''' <summary>
    ''' Four Integers, blittable. ampFieldVerify and ampFieldVerifyIrd take one of these as
    ''' minConfidence and a second as outConfidence.
    ''' </summary>
    Public Structure ampFIELDCONFIDENCE
        Public check As Integer
        Public route As Integer
        Public account As Integer
        Public amount As Integer
    End Structure

#Region "Image store"
    ''' <summary>
    ''' Every declaration names "zallefen" without an extension; the runtime adds the platform
    ''' suffix, such as .dll on Windows. The library is loaded at the first call, so a missing file
    ''' raises DllNotFoundException there, and a missing export raises EntryPointNotFoundException.
    ''' The calling convention is the DllImport default, Winapi. CharSet.Ansi only affects String
    ''' parameters. Image handles are plain IntPtr, so nothing on the managed side releases them;
    ''' release goes through an explicit call such as ampFreeImage. pImage is ByRef here so the
    ''' function can write a handle into the caller's variable.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampCreateWorkImage(ByRef pImage As IntPtr, ByVal nMaxWidth As Integer, ByVal nMaxHeight As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampCreateGrayWorkImage(ByRef pImage As IntPtr, ByVal nMaxWidth As Integer, ByVal nMaxHeight As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampCreateColorWorkImage(ByRef pImage As IntPtr, ByVal nMaxWidth As Integer, ByVal nMaxHeight As Integer, ByVal nColorType As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampFreeImage(ByVal pImage As IntPtr) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampCopyImage(ByVal pSource As IntPtr, ByVal pDest As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' Every ByRef Integer passes the address of the caller's variable and receives a value written
    ''' by the function. Only pImage is passed by value.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGetImageMetrics(ByVal pImage As IntPtr, ByRef nWidth As Integer, ByRef nHeight As Integer, ByRef nLeft As Integer, ByRef nTop As Integer, ByRef nMaxWidth As Integer, ByRef nMaxHeight As Integer) As Integer
    End Function
    ''' <summary>
    ''' Same pattern as ampGetImageMetrics with nBitDepth added as an eighth out value.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGetGrayImageMetrics(ByVal pImage As IntPtr, ByRef nWidth As Integer, ByRef nHeight As Integer, ByRef nLeft As Integer, ByRef nTop As Integer, ByRef nMaxWidth As Integer, ByRef nMaxHeight As Integer, ByRef nBitDepth As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampSetImageMetrics(ByVal pImage As IntPtr, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal nLeft As Integer, ByVal nTop As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGetImageResolution(ByVal pImage As IntPtr, ByRef nXRes As Integer, ByRef nYRes As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampSetImageResolution(ByVal pImage As IntPtr, ByVal nXRes As Integer, ByVal nYRes As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampClearImage(ByVal pImage As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' pAddress receives a raw native address. Managed code can reach that memory only through
    ''' Marshal methods or pointers, and the IntPtr itself does not keep anything alive.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGetImageAddress(ByVal pImage As IntPtr, ByRef pAddress As IntPtr) As Integer
    End Function
#End Region

#Region "Files, buffers, clipboard and bitmaps"
    ''' <summary>
    ''' ByVal String parameters go as temporary null-terminated ANSI copies made for the call.
    ''' Characters outside the current ANSI code page do not survive the conversion, which matters
    ''' for file names and option strings.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampLoadImage(ByVal pImage As IntPtr, ByVal szFilename As String, ByVal szOptions As String, ByVal szFileType As String, ByVal nIndex As Integer) As Integer
    End Function
    ''' <summary>
    ''' nCount is written through ByRef.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampCountImages(ByVal szFilename As String, ByVal szOptions As String, ByVal szFileType As String, ByRef nCount As Integer) As Integer
    End Function
    ''' <summary>
    ''' pBuffer is a raw pointer with an explicit size. The caller must supply unmanaged or pinned
    ''' memory that stays valid for the whole call, and nBufferSize must be its length in bytes.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampLoadImageBuffer(ByVal pImage As IntPtr, ByVal szOptions As String, ByVal szFileType As String, ByVal nIndex As Integer, ByVal pBuffer As IntPtr, ByVal nBufferSize As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampSaveImage(ByVal pImage As IntPtr, ByVal szFilename As String, ByVal szOptions As String, ByVal szFileType As String, ByVal nReverse As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampSaveImageEx(ByVal pImage As IntPtr, ByVal szFilename As String, ByVal szOptions As String, ByVal szFileType As String, ByVal nReverse As Integer, ByVal nNoAscii As Integer) As Integer
    End Function
    ''' <summary>
    ''' Same raw-buffer rule as ampLoadImageBuffer. nBufferUsed is ByRef, so the byte count it
    ''' receives comes back in the caller's variable.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampSaveImageBuffer(ByVal pImage As IntPtr, ByVal szOptions As String, ByVal szFileType As String, ByVal nReverse As Integer, ByVal pBuffer As IntPtr, ByVal nBufferSize As Integer, ByRef nBufferUsed As Integer) As Integer
    End Function
    ''' <summary>
    ''' hWnd is a window handle passed through as an IntPtr with no marshalling.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampSaveClipboard(ByVal pImage As IntPtr, ByVal hWnd As IntPtr) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampLoadClipboard(ByVal pImage As IntPtr, ByVal hWnd As IntPtr) As Integer
    End Function
    ''' <summary>
    ''' hDIB and its counterpart hBitmap below are GDI handles passed through as IntPtr values.
    ''' Ownership of the handle stays with the caller.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampLoadDIBHandle(ByVal pImage As IntPtr, ByVal hDIB As IntPtr, ByVal nStyle As Integer, ByVal nThreshold As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampLoadDIBSectionHandle(ByVal pImage As IntPtr, ByVal hBitmap As IntPtr, ByVal nStyle As Integer, ByVal nThreshold As Integer) As Integer
    End Function
    ''' <summary>
    ''' hDIB is ByRef, so a handle written by the function comes back in the caller's variable. rect
    ''' is a blittable ampRECT passed by address.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampCreateScaledDIB(ByVal pImage As IntPtr, ByRef hDIB As IntPtr, ByRef rect As ampRECT) As Integer
    End Function
#End Region

#Region "Image operations"
    ''' <summary>
    ''' Functions with pSource and pDest take two separate image handles. nFlags is an Integer, so
    ''' ampConvertFlags values are passed through CInt.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampConvertImage(ByVal pSource As IntPtr, ByVal pDest As IntPtr, ByVal nFlags As Integer, ByVal nThreshold As Integer) As Integer
    End Function
    ''' <summary>
    ''' dblThreshold and dblValue cross as 8-byte Doubles; nStyle and nOptions as 4-byte Integers.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampThresholdImage(ByVal pSource As IntPtr, ByVal pDest As IntPtr, ByVal nStyle As Integer, ByVal dblThreshold As Double, ByVal dblValue As Double, ByVal nOptions As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampDynamicThreshold(ByVal pSource As IntPtr, ByVal pDest As IntPtr, ByVal dblPCS As Double, ByVal nBlackThreshold As Integer, ByVal nHistogram As Integer, ByVal nLowPass As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGrayAdaptiveThreshold(ByVal pImage As IntPtr, ByVal nStyle As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGreyImageProcess(ByVal pImage As IntPtr, ByVal nOperation As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGrayProcesses(ByVal pImage As IntPtr, ByVal nOperation As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampForceToChangePoint(ByVal pImage As IntPtr) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampInvertImage(ByVal pImage As IntPtr) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGrayMirrorImage(ByVal pImage As IntPtr, ByVal nAxis As Integer) As Integer
    End Function
    ''' <summary>
    ''' The four sizes are passed in the order source width, dest width, source height, dest height,
    ''' not width-then-height per image. Swapping them passes different values without any error
    ''' from the marshaller.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampScaleImage(ByVal pSource As IntPtr, ByVal pDest As IntPtr, ByVal nThreshold As Integer, ByVal nSourceWidth As Integer, ByVal nDestWidth As Integer, ByVal nSourceHeight As Integer, ByVal nDestHeight As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampScaleWidthResolution(ByVal pSource As IntPtr, ByVal pDest As IntPtr, ByVal nXRes As Integer, ByVal nYRes As Integer, ByVal dblWidth As Double) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGrayQuickScaleImage(ByVal pSource As IntPtr, ByVal pDest As IntPtr) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGrayInterpolate(ByVal pSource As IntPtr, ByVal pDest As IntPtr) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampRotateImage(ByVal pSource As IntPtr, ByVal pDest As IntPtr, ByVal nDegrees As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampFilterImage(ByVal pSource As IntPtr, ByVal pDest As IntPtr, ByVal szStyle As String, ByVal szSubcode As String, ByVal nThreshold As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampAnnotateImage(ByVal pImage As IntPtr, ByVal szText As String, ByVal szFontStyle As String, ByVal szFontOptions As String, ByRef rect As ampRECT) As Integer
    End Function
    ''' <summary>
    ''' ampPrepInfo is blittable, so it is passed by address and values written by the function go
    ''' straight into the caller's variable.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampPrepMicr(ByVal pSource As IntPtr, ByVal pDest As IntPtr, ByRef prepInfo As ampPrepInfo) As Integer
    End Function
    ''' <summary>
    ''' prepInfo and quad are blittable and passed by address. Each of the eleven trailing ByRef
    ''' Integers is a pointer to a separate caller variable.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampSobelEdgePrepEx(ByVal pSource As IntPtr, ByVal pDest As IntPtr, ByRef prepInfo As ampPrepInfo, ByVal nImageType As Integer, ByRef quad As ampQUAD, ByVal nMinDx As Integer, ByVal nMinDy As Integer, ByVal nMinGlyphs As Integer, ByVal nTypeGlyph As Integer, ByRef nFoundGlyphs As Integer, ByRef nGlyphX As Integer, ByRef nGlyphY As Integer, ByRef nGlyphDX As Integer, ByRef nGlyphDY As Integer, ByRef nStrengthLeft As Integer, ByRef nStrengthRight As Integer, ByRef nStrengthTop As Integer, ByRef nStrengthBottom As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGetRunsInfo(ByVal pImage As IntPtr, ByRef runsInfo As ampRUNSINFO) As Integer
    End Function
    ''' <summary>
    ''' ampQUALITYINFO is blittable, so its 80 bytes are handed over by address with no copy.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampCheckImageQuality(ByVal pImage As IntPtr, ByRef qualityInfo As ampQUALITYINFO) As Integer
    End Function
#End Region

#Region "Reading"
    ''' <summary>
    ''' ampMICRINFO holds arrays, so each ByRef call copies it into a native buffer before the call
    ''' and back afterwards. Its arrays need the declared lengths, so Initialize or ZeroMemory must
    ''' run before the first call.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampReadMicr(ByVal pImage As IntPtr, ByRef micrInfo As ampMICRINFO) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampReadMicrPage(ByVal pImage As IntPtr, ByRef micrInfo As ampMICRINFO, ByRef nLeft As Integer, ByRef nTop As Integer, ByRef nWidth As Integer, ByRef nHeight As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampReadOCR(ByVal pImage As IntPtr, ByRef ocrInfo As ampOCRINFO) As Integer
    End Function
    ''' <summary>
    ''' The two ampMICRINFO parameters are copied in and out independently, each through its own
    ''' native buffer.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampParseMicr(ByRef micrInfo As ampMICRINFO, ByRef fieldsInfo As ampMICRINFO) As Integer
    End Function
    ''' <summary>
    ''' Each ByRef String crosses as a pointer to an ANSI string pointer. On return a new managed
    ''' String is built from the pointer left in that slot.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampFormatMICRFields(ByVal szSource As String, ByVal nFilter As Integer, ByVal szTranslate As String, ByRef szOutput As String, ByRef szAuxOnUs As String, ByRef szEPC As String, ByRef szRoute As String, ByRef szOnUs As String, ByRef szAmount As String) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampAssembleMICR(ByVal szAuxOnUs As String, ByVal szEPC As String, ByVal szRoute As String, ByVal szOnUs As String, ByVal szAmount As String, ByVal szTranslate As String, ByRef szOutput As String) As Integer
    End Function
    ''' <summary>
    ''' Both structures are copied out and back. ampCARINFO also needs Initialize or ZeroMemory
    ''' first because of its six arrays.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampReadMicrRemit(ByVal pImage As IntPtr, ByRef micrInfo As ampMICRINFO, ByRef carInfo As ampCARINFO, ByRef nLeft As Integer, ByRef nTop As Integer, ByRef nWidth As Integer, ByRef nHeight As Integer) As Integer
    End Function
    ''' <summary>
    ''' Same parameters as ampReadMicrRemit with nRetry inserted by value after carInfo. The
    ''' positions of the four ByRef Integers shift accordingly.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampReadMicrRemitEx(ByVal pImage As IntPtr, ByRef micrInfo As ampMICRINFO, ByRef carInfo As ampCARINFO, ByVal nRetry As Integer, ByRef nLeft As Integer, ByRef nTop As Integer, ByRef nWidth As Integer, ByRef nHeight As Integer) As Integer
    End Function
    ''' <summary>
    ''' Takes ampCameraRes2 (452 bytes), while ampReadScannerForChecks below takes ampCameraRes (392
    ''' bytes). Passing one type's data where the other is expected gives the function a buffer of
    ''' the wrong size.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampReadCameraEx(ByVal pFront As IntPtr, ByVal pBack As IntPtr, ByVal szOptions As String, ByRef szResults As String, ByVal pFrontOut As IntPtr, ByVal pBackOut As IntPtr, ByRef cameraRes As ampCameraRes2, ByRef micrInfo As ampMICRINFO, ByVal pFrontGrayOut As IntPtr, ByVal pBackGrayOut As IntPtr) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampReadScannerForChecks(ByVal pFront As IntPtr, ByVal pBack As IntPtr, ByVal szOptions As String, ByRef szResults As String, ByVal pFrontOut As IntPtr, ByVal pBackOut As IntPtr, ByRef cameraRes As ampCameraRes, ByRef micrInfo As ampMICRINFO) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampReadMicrAutoRedact(ByVal pImage As IntPtr, ByRef micrInfo As ampMICRINFO, ByRef redactInfo As ampREDACTINFO, ByVal nStyle As Integer, ByRef nRedactCount As Integer) As Integer
    End Function
    ''' <summary>
    ''' Each of the three ampMICRINFO parameters is copied separately. In this Vote function and the
    ''' three that follow, all three need their arrays sized before the call.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampVoteMICRRepair(ByVal pImage As IntPtr, ByVal pOutput As IntPtr, ByRef micrInfo As ampMICRINFO, ByRef hardwareInfo As ampMICRINFO, ByRef readInfo As ampMICRINFO) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampVoteMICRRetry(ByVal pImage As IntPtr, ByVal pOutput As IntPtr, ByRef micrInfo As ampMICRINFO, ByRef hardwareInfo As ampMICRINFO, ByRef readInfo As ampMICRINFO) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampVoteIrdRepair(ByVal pImage As IntPtr, ByVal pOutput As IntPtr, ByRef micrInfo As ampMICRINFO, ByRef hardwareInfo As ampMICRINFO, ByRef readInfo As ampMICRINFO) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampVoteIrdRetry(ByVal pImage As IntPtr, ByVal pOutput As IntPtr, ByRef micrInfo As ampMICRINFO, ByRef hardwareInfo As ampMICRINFO, ByRef readInfo As ampMICRINFO) As Integer
    End Function
    ''' <summary>
    ''' The two ampFIELDCONFIDENCE parameters are blittable and passed by address. The three
    ''' ampMICRINFO parameters go through copied buffers.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampFieldVerify(ByVal pImage As IntPtr, ByRef micrInfo As ampMICRINFO, ByRef hardwareInfo As ampMICRINFO, ByRef readInfo As ampMICRINFO, ByRef minConfidence As ampFIELDCONFIDENCE, ByRef outConfidence As ampFIELDCONFIDENCE, ByRef nEngineLevel As Integer, ByRef nMinConf As Integer) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampFieldVerifyIrd(ByVal pImage As IntPtr, ByRef micrInfo As ampMICRINFO, ByRef hardwareInfo As ampMICRINFO, ByRef readInfo As ampMICRINFO, ByRef minConfidence As ampFIELDCONFIDENCE, ByRef outConfidence As ampFIELDCONFIDENCE, ByRef nEngineLevel As Integer, ByRef nMinConf As Integer) As Integer
    End Function
    ''' <summary>
    ''' pBarOut and pAsciiText are raw pointers, so the marshaller neither allocates nor copies
    ''' them. The caller provides the memory and reads ampBarOut records back, for example with
    ''' Marshal.PtrToStructure, stepping by Marshal.SizeOf.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampReadBar(ByVal pImage As IntPtr, ByRef barArgs As ampBarArgs, ByVal pBarOut As IntPtr, ByVal pAsciiText As IntPtr, ByRef pageInfo As ampBarPageInfo) As Integer
    End Function
    ''' <summary>
    ''' Takes the same raw pBarOut pointer that ampReadBar used, plus nIndex. szText comes back as a
    ''' new managed String from the ANSI pointer left in its slot.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGetBarCodeData(ByVal pBarOut As IntPtr, ByRef pageInfo As ampBarPageInfo, ByVal nIndex As Integer, ByVal bPartial As Integer, ByRef szText As String, ByRef barcodeInfo As ampBarCodeInfo) As Integer
    End Function
    ''' <summary>
    ''' The two byte arrays are blittable, so they are pinned and passed as the address of their
    ''' first element, with no length attached. The caller sizes them, and [In, Out] makes the
    ''' function's writes visible afterwards. Each dwSymbologyMask is an Integer, unlike the UInt32
    ''' in ampBarArgs.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampDetectCoupon(ByVal pFront As IntPtr, ByVal pBack As IntPtr, ByVal nForceResolution As Integer, ByVal nFieldsCount As Integer, ByRef nDetected As Integer, ByRef nRotated180 As Integer, ByRef nSide As Integer,
                                           ByVal nFieldType1 As Integer, ByVal dwSymbologyMask1 As Integer, ByVal bChecksum1 As Integer, ByVal nMinLength1 As Integer, ByVal nMaxLength1 As Integer,
                                           ByVal nFieldType2 As Integer, ByVal dwSymbologyMask2 As Integer, ByVal bChecksum2 As Integer, ByVal nMinLength2 As Integer, ByVal nMaxLength2 As Integer,
                                           ByRef nLengthField1 As Integer, ByRef nLengthField2 As Integer, <[In], Out> ByVal byFieldResults1() As Byte, <[In], Out> ByVal byFieldResults2() As Byte,
                                           ByRef nDx1 As Integer, ByRef nDy1 As Integer, ByRef nX1 As Integer, ByRef nY1 As Integer, ByRef nDx2 As Integer, ByRef nDy2 As Integer, ByRef nX2 As Integer, ByRef nY2 As Integer) As Integer
    End Function
#End Region

#Region "Library"
    ''' <summary>
    ''' szVersion is ByRef, so it arrives as a new managed String. The four version parts come back
    ''' through ByRef Integers.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGetFileVersion(ByRef szVersion As String, ByRef nMajor1 As Integer, ByRef nMajor2 As Integer, ByRef nMinor1 As Integer, ByRef nMinor2 As Integer) As Integer
    End Function
    ''' <summary>
    ''' Turns a status code returned by the other functions into text through a ByRef String,
    ''' marshalled as in ampFormatMICRFields.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGetMessageText(ByVal nStatus As Integer, ByRef szMessage As String) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampCheckDLLThreadAttach() As Integer
    End Function
    ''' <summary>
    ''' szTraceFile is converted to an ANSI copy for the call, like the other ByVal String paths.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampTraceEnable(ByVal nEnable As Integer, ByVal szTraceFile As String) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampGetLicenseInfo(ByRef nExpDate As Integer, ByRef nLicenseBits As Integer) As Integer
    End Function
    ''' <summary>
    ''' P1 and P2 are ByRef UInteger, 4-byte unsigned slots the function writes into the caller's
    ''' variables. The Wc declaration below takes exactly the same parameter list.
    ''' </summary>
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampSecurityEnableAppsFile(ByVal szFilename As String, ByVal nProdNum As Integer, ByVal szUserDefName As String, ByRef P1 As UInteger, ByRef P2 As UInteger) As Integer
    End Function
    <DllImport("zallefen", CharSet:=CharSet.Ansi)>
    Public Shared Function ampSecurityEnableAppsFileWc(ByVal szFilename As String, ByVal nProdNum As Integer, ByVal szUserDefName As String, ByRef P1 As UInteger, ByRef P2 As UInteger) As Integer
    End Function
#End Region

End Class
