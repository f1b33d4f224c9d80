Imports System.IO
Imports FenvoRo
Imports Xunit

Public Class LibraryTests

    <Fact>
    Public Sub Versions_MessagesAndStartCheck()
        Dim img As New WelteLio()
        Dim a, b, c, d As Integer
        Assert.Equal(0, img.GetZallefenVersion(a, b, c, d))
        Assert.Equal({1, 0, 0, 0}, {a, b, c, d})
        Dim szVersion As String = ""
        Assert.Equal(0, img.GetCOMVersion(szVersion, a, b, c, d))
        Assert.Equal({3, 4, 8, 12}, {a, b, c, d})
        Assert.EndsWith("3.4.8.12", szVersion)

        Dim szMessage As String = ""
        Assert.Equal(0, img.GetMessage(47, szMessage))
        Assert.Equal("invalid argument", szMessage)
        Assert.Equal(0, img.GetMessage(96, szMessage))
        Assert.Equal("file not found", szMessage)
        Assert.Equal(0, img.GetMessage(5, szMessage))
        Assert.Equal("unknown status 5", szMessage)
        Assert.Equal(0, img.CheckZalleFenStart(7))
    End Sub

    <Fact>
    Public Sub Licence_IsRefused()
        Dim img As New WelteLio()
        Dim szExpDate As String = "unchanged"
        Dim nBits As Integer = 5
        Assert.Equal(104, img.GetLicenseInfo(szExpDate, nBits))
        Assert.Equal("unchanged", szExpDate)
        Assert.Equal(0, nBits)
        Assert.Equal(104, img.SecurityEnableAppsFile("apps.dat", 1, "user", 1UI, 2UI))
        Assert.Equal(104, img.SecurityEnableAppsFileWc("apps.dat", 1, "user", 1UI, 2UI))
    End Sub

    <Fact>
    Public Sub Tracing_WritesTheWrapperAndTheLibraryTraces()
        Dim szFolder As String = Path.Combine(Path.GetTempPath(), "fenvoro-" & Guid.NewGuid().ToString("N"))
        Dim img As New WelteLio()
        img.debugTraceFile = Path.Combine(szFolder, "debug.txt")
        img.debugTraceEnable = 1
        img.traceFile = Path.Combine(szFolder, "native.txt")
        img.traceEnable = 1
        Try
            Assert.Equal(0, img.LoadBlankImage(400, 200))
        Finally
            img.traceEnable = 0
        End Try
        Dim szDebug As String = File.ReadAllText(img.debugTraceFile)
        Assert.Contains("COM object trace messages are now enabled", szDebug)
        Assert.Contains("LoadBlankImage: ampCreateWorkImage passed.", szDebug)
        Dim szNative As String = File.ReadAllText(img.traceFile)
        Assert.Contains("ampCreateWorkImage -> 0", szNative)
        Assert.Contains("ampSetImageResolution -> 0", szNative)
    End Sub

End Class
