''' <summary>
''' Checks the blur through its effect on small synthetic pictures: a sharp black-to-white edge, a
''' uniform grey field, and several radii. Each test builds input with Picture, runs MaskShadow, and
''' reads the red channel, which stands for the whole pixel because black, white and grey have equal
''' channels. MaskShadow changes the passed bitmap in place and also exposes the result as newbmp.
''' </summary>
Public Class gaoshiBLURTests

    ' A picture in the colour left before column edgeX and white from it on.
    Private Function Picture(w As Integer, h As Integer, edgeX As Integer, left As Color) As Bitmap
        Dim bmp As New Bitmap(w, h)
        For y = 0 To h - 1
            For x = 0 To w - 1
                bmp.SetPixel(x, y, If(x < edgeX, left, Color.White))
            Next
        Next
        Return bmp
    End Function

    <Fact>
    Public Sub MaskShadowBlursASharpEdgeInPlaceAndInNewbmp()
        Dim bmp = Picture(30, 12, 15, Color.Black)
        Dim blur As New gaoshiBLUR()
        blur.MaskShadow(bmp)
        ' Column 14 is the last black pixel, so after blurring it must be a grey strictly between
        ' black and white.
        Dim g = bmp.GetPixel(14, 6).R
        Assert.InRange(g, 1, 254)
        Assert.True(bmp.GetPixel(15, 6).R > g)
        ' Column 2 is 13 pixels from the edge and must stay black at the default radius.
        Assert.Equal(0, bmp.GetPixel(2, 6).R)
        Assert.Equal(bmp.GetPixel(14, 6), blur.newbmp.GetPixel(14, 6))
    End Sub

    <Fact>
    Public Sub LargerRadiusSpreadsFarther()
        ' One blur object is reused while Radius changes, so each MaskShadow call must use the
        ' current Radius.
        Dim blur As New gaoshiBLUR()
        blur.Radius = 1
        Dim narrow = Picture(30, 12, 15, Color.Black)
        blur.MaskShadow(narrow)
        blur.Radius = 5
        Dim wide = Picture(30, 12, 15, Color.Black)
        blur.MaskShadow(wide)
        blur.Radius = 40
        Dim widest = Picture(30, 12, 15, Color.Black)
        blur.MaskShadow(widest)
        ' Column 12 is 3 pixels from the edge: radius 1 leaves it black, while radius 5 lightens
        ' it.
        Assert.Equal(0, narrow.GetPixel(12, 6).R)
        Assert.True(wide.GetPixel(12, 6).R > 0)
        Assert.True(widest.GetPixel(2, 6).R > wide.GetPixel(2, 6).R)
    End Sub

    ' Neighbours outside the picture take the centre pixel's value, and the weights add up to 1.
    <Fact>
    Public Sub UniformPictureStaysTheSameAndRadiusZeroChangesNothing()
        Dim grey = Color.FromArgb(255, 128, 128, 128)
        ' An edgeX equal to the width makes every pixel grey.
        Dim bmp = Picture(10, 10, 10, grey)
        Dim blur As New gaoshiBLUR()
        blur.MaskShadow(bmp)
        For Each p In {New Point(0, 0), New Point(9, 0), New Point(5, 5), New Point(9, 9)}
            Assert.Equal(grey, bmp.GetPixel(p.X, p.Y))
        Next

        Dim sharp = Picture(30, 12, 15, Color.Black)
        blur.Radius = 0
        blur.MaskShadow(sharp)
        ' ToArgb is compared because Color equality also checks whether a colour is named, and
        ' GetPixel returns an unnamed colour.
        Assert.Equal(Color.Black.ToArgb(), sharp.GetPixel(14, 6).ToArgb())
        Assert.Equal(Color.White.ToArgb(), sharp.GetPixel(15, 6).ToArgb())
    End Sub

End Class
