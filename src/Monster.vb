Public Class Monster


    ''' <summary>
    ''' Stats and sprite frames shared by every individual of one type. MWalkFrames and MAttFrames
    ''' count frames over all eight facings and are divided by 8 wherever a per-facing cycle is
    ''' needed. MDeathFrames is used whole, as one sequence.
    ''' </summary>
    Public Structure Mon_Generic
        Dim MonName As String
        Dim MonFolder As String
        Dim MWalkFrames As Byte
        Dim MAttFrames As Byte
        Dim MDeathFrames As Byte
        ''' <summary>
        ''' Passed to It.GenerateMonItem when a monster of this type dies, and compared with the
        ''' character's level in the XP award in HitMon.
        ''' </summary>
        Dim MonLevel As SByte
        Dim RangedType As Byte
        Dim MonSpeed As Byte
        Dim MonAttSpeed As Byte
        ''' <summary>
        ''' AC lowers the character's hit chance in HitMon point for point. ToHit raises the
        ''' monster's chance in MonHitChar. MinDam to MaxDam is the inclusive damage range rolled
        ''' there.
        ''' </summary>
        Dim AC As Short
        Dim ToHit As Short
        Dim MinDam As Short
        Dim MaxDam As Short
        ''' <summary>
        ''' Base experience, which HitMon scales by the level difference when the monster is killed.
        ''' </summary>
        Dim XP As Short
        Dim ResMag As Byte
        Dim ResFire As Byte
        Dim ResLtng As Byte

        ''' <summary>
        ''' Filled by LoadMonPics or LoadTownPics with one image per kept frame after FrameSkip
        ''' thinning. Walk and attack frames are stored facing after facing, so GetMonPic can index
        ''' them as Facing times frames per facing plus MonActCounter, while MonDeath is a single
        ''' sequence indexed by the counter alone.
        ''' </summary>
        Dim MonAttack() As Image        '0=Up, 1=UpLeft, 2=Left, etc..
        Dim MonWalk() As Image
        Dim MonDeath() As Image
    End Structure

    ''' <summary>
    ''' One monster or town figure on the current map. As a Structure it is copied when passed
    ''' ByVal, so GetMonMoveDir and ChangeMonCell return a modified copy that the caller must store
    ''' back into MonList.
    ''' </summary>
    Public Structure Mon_Individual
        Dim MonType As Byte                             '1 = Generic1, 2 = Generic2
        ''' <summary>
        ''' Map cell of the monster, also used directly as the index into Mp.MapList for the
        ''' HasMonster and HasCorpse flags. SByte limits it to -128..127.
        ''' </summary>
        Dim X As SByte
        Dim Y As SByte
        ''' <summary>
        ''' Facing values map to cell steps (dX, dY) as 0=(-1,+1), 1=(-1,0), 2=(-1,-1), 3=(0,-1),
        ''' 4=(+1,-1), 5=(+1,0), 6=(+1,+1), 7=(0,+1); GetMonMoveDir sets them and ChangeMonCell and
        ''' MonMoveOffset follow the same table.
        ''' </summary>
        Dim Facing As Byte                              '0=Up, etc.
        Dim CurrHP As Short
        ''' <summary>
        ''' Codes handled by this class are 1 blocked and standing, 2 walking, 3 attacking, 4 dying
        ''' and 5 set by StoneMon. Any other value is treated as idle and turned into walking on the
        ''' next step.
        ''' </summary>
        Dim MonAction As Byte                           'Walking, Attacking, Dying ...
        ''' <summary>
        ''' Position within the current action's cycle. For walking and attacking it runs up to the
        ''' frames per facing divided by FrameSkip, and for dying up to MDeathFrames divided by
        ''' FrameSkip.
        ''' </summary>
        Dim MonActCounter As Byte
        ''' <summary>
        ''' Read only while MonAction is 5, where it accumulates time until the stone state expires
        ''' in MonTimerUpdate.
        ''' </summary>
        Dim MonTimerTick As Short
        ''' <summary>
        ''' Written by GetMonMoveDir as the character's cell, or as the monster's own cell when no
        ''' step is possible.
        ''' </summary>
        Dim DestX As SByte
        Dim DestY As SByte
        Dim MonDead As Boolean
    End Structure

    ''' <summary>
    ''' Type records chosen by MonType: 1 reads Mon1, and every other value reads Mon2.
    ''' </summary>
    Private Mon1 As Mon_Generic
    Private Mon2 As Mon_Generic

    ''' <summary>
    ''' Every monster on the current map. Dead entries stay in the array until SaveMon leaves them
    ''' out of the file.
    ''' </summary>
    Private MonList() As Mon_Individual
    ''' <summary>
    ''' MonList indices of living monsters inside the window chosen by LoadMonScrList. When none
    ''' qualify it holds the single value -1, and every loop over it stops at the first -1.
    ''' </summary>
    Private MonScrList() As SByte
    ''' <summary>
    ''' Accumulates TimerInt between calls. A monster step runs only once it reaches MonTimer, which
    ''' LoadMon sets to 50 * FrameSkip, after which it restarts at 0.
    ''' </summary>
    Private RunMon As Short = 0
    Private MonTimer As Short
    ''' <summary>
    ''' Shared generator used by MonHitChar, so repeated blows draw from one sequence.
    ''' </summary>
    Private Shared ReadOnly MonRand As New Random
    '****************************************************************
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Clears every square, then sets the flag only on cells of living monsters in MonScrList, so
    ''' monsters outside the screen window carry no flag. When the -1 sentinel is the only entry,
    ''' the loop exits at once and all squares stay clear.
    ''' </summary>
    Public Sub UpdateHasMonster()                               'Updates visible field array
        Dim J As Byte
        Dim I1 As SByte

        Diablo.Mp.ResetMapHasMon()                              'All squares = false
        For J = 0 To MonScrList.Length - 1                      'MonScrList is already up to date
            I1 = MonScrList(J)
            If I1 = -1 Then Exit Sub
            If MonList(I1).MonDead = False Then Diablo.Mp.MapList(MonList(I1).X, MonList(I1).Y).HasMonster = True 'Update it
        Next J
    End Sub
    ''' <summary>
    ''' Advances every visible monster by one step of its state machine. Returns True when at least
    ''' one living monster was stepped, and False when the interval has not elapsed, when none are
    ''' visible or when all are dead. For example, with FrameSkip 1 MonTimer is 50, so if TimerInt
    ''' is 25 a step runs on every second call.
    ''' </summary>
    Public Function MonTimerUpdate() As Boolean 'If true, then at least one monster in the screen
        Dim J As Byte
        Dim I1 As SByte
        Dim K As Byte
        Dim K1 As Byte
        Dim I2 As Integer

        RunMon += Diablo.TimerInt
        If RunMon >= MonTimer Then RunMon = 0 Else Return False
        For J = 0 To MonScrList.Length - 1
            ' A For loop's upper bound is fixed when the loop starts. This re-check ends the loop
            ' if MonScrList has been re-dimensioned shorter by a call made during an earlier pass.
            If J > MonScrList.Length - 1 Then Exit For
            I1 = MonScrList(J)
            If I1 = -1 Then
                MonTimerUpdate = False
                Exit For
            End If
            If MonList(I1).MonDead = True Then Continue For
            ' K takes the attack frame count and K1 the walk frame count of this monster's type;
            ' both are totals over eight facings.
            If MonList(I1).MonType = 1 Then
                K = Mon1.MAttFrames
                K1 = Mon1.MWalkFrames
            Else
                K = Mon2.MAttFrames
                K1 = Mon2.MWalkFrames
            End If

            ' The counter is advanced before the state checks, so every threshold below is
            ' compared against the already incremented value.
            MonList(I1).MonActCounter += 1 'This is to run the action

            ' Attacking uses K / 8 / FrameSkip frames per facing: the blow lands at two thirds of
            ' the cycle and the cycle restarts at its end. For example, with Mon1 on level 1
            ' (MAttFrames 96) and FrameSkip 1 there are 12 frames per facing, MonHitChar runs when
            ' the counter reaches CInt(96/8/3*2) = 8, and at 12 the counter returns to 0.
            If MonList(I1).MonAction = 3 Then
                If MonList(I1).MonActCounter >= K / 8 / Diablo.FrameSkip Then 'Reset everything
                    MonList(I1).MonActCounter = 0
                    ' After each full swing, the monster keeps attacking only while it is still
                    ' next to the character's cell, which is the screen origin plus CharX and
                    ' CharY.
                    If Diablo.Mn.IsAdjacent(MonList(I1).X, MonList(I1).Y, Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY) = False Then MonList(I1).MonAction = 2 'Walk back to char
                ElseIf MonList(I1).MonActCounter = CInt(K / 8 / 3 * 2 / Diablo.FrameSkip) Then
                    MonHitChar(I1)
                End If
            ElseIf MonList(I1).MonAction = 2 Then
                ' A walk cycle is K1 / 8 / FrameSkip frames. At its end a new facing toward the
                ' character is chosen, and an adjacent monster switches to attacking. Halfway
                ' through, the monster either starts attacking or steps into the next cell. For
                ' example, MWalkFrames 192 at FrameSkip 1 gives 24 frames, the cell change at
                ' counter 12 and the new facing at 24.
                If MonList(I1).MonActCounter >= K1 / 8 / Diablo.FrameSkip Then 'Reset everything
                    MonList(I1).MonActCounter = 0
                    ' The result is stored back because GetMonMoveDir works on a copy. It may also
                    ' set MonAction to 1 when every candidate cell is blocked, which the idle
                    ' branch below turns back into walking.
                    MonList(I1) = GetMonMoveDir(MonList(I1))
                    If Diablo.Mn.IsAdjacent(MonList(I1).X, MonList(I1).Y, Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY) = True Then
                        MonList(I1).MonAction = 3
                    End If
                ElseIf MonList(I1).MonActCounter = CInt(K1 / 8 / 2 / Diablo.FrameSkip) Then
                    ' The cell changes at mid-cycle so that MonMoveOffset, which slides the sprite
                    ' away from the old cell in the first half and back from the new cell in the
                    ' second, shows one continuous move.
                    If Diablo.Mn.IsAdjacent(MonList(I1).X, MonList(I1).Y, Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY) = True Then 'Hit the character
                        MonList(I1).MonAction = 3
                    Else
                        ' ChangeMonCell leaves the monster where it is when the cell ahead is
                        ' rejected. The walk animation still plays, and a new facing is picked at
                        ' the end of the cycle.
                        MonList(I1) = ChangeMonCell(MonList(I1))
                    End If
                End If
            ElseIf MonList(I1).MonAction = 4 Then
                ' Dying uses MDeathFrames as one sequence, not split by facing, so it lasts
                ' MDeathFrames / FrameSkip steps, for example 15 for Mon1 on level 1 at FrameSkip
                ' 1. K1 is reused here to carry the type's level.
                If MonList(I1).MonType = 1 Then
                    I2 = CInt(Mon1.MDeathFrames / Diablo.FrameSkip)
                    K1 = Mon1.MonLevel
                Else
                    I2 = CInt(Mon2.MDeathFrames / Diablo.FrameSkip)
                    K1 = Mon2.MonLevel
                End If
                If MonList(I1).MonActCounter >= I2 Then
                    ' At the end of the death sequence the monster is marked dead. Its square
                    ' loses the monster flag and records the type as HasCorpse, an item generated
                    ' from the type's level is added to the square, and the main view is redrawn
                    ' with DrawMain(1).
                    MonList(I1).MonDead = True
                    Diablo.Mp.MapList(MonList(I1).X, MonList(I1).Y).HasMonster = False
                    Diablo.Mp.MapList(MonList(I1).X, MonList(I1).Y).HasCorpse = MonList(I1).MonType
                    Diablo.Mp.AddTreasure(MonList(I1).X, MonList(I1).Y, Diablo.It.GenerateMonItem(K1)) 'Add item specific to the monster
                    Diablo.Mn.DrawMain(1)
                End If
            ElseIf MonList(I1).MonAction = 5 Then
                ' In the stone state the decrement cancels the increment above, so the counter and
                ' the shown frame stay fixed. The tick grows by MonTimer - 1 per step, which is 49
                ' at FrameSkip 1, and the monster walks again once the tick reaches the Duration
                ' of entry 13 of Ma.Spells.
                MonList(I1).MonActCounter -= 1
                MonList(I1).MonTimerTick += (MonTimer - 1)
                If MonList(I1).MonTimerTick >= Diablo.Ma.Spells(13).Duration Then 'Time has expired- too solid again
                    MonList(I1).MonTimerTick = 0
                    MonList(I1).MonAction = 2
                End If
            Else 'IDLE
                ' Covers action 1 and any unknown value. The monster stands for this step and then
                ' resumes walking with its current facing from counter 0.
                MonList(I1).MonActCounter = 0
                MonList(I1).MonAction = 2
            End If

            ' Reached only for a living monster, so the result is True whenever at least one was
            ' stepped.
            MonTimerUpdate = True
        Next J
    End Function
    ''' <summary>
    ''' Town version of the step. It uses the same RunMon throttle and -1 sentinel but only loops
    ''' animation counters. Each loop length is chosen by the figure's MonList index, so it depends
    ''' on the order in which LoadMon places the town figures.
    ''' </summary>
    Public Function TownTimerUpdate() As Boolean
        Dim J As Byte
        Dim I1 As SByte

        RunMon += Diablo.TimerInt
        If RunMon >= MonTimer Then RunMon = 0 Else Return False
        For J = 0 To MonScrList.Length - 1
            If J > MonScrList.Length - 1 Then Exit For
            I1 = MonScrList(J)
            If I1 = -1 Then
                TownTimerUpdate = False
                Exit For
            End If
            If MonList(I1).MonDead = True Then Continue For
            MonList(I1).MonActCounter += 1 'This is to run the action

            ' Some figures wrap to 0, and others wrap to a later frame so that only the tail of
            ' their strip repeats. For index 1 at FrameSkip 1, the counter runs to 33, jumps back
            ' to 16 and then cycles 16..32. At FrameSkip 2 the bound is 16.5, so it wraps at 17
            ' back to 8.
            Select Case I1
                Case 0 'NPC with actual ACTION frames
                    If MonList(I1).MonActCounter >= 15 / Diablo.FrameSkip Then MonList(I1).MonActCounter = 0
                Case 1
                    If MonList(I1).MonActCounter >= 33 / Diablo.FrameSkip Then MonList(I1).MonActCounter = CInt(16 / Diablo.FrameSkip)
                Case 2
                    If MonList(I1).MonActCounter >= 15 / Diablo.FrameSkip Then MonList(I1).MonActCounter = 0
                Case 3
                    If MonList(I1).MonActCounter >= 24 / Diablo.FrameSkip Then MonList(I1).MonActCounter = 0
                Case 4
                    If MonList(I1).MonActCounter >= 19 / Diablo.FrameSkip Then MonList(I1).MonActCounter = 0
                Case 5
                    If MonList(I1).MonActCounter >= 37 / Diablo.FrameSkip Then MonList(I1).MonActCounter = CInt(20 / Diablo.FrameSkip)
                Case 6
                    If MonList(I1).MonActCounter >= 19 / Diablo.FrameSkip Then MonList(I1).MonActCounter = 0
                Case 7
                    If MonList(I1).MonActCounter >= 39 / Diablo.FrameSkip Then MonList(I1).MonActCounter = CInt(20 / Diablo.FrameSkip)
            End Select

            TownTimerUpdate = True 'If this code is reached then obviously we DO have ACTIVE monsters in the screen
        Next J

    End Function
    ''' <summary>
    ''' Draws each living visible monster with the frame from GetMonPic. Cells are projected
    ''' diamond-wise: screen x grows with both map X and Y, and screen y grows with Y and shrinks
    ''' with X. Both are measured from the screen origin and shifted back half a tile, and
    ''' MonMoveOffset adds the in-between walking slide.
    ''' </summary>
    Public Sub DrawMonsters()
        Dim I As Byte
        Dim I1 As SByte
        Dim K As Byte
        Dim X As Short
        Dim Y As Short
        Dim XOffset As Short
        Dim YOffset As Short
        Dim RenderPic As Bitmap
        Dim RenderPic2 As Bitmap

        For I = 0 To MonScrList.Length - 1
            I1 = MonScrList(I)
            If I1 = -1 Then Exit Sub
            If MonList(I1).MonDead = True Then Continue For
            K = GetMonPic(I1)
            XOffset = MonMoveOffset("x", MonList(I1))
            YOffset = MonMoveOffset("y", MonList(I1))
            ' For example, a monster 2 cells right of ScrLhsX and 3 below ScrTopY lands at x = (3
            ' + 2 - 1) * wid/2 = 2 * wid and y = (3 - 2 - 1) * hei/2 = 0 before offsets.
            X = CShort(((MonList(I1).Y - Diablo.Mn.GameVars.ScrTopY) + (MonList(I1).X - Diablo.Mn.GameVars.ScrLhsX) - 1) * (Diablo.wid / 2) + XOffset)
            Y = CShort(((MonList(I1).Y - Diablo.Mn.GameVars.ScrTopY) - (MonList(I1).X - Diablo.Mn.GameVars.ScrLhsX) - 1) * (Diablo.hei / 2) + YOffset)
            If MonList(I1).MonType = 1 Then
                If MonList(I1).MonAction = 1 Or MonList(I1).MonAction = 2 Then
                    ' Raising y by the frame height minus hei puts the bottom of a taller frame on
                    ' the bottom of its tile. If the frame would reach past Mp.MainTop.Height, the
                    ' source rectangle is shortened by the overflow so nothing is drawn below that
                    ' area, and the redraw bounds get the same cropped height. Positions are
                    ' divided by ResType for drawing but passed undivided to UpdateRedrawBounds.
                    Y = Y - (Mon1.MonWalk(K).Height - Diablo.hei)
                    If Y + Mon1.MonWalk(K).Height > Diablo.Mp.MainTop.Height Then
                        Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon1.MonWalk(K).Width, Mon1.MonWalk(K).Height - (Y + Mon1.MonWalk(K).Height - Diablo.Mp.MainTop.Height)), Mon1.MonWalk(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                        Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon1.MonWalk(K).Width), CShort(Mon1.MonWalk(K).Height - (Y + Mon1.MonWalk(K).Height - Diablo.Mp.MainTop.Height)))
                    Else
                        Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon1.MonWalk(K).Width, Mon1.MonWalk(K).Height), Mon1.MonWalk(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                        Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon1.MonWalk(K).Width), CShort(Mon1.MonWalk(K).Height))
                    End If
                ElseIf MonList(I1).MonAction = 3 Then
                    ' Same placement and cropping as the walk frame, using the attack strip.
                    Y = Y - (Mon1.MonAttack(K).Height - Diablo.hei)
                    If Y + Mon1.MonAttack(K).Height > Diablo.Mp.MainTop.Height Then
                        Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon1.MonAttack(K).Width, Mon1.MonAttack(K).Height - (Y + Mon1.MonAttack(K).Height - Diablo.Mp.MainTop.Height)), Mon1.MonAttack(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                        Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon1.MonAttack(K).Width), CShort(Mon1.MonAttack(K).Height - (Y + Mon1.MonAttack(K).Height - Diablo.Mp.MainTop.Height)))
                    Else
                        Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon1.MonAttack(K).Width, Mon1.MonAttack(K).Height), Mon1.MonAttack(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                        Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon1.MonAttack(K).Width), CShort(Mon1.MonAttack(K).Height))
                    End If
                ElseIf MonList(I1).MonAction = 4 Then
                    ' Same placement and cropping, using the death strip, where GetMonPic returns
                    ' the counter itself.
                    Y = Y - (Mon1.MonDeath(K).Height - Diablo.hei)
                    If Y + Mon1.MonDeath(K).Height > Diablo.Mp.MainTop.Height Then
                        Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon1.MonDeath(K).Width, Mon1.MonDeath(K).Height - (Y + Mon1.MonDeath(K).Height - Diablo.Mp.MainTop.Height)), Mon1.MonDeath(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                        Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon1.MonDeath(K).Width), CShort(Mon1.MonDeath(K).Height - (Y + Mon1.MonDeath(K).Height - Diablo.Mp.MainTop.Height)))
                    Else
                        Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon1.MonDeath(K).Width, Mon1.MonDeath(K).Height), Mon1.MonDeath(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                        Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon1.MonDeath(K).Width), CShort(Mon1.MonDeath(K).Height))
                    End If
                Else 'IDLE- CAN DO STONE-CURSE HERE
                    ' The stone state and unknown actions draw the walk frame recoloured by
                    ' Dr.UpdateMonsterColour with arguments 0 and -90. The recolouring is applied
                    ' to a clone, so the cached frame in MonWalk is never handed over. The clone
                    ' is disposed after drawing because a new one is made every time a frame is
                    ' drawn.
                    RenderPic = Diablo.Dr.UpdateMonsterColour(CType(Mon1.MonWalk(K).Clone, Bitmap), 0, -90)
                    Y = Y - (Mon1.MonWalk(K).Height - Diablo.hei)
                    If Y + Mon1.MonWalk(K).Height > Diablo.Mp.MainTop.Height Then
                        Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon1.MonWalk(K).Width, Mon1.MonWalk(K).Height - (Y + Mon1.MonWalk(K).Height - Diablo.Mp.MainTop.Height)), RenderPic, CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                        Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon1.MonWalk(K).Width), CShort(Mon1.MonWalk(K).Height - (Y + Mon1.MonWalk(K).Height - Diablo.Mp.MainTop.Height)))
                    Else
                        Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon1.MonWalk(K).Width, Mon1.MonWalk(K).Height), RenderPic, CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                        Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon1.MonWalk(K).Width), CShort(Mon1.MonWalk(K).Height))
                    End If
                    RenderPic.Dispose()
                End If

            ElseIf MonList(I1).MonAction = 1 Or MonList(I1).MonAction = 2 Then
                ' The Mon2 branches mirror the Mon1 ones above, reading every frame from the Mon2
                ' strips.
                Y = Y - (Mon2.MonWalk(K).Height - Diablo.hei)
                If Y + Mon2.MonWalk(K).Height > Diablo.Mp.MainTop.Height Then
                    Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon2.MonWalk(K).Width, Mon2.MonWalk(K).Height - (Y + Mon2.MonWalk(K).Height - Diablo.Mp.MainTop.Height)), Mon2.MonWalk(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                    Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon2.MonWalk(K).Width), CShort(Mon2.MonWalk(K).Height - (Y + Mon2.MonWalk(K).Height - Diablo.Mp.MainTop.Height)))
                Else
                    Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon2.MonWalk(K).Width, Mon2.MonWalk(K).Height), Mon2.MonWalk(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                    Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon2.MonWalk(K).Width), CShort(Mon2.MonWalk(K).Height))
                End If
            ElseIf MonList(I1).MonAction = 3 Then
                Y = Y - (Mon2.MonAttack(K).Height - Diablo.hei)
                If Y + Mon2.MonAttack(K).Height > Diablo.Mp.MainTop.Height Then
                    Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon2.MonAttack(K).Width, Mon2.MonAttack(K).Height - (Y + Mon2.MonAttack(K).Height - Diablo.Mp.MainTop.Height)), Mon2.MonAttack(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                    Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon2.MonAttack(K).Width), CShort(Mon2.MonAttack(K).Height - (Y + Mon2.MonAttack(K).Height - Diablo.Mp.MainTop.Height)))
                Else
                    Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon2.MonAttack(K).Width, Mon2.MonAttack(K).Height), Mon2.MonAttack(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                    Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon2.MonAttack(K).Width), CShort(Mon2.MonAttack(K).Height))
                End If
            ElseIf MonList(I1).MonAction = 4 Then
                Y = Y - (Mon2.MonDeath(K).Height - Diablo.hei)
                If Y + Mon2.MonDeath(K).Height > Diablo.Mp.MainTop.Height Then
                    Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon2.MonDeath(K).Width, Mon2.MonDeath(K).Height - (Y + Mon2.MonDeath(K).Height - Diablo.Mp.MainTop.Height)), Mon2.MonDeath(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                    Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon2.MonDeath(K).Width), CShort(Mon2.MonDeath(K).Height - (Y + Mon2.MonDeath(K).Height - Diablo.Mp.MainTop.Height)))
                Else
                    Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon2.MonDeath(K).Width, Mon2.MonDeath(K).Height), Mon2.MonDeath(K), CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                    Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon2.MonDeath(K).Width), CShort(Mon2.MonDeath(K).Height))
                End If
            Else 'IDLE
                ' As for Mon1, a recoloured clone is drawn and then disposed, leaving MonWalk
                ' untouched.
                RenderPic2 = Diablo.Dr.UpdateMonsterColour(CType(Mon2.MonWalk(K).Clone, Bitmap), 0, -90)
                Y = Y - (Mon2.MonWalk(K).Height - Diablo.hei)
                If Y + Mon2.MonWalk(K).Height > Diablo.Mp.MainTop.Height Then
                    Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon2.MonWalk(K).Width, Mon2.MonWalk(K).Height - (Y + Mon2.MonWalk(K).Height - Diablo.Mp.MainTop.Height)), RenderPic2, CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                    Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon2.MonWalk(K).Width), CShort(Mon2.MonWalk(K).Height - (Y + Mon2.MonWalk(K).Height - Diablo.Mp.MainTop.Height)))
                Else
                    Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Mon2.MonWalk(K).Width, Mon2.MonWalk(K).Height), RenderPic2, CShort(X / Diablo.ResType), CShort(Y / Diablo.ResType))
                    Diablo.Mp.UpdateRedrawBounds(X, Y, CShort(Mon2.MonWalk(K).Width), CShort(Mon2.MonWalk(K).Height))
                End If
                RenderPic2.Dispose()
            End If
        Next I
    End Sub

    ''' <summary>
    ''' Returns the MonList index of the living monster in MonScrList standing on (X, Y), or 0 when
    ''' none matches. Every entry is used directly as an index, so it is only meant to be called
    ''' while MonScrList holds at least one monster, as WriteMonsterInfo does after checking
    ''' HasMonster.
    ''' </summary>
    Public Function FindMonsterScr(ByVal X As Byte, ByVal Y As Byte) As Byte
        Dim J As Byte
        Dim I1 As SByte
        Dim Holder As Byte

        For J = 0 To MonScrList.Length - 1
            I1 = MonScrList(J)
            If MonList(I1).X = X And MonList(I1).Y = Y And MonList(I1).MonDead = False Then
                Holder = I1
                Exit For
            End If
        Next J

        Return Holder

    End Function
    ''' <summary>
    ''' Picks the frame index for DrawMonsters. For walk, stone and attack frames the index is the
    ''' counter plus Facing times frames per facing. Action 1 shows the first frame of its facing,
    ''' and dying or idle use the counter alone. For example, MWalkFrames 192 at FrameSkip 2 with
    ''' Facing 3 and counter 5 gives 5 + 3 * 24 / 2 = 41.
    ''' </summary>
    Public Function GetMonPic(ByVal Monster As Byte) As Byte
        Dim Holder As Byte

        If MonList(Monster).MonType = 1 Then
            If MonList(Monster).MonAction = 1 Then
                Holder = CByte(MonList(Monster).Facing * (Mon1.MWalkFrames / 8) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = 2 Or MonList(Monster).MonAction = 5 Then
                Holder = CByte(MonList(Monster).MonActCounter + MonList(Monster).Facing * (Mon1.MWalkFrames / 8) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = 3 Then
                Holder = CByte(MonList(Monster).MonActCounter + MonList(Monster).Facing * (Mon1.MAttFrames / 8) / Diablo.FrameSkip)
            Else 'IDLE
                Holder = CByte(MonList(Monster).MonActCounter)
            End If
        Else
            If MonList(Monster).MonAction = 1 Then
                Holder = CByte(MonList(Monster).Facing * (Mon2.MWalkFrames / 8) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = 2 Or MonList(Monster).MonAction = 5 Then
                Holder = CByte(MonList(Monster).MonActCounter + MonList(Monster).Facing * (Mon2.MWalkFrames / 8) / Diablo.FrameSkip)
            ElseIf MonList(Monster).MonAction = 3 Then
                Holder = CByte(MonList(Monster).MonActCounter + MonList(Monster).Facing * (Mon2.MAttFrames / 8) / Diablo.FrameSkip)
            Else 'IDLE
                Holder = CByte(MonList(Monster).MonActCounter)
            End If
        End If

        Return Holder

    End Function
    ''' <summary>
    ''' Chooses the next facing toward the character's cell. The step is the sign of the difference
    ''' on each axis. If Cr.WalkCell rejects that cell, a diagonal step tries its two straight
    ''' components and then the two diagonals a quarter turn away, while a straight step tries the
    ''' two diagonals beside it. When nothing fits, or the monster already stands on the target, the
    ''' destination becomes its own cell and MonAction becomes 1. For example, from (10,10) toward
    ''' (8,12) the step is (-1,+1); if that cell is blocked but (9,10) is free, the result is Facing
    ''' 1.
    ''' </summary>
    Public Function GetMonMoveDir(ByVal Monster As Mon_Individual) As Mon_Individual

        Dim HoldX As SByte
        Dim HoldY As SByte

        Monster.DestX = Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX
        Monster.DestY = Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY

        If Monster.X > Monster.DestX Then HoldX = -1 Else If Monster.X < Monster.DestX Then HoldX = 1 Else HoldX = 0
        If Monster.Y > Monster.DestY Then HoldY = -1 Else If Monster.Y < Monster.DestY Then HoldY = 1 Else HoldY = 0
        If Diablo.Cr.WalkCell(Monster.X + HoldX, Monster.Y + HoldY) = True Then
            'Do nothing
        ElseIf HoldX = -1 And HoldY = 1 Then
            If Diablo.Cr.WalkCell(Monster.X - 1, Monster.Y) Then
                HoldY = 0
            ElseIf Diablo.Cr.WalkCell(Monster.X, Monster.Y + 1) Then
                HoldX = 0
            ElseIf Diablo.Cr.WalkCell(Monster.X - 1, Monster.Y - 1) Then
                HoldY = -1
            ElseIf Diablo.Cr.WalkCell(Monster.X + 1, Monster.Y + 1) Then
                HoldX = 1
            Else
                HoldX = 0 : HoldY = 0
            End If
        ElseIf HoldX = -1 And HoldY = 0 Then
            If Diablo.Cr.WalkCell(Monster.X - 1, Monster.Y + 1) Then
                HoldY = 1
            ElseIf Diablo.Cr.WalkCell(Monster.X - 1, Monster.Y - 1) Then
                HoldY = -1
            Else
                HoldX = 0 : HoldY = 0
            End If
        ElseIf HoldX = -1 And HoldY = -1 Then
            If Diablo.Cr.WalkCell(Monster.X - 1, Monster.Y) Then
                HoldY = 0
            ElseIf Diablo.Cr.WalkCell(Monster.X, Monster.Y - 1) Then
                HoldX = 0
            ElseIf Diablo.Cr.WalkCell(Monster.X - 1, Monster.Y + 1) Then
                HoldY = 1
            ElseIf Diablo.Cr.WalkCell(Monster.X + 1, Monster.Y - 1) Then
                HoldX = 1
            Else
                HoldX = 0 : HoldY = 0
            End If
        ElseIf HoldX = 0 And HoldY = -1 Then
            If Diablo.Cr.WalkCell(Monster.X + 1, Monster.Y - 1) Then
                HoldX = 1
            ElseIf Diablo.Cr.WalkCell(Monster.X - 1, Monster.Y - 1) Then
                HoldX = -1
            Else
                HoldX = 0 : HoldY = 0
            End If
        ElseIf HoldX = 1 And HoldY = -1 Then
            If Diablo.Cr.WalkCell(Monster.X + 1, Monster.Y) Then
                HoldY = 0
            ElseIf Diablo.Cr.WalkCell(Monster.X, Monster.Y - 1) Then
                HoldX = 0
            ElseIf Diablo.Cr.WalkCell(Monster.X + 1, Monster.Y + 1) Then
                HoldY = 1
            ElseIf Diablo.Cr.WalkCell(Monster.X - 1, Monster.Y - 1) Then
                HoldX = -1
            Else
                HoldX = 0 : HoldY = 0
            End If
        ElseIf HoldX = 1 And HoldY = 0 Then
            If Diablo.Cr.WalkCell(Monster.X + 1, Monster.Y + 1) Then
                HoldY = 1
            ElseIf Diablo.Cr.WalkCell(Monster.X + 1, Monster.Y - 1) Then
                HoldY = -1
            Else
                HoldX = 0 : HoldY = 0
            End If
        ElseIf HoldX = 1 And HoldY = 1 Then
            If Diablo.Cr.WalkCell(Monster.X + 1, Monster.Y) Then
                HoldY = 0
            ElseIf Diablo.Cr.WalkCell(Monster.X, Monster.Y + 1) Then
                HoldX = 0
            ElseIf Diablo.Cr.WalkCell(Monster.X + 1, Monster.Y - 1) Then
                HoldY = -1
            ElseIf Diablo.Cr.WalkCell(Monster.X - 1, Monster.Y + 1) Then
                HoldX = -1
            Else
                HoldX = 0 : HoldY = 0
            End If
        ElseIf HoldX = 0 And HoldY = 1 Then
            If Diablo.Cr.WalkCell(Monster.X + 1, Monster.Y + 1) Then
                HoldX = 1
            ElseIf Diablo.Cr.WalkCell(Monster.X - 1, Monster.Y + 1) Then
                HoldX = -1
            Else
                HoldX = 0 : HoldY = 0
            End If
        End If

        ' A zero step keeps the old Facing. Every other step sets Facing from the same table that
        ' ChangeMonCell follows.
        If HoldX = 0 And HoldY = 0 Then
            Monster.DestX = Monster.X
            Monster.DestY = Monster.Y
            Monster.MonAction = 1
        ElseIf HoldX = -1 And HoldY = 1 Then
            Monster.Facing = 0
        ElseIf HoldX = -1 And HoldY = 0 Then
            Monster.Facing = 1
        ElseIf HoldX = -1 And HoldY = -1 Then
            Monster.Facing = 2
        ElseIf HoldX = 0 And HoldY = -1 Then
            Monster.Facing = 3
        ElseIf HoldX = 1 And HoldY = -1 Then
            Monster.Facing = 4
        ElseIf HoldX = 1 And HoldY = 0 Then
            Monster.Facing = 5
        ElseIf HoldX = 1 And HoldY = 1 Then
            Monster.Facing = 6
        ElseIf HoldX = 0 And HoldY = 1 Then
            Monster.Facing = 7
        End If


        Return Monster

    End Function
    ''' <summary>
    ''' Moves a walking monster one cell along its Facing if Mp.MonCheckValid accepts the target,
    ''' and keeps the HasMonster flags in step with the move. Holder keeps the unchanged copy, which
    ''' is returned when the target is rejected. For any action other than 2, the monster comes back
    ''' unchanged.
    ''' </summary>
    Public Function ChangeMonCell(ByVal Monster As Mon_Individual) As Mon_Individual

        Dim Holder As Mon_Individual = Monster

        ' The flags are rebuilt from MonScrList and MonList, so the check also sees moves made
        ' earlier in the same step, since MonTimerUpdate stores each result back before stepping
        ' the next monster.
        UpdateHasMonster() 'Needed to confirm if cell is walkable
        If Monster.MonAction = 2 Then 'Decides whether to move from its current cell NOW
            If Monster.Facing = 0 Then
                If Not Diablo.Mp.MonCheckValid(CShort(Monster.X - 1), CShort(Monster.Y + 1)) Then Return Holder
                Monster.X = CShort(Monster.X - 1)
                Monster.Y = CShort(Monster.Y + 1)
            ElseIf Monster.Facing = 1 Then
                If Not Diablo.Mp.MonCheckValid(CShort(Monster.X - 1), CShort(Monster.Y)) Then Return Holder
                Monster.X = CShort(Monster.X - 1)
            ElseIf Monster.Facing = 2 Then
                If Not Diablo.Mp.MonCheckValid(CShort(Monster.X - 1), CShort(Monster.Y - 1)) Then Return Holder
                Monster.X = CShort(Monster.X - 1)
                Monster.Y = CShort(Monster.Y - 1)
            ElseIf Monster.Facing = 3 Then
                If Not Diablo.Mp.MonCheckValid(CShort(Monster.X), CShort(Monster.Y - 1)) Then Return Holder
                Monster.Y = CShort(Monster.Y - 1)
            ElseIf Monster.Facing = 4 Then
                If Not Diablo.Mp.MonCheckValid(CShort(Monster.X + 1), CShort(Monster.Y - 1)) Then Return Holder
                Monster.X = CShort(Monster.X + 1)
                Monster.Y = CShort(Monster.Y - 1)
            ElseIf Monster.Facing = 5 Then
                If Not Diablo.Mp.MonCheckValid(CShort(Monster.X + 1), CShort(Monster.Y)) Then Return Holder
                Monster.X = CShort(Monster.X + 1)
            ElseIf Monster.Facing = 6 Then
                If Not Diablo.Mp.MonCheckValid(CShort(Monster.X + 1), CShort(Monster.Y + 1)) Then Return Holder
                Monster.X = CShort(Monster.X + 1)
                Monster.Y = CShort(Monster.Y + 1)
            ElseIf Monster.Facing = 7 Then
                If Not Diablo.Mp.MonCheckValid(CShort(Monster.X), CShort(Monster.Y + 1)) Then Return Holder
                Monster.Y = CShort(Monster.Y + 1)
            End If
            ' The old cell is read from Holder because Monster already holds the new position.
            Diablo.Mp.MapList(Holder.X, Holder.Y).HasMonster = False
            Diablo.Mp.MapList(Monster.X, Monster.Y).HasMonster = True
        End If


        Return Monster

    End Function
    ''' <summary>
    ''' Returns the pixel slide, on the axis named by DirType ("x", or anything else for y), that
    ''' places a walking monster between cells. In the first half of the cycle InvCounter is
    ''' -counter, moving the sprite away from its old cell. After the midpoint, once ChangeMonCell
    ''' has moved the monster, InvCounter is WalkFrames - 1 - counter, an offset back toward the
    ''' previous cell that shrinks to 0. Town figures and non-walking monsters get 0.
    ''' </summary>
    Public Function MonMoveOffset(ByVal DirType As String, ByVal Monster As Mon_Individual) As Short
        Dim Holder As Short
        Dim Holder2 As Byte
        Dim InvCounter As Short 'Inverse of Counter
        Dim WalkFrames As Short

        If Monster.MonAction <> 2 Then Return 0 'Only render the offset if WALKING
        If Diablo.Mn.GameVars.LevelNo = 0 Then Return 0 'Town
        If Monster.MonType = 1 Then WalkFrames = CShort(Mon1.MWalkFrames / 8 / Diablo.FrameSkip) Else WalkFrames = CShort(Mon2.MWalkFrames / 8 / Diablo.FrameSkip)
        If Monster.MonActCounter < WalkFrames / 2 Then InvCounter = CShort(Monster.MonActCounter * -1) Else InvCounter = CShort(WalkFrames - 1 - Monster.MonActCounter)
        ' A straight map step (odd facing) moves half a tile on both screen axes, so the slide per
        ' frame is Holder2 / WalkFrames. A diagonal map step (even facing) moves a whole tile on
        ' one axis and none on the other, so it uses Holder2 / (WalkFrames / 2). For example, with
        ' WalkFrames 24, Facing 1 and counter 6, x = Holder2 / 24 * -6 = -Holder2 / 4.
        If DirType = "x" Then
            Holder2 = CByte(Diablo.wid / 2)
            If Monster.Facing = 0 Then
                Holder = 0
            ElseIf Monster.Facing = 1 Then
                Holder = CShort(Holder2 / WalkFrames * InvCounter)
            ElseIf Monster.Facing = 2 Then
                Holder = CShort((Holder2 / (WalkFrames / 2)) * InvCounter)
            ElseIf Monster.Facing = 3 Then
                Holder = CShort(Holder2 / WalkFrames * InvCounter)
            ElseIf Monster.Facing = 4 Then
                Holder = 0
            ElseIf Monster.Facing = 5 Then
                Holder = CShort(Holder2 / WalkFrames * InvCounter * -1)
            ElseIf Monster.Facing = 6 Then
                Holder = CShort((Holder2 / (WalkFrames / 2)) * InvCounter * -1)
            ElseIf Monster.Facing = 7 Then
                Holder = CShort(Holder2 / WalkFrames * InvCounter * -1)
            End If
        Else
            Holder2 = CByte(Diablo.hei / 2)
            If Monster.Facing = 0 Then
                Holder = CShort((Holder2 / (WalkFrames / 2)) * InvCounter * -1)
            ElseIf Monster.Facing = 1 Then
                Holder = CShort(Holder2 / WalkFrames * InvCounter * -1)
            ElseIf Monster.Facing = 2 Then
                Holder = 0
            ElseIf Monster.Facing = 3 Then
                Holder = CShort(Holder2 / WalkFrames * InvCounter)
            ElseIf Monster.Facing = 4 Then
                Holder = CShort((Holder2 / (WalkFrames / 2)) * InvCounter)
            ElseIf Monster.Facing = 5 Then
                Holder = CShort(Holder2 / WalkFrames * InvCounter)
            ElseIf Monster.Facing = 6 Then
                Holder = 0
            ElseIf Monster.Facing = 7 Then
                Holder = CShort(Holder2 / WalkFrames * InvCounter * -1)
            End If
        End If
        ' The clamp keeps the slide within half the move: Holder2 / 2 for straight steps and
        ' Holder2 for diagonal ones.
        If Monster.Facing = 1 Or Monster.Facing = 3 Or Monster.Facing = 5 Or Monster.Facing = 7 Then
            If Holder > Holder2 / 2 Then Holder = CShort(Holder2 / 2)
            If Holder < Holder2 / 2 * -1 Then Holder = CShort(Holder2 / 2 * -1)
        Else
            If Holder > Holder2 Then Holder = Holder2
            If Holder < Holder2 * -1 Then Holder = CShort(Holder2 * -1)
        End If

        Return Holder

    End Function

    ''' <summary>
    ''' Resolves one attack by the character on cell (X, Y). SpellOrWeap -1 rolls weapon damage, and
    ''' any other value is a spell index whose damage range comes from Ma.GetSpellMin and
    ''' GetSpellMax. Only a living visible monster that is not already dying can be hit. Returns
    ''' True when the blow landed, and False on a miss or when no such monster stands there.
    ''' </summary>
    Public Function HitMon(ByVal X As Byte, ByVal Y As Byte, ByVal SpellOrWeap As SByte) As Boolean
        Dim Found As Boolean = False
        Dim Direction As Boolean
        Dim DefACHold As Short
        Dim J As Byte
        Dim Mon As SByte
        Dim Rand As New Random

        Direction = False
        For J = 0 To MonScrList.Length - 1
            Mon = MonScrList(J)
            If Mon = -1 Then GoTo Here
            If MonList(Mon).X = X And MonList(Mon).Y = Y AndAlso MonList(Mon).MonDead = False And MonList(Mon).MonAction <> 4 Then Found = True : Exit For
        Next J
        If Found = True Then
            If MonList(Mon).MonType = 1 Then
                DefACHold = Mon1.AC
            Else
                DefACHold = Mon2.AC
            End If

            If SpellOrWeap = -1 Then 'Weapon
                ' Rand.Next(1, 101) yields 1..100, so the hit chance in percent is 50 + CurrDex /
                ' 2 + Level - AC. For example, Dex 30 and Level 2 against AC 5 gives 62, a 62%
                ' chance. A total of 100 or more always hits, and 0 or less never does.
                If Rand.Next(1, 101) <= 50 + Diablo.Cr.CharVar.CurrDex / 2 + Diablo.Cr.CharVar.Level - DefACHold Then
                    If MonList(Mon).MonType = 1 Then
                        ' Next(1, 3) yields 1 or 2 and picks one of two hit sounds in the type's
                        ' folder.
                        Diablo.Mn.SoundPlay(Mon1.MonFolder & "\h" & CStr(Rand.Next(1, 3)) & ".wav")
                    Else
                        Diablo.Mn.SoundPlay(Mon2.MonFolder & "\h" & CStr(Rand.Next(1, 3)) & ".wav")
                    End If
                    ' Next excludes its upper bound, so MaxDam + 1 makes the damage range
                    ' inclusive.
                    MonList(Mon).CurrHP -= CShort(Rand.Next(Diablo.Cr.CharVar.MinDam, Diablo.Cr.CharVar.MaxDam + 1))
                    Direction = True
                End If
            Else
                If Rand.Next(1, 101) <= 50 + Diablo.Cr.CharVar.CurrDex / 2 + Diablo.Cr.CharVar.Level - DefACHold Then
                    If MonList(Mon).MonType = 1 Then
                        Diablo.Mn.SoundPlay(Mon1.MonFolder & "\h" & CStr(Rand.Next(1, 3)) & ".wav")
                    Else
                        Diablo.Mn.SoundPlay(Mon2.MonFolder & "\h" & CStr(Rand.Next(1, 3)) & ".wav")
                    End If
                    MonList(Mon).CurrHP -= CShort(Rand.Next(Diablo.Ma.GetSpellMin(CType(SpellOrWeap, Byte)), Diablo.Ma.GetSpellMax(CType(SpellOrWeap, Byte)) + 1))
                    Direction = True
                End If
            End If
            ' The death check also runs after a miss, but CurrHP changes only on a hit. Dying
            ' starts the death sequence at counter 0, and MonTimerUpdate later marks the monster
            ' dead and drops its item.
            If MonList(Mon).CurrHP <= 0 Then 'Set to death action
                MonList(Mon).MonAction = 4
                MonList(Mon).MonActCounter = 0
                If MonList(Mon).MonType = 1 Then
                    ' XP is scaled by 10% per level of difference. For example, XP 54 at monster
                    ' level 1 against a level 3 character gives 54 * (1 + 0.1 * -2) = 43.2, which
                    ' is converted to 43.
                    Diablo.Cr.AddXP(CShort(Mon1.XP * (1 + 10 / 100 * (Mon1.MonLevel - Diablo.Cr.CharVar.Level))))
                    Diablo.Mn.SoundPlay(Mon1.MonFolder & "\d" & CStr(Rand.Next(1, 3)) & ".wav")
                Else
                    Diablo.Cr.AddXP(CShort(Mon2.XP * (1 + 10 / 100 * (Mon2.MonLevel - Diablo.Cr.CharVar.Level))))
                    Diablo.Mn.SoundPlay(Mon2.MonFolder & "\d" & CStr(Rand.Next(1, 3)) & ".wav")
                End If
            End If
        End If
Here:
        Return Direction

    End Function


    ''' <summary>
    ''' Resolves one blow by monster index c against the character; MonTimerUpdate calls it at two
    ''' thirds of each attack cycle. The hit chance in percent is 50 + ToHit minus the character's
    ''' AC, so ToHit 10 against AC 15 gives 45. A hit plays the character's hit sound and subtracts
    ''' MinDam..MaxDam inclusive, and a miss plays the monster's attack sound.
    ''' </summary>
    Public Sub MonHitChar(ByVal c As Byte)

        Dim Rand As Random = MonRand
        Dim HitChance As Short

        If MonList(c).MonType = 1 Then
            HitChance = Mon1.ToHit
        Else
            HitChance = Mon2.ToHit
        End If
        If Rand.Next(1, 101) <= 50 + HitChance - Diablo.Cr.CharVar.AC Then
            Diablo.Mn.SoundPlay(Diablo.Cr.CharVar.SoundPrefix & "\Hit" & CStr(Rand.Next(1, 3)) & ".wav")
            If MonList(c).MonType = 1 Then
                Diablo.Cr.CharVar.CurrHP -= CShort(Rand.Next(Mon1.MinDam, Mon1.MaxDam + 1))
            Else
                Diablo.Cr.CharVar.CurrHP -= CShort(Rand.Next(Mon2.MinDam, Mon2.MaxDam + 1))
            End If
        Else
            If MonList(c).MonType = 1 Then
                Diablo.Mn.SoundPlay(Mon1.MonFolder & "\a" & CStr(Rand.Next(1, 3)) & ".wav")
            Else
                Diablo.Mn.SoundPlay(Mon2.MonFolder & "\a" & CStr(Rand.Next(1, 3)) & ".wav")
            End If
        End If
        ' When the character's HP falls to 0 or below, the main timer is stopped so no further
        ' steps run, DrawMain(3) is called, and Status is set to 4. The MainMenu image is then
        ' drawn at (96, 87) and pushed to the screen.
        If Diablo.Cr.CharVar.CurrHP <= 0 Then
            Diablo.Mn.SoundPlay(Diablo.Cr.CharVar.SoundPrefix & "\Death.wav")
            Diablo.Mn.MainTimer.Enabled = False
            Diablo.Mn.DrawMain(3)
            Diablo.Status = 4
            Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.MainMenu.Width, Diablo.MainMenu.Height), Diablo.MainMenu, 96, 87)
            Diablo.Dr.DrawToScreen()
            Exit Sub
        End If

    End Sub
    Public Sub WriteMonsterInfo(ByVal X As Byte, ByVal Y As Byte)
        Dim Ypos As Short
        Dim Mon As Monster.Mon_Generic

        If Diablo.Mp.GetMapSquare(X, Y).HasMonster = False Then
            If Not Diablo.Mp.GetMapSquare(X, Y).Treasure = Nothing And Diablo.Mn.MainTimer.Enabled = True Then Diablo.Gm.WriteItemInfo(Diablo.Mp.GetMapSquare(X, Y).Treasure) 'Only allow info to be clicked when NOT in an inventory-related screen
        Else
            If MonList(FindMonsterScr(X, Y)).MonType = 1 Then 'Monster comes from Mon1 or Mon2 list
                Mon = Mon1
            Else
                Mon = Mon2
            End If
            Ypos = CShort(195)
            ' Each line is centred on x 161 by subtracting 4 * length / 2, so a six-letter name
            ' starts at 161 - 12 = 149.
            Diablo.Dr.WriteGametext(Mon.MonName, CShort(161 - 4 * (Mon.MonName.Length / 2)), Ypos, 7, Color.White)
            Ypos += 8
            Diablo.Dr.WriteGametext("Damage :   " & CStr(Mon.MinDam) & " - " & CStr(Mon.MaxDam), CShort(161 - 4 * Len("Damage :   " & CStr(Mon.MinDam) & " - " & CStr(Mon.MaxDam)) / 2), Ypos, 7, Color.White)
            Ypos += 8
            Diablo.Dr.WriteGametext("Armour Class :   " & CStr(Mon.AC), CShort(161 - 4 * Len("Armour Class :   " & CStr(Mon.AC)) / 2), Ypos, 7, Color.White)
            Ypos += 8
        End If


    End Sub

    ''' <summary>
    ''' Appends a new walking monster of the given type at (X, Y) with Facing 1, 4 HP and zeroed
    ''' counters. ReDim Preserve with the current length as the new upper bound grows MonList by
    ''' exactly one. The monster is not added to MonScrList or the HasMonster flags, so it is
    ''' neither drawn nor stepped until LoadMonScrList runs again. X and Y must fit the SByte
    ''' fields, 0 to 127.
    ''' </summary>
    Public Sub CreateMonster(ByVal MonType As Byte, ByVal X As Byte, ByVal Y As Byte)

        ReDim Preserve MonList(MonList.Length)
        MonList(MonList.Length - 1).MonType = MonType
        MonList(MonList.Length - 1).X = X : MonList(MonList.Length - 1).Y = Y
        MonList(MonList.Length - 1).Facing = 1
        If Diablo.Mn.GameVars.LevelNo = 1 Then
            MonList(MonList.Length - 1).CurrHP = 4
        Else
            MonList(MonList.Length - 1).CurrHP = 4
        End If
        MonList(MonList.Length - 1).MonAction = 2
        MonList(MonList.Length - 1).MonActCounter = 0
        MonList(MonList.Length - 1).MonTimerTick = 0

    End Sub
    ''' <summary>
    ''' Rebuilds MonScrList from living monsters whose X lies within 5 cells of ScrLhsX on either
    ''' side and whose Y lies from ScrTopY to ScrTopY + 10. For example, ScrLhsX 20 and ScrTopY 10
    ''' keep X 15..25 and Y 10..20. The first match replaces the -1 sentinel and later ones extend
    ''' the array, so the result holds either only -1 or only indices. Indices are stored as SByte,
    ''' which limits them to 127.
    ''' </summary>
    Public Sub LoadMonScrList()
        Dim J As Byte

        ReDim MonScrList(0)   'Index of monsters NOT in screen is initialized to -1
        MonScrList(0) = -1
        For J = 0 To MonList.Length - 1
            If MonList(J).MonDead = True Then Continue For
            If MonList(J).X >= Diablo.Mn.GameVars.ScrLhsX - 5 And MonList(J).X <= Diablo.Mn.GameVars.ScrLhsX + 5 And MonList(J).Y >= Diablo.Mn.GameVars.ScrTopY And MonList(J).Y <= Diablo.Mn.GameVars.ScrTopY + 10 Then
                If MonScrList.Length = 1 And MonScrList(0) = -1 Then
                    MonScrList(0) = CSByte(J)
                Else
                    ReDim Preserve MonScrList(MonScrList.Length)
                    MonScrList(MonScrList.Length - 1) = CSByte(J)
                End If
            End If
        Next J

    End Sub
    Public Sub LoadMon()
        Dim Fil As System.IO.StreamReader
        Dim I As Byte
        Dim I2 As Short
        Dim St As String
        Dim MapMonNo As Byte
        Dim Tc As Short

        ' MonTimer grows with FrameSkip while the per-facing frame counts shrink by the same
        ' factor, so an animation cycle takes about the same time at any FrameSkip.
        MonTimer = CShort(50 * Diablo.FrameSkip) 'Extremely frequent flicker
        ' The town uses eight fixed figures and its own sheets. It returns before the file read,
        ' the MonScrList reset and UpdateHasMonster below.
        If Diablo.Mn.GameVars.LevelNo = 0 Then 'Town
            ReDim MonList(7)
            ' Town figures are stepped by TownTimerUpdate, which only loops MonActCounter, so
            ' these action codes only pick which strip DrawMonsters uses. Facing stays 0, so
            ' GetMonPic's index is the counter itself.
            MonList(0).CurrHP = 1 : MonList(0).MonType = 1 : MonList(0).X = 11 : MonList(0).Y = 19 : MonList(0).MonAction = 3 : MonList(0).MonActCounter = 0    'Render is not written up yet
            MonList(1).CurrHP = 1 : MonList(1).MonType = 1 : MonList(1).X = 11 : MonList(1).Y = 14 : MonList(1).MonAction = 3 : MonList(1).MonActCounter = CShort(16 / Diablo.FrameSkip)    'Render is not written up yet

            MonList(2).CurrHP = 1 : MonList(2).MonType = 2 : MonList(2).X = 11 : MonList(2).Y = 23 : MonList(2).MonAction = 4 : MonList(2).MonActCounter = 0    'Render is not written up yet
            MonList(3).CurrHP = 1 : MonList(3).MonType = 2 : MonList(3).X = 7 : MonList(3).Y = 24 : MonList(3).MonAction = 3 : MonList(3).MonActCounter = 0    'Render is not written up yet
            MonList(4).CurrHP = 1 : MonList(4).MonType = 2 : MonList(4).X = 5 : MonList(4).Y = 20 : MonList(4).MonAction = 2 : MonList(4).MonActCounter = 0    'Render is not written up yet
            MonList(5).CurrHP = 1 : MonList(5).MonType = 2 : MonList(5).X = 1 : MonList(5).Y = 26 : MonList(5).MonAction = 2 : MonList(5).MonActCounter = CShort(19 / Diablo.FrameSkip)    'Render is not written up yet
            MonList(6).CurrHP = 1 : MonList(6).MonType = 1 : MonList(6).X = 28 : MonList(6).Y = 30 : MonList(6).MonAction = 2 : MonList(6).MonActCounter = 0    'Render is not written up yet
            MonList(7).CurrHP = 1 : MonList(7).MonType = 1 : MonList(7).X = 18 : MonList(7).Y = 2 : MonList(7).MonAction = 2 : MonList(7).MonActCounter = CShort(18 / Diablo.FrameSkip)    'Render is not written up yet

            Mon1.MonFolder = "Town" : Mon1.MWalkFrames = 39 : Mon1.MAttFrames = 34 : Mon1.MDeathFrames = 8
            Mon2.MonFolder = "Town2" : Mon2.MWalkFrames = 38 : Mon2.MAttFrames = 25 : Mon2.MDeathFrames = 16

            LoadTownPics()
            Exit Sub
        ElseIf Diablo.Mn.GameVars.LevelNo = 1 Then
            ' Levels 1 and 2 set both type records from these literals. Any other level number
            ' keeps whatever Mon1 and Mon2 already hold.
            Mon1.MonName = "Zombie" : Mon1.MonFolder = "Zombie" : Mon1.MWalkFrames = 192 : Mon1.MAttFrames = 96 : Mon1.MDeathFrames = 15 : Mon1.MonLevel = 1 : Mon1.RangedType = 0 : Mon1.MonSpeed = 100 : Mon1.MonAttSpeed = 100 : Mon1.AC = 5 : Mon1.ToHit = 10 : Mon1.MinDam = 3 : Mon1.MaxDam = 10 : Mon1.XP = 54
            Mon2.MonName = "Skeleton" : Mon2.MonFolder = "Saxe" : Mon2.MWalkFrames = 64 : Mon2.MAttFrames = 104 : Mon2.MDeathFrames = 16 : Mon2.MonLevel = 1 : Mon2.RangedType = 0 : Mon2.MonSpeed = 100 : Mon2.MonAttSpeed = 100 : Mon2.AC = 0 : Mon2.ToHit = 20 : Mon2.MinDam = 1 : Mon2.MaxDam = 4 : Mon2.XP = 64
        ElseIf Diablo.Mn.GameVars.LevelNo = 2 Then
            Mon1.MonName = "Fallen One" : Mon1.MonFolder = "Fallen One Sw" : Mon1.MWalkFrames = 96 : Mon1.MAttFrames = 104 : Mon1.MDeathFrames = 14 : Mon1.MonLevel = 3 : Mon1.RangedType = 0 : Mon1.MonSpeed = 100 : Mon1.MonAttSpeed = 100 : Mon1.AC = 15 : Mon1.ToHit = 20 : Mon1.MinDam = 2 : Mon1.MaxDam = 7 : Mon1.XP = 90
            Mon2.MonName = "Scavenger" : Mon2.MonFolder = "Scavenger" : Mon2.MWalkFrames = 64 : Mon2.MAttFrames = 96 : Mon2.MDeathFrames = 20 : Mon2.MonLevel = 2 : Mon2.RangedType = 0 : Mon2.MonSpeed = 100 : Mon2.MonAttSpeed = 100 : Mon2.AC = 10 : Mon2.ToHit = 20 : Mon2.MinDam = 1 : Mon2.MaxDam = 5 : Mon2.XP = 80
        End If

        ' Reads the monster file for the current map: a count line, then one line per monster with
        ' eight comma-separated fields in the order SaveMon writes them, namely MonType, X, Y,
        ' Facing, CurrHP, MonAction, MonActCounter and MonTimerTick.
        Fil = New System.IO.StreamReader(Diablo.MainLoc & "Mon" & Diablo.Mp.GetMapNo & ".dia")
        ' Finally closes the reader even when a line fails to parse, and the exception still
        ' reaches the caller.
        Try
        St = Fil.ReadLine
        MapMonNo = CByte(St)
        ReDim MonList(MapMonNo - 1)
        For I = 0 To MapMonNo - 1
            St = Fil.ReadLine
            I2 = 0
            Tc = CShort(InStr(I2 + 1, St, ",", CompareMethod.Binary))
            MonList(I).MonType = CByte(St.Substring(I2, CShort(Tc - I2) - 1))
            I2 = Tc
            Tc = CShort(InStr(I2 + 1, St, ",", CompareMethod.Binary))
            MonList(I).X = CSByte(St.Substring(I2, CShort(Tc - I2) - 1))
            I2 = Tc
            Tc = CShort(InStr(I2 + 1, St, ",", CompareMethod.Binary))
            MonList(I).Y = CSByte(St.Substring(I2, CShort(Tc - I2) - 1))
            I2 = Tc
            Tc = CShort(InStr(I2 + 1, St, ",", CompareMethod.Binary))
            MonList(I).Facing = CByte(St.Substring(I2, CShort(Tc - I2) - 1))
            I2 = Tc
            Tc = CShort(InStr(I2 + 1, St, ",", CompareMethod.Binary))
            MonList(I).CurrHP = CShort(St.Substring(I2, CShort(Tc - I2) - 1))
            I2 = Tc
            Tc = CShort(InStr(I2 + 1, St, ",", CompareMethod.Binary))
            MonList(I).MonAction = CByte(St.Substring(I2, CShort(Tc - I2) - 1))
            I2 = Tc
            Tc = CShort(InStr(I2 + 1, St, ",", CompareMethod.Binary))
            MonList(I).MonActCounter = CByte(St.Substring(I2, CShort(Tc - I2) - 1))
            I2 = Tc
            ' The last field has no trailing comma, so it runs to the end of the line.
            Tc = CShort(Len(St))
            MonList(I).MonTimerTick = CShort(St.Substring(I2, Tc - I2))
            ' SaveMon writes only living monsters, so every loaded entry starts alive.
            MonList(I).MonDead = False
        Next I
        Finally
            Fil.Close()
        End Try

        LoadMonPics()
        ' With only the -1 sentinel in the list, UpdateHasMonster clears every square and stops at
        ' once. Monster flags return once LoadMonScrList has filled the list and the flags are
        ' rebuilt.
        ReDim MonScrList(0)
        MonScrList(0) = -1
        UpdateHasMonster() 'Set the HasMonster value to FALSE of all visible squares

    End Sub

    ''' <summary>
    ''' Cuts the walk, attack and death strips of both types into frames of 64 by 48 pixels times
    ''' ResType, keeping every FrameSkip-th frame. Each sheet is loaded, sliced and disposed, then
    ''' followed by a forced collection, so only one full sheet is held at a time. ShowProgBar is
    ''' advanced between sheets.
    ''' </summary>
    Public Sub LoadMonPics()

        Dim I As Byte
        Dim Pic As Image
        Dim StrHold As String

        'MONSTER 1*************************************************************************************************************************************
        ReDim Mon1.MonAttack(CInt(((Mon1.MAttFrames - 1) / Diablo.FrameSkip)))
        ' The upper bound is (frames - 1) / FrameSkip rounded by CInt, which rounds halves to even
        ' and can leave one slot more than the stepped loop fills. For example, MAttFrames 104 at
        ' FrameSkip 2 gives CInt(51.5) = 52, while the loop fills slots 0..51 from frames 0, 2,
        ' ..., 102.
        ReDim Mon1.MonWalk(CInt(((Mon1.MWalkFrames - 1) / Diablo.FrameSkip)))
        ReDim Mon1.MonDeath(CInt(((Mon1.MDeathFrames - 1) / Diablo.FrameSkip)))

        'Walk************************************
        StrHold = "Monsters\" & Mon1.MonFolder & "\"
        ' GC.Collect followed by WaitForPendingFinalizers lets released images and their
        ' finalizers free memory before the next large sheet is loaded.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Pic = Diablo.Dr.DiabGetImage(StrHold & "W.png")

        'Offset of x is 64, offset of y is 48
        For I = 0 To CByte(Mon1.MWalkFrames - 1) Step Diablo.FrameSkip
            Mon1.MonWalk(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        ' When the rounding above left the last slot empty, it is filled with the strip's final
        ' frame, 103 in the example, so the last slot holds an image.
        If Mon1.MonWalk(Mon1.MonWalk.Length - 1) Is Nothing Then I = CByte(Mon1.MWalkFrames - 1) : Mon1.MonWalk(Mon1.MonWalk.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(10)

        'Attack************************************
        Pic = Diablo.Dr.DiabGetImage(StrHold & "A.png")

        For I = 0 To CByte(Mon1.MAttFrames - 1) Step Diablo.FrameSkip
            Mon1.MonAttack(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon1.MonAttack(Mon1.MonAttack.Length - 1) Is Nothing Then I = CByte(Mon1.MAttFrames - 1) : Mon1.MonAttack(Mon1.MonAttack.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(14)

        'Death************************************
        Pic = Diablo.Dr.DiabGetImage(StrHold & "D.png")

        For I = 0 To CByte(Mon1.MDeathFrames - 1) Step Diablo.FrameSkip
            Mon1.MonDeath(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon1.MonDeath(Mon1.MonDeath.Length - 1) Is Nothing Then I = CByte(Mon1.MDeathFrames - 1) : Mon1.MonDeath(Mon1.MonDeath.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        Diablo.ShowProgBar(20)

        'MONSTER 2*************************************************************************************************************************************
        ReDim Mon2.MonAttack(CInt(((Mon2.MAttFrames - 1) / Diablo.FrameSkip)))
        ReDim Mon2.MonWalk(CInt(((Mon2.MWalkFrames - 1) / Diablo.FrameSkip)))
        ReDim Mon2.MonDeath(CInt(((Mon2.MDeathFrames - 1) / Diablo.FrameSkip)))

        'Walk************************************
        StrHold = "Monsters\" & Mon2.MonFolder & "\"
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Pic = Diablo.Dr.DiabGetImage(StrHold & "W.png")

        'Offset of x is 64, offset of y is 48
        For I = 0 To CByte(Mon2.MWalkFrames - 1) Step Diablo.FrameSkip
            Mon2.MonWalk(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon2.MonWalk(Mon2.MonWalk.Length - 1) Is Nothing Then I = CByte(Mon2.MWalkFrames - 1) : Mon2.MonWalk(Mon2.MonWalk.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(23)

        'Attack************************************
        Pic = Diablo.Dr.DiabGetImage(StrHold & "A.png")

        For I = 0 To CByte(Mon2.MAttFrames - 1) Step Diablo.FrameSkip
            Mon2.MonAttack(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon2.MonAttack(Mon2.MonAttack.Length - 1) Is Nothing Then I = CByte(Mon2.MAttFrames - 1) : Mon2.MonAttack(Mon2.MonAttack.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(26)

        'Death************************************
        Pic = Diablo.Dr.DiabGetImage(StrHold & "D.png")

        For I = 0 To CByte(Mon2.MDeathFrames - 1) Step Diablo.FrameSkip
            Mon2.MonDeath(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon2.MonDeath(Mon2.MonDeath.Length - 1) Is Nothing Then I = CByte(Mon2.MDeathFrames - 1) : Mon2.MonDeath(Mon2.MonDeath.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub
    ''' <summary>
    ''' Same slicing as LoadMonPics, but for the town sheets, whose frames are 48 by 48 pixels times
    ''' ResType.
    ''' </summary>
    Public Sub LoadTownPics()

        Dim I As Byte
        Dim Pic As Image
        Dim StrHold As String

        'MONSTER 1*************************************************************************************************************************************
        ReDim Mon1.MonAttack(CInt(((Mon1.MAttFrames - 1) / Diablo.FrameSkip)))
        ReDim Mon1.MonWalk(CInt(((Mon1.MWalkFrames - 1) / Diablo.FrameSkip)))
        ReDim Mon1.MonDeath(CInt(((Mon1.MDeathFrames - 1) / Diablo.FrameSkip)))

        'Walk************************************
        StrHold = "Monsters\" & Mon1.MonFolder & "\"
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Pic = Diablo.Dr.DiabGetImage(StrHold & "W.png")

        'Offset of x is 48, offset of y is 48
        For I = 0 To CByte(Mon1.MWalkFrames - 1) Step Diablo.FrameSkip
            Mon1.MonWalk(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon1.MonWalk(Mon1.MonWalk.Length - 1) Is Nothing Then I = CByte(Mon1.MWalkFrames - 1) : Mon1.MonWalk(Mon1.MonWalk.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(10)

        'Attack************************************
        Pic = Diablo.Dr.DiabGetImage(StrHold & "A.png")

        For I = 0 To CByte(Mon1.MAttFrames - 1) Step Diablo.FrameSkip
            Mon1.MonAttack(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon1.MonAttack(Mon1.MonAttack.Length - 1) Is Nothing Then I = CByte(Mon1.MAttFrames - 1) : Mon1.MonAttack(Mon1.MonAttack.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(14)

        'Death************************************
        Pic = Diablo.Dr.DiabGetImage(StrHold & "D.png")

        For I = 0 To CByte(Mon1.MDeathFrames - 1) Step Diablo.FrameSkip
            Mon1.MonDeath(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon1.MonDeath(Mon1.MonDeath.Length - 1) Is Nothing Then I = CByte(Mon1.MDeathFrames - 1) : Mon1.MonDeath(Mon1.MonDeath.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        Diablo.ShowProgBar(20)

        'MONSTER 2*************************************************************************************************************************************
        ReDim Mon2.MonAttack(CInt(((Mon2.MAttFrames - 1) / Diablo.FrameSkip)))
        ReDim Mon2.MonWalk(CInt(((Mon2.MWalkFrames - 1) / Diablo.FrameSkip)))
        ReDim Mon2.MonDeath(CInt(((Mon2.MDeathFrames - 1) / Diablo.FrameSkip)))

        'Walk************************************
        StrHold = "Monsters\" & Mon2.MonFolder & "\"
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Pic = Diablo.Dr.DiabGetImage(StrHold & "W.png")

        'Offset of x is 48, offset of y is 48
        For I = 0 To CByte(Mon2.MWalkFrames - 1) Step Diablo.FrameSkip
            Mon2.MonWalk(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon2.MonWalk(Mon2.MonWalk.Length - 1) Is Nothing Then I = CByte(Mon2.MWalkFrames - 1) : Mon2.MonWalk(Mon2.MonWalk.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(23)

        'Attack************************************
        Pic = Diablo.Dr.DiabGetImage(StrHold & "A.png")

        For I = 0 To CByte(Mon2.MAttFrames - 1) Step Diablo.FrameSkip
            Mon2.MonAttack(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon2.MonAttack(Mon2.MonAttack.Length - 1) Is Nothing Then I = CByte(Mon2.MAttFrames - 1) : Mon2.MonAttack(Mon2.MonAttack.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(26)

        'Death************************************
        Pic = Diablo.Dr.DiabGetImage(StrHold & "D.png")

        For I = 0 To CByte(Mon2.MDeathFrames - 1) Step Diablo.FrameSkip
            Mon2.MonDeath(CInt(I / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next I
        If Mon2.MonDeath(Mon2.MonDeath.Length - 1) Is Nothing Then I = CByte(Mon2.MDeathFrames - 1) : Mon2.MonDeath(Mon2.MonDeath.Length - 1) = Diablo.Dr.GetPicSection(Pic, CShort(I * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Pic.Dispose()
        Pic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()

    End Sub

    ''' <summary>
    ''' Writes the current map's living monsters to the file LoadMon reads, overwriting it: the
    ''' count of living entries first, then one comma-separated line each. Dead monsters are left
    ''' out, so they are absent on the next load. The town is never saved.
    ''' </summary>
    Public Sub SaveMon()
        Dim Counter As Byte = 0
        Dim Fil As System.IO.StreamWriter
        Dim I As Byte
        Dim St As String

        If Diablo.Mn.GameVars.LevelNo = 0 Then Exit Sub                       'Do not save Town
        Fil = New System.IO.StreamWriter(Diablo.MainLoc & "Mon" & Diablo.Mp.GetMapNo & ".dia", False)
        For I = 0 To MonList.Length - 1
            If MonList(I).MonDead = False Then Counter += 1
        Next I
        Fil.WriteLine(CStr(Counter))
        For I = 0 To MonList.Length - 1
            If MonList(I).MonDead = True Then Continue For
            St = CStr(MonList(I).MonType) & ","
            St &= CStr(MonList(I).X) & ","
            St &= CStr(MonList(I).Y) & ","
            St &= CStr(MonList(I).Facing) & ","
            St &= CStr(MonList(I).CurrHP) & ","
            St &= CStr(MonList(I).MonAction) & ","
            St &= CStr(MonList(I).MonActCounter) & ","
            St &= CStr(MonList(I).MonTimerTick)
            Fil.Write(St & vbCrLf)
        Next I
        Fil.Close()

    End Sub

    ''' <summary>
    ''' Puts monster MonHit into the stone state. Its counter is kept, so MonTimerUpdate holds the
    ''' current frame and DrawMonsters shows the recoloured walk frame. Walking resumes once
    ''' MonTimerTick reaches the spell duration.
    ''' </summary>
    Public Sub StoneMon(ByVal MonHit As Byte)

        MonList(MonHit).MonAction = 5
        MonList(MonHit).MonTimerTick = 0

    End Sub

End Class
