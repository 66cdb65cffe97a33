' Runs the main game screen: Load_Main loads the bottom-panel and level-up images once, then
' StartMainTimer builds a fresh timer whose tick handler is the town one when LevelNo is 0 and the
' dungeon one otherwise. Each tick steps the character animation state machine held in CharAction,
' CharActCounter and TimerTick, firing attacks, spells or cell moves at set frames. It then asks
' the monster and projectile updates whether anything changed. DrawMain layers the frame, adds the
' level-up button and DrawDurabilityIcons' warnings, then calls DrawToScreen; both drawing methods
' read MainBottom and LevelUp, so Load_Main must run first.
Namespace PDiablo
Partial Public Module DiaMain

    ''' <summary>
    ''' Replaced on every StartMainTimer call; the partial redraws in both tick handlers are skipped
    ''' while this timer is not Enabled.
    ''' </summary>
    Public MainTimer As New Timer
    Public CharActCounter As Byte = 0     '0-number of pics in list of character action
    Public TalkAction As Byte = 0         '0-displaying needed cell of talking animation, then 1-displaying needed char advise; 2-waiting for close
    Public TalkCounter As Short = 0       'in 1/4 second during current phase of talking animation
    Public PerTalk As SByte = -1             '-1-no NPC talking now, >0 = -GelID of talking NPC
    Public TalkStrArr As New List(Of String)
    ''' <summary>
    ''' Only read in this module; while True every dungeon tick does the full type 1 redraw instead
    ''' of a partial one.
    ''' </summary>
    Public ObjRedraw As Boolean = False
    Private TalkString As Byte = 0        'number of current talk string
    ''' <summary>
    ''' Set during a tick and cleared after a draw; they decide which redraw the tick ends with.
    ''' </summary>
    Private CharRedraw, MonRedraw, RangedRedraw As Boolean
    Private MainBottom, HBulbTop, MBulbTop, HBulbEmpty, MBulbEmpty, LevelUp As Image
    ''' <summary>
    ''' Milliseconds gathered since the last frame step, shared by both tick handlers; each step
    ''' resets it to 0 once it reaches the current action's speed threshold.
    ''' </summary>
    Private TimerTick As Byte

    ''' <summary>
    ''' Images load only on the first call, when MainBottom is still Nothing; later calls just reset
    ''' the character to standing and restart the timer.
    ''' </summary>
    Public Sub Load_Main()
        If MainBottom Is Nothing Then
            MainBottom = DiabGetImage("Main\ScrMain.gif")
            HBulbTop = DiabGetImage("Main\BulbTop0.bmp")
            MBulbTop = DiabGetImage("Main\BulbTop1.bmp")
            HBulbEmpty = DiabGetImage("Main\bulbs0.gif")
            MBulbEmpty = DiabGetImage("Main\bulbs1.gif")
            LevelUp = PicScale(1.1, DiabGetImage("Main\LvlButton.gif"))
        End If
        CharAction = 1
        StartMainTimer()
    End Sub

    Public Sub StartMainTimer()
        ' Disposing the old timer stops its handler from firing, and building a new one means
        ' AddHandler never stacks a second handler on the same timer.
        MainTimer.Dispose()
        MainTimer = Nothing
        MainTimer = New Timer
        MainTimer.Interval = Diablo.TimerInt
        ' Level 0 gets the town handler, which knows only walking and standing.
        If GameVars.LevelNo = 0 Then
            AddHandler MainTimer.Tick, AddressOf OnTownTimer
        Else
            AddHandler MainTimer.Tick, AddressOf OnMainTimer
        End If
        MainTimer.Enabled = True
    End Sub

    '===================Dungeon===================
    Public Sub OnMainTimer(ByVal source As Object, ByVal e As EventArgs)
        'OnMainTimer for Dungeon Main Pic. Defines move of objects (character, monsters)
        If CharAction = 3 Then
            ' Attack frames advance each time TimerTick reaches CharAttSpeed. With CAttFrames 16
            ' and FrameSkip 2, the limit is 7.5, so the counter wraps on reaching 8, and the hit
            ' lands at CInt(16/3)*2/2 = 5. CharAction stays 3, so the attack repeats until
            ' something else changes it.
            If TimerTick >= CharVar.CharAttSpeed Then
                TimerTick = 0
                CharActCounter = CharActCounter + 1
                ' Byte counter compared against a Double; a non-whole limit means wrapping at the
                ' next whole number above it.
                If CharActCounter > (CharVar.CAttFrames - 1) / Diablo.FrameSkip Then
                    CharActCounter = 0
                ElseIf CharActCounter = (CInt(CharVar.CAttFrames / 3) * 2) / Diablo.FrameSkip Then
                    AttackMonster()
                End If
                CharRedraw = True
            Else
                ' No frame step yet: add this tick's interval and keep the current frame.
                TimerTick = TimerTick + MainTimer.Interval
            End If
        ElseIf CharAction = 4 Then
            If TimerTick >= CharVar.CharAttSpeed Then
                TimerTick = 0
                CharActCounter = CharActCounter + 1
                ' Unlike the melee attack, a cast ends by returning to standing (1) after its last
                ' frame.
                If CharActCounter > (CharMagFrames - 1) / Diablo.FrameSkip Then
                    CharActCounter = 0
                    CharAction = 1
                ElseIf CharActCounter = (CInt(CharMagFrames / 3) * 2) / Diablo.FrameSkip Then
                    ' The release frame is two thirds through the cast; spells in this set resolve
                    ' through AttackMonster, every other spell through CastSpell.
                    If ActiveSpell = 1 Or ActiveSpell = 2 Or ActiveSpell = 3 Or
                        ActiveSpell = 6 Or ActiveSpell = 8 Or
                        ActiveSpell = 10 Or ActiveSpell = 12 Or ActiveSpell = 13 Or
                        ActiveSpell = 17 Or ActiveSpell = 18 Or ActiveSpell = 23 Or
                        ActiveSpell = 25 Or ActiveSpell = 26 Or ActiveSpell = 27 Or
                        ActiveSpell = 28 Then

                        AttackMonster()
                    Else
                        CastSpell()
                    End If
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        ElseIf CharAction = 2 Then 'character move
            If TimerTick >= CharVar.CharWalkSpeed Then
                TimerTick = 0
                CharActCounter = CharActCounter + 1
                ' The walk has 8 frames (0 to 7), divided by FrameSkip. At frame 4/FrameSkip
                ' ChangeCharCell moves the character to the next cell. At the wrap it stands again
                ' only if the destination is reached, otherwise another step cycle starts. With
                ' FrameSkip 2 the cell changes at 2 and wraps on 4.
                If CharActCounter > 7 / Diablo.FrameSkip Then
                    CharActCounter = 0
                    If GameVars.DestX = GameVars.CharX And GameVars.DestY = GameVars.CharY Then
                        CharAction = 1
                    End If
                ElseIf CharActCounter = 4 / Diablo.FrameSkip Then
                    ChangeCharCell()
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        ElseIf CharAction = 5 Then 'block
            If TimerTick >= CharVar.CharAttSpeed Then
                TimerTick = 0
                CharActCounter = CharActCounter + 1
                ' After the last block frame the character goes on to action 3, the attack loop.
                If CharActCounter > (CharVar.CBlockFrames - 1) / Diablo.FrameSkip Then
                    CharActCounter = 0
                    CharAction = 3
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        ElseIf CharAction = 6 Then 'hit
            If TimerTick >= CharVar.CharAttSpeed Then
                TimerTick = 0
                CharActCounter = CharActCounter + 1
                ' A hit reaction also ends by switching to action 3.
                If CharActCounter > (CharVar.CHitFrames - 1) / Diablo.FrameSkip Then
                    CharActCounter = 0
                    CharAction = 3
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        Else 'character stand
            ' Standing always steps every 60 ms, whatever the character's speeds.
            If TimerTick >= 60 Then
                TimerTick = 0
                CharActCounter = CharActCounter + 1
                If CharActCounter > (CharVar.CStandFrames - 1) / Diablo.FrameSkip Then
                    CharActCounter = 0
                Else
                    ' A new destination is checked only on a frame that did not wrap, so a move
                    ' ordered right at the wrap starts one frame later.
                    If GameVars.DestX <> GameVars.CharX Or GameVars.DestY <> GameVars.CharY Then
                        CharActCounter = 0
                        CharAction = 2
                    End If
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        End If
        ' Monsters and projectiles update on every tick, whatever the character's own frame
        ' timing.
        MonRedraw = MonTimerUpdate()
        RangedRedraw = MoveRanged() 'need to set new position in Update
        UpdateContainer()
        ' Order of priority: full redraw, then partial when the character or monsters changed,
        ' then projectiles alone. Only the full redraw ignores whether the timer is enabled.
        If ObjRedraw Then 'redraw large objects
            DrawMain(1)
            CharRedraw = False
        ElseIf (CharRedraw Or MonRedraw) And MainTimer.Enabled Then
            DrawMain(2)
            CharRedraw = False
        ElseIf RangedRedraw And MainTimer.Enabled Then
            DrawRanged()
        End If
        'Should wait for new char and/or monster cell before redraw
    End Sub

    '===================Town===================
    Public Sub OnTownTimer(ByVal source As Object, ByVal e As EventArgs)
        'OnMainTimer for Town Main Pic. Defines move of objects (character, monsters)
        If CharAction = 2 Then 'character move
            ' Same walk timing as in the dungeon: cell change at 4/FrameSkip, stop at the wrap if
            ' the destination is reached.
            If TimerTick >= CharVar.CharWalkSpeed Then
                TimerTick = 0
                CharActCounter = CharActCounter + 1
                If CharActCounter > 7 / Diablo.FrameSkip Then
                    CharActCounter = 0
                    If GameVars.DestX = GameVars.CharX And GameVars.DestY = GameVars.CharY Then CharAction = 1 'stop moving
                ElseIf CharActCounter = 4 / Diablo.FrameSkip Then
                    ChangeCharCell()
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        ElseIf CharAction = 1 Then 'character stand
            If TimerTick >= 60 Then
                TimerTick = 0
                CharActCounter = CharActCounter + 1
                If CharActCounter > (CharVar.CStandFrames - 1) / Diablo.FrameSkip Then
                    CharActCounter = 0
                Else
                    If GameVars.DestX <> GameVars.CharX Or GameVars.DestY <> GameVars.CharY Then
                        CharActCounter = 0
                        CharAction = 2
                    End If
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        Else
            ' Any other action does not animate in town, so only monster changes can cause a
            ' redraw.
            CharRedraw = False
        End If
        ' TownTimerUpdate returns whether town figures changed.
        MonRedraw = TownTimerUpdate()
        'Should wait for new char and/or monster cell before redraw
        If (CharRedraw Or MonRedraw) And MainTimer.Enabled Then DrawMain(2) : CharRedraw = False
    End Sub

    '===================Drawing===================
    Public Sub DrawMain(ByVal Type As Byte) 'Draw Main Pic
        ' Layers draw back to front: map background, then character, monsters and projectiles,
        ' talk box, bottom panel. Type 1 also draws MainTop and rebuilds the monster screen list
        ' before drawing monsters.
        If Type = 1 Then 'In Dungeon: Redraw all cells
            DrawMapBackGround(1)
            DiabDrawImage(MainTop, 0, 0) 'in MapTop OnNewLevel
            DrawChar()
            LoadMonScrList()
            DrawMonsters()
            DrawRanged()
            If PerTalk <> -1 Then DrawTalkBox()
            DrawMainBottom(True)
        ElseIf Type = 2 Then 'In Dungeon: Redraw only characters and M0mnsters cells
            DrawMapBackGround(0)
            DrawChar()
            DrawMonsters()
            DrawRanged()
            If PerTalk <> -1 Then DrawTalkBox()
            DrawMainBottom(False)
        ElseIf Type = 3 Then
            DrawMapBackGround(0)
            DrawChar()
            DrawMonsters()
            DrawRanged()
            UpdateTopScreenRed()
            DrawMainBottom(True)
        End If
        'Have a Level-Up Opportunity, but in coordinates for HighRes modification
        If CharVar.DisbPoints > 0 Then DiabDrawImage(LevelUp, CShort((MainBottom.Width - LevelUp.Width) / Diablo.ResType - 10), 15)

        ' Icons and the level-up button go on after the bottom panel so they sit on top, before
        ' the frame reaches the screen.
        DrawDurabilityIcons()
        DrawToScreen()
    End Sub

    ''' <summary>
    ''' Draws one column at x = MainBottom.Width - icon width - 10, starting at y = 15 +
    ''' LevelUp.Height, even when the button is hidden. The rows are: second hand, first hand, body,
    ''' head, each one icon height lower. Durability up to 3 uses icons 0 to 7, and 4 to 6 uses the
    ''' matching icon 8 higher. A slot index of 0 means nothing is equipped.
    ''' </summary>
    Public Sub DrawDurabilityIcons()
        If CharVar.ItHand2 > 0 Then
            If Items.ItemList(CharVar.ItHand2).CurrDurability <= 3 Then
                ' The source rectangle always takes DurIcons(0)'s size, so every icon is drawn at
                ' that size.
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(0), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height))
            ElseIf Items.ItemList(CharVar.ItHand2).CurrDurability <= 6 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(8), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height))
            End If
        End If
        If CharVar.ItHand1 > 0 Then
            If Items.ItemList(CharVar.ItHand1).CurrDurability <= 3 Then
                ' The first-hand icon depends on the weapon picture name; a weapon not in these
                ' five gets no warning icon.
                If Items.FindItType(CharVar.ItHand1).GrPicNo = "Sw012.gif" Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(1), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height))
                ElseIf Items.FindItType(CharVar.ItHand1).GrPicNo = "Ma012.gif" Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(4), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height))
                ElseIf Items.FindItType(CharVar.ItHand1).GrPicNo = "Ax012.gif" Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(5), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height))
                ElseIf Items.FindItType(CharVar.ItHand1).GrPicNo = "Bo012.gif" Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(6), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height))
                ElseIf Items.FindItType(CharVar.ItHand1).GrPicNo = "St012.gif" Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(7), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height))
                End If
            ElseIf Items.ItemList(CharVar.ItHand1).CurrDurability <= 6 Then
                If Items.FindItType(CharVar.ItHand1).GrPicNo = "Sw012.gif" Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(9), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height))
                ElseIf Items.FindItType(CharVar.ItHand1).GrPicNo = "Ma012.gif" Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(12), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height))
                ElseIf Items.FindItType(CharVar.ItHand1).GrPicNo = "Ax012.gif" Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(13), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height))
                ElseIf Items.FindItType(CharVar.ItHand1).GrPicNo = "Bo012.gif" Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(14), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height))
                ElseIf Items.FindItType(CharVar.ItHand1).GrPicNo = "St012.gif" Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(15), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height))
                End If
            End If
        End If
        ' Body armour uses icons 2 and 10 in the third row.
        If CharVar.ItBody > 0 Then
            If Items.ItemList(CharVar.ItBody).CurrDurability <= 3 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(2), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height * 2))
            ElseIf Items.ItemList(CharVar.ItBody).CurrDurability <= 6 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(10), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height * 2))
            End If
        End If
        ' Head uses icons 3 and 11 in the fourth row.
        If CharVar.ItHead > 0 Then
            If Items.ItemList(CharVar.ItHead).CurrDurability <= 3 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(3), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height * 3))
            ElseIf Items.ItemList(CharVar.ItHead).CurrDurability <= 6 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, Items.DurIcons(0).Width, Items.DurIcons(0).Height), Items.DurIcons(11), CShort(MainBottom.Width - (Items.DurIcons(0).Width) - 10), CShort(15 + LevelUp.Height + Items.DurIcons(0).Height * 3))
            End If
        End If
    End Sub
End Module
End Namespace
