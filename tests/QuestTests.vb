Imports System.Linq
Imports PDiablo.PDiablo

''' <summary>
''' Each quest from its start to its reward on the shipped data and maps: talks by taps on the
''' townsfolk and the quest objects, the areas entered by their exits, kills by the hero's own
''' blows in the timer ticks. The hero is only moved (PlaceHero) and made sturdy as arrangement.
''' </summary>
<Collection("Game")>
Public Class QuestTests

    <Fact>
    Public Sub ButcherIsToldOfInTownAndDropsHisCleaver()
        NewGameWith(Function() True)
        ' The predicate accepts the first new game, so this test relies on the talk below moving
        ' ButcherQuest to 2 whatever quests QuestGen picked.
        Touch(27, 6)
        ' Said joins the talk lines with spaces, so StartsWith checks the opening words even when
        ' they run across lines.
        Assert.StartsWith("Wounded man:", Said())
        Assert.Equal(Of Byte)(2, GameVars.ButcherQuest)
        Leave()
        Descend(2)
        ' On level 2, the first cell with background 14 in row-major order leads into the quest
        ' area, which the next line pins as level 30.
        StepOn(Cell(14))
        Assert.Equal(Of Byte)(30, GameVars.LevelNo)
        ' Monster 0 is the area's first monster; Kill returns only once it is dead and has dropped
        ' its loot.
        Kill(0)
        ' Only the hero's blows in the timer ticks can have moved the quest to 10.
        Assert.Equal(Of Byte)(10, GameVars.ButcherQuest)
        Take("The Butcher's Cleaver")
    End Sub

    <Fact>
    Public Sub LeoricIsToldOfByOgdenAndLaidToRest()
        NewGameWith(Function() GameVars.LeoricQuest > 0)
        Touch(11, 19)
        Assert.StartsWith("Ogden: the dead king", Said())
        Assert.Equal(Of Byte)(2, GameVars.LeoricQuest)
        Leave()
        Descend(3)
        StepOn(Cell(14))
        Assert.Equal(Of Byte)(31, GameVars.LevelNo)
        Kill(0)
        Assert.Equal(Of Byte)(9, GameVars.LeoricQuest)
        Take("The Undead Crown")
        ' Ascend steps on each background-8 entry until LevelNo is 0, so Ogden is tapped in town.
        Ascend()
        Touch(11, 19)
        Assert.StartsWith("Ogden: the king rests", Said())
        Assert.Equal(Of Byte)(10, GameVars.LeoricQuest)
    End Sub

    <Fact>
    Public Sub PoisonedWaterIsClearedAndPepinGivesTheRing()
        NewGameWith(Function() GameVars.WaterQuest > 0)
        Touch(5, 20)
        Assert.StartsWith("Pepin: the town well", Said())
        Assert.Equal(Of Byte)(2, GameVars.WaterQuest)
        Leave()
        Descend(3)
        StepOn(Cell(14))
        Assert.Equal(Of Byte)(32, GameVars.LevelNo)
        ' The quest moves to 9 only after every monster of area 32 is dead, killed one by one in
        ' index order.
        KillAll()
        Assert.Equal(Of Byte)(9, GameVars.WaterQuest)
        Ascend()
        Touch(5, 20)
        Assert.StartsWith("Pepin: the water runs clean", Said())
        Assert.Equal(Of Byte)(10, GameVars.WaterQuest)
        ' The talk box is closed before Take, because Take taps the map to reach the ring left
        ' beside Pepin.
        Leave()
        Take("Ring of Truth")
    End Sub

    <Fact>
    Public Sub GharbadTalksFourTimesThenFightsAndDropsAUnique()
        NewGameWith(Function() GameVars.GharbadQuest > 0)
        Descend(4)
        StepOn(Cell(14))
        Assert.Equal(Of Byte)(33, GameVars.LevelNo)
        ' The item count is taken before the talks, so ItemList(Items) is the first item created
        ' afterwards: the gift checked below.
        Dim Items As Integer = ItemList.Length
        ' Each talk is a fresh tap from beside (17, 14), and the quest must step through 2, 3, 4
        ' and 10 in exactly this order.
        For Each Stage As Byte In {2, 3, 4, 10}
            Touch(17, 14)
            Assert.StartsWith("Goblin:", Said())
            Assert.Equal(Stage, GameVars.GharbadQuest)
            Leave()
        Next
        ' Spot returns X = -1 when no item of that type lies on the map, so this fails if the gift
        ' was never placed.
        Assert.True(Spot(ItemList(Items).ItType).X >= 0, "the gift of the second talk lies by him")
        Kill(0)
        ' The unique is taken to be the newest item: the last entry of ItemList after the kill.
        Dim Drop As Integer = ItemList.Length - 1
        Assert.EndsWith(" (U)", ItemList(Drop).ItName)
        Take(ItemList(Drop).ItType)
    End Sub

    <Fact>
    Public Sub OgdensSignIsWonFromTheLittleDemonsAndBroughtBack()
        NewGameWith(Function() GameVars.OgdenQuest > 0 And GameVars.WaterQuest > 0)
        Descend(1)
        Ascend()
        Touch(11, 19)
        Assert.StartsWith("Ogden: about the missing inn sign", Said())
        Assert.Equal(Of Byte)(2, GameVars.OgdenQuest)
        Leave()
        Descend(4)
        StepOn(Cell(14))
        Assert.Equal(Of Byte)(34, GameVars.LevelNo)
        Touch(17, 14)
        Assert.StartsWith("Little demon: bring us", Said())
        Assert.Equal(Of Byte)(3, GameVars.OgdenQuest)
        Leave()
        ' Monster 1, not the talking monster 0, is the one whose death moves the quest to 4 and
        ' drops the sign.
        Kill(1)
        Assert.Equal(Of Byte)(4, GameVars.OgdenQuest)
        Take("Ogden's Sign")
        Touch(17, 14)
        Assert.StartsWith("Little demon: the sign, good", Said())
        Assert.Equal(Of Byte)(8, GameVars.OgdenQuest)
        Leave()
        ' The hero stands three free cells from monster 0, with no monster in between, to wait for
        ' it to move.
        Assert.True(Near(New Point(17, 14), 3))
        ' Monster 0 must leave (17, 14) within 1000 ticks; only then is it fought.
        Assert.True(TickUntil(Function() Mons()(0).X <> 17 Or Mons()(0).Y <> 14, 1000))
        Kill(0)
        Assert.Equal(Of Byte)(9, GameVars.OgdenQuest)
        Ascend()
        Touch(11, 19)
        Assert.StartsWith("Ogden: my sign is back", Said())
        Assert.Equal(Of Byte)(10, GameVars.OgdenQuest)
        ' Giving the sign to Ogden takes it out of the inventory before the reward appears.
        Assert.False(InInv("Ogden's Sign"))
        Leave()
        Take("Harlequin Crest")
    End Sub

    <Fact>
    Public Sub MagicRockIsFoundOnLevelFiveAndGriswoldMakesTheBand()
        NewGameWith(Function() GameVars.RockQuest > 0)
        Touch(11, 23)
        Assert.StartsWith("Griswold: a falling stone", Said())
        Assert.Equal(Of Byte)(3, GameVars.RockQuest)
        Leave()
        Descend(5)
        ' The rock lies on level 5's map as soon as the level is entered, and picking it up alone
        ' moves RockQuest from 3 to 9.
        Take("Magic Rock")
        Assert.Equal(Of Byte)(9, GameVars.RockQuest)
        ' On level 5 the first background-14 cell leads straight back to town (LevelNo 0).
        StepOn(Cell(14))
        Assert.Equal(Of Byte)(0, GameVars.LevelNo)
        Touch(11, 23)
        Assert.StartsWith("Griswold: the stone, at last", Said())
        Assert.Equal(Of Byte)(10, GameVars.RockQuest)
        Assert.False(InInv("Magic Rock"))
        Leave()
        Take("Empyrean Band")
    End Sub

    ' Fault: the book read after the quest's end opened it again.
    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub ValorsBloodStonesOpenTheWayToArkainesValor(ByVal BookFirst As Boolean)
        NewGameWith(Function() GameVars.ValorQuest > 0)
        Descend(5)
        StepOn(Cell(15))
        Assert.Equal(Of Byte)(35, GameVars.LevelNo)
        ' The BookFirst run reads the book before any kill and expects Valor at 3; the other run
        ' reads it after the reward.
        If BookFirst Then ReadBook(14, 23, "Old book: the armour", 3)
        KillAll()
        For i As Integer = 1 To 3
            Take("Blood Stone")
        Next
        ' Tapping (14, 19) with the three stones in hand turns the cell north of it, (14, 18), to
        ' background 1.
        Touch(14, 19)
        Assert.Equal(Of Byte)(1, MapList(14, 18).CellBg)
        ' Two taps on (15, 12) leave object 21 there and open (15, 11) to background 1, where the
        ' armour then lies.
        Touch(15, 12)
        Touch(15, 12)
        Assert.Equal(Of Short)(21, MapList(15, 12).HasObject)
        Assert.Equal(Of Byte)(1, MapList(15, 11).CellBg)
        Take("Arkaine's Valor")
        Assert.Equal(Of Byte)(10, GameVars.ValorQuest)
        ' Read after the quest's end, the book must leave the state at 10.
        If Not BookFirst Then ReadBook(14, 23, "Old book: the armour", 10)
    End Sub

    <Theory>
    <InlineData(True)>
    <InlineData(False)>
    Public Sub BlindWatchersFallAndLeaveTheOpticAmulet(ByVal BookFirst As Boolean)
        NewGameWith(Function() GameVars.BlindQuest > 0)
        Descend(7)
        StepOn(Cell(14))
        Assert.Equal(Of Byte)(36, GameVars.LevelNo)
        If BookFirst Then ReadBook(14, 14, "Old book: the blind watchers", 3)
        ' Killing every monster of area 36 alone ends the quest; the book is not needed for it.
        KillAll()
        Assert.Equal(Of Byte)(10, GameVars.BlindQuest)
        If Not BookFirst Then ReadBook(14, 14, "Old book: the blind watchers", 10)
        Take("Optic Amulet")
    End Sub

    <Fact>
    Public Sub BoneChamberBooksAndLeversEndAtItsChest()
        NewGameWith(Function() True)
        Descend(6)
        StepOn(Cell(14))
        Assert.Equal(Of Byte)(37, GameVars.LevelNo)
        ' Reading the chamber's book sets BoneQuest to 4 before either lever is touched.
        Touch(15, 28)
        Assert.StartsWith("Old book: a chamber of bone", Said())
        Assert.Equal(Of Byte)(4, GameVars.BoneQuest)
        Leave()
        Touch(12, 13)
        ' After both levers, (15, 15) must be background 1.
        Touch(19, 13)
        Assert.Equal(Of Byte)(1, MapList(15, 15).CellBg)
        Touch(16, 9)
        Assert.Equal(Of Byte)(10, GameVars.BoneQuest)
        ' The third touch ends the quest with no talk box left open (PerTalk = -1).
        Assert.Equal(Of SByte)(-1, PerTalk)
        Dim Items As Integer = ItemList.Length
        Touch(21, 5)
        ' The chest at (21, 5) creates exactly one new item, which is the one taken.
        Assert.Equal(Items + 1, ItemList.Length)
        Take(ItemList(Items).ItType)
    End Sub

    <Fact>
    Public Sub ZharGivesABookThenFightsAndDropsHisLoot()
        NewGameWith(Function() GameVars.ZharQuest > 0)
        Descend(8)
        StepOn(Cell(14))
        Assert.Equal(Of Byte)(38, GameVars.LevelNo)
        ' Counted before the first talk, so ItemList(Items) is the book the monk gives.
        Dim Items As Integer = ItemList.Length
        Touch(15, 14)
        Assert.StartsWith("Mad monk: leave my books", Said())
        Assert.Equal(Of Byte)(2, GameVars.ZharQuest)
        Leave()
        ' Taking the book before the second talk makes the monk say the player did not leave it,
        ' and sets ZharQuest to 9.
        Take(ItemList(Items).ItType)
        Touch(15, 14)
        Assert.StartsWith("Mad monk: you did not leave", Said())
        Assert.Equal(Of Byte)(9, GameVars.ZharQuest)
        Leave()
        Kill(0)
        Assert.Equal(Of Byte)(10, GameVars.ZharQuest)
        ' The fight's loot is the newest item in ItemList.
        Take(ItemList(ItemList.Length - 1).ItType)
    End Sub

    <Fact>
    Public Sub MushroomTomeMushroomAndBrainEarnTheSpectralElixir()
        NewGameWith(Function() GameVars.MushroomQuest > 0 And GameVars.LeoricQuest > 0)
        Descend(9)
        Take("Fungal Tome")
        ' Adria is tapped right after this step, so the background-14 cell on level 9 must lead to
        ' town.
        StepOn(Cell(14))
        Touch(28, 30)
        Assert.StartsWith("Adria: this old tome", Said())
        Assert.Equal(Of Byte)(3, GameVars.MushroomQuest)
        Leave()
        ' From town, (12, 2) leads back to the map where the mushroom is then taken.
        StepOn(New Point(12, 2))
        Take("Giant Mushroom")
        StepOn(Cell(14))
        Touch(28, 30)
        Assert.StartsWith("Adria: a fine mushroom", Said())
        Assert.Equal(Of Byte)(6, GameVars.MushroomQuest)
        Leave()
        StepOn(New Point(12, 2))
        ' FindIndex gives -1 when every monster is dead, and Mons()(-1) would then throw inside
        ' Kill.
        Kill(Array.FindIndex(Mons(), Function(m) Not m.MonDead))
        Assert.Equal(Of Byte)(7, GameVars.MushroomQuest)
        Take("Demon's Brain")
        StepOn(Cell(14))
        ' Touching Pepin with the brain moves the quest to 8 and leaves the elixir for Take.
        Touch(5, 20)
        Assert.Equal(Of Byte)(8, GameVars.MushroomQuest)
        Leave()
        Take("Spectral Elixir")
        Touch(28, 30)
        Assert.StartsWith("Adria: the elixir is ready", Said())
        Assert.Equal(Of Byte)(10, GameVars.MushroomQuest)
        Assert.Equal(Of SByte)(-1, PerTalk)
        ' Drink taps the elixir's inventory cell and the Use box; the strength and vitality below
        ' are the warrior's values after drinking.
        Drink("Spectral Elixir")
        Assert.Equal(Of Short)(33, DiabChar.CharVar.BaseStr)
        Assert.Equal(Of Short)(28, DiabChar.CharVar.BaseVit)
    End Sub

    <Fact>
    Public Sub AnvilOfFuryLiesOnLevelTenToBeTaken()
        NewGameWith(Function() GameVars.AnvilQuest > 0)
        Descend(10)
        Take("Anvil of Fury")
    End Sub

    <Fact>
    Public Sub LastBossStandsOnLevelSixteenAndFalls()
        NewGameWith(Function() True)
        Descend(16)
        Dim Boss As Monster.Mon_Individual = Mons()(0)
        ' Monster 0 of level 16 must stand on (16, 16) before the fight.
        Assert.Equal(New Point(16, 16), New Point(Boss.X, Boss.Y))
        Kill(0)
        Assert.True(Mons()(0).MonDead)
        ' The dead boss leaves a corpse flag of 1 on the cell where it fell.
        Assert.Equal(Of Short)(1, MapList(Mons()(0).X, Mons()(0).Y).HasCorpse)
    End Sub

    ' Fault: a new game lost the quest items Load_Map placed while NewMapNo built the levels,
    ' because their maps were never saved.
    <Fact>
    Public Sub NewGameSavesTheQuestItemsItPlacesWithTheirMaps()
        NewGameWith(Function() GameVars.RockQuest > 0 And GameVars.ValorQuest > 0 And GameVars.MushroomQuest > 0 And GameVars.AnvilQuest > 0)
        ' Each quest level's map file is named "Map" with the level's map number; Valor's area has
        ' its own file.
        Assert.Equal({"Magic Rock"}, ItemsIn("Map" & GameVars.Map5No))
        ' ItemsIn sorts by type name, so the three stones follow the armour whatever order they
        ' were saved in.
        Assert.Equal({"Arkaine's Valor", "Blood Stone", "Blood Stone", "Blood Stone"}, ItemsIn("Valor"))
        Assert.Equal({"Fungal Tome"}, ItemsIn("Map" & GameVars.Map9No))
        Assert.Equal({"Anvil of Fury"}, ItemsIn("Map" & GameVars.Map10No))
    End Sub

    ' Fault: the hidden door on level 5 led to Valor's area in a game without that quest.
    <Fact>
    Public Sub HiddenDoorStaysShutInAGameWithoutValor()
        NewGameWith(Function() GameVars.ValorQuest = 0)
        Descend(5)
        Dim Door As Point = Cell(15)
        StepOn(Door)
        ' Stepping on the cell neither changes the level nor moves the hero off it.
        Assert.Equal(Of Byte)(5, GameVars.LevelNo)
        Assert.Equal(Door, Hero())
    End Sub

    ' Fault: Gharbad's unique was made without its own bonus entry, so its bonuses went to
    ' ItemAff(0) and never reached the hero.
    <Fact>
    Public Sub GharbadsUniqueCarriesItsOwnBonuses()
        NewGameWith(Function() GameVars.GharbadQuest > 0)
        Descend(4)
        StepOn(Cell(14))
        ' Setting the stage to 10 by hand skips the four talks, so the kill drops the unique at
        ' once.
        GameVars.GharbadQuest = 10
        Kill(0)
        Dim Drop As Short = CShort(ItemList.Length - 1)
        Assert.NotEqual(Of Short)(0, ItemList(Drop).MagNo)
        ' FindItAffects must return the drop's own entry, whose ItemListLocation points back to
        ' the drop.
        Assert.Equal(Drop, FindItAffects(Drop).ItemListLocation)
    End Sub

    ''' <summary>A warrior's new game, started again until QuestGen has picked the quests the test needs.
    ''' The hero then outlasts the fights: sure blows, no level-ups to reset them, no harm taken.</summary>
    Private Shared Sub NewGameWith(ByVal Wanted As Func(Of Boolean))
        ' Up to 200 new games are tried; the Assert after the loop fails when none matched.
        For i As Integer = 1 To 200
            NewGame(0)
            If Wanted() Then Exit For
        Next
        Assert.True(Wanted())
        Form.ContWalk = 0
        ' Level 50 is the level-up guard named in the summary, so the settings below are not reset
        ' during fights.
        DiabChar.CharVar.Level = 50
        ' Current and base dexterity are both set, because a hit is rolled against the hero's
        ' dexterity.
        DiabChar.CharVar.BaseDex = 250 : DiabChar.CharVar.CurrDex = 250
        DiabChar.CharVar.MinDam = 999 : DiabChar.CharVar.MaxDam = 999
        ' LessDmgTaken 100 is the no-harm setting from the summary, so long fights never end with
        ' the hero dead.
        DiabChar.CharVar.LessDmgTaken = 100
        DiabChar.CharVar.CBlockFrames = 0
        ' Full durability on the weapon in the first hand lasts through the many blows of the
        ' tests.
        ItemList(DiabChar.CharVar.ItHand1).CurrDurability = 250
    End Sub

    Private Shared Function Said() As String
        Return String.Join(" ", TalkStrArr)
    End Function

    ''' <summary>Reads the area's book at (x, y): its text, then the quest's state after it.</summary>
    Private Shared Sub ReadBook(ByVal x As Integer, ByVal y As Integer, ByVal Text As String, ByVal State As Byte)
        Touch(x, y)
        Assert.StartsWith(Text, Said())
        ' The quest is chosen by area: level 35 is Valor's area, and any other level is checked
        ' against BlindQuest.
        Assert.Equal(State, If(GameVars.LevelNo = 35, GameVars.ValorQuest, GameVars.BlindQuest))
        Leave()
    End Sub

    ''' <summary>The back band of the talk box.</summary>
    Private Shared Sub Leave()
        ' Every talk must end closed; PerTalk -1 is the state with no talk open.
        TapAt(100, 125)
        Assert.Equal(Of SByte)(-1, PerTalk)
    End Sub

    ''' <summary>The first cell of the map with this background.</summary>
    Private Shared Function Cell(ByVal Bg As Byte) As Point
        ' Rows are scanned before columns, so the cell with the smallest y, then the smallest x,
        ' is returned.
        For y As Integer = 0 To 31
            For x As Integer = 0 To 31
                If MapList(x, y).CellBg = Bg Then Return New Point(x, y)
            Next
        Next
        ' Throws when the level has no cell with this background, so a missing exit fails the test
        ' at once.
        Throw New Xunit.Sdk.XunitException("no cell with background " & Bg)
    End Function

    ''' <summary>Stands the hero west of a cell and taps it: the hero steps on it. A monster on the
    ''' cell is fought first, and its loot taken by the first tap.</summary>
    Private Shared Sub StepOn(ByVal p As Point)
        ' The level is noted first, so a step that changes the level counts as success even though
        ' the hero then stands elsewhere.
        Dim Level As Byte = GameVars.LevelNo
        For Attempt As Integer = 1 To 3
            Dim Guard As Integer = Array.FindIndex(Mons(), Function(m) Not m.MonDead And m.X = p.X And m.Y = p.Y)
            ' Monsters are fought only below town; on level 0 the tap goes ahead without a fight.
            If Guard >= 0 And Level > 0 Then Kill(Guard)
            PlaceHero(p.X - 1, p.Y)
            TapCell(p.X, p.Y)
            TickUntilStill()
            ' After three attempts that neither change the level nor land on p, it returns
            ' quietly; callers assert the outcome.
            If GameVars.LevelNo <> Level OrElse Hero() = p Then Exit Sub
        Next
    End Sub

    ''' <summary>Down the town's stairs, then each level's stairs (9), to a level.</summary>
    Private Shared Sub Descend(ByVal Level As Byte)
        ' From town, the stairs at (29, 6) lead down first; the loop then takes a background-9
        ' cell per level.
        If GameVars.LevelNo = 0 Then StepOn(New Point(29, 6))
        Do While GameVars.LevelNo < Level
            StepOn(Cell(9))
        Loop
        ' Fails if the hero started deeper than Level, because the loop only goes down.
        Assert.Equal(Level, GameVars.LevelNo)
    End Sub

    ''' <summary>Up each level's entry (8) to the town.</summary>
    Private Shared Sub Ascend()
        Do While GameVars.LevelNo > 0
            StepOn(Cell(8))
        Loop
    End Sub

    Private Shared Function Free(ByVal x As Integer, ByVal y As Integer) As Boolean
        ' Cells outside 0..31 are rejected before WalkCell is asked, since OrElse stops at the
        ' bounds check.
        If x < 0 Or y < 0 Or x > 31 Or y > 31 OrElse Not WalkCell(x, y) Then Return False
        ' A cell holding a living monster is not free, but one with a dead monster is.
        Return Not Mons().Any(Function(m) Not m.MonDead And m.X = x And m.Y = y)
    End Function

    ''' <summary>Stands the hero d cells from p, with free cells between.</summary>
    Private Shared Function Near(ByVal p As Point, ByVal d As Integer) As Boolean
        ' Directions are tried east, south, west, north, then diagonally; for p = (17, 14) and d =
        ' 3, east checks (18, 14), (19, 14) and (20, 14) and places the hero on (20, 14).
        For Each s In {New Point(1, 0), New Point(0, 1), New Point(-1, 0), New Point(0, -1), New Point(1, 1), New Point(-1, 1), New Point(1, -1), New Point(-1, -1)}
            If Enumerable.Range(1, d).All(Function(k) Free(p.X + s.X * k, p.Y + s.Y * k)) Then
                PlaceHero(p.X + s.X * d, p.Y + s.Y * d)
                Return True
            End If
        Next
        Return False
    End Function

    Private Shared Function HeroBy(ByVal p As Point) As Boolean
        ' True for the eight cells around p, and false on p itself.
        Return Math.Abs(Hero.X - p.X) <= 1 And Math.Abs(Hero.Y - p.Y) <= 1 And Hero() <> p
    End Function

    ''' <summary>Taps a townsman or an object from beside it.</summary>
    Private Shared Sub Touch(ByVal x As Integer, ByVal y As Integer)
        ' The hero is moved only when not already beside the cell, so repeated touches keep the
        ' hero's spot.
        If Not HeroBy(New Point(x, y)) Then Assert.True(Near(New Point(x, y), 1))
        TapCell(x, y)
    End Sub

    ''' <summary>The hero fights monster i in the Enter key's swing mode, each tap a blow at the
    ''' tapped cell, until it has fallen and dropped its loot.</summary>
    Private Shared Sub Kill(ByVal i As Integer)
        Dim Target As New Point(-1, -1)
        ' Enter switches the swing mode on only if it is off; it is pressed again when the monster
        ' dies.
        If Not Form.SwingOnly Then Press(Keys.Enter)
        For n As Integer = 0 To 3000
            Dim m As Monster.Mon_Individual = Mons()(i)
            If m.MonDead Then Press(Keys.Enter) : Exit Sub
            Dim At As New Point(m.X, m.Y)
            ' A tap is sent only when the monster has moved since the last one and its MonAction
            ' is not 4; otherwise ticks alone carry the blows.
            If m.MonAction <> 4 And Target <> At Then
                If Not HeroBy(At) Then Assert.True(Near(At, 1))
                TapCell(At.X, At.Y)
                Target = At
            End If
            Tick()
        Next
        ' After 3001 ticks with the monster alive, the test fails.
        Throw New Xunit.Sdk.XunitException("monster " & i & " still stands")
    End Sub

    Private Shared Sub KillAll()
        ' Each monster is handled in turn; Kill returns at once for one already dead.
        For i As Integer = 0 To Mons().Length - 1
            Kill(i)
        Next
    End Sub

    ''' <summary>Where an item of this type lies on the map.</summary>
    Private Shared Function Spot(ByVal ItType As String) As Point
        For y As Integer = 0 To 31
            For x As Integer = 0 To 31
                ' Treasure is an ItemList index, with 0 for none; AndAlso keeps item 0's type out
                ' of the match.
                If MapList(x, y).Treasure > 0 AndAlso ItemList(MapList(x, y).Treasure).ItType = ItType Then Return New Point(x, y)
            Next
        Next
        Return New Point(-1, -1)
    End Function

    ''' <summary>The hero fells a monster standing on an item, then picks the item up with a tap from beside it: it goes to the
    ''' inventory, or to the belt.</summary>
    Private Shared Sub Take(ByVal ItType As String)
        Dim p As Point = Spot(ItType)
        Assert.True(p.X >= 0, ItType & " is not on the map")
        ' The item's index is kept before pickup, because the map cell is cleared by it.
        Dim It As Short = MapList(p.X, p.Y).Treasure
        Dim Guard As Integer = Array.FindIndex(Mons(), Function(m) Not m.MonDead And m.X = p.X And m.Y = p.Y)
        ' A living monster standing on the item is killed first, so the tap picks up rather than
        ' attacks.
        If Guard >= 0 Then Kill(Guard)
        Touch(p.X, p.Y)
        Assert.Equal(Of Short)(0, MapList(p.X, p.Y).Treasure)
        With DiabChar.CharVar
            ' The picked-up index must appear in the 10-by-4 grid or in one of the eight belt
            ' slots.
            Assert.Contains(It, .InvCells.Cast(Of Short).Concat({ .Quick1, .Quick2, .Quick3, .Quick4, .Quick5, .Quick6, .Quick7, .Quick8}))
        End With
    End Sub

    ''' <summary>Opens the inventory, lifts the item from its cell and taps Use.</summary>
    Private Shared Sub Drink(ByVal ItType As String)
        ' The tap at (20, 184) opens the inventory before its cells are tapped.
        TapAt(20, 184)
        For y As Integer = 0 To 3
            For x As Integer = 0 To 9
                Dim It As Short = DiabChar.CharVar.InvCells(x, y)
                ' Cell x lies at 175 + CInt(x * 14.5) pixels across, and CInt rounds to even: x =
                ' 1 gives 189 and x = 3 gives 219, with row y at 119 + 14y.
                If It > 0 AndAlso ItemList(It).ItType = ItType Then TapAt(160 + 15 + CInt(x * 14.5), 119 + y * 14)
            Next
        Next
        ' The Use box at (298, 18) acts on the item lifted by the tap above.
        TapAt(160 + 138, 18)
        Assert.False(InInv(ItType))
    End Sub

    ''' <summary>The types of the items on a working map file, in file order.</summary>
    Private Shared Function ItemsIn(ByVal MapName As String) As String()
        Dim Found As New List(Of String)
        Using r As New IO.StreamReader(Form.MainLoc & MapName & ".dia")
            Do While Not r.EndOfStream
                ' The second comma-separated field of each line is read as an ItemList index; 0
                ' means an empty cell.
                Dim t As Short = CShort(r.ReadLine().Split(","c)(1))
                If t > 0 Then Found.Add(ItemList(t).ItType)
            Loop
        End Using
        ' Sorting by type makes the result independent of where on the map each item was saved.
        Found.Sort()
        Return Found.ToArray()
    End Function
End Class
