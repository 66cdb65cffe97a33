Imports PDiablo.PDiablo

''' <summary>
''' The in-game panels: the bottom bar's CHAR, QUEST, INV and SPELL buttons, the character sheet's
''' stat buttons, the inventory and its equipment slots, the belt, the quest log, and the Enter
''' key's swing-only mode. Positions are base units (TapAt); the panels start at x 160, right of
''' the character sheet, and the bar starts below MainTop (y 176).
''' </summary>
<Collection("Game")>
Public Class PanelTests
    ''' <summary>
    ''' Bottom-bar buttons in base units: x 20 is the left pair and x 297 the right pair, on rows y
    ''' 180 and 196 below MainTop (176). CHAR is at (20, 180), QUEST at (20, 196) and INV at (297,
    ''' 180).
    ''' </summary>
    Private Const CharBtnX As Integer = 20, InvBtnX As Integer = 297, TopBtnY As Integer = 180, LowBtnY As Integer = 196
    ''' <summary>
    ''' Left edge of the right-hand panels. TapSlot and the quest-log taps add it to their
    ''' panel-relative x.
    ''' </summary>
    Private Const Panel As Integer = 160

    ''' <summary>Taps an equipment slot or button of the inventory panel.</summary>
    Private Sub TapSlot(ByVal Slot As String)
        ' Offsets are from the inventory panel's top-left corner. The dictionary is rebuilt on
        ' every call, and an unknown Slot name throws KeyNotFoundException before any tap.
        Dim p As Point = New Dictionary(Of String, Point) From {
            {"Head", New Point(81, 16)}, {"Neck", New Point(110, 24)}, {"Body", New Point(81, 59)},
            {"Hand1", New Point(23, 59)}, {"Hand2", New Point(139, 59)}, {"Ring1", New Point(30, 96)},
            {"Ring2", New Point(130, 96)}, {"Drop", New Point(22, 18)}, {"Use", New Point(138, 18)}}(Slot)
        ' "Ring1" taps x 160 + 30 = 190, y 96.
        TapAt(Panel + p.X, p.Y)
    End Sub

    ''' <summary>
    ''' Reads the item number worn in a slot. Any name other than the six listed falls to ItRing2,
    ''' so a misspelt name reads the second ring instead of failing.
    ''' </summary>
    Private Function SlotItem(ByVal Slot As String) As Short
        Select Case Slot
            Case "Head" : Return DiabChar.CharVar.ItHead
            Case "Neck" : Return DiabChar.CharVar.ItNeck
            Case "Body" : Return DiabChar.CharVar.ItBody
            Case "Hand1" : Return DiabChar.CharVar.ItHand1
            Case "Hand2" : Return DiabChar.CharVar.ItHand2
            Case "Ring1" : Return DiabChar.CharVar.ItRing1
            Case Else : Return DiabChar.CharVar.ItRing2
        End Select
    End Function

    ''' <summary>A new item of the type in the inventory, placed by the game's own AddToInv.</summary>
    Private Function GiveItem(ByVal ItType As String) As Short
        Dim n As Short = NewItem(ItType)
        ' Asserting the result fails the test here if AddToInv returns False, rather than later
        ' with an item that lies nowhere.
        Assert.True(AddToInv(n))
        Return n
    End Function

    ''' <summary>
    ''' Scans every map cell and returns True as soon as one holds ItemNo. GroundItems counts cells
    ''' with Treasure &lt;&gt; 0, so 0 marks an empty cell and OnGround(0) is True whenever any cell
    ''' is empty.
    ''' </summary>
    Private Function OnGround(ByVal ItemNo As Short) As Boolean
        For Each cell As Map.MapCell In Map.MapList
            If cell.Treasure = ItemNo Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Runs the taps with the form's screen graphics drawing into a picture, then asserts that the
    ''' screen they left is the one a full redraw of the panels gives.
    ''' </summary>
    Private Sub AssertScreenShowsTheChange(ByVal Taps As Action)
        ' The real target is kept so Finally can restore it. Finally runs before End Using
        ' disposes g, so the form never keeps drawing into a disposed graphics.
        Dim Real As Graphics = Form.DGr
        Using Screen As New Bitmap(640, 480), g As Graphics = Graphics.FromImage(Screen)
            Form.DGr = g
            Try
                Taps()
                ' The snapshot is taken before DrawMenus repaints the panels over the same bitmap.
                ' Equal bytes mean the taps alone already left what a full redraw paints.
                Dim Shown As Byte() = Pixels(Screen)
                DrawMenus()
                Assert.Equal(Pixels(Screen), Shown)
            Finally
                Form.DGr = Real
            End Try
        End Using
    End Sub

    ''' <summary>
    ''' Encodes the bitmap as PNG so two pictures compare as byte arrays. Identical pixels through
    ''' the same encoder give identical bytes.
    ''' </summary>
    Private Function Pixels(ByVal Screen As Bitmap) As Byte()
        Using ms As New IO.MemoryStream
            Screen.Save(ms, Imaging.ImageFormat.Png)
            Return ms.ToArray
        End Using
    End Function

    <Theory>
    <InlineData(CharBtnX, TopBtnY)>
    <InlineData(CharBtnX, LowBtnY)>
    <InlineData(InvBtnX, TopBtnY)>
    <InlineData(InvBtnX, LowBtnY)>
    Public Sub PanelButtonPausesTheGameAndClosesAgain(ByVal x As Integer, ByVal y As Integer)
        ' The first tap opens the panel and stops MainTimer. The second tap on the same button
        ' closes it, restarts the timer and leaves Status at 1, the in-game state.
        NewGame(0)
        TapAt(x, y)
        Assert.False(MainTimer.Enabled)
        TapAt(x, y)
        Assert.True(MainTimer.Enabled)
        Assert.Equal(Of Byte)(1, Form.Status)
    End Sub

    <Fact>
    Public Sub ClosingThePanelsRecomputesTheHeroFromTheEquipment()
        NewGame(1)
        ' Hand1 is read before the swap so its old item can be looked for afterwards.
        Dim Dagger As Short = GiveItem("Dagger"), Bow As Short = DiabChar.CharVar.ItHand1
        TapAt(InvBtnX, TopBtnY)
        Dim p As Point = CellOf(Dagger)
        TapGrid(p.X, p.Y)
        TapSlot("Hand1")
        ' The new weapon is in Hand1, yet IsRanged still holds the old value. It changes only once
        ' the panels close, so this assert order pins down when the hero is recomputed.
        Assert.Equal(Dagger, DiabChar.CharVar.ItHand1)
        Assert.True(DiabChar.CharVar.IsRanged)
        TapAt(InvBtnX, TopBtnY)
        Assert.False(DiabChar.CharVar.IsRanged)
        Assert.Equal("s", DiabChar.CharVar.CharWeapPrefix)
        ' The displaced Hand1 item is on the map after the close.
        Assert.True(OnGround(Bow))
    End Sub

    ' Fault: a ring whose mana malus left the warrior a maximum of 0 overflowed the mana bulb's
    ' height on the redraw, and the game stopped.
    <Fact>
    Public Sub RingThatTakesAllTheWarriorsManaIsWornWithTheBulbDrawn()
        NewGame(0)
        Dim Ring As Short = GiveItem("Ring")
        ' The ring is made magic by hand: a default magic record, the "hyena" prefix, then IncMana
        ' forced to -10.
        Items.ItemList(Ring).MagNo = Items.DefaultMagicItem(Ring)
        Items.AddPrefixInfo(Ring, "hyena")
        Items.ItemAff(Items.ItemList(Ring).MagNo).IncMana = -10
        TapAt(InvBtnX, TopBtnY)
        Dim p As Point = CellOf(Ring)
        TapGrid(p.X, p.Y)
        TapSlot("Ring1")
        Assert.Equal(Ring, DiabChar.CharVar.ItRing1)
        ' Equipping and the redraw must both complete, leaving MaxMana at exactly 0.
        Assert.Equal(0, CInt(DiabChar.CharVar.MaxMana))
    End Sub

    ''' <summary>
    ''' Each case sets the stat to Cap - 1 with 5 points to spend and taps its button twice. For row
    ''' 0, Str 250, the first tap takes 249 to 250 and the second is refused, so DisbPoints goes
    ''' only from 5 to 4.
    ''' </summary>
    <Theory>
    <InlineData(0, "Str", 250)>
    <InlineData(2, "Str", 45)>
    <InlineData(1, "Mag", 70)>
    <InlineData(2, "Dex", 85)>
    <InlineData(1, "Dex", 250)>
    <InlineData(0, "Vit", 100)>
    Public Sub StatButtonRaisesTheStatUpToTheClassCap(ByVal ClassRow As Integer, ByVal Stat As String, ByVal Cap As Integer)
        NewGame(ClassRow)
        ' The index in this array is also the button's order on the sheet. Buttons are 14 units
        ' apart from y 75, so Dex (index 2) is tapped at y 103.
        Dim Row As Integer = Array.IndexOf({"Str", "Mag", "Dex", "Vit"}, Stat)
        With DiabChar.CharVar
            .DisbPoints = 5
            Select Case Stat
                Case "Str" : .BaseStr = Cap - 1
                Case "Mag" : .BaseMag = Cap - 1
                Case "Dex" : .BaseDex = Cap - 1
                Case "Vit" : .BaseVit = Cap - 1
            End Select
        End With
        TapAt(CharBtnX, TopBtnY)
        TapAt(78, 75 + 14 * Row)
        TapAt(78, 75 + 14 * Row)
        With DiabChar.CharVar
            Assert.Equal(Cap, CInt({.BaseStr, .BaseMag, .BaseDex, .BaseVit}(Row)))
            ' Both the base value and the current value must reach Cap, so one tap raises both.
            Assert.Equal(Cap, CInt({.CurrStr, .CurrMag, .CurrDex, .CurrVit}(Row)))
            Assert.Equal(Of Byte)(4, .DisbPoints)
        End With
    End Sub

    <Fact>
    Public Sub GridTapsPickAndPlaceItemsInTheCellsAsDrawn()
        NewGame(0)
        TapAt(InvBtnX, TopBtnY)
        ' Tapping (2, 1) picks up the whole item whose top cell is (2, 0), clearing that top cell.
        TapGrid(2, 1)
        Assert.Equal(0, CInt(DiabChar.CharVar.InvCells(2, 0)))
        TapGrid(9, 1)
        ' Placing the held item at (9, 1) writes its number, 5, in the top cell and -5 in the
        ' cells it covers, e.g. (9, 3) two rows lower.
        Assert.Equal(5, CInt(DiabChar.CharVar.InvCells(9, 1)))
        Assert.Equal(-5, CInt(DiabChar.CharVar.InvCells(9, 3)))
        ' Item 5 is picked up again through a lower cell, and CellOf then reports its new top
        ' cell, not the tapped one.
        TapGrid(9, 2)
        TapGrid(4, 0)
        Assert.Equal(New Point(4, 0), CellOf(5))
        Assert.Equal(0, CInt(DiabChar.CharVar.InvCells(9, 1)))
    End Sub

    ' The held 2x3 axe, tapped down on the other item's free neighbour or on its lower cell,
    ' would cover that item or run off the grid: the axe stays in hand and the other item where
    ' it lay (it was put back with its top at the tapped lower cell, which failed, and was lost).
    <Theory>
    <InlineData("Amulet", 6, 1, 5, 0)>
    <InlineData("Short Sword", 5, 0, 5, 2)>
    Public Sub HeldItemGoesOnlyWhereEveryCellItCoversIsFree(ByVal Other As String, ByVal ox As Integer, ByVal oy As Integer, ByVal tx As Integer, ByVal ty As Integer)
        NewGame(0)
        TapAt(InvBtnX, TopBtnY)
        Dim item As Short = NewItem(Other), axe As Short = NewItem("Axe")
        ' AddToInvCell fixes each top cell, so the layout does not depend on AddToInv's choice of
        ' place.
        Assert.True(AddToInvCell(axe, 7, 0))
        Assert.True(AddToInvCell(item, ox, oy))
        TapGrid(7, 0)
        TapGrid(tx, ty)
        Assert.Equal(New Point(ox, oy), CellOf(item))
        ' CellOf gives (-1, -1) for an item absent from the grid, which here means the axe is
        ' still held.
        Assert.Equal(New Point(-1, -1), CellOf(axe))
    End Sub

    <Fact>
    Public Sub HeldItemThatDoesNotFitOnAGoldPileLeavesThePile()
        NewGame(0)
        TapAt(InvBtnX, TopBtnY)
        Dim gold As Short = NewItem("Gold"), axe As Short = NewItem("Axe")
        Items.ItemList(gold).Count = 1000
        Assert.True(AddToInvCell(gold, 9, 3))
        Assert.True(AddToInvCell(axe, 7, 0))
        TapGrid(7, 0)
        TapGrid(9, 3)
        ' Both the pile's cell and its count are unchanged, so no swap or merge took place.
        Assert.Equal(New Point(9, 3), CellOf(gold))
        Assert.Equal(1000, CInt(Items.ItemList(gold).Count))
    End Sub

    <Fact>
    Public Sub DropAtTheMapsEdgeFindsTheNearestFreeCellOnTheMap()
        NewGame(0)
        ' Builds a 4 x 5 patch at the map's west edge with CellBg 2, no treasure and no objects.
        ' Only the hero's cell (1, 10), which holds an amulet, and (3, 10) are set back to 1.
        PlaceHero(1, 10)
        For x = 0 To 3
            For y = 8 To 12
                Map.MapList(x, y).CellBg = 2 : Map.MapList(x, y).Treasure = 0 : Map.MapList(x, y).HasObject = 0
            Next
        Next
        ' An item lies under the hero and the nearest free floor is two cells east, past the edge's ring.
        Map.MapList(1, 10).CellBg = 1 : Map.MapList(1, 10).Treasure = NewItem("Amulet")
        Map.MapList(3, 10).CellBg = 1
        TapAt(InvBtnX, TopBtnY)
        TapGrid(2, 0)
        TapSlot("Drop")
        ' Item 5 is the one picked up from grid cell (2, 0). It must land on (3, 10), the one
        ' empty CellBg 1 cell in the patch.
        Assert.Equal(5, CInt(Map.MapList(3, 10).Treasure))
    End Sub

    <Theory>
    <InlineData(0, "Cap", "Head", True)>
    <InlineData(0, "Amulet", "Neck", True)>
    <InlineData(0, "Ring Mail", "Body", True)>
    <InlineData(0, "Mace", "Hand1", True)>
    <InlineData(0, "Small Shield", "Hand2", True)>
    <InlineData(0, "Ring", "Ring1", True)>
    <InlineData(2, "Ring", "Ring2", True)>
    <InlineData(0, "Cap", "Body", False)>
    <InlineData(0, "Plate Mail", "Body", False)>
    <InlineData(2, "Ring Mail", "Body", False)>
    <InlineData(0, "Short Staff", "Hand1", False)>
    <InlineData(0, "Buckler", "Hand1", False)>
    Public Sub EquipmentSlotTakesOnlyAnItemItFits(ByVal ClassRow As Integer, ByVal ItType As String, ByVal Slot As String, ByVal Fits As Boolean)
        ' Either way the item leaves the grid. A refused item stays held and the slot keeps
        ' Before, e.g. Ring Mail for class row 2 or a Cap tapped on Body.
        NewGame(ClassRow)
        Dim n As Short = GiveItem(ItType), Before As Short = SlotItem(Slot)
        TapAt(InvBtnX, TopBtnY)
        Dim p As Point = CellOf(n)
        TapGrid(p.X, p.Y)
        TapSlot(Slot)
        Assert.Equal(If(Fits, n, Before), SlotItem(Slot))
        Assert.Equal(New Point(-1, -1), CellOf(n))
    End Sub

    <Fact>
    Public Sub DropPutsTheHeldItemOnTheGroundAndOnTheScreen()
        NewGame(0)
        TapAt(InvBtnX, TopBtnY)
        TapGrid(2, 0)
        ' Only the Drop tap runs inside the capture, so the compared picture is what Drop alone
        ' drew over the open panels.
        AssertScreenShowsTheChange(Sub() TapSlot("Drop"))
        Assert.True(OnGround(5))
        Assert.Equal(New Point(-1, -1), CellOf(5))
    End Sub

    <Theory>
    <InlineData("Potion of Healing")>
    <InlineData("Scroll of Healing")>
    <InlineData("Book of Firebolt")>
    Public Sub UseAppliesTheHeldItemAndShowsIt(ByVal ItType As String)
        NewGame(0)
        DiabChar.CharVar.CurrHP = 10
        Dim n As Short = GiveItem(ItType), Level As Integer = Magic.Spells(1).SpellLvl
        ' If AddToInv put the item on the first belt slot, the belt is cleared and the item is
        ' placed at grid (9, 0) so it can be picked up from the panel. In a one-line If, both
        ' statements after the colon belong to Then, and (9, 0) must be free.
        If DiabChar.CharVar.Quick1 = n Then DiabChar.CharVar.Quick1 = 0 : AddToInvCell(n, 9, 0)
        TapAt(InvBtnX, TopBtnY)
        Dim p As Point = CellOf(n)
        TapGrid(p.X, p.Y)
        AssertScreenShowsTheChange(Sub() TapSlot("Use"))
        TapAt(InvBtnX, TopBtnY)
        ' The book must raise Magic.Spells(1) by exactly one level. The potion and the scroll must
        ' instead lift CurrHP above the 10 set earlier.
        If ItType.StartsWith("Book") Then
            Assert.Equal(Level + 1, CInt(Magic.Spells(1).SpellLvl))
        Else
            Assert.True(DiabChar.CharVar.CurrHP > 10)
        End If
        Assert.Equal(New Point(-1, -1), CellOf(n))
        ' A used item is consumed, neither in the grid nor on the map.
        Assert.False(OnGround(n))
    End Sub

    <Fact>
    Public Sub BeltSlotUsesItsPotionDuringPlay()
        NewGame(0)
        Dim n As Short = GiveItem("Potion of Healing")
        ' AddToInv puts the potion on the first belt slot. Outside the panels, a tap at (109, 181)
        ' drinks it and empties the slot.
        Assert.Equal(n, DiabChar.CharVar.Quick1)
        DiabChar.CharVar.CurrHP = 10
        TapAt(109, 181)
        Assert.True(DiabChar.CharVar.CurrHP > 10)
        Assert.Equal(0, CInt(DiabChar.CharVar.Quick1))
    End Sub

    <Fact>
    Public Sub BeltSlotSwapsWithTheHeldItemWhileThePanelsAreOpen()
        NewGame(0)
        Dim Scroll As Short = GiveItem("Scroll of Identify")
        TapAt(InvBtnX, TopBtnY)
        TapGrid(0, 0)
        ' With the panels open, a belt tap swaps: the item held from (0, 0) (number 2) goes to
        ' Quick1 and the scroll from the belt becomes held, as the next tap shows by placing it.
        TapAt(109, 181)
        Assert.Equal(2, CInt(DiabChar.CharVar.Quick1))
        TapGrid(0, 0)
        Assert.Equal(Scroll, DiabChar.CharVar.InvCells(0, 0))
        TapGrid(2, 0)
        TapAt(124, 181)
        ' Item 5, held from (2, 0), is not taken by the second belt slot, 15 units to the right,
        ' which stays 0.
        Assert.Equal(0, CInt(DiabChar.CharVar.Quick2))
    End Sub

    ''' <summary>
    ''' Must follow the order Quests reads and writes, since OpenQuestLog indexes it by name.
    ''' </summary>
    Private Shared ReadOnly QuestNames As String() = {"Butcher", "Gharbad", "Ogden", "Leoric", "Water", "Rock", "Valor", "Blind", "Zhar", "Mushroom", "Anvil", "Warlord", "Lachdanan", "Bone", "Lazarus", "Diablo"}

    ''' <summary>The quest states, in GameInfo's order, after setting them from NewStates if given.</summary>
    Private Function Quests(Optional ByVal NewStates As Byte() = Nothing) As Byte()
        ' With NewStates, all 16 states are written first and then read back. An array shorter
        ' than 16 throws IndexOutOfRangeException.
        With GameVars
            If NewStates IsNot Nothing Then
                .ButcherQuest = NewStates(0) : .GharbadQuest = NewStates(1) : .OgdenQuest = NewStates(2)
                .LeoricQuest = NewStates(3) : .WaterQuest = NewStates(4) : .RockQuest = NewStates(5)
                .ValorQuest = NewStates(6) : .BlindQuest = NewStates(7) : .ZharQuest = NewStates(8)
                .MushroomQuest = NewStates(9) : .AnvilQuest = NewStates(10) : .WarlordQuest = NewStates(11)
                .LachdananQuest = NewStates(12) : .BoneQuest = NewStates(13) : .LazarusQuest = NewStates(14)
                .DiabloQuest = NewStates(15)
            End If
            Return {.ButcherQuest, .GharbadQuest, .OgdenQuest, .LeoricQuest, .WaterQuest, .RockQuest, .ValorQuest, .BlindQuest,
                    .ZharQuest, .MushroomQuest, .AnvilQuest, .WarlordQuest, .LachdananQuest, .BoneQuest, .LazarusQuest, .DiabloQuest}
        End With
    End Function

    ''' <summary>A game whose only quests are the given "Name=state" pairs, with the quest log open.</summary>
    Private Sub OpenQuestLog(ByVal States As String)
        NewGame(0)
        ' s(15) has 16 entries, all 0, so every quest not named is reset to 0. An unknown name
        ' gives IndexOf -1 and s(-1) throws.
        Dim s(15) As Byte
        For Each pair As String In States.Split(","c)
            s(Array.IndexOf(QuestNames, pair.Split("="c)(0))) = CByte(pair.Split("="c)(1))
        Next
        Quests(s)
        TapAt(CharBtnX, LowBtnY)
        Assert.False(MainTimer.Enabled)
    End Sub

    <Theory>
    <InlineData("Water=2", 0, Person.Pegboy, "Pepin: the town well")>
    <InlineData("Gharbad=2", 0, Person.OldHag, "Goblin: wait")>
    <InlineData("Leoric=2", 0, Person.Skelking, "Ogden: the dead king walks")>
    <InlineData("Zhar=2", 0, Person.Akara, "Mad monk: you did not leave")>
    <InlineData("Bone=5", 0, Person.Drognan, "Old book: a chamber of bone")>
    <InlineData("Mushroom=5,Bone=5", 1, Person.Drognan, "Old book: a chamber of bone")>
    <InlineData("Anvil=5,Bone=5", 1, Person.Drognan, "Old book: a chamber of bone")>
    <InlineData("Gharbad=5,Water=2", 0, Person.Pegboy, "Pepin: the town well")>
    Public Sub QuestLogRowReplaysItsQuestTalkAndChangesNothing(ByVal States As String, ByVal Row As Integer, ByVal Speaker As Person, ByVal Text As String)
        OpenQuestLog(States)
        Dim Before As Byte() = Quests(), ItemCount As Integer = Items.ItemList.Length
        ' Row r is tapped in the middle of its 12-unit line, y = 25 + 12r + 6, e.g. row 1 at y 43.
        ' Bone moves to row 1 when Mushroom or Anvil is at 5, while Water stays on row 0 beside
        ' Gharbad=5, so which quests take rows depends on their states.
        TapAt(Panel + 80, 25 + 12 * Row + 6)
        ' PerTalk and TalkStrArr hold the replayed speaker and text. Quest states and the item
        ' list must not change, and the log closes with the game running again.
        Assert.Equal(CInt(Speaker), CInt(PerTalk))
        Assert.StartsWith(Text, String.Join(" ", TalkStrArr))
        Assert.Equal(Before, Quests())
        Assert.Equal(ItemCount, Items.ItemList.Length)
        Assert.True(MainTimer.Enabled)
    End Sub

    ' Fault: at the higher resolution the quest log's sheet was drawn at twice its x, off the
    ' frame, so the map showed through the list.
    <Fact>
    Public Sub QuestLogSheetLiesBesideTheCharacterSheetAtTheHigherResolution()
        Const Flags As Reflection.BindingFlags = Reflection.BindingFlags.NonPublic Or Reflection.BindingFlags.Static
        ' The panels' sheets load once a run, at its resolution; CharScr is the loaded flag.
        Dim Loaded As Reflection.FieldInfo = GetType(GameMenus).GetField("CharScr", Flags)
        ' Clearing CharScr before and after makes the sheets load at this test's 640 resolution,
        ' and makes the next test reload them at its own.
        Loaded.SetValue(Nothing, Nothing)
        Try
            NewGame(0, "Tester", 640)
            Assert.Equal(Of Byte)(2, Form.ResType)
            TapAt(CharBtnX, LowBtnY)
            Dim Sheet As Bitmap = CType(GetType(GameMenus).GetField("QuestScr", Flags).GetValue(Nothing), Bitmap)
            Dim y As Integer = Sheet.Height - 5
            ' A pixel 5 units inside the sheet near its bottom must match the frame pixel 5 units
            ' right of the frame's middle, so the sheet starts at half the frame width.
            Assert.Equal(Sheet.GetPixel(5, y), Frame().GetPixel(Frame().Width \ 2 + 5, y))
        Finally
            Loaded.SetValue(Nothing, Nothing)
        End Try
    End Sub

    <Fact>
    Public Sub QuestLogTapAboveTheFirstRowDoesNothing()
        OpenQuestLog("Water=2")
        ' y 6 lies above row 0's band, which starts at 25, so no talk starts (PerTalk stays -1)
        ' and the log stays open.
        TapAt(Panel + 80, 6)
        Assert.Equal(-1, CInt(PerTalk))
        Assert.Equal(Of Byte)(2, GameVars.WaterQuest)
        Assert.False(MainTimer.Enabled)
    End Sub

    <Fact>
    Public Sub EnterTogglesSwingingInPlace()
        NewGame(0)
        PlaceHero(28, 6)
        TapCell(29, 6)
        TickUntilStill()
        ' The step from (28, 6) onto (29, 6) must take the hero to level 1 before the rest of the
        ' test runs.
        Assert.Equal(Of Byte)(1, GameVars.LevelNo)
        Dim h As Point = Hero(), n As Point = h
        For Each d As Point In {New Point(1, 0), New Point(0, 1), New Point(-1, 0), New Point(0, -1)}
            ' Looks for a walkable CellBg 1 neighbour. If none is found, n stays h and the next
            ' assert fails.
            If DiabChar.WalkCell(h.X + d.X, h.Y + d.Y) AndAlso Map.GetMapSquare(h.X + d.X, h.Y + d.Y).CellBg = 1 Then n = New Point(h.X + d.X, h.Y + d.Y) : Exit For
        Next
        Assert.NotEqual(h, n)
        Press(Keys.Enter)
        Assert.True(Form.SwingOnly)
        TapCell(n.X, n.Y)
        Tick(60)
        ' With swing-only on, tapping the neighbour leaves the hero in place for 60 ticks with
        ' CharAction at 3. After Enter turns it off, the same tap walks there.
        Assert.Equal(h, Hero())
        Assert.Equal(Of Byte)(3, CharAction)
        Press(Keys.Enter)
        Assert.False(Form.SwingOnly)
        TapCell(n.X, n.Y)
        TickUntilStill()
        Assert.Equal(n, Hero())
    End Sub
End Class
