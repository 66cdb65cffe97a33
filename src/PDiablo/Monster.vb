' Drives the monsters of the current level from a shared timer. MonTimerUpdate steps each
' on-screen dungeon monster through walking, attacking, recovery, a spell hold and death, while
' TownTimerUpdate only loops the idle animations of town figures. Both read MonScrList for the
' monsters in view and MonList for each monster's state, and take frame counts and levels from the
' Mon1, Mon2 and MonU descriptions. They share the RunMon accumulator, so a pass runs only once
' enough Diablo.TimerInt has built up to reach MonTimer. A death updates the map's monster and
' corpse flags, appends quest items to ItemList and advances quest counters in GameVars, and
' UpdateHasMonster rebuilds the map's monster flags from the on-screen list.
Imports System.Runtime.InteropServices
Imports System.Drawing.Imaging
Imports System.Drawing.Drawing2D
Imports System.Collections.Generic


Namespace PDiablo
Partial Public Module Monster
    Private Mon1 As Mon_Generic              'generic stuff for first monster in level
    Private Mon2 As Mon_Generic              'generic stuff for second monster in level
    Private MonU As Mon_Generic              'generic stuff for unique monster
    ''' <summary>
    ''' Chooses which description supplies the unique monster's item level in GetMonUItLvl: 3 means
    ''' Mon1, and any other value means Mon2.
    ''' </summary>
    Private MonUType As Byte
    Private MonList() As Mon_Individual      'individual monsters
    ''' <summary>
    ''' Each entry's MonNo indexes MonList, and a MonNo of -1 ends the usable part of the list;
    ''' MonLos holds the line-of-sight result that ranged monsters need before they attack.
    ''' </summary>
    Private MonScrList As List(Of Mon_Screen)     'on screen monsters
    ''' <summary>
    ''' Sum of Diablo.TimerInt since the last pass, shared by MonTimerUpdate and TownTimerUpdate; a
    ''' pass runs once it reaches MonTimer, and then it is set back to zero.
    ''' </summary>
    Private RunMon As Short = 0
    Private MonTimer As Short


    ''' <summary>
    ''' Item level for the unique monster's drop is four above the level of the description chosen
    ''' by MonUType; for example a Mon1 level of 5 with MonUType 3 gives 9. No return type is
    ''' declared, so the result comes back as an Object.
    ''' </summary>
    Public Function GetMonUItLvl()
        If MonUType = 3 Then
            GetMonUItLvl = Mon1.MonLevel + 4
        Else
            GetMonUItLvl = Mon2.MonLevel + 4
        End If
    End Function 'getmonuitlvl


    Public Sub UpdateHasMonster()
        ' All monster flags are cleared first so that cells left by moved or dead monsters do not
        ' keep an old flag.
        Map.ResetMapHasMon()

        ' Needed because the Byte loop below would otherwise get an upper bound of -1, which a
        ' Byte cannot hold.
        If MonScrList.Count = 0 Then Exit Sub

        For a As Byte = 0 To MonScrList.Count - 1
            Dim iMN As SByte = MonScrList(a).MonNo

            ' Entries after a -1 marker are never looked at.
            If iMN = -1 Then
                Exit For
            End If

            If Not MonList(iMN).MonDead Then
                Map.MapList(MonList(iMN).X, MonList(iMN).Y).HasMonster = True
            End If
        Next
    End Sub


    ''' <summary>
    ''' Advances every live on-screen monster by one step of its action and returns True when at
    ''' least one live monster was advanced.
    ''' </summary>
    Public Function MonTimerUpdate() As Boolean
        Dim mUsed As Boolean

        If MonScrList.Count = 0 Then
            Return False
        End If

        ' Quest levels can hold monsters still: on level 33 nothing moves until GharbadQuest
        ' reaches 10, and on level 38 while ZharQuest is below 9 the first monster is switched
        ' from walking to attacking and no monster is advanced.
        If GameVars.LevelNo = 33 Then
            If GameVars.GharbadQuest < 10 Then
                Return False
            End If
        ElseIf GameVars.LevelNo = 38 AndAlso GameVars.ZharQuest < 9 Then
            If MonList(0).MonAction = 2 Then
                MonList(0).MonAction = 3
            End If

            Return False
        End If

        ' Throttle: each call adds the elapsed tick, so with MonTimer 100 and TimerInt 25 only
        ' every fourth call gets past this point.
        RunMon += Diablo.TimerInt
        If RunMon < MonTimer Then
            Return False
        End If
        RunMon = 0

        For b As Byte = 0 To MonScrList.Count - 1
            ' The For bound is fixed when the loop starts, so this check ends the loop if
            ' MonScrList shrinks while it runs.
            If b > (MonScrList.Count - 1) Then Exit For 'just here in case character moves a screen

            Dim Mscr As SByte = MonScrList(b).MonNo
            Dim iMN As Byte
            Dim MMin As Byte
            Dim MFrames As Byte
            Dim MRanged As Byte
            Dim MonLvl As Byte

            ' A -1 entry ends the whole pass and returns False, even if earlier monsters in this
            ' pass were advanced.
            If Mscr = -1 Then Return False
            ' Dead monsters jump past the update and do not count towards the result.
            If MonList(Mscr).MonDead Then GoTo MonFinished  'not even displayed if dead
            ' Types 1 and 3 animate with Mon1's frame counts and ranged type, and types 2 and 4
            ' with Mon2's; iMN is reused here to hold the hit-frame count.
            If MonList(Mscr).MonType = 1 Or MonList(Mscr).MonType = 3 Then
                MMin = Mon1.MAttFrames
                MFrames = Mon1.MWalkFrames
                iMN = Mon1.MHitFrames
                MRanged = Mon1.RangedType
                ' On level 34 before OgdenQuest reaches 8, meeting a Mon1-type monster ends the
                ' pass and leaves any later entries unmoved.
                If GameVars.LevelNo = 34 AndAlso GameVars.OgdenQuest < 8 Then Exit For
            Else
                MMin = Mon2.MAttFrames
                MFrames = Mon2.MWalkFrames
                iMN = Mon2.MHitFrames
                MRanged = Mon2.RangedType
            End If

            ' One tick per pass; the thresholds below divide frame counts by 8 and by
            ' Diablo.FrameSkip to turn them into passes.
            MonList(Mscr).MonActCounter += 1I

            ' Action 3 attacks, 2 walks, 6 waits out the hit frames, 4 plays the death, 5 holds
            ' the monster for a spell's duration, and any other value falls back to walking.
            Select Case MonList(Mscr).MonAction
                Case 3
                    ' Attack cycle: with MAttFrames 96 and FrameSkip 2 the cycle ends at 96/8/2 =
                    ' 6 passes. The division is floating point, so 100 frames at FrameSkip 1 gives
                    ' 12.5 and the cycle ends at 13.
                    If MonList(Mscr).MonActCounter >= (MMin / 8 / Diablo.FrameSkip) Then
                        MonList(Mscr).MonActCounter = 0
                        'see if still adjacent to char
                        If (Not IsAdjacent(MonList(Mscr).X, MonList(Mscr).Y, CType(GameVars.ScrLhsX + GameVars.CharX, SByte), CType(GameVars.ScrTopY + GameVars.CharY, SByte))) And (((MonList(Mscr).MonType = 1 Or MonList(Mscr).MonType = 3) And Mon1.RangedType = 0) Or ((MonList(Mscr).MonType = 2 Or MonList(Mscr).MonType = 4) And Mon2.RangedType = 0)) Then
                            ' A melee monster that is no longer next to the character goes back to
                            ' walking; a ranged one keeps attacking while it is in range and has
                            ' line of sight.
                            MonList(Mscr).MonAction = 2
                        ElseIf ((MonList(Mscr).MonType = 1 Or MonList(Mscr).MonType = 3) And Mon1.RangedType > 0) Or ((MonList(Mscr).MonType = 2 Or MonList(Mscr).MonType = 4) And (Mon2.RangedType > 0)) Then
                            If Not RangeMonDistToChar(CType(Mscr, Byte)) Or Not MonScrList(b).MonLos Then
                                'walk closer
                                MonList(Mscr).MonAction = 2
                            End If
                        End If
                    ElseIf MonList(Mscr).MonActCounter = CInt(MMin / 8 / 3 * 2 / Diablo.FrameSkip) Then
                        ' The strike lands two thirds of the way through the cycle: 96 frames at
                        ' FrameSkip 2 give CInt(96/8/3*2/2) = 4, so the hit or shot happens on
                        ' pass 4 of 6.
                        If ((MonList(Mscr).MonType = 1 Or MonList(Mscr).MonType = 3) And Mon1.RangedType > 0) Or ((MonList(Mscr).MonType = 2 Or MonList(Mscr).MonType = 4) And (Mon2.RangedType > 0)) Then
                            ' Target point in screen pixels from the character's screen cell,
                            ' using the isometric layout where x grows with CharX+CharY and y with
                            ' CharY-CharX, each less one and scaled by half a tile width or
                            ' height.
                            Dim ScrX As Short = CShort((CType(GameVars.CharY + GameVars.CharX, SByte) - 1) * (Diablo.wid / 2))
                            Dim ScrY As Short = CShort((CType(GameVars.CharY - GameVars.CharX, SByte) - 1) * (Diablo.hei / 2))
                            ' The shot starts from the monster's cell relative to the screen's
                            ' left and top edge; the monster type is passed on as a string.
                            FireRanged(CType(MonList(Mscr).MonType, String), MRanged, CType(MonList(Mscr).X - GameVars.ScrLhsX, SByte), CType(MonList(Mscr).Y - GameVars.ScrTopY, SByte), ScrX, ScrY)

                        Else
                            ' Melee monsters strike the character directly instead.
                            MonHitChar(CType(Mscr, Byte))
                        End If
                    End If
                Case 2
                    ' The walk cycle lasts MWalkFrames/8/FrameSkip passes; at its end a new
                    ' direction is chosen and the monster either starts attacking or keeps
                    ' walking.
                    If MonList(Mscr).MonActCounter >= (MFrames / 8 / Diablo.FrameSkip) Then
                        MonList(Mscr).MonActCounter = 0
                        ' GetMonMoveDir returns the updated record, which is written back into the
                        ' array.
                        MonList(Mscr) = GetMonMoveDir(MonList(Mscr))
                        'what happens first - walk out of range or move into hit?
                        If IsAdjacent(MonList(Mscr).X, MonList(Mscr).Y, CType(GameVars.ScrLhsX + GameVars.CharX, SByte), CType(GameVars.ScrTopY + GameVars.CharY, SByte)) Then
                            MonList(Mscr).MonAction = 3
                        ElseIf ((MonList(Mscr).MonType = 1 Or MonList(Mscr).MonType = 3) And Mon1.RangedType > 0) Or ((MonList(Mscr).MonType = 2 Or MonList(Mscr).MonType = 4) And (Mon2.RangedType > 0)) Then
                            ' Ranged monsters stop to attack only when they are in range and the
                            ' screen entry shows line of sight.
                            If RangeMonDistToChar(CType(Mscr, Byte)) And MonScrList(b).MonLos Then 'line of sight
                                MonList(Mscr).MonAction = 3
                            End If
                        End If
                    ElseIf MonList(Mscr).MonActCounter = CInt(MFrames / 8 / 2 / Diablo.FrameSkip + 0.1) Then
                        ' Halfway through the walk cycle the monster changes cell. The +0.1 above
                        ' keeps CInt's round-to-even from pulling a .5 down: 40 frames at
                        ' FrameSkip 1 give 2.5, which becomes 3 instead of 2.
                        If IsAdjacent(MonList(Mscr).X, MonList(Mscr).Y, CType(GameVars.ScrLhsX + GameVars.CharX, SByte), CType(GameVars.ScrTopY + GameVars.CharY, SByte)) Then
                            MonList(Mscr).MonAction = 3
                        Else
                            'move to next cell in same direction, change los
                            Dim MonMark As Mon_Screen
                            ' After the move the screen entry is rebuilt and written back as a
                            ' whole, with line of sight recomputed from the new cell.
                            MonList(Mscr) = ChangeMonCell(MonList(Mscr))
                            MonMark.MonNo = CType(Mscr, SByte)
                            MonMark.MonLos = LineOfSight(CType(Mscr, Byte))
                            MonScrList(b) = MonMark
                        End If
                    End If
                Case 6
                    ' Waits MHitFrames/2/FrameSkip passes, e.g. 16 hit frames at FrameSkip 2 give
                    ' 4, then picks a direction.
                    If MonList(Mscr).MonActCounter >= iMN / 2 / Diablo.FrameSkip Then
                        MonList(Mscr).MonActCounter = 0
                        MonList(Mscr) = GetMonMoveDir(MonList(Mscr))
                        'what happens first - walk out of range or move into hit?
                        If IsAdjacent(MonList(Mscr).X, MonList(Mscr).Y, CType(GameVars.ScrLhsX + GameVars.CharX, SByte), CType(GameVars.ScrTopY + GameVars.CharY, SByte)) Then
                            MonList(Mscr).MonAction = 3
                        ElseIf ((MonList(Mscr).MonType = 1 Or MonList(Mscr).MonType = 3) And Mon1.RangedType > 0) Or ((MonList(Mscr).MonType = 2 Or MonList(Mscr).MonType = 4) And (Mon2.RangedType > 0)) Then
                            ' Unlike walking, there is no line-of-sight test here, and a ranged
                            ' monster out of range stays in action 6 and waits another round.
                            If RangeMonDistToChar(CType(Mscr, Byte)) Then
                                MonList(Mscr).MonAction = 3
                            End If
                        Else
                            ' Melee monsters not next to the character resume walking.
                            MonList(Mscr).MonAction = 2
                        End If
                    End If
                Case 4
                    Dim deathmax As Integer
                    ' Death length and drop level come from Mon1 for type 1, Mon2 for type 2 and
                    ' MonU for every other type, so types 3 and 4 die with the unique description
                    ' even though they walk and attack with Mon1 or Mon2.
                    If MonList(Mscr).MonType = 1 Then
                        deathmax = CType(Mon1.MDeathFrames / Diablo.FrameSkip, Integer)
                        MonLvl = Mon1.MonLevel
                    ElseIf MonList(Mscr).MonType = 2 Then
                        deathmax = CType(Mon2.MDeathFrames / Diablo.FrameSkip, Integer)
                        MonLvl = Mon2.MonLevel
                    Else
                        deathmax = CType(MonU.MDeathFrames / Diablo.FrameSkip, Integer)
                        MonLvl = MonU.MonLevel
                    End If

                    If MonList(Mscr).MonActCounter >= deathmax Then
                        ' Once the death animation completes, the monster is marked dead and its
                        ' cell's monster flag is cleared.
                        MonList(Mscr).MonDead = True
                        Map.MapList(MonList(Mscr).X, MonList(Mscr).Y).HasMonster = False

                        ' An empty cell takes its corpse value from the type, with type 3 (drawn
                        ' from Mon1) stored as 1 and type 4 as 2. A death of a different kind on a
                        ' cell that already has a corpse sets it to 3.
                        If Map.MapList(MonList(Mscr).X, MonList(Mscr).Y).HasCorpse = 0 Then
                            If MonList(Mscr).MonType = 3 Then
                                Map.MapList(MonList(Mscr).X, MonList(Mscr).Y).HasCorpse = 1
                            ElseIf MonList(Mscr).MonType = 4 Then
                                Map.MapList(MonList(Mscr).X, MonList(Mscr).Y).HasCorpse = 2
                            Else
                                Map.MapList(MonList(Mscr).X, MonList(Mscr).Y).HasCorpse = MonList(Mscr).MonType
                            End If
                        ElseIf Map.MapList(MonList(Mscr).X, MonList(Mscr).Y).HasCorpse <> MonList(Mscr).MonType Then
                            Map.MapList(MonList(Mscr).X, MonList(Mscr).Y).HasCorpse = 3
                        End If

                        'special quest item drops
                        If GameVars.LevelNo = 30 Then
                            ' Level-specific drops follow; each new quest item is appended by
                            ' growing ItemList by one, so its index is the old length.
                            Dim ItU As Short = CShort(ItemList.Length)
                            ReDim Preserve ItemList(ItU)
                            ItemList(ItU).ItType = "The Butcher's Cleaver"
                            ItemList(ItU).MagNo = DefaultMagicItem(ItU)
                            GetItUnique(ItU, 1, "The Butcher's Cleaver")
                            ItemList(ItU).Identified = False

                            AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, ItU)
                            ' Two extra level-4 items fall on the cells on either side of the
                            ' body.
                            AddTreasure(CType(MonList(Mscr).X + 1, Byte), MonList(Mscr).Y, GenerateMonItem(4, False))
                            AddTreasure(CType(MonList(Mscr).X - 1, Byte), MonList(Mscr).Y, GenerateMonItem(4, False))
                            GameVars.ButcherQuest = 10

                            'change music
                            SoundPlay(CharVar.SoundPrefix & "\ButcherDead.wav")

                        ElseIf GameVars.LevelNo = 31 Then
                            ' On level 31 a type 2 death yields the crown; any other death while
                            ' LeoricQuest is below 9 spawns a new monster through CreateMonster
                            ' and drops a normal item, and once LeoricQuest is 9 or more such a
                            ' death drops nothing.
                            If MonList(Mscr).MonType = 2 Then
                                Dim ItU As Short = CShort(ItemList.Length)
                                ReDim Preserve ItemList(ItU)
                                ItemList(ItU).ItType = "The Undead Crown"
                                ItemList(ItU).MagNo = DefaultMagicItem(ItU)
                                GetItUnique(ItU, 1, "The Undead Crown")
                                ItemList(ItU).Identified = False

                                AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, ItU)
                                AddTreasure(CType(MonList(Mscr).X + 1, Byte), MonList(Mscr).Y, GenerateMonItem(9, False))
                                AddTreasure(CType(MonList(Mscr).X - 1, Byte), MonList(Mscr).Y, GenerateMonItem(9, False))
                                GameVars.LeoricQuest = 9
                                SoundPlay(CharVar.SoundPrefix & "\LeoricDead.wav")

                            ElseIf GameVars.LeoricQuest < 9 Then
                                CreateMonster(1, 17, 15)

                                AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, GenerateMonItem(MonLvl, False))

                            End If

                        ElseIf GameVars.LevelNo = 32 Then
                            AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, GenerateMonItem(MonLvl, False))
                            Dim WaterQ As Boolean = True
                            ' The check spans all of MonList, not only the screen list, and
                            ' includes this monster, which is already marked dead above, so the
                            ' quest completes on the last kill.
                            For c As Byte = 0 To MonList.Length - 1
                                If Not MonList(c).MonDead Then
                                    WaterQ = False
                                End If
                            Next
                            If WaterQ = True Then
                                SoundPlay(CharVar.SoundPrefix & "\Water.wav")
                                GameVars.WaterQuest = 9
                            End If

                        ElseIf GameVars.LevelNo = 33 Then
                            Dim ItemU As Short = CShort(ItemList.Length)
                            ReDim Preserve ItemList(ItemU)
                            ItemList(ItemU).MagNo = DefaultMagicItem(ItemU)
                            GetItUnique(ItemU, 7, "")
                            AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, ItemU)
                            GameVars.GharbadQuest = 10
                            SoundPlay(CharVar.SoundPrefix & "\Gharbad.wav")
                        ElseIf GameVars.LevelNo = 34 Then
                            ' On level 34 a type 1 death ends the quest with an item made with
                            ' GenerateMonItem's second argument True; other deaths drop the sign
                            ' once while OgdenQuest is 3 or less, and ordinary items after that.
                            If MonList(Mscr).MonType = 1 Then
                                AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, GenerateMonItem(MonLvl, True))
                                GameVars.OgdenQuest = 9
                            ElseIf GameVars.OgdenQuest <= 3 Then
                                ' add the sign of ogden to treasure list
                                Dim ItemU As Short = CShort(ItemList.Length)
                                ReDim Preserve ItemList(ItemU)
                                ItemList(ItemU).ItType = "Ogden's Sign"
                                LoadItemDefaults(ItemU)
                                AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, ItemU)
                                GameVars.OgdenQuest = 4
                            Else
                                AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, GenerateMonItem(MonLvl, False))
                            End If
                        ElseIf GameVars.LevelNo = 36 Then
                            AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, GenerateMonItem(MonLvl, False))
                            Dim BlindQ As Boolean = True
                            ' As on level 32, the amulet drops only when every monster in MonList
                            ' is dead.
                            For c As Byte = 0 To MonList.Length - 1
                                If Not MonList(c).MonDead Then
                                    BlindQ = False
                                End If
                            Next
                            If BlindQ = True Then
                                Dim ItemU As Short = CShort(ItemList.Length)
                                ReDim Preserve ItemList(ItemU)
                                ItemList(ItemU).ItType = "Optic Amulet"
                                ItemList(ItemU).MagNo = DefaultMagicItem(ItemU)
                                GetItUnique(ItemU, 1, "Optic Amulet")
                                ItemList(ItemU).Identified = False
                                AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, ItemU)
                                GameVars.BlindQuest = 10
                            End If
                        ElseIf GameVars.LevelNo = 38 Then
                            AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, GenerateMonItem(MonLvl, True))
                            GameVars.ZharQuest = 10
                            SoundPlay(CharVar.SoundPrefix & "\Zhar.wav")
                        ElseIf GameVars.MushroomQuest = 6 Then
                            Dim ItemU As Short = CShort(ItemList.Length)
                            ReDim Preserve ItemList(ItemU)
                            ItemList(ItemU).ItType = "Demon's Brain"
                            LoadItemDefaults(ItemU)
                            AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, ItemU)
                            GameVars.MushroomQuest = 7

                        ElseIf MonList(Mscr).MonType > 2 Then
                            AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, GenerateMonItem(MonLvl, True))
                        Else
                            AddTreasure(MonList(Mscr).X, MonList(Mscr).Y, GenerateMonItem(MonLvl, False))
                        End If

                        ' DrawMain(1) runs once per finished death, after the map and treasure
                        ' changes.
                        DrawMain(1)
                    End If
                Case 5
                    ' Undoes the increment at the top of the loop, so the animation counter stays
                    ' frozen.
                    MonList(Mscr).MonActCounter -= 1I
                    ' Time spent held is approximated as MonTimer - 1 per pass; with MonTimer 50
                    ' and a duration of 490 the monster walks again after 10 passes.
                    MonList(Mscr).MonTimerTick += (MonTimer - 1I)

                    If MonList(Mscr).MonTimerTick >= Spells(13).Duration Then
                        MonList(Mscr).MonTimerTick = 0
                        MonList(Mscr).MonAction = 2
                    End If

                Case Else
                    ' Unknown actions reset to the start of walking.
                    MonList(Mscr).MonActCounter = 0
                    MonList(Mscr).MonAction = 2
            End Select

            mUsed = True
MonFinished:
        Next 'monster count

        Return mUsed
    End Function 'montimerupdate

    ''' <summary>
    ''' Town counterpart of MonTimerUpdate: it uses the same throttle on the shared RunMon but has
    ''' no actions or quests, and each live entry only loops its animation counter, with the loop
    ''' length picked by its index in MonList.
    ''' </summary>
    Public Function TownTimerUpdate() As Boolean
        Dim Mused As Boolean

        If MonScrList.Count = 0 Then
            Return False
        End If

        RunMon += Diablo.TimerInt
        If RunMon < MonTimer Then
            Return False
        End If
        RunMon = 0

        For a As Byte = 0 To MonScrList.Count - 1
            If a > (MonScrList.Count - 1) Then Exit For 'just here in case character moves a screen

            Dim Mscr As SByte = MonScrList(a).MonNo

            ' As in MonTimerUpdate, a -1 entry ends the pass and returns False.
            If Mscr = -1 Then Return False
            If Not MonList(Mscr).MonDead Then
                MonList(Mscr).MonActCounter += 1I

                Select Case Mscr
                    Case 0
                        If MonList(Mscr).MonActCounter >= (15 / Diablo.FrameSkip) Then
                            MonList(Mscr).MonActCounter = 0
                        End If
                    Case 1
                        ' Some figures loop only the tail of their animation: with FrameSkip 2,
                        ' index 1 wraps once the counter reaches 33/2 = 16.5, i.e. at 17, back to
                        ' CByte(8) = 8, so after the first run it cycles through 8 to 16.
                        If MonList(Mscr).MonActCounter >= (33 / Diablo.FrameSkip) Then
                            MonList(Mscr).MonActCounter = CByte(16 / Diablo.FrameSkip)
                        End If
                    Case 2
                        If MonList(Mscr).MonActCounter >= (15 / Diablo.FrameSkip) Then
                            MonList(Mscr).MonActCounter = 0
                        End If
                    Case 3
                        If MonList(Mscr).MonActCounter >= (24 / Diablo.FrameSkip) Then
                            MonList(Mscr).MonActCounter = 0
                        End If
                    Case 4
                        If MonList(Mscr).MonActCounter >= (19 / Diablo.FrameSkip) Then
                            MonList(Mscr).MonActCounter = 0
                        End If
                    Case 5
                        If MonList(Mscr).MonActCounter >= (37 / Diablo.FrameSkip) Then
                            MonList(Mscr).MonActCounter = CByte(20 / Diablo.FrameSkip)
                        End If
                    Case 6
                        If MonList(Mscr).MonActCounter >= (19 / Diablo.FrameSkip) Then
                            MonList(Mscr).MonActCounter = 0
                        End If
                    Case 7
                        If MonList(Mscr).MonActCounter >= (39 / Diablo.FrameSkip) Then
                            MonList(Mscr).MonActCounter = CByte(20 / Diablo.FrameSkip)
                        End If
                    Case 8
                        If MonList(Mscr).MonActCounter >= (7 / Diablo.FrameSkip) Then
                            MonList(Mscr).MonActCounter = 0
                        End If
                End Select

                Mused = True
            End If
        Next 'monster count

        Return Mused
    End Function
End Module
End Namespace
