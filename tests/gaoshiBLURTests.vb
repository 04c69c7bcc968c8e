Public Class gaoshiBLURTests

    ' An opaque picture, black left of column edgeX and white from it on.
    Private Function Edge(w As Integer, h As Integer, edgeX As Integer) As Bitmap
        Dim bmp As New Bitmap(w, h)
        For y = 0 To h - 1
            For x = 0 To w - 1
                bmp.SetPixel(x, y, If(x < edgeX, Color.Black, Color.White))
            Next
        Next
        Return bmp
    End Function

    <Fact>
    Public Sub MaskShadowBlursASharpEdgeInPlaceAndInNewbmp()
        Dim bmp = Edge(30, 12, 15)
        Dim blur As New gaoshiBLUR()
        blur.MaskShadow(bmp)
        Dim g = bmp.GetPixel(14, 6).R
        Assert.InRange(g, 1, 254)
        Assert.True(bmp.GetPixel(15, 6).R > g)
        Assert.Equal(0, bmp.GetPixel(2, 6).R)
        Assert.Equal(bmp.GetPixel(14, 6), blur.newbmp.GetPixel(14, 6))
    End Sub

    <Fact>
    Public Sub LargerRadiusSpreadsFarther()
        Dim blur As New gaoshiBLUR()
        blur.Radius = 1
        Dim narrow = Edge(30, 12, 15)
        blur.MaskShadow(narrow)
        blur.Radius = 5
        Dim wide = Edge(30, 12, 15)
        blur.MaskShadow(wide)
        Assert.Equal(0, narrow.GetPixel(12, 6).R)
        Assert.True(wide.GetPixel(12, 6).R > 0)
    End Sub

    ' Neighbours outside the picture take the centre pixel's value, and the weights add up to 1.
    <Fact>
    Public Sub UniformPictureStaysTheSameAndRadiusZeroChangesNothing()
        Dim grey = Color.FromArgb(255, 128, 128, 128)
        Dim bmp As New Bitmap(10, 10)
        For y = 0 To 9
            For x = 0 To 9
                bmp.SetPixel(x, y, grey)
            Next
        Next
        Dim blur As New gaoshiBLUR()
        blur.MaskShadow(bmp)
        For Each p In {New Point(0, 0), New Point(9, 0), New Point(5, 5), New Point(9, 9)}
            Assert.Equal(grey, bmp.GetPixel(p.X, p.Y))
        Next

        Dim sharp = Edge(30, 12, 15)
        blur.Radius = 0
        blur.MaskShadow(sharp)
        Assert.Equal(Color.Black.ToArgb(), sharp.GetPixel(14, 6).ToArgb())
        Assert.Equal(Color.White.ToArgb(), sharp.GetPixel(15, 6).ToArgb())
    End Sub

End Class
