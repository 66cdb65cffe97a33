''' <summary>
''' Keeps a growable array of flying arrows and spell effects, adds entries when something fires,
''' and on each step moves, hit-tests, draws and retires them. FireRanged fills one or more RList
''' entries: Fireball adds random extra copies, FireWall adds a row of segments, and Stone Curse
''' acts at once. GetMissilePic turns a start-to-destination vector into one of sixteen direction
''' pictures and writes GameVars.Facing as a side effect. MoveRanged runs once per 50 ms of
''' accumulated TimerInt, steps each live entry and then calls MissileHit, where Mon.HitMon and the
''' map cell decide whether it dies. DrawRanged repaints each entry's last drawn area with
''' DrawRangedBG before drawing the new frame, and records RBounds for the next repaint. A one-slot
''' array whose ActX is -1 stands for an empty list, and LoadRanged sets that sentinel and loads the
''' sixteen arrow pictures.
''' </summary>
Public Class Ranged

    ''' <summary>
    ''' One entry per missile; entries are not removed one at a time but marked MissDead, and
    ''' ResetRangedList shrinks the array only once no entry is alive.
    ''' </summary>
    Structure RangedList
        Dim ActX As Short             'X&Y Location on screen
        Dim ActY As Short             '
        Dim DestX As Short            'X&Y Coords Missile is Traveling to
        Dim DestY As Short            '
        Dim MissType As Byte          'Ranged Type (1 - bow, 2 - spell)
        Dim SpellNum As SByte         'The Spell Used if Spell Type (If Bow, -1)
        Dim FiredBy As String         'Who Shot the Ranged Weapon (c - character, m - monster)
        Dim MoveSpeed As Short        'Speed Ranged Weapon Travels
        ''' <summary>
        ''' For arrows and most spells this is a direction 0-15 from GetMissilePic; for Fireball it
        ''' packs direction * ActSpellPics.Length + frame; for Lights, FireWall and Flash it is a
        ''' frame counter starting at 0.
        ''' </summary>
        Dim MissPic As Byte           'The Picture Number
        Dim MissDead As Boolean       'If the Missile is Not in Use
        ''' <summary>
        ''' Lights and FireWall add TimerInt per step and die past the spell's Duration; Lightning
        ''' adds 1 per step, and DrawLightning caps it at 4.
        ''' </summary>
        Dim MissTimer As Integer        'When Hit, How Long is Missile Present
        ''' <summary>
        ''' XL and YT hold the top-left pixel, but XR and YB hold width and height, not right and
        ''' bottom edges; all four zero means nothing was drawn yet, and DrawRangedBG then does
        ''' nothing.
        ''' </summary>
        Dim RBounds As Map.RedrawBounds 'Bounds of Missile Drawing
    End Structure

    ''' <summary>
    ''' Length 1 with ActX = -1 in slot 0 marks the list as empty; LoadRanged and ResetRangedList
    ''' set this, and FireRanged and MoveRanged test it.
    ''' </summary>
    Dim RList(0) As RangedList
    ''' <summary>
    ''' Indexed by the direction number from GetMissilePic; MoveRanged also uses these pictures'
    ''' sizes as the step length for moving spells.
    ''' </summary>
    Dim RangedPics(15) As Image
    Dim ArrowSound As Sound
    ''' <summary>
    ''' Milliseconds of TimerInt gathered since the last movement step.
    ''' </summary>
    Dim TempRSpeed As Short = 0

    ''' <summary>
    ''' Sets the empty-list sentinel and fills RangedPics, which later calls index by direction, so
    ''' it has to run before anything is fired or moved.
    ''' </summary>
    Sub LoadRanged()
        Dim c As Byte
        RList(0).ActX = -1

        For c = 0 To 15  'Arrow Pictures
            ' Pads the number to three digits: c = 7 loads Arrow007.png and c = 12 loads
            ' Arrow012.png.
            If c < 10 Then
                RangedPics(c) = Diablo.Dr.DiabGetImage("Missiles\Arrows\Arrow00" & c & ".png")
            Else
                RangedPics(c) = Diablo.Dr.DiabGetImage("Missiles\Arrows\Arrow0" & c & ".png")
            End If
        Next

        ArrowSound = New Sound(Diablo.MainLoc & "Sounds\FireArrow.wav")

    End Sub

    ''' <summary>
    ''' StartX and StartY go through GetPixelCellLoc before being stored, while DestX and DestY are
    ''' stored unchanged. RangedType 1 fires an arrow; 2 casts the currently active spell, whose
    ''' mana is checked and spent here.
    ''' </summary>
    Sub FireRanged(ByVal FiredBy As String, ByVal RangedType As Byte, ByVal StartX As Short, ByVal StartY As Short, ByVal DestX As Short, ByVal DestY As Short)
        Dim MisNum As Short
        Dim NewStart As Main.CellLoc
        Dim ManaAmnt As Byte

        ' Returns before any mana is checked or any entry is added.
        If Diablo.Mn.GameVars.LevelNo = 0 Then Exit Sub  'Can't Fire in Town

        If RangedType = 2 Then 'Check Mana
            ManaAmnt = Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).ManaCost
            ' Example: ManaCost 30, ManaSLvlDec 2, SpellLvl 4 gives 30 - 2 * 3 = 24; Math.Max
            ' keeps the result at 0 or more so it fits the Byte.
            ManaAmnt = Math.Max(0, CInt(ManaAmnt) - (Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).ManaSLvlDec * (Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).SpellLvl - 1)))
            ' Continuing the example, prefix "r" makes 24 * 0.75 = 18 and prefix "s" makes 24 *
            ' 0.5 = 12.
            If Diablo.Cr.CharVar.CharPrefix = "r" Then ManaAmnt = ManaAmnt * 0.75 Else If Diablo.Cr.CharVar.CharPrefix = "s" Then ManaAmnt = ManaAmnt * 0.5

            ' The floor is applied after the discounts, so no cast costs less than MinManaCost.
            If ManaAmnt < Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).MinManaCost Then ManaAmnt = Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).MinManaCost

            ' The empty Then branch lets an affordable cast fall through; otherwise the no-mana
            ' sound plays and nothing is added or spent.
            If ManaAmnt <= Diablo.Cr.CharVar.CurrMana Then
            Else
                Diablo.Mn.SoundPlay(Diablo.Cr.CharVar.SoundPrefix & "\NoMana.wav") : Exit Sub
            End If
        End If

        ' An empty list reuses slot 0; otherwise the array grows by one, e.g. length 3 becomes
        ' indexes 0-3 and MisNum = 3.
        If RList.Length = 1 And RList(0).ActX = -1 Then
            MisNum = 0
        Else
            ReDim Preserve RList(RList.Length)
            MisNum = RList.Length - 1
        End If

        NewStart = Diablo.Mn.GetPixelCellLoc(StartX, StartY)

        RList(MisNum).ActX = NewStart.x
        RList(MisNum).ActY = NewStart.y
        RList(MisNum).DestX = DestX
        RList(MisNum).DestY = DestY
        RList(MisNum).MissType = RangedType 'RangedType : 1 - Bow  2 - Spell
        RList(MisNum).FiredBy = FiredBy
        RList(MisNum).MoveSpeed = 1
        RList(MisNum).MissDead = False

        If RangedType = 1 Then
            RList(MisNum).SpellNum = 0
            ' Placed after the ActX/DestX assignments because GetMissilePic reads them to find the
            ' direction.
            RList(MisNum).MissPic = GetMissilePic(MisNum)
        Else
            Dim Rand As Random
            Dim NumZ As Integer

            'Set Ranged Location
            RList(MisNum).ActX -= Diablo.wid / 2
            ' Together with the ActX line above, this moves every spell's origin left and up by
            ' half of wid and hei before the per-spell cases adjust it.
            RList(MisNum).ActY -= Diablo.hei / 2

            RList(MisNum).SpellNum = Diablo.Ma.ActiveSpell

            ' Mana is deducted only here, after the check above passed, so a refused cast changes
            ' neither mana nor the list.
            Diablo.Cr.CharVar.CurrMana -= ManaAmnt 'Use Mana
            Diablo.Mn.DrawMainBottom(False)

            If RList(MisNum).SpellNum = 2 Then
                ' The main Fireball entry packs its aimed direction with frame 0, e.g. direction 3
                ' with 8 spell pictures gives MissPic 24.
                RList(MisNum).MissPic = GetMissilePic(MisNum) * Diablo.Ma.ActSpellPics.Length
                Rand = New Random()
                ' The upper limit grows with Spells(2).SpellLvl: level 4 gives 4 + 2 = 6, so NumZ
                ' runs 2 to 6 and adds five extra entries.
                For NumZ = 2 To (4 + (Diablo.Ma.Spells(2).SpellLvl / 2))
                    ReDim Preserve RList(RList.Length)
                    RList(RList.Length - 1).ActX = NewStart.x - (Diablo.wid / 2)
                    RList(RList.Length - 1).ActY = NewStart.y - (Diablo.hei / 2)
                    RList(RList.Length - 1).MissType = RangedType
                    RList(RList.Length - 1).FiredBy = FiredBy
                    RList(RList.Length - 1).MoveSpeed = 1
                    RList(RList.Length - 1).MissDead = False
                    RList(RList.Length - 1).SpellNum = Diablo.Ma.ActiveSpell
                    ' Each extra Fireball gets a random direction 0-15 packed the same way with
                    ' frame 0; its DestX and DestY stay 0.
                    RList(RList.Length - 1).MissPic = Rand.Next(0, 16) * Diablo.Ma.ActSpellPics.Length
                Next
            Else If RList(MisNum).SpellNum = 6 Then ' Lights
                ' Lights stays where it lands: frame and timer restart and its picture is placed
                ' relative to the destination point.
                RList(MisNum).MissPic = 0
                RList(MisNum).MissTimer = 0
                RList(MisNum).ActX = DestX - (Diablo.wid / 2)
                RList(MisNum).ActY = DestY - (Diablo.hei / 2)
            Else If RList(MisNum).SpellNum = 8 Then ' FireWall
                ' FireWall repositions this entry itself and appends the wall segments.
                FireWall(MisNum, DestX, DestY)
            Else If RList(MisNum).SpellNum = 12 Then ' Flash
                RList(MisNum).MissPic = 0
                ' Cancels the half wid/hei shift and centres the first spell picture on the start
                ' cell location instead.
                RList(MisNum).ActX += (Diablo.wid / 2) - (Diablo.Ma.ActSpellPics(0).Width / 2)
                RList(MisNum).ActY += (Diablo.hei / 2) - (Diablo.Ma.ActSpellPics(0).Height / 2)
            Else If RList(MisNum).SpellNum = 13 Then ' Stone Curse
                ' StoneCurse marks this entry dead at once, so its effect happens only at cast
                ' time.
                StoneCurse(MisNum)
            Else
                ' Other spells, such as Lightning, keep the aimed direction in MissPic, used for
                ' stepping and by DrawLightning.
                RList(MisNum).MissPic = GetMissilePic(MisNum)
            End If
        End If

        ' Only arrows play a sound here.
        If RangedType = 1 Then ArrowSound.DiabPlaySnd()
    End Sub

    ''' <summary>
    ''' The angle from the vertical axis picks the picture, with cut-offs at 27, 50, 66 and 78
    ''' degrees: 0 when the target is straight below, 4 straight left, 8 straight up and 12 straight
    ''' right. Each vector falls into exactly one of the four quadrant branches. GameVars.Facing
    ''' (0-7) is written on every call, so asking only for a picture still changes it.
    ''' </summary>
    Function GetMissilePic(ByVal c As Short)
        Dim XDiff As Short, YDiff As Short
        Dim Angle As Double, PicNo            'Picture No. To Use
        XDiff = RList(c).DestX - RList(c).ActX
        YDiff = RList(c).DestY - RList(c).ActY
        PicNo = 0

        ' Example: XDiff -10, YDiff 10 gives atan(1) = 45 degrees, so picture 1 and Facing 1. When
        ' YDiff is 0 the Double division gives infinity and atan gives 90 degrees; a zero vector
        ' gives NaN, which fails every comparison and ends at picture 4.
        If XDiff <= 0 And YDiff >= 0 Then 'Loop Shot for First 4    *13
            Angle = Math.Atan(XDiff * -1 / YDiff) * 180 / Math.PI
            If Angle <= 27 Then
                PicNo = 0 : Diablo.Mn.GameVars.Facing = 0
            Else If Angle <= 50 Then
                PicNo = 1 : Diablo.Mn.GameVars.Facing = 1
            Else If Angle <= 66 Then
                PicNo = 2 : Diablo.Mn.GameVars.Facing = 1
            Else If Angle <= 78 Then
                PicNo = 3 : Diablo.Mn.GameVars.Facing = 2
            Else
                PicNo = 4 : Diablo.Mn.GameVars.Facing = 2
            End If
        Else If XDiff < 0 And YDiff < 0 Then 'Second 4
            Angle = Math.Atan((XDiff) * -1 / (YDiff * -1)) * 180 / Math.PI
            If Angle <= 27 Then
                PicNo = 8 : Diablo.Mn.GameVars.Facing = 4
            Else If Angle <= 50 Then
                PicNo = 7 : Diablo.Mn.GameVars.Facing = 4
            Else If Angle <= 66 Then
                PicNo = 6 : Diablo.Mn.GameVars.Facing = 3
            Else If Angle <= 78 Then
                PicNo = 5 : Diablo.Mn.GameVars.Facing = 3
            Else
                PicNo = 4 : Diablo.Mn.GameVars.Facing = 2
            End If
        Else 'Third 4
            If XDiff >= 0 And YDiff < 0 Then
                Angle = Math.Atan(XDiff / (YDiff * -1)) * 180 / Math.PI
                If Angle <= 27 Then
                    PicNo = 8 : Diablo.Mn.GameVars.Facing = 4
                Else If Angle <= 50 Then
                    PicNo = 9 : Diablo.Mn.GameVars.Facing = 5
                Else If Angle <= 66 Then
                    PicNo = 10 : Diablo.Mn.GameVars.Facing = 5
                Else If Angle <= 78 Then
                    PicNo = 11 : Diablo.Mn.GameVars.Facing = 6
                Else
                    PicNo = 12 : Diablo.Mn.GameVars.Facing = 6
                End If
            Else 'Last 4
                If XDiff > 0 And YDiff >= 0 Then
                    Angle = Math.Atan(XDiff / YDiff) * 180 / Math.PI
                    If Angle <= 27 Then
                        PicNo = 0 : Diablo.Mn.GameVars.Facing = 0
                    Else If Angle <= 50 Then
                        PicNo = 15 : Diablo.Mn.GameVars.Facing = 7
                    Else If Angle <= 66 Then
                        PicNo = 14 : Diablo.Mn.GameVars.Facing = 7
                    Else If Angle <= 78 Then
                        PicNo = 13 : Diablo.Mn.GameVars.Facing = 6
                    Else
                        PicNo = 12 : Diablo.Mn.GameVars.Facing = 6
                    End If
                End If
            End If
        End If

        Return PicNo
    End Function

    ''' <summary>
    ''' Returns True after stepping a non-empty list; it returns False for an empty list and also on
    ''' skipped ticks, where the function value is left unset.
    ''' </summary>
    Function MoveRanged() As Boolean
        Dim R As Short
        Dim AnimateA As Boolean
        TempRSpeed += Diablo.TimerInt

        ' The counter is reset to 0 rather than reduced by 50, so any time past 50 ms is dropped.
        If TempRSpeed < 50 Then Exit Function Else TempRSpeed = 0

        ' Runs before the empty test so that a list whose entries all died last step collapses to
        ' the sentinel and reports False.
        ResetRangedList()

        If RList.Length = 1 And RList(0).ActX = -1 Then Return False
        MoveRanged = True

        For R = 0 To RList.Length - 1
            If Not RList(R).MissDead Then
                Dim PicNo As Byte
                PicNo = RList(R).MissPic

                'XFF ************* SPECIAL MISSILE MOVES
                If RList(R).SpellNum = 2 Then 'Fire Ball
                    ' Fireball decoding, e.g. with 8 pictures and MissPic 31: frame 31 Mod 8 = 7
                    ' is the last, so direction (31 - 7) / 8 = 3 and a step is taken; MissPic
                    ' drops to 24 and the +1 below makes 25, so after the first pass frames cycle
                    ' 1 to 7. Frame 4 also takes a step, so a Fireball moves twice per cycle.
                    If PicNo Mod Diablo.Ma.ActSpellPics.Length = Diablo.Ma.ActSpellPics.Length - 1 Then
                        PicNo = (PicNo - (PicNo Mod Diablo.Ma.ActSpellPics.Length)) / Diablo.Ma.ActSpellPics.Length
                        AnimateA = True : RList(R).MissPic = RList(R).MissPic - (Diablo.Ma.ActSpellPics.Length - 1)
                    ElseIf PicNo Mod Diablo.Ma.ActSpellPics.Length = CInt(Diablo.Ma.ActSpellPics.Length / 2) Then
                        PicNo = (PicNo - (PicNo Mod Diablo.Ma.ActSpellPics.Length)) / Diablo.Ma.ActSpellPics.Length
                        AnimateA = True
                    Else
                        AnimateA = False
                    End If
                    RList(R).MissPic += 1
                Else If RList(R).SpellNum = 6 Or RList(R).SpellNum = 8 Then ' Lights
                    ' Lights and FireWall do not move. Past SpellFrames, e.g. 10, the frame wraps
                    ' to 0 for Lights but falls to 8 for FireWall, repeating its last frames.
                    AnimateA = False
                    RList(R).MissPic += 1
                    If RList(R).MissPic > Diablo.Ma.Spells(RList(R).SpellNum).SpellFrames Then
                        If RList(R).SpellNum = 6 Then ' Lights
                            RList(R).MissPic = 0
                        Else
                            RList(R).MissPic -= 3
                        End If
                    End If
                    RList(R).MissTimer += Diablo.TimerInt
                    ' Once dead, the area it last covered is repainted at once, since DrawRanged
                    ' skips dead entries.
                    If RList(R).MissTimer > Diablo.Ma.Spells(RList(R).SpellNum).Duration Then RList(R).MissDead = True : DrawRangedBG(R)
                Else If RList(R).SpellNum = 12 Then ' Flash
                    ' Flash stays in place, plays its frames once and dies.
                    AnimateA = False
                    RList(R).MissPic += 1
                    If RList(R).MissPic > Diablo.Ma.Spells(RList(R).SpellNum).SpellFrames Then
                        RList(R).MissDead = True : DrawRangedBG(R)
                    End If
                Else
                    ' Arrows and all other spells move each step; Lightning also counts steps, and
                    ' DrawLightning uses the count for its extra segments.
                    AnimateA = True
                    If RList(R).SpellNum = 10 Then ' Lightning
                        RList(R).MissTimer += 1
                    End If
                End If

                ' The step is the size of the arrow picture for that direction, even for spells;
                ' e.g. PicNo 6 moves left by its width and up by its height, while 0, 4, 8 and 12
                ' move on one axis only.
                If AnimateA = True Then
                    If PicNo = 0 Then : RList(R).ActY += RangedPics(PicNo).Height
                    Else If PicNo = 1 Or PicNo = 2 Or PicNo = 3 Then : RList(R).ActX -= RangedPics(PicNo).Width : RList(R).ActY += RangedPics(PicNo).Height
                    Else If PicNo = 4 Then : RList(R).ActX -= RangedPics(PicNo).Width
                    Else If PicNo = 5 Or PicNo = 6 Or PicNo = 7 Then : RList(R).ActX -= RangedPics(PicNo).Width : RList(R).ActY -= RangedPics(PicNo).Height
                    Else If PicNo = 8 Then : RList(R).ActY -= RangedPics(PicNo).Height
                    Else If PicNo = 9 Or PicNo = 10 Or PicNo = 11 Then : RList(R).ActX += RangedPics(PicNo).Width : RList(R).ActY -= RangedPics(PicNo).Height
                    Else If PicNo = 12 Then : RList(R).ActX += RangedPics(PicNo).Width
                    Else If PicNo = 13 Or PicNo = 14 Or PicNo = 15 Then : RList(R).ActX += RangedPics(PicNo).Width : RList(R).ActY += RangedPics(PicNo).Height
                    End If
                End If

                ' Hit-testing follows the move so the new position is checked; an entry leaving
                ' MainTop's area then dies and its last drawn area is repainted.
                MissileHit(R)
                If RList(R).ActX < 0 Or RList(R).ActX >= Diablo.Mp.MainTop.Width Or RList(R).ActY < 0 Or RList(R).ActY >= Diablo.Mp.MainTop.Height Then RList(R).MissDead = True : DrawRangedBG(R)
            End If
        Next
    End Function

    ''' <summary>
    ''' ReDim without Preserve resets every field. The sentinel keeps MissDead False and MissType 0,
    ''' so DrawRanged draws nothing for it, its zero RBounds make DrawRangedBG do nothing, and later
    ''' checks find it alive and skip another reset.
    ''' </summary>
    Sub ResetRangedList()
        Dim x As Short
        Dim FoundOne As Boolean
        For x = 0 To RList.Length - 1
            If Not RList(x).MissDead Then FoundOne = True
        Next
        If Not FoundOne Then ReDim RList(0) : RList(0).ActX = -1
    End Sub

    ''' <summary>
    ''' Each live entry's previous area is repainted before the new frame is drawn; positions are
    ''' divided by ResType only when drawing, and RBounds keeps the undivided values.
    ''' </summary>
    Sub DrawRanged()
        Dim R As Short
        Dim MissPic As Byte

        For R = 0 To RList.Length - 1
            If Not RList(R).MissDead Then
                DrawRangedBG(R)

                'XFF ************* DRAWS FOR SPECIAL MISSILES
                If RList(R).MissType = 1 Then
                    Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, RangedPics(RList(R).MissPic).Width, RangedPics(RList(R).MissPic).Height), RangedPics(RList(R).MissPic), RList(R).ActX / Diablo.ResType, RList(R).ActY / Diablo.ResType)
                    ' RBounds records position plus size, matching what DrawRangedBG repaints next
                    ' time.
                    RList(R).RBounds.XL = RList(R).ActX : RList(R).RBounds.XR = RangedPics(RList(R).MissPic).Width : RList(R).RBounds.YT = RList(R).ActY : RList(R).RBounds.YB = RangedPics(RList(R).MissPic).Height
                Else If RList(R).MissType = 2 Then
                    MissPic = RList(R).MissPic
                    If RList(R).SpellNum = 2 Then ' FireBall
                        ' Removes the direction part of a Fireball's packed value, leaving its
                        ' frame.
                        MissPic = MissPic Mod Diablo.Ma.ActSpellPics.Length
                    End If
                    ' Example: SpellFrames 10 and MissPic 13 gives frame 3; a value equal to
                    ' SpellFrames is kept.
                    If MissPic > Diablo.Ma.Spells(RList(R).SpellNum).SpellFrames Then MissPic = MissPic Mod Diablo.Ma.Spells(RList(R).SpellNum).SpellFrames
                    ' Lightning draws a chain of copies in DrawLightning, which also sets RBounds.
                    If RList(R).SpellNum = 10 Then
                        DrawLightning(R)
                    Else
                        Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.Ma.ActSpellPics(MissPic).Width, Diablo.Ma.ActSpellPics(MissPic).Height), Diablo.Ma.ActSpellPics(MissPic), RList(R).ActX / Diablo.ResType, RList(R).ActY / Diablo.ResType)
                        RList(R).RBounds.XL = RList(R).ActX : RList(R).RBounds.XR = Diablo.Ma.ActSpellPics(MissPic).Width : RList(R).RBounds.YT = RList(R).ActY : RList(R).RBounds.YB = Diablo.Ma.ActSpellPics(MissPic).Height
                        ' DrawChar is called after the Flash frame, so what it draws lands on top.
                        If RList(R).SpellNum = 12 Then ' Flash
                            Diablo.Cr.DrawChar()
                        End If
                    End If
                End If
            End If
        Next
    End Sub

    ''' <summary>
    ''' Repaints the recorded area from MainTop only when it reaches beyond Mp.RDBounds on some
    ''' side, comparing XL + width with RDBounds.XR and YT + height with RDBounds.YB; e.g. XL 100
    ''' and width 32 reach 132. An area wholly inside is not repainted here.
    ''' </summary>
    Sub DrawRangedBG(ByVal c As Short)
        If Not (RList(c).RBounds.XL = 0 And RList(c).RBounds.XR = 0 And RList(c).RBounds.YT = 0 And RList(c).RBounds.YB = 0) Then
            If RList(c).RBounds.XL < Diablo.Mp.RDBounds.XL Or RList(c).RBounds.XL + RList(c).RBounds.XR > Diablo.Mp.RDBounds.XR Or RList(c).RBounds.YT < Diablo.Mp.RDBounds.YT Or RList(c).RBounds.YT + RList(c).RBounds.YB > Diablo.Mp.RDBounds.YB Then
                Diablo.Dr.DiabDrawImagePart(Diablo.Mp.MainTop, RList(c).RBounds.XL, RList(c).RBounds.YT, New Rectangle(RList(c).RBounds.XL, RList(c).RBounds.YT, RList(c).RBounds.XR, RList(c).RBounds.YB))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the cell under the centre of the current picture and passes it to Mon.HitMon; if that
    ''' returns False, the missile dies when the map cell's CellBg is none of 1, 3, 6, 8, 9, 10, 12
    ''' or 13. Flash goes to FlashHit instead and does not die here.
    ''' </summary>
    Sub MissileHit(ByVal c As Short)
        If RList(c).MissDead Then Exit Sub

        Dim bg As Byte, md As Boolean
        Dim Picnum As Byte : Picnum = RList(c).MissPic
        Dim wm As Main.CellLoc

        If RList(c).SpellNum = 2 Then
            ' Fireball's packed value is reduced to its frame so the right picture's size centres
            ' the test point.
            Picnum = Picnum Mod Diablo.Ma.ActSpellPics.Length
        Else If RList(c).SpellNum = 12 Then
            FlashHit(c)
            Exit Sub
        End If

        If RList(c).MissType = 1 Then
            wm = Diablo.Mn.ClickCell(RList(c).ActX + (RangedPics(Picnum).Width / 2), RList(c).ActY + (RangedPics(Picnum).Height / 2))
        Else
            ' Spell frames wrap the same way DrawRanged does, so the test point uses the size of
            ' the picture actually drawn.
            If Picnum > Diablo.Ma.Spells(RList(c).SpellNum).SpellFrames Then Picnum = Picnum Mod Diablo.Ma.Spells(RList(c).SpellNum).SpellFrames
            wm = Diablo.Mn.ClickCell(RList(c).ActX + (Diablo.Ma.ActSpellPics(Picnum).Width / 2), RList(c).ActY + (Diablo.Ma.ActSpellPics(Picnum).Height / 2))
        End If

        If RList(c).MissType = 1 Then 'Arrow
            ' Arrows pass -1 in place of a spell number; spells pass their SpellNum.
            md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y, -1)
        Else 'Spell
            md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y, RList(c).SpellNum)
        End If
        ' HitMon's result replaces MissDead; the cell check below runs only when it returned
        ' False.
        RList(c).MissDead = md
        If Not RList(c).MissDead Then
            bg = Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y).CellBg

            If Not bg = 1 And Not bg = 3 And Not bg = 6 And Not bg = 8 And Not bg = 9 And Not bg = 12 And Not bg = 13 And Not bg = 10 Then

                RList(c).MissDead = True

                DrawRangedBG(c)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Only live entries are repainted, so stale RBounds of finished entries are not used; the
    ''' array is shrunk later by ResetRangedList in MoveRanged.
    ''' </summary>
    Sub RemSpells()
        Dim m As Short
        For m = 0 To RList.Length - 1
            ' Arrows and spells of the active spell number are kept. The others are erased and
            ' marked dead.
            If RList(m).MissType = 2 And Not RList(m).SpellNum = Diablo.Ma.ActiveSpell Then
                If Not RList(m).MissDead Then DrawRangedBG(m)
                RList(m).MissDead = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Centres entry c on the destination and lays up to five segments on each side along a line
    ''' set by the cast direction, spaced by fractions of the first spell picture's size. Each side
    ''' stops before a segment that would leave MainTop, and after adding a segment on a cell where
    ''' WalkCell returns False, so that segment is still added. New segments use FiredBy "c", the
    ''' active spell and frame 0.
    ''' </summary>
    Sub FireWall(ByVal c As Short, ByVal DestX As Short, ByVal DestY As Short)
        Dim z As Byte, wm As Main.CellLoc
        Dim Xdiff As Double, Ydiff As Double
        Dim PicNo As Byte
        ' Called while ActX still holds the cast start, so the direction runs from caster to
        ' destination; it also updates GameVars.Facing.
        PicNo = GetMissilePic(c) 'Get the Picture number that turns toward the direction the character should face
        ' Each of the sixteen pictures has an offset: e.g. picture 0 gives Xdiff 1, Ydiff 0, a
        ' horizontal row, and picture 4 gives Xdiff 0, Ydiff 0.75.
        If PicNo = 0 Or PicNo = 1 Or PicNo = 15 Or PicNo = 7 Or PicNo = 8 Or PicNo = 9 Then
            Xdiff = 1 : Ydiff = 0
        Else
            If PicNo = 2 Or PicNo = 10 Then
                Xdiff = 0.5 : Ydiff = 0.5
            Else
                If PicNo = 3 Or PicNo = 4 Or PicNo = 5 Or PicNo = 11 Or PicNo = 12 Or PicNo = 13 Then
                    Xdiff = 0 : Ydiff = 0.75
                Else
                    If PicNo = 6 Or PicNo = 14 Then
                        Xdiff = 0.5 : Ydiff = -0.5
                    End If
                End If
            End If
        End If

        RList(c).MissPic = 0
        RList(c).MissTimer = 0
        RList(c).ActX = DestX - (Diablo.Ma.ActSpellPics(0).Width / 2)
        RList(c).ActY = DestY - (Diablo.Ma.ActSpellPics(0).Height / 2)


        For z = 1 To 5
            ' The limit is tested on the segment's top-left corner, e.g. ActX 20 with Xdiff 1, z 1
            ' and width 40 gives 60.
            If RList(c).ActX + (Xdiff * z * Diablo.Ma.ActSpellPics(0).Width) < 0 Or RList(c).ActX + (Xdiff * z * Diablo.Ma.ActSpellPics(0).Width) > Diablo.Mp.MainTop.Width Or RList(c).ActY + (Ydiff * z * Diablo.Ma.ActSpellPics(0).Height) < 0 Or RList(c).ActY + (Ydiff * z * Diablo.Ma.ActSpellPics(0).Height) > Diablo.Mp.MainTop.Height Then Exit For
            wm = Diablo.Mn.ClickCell(RList(c).ActX + (Xdiff * z * Diablo.Ma.ActSpellPics(0).Width), RList(c).ActY + (Ydiff * z * Diablo.Ma.ActSpellPics(0).Height))
            ReDim Preserve RList(RList.Length)
            RList(RList.Length - 1).ActX = RList(c).ActX + (Xdiff * z * Diablo.Ma.ActSpellPics(0).Width)
            RList(RList.Length - 1).ActY = RList(c).ActY + (Ydiff * z * Diablo.Ma.ActSpellPics(0).Height)
            RList(RList.Length - 1).MissType = 2
            RList(RList.Length - 1).FiredBy = "c"
            RList(RList.Length - 1).MoveSpeed = 1
            RList(RList.Length - 1).MissDead = False
            RList(RList.Length - 1).SpellNum = Diablo.Ma.ActiveSpell
            RList(RList.Length - 1).MissPic = 0
            If Not Diablo.Cr.WalkCell(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y) Then Exit For
        Next

        For z = 1 To 5
            If RList(c).ActX - (Xdiff * z * Diablo.Ma.ActSpellPics(0).Width) < 0 Or RList(c).ActX - (Xdiff * z * Diablo.Ma.ActSpellPics(0).Width) > Diablo.Mp.MainTop.Width Or RList(c).ActY - (Ydiff * z * Diablo.Ma.ActSpellPics(0).Height) < 0 Or RList(c).ActY - (Ydiff * z * Diablo.Ma.ActSpellPics(0).Height) > Diablo.Mp.MainTop.Height Then Exit For
            ' The cell lookup here adds half a picture width to X, which the first side does not.
            wm = Diablo.Mn.ClickCell(RList(c).ActX - (Xdiff * z * Diablo.Ma.ActSpellPics(0).Width) + (Diablo.Ma.ActSpellPics(0).Width / 2), RList(c).ActY - (Ydiff * z * Diablo.Ma.ActSpellPics(0).Height))
            ReDim Preserve RList(RList.Length)
            RList(RList.Length - 1).ActX = RList(c).ActX - (Xdiff * z * Diablo.Ma.ActSpellPics(0).Width)
            RList(RList.Length - 1).ActY = RList(c).ActY - (Ydiff * z * Diablo.Ma.ActSpellPics(0).Height)
            RList(RList.Length - 1).MissType = 2
            RList(RList.Length - 1).FiredBy = "c"
            RList(RList.Length - 1).MoveSpeed = 1
            RList(RList.Length - 1).MissDead = False
            RList(RList.Length - 1).SpellNum = Diablo.Ma.ActiveSpell
            RList(RList.Length - 1).MissPic = 0
            If Not Diablo.Cr.WalkCell(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y) Then Exit For
        Next
    End Sub

    ''' <summary>
    ''' Draws MissTimer + 1 copies, at most five, of one spell picture, each offset by a fraction of
    ''' the picture size set by the direction in MissPic; e.g. direction 4 gives Xdiff 0.5, so
    ''' copies start at ActX, ActX + 0.5 * width and so on.
    ''' </summary>
    Sub DrawLightning(ByVal c As Short)
        Dim z As Byte, d As Short, h As Short
        Dim PicNo As Byte : PicNo = RList(c).MissPic
        Dim Xdiff As Double, Ydiff As Double
        If PicNo = 0 Then
            Xdiff = 0 : Ydiff = -0.25
        Else If PicNo = 1 Then
            Xdiff = 0.25 : Ydiff = -0.25
        Else If PicNo = 2 Then
            Xdiff = 0.5 : Ydiff = -0.25
        Else If PicNo = 3 Then
            Xdiff = 0.5 : Ydiff = -0.125
        Else If PicNo = 4 Then
            Xdiff = 0.5 : Ydiff = 0
        Else If PicNo = 5 Then
            Xdiff = 0.5 : Ydiff = 0.125
        Else If PicNo = 6 Then
            Xdiff = 0.5 : Ydiff = 0.25
        Else If PicNo = 7 Then
            Xdiff = 0.25 : Ydiff = 0.25
        Else If PicNo = 8 Then
            Xdiff = 0 : Ydiff = 0.25
        Else If PicNo = 9 Then
            Xdiff = -0.25 : Ydiff = 0.25
        Else If PicNo = 10 Then
            Xdiff = -0.5 : Ydiff = 0.25
        Else If PicNo = 11 Then
            Xdiff = -0.5 : Ydiff = 0.125
        Else If PicNo = 12 Then
            Xdiff = -0.5 : Ydiff = 0
        Else If PicNo = 13 Then
            Xdiff = -0.5 : Ydiff = -0.125
        Else If PicNo = 14 Then
            Xdiff = -0.5 : Ydiff = -0.25
        Else If PicNo = 15 Then
            Xdiff = -0.25 : Ydiff = -0.25
        End If
        ' The direction number is also reused as the picture frame, wrapped by SpellFrames.
        If PicNo > Diablo.Ma.Spells(RList(c).SpellNum).SpellFrames Then PicNo = PicNo Mod Diablo.Ma.Spells(RList(c).SpellNum).SpellFrames
        d = Diablo.Ma.ActSpellPics(PicNo).Height
        h = Diablo.Ma.ActSpellPics(PicNo).Width
        If RList(c).MissTimer > 4 Then RList(c).MissTimer = 4
        For z = 0 To RList(c).MissTimer
            Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, h, d), Diablo.Ma.ActSpellPics(PicNo), (RList(c).ActX + (z * Xdiff * h)) / Diablo.ResType, (RList(c).ActY + (z * Ydiff * d)) / Diablo.ResType)
        Next
        ' RBounds covers the full reach of four offsets however many copies were drawn; e.g. Xdiff
        ' -0.5 and width 40 give XL = ActX - 80 and a width of 40 + 80 = 120.
        If Xdiff <= 0 Then RList(c).RBounds.XL = RList(c).ActX + (Xdiff * h * 4) Else RList(c).RBounds.XL = RList(c).ActX
        RList(c).RBounds.XR = h + Math.Abs(Xdiff * h * 4)
        If Ydiff <= 0 Then RList(c).RBounds.YT = RList(c).ActY + (Ydiff * d * 4) Else RList(c).RBounds.YT = RList(c).ActY
        RList(c).RBounds.YB = d + Math.Abs(Ydiff * d * 4)
    End Sub

    ''' <summary>
    ''' Calls HitMon with spell 12 on the cell under the centre and on all eight neighbours; the
    ''' results are discarded, so Flash is not stopped by a hit.
    ''' </summary>
    Sub FlashHit(ByVal c As Short)
        Dim wm As Main.CellLoc, md As Boolean
        wm = Diablo.Mn.ClickCell(RList(c).ActX + (Diablo.Ma.ActSpellPics(0).Width / 2), RList(c).ActY + (Diablo.Ma.ActSpellPics(0).Height / 2))
        md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y, 12)
        md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x + 1, Diablo.Mn.GameVars.ScrTopY + wm.y - 1, 12)
        md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x + 1, Diablo.Mn.GameVars.ScrTopY + wm.y, 12)
        md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x + 1, Diablo.Mn.GameVars.ScrTopY + wm.y + 1, 12)
        md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x - 1, Diablo.Mn.GameVars.ScrTopY + wm.y - 1, 12)
        md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x - 1, Diablo.Mn.GameVars.ScrTopY + wm.y, 12)
        md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x - 1, Diablo.Mn.GameVars.ScrTopY + wm.y + 1, 12)
        md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y + 1, 12)
        md = Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y - 1, 12)
    End Sub

    ''' <summary>
    ''' Targets the cell under DestX/DestY when it holds a monster, otherwise the neighbour offset
    ''' by the signs of CharX - DestX and CharY - DestY, then the other neighbours in a fixed order.
    ''' The entry is marked dead first, so it is never moved or drawn.
    ''' </summary>
    Sub StoneCurse(ByVal c As Short)
        Dim XDiff As Short, YDiff As Short, wm As Main.CellLoc, StoneX As Short, StoneY As Short, ManNum As Short, Found As Boolean = True
        RList(c).MissDead = True
        wm = Diablo.Mn.ClickCell(RList(c).DestX, RList(c).DestY)

        If Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y).HasMonster Then
            StoneX = wm.x : StoneY = wm.y
        Else
            If Diablo.Mn.GameVars.CharX < RList(c).DestX Then
                XDiff = -1
            Else If Diablo.Mn.GameVars.CharX > RList(c).DestX Then
                XDiff = 1
            Else
                XDiff = 0
            End If

            If Diablo.Mn.GameVars.CharY < RList(c).DestY Then
                YDiff = -1
            Else If Diablo.Mn.GameVars.CharY > RList(c).DestY Then
                YDiff = 1
            Else
                YDiff = 0
            End If
            If Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x + XDiff, Diablo.Mn.GameVars.ScrTopY + wm.y + YDiff).HasMonster Then
                StoneX = wm.x + XDiff : StoneY = wm.y + YDiff
            Else If Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x + 1, Diablo.Mn.GameVars.ScrTopY + wm.y + 1).HasMonster Then
                StoneX = wm.x + 1 : StoneY = wm.y + 1
            Else If Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x + 1, Diablo.Mn.GameVars.ScrTopY + wm.y).HasMonster Then
                StoneX = wm.x + 1 : StoneY = wm.y
            Else If Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x + 1, Diablo.Mn.GameVars.ScrTopY + wm.y - 1).HasMonster Then
                StoneX = wm.x + 1 : StoneY = wm.y - 1
            Else If Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x - 1, Diablo.Mn.GameVars.ScrTopY + wm.y + 1).HasMonster Then
                StoneX = wm.x - 1 : StoneY = wm.y + 1
            Else If Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x - 1, Diablo.Mn.GameVars.ScrTopY + wm.y).HasMonster Then
                StoneX = wm.x - 1 : StoneY = wm.y
            Else If Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x - 1, Diablo.Mn.GameVars.ScrTopY + wm.y - 1).HasMonster Then
                StoneX = wm.x - 1 : StoneY = wm.y - 1
            Else If Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y + 1).HasMonster Then
                StoneX = wm.x : StoneY = wm.y + 1
            Else If Diablo.Mp.GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + wm.x, Diablo.Mn.GameVars.ScrTopY + wm.y - 1).HasMonster Then
                StoneX = wm.x : StoneY = wm.y - 1
            Else
                StoneX = 0 : StoneY = 0 : Found = False
            End If
        End If
        ' When no monster was found, nothing is petrified.
        If Found Then
            ' StoneX and StoneY are screen cell offsets, so ScrLhsX and ScrTopY are added before
            ' the monster lookup.
            ManNum = Diablo.Mon.FindMonsterScr(Diablo.Mn.GameVars.ScrLhsX + StoneX, Diablo.Mn.GameVars.ScrTopY + StoneY)
            Diablo.Mon.StoneMon(ManNum)
        End If
    End Sub
End Class
