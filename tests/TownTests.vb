Imports System.Linq
Imports PDiablo.PDiablo
Imports PDiablo.PDiablo.DiabChar

''' <summary>
''' Town play: walking, the townspeople's talk boxes, the traders, Cain's identify and the healers.
''' Talk box taps are in base units: x 150 is inside the box, rows at y 60, 70, 80, 90, 100, Next
''' at 115 and Close at 125.
''' </summary>
<Collection("Game")>
Public Class TownTests
    ' Each person's cell and the cell the hero stands on to talk to them.
    Private Shared ReadOnly People As New Dictionary(Of String, Point()) From {
        {"Ogden", {New Point(11, 19), New Point(10, 19)}},
        {"Gillian", {New Point(11, 14), New Point(12, 14)}},
        {"Griswold", {New Point(11, 23), New Point(10, 23)}},
        {"Cain", {New Point(7, 24), New Point(6, 24)}},
        {"Pepin", {New Point(5, 20), New Point(5, 21)}},
        {"Farnham", {New Point(1, 26), New Point(2, 26)}},
        {"Adria", {New Point(28, 30), New Point(27, 30)}},
        {"Wirt", {New Point(18, 2), New Point(17, 2)}},
        {"Wounded man", {New Point(27, 6), New Point(26, 6)}}}

    ''' <summary>
    ''' Standing on the cell beside the person before tapping them makes the tap a talk, not a walk;
    ''' index 1 is the standing cell and index 0 the person's own cell.
    ''' </summary>
    Private Sub TalkTo(ByVal Name As String)
        PlaceHero(People(Name)(1).X, People(Name)(1).Y)
        TapCell(People(Name)(0).X, People(Name)(0).Y)
    End Sub

    ''' <summary>A new game (a warrior unless told) with no quest under way, so each person opens their menu.</summary>
    Private Sub NewTownGame(Optional ByVal ClassRow As Integer = 0)
        NewGame(ClassRow)
        ' The quest fields are zeroed after NewGame, so they overwrite whatever the new game set;
        ' tests then raise single quests, such as ButcherQuest = 2, on top of this all-zero
        ' baseline.
        With GameVars
            .ButcherQuest = 0 : .GharbadQuest = 0 : .OgdenQuest = 0 : .LeoricQuest = 0 : .WaterQuest = 0
            .RockQuest = 0 : .ValorQuest = 0 : .BlindQuest = 0 : .ZharQuest = 0 : .MushroomQuest = 0
            .AnvilQuest = 0 : .WarlordQuest = 0 : .LachdananQuest = 0 : .BoneQuest = 0 : .LazarusQuest = 0
            .DiabloQuest = 0
        End With
    End Sub

    ''' <summary>Dialogue.dia's counted lines: line N of the game is Lines()(N - 1).</summary>
    Private Function Lines() As String()
        Return IO.File.ReadAllLines(IO.Path.Combine(Form.MainLoc.TrimEnd("\"c), "Data", "Dialogue.dia")).Where(Function(l) Not l.StartsWith("#")).ToArray()
    End Function

    ''' <summary>The talk box's text, its wrapped rows joined again.</summary>
    Private Function Shown() As String
        ' Rows are joined with single spaces, so the text equals a whole Dialogue.dia line only
        ' when the wrapping split it at single spaces.
        Return String.Join(" ", TalkStrArr)
    End Function

    ''' <summary>A new item of that type, put in the inventory as a pickup would.</summary>
    Private Function Give(ByVal ItType As String, Optional ByVal Count As Integer = 0) As Short
        ' Count is set after NewItem and before AddToInv, so a gold pile goes in already holding
        ' its amount; other items keep the default 0.
        Dim n As Short = NewItem(ItType)
        ItemList(n).Count = Count
        GameMenus.AddToInv(n)
        Return n
    End Function

    ''' <summary>Leaves exactly Amount gold in the inventory, in one pile.</summary>
    Private Sub SetGold(ByVal Amount As Integer)
        ' All ten by four grid cells are checked, and each gold pile is removed by blanking its
        ' ItType and emptying its cell; for example, SetGold(57) for Wirt's test leaves one pile
        ' of 57.
        For y As Integer = 0 To 3
            For x As Integer = 0 To 9
                Dim n As Short = CharVar.InvCells(x, y)
                If n > 0 AndAlso ItemList(n).ItType = "Gold" Then ItemList(n).ItType = "" : CharVar.InvCells(x, y) = 0
            Next
        Next
        ' An Amount of zero or less gives no pile, so Gold() then reads 0.
        If Amount > 0 Then Give("Gold", Amount)
    End Sub

    Private Function Gold() As Long
        Return GameMenus.CalcGold()
    End Function

    ''' <summary>Items in the grid (anchors), on the belt and in the hands.</summary>
    Private Function Carried() As List(Of Short)
        ' Hand and belt slots are added even when empty, so the list can hold zeros; the Cain test
        ' filters them out with n > 0.
        Dim c As New List(Of Short) From {CharVar.ItHand1, CharVar.ItHand2, CharVar.Quick1, CharVar.Quick2, CharVar.Quick3, CharVar.Quick4, CharVar.Quick5, CharVar.Quick6, CharVar.Quick7, CharVar.Quick8}
        For Each n As Short In CharVar.InvCells
            If n > 0 Then c.Add(n)
        Next
        Return c
    End Function

    ''' <summary>The list the open shop page shows.</summary>
    Private Function ShopList() As List(Of Items.ItemVar)
        ' TalkAction picks the list: 1 is Adria, 2 GriswIt, 3 GriswPrIt, 4 Pepin; any other value
        ' wraps Wirt's single item, which is the action 5 his trade opens.
        Select Case TalkAction
            Case 1 : Return Items.AdriaIt
            Case 2 : Return Items.GriswIt
            Case 3 : Return Items.GriswPrIt
            Case 4 : Return Items.PepinIt
            Case Else : Return New List(Of Items.ItemVar) From {Items.WirtIt}
        End Select
    End Function

    ' ---- Jobs ----

    <Fact>
    Public Sub HeroWalksToAnItemAndPicksItUp()
        NewTownGame()
        ' ContWalk is cleared as in the start tests before taps are used to walk.
        Form.ContWalk = 0
        Dim dagger As Short = NewItem("Dagger")
        Map.MapList(12, 28).Treasure = dagger

        ' The hero walks to the cell next to the dagger and then taps it. The pickup happens from
        ' there, so the hero is still on 11, 28 afterwards.
        TapCell(11, 28)
        TickUntilStill()
        Assert.Equal(New Point(11, 28), Hero())
        TapCell(12, 28)

        Assert.Equal(0, CInt(Map.MapList(12, 28).Treasure))
        Assert.Contains(dagger, Carried())
        Assert.Equal(New Point(11, 28), Hero())
    End Sub

    ''' <summary>
    ''' Person is the PerTalk number each person opens with, and Lines()(77 + Person) is their
    ''' Butcher quest line. Row 60 leads to the talk menu (action 6) and then to gossip (action 7),
    ''' which scrolls back to the menu (0). The first Close returns to the menu, and the second
    ''' closes the box (PerTalk -1).
    ''' </summary>
    <Theory>
    <InlineData("Ogden", 0)>
    <InlineData("Gillian", 1)>
    <InlineData("Griswold", 2)>
    <InlineData("Cain", 3)>
    <InlineData("Pepin", 4)>
    <InlineData("Farnham", 5)>
    <InlineData("Adria", 6)>
    <InlineData("Wirt", 7)>
    Public Sub PersonTalksGossipAndQuestRowsThenCloses(ByVal Name As String, ByVal Person As Integer)
        NewTownGame()
        GameVars.ButcherQuest = 2
        TalkTo(Name)
        Assert.Equal(Person, CInt(PerTalk))
        Assert.Equal(0, CInt(TalkAction))

        TapAt(150, 60) ' Talk to ...
        Assert.Equal(6, CInt(TalkAction))
        TapAt(150, 60) ' Gossip: one of their own lines, whole
        Assert.Equal(7, CInt(TalkAction))
        Assert.StartsWith(Name & ":", Shown())
        Assert.Contains(Shown(), Lines())
        Tick(10)
        Assert.Equal(7, CInt(TalkAction))
        Assert.True(TickUntil(Function() TalkAction = 0)) ' scrolled up and away, back to the menu
        Assert.Equal(Person, CInt(PerTalk))

        TapAt(150, 60)
        TapAt(150, 71) ' the quest row "The Butcher"
        Assert.Equal(Lines()(77 + Person), Shown())

        TapAt(150, 125)
        Assert.Equal(0, CInt(TalkAction))
        Assert.Equal(Person, CInt(PerTalk))
        TapAt(150, 125)
        Assert.Equal(-1, CInt(PerTalk))
    End Sub

    <Theory>
    <InlineData("Griswold", 70, 2, True, 0)>
    <InlineData("Griswold", 80, 3, True, 0)>
    <InlineData("Pepin", 70, 4, True, 0)>
    <InlineData("Adria", 70, 1, True, 0)>
    <InlineData("Wirt", 70, 5, False, 50)>
    Public Sub TraderSellsAnItemForItsPrice(ByVal Name As String, ByVal Row As Integer, ByVal List As Integer, ByVal Paged As Boolean, ByVal Fee As Integer)
        NewTownGame()
        TalkTo(Name)
        ' The fee is paid on opening the list, so 7 gold remains. Wirt's fee is 50, so 57 goes in;
        ' the other traders charge nothing.
        SetGold(Fee + 7)
        TapAt(150, Row)
        Assert.Equal(List, CInt(TalkAction))
        Assert.Equal(7, Gold())
        If Paged Then
            TapAt(150, 115) ' Next
            Assert.Equal(1, CInt(TalkCounter))
        End If
        ' Pages show five rows, from y 60 to 100, so the first row of page 1 is list entry 5.
        Dim it As Items.ItemVar = ShopList()(If(Paged, 5, 0))

        SetGold(it.Value - 1)
        ' A bought item is appended at the end of ItemList. One gold short, the length and the
        ' gold stay the same; with five gold spare, the new entry sits at index "before" and 5
        ' gold is left.
        Dim before As Integer = ItemList.Length
        TapAt(150, 60)
        Assert.Equal(before, ItemList.Length)
        Assert.Equal(it.Value - 1, Gold())

        SetGold(it.Value + 5)
        before = ItemList.Length
        TapAt(150, 60)
        Assert.Equal(it.ItName, ItemList(before).ItName)
        Assert.Contains(CShort(before), Carried())
        Assert.Equal(5, Gold())
    End Sub

    <Theory>
    <InlineData("Griswold")>
    <InlineData("Adria")>
    Public Sub TraderBuysAnItemFromTheInventory(ByVal Name As String)
        NewTownGame()
        TalkTo(Name)
        TapAt(150, 90) ' Sell Items
        Assert.Equal(-1, CInt(PerTalk))
        Assert.False(MainTimer.Enabled) ' the inventory is open over the paused game
        Assert.True(GameMenus.SellItem)

        ' The warrior's starting inventory holds the club at grid cell (2, 0). VB's "/" divides as
        ' floating point, and assigning to Integer rounds half to even, so a value of 30 pays 8
        ' and a value of 10 pays 2.
        Dim club As Short = CharVar.InvCells(2, 0)
        Dim pay As Integer = ItemList(club).Value / 4
        Dim gold0 As Long = Gold()
        ' Inventory taps are offset by 160 in x. The Sell button is at 20, 18 from there, the same
        ' place the repair test uses.
        TapAt(160 + 44, 119) ' the club's grid cell
        TapAt(160 + 20, 18) ' Sell
        Assert.Equal("", ItemList(club).ItType)
        Assert.DoesNotContain(club, Carried())
        Assert.Equal(gold0 + pay, Gold())
    End Sub

    <Fact>
    Public Sub GriswoldRepairsTheHeldWeapon()
        NewTownGame()
        SetGold(1000)
        Dim sword As Short = CharVar.ItHand1
        ItemList(sword).CurrDurability = 3
        ' The cost is taken before the repair, while durability is still 3. Checking cost > 0
        ' makes the gold equality show that a charge was really made.
        Dim cost As Integer = GameMenus.RepairCost(ItemList(sword), sword)
        TalkTo("Griswold")
        TapAt(150, 100) ' Repair Items
        Assert.False(MainTimer.Enabled) ' the inventory is open over the paused game
        Assert.True(GameMenus.RepairItem)

        TapAt(160 + 20, 60) ' the first hand: takes up the sword
        TapAt(160 + 20, 18) ' Repair
        Assert.Equal(Items.FindItType(sword).Durability, ItemList(sword).CurrDurability)
        Assert.True(cost > 0)
        Assert.Equal(1000 - cost, Gold())
    End Sub

    <Fact>
    Public Sub CainIdentifiesEverythingCarriedFor100Gold()
        NewTownGame()
        SetGold(99)
        TalkTo("Cain")
        ' With 99 gold, Identify changes nothing. With 250, exactly 100 is taken and every carried
        ' item, hands and belt included, is identified.
        TapAt(150, 70) ' Identify Items, with too little gold
        Assert.Equal(99, Gold())
        Assert.False(ItemList(CharVar.ItHand1).Identified)

        SetGold(250)
        TapAt(150, 70)
        Assert.Equal(150, Gold())
        Assert.All(Carried().Where(Function(n) n > 0), Sub(n) Assert.True(ItemList(n).Identified))
    End Sub

    <Theory>
    <InlineData("Pepin", 4)>
    <InlineData("Adria", 6)>
    Public Sub HealerRestoresHpAndMana(ByVal Name As String, ByVal Person As Integer)
        ' Class row 2, prefix "s" in the start tests, is used because it has mana to restore.
        ' Talking alone heals, and the person's menu still opens.
        NewTownGame(2)
        Assert.True(CharVar.MaxMana > 0)
        CharVar.CurrHP = 1
        CharVar.CurrMana = 0
        TalkTo(Name)
        Assert.Equal(CharVar.MaxHP, CharVar.CurrHP)
        Assert.Equal(CharVar.MaxMana, CharVar.CurrMana)
        Assert.Equal(Person, CInt(PerTalk))
    End Sub

    ' ---- Faults ----

    <Fact>
    Public Sub ShopOpensOnItsFirstPageAfterAQuestSpeechIsClosed()
        NewTownGame()
        ' WaterQuest 1 makes Pepin open the quest speech (PerTalk 9). Letting it scroll to
        ' TalkCounter 55 before closing it tests that the counter left behind does not move the
        ' shop off its first page.
        GameVars.WaterQuest = 1
        TalkTo("Pepin")
        Assert.Equal(9, CInt(PerTalk))
        Assert.True(TickUntil(Function() TalkCounter >= 55)) ' the speech has scrolled a long way
        Assert.Equal(7, CInt(TalkAction))
        TapAt(150, 125)
        Assert.Equal(-1, CInt(PerTalk))

        SetGold(1000)
        TalkTo("Pepin")
        TapAt(150, 70) ' Buy Items
        ' Twenty ticks give any leftover scrolling a chance to act before the first row is bought.
        Tick(20)
        TapAt(150, 60) ' the first row: a healing potion
        Assert.Equal("Potion of Healing", ItemList(CharVar.Quick1).ItName)
        Assert.Equal(1000 - Items.PepinIt(0).Value, Gold())
    End Sub

    <Fact>
    Public Sub GriswoldRestocksRatherThanAddsOnEachArrival()
        NewTownGame()
        Form.ContWalk = 0
        ' From 28, 6, tapping 29, 6 enters level 1. The map entry cell there is the stairs back
        ' up, so the hero reaches town a second time. The list sizes show that the second arrival
        ' replaced the stock rather than adding to it.
        PlaceHero(28, 6)
        TapCell(29, 6) ' the church entrance
        Assert.True(TickUntil(Function() GameVars.LevelNo = 1))
        TapCell(GameVars.MapEntryX, GameVars.MapEntryY) ' the stairs up
        Assert.True(TickUntil(Function() GameVars.LevelNo = 0))

        Assert.InRange(Items.GriswIt.Count, 11, 20)
        Assert.Equal(6, Items.GriswPrIt.Count)
    End Sub

    <Theory>
    <InlineData("Cain", 100, 0)>
    <InlineData("Wirt", 50, 5)>
    Public Sub FeeOfAllTheGoldIsPaidAndServed(ByVal Name As String, ByVal Fee As Integer, ByVal Action As Integer)
        ' The gold equals the fee exactly, so it must be accepted and leave 0. Cain stays on his
        ' menu (action 0) and identifies, while Wirt opens his item (action 5).
        NewTownGame()
        SetGold(Fee)
        TalkTo(Name)
        TapAt(150, 70)
        Assert.Equal(0, Gold())
        Assert.Equal(Action, CInt(TalkAction))
        Assert.Equal(Name = "Cain", ItemList(CharVar.ItHand1).Identified)
    End Sub

    <Fact>
    Public Sub WoundedManSaysHisWholeLineAndLeaves()
        NewTownGame()
        GameVars.ButcherQuest = 1
        TalkTo("Wounded man")
        Assert.Equal(8, CInt(PerTalk))
        Assert.Equal(Lines()(76), Shown())
        Assert.EndsWith("below.", TalkStrArr.Last())
        Assert.Equal(2, CInt(GameVars.ButcherQuest))
        Assert.True(TickUntil(Function() PerTalk = -1))
    End Sub

    <Fact>
    Public Sub QuestGossipRowPlaysTheQuestItShows()
        NewTownGame()
        ' Shown rows: Leoric (0) and the bone chamber (1); the rest are not shown.
        With GameVars
            .GharbadQuest = 2 : .OgdenQuest = 3 : .ZharQuest = 2 : .AnvilQuest = 2
            .LeoricQuest = 2 : .BoneQuest = 2
        End With
        TalkTo("Gillian")
        TapAt(150, 60)
        TapAt(150, 71)
        Assert.Equal(Lines()(97), Shown())
        TapAt(150, 125)
        TapAt(150, 60)
        TapAt(150, 82)
        Assert.Equal(Lines()(151), Shown())
    End Sub

    <Fact>
    Public Sub QuestEndingLeavesTheNextPersonOnTheirMenu()
        NewTownGame()
        ' Stage 8 with the elixir carried makes Adria end the quest at stage 10 and close her box.
        ' Gillian must then open on her menu with action 0.
        GameVars.MushroomQuest = 8
        Give("Spectral Elixir")
        TalkTo("Adria")
        Assert.Equal(10, CInt(GameVars.MushroomQuest))
        Assert.Equal(-1, CInt(PerTalk))

        TalkTo("Gillian")
        Assert.Equal(1, CInt(PerTalk))
        Assert.Equal(0, CInt(TalkAction))
    End Sub

    <Theory>
    <InlineData(False, 0, 1)>
    <InlineData(True, 10, 2)>
    Public Sub OgdenAsksForHisSignOnlyAfterTheChurch(ByVal BeenChurch As Boolean, ByVal Person As Integer, ByVal Quest As Integer)
        NewTownGame()
        ' Before the church, Ogden opens his menu and the quest stays at 1. After it, he opens
        ' speech 10 (action 7) and the quest moves to 2.
        GameVars.OgdenQuest = 1
        GameVars.BeenChurch = BeenChurch
        TalkTo("Ogden")
        Assert.Equal(Person, CInt(PerTalk))
        Assert.Equal(Quest, CInt(GameVars.OgdenQuest))
        Assert.Equal(If(BeenChurch, 7, 0), CInt(TalkAction))
    End Sub

    <Theory>
    <InlineData("Adria", 2, "Fungal Tome", 6)>
    <InlineData("Adria", 5, "Giant Mushroom", 6)>
    <InlineData("Pepin", 7, "Demon's Brain", 4)>
    Public Sub MushroomStageTalksOnlyWithItsItem(ByVal Name As String, ByVal Stage As Integer, ByVal Item As String, ByVal Person As Integer)
        NewTownGame()
        GameVars.MushroomQuest = Stage
        ' Without the stage's item, the person's menu opens. With it, speech 18 plays, the stage
        ' rises by one and the item leaves the inventory.
        TalkTo(Name)
        Assert.Equal(Person, CInt(PerTalk))
        Assert.Equal(0, CInt(TalkAction))
        TapAt(150, 125)

        Give(Item)
        TalkTo(Name)
        Assert.Equal(18, CInt(PerTalk))
        Assert.Equal(Stage + 1, CInt(GameVars.MushroomQuest))
        Assert.False(GameMenus.InInv(Item))
    End Sub
End Class
