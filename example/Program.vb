Imports FenvoRo

''' <summary>
''' Reads the code line and barcodes of a check image: the file named first on the command line or,
''' when that is missing or empty, a blank check with an E13B code line and a barcode annotated on
''' it. Saves the image to the file named second.
''' </summary>
Module Program

    Sub Main(ByVal args() As String)
        Dim img As New WelteLio()
        Dim a, b, c, d As Integer
        img.GetZallefenVersion(a, b, c, d)
        Console.WriteLine("library version: {0}.{1}.{2}.{3}", a, b, c, d)

        If args.Length > 0 AndAlso args(0) <> "" Then
            img.LoadImage(args(0), "", "", 0)
        Else
            img.LoadBlankImage(1200, 600)
            img.AnnotateImage("C1234C 5A123456789A 987654321C B0000012345B", "E13B", "", 530, 40, 1160, 570)
            img.AnnotateImage("FENVORO42", "128", "", 40, 40, 400, 120)
        End If
        Console.WriteLine("image size: {0} x {1}", img.imgWidth, img.imgHeight)

        Dim szLine As String = ""
        Dim nCount As Integer
        Console.WriteLine("ReadMICR status {0}: {1}", img.ReadMICR(szLine, nCount), szLine)
        Dim szAll As String = "", szOnUs As String = "", szEPC As String = "", szRoute As String = "", szAux As String = "", szAmount As String = ""
        If img.getMICRFields(szAll, szOnUs, szEPC, szRoute, szAux, szAmount) = 0 Then
            Console.WriteLine("aux on-us {0}, EPC {1}, route {2}, on-us {3}, amount {4}", szAux, szEPC, szRoute, szOnUs, szAmount)
        End If

        img.symbologyMask = CUInt(WelteLio.e_ALL)
        img.ScanBarCodes()
        For i As Integer = 0 To img.count - 1
            img.index = i
            Console.WriteLine("barcode {0}: symbology {1} at {2},{3}: {4}", i, img.symbology, img.xOrigin, img.yOrigin, img.text)
        Next

        If args.Length > 1 Then
            Console.WriteLine("SaveImage status {0}: {1}", img.SaveImage(args(1), "", ""), args(1))
        End If
    End Sub

End Module
