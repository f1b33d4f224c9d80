Imports FenvoRo
Imports Xunit

Public Class MicrTests

    Private Const ReadLine As String = "C1234C5A123456789A987654321CB0000012345B"

    Private Shared Function Read(ByVal img As WelteLio, Optional ByVal nExpected As Integer = 0) As String
        Dim szLine As String = ""
        Dim nCount As Integer
        Assert.Equal(nExpected, img.ReadMICR(szLine, nCount))
        Assert.Equal(szLine.Length, nCount)
        Return szLine
    End Function

    Private Shared Function Region(ByVal img As WelteLio) As Integer()
        Dim t, l, r, b As Integer
        img.GetMICRRegion(t, l, r, b)
        Return {t, l, r, b}
    End Function

    <Fact>
    Public Sub ReadMICR_ReadsTheCodeLineRegionAndFields()
        Dim img As WelteLio = CodeLineCheck()
        Assert.Equal(ReadLine, Read(img))
        Assert.Equal({170, 10, 390, 190}, Region(img))
        Dim szAll As String = "", szAccount As String = "", szEPC As String = "", szRoute As String = "", szCheck As String = "", szAmount As String = ""
        Assert.Equal(0, img.getMICRFields(szAll, szAccount, szEPC, szRoute, szCheck, szAmount))
        Assert.Equal({ReadLine, "987654321C", "5", "123456789", "1234", "0000012345"}, {szAll, szAccount, szEPC, szRoute, szCheck, szAmount})
        Assert.Equal(0, img.done180)
        Assert.Equal(0, img.doneCombo)
    End Sub

    <Fact>
    Public Sub ReadMICR_WithoutImageOrCodeLine()
        Assert.Equal("", Read(New WelteLio(), 1))
        Assert.Equal("", Read(NewCheck("PLAIN|hello|10|10|100|30"), 67))
    End Sub

    <Fact>
    Public Sub ReadMICR_ASmudgedCharacterBelowMinConfIsRejected()
        Dim img As WelteLio = CodeLineCheck("C1234C 5A12345~6789A 987654321C B0000012345B")
        Dim szLine As String = Read(img)
        Dim nPos As Integer = szLine.IndexOf("*"c)
        Assert.Equal(13, nPos)
        Dim byResult, byBest As Byte
        Dim nConf, nX As Integer
        Assert.Equal(0, img.getMICRData(nPos, byResult, byBest, nConf, nX))
        Assert.Equal({CByte(AscW("*"c)), CByte(AscW("6"c))}, {byResult, byBest})
        Assert.Equal(40, nConf)
        Assert.NotEqual(0, img.getMICRData(szLine.Length, byResult, byBest, nConf, nX))

        Assert.Equal(0, img.setMICRData(nPos, CByte(AscW("6"c)), CByte(AscW("6"c)), 99, nX))
        Assert.Equal(0, img.getMICRData(nPos, byResult, byBest, nConf, nX))
        Assert.Equal({CByte(AscW("6"c)), 99}, {byResult, CByte(nConf)})

        img.SetMICRMinConf(30)
        Assert.Equal(ReadLine, Read(img))
    End Sub

    <Fact>
    Public Sub ReadMICR_ComboModeAcceptsACleanFirstRead()
        Dim img As WelteLio = CodeLineCheck()
        img.enableComboMode = -1
        Assert.Equal(ReadLine, Read(img))
        Assert.Equal(1, img.doneCombo)
        Assert.Equal(0, img.doneImageUpdate)
    End Sub

    <Fact>
    Public Sub ReadMICR_PrescalesAndPreparesALowResolutionImage()
        Dim img As WelteLio = CodeLineCheck()
        img.xResolution = 100
        img.SetDoPrescale(1)
        img.SetDoImagePrep(1, 0)
        img.SetDoImageUpdate(1)
        Assert.Equal(ReadLine, Read(img))
        Assert.Equal({340, 20, 780, 380}, Region(img))
        Assert.Equal(1, img.doneImageUpdate)
        Dim l, t, w, h As Integer
        Assert.Equal(0, img.GetWindow(l, t, w, h))
        Assert.Equal({800, 400}, {w, h})
    End Sub

    <Fact>
    Public Sub ReadMICR_DespecklesAndRejectsAnUnknownFilter()
        Dim img As WelteLio = CodeLineCheck()
        img.SetImageFilter(1, 201, 2)
        Assert.Equal(ReadLine, Read(img))
        img.SetImageFilter(1, 999, 2)
        Read(img, 47)
    End Sub

    <Fact>
    Public Sub ReadMICR_BottomCropIsUndone()
        Dim img As WelteLio = CodeLineCheck()
        img.SetBottomCropDistance(0.25)
        Read(img, 67)
        Dim l, t, w, h As Integer
        Assert.Equal(0, img.GetWindow(l, t, w, h))
        Assert.Equal(200, h)
    End Sub

    <Fact>
    Public Sub ReadMICR_ReadsAnOcrBLine()
        Dim img As WelteLio = NewCheck("OCRB|ABC 123|10|150|290|170")
        img.SetOCRBEnable(1, 0)
        Assert.Equal("ABC 123", Read(img))
        Assert.Equal({150, 10, 290, 170}, Region(img))
    End Sub

    <Fact>
    Public Sub ReadMICR_ReadsAnUpsideDownLineOnlyWithDo180()
        Dim img As WelteLio = CodeLineCheck()
        Assert.Equal(0, img.RotateImageToBuffer(180, 1))
        Assert.Equal(0, img.PasteImageFromBuffer(1))
        Read(img, 67)
        img.SetDo180(1)
        Assert.Equal(ReadLine, Read(img))
        Assert.Equal(1, img.done180)
        Assert.Equal({10, 10, 390, 30}, Region(img))
    End Sub

    <Fact>
    Public Sub ReadMICR_CameraAndScannerModes()
        Dim img As WelteLio = CodeLineCheck()
        img.enableCameraMode = 1
        Assert.Equal(ReadLine, Read(img))
        Assert.Equal({170, 10, 390, 190}, Region(img))
        img.enableCameraMode = 0
        img.enableScannerMode = 1
        img.SetDoImageUpdate(1)
        Assert.Equal(ReadLine, Read(img))
        Assert.Equal(1, img.doneImageUpdate)
    End Sub

    <Fact>
    Public Sub ReadMICRPage_ReadsALineAnywhereAndAcceptsACleanComboRead()
        Dim img As WelteLio = NewCheck("E13B|" & CodeLine & "|10|20|390|40")
        Dim szLine As String = ""
        Dim nCount As Integer
        Assert.Equal(0, img.ReadMICRPage(szLine, nCount))
        Assert.Equal(ReadLine, szLine)
        Assert.Equal({20, 10, 390, 40}, Region(img))
        Assert.Equal(0, img.doneCombo)
        img.enableComboMode = -1
        Assert.Equal(0, img.ReadMICRPage(szLine, nCount))
        Assert.Equal(1, img.doneCombo)
        Assert.Equal(1, New WelteLio().ReadMICRPage(szLine, nCount))
    End Sub

    <Fact>
    Public Sub AssembleAndFormat_RoundTripTheFields()
        Dim img As New WelteLio()
        Dim szLine As String = ""
        Assert.Equal(0, img.AssembleMICR("1234", "5", "123456789", "987654321C", "0000012345", "", szLine))
        Assert.Equal(ReadLine, szLine)
        Dim szOut As String = "", szAux As String = "", szEPC As String = "", szRoute As String = "", szOnUs As String = "", szAmount As String = ""
        Assert.Equal(0, img.FormatMICRFields(szLine, 0, "", szOut, szAux, szEPC, szRoute, szOnUs, szAmount))
        Assert.Equal({ReadLine, "1234", "5", "123456789", "987654321C", "0000012345"}, {szOut, szAux, szEPC, szRoute, szOnUs, szAmount})
    End Sub

    <Fact>
    Public Sub AssembleAndFormat_UseATranslateTable()
        Dim img As New WelteLio()
        Const Table As String = "0123456789:;<= @g"
        Dim szLine As String = ""
        Assert.Equal(0, img.AssembleMICR("", "", "123456789", "42<", "", Table, szLine))
        Assert.Equal(":123456789:42<", szLine)
        Dim szOut As String = "", szAux As String = "", szEPC As String = "", szRoute As String = "", szOnUs As String = "", szAmount As String = ""
        Assert.Equal(0, img.FormatMICRFields("<77< :123456789: 42< ;100;", 1, Table, szOut, szAux, szEPC, szRoute, szOnUs, szAmount))
        Assert.Equal({"C77CA123456789A42CB100B", "77", "", "123456789", "42C", "100"}, {szOut, szAux, szEPC, szRoute, szOnUs, szAmount})
        Assert.Equal(47, img.FormatMICRFields("", 0, "", szOut, szAux, szEPC, szRoute, szOnUs, szAmount))
    End Sub

End Class
