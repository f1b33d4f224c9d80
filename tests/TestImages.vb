Imports System.IO
Imports Xunit

<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Small input images made by the tests themselves: netpbm text files, or a blank check with
''' printed fields annotated on it.
''' </summary>
Public Module TestImages

    Public Const CodeLine As String = "C1234C 5A123456789A 987654321C B0000012345B"

    ''' <summary>
    ''' Writes the lines to a new file under the temp folder and returns its path.
    ''' </summary>
    Public Function WriteFile(ByVal szExtension As String, ByVal ParamArray lines() As String) As String
        Dim szPath As String = Path.Combine(Path.GetTempPath(), "fenvoro-" & Guid.NewGuid().ToString("N") & szExtension)
        File.WriteAllText(szPath, String.Join(vbLf, lines) & vbLf)
        Return szPath
    End Function

    ''' <summary>
    ''' A blank 400 x 200 bilevel check carrying each field given as KIND|TEXT|left|top|right|bottom.
    ''' </summary>
    Public Function NewCheck(ByVal ParamArray fields() As String) As FenvoRo.WelteLio
        Dim img As New FenvoRo.WelteLio()
        Assert.Equal(0, img.LoadBlankImage(400, 200))
        For Each szField As String In fields
            Dim p() As String = szField.Split("|"c)
            Assert.Equal(0, img.AnnotateImage(p(1), p(0), "", CInt(p(3)), CInt(p(2)), CInt(p(4)), CInt(p(5))))
        Next
        Return img
    End Function

    ''' <summary>
    ''' A check with the E13B code line near its bottom edge.
    ''' </summary>
    Public Function CodeLineCheck(Optional ByVal szLine As String = CodeLine) As FenvoRo.WelteLio
        Return NewCheck("E13B|" & szLine & "|10|170|390|190")
    End Function

    ''' <summary>
    ''' An 8-bit grey image of the given size, dark on its left half.
    ''' </summary>
    Public Function GreyImage(ByVal nWidth As Integer, ByVal nHeight As Integer) As FenvoRo.WelteLio
        Dim rows As New List(Of String) From {"P2", nWidth & " " & nHeight, "255"}
        For y As Integer = 0 To nHeight - 1
            Dim px(nWidth - 1) As String
            For x As Integer = 0 To nWidth - 1
                px(x) = If(x < nWidth \ 2, "20", "230")
            Next
            rows.Add(String.Join(" ", px))
        Next
        Dim img As New FenvoRo.WelteLio()
        img.grayImageEnable = 1
        Assert.Equal(0, img.LoadImage(WriteFile(".pgm", rows.ToArray()), "", "", 0))
        Return img
    End Function

    ''' <summary>
    ''' The black pixels of the work image, counted from runs of any width.
    ''' </summary>
    Public Function BlackPixels(ByVal img As FenvoRo.WelteLio) As Integer
        Dim nPixels, nRuns As Integer
        Assert.Equal(0, img.GetRunsInfo(1, Integer.MaxValue, nPixels, nRuns))
        Return nPixels
    End Function

End Module
