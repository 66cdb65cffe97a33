Imports PDiablo.PDiablo

<Collection("Game")>
Public Class StartTests
    <Fact>
    Public Sub OwnershipCheckStopsTheGameWithoutTheDataFile()
        StartForm()
        Assert.False(IO.File.Exists(IO.Path.Combine(Form.MainLoc.TrimEnd("\"c), "diabloui.dll")))
        Assert.Equal(Of Byte)(12, Form.Status)
    End Sub

    ' The frame is made for the window it is shown in, and the form's screen graphics reach all of it.
    <Fact>
    Public Sub FrameFillsTheWindow()
        StartForm()
        Assert.Equal(Form.ClientSize, Frame().Size)
        Assert.True(Form.DGr.VisibleClipBounds.Contains(New RectangleF(PointF.Empty, Form.ClientSize)))
    End Sub

    <Theory>
    <InlineData(0, "w")>
    <InlineData(1, "r")>
    <InlineData(2, "s")>
    Public Sub NewGameOfEachClassReachesTheTown(ByVal Row As Integer, ByVal Prefix As String)
        NewGame(Row)
        Assert.Equal(Of Byte)(1, Form.Status)
        Assert.Equal(Of Byte)(0, GameVars.LevelNo)
        Assert.Equal(Prefix, DiabChar.CharVar.CharPrefix)
        Assert.Equal(New Point(10, 30), Hero())
        Assert.True(MainTimer.Enabled)
        ' The hero's stand strip is a flat body on the colour key; that body shows on the drawn frame.
        Dim Strip As New Bitmap((Form.ImgLoc & DiabChar.CharVar.FolderPrefix & "\" & Prefix & DiabChar.CharVar.CharArmPrefix & DiabChar.CharVar.CharWeapPrefix & "\as.png").Replace("\", "/"))
        Dim Key As Color = Color.FromArgb(202, 206, 234)
        Dim Body As Color = (From x In Enumerable.Range(0, 96) From y In Enumerable.Range(0, 96) Select Strip.GetPixel(x, y)).First(Function(c) c.ToArgb <> Key.ToArgb)
        Dim Screen As Bitmap = Frame()
        Assert.Contains(Body.ToArgb, From x In Enumerable.Range(0, Screen.Width) From y In Enumerable.Range(0, Map.MainTop.Height) Select Screen.GetPixel(x, y).ToArgb)
    End Sub

    <Fact>
    Public Sub HeroWalksTheTown()
        NewGame(0)
        Form.ContWalk = 0
        TapCell(12, 29)
        TickUntilStill()
        Assert.Equal(New Point(12, 29), Hero())
    End Sub
End Class
