''' <summary>
''' Runs the in-game screen. A timer steps the character's stand, walk, attack and cast animations
''' through a frame counter, lets monsters and projectiles update, and redraws the play area and the
''' bottom panel. Mouse clicks go from screen pixels to diamond-grid cells, and then become a walk
''' target, an attack, a spell, or an action on a nearby object or townsperson. GameVars holds the
''' level, position and progress state that all of these read and write, and it is saved to and
''' loaded from a comma-separated file. A level change saves the current map and monsters, loads the
''' next ones, places the view and restarts the timer so that the town or dungeon handler fits the
''' new level.
''' </summary>
Public Class Main
    ''' <summary>
    ''' StartMainTimer replaces this object on every start, so a reference kept elsewhere ends up
    ''' pointing at a disposed timer.
    ''' </summary>
    Public MainTimer As New Timer()
    ''' <summary>
    ''' Shared game state. CharX, CharY, DestX and DestY are relative to the view, since every map
    ''' lookup in this class adds ScrLhsX and ScrTopY to them.
    ''' </summary>
    Public GameVars As GameInfo
    ''' <summary>
    ''' SaveGameVars writes these fields in this order and LoadGameVars reads them in the same
    ''' order. MapEntryX to MapExitY are the exception and are never written to the file.
    ''' </summary>
    Public Structure GameInfo
        Public LevelNo As Byte
        Public ScrLhsX As SByte
        Public ScrTopY As SByte
        Public CharX As SByte
        Public CharY As SByte
        Public DestX As SByte
        Public DestY As SByte
        ''' <summary>
        ''' Pixel position of the last attack or spell click, not a cell.
        ''' </summary>
        Public RangedX As Short
        Public RangedY As Short
        Public Facing As Byte
        ''' <summary>
        ''' Map1No and Map2No form the numbered Map and Mon file names in SaveAllFiles, LoadAllFiles
        ''' and DeleteAllFiles.
        ''' </summary>
        Public Map1No As Byte
        Public Map2No As Byte
        Public Map3No As Byte
        Public Map4No As Byte
        Public Map5No As Byte
        Public Map6No As Byte
        Public Map7No As Byte
        Public Map8No As Byte
        Public Map9No As Byte
        Public Map10No As Byte
        Public Map11No As Byte
        Public Map12No As Byte
        Public BeenChurch As Boolean
        Public BeenCatacomb As Boolean
        Public BeenCaves As Boolean
        Public BeenHell As Boolean
        Public ButcherQuest As Boolean
        ''' <summary>
        ''' ExitLevel places the view from these: the entry point when going down, the exit point
        ''' when going up.
        ''' </summary>
        Public MapEntryX As Byte
        Public MapEntryY As Byte
        Public MapExitX As Byte
        Public MapExitY As Byte
    End Structure
    ''' <summary>
    ''' Frame index of the current CharAction. Each change of action in this class resets it to 0,
    ''' so a new animation starts at its first frame.
    ''' </summary>
    Public CharActCounter As Byte = 0
    ''' <summary>
    ''' While True, each dungeon tick does a full DrawMain(1) instead of a sprite redraw. Nothing in
    ''' this class clears it.
    ''' </summary>
    Public ObjRedraw As Boolean = False
    Dim MainBottom As Image, HBulbTop As Image, MBulbTop As Image, _
        HBulbEmpty As Image, MBulbEmpty As Image, _
        LevelUp As Image
    ''' <summary>
    ''' Milliseconds gathered since the last frame step, compared against the speed of the current
    ''' action.
    ''' </summary>
    Dim TimerTick As Byte
    ''' <summary>
    ''' A tick sets these to record what changed, and the same tick's drawing step reads them.
    ''' </summary>
    Dim CharRedraw As Boolean = False, MonRedraw As Boolean = False, RangedRedraw As Boolean = False
    ''' <summary>
    ''' Loads the panel images only on the first call and reuses them after that. It then sets
    ''' action 1, which both handlers treat as standing, and starts the timer.
    ''' </summary>
    Sub Load_Main()
        If MainBottom Is Nothing Then
            MainBottom = Diablo.Dr.DiabGetImage("Main\ScrMain.gif")
            HBulbTop = Diablo.Dr.DiabGetImage("Main\BulbTop0.bmp")
            MBulbTop = Diablo.Dr.DiabGetImage("Main\BulbTop1.bmp")
            HBulbEmpty = Diablo.Dr.DiabGetImage("Main\bulbs0.gif")
            MBulbEmpty = Diablo.Dr.DiabGetImage("Main\bulbs1.gif")
            ' The level-up button is scaled by 1.1 here, and DrawMain positions it from this
            ' scaled width.
            LevelUp = Diablo.Dr.PicScale(1.1, Diablo.Dr.DiabGetImage("Main\LvlButton.gif"))
        End If

        Diablo.Cr.CharAction = 1
        StartMainTimer()
    End Sub
    ''' <summary>
    ''' Builds a new timer instead of re-enabling the old one, so the previous level's handler goes
    ''' away with the disposed object. The handler is picked from LevelNo at the moment of the call:
    ''' level 0 gets OnTownTimer and any other level gets OnMainTimer. It must therefore be called
    ''' after LevelNo changes, as ExitLevel does.
    ''' </summary>
    Sub StartMainTimer()
        MainTimer.Dispose()

        MainTimer = Nothing
        MainTimer = New Timer()
        ' The handlers add MainTimer.Interval to TimerTick on each waiting tick, so this value is
        ' also the time step of every animation.
        MainTimer.Interval = Diablo.TimerInt
        If GameVars.LevelNo = 0 Then
            AddHandler MainTimer.Tick, AddressOf OnTownTimer
        Else
            AddHandler MainTimer.Tick, AddressOf OnMainTimer
        End If
        MainTimer.Enabled = True
    End Sub
    ''' <summary>
    ''' Dungeon tick. CharAction selects the branch: 3 attacks, 4 casts, 2 walks and any other value
    ''' stands. Each branch waits until TimerTick reaches the action's speed and then advances
    ''' CharActCounter by one. The stepping tick adds no time, so with a 20 ms interval and speed
    ''' 60, TimerTick goes 20, 40, 60 and the fourth tick steps the frame, giving one frame per 80
    ''' ms. After the character, monsters, projectiles and containers update, and then one kind of
    ''' redraw is chosen.
    ''' </summary>
    Sub OnMainTimer(ByVal source As Object, ByVal e As EventArgs)
        If Diablo.Cr.CharAction = 3 Then
            ' Attack frames advance at the character's attack speed.
            If TimerTick >= Diablo.Cr.CharVar.CharAttSpeed Then
                TimerTick = 0
                CharActCounter += 1
                ' The last frame index is the frame count less one, divided by FrameSkip. With 16
                ' frames and FrameSkip 2 the counter wraps once it passes 7.5, that is at 8. The
                ' action stays 3, so the swing repeats until a click or other code changes it.
                If CharActCounter > (Diablo.Cr.CharVar.CAttFrames - 1) / Diablo.FrameSkip Then
                    CharActCounter = 0
                ElseIf CharActCounter = CInt(Diablo.Cr.CharVar.CAttFrames / 3) * 2 / Diablo.FrameSkip Then
                    Diablo.Cr.AttackMonster()
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        ElseIf Diablo.Cr.CharAction = 4 Then
            ' Casting runs at the attack speed but uses the magic animation's frame count.
            If TimerTick >= Diablo.Cr.CharVar.CharAttSpeed Then
                TimerTick = 0
                CharActCounter += 1
                If CharActCounter > (Diablo.Ma.CharMagFrames - 1) / Diablo.FrameSkip Then
                    CharActCounter = 0
                    ' Unlike an attack, a cast ends after one cycle and the character goes back to
                    ' standing.
                    Diablo.Cr.CharAction = 1
                ElseIf CharActCounter = CInt(Diablo.Ma.CharMagFrames / 3) * 2 / Diablo.FrameSkip Then
                    ' The spell numbers listed here go through Cr.AttackMonster at the release
                    ' frame, and every other spell goes to Ma.CastSpell.
                    If Diablo.Ma.ActiveSpell = 1 Or Diablo.Ma.ActiveSpell = 2 Or Diablo.Ma.ActiveSpell = 3 Or Diablo.Ma.ActiveSpell = 6 Or Diablo.Ma.ActiveSpell = 8 Or Diablo.Ma.ActiveSpell = 9 Or Diablo.Ma.ActiveSpell = 10 Or Diablo.Ma.ActiveSpell = 11 Or Diablo.Ma.ActiveSpell = 12 Or Diablo.Ma.ActiveSpell = 13 Or Diablo.Ma.ActiveSpell = 17 Or Diablo.Ma.ActiveSpell = 18 Or Diablo.Ma.ActiveSpell = 23 Or Diablo.Ma.ActiveSpell = 25 Or Diablo.Ma.ActiveSpell = 26 Or Diablo.Ma.ActiveSpell = 27 Or Diablo.Ma.ActiveSpell = 28 Then
                        '1 = Firebolt, 2 = Healing, 3 = Telekenesis, 6 = Lightning, 8 = Lightwall, 9 = Nova, 10 = Inferno, 11 = Rage, 12 = ItIden, 13 = FireWall, 17 = StoneCurse, 18 =Infra, 23 = DoomSerp, 26 = Frenzy, 27 =FireRing, 28 = IceRing
                        Diablo.Cr.AttackMonster()
                    Else
                        Diablo.Ma.CastSpell()
                    End If
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If

        ElseIf Diablo.Cr.CharAction = 2 Then
            ' A walk step runs eight frames (0 to 7 at FrameSkip 1) at the character's walk speed.
            If TimerTick >= Diablo.Cr.CharVar.CharWalkSpeed Then
                TimerTick = 0
                CharActCounter += 1
                ' After the last frame the cycle restarts. The character stands only if
                ' ChangeCharCell has already brought it onto DestX/DestY; otherwise it walks
                ' another step.
                If CharActCounter > 7 / Diablo.FrameSkip Then
                    'End of walk animation
                    CharActCounter = 0
                    If GameVars.DestX = GameVars.CharX And GameVars.DestY = GameVars.CharY Then
                        Diablo.Cr.CharAction = 1
                    End If
                ElseIf CharActCounter = 4 / Diablo.FrameSkip Then
                    'Half way through walk animation
                    Diablo.Cr.ChangeCharCell()
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        Else
            ' Standing uses a fixed 60 ms threshold instead of a speed taken from the character.
            If TimerTick >= 60 Then
                TimerTick = 0
                CharActCounter += 1
                If CharActCounter > (Diablo.Cr.CharVar.CStandFrames - 1) / Diablo.FrameSkip Then
                    CharActCounter = 0
                ElseIf GameVars.DestX <> GameVars.CharX Or GameVars.DestY <> GameVars.CharY Then
                    'Start Walking
                    CharActCounter = 0
                    ' A click that only changed DestX/DestY becomes a walk here, on the next stand
                    ' frame step that sees the difference.
                    Diablo.Cr.CharAction = 2
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        End If

        ' Each update reports whether it changed anything on screen, and those results choose the
        ' redraw below.
        MonRedraw = Diablo.Mon.MonTimerUpdate()

        RangedRedraw = Diablo.Ra.MoveRanged()

        Diablo.Mp.UpdateContainer()

        ' Redraw priority: a pending object change redraws everything; otherwise a change to the
        ' character or monsters redraws the sprites; otherwise a projectile-only change redraws
        ' just the projectiles. Sprite drawing is skipped while MainTimer.Enabled is False, which
        ' is how ExitLevel leaves it during a level swap.
        If ObjRedraw = True Then
            DrawMain(1)
            ' CharRedraw is cleared only when a redraw covered it. A change held back by a
            ' disabled timer is therefore still drawn on a later tick.
            CharRedraw = False
        ElseIf (CharRedraw = True Or MonRedraw = True) And MainTimer.Enabled = True Then

            DrawMain(2)
            CharRedraw = False
        ElseIf RangedRedraw = True And MainTimer.Enabled = True Then
            Diablo.Ra.DrawRanged()
        End If

    End Sub
    ''' <summary>
    ''' Town tick, handling only walking (2) and standing (1). Any other action draws nothing for
    ''' the character. Monsters use TownTimerUpdate, and there are no projectiles, containers or
    ''' full redraws here.
    ''' </summary>
    Sub OnTownTimer(ByVal source As Object, ByVal e As EventArgs)

        If Diablo.Cr.CharAction = 2 Then

            ' Walk timing and frame counts are the same as in the dungeon walk branch.
            If TimerTick >= Diablo.Cr.CharVar.CharWalkSpeed Then
                TimerTick = 0
                CharActCounter += 1
                If CharActCounter > 7 / Diablo.FrameSkip Then
                    'End of walk animation
                    CharActCounter = 0
                    ' The character stops only once ChangeCharCell has brought it to the
                    ' destination.
                    If GameVars.DestX = GameVars.CharX And GameVars.DestY = GameVars.CharY Then
                        Diablo.Cr.CharAction = 1
                    End If
                ElseIf CharActCounter = 4 / Diablo.FrameSkip Then
                    'Half way through walk animation
                    Diablo.Cr.ChangeCharCell()
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        ElseIf Diablo.Cr.CharAction = 1 Then
            ' Standing uses the same fixed 60 ms threshold as in the dungeon.
            If TimerTick >= 60 Then
                TimerTick = 0
                CharActCounter += 1
                If CharActCounter > (Diablo.Cr.CharVar.CStandFrames - 1) / Diablo.FrameSkip Then
                    CharActCounter = 0
                ElseIf GameVars.DestX <> GameVars.CharX Or GameVars.DestY <> GameVars.CharY Then
                    'Start Walking
                    CharActCounter = 0
                    ' A new destination turns standing into walking from frame 0.
                    Diablo.Cr.CharAction = 2
                End If
                CharRedraw = True
            Else
                TimerTick = TimerTick + MainTimer.Interval
            End If
        Else
            ' Other actions, such as an attack left over from a dungeon level, get no animation or
            ' redraw in town.
            CharRedraw = False
        End If

        MonRedraw = Diablo.Mon.TownTimerUpdate()

        ' Town redraws are always sprite redraws (type 2) and are skipped while the timer is
        ' disabled.
        If (CharRedraw = True Or MonRedraw = True) And MainTimer.Enabled = True Then
            DrawMain(2)
            CharRedraw = False
        End If

    End Sub
    ''' <summary>
    ''' Type 1 redraws everything: map background, top image, character, the rebuilt monster screen
    ''' list, projectiles and the whole bottom panel. Type 2 redraws the map base and sprites and
    ''' refreshes only the bulbs. Type 3 is type 2 plus Dr.UpdateTopScreenRed and the whole panel.
    ''' Any other value draws only the level-up button. Every type then presents the result with
    ''' Dr.DrawToScreen, so a caller never needs to present separately.
    ''' </summary>
    Sub DrawMain(ByVal Type As Byte)
        If Type = 1 Then
            'Redraw main
            Diablo.Mp.DrawMapBackGround(1)
            Diablo.Dr.DiabDrawImage(Diablo.Mp.MainTop, 0, 0)
            Diablo.Cr.DrawChar()
            Diablo.Mon.LoadMonScrList()
            Diablo.Mon.DrawMonsters()
            Diablo.Ra.DrawRanged()
            DrawMainBottom(True)
        ElseIf Type = 2 Then
            'Redraw char/mons/ranged (main timer)
            Diablo.Mp.DrawMapBackGround(0)
            Diablo.Cr.DrawChar()
            Diablo.Mon.DrawMonsters()
            Diablo.Ra.DrawRanged()
            DrawMainBottom(False)
        ElseIf Type = 3 Then
            'Redraw char/mons/ranged (no objects) 
            Diablo.Mp.DrawMapBackGround(0)
            Diablo.Cr.DrawChar()
            Diablo.Mon.DrawMonsters()
            Diablo.Ra.DrawRanged()
            Diablo.Dr.UpdateTopScreenRed()
            DrawMainBottom(True)
        End If
        If Diablo.Cr.CharVar.DisbPoints > 0 Then
            ' The button shows only while DisbPoints is above zero. For example, a 640-wide panel,
            ' a 33-wide button and ResType 2 give CShort(607 / 2 - 10) = CShort(293.5), which
            ' rounds to even, giving x = 294.
            Diablo.Dr.DiabDrawImage(LevelUp, CShort((MainBottom.Width - LevelUp.Width) / Diablo.ResType - 10), 15)
        End If
        Diablo.Dr.DrawToScreen()
    End Sub
    ''' <summary>
    ''' Handles a dungeon click at pixel (x, y). The clicked cell first becomes the walk destination
    ''' and sets the facing. After that the first matching case wins: spell-only mode, a monster or
    ''' swing-only mode, loot, a closed door, an open door, an unopened sarcophagus, a chest, a
    ''' bookshelf, a scroll, or any cell without a monster. Object cases act only on cells next to
    ''' the character, so a farther object falls through to the last case and the character walks
    ''' toward it.
    ''' </summary>
    Sub MainClick(ByVal x As Short, ByVal y As Short)
        Dim Cell As CellLoc
        Cell = ClickCell(x, y)
        GameVars.DestX = Cell.x
        GameVars.DestY = Cell.y
        GameVars.Facing = Diablo.Cr.GetMoveDir()

        ' Casting keeps the character in place: RangedX/Y take the click pixel and the destination
        ' is reset to the current cell.
        If Diablo.SpellOnly = True Then
            GameVars.RangedX = x
            GameVars.RangedY = y
            GameVars.Facing = Diablo.Cr.GetAttDir()
            GameVars.DestX = GameVars.CharX
            GameVars.DestY = GameVars.CharY
            ' A repeated click restarts the cast only in its early frames, below 6 / FrameSkip
            ' (frame 3 at FrameSkip 2). Later clicks let it finish.
            If Diablo.Cr.CharAction <> 4 Then
                Diablo.Cr.CharAction = 4
                CharActCounter = 0
            ElseIf CharActCounter < 6 / Diablo.FrameSkip Then
                CharActCounter = 0
            End If
        ElseIf Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasMonster = True Or Diablo.SwingOnly = True Then
            ' A ranged character may attack from any distance, but melee needs the target within
            ' one cell. A melee click on a distant monster leaves DestX/DestY on that monster's
            ' cell, so the stand branch of OnMainTimer starts walking toward it once the character
            ' is standing.
            If Diablo.Cr.CharVar.IsRanged = True Or IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + _
                GameVars.CharY, GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y) = True Then
                GameVars.RangedX = x
                GameVars.RangedY = y
                GameVars.Facing = Diablo.Cr.GetAttDir()
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
                ' A repeated attack click only rewinds a swing that is still in its early frames.
                If Diablo.Cr.CharAction <> 3 Then
                    Diablo.Cr.CharAction = 3
                    CharActCounter = 0
                ElseIf CharActCounter < 6 / Diablo.FrameSkip Then
                    CharActCounter = 0
                End If
            End If
        ElseIf Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).Treasure <> 0 And _
            IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y) = True Then
            ' If AddToInv returns False the treasure stays on the square. Either way the character
            ' does not move.
            Dim AddedToInv As Boolean
            AddedToInv = Diablo.Gm.AddToInv(Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).Treasure)
            If AddedToInv = True Then
                Diablo.Mp.MapList(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).Treasure = 0
                DrawMain(1)
            End If
            GameVars.DestX = GameVars.CharX
            GameVars.DestY = GameVars.CharY
        ElseIf Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).CellBg = 5 And _
            IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y) = True Then 'Door
            SoundPlay("obj\dooropen.wav")
            ' CellBg 5 is the closed-door case and 6 the open-door case. Each redraws fully
            ' because the map background changes.
            Diablo.Mp.OpenDoor(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y)
            DrawMain(1)
        ElseIf Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).CellBg = 6 And _
            IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y) = True Then 'Open Door
            SoundPlay("obj\doorclos.wav")
            Diablo.Mp.CloseDoor(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y)
            DrawMain(1)
        ElseIf Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).CellBg = 11 And _
            Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject <> 13 And _
            IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y) = True Then 'Sarcgophogas
            SoundPlay("obj\sarc.wav")
            ' Setting HasObject to 13 marks the sarcophagus as opened, and the HasObject <> 13
            ' test then stops it from opening again.
            Diablo.Mp.MapList(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject = 13
            GameVars.DestX = GameVars.CharX
            GameVars.DestY = GameVars.CharY

            ' Sarcophagus loot is generated at twice the current level number; for example, level
            ' 3 gives 6.
            Diablo.Mp.AddTreasure(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y, Diablo.It.GenerateContainerItem(2 * GameVars.LevelNo, "Sarc", GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y))

            DrawMain(1)
        ElseIf (Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject = 1 Or _
             Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject = 3 Or _
             Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject = 5) And _
             IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y) = True Then 'One chest
            SoundPlay("obj\chest.wav")
            ' Chests use the odd HasObject values 1, 3 and 5. Adding one gives 2, 4 or 6, which no
            ' case matches, so each chest opens once.
            Diablo.Mp.MapList(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject = Diablo.Mp.MapList(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject + 1
            GameVars.DestX = GameVars.CharX
            GameVars.DestY = GameVars.CharY

            Dim ChestItemCount, ItemCount As Byte
            ' A new Random is made for each opening. Next(1, 1001) yields 1 to 1000, which
            ' GetChestItemCount turns into a count.
            Dim ItemRand As New Random()
            ChestItemCount = Diablo.It.GetChestItemCount(CShort(ItemRand.Next(1, 1001)), GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y)
            'Add treasure to map & redraw
            For ItemCount = 0 To ChestItemCount
                ' The loop runs from 0 to ChestItemCount inclusive, so a count of 0 still adds one
                ' item and a count of 2 adds three.
                Diablo.Mp.AddTreasure(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y, Diablo.It.GenerateContainerItem(GameVars.LevelNo, "Chest", GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y))
            Next

            DrawMain(1)
        ElseIf (Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject = 7 Or _
             Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject = 9) And _
             IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y) = True Then 'Bookshelf
            SoundPlay("inv\flipbook.wav")
            ' Bookshelf values 7 and 9 become 8 and 10, so each shelf gives one item.
            Diablo.Mp.MapList(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject = _
            Diablo.Mp.MapList(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject + 1
            GameVars.DestX = GameVars.CharX
            GameVars.DestY = GameVars.CharY

            'Add treasure to map & redraw
            Diablo.Mp.AddTreasure(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y, Diablo.It.GenerateBookItem(GameVars.LevelNo, "Shelf", GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y))
            DrawMain(1)
        ElseIf Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject = 11 And _
            IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y) = True Then 'Scroll
            SoundPlay("inv\flipscrl.wav")
            ' Scroll value 11 becomes 12, so each scroll gives one item.
            Diablo.Mp.MapList(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject = _
            Diablo.Mp.MapList(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasObject + 1
            GameVars.DestX = GameVars.CharX
            GameVars.DestY = GameVars.CharY

            'Add treasure to map & redraw
            Diablo.Mp.AddTreasure(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y, Diablo.It.GenerateBookItem(GameVars.LevelNo, "Stand", GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y))
            DrawMain(1)
        ElseIf Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasMonster = False Then
            ' Any remaining click on a cell without a monster starts the walk animation at frame
            ' 0.
            Diablo.Cr.CharAction = 2
            CharActCounter = 0
        End If

    End Sub
    ''' <summary>
    ''' Town counterpart of MainClick, without combat or objects. A click next to the character on
    ''' one of the fixed townsperson cells stops the character and plays that person's clip, and two
    ''' of those cells also refill health or mana. Any other click either picks up adjacent loot or
    ''' starts a walk.
    ''' </summary>
    Sub TownClick(ByVal x As Short, ByVal y As Short)
        Dim Cell As CellLoc
        Cell = ClickCell(x, y)
        GameVars.DestX = Cell.x
        GameVars.DestY = Cell.y
        GameVars.Facing = Diablo.Cr.GetMoveDir()

        If IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y) = True Then
            Dim CellX, CellY As Byte
            'Click on a town member?
            CellX = GameVars.ScrLhsX + Cell.x
            CellY = GameVars.ScrTopY + Cell.y
            If CellX = 11 And CellY = 19 Then
                'Ogden
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
                TownMeetSound(0)
                ' Exit Sub keeps the loot and walk checks below from overriding the stop.
                Exit Sub
            ElseIf CellX = 11 And CellY = 14 Then
                'Gillian
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
                TownMeetSound(1)
                Exit Sub
            ElseIf CellX = 11 And CellY = 23 Then
                'Griswold
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
                TownMeetSound(2)
                Exit Sub
            ElseIf CellX = 7 And CellY = 24 Then
                'Cain
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
                TownMeetSound(3)
                Exit Sub
            ElseIf CellX = 5 And CellY = 20 Then
                'Pepin
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
                ' Health is refilled to MaxHP, and the panel is redrawn right away so the bulb
                ' shows it.
                Diablo.Cr.CharVar.CurrHP = Diablo.Cr.CharVar.MaxHP
                TownMeetSound(4)
                DrawMainBottom(True)
                Exit Sub
            ElseIf CellX = 1 And CellY = 26 Then
                'Farnham
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
                TownMeetSound(5)
                Exit Sub
            ElseIf CellX = 28 And CellY = 30 Then
                'Adria
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
                ' Mana is refilled to MaxMana, with the same immediate panel redraw.
                Diablo.Cr.CharVar.CurrMana = Diablo.Cr.CharVar.MaxMana
                TownMeetSound(6)
                DrawMainBottom(True)
                Exit Sub
            ElseIf CellX = 18 And CellY = 2 Then
                GameVars.DestX = GameVars.CharX
                GameVars.DestY = GameVars.CharY
                ' Map cell (18, 2) plays clip 7 and changes nothing else.
                TownMeetSound(7)
                Exit Sub
            End If
        End If

        ' Loot is taken only from an adjacent cell; a farther one falls through to the walk case.
        If Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).Treasure <> 0 And _
            IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y) = True Then
            Dim AddedToInv As Boolean
            AddedToInv = Diablo.Gm.AddToInv(Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).Treasure)
            If AddedToInv = True Then
                Diablo.Mp.MapList(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).Treasure = 0
                DrawMain(1)
            End If
            GameVars.DestX = GameVars.CharX
            GameVars.DestY = GameVars.CharY
        ElseIf Diablo.Mp.GetMapSquare(GameVars.ScrLhsX + Cell.x, GameVars.ScrTopY + Cell.y).HasMonster = False Then
            ' Walking starts from frame 0; the timer's walk branch then moves the character toward
            ' DestX/DestY.
            Diablo.Cr.CharAction = 2
            CharActCounter = 0
        End If

    End Sub
    ''' <summary>
    ''' Converts a click pixel into a view-relative diamond cell. The screen is cut into 1-based
    ''' blocks half a tile wide and half a tile high, 10 columns by 11 rows. Each block holds parts
    ''' of two diamonds split by a diagonal, and the direction of that diagonal depends on whether
    ''' the block's column and row share parity. The side of the line the pixel falls on picks one
    ''' of the two cells, and GetClickCell turns the block and side into cell coordinates.
    ''' </summary>
    Function ClickCell(ByVal x As Short, ByVal y As Short) As CellLoc
        Dim CellCount, CellFoundX, CellFoundY As Byte, XLoc, YLoc As Short
        For CellCount = 1 To 10
            If x >= (CellCount - 1) * (Diablo.wid / 2) And _
            x < CellCount * (Diablo.wid / 2) Then
                CellFoundX = CellCount
                Exit For
            End If
        Next

        For CellCount = 1 To 11
            If y >= (CellCount - 1) * (Diablo.hei / 2) And _
            y < CellCount * (Diablo.hei / 2) Then
                CellFoundY = CellCount
                Exit For
            End If
        Next

        'Find left & right point on that cell
        CellCount = 0
        ' The loops walk the block's pixels until they reach (x, y), which yields the offsets
        ' inside the block. CellCount is then reused as the flag that ends both loops.
        For YLoc = (CellFoundY - 1) * (Diablo.hei / 2) To CellFoundY * (Diablo.hei / 2) - 1
            For XLoc = (CellFoundX - 1) * (Diablo.wid / 2) To CellFoundX * (Diablo.wid / 2) - 1
                If XLoc = x And YLoc = y Then
                    'We've got a match, so find out whether we need to use a part of the pixel to find the adjacent cell
                    If CellFoundX Mod 2 = 1 And CellFoundY Mod 2 = 1 Or CellFoundX Mod 2 = 0 And CellFoundY Mod 2 = 0 Then
                        ' Same-parity blocks split along a line running from top right to bottom
                        ' left: pixels with x offset at most wid/2 - 2 * y offset - 1 belong to
                        ' the left cell (LorR True).
                        If (XLoc - (CellFoundX - 1) * (Diablo.wid / 2)) <= (Diablo.wid / 2 - (YLoc - (CellFoundY - 1) * (Diablo.hei / 2)) * 2 - 1) Then
                            ClickCell = GetClickCell(CellFoundX, CellFoundY, True, True)
                        Else
                            ClickCell = GetClickCell(CellFoundX, CellFoundY, False, True)
                        End If

                    Else
                        ' Mixed-parity blocks split along a line from top left to bottom right.
                        ' For example, with wid 64 and hei 32 a click at (40, 5) lands in column
                        ' 2, row 1, which differ in parity. Its offset is (8, 5), and 8 <= 11, so
                        ' GetClickCell(2, 1, True, False) is called and returns (0, 1).
                        If (XLoc - (CellFoundX - 1) * (Diablo.wid / 2)) <= ((YLoc - (CellFoundY - 1) * (Diablo.hei / 2)) * 2 + 1) Then
                            ClickCell = GetClickCell(CellFoundX, CellFoundY, True, False)
                        Else
                            ClickCell = GetClickCell(CellFoundX, CellFoundY, False, False)
                        End If

                    End If
                    CellCount = 1
                End If
                If CellCount = 1 Then Exit For
            Next
            If CellCount = 1 Then Exit For
        Next
    End Function
    ''' <summary>
    ''' Maps block column CellX and row CellY, both 1-based, plus side and split type, to diamond
    ''' coordinates. Moving right raises both x and y; moving down lowers x and raises y. SplitAngle
    ''' is True exactly for same-parity blocks, so every halving here divides an even number and no
    ''' rounding happens. For example, block (3, 3) gives (0, 2) for its left cell and (0, 3) for
    ''' its right.
    ''' </summary>
    Function GetClickCell(ByVal CellX As Byte, ByVal CellY As Byte, ByVal LorR As Boolean, ByVal SplitAngle As Boolean) As CellLoc
        If CellY Mod 2 = 1 Then
            If SplitAngle = True Then
                If LorR = True Then
                    GetClickCell.x = ((CellX - 1) / 2) - ((CellY - 1) / 2)
                    GetClickCell.y = ((CellX - 1) / 2) + ((CellY - 1) / 2)
                Else
                    GetClickCell.x = ((CellX - 1) / 2) - ((CellY - 1) / 2)
                    GetClickCell.y = ((CellX - 1) / 2) + ((CellY - 1) / 2) + 1
                End If
            Else
                If LorR = True Then
                    GetClickCell.x = (CellX / 2) - ((CellY - 1) / 2) - 1
                    GetClickCell.y = (CellX / 2) + ((CellY - 1) / 2)
                Else
                    GetClickCell.x = (CellX / 2) - ((CellY - 1) / 2)
                    GetClickCell.y = (CellX / 2) + ((CellY - 1) / 2)
                End If
            End If
        Else
            If SplitAngle = True Then

                If LorR = True Then

                    GetClickCell.x = (CellX / 2) - (CellY / 2)
                    GetClickCell.y = ((CellX - 2) / 2) + (CellY / 2)
                Else
                    GetClickCell.x = (CellX / 2) - (CellY / 2)
                    GetClickCell.y = ((CellX - 2) / 2) + (CellY / 2) + 1
                End If
            Else
                If LorR = True Then
                    GetClickCell.x = ((CellX - 1) / 2) - ((CellY - 2) / 2) - 1
                    GetClickCell.y = ((CellX - 1) / 2) + (CellY / 2)
                Else
                    GetClickCell.x = ((CellX - 1) / 2) - ((CellY - 2) / 2)
                    GetClickCell.y = ((CellX - 1) / 2) + (CellY / 2)
                End If

            End If
        End If
    End Function
    ''' <summary>
    ''' True when each coordinate differs by at most one, so the cell itself and its eight
    ''' neighbours all count. For example, (5, 5) and (6, 4) are adjacent but (5, 5) and (7, 5) are
    ''' not. Callers pass absolute map cells with the view offset added.
    ''' </summary>
    Function IsAdjacent(ByVal X As SByte, ByVal Y As SByte, ByVal DestX As SByte, ByVal DestY As SByte) As Boolean
        If (X = DestX Or X = DestX + 1 Or X = DestX - 1) And (Y = DestY Or Y = DestY + 1 Or Y = DestY - 1) Then
            IsAdjacent = True
        Else
            IsAdjacent = False
        End If
    End Function
    ''' <summary>
    ''' Holds a cell from ClickCell/GetClickCell or a pixel offset from GetPixelCellLoc, depending
    ''' on who fills it.
    ''' </summary>
    Public Structure CellLoc
        Dim x As Short, y As Short
    End Structure
    ''' <summary>
    ''' Runs the same diamond layout as GetClickCell in the other direction: pixel offset = ((x + y)
    ''' * wid / 2, (y - x) * hei / 2). The cases x = y and x = -y give exactly what the general
    ''' formula gives. For example, with wid 64 and hei 32, cell (1, 2) maps to (96, 16).
    ''' </summary>
    Function GetPixelCellLoc(ByVal CellX As SByte, ByVal CellY As SByte) As CellLoc
        If CellX = CellY Then
            GetPixelCellLoc.x = Diablo.wid * CellX
            GetPixelCellLoc.y = 0
        ElseIf CellX * -1 = CellY Then
            GetPixelCellLoc.x = 0
            GetPixelCellLoc.y = Diablo.hei * CellY
        Else
            GetPixelCellLoc.x = (CellY + CellX) * (Diablo.wid / 2)
            GetPixelCellLoc.y = (CellY - CellX) * (Diablo.hei / 2)
        End If
    End Function
    ''' <summary>
    ''' Draws the bottom panel. The bulbs are drawn on every call; the panel image and the
    ''' quick-slot items only when RedrawMain is True. The spell icon is drawn whenever a spell is
    ''' active.
    ''' </summary>
    Sub DrawMainBottom(ByVal RedrawMain As Boolean)
        Dim DamagedHeight, RemoveHeight As SByte, Bulb As Bitmap
        ' Full bulb height in screen units: 41 at ResType 1, 82 at ResType 2.
        DamagedHeight = 41 * Diablo.ResType
        If RedrawMain = True Then
            Diablo.Dr.DiabDrawImage(MainBottom, 0, 175)
        End If

        ' ActiveSpell is -1 when no spell is chosen. Otherwise the spell's button picture is shown
        ' at x 288 with a 1-pixel border trimmed off.
        If Diablo.Ma.ActiveSpell <> -1 Then
            Bulb = Diablo.Dr.GetPicSection(Diablo.Gm.SpellBtns(Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).SpellPic), 1, 1, Diablo.Gm.SpellBtns(Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).SpellPic).Width - 2, Diablo.Gm.SpellBtns(Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).SpellPic).Height - 2)
            Diablo.Dr.DiabDrawImage(Bulb, 288, 38 + (Diablo.Mp.MainTop.Height / Diablo.ResType - 1))
            Bulb.Dispose()

            ' In spell-only mode a gold square, 29 units per side scaled by ResType, frames the
            ' icon.
            If Diablo.SpellOnly = True Then
                Using GoldPen As New Pen(Color.Gold)
                    Diablo.Dr.DrGr.DrawRectangle(GoldPen, 283, CInt(32 + (Diablo.Mp.MainTop.Height / Diablo.ResType)), Diablo.ResType * 29, Diablo.ResType * 29)
                End Using
            End If
        End If


        Dim ItemPicNo As Short

        ' RemoveHeight must fit an SByte, so each share is held between empty and full (HP past
        ' death, or above a maximum that an item lowered). Above the threshold 1 -
        ' top/DamagedHeight, only the top image is trimmed. For example, with an 8 px top at
        ' ResType 2 the threshold is 74/82, about 0.90, and full health shows 8 * (0.098 * 10),
        ' which rounds to 8 rows.
        Dim HPShare As Double = If(Diablo.Cr.CharVar.MaxHP > 0, Math.Min(1, Math.Max(0, Diablo.Cr.CharVar.CurrHP / Diablo.Cr.CharVar.MaxHP)), 0)
        Dim ManaShare As Double = If(Diablo.Cr.CharVar.MaxMana > 0, Math.Min(1, Math.Max(0, Diablo.Cr.CharVar.CurrMana / Diablo.Cr.CharVar.MaxMana)), 0)
        If HPShare > (DamagedHeight - HBulbTop.Height) / DamagedHeight Then
            RemoveHeight = HBulbTop.Height * (((HPShare - (DamagedHeight - HBulbTop.Height) / DamagedHeight) * 10))
            If RemoveHeight <> 0 Then
                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, HBulbTop.Height - RemoveHeight, HBulbTop.Width, RemoveHeight), HBulbTop, 55, Diablo.Mp.MainTop.Height - RemoveHeight)  '    Draw bulb top
            End If
        Else
            ' Below the threshold, the empty-bulb image is drawn from its top down over the fill.
            ' For example, at ResType 2 with an 8-row top, half health hides 82 - 41 - 8 = 33 rows
            ' and zero health hides 74.
            RemoveHeight = DamagedHeight - DamagedHeight * HPShare - HBulbTop.Height
            ' A height of 0 skips drawing, so GetPicSection is never asked for an empty section.
            If RemoveHeight <> 0 Then

                Bulb = Diablo.Dr.GetPicSection(HBulbEmpty, 0, 0, HBulbEmpty.Width, RemoveHeight)
                Diablo.Dr.DiabDrawImage(Bulb, 48, 175)
                Bulb.Dispose()
            End If
        End If

        ' Mana follows the same two regimes with its own top image, drawing the top at x 238 and
        ' the empty image at x 232.
        If ManaShare > (DamagedHeight - MBulbTop.Height) / DamagedHeight Then
            RemoveHeight = MBulbTop.Height * (((ManaShare - (DamagedHeight - MBulbTop.Height) / DamagedHeight) * 10))
            If RemoveHeight <> 0 Then
                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, MBulbTop.Height - RemoveHeight, MBulbTop.Width, RemoveHeight), MBulbTop, 238, Diablo.Mp.MainTop.Height - RemoveHeight)  '    Draw bulb top
            End If
        Else
            RemoveHeight = DamagedHeight - DamagedHeight * ManaShare - MBulbTop.Height
            If RemoveHeight <> 0 Then

                Bulb = Diablo.Dr.GetPicSection(MBulbEmpty, 0, 0, MBulbEmpty.Width, RemoveHeight)
                Diablo.Dr.DiabDrawImage(Bulb, 232, 175)
                Bulb.Dispose()
            End If
        End If

        ' Quick slots are drawn only with a fresh panel. A slot holding 0 stays empty; otherwise
        ' FindItPicNo picks the inventory picture. The eight slots sit from x 102 to 204,
        ' alternately 15 and 14 apart.
        If RedrawMain = True Then
            If Diablo.Cr.CharVar.Quick1 <> 0 Then
                ItemPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.Quick1)

                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(ItemPicNo).Width, Diablo.It.InvPics(ItemPicNo).Height), Diablo.It.InvPics(ItemPicNo), 102, 3 + (Diablo.Mp.MainTop.Height / Diablo.ResType - 1))
            End If

            If Diablo.Cr.CharVar.Quick2 <> 0 Then
                ItemPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.Quick2)

                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(ItemPicNo).Width, Diablo.It.InvPics(ItemPicNo).Height), Diablo.It.InvPics(ItemPicNo), 117, 3 + (Diablo.Mp.MainTop.Height / Diablo.ResType - 1))
            End If

            If Diablo.Cr.CharVar.Quick3 <> 0 Then
                ItemPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.Quick3)

                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(ItemPicNo).Width, Diablo.It.InvPics(ItemPicNo).Height), Diablo.It.InvPics(ItemPicNo), 131, 3 + (Diablo.Mp.MainTop.Height / Diablo.ResType - 1))
            End If

            If Diablo.Cr.CharVar.Quick4 <> 0 Then
                ItemPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.Quick4)

                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(ItemPicNo).Width, Diablo.It.InvPics(ItemPicNo).Height), Diablo.It.InvPics(ItemPicNo), 146, 3 + (Diablo.Mp.MainTop.Height / Diablo.ResType - 1))
            End If

            If Diablo.Cr.CharVar.Quick5 <> 0 Then
                ItemPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.Quick5)

                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(ItemPicNo).Width, Diablo.It.InvPics(ItemPicNo).Height), Diablo.It.InvPics(ItemPicNo), 160, 3 + (Diablo.Mp.MainTop.Height / Diablo.ResType - 1))
            End If

            If Diablo.Cr.CharVar.Quick6 <> 0 Then
                ItemPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.Quick6)

                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(ItemPicNo).Width, Diablo.It.InvPics(ItemPicNo).Height), Diablo.It.InvPics(ItemPicNo), 175, 3 + (Diablo.Mp.MainTop.Height / Diablo.ResType - 1))
            End If

            If Diablo.Cr.CharVar.Quick7 <> 0 Then
                ItemPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.Quick7)

                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(ItemPicNo).Width, Diablo.It.InvPics(ItemPicNo).Height), Diablo.It.InvPics(ItemPicNo), 189, 3 + (Diablo.Mp.MainTop.Height / Diablo.ResType - 1))
            End If

            If Diablo.Cr.CharVar.Quick8 <> 0 Then
                ItemPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.Quick8)

                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(ItemPicNo).Width, Diablo.It.InvPics(ItemPicNo).Height), Diablo.It.InvPics(ItemPicNo), 204, 3 + (Diablo.Mp.MainTop.Height / Diablo.ResType - 1))
            End If
        End If
    End Sub
    Sub SoundPlay(ByVal SoundLoc As String)
        ' The path is relative to the Sounds folder under MainLoc, and each call builds a new
        ' Sound.
        Dim PlaySound As New Sound(Diablo.MainLoc & "Sounds\" & SoundLoc) : PlaySound.DiabPlaySnd()
    End Sub
    ''' <summary>
    ''' An index from 0 to 7 picks a clip and any other value plays nothing. TownClick passes the
    ''' index for the clicked cell.
    ''' </summary>
    Sub TownMeetSound(ByVal TownMember As Byte)
        Select Case TownMember
            Case 0
                SoundPlay("Town\Ogden\tavown36.wav")
            Case 1
                SoundPlay("Town\Gillian\bmaid31.wav")
            Case 2
                SoundPlay("Town\Griswald\bsmith44.wav")
            Case 3
                SoundPlay("Town\Cain\storyt25.wav")
            Case 4
                SoundPlay("Town\Pepin\healer37.wav")
            Case 5
                SoundPlay("Town\Farnham\drunk27.wav")
            Case 6
                SoundPlay("Town\Adria\witch38.wav")
            Case 7
                SoundPlay("Town\Wirt\pegboy32.wav")
        End Select

    End Sub
    ''' <summary>
    ''' ExitType 0 goes up a level and 1 goes down. Any other value still saves, reloads the
    ''' monsters and resets the character to view cell (0, 5), but keeps LevelNo and the view.
    ''' Progress is reported as 0, 10, 20, 50 and 100 along the way.
    ''' </summary>
    Sub ExitLevel(ByVal ExitType As Byte)
        ' The timer is switched off first so that no tick moves or draws anything while map and
        ' monster data are swapped.
        MainTimer.Enabled = False
        Diablo.ShowProgBar(0)
        ' The current level's map and monsters are saved while LevelNo still names that level.
        Diablo.Mp.SaveMap()
        Diablo.ShowProgBar(10)
        Diablo.Mon.SaveMon()
        'Type - 0 = Exit Up stairs, 1 = Down Stairs
        If ExitType = 0 Then
            GameVars.LevelNo -= 1
            Diablo.ShowProgBar(20)
            ' Load_Map gets True when the move crosses a multiple-of-four boundary: going up to 0,
            ' 4, 8 or 12 here, or going down to 1, 5, 9 or 13 below. For example, 5 to 4 crosses
            ' one but 6 to 5 does not.
            If GameVars.LevelNo = 0 Or GameVars.LevelNo = 4 Or GameVars.LevelNo = 8 Or GameVars.LevelNo = 12 Then
                Diablo.Mp.Load_Map(True)
            Else
                Diablo.Mp.Load_Map(False)
            End If
            If GameVars.LevelNo = 0 Then
                ' Arriving in town uses the fixed view origin (28, 1). With the character at view
                ' cell (0, 5) below, that puts it on map cell (28, 6).
                GameVars.ScrLhsX = 28
                GameVars.ScrTopY = 1
            Else
                ' The view is placed one column left of and five rows above the exit point, so the
                ' character at view cell (0, 5) stands on map cell (MapExitX - 1, MapExitY). For
                ' example, exit (20, 30) gives view (19, 25) and the character at (19, 30).
                GameVars.ScrLhsX = GameVars.MapExitX - 1
                GameVars.ScrTopY = GameVars.MapExitY - 5
            End If
        ElseIf ExitType = 1 Then
            GameVars.LevelNo += 1
            Diablo.ShowProgBar(20)
            If GameVars.LevelNo = 1 Or GameVars.LevelNo = 5 Or GameVars.LevelNo = 9 Or GameVars.LevelNo = 13 Then
                Diablo.Mp.Load_Map(True)
            Else
                Diablo.Mp.Load_Map(False)
            End If
            ' The same placement is used on the way down, measured from the entry point.
            GameVars.ScrLhsX = GameVars.MapEntryX - 1
            GameVars.ScrTopY = GameVars.MapEntryY - 5
        End If
        ' The destination is set equal to the position, so the character does not start walking on
        ' arrival.
        GameVars.CharX = 0
        GameVars.CharY = 5
        GameVars.DestX = 0
        GameVars.DestY = 5
        Diablo.ShowProgBar(50)
        ' Monsters are loaded after the new map and view are in place.
        Diablo.Mon.LoadMon()
        Diablo.ShowProgBar(100)
        ' Restarting picks the town or dungeon handler for the new LevelNo and turns ticking back
        ' on.
        StartMainTimer()
        Diablo.Mp.MapEntrySound()
    End Sub
    ''' <summary>
    ''' Overwrites GV.dia with one line of 27 comma-separated values and no trailing comma. CStr
    ''' writes Booleans as True or False, which CBool in LoadGameVars reads back. The MapEntry and
    ''' MapExit fields are not included.
    ''' </summary>
    Sub SaveGameVars()
        Dim Dest As New IO.StreamWriter(Diablo.MainLoc & "GV.dia", False)
        Dim Text As String
        Text = CStr(GameVars.LevelNo) & ","
        Text = Text & CStr(GameVars.ScrLhsX) & ","
        Text = Text & CStr(GameVars.ScrTopY) & ","
        Text = Text & CStr(GameVars.CharX) & ","
        Text = Text & CStr(GameVars.CharY) & ","
        Text = Text & CStr(GameVars.DestX) & ","
        Text = Text & CStr(GameVars.DestY) & ","
        Text = Text & CStr(GameVars.RangedX) & ","
        Text = Text & CStr(GameVars.RangedY) & ","
        Text = Text & CStr(GameVars.Facing) & ","
        Text = Text & CStr(GameVars.Map1No) & ","
        Text = Text & CStr(GameVars.Map2No) & ","
        Text = Text & CStr(GameVars.Map3No) & ","
        Text = Text & CStr(GameVars.Map4No) & ","
        Text = Text & CStr(GameVars.Map5No) & ","
        Text = Text & CStr(GameVars.Map6No) & ","
        Text = Text & CStr(GameVars.Map7No) & ","
        Text = Text & CStr(GameVars.Map8No) & ","
        Text = Text & CStr(GameVars.Map9No) & ","
        Text = Text & CStr(GameVars.Map10No) & ","
        Text = Text & CStr(GameVars.Map11No) & ","
        Text = Text & CStr(GameVars.Map12No) & ","
        Text = Text & CStr(GameVars.BeenChurch) & ","
        Text = Text & CStr(GameVars.BeenCatacomb) & ","
        Text = Text & CStr(GameVars.BeenCaves) & ","
        Text = Text & CStr(GameVars.BeenHell) & ","
        Text = Text & CStr(GameVars.ButcherQuest)
        Dest.Write(Text)
        Dest.Close()
    End Sub
    Sub SaveAllFiles()
        ' Copies the working files into Save, overwriting older copies. GV.dia is copied as it is
        ' on disk, so it holds the current GameVars only if SaveGameVars has run first.
        IO.File.Copy(Diablo.MainLoc & "Item.dia", Diablo.MainLoc & "Save\Item.dia", True)
        IO.File.Copy(Diablo.MainLoc & "MgAff.dia", Diablo.MainLoc & "Save\MgAff.dia", True)
        IO.File.Copy(Diablo.MainLoc & "Char.dia", Diablo.MainLoc & "Save\Char.dia", True)
        IO.File.Copy(Diablo.MainLoc & "GV.dia", Diablo.MainLoc & "Save\GV.dia", True)
        IO.File.Copy(Diablo.MainLoc & "Spell.dia", Diablo.MainLoc & "Save\Spell.dia", True)
        IO.File.Copy(Diablo.MainLoc & "Town.dia", Diablo.MainLoc & "Save\Town.dia", True)
        ' Of the numbered map and monster files, only those for Map1No and Map2No are copied.
        IO.File.Copy(Diablo.MainLoc & "Map" & CStr(Diablo.Mn.GameVars.Map1No) & ".dia", Diablo.MainLoc & "Save\Map" & CStr(Diablo.Mn.GameVars.Map1No) & ".dia", True)
        IO.File.Copy(Diablo.MainLoc & "Mon" & CStr(Diablo.Mn.GameVars.Map1No) & ".dia", Diablo.MainLoc & "Save\Mon" & CStr(Diablo.Mn.GameVars.Map1No) & ".dia", True)
        IO.File.Copy(Diablo.MainLoc & "Map" & CStr(Diablo.Mn.GameVars.Map2No) & ".dia", Diablo.MainLoc & "Save\Map" & CStr(Diablo.Mn.GameVars.Map2No) & ".dia", True)
        IO.File.Copy(Diablo.MainLoc & "Mon" & CStr(Diablo.Mn.GameVars.Map2No) & ".dia", Diablo.MainLoc & "Save\Mon" & CStr(Diablo.Mn.GameVars.Map2No) & ".dia", True)
    End Sub
    Sub LoadGameVars()
        ' Every line is parsed in turn, so if the file has several lines the last one wins.
        Dim Dest As New IO.StreamReader(Diablo.MainLoc & "GV.dia")
        Try
        Dim Text As String
        Dim StartPos, EndPos As Short
        Do Until Dest.EndOfStream = True
            Text = Dest.ReadLine()

            StartPos = 0
            ' StartPos is the 1-based position of the previous comma, which is also the 0-based
            ' start of the next field. InStr gives the 1-based position of the next comma, so the
            ' field length is EndPos - StartPos - 1. For example, in "3,12,..." InStr(1) returns
            ' 2, giving Substring(0, 1) = "3"; then InStr(3) returns 5, giving Substring(2, 2) =
            ' "12".
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.LevelNo = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.ScrLhsX = CSByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.ScrTopY = CSByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.CharX = CSByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.CharY = CSByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.DestX = CSByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.DestY = CSByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.RangedX = CShort(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.RangedY = CShort(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Facing = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map1No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map2No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map3No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map4No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map5No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map6No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map7No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map8No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map9No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map10No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map11No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
            StartPos = EndPos
            ' A line that ends after the twelfth map number sets the four Been flags to False and
            ' leaves ButcherQuest unchanged.
            If InStr(StartPos + 1, Text, ",") = 0 Then
                EndPos = Len(Text) : GameVars.Map12No = CByte(Text.Substring(StartPos, EndPos - StartPos))
                GameVars.BeenChurch = False
                GameVars.BeenCatacomb = False
                GameVars.BeenCaves = False
                GameVars.BeenHell = False
            Else
                EndPos = InStr(StartPos + 1, Text, ",") : GameVars.Map12No = CByte(Text.Substring(StartPos, EndPos - StartPos - 1))
                StartPos = EndPos
                EndPos = InStr(StartPos + 1, Text, ",") : GameVars.BeenChurch = CBool(Text.Substring(StartPos, EndPos - StartPos - 1))
                StartPos = EndPos
                EndPos = InStr(StartPos + 1, Text, ",") : GameVars.BeenCatacomb = CBool(Text.Substring(StartPos, EndPos - StartPos - 1))
                StartPos = EndPos
                EndPos = InStr(StartPos + 1, Text, ",") : GameVars.BeenCaves = CBool(Text.Substring(StartPos, EndPos - StartPos - 1))
                StartPos = EndPos
                EndPos = InStr(StartPos + 1, Text, ",") : GameVars.BeenHell = CBool(Text.Substring(StartPos, EndPos - StartPos - 1))
                StartPos = EndPos
                ' The last field runs to the end of the line and has no comma after it.
                EndPos = Len(Text) : GameVars.ButcherQuest = CBool(Text.Substring(StartPos, EndPos - StartPos))
            End If
        Loop
        Finally
            ' The reader is closed even when a field fails to convert and the exception
            ' propagates.
            Dest.Close()
        End Try
    End Sub
    Sub LoadAllFiles()
        ' Does the reverse of SaveAllFiles, overwriting the working files with the copies in Save.
        IO.File.Copy(Diablo.MainLoc & "Save\Item.dia", Diablo.MainLoc & "Item.dia", True)
        IO.File.Copy(Diablo.MainLoc & "Save\MgAff.dia", Diablo.MainLoc & "MgAff.dia", True)
        IO.File.Copy(Diablo.MainLoc & "Save\Char.dia", Diablo.MainLoc & "Char.dia", True)
        IO.File.Copy(Diablo.MainLoc & "Save\GV.dia", Diablo.MainLoc & "GV.dia", True)
        IO.File.Copy(Diablo.MainLoc & "Save\Spell.dia", Diablo.MainLoc & "Spell.dia", True)
        ' GameVars is read here, after GV.dia has been restored and before the numbered Map and
        ' Mon files are copied.
        LoadGameVars()
        IO.File.Copy(Diablo.MainLoc & "Save\Town.dia", Diablo.MainLoc & "Town.dia", True)
        IO.File.Copy(Diablo.MainLoc & "Save\Map" & CStr(Diablo.Mn.GameVars.Map1No) & ".dia", Diablo.MainLoc & "Map" & CStr(Diablo.Mn.GameVars.Map1No) & ".dia", True)
        IO.File.Copy(Diablo.MainLoc & "Save\Mon" & CStr(Diablo.Mn.GameVars.Map1No) & ".dia", Diablo.MainLoc & "Mon" & CStr(Diablo.Mn.GameVars.Map1No) & ".dia", True)
        IO.File.Copy(Diablo.MainLoc & "Save\Map" & CStr(Diablo.Mn.GameVars.Map2No) & ".dia", Diablo.MainLoc & "Map" & CStr(Diablo.Mn.GameVars.Map2No) & ".dia", True)
        IO.File.Copy(Diablo.MainLoc & "Save\Mon" & CStr(Diablo.Mn.GameVars.Map2No) & ".dia", Diablo.MainLoc & "Mon" & CStr(Diablo.Mn.GameVars.Map2No) & ".dia", True)
    End Sub
    Sub DeleteAllFiles()
        ' Deletes only the working files, not the copies in Save. File.Delete raises no error for
        ' a file that is already missing.
        IO.File.Delete(Diablo.MainLoc & "Item.dia")
        IO.File.Delete(Diablo.MainLoc & "MgAff.dia")
        IO.File.Delete(Diablo.MainLoc & "Char.dia")
        IO.File.Delete(Diablo.MainLoc & "GV.dia")
        IO.File.Delete(Diablo.MainLoc & "Spell.dia")
        IO.File.Delete(Diablo.MainLoc & "Town.dia")
        ' The numbered files removed are those for the current Map1No and Map2No.
        IO.File.Delete(Diablo.MainLoc & "Map" & CStr(Diablo.Mn.GameVars.Map1No) & ".dia")
        IO.File.Delete(Diablo.MainLoc & "Mon" & CStr(Diablo.Mn.GameVars.Map1No) & ".dia")
        IO.File.Delete(Diablo.MainLoc & "Map" & CStr(Diablo.Mn.GameVars.Map2No) & ".dia")
        IO.File.Delete(Diablo.MainLoc & "Mon" & CStr(Diablo.Mn.GameVars.Map2No) & ".dia")
    End Sub

End Class
