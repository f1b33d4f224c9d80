Imports FenvoRo
Imports Xunit

Public Class CheckReadTests

    ''' <summary>
    ''' The code line as the reader returns it. The tests expect aux "1234" between the first pair
    ''' of C symbols, route "123456789" between the A symbols, and on-us "987654321C" after them.
    ''' </summary>
    Private Const ReadLine As String = "C1234C5A123456789A987654321CB0000012345B"

    Private Shared Function RemitCheck(Optional ByVal szAmount As String = "125.00") As WelteLio
        ' Each remit field gets its own labeled region: amount at left 300 and top 60, date at
        ' left 280 and top 20, check number at left 330 and top 5.
        Return NewCheck("E13B|" & CodeLine & "|10|170|390|190", "AMOUNT|" & szAmount & "|300|60|380|80",
                        "DATE|12/01/2026|280|20|380|40", "CHECKNO|1001|330|5|380|15")
    End Function

    <Fact>
    Public Sub ReadMICRRemit_ReturnsTheCodeLineAndRemitFields()
        Dim img As WelteLio = RemitCheck()
        Dim szMicr As String = "", szAmount As String = "", szDate As String = "", szNumber As String = ""
        Dim nMicr, nAmount, nDate, nNumber As Integer
        Assert.Equal(0, img.ReadMICRRemit(szMicr, nMicr, szAmount, nAmount, szDate, nDate, szNumber, nNumber))
        ' The reads come back as text through ByRef strings, with their lengths in the matching
        ' integers: 6, 10 and 4.
        Assert.Equal({ReadLine, "125.00", "12/01/2026", "1001"}, {szMicr, szAmount, szDate, szNumber})
        Assert.Equal({ReadLine.Length, 6, 10, 4}, {nMicr, nAmount, nDate, nNumber})
        Assert.Equal(100, img.remitAmountConfidence)
        Assert.Equal(100, img.remitDateConfidence)
        Assert.Equal(100, img.remitCheckNumberConfidence)
        ' The alternate reads stay empty when the main read has full confidence.
        Assert.Equal({"", "", ""}, {img.remitAlternateAmount, img.remitAlternateDate, img.remitAlternateCheckNumber})

        Dim t, l, r, b As Integer
        ' The region getters return top, left, right, bottom, which is a different order from the
        ' spec strings. The amount spec 300|60|380|80 therefore comes back as 60, 300, 380, 80.
        img.GetRemitAmountRegion(t, l, r, b)
        Assert.Equal({60, 300, 380, 80}, {t, l, r, b})
        img.GetRemitDateRegion(t, l, r, b)
        Assert.Equal({20, 280, 380, 40}, {t, l, r, b})
        img.GetRemitCheckNumberRegion(t, l, r, b)
        Assert.Equal({5, 330, 380, 15}, {t, l, r, b})
        ' The check region is the union of the three remit regions: the smallest top and left (5
        ' and 280) and the largest right and bottom (380 and 80).
        img.GetRemitCheckRegion(t, l, r, b)
        Assert.Equal({5, 280, 380, 80}, {t, l, r, b})
        img.GetMICRRegion(t, l, r, b)
        Assert.Equal({170, 10, 390, 190}, {t, l, r, b})
    End Sub

    <Fact>
    Public Sub ReadMICRRemitEx_ASmudgedAmountLowersItsConfidence()
        ' A tilde in the amount is expected to be read through as 125.00, but its confidence drops
        ' from 100 to 40.
        Dim img As WelteLio = RemitCheck("12~5.00")
        Dim szMicr As String = "", szAmount As String = "", szDate As String = "", szNumber As String = ""
        Dim nMicr, nAmount, nDate, nNumber As Integer
        Assert.Equal(0, img.ReadMICRRemitEx(0, szMicr, nMicr, szAmount, nAmount, szDate, nDate, szNumber, nNumber))
        Assert.Equal({ReadLine, "125.00", "12/01/2026", "1001"}, {szMicr, szAmount, szDate, szNumber})
        Assert.Equal(40, img.remitAmountConfidence)
        Assert.Equal(100, img.remitDateConfidence)
    End Sub

    <Fact>
    Public Sub ReadMICRRemit_WithNothingToReadOrNoImage()
        ' The outputs start as "x" so the test can show that a failed read clears them to empty
        ' strings.
        Dim szMicr As String = "x", szAmount As String = "x", szDate As String = "x", szNumber As String = "x"
        Dim nMicr, nAmount, nDate, nNumber As Integer
        ' An image with no code line or remit fields returns 67. A blank check gives the same
        ' result.
        Assert.Equal(67, NewCheck("PLAIN|hello|10|10|100|30").ReadMICRRemit(szMicr, nMicr, szAmount, nAmount, szDate, nDate, szNumber, nNumber))
        Assert.Equal({"", "", "", ""}, {szMicr, szAmount, szDate, szNumber})
        Assert.Equal(67, NewCheck().ReadMICRRemitEx(0, szMicr, nMicr, szAmount, nAmount, szDate, nDate, szNumber, nNumber))
        ' A WelteLio with no image loaded returns 1 instead of 67.
        Assert.Equal(1, New WelteLio().ReadMICRRemit(szMicr, nMicr, szAmount, nAmount, szDate, nDate, szNumber, nNumber))
        Assert.Equal(1, New WelteLio().ReadMICRRemitEx(0, szMicr, nMicr, szAmount, nAmount, szDate, nDate, szNumber, nNumber))
    End Sub

    <Fact>
    Public Sub ReadCamera_FromTheWorkImageIntoAnOutputBuffer()
        Dim img As WelteLio = CodeLineCheck()
        Dim szLine As String = ""
        Dim nCount As Integer
        ' The third argument, 0, names the output buffer. The -1 arguments leave the other image
        ' slots unused, so the source is the work image.
        Assert.Equal(0, img.ReadCamera(-1, -1, 0, -1, "", szLine, nCount))
        Assert.Equal(ReadLine, szLine)
        Dim szAux As String = "", szRoute As String = "", szOnUs As String = ""
        Dim nOK, nConf, nImagesOK, nDark, nLight, nNotSize, nRearMissing, nFrontMissing As Integer
        Assert.Equal(0, img.GetReadCameraResults(szAux, szRoute, szOnUs, nOK, nConf, nImagesOK, nDark, nLight, nNotSize, nRearMissing, nFrontMissing))
        Assert.Equal({"1234", "123456789", "987654321C"}, {szAux, szRoute, szOnUs})
        ' With no back image given, nRearMissing is 1 while nFrontMissing stays 0.
        Assert.Equal({1, 100, 1, 0, 0, 0, 1, 0}, {nOK, nConf, nImagesOK, nDark, nLight, nNotSize, nRearMissing, nFrontMissing})
        Dim nOrientation, x, y, w, h, rx, ry, s4, s5, s6, s7, s8 As Integer
        Assert.Equal(0, img.GetMoreReadCameraResults(nOrientation, x, y, w, h, rx, ry, s4, s5, s6, s7, s8))
        ' The test expects a 400 by 200 image found at the origin, not rotated, with 200 in both
        ' rx and ry.
        Assert.Equal({0, 0, 0, 400, 200, 200, 200}, {nOrientation, x, y, w, h, rx, ry})

        ' Pasting buffer 0 back must reproduce the same black pixel count, so the read leaves an
        ' exact copy of the work image there.
        Dim nBlack As Integer = BlackPixels(img)
        Assert.Equal(0, img.PasteImageFromBuffer(0))
        Assert.Equal(nBlack, BlackPixels(img))
    End Sub

    <Fact>
    Public Sub ReadCameraEx_FromBuffersWithABackImage()
        Dim img As WelteLio = CodeLineCheck()
        ' The check goes into buffer 2 and a cleared image into buffer 3, which are then passed as
        ' front and back.
        Assert.Equal(0, img.CopyImageToBuffer(2))
        Assert.Equal(0, img.ClearImage(0))
        Assert.Equal(0, img.CopyImageToBuffer(3))
        Dim szLine As String = ""
        Dim nCount As Integer
        Assert.Equal(0, img.ReadCameraEx(2, 3, 0, 1, "", szLine, nCount, 4, -1))
        Assert.Equal(ReadLine, szLine)
        Dim szAux As String = "", szRoute As String = "", szOnUs As String = ""
        Dim nOK, nConf, nImagesOK, nDark, nLight, nNotSize, nRearMissing, nFrontMissing As Integer
        Assert.Equal(0, img.GetReadCameraResults(szAux, szRoute, szOnUs, nOK, nConf, nImagesOK, nDark, nLight, nNotSize, nRearMissing, nFrontMissing))
        ' Because a back image was supplied, even a blank one, nRearMissing is 0 here.
        Assert.Equal({1, 0, 0}, {nOK, nRearMissing, nFrontMissing})

        ' With gray images enabled, buffer 4, the eighth argument of the read, pastes back at 8
        ' bits per pixel.
        img.grayImageEnable = 1
        Assert.Equal(0, img.PasteImageFromBuffer(4))
        Assert.Equal(8, img.pixelBitDepth)
        Assert.Equal(ReadLine, szLine)
        ' Buffer 1 came from the fourth argument and is expected to hold an image with no black
        ' pixels.
        Assert.Equal(0, img.PasteImageFromBuffer(1))
        Assert.Equal(0, BlackPixels(img))

        ' Returns 47 when one buffer number fills two output slots: 0 twice here, and 5 twice on
        ' the next line.
        Assert.Equal(47, img.ReadCameraEx(2, 3, 0, 0, "", szLine, nCount, -1, -1))
        Assert.Equal(47, img.ReadCameraEx(2, 3, 5, -1, "", szLine, nCount, 5, -1))
        ' Buffer number 12 throws in both the extended and the plain read.
        Assert.Throws(Of Exception)(Function() img.ReadCameraEx(12, -1, -1, -1, "", szLine, nCount, -1, -1))
        Assert.Throws(Of Exception)(Function() img.ReadCamera(12, -1, -1, -1, "", szLine, nCount))
    End Sub

    <Fact>
    Public Sub ReadScanner_FlagsATooDarkFront()
        Dim img As WelteLio = CodeLineCheck()
        Dim szLine As String = ""
        Dim nCount As Integer
        Assert.Equal(0, img.ReadScanner(-1, -1, 0, -1, "", szLine, nCount))
        Assert.Equal(ReadLine, szLine)
        Dim szAux As String = "", szRoute As String = "", szOnUs As String = ""
        Dim nOK, nConf, nImagesOK, nDark, nLight, nNotSize, nRearMissing, nFrontMissing As Integer
        Assert.Equal(0, img.GetReadScannerResults(szAux, szRoute, szOnUs, nOK, nConf, nImagesOK, nDark, nLight, nNotSize, nRearMissing, nFrontMissing))
        Assert.Equal({"1234", "123456789", "987654321C"}, {szAux, szRoute, szOnUs})
        ' The scanner variant reports the same fields and marks the back as missing when none is
        ' given.
        Assert.Equal({1, 1, 0, 1}, {nOK, nImagesOK, nDark, nRearMissing})

        ' Every tenth pixel is 0 and the rest are 1. In P1 PBM, 1 is black, so 180 of the 200
        ' pixels are black.
        Dim pixels(199) As String
        For i As Integer = 0 To 199
            pixels(i) = If(i Mod 10 = 0, "0", "1")
        Next
        Assert.Equal(0, img.LoadImage(WriteFile(".pbm", "P1", "20 10", String.Join(" ", pixels)), "", "", 0))
        Assert.Equal(0, img.ReadScanner(-1, -1, -1, -1, "", szLine, nCount))
        Assert.Equal(0, img.GetReadScannerResults(szAux, szRoute, szOnUs, nOK, nConf, nImagesOK, nDark, nLight, nNotSize, nRearMissing, nFrontMissing))
        ' The mostly black image sets only the dark flag, and neither the read nor the image
        ' counts as OK.
        Assert.Equal({0, 0, 1, 0, 0}, {nOK, nImagesOK, nDark, nLight, nNotSize})
        ' Buffer number 10 in the second slot throws.
        Assert.Throws(Of Exception)(Function() img.ReadScanner(-1, 10, -1, -1, "", szLine, nCount))
    End Sub

    <Fact>
    Public Sub ReadAutoRedact_WhitensPayerPayeeAndSignature()
        Dim img As WelteLio = NewCheck("E13B|" & CodeLine & "|10|170|390|190", "PAYER|JOHN DOE|10|10|150|30",
                                       "PAYEE|ACME|60|60|250|80", "SIGNATURE|J~D|260|120|390|150")
        ' The baseline is a check with only the code line, so matching its black count shows that
        ' payer, payee and signature were all whitened.
        Dim nCodeLineBlack As Integer = BlackPixels(CodeLineCheck())
        Dim szLine As String = ""
        Dim nCount As Integer
        Assert.Equal(0, img.ReadAutoRedact(szLine, 2, nCount))
        Assert.Equal(ReadLine, szLine)
        ' The count of 3 matches the three redacted areas: payer, payee and signature.
        Assert.Equal(3, nCount)
        Assert.Equal(nCodeLineBlack, BlackPixels(img))

        Dim nVersion, nInput, nCheckStyle, nDpi, nPayers, nPayees As Integer
        img.GetRedactInfo(nVersion, nInput, nCheckStyle, nDpi, nPayers, nPayees)
        Assert.Equal({1, 2, 2, 200, 1, 1}, {nVersion, nInput, nCheckStyle, nDpi, nPayers, nPayees})
        Dim x, y, dx, dy, nConf As Integer
        img.GetRedactMICRInfo(x, y, dx, dy)
        ' Redaction boxes are position plus size. The code line spans 390 - 10 = 380 across and
        ' 190 - 170 = 20 down.
        Assert.Equal({10, 170, 380, 20}, {x, y, dx, dy})
        img.GetRedactPayerInfo(x, y, dx, dy, nConf)
        Assert.Equal({10, 10, 140, 20, 100}, {x, y, dx, dy, nConf})
        img.GetRedactPayeeInfo(x, y, dx, dy, nConf)
        Assert.Equal({60, 60, 190, 20, 100}, {x, y, dx, dy, nConf})
        img.GetRedactSignatureInfo(x, y, dx, dy, nConf)
        ' The signature box is 130 by 30, and its tilde lowers its confidence to 40.
        Assert.Equal({260, 120, 130, 30, 40}, {x, y, dx, dy, nConf})

        ' Without an image the call returns 1 and sets the count to 0.
        Assert.Equal(1, New WelteLio().ReadAutoRedact(szLine, 2, nCount))
        Assert.Equal(0, nCount)
    End Sub

End Class
