Imports PDiablo.PDiablo

<Collection("Game")>
Public Class StartTests
    <Fact>
    Public Sub OwnershipCheckStopsTheGameWithoutTheDataFile()
        StartForm()
        Assert.False(IO.File.Exists(IO.Path.Combine(Form.MainLoc.TrimEnd("\"c), "diabloui.dll")))
        Assert.Equal(Of Byte)(12, Form.Status)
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
