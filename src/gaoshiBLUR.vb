' Blurs a bitmap in place with a square Gaussian kernel and keeps a copy of the result in newbmp.
' The Radius setter rebuilds the weight table only when the value changes, and MaskShadow builds
' it on first use. MaskShadow reads from a clone of the input and writes the weighted averages
' back into the original's pixel buffer.
Option Explicit On
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging

Public Class gaoshiBLUR

    Public newbmp As Bitmap
    Private m_radius As Integer = 5
    Private gaussMatrix() As Double
    Private gaussSum As Double = 0

    ''' <summary>
    ''' The byte fields overlay col, so each packed 32-bit pixel can be read or written one channel
    ''' at a time without shifting.
    ''' </summary>
    <StructLayout(LayoutKind.Explicit)> _
    Structure rgbA
        <FieldOffset(0)> Public R As Byte
        <FieldOffset(1)> Public G As Byte
        <FieldOffset(2)> Public B As Byte
        <FieldOffset(3)> Public A As Byte
        <FieldOffset(0)> Public col As Integer
    End Structure


    Public Property Radius() As Integer
        Get
            Return m_radius
        End Get
        Set(ByVal Value As Integer)
            If Not (m_radius = Value) Then
                m_radius = Value
                MakeGaussMatrix()
            End If
        End Set
    End Property

    Public Sub MaskShadow(bmp As Bitmap)
        ' A zero sum means the table was never built, because the initial radius of 5 never passes
        ' through the setter.
        If gaussSum = 0 Then MakeGaussMatrix()

        Dim rect As New Rectangle(0, 0, bmp.Width, bmp.Height)
        ' Reading from a separate copy keeps every sample unchanged while the original is
        ' overwritten.
        Dim bmpTemp As Bitmap = DirectCast(bmp.Clone(), Bitmap)
        Dim bmData As BitmapData = bmp.LockBits(rect, ImageLockMode.WriteOnly, PixelFormat.Format32bppArgb)
        Dim bmData2 As BitmapData = bmpTemp.LockBits(rect, ImageLockMode.[ReadOnly], PixelFormat.Format32bppArgb)
        Debug.Print(Radius)
        Debug.Print(bmData.Width.ToString)
        Debug.Print(gaussSum)

        ' Stride is bytes per row, so dividing by 4 bytes per pixel gives the pixel count used as
        ' the upper bound of each array.
        Dim imgDataNum As Integer = (((bmp.Height * bmData.Stride) - 1) / 4)
        Dim ivalues() As Integer = New Integer(imgDataNum) {}
        Dim pvalues() As Integer = New Integer(imgDataNum) {}
        Dim dvalues() As rgbA = New rgbA(imgDataNum) {}
        Dim rd() As rgbA = New rgbA(imgDataNum) {}

        Marshal.Copy(bmData2.Scan0, pvalues, 0, imgDataNum)
        Dim i As Long

        Dim x As Long
        Dim y As Long
        Dim yr As Long
        Dim xr As Long
        Dim cx As Long
        Dim cy As Long
        Dim cpos As Long

        ' Radius 5 gives 121. The kernel loop runs to 121 inclusive, and that last slot of
        ' gaussMatrix stays 0, so it adds nothing.
        Dim gaussLength As Integer = Math.Pow(Radius * 2 + 1, 2)
        Dim gaussWidth As Integer = Radius * 2 + 1
        Dim w As Long = bmp.Width
        Dim h As Long = bmp.Height
        Dim k As Long

        For i = 0 To imgDataNum 'convert to rgba value
            dvalues(i).col = pvalues(i)
        Next

        For i = 0 To imgDataNum 'Do Gauss Blur
            ' With w = 100, i = 250 gives cy = 2 and cx = 50.
            cy = Int(i / w)
            cx = i - cy * w
            Dim bsum As Double = 0, gsum As Double = 0, rsum As Double = 0, asum As Double = 0
            Dim weight As Double

            For k = 0 To gaussLength
                ' The kernel index is split into offsets from -Radius to Radius. With Radius 5
                ' (side 11), k = 13 gives yr = -4 and xr = -3.
                yr = Int(k / gaussWidth)
                xr = k - yr * gaussWidth
                yr = yr - Radius
                xr = xr - Radius

                x = cx + xr
                y = cy + yr

                ' Samples past an edge reuse the center pixel, so the weights still total 1 near
                ' borders.
                If (x < 0) Or (y < 0) Or (x > w - 1) Or (y > h - 1) Then
                    x = cx 'If out of range use Center
                    y = cy
                    cpos = i
                Else

                    cpos = y * w
                    cpos = cpos + x
                End If

                ' Dividing each weight by their total, gaussSum, turns them into fractions that add
                ' up to 1.
                weight = gaussMatrix(k) / gaussSum
                rsum += dvalues(cpos).R * weight
                gsum += dvalues(cpos).G * weight
                bsum += dvalues(cpos).B * weight
                asum += dvalues(cpos).A * weight

            Next
            ' Channels are capped at 255 before being stored into a byte.
            rd(i).R = IIf(rsum > 255, 255, rsum)
            rd(i).G = IIf(gsum > 255, 255, gsum)
            rd(i).B = IIf(bsum > 255, 255, bsum)
            rd(i).A = IIf(asum > 255, 255, asum)
            ivalues(i) = rd(i).col

        Next
        Marshal.Copy(ivalues, 0, bmData.Scan0, imgDataNum)

        bmpTemp.UnlockBits(bmData2)
        bmp.UnlockBits(bmData)
        ' newbmp gets its own copy, so later changes to bmp do not reach it.
        newbmp = DirectCast(bmp.Clone(), Bitmap)
        bmpTemp.Dispose()

    End Sub

    Protected Sub MakeGaussMatrix()
        ' Sigma is half the radius. It falls back to 0.1 when Radius is 0, which keeps the
        ' exponent's divisor from being zero.
        Dim gSigma As Double = (Radius / 2)
        If gSigma = 0 Then gSigma = 0.1
        Dim gaussWidth As Integer = Radius * 2 + 1

        ' Fill gaussian matrix
        Dim k As Integer = 0
        Dim i As Integer, j As Integer
        gaussSum = 0
        ' The table has one slot more than the kernel needs, and that slot stays 0.
        ReDim gaussMatrix(gaussWidth * gaussWidth)

        For i = -Radius To Radius
            For j = -Radius To Radius
                ' Weights are stored row by row, matching how MaskShadow splits k. The factor of
                ' 1000 cancels after dividing by gaussSum. With Radius 5 (sigma 2.5), the center
                ' weight is about 25.46.
                gaussMatrix(k) = Math.Exp(-(i * i + j * j) / (2 * gSigma * gSigma)) / (2 * Math.PI * gSigma * gSigma) * 1000.0#
                gaussSum += gaussMatrix(k)
                k += 1
            Next
        Next
    End Sub
End Class
