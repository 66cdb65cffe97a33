' Keeps the player character in CharVar and runs its life cycle: setting up a new game or reading
' Char.dia, rebuilding current stats, armour class, damage, life and mana from base values and
' equipped items, levelling up, and writing everything back. Walking picks a facing from the sign
' of the vector to GameVars.DestX/DestY and steers around unwalkable cells. It then moves
' CharX/CharY on the screen, or scrolls the map when the next cell lies on a screen edge, and
' finally checks the new cell for level exits. DrawChar projects the window cell to isometric
' pixels and draws the frame chosen by CharAction, GameVars.Facing and CharActCounter. Facings are
' numbered 0 to 7, and GetMoveDir, GetAttDir, ChangeCharCell, AttackMonster and CharMoveOffset
' share one facing-to-offset table. LoadCharPics builds its paths from prefixes that LoadDefaults
' sets, so it must run after LoadDefaults, and every list DrawChar uses must be filled before any
' draw.
Namespace PDiablo
Public Module DiabChar
    ''' <summary>
    ''' Sprite frames for each animation, filled by LoadCharPics. The stand, walk and attack lists
    ''' hold one block of frames per facing, in facing order. Hit and block hold only two blocks,
    ''' which GetBlockHitPic selects between.
    ''' </summary>
    Dim CharStand As List(Of Image)
    Dim CharWalk As List(Of Image)
    Dim CharAttack As List(Of Image)
    Dim CharHit As List(Of Image)
    Dim CharBlock As List(Of Image)
    ''' <summary>
    ''' Animation state read by drawing, movement and attack code: 1 stands, 2 walks, 3 attacks, 5
    ''' blocks and 6 takes a hit. AttackMonster also accepts 4. DrawChar draws every value other
    ''' than 1, 2, 3, 5 and 6 from CharMagic.
    ''' </summary>
    Public CharAction As Byte

    ''' <summary>
    ''' The single live character record; every routine here reads and updates this one copy in
    ''' place.
    ''' </summary>
    Public CharVar As DiabloCharacter
#Region "  Character Data Structures  "
    ''' <summary>
    ''' Attributes come in pairs. Base holds what the character owns, while Curr, MaxHP and MaxMana
    ''' hold Base plus item bonuses as rebuilt by CalcStats, so changes meant to last belong in
    ''' Base. SaveChar and LoadChar must list fields in the same order. FolderPrefix, SoundPrefix,
    ''' CharWalkSpeed, CharAttSpeed, CHitFrames, CBlockFrames and CharHit are not stored, and
    ''' InvCells goes on four lines of its own.
    ''' </summary>
    Public Structure DiabloCharacter
        Dim CharName As String
        Dim Level As Byte
        Dim XP As Long
        Dim BaseStr As Short
        Dim CurrStr As Short
        Dim BaseMag As Short
        Dim CurrMag As Short
        Dim BaseDex As Short
        Dim CurrDex As Short
        Dim BaseVit As Short
        Dim CurrVit As Short
        Dim DisbPoints As Byte
        Dim CurrHP As Short
        Dim MaxHP As Short
        Dim BaseHP As Short
        Dim CurrMana As Short
        Dim MaxMana As Short
        Dim BaseMana As Short
        Dim AC As Short
        Dim ToHit As Short
        Dim MinDam As Short
        Dim MaxDam As Short
        Dim ResMagic As Short
        Dim ResFire As Short
        Dim ResLgtning As Short
        ''' <summary>
        ''' Equipped slots, each an index into ItemList. CalcAC, CalcDam and CalcStats read all
        ''' seven, and ItHand1 alone supplies base weapon damage.
        ''' </summary>
        Dim ItHead As Short
        Dim ItNeck As Short
        Dim ItBody As Short
        Dim ItRing1 As Short
        Dim ItRing2 As Short
        Dim ItHand1 As Short
        Dim ItHand2 As Short
        ''' <summary>
        ''' Eight quick slots, which are saved and loaded but not otherwise read by the routines
        ''' here.
        ''' </summary>
        Dim Quick1 As Short
        Dim Quick2 As Short
        Dim Quick3 As Short
        Dim Quick4 As Short
        Dim Quick5 As Short
        Dim Quick6 As Short
        Dim Quick7 As Short
        Dim Quick8 As Short
        ''' <summary>
        ''' Inventory grid sized (9, 3): the first index is the column 0 to 9 and the second the row
        ''' 0 to 3, matching the ten values per line that SaveChar writes for each of four rows.
        ''' </summary>
        Dim InvCells(,) As Short
        Dim FolderPrefix As String
        Dim SoundPrefix As String
        ''' <summary>
        ''' CharPrefix is the class letter w, r or s that CalcDam, CalcStats and CalcHPMana branch
        ''' on; any other letter gets none of the class-specific adjustments. LoadCharPics joins
        ''' CharPrefix, CharArmPrefix and CharWeapPrefix in that order to name the sprite folder.
        ''' </summary>
        Dim CharPrefix As String
        Dim CharArmPrefix As String
        Dim CharWeapPrefix As String
        Dim CharWalkSpeed As Byte
        Dim CharAttSpeed As Byte
        ''' <summary>
        ''' Frames per facing in each sprite sheet. LoadCharPics uses these counts to cut the sheets
        ''' and DrawChar uses them to index the lists, so both must agree with the images on disk.
        ''' </summary>
        Dim CAttFrames As Byte
        Dim CStandFrames As Byte
        Dim CHitFrames As Byte
        Dim CBlockFrames As Byte
        Dim CharHit As Sound
        Dim IsRanged As Boolean
        Dim IncSpellLvl As SByte
        Dim LessDmgTaken As SByte
        Dim PercentStealLife As SByte
        Dim PercentStealMana As SByte
        Dim FireDam As Short
        Dim LightningDam As Short
    End Structure

    ''' <summary>
    ''' Edge flags from GetBoundary, each 0 or 1; one candidate cell may set two flags at once.
    ''' </summary>
    Public Structure ScrBoundary
        Dim Top As Short
        Dim Bottom As Short
        Dim Left As Short
        Dim Right As Short
    End Structure
#End Region

#Region "  Load/Draw Images/Define Char Vars  "
    ''' <summary>
    ''' Draws the character sprite at its window cell. It also records the rectangle it covers in
    ''' Map.RDBounds, in pixel units taken before the division by ResType that is applied only to
    ''' the draw position.
    ''' </summary>
    Sub DrawChar()
        Dim X As Short, Y As Short
        Dim Pic As Byte
        Dim OffSetX As SByte = 0
        Dim OffSetY As SByte = 0

        ' While walking, these shift the sprite part of the way between two cells; for every other
        ' action they are 0.
        OffSetX = CharMoveOffset("x")
        OffSetY = CharMoveOffset("y")

        ' Isometric projection: screen X grows with CharX+CharY and Y with CharY−CharX, and each
        ' unit is half a tile. With wid 64, hei 32, CharX 2 and CharY 5, X = (7−1)·32 = 192 and Y
        ' = (3−1)·16 = 32 before the offsets.
        X = (CSByte(GameVars.CharY + GameVars.CharX) - 1) * (Diablo.wid / 2) + OffSetX
        Y = (CSByte(GameVars.CharY - GameVars.CharX) - 1) * (Diablo.hei / 2) + OffSetY

        ' Each branch indexes its list as the counter plus the facing times the frames per facing
        ' after FrameSkip thinning. With CStandFrames 10, FrameSkip 2 and facing 3, the stand
        ' frame is CharActCounter + 15.
        If CharAction = 1 Then
            Pic = CByte(CharActCounter + (GameVars.Facing * CharVar.CStandFrames / Diablo.FrameSkip))
            ' Sprites are taller than a tile, so the top is raised by the extra height to keep the
            ' sprite's bottom on the tile's bottom edge.
            Y -= CharStand(Pic).Height - Diablo.hei
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharStand(Pic).Width, CharStand(Pic).Height), CharStand(Pic), X / Diablo.ResType, Y / Diablo.ResType)

            Map.RDBounds.XL = X : Map.RDBounds.XR = X + CharStand(Pic).Width
            Map.RDBounds.YT = Y : Map.RDBounds.YB = Y + CharStand(Pic).Height
        ElseIf CharAction = 2 Then
            ' The walk sheet always holds eight frames per facing (LoadCharPics reads 64 in
            ' total), so the factor here is a literal 8 rather than a count from CharVar.
            Pic = CByte(CharActCounter + (GameVars.Facing * 8 / Diablo.FrameSkip))
            Y -= CharWalk(Pic).Height - Diablo.hei
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharWalk(Pic).Width, CharWalk(Pic).Height), CharWalk(Pic), X / Diablo.ResType, Y / Diablo.ResType)

            Map.RDBounds.XL = X : Map.RDBounds.XR = X + CharWalk(Pic).Width
            Map.RDBounds.YT = Y : Map.RDBounds.YB = Y + CharWalk(Pic).Height
        ElseIf CharAction = 3 Then
            Pic = CByte(CharActCounter + (GameVars.Facing * CharVar.CAttFrames / Diablo.FrameSkip))
            Y -= CharAttack(Pic).Height - Diablo.hei
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharAttack(Pic).Width, CharAttack(Pic).Height), CharAttack(Pic), X / Diablo.ResType, Y / Diablo.ResType)

            Map.RDBounds.XL = X : Map.RDBounds.XR = X + CharAttack(Pic).Width
            Map.RDBounds.YT = Y : Map.RDBounds.YB = Y + CharAttack(Pic).Height
        ElseIf CharAction = 5 Then
            ' Block and hit lists hold only two facing groups, so the index comes from
            ' GetBlockHitPic instead of the per-facing formula.
            Pic = GetBlockHitPic()
            Y -= CharBlock(Pic).Height - Diablo.hei
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharBlock(Pic).Width, CharBlock(Pic).Height), CharBlock(Pic), X / Diablo.ResType, Y / Diablo.ResType)

            Map.RDBounds.XL = X : Map.RDBounds.XR = X + CharBlock(Pic).Width
            Map.RDBounds.YT = Y : Map.RDBounds.YB = Y + CharBlock(Pic).Height
        ElseIf CharAction = 6 Then
            Pic = GetBlockHitPic()
            Y -= CharHit(Pic).Height - Diablo.hei
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharHit(Pic).Width, CharHit(Pic).Height), CharHit(Pic), X / Diablo.ResType, Y / Diablo.ResType)

            Map.RDBounds.XL = X : Map.RDBounds.XR = X + CharHit(Pic).Width
            Map.RDBounds.YT = Y : Map.RDBounds.YB = Y + CharHit(Pic).Height
        Else
            ' Reached for CharAction 4 and any other value not matched above, using the magic
            ' animation's own frame count in the same per-facing formula.
            Pic = CByte(CharActCounter + (GameVars.Facing * CharMagFrames / Diablo.FrameSkip))
            Y -= CharMagic(Pic).Height - Diablo.hei
            Drawing.DrawOverlay(Drawing.DrGr, New Rectangle(0, 0, CharMagic(Pic).Width, CharMagic(Pic).Height), CharMagic(Pic), X / Diablo.ResType, Y / Diablo.ResType)

            Map.RDBounds.XL = X : Map.RDBounds.XR = X + CharMagic(Pic).Width
            Map.RDBounds.YT = Y : Map.RDBounds.YB = Y + CharMagic(Pic).Height
        End If
    End Sub

    ''' <summary>
    ''' Returns an index into CharBlock or CharHit. Those lists hold two groups: facings 3 to 6 use
    ''' the second group, starting PicFrames in, and facings 0, 1, 2 and 7 use the first. For any
    ''' CharAction other than 5 or 6, PicFrames stays 0, so every facing reads from the start.
    ''' </summary>
    Function GetBlockHitPic() As Byte
        Dim PicCounter As Byte, PicFrames As Byte

        If CharAction = 5 Then 'Set per-character data
            ' Each direction holds CBlockFrames frames, cut every FrameSkip by LoadCharPics: 10
            ' block frames with FrameSkip 2 give 5 per direction.
            PicFrames = CByte(CharVar.CBlockFrames / Diablo.FrameSkip)
        ElseIf CharAction = 6 Then
            ' CByte rounds the quotient to the nearest whole number with ties to even, so an odd
            ' count such as 5 with FrameSkip 2 gives 2.
            PicFrames = CByte(CharVar.CHitFrames / Diablo.FrameSkip)
        End If

        ' With PicFrames 5 and counter 2, facing 4 yields frame 7 and facing 7 yields frame 2. A
        ' facing outside 0 to 7 leaves PicCounter at 0.
        Select Case GameVars.Facing
            Case 0 : PicCounter = CharActCounter
            Case 1 : PicCounter = CharActCounter
            Case 2 : PicCounter = CharActCounter
            Case 3 : PicCounter = PicFrames + CharActCounter
            Case 4 : PicCounter = PicFrames + CharActCounter
            Case 5 : PicCounter = PicFrames + CharActCounter
            Case 6 : PicCounter = PicFrames + CharActCounter
            Case 7 : PicCounter = CharActCounter
        End Select

        Return PicCounter
    End Function
#End Region

#Region "  Get Char Direction  "
    ''' <summary>
    ''' Chooses the facing for the next walking step: one cell toward DestX/DestY on each axis,
    ''' replaced by a nearby walkable step when the direct cell is blocked. If no step is possible
    ''' it halts the walk by moving the destination onto the character and setting CharAction to 1.
    ''' </summary>
    Function GetMoveDir() As Byte
        Dim TestX As SByte, TestY As SByte
        Dim ReturnVar As Byte
        Dim RelX2 As SByte, RelY2 As SByte

        'Do the early diagonal tests first from the destination points vs current pos
        If GameVars.CharX > GameVars.DestX Then RelX2 = -1 Else If GameVars.CharX < GameVars.DestX Then RelX2 = 1 Else RelX2 = 0
        If GameVars.CharY > GameVars.DestY Then RelY2 = -1 Else If GameVars.CharY < GameVars.DestY Then RelY2 = 1 Else RelY2 = 0
        ' CharX/CharY are relative to the visible window; adding ScrLhsX/ScrTopY gives the
        ' absolute map cell that WalkCell and GetMapSquare expect.
        TestX = GameVars.ScrLhsX + GameVars.CharX
        TestY = GameVars.ScrTopY + GameVars.CharY
        ' If the cell straight toward the target is free, RelX2/RelY2 stay as computed; otherwise
        ' the branches below try substitutes in a fixed order. When the character already stands
        ' on the destination, the test is made on its own cell, and either way the step stays (0,
        ' 0) because no branch matches it.
        If WalkCell(TestX + RelX2, TestY + RelY2) = False Then 'Not immediate target cell
            ' For a blocked diagonal, try the X part alone, then the Y part alone, then flip the Y
            ' sign, then flip the X sign; the first walkable candidate wins. For example, a
            ' blocked (−1, +1) tries (−1, 0), (0, +1), (−1, −1) and (+1, +1) in turn.
            If RelX2 = -1 And RelY2 = 1 Then
                If WalkCell(TestX - 1, TestY) = True Then
                    RelY2 = 0
                ElseIf WalkCell(TestX, TestY + 1) = True Then
                    RelX2 = 0
                ElseIf WalkCell(TestX - 1, TestY - 1) = True Then
                    RelY2 = -1
                ElseIf WalkCell(TestX + 1, TestY + 1) = True Then
                    RelX2 = 1
                Else : RelX2 = 0 : RelY2 = 0
                End If
            ElseIf RelX2 = -1 And RelY2 = 0 Then
                ' For a blocked straight step, keep the nonzero axis and try the two diagonals
                ' beside it, with the +1 side of the other axis first.
                If WalkCell(TestX - 1, TestY + 1) = True Then
                    RelY2 = 1
                ElseIf WalkCell(TestX - 1, TestY - 1) = True Then
                    RelY2 = -1
                Else : RelX2 = 0 : RelY2 = 0
                End If
            ElseIf RelX2 = -1 And RelY2 = -1 Then
                If WalkCell(TestX - 1, TestY) = True Then
                    RelY2 = 0
                ElseIf WalkCell(TestX, TestY - 1) = True Then
                    RelX2 = 0
                ElseIf WalkCell(TestX - 1, TestY + 1) = True Then
                    RelY2 = 1
                ElseIf WalkCell(TestX + 1, TestY - 1) = True Then
                    RelX2 = 1
                Else : RelX2 = 0 : RelY2 = 0
                End If
            ElseIf RelX2 = 0 And RelY2 = -1 Then
                If WalkCell(TestX + 1, TestY - 1) = True Then
                    RelX2 = 1
                ElseIf WalkCell(TestX - 1, TestY - 1) = True Then
                    RelX2 = -1
                Else : RelX2 = 0 : RelY2 = 0
                End If
            ElseIf RelX2 = 1 And RelY2 = -1 Then
                If WalkCell(TestX + 1, TestY) = True Then
                    RelY2 = 0
                ElseIf WalkCell(TestX, TestY - 1) = True Then
                    RelX2 = 0
                ElseIf WalkCell(TestX + 1, TestY + 1) = True Then
                    RelY2 = 1
                ElseIf WalkCell(TestX - 1, TestY - 1) = True Then
                    RelX2 = -1
                Else : RelX2 = 0 : RelY2 = 0
                End If
            ElseIf RelX2 = 1 And RelY2 = 0 Then
                If WalkCell(TestX + 1, TestY + 1) = True Then
                    RelY2 = 1
                ElseIf WalkCell(TestX + 1, TestY - 1) = True Then
                    RelY2 = -1
                Else : RelX2 = 0 : RelY2 = 0
                End If
            ElseIf RelX2 = 1 And RelY2 = 1 Then
                If WalkCell(TestX + 1, TestY) = True Then
                    RelY2 = 0
                ElseIf WalkCell(TestX, TestY + 1) = True Then
                    RelX2 = 0
                ElseIf WalkCell(TestX + 1, TestY - 1) = True Then
                    RelY2 = -1
                ElseIf WalkCell(TestX - 1, TestY + 1) = True Then
                    RelX2 = -1
                Else : RelX2 = 0 : RelY2 = 0
                End If
            ElseIf RelX2 = 0 And RelY2 = 1 Then
                If WalkCell(TestX + 1, TestY + 1) = True Then
                    RelX2 = 1
                ElseIf WalkCell(TestX - 1, TestY + 1) = True Then
                    RelX2 = -1
                Else : RelX2 = 0 : RelY2 = 0
                End If
            End If
        End If

        ' Maps the step to a facing: (−1,+1)=0, (−1,0)=1, (−1,−1)=2, (0,−1)=3, (+1,−1)=4,
        ' (+1,0)=5, (+1,+1)=6, (0,+1)=7. With SwingOnly set, the current facing is kept and the
        ' stop case below is not reached, so CharAction is left unchanged.
        If Diablo.SwingOnly = True Then : ReturnVar = GameVars.Facing
        ElseIf RelX2 = 0 And RelY2 = 0 Then : ReturnVar = GameVars.Facing : GameVars.DestX = GameVars.CharX : GameVars.DestY = GameVars.CharY : CharAction = 1
        ElseIf RelX2 = -1 And RelY2 = 1 Then : ReturnVar = 0
        ElseIf RelX2 = -1 And RelY2 = 0 Then : ReturnVar = 1
        ElseIf RelX2 = -1 And RelY2 = -1 Then : ReturnVar = 2
        ElseIf RelX2 = 0 And RelY2 = -1 Then : ReturnVar = 3
        ElseIf RelX2 = 1 And RelY2 = -1 Then : ReturnVar = 4
        ElseIf RelX2 = 1 And RelY2 = 0 Then : ReturnVar = 5
        ElseIf RelX2 = 1 And RelY2 = 1 Then : ReturnVar = 6
        ElseIf RelX2 = 0 And RelY2 = 1 Then : ReturnVar = 7
        End If

        Return ReturnVar
    End Function

    ''' <summary>
    ''' Uses the same sign-to-facing mapping as GetMoveDir, but with no walkability tests and no
    ''' SwingOnly check, so it can face a target across blocked cells. A zero vector still clears
    ''' the destination and sets CharAction to 1.
    ''' </summary>
    Function GetAttDir() As Byte
        Dim ReturnVar As Byte
        Dim RelX2 As SByte, RelY2 As SByte

        If GameVars.CharX > GameVars.DestX Then RelX2 = -1 Else If GameVars.CharX < GameVars.DestX Then RelX2 = 1 Else RelX2 = 0
        If GameVars.CharY > GameVars.DestY Then RelY2 = -1 Else If GameVars.CharY < GameVars.DestY Then RelY2 = 1 Else RelY2 = 0

        If RelX2 = 0 And RelY2 = 0 Then : ReturnVar = GameVars.Facing : GameVars.DestX = GameVars.CharX : GameVars.DestY = GameVars.CharY : CharAction = 1
        ElseIf RelX2 = -1 And RelY2 = 1 Then : ReturnVar = 0
        ElseIf RelX2 = -1 And RelY2 = 0 Then : ReturnVar = 1
        ElseIf RelX2 = -1 And RelY2 = -1 Then : ReturnVar = 2
        ElseIf RelX2 = 0 And RelY2 = -1 Then : ReturnVar = 3
        ElseIf RelX2 = 1 And RelY2 = -1 Then : ReturnVar = 4
        ElseIf RelX2 = 1 And RelY2 = 0 Then : ReturnVar = 5
        ElseIf RelX2 = 1 And RelY2 = 1 Then : ReturnVar = 6
        ElseIf RelX2 = 0 And RelY2 = 1 Then : ReturnVar = 7
        End If

        Return ReturnVar
    End Function
#End Region

#Region "  Move Character  "
    ''' <summary>
    ''' Advances one walking step. After GetMoveDir sets the facing, it either moves CharX/CharY one
    ''' cell or, when GetBoundary puts the next cell on the edge being approached, shifts
    ''' ScrLhsX/ScrTopY instead. After a scroll the character keeps its window cell while its
    ''' absolute cell (window origin plus CharX/CharY) still moves by the same step. It then checks
    ''' the absolute cell for exits.
    ''' </summary>
    Sub ChangeCharCell()
        Dim CheckBound As ScrBoundary

        GameVars.Facing = GetMoveDir()
        ' GetMoveDir may have switched CharAction to 1 when no step was possible; then nothing
        ' moves, and the exit checks below are skipped too.
        If CharAction <> 2 Then Exit Sub
        ' Each facing tests only the edges it moves toward: facing 0 Bottom, 1 Bottom or Left, 2
        ' Left, 3 Left or Top, 4 Top, 5 Top or Right, 6 Right, 7 Bottom or Right.
        Select Case GameVars.Facing
            Case 0 'Up+1 Left
                ' GetBoundary receives the window-relative cell the step would reach, not an
                ' absolute map cell.
                CheckBound = GetBoundary(GameVars.CharX - 1, GameVars.CharY + 1)
                If CheckBound.Bottom = 1 Then 'Scroll map
                    GameVars.ScrLhsX -= 1 : GameVars.ScrTopY += 1
                    ' DestX/DestY are window-relative, so when the window scrolls they shift the
                    ' opposite way to keep the same absolute target; with ContWalk nonzero they
                    ' are left as they are. Both assignments after Then belong to the single-line
                    ' If.
                    If Diablo.ContWalk = 0 Then GameVars.DestX += 1 : GameVars.DestY -= 1
                    ' A scroll calls DrawMain(1) and does not call UpdateLoS; a plain move calls
                    ' UpdateLoS instead.
                    DrawMain(1)
                Else : GameVars.CharX -= 1 : GameVars.CharY += 1 : UpdateLoS()
                End If
            Case 1 'Left
                CheckBound = GetBoundary(GameVars.CharX - 1, GameVars.CharY)
                If CheckBound.Bottom = 1 Or CheckBound.Left = 1 Then 'Scroll map
                    GameVars.ScrLhsX -= 1 : DrawMain(1)
                    If Diablo.ContWalk = 0 Then GameVars.DestX += 1
                Else : GameVars.CharX -= 1 : UpdateLoS()
                End If
            Case 2 'Down+1 Left
                CheckBound = GetBoundary(GameVars.CharX - 1, GameVars.CharY - 1)
                If CheckBound.Left = 1 Then 'Scroll map
                    GameVars.ScrLhsX -= 1 : GameVars.ScrTopY -= 1
                    If Diablo.ContWalk = 0 Then GameVars.DestX += 1 : GameVars.DestY += 1
                    DrawMain(1)
                Else : GameVars.CharX -= 1 : GameVars.CharY -= 1 : UpdateLoS()
                End If
            Case 3 'Down
                CheckBound = GetBoundary(GameVars.CharX, GameVars.CharY - 1)
                If CheckBound.Left = 1 Or CheckBound.Top = 1 Then 'Scroll map
                    GameVars.ScrTopY -= 1
                    If Diablo.ContWalk = 0 Then GameVars.DestY += 1
                    DrawMain(1)
                Else : GameVars.CharY -= 1 : UpdateLoS()
                End If
            Case 4 'Down-1 
                CheckBound = GetBoundary(GameVars.CharX + 1, GameVars.CharY - 1)
                If CheckBound.Top = 1 Then 'Scroll map
                    GameVars.ScrLhsX += 1 : GameVars.ScrTopY -= 1
                    If Diablo.ContWalk = 0 Then GameVars.DestX -= 1 : GameVars.DestY += 1
                    DrawMain(1)
                Else : GameVars.CharX += 1 : GameVars.CharY -= 1 : UpdateLoS()
                End If
            Case 5 'Right
                CheckBound = GetBoundary(GameVars.CharX + 1, GameVars.CharY)
                If CheckBound.Top = 1 Or CheckBound.Right = 1 Then 'Scroll map
                    GameVars.ScrLhsX += 1
                    If Diablo.ContWalk = 0 Then GameVars.DestX -= 1
                    DrawMain(1)
                Else : GameVars.CharX += 1 : UpdateLoS()
                End If
            Case 6 'Up+1
                CheckBound = GetBoundary(GameVars.CharX + 1, GameVars.CharY + 1)
                If CheckBound.Right = 1 Then 'Scroll map
                    GameVars.ScrLhsX += 1 : GameVars.ScrTopY += 1
                    If Diablo.ContWalk = 0 Then GameVars.DestX -= 1 : GameVars.DestY -= 1
                    DrawMain(1)
                Else : GameVars.CharX += 1 : GameVars.CharY += 1 : UpdateLoS()
                End If
            Case 7 'Up
                CheckBound = GetBoundary(GameVars.CharX, GameVars.CharY + 1)
                If CheckBound.Bottom = 1 Or CheckBound.Right = 1 Then 'Scroll map
                    GameVars.ScrTopY += 1
                    If Diablo.ContWalk = 0 Then GameVars.DestY -= 1
                    DrawMain(1)
                Else : GameVars.CharY += 1 : UpdateLoS()
                End If
        End Select

        ' The exit tests read the absolute cell the character now occupies, whether it moved or
        ' the window scrolled. Background 8 is tested first, then 9, then objects 16 to 18, then
        ' backgrounds 14 and 15, and only the first match acts.
        Dim TM As Map.MapCell
        TM = GetMapSquare(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY)
        If TM.CellBg = 8 Then
            ExitLevel(0)
        Else
            TM = GetMapSquare(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY)
            If TM.CellBg = 9 Then
                ExitLevel(1)
            Else
                TM = GetMapSquare(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY)
                If TM.HasObject = 16 Or GetMapSquare(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY).HasObject = 17 Or GetMapSquare(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY).HasObject = 18 Then
                    ExitLevelPortal()
                ElseIf GetMapSquare(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY).CellBg = 14 Then
                    ' On levels 5, 9 and 13, background 14 always leads to ExitLevel(3); on other
                    ' levels it acts only when QuestExit returns True.
                    If GameVars.LevelNo = 5 Or GameVars.LevelNo = 9 Or GameVars.LevelNo = 13 Then
                        ExitLevel(3)
                    ElseIf QuestExit() = True Then
                        ExitLevel(2)
                    End If
                ElseIf GetMapSquare(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY).CellBg = 15 Then
                    ' The hidden door leads to Valor's area only in a game that has that quest.
                    If GameVars.LevelNo = 5 And GameVars.ValorQuest > 0 Then ExitLevel(2)
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Pixel shift for the walking sprite on axis "x", or on y for any other string. Steps falls
    ''' from 0 during the first half of the walk, then jumps positive and falls back to 0. With
    ''' FrameSkip 1, counters 0 to 7 give 0, −1, −2, −3, 3, 2, 1, 0.
    ''' </summary>
    Function CharMoveOffset(ByVal DirType As String) As SByte
        Dim TileSize As Byte, Steps As Short
        If CharAction <> 2 Then Return 0

        If CharActCounter < 4 / Diablo.FrameSkip Then Steps = CharActCounter * -1 Else Steps = 7 / Diablo.FrameSkip - CharActCounter
        If DirType = "x" Then
            TileSize = CByte(Diablo.wid / 2)
            Select Case GameVars.Facing
                Case 0 : Return 0
                ' The divisor comes from how far a facing travels on screen. Facings 2 and 6 cross
                ' a whole tile width and use 4, facings 1, 3, 5 and 7 cross half and use 8, and
                ' facings 0 and 4 have no horizontal motion. With wid 64 (TileSize 32) and
                ' FrameSkip 1, facing 1 shifts 4 pixels per step.
                Case 1 : Return TileSize / (8 / Diablo.FrameSkip) * Steps
                Case 2 : Return TileSize / (4 / Diablo.FrameSkip) * Steps
                Case 3 : Return TileSize / (8 / Diablo.FrameSkip) * Steps
                Case 4 : Return 0
                Case 5 : Return TileSize / (8 / Diablo.FrameSkip) * Steps * -1
                Case 6 : Return TileSize / (4 / Diablo.FrameSkip) * Steps * -1
                Case 7 : Return TileSize / (8 / Diablo.FrameSkip) * Steps * -1
            End Select
        Else
            TileSize = CByte(Diablo.hei / 2)
            Select Case GameVars.Facing
                ' Mirror of the x case: facings 0 and 4 cross a whole tile height and use 4, while
                ' 2 and 6 have no vertical motion.
                Case 0 : Return TileSize / (4 / Diablo.FrameSkip) * Steps * -1
                Case 1 : Return TileSize / (8 / Diablo.FrameSkip) * Steps * -1
                Case 2 : Return 0
                Case 3 : Return TileSize / (8 / Diablo.FrameSkip) * Steps
                Case 4 : Return TileSize / (4 / Diablo.FrameSkip) * Steps
                Case 5 : Return TileSize / (8 / Diablo.FrameSkip) * Steps
                Case 6 : Return 0
                Case 7 : Return TileSize / (8 / Diablo.FrameSkip) * Steps * -1
            End Select
        End If
    End Function

    ''' <summary>
    ''' Reports whether a window-relative cell lies on an edge of the visible diamond, following the
    ''' projection in DrawChar. Top holds cells where NextY − NextX is 1 to 3, Bottom where it is 9
    ''' or 10, Left where NextX + NextY is 1 to 3 and Right where it is 7 to 9, each within the
    ''' listed X range. Cells such as (0, 2) or (4, 5) set two flags, and any unlisted cell returns
    ''' all zeros, so ChangeCharCell just moves.
    ''' </summary>
    Function GetBoundary(ByVal NextX As SByte, ByVal NextY As SByte) As ScrBoundary
        Dim ReturnVar As ScrBoundary
        ReturnVar.Top = 0 : ReturnVar.Bottom = 0 : ReturnVar.Left = 0 : ReturnVar.Right = 0

        'Top
        If (
        NextX = 0 And NextY = 2 Or
        NextX = 1 And NextY = 3 Or
        NextX = 2 And NextY = 4 Or
        NextX = 3 And NextY = 5 Or
        NextX = 0 And NextY = 3 Or
        NextX = 1 And NextY = 4 Or
        NextX = 2 And NextY = 5 Or
        NextX = 3 And NextY = 6 Or
        NextX = 0 And NextY = 1 Or
        NextX = 1 And NextY = 2 Or
        NextX = 2 And NextY = 3 Or
        NextX = 3 And NextY = 4 Or
        NextX = 4 And NextY = 5
        ) Then ReturnVar.Top = 1
        'Bottom
        If (
        NextX = -4 And NextY = 5 Or
        NextX = -3 And NextY = 6 Or
        NextX = -2 And NextY = 7 Or
        NextX = -1 And NextY = 8 Or
        NextX = 0 And NextY = 9 Or
        NextX = -4 And NextY = 6 Or
        NextX = -3 And NextY = 7 Or
        NextX = -2 And NextY = 8 Or
        NextX = -1 And NextY = 9
        ) Then ReturnVar.Bottom = 1
        'Left
        If (
        NextX = 0 And NextY = 2 Or
        NextX = -1 And NextY = 3 Or
        NextX = -2 And NextY = 4 Or
        NextX = -3 And NextY = 5 Or
        NextX = 1 And NextY = 2 Or
        NextX = 0 And NextY = 3 Or
        NextX = -1 And NextY = 4 Or
        NextX = -2 And NextY = 5 Or
        NextX = -3 And NextY = 6 Or
        NextX = 0 And NextY = 1 Or
        NextX = -1 And NextY = 2 Or
        NextX = -2 And NextY = 3 Or
        NextX = -3 And NextY = 4 Or
        NextX = -4 And NextY = 5
        ) Then ReturnVar.Left = 1
        'Right
        If (
        NextX = 0 And NextY = 8 Or
        NextX = 1 And NextY = 7 Or
        NextX = 2 And NextY = 6 Or
        NextX = 3 And NextY = 5 Or
        NextX = -1 And NextY = 8 Or
        NextX = 0 And NextY = 7 Or
        NextX = 1 And NextY = 6 Or
        NextX = 2 And NextY = 5 Or
        NextX = 3 And NextY = 4 Or
        NextX = 0 And NextY = 9 Or
        NextX = 1 And NextY = 8 Or
        NextX = 2 And NextY = 7 Or
        NextX = 3 And NextY = 6 Or
        NextX = 4 And NextY = 5
        ) Then ReturnVar.Right = 1

        Return ReturnVar
    End Function

    ''' <summary>
    ''' Takes absolute map coordinates.
    ''' </summary>
    Function WalkCell(ByVal X As SByte, ByVal Y As SByte) As Boolean
        Dim CellType As Byte = GetMapSquare(X, Y).CellBg
        ' A cell is walkable only if its background is one of 1, 3, 6, 8, 9, 12, 13, 14, 15 or 22
        ' and no monster is on it; 22 also depends on Facing. And binds before Or, so a monster
        ' blocks any background.
        If CellType <> 1 And CellType <> 3 And CellType <> 6 And CellType <> 8 And CellType <> 9 And CellType <> 12 And CellType <> 13 And CellType <> 14 And CellType <> 15 And CellType <> 22 Or GetMapSquare(X, Y).HasMonster Then
            Return False
        ElseIf CellType = 22 And Not (GameVars.Facing = 6 Or GameVars.Facing = 5 Or GameVars.Facing = 4) Then 'Check Facing
            Return False
        Else
            Return True
        End If
    End Function
#End Region

#Region "  Character Attack  "
    ''' <summary>
    ''' Resolves one attack. SpellOnly mode fires a type-2 projectile and a ranged character a
    ''' type-1 projectile, both from the window cell toward RangedX/RangedY, with SpellOnly checked
    ''' first. Otherwise HitMon strikes the adjacent absolute cell in the current facing.
    ''' </summary>
    Sub AttackMonster()
        ' Only attack states 3 and 4 strike; in any other state the call does nothing.
        If CharAction <> 3 And CharAction <> 4 Then Exit Sub
        If Diablo.SpellOnly = True Then FireRanged("c", 2, GameVars.CharX, GameVars.CharY, GameVars.RangedX, GameVars.RangedY) : Exit Sub
        If CharVar.IsRanged = True Then FireRanged("c", 1, GameVars.CharX, GameVars.CharY, GameVars.RangedX, GameVars.RangedY) : Exit Sub
        ' Offsets per facing match the table in GetMoveDir; for example, facing 4 hits (+1, −1).
        Select Case GameVars.Facing
            Case 0 : HitMon(GameVars.ScrLhsX + GameVars.CharX - 1, GameVars.ScrTopY + GameVars.CharY + 1, -1)
            Case 1 : HitMon(GameVars.ScrLhsX + GameVars.CharX - 1, GameVars.ScrTopY + GameVars.CharY, -1)
            Case 2 : HitMon(GameVars.ScrLhsX + GameVars.CharX - 1, GameVars.ScrTopY + GameVars.CharY - 1, -1)
            Case 3 : HitMon(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY - 1, -1)
            Case 4 : HitMon(GameVars.ScrLhsX + GameVars.CharX + 1, GameVars.ScrTopY + GameVars.CharY - 1, -1)
            Case 5 : HitMon(GameVars.ScrLhsX + GameVars.CharX + 1, GameVars.ScrTopY + GameVars.CharY, -1)
            Case 6 : HitMon(GameVars.ScrLhsX + GameVars.CharX + 1, GameVars.ScrTopY + GameVars.CharY + 1, -1)
            Case 7 : HitMon(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY + 1, -1)
        End Select
    End Sub
#End Region

#Region "  New Game Setup  "
    ''' <summary>
    ''' Fills level-1 attributes for class w, r or s, with Base, Curr and Max equal so that the
    ''' first CalcStats changes nothing until items add bonuses. The life and mana values equal what
    ''' CalcHPMana gives at level 1. An unknown letter leaves the stats as they were but still sizes
    ''' the inventory and calls DefaultCharItemList. CharPrefix and the folder names come later from
    ''' LoadDefaults.
    ''' </summary>
    Sub NewGame(ByVal CharType As String)
        If CharType = "w" Then 'Warrior
            CharVar.CharArmPrefix = "l" : CharVar.CharWeapPrefix = "d" : CharVar.IsRanged = False
            CharVar.Level = 1
            CharVar.BaseStr = 30 : CharVar.CurrStr = 30
            CharVar.BaseMag = 10 : CharVar.CurrMag = 10
            CharVar.BaseDex = 20 : CharVar.CurrDex = 20
            CharVar.BaseVit = 25 : CharVar.CurrVit = 25
            CharVar.MaxHP = 70 : CharVar.CurrHP = 70 : CharVar.BaseHP = 70
            CharVar.MaxMana = 10 : CharVar.CurrMana = 10 : CharVar.BaseMana = 10
            CharVar.ResMagic = 0 : CharVar.ResFire = 0 : CharVar.ResLgtning = 0
        ElseIf CharType = "r" Then 'Rogue
            CharVar.CharArmPrefix = "l" : CharVar.CharWeapPrefix = "b" : CharVar.IsRanged = True
            CharVar.Level = 1
            CharVar.BaseStr = 20 : CharVar.CurrStr = 20
            CharVar.BaseMag = 15 : CharVar.CurrMag = 15
            CharVar.BaseDex = 30 : CharVar.CurrDex = 30
            CharVar.BaseVit = 20 : CharVar.CurrVit = 20
            CharVar.MaxHP = 45 : CharVar.CurrHP = 45 : CharVar.BaseHP = 45
            CharVar.MaxMana = 22 : CharVar.CurrMana = 22 : CharVar.BaseMana = 22
            CharVar.ResMagic = 0 : CharVar.ResFire = 0 : CharVar.ResLgtning = 0
        ElseIf CharType = "s" Then 'Sorcerer
            CharVar.CharArmPrefix = "l" : CharVar.CharWeapPrefix = "t" : CharVar.IsRanged = False
            CharVar.Level = 1
            CharVar.BaseStr = 15 : CharVar.CurrStr = 15
            CharVar.BaseMag = 35 : CharVar.CurrMag = 35
            CharVar.BaseDex = 15 : CharVar.CurrDex = 15
            CharVar.BaseVit = 20 : CharVar.CurrVit = 20
            CharVar.MaxHP = 30 : CharVar.CurrHP = 30 : CharVar.BaseHP = 30
            CharVar.MaxMana = 70 : CharVar.CurrMana = 70 : CharVar.BaseMana = 70
            CharVar.ResMagic = 0 : CharVar.ResFire = 0 : CharVar.ResLgtning = 0
        End If
        ' ReDim Preserve creates the grid when it is still Nothing and keeps an existing 10 by 4
        ' grid's contents.
        ReDim Preserve CharVar.InvCells(9, 3)
        DefaultCharItemList(CharType)
    End Sub
#End Region

#Region " Load Character Data And Calc Stats   "
    ''' <summary>
    ''' Fills the fields SaveChar does not store (sprite folder, sound prefix, walk speed), sets
    ''' CharPrefix from the class letter and calls GetAttFrames with that class's weapon letter. It
    ''' runs after NewGame or LoadChar. The closing order matters: CalcStats comes first because
    ''' CalcAC reads CurrDex and CalcDam reads CurrStr and CurrDex.
    ''' </summary>
    Sub LoadDefaults(ByVal CharType As String)
        ReDim Preserve CharVar.InvCells(9, 3)
        If CharType = "w" Then
            CharVar.CharPrefix = "w" : CharVar.FolderPrefix = "WarriorGIF"
            CharVar.CharWalkSpeed = 50 : GetAttFrames("d")
            CharVar.SoundPrefix = "Warrior"
        ElseIf CharType = "r" Then
            CharVar.CharPrefix = "r" : CharVar.FolderPrefix = "RogueGIF"
            CharVar.CharWalkSpeed = 50 : GetAttFrames("b")
            CharVar.SoundPrefix = "Rogue"
        ElseIf CharType = "s" Then
            CharVar.CharPrefix = "s" : CharVar.FolderPrefix = "SorcererGIF"
            CharVar.CharWalkSpeed = 50 : GetAttFrames("t")
            CharVar.SoundPrefix = "Sorcerer"
        End If
        CalcStats()
        CalcAC()
        CalcDam()
    End Sub

    Sub CalcAC()
        ' Base AC is a fifth of current Dexterity, rounded when stored in the Short: Dex 20 gives
        ' 4 and Dex 23 gives 5 (4.6 rounded).
        CharVar.AC = CharVar.CurrDex / 5
        UpdateAC(CharVar.ItHead)
        UpdateAC(CharVar.ItNeck)
        UpdateAC(CharVar.ItBody)
        UpdateAC(CharVar.ItHand1)
        UpdateAC(CharVar.ItHand2)
        UpdateAC(CharVar.ItRing1)
        UpdateAC(CharVar.ItRing2)
    End Sub

    ''' <summary>
    ''' Adds one equipped item's armour, or nothing if the item is broken (durability 0). An item
    ''' with AC 10 and PercentAC 50 adds 10 + 5 = 15.
    ''' </summary>
    Sub UpdateAC(ByVal ItemNo As Short)
        If ItemList(ItemNo).CurrDurability = 0 Then Exit Sub
        CharVar.AC += ItemList(ItemNo).AC
        If ItemList(ItemNo).Affects <> "" Then
            Dim ID As ItemAffects = FindItAffects(ItemNo)
            ' The percentage scales only this item's own AC, not the running total.
            CharVar.AC += ItemList(ItemNo).AC * (ID.PercentAC / 100)
        End If
    End Sub

    ''' <summary>
    ''' Weapon damage comes from ItHand1 alone and falls back to 1–1 when that item is broken. The
    ''' class bonus is then added to both ends, followed by item effects from every slot.
    ''' </summary>
    Sub CalcDam()
        If ItemList(CharVar.ItHand1).CurrDurability > 0 Then
            CharVar.MinDam = ItemList(CharVar.ItHand1).MinDam
            CharVar.MaxDam = ItemList(CharVar.ItHand1).MaxDam
        Else : CharVar.MinDam = 1 : CharVar.MaxDam = 1
        End If

        ' Class bonus: w and s add Str·Level/100 in melee and Str·Level/200 when ranged, while r
        ' adds (Str+Dex)·Level/200 either way. The sum is rounded into the Short, so a level-1
        ' warrior with Str 30 adds 0.3 and keeps the weapon's numbers, while Str 50 at level 10
        ' adds 5.
        If CharVar.IsRanged = False Then
            If CharVar.CharPrefix = "w" Then
                CharVar.MinDam += (CharVar.CurrStr * CharVar.Level) / 100
                CharVar.MaxDam += (CharVar.CurrStr * CharVar.Level) / 100
            ElseIf CharVar.CharPrefix = "r" Then
                CharVar.MinDam += (((CharVar.CurrStr + CharVar.CurrDex) * CharVar.Level) / 200)
                CharVar.MaxDam += (((CharVar.CurrStr + CharVar.CurrDex) * CharVar.Level) / 200)
            ElseIf CharVar.CharPrefix = "s" Then
                CharVar.MinDam += (CharVar.CurrStr * CharVar.Level) / 100
                CharVar.MaxDam += (CharVar.CurrStr * CharVar.Level) / 100
            End If
        Else
            If CharVar.CharPrefix = "w" Then
                CharVar.MinDam += (CharVar.CurrStr * CharVar.Level) / 200
                CharVar.MaxDam += (CharVar.CurrStr * CharVar.Level) / 200
            ElseIf CharVar.CharPrefix = "r" Then
                CharVar.MinDam += (((CharVar.CurrStr + CharVar.CurrDex) * CharVar.Level) / 200)
                CharVar.MaxDam += (((CharVar.CurrStr + CharVar.CurrDex) * CharVar.Level) / 200)
            ElseIf CharVar.CharPrefix = "s" Then
                CharVar.MinDam += (CharVar.CurrStr * CharVar.Level) / 200
                CharVar.MaxDam += (CharVar.CurrStr * CharVar.Level) / 200
            End If
        End If

        If ItemAff.Length = 1 And ItemAff(0).ItemListLocation = 0 Then Exit Sub
        UpdateDam(CharVar.ItHead)
        UpdateDam(CharVar.ItNeck)
        UpdateDam(CharVar.ItBody)
        UpdateDam(CharVar.ItHand1)
        UpdateDam(CharVar.ItHand2)
        UpdateDam(CharVar.ItRing1)
        UpdateDam(CharVar.ItRing2)
    End Sub

    ''' <summary>
    ''' The flat IncDamage is added first and the percentage then scales the new total: MinDam 4
    ''' with IncDamage 2 and PercentDamage 50 gives 9. Because each slot compounds on the running
    ''' value, CalcDam's slot order changes the result when several items carry percentages.
    ''' </summary>
    Sub UpdateDam(ByVal ItemNo As Short)
        If ItemList(ItemNo).Affects = "" Or ItemList(ItemNo).CurrDurability = 0 Then Exit Sub
        Dim ID As ItemAffects = FindItAffects(ItemNo)
        CharVar.MinDam += ID.IncDamage : CharVar.MaxDam += ID.IncDamage
        CharVar.MinDam += CharVar.MinDam * (ID.PercentDamage / 100)
        CharVar.MaxDam += CharVar.MaxDam * (ID.PercentDamage / 100)
    End Sub

    ''' <summary>
    ''' Rebuilds every derived value from the Base fields plus the effects of the seven equipped
    ''' items, so repeated calls never stack bonuses.
    ''' </summary>
    Sub CalcStats()
        'Reset all calced stats to base values
        CharVar.CurrStr = CharVar.BaseStr : CharVar.CurrMag = CharVar.BaseMag
        CharVar.CurrDex = CharVar.BaseDex : CharVar.CurrVit = CharVar.BaseVit
        CharVar.MaxHP = CharVar.BaseHP : CharVar.MaxMana = CharVar.BaseMana
        CharVar.ResFire = 0 : CharVar.ResLgtning = 0 : CharVar.ResMagic = 0
        CharVar.IncSpellLvl = 0 : CharVar.LessDmgTaken = 0 : CharVar.PercentStealLife = 0 : CharVar.PercentStealMana = 0
        CharVar.FireDam = 0 : CharVar.LightningDam = 0

        'Add base stat affects from items
        Dim k As Object
        k = ItemAff.Length
        ' With this single-entry ItemAff, no item effects are applied. The Max adjustment below is
        ' skipped too, which changes nothing because Curr still equals Base.
        If ItemAff.Length = 1 And ItemAff(0).ItemListLocation = 0 Then Exit Sub
        UpdateStats(CharVar.ItHead)
        UpdateStats(CharVar.ItNeck)
        UpdateStats(CharVar.ItBody)
        UpdateStats(CharVar.ItHand1)
        UpdateStats(CharVar.ItHand2)
        UpdateStats(CharVar.ItRing1)
        UpdateStats(CharVar.ItRing2)

        'Adjust max HP/Mana for item stat bonuses
        If CharVar.CharPrefix = "w" Then
            ' Item Vitality and Magic raise max life and mana at class rates: w 2 and 1, r 1.5 and
            ' 1.5, s 1 and 2 per point. These add to any flat IncLife/IncMana already applied, and
            ' a rogue's +3 Vitality gives 4.5, rounded when stored.
            CharVar.MaxHP += 2 * (CharVar.CurrVit - CharVar.BaseVit)
            CharVar.MaxMana += 1 * (CharVar.CurrMag - CharVar.BaseMag)
        ElseIf CharVar.CharPrefix = "r" Then
            CharVar.MaxHP += 1.5 * (CharVar.CurrVit - CharVar.BaseVit)
            CharVar.MaxMana += 1.5 * (CharVar.CurrMag - CharVar.BaseMag)
        ElseIf CharVar.CharPrefix = "s" Then
            CharVar.MaxHP += 1 * (CharVar.CurrVit - CharVar.BaseVit)
            CharVar.MaxMana += 2 * (CharVar.CurrMag - CharVar.BaseMag)
        End If
    End Sub
    ''' <summary>
    ''' Recomputes BaseHP and BaseMana from level and attributes, then copies them into MaxHP and
    ''' MaxMana. At level 1 the formulas reproduce NewGame: warrior 2·25 + 2 + 18 = 70 life,
    ''' sorcerer 2·35 + 2 − 2 = 70 mana, rogue 20 + 0 + 2 + 23 = 45 life.
    ''' </summary>
    Sub CalcHPMana()
        If CharVar.CharPrefix = "w" Then
            ' Warrior and sorcerer read CurrVit/CurrMag, which include item bonuses after
            ' CalcStats; the rogue uses BaseVit/BaseMag plus 1.5 times the item bonus.
            CharVar.BaseHP = 2 * CharVar.CurrVit + 2 * CharVar.Level + 18
            CharVar.BaseMana = 1 * CharVar.CurrMag + 1 * CharVar.Level - 1
        ElseIf CharVar.CharPrefix = "r" Then
            CharVar.BaseHP = 1 * CharVar.BaseVit + 1.5 * (CharVar.CurrVit - CharVar.BaseVit) + 2 * CharVar.Level + 23
            CharVar.BaseMana = 1 * CharVar.BaseMag + 1.5 * (CharVar.CurrMag - CharVar.BaseMag) + 2 * CharVar.Level + 5
        ElseIf CharVar.CharPrefix = "s" Then
            CharVar.BaseHP = 1 * CharVar.CurrVit + 1 * CharVar.Level + 9
            CharVar.BaseMana = 2 * CharVar.CurrMag + 2 * CharVar.Level - 2
        End If
        CharVar.MaxHP = CharVar.BaseHP : CharVar.MaxMana = CharVar.BaseMana
    End Sub

    ''' <summary>
    ''' Adds one item's effects unless the item has no Affects text or is broken. It touches only
    ''' the Curr, Max and effect fields that CalcStats has just reset, so each item counts once per
    ''' rebuild.
    ''' </summary>
    Sub UpdateStats(ByVal ItemNo As Short)
        If ItemList(ItemNo).Affects = "" Or ItemList(ItemNo).CurrDurability = 0 Then Exit Sub
        Dim ID As ItemAffects = FindItAffects(ItemNo)

        CharVar.CurrStr += ID.IncStr : CharVar.CurrMag += ID.IncMag : CharVar.CurrDex += ID.IncDex
        CharVar.CurrVit += ID.IncVit : CharVar.MaxHP += ID.IncLife : CharVar.MaxMana += ID.IncMana
        CharVar.ResFire += ID.FireRes : CharVar.ResLgtning += ID.LightningRes : CharVar.ResMagic += ID.MagicRes
        CharVar.IncSpellLvl += ID.IncSpellLvl : CharVar.LessDmgTaken += ID.LessDmgTaken
        CharVar.PercentStealLife += ID.PercentStealLife : CharVar.PercentStealMana += ID.PercentStealMana
        CharVar.FireDam += ID.FireDam : CharVar.LightningDam += ID.LightningDam
    End Sub

    ''' <summary>
    ''' Adds experience and levels up at most once per call: the threshold is read before adding,
    ''' and if the new total passes several thresholds the rest wait for the next call. Negative
    ''' amounts count as 0. When NextLevelXP returns 0, for a level outside 1 to 50, no experience
    ''' is added at all, so the character stops at level 51.
    ''' </summary>
    Sub AddXP(ByVal XP As Long)
        If XP < 0 Then XP = 0
        Dim XPReq As Long
        XPReq = NextLevelXP()

        If XPReq = 0 Then Exit Sub

        ' XP is a running total compared against cumulative thresholds, so it is never reduced on
        ' level-up.
        CharVar.XP += XP
        If CharVar.XP >= XPReq Then 'Level up char
            CharVar.DisbPoints += 5 'Subject to change
            CharVar.Level += 1
            SoundPlay("titlslct.wav")
            ' CalcHPMana must run before CalcStats, because CalcStats copies the new
            ' BaseHP/BaseMana into MaxHP/MaxMana before adding item bonuses. Life and mana are
            ' refilled to the new base values.
            CalcHPMana()
            CharVar.CurrHP = CharVar.BaseHP : CharVar.MaxHP = CharVar.BaseHP
            CharVar.CurrMana = CharVar.BaseMana : CharVar.MaxMana = CharVar.BaseMana
            ' AC and damage come after the stats because both read values that CalcStats rebuilds;
            ' CalcDam also picks up the new level in its class bonus.
            CalcStats() : CalcAC() : CalcDam() : DrawMainBottom(True)
        End If
    End Sub

    ''' <summary>
    ''' Cumulative experience needed to leave the current level: a level-1 character advances at
    ''' 2000 total and a level-2 character at 4620. Level 0 or any level above 50 returns 0, which
    ''' AddXP treats as no further levels.
    ''' </summary>
    Function NextLevelXP() As Long
        If CharVar.Level = 1 Then Return 2000
        If CharVar.Level = 2 Then Return 4620
        If CharVar.Level = 3 Then Return 8040
        If CharVar.Level = 4 Then Return 12489
        If CharVar.Level = 5 Then Return 18258
        If CharVar.Level = 6 Then Return 25712
        If CharVar.Level = 7 Then Return 35309
        If CharVar.Level = 8 Then Return 47622
        If CharVar.Level = 9 Then Return 63364
        If CharVar.Level = 10 Then Return 83419
        If CharVar.Level = 11 Then Return 108879
        If CharVar.Level = 12 Then Return 141086
        If CharVar.Level = 13 Then Return 181683
        If CharVar.Level = 14 Then Return 231075
        If CharVar.Level = 15 Then Return 313656
        If CharVar.Level = 16 Then Return 424067
        If CharVar.Level = 17 Then Return 571190
        If CharVar.Level = 18 Then Return 766569
        If CharVar.Level = 19 Then Return 1025154
        If CharVar.Level = 20 Then Return 1366227
        If CharVar.Level = 21 Then Return 1814568
        If CharVar.Level = 22 Then Return 2401895
        If CharVar.Level = 23 Then Return 3168651
        If CharVar.Level = 24 Then Return 4166200
        If CharVar.Level = 25 Then Return 5459523
        If CharVar.Level = 26 Then Return 7130496
        If CharVar.Level = 27 Then Return 9281874
        If CharVar.Level = 28 Then Return 12042092
        If CharVar.Level = 29 Then Return 15571031
        If CharVar.Level = 30 Then Return 20066900
        If CharVar.Level = 31 Then Return 25774405
        If CharVar.Level = 32 Then Return 32994399
        If CharVar.Level = 33 Then Return 42095202
        If CharVar.Level = 34 Then Return 53525811
        If CharVar.Level = 35 Then Return 67831218
        If CharVar.Level = 36 Then Return 85670061
        If CharVar.Level = 37 Then Return 107834823
        If CharVar.Level = 38 Then Return 135274799
        If CharVar.Level = 39 Then Return 169122009
        If CharVar.Level = 40 Then Return 210720231
        If CharVar.Level = 41 Then Return 261657253
        If CharVar.Level = 42 Then Return 323800420
        If CharVar.Level = 43 Then Return 399335440
        If CharVar.Level = 44 Then Return 490808349
        If CharVar.Level = 45 Then Return 601170414
        If CharVar.Level = 46 Then Return 733825617
        If CharVar.Level = 47 Then Return 892680222
        If CharVar.Level = 48 Then Return 1082908612
        If CharVar.Level = 49 Then Return 1310707109
        If CharVar.Level = 50 Then Return 1583495809

        Return 0 'Invalid Level
    End Function
#End Region

#Region " Load Character Pics "
    ''' <summary>
    ''' Cuts each sprite sheet into frames, keeping every FrameSkip-th one. Sheets run left to right
    ''' in one block per facing, and frame i starts at i times the frame width scaled by ResType.
    ''' Attack frames are 64 pixels wide; the others are 48.
    ''' </summary>
    Sub LoadCharPics()
        Dim i As Byte, ImgLoad As Image
        ' The path is FolderPrefix\ followed by class, armour and weapon letters, e.g.
        ' WarriorGIF\wld\ for a new warrior.
        Dim BasePath As String = CharVar.FolderPrefix & "\" & CharVar.CharPrefix & CharVar.CharArmPrefix & CharVar.CharWeapPrefix & "\"

        'Clear existing lists or create them
        If CharStand IsNot Nothing Then
            ' On reload the lists are emptied instead of replaced. Collection is forced here and
            ' after the large sheets so that dropped images can be reclaimed before the next sheet
            ' loads.
            CharStand.Clear() : CharWalk.Clear() : CharAttack.Clear() : CharHit.Clear() : CharBlock.Clear()
        Else
            CharStand = New List(Of Image) : CharWalk = New List(Of Image) : CharAttack = New List(Of Image) : CharHit = New List(Of Image) : CharBlock = New List(Of Image)
        End If
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ImgLoad = DiabGetImage(BasePath & "at.png")
        ' With CAttFrames 16 and FrameSkip 2, i runs 0, 2, …, 126, giving 64 frames, 8 per facing,
        ' which matches DrawChar's index of counter + facing·16/2. Because i is a Byte, the last
        ' sheet index must stay within 255.
        For i = 0 To CharVar.CAttFrames * 8 - 1 Step Diablo.FrameSkip
            CharAttack.Add(GetPicSection(ImgLoad, i * 64 * Diablo.ResType, 0, 64 * Diablo.ResType, ImgLoad.Height))
        Next
        ImgLoad.Dispose() : ImgLoad = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(40)

        ImgLoad = DiabGetImage(BasePath & "aw.png")
        ' The walk sheet is fixed at 64 frames, 8 per facing.
        For i = 0 To 63 Step Diablo.FrameSkip
            CharWalk.Add(GetPicSection(ImgLoad, i * 48 * Diablo.ResType, 0, 48 * Diablo.ResType, ImgLoad.Height))
        Next : ImgLoad.Dispose() : ImgLoad = Nothing
        Diablo.ShowProgBar(50)

        ImgLoad = DiabGetImage(BasePath & "as.png")
        For i = 0 To CharVar.CStandFrames * 8 - 1 Step Diablo.FrameSkip
            CharStand.Add(GetPicSection(ImgLoad, i * 48 * Diablo.ResType, 0, 48 * Diablo.ResType, ImgLoad.Height))
        Next : ImgLoad.Dispose() : ImgLoad = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' Hit and block sheets come from the Mag subfolder and depend only on the armour letter.
        ' Each holds CHitFrames or CBlockFrames frames for each of its two facing groups.
        ImgLoad = DiabGetImage(CharVar.FolderPrefix & "\Mag\" & CharVar.CharArmPrefix & "ht.png")
        For i = 0 To CharVar.CHitFrames * 2 - 1 Step Diablo.FrameSkip
            CharHit.Add(GetPicSection(ImgLoad, i * 48 * Diablo.ResType, 0, 48 * Diablo.ResType, ImgLoad.Height))
        Next : ImgLoad.Dispose() : ImgLoad = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()

        ' With no block frames, no block sheet is loaded and CharBlock stays empty.
        If CharVar.CBlockFrames > 0 Then
            ImgLoad = DiabGetImage(CharVar.FolderPrefix & "\Mag\" & CharVar.CharArmPrefix & "bl.png")
            For i = 0 To CharVar.CBlockFrames * 2 - 1 Step Diablo.FrameSkip
                CharBlock.Add(GetPicSection(ImgLoad, i * 48 * Diablo.ResType, 0, 48 * Diablo.ResType, ImgLoad.Height))
            Next : ImgLoad.Dispose() : ImgLoad = Nothing
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End If
    End Sub
#End Region

#Region "  Load/Save Character State  "
    ''' <summary>
    ''' Reads Char.dia: one comma-separated line of character fields in SaveChar's order, then four
    ''' lines of ten inventory values. Fields SaveChar does not write are left for LoadDefaults. A
    ''' field that will not convert to its target type, or a missing comma, throws an exception, and
    ''' the Finally still closes the reader.
    ''' </summary>
    Sub LoadChar()
        Dim sr As IO.StreamReader
        Dim StartLoc As Short, EndLoc As Short
        Dim LineStr As String

        sr = New IO.StreamReader(Diablo.MainLoc & "Char.dia")
        Try
        LineStr = sr.ReadLine
        StartLoc = 0
        ' InStr is 1-based and returns the comma's position, which equals the 0-based index just
        ' past it; Substring is 0-based. For "Bob,3,…", EndLoc is 4 and Substring(0, 3) gives
        ' "Bob"; then StartLoc is 4, EndLoc is 6 and Substring(4, 1) gives "3".
        EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CharName = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        ' Text is assigned to numeric fields through implicit conversion, so a non-numeric value
        ' fails here.
        CharVar.Level = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.XP = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.BaseStr = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CurrStr = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.BaseMag = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CurrMag = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.BaseDex = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CurrDex = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.BaseVit = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CurrVit = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.DisbPoints = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CurrHP = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.MaxHP = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.BaseHP = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CurrMana = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.MaxMana = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.BaseMana = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.AC = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ToHit = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.MinDam = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.MaxDam = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ResMagic = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ResFire = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ResLgtning = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ItHead = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ItNeck = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ItBody = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ItRing1 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ItRing2 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ItHand1 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.ItHand2 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CharPrefix = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CharArmPrefix = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CharWeapPrefix = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CAttFrames = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.CStandFrames = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        ' Accepts 0 or 1 as well as the True/False text that SaveChar writes, since concatenating
        ' a Boolean produces True or False.
        If LineStr.Substring(StartLoc, EndLoc - StartLoc - 1) = "0" Then CharVar.IsRanged = False Else If LineStr.Substring(StartLoc, EndLoc - StartLoc - 1) = "1" Then CharVar.IsRanged = True Else CharVar.IsRanged = CBool(LineStr.Substring(StartLoc, EndLoc - StartLoc - 1))
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.Quick1 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.Quick2 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.Quick3 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.Quick4 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.Quick5 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.Quick6 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
        CharVar.Quick7 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
        StartLoc = EndLoc
        ' A line that ends after Quick8 uses an older layout without the six item-effect fields,
        ' so those fields are zeroed. The last field has no trailing comma, so its length runs to
        ' the end of the line without the −1.
        If InStr(StartLoc + 1, LineStr, ",") = 0 Then 'Old version char
            EndLoc = Len(LineStr) : CharVar.Quick8 = LineStr.Substring(StartLoc, EndLoc - StartLoc)
            CharVar.IncSpellLvl = 0 : CharVar.LessDmgTaken = 0 : CharVar.PercentStealLife = 0 : CharVar.PercentStealMana = 0 : CharVar.FireDam = 0 : CharVar.LightningDam = 0
        Else
            EndLoc = InStr(StartLoc + 1, LineStr, ",") : CharVar.Quick8 = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1) : StartLoc = EndLoc
            EndLoc = InStr(StartLoc + 1, LineStr, ",") : CharVar.IncSpellLvl = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1) : StartLoc = EndLoc
            EndLoc = InStr(StartLoc + 1, LineStr, ",") : CharVar.LessDmgTaken = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1) : StartLoc = EndLoc
            EndLoc = InStr(StartLoc + 1, LineStr, ",") : CharVar.PercentStealLife = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1) : StartLoc = EndLoc
            EndLoc = InStr(StartLoc + 1, LineStr, ",") : CharVar.PercentStealMana = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1) : StartLoc = EndLoc
            EndLoc = InStr(StartLoc + 1, LineStr, ",") : CharVar.FireDam = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1) : StartLoc = EndLoc
            EndLoc = Len(LineStr) : CharVar.LightningDam = LineStr.Substring(StartLoc, EndLoc - StartLoc)
        End If

        ' ReDim without Preserve clears the grid before it is filled row by row.
        ReDim CharVar.InvCells(9, 3)
        For YCounter As Byte = 0 To 3
            ' One line per row YCounter, holding columns 0 to 9 from left to right.
            LineStr = sr.ReadLine
            StartLoc = 0 : EndLoc = InStr(StartLoc + 1, LineStr, ",")
            CharVar.InvCells(0, YCounter) = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
            StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
            CharVar.InvCells(1, YCounter) = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
            StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
            CharVar.InvCells(2, YCounter) = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
            StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
            CharVar.InvCells(3, YCounter) = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
            StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
            CharVar.InvCells(4, YCounter) = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
            StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
            CharVar.InvCells(5, YCounter) = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
            StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
            CharVar.InvCells(6, YCounter) = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
            StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
            CharVar.InvCells(7, YCounter) = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
            StartLoc = EndLoc : EndLoc = InStr(StartLoc + 1, LineStr, ",")
            CharVar.InvCells(8, YCounter) = LineStr.Substring(StartLoc, EndLoc - StartLoc - 1)
            StartLoc = EndLoc : EndLoc = Len(LineStr)
            CharVar.InvCells(9, YCounter) = LineStr.Substring(StartLoc, EndLoc - StartLoc)
        Next
        Finally
            sr.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Overwrites Char.dia in the layout LoadChar reads. Values are joined with commas and nothing
    ''' is quoted, so a field containing a comma, such as a name, would shift every later field when
    ''' the file is read back.
    ''' </summary>
    Sub SaveChar()
        Dim sw As IO.StreamWriter
        ' This local named InStr hides the InStr function inside SaveChar; here it only builds the
        ' line text.
        Dim InStr As String

        sw = New IO.StreamWriter(Diablo.MainLoc & "Char.dia", False)
        InStr = CharVar.CharName & ","
        InStr &= CharVar.Level & ","
        InStr &= CharVar.XP & ","
        InStr &= CharVar.BaseStr & ","
        InStr &= CharVar.CurrStr & ","
        InStr &= CharVar.BaseMag & ","
        InStr &= CharVar.CurrMag & ","
        InStr &= CharVar.BaseDex & ","
        InStr &= CharVar.CurrDex & ","
        InStr &= CharVar.BaseVit & ","
        InStr &= CharVar.CurrVit & ","
        InStr &= CharVar.DisbPoints & ","
        InStr &= CharVar.CurrHP & ","
        InStr &= CharVar.MaxHP & ","
        InStr &= CharVar.BaseHP & ","
        InStr &= CharVar.CurrMana & ","
        InStr &= CharVar.MaxMana & ","
        InStr &= CharVar.BaseMana & ","
        InStr &= CharVar.AC & ","
        InStr &= CharVar.ToHit & ","
        InStr &= CharVar.MinDam & ","
        InStr &= CharVar.MaxDam & ","
        InStr &= CharVar.ResMagic & ","
        InStr &= CharVar.ResFire & ","
        InStr &= CharVar.ResLgtning & ","
        InStr &= CharVar.ItHead & ","
        InStr &= CharVar.ItNeck & ","
        InStr &= CharVar.ItBody & ","
        InStr &= CharVar.ItRing1 & ","
        InStr &= CharVar.ItRing2 & ","
        InStr &= CharVar.ItHand1 & ","
        InStr &= CharVar.ItHand2 & ","
        InStr &= CharVar.CharPrefix & ","
        InStr &= CharVar.CharArmPrefix & ","
        InStr &= CharVar.CharWeapPrefix & ","
        InStr &= CharVar.CAttFrames & ","
        InStr &= CharVar.CStandFrames & ","
        ' Written as True or False; LoadChar converts that text with CBool.
        InStr &= CharVar.IsRanged & ","
        InStr &= CharVar.Quick1 & ","
        InStr &= CharVar.Quick2 & ","
        InStr &= CharVar.Quick3 & ","
        InStr &= CharVar.Quick4 & ","
        InStr &= CharVar.Quick5 & ","
        InStr &= CharVar.Quick6 & ","
        InStr &= CharVar.Quick7 & ","
        InStr &= CharVar.Quick8 & ","
        InStr &= CharVar.IncSpellLvl & ","
        InStr &= CharVar.LessDmgTaken & ","
        InStr &= CharVar.PercentStealLife & ","
        InStr &= CharVar.PercentStealMana & ","
        InStr &= CharVar.FireDam & ","
        ' The last field has no trailing comma. LoadChar tells this layout from the older one by
        ' the comma that follows Quick8.
        InStr &= CharVar.LightningDam
        sw.Write(InStr)
        sw.Write(vbCrLf)

        InStr = ""
        ' Four lines of ten values each, written row by row, with every value followed by a comma,
        ' including the last.
        For YCounter As Byte = 0 To 3
            For XCounter As Byte = 0 To 9
                InStr &= CharVar.InvCells(XCounter, YCounter) & ","
            Next
            sw.Write(InStr & vbCrLf) : InStr = ""
        Next
        sw.Close()
    End Sub
#End Region
End Module
End Namespace
