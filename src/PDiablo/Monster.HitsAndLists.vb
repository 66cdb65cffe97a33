' Resolves monster attacks on the hero, shows monster details on screen, and builds and fills the
' per-level monster list. MonHitChar (melee) and MonHitCharRanged (projectiles) share one formula:
' they pick a stat template (Mon1, Mon2 or MonU), compute a hit chance, roll a block, roll damage,
' apply it to CharVar, and end the game when HP reaches zero. CreateMapMonsterList sets
' GameVars.LevelNo, loads the map, fills MonList through CreateMonster, then saves. CreateMonster
' takes each new monster's starting HP from GetMonHP. All attack rolls draw from the shared
' MonRand, while map building and HP rolls use their own local generators.
Namespace PDiablo
Partial Public Module Monster

    ' One generator for all monster swings, so monsters that strike in the same tick roll apart.
    Private ReadOnly MonRand As New System.Random

#Region "Public Methods"
    ''' <summary>
    ''' Resolves one melee swing by the monster at MonList index c. It can change CharVar.CurrHP,
    ''' CharAction and CharActCounter, and it may wear equipment through RemDurability. If the
    ''' hero's HP ends at zero or below, it switches to the death screen.
    ''' </summary>
    Public Sub MonHitChar(ByVal c As Byte)
        Dim RandNo As System.Random = MonRand
        Dim ToHit As Short
        Dim MonLevel As SByte
        Dim MonDamage As Short
        Dim BlockBonus As Byte

        ' Type 1 uses the Mon1 template and type 2 uses Mon2. Any other type value falls through
        ' to MonU, so a new type code would silently get MonU's stats.
        If MonList(c).MonType = 1 Then
            ToHit = Mon1.ToHit
            MonLevel = Mon1.MonLevel
        ElseIf MonList(c).MonType = 2 Then
            ToHit = Mon2.ToHit
            MonLevel = Mon2.MonLevel
        Else
            ToHit = MonU.ToHit
            MonLevel = MonU.MonLevel
        End If

        ' The base chance gains 2 points per level the monster has over the hero, then loses the
        ' hero's AC. For example, ToHit 40, MonLevel 5, hero level 3 and AC 20 give 40 + 30 + 4 -
        ' 20 = 54.
        ToHit += 30 + 2 * (MonLevel - CharVar.Level)
        ToHit -= CharVar.AC
        ' There is a 15% floor everywhere. Levels 14, 15 and 16 raise that floor to 20, 25 and 30,
        ' and these floors apply to the final value after AC.
        If ToHit < 15 Then ToHit = 15
        If GameVars.LevelNo = 14 Then
            If ToHit < 20 Then ToHit = 20
        ElseIf GameVars.LevelNo = 15 Then
            If ToHit < 25 Then ToHit = 25
        ElseIf GameVars.LevelNo = 16 Then
            If ToHit < 30 Then ToHit = 30
        End If

        ' Next(1, 101) returns 1 to 100 inclusive, so ToHit reads directly as a percentage. A
        ' value of 100 or more always hits.
        If RandNo.Next(1, 101) <= ToHit Then
            ' A block is only possible while block frames remain and the hero is in action 2 or 3.
            ' Prefixes other than r, w and s leave BlockBonus at its zero default.
            If CharVar.CBlockFrames > 0 And (CharAction = 2 Or CharAction = 3) Then
                Select Case CharVar.CharPrefix
                    Case "r"
                        BlockBonus = 20
                    Case "w"
                        BlockBonus = 30
                    Case "s"
                        BlockBonus = 10
                End Select

                ' The block chance is dexterity, plus 2 per level the hero has over the monster,
                ' plus the class bonus. For example, Dex 30, hero level 3, MonLevel 5 and prefix w
                ' give 30 - 4 + 30 = 56%.
                If RandNo.Next(1, 101) <= (CharVar.CurrDex + 2 * (CharVar.Level - MonLevel) + BlockBonus) Then
                    ' A successful block puts the hero into action 5 and wears the item tagged S.
                    ' Exit Sub then skips the damage roll and the death check, which is consistent
                    ' because HP was not changed.
                    CharActCounter = 0
                    CharAction = 5
                    RemDurability("S"c)
                    Exit Sub
                End If
            End If

            ' This plays Hit1 or Hit2 at random, since the upper bound 3 is exclusive.
            SoundPlay(CharVar.SoundPrefix & "\Hit" & CStr(RandNo.Next(1, 3)) & ".wav")

            If MonList(c).MonType = 1 Then
                ' MaxDam + 1 makes the maximum damage reachable. For example, MinDam 2 and MaxDam
                ' 5 roll 2 to 5.
                MonDamage = CType(RandNo.Next(Mon1.MinDam, Mon1.MaxDam + 1), Short)
            ElseIf MonList(c).MonType = 2 Then
                MonDamage = CType(RandNo.Next(Mon2.MinDam, Mon2.MaxDam + 1), Short)
            Else
                MonDamage = CType(RandNo.Next(MonU.MinDam, MonU.MaxDam + 1), Short)
            End If

            ' LessDmgTaken can push the result to zero or below. HP is only reduced when the
            ' result stays positive, so reduction never heals.
            MonDamage -= CharVar.LessDmgTaken
            If MonDamage > 0 Then
                CharVar.CurrHP = CType(CharVar.CurrHP - MonDamage, Short)
            End If

            ' The stagger test uses the reduced damage. For example, a hero at level 8 who takes 8
            ' or more after reduction goes into action 6 with its counter reset, and the item
            ' tagged B is worn.
            If MonDamage >= CharVar.Level Then
                CharActCounter = 0
                CharAction = 6
                RemDurability("B"c)
            End If
        Else
            ' Type 3 takes its miss sound from Mon1's folder. Every type other than 1 and 3 uses
            ' Mon2's folder.
            If MonList(c).MonType = 1 Or MonList(c).MonType = 3 Then
                SoundPlay(Mon1.MonFolder & "\a" & CStr(RandNo.Next(1, 3)) & ".wav")
            Else
                SoundPlay(Mon2.MonFolder & "\a" & CStr(RandNo.Next(1, 3)) & ".wav")
            End If
        End If

        ' The timer is disabled first so no further game ticks run while the death frame and
        ' main-menu overlay are drawn. Status 4 marks the game as over. WriteMonsterInfo also
        ' checks MainTimer.Enabled, so item tooltips stop showing from this point.
        If CharVar.CurrHP <= 0 Then
            SoundPlay(CharVar.SoundPrefix & "\Death.wav")

            MainTimer.Enabled = False
            DrawMain(3)
            Diablo.Status = 4
            DrawOverlay(DrGr, New Rectangle(0, 0, Diablo.MainMenu.Width, Diablo.MainMenu.Height), Diablo.MainMenu, 96, 87)
            DrawToScreen()
        End If
    End Sub

    ''' <summary>
    ''' Tests whether a projectile at map cell X,Y hits the hero and resolves the hit. FiredBy
    ''' selects the template: "1" is Mon1, "2" is Mon2, and anything else is MonU. The function
    ''' returns True only when damage was rolled. A miss, a block, or a cell other than the hero's
    ''' returns False.
    ''' </summary>
    Public Function MonHitCharRanged(ByVal X As Byte, ByVal Y As Byte, ByVal SpellOrWeap As SByte, ByVal FiredBy As String) As Boolean
        Dim RandNo As System.Random = MonRand
        Dim ToHit As Short
        Dim MonLevel As SByte
        Dim MonDamage As Short
        Dim BlockBonus As Byte

        MonHitCharRanged = False

        ' The map cell is turned into screen coordinates by subtracting the view's left and top
        ' offsets, then compared with the hero's screen position. Nothing else in the function
        ' runs unless they match.
        If CShort(X - GameVars.ScrLhsX) = GameVars.CharX And CShort(Y - GameVars.ScrTopY) = GameVars.CharY Then

            If FiredBy = "1" Then
                ToHit = Mon1.ToHit
                MonLevel = Mon1.MonLevel
            ElseIf FiredBy = "2" Then
                ToHit = Mon2.ToHit
                MonLevel = Mon2.MonLevel
            Else
                ToHit = MonU.ToHit
                MonLevel = MonU.MonLevel
            End If

            ' Unlike melee, the level floors here clamp the template's base ToHit before the level
            ' and AC terms are applied. For example, base 15 on level 16 becomes 30, and AC can
            ' still pull the result far below that.
            If GameVars.LevelNo = 14 Then
                If ToHit < 20 Then ToHit = 20
            ElseIf GameVars.LevelNo = 15 Then
                If ToHit < 25 Then ToHit = 25
            ElseIf GameVars.LevelNo = 16 Then
                If ToHit < 30 Then ToHit = 30
            End If

            ToHit += 30 + 2 * (MonLevel - CharVar.Level)
            ToHit -= CharVar.AC
            ' After AC the only floor is 10%, which is lower than the melee floor of 15.
            If ToHit < 10 Then ToHit = 10

            If RandNo.Next(1, 101) <= ToHit Then

                If CharVar.CBlockFrames > 0 And (CharAction = 2 Or CharAction = 3) Then
                    Select Case CharVar.CharPrefix
                        Case "r"
                            BlockBonus = 20
                        Case "w"
                            BlockBonus = 30
                        Case "s"
                            BlockBonus = 10
                    End Select

                    ' The block formula is the same as in melee. GoTo Finish leaves the result
                    ' False and skips the death check.
                    If RandNo.Next(1, 101) <= (CharVar.CurrDex + 2 * (CharVar.Level - MonLevel) + BlockBonus) Then
                        CharActCounter = 0
                        CharAction = 5
                        RemDurability("S"c)
                        GoTo Finish
                    End If
                End If

                SoundPlay(CharVar.SoundPrefix & "\Hit" & CStr(RandNo.Next(1, 3)) & ".wav")

                If FiredBy = "1" Then
                    MonDamage = CType(RandNo.Next(Mon1.MinDam, Mon1.MaxDam + 1), Short)
                ElseIf FiredBy = "2" Then
                    MonDamage = CType(RandNo.Next(Mon2.MinDam, Mon2.MaxDam + 1), Short)
                Else
                    MonDamage = CType(RandNo.Next(MonU.MinDam, MonU.MaxDam + 1), Short)
                End If

                MonDamage = CType(MonDamage - CharVar.LessDmgTaken, Short)
                If MonDamage > 0 Then
                    CharVar.CurrHP = CType(CharVar.CurrHP - MonDamage, Short)
                End If

                If MonDamage >= CharVar.Level Then
                    CharActCounter = 0
                    CharAction = 6
                    RemDurability("B"c)
                End If

                ' This line is reached for every unblocked hit, including one whose damage was
                ' fully absorbed by LessDmgTaken.
                MonHitCharRanged = True
            End If

            ' This check runs after any outcome inside the position match. A miss here still
            ' re-checks HP, which was not changed.
            If CharVar.CurrHP <= 0 Then
                SoundPlay(CharVar.SoundPrefix & "\Death.wav")

                MainTimer.Enabled = False
                DrawMain(3)
                Diablo.Status = 4
                DrawOverlay(DrGr, New Rectangle(0, 0, Diablo.MainMenu.Width, Diablo.MainMenu.Height), Diablo.MainMenu, 96, 87)
                DrawToScreen()
            End If
        End If

Finish:
    End Function

    ''' <summary>
    ''' Returns True when the monster at index c is within Manhattan distance 4 of the hero. It
    ''' compares in screen coordinates, the same way MonHitCharRanged does.
    ''' </summary>
    Public Function RangeMonDistToChar(ByVal c As Byte) As Boolean
        Dim MD As SByte
        ' The distance is the sum of the absolute differences. For example, hero at 5,5 and
        ' monster on screen at 3,6 give 2 + 1 = 3.
        MD = CType(Math.Abs(GameVars.CharX - (MonList(c).X - GameVars.ScrLhsX)) + Math.Abs(GameVars.CharY - (MonList(c).Y - GameVars.ScrTopY)), SByte)
        ' Distance 4 or less counts as in range. In the 5,5 against 3,6 example the distance 3
        ' returns True.
        If MD > 4 Then
            RangeMonDistToChar = False
        Else
            RangeMonDistToChar = True
        End If
    End Function

    ''' <summary>
    ''' Draws either a monster's name, damage and armour under the cursor cell, or the item
    ''' information for treasure on that cell. The text is written into DrGr and nothing is pushed
    ''' to the screen here.
    ''' </summary>
    Public Sub WriteMonsterInfo(ByVal X As Byte, ByVal Y As Byte)
        Dim Y1 As Short, X1 As Short
        Dim WriteMon As Mon_Generic
        Dim MonHosBrush As Boolean

        ' On an empty square, item info is shown only if there is treasure and the main timer is
        ' running. Otherwise nothing is drawn.
        If Not GetMapSquare(CType(X, SByte), CType(Y, SByte)).HasMonster Then
            If GetMapSquare(CType(X, SByte), CType(Y, SByte)).Treasure <> 0 And MainTimer.Enabled Then
                WriteItemInfo(GetMapSquare(CType(X, SByte), CType(Y, SByte)).Treasure)
                Exit Sub
            End If
        Else
            ' FindMonsterScr locates the monster at this cell to choose its template. Any type
            ' other than 1 or 2 uses MonU, and its name is drawn in gold instead of white.
            If MonList(FindMonsterScr(X, Y)).MonType = 1 Then
                WriteMon = Mon1
                MonHosBrush = False
            ElseIf MonList(FindMonsterScr(X, Y)).MonType = 2 Then
                WriteMon = Mon2
                MonHosBrush = False
            Else
                WriteMon = MonU
                MonHosBrush = True
            End If

            ' Text is centred on x 161 at 4 units per character. The Armour line sizes the black
            ' backing box. For example, "Armour Class :   5" has 18 characters, giving 161 - 36 =
            ' 125 before scaling by ResType. The division by 2 is floating point, and CType rounds
            ' an odd half.
            X1 = CType((161 - (4 * Len("Armour Class :   " & CStr(WriteMon.AC)) / 2)) * Diablo.ResType, Short)
            DrGr.FillRectangle(Brushes.Black, New Rectangle(X1, 195 * Diablo.ResType, 4 * Len("Armour Class :   " & CStr(WriteMon.AC)), 24 * Diablo.ResType))
            ' The three rows sit at 195, 203 and 211, 8 apart, inside the backing box of height 24
            ' that starts at 195.
            Y1 = 195

            If MonHosBrush Then
                ' The name uses the same centring rule. For example, a 10-character name starts at
                ' 161 - 20 = 141.
                WriteGametext(WriteMon.MonName, CType((161 - (4 * (WriteMon.MonName.Length / 2))), Short), Y1, 7, Color.Gold)
            Else
                WriteGametext(WriteMon.MonName, CType((161 - (4 * (WriteMon.MonName.Length / 2))), Short), Y1, 7, Color.White)
            End If

            Y1 += 8
            WriteGametext("Damage :   " & CStr(WriteMon.MinDam) & " - " & CStr(WriteMon.MaxDam), CType((161 - (4 * Len("Damage :   " & CStr(WriteMon.MinDam) & " - " & CStr(WriteMon.MaxDam)) / 2)), Short), Y1, 7, Color.White)
            Y1 += 8
            WriteGametext("Armour Class :   " & CStr(WriteMon.AC), CType((161 - (4 * Len("Armour Class :   " & CStr(WriteMon.AC)) / 2)), Short), Y1, 7, Color.White)
            Y1 += 8
        End If
    End Sub

#End Region
#Region "Monster List Functions"
    ''' <summary>
    ''' Appends a monster of the given type at map cell X,Y with default state: facing 1, action 2,
    ''' and zeroed counters. Its HP is rolled for the current GameVars.LevelNo.
    ''' </summary>
    Public Sub CreateMonster(ByVal MonType As Byte, ByVal X As Byte, ByVal Y As Byte)
        ' A one-element list whose only entry has type 0 is treated as empty. ReDim Preserve
        ' MonList(0) keeps its length at 1, so the new monster overwrites that placeholder instead
        ' of sitting after it. Any other list grows by one slot.
        If MonList.Length = 1 And MonList(0).MonType = 0 Then
            ReDim Preserve MonList(0)
        Else
            ReDim Preserve MonList(MonList.Length)
        End If

        MonList(MonList.Length - 1).MonType = MonType
        MonList(MonList.Length - 1).X = CSByte(X)
        MonList(MonList.Length - 1).Y = CSByte(Y)
        MonList(MonList.Length - 1).Facing = 1
        ' HP depends on GameVars.LevelNo rather than on a parameter, so callers must set the level
        ' first.
        MonList(MonList.Length - 1).CurrHP = GetMonHP(GameVars.LevelNo, MonType)
        MonList(MonList.Length - 1).MonAction = 2
        MonList(MonList.Length - 1).MonActCounter = 0
        MonList(MonList.Length - 1).MonTimerTick = 0
    End Sub

    ''' <summary>
    ''' Builds a fresh monster list for LevelNo. Levels 30, 31 and 33 to 38 use fixed layouts, level
    ''' 16 uses one fixed monster plus random ones, and every other level uses random monsters plus
    ''' a boss. The list and map are saved once at the end.
    ''' </summary>
    Public Sub CreateMapMonsterList(ByVal LevelNo As Byte)
        Dim i As Byte
        Dim j As Byte
        Dim MPointList As New List(Of CellLoc)
        Dim RandXY As New CellLoc
        Dim Rand As New System.Random()
        ' This resets MonList to a single default entry of type 0, which CreateMonster then fills
        ' in place as the first monster.
        ReDim MonList(0)
        ' The random monster count is 75 to 93, since the upper bound is exclusive. Level 32
        ' overrides it below.
        i = CType(Rand.Next(75, 94), Byte)

        ' LevelNo must be set before any CreateMonster call, because GetMonHP reads
        ' GameVars.LevelNo. Load_Map runs before the WalkCell and map-entry tests used for random
        ' placement.
        GameVars.LevelNo = LevelNo

        Load_Map(False)

        ' These levels place every monster at hand-picked cells and roll no random ones, so no
        ' boss is added.
        If LevelNo = 30 Then
            CreateMonster(1, 14, 17)
        ElseIf LevelNo = 31 Then
            CreateMonster(2, 17, 15)
            CreateMonster(1, 14, 17)
            CreateMonster(1, 15, 17)
            CreateMonster(1, 14, 16)
            CreateMonster(1, 15, 16)
            CreateMonster(1, 14, 15)
            CreateMonster(1, 15, 15)
        ElseIf LevelNo = 33 Then
            CreateMonster(1, 17, 14)
        ElseIf LevelNo = 34 Then
            CreateMonster(1, 17, 14)
            CreateMonster(2, 9, 9)
            CreateMonster(2, 9, 8)
            CreateMonster(2, 8, 9)
            CreateMonster(2, 8, 8)
            CreateMonster(2, 9, 7)
        ElseIf LevelNo = 35 Then
            CreateMonster(1, 11, 7)
            CreateMonster(1, 11, 9)
            CreateMonster(1, 17, 7)
            CreateMonster(1, 17, 9)
            CreateMonster(1, 14, 2)
            CreateMonster(1, 15, 2)
            CreateMonster(1, 15, 3)
            CreateMonster(1, 16, 4)
            CreateMonster(1, 13, 4)
        ElseIf LevelNo = 36 Then
            CreateMonster(1, 16, 22)
            CreateMonster(1, 21, 16)
            CreateMonster(1, 15, 24)
            CreateMonster(1, 15, 25)
            CreateMonster(1, 16, 24)
            CreateMonster(1, 16, 25)
            CreateMonster(1, 17, 24)
            CreateMonster(1, 18, 25)
            CreateMonster(1, 18, 18)
            CreateMonster(1, 18, 19)
            CreateMonster(1, 19, 18)
            CreateMonster(1, 19, 19)
            CreateMonster(1, 20, 13)
            CreateMonster(1, 20, 14)
            CreateMonster(1, 21, 13)
            CreateMonster(1, 21, 14)
            CreateMonster(1, 22, 13)
            CreateMonster(1, 22, 14)
        ElseIf LevelNo = 37 Then
            CreateMonster(1, 14, 16)
            CreateMonster(1, 15, 16)
            CreateMonster(1, 16, 16)
            CreateMonster(1, 14, 17)
            CreateMonster(1, 15, 17)
            CreateMonster(1, 16, 17)
            CreateMonster(1, 14, 18)
            CreateMonster(1, 15, 18)
            CreateMonster(1, 16, 18)
            CreateMonster(1, 14, 19)
            CreateMonster(1, 16, 19)
            CreateMonster(1, 14, 22)
            CreateMonster(1, 15, 22)
            CreateMonster(1, 16, 22)

            CreateMonster(1, 11, 25)
            CreateMonster(1, 19, 25)

            CreateMonster(2, 8, 17)
            CreateMonster(2, 8, 19)
            CreateMonster(2, 22, 17)
            CreateMonster(2, 22, 19)

            CreateMonster(2, 11, 15)
            CreateMonster(2, 12, 15)
            CreateMonster(2, 11, 18)
            CreateMonster(2, 12, 18)
            CreateMonster(2, 18, 15)
            CreateMonster(2, 19, 15)
            CreateMonster(2, 18, 18)
            CreateMonster(2, 19, 18)
        ElseIf LevelNo = 38 Then
            CreateMonster(1, 15, 14)
        ElseIf LevelNo = 16 Then
            ' On level 16 a single type-1 monster sits at 16,16. j is then bumped to 1, so the
            ' loop adds i - 1 random type-2 monsters, which is 74 to 92.
            CreateMonster(1, 16, 16)
            j = CType(j + 1, Byte)
            While j < i
                RandXY.x = CShort(Rand.Next(0, 32))
                RandXY.y = CShort(Rand.Next(0, 32))
                ' A cell is accepted only when it is not already in MPointList, is walkable, and
                ' lies outside the square within 4 cells of the map entry on both axes. For
                ' example, with the entry at 10,10, cells 6 to 14 in both x and y are rejected.
                ' Rejected draws do not count toward i.
                If Not MPointList.Contains(RandXY) AndAlso WalkCell(RandXY.x, RandXY.y) AndAlso Not (RandXY.x > GameVars.MapEntryX - 5 And RandXY.x < GameVars.MapEntryX + 5 And RandXY.y > GameVars.MapEntryY - 5 And RandXY.y < GameVars.MapEntryY + 5) Then
                    MPointList.Add(RandXY)
                    CreateMonster(2, CType(RandXY.x, Byte), CType(RandXY.y, Byte))
                    j = CType(j + 1, Byte)
                End If
            End While
        Else
            ' Level 32 gets only 17 to 21 random monsters.
            If LevelNo = 32 Then i = CType(Rand.Next(17, 22), Byte)

            While j < i
                RandXY.x = CShort(Rand.Next(0, 32))
                RandXY.y = CShort(Rand.Next(0, 32))
                If Not MPointList.Contains(RandXY) AndAlso WalkCell(RandXY.x, RandXY.y) AndAlso Not (RandXY.x > GameVars.MapEntryX - 5 And RandXY.x < GameVars.MapEntryX + 5 And RandXY.y > GameVars.MapEntryY - 5 And RandXY.y < GameVars.MapEntryY + 5) Then
                    MPointList.Add(RandXY)
                    ' Each random monster is type 1 or 2 with equal odds.
                    CreateMonster(CType(Rand.Next(1, 3), Byte), CType(RandXY.x, Byte), CType(RandXY.y, Byte))
                    j = CType(j + 1, Byte)
                End If
            End While

            ' After the loop, RandXY still holds the last accepted cell, so the boss shares the
            ' position of the final random monster. Levels other than 15 and 32 get a boss of type
            ' 3 or 4, and level 32 gets none.
            If LevelNo <> 32 And LevelNo <> 15 Then CreateMonster(CType(Rand.Next(3, 5), Byte), CType(RandXY.x, Byte), CType(RandXY.y, Byte))

            ' Level 15 always gets a type-3 boss at that same cell.
            If LevelNo = 15 Then CreateMonster(3, CType(RandXY.x, Byte), CType(RandXY.y, Byte))
        End If

        ' Runs once after all monsters, bosses included, are placed. The map is saved too, with the
        ' quest items and objects that Load_Map placed.
        SaveMon()
        SaveMap()
    End Sub
#End Region

    ''' <summary>
    ''' Switches the monster at index MonHit to action 5 and restarts its timer tick from zero. The
    ''' rest of its state is left as it was.
    ''' </summary>
    Public Sub StoneMon(ByVal MonHit As Byte)
        MonList(MonHit).MonAction = 5
        MonList(MonHit).MonTimerTick = 0
    End Sub

#Region "Monster HP table"
    ''' <summary>
    ''' Rolls starting HP for a monster type on a given level. Next's upper bound is exclusive, so
    ''' level 1 type 1 yields 4 to 7. A range with equal bounds, such as Next(85, 85), returns
    ''' exactly that value. Any level or type without a branch returns the Short default 0, for
    ''' example level 15 type 4 or types 3 and 4 on levels 16 and 30 to 38.
    ''' </summary>
    Public Function GetMonHP(ByVal LevelNo As Byte, ByVal MonType As Byte) As Short
        Dim Rand As New System.Random()

        Select Case LevelNo
            Case 1
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(4, 8), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(2, 5), Short)
                ElseIf MonType = 3 Then
                    ' Types 3 and 4 get a fixed HP per level, while types 1 and 2 roll within a
                    ' range.
                    GetMonHP = CType(Rand.Next(85, 85), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(54, 54), Short)
                End If
            Case 2
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(3, 7), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(3, 7), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(135, 135), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(60, 60), Short)
                End If
            Case 3
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(16, 25), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(8, 17), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(66, 66), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(125, 125), Short)
                End If
            Case 4
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(12, 21), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(20, 37), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(220, 220), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(220, 220), Short)
                End If
            Case 5
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(30, 46), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(30, 41), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(276, 276), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(207, 207), Short)
                End If
            Case 6
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(60, 80), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(45, 60), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(210, 210), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(342, 342), Short)
                End If
            Case 7
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(35, 50), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(50, 65), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(234, 234), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(315, 315), Short)
                End If
            Case 8
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(100, 125), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(55, 70), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(315, 315), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(250, 250), Short)
                End If
            Case 9
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(55, 75), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(50, 90), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(303, 303), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(351, 351), Short)
                End If
            Case 10
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(55, 110), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(80, 110), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(501, 501), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(450, 450), Short)
                End If
            Case 11
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(120, 140), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(80, 110), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(711, 711), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(450, 450), Short)
                End If
            Case 12
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(140, 160), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(75, 135), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(771, 771), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(612, 612), Short)
                End If
            Case 13
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(120, 170), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(150, 150), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(681, 681), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(400, 400), Short)
                End If
            Case 14
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(135, 175), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(165, 165), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(726, 726), Short)
                ElseIf MonType = 4 Then
                    GetMonHP = CType(Rand.Next(831, 831), Short)
                End If
            Case 15
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(140, 225), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(120, 120), Short)
                ElseIf MonType = 3 Then
                    GetMonHP = CType(Rand.Next(400, 400), Short)
                End If
            ' Level 16 gives type 1 a fixed 1666 HP and type 2 a fixed 145 HP.
            Case 16
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(1666, 1666), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(145, 145), Short)
                End If

            Case 30
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(220, 220), Short)
                ElseIf MonType = 2 Then
                    ' Next(0, 0) returns 0, so a type-2 monster created on level 30 or 33 starts
                    ' with 0 HP.
                    GetMonHP = CType(Rand.Next(0, 0), Short)
                End If
            Case 31
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(12, 21), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(240, 240), Short)
                End If
            Case 32
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(30, 46), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(20, 36), Short)
                End If
            Case 33
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(120, 120), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(0, 0), Short)
                End If
            Case 34
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(220, 220), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(30, 46), Short)
                End If
            Case 35
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(40, 80), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(40, 80), Short)
                End If
            Case 36
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(40, 60), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(40, 60), Short)
                End If
            Case 37
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(35, 50), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(40, 80), Short)
                End If
            Case 38
                If MonType = 1 Then
                    GetMonHP = CType(Rand.Next(360, 360), Short)
                ElseIf MonType = 2 Then
                    GetMonHP = CType(Rand.Next(360, 360), Short)
                End If
        End Select
    End Function
#End Region
End Module
End Namespace
