' Draws monster corpses, finds and animates monsters, steers them toward the player, moves them
' between map cells and resolves the player's hits on them. Every routine reads the shared monster
' table MonList, the on-screen list MonScrList (ended early by an entry whose MonNo is -1) and the
' per-type templates Mon1, Mon2 and MonU. GetMonMoveDir sets Facing and may drop a monster back to
' standing. ChangeMonCell then steps a walking monster one cell in that Facing. GetMonPic and
' MonMoveOffset turn Facing, MonAction and MonActCounter into a frame index and a pixel offset.
' HitMon alters HP, MonAction and, for mages, position, and these later feed the other routines.
Namespace PDiablo
Partial Public Module Monster

    Public Sub DrawDeadMonsters(ByVal TopGr As Graphics, ByVal x As Int16, ByVal y As Int16)
        Dim xOffset As Int16
        Dim yOffset As Int16
        Dim CorpseType As Int16
        Dim tmpB As Byte

        ' HasCorpse 1 draws only Mon1's corpse, 2 only Mon2's, and 3 draws both, because the two
        ' If blocks below are independent.
        CorpseType = GetMapSquare(x, y).HasCorpse 'Will draw dead monsters on this square
        If CorpseType = 1 Or CorpseType = 3 Then 'Corpse of Monster 1
            ' Isometric projection relative to the screen origin: xOffset uses the row plus column
            ' difference, yOffset the row minus column difference. For example, one column right
            ' of ScrLhsX on row ScrTopY gives dx=1 and dy=0, so xOffset = 0 and yOffset = -2 *
            ' hei/2 = -hei.
            xOffset = ((y - GameVars.ScrTopY) + (x - GameVars.ScrLhsX) - 1) * (Diablo.wid / 2)
            yOffset = ((y - GameVars.ScrTopY) - (x - GameVars.ScrLhsX) - 1) * (Diablo.hei / 2)

            ' The last MonDeath frame is used as the lying corpse. MonDeath must hold at least one
            ' frame, since Count - 1 would otherwise be -1, which a Byte cannot hold.
            tmpB = Mon1.MonDeath.Count - 1
            ' Raises the image by however much it is taller than a tile, so its bottom edge sits
            ' on the tile's bottom.
            yOffset = yOffset - (Mon1.MonDeath(tmpB).Height - Diablo.hei)
            ' If the image would run past MainTop's bottom, the source rectangle is cut by the
            ' overflow. For example, height 120 at yOffset 400 with MainTop height 480 overflows
            ' by 40 and draws 80 rows.
            If yOffset + Mon1.MonDeath(tmpB).Height > MainTop.Height Then
                ' Screen positions are divided by ResType before drawing, while the clipping test
                ' above is done in undivided units.
                DrawOverlay(TopGr, New Rectangle(0, 0, Mon1.MonDeath(tmpB).Width, Mon1.MonDeath(tmpB).Height - (yOffset + Mon1.MonDeath(tmpB).Height - MainTop.Height)), Mon1.MonDeath(tmpB), xOffset / Diablo.ResType, yOffset / Diablo.ResType)
            Else
                DrawOverlay(TopGr, New Rectangle(0, 0, Mon1.MonDeath(tmpB).Width, Mon1.MonDeath(tmpB).Height), Mon1.MonDeath(tmpB), xOffset / Diablo.ResType, yOffset / Diablo.ResType)
            End If
        End If

        If CorpseType = 2 Or CorpseType = 3 Then 'Corpse of Monster 2
            ' Same projection and clipping as for Mon1, repeated so a square of type 3 gets a
            ' second corpse drawn over the first.
            xOffset = ((y - GameVars.ScrTopY) + (x - GameVars.ScrLhsX) - 1) * (Diablo.wid / 2)
            yOffset = ((y - GameVars.ScrTopY) - (x - GameVars.ScrLhsX) - 1) * (Diablo.hei / 2)

            tmpB = Mon2.MonDeath.Count - 1
            yOffset = yOffset - (Mon2.MonDeath(tmpB).Height - Diablo.hei)
            If yOffset + Mon2.MonDeath(tmpB).Height > MainTop.Height Then
                DrawOverlay(TopGr, New Rectangle(0, 0, Mon2.MonDeath(tmpB).Width, Mon2.MonDeath(tmpB).Height - (yOffset + Mon2.MonDeath(tmpB).Height - MainTop.Height)), Mon2.MonDeath(tmpB), xOffset / Diablo.ResType, yOffset / Diablo.ResType)
            Else
                DrawOverlay(TopGr, New Rectangle(0, 0, Mon2.MonDeath(tmpB).Width, Mon2.MonDeath(tmpB).Height), Mon2.MonDeath(tmpB), xOffset / Diablo.ResType, yOffset / Diablo.ResType)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the MonList index of the first living monster standing on X,Y among the on-screen
    ''' monsters. It returns 0 when no entry matches.
    ''' </summary>
    Public Function FindMonsterScr(ByVal X As Byte, ByVal Y As Byte) As Byte
        Dim count As Byte
        Dim tmpSByte As SByte
        Dim tmpByte As Byte

        For count = 0 To MonScrList.Count - 1
            tmpSByte = MonScrList(count).MonNo
            ' A MonNo of -1 ends the list, so entries after it are never checked.
            If tmpSByte = -1 Then Exit For
            If MonList(tmpSByte).X = X And MonList(tmpSByte).Y = Y And Not MonList(tmpSByte).MonDead Then
                tmpByte = tmpSByte
                Exit For
            End If
        Next

        Return tmpByte
    End Function

    ''' <summary>
    ''' Frames are stored per facing in blocks of MWalkFrames/8 (or MAttFrames/8), reduced by
    ''' FrameSkip. Types 1 and 3 use Mon1's counts and all other types use Mon2's.
    ''' </summary>
    Public Function GetMonPic(ByVal Monster As Byte) As Byte 'Returns which image to display from MonWalk/MonStand/MonAtt/MonHit/MonDeath
        Dim tmpByte As Byte

        If MonList(Monster).MonType = 1 Or MonList(Monster).MonType = 3 Then
            If MonList(Monster).MonAction = 1 Then 'Standing
                ' Standing shows the first walk frame of the facing's block. For example,
                ' MWalkFrames 64, FrameSkip 2 and Facing 3 give 3 * 8 / 2 = 12.
                tmpByte = (MonList(Monster).Facing * (Mon1.MWalkFrames / 8)) / Diablo.FrameSkip
            ElseIf MonList(Monster).MonAction = 2 Or MonList(Monster).MonAction = 5 Then  'Walking
                tmpByte = MonList(Monster).MonActCounter + ((MonList(Monster).Facing * (Mon1.MWalkFrames / 8)) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = 3 Then  'Attacking
                tmpByte = MonList(Monster).MonActCounter + ((MonList(Monster).Facing * (Mon1.MAttFrames / 8)) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = 6 Then 'Take damage
                Select Case MonList(Monster).Facing
                    Case 0 'Facing top-left
                        tmpByte = MonList(Monster).MonActCounter
                    Case 1 'Facing left
                        tmpByte = MonList(Monster).MonActCounter
                    Case 2 'Facing bottom-left
                        tmpByte = MonList(Monster).MonActCounter
                    Case 3 'Facing bottom
                        tmpByte = ((Mon1.MHitFrames / 2) / Diablo.FrameSkip) + MonList(Monster).MonActCounter
                    Case 4 'Facing bottom-right
                        tmpByte = ((Mon1.MHitFrames / 2) / Diablo.FrameSkip) + MonList(Monster).MonActCounter
                    Case 5 'Facing right
                        tmpByte = ((Mon1.MHitFrames / 2) / Diablo.FrameSkip) + MonList(Monster).MonActCounter
                    Case 6 'Facing top-right
                        tmpByte = ((Mon1.MHitFrames / 2) / Diablo.FrameSkip) + MonList(Monster).MonActCounter
                    Case 7 'Facing top
                        tmpByte = MonList(Monster).MonActCounter
                End Select
            Else
                ' Any other action, including 4, uses the counter directly, so those images are
                ' not split by facing.
                tmpByte = MonList(Monster).MonActCounter
            End If
        Else
            ' Mirrors the branch above with Mon2's frame counts.
            If MonList(Monster).MonAction = 1 Then 'Standing
                tmpByte = (MonList(Monster).Facing * (Mon2.MWalkFrames / 8)) / Diablo.FrameSkip
            ElseIf MonList(Monster).MonAction = 2 Or MonList(Monster).MonAction = 5 Then  'Walking
                tmpByte = MonList(Monster).MonActCounter + ((MonList(Monster).Facing * (Mon2.MWalkFrames / 8)) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = 3 Then  'Attacking
                tmpByte = MonList(Monster).MonActCounter + ((MonList(Monster).Facing * (Mon2.MAttFrames / 8)) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = 6 Then 'Take damage
                Select Case MonList(Monster).Facing
                    Case 0 'Facing top-left
                        tmpByte = MonList(Monster).MonActCounter
                    Case 1 'Facing left
                        tmpByte = MonList(Monster).MonActCounter
                    Case 2 'Facing bottom-left
                        tmpByte = MonList(Monster).MonActCounter
                    Case 3 'Facing bottom
                        tmpByte = ((Mon2.MHitFrames / 2) / Diablo.FrameSkip) + MonList(Monster).MonActCounter
                    Case 4 'Facing bottom-right
                        tmpByte = ((Mon2.MHitFrames / 2) / Diablo.FrameSkip) + MonList(Monster).MonActCounter
                    Case 5 'Facing right
                        tmpByte = ((Mon2.MHitFrames / 2) / Diablo.FrameSkip) + MonList(Monster).MonActCounter
                    Case 6 'Facing top-right
                        tmpByte = ((Mon2.MHitFrames / 2) / Diablo.FrameSkip) + MonList(Monster).MonActCounter
                    Case 7 'Facing top
                        tmpByte = MonList(Monster).MonActCounter
                End Select
            Else
                tmpByte = MonList(Monster).MonActCounter
            End If
        End If

        Return tmpByte
    End Function


    ''' <summary>
    ''' Aims the monster at the player's map cell (screen origin plus the player's screen offset)
    ''' and picks a single-cell step, storing it as Facing.
    ''' </summary>
    Public Function GetMonMoveDir(ByVal Monster As Mon_Individual) As Mon_Individual
        Dim Movex As SByte
        Dim Movey As SByte

        Monster.DestX = GameVars.ScrLhsX + GameVars.CharX
        Monster.DestY = GameVars.ScrTopY + GameVars.CharY

        ' Movex and Movey are the signs of the distance on each axis, so the first candidate step
        ' is the straight or diagonal cell nearest the target.
        If Monster.X > Monster.DestX Then
            Movex = -1
        ElseIf Monster.X < Monster.DestX Then
            Movex = 1
        Else
            Movex = 0
        End If

        If Monster.Y > Monster.DestY Then
            Movey = -1
        ElseIf Monster.Y < Monster.DestY Then
            Movey = 1
        Else
            Movey = 0
        End If

        ' When the direct cell is blocked, the alternatives are tried in a fixed order and the
        ' first walkable one wins. A diagonal tries its two axis steps, then the two neighbouring
        ' diagonals. A straight step tries its two adjacent diagonals.
        If Not WalkCell(Monster.X + Movex, Monster.Y + Movey) Then
            ' For example, a monster at (10,10) chasing a player at (8,12) wants (9,11). If that
            ' is blocked and (9,10) is walkable, Movey becomes 0 and the monster faces 1 (left).
            If Movex = -1 And Movey = 1 Then  'Towards char is top-left
                If WalkCell(Monster.X - 1, Monster.Y) Then   'Left of char
                    Movey = 0
                ElseIf WalkCell(Monster.X, Monster.Y + 1) Then   'Top of char
                    Movex = 0
                ElseIf WalkCell(Monster.X - 1, Monster.Y - 1) Then  'Towards char's next square bottom-left
                    Movey = -1
                ElseIf WalkCell(Monster.X + 1, Monster.Y + 1) Then    'Towards char's next square top-right
                    Movex = 1
                Else
                    ' With no walkable choice the step becomes 0,0, which the block after the
                    ' search turns into standing still.
                    Movex = 0
                    Movey = 0
                End If
            ElseIf Movex = -1 And Movey = 0 Then  'Towards char is left
                If WalkCell(Monster.X - 1, Monster.Y + 1) Then   'Top of char
                    Movey = 1
                ElseIf WalkCell(Monster.X - 1, Monster.Y - 1) Then   'Bottom of char
                    Movey = -1                                        '1 Square left of char
                Else
                    Movex = 0                                      'Last resort- hope monster can move
                    Movey = 0                                    'around and catch up with char.
                End If
            ElseIf Movex = -1 And Movey = -1 Then 'Towards char is bottom-left
                If WalkCell(Monster.X - 1, Monster.Y) Then   'Left of char
                    Movey = 0
                ElseIf WalkCell(Monster.X, Monster.Y - 1) Then    'Bottom of char
                    Movex = 0
                ElseIf WalkCell(Monster.X - 1, Monster.Y + 1) Then  'Towards char's next square top left
                    Movey = 1
                ElseIf WalkCell(Monster.X + 1, Monster.Y - 1) Then  'Towards char's next square bottom right
                    Movex = 1
                Else
                    Movex = 0
                    Movey = 0
                End If
            ElseIf Movex = 0 And Movey = -1 Then 'Towards char is bottom
                If WalkCell(Monster.X + 1, Monster.Y - 1) Then   'Towards char's next square bottom-right
                    Movex = 1
                ElseIf WalkCell(Monster.X - 1, Monster.Y - 1) Then   'Towards char's next square bottom-left
                    Movex = -1
                Else
                    Movex = 0
                    Movey = 0
                End If
            ElseIf Movex = 1 And Movey = -1 Then  'Towards char is bottom-right
                If WalkCell(Monster.X + 1, Monster.Y) Then  'Right of char
                    Movey = 0
                ElseIf WalkCell(Monster.X, Monster.Y - 1) Then
                    Movex = 0
                ElseIf WalkCell(Monster.X + 1, Monster.Y + 1) Then
                    Movey = 1
                ElseIf WalkCell(Monster.X - 1, Monster.Y - 1) Then
                    Movex = -1
                Else
                    Movex = 0
                    Movey = 0
                End If
            ElseIf Movex = 1 And Movey = 0 Then  'Towards char is right
                If WalkCell(Monster.X + 1, Monster.Y + 1) Then  'Top-right of char
                    Movey = 1
                ElseIf WalkCell(Monster.X + 1, Monster.Y - 1) Then
                    Movey = -1
                Else
                    Movex = 0
                    Movey = 0
                End If
            ElseIf Movex = 1 And Movey = 1 Then  'Towards char is top-right
                If WalkCell(Monster.X + 1, Monster.Y) Then  'Right of char
                    Movey = 0
                ElseIf WalkCell(Monster.X, Monster.Y + 1) Then
                    Movex = 0
                ElseIf WalkCell(Monster.X + 1, Monster.Y - 1) Then
                    Movey = -1
                ElseIf WalkCell(Monster.X - 1, Monster.Y + 1) Then
                    Movex = -1
                Else
                    Movex = 0
                    Movey = 0
                End If
            ElseIf Movex = 0 And Movey = 1 Then  'Towards char is top
                If WalkCell(Monster.X + 1, Monster.Y + 1) Then
                    Movex = 1
                ElseIf WalkCell(Monster.X - 1, Monster.Y + 1) Then
                    Movex = -1
                Else
                    Movex = 0
                    Movey = 0
                End If
            End If
        End If

        ' A zero step makes the destination the monster's own cell and sets action 1 (standing),
        ' leaving Facing as it was. Every other step only updates Facing and leaves MonAction
        ' unchanged.
        If Movex = 0 And Movey = 0 Then
            Monster.DestX = Monster.X
            Monster.DestY = Monster.Y
            Monster.MonAction = 1
        ElseIf Movex = -1 And Movey = 1 Then
            Monster.Facing = 0
        ElseIf Movex = -1 And Movey = 0 Then
            Monster.Facing = 1
        ElseIf Movex = -1 And Movey = -1 Then
            Monster.Facing = 2
        ElseIf Movex = 0 And Movey = -1 Then
            Monster.Facing = 3
        ElseIf Movex = 1 And Movey = -1 Then
            Monster.Facing = 4
        ElseIf Movex = 1 And Movey = 0 Then
            Monster.Facing = 5
        ElseIf Movex = 1 And Movey = 1 Then
            Monster.Facing = 6
        ElseIf Movex = 0 And Movey = 1 Then
            Monster.Facing = 7
        End If

        Return Monster
    End Function

    ''' <summary>
    ''' Moves a walking monster (action 2) one cell in its Facing direction and updates the
    ''' HasMonster flags. Any other action returns the monster with the same position.
    ''' </summary>
    Public Function ChangeMonCell(ByVal Monster As Mon_Individual) As Mon_Individual
        Dim tmpMon As Mon_Individual
        tmpMon = Monster

        UpdateHasMonster()

        If Monster.MonAction = 2 Then
            If Monster.Facing = 0 Then  'Top left
                If Map.MonCheckValid(Monster.X - 1, Monster.Y + 1) Then
                    Monster.X = Monster.X - 1
                    Monster.Y = Monster.Y + 1
                Else
                    ' A rejected target returns the value saved at entry and leaves both cells'
                    ' HasMonster flags untouched.
                    Return tmpMon
                End If
            ElseIf Monster.Facing = 1 Then  'Left
                If Map.MonCheckValid(Monster.X - 1, Monster.Y) Then
                    Monster.X = Monster.X - 1
                Else
                    Return tmpMon
                End If
            ElseIf Monster.Facing = 2 Then  'Bottom left
                If Map.MonCheckValid(Monster.X - 1, Monster.Y - 1) Then
                    Monster.X = Monster.X - 1
                    Monster.Y = Monster.Y - 1
                Else
                    Return tmpMon
                End If
            ElseIf Monster.Facing = 3 Then  'Bottom
                If Map.MonCheckValid(Monster.X, Monster.Y - 1) Then
                    Monster.Y = Monster.Y - 1
                Else
                    Return tmpMon
                End If
            ElseIf Monster.Facing = 4 Then  'Bottom right
                If Map.MonCheckValid(Monster.X + 1, Monster.Y - 1) Then
                    Monster.X = Monster.X + 1
                    Monster.Y = Monster.Y - 1
                Else
                    Return tmpMon
                End If
            ElseIf Monster.Facing = 5 Then  'Right
                If Map.MonCheckValid(Monster.X + 1, Monster.Y) Then
                    Monster.X = Monster.X + 1
                Else
                    Return tmpMon
                End If
            ElseIf Monster.Facing = 6 Then  'Top right
                If Map.MonCheckValid(Monster.X + 1, Monster.Y + 1) Then
                    Monster.X = Monster.X + 1
                    Monster.Y = Monster.Y + 1
                Else
                    Return tmpMon
                End If
            ElseIf Monster.Facing = 7 Then  'Top
                If Map.MonCheckValid(Monster.X, Monster.Y + 1) Then
                    Monster.Y = Monster.Y + 1
                Else
                    Return tmpMon
                End If
            End If
            ' The old cell is cleared and the new one marked only after the move succeeds.
            Map.MapList(tmpMon.X, tmpMon.Y).HasMonster = False
            ' Setting after clearing means that if X and Y did not change (a Facing outside 0 to
            ' 7), the cell still ends up marked as occupied.
            Map.MapList(Monster.X, Monster.Y).HasMonster = True
        End If

        Return Monster
    End Function

    ''' <summary>
    ''' Returns the pixel shift, along x or y, of a walking monster inside its cell. It is 0 when
    ''' the monster is not walking (action 2) or the level is 0.
    ''' </summary>
    Public Function MonMoveOffset(ByVal DirType As String, ByVal Monster As Mon_Individual) As Int16 'DirType is "x" or "y"
        Dim NoOfT As Int16 'Total number of steps for monster to complete its move
        Dim TypeOffset As Byte 'Max width OR height
        Dim Steps As Int16
        Dim SquareOffset As Int16

        If Not Monster.MonAction = 2 Then
            SquareOffset = 0
        ElseIf GameVars.LevelNo = 0 Then
            SquareOffset = 0 'No monster movement on Level 0 (town)
        Else
            If Monster.MonType = 1 Or Monster.MonType = 3 Then
                ' NoOfT is the number of walk frames per facing after FrameSkip. A Mon2 whose
                ' folder is "Mage" is fixed at 1, which always yields offset 0 because Steps is
                ' then 0.
                NoOfT = (Mon1.MWalkFrames / 8) / Diablo.FrameSkip
            Else
                If Mon2.MonFolder = "Mage" Then
                    NoOfT = 1
                Else
                    NoOfT = (Mon2.MWalkFrames / 8) / Diablo.FrameSkip
                End If
            End If
            ' Steps runs 0, -1, -2 … in the first half of the walk and then counts back up to 0.
            ' For example, NoOfT 4 gives counters 0 to 3 the values 0, -1, 1, 0.
            If Monster.MonActCounter < NoOfT / 2 Then
                Steps = Monster.MonActCounter * -1
            Else
                Steps = (NoOfT - 1) - Monster.MonActCounter
            End If

            ' NoOfT can round to 0 when the frame count is small relative to FrameSkip. The check
            ' keeps the divisions below from being reached.
            If NoOfT = 0 Then 'Stop div by 0 error
                SquareOffset = 0
            ElseIf DirType = "x" Then
                ' TypeOffset is a Byte, so half a tile's width or height must not exceed 255.
                TypeOffset = Diablo.wid / 2
                If Monster.Facing = 0 Then
                    SquareOffset = 0
                ElseIf Monster.Facing = 1 Then
                    SquareOffset = (TypeOffset / NoOfT) * Steps
                ElseIf Monster.Facing = 2 Then
                    ' Facings 2 and 6 move at twice the rate on x (dividing by NoOfT/2), and
                    ' facings 0 and 4 do not shift on x. On y the same roles fall to facings 0 and
                    ' 4, and to 2 and 6. For example, width 64, NoOfT 4, Facing 2 and Steps -1
                    ' give 32 / 2 * -1 = -16.
                    SquareOffset = TypeOffset / (NoOfT / 2) * Steps
                ElseIf Monster.Facing = 3 Then
                    SquareOffset = (TypeOffset / NoOfT) * Steps
                ElseIf Monster.Facing = 4 Then
                    SquareOffset = 0
                ElseIf Monster.Facing = 5 Then
                    SquareOffset = ((TypeOffset / NoOfT) * Steps) * -1
                ElseIf Monster.Facing = 6 Then
                    SquareOffset = (TypeOffset / (NoOfT / 2) * Steps) * -1
                ElseIf Monster.Facing = 7 Then
                    SquareOffset = ((TypeOffset / NoOfT) * Steps) * -1
                End If
            Else
                TypeOffset = Diablo.hei / 2
                If Monster.Facing = 0 Then
                    SquareOffset = (TypeOffset / (NoOfT / 2) * Steps) * -1
                ElseIf Monster.Facing = 1 Then
                    SquareOffset = ((TypeOffset / NoOfT) * Steps) * -1
                ElseIf Monster.Facing = 2 Then
                    SquareOffset = 0
                ElseIf Monster.Facing = 3 Then
                    SquareOffset = (TypeOffset / NoOfT) * Steps
                ElseIf Monster.Facing = 4 Then
                    SquareOffset = TypeOffset / (NoOfT / 2) * Steps
                ElseIf Monster.Facing = 5 Then
                    SquareOffset = (TypeOffset / NoOfT) * Steps
                ElseIf Monster.Facing = 6 Then
                    SquareOffset = 0
                ElseIf Monster.Facing = 7 Then
                    SquareOffset = ((TypeOffset / NoOfT) * Steps) * -1
                End If
            End If
            ' Facings 1, 3, 5 and 7 are clamped to half a TypeOffset (±16 for width 64) and the
            ' others to a full TypeOffset (±32).
            If Monster.Facing = 1 Or Monster.Facing = 3 Or Monster.Facing = 5 Or Monster.Facing = 7 Then
                If SquareOffset > TypeOffset / 2 Then SquareOffset = TypeOffset / 2
                If SquareOffset < (TypeOffset / 2) * -1 Then SquareOffset = (TypeOffset / 2) * -1
            Else
                If SquareOffset > TypeOffset Then SquareOffset = TypeOffset
                If SquareOffset < TypeOffset * -1 Then SquareOffset = TypeOffset * -1

            End If
        End If

        Return SquareOffset
    End Function

    ''' <summary>
    ''' Resolves the player's weapon or spell attack on cell X,Y and returns True only if it hit. It
    ''' may stagger, kill or, for mages, relocate the monster.
    ''' </summary>
    Public Function HitMon(ByVal X As Short, ByVal Y As Short, ByVal SpellOrWeap As SByte) As Boolean
        Dim MonNo As SByte

        'SpellOrWeap = -1 for weapon. Else contains spell number.

        Dim rGen As New Random()
        Dim Damage As Int16 = 0
        Dim ToHit As Int16
        Dim DamAdd As Byte = 0
        Dim Success As Boolean = False
        Dim HitOK As Boolean = False
        Dim CharLevel As Byte
        Dim count As Byte
        Dim tmpMonScr As Mon_Screen
        Dim XOffset As SByte
        Dim YOffset As SByte

        If MonScrList.Count = 0 Then Return False

        'Check whether monster exists on screen and populate appropriate stats
        For count = 0 To MonScrList.Count - 1
            MonNo = MonScrList(count).MonNo
            If MonNo = -1 Then Return False
            If MonList(MonNo).X = X And MonList(MonNo).Y = Y Then
                If Not MonList(MonNo).MonDead And Not MonList(MonNo).MonAction = 4 Then
                    Success = True
                    Exit For
                End If
            End If
        Next

        If Success Then
            ' Armour and level come from Mon1 for type 1, Mon2 for type 2, and MonU for anything
            ' else. Sounds, however, use Mon1's folder for type 3.
            If MonList(MonNo).MonType = 1 Then
                ToHit = Mon1.AC
                CharLevel = Mon1.MonLevel
            ElseIf MonList(MonNo).MonType = 2 Then
                ToHit = Mon2.AC
                CharLevel = Mon2.MonLevel
            Else
                ToHit = MonU.AC
                CharLevel = MonU.MonLevel
            End If
            ' Class bonus: "r" gets +20 only with ranged weapons, "w" gets +10 ranged and +20
            ' otherwise (spells included), and "s" gets +20 only with spells.
            If CharVar.CharPrefix = "r" Then
                If CharVar.IsRanged And SpellOrWeap = -1 Then DamAdd = 20
            ElseIf CharVar.CharPrefix = "w" Then
                If CharVar.IsRanged And SpellOrWeap = -1 Then
                    DamAdd = 10
                Else
                    DamAdd = 20
                End If
            ElseIf CharVar.CharPrefix = "s" Then
                If SpellOrWeap <> -1 Then DamAdd = 20
            End If

            If SpellOrWeap = -1 Then
                ' Chance to hit in percent is 50 + Dex/2 + level - AC + bonus. For example, Dex
                ' 30, level 5, AC 20 and bonus 20 give 70, so a roll of 1 to 70 hits.
                If rGen.Next(1, 101) <= (50 + (CharVar.CurrDex / 2) + CharVar.Level) - ToHit + DamAdd Then
                    If MonList(MonNo).MonType = 1 Or MonList(MonNo).MonType = 3 Then
                        ' Next(1, 3) picks hit sound 1 or 2.
                        SoundPlay(Mon1.MonFolder & "\h" & CStr(rGen.Next(1, 3)) & ".wav")
                    Else
                        SoundPlay(Mon2.MonFolder & "\h" & CStr(rGen.Next(1, 3)) & ".wav")
                    End If
                    ' Weapon damage is drawn inclusively from MinDam to MaxDam, then fire and
                    ' lightning damage are added. Only melee hits reduce weapon durability.
                    Damage = rGen.Next(CharVar.MinDam, CharVar.MaxDam + 1)
                    Damage += CharVar.FireDam + CharVar.LightningDam
                    MonList(MonNo).CurrHP -= Damage
                    HitOK = True
                    If Not CharVar.IsRanged Then RemDurability("W"c)
                End If
            Else
                If rGen.Next(1, 101) <= (50 + (CharVar.CurrDex / 2) + CharVar.Level) - ToHit + DamAdd Then
                    If MonList(MonNo).MonType = 1 Or MonList(MonNo).MonType = 3 Then
                        SoundPlay(Mon1.MonFolder & "\h" & CStr(rGen.Next(1, 3)) & ".wav")
                    Else
                        SoundPlay(Mon2.MonFolder & "\h" & CStr(rGen.Next(1, 3)) & ".wav")
                    End If
                    ' Spell damage is drawn inclusively from the spell's minimum to its maximum,
                    ' with no elemental bonus added.
                    Damage = rGen.Next(GetSpellMin(SpellOrWeap), GetSpellMax(SpellOrWeap) + 1)
                    MonList(MonNo).CurrHP -= Damage
                    HitOK = True
                End If
            End If

            If HitOK Then
                ' A hit of at least the monster's level plus 3 restarts its take-damage animation.
                ' A level 5 monster needs 8 damage.
                If Damage >= CharLevel + 3 Then
                    MonList(MonNo).MonAction = 6
                    MonList(MonNo).MonActCounter = 0
                End If
                If CharVar.PercentStealLife > 0 Then
                    ' Life and mana steal both take Damage times the percentage divided by 100,
                    ' capped at the player's maximum. For example, 40 damage at 10% restores 4.
                    CharVar.CurrHP += (Damage * CharVar.PercentStealLife) / 100
                    If CharVar.CurrHP > CharVar.MaxHP Then CharVar.CurrHP = CharVar.MaxHP
                End If
                If CharVar.PercentStealMana > 0 Then
                    CharVar.CurrMana += (Damage / 100) * CharVar.PercentStealMana
                    If CharVar.CurrMana > CharVar.MaxMana Then CharVar.CurrMana = CharVar.MaxMana
                End If
            End If

            ' At 0 HP or below the monster enters action 4, which the search above then skips. XP
            ' scales by 10% per level the monster is above the player: 100 XP at monster level 8
            ' against player level 5 gives 130.
            If MonList(MonNo).CurrHP <= 0 Then
                MonList(MonNo).MonAction = 4
                MonList(MonNo).MonActCounter = 0
                If MonList(MonNo).MonType = 1 Then
                    AddXP(Mon1.XP * (1 + 0.1 * (Mon1.MonLevel - CharVar.Level)))
                    SoundPlay(Mon1.MonFolder & "\d" & CStr(rGen.Next(1, 3)) & ".wav")
                ElseIf MonList(MonNo).MonType = 2 Then
                    AddXP(Mon2.XP * (1 + 0.1 * (Mon2.MonLevel - CharVar.Level)))
                    SoundPlay(Mon2.MonFolder & "\d" & CStr(rGen.Next(1, 3)) & ".wav")
                Else
                    AddXP(MonU.XP * (1 + 0.1 * (MonU.MonLevel - CharVar.Level)))
                    SoundPlay(MonU.MonFolder & "\d" & CStr(rGen.Next(1, 3)) & ".wav")
                End If
            ElseIf (MonList(MonNo).MonType = 1 And Mon1.MonFolder = "Mage") Or (MonList(MonNo).MonType = 2 And Mon2.MonFolder = "Mage") Then
                ' A surviving mage has a 50% chance (rolls 50 to 99) to jump up to 3 cells on each
                ' axis. It stays put if the target cell fails MonCheckValid or already holds a
                ' monster.
                If rGen.Next(0, 100) > 49 Then
                    XOffset = rGen.Next(-3, 4)
                    YOffset = rGen.Next(-3, 4)
                    If Not Map.MonCheckValid(X + XOffset, Y + YOffset) Then Return HitOK
                    If Map.MapList(X + XOffset, Y + YOffset).HasMonster Then Return HitOK
                    MonList(MonNo).X = X + XOffset
                    MonList(MonNo).Y = Y + YOffset
                    tmpMonScr.MonNo = MonNo
                    tmpMonScr.MonLos = LineOfSight(MonNo)
                    ' count still indexes the matched entry because the search loop exited there,
                    ' so that screen entry is refreshed with the new line of sight.
                    MonScrList(count) = tmpMonScr
                End If
            End If
        End If
        Return HitOK

    End Function
End Module
End Namespace
