' Draws the bottom panel, with its life and mana bulbs, spell icon and quick-slot items; it also
' plays game sounds, moves the player between levels, rolls which quests a new game gets, and
' writes the game variables to a file. ExitLevel and ExitLevelPortal follow one sequence: stop
' MainTimer, save the map and monsters, change GameVars.LevelNo and the screen origin, load the
' new map, and put the character at screen cell (0, 5). They then load monsters, restart the timer
' and play the entry sound. SaveGameVars writes the quest flags that QuestGen sets, along with the
' position and map fields, as one comma-separated line.
Imports System.Math
Imports PDiablo.PDiablo.Items 'InvPics
Imports PDiablo.PDiablo.Map 'TileList

Namespace PDiablo
Partial Public Module DiaMain

#Region "Non-Specific Game Functions"

    'Draws the life bulb, mana bulb and main bottom and quick items
    Public Sub DrawMainBottom(ByVal RedrawMain As Boolean)
        ' TopRdy is the bulb height in rows at the current scale. As an SByte it holds at most
        ' 127, so 41 * ResType fits only for a scale of 1 to 3; Temp below has the same limit.
        Dim TopRdy As SByte
        Dim Temp As SByte
        Dim ItemNo As Short

        TopRdy = 41 * Diablo.ResType

        'Draws in the basic interface
        If RedrawMain Then
            ' The panel background is painted only on a full redraw. The bulbs and spell icon
            ' below are painted on every call, so they can update without repainting the panel.
            DiabDrawImage(MainBottom, 0, 175)
        End If

        ' An ActiveSpell of -1 means no spell is selected, and the spell slot is left as the panel
        ' drew it.
        If Magic.ActiveSpell <> -1 Then
            ' Cuts a one-pixel border from each side of the spell button picture, so only the
            ' inner icon, two pixels narrower and shorter, is placed in the slot.
            Dim SpellImage As Bitmap = GetPicSection(GameMenus.SpellBtns(Magic.Spells(Magic.ActiveSpell).SpellPic), 1, 1, CShort(GameMenus.SpellBtns(Magic.Spells(Magic.ActiveSpell).SpellPic).Width - 2), CShort(GameMenus.SpellBtns(Magic.Spells(Magic.ActiveSpell).SpellPic).Height - 2))
            DiabDrawImage(SpellImage, 288, 38 + (Map.MainTop.Height / Diablo.ResType - 1))
            ' The cut section is a separate bitmap made on each call, so it is disposed as soon as
            ' it is drawn.
            SpellImage.Dispose()

            If Diablo.SpellOnly Then
                ' A gold square of 29 * ResType pixels outlines the spell icon while SpellOnly is
                ' set.
                DrGr.DrawRectangle(Pens.Gold, 283, CInt(32 + (Map.MainTop.Height / Diablo.ResType)), 29 * Diablo.ResType, 29 * Diablo.ResType)
            End If
        End If

        'This sorts out the HP bulb

        'If your current HP is a higher
        'percentage of your max HP than
        'a empty tank was then draw
        'the red bulb etc
        ' The share is held between empty and full, so HP past death, or above a maximum that an
        ' item's bonus lowered, gives heights that fit the SByte.
        Dim HPShare As Double = If(CharVar.MaxHP > 0, Math.Min(1, Math.Max(0, CharVar.CurrHP / CharVar.MaxHP)), 0)
        ' Above the threshold, only the top rows are drawn from HBulbTop. At or below it, the
        ' drained part of the bulb is covered from the top with rows of the empty picture.
        If HPShare > (TopRdy - HBulbTop.Height) / TopRdy Then
            ' The threshold is the fill level of an empty top, (TopRdy - top height) / TopRdy. For
            ' example, with TopRdy 41 and a top 4 high it is 37/41, about 0.902. At full HP, 4 *
            ' ((1 - 0.902) * 10) is about 3.9, which rounds to 4 rows of the red top.
            Temp = CSByte(HBulbTop.Height * ((HPShare - ((TopRdy - HBulbTop.Height) / TopRdy)) * 10))

            ' The source rectangle takes the bottom Temp rows of the top picture and places them
            ' so they end at MainTop.Height. As the share grows, the red top therefore rises
            ' upward; zero rows draws nothing.
            If Temp <> 0 Then DrawOverlay(DrGr, New Rectangle(0, HBulbTop.Height - Temp, HBulbTop.Width, Temp), HBulbTop, 55, Map.MainTop.Height - Temp)
        Else
            'Find the whole led area
            Temp = CSByte(TopRdy - (TopRdy * HPShare) - HBulbTop.Height)
            'If the bulb isnt empty draw the empty bulb
            If Temp <> 0 Then
                ' Example with TopRdy 41, a top 4 high and HPShare 0.5: 41 - 20.5 - 4 = 16.5,
                ' which CSByte rounds to 16, so 16 rows of the empty picture are cut from its top.
                ' At HPShare 0 it is 37 rows.
                Dim Temp2 As Bitmap = GetPicSection(HBulbEmpty, 0, 0, CShort(HBulbEmpty.Width), Temp)
                ' The empty life bulb is drawn at x 48 from the panel's top edge at y 175, the
                ' same origin as the panel itself.
                DiabDrawImage(Temp2, 48, 175)
                Temp2.Dispose()
            End If
        End If

        'This sorts out the Mana bulb

        'If your current Mana is a higher
        'percentage of your max MP than
        'a empty tank was then draw
        'the red bulb etc
        Dim ManaShare As Double = If(CharVar.MaxMana > 0, Math.Min(1, Math.Max(0, CharVar.CurrMana / CharVar.MaxMana)), 0)
        ' The mana bulb follows the life bulb's rules, using MBulbTop and MBulbEmpty, with its top
        ' drawn at x 238 and the empty picture at x 232.
        If ManaShare > (TopRdy - MBulbTop.Height) / TopRdy Then
            ' This works the same way as the HP bulb.
            Temp = CSByte(MBulbTop.Height * ((ManaShare - ((TopRdy - MBulbTop.Height) / TopRdy)) * 10))

            If Temp <> 0 Then DrawOverlay(DrGr, New Rectangle(0, MBulbTop.Height - Temp, MBulbTop.Width, Temp), MBulbTop, 238, Map.MainTop.Height - Temp)
        Else
            'Find the whole led area
            Temp = CSByte(TopRdy - (TopRdy * ManaShare) - MBulbTop.Height)
            'If the bulb isnt empty draw the empty bulb
            If Temp <> 0 Then
                Dim Temp2 As Bitmap = GetPicSection(MBulbEmpty, 0, 0, CShort(MBulbEmpty.Width), Temp)
                DiabDrawImage(Temp2, 232, 175)
                Temp2.Dispose()
            End If
        End If

        ' Quick items are drawn only on a full redraw, on top of the freshly painted panel.
        If RedrawMain Then
            'Main Quick items
            'Makes sure that the player
            'has something in the selected
            '"quick slot" so its not drawing
            'nothing

            If CharVar.Quick1 Then
                ' A quick slot holding zero counts as empty. Any other value is passed to
                ' FindItPicNo to get that item's picture index in InvPics.
                ItemNo = FindItPicNo(CharVar.Quick1)
                ' The eight slots share one y position and step right about 14 or 15 pixels each,
                ' from x 102 to x 204. The whole picture is overlaid at its own size.
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(ItemNo).Width, InvPics(ItemNo).Height), InvPics(ItemNo), 102, CShort(3 + (Map.MainTop.Height / Diablo.ResType - 1)))
            End If

            If CharVar.Quick2 Then
                ItemNo = FindItPicNo(CharVar.Quick2)
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(ItemNo).Width, InvPics(ItemNo).Height), InvPics(ItemNo), 117, CShort(3 + (Map.MainTop.Height / Diablo.ResType - 1)))
            End If

            If CharVar.Quick3 Then
                ItemNo = FindItPicNo(CharVar.Quick3)
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(ItemNo).Width, InvPics(ItemNo).Height), InvPics(ItemNo), 131, CShort(3 + (Map.MainTop.Height / Diablo.ResType - 1)))
            End If

            If CharVar.Quick4 Then
                ItemNo = FindItPicNo(CharVar.Quick4)
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(ItemNo).Width, InvPics(ItemNo).Height), InvPics(ItemNo), 146, CShort(3 + (Map.MainTop.Height / Diablo.ResType - 1)))
            End If

            If CharVar.Quick5 Then
                ItemNo = FindItPicNo(CharVar.Quick5)
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(ItemNo).Width, InvPics(ItemNo).Height), InvPics(ItemNo), 160, CShort(3 + (Map.MainTop.Height / Diablo.ResType - 1)))
            End If

            If CharVar.Quick6 Then
                ItemNo = FindItPicNo(CharVar.Quick6)
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(ItemNo).Width, InvPics(ItemNo).Height), InvPics(ItemNo), 175, CShort(3 + (Map.MainTop.Height / Diablo.ResType - 1)))
            End If

            If CharVar.Quick7 Then
                ItemNo = FindItPicNo(CharVar.Quick7)
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(ItemNo).Width, InvPics(ItemNo).Height), InvPics(ItemNo), 189, CShort(3 + (Map.MainTop.Height / Diablo.ResType - 1)))
            End If

            If CharVar.Quick8 Then
                ItemNo = FindItPicNo(CharVar.Quick8)
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(ItemNo).Width, InvPics(ItemNo).Height), InvPics(ItemNo), 204, CShort(3 + (Map.MainTop.Height / Diablo.ResType - 1)))
            End If
        End If
    End Sub

    'Plays the nominated sound
    Public Sub SoundPlay(ByVal SoundLoc As String)
        ' SoundLoc is a path relative to the Sounds folder under MainLoc, written with
        ' backslashes. A new Sound object is built for each play.
        Dim TSnd As New Sound(Diablo.MainLoc & "Sounds\" & SoundLoc)
        TSnd.DiabPlaySnd()
    End Sub

    ''' <summary>
    ''' Maps a townsperson index from 0 to 7 to that person's greeting sound. Any other value plays
    ''' nothing.
    ''' </summary>
    Public Sub TownMeetSound(ByVal TownMember As Byte)
        Select Case TownMember
            Case 0 'Ogden
                SoundPlay("Town\Ogden\tavown36.wav")
            Case 1 'Gillian
                SoundPlay("Town\Gillian\bmaid31.wav")
            Case 2 'Griswold
                SoundPlay("Town\Griswald\bsmith44.wav")
            Case 3 'Cain
                SoundPlay("Town\Cain\storyt25.wav")
            Case 4 'Pepin
                SoundPlay("Town\Pepin\healer37.wav")
            Case 5 'Farnham
                SoundPlay("Town\Farnham\drunk27.wav")
            Case 6 'Adria
                SoundPlay("Town\Adria\witch38.wav")
            Case 7 'Wirt
                SoundPlay("Town\Wirt\pegboy32.wav")
        End Select
    End Sub

    ''' <summary>
    ''' ExitType 0 moves up a level, 1 moves down, 2 takes the staircase up from levels 2 to 8 into
    ''' levels 30 to 38, and 3 returns to town.
    ''' </summary>
    Public Sub ExitLevel(ByVal ExitType As Byte)
        'Save current information
        MainTimer.Enabled = False
        ' Stopping the timer first keeps game ticks from running while the map and monsters are
        ' saved and replaced. StartMainTimer at the end resumes them.
        Diablo.ShowProgBar(0)
        Map.SaveMap()
        Diablo.ShowProgBar(10)
        Monster.SaveMon()

        'Load everything for new map
        If ExitType = 0 Then
            'Do not need to find a exit
            If GameVars.LevelNo = 30 Then
                ' Levels 30 to 38 each lead back to a fixed level and are placed by its MapQExit
                ' point. With the character later set to screen cell (0, 5), an origin of exit X -
                ' 1, exit Y - 5 puts it one column left of the exit, on the exit's row.
                GameVars.LevelNo = 2
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                GameVars.ScrLhsX = GameVars.MapQExitX - 1
                GameVars.ScrTopY = GameVars.MapQExitY - 5
            ElseIf GameVars.LevelNo = 31 Then
                GameVars.LevelNo = 3
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                GameVars.ScrLhsX = GameVars.MapQExitX - 1
                GameVars.ScrTopY = GameVars.MapQExitY - 5
            ElseIf GameVars.LevelNo = 32 Then
                GameVars.LevelNo = 3
                Diablo.ShowProgBar(20)
                ' Unlike level 31, level 32 returns to level 3 with Load_Map(True), matching the
                ' True it was entered with.
                Map.Load_Map(True)
                GameVars.ScrLhsX = GameVars.MapQExitX - 1
                GameVars.ScrTopY = GameVars.MapQExitY - 5
            ElseIf (GameVars.LevelNo = 33) Or (GameVars.LevelNo = 34) Then
                GameVars.LevelNo = 4
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                GameVars.ScrLhsX = GameVars.MapQExitX - 1
                GameVars.ScrTopY = GameVars.MapQExitY - 5
            ElseIf GameVars.LevelNo = 35 Then
                GameVars.LevelNo = 5
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                GameVars.ScrLhsX = GameVars.MapQExitX - 1
                GameVars.ScrTopY = GameVars.MapQExitY - 5
            ElseIf GameVars.LevelNo = 36 Then
                GameVars.LevelNo = 7
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                GameVars.ScrLhsX = GameVars.MapQExitX - 1
                GameVars.ScrTopY = GameVars.MapQExitY - 5
            ElseIf GameVars.LevelNo = 37 Then
                GameVars.LevelNo = 6
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                GameVars.ScrLhsX = GameVars.MapQExitX - 1
                GameVars.ScrTopY = GameVars.MapQExitY - 5
            ElseIf GameVars.LevelNo = 38 Then
                GameVars.LevelNo = 8
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                GameVars.ScrLhsX = GameVars.MapQExitX - 1
                GameVars.ScrTopY = GameVars.MapQExitY - 5
            Else
                'Do not go finding exit simply load map
                GameVars.LevelNo -= 1
                Diablo.ShowProgBar(20)
                ' Levels 0, 4, 8 and 12 load with True, and so do the levels one below them (1, 5,
                ' 9, 13) in the move down.
                If (GameVars.LevelNo = 0) Or (GameVars.LevelNo = 4) Or (GameVars.LevelNo = 8) Or (GameVars.LevelNo = 12) Then 'Town/SKing
                    Map.Load_Map(True)
                Else
                    Map.Load_Map(False)
                End If
                'Move character position
                If GameVars.LevelNo = 0 Then
                    ' The town always starts from the fixed origin (28, 1), and its shop lists are
                    ' rebuilt on each arrival.
                    GameVars.ScrLhsX = 28
                    GameVars.ScrTopY = 1
                    Items.LoadShopLists()
                Else
                    'Set screen position
                    GameVars.ScrLhsX = GameVars.MapExitX - 1
                    ' On other levels the character arrives beside MapExit, which is placed the
                    ' same way as MapQExit above.
                    GameVars.ScrTopY = GameVars.MapExitY - 5
                End If
            End If
        ElseIf ExitType = 1 Then
            ' IsSC marks a move down from town through one of three fixed tiles. LevelNo is first
            ' set one below the target, so the shared increment reaches it.
            Dim IsSC As Boolean = False
            'Go to the next NON TOWN/PROLOGUE level
            If GameVars.LevelNo = 0 Then
                ' The character's map position is the screen origin plus its screen cell. Example:
                ' standing at (28, 18) sets LevelNo 4, which the increment makes 5; that level is
                ' loaded with True and the character is placed by MapQExit, not MapEntry.
                If (GameVars.ScrLhsX + GameVars.CharX = 28) And (GameVars.ScrTopY + GameVars.CharY = 18) Then
                    GameVars.LevelNo = 4
                    IsSC = True
                ElseIf (GameVars.ScrLhsX + GameVars.CharX = 12) And (GameVars.ScrTopY + GameVars.CharY = 2) Then
                    GameVars.LevelNo = 8
                    IsSC = True
                ElseIf (GameVars.ScrLhsX + GameVars.CharX = 1) And (GameVars.ScrTopY + GameVars.CharY = 15) Then
                    GameVars.LevelNo = 12
                    IsSC = True
                End If
            End If
            GameVars.LevelNo += 1
            Diablo.ShowProgBar(20)
            ' Levels 1, 5, 9 and 13 load with True, matching 0, 4, 8 and 12 in the move up.
            If (GameVars.LevelNo = 1) Or (GameVars.LevelNo = 5) Or (GameVars.LevelNo = 9) Or (GameVars.LevelNo = 13) Then
                Map.Load_Map(True)
            Else
                Map.Load_Map(False)
            End If
            If Not IsSC Then
                'Set screen position
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            Else
                GameVars.ScrLhsX = GameVars.MapQExitX - 1
                GameVars.ScrTopY = GameVars.MapQExitY - 5
            End If
        ElseIf ExitType = 2 Then
            'Go to the previous level (Staircase Up)
            If GameVars.LevelNo = 2 Then
                ' Each staircase up sends the character to a level from 30 to 38, placed by its
                ' MapEntry point. The move up maps each one back to the level it came from.
                GameVars.LevelNo = 30
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                'Set screen position
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            ElseIf GameVars.LevelNo = 3 Then
                ' Level 3 leads to level 31 when LeoricQuest is above zero, and to level 32,
                ' loaded with True, otherwise. Both lead back to level 3.
                If GameVars.LeoricQuest > 0 Then
                    GameVars.LevelNo = 31
                    Diablo.ShowProgBar(20)
                    Map.Load_Map(False)
                Else
                    GameVars.LevelNo = 32
                    Diablo.ShowProgBar(20)
                    Map.Load_Map(True)
                End If
                'Set screen position
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            ElseIf (GameVars.LevelNo = 4) Then
                ' Level 4 leads to level 33 or 34 depending on GharbadQuest. Both lead back to
                ' level 4.
                If GameVars.GharbadQuest > 0 Then
                    GameVars.LevelNo = 33
                    Diablo.ShowProgBar(20)
                    Map.Load_Map(False)
                Else
                    GameVars.LevelNo = 34
                    Diablo.ShowProgBar(20)
                    Map.Load_Map(True)
                End If
                'Set screen position
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            ElseIf GameVars.LevelNo = 5 Then
                GameVars.LevelNo = 35
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                'Set screen position
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            ElseIf GameVars.LevelNo = 6 Then
                ' Level 6 pairs with 37 and level 7 with 36, which matches the move up that sends
                ' 37 to 6 and 36 to 7.
                GameVars.LevelNo = 37
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                'Set screen position
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            ElseIf GameVars.LevelNo = 7 Then
                GameVars.LevelNo = 36
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                'Set screen position
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            ElseIf GameVars.LevelNo = 8 Then
                GameVars.LevelNo = 38
                Diablo.ShowProgBar(20)
                Map.Load_Map(False)
                'Set screen position
                GameVars.ScrLhsX = GameVars.MapEntryX - 1
                GameVars.ScrTopY = GameVars.MapEntryY - 5
            End If
        ElseIf ExitType = 3 Then
            'Exit normally
            Diablo.ShowProgBar(20)
            ' The town origin depends on which level is being left, so it is set while LevelNo
            ' still holds that level and before it becomes 0.
            If GameVars.LevelNo = 5 Then
                GameVars.ScrLhsX = 27
                GameVars.ScrTopY = 13
            ElseIf GameVars.LevelNo = 9 Then
                GameVars.ScrLhsX = 12
                GameVars.ScrTopY = -2
            ElseIf GameVars.LevelNo = 13 Then
                GameVars.ScrLhsX = 2
                GameVars.ScrTopY = 11
            End If
            Items.LoadShopLists()
            GameVars.LevelNo = 0
            Map.Load_Map(True)
        End If

        ' Both the screen cell and the walk destination are reset to (0, 5), so no walk target
        ' carries over from the old level. The origins chosen above are worked out from this cell.
        GameVars.CharX = 0
        GameVars.CharY = 5
        GameVars.DestX = 0
        GameVars.DestY = 5
        Diablo.ShowProgBar(50)
        Monster.LoadMon()
        Diablo.ShowProgBar(100)

        ' The timer restarts only after the new monsters are loaded.
        StartMainTimer()
        Map.MapEntrySound()
    End Sub

    ''' <summary>
    ''' A town portal works both ways. From a dungeon it records where the player stood and goes to
    ''' town; from town it returns to that recorded spot and clears it.
    ''' </summary>
    Public Sub ExitLevelPortal()
        'Save current information
        MainTimer.Enabled = False
        Diablo.ShowProgBar(0)
        Map.SaveMap()
        Diablo.ShowProgBar(10)
        Monster.SaveMon()

        If GameVars.LevelNo = 0 Then
            'Coming in from town
            Diablo.ShowProgBar(20)
            ' Using the origin TPortalX - 1, TPortalY - 5 with screen cell (0, 5) places the
            ' character one column left of the recorded portal tile.
            GameVars.LevelNo = GameVars.TPortalLvl
            GameVars.ScrLhsX = GameVars.TPortalX - 1
            GameVars.ScrTopY = GameVars.TPortalY - 5
            Map.Load_Map(True)
            ' This runs after Load_Map, so it clears the portal object on the newly loaded map.
            ' The portal fields are then zeroed.
            Map.MapList(GameVars.TPortalX, GameVars.TPortalY).HasObject = 0
            GameVars.TPortalX = 0
            GameVars.TPortalY = 0
            GameVars.TPortalLvl = 0
        Else
            ' The character's map position and level are recorded before LevelNo is set to 0,
            ' since they are needed for the trip back.
            GameVars.TPortalX = GameVars.ScrLhsX + GameVars.CharX
            GameVars.TPortalY = GameVars.ScrTopY + GameVars.CharY
            GameVars.TPortalLvl = GameVars.LevelNo
            GameVars.LevelNo = 0
            Diablo.ShowProgBar(20)
            'Shift screen to position of portal to town
            GameVars.ScrLhsX = CSByte(22)
            GameVars.ScrTopY = CSByte(17)
            Map.Load_Map(True)
            Items.LoadShopLists()
        End If

        GameVars.CharX = 0
        GameVars.CharY = 5
        GameVars.DestX = 0
        GameVars.DestY = 5
        Diablo.ShowProgBar(50)
        Monster.LoadMon()
        Diablo.ShowProgBar(100)
        StartMainTimer()
        Map.MapEntrySound()
    End Sub

    Public Sub QuestGen()
        ' A new Random is created on each call, seeded from the clock.
        Dim K As New Random
        Dim J As Short

        'LeoricQuest/WaterQuest
        If K.Next(1, 101) >= 50 Then
            GameVars.LeoricQuest = 1
            GameVars.WaterQuest = 0
        Else
            GameVars.LeoricQuest = 0
            GameVars.WaterQuest = 1
        End If
        'ButcherQuest
        J = K.Next(1, 1001)
        ' J runs from 1 to 1000 here, so each branch has 500 values. ButcherQuest is set either
        ' way, along with exactly one of GharbadQuest and OgdenQuest.
        If J <= 500 Then
            GameVars.ButcherQuest = 1
            GameVars.GharbadQuest = 1
            GameVars.OgdenQuest = 0
        Else
            GameVars.ButcherQuest = 1
            GameVars.GharbadQuest = 0
            GameVars.OgdenQuest = 1
        End If
        'Rock Quest
        J = K.Next(1, 1000)
        ' Next(1, 1000) returns 1 to 999, so the three branches cover 334, 333 and 332 values.
        ' Each branch turns on two of the three quests.
        If J <= 334 Then
            GameVars.RockQuest = 1
            GameVars.ValorQuest = 1
            GameVars.BlindQuest = 0
        ElseIf J <= 667 Then
            GameVars.RockQuest = 1
            GameVars.ValorQuest = 0
            GameVars.BlindQuest = 1
        Else
            GameVars.RockQuest = 0
            GameVars.ValorQuest = 1
            GameVars.BlindQuest = 1
        End If
        'AnvilQuest
        J = K.Next(1, 1000)
        ' This split works the same way as the one above, for ZharQuest, MushroomQuest and
        ' AnvilQuest.
        If J <= 334 Then
            GameVars.ZharQuest = 1
            GameVars.MushroomQuest = 1
            GameVars.AnvilQuest = 0
        ElseIf J <= 667 Then
            GameVars.ZharQuest = 1
            GameVars.MushroomQuest = 0
            GameVars.AnvilQuest = 1
        Else
            GameVars.ZharQuest = 0
            GameVars.MushroomQuest = 1
            GameVars.AnvilQuest = 1
        End If
        'Warload & Lachdanan Quest
        If K.Next(1, 100) >= 50 Then
            ' Next(1, 100) returns 1 to 99, and 50 of those are 50 or more. Exactly one of
            ' WarlordQuest and LachdananQuest is set.
            GameVars.WarlordQuest = 1
            GameVars.LachdananQuest = 0
        Else
            GameVars.WarlordQuest = 0
            GameVars.LachdananQuest = 1
        End If

        ' These three quests are set in every game.
        GameVars.BoneQuest = 1
        GameVars.LazarusQuest = 1
        GameVars.DiabloQuest = 1

    End Sub

    Public Sub SaveGameVars()
        ' The False argument makes the writer replace any existing GV.dia rather than append to
        ' it.
        Dim TDiaFile As New IO.StreamWriter(Diablo.MainLoc & "GV.dia", False)
        Dim TWriteString As String

        ' The file has 49 fields in this fixed order, with no names, so the order is the file's
        ' format. Note that ButcherQuest and the portal fields sit between Map12No and Map13No.
        TWriteString = GameVars.LevelNo & ","
        TWriteString &= GameVars.ScrLhsX & ","
        TWriteString &= GameVars.ScrTopY & ","
        TWriteString &= GameVars.CharX & ","
        TWriteString &= GameVars.CharY & ","
        TWriteString &= GameVars.DestX & ","
        TWriteString &= GameVars.DestY & ","
        TWriteString &= GameVars.RangedX & ","
        TWriteString &= GameVars.RangedY & ","
        TWriteString &= GameVars.Facing & ","
        TWriteString &= GameVars.Map1No & ","
        TWriteString &= GameVars.Map2No & ","
        TWriteString &= GameVars.Map3No & ","
        TWriteString &= GameVars.Map4No & ","
        TWriteString &= GameVars.Map5No & ","
        TWriteString &= GameVars.Map6No & ","
        TWriteString &= GameVars.Map7No & ","
        TWriteString &= GameVars.Map8No & ","
        TWriteString &= GameVars.Map9No & ","
        TWriteString &= GameVars.Map10No & ","
        TWriteString &= GameVars.Map11No & ","
        TWriteString &= GameVars.Map12No & ","
        TWriteString &= GameVars.BeenChurch & ","
        TWriteString &= GameVars.BeenCatacomb & ","
        TWriteString &= GameVars.BeenCaves & ","
        TWriteString &= GameVars.BeenHell & ","
        TWriteString &= GameVars.ButcherQuest & ","
        TWriteString &= GameVars.TPortalX & ","
        TWriteString &= GameVars.TPortalY & ","
        TWriteString &= GameVars.TPortalLvl & ","
        TWriteString &= GameVars.Map13No & ","
        TWriteString &= GameVars.Map14No & ","
        TWriteString &= GameVars.Map15No & ","
        TWriteString &= GameVars.Map16No & ","
        TWriteString &= GameVars.GharbadQuest & ","
        TWriteString &= GameVars.OgdenQuest & ","
        TWriteString &= GameVars.LeoricQuest & ","
        TWriteString &= GameVars.WaterQuest & ","
        TWriteString &= GameVars.RockQuest & ","
        TWriteString &= GameVars.ValorQuest & ","
        TWriteString &= GameVars.BlindQuest & ","
        TWriteString &= GameVars.ZharQuest & ","
        TWriteString &= GameVars.MushroomQuest & ","
        TWriteString &= GameVars.AnvilQuest & ","
        TWriteString &= GameVars.WarlordQuest & ","
        TWriteString &= GameVars.LachdananQuest & ","
        TWriteString &= GameVars.BoneQuest & ","
        TWriteString &= GameVars.LazarusQuest & ","
        TWriteString &= GameVars.DiabloQuest
        ' Write, not WriteLine, is used, so the file is one line with no line ending after the
        ' last field.
        TDiaFile.Write(TWriteString)
        TDiaFile.Close()
    End Sub

#End Region

End Module
End Namespace
