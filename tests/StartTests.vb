Imports PDiablo.PDiablo

<Collection("Game")>
Public Class StartTests
    <Fact>
    Public Sub OwnershipCheckStopsTheGameWithoutTheDataFile()
        If Not Form.Visible Then Form.Show()
        Application.DoEvents()
        Assert.Equal(Of Byte)(12, Form.Status)
    End Sub

    <Fact>
    Public Sub NewWarriorReachesTheTown()
        NewGame(0, "TestWarrior")
        Assert.Equal(Of Byte)(1, Form.Status)
        Assert.Equal(Of Byte)(0, GameVars.LevelNo)
        Assert.Equal("w", DiabChar.CharVar.CharPrefix)
    End Sub
End Class
