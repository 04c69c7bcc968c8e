''' <summary>
''' Loads the image named by the first argument, blurs it with an optional radius, and saves newbmp
''' as PNG.
''' </summary>
Module BlurExample

    ' Usage: BlurExample.exe in.png out.png [radius]
    Sub Main(args As String())
        Dim bmp As New Bitmap(args(0))
        Dim blur As New gaoshiBLUR()
        If args.Length > 2 Then blur.Radius = CInt(args(2))
        blur.MaskShadow(bmp)
        blur.newbmp.Save(args(1), ImageFormat.Png)
    End Sub

End Module
