' Keeps every arrow, monster missile and spell effect in the shared RList array and moves each one
' through firing, stepping, hit testing and drawing. LoadRanged must run first: it loads the arrow
' frames and the firing sound, and marks the list empty with the ActX = -1 sentinel. FireRanged
' charges mana, appends entries, picks their direction with GetMissilePic, and hands Wall of Fire
' and Stone Curse to their own helpers. MoveRanged steps the live entries on an accumulated timer
' and calls MissileHit for each one, which only marks entries dead. ResetRangedList shrinks the
' array once nothing is alive. DrawRanged erases each entry's last rectangle through DrawRangedBG,
' draws it again and records the new bounds.
Imports System.Drawing


Namespace PDiablo
Public Module Ranged
    
    ''' <summary>
    ''' One projectile. For moving missiles MissPic is a direction index from 0 to 15. For Greater
    ''' Fireball it packs direction * ActSpellPics.Length plus the animation frame. For stationary
    ''' spells it is just the frame number.
    ''' </summary>
    Structure RangedList
        Dim ActX As Short        'Actual X
        Dim ActY As Short        'Actual Y
        Dim DestX As Short       'Destination X - Cell location
        Dim DestY As Short       'Destination Y - Cell location
        Dim MissType As Byte     '0-Empty, 1-Arrow, 2-Spell, 3-Barrel, 4-Axe
        Dim SpellNum As SByte    'Spell Number
        Dim FiredBy As String    'Character or Monster prefix
        Dim MoveSpeed As Short '0-Slowest -> 4-Fastest
        Dim MissPic As Byte      'Missile Picture
        ''' <summary>
        ''' Dead entries stay in the array and every loop skips them until ResetRangedList rebuilds
        ''' it.
        ''' </summary>
        Dim MissDead As Boolean
        ''' <summary>
        ''' For Inferno and Wall of Fire this is elapsed time, compared with the spell's Duration.
        ''' For Lightning it is a step count that sets how many bolt segments DrawLightning draws.
        ''' </summary>
        Dim MissTimer As Integer
        ''' <summary>
        ''' XL and YT are the last drawn left and top in unscaled pixels, but XR and YB hold the
        ''' width and height, not the right and bottom edges. All four are zero until the entry has
        ''' been drawn.
        ''' </summary>
        Dim RBounds As Map.RedrawBounds
    End Structure

    ''' <summary>
    ''' A single entry with ActX = -1 marks the list as empty. FireRanged reuses index 0 in that
    ''' state instead of growing the array.
    ''' </summary>
    Dim RList(0) As RangedList
    Private ArrowSound As Sound
    Public MonRangedPics As List(Of Image)
    Public MonRangedPics2 As List(Of Image)    'For undead missile

    Private RangedPics(15) As Image
    ''' <summary>
    ''' Sums Diablo.TimerInt across MoveRanged calls, so missiles step only once 50 has been
    ''' reached.
    ''' </summary>
    Private TempRSpeed As Short = 0
    Sub LoadRanged()

        RList(0).ActX = -1

        ' File names use three digits, so indices below 10 get an extra zero: 5 loads Arrow005.png
        ' and 12 loads Arrow012.png.
        For i As Byte = 0 To 15
            If i < 10 Then
                RangedPics(i) = DiabGetImage("Missiles\Arrows\Arrow00" & i & ".png")
            Else
                RangedPics(i) = DiabGetImage("Missiles\Arrows\Arrow0" & i & ".png")
            End If
        Next

        ArrowSound = New Sound(Diablo.MainLoc & "Sounds\FireArrow.wav")

    End Sub

    ''' <summary>
    ''' Adds one or more entries for a shot from StartX/StartY towards DestX/DestY. Spells use
    ''' ActiveSpell and the Spells table, and the shot is dropped before any entry is made if mana
    ''' is short. FiredBy "c" is treated as the character everywhere else in this module.
    ''' </summary>
    Sub FireRanged(ByVal FiredBy As String, ByVal RangedType As Byte, ByVal StartX As Short, ByVal StartY As Short, ByVal DestX As Short, ByVal DestY As Short)
        If GameVars.LevelNo = 0 Then Exit Sub

        Dim RIndex As Short
        Dim RangedLoc As CellLoc
        Dim manacost As Byte


        ' Mana cost falls by ManaSLvlDec for each spell level above 1, is scaled by CharPrefix,
        ' and is then raised to MinManaCost. For example, cost 10, decrement 1 and level 3 give 8;
        ' prefix "s" halves that to 4, and a minimum of 5 lifts it to 5.
        If RangedType = 2 Then
            manacost = Spells(ActiveSpell).ManaCost
            manacost = Math.Max(0, manacost - (Spells(ActiveSpell).ManaSLvlDec * (Spells(ActiveSpell).SpellLvl - 1)))
            If CharVar.CharPrefix = "r" Then
                ' The division yields a Double that is rounded when stored back into the Byte, so
                ' 7 becomes 5.25 and then 5.
                manacost = manacost * 3 / 4
            ElseIf CharVar.CharPrefix = "s" Then
                manacost = manacost / 2
            End If
            If manacost < Spells(ActiveSpell).MinManaCost Then manacost = Spells(ActiveSpell).MinManaCost

            If CharVar.CurrMana < manacost Then
                SoundPlay(CharVar.SoundPrefix & "\NoMana.wav") : Exit Sub
            End If
        End If

        ' Either reuse the sentinel slot or grow the array by one and take the new last index.
        ' Fields that are not set below keep their default value of zero.
        If RList.Length = 1 And RList(0).ActX = -1 Then
            RIndex = 0
        Else
            ReDim Preserve RList(RList.Length)
            RIndex = RList.Length - 1
        End If

        ' ActX/ActY start from the pixel position that DiaMain.GetPixelCellLoc returns for the
        ' start point, not from StartX/StartY directly.
        RangedLoc = DiaMain.GetPixelCellLoc(StartX, StartY)

        RList(RIndex).ActX = RangedLoc.x
        RList(RIndex).ActY = RangedLoc.y
        RList(RIndex).DestX = DestX
        RList(RIndex).DestY = DestY
        RList(RIndex).MissType = RangedType
        RList(RIndex).FiredBy = FiredBy
        RList(RIndex).MoveSpeed = 1
        RList(RIndex).MissDead = False

        If RangedType = 2 Then 'Spells
            ' Spell images are placed by their top-left corner, so the start point is moved back
            ' by half of Diablo.wid and Diablo.hei.
            RList(RIndex).ActX = RList(RIndex).ActX - Diablo.wid / 2
            RList(RIndex).ActY = RList(RIndex).ActY - Diablo.hei / 2
            RList(RIndex).SpellNum = ActiveSpell
            CharVar.CurrMana -= manacost
            DrawMainBottom(False)

            If RList(RIndex).SpellNum = 2 Then 'Greater Fireball
                ' Multiplying by ActSpellPics.Length leaves the frame part at zero. MoveRanged and
                ' DrawRanged split the value again with Mod and division. MissPic is a Byte, so
                ' direction times the frame count must stay within 255.
                RList(RIndex).MissPic = GetMissilePic(RIndex) * ActSpellPics.Length
                Dim i As Integer
                Dim RandSpot As New Random()

                ' The counter starts at 2, so spell level 2 gives a limit of 5 and adds four more
                ' fireballs (i = 2 to 5).
                For i = 2 To 4 + (Spells(2).SpellLvl / 2)
                    ReDim Preserve RList(RList.Length)
                    ' Each extra fireball starts at the same point as the first one but is given a
                    ' random direction from 0 to 15, packed the same way.
                    RList(RList.Length - 1).ActX = RangedLoc.x - (Diablo.wid / 2)
                    RList(RList.Length - 1).ActY = RangedLoc.y - (Diablo.hei / 2)
                    RList(RList.Length - 1).MissType = RangedType
                    RList(RList.Length - 1).FiredBy = FiredBy
                    RList(RList.Length - 1).MoveSpeed = 1
                    RList(RList.Length - 1).MissDead = False
                    RList(RList.Length - 1).SpellNum = ActiveSpell
                    RList(RList.Length - 1).MissPic = RandSpot.Next(0, 16) * ActSpellPics.Length
                Next

            ElseIf RList(RIndex).SpellNum = 6 Then 'Inferno
                RList(RIndex).MissPic = 0
                RList(RIndex).MissTimer = 0
                ' Inferno does not travel. It is centred on the destination and only animates
                ' until its Duration runs out in MoveRanged.
                RList(RIndex).ActX = DestX - Diablo.wid / 2
                RList(RIndex).ActY = DestY - Diablo.hei / 2

            ElseIf RList(RIndex).SpellNum = 8 Then 'Wall of Fire
                FireWall(RIndex, DestX, DestY)

            ElseIf RList(RIndex).SpellNum = 12 Then 'Flash
                RList(RIndex).MissPic = 0
                ' Adds half the difference between the cell size and the first spell frame, so the
                ' flash image is centred on the start cell.
                RList(RIndex).ActX = RList(RIndex).ActX + (Diablo.wid / 2 - ActSpellPics(0).Width / 2)
                RList(RIndex).ActY = RList(RIndex).ActY + (Diablo.hei / 2 - ActSpellPics(0).Height / 2)

            ElseIf RList(RIndex).SpellNum = 13 Then 'Stone Curse
                ' StoneCurse marks this entry dead at once, so it is never moved or drawn.
                StoneCurse(RIndex)

            Else
                RList(RIndex).MissPic = GetMissilePic(RIndex)
            End If

        Else
            ' Arrows and monster missiles store only a direction in MissPic. A character's shot
            ' also calls RemDurability with "O"c.
            RList(RIndex).SpellNum = 0
            RList(RIndex).MissPic = GetMissilePic(RIndex)
            If FiredBy = "c" Then
                RemDurability("O"c)
            End If
        End If

        If RangedType = 1 Then 'Arrow

            ArrowSound.DiabPlaySnd()
        ElseIf RangedType = 3 Or RangedType = 4 Or RangedType = 5 Then 'Barrel/Axe/Spear
        End If

    End Sub

    ''' <summary>
    ''' Uses the vector from ActX/ActY to DestX/DestY of entry c, so those fields must be set before
    ''' the call. In each quadrant the angle is measured from the vertical axis. The return type is
    ''' untyped.
    ''' </summary>
    Function GetMissilePic(ByVal c As Short)
        Dim AngMod As Double
        Dim xMod As Short
        Dim yMod As Short
        Dim PicNum

        xMod = RList(c).DestX - RList(c).ActX
        yMod = RList(c).DestY - RList(c).ActY
        PicNum = 0

        ' This returns one of 16 direction indices: 0 is down, 4 is left, 8 is up and 12 is right.
        ' Bands at 27, 50, 66 and 78 degrees split each quadrant. For example, dx -10 and dy 10
        ' give 45 degrees, which is index 1. A target straight up gives 8 and straight right
        ' gives 12. A zero vector gives NaN here and falls through to 4.
        If xMod <= 0 And yMod >= 0 Then
            AngMod = Math.Atan((xMod * -1) / yMod) * 180 / Math.PI
            If AngMod <= 27 Then
                PicNum = 0
            ElseIf AngMod <= 50 Then
                PicNum = 1
            ElseIf AngMod <= 66 Then
                PicNum = 2
            ElseIf AngMod <= 78 Then
                PicNum = 3
            Else
                PicNum = 4
            End If
        ElseIf xMod <= 0 And yMod < 0 Then
            AngMod = Math.Atan((xMod * -1) / (yMod * -1)) * 180 / Math.PI
            If AngMod <= 27 Then
                PicNum = 8
            ElseIf AngMod <= 50 Then
                PicNum = 7
            ElseIf AngMod <= 66 Then
                PicNum = 6
            ElseIf AngMod <= 78 Then
                PicNum = 5
            Else
                PicNum = 4
            End If
        ElseIf xMod > 0 And yMod < 0 Then
            AngMod = Math.Atan(xMod / (yMod * -1)) * 180 / Math.PI
            If AngMod <= 27 Then
                PicNum = 8
            ElseIf AngMod <= 50 Then
                PicNum = 9
            ElseIf AngMod <= 66 Then
                PicNum = 10
            ElseIf AngMod <= 78 Then
                PicNum = 11
            Else
                PicNum = 12
            End If
        ElseIf xMod > 0 And yMod >= 0 Then
            AngMod = Math.Atan(xMod / yMod) * 180 / Math.PI
            If AngMod <= 27 Then
                PicNum = 0
            ElseIf AngMod <= 50 Then
                PicNum = 15
            ElseIf AngMod <= 66 Then
                PicNum = 14
            ElseIf AngMod <= 78 Then
                PicNum = 13
            Else
                PicNum = 12
            End If
        End If

        Return PicNum
    End Function

    Function MoveRanged() As Boolean

        Dim i As Short
        Dim j As Byte
        Dim OnScreen As Boolean
        ' With a TimerInt of 20, the sum reaches 20, 40 and then 60, so the missiles step on every
        ' third call. Any amount above 50 is dropped when the sum resets to 0.
        TempRSpeed += Diablo.TimerInt

        If TempRSpeed >= 50 Then
            TempRSpeed = 0
        Else
            Return False
        End If

        ' Reset runs before the empty check, so a list whose entries are all dead collapses back
        ' to the sentinel here.
        ResetRangedList()
        If RList.Length = 1 And RList(0).ActX = -1 Then Return False

        For i = 0 To RList.Length - 1
            If Not RList(i).MissDead Then
                j = RList(i).MissPic

                ' j doubles as the movement direction, and OnScreen means the entry moves on this
                ' step.
                If RList(i).SpellNum = 2 Then
                    If j Mod ActSpellPics.Length = ActSpellPics.Length - 1 Then
                        j = (j - (j Mod ActSpellPics.Length)) / ActSpellPics.Length
                        OnScreen = True
                        ' A fireball moves twice per cycle: on the middle frame and on the last
                        ' one. With 8 frames and direction 3, MissPic runs from 25 to 31. At 28
                        ' and at 31 it moves in direction 3, and at 31 it drops back to 24 and the
                        ' increment below makes it 25, so later cycles start at frame 1.
                        RList(i).MissPic -= (ActSpellPics.Length - 1)
                    ElseIf j Mod ActSpellPics.Length = CInt(ActSpellPics.Length / 2) Then
                        j = (j - (j Mod ActSpellPics.Length)) / ActSpellPics.Length
                        OnScreen = True
                    Else
                        OnScreen = False
                    End If
                    RList(i).MissPic += 1

                ElseIf RList(i).SpellNum = 6 Or RList(i).SpellNum = 8 Then
                    ' Inferno and wall segments stay in place. Past SpellFrames, Inferno restarts
                    ' at frame 0, while a wall segment steps back three frames and so keeps
                    ' looping its last frames.
                    OnScreen = False
                    RList(i).MissPic += 1

                    If RList(i).MissPic > Spells(RList(i).SpellNum).SpellFrames Then
                        If RList(i).SpellNum = 6 Then
                            RList(i).MissPic = 0
                        Else
                            RList(i).MissPic -= 3
                        End If
                    End If
                    ' Adds one TimerInt per step, not per call, so Duration is counted in movement
                    ' steps of that size.
                    RList(i).MissTimer += Diablo.TimerInt
                    If RList(i).MissTimer > Spells(RList(i).SpellNum).Duration Then
                        RList(i).MissDead = True : DrawRangedBG(i)
                    End If
                ElseIf RList(i).SpellNum = 12 Then
                    ' Flash does not move. It lives for one pass through its frames and is
                    ' hit-tested on every step until then.
                    OnScreen = False
                    RList(i).MissPic += 1
                    If RList(i).MissPic > Spells(RList(i).SpellNum).SpellFrames Then
                        RList(i).MissDead = True : DrawRangedBG(i)
                    End If
                Else
                    OnScreen = True
                    ' Lightning moves like an arrow. Its MissTimer counts steps so that the drawn
                    ' bolt grows up to a cap of 4.
                    If RList(i).SpellNum = 10 Then 'Lightning
                        RList(i).MissTimer += 1
                    End If
                End If

                ' Each step moves the entry by one arrow frame's width or height for its
                ' direction: 0 moves down, 4 left, 8 up and 12 right, and the groups in between
                ' move diagonally. Spells use the arrow frame sizes as well, so j must be in the
                ' range 0 to 15.
                If OnScreen Then
                    If j = 0 Then
                        RList(i).ActY += RangedPics(j).Height
                    ElseIf j = 1 Or j = 2 Or j = 3 Then
                        RList(i).ActX -= RangedPics(j).Width
                        RList(i).ActY += RangedPics(j).Height
                    ElseIf j = 4 Then
                        RList(i).ActX -= RangedPics(j).Width
                    ElseIf j = 5 Or j = 6 Or j = 7 Then
                        RList(i).ActX -= RangedPics(j).Width
                        RList(i).ActY -= RangedPics(j).Height
                    ElseIf j = 8 Then
                        RList(i).ActY -= RangedPics(j).Height
                    ElseIf j = 9 Or j = 10 Or j = 11 Then
                        RList(i).ActX += RangedPics(j).Width
                        RList(i).ActY -= RangedPics(j).Height
                    ElseIf j = 12 Then
                        RList(i).ActX += RangedPics(j).Width
                    ElseIf j = 13 Or j = 14 Or j = 15 Then
                        RList(i).ActX += RangedPics(j).Width
                        RList(i).ActY += RangedPics(j).Height
                    End If
                End If

                ' Hit testing runs after the move, including for stationary spells, which are
                ' marked dead on their first hit.
                MissileHit(i)

                ' Leaving the MainTop area kills the entry and erases its last image.
                If RList(i).ActX < 0 Or RList(i).ActX >= MainTop.Width Or RList(i).ActY < 0 Or RList(i).ActY >= MainTop.Height Then
                    RList(i).MissDead = True : DrawRangedBG(i)
                End If
            End If
        Next

        Return True
    End Function

    Sub ResetRangedList(Optional ByVal ClearAll As Boolean = False)

        Dim i As Short
        Dim stillmissile As Boolean

        For i = 0 To RList.Length - 1
            If Not RList(i).MissDead Then stillmissile = True
        Next

        ' The array is only cut back when every entry is dead, or when a new map clears it. Until
        ' then, dead entries stay in place and are skipped, so the array only grows while any
        ' missile is alive.
        If Not stillmissile Or ClearAll Then
            ReDim RList(0)
            RList(0).ActX = -1
        End If
    End Sub

    Sub DrawRanged()     
        Dim b As Byte
        Dim i As Short

        For i = 0 To RList.Length - 1
            If Not RList(i).MissDead Then
                ' The previous rectangle is erased before the redraw, so a moving entry does not
                ' leave a trail.
                DrawRangedBG(i)

                If RList(i).MissType = 1 Then
                    Drawing.DrawOverlay(DrGr, New Rectangle(0, 0, RangedPics(RList(i).MissPic).Width, RangedPics(RList(i).MissPic).Height), RangedPics(RList(i).MissPic), RList(i).ActX / Diablo.ResType, RList(i).ActY / Diablo.ResType)
                    ' Drawing divides by Diablo.ResType, but the bounds stay in unscaled
                    ' coordinates, which is what DrawRangedBG expects.
                    RList(i).RBounds.XL = RList(i).ActX
                    RList(i).RBounds.XR = RangedPics(RList(i).MissPic).Width
                    RList(i).RBounds.YT = RList(i).ActY
                    RList(i).RBounds.YB = RangedPics(RList(i).MissPic).Height
                ElseIf RList(i).MissType = 2 Then

                    ' For Greater Fireball the Mod keeps only the frame part. Any frame above
                    ' SpellFrames then wraps: with SpellFrames 10, frame 12 becomes 2, while 10
                    ' itself is kept.
                    b = RList(i).MissPic

                    If RList(i).SpellNum = 2 Then 'Greater Fireball
                        b = b Mod ActSpellPics.Length
                    End If
                    If b > Spells(RList(i).SpellNum).SpellFrames Then b = b Mod Spells(RList(i).SpellNum).SpellFrames

                    If RList(i).SpellNum = 10 Then
                        DrawLightning(i)
                    Else
                        Drawing.DrawOverlay(DrGr, New Rectangle(0, 0, ActSpellPics(b).Width, ActSpellPics(b).Height), ActSpellPics(b), RList(i).ActX / Diablo.ResType, RList(i).ActY / Diablo.ResType)
                        RList(i).RBounds.XL = RList(i).ActX
                        RList(i).RBounds.XR = ActSpellPics(b).Width
                        RList(i).RBounds.YT = RList(i).ActY
                        RList(i).RBounds.YB = ActSpellPics(b).Height

                        ' After a Flash frame is drawn, DrawChar runs again.
                        If RList(i).SpellNum = 12 Then DrawChar()
                    End If

                ElseIf RList(i).MissType = 0 Then

                Else
                    ' Any other missile type indexes a monster image list with MissPic: type 5
                    ' uses MonRangedPics2 and the rest use MonRangedPics.
                    If RList(i).MissType = 5 Then
                        Drawing.DrawOverlay(DrGr, New Rectangle(0, 0, MonRangedPics2.Item(RList(i).MissPic).Width, MonRangedPics2.Item(RList(i).MissPic).Height), MonRangedPics2.Item(RList(i).MissPic), RList(i).ActX / Diablo.ResType, RList(i).ActY / Diablo.ResType)
                        RList(i).RBounds.XL = RList(i).ActX
                        RList(i).RBounds.XR = MonRangedPics2.Item(RList(i).MissPic).Width
                        RList(i).RBounds.YT = RList(i).ActY
                        RList(i).RBounds.YB = MonRangedPics2.Item(RList(i).MissPic).Height
                    Else
                        Drawing.DrawOverlay(DrGr, New Rectangle(0, 0, MonRangedPics.Item(RList(i).MissPic).Width, MonRangedPics.Item(RList(i).MissPic).Height), MonRangedPics.Item(RList(i).MissPic), RList(i).ActX / Diablo.ResType, RList(i).ActY / Diablo.ResType)
                        RList(i).RBounds.XL = RList(i).ActX
                        RList(i).RBounds.XR = MonRangedPics.Item(RList(i).MissPic).Width
                        RList(i).RBounds.YT = RList(i).ActY
                        RList(i).RBounds.YB = MonRangedPics.Item(RList(i).MissPic).Height
                    End If
                End If
            End If
        Next

    End Sub

    ''' <summary>
    ''' Copies the entry's last rectangle back from MainTop. It does nothing for an entry that has
    ''' never been drawn.
    ''' </summary>
    Sub DrawRangedBG(ByVal c As Short)
        'Redraw background


        If RList(c).RBounds.XL = 0 And RList(c).RBounds.XR = 0 And RList(c).RBounds.YT = 0 And RList(c).RBounds.YB = 0 Then Exit Sub
        ' The restore runs only when the rectangle reaches outside RDBounds. RDBounds.XR and YB
        ' are compared as right and bottom edges, while the entry's XR and YB are added to XL and
        ' YT as a width and height.
        If RList(c).RBounds.XL < RDBounds.XL Or RList(c).RBounds.XL + RList(c).RBounds.XR > RDBounds.XR Or RList(c).RBounds.YT < RDBounds.YT Or RList(c).RBounds.YT + RList(c).RBounds.YB > RDBounds.YB Then
            DiabDrawImagePart(MainTop, RList(c).RBounds.XL, RList(c).RBounds.YT, New Rectangle(RList(c).RBounds.XL, RList(c).RBounds.YT, RList(c).RBounds.XR, RList(c).RBounds.YB))
        End If
    End Sub

    ''' <summary>
    ''' Finds the map cell under the centre of the current image and tests it for a hit. The entry
    ''' dies on a hit, or when the cell's CellBg is not in the accepted set.
    ''' </summary>
    Sub MissileHit(ByVal c As Short)

        If RList(c).MissDead Then Exit Sub

        Dim tempx As Short
        Dim tempy As Short
        Dim cell As CellLoc
        Dim hit As Boolean
        Dim temp As Byte
        ' Screen cell coordinates from ClickCell are turned into map coordinates below by adding
        ' GameVars.ScrLhsX and ScrTopY.
        Dim temppic As Byte = RList(c).MissPic

        ' Flash damages a 3-by-3 block through FlashHit and never dies here; MoveRanged ends it
        ' when its frames run out.
        If RList(c).SpellNum = 2 Then
            temppic = temppic Mod ActSpellPics.Length
        ElseIf RList(c).SpellNum = 12 Then
            FlashHit(c) : Exit Sub
        End If

        If RList(c).MissType = 2 Then
            If temppic > Spells(RList(c).SpellNum).SpellFrames Then
                temppic = temppic Mod Spells(RList(c).SpellNum).SpellFrames
            End If
            ' The centre is measured with the spell frame's size for spells and with the arrow
            ' frame's size for every other type, monster missiles included.
            cell = ClickCell(RList(c).ActX + ActSpellPics(temppic).Width / 2, RList(c).ActY + ActSpellPics(temppic).Height / 2)
        Else
            cell = ClickCell(RList(c).ActX + RangedPics(temppic).Width / 2, RList(c).ActY + RangedPics(temppic).Height / 2)
        End If

        ' The character's arrows pass -1 and spells pass their SpellNum. Monster shots of type 1
        ' or 3 also pass -1, and any exception from MonHitCharRanged counts as a miss.
        If RList(c).FiredBy = "c" Then
            If RList(c).MissType = 1 Then 'Arow
                hit = HitMon(GameVars.ScrLhsX + cell.x, GameVars.ScrTopY + cell.y, -1)
            Else
                hit = HitMon(GameVars.ScrLhsX + cell.x, GameVars.ScrTopY + cell.y, RList(c).SpellNum)
            End If
        Else
            If RList(c).MissType = 1 Or RList(c).MissType = 3 Then
                Try
                    hit = MonHitCharRanged(GameVars.ScrLhsX + cell.x, GameVars.ScrTopY + cell.y, -1, RList(c).FiredBy)
                Catch
                    hit = False
                End Try
            Else
                Try
                    hit = MonHitCharRanged(GameVars.ScrLhsX + cell.x, GameVars.ScrTopY + cell.y, RList(c).SpellNum, RList(c).FiredBy)
                Catch
                    hit = False
                End Try
            End If
        End If

        ' MissDead was False on entry, so this simply records whether something was hit.
        RList(c).MissDead = hit

        If Not RList(c).MissDead Then 'Trap doors, etc
            ' A miss still ends the missile if its cell's CellBg is outside the listed values, and
            ' its last image is erased.
            temp = GetMapSquare(GameVars.ScrLhsX + cell.x, GameVars.ScrTopY + cell.y).CellBg
            If temp <> 1 And temp <> 3 And temp <> 6 And temp <> 8 And temp <> 9 And temp <> 12 And temp <> 13 And temp <> 10 And temp <> 11 And temp <> 7 Then
                RList(c).MissDead = True : DrawRangedBG(c)
            End If

        End If


    End Sub

    Sub RemSpells()
        Dim i As Short
        For i = 0 To RList.Length - 1
            ' Spells that don't match ActiveSpell are marked dead and their last drawn image is
            ' erased.
            If RList(i).MissType = 2 And Not RList(i).SpellNum = ActiveSpell Then
                ' Only entries that are still alive are erased, since dead ones are no longer
                ' drawn. Other missile types are left as they are.
                If Not RList(i).MissDead Then DrawRangedBG(i)
                RList(i).MissDead = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Turns entry c into the centre segment at the destination and appends up to five segments on
    ''' each side, across the firing direction. That gives at most eleven entries, all owned by the
    ''' character.
    ''' </summary>
    Sub FireWall(ByVal c As Short, ByVal DestX As Short, ByVal DestY As Short)
        Dim i As Byte
        Dim WallPic As Byte = GetMissilePic(c)
        Dim xMod, yMod As Double
        Dim WLoc As CellLoc

        ' Shots aimed near vertical lay the wall horizontally, and shots aimed near horizontal lay
        ' it vertically at three-quarter frame height. Directions 2/10 and 6/14 lay it on the two
        ' diagonals.
        If WallPic = 0 Or WallPic = 1 Or WallPic = 15 Or WallPic = 7 Or WallPic = 8 Or WallPic = 9 Then 'Up and down 
            xMod = 1 : yMod = 0
        ElseIf WallPic = 2 Or WallPic = 10 Then 'Diagonals
            xMod = 1 / 2 : yMod = 1 / 2
        ElseIf WallPic = 3 Or WallPic = 4 Or WallPic = 5 Or WallPic = 11 Or WallPic = 12 Or WallPic = 13 Then 'Left and right
            xMod = 0 : yMod = 3 / 4
        ElseIf WallPic = 6 Or WallPic = 14 Then 'Diagonals
            xMod = 1 / 2 : yMod = -1 / 2
        End If

        'Set up original fire spot
        RList(c).MissPic = 0
        ' The timer is reset for the centre segment only. Added segments start at zero because
        ' they are newly grown array elements.
        RList(c).MissTimer = 0
        RList(c).ActX = DestX - ActSpellPics(0).Width / 2
        RList(c).ActY = DestY - ActSpellPics(0).Height / 2

        ' This side stops at the screen edge. It also stops after placing a segment on a
        ' non-walkable cell, so that segment is still added. The other side checks the same
        ' screen edge and walkability.
        For i = 1 To 5
            ' Segment i is placed at i frame-steps from the centre. With a 40-pixel frame and a
            ' centre at 200, one side gets 240 to 400 and the other gets 160 down to 0; 0 is kept
            ' because only values below 0 stop the loop.
            If RList(c).ActX + xMod * i * ActSpellPics(0).Width < 0 Or RList(c).ActX + xMod * i * ActSpellPics(0).Width > MainTop.Width Or RList(c).ActY + yMod * i * ActSpellPics(0).Height < 0 Or RList(c).ActY + yMod * i * ActSpellPics(0).Height > MainTop.Height Then Exit For
            WLoc = ClickCell(RList(c).ActX + xMod * i * ActSpellPics(0).Width, RList(c).ActY + yMod * i * ActSpellPics(0).Height)
            ReDim Preserve RList(RList.Length)
            RList(RList.Length - 1).ActX = RList(c).ActX + xMod * i * ActSpellPics(0).Width
            RList(RList.Length - 1).ActY = RList(c).ActY + yMod * i * ActSpellPics(0).Height
            RList(RList.Length - 1).MissType = 2
            RList(RList.Length - 1).FiredBy = "c"
            RList(RList.Length - 1).MoveSpeed = 1
            RList(RList.Length - 1).MissDead = False
            RList(RList.Length - 1).SpellNum = ActiveSpell
            RList(RList.Length - 1).MissPic = 0


            If Not WalkCell(GameVars.ScrLhsX + WLoc.x, GameVars.ScrTopY + WLoc.y) Then Exit For
        Next

        For i = 1 To 5 'the other side of the fire
            If RList(c).ActX - xMod * i * ActSpellPics(0).Width < 0 Or RList(c).ActX - xMod * i * ActSpellPics(0).Width > MainTop.Width Or RList(c).ActY - yMod * i * ActSpellPics(0).Height < 0 Or RList(c).ActY - yMod * i * ActSpellPics(0).Height > MainTop.Height Then Exit For
            ' On this side the walkability probe is taken half a frame to the right of the
            ' segment's corner, whereas the first side probes the corner itself.
            WLoc = ClickCell(RList(c).ActX - xMod * i * ActSpellPics(0).Width + ActSpellPics(0).Width / 2, RList(c).ActY - yMod * i * ActSpellPics(0).Height)

            ReDim Preserve RList(RList.Length)
            RList(RList.Length - 1).ActX = RList(c).ActX - xMod * i * ActSpellPics(0).Width
            RList(RList.Length - 1).ActY = RList(c).ActY - yMod * i * ActSpellPics(0).Height
            RList(RList.Length - 1).MissType = 2
            RList(RList.Length - 1).FiredBy = "c"
            RList(RList.Length - 1).MoveSpeed = 1
            RList(RList.Length - 1).MissDead = False
            RList(RList.Length - 1).SpellNum = ActiveSpell
            RList(RList.Length - 1).MissPic = 0

            If Not WalkCell(GameVars.ScrLhsX + WLoc.x, GameVars.ScrTopY + WLoc.y) Then Exit For
        Next

    End Sub
    ''' <summary>
    ''' Draws the Lightning missile as up to five copies of one frame that trail behind it. The
    ''' offsets point opposite to the movement direction: direction 0 moves down while its copies go
    ''' upward, and direction 4 moves left while its copies go right.
    ''' </summary>
    Sub DrawLightning(ByVal c As Short)
        Dim i As Byte
        Dim temppic As Byte = RList(c).MissPic
        Dim xMod, yMod As Double
        Dim CellWidth As Short
        Dim CellHeight As Short

        If temppic = 0 Then
            xMod = 0 : yMod = -1 / 4
        ElseIf temppic = 1 Then
            xMod = 1 / 4 : yMod = -1 / 4
        ElseIf temppic = 2 Then
            xMod = 1 / 2 : yMod = -1 / 4
        ElseIf temppic = 3 Then
            xMod = 1 / 2 : yMod = -1 / 8
        ElseIf temppic = 4 Then
            xMod = 1 / 2 : yMod = 0
        ElseIf temppic = 5 Then
            xMod = 1 / 2 : yMod = 1 / 8
        ElseIf temppic = 6 Then
            xMod = 1 / 2 : yMod = 1 / 4
        ElseIf temppic = 7 Then
            xMod = 1 / 4 : yMod = 1 / 4
        ElseIf temppic = 8 Then
            xMod = 0 : yMod = 1 / 4
        ElseIf temppic = 9 Then
            xMod = -1 / 4 : yMod = 1 / 4
        ElseIf temppic = 10 Then
            xMod = -1 / 2 : yMod = 1 / 4
        ElseIf temppic = 11 Then
            xMod = -1 / 2 : yMod = 1 / 8
        ElseIf temppic = 12 Then
            xMod = -1 / 2 : yMod = 0
        ElseIf temppic = 13 Then
            xMod = -1 / 2 : yMod = -1 / 8
        ElseIf temppic = 14 Then
            xMod = -1 / 2 : yMod = -1 / 4
        ElseIf temppic = 15 Then
            xMod = -1 / 4 : yMod = -1 / 4
        End If

        ' The direction picks the offsets above; the image itself is the direction wrapped by
        ' SpellFrames.
        If temppic > Spells(RList(c).SpellNum).SpellFrames Then temppic = temppic Mod Spells(RList(c).SpellNum).SpellFrames

        CellHeight = ActSpellPics(temppic).Height
        CellWidth = ActSpellPics(temppic).Width

        ' Capping MissTimer at 4 limits the bolt to copies 0 through 4.
        If RList(c).MissTimer > 4 Then RList(c).MissTimer = 4

        For i = 0 To RList(c).MissTimer

            Drawing.DrawOverlay(DrGr, New Rectangle(0, 0, CellWidth, CellHeight), ActSpellPics(temppic), (RList(c).ActX + i * xMod * CellWidth) / Diablo.ResType, (RList(c).ActY + i * yMod * CellHeight) / Diablo.ResType)
        Next

        ' The bounds always cover all five copies. With xMod -1/2, width 40 and ActX 300, XL
        ' becomes 220 and XR 120, which spans 220 to 340 and so covers copies at 300, 280, 260,
        ' 240 and 220.
        If xMod <= 0 Then
            RList(c).RBounds.XL = RList(c).ActX + xMod * CellWidth * 4
        Else
            RList(c).RBounds.XL = RList(c).ActX
        End If
        RList(c).RBounds.XR = CellWidth + Math.Abs(xMod * CellWidth * 4)

        If yMod <= 0 Then
            RList(c).RBounds.YT = RList(c).ActY + yMod * CellHeight * 4
        Else
            RList(c).RBounds.YT = RList(c).ActY
        End If

        RList(c).RBounds.YB = CellHeight + Math.Abs(yMod * CellHeight * 4)

    End Sub

    ''' <summary>
    ''' Tests the flash's centre cell and all eight cells around it with spell 12. Each result is
    ''' overwritten, and nothing here ends the flash.
    ''' </summary>
    Sub FlashHit(ByVal c As Short)
        Dim cell As CellLoc
        Dim hit As Boolean

        cell = ClickCell(RList(c).ActX + ActSpellPics(0).Width / 2, RList(c).ActY + ActSpellPics(0).Height / 2)
        hit = HitMon(GameVars.ScrLhsX + cell.x, GameVars.ScrTopY + cell.y, 12)             'hit center, and all 8 cells around

        hit = HitMon(GameVars.ScrLhsX + cell.x + 1, GameVars.ScrTopY + cell.y - 1, 12)
        hit = HitMon(GameVars.ScrLhsX + cell.x + 1, GameVars.ScrTopY + cell.y, 12)
        hit = HitMon(GameVars.ScrLhsX + cell.x + 1, GameVars.ScrTopY + cell.y + 1, 12)

        hit = HitMon(GameVars.ScrLhsX + cell.x - 1, GameVars.ScrTopY + cell.y - 1, 12)
        hit = HitMon(GameVars.ScrLhsX + cell.x - 1, GameVars.ScrTopY + cell.y, 12)
        hit = HitMon(GameVars.ScrLhsX + cell.x - 1, GameVars.ScrTopY + cell.y + 1, 12)

        hit = HitMon(GameVars.ScrLhsX + cell.x, GameVars.ScrTopY + cell.y + 1, 12)
        hit = HitMon(GameVars.ScrLhsX + cell.x, GameVars.ScrTopY + cell.y - 1, 12)

    End Sub
    ''' <summary>
    ''' Marks the casting entry dead, finds a monster at the target cell or next to it, and passes
    ''' it to StoneMon. If no monster is found, nothing is hit.
    ''' </summary>
    Sub StoneCurse(ByVal c As Short)
        Dim CCell As CellLoc
        Dim XMod As Short
        Dim YMod As Short
        Dim HitX As Short
        Dim HitY As Short
        Dim MonIndex As Short
        Dim Found As Boolean = True

        RList(c).MissDead = True

        ' The target cell comes from DestX/DestY, the raw destination before any offset was
        ' applied.
        CCell = ClickCell(RList(c).DestX, RList(c).DestY)

        If GetMapSquare(GameVars.ScrLhsX + CCell.x, GameVars.ScrTopY + CCell.y).HasMonster Then
            HitX = CCell.x : HitY = CCell.y 'Directly on destxy, go for it
        Else
            'Look "closer"
            If GameVars.CharX < CCell.x Then
                ' XMod and YMod are -1, 0 or 1, chosen by comparing GameVars.CharX/CharY with the
                ' target cell. If both are 0, the first check below tests the target cell again.
                XMod = -1
            ElseIf GameVars.CharX > CCell.x Then
                XMod = 1
            Else
                XMod = 0
            End If
            If GameVars.CharY < CCell.y Then
                YMod = -1
            ElseIf GameVars.CharY > CCell.y Then
                YMod = 1
            Else
                YMod = 0
            End If
            ' The first match wins. The cell on the character's side is tested first, then the
            ' right column from +1 to -1, the left column from +1 to -1, and finally the cells
            ' directly below and above.
            If GetMapSquare(GameVars.ScrLhsX + CCell.x + XMod, GameVars.ScrTopY + CCell.y + YMod).HasMonster Then 'Monster in 3-degree direction of character
                HitX = CCell.x + XMod : HitY = CCell.y + YMod
            ElseIf GetMapSquare(GameVars.ScrLhsX + CCell.x + 1, GameVars.ScrTopY + CCell.y + 1).HasMonster Then
                HitX = CCell.x + 1 : HitY = CCell.y + 1
            ElseIf GetMapSquare(GameVars.ScrLhsX + CCell.x + 1, GameVars.ScrTopY + CCell.y).HasMonster Then
                HitX = CCell.x + 1 : HitY = CCell.y
            ElseIf GetMapSquare(GameVars.ScrLhsX + CCell.x + 1, GameVars.ScrTopY + CCell.y - 1).HasMonster Then
                HitX = CCell.x + 1 : HitY = CCell.y - 1

            ElseIf GetMapSquare(GameVars.ScrLhsX + CCell.x - 1, GameVars.ScrTopY + CCell.y + 1).HasMonster Then
                HitX = CCell.x - 1 : HitY = CCell.y + 1
            ElseIf GetMapSquare(GameVars.ScrLhsX + CCell.x - 1, GameVars.ScrTopY + CCell.y).HasMonster Then
                HitX = CCell.x - 1 : HitY = CCell.y
            ElseIf GetMapSquare(GameVars.ScrLhsX + CCell.x - 1, GameVars.ScrTopY + CCell.y - 1).HasMonster Then
                HitX = CCell.x - 1 : HitY = CCell.y - 1
            ElseIf GetMapSquare(GameVars.ScrLhsX + CCell.x, GameVars.ScrTopY + CCell.y + 1).HasMonster Then
                HitX = CCell.x : HitY = CCell.y + 1
            ElseIf GetMapSquare(GameVars.ScrLhsX + CCell.x, GameVars.ScrTopY + CCell.y - 1).HasMonster Then
                HitX = CCell.x : HitY = CCell.y - 1
            Else
                ' No monster was found nearby.
                HitX = 0 : HitY = 0 : Found = False
            End If
        End If

        ' FindMonsterScr and StoneMon run only when a monster was found, so the zero coordinates
        ' of the miss case are never used.
        If Found Then
            MonIndex = FindMonsterScr(GameVars.ScrLhsX + HitX, GameVars.ScrTopY + HitY)
            StoneMon(MonIndex)
        End If

    End Sub
End Module
End Namespace
