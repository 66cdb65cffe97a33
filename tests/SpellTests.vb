Imports PDiablo.PDiablo

<Collection("Game")>
Public Class SpellTests
    Private Shared Centres As Dictionary(Of Point, Point)

    ''' <summary>Taps the middle of map cell (x, y), where a missile's centre crosses it.</summary>
    Private Shared Sub TapCentre(ByVal x As Integer, ByVal y As Integer)
        If Centres Is Nothing Then
            Dim sums As New Dictionary(Of Point, Integer())
            For py As Integer = 2 To Map.MainTop.Height - 2 Step 4
                For px As Integer = 2 To Form.ClientSize.Width - 2 Step 4
                    Dim c As CellLoc = ClickCell(px, py)
                    Dim k As New Point(c.x, c.y)
                    If Not sums.ContainsKey(k) Then sums(k) = {0, 0, 0}
                    sums(k)(0) += px : sums(k)(1) += py : sums(k)(2) += 1
                Next
            Next
            Centres = New Dictionary(Of Point, Point)
            For Each s In sums
                Centres(s.Key) = New Point(s.Value(0) \ s.Value(2), s.Value(1) \ s.Value(2))
            Next
        End If
        Dim p As Point = Centres(New Point(x - GameVars.ScrLhsX, y - GameVars.ScrTopY))
        Tap(p.X, p.Y)
    End Sub

    ''' <summary>A sorcerer's new game, walked through the town gate onto level 1 and stood on (12, 12).</summary>
    Private Shared Sub ToLevel1()
        NewGame(2)
        Form.ContWalk = 0
        PlaceHero(28, 6)
        TapCell(29, 6)
        TickUntilStill()
        PlaceHero(12, 12)
    End Sub

    ''' <summary>
    ''' Clears the floor around the hero and stands monsters 0, 1, ... on the given cells (x, y pairs)
    ''' with 200 HP, starting to walk; every other monster of the level is gone.
    ''' </summary>
    Private Shared Sub Foes(ParamArray Cells() As Integer)
        Dim h As Point = Hero()
        For cx = h.X - 5 To h.X + 5
            For cy = h.Y - 5 To h.Y + 5
                Map.MapList(cx, cy).CellBg = 1 : Map.MapList(cx, cy).PicNo = "0"
                Map.MapList(cx, cy).HasObject = 0 : Map.MapList(cx, cy).Treasure = 0
            Next
        Next
        Dim m As Monster.Mon_Individual() = Mons()
        For i = 0 To m.Length - 1
            m(i).MonDead = 2 * i >= Cells.Length
            If 2 * i < Cells.Length Then
                m(i).X = Cells(2 * i) : m(i).Y = Cells(2 * i + 1) : m(i).CurrHP = 200
                ' A fresh walk: it reaches its first swing at the hero long after the cast.
                m(i).MonAction = 2 : m(i).MonActCounter = 0
            End If
        Next
        DrawMain(1)
        Monster.UpdateHasMonster()
    End Sub

    ''' <summary>Puts a book item into the inventory, as a pick-up does, and returns its ItemList index.</summary>
    Private Shared Function GiveBook(ByVal Spell As String) As Short
        Dim n As Short = NewItem("Book of " & Spell)
        GameMenus.AddToInv(n)
        Return n
    End Function

    ''' <summary>With the inventory open: takes the item from its cell and taps the Use box.</summary>
    Private Shared Sub UseFromInventory(ByVal ItemNo As Short)
        Dim p As Point = CellOf(ItemNo)
        Assert.NotEqual(New Point(-1, -1), p)
        TapGrid(p.X, p.Y)
        TapAt(160 + 138, 18)
    End Sub

    ''' <summary>Chooses a spell in the book: the book button opens it, then a page tab, a row, and the button closes it.</summary>
    Private Shared Sub Choose(ByVal Spell As Integer)
        TapBar(290, 22)
        TapAt(22 + 38 * (Spell \ 7), 167)
        TapAt(14, {19, 41, 62, 84, 105, 127, 148}(Spell Mod 7))
        TapBar(290, 22)
    End Sub

    ''' <summary>Learns (as arrange, unless learned already) and chooses a spell, and taps the spell button.</summary>
    Private Shared Sub Ready(ByVal Spell As Integer, Optional ByVal Learn As Boolean = True)
        If Learn Then Magic.AddSpell(Magic.Spells(Spell).SpellName)
        Choose(Spell)
        TapBar(297, 46)
        ' A sure hit: HitMon rolls against the hero's dexterity.
        DiabChar.CharVar.CurrDex = 250
    End Sub

    <Theory>
    <InlineData("Firebolt", 1)>
    <InlineData("Charged Bolt", 2)>
    <InlineData("Holy Bolt", 3)>
    <InlineData("Healing", 4)>
    <InlineData("Inferno", 6)>
    <InlineData("Fire Wall", 8)>
    <InlineData("Telekinesis", 9)>
    <InlineData("Lightning", 10)>
    <InlineData("Town Portal", 11)>
    <InlineData("Flash", 12)>
    <InlineData("Stone Curse", 13)>
    <InlineData("Elemental", 16)>
    <InlineData("Fireball", 17)>
    <InlineData("Flame Wave", 18)>
    <InlineData("Chain Lightning", 19)>
    <InlineData("Bone Spirit", 25)>
    <InlineData("Blood Star", 26)>
    <InlineData("Apocalypse", 24)>
    Public Sub BookUsedFromTheInventoryTeachesItsSpell(ByVal Spell As String, ByVal No As Integer)
        NewGame(2)
        Dim first As Short = GiveBook(Spell), second As Short = GiveBook(Spell)
        TapBar(290, 10)
        UseFromInventory(first)
        Assert.Equal(Of Byte)(1, Magic.Spells(No).SpellLvl)
        UseFromInventory(second)
        Assert.Equal(Of Byte)(2, Magic.Spells(No).SpellLvl)
        For Each c As Short In DiabChar.CharVar.InvCells
            Assert.NotEqual(first, c) : Assert.NotEqual(second, c)
        Next
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(11)>
    <InlineData(17)>
    <InlineData(26)>
    Public Sub BookPageAndRowChooseTheSpellShownOnTheBar(ByVal Spell As Integer)
        NewGame(2)
        Magic.AddSpell(Magic.Spells(Spell).SpellName)
        Choose(Spell)
        ' The bar draws the icon Spells(ActiveSpell).SpellPic, and closing the book loads its missile frames.
        Assert.Equal(Spell, CInt(Magic.ActiveSpell))
        Assert.Equal(Magic.Spells(Spell).PicName, Magic.CharMagPrefix)
        Assert.Equal(Magic.Spells(Spell).SpellFrames + 1, Magic.ActSpellPics.Length)
        Assert.True(MainTimer.Enabled)
    End Sub

    <Theory>
    <InlineData(1)>
    <InlineData(2)>
    <InlineData(3)>
    <InlineData(3, 12)>
    <InlineData(6)>
    <InlineData(8)>
    <InlineData(10)>
    <InlineData(12)>
    <InlineData(17)>
    <InlineData(18)>
    <InlineData(25)>
    <InlineData(26)>
    Public Sub MissileSpellCastOnTheMapHurtsTheMonster(ByVal Spell As Integer, Optional ByVal Level As Byte = 1)
        ToLevel1()
        Foes(11, 13)
        Ready(Spell)
        ' Holy Bolt costs 7, less 1 a level above the first: at level 12 the discount passes the cost.
        Magic.Spells(Spell).SpellLvl = Level
        Dim mana As Short = DiabChar.CharVar.CurrMana
        TapCentre(11, 13)
        Tick(60)
        Assert.True(DiabChar.CharVar.CurrMana < mana)
        Assert.True(Mons()(0).CurrHP < 200)
    End Sub

    <Fact>
    Public Sub StoneCurseCastOnTheMonsterTurnsItToStone()
        ToLevel1()
        Foes(11, 13)
        Ready(13)
        TapCentre(11, 13)
        Tick(30)
        Assert.Equal(Of Byte)(30, DiabChar.CharVar.CurrMana)
        Assert.Equal(5, CInt(Mons()(0).MonAction))
    End Sub

    <Fact>
    Public Sub TelekinesisOpensADoorAcrossTheRoom()
        ToLevel1()
        Foes()
        Map.MapList(12, 9).CellBg = 5
        Ready(9)
        TapCentre(12, 9)
        Tick(30)
        Assert.Equal(Of Byte)(6, Map.MapList(12, 9).CellBg)
        Assert.Equal(Of Byte)(62, DiabChar.CharVar.CurrMana)
        Assert.Equal(New Point(12, 12), Hero())
    End Sub

    ' Fault: with no spell chosen the spell button started a cast of Spells(-1), which threw in
    ' the dungeon's timer.
    <Fact>
    Public Sub SpellButtonWithNoSpellChosenCastsNothing()
        ToLevel1()
        TapBar(297, 46)
        Tick(100)
        Assert.NotEqual(Of Byte)(4, DiabChar.CharAction)
    End Sub

    <Fact>
    Public Sub HealingFromTheSpellButtonRaisesHp()
        ToLevel1()
        Foes()
        Ready(4)
        DiabChar.CharVar.CurrHP = 5
        Tick(30)
        Assert.True(DiabChar.CharVar.CurrHP > 5)
        Assert.True(DiabChar.CharVar.CurrMana < 70)
    End Sub

    <Fact>
    Public Sub TownPortalOpensBesideTheHeroAndLeadsToTownAndBack()
        ToLevel1()
        Foes()
        Ready(11)
        Tick(30)
        Assert.InRange(Map.MapList(11, 13).HasObject, 16S, 18S)
        Assert.Equal(Of Byte)(52, DiabChar.CharVar.CurrMana)
        TapCell(11, 13)
        TickUntilStill()
        Assert.Equal(Of Byte)(0, GameVars.LevelNo)
        Assert.Equal(New Point(22, 22), Hero())
        TapCell(23, 22)
        TickUntilStill()
        Assert.Equal(Of Byte)(1, GameVars.LevelNo)
        Assert.Equal(New Point(10, 13), Hero())
    End Sub

    <Fact>
    Public Sub FireWallLearnedFourTimesStillBurns()
        ToLevel1()
        Foes(11, 13)
        Dim books = {GiveBook("Fire Wall"), GiveBook("Fire Wall"), GiveBook("Fire Wall"), GiveBook("Fire Wall")}
        TapBar(290, 10)
        For Each b In books
            UseFromInventory(b)
        Next
        TapBar(290, 10)
        Assert.Equal(Of Byte)(4, Magic.Spells(8).SpellLvl)
        Ready(8, False)
        TapCentre(11, 13)
        Tick(60)
        Assert.True(Mons()(0).CurrHP < 200)
    End Sub

    <Fact>
    Public Sub StoneCurseOnAnEmptyCellTakesTheMonsterOnTheHerosSide()
        ToLevel1()
        ' The tap is two cells from the hero; one monster stands between them, one off to the side.
        Foes(11, 12, 11, 13)
        Ready(13)
        TapCentre(10, 12)
        Tick(30)
        Assert.Equal(5, CInt(Mons()(0).MonAction))
        Assert.NotEqual(5, CInt(Mons()(1).MonAction))
    End Sub

    <Fact>
    Public Sub BookTapsOffItsRowsOrUnderTheCharacterSheetChooseNothing()
        NewGame(2)
        Magic.AddSpell("Firebolt")
        TapBar(290, 22)
        TapAt(22, 167)
        TapAt(14, 30)
        Assert.Equal(-1, CInt(Magic.ActiveSpell))
        TapBar(290, 22)
        ' The character sheet lies where the book's page 1 shows Firebolt.
        TapBar(22, 10)
        TapAt(14, 41)
        Assert.Equal(-1, CInt(Magic.ActiveSpell))
    End Sub
End Class
