' Builds each frame on an off-screen bitmap and copies it to the visible surface, and also tints
' bitmaps pixel by pixel. Load_Drawing must run first: it creates DrScr and DrGr, and the drawing
' and text methods write through DrGr. DrawToScreen then copies DrScr onto Diablo.DGr. When
' Diablo.ResType is 2, callers' coordinates are doubled onto the 640x480 buffer. When it is 1,
' DiabGetImage halves loaded images to suit the 320x240 buffer.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging

Public Class Drawing
    ''' <summary>
    ''' Graphics over DrScr; it is Nothing until Load_Drawing runs, and each call replaces it.
    ''' </summary>
    Public DrGr As Graphics

    Private DrScr As Image

    Sub Load_Drawing()
        ' ResType 1 gives a 320x240 buffer; any other value gives 640x480.
        If Diablo.ResType = 1 Then
            DrScr = New Bitmap(320, 240)
        Else
            DrScr = New Bitmap(640, 480)
        End If
        DrGr = Graphics.FromImage(DrScr)
    End Sub

    ''' <summary>
    ''' Draws onto the supplied g, not DrGr; only x and y are doubled, so Region keeps its source
    ''' size at the destination.
    ''' </summary>
    Sub DrawOverlay(ByVal g As Graphics, ByVal Region As Rectangle, ByVal myBitmap As Image, ByVal x As Short, ByVal y As Short)
        If Diablo.ResType = 2 Then
            x = x * 2
            y = y * 2
        End If

        Dim myImgAttr As New System.Drawing.Imaging.ImageAttributes
        Dim destRegion As New System.Drawing.Rectangle(x, y, Region.Width, Region.Height)
        ' The low and high key colours are equal, so only pixels of exactly that colour are left
        ' undrawn.
        myImgAttr.SetColorKey(Color.FromArgb(202, 206, 234), Color.FromArgb(202, 206, 234))
        g.DrawImage(myBitmap, destRegion, Region.X, Region.Y, Region.Width, Region.Height, GraphicsUnit.Pixel, myImgAttr)
        myImgAttr.Dispose()
    End Sub

    Sub DiabDrawImage(ByVal DiabImg As Image, ByVal x As Short, ByVal y As Short)
        ' With ResType 2, x=100 and y=50 become 200 and 100.
        If Diablo.ResType = 2 Then
            x = x * 2
            y = y * 2
        End If
        DrGr.DrawImage(DiabImg, x, y)
    End Sub
    ''' <summary>
    ''' Unlike the other draw methods, x and y are never doubled here.
    ''' </summary>
    Sub DiabDrawImagePart(ByVal DiabImg As Image, ByVal x As Short, ByVal y As Short, ByVal Region As Rectangle)
        'only copy a part of the image on the x and y specified. the x and y parts have to be on the same size scale as the first image.
        DrGr.DrawImage(DiabImg, x, y, Region, GraphicsUnit.Pixel)
    End Sub
    Sub DrawToScreen()
        Diablo.DGr.DrawImage(DrScr, 0, 0)
    End Sub

    Function DiabGetImage(ByVal ImgPath As String) As Image
        ' ImgLoc and ImgPath are joined with no separator added.
        Dim bmp As New Bitmap(Diablo.ImgLoc & ImgPath)
        If Diablo.ResType = 1 Then
            bmp = PicScale(0.5, bmp)
        End If
        Return bmp
    End Function

    Function PicScale(ByVal Scale As Double, ByVal bm_source As Image) As Image
        ' A 640x480 source at Scale 0.5 gives 320x240; CInt rounds odd halves to even, so 101 *
        ' 0.5 = 50.5 becomes 50.
        Dim bm_dest As New Bitmap(CInt(bm_source.Width * Scale), CInt(bm_source.Height * Scale))
        Dim gr_dest As Graphics = Graphics.FromImage(bm_dest)

        gr_dest.DrawImage(bm_source, New Rectangle(0, 0, bm_dest.Width, bm_dest.Height), New Rectangle(0, 0, bm_source.Width, bm_source.Height), GraphicsUnit.Pixel)
        ' The source is disposed, so callers must use only the returned image afterwards.
        bm_source.Dispose()
        PicScale = bm_dest
        gr_dest.Dispose()
    End Function

    Function GetPicSection(ByVal Pic As Image, ByVal PicX As Short, ByVal PicY As Short, ByVal Width As Short, ByVal Height As Short) As Image
        Dim Region As New System.Drawing.Rectangle(PicX, PicY, Width, Height)
        ' The new bitmap is Width x Height, and the Region of Pic is copied to its top-left
        ' corner.
        Dim img As Image = New Bitmap(Width, Height)
        Dim gr As Graphics = Graphics.FromImage(img)
        gr.DrawImage(Pic, 0, 0, Region, GraphicsUnit.Pixel)
        GetPicSection = img
        gr.Dispose()
    End Function

    Sub WriteGametext(ByVal WriteText As String, ByVal X As Short, ByVal Y As Short, ByVal FSize As Byte, ByVal FontColor As Color)
        If Diablo.ResType = 2 Then
            X = X * 2
            Y = Y * 2
        End If
        ' Using disposes the font and brush after the single DrawString call.
        Using TextFont As New Font("Arial", FSize, FontStyle.Regular), TextBrush As New SolidBrush(FontColor)
            DrGr.DrawString(WriteText, TextFont, TextBrush, X, Y)
        End Using
    End Sub

    ''' <summary>
    ''' Adds Intensity to one channel of every pixel and caps it at 255; 24bpp data is stored B,G,R,
    ''' so RGBValue 0, 1 and 2 select blue, green and red.
    ''' </summary>
    Private Function LockUnlockBits(ByVal bmp As Bitmap, ByVal RGBValue As Integer, ByVal Intensity As Integer) As Image
        Dim Pf As PixelFormat
        Dim R As Rectangle
        Dim RGBValues() As Byte

        Pf = PixelFormat.Format24bppRgb
        R = New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmd As BitmapData = bmp.LockBits(R, ImageLockMode.ReadWrite, Pf)

        Dim Scan0 As IntPtr = bmd.Scan0

        Dim size As Integer = bmp.Width * bmp.Height * 3 ' Represent a PixelMap in memory
        ReDim RGBValues(size)

        Marshal.Copy(Scan0, RGBValues, 0, size)

        Dim X As Integer
        For X = RGBValue To RGBValues.Length - 1 Step 3
            ' Byte plus Integer widens to Integer, so the sum can pass 255 and be tested before
            ' storing.
            If RGBValues(X) + Intensity > 255 Then
                RGBValues(X) = 255
            Else
                RGBValues(X) += Intensity
            End If
        Next X

        Marshal.Copy(RGBValues, 0, Scan0, size)

        bmp.UnlockBits(bmd)
        LockUnlockBits = bmp
    End Function
    Sub UpdateTopScreenRed()
        ' Raises red by 115: a red of 100 becomes 215, and 200 caps at 255.
        DrScr = LockUnlockBits(DrScr, 2, 115)
    End Sub
    Function UpdateMonsterColour(ByVal bmp As Bitmap, ByVal RGBValue As Integer, ByVal Intensity As Integer) As Image
        Dim Pf As PixelFormat
        Dim R As Rectangle
        Dim RGBValues() As Byte

        Pf = PixelFormat.Format24bppRgb
        R = New Rectangle(0, 0, bmp.Width, bmp.Height)
        Dim bmd As BitmapData = bmp.LockBits(R, ImageLockMode.ReadWrite, Pf)

        Dim Scan0 As IntPtr = bmd.Scan0

        Dim size As Integer = bmp.Width * bmp.Height * 3 ' Represent a PixelMap in memory
        ReDim RGBValues(size)

        Dim Row As Integer
        For Row = 0 To bmp.Height - 1
            ' Rows are copied one at a time using Stride, which can be wider than Width*3 because
            ' of row padding, so the buffer holds tightly packed rows.
            Marshal.Copy(IntPtr.Add(Scan0, Row * bmd.Stride), RGBValues, Row * bmp.Width * 3, bmp.Width * 3)
        Next Row

        Dim X As Integer
        Dim R1 As Integer, G1 As Integer, B1 As Integer
        ' Mode 4 paints gray 209 over every pixel that is not all-dark (each channel below 120) or
        ' all-bright (each above 240).
        If RGBValue = 4 Then ' Change all other colours
            For X = 0 To RGBValues.Length - 3 Step 3
                B1 = RGBValues(X)
                G1 = RGBValues(X + 1)
                R1 = RGBValues(X + 2)
                If (R1 < 120 And G1 < 120 And B1 < 120) Then GoTo cont
                If (R1 > 240 And G1 > 240 And B1 > 240) Then GoTo cont
                RGBValues(X) = 209
                RGBValues(X + 1) = 209
                RGBValues(X + 2) = 209
cont:
            Next X
        Else
            ' X points at the chosen channel, and X - RGBValue is the start of that pixel.
            For X = RGBValue To RGBValues.Length - 2 Step 3
                B1 = RGBValues(X - RGBValue)
                G1 = RGBValues(X - RGBValue + 1)
                R1 = RGBValues(X - RGBValue + 2)
                ' Pixels in these two key colours are left unchanged.
                If (R1 = 202 And G1 = 206 And B1 = 234) Or (R1 = 200 And G1 = 204 And B1 = 232) Then GoTo cont1
                ' A nonzero RGBValue shifts the channel, clamped to 0..255, so a negative
                ' Intensity darkens it.
                If RGBValue <> 0 Then
                    If RGBValues(X) + Intensity > 255 Then
                        RGBValues(X) = 255
                    ElseIf RGBValues(X) + Intensity < 0 Then
                        RGBValues(X) = 0
                    Else
                        RGBValues(X) += Intensity
                    End If
                Else
                    ' if Mark 'X' is on row 1 then copy row 1 to row 2 and 3, etc etc...
                    If B1 > G1 And B1 > R1 Then
                        G1 = B1 : R1 = B1
                    ElseIf G1 > B1 And G1 > R1 Then
                        B1 = G1 : R1 = G1
                    Else
                        G1 = R1 : B1 = R1
                    End If
                    RGBValues(X - RGBValue) = B1
                    RGBValues(X - RGBValue + 1) = G1
                    RGBValues(X - RGBValue + 2) = R1
                End If
cont1:
            Next X
        End If

        ' Writes the packed rows back through Stride, the reverse of the read loop.
        For Row = 0 To bmp.Height - 1
            Marshal.Copy(RGBValues, Row * bmp.Width * 3, IntPtr.Add(Scan0, Row * bmd.Stride), bmp.Width * 3)
        Next Row

        bmp.UnlockBits(bmd)
        ' Returns the same bitmap, changed in place.
        UpdateMonsterColour = bmp
    End Function
End Class
