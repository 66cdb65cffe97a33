Imports System.Drawing.Imaging
Imports System.Reflection
Imports PDiablo.PDiablo

''' <summary>
''' Dungeon play through the form's taps, keys and timer ticks. Arrange steps reach the monster
''' module's lists (MonList, Mon1, MonU, RList) by reflection, as they are private to the game.
''' </summary>
<Collection("Game")>
Public Class DungeonTests
    Private Const Flags As BindingFlags = BindingFlags.NonPublic Or BindingFlags.Static

    Private Shared Function Kind(ByVal Name As String) As Monster.Mon_Generic
        Return CType(GetType(Monster).GetField(Name, Flags).GetValue(Nothing), Monster.Mon_Generic)
    End Function

    Private Shared Sub SetMon1AC(ByVal AC As Short)
        Dim k As Monster.Mon_Generic = Kind("Mon1")
        k.AC = AC
        GetType(Monster).GetField("Mon1", Flags).SetValue(Nothing, k)
    End Sub

    ''' <summary>Live missiles fired by Who ("c" the hero, "1"/"2" a monster kind).</summary>
    Private Shared Function Missiles(ByVal Who As String) As Integer
        Dim n As Integer
        For Each r As Object In CType(GetType(Ranged).GetField("RList", Flags).GetValue(Nothing), Array)
            If Not r.MissDead AndAlso r.FiredBy = Who Then n += 1
        Next
        Return n
    End Function

    ''' <summary>
    ''' A new game, then the level as a level change leaves it (map and monsters loaded, the timer
    ''' on) with the hero on (x, y) and no monster about. Quest areas 35 and 36 are set up as a new
    ''' game with their quest sets them up.
    ''' </summary>
    Private Shared Sub Enter(ByVal Level As Byte, ByVal x As Integer, ByVal y As Integer, Optional ByVal Row As Integer = 0)
        Start(Row)
        If Level = 35 Or Level = 36 Then
            Dim f As String = If(Level = 35, "Valor", "Blind")
            IO.File.Copy(Form.MainLoc & "Maps\" & f & ".dia", Form.MainLoc & f & ".dia", True)
            CreateMapMonsterList(Level)
        End If
        GameVars.LevelNo = Level
        Load_Map(True)
        LoadMon()
        Load_Main()
        PlaceHero(x, y)
        ClearMonsters()
    End Sub

    ''' <summary>A new game whose hero stops on the tapped cell.</summary>
    Private Shared Sub Start(Optional ByVal Row As Integer = 0)
        NewGame(Row)
        Form.ContWalk = 0
    End Sub

    Private Shared Sub ClearMonsters()
        Dim m As Monster.Mon_Individual() = Mons()
        For i As Integer = 0 To m.Length - 1
            m(i).MonDead = True
        Next
        For Each c As Point In Cells(0, 0, 31)
            MapList(c.X, c.Y).HasMonster = False
        Next
        DrawMain(1)
    End Sub

    ''' <summary>A monster of the type on (x, y), on the screen list and flagged on its cell.</summary>
    Private Shared Function AddMonster(ByVal Type As Byte, ByVal x As Byte, ByVal y As Byte, ByVal HP As Short) As Integer
        CreateMonster(Type, x, y)
        Dim m As Monster.Mon_Individual() = Mons()
        m(m.Length - 1).CurrHP = HP
        DrawMain(1)
        Return m.Length - 1
    End Function

    Private Shared Iterator Function Cells(ByVal x0 As Integer, ByVal y0 As Integer, ByVal x1 As Integer, Optional ByVal y1 As Integer = -1) As IEnumerable(Of Point)
        For y As Integer = y0 To If(y1 < 0, x1, y1)
            For x As Integer = x0 To x1
                Yield New Point(x, y)
            Next
        Next
    End Function

    Private Shared Function Adjacent(ByVal i As Integer) As Boolean
        Return Math.Abs(Mons()(i).X - Hero().X) <= 1 And Math.Abs(Mons()(i).Y - Hero().Y) <= 1
    End Function

    ' Job 1, and the walk on levels 35 to 37: the hero walks to the tapped floor cell, and the
    ' view scrolls once he reaches the screen's edge.
    <Theory>
    <InlineData(1)>
    <InlineData(35)>
    <InlineData(36)>
    <InlineData(37)>
    Public Sub FloorTapWalksAndScrollsTheView(ByVal Level As Byte)
        Enter(Level, 2, 3)
        TapCell(7, 3)
        TickUntilStill()
        Assert.Equal(New Point(7, 3), Hero())
        Assert.Equal(6, CInt(GameVars.ScrLhsX))
    End Sub

    ' Job 2: a tap opens the closed door next to the hero, and the next one closes it.
    <Fact>
    Public Sub TapOpensAndClosesADoor()
        Enter(1, 8, 8)
        Dim d As Point = Cells(1, 1, 30).First(Function(c) MapList(c.X, c.Y).CellBg = 5)
        If WalkCell(d.X - 1, d.Y) Then PlaceHero(d.X - 1, d.Y) Else PlaceHero(d.X, d.Y - 1)
        TapCell(d.X, d.Y)
        Assert.Equal(Of Byte)(6, MapList(d.X, d.Y).CellBg)
        TapCell(d.X, d.Y)
        Assert.Equal(Of Byte)(5, MapList(d.X, d.Y).CellBg)
    End Sub

    ' Job 3: the town's exit leads to level 1, its exit down to level 2 and the entry back up; the
    ' level left is saved and comes back as it was left (its monsters gone, an item on the ground).
    <Fact>
    Public Sub StairsLeadDownAndUpAndKeepTheLevel()
        Start()
        PlaceHero(28, 6)
        TapCell(29, 6)
        Assert.True(TickUntil(Function() GameVars.LevelNo = 1))
        Assert.Equal(New Point(GameVars.MapEntryX - 1, GameVars.MapEntryY), Hero())
        ClearMonsters()
        Dim it As Short = NewItem("Club")
        Dim ex As Integer = GameVars.MapExitX, ey As Integer = GameVars.MapExitY
        MapList(ex - 1, ey - 1).Treasure = it
        PlaceHero(ex - 1, ey)
        TapCell(ex, ey)
        Assert.True(TickUntil(Function() GameVars.LevelNo = 2))
        Assert.Equal(New Point(GameVars.MapEntryX - 1, GameVars.MapEntryY), Hero())
        ClearMonsters()
        TapCell(GameVars.MapEntryX, GameVars.MapEntryY)
        Assert.True(TickUntil(Function() GameVars.LevelNo = 1))
        Assert.Equal(New Point(ex - 1, ey), Hero())
        Assert.Equal(it, MapList(ex - 1, ey - 1).Treasure)
        Assert.DoesNotContain(Mons(), Function(m) m.MonType > 0)
    End Sub

    ' Job 3: the town's gates (open once their level was seen) lead to levels 5, 9 and 13, and
    ' those levels' gates lead back to the gate in town.
    <Theory>
    <InlineData(5, 28, 18, 27, 18)>
    <InlineData(9, 12, 2, 12, 3)>
    <InlineData(13, 1, 15, 2, 16)>
    Public Sub TownGatesLeadToTheirLevelsAndBack(ByVal Level As Byte, ByVal gx As Integer, ByVal gy As Integer, ByVal tx As Integer, ByVal ty As Integer)
        Start()
        GameVars.BeenCatacomb = True : GameVars.BeenCaves = True : GameVars.BeenHell = True
        MakeTownMapBackGround()
        PlaceHero(tx, ty)
        TapCell(gx, gy)
        Assert.True(TickUntil(Function() GameVars.LevelNo = Level))
        Assert.Equal(New Point(GameVars.MapQExitX - 1, GameVars.MapQExitY), Hero())
        ClearMonsters()
        TapCell(GameVars.MapQExitX, GameVars.MapQExitY)
        Assert.True(TickUntil(Function() GameVars.LevelNo = 0))
        Assert.Equal(New Point(tx, ty), Hero())
    End Sub

    ' Job 3: a Town Portal scroll tapped in the belt opens a portal to the town, and the town's
    ' portal leads back beside it.
    <Fact>
    Public Sub TownPortalLeadsToTownAndBack()
        Enter(1, 8, 8)
        CharVar.Quick1 = NewItem("Scroll of Town Portal")
        TapBar(105, 10)
        Assert.Equal(Of Byte)(1, GameVars.TPortalLvl)
        Dim p As New Point(GameVars.TPortalX, GameVars.TPortalY)
        Assert.Equal(Of Short)(16, MapList(p.X, p.Y).HasObject)
        TapCell(p.X, p.Y)
        Assert.True(TickUntil(Function() GameVars.LevelNo = 0))
        Assert.Equal(New Point(22, 22), Hero())
        TapCell(23, 22)
        Assert.True(TickUntil(Function() GameVars.LevelNo = 1))
        Assert.Equal(New Point(p.X - 1, p.Y), Hero())
        Assert.Equal(Of Short)(0, MapList(p.X, p.Y).HasObject)
    End Sub

    ' Job 4: a tap on the monster next to the hero swings; a sure to-hit roll takes the damage off
    ' and the monster flinches, a hopeless one leaves it whole.
    <Theory>
    <InlineData(200, 5, True)>
    <InlineData(0, 200, False)>
    Public Sub SwingHitsOrMissesByTheToHitRoll(ByVal Dex As Short, ByVal AC As Short, ByVal Hits As Boolean)
        Enter(1, 8, 8)
        CharVar.CurrDex = Dex : CharVar.MinDam = 10 : CharVar.MaxDam = 10
        SetMon1AC(AC)
        Dim m As Integer = AddMonster(1, 9, 8, 1000)
        TapCell(9, 8)
        Assert.Equal(Hits, TickUntil(Function() Mons()(m).CurrHP < 1000, 200))
        If Hits Then
            Assert.Equal(Of Short)(990, Mons()(m).CurrHP)
            Assert.Equal(Of Byte)(6, Mons()(m).MonAction)
        End If
    End Sub

    ' A monster that has not stepped since the hero came is flagged on its cell by the arrival's
    ' draw, so a tap attacks it rather than walking onto it.
    <Fact>
    Public Sub MonsterStandingSinceArrivalIsAttackedByATap()
        Enter(1, 8, 8)
        CreateMonster(1, 9, 8)
        ResetMapHasMon()
        DrawMain(1)
        TapCell(9, 8)
        Assert.Equal(Of Byte)(3, CharAction)
        Assert.Equal(New Point(8, 8), Hero())
    End Sub

    ' Job 5, and the shots at the map's top edge: the rogue's arrows fly to the tapped monster and
    ' kill it; he shoots on, and the arrows that pass the corpse leave the screen and are gone,
    ' also where the screen's corner lies off the map.
    <Theory>
    <InlineData(4, 6)>
    <InlineData(1, 1)>
    Public Sub ArrowsFlyToTheTappedMonsterAndKillIt(ByVal x As Byte, ByVal y As Byte)
        Enter(1, x, y, Row:=1)
        CharVar.CurrDex = 200 : CharVar.MinDam = 10 : CharVar.MaxDam = 10
        Dim m As Integer = AddMonster(1, CByte(x + 1), CByte(y + 2), 10)
        TapCell(x + 1, y + 2)
        Assert.True(TickUntil(Function() Missiles("c") > 0, 200))
        Assert.True(TickUntil(Function() Mons()(m).MonDead, 500))
        Tick(200)
        Assert.Equal(Of Byte)(3, CharAction)
        Assert.True(MainTimer.Enabled)
    End Sub

    ' Job 6: a monster on screen walks up to the hero and strikes him.
    <Fact>
    Public Sub MonsterChasesTheHeroAndStrikes()
        Enter(1, 4, 4)
        CharVar.AC = -100
        Dim m As Integer = AddMonster(2, 4, 8, 100)
        Assert.True(TickUntil(Function() CharVar.CurrHP < CharVar.MaxHP, 1000))
        Assert.True(Adjacent(m))
    End Sub

    ' Job 6, and the archers' range: an archer in its attack shoots at the hero from four cells or
    ' less and stands; from further off, on either side, it walks closer instead.
    <Theory>
    <InlineData(3, 0, True)>
    <InlineData(5, 4, False)>
    Public Sub ArcherShootsFromCloseRangeOnly(ByVal dx As Byte, ByVal dy As Byte, ByVal Shoots As Boolean)
        Enter(3, 4, 4)
        Dim m As Integer = AddMonster(2, CByte(4 + dx), CByte(4 + dy), 100)
        Mons()(m).MonAction = 3 : Mons()(m).MonActCounter = 7
        Assert.Equal(Shoots, TickUntil(Function() Missiles("2") > 0, 80))
        Assert.Equal(Shoots, Mons()(m).X = 4 + dx And Mons()(m).Y = 4 + dy)
    End Sub

    ' Job 6, and the unique's corpse: a monster killed dies, leaves the corpse of its kind (a
    ' unique of the first kind leaves the first kind's) and a unique always drops something.
    <Theory>
    <InlineData(1, 1, 1)>
    <InlineData(1, 2, 2)>
    <InlineData(15, 3, 1)>
    Public Sub KilledMonsterLeavesItsCorpse(ByVal Level As Byte, ByVal Type As Byte, ByVal Corpse As Short)
        Enter(Level, 8, 8)
        CharVar.CurrDex = 200 : CharVar.MaxHP = 30000 : CharVar.CurrHP = 30000
        Dim m As Integer = AddMonster(Type, 9, 8, 1)
        TapCell(9, 8)
        Assert.True(TickUntil(Function() Mons()(m).MonDead, 1000))
        Assert.Equal(Corpse, MapList(9, 8).HasCorpse)
        Assert.False(MapList(9, 8).HasMonster)
        If Type = 3 Then Assert.NotEqual(Of Short)(0, MapList(9, 8).Treasure)
    End Sub

    ' Job 6, and the uniques' frames: a unique shows each frame of its kind in its own colours.
    <Fact>
    Public Sub UniqueShowsItsKindsFramesInItsOwnColours()
        StartForm()
        Dim sheet As String = Form.MainLoc.Replace("\"c, "/"c) & "Images/Monsters/Succubus/H.png"
        Dim keep As Byte() = IO.File.ReadAllBytes(sheet)
        Try
            ' A hit sheet whose 14 frames differ: reds that the level 15 unique turns grey.
            Using bm As New Bitmap(14 * 96, 96), g As Graphics = Graphics.FromImage(bm)
                For k As Integer = 0 To 13
                    g.FillRectangle(New SolidBrush(Color.FromArgb(120 + 9 * k, 20, 20)), k * 96, 0, 96, 96)
                Next
                bm.Save(sheet, ImageFormat.Png)
            End Using
            Enter(15, 8, 8)
            Dim base As List(Of Image) = Kind("Mon1").MonHit, own As List(Of Image) = Kind("MonU").MonHit
            Assert.Equal(base.Count, own.Count)
            For k As Integer = 0 To base.Count - 1
                Dim m As Integer = own(k).Width \ 2
                Dim shown As Color = CType(own(k), Bitmap).GetPixel(m, m)
                Assert.NotEqual(CType(base(k), Bitmap).GetPixel(m, m), shown)
                Assert.Equal(CType(RedToBlack(CType(base(k).Clone, Bitmap)), Bitmap).GetPixel(m, m), shown)
            Next
        Finally
            IO.File.WriteAllBytes(sheet, keep)
        End Try
    End Sub

    ' Split sheets: the last frame of a walk or attack that runs on in W2.png or A2.png is cut from
    ' that second sheet, as the frames before it are (it was cut past the sheet's end, blank).
    <Theory>
    <InlineData(1, "Mon1", True)>
    <InlineData(6, "Mon2", True)>
    <InlineData(13, "Mon2", False)>
    Public Sub LastFrameOfASplitSheetShowsTheMonster(ByVal Level As Byte, ByVal Which As String, ByVal Walk As Boolean)
        Enter(Level, 8, 8)
        Dim frames As List(Of Image) = If(Walk, Kind(Which).MonWalk, Kind(Which).MonAttack)
        Dim m As Integer = frames(0).Width \ 2
        Assert.Equal(CType(frames(0), Bitmap).GetPixel(m, m), CType(frames(frames.Count - 1), Bitmap).GetPixel(m, m))
    End Sub

    ' Job 7: a tap on gold or an item next to the hero takes it into the inventory.
    <Fact>
    Public Sub TapPicksUpGoldAndItems()
        Enter(1, 8, 8)
        Dim gold As Long = CalcGold()
        Dim g As Short = NewItem("Gold"), c As Short = NewItem("Club")
        ItemList(g).Count = 50
        MapList(9, 8).Treasure = g : MapList(8, 9).Treasure = c
        TapCell(9, 8)
        TapCell(8, 9)
        Assert.Equal(gold + 50, CalcGold())
        Assert.Contains(c, CharVar.InvCells.Cast(Of Short))
        Assert.Equal(Of Short)(0, MapList(9, 8).Treasure)
        Assert.Equal(Of Short)(0, MapList(8, 9).Treasure)
    End Sub

    ' Job 7: a tap opens a chest, a book shelf or a book stand next to the hero; it drops an item.
    <Theory>
    <InlineData(1, 2)>
    <InlineData(7, 8)>
    <InlineData(11, 12)>
    Public Sub OpenedContainerDropsAnItem(ByVal Closed As Short, ByVal Opened As Short)
        Enter(1, 8, 8)
        MapList(9, 8).HasObject = Closed
        TapCell(9, 8)
        Assert.Equal(Opened, MapList(9, 8).HasObject)
        Assert.NotEqual(Of Short)(0, MapList(9, 8).Treasure)
    End Sub

    ' Job 7, and the containers' frames: an opening sarcophagus shows its next frame on its own
    ' cell, where the full redraw puts it.
    <Fact>
    Public Sub OpeningSarcophagusFrameIsDrawnOnItsCell()
        Enter(1, 8, 8)
        MapList(9, 8).CellBg = 11 : MapList(9, 8).HasObject = 13
        SarcObj = {New CellLoc With {.x = 9, .y = 8}}
        Dim before As Integer() = Pixels(), after As Integer()
        Tick()
        after = Pixels()
        DrawMain(1)
        Dim full As Integer() = Pixels()
        Dim changed As Integer = 0
        For i As Integer = 0 To before.Length - 1
            If after(i) <> before(i) Then changed += 1 : Assert.Equal(full(i), after(i))
        Next
        Assert.True(changed > 0)
    End Sub

    Private Shared Function Pixels() As Integer()
        Dim bm As Bitmap = CType(MainTop, Bitmap)
        Dim d As BitmapData = bm.LockBits(New Rectangle(0, 0, bm.Width, bm.Height), ImageLockMode.ReadOnly, PixelFormat.Format32bppArgb)
        Dim p(bm.Width * bm.Height - 1) As Integer
        Runtime.InteropServices.Marshal.Copy(d.Scan0, p, 0, p.Length)
        bm.UnlockBits(d)
        Return p
    End Function

    ' Job 8: a monster's blow lands on the standing hero (he reels and loses life), a swinging
    ' hero with the dexterity for it blocks, and a blow that takes his last life ends the game.
    <Theory>
    <InlineData(70, False, 6, 1)>
    <InlineData(70, True, 5, 1)>
    <InlineData(1, False, 6, 4)>
    Public Sub MonsterBlowHitsIsBlockedOrKills(ByVal HP As Short, ByVal Swing As Boolean, ByVal Action As Byte, ByVal Status As Byte)
        Enter(1, 8, 8)
        CharVar.AC = -100 : CharVar.CurrDex = 200 : CharVar.CurrHP = HP
        Dim m As Integer = AddMonster(1, 9, 8, 1000)
        Mons()(m).MonAction = 3
        GameVars.Facing = 1
        If Swing Then Press(Keys.Enter)
        Assert.True(TickUntil(Function() CharAction = 5 Or CharAction = 6, 300))
        Assert.Equal(Action, CharAction)
        Assert.Equal(Swing, CharVar.CurrHP = HP)
        Assert.Equal(Status, Form.Status)
        Assert.Equal(Status = 1, MainTimer.Enabled)
    End Sub

    ' Job 9, and the boss's XP: a kill's XP raises the hero a level, with new life and mana and 5
    ' points to spend, also for the level 16 boss, whose XP is far above a Short.
    <Theory>
    <InlineData(1, 1999)>
    <InlineData(16, 0)>
    Public Sub KillRaisesTheHeroLevel(ByVal Level As Byte, ByVal XP As Long)
        Enter(Level, 8, 8)
        CharVar.XP = XP : CharVar.CurrDex = 200 : CharVar.MaxHP = 30000 : CharVar.CurrHP = 30000
        AddMonster(1, 9, 8, 1)
        TapCell(9, 8)
        Assert.True(TickUntil(Function() CharVar.Level = 2, 500))
        Assert.Equal(Of Byte)(5, CharVar.DisbPoints)
        Assert.Equal(Of Short)(72, CharVar.MaxHP)
        Assert.Equal(Of Short)(72, CharVar.CurrHP)
        Assert.Equal(Of Short)(11, CharVar.MaxMana)
    End Sub

    ' Job 10, and the negative resists: an item taken from the inventory onto its slot changes the
    ' character sheet by its own numbers.
    <Theory>
    <InlineData("Harlequin Crest", 80, 16)>
    <InlineData("Naj's Light Plate", 80, 60)>
    <InlineData("Armor of Gloom", 80, 60)>
    <InlineData("Gonnagal's Dirk", 20, 60)>
    Public Sub EquippedItemChangesTheCharacterSheet(ByVal Unique As String, ByVal sx As Integer, ByVal sy As Integer)
        Enter(1, 8, 8)
        CharVar.BaseStr = 60 : CharVar.CurrStr = 60
        Dim it As Short = CShort(ItemList.Length)
        ReDim Preserve ItemList(it)
        ItemList(it).MagNo = DefaultMagicItem(it)
        GetItUnique(it, 1, Unique)
        AddToInv(it)
        Dim c As Point = CellOf(it)
        Dim dex As Short = CharVar.CurrDex, ac As Short = CharVar.AC
        ' The inventory button, the item's cell in the grid, then the item's slot.
        TapBar(295, 8)
        TapGrid(c.X, c.Y)
        TapAt(160 + sx, sy)
        Dim a As ItemAffects = FindItAffects(it)
        Assert.Equal(CharVar.BaseStr + a.IncStr, CInt(CharVar.CurrStr))
        Assert.Equal(CharVar.BaseMag + a.IncMag, CInt(CharVar.CurrMag))
        Assert.Equal(CharVar.BaseDex + a.IncDex, CInt(CharVar.CurrDex))
        Assert.Equal(CharVar.BaseVit + a.IncVit, CInt(CharVar.CurrVit))
        Assert.Equal(CharVar.BaseHP + a.IncLife + 2 * a.IncVit, CInt(CharVar.MaxHP))
        Assert.Equal(CharVar.BaseMana + a.IncMana + a.IncMag, CInt(CharVar.MaxMana))
        Assert.Equal(ac - CShort(dex / 5) + CShort(CharVar.CurrDex / 5) + ItemList(it).AC, CInt(CharVar.AC))
        Assert.Equal(CShort(ItemList(CharVar.ItHand1).MinDam + CharVar.CurrStr * CharVar.Level / 100) + a.IncDamage, CInt(CharVar.MinDam))
        Assert.Equal(CInt(a.FireRes), CInt(CharVar.ResFire))
        Assert.Equal(CInt(a.LightningRes), CInt(CharVar.ResLgtning))
        Assert.Equal(CInt(a.MagicRes), CInt(CharVar.ResMagic))
    End Sub

    ' Missiles across levels: a fireball in flight does not follow the hero up the stairs to a
    ' level with no such missiles.
    <Fact>
    Public Sub MissileInFlightStaysOnItsLevel()
        Enter(15, 8, 8)
        PlaceHero(GameVars.MapEntryX - 1, GameVars.MapEntryY)
        FireRanged("2", 5, 2, 5, 448, 340)
        TapCell(GameVars.MapEntryX, GameVars.MapEntryY)
        Assert.Equal(1, Missiles("2"))
        Assert.True(TickUntil(Function() GameVars.LevelNo = 14, 100))
        Tick(10)
        Assert.Equal(0, Missiles("2"))
    End Sub

    ' Block and hit frames: facings 3 to 6 show the second direction of the two-direction strip.
    <Theory>
    <InlineData(5, "CharBlock")>
    <InlineData(6, "CharHit")>
    Public Sub BlockAndHitFramesOfTheSecondDirection(ByVal Action As Byte, ByVal Strip As String)
        Start()
        Dim frames As List(Of Image) = CType(GetType(DiabChar).GetField(Strip, Flags).GetValue(Nothing), List(Of Image))
        CharAction = Action : CharActCounter = 0
        GameVars.Facing = 1
        Assert.Equal(0, CInt(GetBlockHitPic()))
        GameVars.Facing = 4
        Assert.Equal(frames.Count \ 2, CInt(GetBlockHitPic()))
    End Sub

    ' Monster flags at the map's edge: a flag left on a cell of row or column 30 is cleared when the
    ' monsters next move, so the hero can walk there.
    <Fact>
    Public Sub StaleMonsterFlagAtTheMapEdgeIsCleared()
        Enter(1, 28, 10)
        MapList(30, 10).HasMonster = True
        AddMonster(2, 25, 10, 100)
        Assert.True(TickUntil(Function() Not MapList(30, 10).HasMonster, 100))
        TapCell(30, 10)
        TickUntilStill()
        Assert.Equal(New Point(30, 10), Hero())
    End Sub
End Class
