' Keeps the hero's stats, sprites and save data in one DiabChar object, and drives its per-frame
' walking, drawing and attacks against shared state in Mn.GameVars. A walk step runs through
' ChangeCharCell, which asks GetMoveDir for a direction that WalkCell permits. It then either
' moves the hero's screen-relative cell or, when GetBoundary flags a view edge, scrolls the view.
' DrawChar places the sprite with an isometric projection and uses CharMoveOffset to slide it
' between cells. Stat methods layer item affixes on base values, so CalcStats has to run before
' CalcAC and CalcDam. LoadChar and SaveChar share one comma-separated file layout, and
' LoadDefaults fills in the fields that layout does not hold.
Imports Microsoft.VisualBasic
Imports System

''' <summary>
''' The hero is positioned by screen-relative cells CharX and CharY in GameVars; adding the view
''' origin ScrLhsX and ScrTopY turns them into map cells for walkability checks, exits and melee
''' hits.
''' </summary>
Public Class DiabChar
    ''' <summary>
    ''' Standing frames, filled by LoadCharPics and laid out by facing: every kept frame for facing
    ''' 0, then facing 1, and so on. Each facing's run holds CStandFrames / FrameSkip slots, which
    ''' is how DrawChar indexes it.
    ''' </summary>
    Private CharStand() As Image
    ''' <summary>
    ''' Walking frames: eight per facing before FrameSkip thinning, so 64 slots when FrameSkip is 1.
    ''' </summary>
    Private CharWalk() As Image
    ''' <summary>
    ''' Attack frames, laid out like CharStand but with CAttFrames per facing and cut from 64-pixel
    ''' cells instead of 48-pixel ones.
    ''' </summary>
    Private CharAttack() As Image
    Public CharAction As Byte ' 1 is standing, 2 is walking, 3 is attacking, 4 Is attacking monster, 5 Is magic, 6 is magic on monster
    ''' <summary>
    ''' Holds every stat, equipped item index, inventory cell and asset prefix for the hero; NewGame
    ''' and LoadChar fill it, and the Calc methods rewrite its derived fields.
    ''' </summary>
    Public CharVar As DiabloCharacter  'declaration of the structure
    ''' <summary>
    ''' Draws the frame that matches CharAction, CharActCounter and Facing as they stand when
    ''' called, and records the drawn rectangle in Mp.RDBounds. The pixel position is an isometric
    ''' projection of the screen-relative cell plus the mid-step shift from CharMoveOffset.
    ''' </summary>
    Public Sub DrawChar()
        Dim ScrX, ScrY As Short
        Dim PicIndex As Byte
        Dim OffSetX As SByte = 0
        Dim OffSetY As SByte = 0
        'I need the current movement offset to be determined
        OffSetX = CharMoveOffset("x")
        OffSetY = CharMoveOffset("y")
        ' The x position grows with CharX + CharY and the y position with CharY - CharX. With
        ' illustrative values wid 64 and hei 32, cell (2, 5) and no offset give ScrX = (7 - 1) *
        ' 32 = 192 and ScrY = (3 - 1) * 16 = 32.
        ScrX = CShort(((Diablo.Mn.GameVars.CharY + Diablo.Mn.GameVars.CharX) - 1) * (Diablo.wid / 2) + OffSetX)
        ScrY = CShort(((Diablo.Mn.GameVars.CharY - Diablo.Mn.GameVars.CharX) - 1) * (Diablo.hei / 2) + OffSetY)
        If CharAction = 1 Then
            ' Division binds tighter than addition, so the index is CharActCounter plus the start
            ' of this facing's run, Facing * CStandFrames / FrameSkip. With CStandFrames 10,
            ' FrameSkip 2 and Facing 3, the run starts at 15, so counter 4 picks slot 19. A
            ' counter at or past the run length reads the next facing's frames.
            PicIndex = CByte(Diablo.Mn.CharActCounter + CByte(Diablo.Mn.GameVars.Facing * CharVar.CStandFrames) / Diablo.FrameSkip)
            ' Lifts the sprite by the amount it is taller than one tile, so its bottom edge sits
            ' on the tile's bottom edge.
            ScrY = ScrY - (CharStand(PicIndex).Height - Diablo.hei)
            ' Drawing coordinates are divided by ResType, while the bounds stored below keep the
            ' undivided ScrX and ScrY.
            Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, CharStand(PicIndex).Width, CharStand(PicIndex).Height), CharStand(PicIndex), ScrX / Diablo.ResType, ScrY / Diablo.ResType)
            'Sets the boundaries for the sprite for next mouse click
            Diablo.Mp.RDBounds.XL = ScrX
            Diablo.Mp.RDBounds.XR = ScrX + CharStand(PicIndex).Width
            Diablo.Mp.RDBounds.YT = ScrY
            Diablo.Mp.RDBounds.YB = ScrY + CharStand(PicIndex).Height
        ElseIf CharAction = 2 Then
            ' Walk runs are a fixed eight frames per facing, matching the 64 slots LoadCharPics
            ' allocates for CharWalk.
            PicIndex = CByte(Diablo.Mn.CharActCounter + (Diablo.Mn.GameVars.Facing * 8) / Diablo.FrameSkip)
            ScrY = ScrY - (CharWalk(PicIndex).Height - Diablo.hei)
            Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, CharWalk(PicIndex).Width, CharWalk(PicIndex).Height), CharWalk(PicIndex), ScrX / Diablo.ResType, ScrY / Diablo.ResType)
            'Sets the boundaries for the sprite for next mouse click
            Diablo.Mp.RDBounds.XL = ScrX
            Diablo.Mp.RDBounds.XR = ScrX + CharWalk(PicIndex).Width
            Diablo.Mp.RDBounds.YT = ScrY
            Diablo.Mp.RDBounds.YB = ScrY + CharWalk(PicIndex).Height
        ElseIf CharAction = 3 Then
            ' Same indexing as the standing branch, with CAttFrames as the run length.
            PicIndex = CByte(Diablo.Mn.CharActCounter + CByte(Diablo.Mn.GameVars.Facing * CharVar.CAttFrames) / Diablo.FrameSkip)
            ScrY = ScrY - (CharAttack(PicIndex).Height - Diablo.hei)
            Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, CharAttack(PicIndex).Width, CharAttack(PicIndex).Height), CharAttack(PicIndex), ScrX / Diablo.ResType, ScrY / Diablo.ResType)
            'Sets the boundaries for the sprite for next mouse click
            Diablo.Mp.RDBounds.XL = ScrX
            Diablo.Mp.RDBounds.XR = ScrX + CharAttack(PicIndex).Width
            Diablo.Mp.RDBounds.YT = ScrY
            Diablo.Mp.RDBounds.YB = ScrY + CharAttack(PicIndex).Height
        Else
            PicIndex = CByte(Diablo.Mn.CharActCounter + CByte(Diablo.Mn.GameVars.Facing * Diablo.Ma.CharMagFrames) / Diablo.FrameSkip)
            ScrY = ScrY - (Diablo.Ma.CharMagic(PicIndex).Height - Diablo.hei)
            Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.Ma.CharMagic(PicIndex).Width, Diablo.Ma.CharMagic(PicIndex).Height), Diablo.Ma.CharMagic(PicIndex), ScrX / Diablo.ResType, ScrY / Diablo.ResType)
            'Sets the boundaries for the sprite for next mouse click
            Diablo.Mp.RDBounds.XL = ScrX
            Diablo.Mp.RDBounds.XR = ScrX + Diablo.Ma.CharMagic(PicIndex).Width
            Diablo.Mp.RDBounds.YT = ScrY
            Diablo.Mp.RDBounds.YB = ScrY + Diablo.Ma.CharMagic(PicIndex).Height
        End If
    End Sub
    ''' <summary>
    ''' Picks a facing from 0 to 7 for one walking step toward DestX, DestY. It takes the sign of
    ''' the gap on each axis. If WalkCell rejects that neighbour, it tries fallbacks in a fixed
    ''' order. When nothing is walkable, or the hero already stands on the destination, it ends the
    ''' walk by setting the destination to the current cell and CharAction to 1.
    ''' </summary>
    Public Function GetMoveDir() As Byte
        Dim tmpx, tmpy As SByte
        Dim Direction As Byte
        Dim DestOffX, DestOffY As SByte
        ' DestOffX and DestOffY each end up as -1, 0 or 1, the unit step that closes the gap on
        ' that axis.
        If Diablo.Mn.GameVars.CharX > Diablo.Mn.GameVars.DestX Then
            DestOffX = -1
        ElseIf Diablo.Mn.GameVars.CharX < Diablo.Mn.GameVars.DestX Then
            DestOffX = 1
        Else
            DestOffX = 0
        End If
        If Diablo.Mn.GameVars.CharY > Diablo.Mn.GameVars.DestY Then
            DestOffY = -1
        ElseIf Diablo.Mn.GameVars.CharY < Diablo.Mn.GameVars.DestY Then
            DestOffY = 1
        Else
            DestOffY = 0
        End If
        'Screen coordinates
        tmpx = CSByte(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX)
        tmpy = CSByte(Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY)
        'Set offset values
        If Not WalkCell(CSByte(tmpx + DestOffX), CSByte(tmpy + DestOffY)) Then
            ' Blocked south-west (-1, 1): tries west, then south, then north-west, then
            ' south-east. For example, from map cell (10, 10) with (9, 11) blocked, the first test
            ' is (9, 10); if that cell is open, the hero walks west with direction 1.
            If DestOffX = -1 And DestOffY = 1 Then
                If WalkCell(tmpx - 1, tmpy) Then
                    DestOffY = 0
                ElseIf WalkCell(tmpx, tmpy + 1) Then
                    DestOffX = 0
                ElseIf WalkCell(tmpx - 1, tmpy - 1) Then
                    DestOffY = -1
                ElseIf WalkCell(tmpx + 1, tmpy + 1) Then
                    DestOffX = 1
                Else
                    DestOffX = 0
                    DestOffY = 0
                End If
            ElseIf DestOffX = -1 And DestOffY = 0 Then
                If WalkCell(tmpx - 1, tmpy + 1) Then
                    DestOffY = 1
                ElseIf WalkCell(tmpx - 1, tmpy - 1) Then
                    DestOffY = -1
                Else
                    DestOffX = 0
                    DestOffY = 0
                End If

            ElseIf DestOffX = -1 And DestOffY = -1 Then
                If WalkCell(tmpx - 1, tmpy) Then
                    DestOffY = 0
                ElseIf WalkCell(tmpx, tmpy - 1) Then
                    DestOffX = 0
                ElseIf WalkCell(tmpx - 1, tmpy + 1) Then
                    DestOffY = 1
                ElseIf WalkCell(tmpx + 1, tmpy - 1) Then
                    DestOffX = 1
                Else
                    DestOffX = 0
                    DestOffY = 0
                End If

            ElseIf DestOffX = 0 And DestOffY = -1 Then
                If WalkCell(tmpx + 1, tmpy - 1) Then
                    DestOffX = 1
                ElseIf WalkCell(tmpx - 1, tmpy - 1) Then
                    DestOffX = -1
                Else
                    DestOffX = 0
                    DestOffY = 0
                End If

            ElseIf DestOffX = 1 And DestOffY = -1 Then
                If WalkCell(tmpx + 1, tmpy) Then
                    DestOffY = 0
                ElseIf WalkCell(tmpx, tmpy - 1) Then
                    DestOffX = 0
                ElseIf WalkCell(tmpx + 1, tmpy + 1) Then
                    DestOffY = 1
                ElseIf WalkCell(tmpx - 1, tmpy - 1) Then
                    DestOffX = -1
                Else
                    DestOffX = 0
                    DestOffY = 0
                End If

            ElseIf DestOffX = 1 And DestOffY = 0 Then
                If WalkCell(tmpx + 1, tmpy + 1) Then
                    DestOffY = 1
                ElseIf WalkCell(tmpx + 1, tmpy - 1) Then
                    DestOffY = -1
                Else
                    DestOffX = 0
                    DestOffY = 0
                End If

            ElseIf DestOffX = 1 And DestOffY = 1 Then
                If WalkCell(tmpx + 1, tmpy) Then
                    DestOffY = 0
                ElseIf WalkCell(tmpx, tmpy + 1) Then
                    DestOffX = 0
                ElseIf WalkCell(tmpx + 1, tmpy - 1) Then
                    DestOffY = -1
                ElseIf WalkCell(tmpx - 1, tmpy + 1) Then
                    DestOffX = -1
                Else
                    DestOffX = 0
                    DestOffY = 0
                End If

            ElseIf DestOffX = 0 And DestOffY = 1 Then
                If WalkCell(tmpx + 1, tmpy + 1) Then
                    DestOffX = 1
                ElseIf WalkCell(tmpx - 1, tmpy + 1) Then
                    DestOffX = -1
                Else
                    DestOffX = 0
                    DestOffY = 0
                End If
            End If
        End If
        ' Direction codes follow the compass labels in ChangeCharCell: 0 SW, 1 W, 2 NW, 3 N, 4 NE,
        ' 5 E, 6 SE, 7 S. A zero step keeps the old facing and turns the walk into standing.
        If DestOffX = 0 And DestOffY = 0 Then
            Direction = Diablo.Mn.GameVars.Facing
            Diablo.Mn.GameVars.DestX = Diablo.Mn.GameVars.CharX
            Diablo.Mn.GameVars.DestY = Diablo.Mn.GameVars.CharY
            CharAction = 1
        ElseIf DestOffX = -1 And DestOffY = 1 Then
            Direction = 0
        ElseIf DestOffX = -1 And DestOffY = 0 Then
            Direction = 1
        ElseIf DestOffX = -1 And DestOffY = -1 Then
            Direction = 2
        ElseIf DestOffX = 0 And DestOffY = -1 Then
            Direction = 3
        ElseIf DestOffX = 1 And DestOffY = -1 Then
            Direction = 4
        ElseIf DestOffX = 1 And DestOffY = 0 Then
            Direction = 5
        ElseIf DestOffX = 1 And DestOffY = 1 Then
            Direction = 6
        ElseIf DestOffX = 0 And DestOffY = 1 Then
            Direction = 7
        End If
        Return Direction
    End Function
    ''' <summary>
    ''' Turns the hero toward DestX, DestY with the same sign-to-direction table as GetMoveDir, but
    ''' without walkability checks, so a blocked or occupied target still yields a facing. A target
    ''' equal to the current cell resets the destination and sets CharAction to 1.
    ''' </summary>
    Public Function GetAttDir() As Byte
        Dim DestOffX, DestOffY As SByte
        Dim Direction As Byte
        If Diablo.Mn.GameVars.CharX > Diablo.Mn.GameVars.DestX Then
            DestOffX = -1
        ElseIf Diablo.Mn.GameVars.CharX < Diablo.Mn.GameVars.DestX Then
            DestOffX = 1
        Else
            DestOffX = 0
        End If
        If Diablo.Mn.GameVars.CharY > Diablo.Mn.GameVars.DestY Then
            DestOffY = -1
        ElseIf Diablo.Mn.GameVars.CharY < Diablo.Mn.GameVars.DestY Then
            DestOffY = 1
        Else
            DestOffY = 0
        End If
        If DestOffX = 0 And DestOffY = 0 Then
            Direction = Diablo.Mn.GameVars.Facing
            Diablo.Mn.GameVars.DestX = Diablo.Mn.GameVars.CharX
            Diablo.Mn.GameVars.DestY = Diablo.Mn.GameVars.CharY
            CharAction = 1
        ElseIf DestOffX = -1 And DestOffY = 1 Then
            Direction = 0
        ElseIf DestOffX = -1 And DestOffY = 0 Then
            Direction = 1
        ElseIf DestOffX = -1 And DestOffY = -1 Then
            Direction = 2
        ElseIf DestOffX = 0 And DestOffY = -1 Then
            Direction = 3
        ElseIf DestOffX = 1 And DestOffY = -1 Then
            Direction = 4
        ElseIf DestOffX = 1 And DestOffY = 0 Then
            Direction = 5
        ElseIf DestOffX = 1 And DestOffY = 1 Then
            Direction = 6
        ElseIf DestOffX = 0 And DestOffY = 1 Then
            Direction = 7
        End If
        Return Direction
    End Function
    ''' <summary>
    ''' Advances a walking hero one cell in the direction GetMoveDir returns. Near a view edge it
    ''' scrolls instead: ScrLhsX and ScrTopY shift by the step while CharX and CharY stay put.
    ''' Either way, the hero's map cell (view origin plus screen cell) moves by exactly one step.
    ''' Facing is assigned even when the move is then skipped.
    ''' </summary>
    Public Sub ChangeCharCell()
        Dim bond As ScrBoundary
        ' GetMoveDir can set CharAction to 1, which makes the If below skip the move entirely.
        Diablo.Mn.GameVars.Facing = GetMoveDir()
        If CharAction = 2 Then
            Select Case Diablo.Mn.GameVars.Facing
                Case 0 'SW
                    ' GetBoundary takes the target cell in screen-relative coordinates.
                    bond = GetBoundary(CSByte(Diablo.Mn.GameVars.CharX - 1), CSByte(Diablo.Mn.GameVars.CharY + 1))
                    ' Scrolling shifts DestX and DestY by the opposite amount because they are
                    ' screen-relative; without that shift, the destination would point one map
                    ' cell further along after each scroll. When ContWalk is nonzero, the
                    ' destination keeps its screen numbers instead.
                    If bond.Bottom = 1 Then
                        Diablo.Mn.GameVars.ScrLhsX -= 1
                        Diablo.Mn.GameVars.ScrTopY += 1
                        If Diablo.ContWalk = 0 Then
                            Diablo.Mn.GameVars.DestX += 1
                            Diablo.Mn.GameVars.DestY -= 1
                        End If
                        Diablo.Mn.DrawMain(1)
                    Else
                        Diablo.Mn.GameVars.CharX -= 1
                        Diablo.Mn.GameVars.CharY += 1
                    End If
                Case 1 'W
                    bond = GetBoundary(CSByte(Diablo.Mn.GameVars.CharX - 1), Diablo.Mn.GameVars.CharY)
                    ' Each straight step scrolls on either of the two edge bands used by its
                    ' neighbouring diagonals; west checks bottom (as south-west does) and left (as
                    ' north-west does).
                    If bond.Bottom = 1 Or bond.Left = 1 Then
                        Diablo.Mn.GameVars.ScrLhsX -= 1
                        Diablo.Mn.DrawMain(1)
                        If Diablo.ContWalk = 0 Then
                            Diablo.Mn.GameVars.DestX += 1
                        End If
                    Else
                        Diablo.Mn.GameVars.CharX -= 1
                    End If
                Case 2 'NW
                    bond = GetBoundary(CSByte(Diablo.Mn.GameVars.CharX - 1), CSByte(Diablo.Mn.GameVars.CharY - 1))
                    If bond.Left = 1 Then
                        Diablo.Mn.GameVars.ScrLhsX -= 1
                        Diablo.Mn.GameVars.ScrTopY -= 1
                        If Diablo.ContWalk = 0 Then
                            Diablo.Mn.GameVars.DestX += 1
                            Diablo.Mn.GameVars.DestY += 1
                        End If
                        Diablo.Mn.DrawMain(1)
                    Else
                        Diablo.Mn.GameVars.CharX -= 1
                        Diablo.Mn.GameVars.CharY -= 1
                    End If
                Case 3 'N
                    bond = GetBoundary(Diablo.Mn.GameVars.CharX, CSByte(Diablo.Mn.GameVars.CharY - 1))
                    If bond.Left = 1 Or bond.Top = 1 Then
                        Diablo.Mn.GameVars.ScrTopY -= 1
                        If Diablo.ContWalk = 0 Then
                            Diablo.Mn.GameVars.DestY += 1
                        End If
                        Diablo.Mn.DrawMain(1)
                    Else
                        Diablo.Mn.GameVars.CharY -= 1
                    End If
                Case 4 'NE
                    bond = GetBoundary(CSByte(Diablo.Mn.GameVars.CharX + 1), CSByte(Diablo.Mn.GameVars.CharY - 1))
                    If bond.Top = 1 Then
                        Diablo.Mn.GameVars.ScrLhsX += 1
                        Diablo.Mn.GameVars.ScrTopY -= 1
                        If Diablo.ContWalk = 0 Then
                            Diablo.Mn.GameVars.DestX -= 1
                            Diablo.Mn.GameVars.DestY += 1
                        End If
                        Diablo.Mn.DrawMain(1)
                    Else
                        Diablo.Mn.GameVars.CharX += 1
                        Diablo.Mn.GameVars.CharY -= 1
                    End If
                Case 5 'E
                    bond = GetBoundary(CSByte(Diablo.Mn.GameVars.CharX + 1), Diablo.Mn.GameVars.CharY)
                    ' Example: at screen cell (3, 5) facing east, the target (4, 5) lies on both
                    ' the top and right bands in GetBoundary, so ScrLhsX rises by one and CharX
                    ' stays 3.
                    If bond.Top = 1 Or bond.Right = 1 Then
                        Diablo.Mn.GameVars.ScrLhsX += 1
                        If Diablo.ContWalk = 0 Then
                            Diablo.Mn.GameVars.DestX -= 1
                        End If
                        Diablo.Mn.DrawMain(1)
                    Else
                        Diablo.Mn.GameVars.CharX += 1
                    End If
                Case 6 'SE
                    bond = GetBoundary(CSByte(Diablo.Mn.GameVars.CharX + 1), CSByte(Diablo.Mn.GameVars.CharY + 1))
                    If bond.Right = 1 Then
                        Diablo.Mn.GameVars.ScrLhsX += 1
                        Diablo.Mn.GameVars.ScrTopY += 1
                        If Diablo.ContWalk = 0 Then
                            Diablo.Mn.GameVars.DestX -= 1
                            Diablo.Mn.GameVars.DestY -= 1
                        End If
                        Diablo.Mn.DrawMain(1)
                    Else
                        Diablo.Mn.GameVars.CharX += 1
                        Diablo.Mn.GameVars.CharY += 1
                    End If
                Case 7 'S
                    ' South checks bottom (as south-west does) and right (as south-east does).
                    bond = GetBoundary(Diablo.Mn.GameVars.CharX, CSByte(Diablo.Mn.GameVars.CharY + 1))
                    If bond.Bottom = 1 Or bond.Right = 1 Then
                        Diablo.Mn.GameVars.ScrTopY += 1
                        If Diablo.ContWalk = 0 Then
                            Diablo.Mn.GameVars.DestY -= 1
                        End If
                        Diablo.Mn.DrawMain(1)
                    Else
                        Diablo.Mn.GameVars.CharY += 1
                    End If
            End Select
            'check for exit
            If Diablo.Mp.GetMapSquare(CSByte(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX), CSByte(Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY)).CellBg = 8 Then
                Diablo.Mn.ExitLevel(0)
            ElseIf Diablo.Mp.GetMapSquare(CSByte(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX), CSByte(Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY)).CellBg = 9 Then
                Diablo.Mn.ExitLevel(1)
            End If
        End If
    End Sub
    ''' <summary>
    ''' Returns the pixel shift that slides a walking sprite between cells, along x when DirType is
    ''' "x" and along y for any other text. MoveOffset counts from 0 down while CharActCounter is
    ''' below 4 / FrameSkip, then jumps positive and counts back to 0. With FrameSkip 1, counters 0
    ''' to 7 give 0, -1, -2, -3, 3, 2, 1, 0.
    ''' </summary>
    Public Function CharMoveOffset(ByVal DirType As String) As SByte
        Dim MoveOffset As Short
        Dim Frames As Byte
        If CharAction = 2 Then
            If Diablo.Mn.CharActCounter < 4 / Diablo.FrameSkip Then
                MoveOffset = CShort(Diablo.Mn.CharActCounter * -1)
            Else
                MoveOffset = CShort((7 / Diablo.FrameSkip) - Diablo.Mn.CharActCounter)
            End If
            ' Each unit of MoveOffset moves Frames / (8 / FrameSkip) pixels. Facings 2 and 6
            ' change CharX + CharY by two, so they use double that rate. Facings 0 and 4 leave the
            ' sum unchanged, so they return 0, matching DrawChar's projection. With wid 64 and
            ' FrameSkip 1, Frames is 32, so west moves 4 pixels per unit and north-west moves 8.
            If DirType = "x" Then
                Frames = CByte(Diablo.wid / 2)
                Select Case Diablo.Mn.GameVars.Facing
                    Case 0
                        Return 0
                    Case 1
                        ' Results pass through CSByte, so each product has to stay within -128 to
                        ' 127.
                        Return CSByte(Frames / (8 / Diablo.FrameSkip) * MoveOffset)
                    Case 2
                        Return CSByte(Frames / (4 / Diablo.FrameSkip) * MoveOffset)
                    Case 3
                        Return CSByte(Frames / (8 / Diablo.FrameSkip) * MoveOffset)
                    Case 4
                        Return 0
                    Case 5
                        Return CSByte((Frames / (8 / Diablo.FrameSkip) * MoveOffset) * -1)
                    Case 6
                        Return CSByte((Frames / (4 / Diablo.FrameSkip) * MoveOffset) * -1)
                    Case 7
                        Return CSByte((Frames / (8 / Diablo.FrameSkip) * MoveOffset) * -1)
                End Select
            Else
                ' The y rates mirror the x ones against CharY - CharX: facings 0 and 4 change it
                ' by two and get the double rate, while facings 2 and 6 leave it unchanged and
                ' return 0.
                Frames = CByte(Diablo.hei / 2)
                Select Case Diablo.Mn.GameVars.Facing
                    Case 0
                        Return CSByte((Frames / (4 / Diablo.FrameSkip) * MoveOffset) * -1)
                    Case 1
                        Return CSByte((Frames / (8 / Diablo.FrameSkip) * MoveOffset) * -1)
                    Case 2
                        Return 0
                    Case 3
                        Return CSByte(Frames / (8 / Diablo.FrameSkip) * MoveOffset)
                    Case 4
                        Return CSByte(Frames / (4 / Diablo.FrameSkip) * MoveOffset)
                    Case 5
                        Return CSByte(Frames / (8 / Diablo.FrameSkip) * MoveOffset)
                    Case 6
                        Return 0
                    Case 7
                        Return CSByte((Frames / (8 / Diablo.FrameSkip) * MoveOffset) * -1)
                End Select
            End If
        Else
            ' Any action other than walking draws the sprite exactly on its cell.
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Flags which edges of the visible area a screen-relative cell touches by matching it against
    ''' fixed coordinate lists. Each flag is 1 on a match and 0 otherwise, and a corner cell such as
    ''' (0, 2) sets two flags. ChangeCharCell scrolls when a flag for its step direction is set.
    ''' </summary>
    Public Function GetBoundary(ByVal NextX As SByte, ByVal NextY As SByte) As ScrBoundary
        Dim bond As ScrBoundary
        bond.Top = 0
        bond.Bottom = 0
        bond.Left = 0
        bond.Right = 0
        'Checks boundaries for cell for top
        If (NextX = 0 And NextY = 2) Or (NextX = 1 And NextY = 3) _
            Or (NextX = 2 And NextY = 4) Or (NextX = 3 And NextY = 5) _
            Or (NextX = 0 And NextY = 3) Or (NextX = 1 And NextY = 4) _
            Or (NextX = 2 And NextY = 5) Or (NextX = 3 And NextY = 6) _
            Or (NextX = 0 And NextY = 1) Or (NextX = 1 And NextY = 2) _
            Or (NextX = 2 And NextY = 3) Or (NextX = 3 And NextY = 4) _
            Or (NextX = 4 And NextY = 5) Then
            bond.Top = 1
        End If
        'Checks boundaries for cell for bottom
        If (NextX = -4 And NextY = 5) Or (NextX = -3 And NextY = 6) _
            Or (NextX = -2 And NextY = 7) Or (NextX = -1 And NextY = 8) _
            Or (NextX = 0 And NextY = 9) Or (NextX = -4 And NextY = 6) _
            Or (NextX = -3 And NextY = 7) Or (NextX = -2 And NextY = 8) _
            Or (NextX = -1 And NextY = 9) Then
            bond.Bottom = 1
        End If
        'Checks boundaries for cell for left
        If (NextX = 0 And NextY = 2) Or (NextX = -1 And NextY = 3) _
            Or (NextX = -2 And NextY = 4) Or (NextX = -3 And NextY = 5) _
            Or (NextX = 1 And NextY = 2) Or (NextX = 0 And NextY = 3) _
            Or (NextX = -1 And NextY = 4) Or (NextX = -2 And NextY = 5) _
            Or (NextX = -3 And NextY = 6) Or (NextX = 0 And NextY = 1) _
            Or (NextX = -1 And NextY = 2) Or (NextX = -2 And NextY = 3) _
            Or (NextX = -3 And NextY = 4) Or (NextX = -4 And NextY = 5) Then
            bond.Left = 1
        End If
        'Checks boundaries for cell for right
        If (NextX = 0 And NextY = 8) Or (NextX = 1 And NextY = 7) _
            Or (NextX = 2 And NextY = 6) Or (NextX = 3 And NextY = 5) _
            Or (NextX = -1 And NextY = 8) Or (NextX = 0 And NextY = 7) _
            Or (NextX = 1 And NextY = 6) Or (NextX = 2 And NextY = 5) _
            Or (NextX = 3 And NextY = 4) Or (NextX = 0 And NextY = 9) _
            Or (NextX = 1 And NextY = 8) Or (NextX = 2 And NextY = 7) _
            Or (NextX = 3 And NextY = 6) Or (NextX = 4 And NextY = 5) Then
            bond.Right = 1
        End If
        Return bond
    End Function

    ''' <summary>
    ''' Decides whether the hero may enter map cell X, Y. The Byte arguments are converted back to
    ''' SByte for Mp.GetMapSquare, so callers pass map coordinates (view origin plus screen cell),
    ''' not screen-relative ones.
    ''' </summary>
    Public Function WalkCell(ByVal X As Byte, ByVal Y As Byte) As Boolean
        Dim tmpsqr As Byte
        tmpsqr = Diablo.Mp.GetMapSquare(CSByte(X), CSByte(Y)).CellBg
        ' VB's And binds tighter than Or, so a cell is blocked when its CellBg is outside {1, 3,
        ' 6, 8, 9, 12, 13, 22} or it holds a monster, and 22 also depends on Facing. The set
        ' includes 8 and 9, the values ChangeCharCell treats as level exits, so the hero can step
        ' onto them.
        If tmpsqr <> 1 And tmpsqr <> 3 And tmpsqr <> 6 And tmpsqr <> 8 _
            And tmpsqr <> 9 And tmpsqr <> 12 And tmpsqr <> 13 And tmpsqr <> 22 _
            Or Diablo.Mp.GetMapSquare(CSByte(X), CSByte(Y)).HasMonster Then
            Return False
        ElseIf tmpsqr = 22 And Not (Diablo.Mn.GameVars.Facing = 6 Or Diablo.Mn.GameVars.Facing = 5 Or Diablo.Mn.GameVars.Facing = 4) Then
            Return False
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Resolves the hero's attack when CharAction is 3 or 4 and does nothing otherwise. Spell-only
    ''' mode and ranged characters launch through Ra.FireRanged from the screen-relative hero cell
    ''' toward RangedX, RangedY, passing 2 or 1 as the second argument. Melee calls Mon.HitMon on
    ''' the cell next to the hero in the Facing direction.
    ''' </summary>
    Public Sub AttackMonster()
        If CharAction = 3 Or CharAction = 4 Then
            If Diablo.SpellOnly Then
                Diablo.Ra.FireRanged("c", 2, Diablo.Mn.GameVars.CharX, Diablo.Mn.GameVars.CharY, Diablo.Mn.GameVars.RangedX, Diablo.Mn.GameVars.RangedY)
            Else
                If CharVar.IsRanged Then
                    Diablo.Ra.FireRanged("c", 1, Diablo.Mn.GameVars.CharX, Diablo.Mn.GameVars.CharY, Diablo.Mn.GameVars.RangedX, Diablo.Mn.GameVars.RangedY)
                Else
                    ' Neighbour offsets follow GetMoveDir's direction table, so facing 0 (SW) hits
                    ' (CharX - 1, CharY + 1); HitMon receives map coordinates, not screen-relative
                    ' ones.
                    Select Case Diablo.Mn.GameVars.Facing
                        Case 0
                            Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX - 1, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY + 1, -1)
                        Case 1
                            Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX - 1, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY, -1)
                        Case 2
                            Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX - 1, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY - 1, -1)
                        Case 3
                            Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY - 1, -1)
                        Case 4
                            Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX + 1, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY - 1, -1)
                        Case 5
                            Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX + 1, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY, -1)
                        Case 6
                            Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX + 1, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY + 1, -1)
                        Case 7
                            Diablo.Mon.HitMon(Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX, Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY + 1, -1)
                    End Select

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Sets starting stats for class letter w, r or s, with base and current values equal and HP
    ''' and mana full. At level 1 these match what CalcHPMana would compute. An unknown letter
    ''' leaves the stats unchanged but still sizes the inventory and calls It.DefaultCharItemList.
    ''' </summary>
    Public Sub NewGame(ByVal CharType As String)
        If CharType = "w" Then
            CharVar.CharArmPrefix = "l"
            CharVar.CharWeapPrefix = "d"
            CharVar.IsRanged = False
            CharVar.Level = 1
            CharVar.BaseStr = 30
            CharVar.CurrStr = 30
            CharVar.BaseMag = 10
            CharVar.CurrMag = 10
            CharVar.BaseDex = 20
            CharVar.CurrDex = 20
            CharVar.BaseVit = 25
            CharVar.CurrVit = 25
            CharVar.MaxHP = 70
            CharVar.CurrHP = 70
            CharVar.BaseHP = 70
            CharVar.MaxMana = 10
            CharVar.CurrMana = 10
            CharVar.BaseMana = 10
            CharVar.ResMagic = 0
            CharVar.ResFire = 0
            CharVar.ResLgtning = 0
        ElseIf CharType = "r" Then
            CharVar.CharArmPrefix = "l"
            CharVar.CharWeapPrefix = "b"
            ' The rogue is the only class that starts ranged, so AttackMonster fires projectiles
            ' for it and CalcDam takes its ranged branch.
            CharVar.IsRanged = True
            CharVar.Level = 1
            CharVar.BaseStr = 20
            CharVar.CurrStr = 20
            CharVar.BaseMag = 15
            CharVar.CurrMag = 15
            CharVar.BaseDex = 30
            CharVar.CurrDex = 30
            CharVar.BaseVit = 20
            CharVar.CurrVit = 20
            CharVar.MaxHP = 45
            CharVar.CurrHP = 45
            CharVar.BaseHP = 45
            CharVar.MaxMana = 22
            CharVar.CurrMana = 22
            CharVar.BaseMana = 22
            CharVar.ResMagic = 0
            CharVar.ResFire = 0
            CharVar.ResLgtning = 0
        ElseIf CharType = "s" Then
            CharVar.CharArmPrefix = "l"
            CharVar.CharWeapPrefix = "t"
            CharVar.IsRanged = False
            CharVar.Level = 1
            CharVar.BaseStr = 15
            CharVar.CurrStr = 15
            CharVar.BaseMag = 35
            CharVar.CurrMag = 35
            CharVar.BaseDex = 15
            CharVar.CurrDex = 15
            CharVar.BaseVit = 20
            CharVar.CurrVit = 20
            CharVar.MaxHP = 30
            CharVar.CurrHP = 30
            CharVar.BaseHP = 30
            CharVar.MaxMana = 70
            CharVar.CurrMana = 70
            CharVar.BaseMana = 70
            CharVar.ResMagic = 0
            CharVar.ResFire = 0
            CharVar.ResLgtning = 0
        End If
        ' Sizes the inventory grid to 10 columns by 4 rows, the shape LoadChar and SaveChar read
        ' and write.
        ReDim Preserve CharVar.InvCells(9, 3)
        Diablo.It.DefaultCharItemList(CharType)
    End Sub
    ''' <summary>
    ''' Fills per-class fields that SaveChar never writes (sprite folder, sound prefix, walk speed
    ''' and CharPrefix, which CalcDam and CalcHPMana branch on), then rebuilds derived stats. It is
    ''' therefore needed after LoadChar as well as after NewGame.
    ''' </summary>
    Public Sub LoadDefaults(ByVal CharType As String)
        ReDim Preserve CharVar.InvCells(9, 3)
        If CharType = "w" Then
            CharVar.CharPrefix = "w"
            CharVar.FolderPrefix = "WarriorGIF"
            CharVar.CharWalkSpeed = 50
            ' The weapon letter passed to Gm.GetAttFrames is the same letter NewGame stores as
            ' CharWeapPrefix for that class.
            Diablo.Gm.GetAttFrames("d")
            CharVar.SoundPrefix = "Warrior"
        ElseIf CharType = "r" Then
            CharVar.CharPrefix = "r"
            CharVar.FolderPrefix = "RogueGIF"
            CharVar.CharWalkSpeed = 50
            Diablo.Gm.GetAttFrames("b")
            CharVar.SoundPrefix = "Rogue"
        ElseIf CharType = "s" Then
            CharVar.CharPrefix = "s"
            CharVar.FolderPrefix = "SorcererGIF"
            CharVar.CharWalkSpeed = 50
            Diablo.Gm.GetAttFrames("t")
            CharVar.SoundPrefix = "Sorcerer"
        End If
        ' CalcStats comes first because CalcAC reads CurrDex and CalcDam reads CurrStr and
        ' CurrDex, which CalcStats rebuilds.
        CalcStats()
        CalcAC()
        CalcDam()
    End Sub
    ''' <summary>
    ''' AC is CurrDex / 5, rounded by CShort, plus item AC and percentage bonuses from all seven
    ''' equipped slots; CurrDex 22 gives 4.4, stored as 4. Unlike CalcStats and CalcDam, this has no
    ''' early exit, so each slot's flat item AC is always added.
    ''' </summary>
    Public Sub CalcAC()
        CharVar.AC = CShort(CharVar.CurrDex / 5)
        UpdateAC(CharVar.ItHead)
        UpdateAC(CharVar.ItNeck)
        UpdateAC(CharVar.ItBody)
        UpdateAC(CharVar.ItHand1)
        UpdateAC(CharVar.ItHand2)
        UpdateAC(CharVar.ItRing1)
        UpdateAC(CharVar.ItRing2)
    End Sub
    Public Sub UpdateAC(ByVal ItemNo As Short)
        ' Flat AC comes first and the percentage then scales the running total, so slot order
        ' matters: AC 10 with an item giving 5 and 20 percent becomes 15, then 18.
        CharVar.AC += Diablo.It.ItemList(ItemNo).AC
        If Diablo.It.ItemList(ItemNo).Affects <> "" Then
            Dim Aff As Items.ItemAffects = Diablo.It.FindItAffects(ItemNo)
            ' PercentAC / 100 is a Double, and CShort rounds the scaled total back to a whole
            ' number.
            CharVar.AC = CShort(CharVar.AC + (CharVar.AC * (Aff.PercentAC / 100)))
        End If
    End Sub
    ''' <summary>
    ''' Starts from the ItHand1 weapon's damage range and adds a strength bonus scaled by level. The
    ''' divisor is 100 for melee warriors and sorcerers, and 200 for rogues, who also add dexterity,
    ''' and for every ranged case.
    ''' </summary>
    Public Sub CalcDam()
        CharVar.MinDam = Diablo.It.ItemList(CharVar.ItHand1).MinDam
        CharVar.MaxDam = Diablo.It.ItemList(CharVar.ItHand1).MaxDam
        If CharVar.IsRanged = False Then
            If CharVar.CharPrefix = "w" Then
                ' CShort(...) / 100 yields a Double, so the sum is rounded once at the end. A
                ' warrior with CurrStr 30 at level 1 adds 0.3, which rounds away; at level 5 with
                ' 40 strength, it adds 2.
                CharVar.MinDam = CShort(CharVar.MinDam + CShort(CharVar.CurrStr * CharVar.Level) / 100)
                CharVar.MaxDam = CShort(CharVar.MaxDam + CShort(CharVar.CurrStr * CharVar.Level) / 100)
            ElseIf CharVar.CharPrefix = "r" Then
                CharVar.MinDam = CShort(CharVar.MinDam + CShort(CShort(CharVar.CurrStr + CharVar.CurrDex) * CharVar.Level) / 200)
                CharVar.MaxDam = CShort(CharVar.MaxDam + CShort(CShort(CharVar.CurrStr + CharVar.CurrDex) * CharVar.Level) / 200)
            ElseIf CharVar.CharPrefix = "s" Then
                CharVar.MinDam = CShort(CharVar.MinDam + CShort(CharVar.CurrStr * CharVar.Level) / 100)
                CharVar.MaxDam = CShort(CharVar.MaxDam + CShort(CharVar.CurrStr * CharVar.Level) / 100)
            End If
        Else
            If CharVar.CharPrefix = "w" Then
                ' In the ranged branch the warrior and sorcerer bonus is half the melee one, while
                ' the rogue formula is identical in both branches.
                CharVar.MinDam = CShort(CharVar.MinDam + CShort(CharVar.CurrStr * CharVar.Level) / 200)
                CharVar.MaxDam = CShort(CharVar.MaxDam + CShort(CharVar.CurrStr * CharVar.Level) / 200)
            ElseIf CharVar.CharPrefix = "r" Then
                CharVar.MinDam = CShort(CharVar.MinDam + CShort(CShort(CharVar.CurrStr + CharVar.CurrDex) * CharVar.Level) / 200)
                CharVar.MaxDam = CShort(CharVar.MaxDam + CShort(CShort(CharVar.CurrStr + CharVar.CurrDex) * CharVar.Level) / 200)
            ElseIf CharVar.CharPrefix = "s" Then
                CharVar.MinDam = CShort(CharVar.MinDam + CShort(CharVar.CurrStr * CharVar.Level) / 200)
                CharVar.MaxDam = CShort(CharVar.MaxDam + CShort(CharVar.CurrStr * CharVar.Level) / 200)
            End If
        End If
        ' An ItemAff list holding a single entry whose ItemListLocation is 0 makes this skip every
        ' affix lookup; CalcStats applies the same test.
        If Diablo.It.ItemAff.Length = 1 And Diablo.It.ItemAff(0).ItemListLocation = 0 Then Exit Sub
        UpdateDam(CharVar.ItHead)
        UpdateDam(CharVar.ItNeck)
        UpdateDam(CharVar.ItBody)
        UpdateDam(CharVar.ItHand1)
        UpdateDam(CharVar.ItHand2)
        UpdateDam(CharVar.ItRing1)
        UpdateDam(CharVar.ItRing2)
    End Sub
    ''' <summary>
    ''' Adds the item's flat IncDamage, then scales the running totals by PercentDamage; min 4 with
    ''' IncDamage 2 and 50 percent gives 6, then 9.
    ''' </summary>
    Public Sub UpdateDam(ByVal ItemNo As Short)
        If Diablo.It.ItemList(ItemNo).Affects <> "" Then
            Dim Aff As Items.ItemAffects = Diablo.It.FindItAffects(ItemNo)
            CharVar.MinDam = CShort(CharVar.MinDam + Aff.IncDamage)
            CharVar.MaxDam = CShort(CharVar.MaxDam + Aff.IncDamage)
            CharVar.MinDam = CShort(CharVar.MinDam + (CharVar.MinDam * (Aff.PercentDamage / 100)))
            CharVar.MaxDam = CShort(CharVar.MaxDam + (CharVar.MaxDam * (Aff.PercentDamage / 100)))
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds current stats, maximum HP and mana, and resistances from the base values plus item
    ''' affixes. Resetting first means repeated calls give the same result instead of stacking
    ''' bonuses. CurrHP and CurrMana are neither touched nor clamped here.
    ''' </summary>
    Public Sub CalcStats()
        CharVar.CurrStr = CharVar.BaseStr
        CharVar.CurrMag = CharVar.BaseMag
        CharVar.CurrDex = CharVar.BaseDex
        CharVar.CurrVit = CharVar.BaseVit
        CharVar.MaxHP = CharVar.BaseHP
        CharVar.MaxMana = CharVar.BaseMana
        CharVar.ResFire = 0
        CharVar.ResLgtning = 0
        CharVar.ResMagic = 0
        If Diablo.It.ItemAff.Length = 1 And Diablo.It.ItemAff(0).ItemListLocation = 0 Then Exit Sub
        UpdateStats(CharVar.ItHead)
        UpdateStats(CharVar.ItNeck)
        UpdateStats(CharVar.ItBody)
        UpdateStats(CharVar.ItHand1)
        UpdateStats(CharVar.ItHand2)
        UpdateStats(CharVar.ItRing1)
        UpdateStats(CharVar.ItRing2)
    End Sub

    ''' <summary>
    ''' Recomputes BaseHP and BaseMana from vitality, magic and level with a per-class formula, then
    ''' copies them to MaxHP and MaxMana, dropping item life and mana until CalcStats adds them
    ''' back. With NewGame's level 1 stats it reproduces the starting values; a warrior gets 2 * 25
    ''' + 2 * 1 + 18 = 70 HP.
    ''' </summary>
    Public Sub CalcHPMana()
        If CharVar.CharPrefix = "w" Then
            CharVar.BaseHP = CShort(2 * CharVar.CurrVit + 2 * CharVar.Level + 18)
            ' Warrior mana: CurrMag 10 at level 1 gives 10 + 1 - 1 = 10.
            CharVar.BaseMana = CShort(1 * CharVar.CurrMag + 1 * CharVar.Level - 1)
        ElseIf CharVar.CharPrefix = "r" Then
            ' The rogue counts base vitality once and the item-granted part (CurrVit - BaseVit) at
            ' 1.5 times; CShort rounds the Double result.
            CharVar.BaseHP = CShort(1 * CharVar.BaseVit + 1.5 * (CharVar.CurrVit - CharVar.BaseVit) + 2 * CharVar.Level + 23)
            CharVar.BaseMana = CShort(1 * CharVar.BaseMag + 1.5 * (CharVar.CurrMag - CharVar.BaseMag) + 2 * CharVar.Level + 5)
        ElseIf CharVar.CharPrefix = "s" Then
            CharVar.BaseHP = CShort(1 * CharVar.CurrVit + 1 * CharVar.Level + 9)
            CharVar.BaseMana = CShort(2 * CharVar.CurrMag + 2 * CharVar.Level - 2)
        End If
        CharVar.MaxHP = CharVar.BaseHP
        CharVar.MaxMana = CharVar.BaseMana
    End Sub

    Public Sub UpdateStats(ByVal ItemNo As Short)
        If Diablo.It.ItemList(ItemNo).Affects <> "" Then
            Dim Aff As Items.ItemAffects = Diablo.It.FindItAffects(ItemNo)
            CharVar.CurrStr = CShort(CharVar.CurrStr + Aff.IncStr)
            CharVar.CurrMag = CShort(CharVar.CurrMag + Aff.IncMag)
            CharVar.CurrDex = CShort(CharVar.CurrDex + Aff.IncDex)
            CharVar.CurrVit = CShort(CharVar.CurrVit + Aff.IncVit)
            CharVar.MaxHP = CShort(CharVar.MaxHP + Aff.IncLife)
            CharVar.MaxMana = CShort(CharVar.MaxMana + Aff.IncMana)
            ' Resistances are summed as Short and then converted to Byte, so each total has to
            ' stay within 0 to 255.
            CharVar.ResFire = CByte(CShort(CharVar.ResFire + Aff.FireRes))
            CharVar.ResLgtning = CByte(CShort(CharVar.ResLgtning + Aff.LightningRes))
            CharVar.ResMagic = CByte(CShort(CharVar.ResMagic + Aff.MagicRes))
        End If
    End Sub
    ''' <summary>
    ''' Adds experience and raises the level at most once per call. Thresholds from NextLevelXP are
    ''' cumulative, so XP is never reduced; at level 1 with 1900 XP, adding 150 gives 2050, which
    ''' reaches 2000 and raises the level to 2.
    ''' </summary>
    Public Sub AddXP(ByVal XP As Short)
        ' Negative XP is treated as zero.
        If XP < 0 Then XP = 0
        Dim ReqXP As Long = NextLevelXP()
        ' NextLevelXP returns 0 outside levels 1 to 50, so XP stops growing there.
        If ReqXP = 0 Then Exit Sub
        CharVar.XP = CharVar.XP + XP
        If CharVar.XP >= ReqXP Then
            ' CByte keeps both the points and the level within 0 to 255.
            CharVar.DisbPoints = CByte(CharVar.DisbPoints + 5)
            CharVar.Level = CByte(CharVar.Level + 1)
            Diablo.Mn.SoundPlay("titlslct.wav")
            ' CalcHPMana runs before the copies below so they use the new level's values.
            ' CalcStats then rebuilds MaxHP and MaxMana from those bases plus item bonuses, so
            ' CurrHP and CurrMana end at the base values, without item life or mana.
            CalcHPMana()
            CharVar.CurrHP = CharVar.BaseHP
            CharVar.MaxHP = CharVar.BaseHP
            CharVar.CurrMana = CharVar.BaseMana
            CharVar.MaxMana = CharVar.BaseMana
            CalcStats()
            CalcAC()
            CalcDam()
            Diablo.Mn.DrawMainBottom(True)
        End If
    End Sub
    ''' <summary>
    ''' Returns the total XP needed to leave the current level. Levels 1 to 50 are listed, and any
    ''' other level gives 0, which AddXP treats as the cap.
    ''' </summary>
    Public Function NextLevelXP() As Long
        If CharVar.Level = 1 Then
            Return 2000L
        ElseIf CharVar.Level = 2 Then
            Return 4620L
        ElseIf CharVar.Level = 3 Then
            Return 8040L
        ElseIf CharVar.Level = 4 Then
            Return 12489L
        ElseIf CharVar.Level = 5 Then
            Return 18258L
        ElseIf CharVar.Level = 6 Then
            Return 25712L
        ElseIf CharVar.Level = 7 Then
            Return 35309L
        ElseIf CharVar.Level = 8 Then
            Return 47622L
        ElseIf CharVar.Level = 9 Then
            Return 63364L
        ElseIf CharVar.Level = 10 Then
            Return 83419L
        ElseIf CharVar.Level = 11 Then
            Return 108879L
        ElseIf CharVar.Level = 12 Then
            Return 141086L
        ElseIf CharVar.Level = 13 Then
            Return 181683L
        ElseIf CharVar.Level = 14 Then
            Return 231075L
        ElseIf CharVar.Level = 15 Then
            Return 313656L
        ElseIf CharVar.Level = 16 Then
            Return 424067L
        ElseIf CharVar.Level = 17 Then
            Return 571190L
        ElseIf CharVar.Level = 18 Then
            Return 766569L
        ElseIf CharVar.Level = 19 Then
            Return 1025154L
        ElseIf CharVar.Level = 20 Then
            Return 1366227L
        ElseIf CharVar.Level = 21 Then
            Return 1814568L
        ElseIf CharVar.Level = 22 Then
            Return 2401895L
        ElseIf CharVar.Level = 23 Then
            Return 3168651L
        ElseIf CharVar.Level = 24 Then
            Return 4166200L
        ElseIf CharVar.Level = 25 Then
            Return 5459523L
        ElseIf CharVar.Level = 26 Then
            Return 7130496L
        ElseIf CharVar.Level = 27 Then
            Return 9281874L
        ElseIf CharVar.Level = 28 Then
            Return 12042092L
        ElseIf CharVar.Level = 29 Then
            Return 15571031L
        ElseIf CharVar.Level = 30 Then
            Return 20066900L
        ElseIf CharVar.Level = 31 Then
            Return 25774405L
        ElseIf CharVar.Level = 32 Then
            Return 32994399L
        ElseIf CharVar.Level = 33 Then
            Return 42095202L
        ElseIf CharVar.Level = 34 Then
            Return 53525811L
        ElseIf CharVar.Level = 35 Then
            Return 67831218L
        ElseIf CharVar.Level = 36 Then
            Return 85670061L
        ElseIf CharVar.Level = 37 Then
            Return 107834823L
        ElseIf CharVar.Level = 38 Then
            Return 135274799L
        ElseIf CharVar.Level = 39 Then
            Return 169122009L
        ElseIf CharVar.Level = 40 Then
            Return 210720231L
        ElseIf CharVar.Level = 41 Then
            Return 261657253L
        ElseIf CharVar.Level = 42 Then
            Return 323800420L
        ElseIf CharVar.Level = 43 Then
            Return 399335440L
        ElseIf CharVar.Level = 44 Then
            Return 490808349L
        ElseIf CharVar.Level = 45 Then
            Return 601170414L
        ElseIf CharVar.Level = 46 Then
            Return 733825617L
        ElseIf CharVar.Level = 47 Then
            Return 892680222L
        ElseIf CharVar.Level = 48 Then
            Return 1082908612L
        ElseIf CharVar.Level = 49 Then
            Return 1310707109L
        ElseIf CharVar.Level = 50 Then
            Return 1583495809L
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Loads three sprite strips for the current class, armour and weapon prefixes and slices each
    ''' into per-frame images. Each strip holds its frames side by side in one row, all eight
    ''' facings in sequence, and only every FrameSkip-th frame is kept. The prefix fields,
    ''' CAttFrames and CStandFrames have to be set before this runs.
    ''' </summary>
    Public Sub LoadCharPics()
        ' Upper bounds come from frames per facing times eight facings, thinned by FrameSkip; with
        ' FrameSkip 1 and CStandFrames 10, CharStand holds slots 0 to 79.
        ReDim CharStand(CInt((CharVar.CStandFrames * 8 - 1) / Diablo.FrameSkip))
        ReDim CharWalk(CInt(64 / Diablo.FrameSkip - 1))
        ReDim CharAttack(CInt((CharVar.CAttFrames * 8 - 1) / Diablo.FrameSkip))
        Dim CharLoc As String
        Dim Pic As Image
        ' The path is the folder, then the class, armour and weapon letters, so a new warrior with
        ' NewGame and LoadDefaults values reads from WarriorGIF\wld\.
        CharLoc = CharVar.FolderPrefix & "\" & CharVar.CharPrefix & CharVar.CharArmPrefix & CharVar.CharWeapPrefix & "\"
        GC.Collect() : GC.WaitForPendingFinalizers()
        ' The attack strip at.png is cut into 64 by 64 cells, scaled by ResType.
        Pic = Diablo.Dr.DiabGetImage(CharLoc & "at.png")
        Dim t As Byte
        ' t is a Byte, so CAttFrames * 8 - 1 must not exceed 255. Frame t starts at x = t * 64 *
        ' ResType and lands in slot t / FrameSkip.
        For t = CByte(0) To CByte(CharVar.CAttFrames * 8 - 1) Step Diablo.FrameSkip
            CharAttack(CInt(t / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(t * (64 * Diablo.ResType)), 0, CShort(64 * Diablo.ResType), CShort(64 * Diablo.ResType))
        Next
        ' Each strip is disposed once sliced, and the forced collections between strips reclaim
        ' memory before the next strip loads.
        Pic.Dispose()
        Pic = Nothing
        GC.Collect() : GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(40)
        Pic = Diablo.Dr.DiabGetImage(CharLoc & "aw.png")
        ' The walk strip aw.png holds 8 frames for each of 8 facings in 48 by 48 cells, scaled by
        ' ResType.
        For t = CByte(0) To CByte(63) Step Diablo.FrameSkip
            CharWalk(CInt(t / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(t * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next
        Pic.Dispose()
        Pic = Nothing
        Diablo.ShowProgBar(50)
        ' The standing strip as.png also uses 48 by 48 cells.
        Pic = Diablo.Dr.DiabGetImage(CharLoc & "as.png")
        For t = CByte(0) To CByte(CharVar.CStandFrames * 8 - 1) Step Diablo.FrameSkip
            CharStand(CInt(t / Diablo.FrameSkip)) = Diablo.Dr.GetPicSection(Pic, CShort(t * (48 * Diablo.ResType)), 0, CShort(48 * Diablo.ResType), CShort(48 * Diablo.ResType))
        Next
        Pic.Dispose()
        Pic = Nothing
        GC.Collect() : GC.WaitForPendingFinalizers()
    End Sub
    ''' <summary>
    ''' Reads Char.dia from MainLoc: one comma-separated line of character fields in the order
    ''' SaveChar writes them, then four lines of ten inventory values each. Fields absent from the
    ''' file (sprite folder, sound prefix, walk speed) are left for LoadDefaults. The reader is
    ''' opened before the Try, and Finally closes it if parsing throws, though the exception still
    ''' propagates.
    ''' </summary>
    Public Sub LoadChar()
        Dim tmpx, tmpy As Short
        Dim x As Byte
        Dim LoadTextChar As New System.IO.StreamReader(Diablo.MainLoc & "Char.dia")
        Try
        Dim tmprln As String
        tmprln = LoadTextChar.ReadLine()
        ' Field cursor: InStr returns the 1-based position of the next comma, which as a 0-based
        ' Substring start is the index just after the previous comma. For "Hero,3,..." the first
        ' pass gives Substring(0, 4) = "Hero" and the next gives Substring(5, 1) = "3".
        tmpx = 0 : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        ' The name is the first field, so a comma inside the name would shift every later field.
        CharVar.CharName = tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1)
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.Level = CByte(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.XP = CLng(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.BaseStr = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.CurrStr = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.BaseMag = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.CurrMag = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.BaseDex = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.CurrDex = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.BaseVit = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.CurrVit = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.DisbPoints = CByte(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.CurrHP = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.MaxHP = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.BaseHP = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.CurrMana = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.MaxMana = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.BaseMana = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.AC = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ToHit = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.MinDam = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.MaxDam = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ResMagic = CByte(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ResFire = CByte(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ResLgtning = CByte(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ItHead = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ItNeck = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ItBody = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ItRing1 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ItRing2 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ItHand1 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.ItHand2 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        ' The three prefix letters read here pick the sprite folder in LoadCharPics.
        CharVar.CharPrefix = tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1)
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.CharArmPrefix = tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1)
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.CharWeapPrefix = tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1)
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.CAttFrames = CByte(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.CStandFrames = CByte(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        ' SaveChar writes CStr of a Boolean, so the Else branch parses that text with CBool; "0"
        ' and "1" are also accepted.
        If tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1) = "0" Then
            CharVar.IsRanged = False
        ElseIf tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1) = "1" Then
            CharVar.IsRanged = True
        Else
            CharVar.IsRanged = CBool(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        End If
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.Quick1 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.Quick2 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.Quick3 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.Quick4 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.Quick5 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.Quick6 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
        CharVar.Quick7 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
        ' The last field runs to the end of the line, so it is cut by length instead of at a
        ' comma.
        tmpx = tmpy : tmpy = Len(tmprln) : CharVar.Quick8 = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx)))
        ' A plain ReDim replaces the grid, since every cell is read below.
        ReDim CharVar.InvCells(9, 3)
        ' Row x of the grid comes from line x, and the first index is the column, 0 to 9.
        For x = CByte(0) To CByte(3)
            tmprln = LoadTextChar.ReadLine()
            tmpx = 0 : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
            CharVar.InvCells(0, x) = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
            tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
            CharVar.InvCells(1, x) = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
            tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
            CharVar.InvCells(2, x) = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
            tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
            CharVar.InvCells(3, x) = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
            tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
            CharVar.InvCells(4, x) = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
            tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
            CharVar.InvCells(5, x) = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
            tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
            CharVar.InvCells(6, x) = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
            tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
            CharVar.InvCells(7, x) = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
            tmpx = tmpy : tmpy = InStr(tmpx + 1, tmprln, ",", CompareMethod.Binary)
            CharVar.InvCells(8, x) = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx) - 1))
            tmpx = tmpy : tmpy = Len(tmprln) : CharVar.InvCells(9, x) = CShort(tmprln.Substring(tmpx, CShort(tmpy - tmpx)))
        Next
        Finally
            LoadTextChar.Close()
        End Try
    End Sub
    ''' <summary>
    ''' Overwrites Char.dia in MainLoc in the layout LoadChar parses; a field added here has to be
    ''' read at the same position there.
    ''' </summary>
    Public Sub SaveChar()
        Dim tmprln As String
        Dim x, y As Byte
        ' False opens the file for overwriting rather than appending.
        Dim SaveTextChar As New System.IO.StreamWriter(Diablo.MainLoc & "Char.dia", False)
        tmprln = CharVar.CharName & ","
        tmprln = tmprln & CStr(CharVar.Level) & ","
        tmprln = tmprln & CStr(CharVar.XP) & ","
        tmprln = tmprln & CStr(CharVar.BaseStr) & ","
        tmprln = tmprln & CStr(CharVar.CurrStr) & ","
        tmprln = tmprln & CStr(CharVar.BaseMag) & ","
        tmprln = tmprln & CStr(CharVar.CurrMag) & ","
        tmprln = tmprln & CStr(CharVar.BaseDex) & ","
        tmprln = tmprln & CStr(CharVar.CurrDex) & ","
        tmprln = tmprln & CStr(CharVar.BaseVit) & ","
        tmprln = tmprln & CStr(CharVar.CurrVit) & ","
        tmprln = tmprln & CStr(CharVar.DisbPoints) & ","
        tmprln = tmprln & CStr(CharVar.CurrHP) & ","
        tmprln = tmprln & CStr(CharVar.MaxHP) & ","
        tmprln = tmprln & CStr(CharVar.BaseHP) & ","
        tmprln = tmprln & CStr(CharVar.CurrMana) & ","
        tmprln = tmprln & CStr(CharVar.MaxMana) & ","
        tmprln = tmprln & CStr(CharVar.BaseMana) & ","
        tmprln = tmprln & CStr(CharVar.AC) & ","
        tmprln = tmprln & CStr(CharVar.ToHit) & ","
        tmprln = tmprln & CStr(CharVar.MinDam) & ","
        tmprln = tmprln & CStr(CharVar.MaxDam) & ","
        tmprln = tmprln & CStr(CharVar.ResMagic) & ","
        tmprln = tmprln & CStr(CharVar.ResFire) & ","
        tmprln = tmprln & CStr(CharVar.ResLgtning) & ","
        tmprln = tmprln & CStr(CharVar.ItHead) & ","
        tmprln = tmprln & CStr(CharVar.ItNeck) & ","
        tmprln = tmprln & CStr(CharVar.ItBody) & ","
        tmprln = tmprln & CStr(CharVar.ItRing1) & ","
        tmprln = tmprln & CStr(CharVar.ItRing2) & ","
        tmprln = tmprln & CStr(CharVar.ItHand1) & ","
        tmprln = tmprln & CStr(CharVar.ItHand2) & ","
        tmprln = tmprln & CharVar.CharPrefix & ","
        tmprln = tmprln & CharVar.CharArmPrefix & ","
        tmprln = tmprln & CharVar.CharWeapPrefix & ","
        tmprln = tmprln & CStr(CharVar.CAttFrames) & ","
        tmprln = tmprln & CStr(CharVar.CStandFrames) & ","
        ' CStr of a Boolean writes its text form, which LoadChar's CBool branch reads back.
        tmprln = tmprln & CStr(CharVar.IsRanged) & ","
        tmprln = tmprln & CStr(CharVar.Quick1) & ","
        tmprln = tmprln & CStr(CharVar.Quick2) & ","
        tmprln = tmprln & CStr(CharVar.Quick3) & ","
        tmprln = tmprln & CStr(CharVar.Quick4) & ","
        tmprln = tmprln & CStr(CharVar.Quick5) & ","
        tmprln = tmprln & CStr(CharVar.Quick6) & ","
        tmprln = tmprln & CStr(CharVar.Quick7) & ","
        tmprln = tmprln & CStr(CharVar.Quick8)
        ' Line endings are written explicitly as CR LF.
        SaveTextChar.Write(tmprln) : SaveTextChar.Write(Chr(13) & Chr(10))
        tmprln = ""
        For x = CByte(0) To CByte(3)
            For y = CByte(0) To CByte(9)
                ' Columns 0 to 9 of row x go on one line, matching the loop in LoadChar.
                tmprln = tmprln & CStr(CharVar.InvCells(y, x)) & ","
            Next
            SaveTextChar.Write(tmprln & Chr(13) & Chr(10)) : tmprln = ""
        Next
        SaveTextChar.Close()
    End Sub
    ''' <summary>
    ''' Holds the hero's state. Base fields are values before items, and Curr and Max fields are
    ''' values after CalcStats adds affixes. The It fields are indices into It.ItemList, one per
    ''' equipped slot.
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
        ''' <summary>
        ''' Raised by 5 on each level-up in AddXP.
        ''' </summary>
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
        Dim ResMagic As Byte
        Dim ResFire As Byte
        Dim ResLgtning As Byte
        Dim ItHead As Short
        Dim ItNeck As Short
        Dim ItBody As Short
        Dim ItRing1 As Short
        Dim ItRing2 As Short
        Dim ItHand1 As Short
        Dim ItHand2 As Short
        Dim Quick1 As Short
        Dim Quick2 As Short
        Dim Quick3 As Short
        Dim Quick4 As Short
        Dim Quick5 As Short
        Dim Quick6 As Short
        Dim Quick7 As Short
        Dim Quick8 As Short
        Dim InvCells(,) As Short ' this array can hold our inventory
        Dim FolderPrefix As String
        Dim SoundPrefix As String
        Dim CharPrefix As String
        Dim CharArmPrefix As String
        Dim CharWeapPrefix As String
        Dim CharWalkSpeed As Byte
        Dim CharAttSpeed As Byte
        ''' <summary>
        ''' Frames per facing for the attack and standing strips; LoadCharPics sizes its arrays from
        ''' these and DrawChar sizes its index runs from them.
        ''' </summary>
        Dim CAttFrames As Byte
        Dim CStandFrames As Byte
        Dim CharHit As Sound
        Dim IsRanged As Boolean
    End Structure
    ''' <summary>
    ''' Edge flags set by GetBoundary, each 0 or 1.
    ''' </summary>
    Public Structure ScrBoundary
        Dim Top As Short
        Dim Bottom As Short
        Dim Left As Short
        Dim Right As Short
    End Structure
End Class
