Imports FenvoRo
Imports Xunit

''' <summary>
''' Each spec string is read as symbology, text, left, top, right, bottom, as the origin and size
''' assertions below show. This image carries four 128 or 3of9 codes, one QR code, a two-character
''' code and a text with a tilde.
''' </summary>
Public Class BarcodeCouponTests

    Private Shared Function BarcodeCheck() As WelteLio
        Return NewCheck("128|ABC123|20|20|200|60", "3of9|XYZ789|220|20|390|60", "QR|QRTEXT|20|100|100|160",
                        "128|AB|120|100|200|130", "3of9|PA~RT1|220|100|390|130")
    End Function

    <Fact>
    Public Sub ScanBarCodes_FindsTheMaskedSymbologies()
        ' The mask must be set before ScanBarCodes, or the scan throws, as the next test shows.
        Dim img As WelteLio = BarcodeCheck()
        img.symbologyMask = CUInt(WelteLio.e_128 Or WelteLio.e_3of9)
        ' A minimum length of 3 drops the two-character "AB" code. That leaves ABC123 and XYZ789
        ' as full reads and PA~RT1 as the only partial one.
        img.minLength = 3
        Assert.Equal(0, img.ScanBarCodes())
        Assert.Equal(2, img.count)
        Assert.Equal(1, img.partialCount)
        ' All five codes are counted as tested, including the QR code the mask leaves out, so
        ' numberTested counts candidates before mask and length filtering.
        Assert.Equal(5, img.numberTested)

        ' Index runs over full reads and then partial ones, so valid values are 0 to count +
        ' partialCount - 1, here 0 to 2.
        img.index = 0
        ' Width and height are derived from the corners: 200 - 20 = 180 and 60 - 20 = 40.
        Assert.Equal({"ABC123", WelteLio.e_128.ToString(), "20", "20", "180", "40"},
                     {img.text, img.symbology.ToString(), img.xOrigin.ToString(), img.yOrigin.ToString(), img.barWidth.ToString(), img.barHeight.ToString()})
        Assert.False(img.rotated)
        Assert.False(img.partial_)
        Assert.Equal(100, img.confidence)
        img.index = 1
        Assert.Equal("XYZ789", img.text)
        Assert.Equal(WelteLio.e_3of9, img.symbology)
        img.index = 2
        ' The tilde is expected to be dropped from the text and to cut confidence from 100 to 40.
        Assert.True(img.partial_)
        Assert.Equal("PART1", img.text)
        Assert.Equal(40, img.confidence)
        Assert.Throws(Of Exception)(Sub() img.index = 3)
        ' Widening the mask to every symbology adds the QR code, so count rises from 2 to 3.
        img.symbologyMask = CUInt(WelteLio.e_ALL)
        Assert.Equal(0, img.ScanBarCodes())
        Assert.Equal(3, img.count)

        ' The image is rotated into buffer 0 and pasted back, so the next scan runs on a turned
        ' image and reports it as rotated.
        Assert.Equal(0, img.RotateImageToBuffer(90, 0))
        Assert.Equal(0, img.PasteImageFromBuffer(0))
        Assert.Equal(0, img.ScanBarCodes())
        img.index = 0
        Assert.True(img.rotated)
    End Sub

    <Fact>
    Public Sub ScanBarCodes_NeedsAMaskAndAScanFirst()
        Dim img As WelteLio = BarcodeCheck()
        ' Results are guarded, so reading them before a successful scan throws instead of
        ' returning stale values.
        Assert.Throws(Of Exception)(Function() img.count)
        Assert.Throws(Of Exception)(Function() img.text)
        Assert.Throws(Of Exception)(Sub() img.index = 0)
        Assert.Throws(Of Exception)(Function() img.ScanBarCodes())
    End Sub

    <Fact>
    Public Sub BarcodeOptions_CheckTheirRanges()
        Dim img As New WelteLio()
        Assert.Throws(Of Exception)(Sub() img.symbologyMask = 0UI)
        Assert.Throws(Of Exception)(Sub() img.symbologyMask = CUInt(WelteLio.e_ALL) + 1UI)
        img.symbologyMask = CUInt(WelteLio.e_ALL)
        ' Orientation accepts values up to 5 only.
        Assert.Throws(Of Exception)(Sub() img.orientation = 6)
        img.orientation = 5
        Assert.Throws(Of Exception)(Sub() img.quality = 11)
        Assert.Throws(Of Exception)(Sub() img.filter = -1)
        Assert.Throws(Of Exception)(Sub() img.minLength = 0)
        Assert.Throws(Of Exception)(Sub() img.numberToFind = -1)
        Assert.Throws(Of Exception)(Sub() img.minPartialLength = -1)
        Assert.Throws(Of Exception)(Sub() img.prLarge = 2)
        Assert.Throws(Of Exception)(Sub() img.prMedium = 4)
        img.prLarge = 0
        img.prMedium = 3
        ' prSmall rejects 3 even though prMedium accepted 3, so the two bounds differ.
        Assert.Throws(Of Exception)(Sub() img.prSmall = 3)
        img.prSmall = 0
    End Sub

    ''' <summary>
    ''' Holds every ByRef output of DetectCoupon, so each Detect call overwrites the previous
    ''' results in place.
    ''' </summary>
    Private Class Coupon
        Public nDetected, nRotated, nSide, nLen1, nLen2, dx1, dy1, x1, y1, dx2, dy2, x2, y2 As Integer
        ''' <summary>
        ''' Two 128-byte buffers receive the decoded texts, which BytesToString later turns back
        ''' into strings.
        ''' </summary>
        Public by1(127) As Byte, by2(127) As Byte

        Public Function Detect(ByVal img As WelteLio, ByVal nFront As Integer, ByVal nBack As Integer) As Integer
            Return img.DetectCoupon(nFront, nBack, 0, 2, nDetected, nRotated, nSide, 1, WelteLio.e_128, 0, 4, 20,
                                    2, 0, 0, 0, 0, nLen1, nLen2, by1, by2, dx1, dy1, x1, y1, dx2, dy2, x2, y2)
        End Function
    End Class

    <Fact>
    Public Sub DetectCoupon_FindsABarcodeAndACodeLine()
        ' A check with a 128 barcode at the top and a code line near the bottom.
        Dim img As WelteLio = NewCheck("128|COUPON42|20|20|200|60", "E13B|" & CodeLine & "|10|170|390|190")
        Dim c As New Coupon()
        Assert.Equal(0, c.Detect(img, -1, -1))
        Assert.Equal({1, 0, 0}, {c.nDetected, c.nRotated, c.nSide})
        Assert.Equal({8, CodeLine.Length}, {c.nLen1, c.nLen2})
        Assert.Equal("COUPON42", WelteLio.BytesToString(c.by1))
        Assert.Equal(CodeLine, WelteLio.BytesToString(c.by2))
        ' The first result reports its symbology in dx1 and its top-left corner in x1 and y1.
        Assert.Equal({WelteLio.e_128, 0, 20, 20}, {c.dx1, c.dy1, c.x1, c.y1})
        Assert.Equal({0, 0, 10, 170}, {c.dx2, c.dy2, c.x2, c.y2})

        ' The image is turned 180 degrees into buffer 1 and the work image is cleared. After that,
        ' only buffer 1 holds readable content.
        Assert.Equal(0, img.RotateImageToBuffer(180, 1))
        Assert.Equal(0, img.ClearImage(0))
        ' With -1 for both sides only the blank work image is searched, so nothing is found, yet
        ' the call still returns 0.
        Assert.Equal(0, c.Detect(img, -1, -1))
        Assert.Equal(0, c.nDetected)
        ' Passing buffer 1 as the back side finds the turned coupon, which is reported as rotated
        ' and found on side 1.
        Assert.Equal(0, c.Detect(img, -1, 1))
        Assert.Equal({1, 1, 1}, {c.nDetected, c.nRotated, c.nSide})
        ' Buffer number 10 is rejected with an exception, not with a return code.
        Assert.Throws(Of Exception)(Function() c.Detect(img, 10, -1))
    End Sub

End Class
