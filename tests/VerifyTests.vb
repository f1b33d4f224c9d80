Imports System.IO
Imports FenvoRo
Imports Xunit

''' <summary>
''' Tests for MICR verification. Each test prints an E13B code line on a blank check, passes a
''' hardware line to the verifier, and checks the read and verify strings, the per-character
''' confidences and the status codes.
''' </summary>
Public Class VerifyTests

    ''' <summary>
    ''' This is CodeLine with its spaces removed, 40 characters long. It is both the hardware line
    ''' the tests pass in and what a clean read of the printed line gives back.
    ''' </summary>
    Private Const ReadLine As String = "C1234C5A123456789A987654321CB0000012345B"

    ''' <summary>
    ''' The hardware length is taken from the string itself. The returned counts are asserted
    ''' against the lengths of the returned strings, so every call also checks that the two agree.
    ''' </summary>
    Private Shared Function Verify(ByVal img As WelteLio, ByVal nMode As Integer, ByVal szHardware As String, ByRef szRead As String, ByRef szVerify As String) As Integer
        Dim nRead, nVerify As Integer
        Dim nStatus As Integer = img.VerifyMICR(nMode, szHardware.Length, szHardware, szRead, nRead, szVerify, nVerify)
        Assert.Equal(szRead.Length, nRead)
        Assert.Equal(szVerify.Length, nVerify)
        Return nStatus
    End Function

    ''' <summary>
    ''' Collects the confidence for positions 0 to nCount-1 and asserts that each lookup returns 0.
    ''' The result byte, best byte and x position are reused on each pass and then dropped.
    ''' </summary>
    Private Shared Function Confidences(ByVal img As WelteLio, ByVal nCount As Integer) As Integer()
        Dim result(nCount - 1) As Integer
        Dim byResult, byBest As Byte
        Dim nX As Integer
        For i As Integer = 0 To nCount - 1
            Assert.Equal(0, img.getVerifyMICRData(i, byResult, byBest, result(i), nX))
        Next
        Return result
    End Function

    <Fact>
    Public Sub VerifyMICR_AgreesWithAnEqualHardwareLine()
        Dim img As WelteLio = CodeLineCheck()
        Dim szRead As String = "", szVerify As String = ""
        Assert.Equal(0, Verify(img, 0, ReadLine, szRead, szVerify))
        Assert.Equal(ReadLine, szRead)
        Assert.Equal(ReadLine, szVerify)
        Assert.All(Confidences(img, ReadLine.Length), Sub(n) Assert.Equal(1, n))
        Dim byResult, byBest As Byte
        Dim nConf, nX As Integer
        ' The index ReadLine.Length is one past the last character. The call returns this non-zero
        ' code rather than 0.
        Assert.Equal(-2147024809, img.getVerifyMICRData(ReadLine.Length, byResult, byBest, nConf, nX))

        Assert.Equal(0, Verify(img, 1, ReadLine, szRead, szVerify))
        Assert.Equal(ReadLine, szVerify)
        Assert.Equal(47, Verify(img, 2, ReadLine, szRead, szVerify))
        Assert.Equal("", szVerify)
        Assert.Equal(47, Verify(img, 0, New String("1"c, 120), szRead, szVerify))
    End Sub

    <Fact>
    Public Sub VerifyMICR_RepairsARejectAndMarksADifference()
        ' The "~" after "5A12345" is read as a reject. In the read string it sits at index 13,
        ' where the hardware line has "6". The verify string takes the hardware character there,
        ' that position gets confidence 2, and doneRepair becomes 1.
        Dim img As WelteLio = CodeLineCheck("C1234C 5A12345~6789A 987654321C B0000012345B")
        Dim szRead As String = "", szVerify As String = ""
        Assert.Equal(0, Verify(img, 0, ReadLine, szRead, szVerify))
        Assert.Equal("*"c, szRead(13))
        Assert.Equal(ReadLine, szVerify)
        Assert.Equal(2, Confidences(img, ReadLine.Length)(13))
        Assert.Equal(1, img.doneRepair)

        ' Only the last account digit changes. "987654321" starts at index 18, so index 18+8 = 26
        ' compares a read "1" with a hardware "0" and gets confidence 3. Index 0 still agrees and
        ' gets confidence 1.
        Dim szOther As String = ReadLine.Replace("987654321", "987654320")
        Assert.Equal(0, Verify(img, 0, szOther, szRead, szVerify))
        Dim conf() As Integer = Confidences(img, ReadLine.Length)
        Assert.Equal(3, conf(ReadLine.IndexOf("987654321") + 8))
        Assert.Equal(1, conf(0))

        ' After SetVerifyRetry(1), the same inputs leave the reject as "*" in the verify string,
        ' with confidence 0 at index 13.
        img.SetVerifyRetry(1)
        Assert.Equal(0, Verify(img, 0, ReadLine, szRead, szVerify))
        Assert.Equal("*"c, szVerify(13))
        Assert.Equal(0, Confidences(img, ReadLine.Length)(13))
    End Sub

    <Fact>
    Public Sub VerifyMICRField_GivesFieldConfidences()
        ' The reject is inside the routing field, so only that field's confidence should drop.
        Dim img As WelteLio = CodeLineCheck("C1234C 5A12~3456789A 987654321C B0000012345B")
        Dim szRead As String = "", szVerify As String = ""
        Dim nRead, nVerify As Integer
        Assert.Equal(0, img.VerifyMICRField(0, ReadLine.Length, ReadLine, szRead, nRead, szVerify, nVerify))
        Dim nCheck, nRoute, nAccount, nAmount, nLevel, nMin As Integer
        ' The routing field reports 40 and the other fields report 100. The level is 1, and the
        ' minimum of 40 equals the lowest field.
        img.GetFieldVerifyResultMinConf(nCheck, nRoute, nAccount, nAmount)
        Assert.Equal({100, 40, 100, 100}, {nCheck, nRoute, nAccount, nAmount})
        img.GetFieldVerifyResultData(nLevel, nMin)
        Assert.Equal({1, 40}, {nLevel, nMin})

        ' Changing the amount digit 5 to 6 drops the amount confidence to 0, and the overall
        ' minimum follows it to 0.
        Assert.Equal(0, img.VerifyMICRField(1, ReadLine.Length, ReadLine.Replace("12345B", "12346B"), szRead, nRead, szVerify, nVerify))
        img.GetFieldVerifyResultMinConf(nCheck, nRoute, nAccount, nAmount)
        Assert.Equal({100, 40, 100, 0}, {nCheck, nRoute, nAccount, nAmount})
        img.GetFieldVerifyResultData(nLevel, nMin)
        Assert.Equal(0, nMin)

        ' A 5-character line, mode 2 and a 120-character line each give 47. After the last of
        ' these calls, both output strings are empty.
        Assert.Equal(47, img.VerifyMICRField(0, 5, "12345", szRead, nRead, szVerify, nVerify))
        Assert.Equal(47, img.VerifyMICRField(2, ReadLine.Length, ReadLine, szRead, nRead, szVerify, nVerify))
        Assert.Equal(47, img.VerifyMICRField(0, 120, New String("1"c, 120), szRead, nRead, szVerify, nVerify))
        Assert.Equal({"", ""}, {szRead, szVerify})
    End Sub

    ''' <summary>
    ''' Builds an info structure with MinCon 80, NoBlanks 1 and Code 1. The given line is copied
    ''' into resultchar and lastchar is set to its length; the default empty line leaves lastchar at
    ''' 0.
    ''' </summary>
    Private Shared Function Info(Optional ByVal szLine As String = "") As ZalleFenAPI.ampMICRINFO
        Dim mi As New ZalleFenAPI.ampMICRINFO
        mi.Initialize()
        mi.MinCon = 80
        mi.NoBlanks = 1
        mi.Code = 1
        WelteLio.StringToBytes(szLine, mi.resultchar)
        mi.lastchar = szLine.Length
        Return mi
    End Function

    <Fact>
    Public Sub ZalleFenVerify_RunsEachModeOnAWorkImage()
        ' The check is saved as a PBM file so that the native API can load it into a work image.
        Dim szPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pbm")
        Assert.Equal(0, CodeLineCheck("C1234C 5A12~3456789A 987654321C B0000012345B").SaveImage(szPath, "", ""))
        Dim pImage As IntPtr
        Assert.Equal(0, ZalleFenAPI.ampCreateWorkImage(pImage, 0, 0))
        Assert.Equal(0, ZalleFenAPI.ampLoadImage(pImage, szPath, "", "", 0))
        ' Finally frees the native image even if an assertion fails.
        Try
            Dim engine As New ZalleFenVerify()
            ' With no input image set, a work-image run returns INVARG. After an image is set, a
            ' file-source run still returns INVARG.
            Assert.Equal(ZalleFenVerify.AMPTPERR_INVARG, engine.amptpRunVerify(ZalleFenVerify.VP_MICRVERIFYMODE, ZalleFenVerify.VPSOURCE_WORKIMAGE))
            engine.amptpSetInputWorkImage(pImage)
            Assert.Equal(ZalleFenVerify.AMPTPERR_INVARG, engine.amptpRunVerify(ZalleFenVerify.VP_MICRVERIFYMODE, ZalleFenVerify.VPSOURCE_FILE))

            Dim hardware As ZalleFenAPI.ampMICRINFO = Info(ReadLine)
            WelteLio.StringToBytes("123456789", hardware.route)
            WelteLio.StringToBytes("1234", hardware.check)
            WelteLio.StringToBytes("987654321", hardware.account)
            WelteLio.StringToBytes("12345", hardware.amount)
            Dim result As ZalleFenAPI.ampMICRINFO = Info()
            Dim nLevel As Integer
            ' Modes below VP_MICRVERIFYMODE are field modes. The info and read structures are
            ' reset on each pass, so results from one mode do not carry into the next.
            For nMode As Integer = ZalleFenVerify.VP_FIELDVERIFYMODE To ZalleFenVerify.VP_IRDVERIFYMODE
                engine.amptpSetVerifyInfoStructure(Info())
                engine.amptpSetVerifyReadInfoStructure(Info())
                engine.amptpSetVerifyHardwareInfoStructure(hardware)
                Assert.Equal(0, engine.amptpRunVerify(nMode, ZalleFenVerify.VPSOURCE_WORKIMAGE))
                engine.amptpGetVerifyOpEngineLevel(nLevel)
                engine.amptpGetVerifyOpInfoStructure(result)
                ' The "~" after "5A12" reads as "*" at index 10: C, 1, 2, 3, 4, C, 5, A, 1, 2,
                ' then the reject.
                Assert.Equal("*"c, ChrW(result.resultchar(10)))
                engine.amptpGetVerifyOpReadInfoStructure(result)
                If nMode < ZalleFenVerify.VP_MICRVERIFYMODE Then
                    Assert.Equal(1, nLevel)
                    Assert.Equal(40, engine.amptpGetVerifyOpRouteFieldConfidence())
                    Assert.Equal(100, engine.amptpGetVerifyOpCheckFieldConfidence())
                    Assert.Equal(100, engine.amptpGetVerifyOpAccountFieldConfidence())
                    Assert.Equal(100, engine.amptpGetVerifyOpAmountFieldConfidence())
                    Assert.Equal(40, engine.amptpGetVerifyOpTotalConfidence())
                    Assert.Equal("123456789", WelteLio.BytesToString(result.route))
                Else
                    Assert.Equal(0, nLevel)
                    Assert.Equal(0, engine.amptpGetVerifyOpTotalConfidence())
                    Assert.Equal(ReadLine, WelteLio.BytesToString(result.resultchar))
                    Assert.Equal(2, result.percent(10))
                End If
                ' The hardware structure comes back still holding ReadLine.
                engine.amptpGetVerifyOpHardwareInfoStructure(result)
                Assert.Equal(ReadLine, WelteLio.BytesToString(result.resultchar))
            Next
        Finally
            ZalleFenAPI.ampFreeImage(pImage)
        End Try
    End Sub

End Class
