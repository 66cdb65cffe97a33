' Turns mouse clicks on the play area into character actions, for dungeon levels through MainClick
' and for the town through TownClick. Both start by converting the pixel position to a
' screen-relative cell with ClickCell, then add ScrLhsX/ScrTopY to reach absolute MapList
' coordinates. They share state through GameVars, PerTalk, TalkAction, CharAction and
' CharActCounter. PerTalk decides whether a click opens or continues a conversation through
' TalkClick or acts on the map. GharbadClick, OgdenClick and ZharClick are called only from
' MainClick; each returns False once it has started a talk, which tells MainClick to stop.
Namespace PDiablo
Partial Public Module DiaMain
    ''' <summary>
    ''' Shared game state: scroll origin, character and destination cells, level number and quest
    ''' stages, read and written by every click handler here.
    ''' </summary>
    Public GameVars As GameInfo

    'CLICK CONTROLS--------------------------------------------
    Public Sub MainClick(ByVal x As Short, ByVal y As Short)
        'handles cell clicked on main
        Dim CellIsAdjacent As Boolean
        Dim Temp As CellLoc
        Dim InvResult As Boolean

        ' Temp is relative to the visible screen, so every map lookup below adds ScrLhsX/ScrTopY.
        ' DestX/DestY are kept in the same screen-relative form.
        Temp = ClickCell(x, y)

        'Special NPC clicks go here
        'Gharbad is a prat
        Select Case GameVars.LevelNo
            Case 33
                If PerTalk > 0 Then
                    TalkClick(x, y)
                    Exit Sub
                End If

                ' The helpers have no declared return type, so CBool turns their result into a
                ' Boolean. False means a talk was started and this click is used up.
                If Not CBool(GharbadClick(Temp.x, Temp.y)) Then Exit Sub
            Case 34
                If PerTalk > 0 Then
                    TalkClick(x, y)
                    Exit Sub
                End If

                If Not CBool(OgdenClick(Temp.x, Temp.y)) Then Exit Sub
            ' Levels 35 to 37 have no NPC helper; their talks are started from objects further
            ' down.
            Case 35, 36, 37
                If PerTalk > 0 Then
                    TalkClick(x, y)
                    Exit Sub
                End If
            Case 38
                If PerTalk > 0 Then
                    TalkClick(x, y)
                    Exit Sub
                End If

                If Not CBool(ZharClick(Temp.x, Temp.y)) Then Exit Sub
        End Select

        ' The clicked cell becomes the walk target before the facing is worked out. Branches that
        ' must not move the character set it back to CharX/CharY.
        GameVars.DestX = Temp.x
        GameVars.DestY = Temp.y
        GameVars.Facing = GetMoveDir()

        ' Reads in this block come from the With target, while every change is written straight
        ' into MapList at the absolute index.
        With GetMapSquare(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y)
            'determines whether or not cell is adjacent to character
            CellIsAdjacent = IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y)

            ' SpellOnly casts at the clicked point whatever the cell holds. RangedX/RangedY keep
            ' the raw pixel position, not the cell.
            If Diablo.SpellOnly Then
                GameVars.RangedX = x
                GameVars.RangedY = y
                GameVars.Facing = GetAttDir()
                WriteMonsterInfo(GameVars.ScrLhsX + GameVars.DestX, GameVars.ScrTopY + GameVars.DestY)
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
                ' Entering action 4 starts the counter at 0. Repeating it restarts the counter
                ' only while it is under 6 / FrameSkip. With FrameSkip 2 the limit is 3, so a
                ' counter of 2 restarts and a counter of 4 keeps running.
                If CharAction <> 4 Then
                    CharAction = 4
                    CharActCounter = 0
                ElseIf CharActCounter < 6 / Diablo.FrameSkip Then
                    CharActCounter = 0
                End If
            ' A monster cell, or SwingOnly, attacks only when the character is ranged or the cell
            ' is adjacent. Otherwise no action is started here, though DestX/DestY still hold the
            ' clicked cell.
            ElseIf .HasMonster Or Diablo.SwingOnly Then
                If CharVar.IsRanged Or CellIsAdjacent Then
                    GameVars.RangedX = x
                    GameVars.RangedY = y
                    GameVars.Facing = GetAttDir()
                    WriteMonsterInfo(GameVars.ScrLhsX + GameVars.DestX, GameVars.ScrTopY + GameVars.DestY)
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    ' Uses the same counter rule as the spell branch, for attack action 3.
                    If CharAction <> 3 Then
                        CharActCounter = 0
                        CharAction = 3
                    ElseIf CharActCounter < 6 / Diablo.FrameSkip Then
                        CharActCounter = 0
                    End If
                End If
            Else
                ' Every object branch below needs an adjacent cell. The treasure is cleared only
                ' when AddToInv succeeds, but the destination is reset in both cases so the
                ' character does not walk onto it.
                If .Treasure <> 0 And CellIsAdjacent = True Then
                    InvResult = AddToInv(GetMapSquare(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).Treasure)
                    If InvResult = True Then
                        MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).Treasure = 0
                        DrawMain(1)
                    End If
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                ' CellBg 5 opens a door and CellBg 6 closes one. The map is redrawn after the
                ' change.
                ElseIf .CellBg = 5 And CellIsAdjacent = True Then
                    SoundPlay("obj\dooropen.wav")
                    OpenDoor(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y)
                    DrawMain(1)
                ElseIf .CellBg = 6 And CellIsAdjacent = True Then
                    SoundPlay("obj\doorclos.wav")
                    CloseDoor(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y)
                    DrawMain(1)
                ' On levels up to 4 the container becomes object 13 and drops an item built at
                ' level 2 * LevelNo, so level 3 asks for level 6. Deeper levels turn the cell into
                ' background 13 instead.
                ElseIf .CellBg = 11 And CellIsAdjacent = True Then
                    If GameVars.LevelNo <= 4 Then
                        SoundPlay("obj\sarc.wav")
                        MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject = 13
                        GameVars.DestX = GameVars.CharX
                        GameVars.DestY = GameVars.CharY
                        AddTreasure(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y, GenerateContainerItem(2 * GameVars.LevelNo, "Sarc", GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y))
                    Else
                        SoundPlay("Zombie\D1.wav")
                        ' CellBg is changed before GetMapBackGroundString is called, so the
                        ' picture is worked out for the new background. ObjRedraw is then set.
                        MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).CellBg = 13
                        MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).PicNo = GetMapBackGroundString(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y)
                        ObjRedraw = True
                        GameVars.DestX = GameVars.CharX
                        GameVars.DestY = GameVars.CharY
                        AddTreasure(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y, GenerateContainerItem(2 * GameVars.LevelNo, "Body", GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y))
                    End If
                    DrawMain(1)
                ElseIf (.HasObject = 1 Or .HasObject = 3 Or .HasObject = 5) And CellIsAdjacent = True Then
                    SoundPlay("obj\chest.wav")
                    MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject = MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject + 1
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    ' A new Random is created on every chest click.
                    Dim ChanceGen As New Random
                    Dim ChestItemCount As Byte
                    Dim ChanceNo As Short
                    Dim i As Byte

                    ' Level 37 chests give exactly one item from GenerateMonItem(10, True) instead
                    ' of the rolled count.
                    If GameVars.LevelNo = 37 Then
                        AddTreasure(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y, GenerateMonItem(10, True))
                    Else
                        ' Next(1, 1001) excludes its upper bound, so ChanceNo runs from 1 to 1000.
                        ChanceNo = ChanceGen.Next(1, 1001)
                        ChestItemCount = GetChestItemCount(ChanceNo, GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y)
                        ' The loop runs from 0 to ChestItemCount inclusive. A count of 0 still
                        ' gives one item, and a count of 2 gives three.
                        For i = 0 To ChestItemCount
                            AddTreasure(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y, GenerateContainerItem(GameVars.LevelNo, "Chest", GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y))
                        Next
                    End If
                    DrawMain(1)
                ElseIf (.HasObject = 7 Or .HasObject = 9) And CellIsAdjacent = True Then
                    SoundPlay("inv\flipbook.wav")
                    MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject = MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject + 1
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    AddTreasure(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y, GenerateBookItem(GameVars.LevelNo, "Shelf"))
                    DrawMain(1)
                    ' ZharQuest 9 on level 38 makes ZharClick stop starting his talk, because it
                    ' needs ZharQuest below 9.
                    If GameVars.LevelNo = 38 Then GameVars.ZharQuest = 9
                ' Stand state 11 steps to 12 and gives one book.
                ElseIf .HasObject = 11 And CellIsAdjacent = True Then
                    SoundPlay("inv\flipscrl.wav")
                    MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject = MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject + 1
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    AddTreasure(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y, GenerateBookItem(GameVars.LevelNo, "Stand"))
                    DrawMain(1)
                ElseIf GameVars.LevelNo = 35 And .HasObject = 22 And CellIsAdjacent = True Then
                    MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject = MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject + 1
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    DrawMain(1)
                    PerTalk = 14
                    TalkAction = 6
                    TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                ElseIf GameVars.LevelNo = 35 And (.HasObject = 19 Or .HasObject = 20) And InInv("Blood Stone") And CellIsAdjacent = True Then
                    MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject = MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject + 1
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    RemoveFromInvType("Blood Stone")

                    ' The object at absolute (14,19) clears two cells in row 18 to CellBg 1 with
                    ' picture "0".
                    If GameVars.ScrLhsX + Temp.x = 14 And GameVars.ScrTopY + Temp.y = 19 Then
                        MapList(14, 18).CellBg = 1
                        MapList(14, 18).PicNo = "0"
                        MapList(15, 18).CellBg = 1
                        MapList(15, 18).PicNo = "0"
                    ElseIf MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject = 21 Then
                        MapList(15, 11).CellBg = 1
                        MapList(15, 11).PicNo = "0"
                        MapList(16, 11).CellBg = 1
                        MapList(16, 11).PicNo = "0"
                        MapList(14, 11).CellBg = 1
                        MapList(14, 11).PicNo = "0"
                    End If
                    DrawMain(1)
                ElseIf GameVars.LevelNo = 36 And .HasObject = 22 And CellIsAdjacent Then
                    MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject = MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject + 1
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    DrawMain(1)
                    PerTalk = 15
                    TalkAction = 6
                    TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                ElseIf GameVars.LevelNo = 37 And .HasObject = 22 And CellIsAdjacent = True Then
                    MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject = MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject + 1
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    DrawMain(1)
                    ' BoneQuest is set before the talk opens: stage 3 for the object at absolute
                    ' (15,28), stage 9 for any other.
                    If GameVars.ScrLhsX + Temp.x = 15 And GameVars.ScrTopY + Temp.y = 28 Then
                        GameVars.BoneQuest = 3
                    Else
                        GameVars.BoneQuest = 9
                    End If
                    PerTalk = 16
                    TalkAction = 6
                    TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                ElseIf GameVars.LevelNo = 37 And .HasObject = 24 And CellIsAdjacent = True Then
                    MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject = MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasObject + 1
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    If GameVars.ScrLhsX + Temp.x = 12 And GameVars.ScrTopY + Temp.y = 13 Then
                        MapList(10, 18).CellBg = 1
                        MapList(10, 18).PicNo = "0"
                    Else
                        MapList(20, 18).CellBg = 1
                        MapList(20, 18).PicNo = "0"
                    End If
                    ' Once both of those cells are CellBg 1, cells 14 to 16 in row 15 are cleared
                    ' too. The first object clears one cell and the second opens the middle.
                    If MapList(10, 18).CellBg = 1 And MapList(20, 18).CellBg = 1 Then
                        MapList(14, 15).CellBg = 1
                        MapList(14, 15).PicNo = "0"
                        MapList(15, 15).CellBg = 1
                        MapList(15, 15).PicNo = "0"
                        MapList(16, 15).CellBg = 1
                        MapList(16, 15).PicNo = "0"
                    End If
                    DrawMain(1)

                ' Starts walk action 2 with a fresh counter toward DestX/DestY.
                ElseIf .HasMonster = False Then
                    CharActCounter = 0
                    CharAction = 2
                End If
            End If
        End With
    End Sub

    ''' <summary>
    ''' Town version of MainClick: PerTalk -1 means free movement, and any other value, zero
    ''' included, sends the click to TalkClick.
    ''' </summary>
    Public Sub TownClick(ByVal x As Short, ByVal y As Short)
        'handles cell clicked on town main
        Dim Temp As CellLoc
        Dim InvResult As Boolean
        Dim CellX, Celly As Byte

        Temp = ClickCell(x, y)

        'sort out click based on Pertalk
        If PerTalk = -1 Then
            'move clicked
            GameVars.DestX = Temp.x
            GameVars.DestY = Temp.y
            GameVars.Facing = GetMoveDir()
            ' Townsfolk are found by fixed absolute cells and only answer when the click is
            ' adjacent. Each match resets the destination so the character stands still, then
            ' exits.
            If IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y) Then
                'cell clicked is adjacent to character
                'so handle click with a cell event
                CellX = GameVars.ScrLhsX + Temp.x
                Celly = GameVars.ScrTopY + Temp.y
                If CellX = 11 And Celly = 19 Then
                    'Leoric
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    ' Leoric opens talk 10 for quest stages 1 and 9, or for the Ogden stages that
                    ' hold. Otherwise only his greeting plays and PerTalk becomes 0, so the next
                    ' click goes to TalkClick.
                    If GameVars.LeoricQuest = 1 Or GameVars.LeoricQuest = 9 Then
                        PerTalk = 10
                        TalkAction = 6
                        TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                        Exit Sub
                    ElseIf (GameVars.OgdenQuest = 1 And GameVars.BeenChurch) Or (GameVars.OgdenQuest = 9 And InInv("Ogden's Sign")) Then
                        PerTalk = 10
                        TalkAction = 6
                        TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                        Exit Sub
                    Else
                        TownMeetSound(0)
                        PerTalk = 0
                        Exit Sub
                    End If
                ElseIf CellX = 11 And Celly = 14 Then
                    'warriv
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    TownMeetSound(1)
                    PerTalk = 1
                    Exit Sub
                ElseIf CellX = 11 And Celly = 23 Then
                    'Adria
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    ' Adria opens talk 13 for RockQuest 2, or for stage 9 with the Magic Rock.
                    ' Otherwise her PerTalk 2 menu opens.
                    If GameVars.RockQuest = 2 Or (GameVars.RockQuest = 9 And InInv("Magic Rock")) Then
                        PerTalk = 13
                        TalkAction = 6
                        TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                        Exit Sub
                    Else
                        TownMeetSound(2)
                        PerTalk = 2
                        Exit Sub
                    End If
                ElseIf CellX = 7 And Celly = 24 Then
                    'Griswold
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    TownMeetSound(3)
                    PerTalk = 3
                    Exit Sub
                ElseIf CellX = 5 And Celly = 20 Then
                    'Pepin
                    'heal up the char
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    ' Pepin refills HP and mana on every visit, before any talk or menu is chosen.
                    CharVar.CurrHP = CharVar.MaxHP
                    CharVar.CurrMana = CharVar.MaxMana
                    ' WaterQuest stages 1 and 9 take priority over the mushroom talk.
                    If GameVars.WaterQuest = 1 Or GameVars.WaterQuest = 9 Then
                        PerTalk = 9
                        TalkAction = 6
                        TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                        Exit Sub
                    ElseIf GameVars.MushroomQuest = 7 And InInv("Demon's Brain") Then
                        ' Only with the brain, which talk 18 takes; otherwise Pepin's menu opens.
                        PerTalk = 18
                        TalkAction = 6
                        TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                        Exit Sub
                    Else
                        TownMeetSound(4)
                        DrawMainBottom(True)
                        PerTalk = 4
                        Exit Sub
                    End If

                ElseIf CellX = 1 And Celly = 26 Then
                    'Olie
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    TownMeetSound(5)
                    PerTalk = 5
                    Exit Sub
                ElseIf CellX = 28 And Celly = 30 Then
                    'Cain
                    'heal up the char
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    ' Cain also refills HP and mana before choosing between talk 18 and his menu.
                    CharVar.CurrHP = CharVar.MaxHP
                    CharVar.CurrMana = CharVar.MaxMana
                    ' Each stage is talked through only with the item that talk 18 takes; without it
                    ' the talk has nothing to say and the menu would be out of reach.
                    If (GameVars.MushroomQuest = 2 And InInv("Fungal Tome")) Or (GameVars.MushroomQuest = 5 And InInv("Giant Mushroom")) Or (GameVars.MushroomQuest = 8 And InInv("Spectral Elixir")) Then
                        GameVars.DestX = GameVars.CharX
                        GameVars.DestY = GameVars.CharY
                        PerTalk = 18
                        TalkAction = 6
                        TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                        Exit Sub
                    Else
                        TownMeetSound(6)
                        DrawMainBottom(True)
                        PerTalk = 6
                        Exit Sub
                    End If
                ElseIf CellX = 18 And Celly = 2 Then
                    'Farnham
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    TownMeetSound(7)
                    PerTalk = 7
                    Exit Sub

                ElseIf GameVars.ButcherQuest = 1 And CellX = 27 And Celly = 6 Then
                    'Butcher
                    GameVars.DestX = GameVars.CharX
                    GameVars.DestY = GameVars.CharY
                    PerTalk = 8
                    TalkAction = 6
                    TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                    GameVars.ButcherQuest = 2
                    Exit Sub
                End If
            End If
            'not a special towner
            If GetMapSquare(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).Treasure <> 0 And IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y) Then
                InvResult = AddToInv(GetMapSquare(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).Treasure)
                If InvResult Then
                    MapList(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).Treasure = 0
                    DrawMain(1)
                End If
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
            ElseIf GetMapSquare(GameVars.ScrLhsX + Temp.x, GameVars.ScrTopY + Temp.y).HasMonster = False Then
                CharActCounter = 0
                CharAction = 2
            End If
        Else
            'they clicked in a talk action switch 
            TalkClick(x, y)
        End If
    End Sub
    ''' <summary>
    ''' The click is compared with absolute cell (17,14) while GharbadQuest is below 10. On a match
    ''' it opens talk 11 and returns False so MainClick stops. Any other click returns True and
    ''' MainClick carries on.
    ''' </summary>
    Public Function GharbadClick(ByVal x As Short, ByVal y As Short)
        'handles click on Gharbad in his dungeon
        If GameVars.ScrLhsX + x = 17 And GameVars.ScrTopY + y = 14 And (GameVars.GharbadQuest < 10) Then
            'Kill the trap open, and lead him home
            PerTalk = 11
            TalkAction = 6
            TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Uses the same cell (17,14) as Gharbad but on Ogden's level, opening talk 12 while OgdenQuest
    ''' is below 9. It returns False when it has used the click.
    ''' </summary>
    Public Function OgdenClick(ByVal x As Short, ByVal y As Short)
        'handles click on Ogden in his dungeon
        If GameVars.ScrLhsX + x = 17 And GameVars.ScrTopY + y = 14 And (GameVars.OgdenQuest < 9) Then
            PerTalk = 12
            TalkAction = 6
            TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
            Return False
        End If
        Return True
    End Function
    ''' <summary>
    ''' Tests absolute cell (15,14) and opens talk 17 only while ZharQuest is below 9. Taking a
    ''' shelf book on level 38 sets ZharQuest to 9, which ends this talk.
    ''' </summary>
    Public Function ZharClick(ByVal x As Short, ByVal y As Short)
        'handles click on Zhar in his dungeon
        If GameVars.ScrLhsX + x = 15 And GameVars.ScrTopY + y = 14 And (GameVars.ZharQuest < 9) Then
            'Talk to zhar when he is a ghost
            PerTalk = 17
            TalkAction = 6
            TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
            Return False
        End If
        Return True
    End Function
End Module
End Namespace
