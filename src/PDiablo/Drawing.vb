Option Strict Off
Option Explicit On
Imports System.Runtime.InteropServices
Namespace PDiablo
''' <summary>
''' Keeps one off-screen frame that the game draws into and then copies to the screen, plus routines
''' that recolour 24-bit bitmap pixels in place.
''' </summary>
Public Module Drawing
  ''' <summary>
  ''' Graphics on the off-screen frame DrScr. DiabDrawImage, DiabDrawImagePart and WriteGametext
  ''' draw here until DrawToScreen copies the frame out.
  ''' </summary>
  Public DrGr As Graphics
  Private DrScr As Bitmap

  ''' <summary>
  ''' BitBlt from the Windows CE GDI library coredll.dll. It works on device context handles, hence
  ''' the GetHdc calls.
  ''' </summary>
  Public Declare Function BitBlt Lib "coredll.dll" Alias "BitBlt" (ByVal hdc As IntPtr, ByVal nXDest As Integer, ByVal nYDest As Integer, ByVal nWidth As Integer, ByVal nHeight As Integer, ByVal hdcSrc As IntPtr, ByVal nXSrc As Integer, ByVal nYSrc As Integer, ByVal dwRop As Integer) As Boolean
  ''' <summary>
  ''' GDI raster code that copies the source rectangle unchanged.
  ''' </summary>
  Private SRCCOPY As Integer = &HCC0020
  ''' <summary>
  ''' GDI raster code that XORs the selected brush pattern with the destination.
  ''' </summary>
  Private PATINVERT As Integer = &H5A0049

  ''' <summary>
  ''' Must run before any drawing here, since DrGr stays Nothing until then. ResType 1 gives a
  ''' 320x240 frame; any other value gives 640x480, and drawing coordinates are doubled to match.
  ''' </summary>
  Sub Load_Drawing()
    If Diablo.ResType = 1 Then
      DrScr = New Bitmap(320, 240)
    Else
      DrScr = New Bitmap(640, 480)
    End If
    DrGr = Graphics.FromImage(DrScr)
  End Sub

  Public Sub DrawOverlay(ByVal g As Graphics, ByVal Region As Rectangle, ByVal myBitmap As Image, ByVal x As Short, ByVal y As Short)
    ' Coordinates are given in 320x240 space and double at ResType 2, so 10, 20 becomes 20, 40.
    ' Region is used as it is, so it must already be in the loaded image's pixels.
    If Diablo.ResType = 2 Then
      x *= 2
      y *= 2
    End If

    Dim imageAttributes As New System.Drawing.Imaging.ImageAttributes
    Dim Destination As New Rectangle(x, y, Region.Width, Region.Height)
    ' The low and high keys are the same, so only that exact colour is dropped; a pixel one step
    ' off is drawn.
    imageAttributes.SetColorKey(Color.FromArgb(202, 206, 234), Color.FromArgb(202, 206, 234))
    g.DrawImage(myBitmap, Destination, Region.X, Region.Y, Region.Width, Region.Height, GraphicsUnit.Pixel, imageAttributes)
    imageAttributes.Dispose()
  End Sub

  Public Sub DiabDrawImage(ByVal DiabImg As Image, ByVal x As Short, ByVal y As Short)
    If Diablo.ResType = 2 Then
      x *= 2
      y *= 2
    End If
    DrGr.DrawImage(DiabImg, x, y)
  End Sub

  Public Sub DiabDrawImagePart(ByVal DiabImg As Image, ByVal x As Short, ByVal y As Short, ByVal Region As Rectangle)
    ' x and y are used as given; unlike DiabDrawImage, they are not doubled at ResType 2.
    DrGr.DrawImage(DiabImg, x, y, Region, GraphicsUnit.Pixel)
  End Sub

  Public Sub DrawToScreen() 'Helper Sub
    ' Copies the whole frame at 0, 0 in one draw; the frame's size follows ResType from
    ' Load_Drawing.
    Diablo.DGr.DrawImage(DrScr, 0, 0)
  End Sub

  Public Function DiabGetImage(ByVal ImgPath As String) As Image
    ' Images are read at full size and halved for ResType 1, so 64x48 becomes 32x24 to match the
    ' 320x240 frame.
    Dim DiabImg As New Bitmap((Diablo.ImgLoc & ImgPath).Replace("\", "/"))
    If Diablo.ResType = 1 Then
      DiabImg = PicScale(0.5, DiabImg)
    End If
    Return DiabImg
  End Function


  Public Function PicScale(ByVal Scale As Double, ByVal bm_source As Image) As Image
    ' A 1x1 image is returned unscaled and not disposed.
    If bm_source.Width = 1 And bm_source.Height = 1 Then
      Return bm_source
    End If

    ' CInt rounds half to even, so a 33 pixel side at 0.5 becomes 16, and a 35 pixel side becomes
    ' 18.
    Dim bm_dest As New Bitmap(CInt(bm_source.Width * Scale), CInt(bm_source.Height * Scale)) 'Scale that stuff

    Dim gr_dest As Graphics = Graphics.FromImage(bm_dest)
    gr_dest.DrawImage(bm_source, New Rectangle(0, 0, bm_dest.Width, bm_dest.Height), New Rectangle(0, 0, bm_source.Width, bm_source.Height), GraphicsUnit.Pixel)

    ' The source is disposed, so the caller must not use it after this call; only the returned
    ' image stays valid. DiabGetImage reassigns its variable to the result for this reason.
    bm_source.Dispose() 'Garbage collector? So avoid out of mem...
    PicScale = bm_dest
    gr_dest.Dispose()
  End Function

  'Makes arrays easier
  Public Function GetPicSection(ByVal Pic As Image, ByVal PicX As Short, ByVal PicY As Short, ByVal Width As Short, ByVal Height As Short) As Image
    ' Returns a new Width x Height bitmap holding the area of Pic at PicX, PicY. Pic itself is not
    ' changed or disposed.
    Dim DrArea As New Rectangle(PicX, PicY, Width, Height)
    Dim tempPic As Image = New Bitmap(Width, Height)
    ' This local DrGr hides the module's DrGr, so the cut is drawn onto tempPic, not onto the
    ' frame.
    Dim DrGr As Graphics = Graphics.FromImage(tempPic)
    'Cool way to cut a section out of an image
    DrGr.DrawImage(Pic, 0, 0, DrArea, GraphicsUnit.Pixel)
    GetPicSection = tempPic
    DrGr.Dispose()
  End Function

  Public Sub WriteGametext(ByVal WriteText As String, ByVal X As Short, ByVal Y As Short, ByVal FSize As Byte, ByVal FontColor As Color)
    If Diablo.ResType = 2 Then
      X *= 2
      Y *= 2
    End If
    ' Only the position doubles at ResType 2; FSize is not scaled.
    Using TextFont As New Font("Arial", FSize, FontStyle.Regular), TextBrush As New SolidBrush(FontColor)
      DrGr.DrawString(WriteText, TextFont, TextBrush, X, Y)
    End Using
  End Sub
  ''' <summary>
  ''' Copies a locked 24-bit bitmap's pixels to or from an array of Width * 3 bytes a row. Each row
  ''' of the bitmap takes Stride bytes, rounded up to a multiple of 4, so a 14-pixel row holds 42
  ''' bytes of pixels and 2 of padding.
  ''' </summary>
  Private Sub CopyRows(ByVal bmd As System.Drawing.Imaging.BitmapData, ByVal pixels() As Byte, ByVal ToImage As Boolean)
    For row As Integer = 0 To bmd.Height - 1
      If ToImage Then
        System.Runtime.InteropServices.Marshal.Copy(pixels, row * bmd.Width * 3, New IntPtr(bmd.Scan0.ToInt64() + row * bmd.Stride), bmd.Width * 3)
      Else
        System.Runtime.InteropServices.Marshal.Copy(New IntPtr(bmd.Scan0.ToInt64() + row * bmd.Stride), pixels, row * bmd.Width * 3, bmd.Width * 3)
      End If
    Next
  End Sub
  Private Function LockUnlockBits(ByVal bmp As Bitmap, ByVal RGBValue As Integer, ByVal Intensity As Integer) As Image
    Dim pf As System.Drawing.Imaging.PixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb

    ' Bytes come 3 per pixel in blue, green, red order, which is why red is offset 2 below.
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, pf)

    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data 'MaxC C3 'byte
    ' VB array bounds are upper indexes, so this holds size + 1 bytes. Copy moves only size of
    ' them, so the extra byte is never written back.
    Dim pixels(size) As Byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array
    'First byte is BLUE
    For Z As Integer = RGBValue To pixels.Length - 1 Step 3
      ' pixels(Z) widens to Integer before the add, so this test cannot overflow a Byte. Red 200
      ' plus 115 is 315 and is stored as 255.
      If (pixels(Z) + Intensity) > 255 Then
        pixels(Z) = 255
      Else
        pixels(Z) += Intensity
      End If
    Next

    ' The copy back must happen before UnlockBits, because afterwards Scan0 no longer points at
    ' the bitmap's pixels.
    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again
    Return bmp
  End Function

  Public Sub UpdateTopScreenRed()
    ' Adds 115 to the red byte of every frame pixel, capped at 255: 100 becomes 215, and 140 or
    ' more becomes 255. The returned Bitmap is DrScr itself, so DrGr still draws onto it.
    DrScr = LockUnlockBits(DrScr, 2, 115)
  End Sub

  'Takes a bitmap and changes the RGB Color values to what you've passed it.
  Public Function UpdateMonsterColour(ByVal bmp As Bitmap, ByVal RGBValue As Integer, ByVal Intensity As Integer) As Image
    ' bmp is changed in place and the same object is returned. RGBValue 1 or 2 shifts green or red
    ' by Intensity, and RGBValue 0 flattens each pixel to grey.
    Dim pf As System.Drawing.Imaging.PixelFormat = System.Drawing.Imaging.PixelFormat.Format24bppRgb 'OPtimised for RGB values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, pf)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte 'C3

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    Dim red, green, blue As Integer 'orig rgb values

    If RGBValue = 4 Then
      For Z As Integer = 0 To pixels.Length - 3 Step 3
        blue = pixels(Z)
        green = pixels(Z + 1)
        red = pixels(Z + 2)
        If red < 120 And green < 120 And blue < 120 Then Continue For 'wounded and dead
        If red > 240 And green > 240 And blue > 240 Then Continue For 'hilite
        pixels(Z) = 209 'Health bar edge top screen
        pixels(Z + 1) = 209
        pixels(Z + 2) = 209
      Next
    Else
      'looping  pixels(R, G, B)
      For Z As Integer = RGBValue To pixels.Length - 2 Step 3
        blue = pixels(Z - RGBValue)
        green = pixels(Z - RGBValue + 1)
        red = pixels(Z - RGBValue + 2)

        'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
        If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
          ' The key colour 202, 206, 234 used by DrawOverlay lies inside these ranges, so skipping
          ' keeps it exactly that colour after recolouring.
          Continue For
        End If

        If RGBValue <> 0 Then 'add keep other two colors
          ' pixels(Z) widens to Integer before Intensity is added, so the sum can pass 255 or drop
          ' below 0 without overflowing, and it is clamped here. Intensity may be negative: green
          ' 30 with -40 becomes 0, and green 230 with 40 becomes 255.
          If pixels(Z) + Intensity > 255 Then 'orig Z
            pixels(Z) = 255
          ElseIf pixels(Z) + Intensity < 0 Then 'orig Z
            pixels(Z) = 0
          Else
            pixels(Z) += Intensity 'orig Z
          End If
        Else
          'Ideally I should check to see if more than one is the 'highest colour
          'So for example When it is necrotic, the highest is Green, second is Blue
          'and we want to show blue over green...
          'Biggest must be set lower, only then can the next lowest be set higher right?
          'My prediction is that Green initially is the highest to change, so it gets set equal to the red, as both
          'are then used to update the other there would be no difference if the lower was set first?
          'Have tested before and it shows red over ever colour
          If blue > green And blue > red Then
            green = blue
            red = blue
          ElseIf green > blue And green > red Then
            blue = green
            red = green
          Else
            green = red
            blue = red
          End If
          pixels(Z - RGBValue) = CByte(blue)
          pixels(Z - RGBValue + 1) = CByte(green)
          pixels(Z - RGBValue + 2) = CByte(red)
        End If
      Next
    End If

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  ''' <summary>
  ''' Greys out strongly red pixels, where red must beat both other channels by more than 50.
  ''' Example: 200, 80, 60 becomes 200, 200, 200. Pure reds with green and blue both 0 stay as they
  ''' are.
  ''' </summary>
  Public Function RedToWhite(ByVal bmp As Bitmap) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If (red = 202 And green = 206 And blue = 234) Or (red = 200 And green = 204 And blue = 232) Then
        ' Only these two exact colours are kept, not the whole range the other routines skip.
        Continue For
      End If

      ' blue + 50 is computed as Integer, so a channel of 230 gives 280 rather than overflowing
      ' the Byte.
      If red > blue + 50 And red > green + 50 And Not (green = 0 And blue = 0) Then
        blue = red
        green = red
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  ''' <summary>
  ''' Darkens exact greys by 150, floored at 0: 200 becomes 50, and anything under 150 becomes
  ''' black. With Goat set, only pixels whose green is within 10 of blue are touched.
  ''' </summary>
  Public Function WhiteToGray(ByVal bmp As Bitmap, Optional ByVal Goat As Boolean = False) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If (red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240) Then
        Continue For
      End If

      'Skips if not goat
      If Goat Then If Not (green >= blue - 10 And green <= blue + 10) Then Continue For

      ' blue - 10 in the Goat test above is Integer, so blue 5 gives -5 without underflow.
      If red = blue And red = green And Not (green = 0 And blue = 0) Then
        If red < 150 Then
          red = 0
        Else
          red = red - 150
        End If
        blue = red
        green = red
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  ''' <summary>
  ''' Lightens exact greys. Values under 110 go to black, 145 and above go to white, and the rest
  ''' gain 110, so 120 becomes 230. The 145 cut keeps the sum within 255.
  ''' </summary>
  Public Function BlackToGray(ByVal bmp As Bitmap, Optional ByVal Goat As Boolean = False) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
        Continue For
      End If
      'Skips if not goat
      If Goat Then If Not (green >= blue - 10 And green <= blue + 10) Then Continue For


      If red = blue And red = green And Not (green = 0 And blue = 0) Then
        If red < 110 Then
          red = 0
        ElseIf red >= 145 Then
          red = 255
        Else
          red += 110
        End If
        blue = red
        green = red
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  ''' <summary>
  ''' Same rule as RedToWhite, but only for pixels whose green is within 10 of blue.
  ''' </summary>
  Public Function GoatRedToWhite(ByVal bmp As Bitmap) As Image 'A goats body is light red
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If (red = 202 And green = 206 And blue = 234) Or (red = 200 And green = 204 And blue = 232) Then
        Continue For
      End If
      'Goat is only ones with equavlent green and blue
      If Not (green >= blue - 10 And green <= blue + 10) Then Continue For

      If red > blue + 50 And red > green + 50 And Not (green = 0 And blue = 0) Then
        blue = red
        green = red
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  ''' <summary>
  ''' Raises red by 50 on red-led pixels, capped at 255; 205 + 50 is the largest sum that fits.
  ''' Example: 150, 60, 55 becomes 200, 60, 55.
  ''' </summary>
  Public Function GoatRedToOrange(ByVal bmp As Bitmap) As Image 'A goats body is light red
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If (red = 202 And green = 206 And blue = 234) Or (red = 200 And green = 204 And blue = 232) Then
        Continue For
      End If
      'Goat is only ones with equavlent green and blue
      If Not (green >= blue - 10 And green <= blue + 10) Then Continue For

      If red > blue + 50 And red > green + 50 And Not (green = 0 And blue = 0) Then
        If red >= 205 Then
          red = 255
        Else
          red += 50
        End If
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  Public Function GoatRedToBlue(ByVal bmp As Bitmap) As Image 'Goats
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array
    Dim Temp As Byte
    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If (red = 202 And green = 206 And blue = 234) Or (red = 200 And green = 204 And blue = 232) Then
        Continue For
      End If
      'Goat is only ones with equavlent green and blue
      If Not (green >= blue - 10 And green <= blue + 10) Then Continue For

      ' This margin is 30, not the 50 used elsewhere. Red and blue swap, so 180, 70, 65 becomes
      ' 65, 70, 180.
      If red > blue + 30 And red > green + 30 And Not (green = 0 And blue = 0) Then
        Temp = blue
        blue = red
        red = Temp
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  Public Function RedToBlue(ByVal bmp As Bitmap) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array
    Dim Temp As Byte
    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If (red = 202 And green = 206 And blue = 234) Or (red = 200 And green = 204 And blue = 232) Then
        Continue For
      End If

      ' There is no check for green and blue both 0 here, so pure red 255, 0, 0 becomes pure blue.
      If red > blue + 50 And red > green + 50 Then
        Temp = blue
        blue = red
        red = Temp
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  Public Function RedToGreen(ByVal bmp As Bitmap) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    Dim Temp As Byte
    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
        Continue For
      End If

      ' Swaps red and green, so 220, 60, 40 becomes 60, 220, 40.
      If red > blue + 50 And red > green + 50 Then
        Temp = green
        green = red
        red = Temp
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  Public Function RedToYellow(ByVal bmp As Bitmap) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If (red = 202 And green = 206 And blue = 234) Or (red = 200 And green = 204 And blue = 232) Then
        Continue For
      End If

      ' Red is above 50 here because it beats green by more than 50. Red drops by 60, floored at
      ' 0, and green gains 40, capped at 255 because 215 + 40 = 255. Example: 220, 80, 70 becomes
      ' 160, 120, 70.
      If red > blue + 50 And red > green + 50 And Not (green = 0 And blue = 0) Then
        If red <= 60 Then
          red = 0
        Else
          red -= 60
        End If

        If green >= 215 Then
          green = 255
        Else
          green += 40
        End If
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  ''' <summary>
  ''' Turns red-led pixels into a dark grey. With Goat set, only pixels whose green is within 10 of
  ''' blue are touched.
  ''' </summary>
  Public Function RedToBlack(ByVal bmp As Bitmap, Optional ByVal Goat As Boolean = False) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
        Continue For
      End If
      If Goat Then If Not (green >= blue - 10 And green <= blue + 10) Then Continue For

      ' Red drops by 100, floored at 0, and all three channels take that value: 230, 90, 80
      ' becomes 130, 130, 130. red - 100 is Integer, so the below-zero test works on a Byte.
      If red > blue + 50 And red > green + 50 And Not (green = 0 And blue = 0) Then
        If red - 100 < 0 Then
          red = 0
        Else
          red -= 100
        End If
        blue = red
        green = red
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function


  ''' <summary>
  ''' Acts on pixels where red leads by more than 50 and swaps green with blue; red is unchanged.
  ''' </summary>
  Public Function BlueToGreen(ByVal bmp As Bitmap) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
        Continue For
      End If

      If red > blue + 50 And red > green + 50 Then
        Dim temp As Byte = green
        green = blue
        blue = temp
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  Public Function BlueToBlack(ByVal bmp As Bitmap, Optional ByVal Goat As Boolean = False) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
        Continue For
      End If
      If Goat Then If Not (green >= blue - 10 And green <= blue + 10) Then Continue For

      ' Blue must beat both other channels by more than 50. Blue drops by 100, floored at 0, and
      ' fills all three: 60, 70, 200 becomes 100, 100, 100.
      If blue > red + 50 And blue > green + 50 And Not (green = 0 And blue = 0) Then
        If blue - 100 < 0 Then
          blue = 0
        Else
          blue -= 100
        End If
        red = blue
        green = blue
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  Public Function BlueToOrange(ByVal bmp As Bitmap) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
        Continue For
      End If
      ' Every pixel outside the key ranges changes, greys included. Red and blue swap, then red
      ' gains 50, capped at 255. Example: 40, 90, 180 becomes 230, 90, 40, and grey 100 becomes
      ' 150, 100, 100.
      Dim temp As Byte = blue
      blue = red
      red = temp
      If red >= 205 Then
        red = 255
      Else
        red += 50
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  ''' <summary>
  ''' Red-led pixels have blue and green swapped; red is unchanged.
  ''' </summary>
  Public Function GreenToBlue(ByVal bmp As Bitmap) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
        Continue For
      End If

      If red > blue + 50 And red > green + 50 Then
        Dim temp As Byte = blue
        blue = green 'Swapping green and blue
        green = temp
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  ''' <summary>
  ''' Red-led pixels swap red and green, so 200, 90, 30 becomes 90, 200, 30.
  ''' </summary>
  Public Function GreenToRed(ByVal bmp As Bitmap) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
        Continue For
      End If

      If red > blue + 50 And red > green + 50 Then
        Dim temp As Byte = red
        red = green 'Swapping red and green
        green = temp
      End If
      pixels(Z) = CByte(blue)
      pixels(Z + 1) = CByte(green)
      pixels(Z + 2) = CByte(red)
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  Public Function InvPicRed(ByVal bmp As Bitmap) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
        Continue For
      End If
      ' Only the red byte is written and green and blue stay, so 10, 20, 30 becomes 255, 20, 30.
      red = 255
      pixels(Z + 2) = red
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  Public Function CellShader(ByVal bmp As Bitmap, ByVal ShadeLvl As Byte) As Image
    Dim red, green, blue As Byte 'orig rgb values

    'set addresses to pixel data with pf formating
    Dim bmd As System.Drawing.Imaging.BitmapData = bmp.LockBits(New Rectangle(0, 0, bmp.Width, bmp.Height), System.Drawing.Imaging.ImageLockMode.ReadWrite, System.Drawing.Imaging.PixelFormat.Format24bppRgb)
    Dim size As Integer = bmp.Width * bmp.Height * 3 'The size of pixel data((size) base 1 )
    Dim pixels(size) As Byte 'Gets size'byte

    CopyRows(bmd, pixels, False) 'Copies the pixel rows to the array

    ' ShadeLvl 100 leaves colours unchanged and lower values darken. CByte rounds half to even, so
    ' a channel of 201 at level 50 gives 100.
    Dim Shade As Double = ShadeLvl / 100

    'looping  pixels(R, G, B)
    For Z As Integer = 0 To pixels.Length - 3 Step 3
      blue = pixels(Z)
      green = pixels(Z + 1)
      red = pixels(Z + 2)

      'skip this pixel if it is yellow - if RGB Equal (200-206) (204-208) (232-240)
      If red >= 200 And red <= 206 And green >= 204 And green <= 208 And blue >= 232 And blue <= 240 Then
        Continue For
      End If
      ' CByte throws OverflowException if the product passes 255; level 150 on a channel of 200
      ' gives 300.
      blue = CByte(blue * Shade)
      green = CByte(green * Shade)
      red = CByte(red * Shade)
      pixels(Z) = blue
      pixels(Z + 1) = green
      pixels(Z + 2) = red
    Next

    CopyRows(bmd, pixels, True) 'Copies the pixel rows back to the image

    bmp.UnlockBits(bmd) 'Unlocks pixel data so it can be used again 
    Return bmp
  End Function

  ''' <summary>
  ''' x and y are used as given, with no doubling at ResType 2.
  ''' </summary>
  Public Sub DrawTransparent(ByVal g As Graphics, ByVal Region As Rectangle, ByVal myBitmap As Bitmap, ByVal x As Short, ByVal y As Short)
    Dim gxorig As Graphics = Graphics.FromImage(myBitmap)
    Dim hdcDest As IntPtr = g.GetHdc
    Dim hdcSrc As IntPtr = gxorig.GetHdc
    BitBlt(hdcDest, x, y, Region.Width, Region.Height, hdcSrc, Region.X, Region.Y, SRCCOPY)
    gxorig.ReleaseHdc(hdcSrc)
    g.ReleaseHdc(hdcDest)
    gxorig.Dispose()
  End Sub

  ''' <summary>
  ''' Copies the whole image unscaled onto the off-screen frame at x, y; ResType is not applied
  ''' here.
  ''' </summary>
  Private Sub BltDrawImage(ByVal DiabImg As Image, ByVal x As Short, ByVal y As Short)
    Dim g As Graphics = Graphics.FromImage(DiabImg)
    BitBlt(DrGr.GetHdc, x, y, DiabImg.Width, DiabImg.Height, g.GetHdc, 0, 0, SRCCOPY)
    g.Dispose()
  End Sub

  ''' <summary>
  ''' Copies rect from gx into a new bitmap of the same size, placed at its origin.
  ''' </summary>
  Private Function GetControlBitmap(ByVal gx As Graphics, ByVal rect As Rectangle) As Bitmap
    Dim b As New Bitmap(rect.Width, rect.Height)
    Dim g As Graphics = Graphics.FromImage(b)
    BitBlt(g.GetHdc, 0, 0, rect.Width, rect.Height, gx.GetHdc, rect.Left, rect.Top, SRCCOPY)
    g.Dispose()
    Return b
  End Function

End Module
End Namespace
