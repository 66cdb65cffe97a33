Imports System.IO
Imports System.Reflection
Imports PDiablo.PDiablo

''' <summary>
''' The title menu and the in-game menu: new character, overwrite prompt, load, save, resume,
''' exit, death and the settings file. Taps are in base units (TapAt); the bands are the ones
''' StatusZeroClick, StatusTwoClick, StatusThreeClick, StatusFiveClick and StatusSixClick test.
''' </summary>
<Collection("Game")>
Public Class MenuTests
    ' Menu bands (base units): new/save, load and exit rows of the title and in-game menus, a
    ' spot above them, and CANCEL of the load list.
    Private Shared ReadOnly NewBand As New Point(100, 90)
    Private Shared ReadOnly LoadBand As New Point(100, 115)
    Private Shared ReadOnly ExitBand As New Point(100, 140)
    Private Shared ReadOnly Beside As New Point(100, 60)
    Private Shared ReadOnly ListCancel As New Point(160, 225)

    <Fact>
    Public Sub NewCharacterGoesThroughChooserAndNameToTown()
        ToTitle()
        TapAt(NewBand.X, NewBand.Y)
        Assert.Equal(Of Byte)(2, Form.Status)
        TapAt(50, 160)
        Assert.Equal(Of Byte)(0, Form.Status)

        TapAt(NewBand.X, NewBand.Y)
        TapAt(50, 78)
        Assert.Equal(Of Byte)(3, Form.Status)
        NameBox().Text = "MenuNew"
        TapAt(110, 120)

        Assert.Equal(Of Byte)(1, Form.Status)
        Assert.Equal("MenuNew", DiabChar.CharVar.CharName)
        Assert.Equal("r", DiabChar.CharVar.CharPrefix)
        Assert.Equal(Of Byte)(0, GameVars.LevelNo)
        Assert.Empty(Form.Controls.OfType(Of TextBox))
    End Sub

    <Fact>
    Public Sub NameOfASavedCharacterAsksBeforeOverwriting()
        ClearSaves()
        NewGame(1, "MenuTwice")
        SaveInGame()
        ToTitle()
        TapAt(NewBand.X, NewBand.Y)
        TapAt(50, 40)
        NameBox().Text = "MenuTwice"

        TapAt(110, 120)
        Assert.Equal(Of Byte)(6, Form.Status)
        TapAt(200, 200)
        Assert.Equal(Of Byte)(3, Form.Status)
        TapAt(110, 120)
        Assert.Equal(Of Byte)(6, Form.Status)
        TapAt(150, 200)
        Assert.Equal(Of Byte)(1, Form.Status)
        Assert.Equal("MenuTwice", DiabChar.CharVar.CharName)
        Assert.Equal("w", DiabChar.CharVar.CharPrefix)
    End Sub

    <Fact>
    Public Sub LoadFromTitleResumesTheSavedGame()
        ClearSaves()
        NewGame(0, "MenuLoad")
        ExitLevel(1)
        Dim Cell As Point = Hero()
        Items.ItemList(6).Count = 321
        Magic.Spells(2).SpellLvl = 4
        GameVars.ButcherQuest = 2
        SaveInGame()
        NewGame(1, "MenuOther")

        ToTitle()
        TapAt(LoadBand.X, LoadBand.Y)
        Assert.Equal(Of Byte)(5, Form.Status)
        TapAt(ListCancel.X, ListCancel.Y)
        Assert.Equal(Of Byte)(0, Form.Status)
        TapAt(LoadBand.X, LoadBand.Y)
        TapName("MenuLoad")

        Assert.Equal(Of Byte)(1, Form.Status)
        Assert.Equal("MenuLoad", DiabChar.CharVar.CharName)
        Assert.Equal("w", DiabChar.CharVar.CharPrefix)
        Assert.Equal(Of Byte)(1, GameVars.LevelNo)
        Assert.Equal(Cell, Hero())
        Assert.Equal("Short Sword", Items.ItemList(DiabChar.CharVar.ItHand1).ItType)
        Assert.Equal(321, Items.ItemList(6).Count)
        Assert.Equal(Of Byte)(4, Magic.Spells(2).SpellLvl)
        Assert.Equal(Of Byte)(2, GameVars.ButcherQuest)
        Assert.True(MainTimer.Enabled)
    End Sub

    <Fact>
    Public Sub InGameMenuSavesResumesAndExits()
        ClearSaves()
        NewGame(0, "MenuSave")
        OpenMenu()
        Assert.Equal(Of Byte)(4, Form.Status)
        Assert.False(MainTimer.Enabled)

        TapAt(NewBand.X, NewBand.Y)
        Assert.Equal(Of Byte)(1, Form.Status)
        Assert.True(MainTimer.Enabled)
        For Each Name As String In {"Char.dia", "GV.dia", "Item.dia", "MgAff.dia", "Spell.dia", "Town.dia", "Bone.dia"}
            Assert.True(File.Exists(Path.Combine(SaveDir("MenuSave"), Name)), Name)
        Next

        OpenMenu()
        TapAt(Beside.X, Beside.Y)
        Assert.Equal(Of Byte)(1, Form.Status)
        Assert.True(MainTimer.Enabled)

        OpenMenu()
        Dim Shown As Global.PDiablo.Diablo = Form
        TapAt(ExitBand.X, ExitBand.Y)
        Assert.True(Shown.IsDisposed)
        Assert.False(File.Exists(Working("GV.dia")))
        Assert.False(File.Exists(Working("Char.dia")))
        Assert.False(File.Exists(Working("Map" & GameVars.Map1No & ".dia")))
    End Sub

    <Fact>
    Public Sub LoadFromInGameMenuLoadsAnotherCharacter()
        ClearSaves()
        NewGame(0, "MenuWarrior")
        SaveInGame()
        NewGame(2, "MenuSorcerer")

        OpenMenu()
        TapAt(LoadBand.X, LoadBand.Y)
        Assert.Equal(Of Byte)(5, Form.Status)
        TapName("MenuWarrior")

        Assert.Equal(Of Byte)(1, Form.Status)
        Assert.Equal("MenuWarrior", DiabChar.CharVar.CharName)
        Assert.Equal("w", DiabChar.CharVar.CharPrefix)
        Assert.Equal("Short Sword", Items.ItemList(DiabChar.CharVar.ItHand1).ItType)
        Assert.True(MainTimer.Enabled)
    End Sub

    <Fact>
    Public Sub DeathShowsTheMenuOverARedScreenWhereOnlyLoadAndExitAct()
        ClearSaves()
        NewGame(0, "MenuDead")
        ExitLevel(1)
        DiabChar.CharVar.CurrHP = 1
        Dim Alive As Color = FramePixel(160, 20)
        For i As Integer = 1 To 2000
            If Form.Status = 4 Then Exit For
            MonHitChar(0)
        Next

        Assert.Equal(Of Byte)(4, Form.Status)
        Assert.False(MainTimer.Enabled)
        Assert.True(DiabChar.CharVar.CurrHP <= 0)
        Assert.Equal(Color.FromArgb(Math.Min(255, Alive.R + 115), Alive.G, Alive.B), FramePixel(160, 20))

        TapAt(NewBand.X, NewBand.Y)
        TapAt(Beside.X, Beside.Y)
        Assert.Equal(Of Byte)(4, Form.Status)
        Assert.False(Directory.Exists(SaveDir("MenuDead")))

        TapAt(LoadBand.X, LoadBand.Y)
        Assert.Equal(Of Byte)(5, Form.Status)
        TapAt(ListCancel.X, ListCancel.Y)
        Assert.Equal(Of Byte)(4, Form.Status)
        Dim Shown As Global.PDiablo.Diablo = Form
        TapAt(ExitBand.X, ExitBand.Y)
        Assert.True(Shown.IsDisposed)
    End Sub

    <Theory>
    <InlineData("1;|1;|-;|7;|3;|0;|0;|0;|0;", True, 7, 3, 0, False)>
    <InlineData("0;|0;|-;|20;|1;|1;|1;|1;|1;", False, 15, 1, 1, True)>
    Public Sub ConfigFileSetsTheOptions(ByVal Lines As String, ByVal Sounds As Boolean, ByVal Interval As Byte,
                                        ByVal Skip As Byte, ByVal Walk As Byte, ByVal Shading As Boolean)
        Dim Config As String = Working("config.txt")
        Dim Shipped As String = File.ReadAllText(Config)
        Try
            ReleaseConfig()
            File.WriteAllText(Config, Lines.Replace("|", vbLf) & vbLf)
            StartForm()
            Assert.Equal(Sounds, Form.PlaySounds)
            Assert.Equal(Sounds, Form.PlayMusic)
            Assert.Equal(Interval, Form.TimerInt)
            Assert.Equal(Skip, Form.FrameSkip)
            Assert.Equal(Walk, Form.ContWalk)
            Assert.Equal(Shading, Form.CellShading)
            Assert.Equal(Shading, Form.MonLoS)
            Assert.Equal(Shading, Form.UniqueCells)
        Finally
            ReleaseConfig()
            File.WriteAllText(Config, Shipped)
            StartForm()
        End Try
    End Sub

    ' Fault: Diablo_Click read the cursor in screen coordinates, so every band was off by the
    ' window's place on the desktop.
    <Fact>
    Public Sub TapsFindTheBandsWhereverTheWindowIs()
        ToTitle()
        Form.WindowState = FormWindowState.Normal
        Form.Location = New Point(120, 90)
        Application.DoEvents()
        Assert.NotEqual(Point.Empty, Form.PointToScreen(Point.Empty))
        TapAt(NewBand.X, NewBand.Y)
        Assert.Equal(Of Byte)(2, Form.Status)
    End Sub

    ' Fault: the row index was a Byte (a tap above the first name overflowed) and divided by 12
    ' where rows are 12 x ResType apart, so another character than the tapped one was loaded.
    <Fact>
    Public Sub LoadListTapLoadsTheTappedNameAndIgnoresTheGapAbove()
        ClearSaves()
        NewGame(0, "MenuRowA")
        SaveInGame()
        NewGame(1, "MenuRowB")
        SaveInGame()

        ToTitle()
        TapAt(LoadBand.X, LoadBand.Y)
        TapAt(100, 55)
        Assert.Equal(Of Byte)(5, Form.Status)
        TapName("MenuRowA")
        Assert.Equal("MenuRowA", DiabChar.CharVar.CharName)
        Assert.Equal("w", DiabChar.CharVar.CharPrefix)
    End Sub

    ' Fault: CANCEL on the load list opened in game drew the title picture, which
    ' Initialisegame had disposed.
    <Fact>
    Public Sub CancelOnTheInGameLoadListReturnsToTheGameMenu()
        NewGame(0, "MenuCancel")
        OpenMenu()
        TapAt(LoadBand.X, LoadBand.Y)
        TapAt(ListCancel.X, ListCancel.Y)
        Assert.Equal(Of Byte)(4, Form.Status)
        TapAt(Beside.X, Beside.Y)
        Assert.Equal(Of Byte)(1, Form.Status)
        Assert.True(MainTimer.Enabled)
    End Sub

    ' Fault: Done with an empty name started a game whose save then failed.
    <Fact>
    Public Sub DoneWithAnEmptyNameStaysOnNameEntry()
        ToTitle()
        TapAt(NewBand.X, NewBand.Y)
        TapAt(50, 40)
        NameBox().Text = ""
        TapAt(110, 120)
        Assert.Equal(Of Byte)(3, Form.Status)
        NameBox().Text = "MenuNamed"
        TapAt(110, 120)
        Assert.Equal(Of Byte)(1, Form.Status)
    End Sub

    ' Fault: Initialisegame("L") reset the frame counts and attack speed to the class's default
    ' weapon after loading a hero who holds another one.
    <Fact>
    Public Sub LoadedHeroKeepsTheFramesOfTheWeaponInHand()
        ClearSaves()
        NewGame(0, "MenuBow")
        Dim Bow As Integer = NewItem("Short Bow")
        DiabChar.CharVar.ItHand1 = Bow : DiabChar.CharVar.ItHand2 = 0
        DiabChar.CharVar.CharWeapPrefix = GetPrefix("W")
        Dim Stand As Byte = DiabChar.CharVar.CStandFrames
        Dim Speed As Double = DiabChar.CharVar.CharAttSpeed
        SaveInGame()
        NewGame(0, "MenuOther")

        ToTitle()
        TapAt(LoadBand.X, LoadBand.Y)
        TapName("MenuBow")
        Assert.Equal("b", DiabChar.CharVar.CharWeapPrefix)
        Assert.Equal(Stand, DiabChar.CharVar.CStandFrames)
        Assert.Equal(Speed, CDbl(DiabChar.CharVar.CharAttSpeed))
    End Sub

    ' Fault: a character loaded from the in-game menu kept the first game's open panels and held
    ' item number, which the next CloseMenus dropped from the new item list.
    <Fact>
    Public Sub LoadInGameClearsTheFirstGamesHeldItemAndPanels()
        ClearSaves()
        NewGame(0, "MenuFirst")
        SaveInGame()
        NewGame(2, "MenuSecond")
        TapInv()
        TapAt(180, 60)
        OpenMenu()
        TapAt(LoadBand.X, LoadBand.Y)
        TapName("MenuFirst")
        Assert.Equal("MenuFirst", DiabChar.CharVar.CharName)
        Dim Ground As Integer = GroundItems()

        TapInv()
        Assert.Equal(Ground, GroundItems())
        Assert.False(MainTimer.Enabled)
    End Sub

    ' Fault: Save with an item held in the inventory saved before CloseMenus put it down, so the
    ' item was gone after loading.
    <Fact>
    Public Sub SaveWithAHeldItemKeepsIt()
        ClearSaves()
        NewGame(0, "MenuHeld")
        TapInv()
        TapAt(180, 60)
        Assert.Equal(0, DiabChar.CharVar.ItHand1)
        SaveInGame()
        NewGame(1, "MenuOther")

        ToTitle()
        TapAt(LoadBand.X, LoadBand.Y)
        TapName("MenuHeld")
        Dim OnGround As Short = Map.GetMapSquare(Hero().X, Hero().Y).Treasure
        Assert.NotEqual(0S, OnGround)
        Assert.Equal("Short Sword", Items.ItemList(OnGround).ItType)
    End Sub

    ' --- helpers ---

    ''' <summary>Removes this class's save folders (names starting with "Menu").</summary>
    Private Shared Sub ClearSaves()
        For Each d As String In Directory.GetDirectories(SaveDir(""), "Menu*")
            Directory.Delete(d, True)
        Next
    End Sub

    ''' <summary>A file beside the program, where the game keeps its working files (MainLoc).</summary>
    Private Shared Function Working(ByVal Name As String) As String
        Return Path.Combine(Path.GetDirectoryName(GetType(Global.PDiablo.Diablo).Assembly.Location), Name)
    End Function

    ''' <summary>
    ''' Diablo_Load never closes its reader of config.txt: the file can be written again once the
    ''' dropped reader is collected.
    ''' </summary>
    Private Shared Sub ReleaseConfig()
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

    Private Shared Function SaveDir(ByVal Name As String) As String
        Return Path.Combine(Working("Save"), Name)
    End Function

    Private Shared Function NameBox() As TextBox
        Return Form.Controls.OfType(Of TextBox).Last
    End Function

    ''' <summary>The MENU button of the bottom bar.</summary>
    Private Shared Sub OpenMenu()
        TapBar(20, 55)
    End Sub

    ''' <summary>The INV button of the bottom bar.</summary>
    Private Shared Sub TapInv()
        TapBar(295, 9)
    End Sub

    Private Shared Sub SaveInGame()
        OpenMenu()
        TapAt(NewBand.X, NewBand.Y)
    End Sub

    ''' <summary>Taps a name on the load list; rows are drawn in the order the Save folder lists them.</summary>
    Private Shared Sub TapName(ByVal Name As String)
        Dim Row As Integer = Array.FindIndex(New DirectoryInfo(SaveDir("")).GetDirectories(), Function(d) d.Name = Name)
        Assert.True(Row >= 0, Name)
        TapAt(100, 56 + 12 * (Row + 1))
    End Sub

    Private Shared Function GroundItems() As Integer
        Dim n As Integer = 0
        For x As Integer = 0 To 31
            For y As Integer = 0 To 31
                If Map.MapList(x, y).Treasure <> 0 Then n += 1
            Next
        Next
        Return n
    End Function

    ''' <summary>A pixel (base units) of the frame the game draws before it is copied to the form.</summary>
    Private Shared Function FramePixel(ByVal x As Integer, ByVal y As Integer) As Color
        Return Frame().GetPixel(x * Form.ResType, y * Form.ResType)
    End Function
End Class
