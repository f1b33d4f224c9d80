Imports System.IO
Imports System.Text
Imports FenvoRo
Imports Xunit

Public Class LoadSaveTests

    Private Shared Function TwoImagePgm() As String
        Return WriteFile(".pgm", "P2", "# resolution 300 300", "4 2", "255", "0 255 0 255", "255 0 255 0",
                         "P2", "6 3", "255", "0 0 0 0 0 0", "255 255 255 255 255 255", "0 255 0 255 0 255")
    End Function

    <Fact>
    Public Sub LoadImage_CountsAndPicksTheImageOfAMultiImageFile()
        Dim szPath As String = TwoImagePgm()
        Dim img As New WelteLio()
        Dim nCount As Integer
        Assert.Equal(0, img.CountImages(szPath, "", "", nCount))
        Assert.Equal(2, nCount)

        Assert.Equal(0, img.LoadImage(szPath, "", "", 2))
        Assert.Equal(6, img.imgWidth)
        Assert.Equal(3, img.imgHeight)
        Assert.Equal(0, img.LoadImage(szPath, "", "", 1))
        Assert.Equal(4, img.imgWidth)
        Assert.Equal(300, img.xResolution)

        Dim fromMemory As New WelteLio()
        Assert.Equal(0, fromMemory.LoadImageFromMemory(File.ReadAllBytes(szPath), "", "PGM", 2))
        Assert.Equal(6, fromMemory.imgWidth)
        Assert.Equal(3, fromMemory.imgHeight)
    End Sub

    <Fact>
    Public Sub LoadBlankImage_UsesTheCheckDefaultForTinySizes()
        Dim img As New WelteLio()
        Assert.Equal(0, img.LoadBlankImage(2000, 20))
        Assert.Equal(1200, img.imgWidth)
        Assert.Equal(600, img.imgHeight)
        Assert.Equal(0, img.LoadBlankImage(400, 200))
        Assert.Equal(400, img.imgWidth)
        Assert.Equal(0, BlackPixels(img))
    End Sub

    <Fact>
    Public Sub ClearImage_WhitensTheImage()
        Dim img As WelteLio = CodeLineCheck()
        Assert.True(BlackPixels(img) > 0)
        Assert.Equal(0, img.ClearImage(0))
        Assert.Equal(0, BlackPixels(img))
    End Sub

    <Fact>
    Public Sub LoadImage_MissingFileAndUnknownTypeThrow()
        Dim img As New WelteLio()
        Dim ex As Exception = Assert.Throws(Of Exception)(Function() img.LoadImage(Path.Combine(Path.GetTempPath(), "no-such-file.pgm"), "", "", 0))
        Assert.Contains("file not found", ex.Message)
        img = CodeLineCheck()
        ex = Assert.Throws(Of Exception)(Function() img.SaveImage(Path.Combine(Path.GetTempPath(), "x.abc"), "", ""))
        Assert.Contains("invalid argument", ex.Message)
    End Sub

    <Fact>
    Public Sub SaveImage_RoundTripsPixelsResolutionAndFields()
        Dim img As WelteLio = CodeLineCheck()
        img.xResolution = 240
        Dim szPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pbm")
        Assert.Equal(0, img.SaveImage(szPath, "", ""))
        Assert.Contains("# field E13B 10 170 380 20 0 " & CodeLine, File.ReadAllText(szPath))

        Dim back As New WelteLio()
        Assert.Equal(0, back.LoadImage(szPath, "", "", 0))
        Assert.Equal(240, back.xResolution)
        Assert.Equal(200, back.yResolution)
        Dim original(100000) As Byte, reloaded(100000) As Byte
        Dim nOriginal, nReloaded As Integer
        Assert.Equal(0, img.SaveImageToMemory(original, "", "PBM", nOriginal))
        Assert.Equal(0, back.SaveImageToMemory(reloaded, "", "PBM", nReloaded))
        Assert.Equal(original.Take(nOriginal), reloaded.Take(nReloaded))
    End Sub

    <Fact>
    Public Sub SaveImage_GreyToG4WritesABilevelFile()
        Dim img As WelteLio = GreyImage(16, 4)
        Dim szPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pbm")
        Assert.Equal(0, img.SaveImage(szPath, "", "G4"))
        Assert.Equal(8, img.pixelBitDepth)

        Dim back As New WelteLio()
        back.grayImageEnable = 1
        Assert.Equal(0, back.LoadImage(szPath, "", "PBM", 0))
        Assert.Equal(1, back.pixelBitDepth)
        Assert.Equal(8 * 4, BlackPixels(back))
    End Sub

    <Fact>
    Public Sub SaveImageEx_LeavesOutTheCommentLinesWithNoAscii()
        Dim img As WelteLio = CodeLineCheck()
        Dim szPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pbm")
        Assert.Equal(0, img.SaveImageEx(szPath, "", "", 1))
        Assert.DoesNotContain("#", Encoding.ASCII.GetString(File.ReadAllBytes(szPath)).Substring(0, 12))
        Assert.Equal(0, img.SaveImageEx(szPath, "", "", 0))
        Assert.Contains("# field E13B", File.ReadAllText(szPath))
    End Sub

    <Fact>
    Public Sub SaveImageToMemory_ReportsATooSmallBuffer()
        Dim img As WelteLio = CodeLineCheck()
        Dim buffer(20000) As Byte
        Dim nUsed As Integer
        Assert.Equal(0, img.SaveImageToMemory(buffer, "", "PBM", nUsed))
        Assert.Equal("P4", Encoding.ASCII.GetString(buffer, 0, 2))
        Dim whole As Integer = nUsed

        Dim small(9) As Byte
        Assert.Equal(24, img.SaveImageToMemory(small, "", "PBM", nUsed))
        Assert.Equal(10, nUsed)
        Assert.True(whole > 10)
    End Sub

    <Fact>
    Public Sub SaveImageToMemoryTest_WritesTheBufferToAFile()
        Dim img As WelteLio = GreyImage(16, 4)
        Dim szPath As String = Path.Combine(Path.GetTempPath(), Guid.NewGuid().ToString("N") & ".pbm")
        Assert.Equal(0, img.SaveImageToMemoryTest(szPath, "", "PBM"))
        Dim back As New WelteLio()
        Assert.Equal(0, back.LoadImage(szPath, "", "", 0))
        Assert.Equal(16, back.imgWidth)
        Assert.Equal(8 * 4, BlackPixels(back))
    End Sub

End Class
