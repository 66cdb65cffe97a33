' Holds one 32 by 32 town or dungeon level in MapList, stores it as a text file with one
' comma-separated line per cell, and paints the visible part of it onto the MainTop bitmap.
' Load_Map fills each cell from the file. It then derives each cell's PicNo, from the hard-coded
' town layout or from the CellBg codes of the cell and its neighbours, and loads the tile and
' object pictures that PicNo and HasObject index into. DrawMapBackGround visits screen positions
' in a fixed back-to-front order, and DrawMapBackgroundCell turns each position into one or two
' map squares relative to ScrLhsX and ScrTopY. Doors, treasure drops, side plate frames and redraw
' bounds change cells or MainTop after loading, and SaveMap writes the cells back in the order
' Load_Map reads them.
Imports System.IO

Public Class Map
    ''' <summary>
    ''' Highest index on both map axes, so MapList covers 0..31 by 0..31, which is 32 by 32 cells.
    ''' It is declared above MapList because VB runs field initializers in declaration order;
    ''' declared below, MapList would be sized while MapLen is still 0.
    ''' </summary>
    Private MapLen As Byte = 31
    ''' <summary>
    ''' Tile pictures indexed by the numbers in a cell's PicNo. Load_Map resizes it to 0..93 for the
    ''' town and to 0..34 for levels up to 4, then fills it from disk.
    ''' </summary>
    Private PicSquares(34) As Image
    ''' <summary>
    ''' Object pictures Obj000 to Obj014. HasObject is a 1-based index into this array, so HasObject
    ''' 3 draws PicObjs(2).
    ''' </summary>
    Private PicObjs(14) As Image
    ''' <summary>
    ''' Locations of cells whose CellBg is 11, collected by Load_Map and advanced by
    ''' UpdateContainer. When the map has none, it holds a single entry with x = -1 that marks the
    ''' list as empty.
    ''' </summary>
    Private SarcObj() As Main.CellLoc
    ''' <summary>
    ''' Bitmap the map is painted onto. Load_Map creates it at 320 by 175 when ResType is 1 and at
    ''' 640 by 352 otherwise, and UpdateRedrawBounds clamps to its size.
    ''' </summary>
    Public MainTop As Image
    ''' <summary>
    ''' Cells are indexed (X, Y); Load_Map and SaveMap walk the array with Y in the outer loop.
    ''' </summary>
    Public MapList(MapLen, MapLen) As MapCell

    'Variable used to determine redraw area of the map
    Public RDBounds As RedrawBounds

    'Struct to store a cell backgound
    Public Structure MapCell
        ''' <summary>
        ''' Level code read from the map file. GetMapBackGroundString turns it and the neighbours'
        ''' codes into PicNo, and Load_Map records cells with 8, 9 and 11 while reading.
        ''' </summary>
        Dim CellBg As Byte
        ''' <summary>
        ''' Item on the cell, 0 for none. Nonzero values are drawn through FindGrPic, and
        ''' AddTreasure only places into cells holding 0.
        ''' </summary>
        Dim Treasure As Short
        ''' <summary>
        ''' Written as True or False by SaveMap; ResetMapHasMon clears it in a block around the
        ''' screen.
        ''' </summary>
        Dim HasMonster As Boolean
        ''' <summary>
        ''' Fourth field of each map file line, read and written as a number.
        ''' </summary>
        Dim HasCorpse As Short
        ''' <summary>
        ''' 0 for no object, otherwise a 1-based index into PicObjs. Values 13 to 15 are the side
        ''' plate steps that UpdateContainer advances and that GetObjOffset aligns to the right.
        ''' </summary>
        Dim HasObject As Short
        ''' <summary>
        ''' Comma-separated list of PicSquares indices, such as "1,3". A single index is drawn
        ''' directly, and a list is merged into one image by GetMapBackGround. PicNo is not saved;
        ''' it is rebuilt on every load.
        ''' </summary>
        Dim PicNo As String
    End Structure

    'Struct to store the redraw bounds
    Public Structure RedrawBounds
        ''' <summary>
        ''' XL and XR are the left and right edges, and YT and YB the top and bottom edges, in
        ''' MainTop pixels. DrawMapBackGround uses XR - XL and YB - YT as the width and height of
        ''' the area it passes on.
        ''' </summary>
        Dim XL As Integer
        Dim XR As Integer
        Dim YT As Integer
        Dim YB As Integer
    End Structure

    ''' <summary>
    ''' When Redraw is 1, repaints every screen position onto MainTop by calling
    ''' DrawMapBackgroundCell. Any other value hands MainTop and the RDBounds rectangle to the
    ''' partial image draw instead. In the full redraw the call order is the painting order, so
    ''' later calls cover earlier ones wherever tall pictures overlap.
    ''' </summary>
    Public Sub DrawMapBackGround(ByVal Redraw As Integer)
        If Redraw = 1 Then
            Dim TopGr As Graphics
            TopGr = Graphics.FromImage(MainTop)

            ' Positions with DrX and DrY from 0 to 5 are visited diagonal by diagonal, with DrY -
            ' DrX rising from -5 at (5,0) to 5 at (0,5), so each square is painted after those
            ' behind it. Reordering these calls changes which overlapping picture ends up on top.
            DrawMapBackgroundCell(TopGr, 5, 0)
            DrawMapBackgroundCell(TopGr, 4, 0)
            DrawMapBackgroundCell(TopGr, 5, 1)
            DrawMapBackgroundCell(TopGr, 3, 0)
            DrawMapBackgroundCell(TopGr, 4, 1)
            DrawMapBackgroundCell(TopGr, 5, 2)
            DrawMapBackgroundCell(TopGr, 2, 0)
            DrawMapBackgroundCell(TopGr, 3, 1)
            DrawMapBackgroundCell(TopGr, 4, 2)
            DrawMapBackgroundCell(TopGr, 5, 3)
            DrawMapBackgroundCell(TopGr, 1, 0)
            DrawMapBackgroundCell(TopGr, 2, 1)
            DrawMapBackgroundCell(TopGr, 3, 2)
            DrawMapBackgroundCell(TopGr, 4, 3)
            DrawMapBackgroundCell(TopGr, 5, 4)
            DrawMapBackgroundCell(TopGr, 0, 0)
            DrawMapBackgroundCell(TopGr, 1, 1)
            DrawMapBackgroundCell(TopGr, 2, 2)
            DrawMapBackgroundCell(TopGr, 3, 3)
            DrawMapBackgroundCell(TopGr, 4, 4)
            DrawMapBackgroundCell(TopGr, 5, 5)
            DrawMapBackgroundCell(TopGr, 0, 1)
            DrawMapBackgroundCell(TopGr, 1, 2)
            DrawMapBackgroundCell(TopGr, 2, 3)
            DrawMapBackgroundCell(TopGr, 3, 4)
            DrawMapBackgroundCell(TopGr, 4, 5)
            DrawMapBackgroundCell(TopGr, 0, 2)
            DrawMapBackgroundCell(TopGr, 1, 3)
            DrawMapBackgroundCell(TopGr, 2, 4)
            DrawMapBackgroundCell(TopGr, 3, 5)
            DrawMapBackgroundCell(TopGr, 0, 3)
            DrawMapBackgroundCell(TopGr, 1, 4)
            DrawMapBackgroundCell(TopGr, 2, 5)
            DrawMapBackgroundCell(TopGr, 0, 4)
            DrawMapBackgroundCell(TopGr, 1, 5)
            DrawMapBackgroundCell(TopGr, 0, 5)

            ' Rows 6 and 7 come last and skip DrX 0. Like every position with both coordinates
            ' nonzero, each of these calls paints two map squares.
            DrawMapBackgroundCell(TopGr, 1, 6)
            DrawMapBackgroundCell(TopGr, 2, 6)
            DrawMapBackgroundCell(TopGr, 3, 6)
            DrawMapBackgroundCell(TopGr, 4, 6)
            DrawMapBackgroundCell(TopGr, 5, 6)
            DrawMapBackgroundCell(TopGr, 1, 7)
            DrawMapBackgroundCell(TopGr, 2, 7)
            DrawMapBackgroundCell(TopGr, 3, 7)
            DrawMapBackgroundCell(TopGr, 4, 7)
            DrawMapBackgroundCell(TopGr, 5, 7)

            ' The Graphics object wraps MainTop and is released once every cell is painted.
            ' MainTop itself stays in place for later partial redraws.
            TopGr.Dispose()
            TopGr = Nothing
        Else
            ' The RDBounds top-left is passed both as the position and as the origin of the source
            ' rectangle, whose size is XR - XL by YB - YT.
            Diablo.Dr.DiabDrawImagePart(MainTop, RDBounds.XL, RDBounds.YT, New Rectangle(RDBounds.XL, RDBounds.YT, _
                RDBounds.XR - RDBounds.XL, RDBounds.YB - RDBounds.YT))
        End If
    End Sub

    ''' <summary>
    ''' Draws the tile, the object and the treasure of one or two map squares for screen position
    ''' (DrX, DrY). A position with either coordinate 0 maps to one square, offset half a cell up
    ''' and to the left. Any other position maps to two squares, the second half a cell right and
    ''' down of the first. The mapping is diagonal: raising DrX adds 1 to both map X and map Y, and
    ''' raising DrY subtracts 1 from map X and adds 1 to map Y.
    ''' </summary>
    Public Sub DrawMapBackgroundCell(ByVal TopGr As Graphics, ByVal DrX As Integer, ByVal DrY As Integer)
        Dim NewX, NewY As Integer
        Dim BgPic As Image
        Dim CPic As Integer
        Dim TextCPic As String

        Dim SqX As Integer
        Dim SqY As Integer

        If DrX = 0 Or DrY = 0 Then
            ' Example: position (0,2) gives NewX = -wid/2 and NewY = 1.5 * hei, and maps to square
            ' (ScrLhsX - 2, ScrTopY + 2).
            NewX = CType(DrX * Diablo.wid - Diablo.wid / 2, Integer)
            NewY = CType(DrY * Diablo.hei - Diablo.hei / 2, Integer)

            SqX = Diablo.Mn.GameVars.ScrLhsX + (DrX - DrY)
            SqY = Diablo.Mn.GameVars.ScrTopY + (DrX + DrY)

            TextCPic = GetMapSquare(SqX, SqY).PicNo
            ' A PicNo with no comma is a single PicSquares index and is drawn from the cached
            ' picture. A comma list, or an empty PicNo, goes through GetMapBackGround, which
            ' builds a new image.
            If InStr(TextCPic, ",") = 0 And TextCPic <> "" Then
                ' Y is raised by the amount the picture is taller than a cell, so tall pictures
                ' share the cell's bottom line: a picture hei + 40 high starts 40 pixels above
                ' NewY. Both coordinates are divided by ResType before drawing.
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, PicSquares(TextCPic).Width, _
                    PicSquares(TextCPic).Height), PicSquares(TextCPic), CType(NewX / Diablo.ResType, Short), _
                        CType((NewY - (PicSquares(TextCPic).Height - Diablo.hei)) / Diablo.ResType, Short))
            Else
                BgPic = GetMapBackGround(SqX, SqY)
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, BgPic.Width, BgPic.Height), BgPic, CType(NewX / _
                    Diablo.ResType, Short), CType((NewY - (BgPic.Height - Diablo.hei)) / Diablo.ResType, Short))
                ' GetMapBackGround returns a fresh image each time, so that image is disposed
                ' here. The single-index branch above draws the cached picture and must not
                ' dispose it.
                BgPic.Dispose()
                BgPic = Nothing
            End If

            ' HasObject is 1-based, hence CPic - 1. The object gets the same bottom alignment as
            ' the tile, plus the horizontal offset from GetObjOffset.
            CPic = GetMapSquare(SqX, SqY).HasObject
            If CPic <> 0 Then
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, PicObjs(CPic - 1).Width, _
                    PicObjs(CPic - 1).Height), PicObjs(CPic - 1), CType((NewX + GetObjOffset(CPic, "x")) / _
                        Diablo.ResType, Short), CType((NewY - (PicObjs(CPic - 1).Height - Diablo.hei)) / _
                            Diablo.ResType, Short))
            End If


            ' Treasure pictures are placed at NewY with no height adjustment, unlike tiles and
            ' objects.
            If Diablo.Mp.GetMapSquare(SqX, SqY).Treasure <> "0" Then
                BgPic = Diablo.It.FindGrPic(Diablo.Mp.GetMapSquare(SqX, SqY).Treasure)
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, BgPic.Width, BgPic.Height), BgPic, CType(NewX / _
                    Diablo.ResType, Short), CType((NewY) / Diablo.ResType, Short))
            End If
        Else
            'Draw background
            DrY -= 1 : DrX -= 1
            ' Example: after the decrement, position (2,3) becomes (1,2). That gives NewX = wid
            ' and NewY = 2 * hei, and the first square is (ScrLhsX - 1, ScrTopY + 4).
            NewX = DrX * Diablo.wid
            NewY = DrY * Diablo.hei
            SqX = Diablo.Mn.GameVars.ScrLhsX + (DrX - DrY)
            SqY = Diablo.Mn.GameVars.ScrTopY + (DrX + 1) + DrY
            TextCPic = GetMapSquare(SqX, SqY).PicNo
            If InStr(TextCPic, ",") = 0 And TextCPic <> "" Then
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, PicSquares(TextCPic).Width, _
                    PicSquares(TextCPic).Height), PicSquares(TextCPic), CType(NewX / Diablo.ResType, Short), _
                        CType((NewY - (PicSquares(TextCPic).Height - Diablo.hei)) / Diablo.ResType, Short))
            Else
                BgPic = GetMapBackGround(SqX, SqY)
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, BgPic.Width, BgPic.Height), BgPic, CType(NewX / _
                    Diablo.ResType, Short), CType((NewY - (BgPic.Height - Diablo.hei)) / Diablo.ResType, Short))
                BgPic.Dispose()
                BgPic = Nothing
            End If

            CPic = GetMapSquare(SqX, SqY).HasObject
            If CPic <> 0 Then
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, PicObjs(CPic - 1).Width, _
                    PicObjs(CPic - 1).Height), PicObjs(CPic - 1), CType((NewX + GetObjOffset(CPic, "x")) / _
                        Diablo.ResType, Short), CType((NewY - (PicObjs(CPic - 1).Height - Diablo.hei)) / _
                            Diablo.ResType, Short))
            End If

            If Diablo.Mp.GetMapSquare(SqX, SqY).Treasure <> "0" Then
                BgPic = Diablo.It.FindGrPic(Diablo.Mp.GetMapSquare(SqX, SqY).Treasure)
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, BgPic.Width, BgPic.Height), BgPic, CType(NewX / _
                    Diablo.ResType, Short), CType(NewY / Diablo.ResType, Short))
            End If

            ' The second square sits half a cell right and down and is one step further in map Y.
            ' In the (2,3) example it is (ScrLhsX - 1, ScrTopY + 5), drawn at (1.5 * wid, 2.5 *
            ' hei). It is drawn after the first, so it covers the first where they overlap.
            NewX += Diablo.wid / 2
            NewY += Diablo.hei / 2
            SqX = Diablo.Mn.GameVars.ScrLhsX + (DrX - DrY)
            SqY = Diablo.Mn.GameVars.ScrTopY + (DrX + 2) + DrY
            TextCPic = GetMapSquare(SqX, SqY).PicNo
            If InStr(TextCPic, ",") = 0 And TextCPic <> "" Then
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, PicSquares(TextCPic).Width, _
                    PicSquares(TextCPic).Height), PicSquares(TextCPic), CType(NewX / Diablo.ResType, Short), _
                        CType((NewY - (PicSquares(TextCPic).Height - Diablo.hei)) / Diablo.ResType, Short))
            Else
                BgPic = GetMapBackGround(SqX, SqY)
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, BgPic.Width, BgPic.Height), BgPic, CType(NewX / _
                    Diablo.ResType, Short), CType((NewY - (BgPic.Height - Diablo.hei)) / Diablo.ResType, Short))
                BgPic.Dispose()
                BgPic = Nothing
            End If

            CPic = GetMapSquare(SqX, SqY).HasObject
            If CPic <> 0 Then
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, PicObjs(CPic - 1).Width, _
                    PicObjs(CPic - 1).Height), PicObjs(CPic - 1), CType((NewX + GetObjOffset(CPic, "x")) / _
                        Diablo.ResType, Short), CType((NewY - (PicObjs(CPic - 1).Height - Diablo.hei)) / _
                            Diablo.ResType, Short))
            End If

            If Diablo.Mp.GetMapSquare(SqX, SqY).Treasure <> "0" Then
                BgPic = Diablo.It.FindGrPic(Diablo.Mp.GetMapSquare(SqX, SqY).Treasure)
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, BgPic.Width, BgPic.Height), BgPic, CType(NewX / _
                    Diablo.ResType, Short), CType(NewY / Diablo.ResType, Short))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the cell at (x, y). For coordinates outside 0..MapLen it returns a blank cell whose
    ''' PicNo is "2" in the town (LevelNo 0) and "33" elsewhere, so drawing past the map edge still
    ''' finds a picture. The blank cell's HasObject is 0, so no object is drawn there. MapCell is a
    ''' structure, so changes made to the returned value do not reach MapList.
    ''' </summary>
    Public Function GetMapSquare(ByVal x As SByte, ByVal y As SByte) As MapCell
        If x < 0 Or x > MapLen Or y < 0 Or y > MapLen Then
            Dim TmpMapSquare As MapCell
            TmpMapSquare.CellBg = 0
            TmpMapSquare.Treasure = 0
            TmpMapSquare.HasMonster = False
            TmpMapSquare.HasCorpse = 0
            If Diablo.Mn.GameVars.LevelNo = 0 Then
                TmpMapSquare.PicNo = "2"
            Else
                TmpMapSquare.PicNo = "33"
            End If

            Return TmpMapSquare
        Else
            Return MapList(x, y)
        End If
    End Function

    ''' <summary>
    ''' Builds a new image for the cell's PicNo. The first listed index is cloned from PicSquares,
    ''' and each later index is drawn over it by NewPicOrOverlay. Example: for "1,3" the comma is at
    ''' 1-based position 2, so Substring(0, 1) gives "1"; the tail Substring(2, 1) then gives "3".
    ''' The caller owns the result and disposes it.
    ''' </summary>
    Public Function GetMapBackGround(ByVal DrX As Byte, ByVal DrY As Byte) As Image
        Dim TmpPicSquareCount As String
        TmpPicSquareCount = GetMapSquare(DrX, DrY).PicNo
        Dim TmpStrPos As Short = 0
        Dim LastStrPos As Short = 0
        Dim OutImg As Image
        ' A never-set or empty PicNo falls back to picture 3 in the town and 33 elsewhere.
        If String.IsNullOrEmpty(TmpPicSquareCount) Then
            If Diablo.Mn.GameVars.LevelNo = 0 Then
                OutImg = PicSquares(3).Clone
            Else
                OutImg = PicSquares(33).Clone
            End If

        Else
            ' InStr is 1-based and Substring is 0-based. The 1-based comma position therefore
            ' doubles as the 0-based start of the next number, and the length subtracts 1 to leave
            ' the comma out.
            Do While InStr(TmpStrPos + 1, TmpPicSquareCount, ",") > 0
                LastStrPos = InStr(TmpStrPos + 1, TmpPicSquareCount, ",")

                OutImg = NewPicOrOverlay(OutImg, CType(TmpPicSquareCount.Substring(TmpStrPos, (LastStrPos - TmpStrPos) - 1), Byte))

                TmpStrPos = LastStrPos
            Loop
            ' The text after the last comma, or the whole string when there is no comma, is the
            ' final picture.
            LastStrPos = Len(TmpPicSquareCount)
            OutImg = NewPicOrOverlay(OutImg, CType(TmpPicSquareCount.Substring(TmpStrPos, _
                CType(LastStrPos - TmpStrPos, Int16)), Byte))
        End If

        Return OutImg
    End Function

    ''' <summary>
    ''' Chooses the PicNo text for a non-town cell from its CellBg and the CellBg of its neighbours.
    ''' Forward and Back are X + 1 and X - 1, Down and Up are Y + 1 and Y - 1, and a neighbour
    ''' outside the map stays 0. Neighbours with codes 2, 5, 6 or 10 count as joined in the rules
    ''' for codes 2, 5, 6 and 10, and the rules for code 3 also accept 3. Codes 7 and 12 return an
    ''' empty string, which GetMapBackGround resolves with the level fallback.
    ''' </summary>
    Public Function GetMapBackGroundString(ByVal DrX As Byte, ByVal DrY As Byte) As String
        Dim TmpBack As SByte = 0
        Dim TmpForward As SByte = 0
        Dim TmpDown As SByte = 0
        Dim TmpUp As SByte = 0
        Dim TmpForwardDown As SByte = 0
        Dim TmpBackDown As SByte = 0
        Dim TmpForwardUp As SByte = 0
        Dim TmpBackUp As SByte = 0
        Dim TmpCurrent As SByte = 0

        Dim TmpPic As String = ""

        ' Each neighbour is read only when the index test against 0 and 31 passes. For coordinates
        ' outside the map, GetMapSquare would return a blank cell with CellBg 0 in any case.
        TmpCurrent = CType(GetMapSquare(DrX, DrY).CellBg, SByte)
        If DrX < 31 Then TmpForward = CType(GetMapSquare(DrX + 1, DrY).CellBg, SByte)
        If DrX > 0 Then TmpBack = CType(GetMapSquare(DrX - 1, DrY).CellBg, SByte)
        If DrY < 31 Then TmpDown = CType(GetMapSquare(DrX, DrY + 1).CellBg, SByte)
        If DrY > 0 Then TmpUp = CType(GetMapSquare(DrX, DrY - 1).CellBg, SByte)
        If DrX < 31 And DrY < 31 Then TmpForwardDown = CType(GetMapSquare(DrX + 1, DrY + 1).CellBg, SByte)
        If DrX > 0 And DrY > 0 Then TmpBackUp = CType(GetMapSquare(DrX - 1, DrY).CellBg, SByte)
        If DrX < 31 And DrY > 0 Then TmpForwardUp = CType(GetMapSquare(DrX + 1, DrY - 1).CellBg, SByte)
        If DrX > 0 And DrY < 31 Then TmpBackDown = CType(GetMapSquare(DrX - 1, DrY + 1).CellBg, SByte)

        If TmpCurrent = 0 Then
            TmpPic = "33"
        ElseIf TmpCurrent = 1 Then
            ' On levels up to 3, code 1 picks a variant when the forward, forward-up or up
            ' neighbour has code 9, tested in that order. Otherwise it gets picture 0.
            If Diablo.Mn.GameVars.LevelNo <= 3 Then
                If TmpForward = 9 Then
                    TmpPic = "21"
                ElseIf TmpForwardUp = 9 Then
                    TmpPic = "23"
                ElseIf TmpUp = 9 Then
                    TmpPic = "24"
                Else
                    TmpPic = "0"
                End If
            Else
                TmpPic = "0"
            End If
        ElseIf TmpCurrent = 2 Then
            ' Code 2 next to a code 8 cell below or above gets picture 17 or 20. Otherwise the
            ' first matching pair of joined neighbours decides: forward and back give "2", down
            ' and up give "4", forward and up give "1,3", and down and back give "2,4". Example:
            ' Forward = 5 and Back = 10 gives "2".
            If TmpDown = 8 Then
                TmpPic = "17"
            ElseIf TmpUp = 8 Then
                TmpPic = "20"
            Else
                ' This branch already excludes Back and Down equal to 4, so the next test can only
                ' succeed through a code 4 cell at back-down.
                If TmpBack <> 4 And TmpDown <> 4 Then
                    If TmpBack = 4 Or TmpDown = 4 Or TmpBackDown = 4 Then
                        TmpPic = "0"
                    ElseIf (TmpForward = 2 Or TmpForward = 5 Or TmpForward = 6 Or TmpForward = 10) And (TmpBack = 2 _
                        Or TmpBack = 5 Or TmpBack = 6 Or TmpBack = 10) Then
                        TmpPic = "2"
                    ElseIf (TmpDown = 2 Or TmpDown = 5 Or TmpDown = 6 Or TmpDown = 10) And (TmpUp = 2 Or TmpUp = _
                        5 Or TmpUp = 6 Or TmpUp = 10) Then
                        TmpPic = "4"
                    ElseIf (TmpForward = 2 Or TmpForward = 5 Or TmpForward = 6 Or TmpForward = 10) And (TmpUp = 2 Or TmpUp = _
                        5 Or TmpUp = 6 Or TmpUp = 10) Then
                        TmpPic = "1,3"
                    ElseIf (TmpDown = 2 Or TmpDown = 5 Or TmpDown = 6 Or TmpDown = 10) And (TmpBack = 2 Or TmpBack = _
                        5 Or TmpBack = 6 Or TmpBack = 10) Then
                        TmpPic = "2,4"
                    ElseIf (TmpDown = 2 Or TmpDown = 5 Or TmpDown = 6 Or TmpDown = 10) And (TmpForward = 2 Or _
                        TmpForward = 5 Or TmpForward = 6 Or TmpForward = 10) Then
                        TmpPic = "4"
                    ElseIf (TmpUp = 2 Or TmpUp = 5 Or TmpUp = 6 Or TmpUp = 10) And (TmpBack = 2 Or _
                        TmpBack = 5 Or TmpBack = 6 Or TmpBack = 10) Then
                        TmpPic = "2"
                    Else
                        TmpPic = "0"
                    End If
                Else
                    TmpPic = "0"
                End If
            End If
        ElseIf TmpCurrent = 3 Then
            ' Code 3 appends one picture per joined side in a fixed order: forward 8, back 5, down
            ' 6, up 7. For example, Forward = 2 and Up = 3 give "8,7", and a cell with no joined
            ' side gets "9".
            If TmpForward = 2 Or TmpForward = 3 Or TmpForward = 5 Or TmpForward = 6 Or TmpForward = 10 Then
                TmpPic = "8"
            End If
            If TmpBack = 2 Or TmpBack = 3 Or TmpBack = 5 Or TmpBack = 6 Or TmpBack = 10 Then
                If TmpPic = "" Then
                    TmpPic = "5"
                Else
                    TmpPic &= ",5"
                End If
            End If
            If TmpDown = 2 Or TmpDown = 3 Or TmpDown = 5 Or TmpDown = 6 Or TmpDown = 10 Then
                If TmpPic = "" Then
                    TmpPic = "6"
                Else
                    TmpPic &= ",6"
                End If
            End If
            If TmpUp = 2 Or TmpUp = 3 Or TmpUp = 5 Or TmpUp = 6 Or TmpUp = 10 Then
                If TmpPic = "" Then
                    TmpPic = "7"
                Else
                    TmpPic &= ",7"
                End If
            End If
            If TmpPic = "" Then
                TmpPic = "9"
            End If
        ElseIf TmpCurrent = 4 Then
            ' For code 4, a code 8 cell behind wins first. After that, up and forward both at 2
            ' give "11,10", two pictures drawn one over the other.
            If TmpBack = 8 Then
                TmpPic = "18"
            ElseIf TmpUp = 2 And TmpForward = 2 Then
                TmpPic = "11,10"
            ElseIf TmpUp = 2 Then
                TmpPic = "11"
            ElseIf TmpForward = 2 Then
                TmpPic = "10"
            Else
                TmpPic = "12"
            End If
        ElseIf TmpCurrent = 5 Then
            ' Codes 5 and 6 differ only by the extra picture: 6 lays 15 or 16 over the 13 or 14
            ' that 5 uses. Both count as joined for their neighbours, so OpenDoor and CloseDoor
            ' only need to swap CellBg and recompute this one cell.
            If (TmpForward = 2 Or TmpForward = 5 Or TmpForward = 6 Or TmpForward = 10) And (TmpBack = 2 _
                Or TmpBack = 5 Or TmpBack = 6 Or TmpBack = 10) Then
                TmpPic = "13"
            ElseIf (TmpDown = 2 Or TmpDown = 5 Or TmpDown = 6 Or TmpDown = 10) And (TmpUp = 2 Or TmpUp = _
                5 Or TmpUp = 6 Or TmpUp = 10) Then
                TmpPic = "14"
            Else
                TmpPic = "0"
            End If
        ElseIf TmpCurrent = 6 Then
            If (TmpForward = 2 Or TmpForward = 5 Or TmpForward = 6 Or TmpForward = 10) And (TmpBack = 2 _
                Or TmpBack = 5 Or TmpBack = 6 Or TmpBack = 10) Then
                TmpPic = "13,15"
            ElseIf (TmpDown = 2 Or TmpDown = 5 Or TmpDown = 6 Or TmpDown = 10) And (TmpUp = 2 Or TmpUp = _
                5 Or TmpUp = 6 Or TmpUp = 10) Then
                TmpPic = "14,16"
            Else
                TmpPic = "0"
            End If
        ElseIf TmpCurrent = 7 Then
        ElseIf TmpCurrent = 8 Then
            TmpPic = "19"
        ElseIf TmpCurrent = 9 Then
            TmpPic = "22"
        ElseIf TmpCurrent = 10 Then
            ' Code 10 uses the same joined pairs as codes 5 and 6, with pictures 27 and 28.
            If (TmpForward = 2 Or TmpForward = 5 Or TmpForward = 6 Or TmpForward = 10) And (TmpBack = 2 _
                Or TmpBack = 5 Or TmpBack = 6 Or TmpBack = 10) Then
                TmpPic = "27"
            ElseIf (TmpDown = 2 Or TmpDown = 5 Or TmpDown = 6 Or TmpDown = 10) And (TmpUp = 2 Or TmpUp = _
                5 Or TmpUp = 6 Or TmpUp = 10) Then
                TmpPic = "28"
            Else
                TmpPic = "0"
            End If
        ElseIf TmpCurrent = 11 Then
            TmpPic = "26"
        ElseIf TmpCurrent = 12 Then

        ElseIf TmpCurrent = 13 Then
            TmpPic = "34"
        Else
            TmpPic = "33"
        End If
        Return TmpPic
    End Function

    ''' <summary>
    ''' Sets the town's PicNo for every cell from hard-coded coordinate lists and, for many of them,
    ''' overwrites CellBg as well. Each cell takes the first list it matches. Cells in no list get
    ''' picture 0 and keep the CellBg loaded from the file, as do listed cells whose branch sets
    ''' only PicNo. The integers are turned into text on assignment, so each PicNo here is a single
    ''' index; the largest, 93, matches the 0..93 PicSquares that Load_Map prepares for the town.
    ''' </summary>
    Public Sub MakeTownMapBackGround()
        Dim X, Y As Byte

        For Y = 0 To MapLen
            For X = 0 To MapLen
                If (X = 25 And Y = 2) Or (X = 25 And Y = 3) Or (X = 25 And Y = 4) Or _
                    (X = 25 And Y = 5) Or (X = 25 And Y = 8) Or (X = 25 And Y = 9) Or _
                    (X = 25 And Y = 10) Or (X = 14 And Y = 12) Or (X = 14 And Y = 13) Or _
                    (X = 27 And Y = 12) Or (X = 31 And Y = 14) Or (X = 31 And Y = 15) Or _
                    (X = 31 And Y = 16) Or (X = 31 And Y = 17) Or (X = 31 And Y = 18) Or _
                    (X = 31 And Y = 19) Or (X = 31 And Y = 20) Or (X = 31 And Y = 21) Or _
                    (X = 31 And Y = 22) Or (X = 31 And Y = 23) Or (X = 31 And Y = 24) Or _
                    (X = 31 And Y = 26) Or (X = 31 And Y = 27) Or (X = 31 And Y = 28) Or _
                    (X = 31 And Y = 29) Or (X = 31 And Y = 30) Then
                    Me.MapList(X, Y).PicNo = 1
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 26 And Y = 11) Or (X = 15 And Y = 12) Or (X = 28 And Y = 13) Or (X = 29 And Y = 13) Or _
                    (X = 30 And Y = 13) Then
                    Me.MapList(X, Y).PicNo = 21
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 27 And Y = 11) Or (X = 31 And Y = 13) Then
                    Me.MapList(X, Y).PicNo = 22
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 0 And Y = 0) Or (X = 0 And Y = 5) Or (X = 24 And Y = 21) Or (X = 7 And Y = 20) Or _
                    (X = 11 And Y = 6) Or (X = 0 And Y = 2) Or (X = 11 And Y = 1) Or (X = 12 And Y = 1) Or _
                    (X = 24 And Y = 0) Or (X = 23 And (Y = 0 Or Y = 1)) Or (X = 22 And (Y = 0 Or Y = 1)) Or _
                    (X = 21 And (Y = 0 Or Y = 1)) Or (X = 20 And (Y = 0 Or Y = 1 Or Y = 2)) Or _
                    (X = 19 And (Y = 0 Or Y = 1)) Or (X = 18 And (Y = 0 Or Y = 1)) Or (X = 18 And (Y = 0 Or Y = 1)) Or _
                    (X = 17 And Y = 0) Or (X = 16 And Y = 0) Or (X = 15 And Y = 0) Or (X = 14 And (Y = 0 Or Y = 1)) Or _
                    (X = 13 And (Y = 0 Or Y = 1)) Or (X = 12 And (Y = 0 Or Y = 1)) Or (X = 11 And (Y = 0 Or Y = 1)) Or _
                    (X = 10 And (Y = 0 Or Y = 1)) Or (X = 9 And (Y = 0 Or Y = 1 Or Y = 2 Or Y = 3)) Or _
                    (X = 8 And (Y = 0 Or Y = 1)) Or (X = 7 And (Y = 0 Or Y = 1 Or Y = 2 Or Y = 3 Or Y = 4)) Or _
                    (X = 6 And (Y = 0 Or Y = 1 Or Y = 2 Or Y = 3 Or Y = 4 Or Y = 5 Or Y = 6)) Or _
                    (X = 5 And (Y = 0 Or Y = 1 Or Y = 2 Or Y = 3 Or Y = 4 Or Y = 5 Or Y = 6 Or Y = 7 Or _
                    Y = 8)) Or (X = 4 And (Y = 0 Or Y = 1 Or Y = 2 Or Y = 3 Or Y = 4 Or _
                    Y = 5 Or Y = 6 Or Y = 7 Or Y = 8 Or Y = 9)) Or (X = 3 And (Y = 0 Or Y = 1 Or Y = 2 Or _
                    Y = 3 Or Y = 4 Or Y = 5 Or Y = 6 Or Y = 7 Or Y = 8 Or Y = 9 Or Y = 10)) Or _
                    (X = 2 And (Y = 0 Or Y = 1 Or Y = 2 Or Y = 3 Or Y = 4 Or Y = 5 Or Y = 6 Or Y = 7 Or _
                    Y = 8 Or Y = 9 Or Y = 10)) Or (X = 1 And (Y = 0 Or Y = 1 Or Y = 2 Or Y = 3 Or Y = 4 Or _
                    Y = 5 Or Y = 6 Or Y = 7 Or Y = 8 Or Y = 9 Or Y = 10)) Or _
                    (X = 0 And (Y = 0 Or Y = 1 Or Y = 2 Or Y = 3 Or Y = 4 Or Y = 5 Or Y = 6 Or Y = 7 Or Y = 8 Or Y = 9 Or Y = 10)) _
                    Then
                    Me.MapList(X, Y).PicNo = 2
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 23 And Y = 8) Or (X = 24 And Y = 22) Or (X = 0 And Y = 24) Then
                    Me.MapList(X, Y).PicNo = 3
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 23 And Y = 9) Or (X = 24 And Y = 23) Or (X = 0 And Y = 25) Then
                    Me.MapList(X, Y).PicNo = 4
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 0 And Y = 12) Or (X = 1 And Y = 12) Or _
                    (X = 29 And Y = 1) Or (X = 30 And Y = 1) Or _
                    (X = 2 And Y = 31) Or (X = 7 And Y = 31) Or _
                    (X = 8 And Y = 31) Or (X = 9 And Y = 31) Or _
                    (X = 10 And Y = 31) Or (X = 16 And Y = 31) Or _
                    (X = 17 And Y = 31) Or (X = 18 And Y = 31) Or _
                    (X = 19 And Y = 31) Or (X = 20 And Y = 31) Or _
                    (X = 21 And Y = 31) Or (X = 22 And Y = 31) Or _
                    (X = 23 And Y = 31) Or (X = 24 And Y = 31) Or _
                    (X = 25 And Y = 31) Or (X = 26 And Y = 31) Or _
                    (X = 27 And Y = 31) Or (X = 28 And Y = 31) Or _
                    (X = 29 And Y = 31) Or (X = 30 And Y = 31) Or _
                    (X = 31 And Y = 31) Or _
                    (X = 18 And Y = 28) Or (X = 24 And Y = 26) Or _
                    (X = 25 And Y = 26) Or (X = 28 And Y = 25) Or _
                    (X = 29 And Y = 25) Or (X = 31 And Y = 25) Then
                    Me.MapList(X, Y).PicNo = 5
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 2 And Y = 12) Or (X = 4 And Y = 11) Or (X = 6 And Y = 10) Or _
                    (X = 8 And Y = 9) Or (X = 10 And Y = 8) Or (X = 13 And Y = 7) Or _
                    (X = 15 And Y = 6) Or (X = 17 And Y = 5) Or (X = 19 And Y = 4) Or _
                    (X = 21 And Y = 3) Or (X = 23 And Y = 2) Or (X = 25 And Y = 1) Or _
                    (X = 31 And Y = 1) Or (X = 3 And Y = 31) Or (X = 11 And Y = 31) Or _
                    (X = 16 And Y = 29) Or (X = 19 And Y = 28) Or (X = 22 And Y = 27) Or _
                    (X = 26 And Y = 26) Then
                    Me.MapList(X, Y).PicNo = 8
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 3 And Y = 12) Or (X = 5 And Y = 11) Or (X = 7 And Y = 10) Or _
                    (X = 9 And Y = 9) Or (X = 11 And Y = 8) Or (X = 14 And Y = 7) Or _
                    (X = 16 And Y = 6) Or (X = 18 And Y = 5) Or (X = 20 And Y = 4) Or _
                    (X = 22 And Y = 3) Or (X = 24 And Y = 2) Or (X = 26 And Y = 1) Or _
                    (X = 4 And Y = 31) Or (X = 12 And Y = 31) Or (X = 17 And Y = 29) Or _
                    (X = 20 And Y = 28) Or (X = 23 And Y = 27) Or (X = 27 And Y = 26) Then
                    Me.MapList(X, Y).PicNo = 9
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 2 And Y = 11) Or (X = 4 And Y = 10) Or (X = 6 And Y = 9) Or _
                    (X = 8 And Y = 8) Or (X = 10 And Y = 7) Or (X = 13 And Y = 6) Or _
                    (X = 15 And Y = 5) Or (X = 17 And Y = 4) Or (X = 19 And Y = 3) Or _
                    (X = 21 And Y = 2) Or (X = 23 And Y = 1) Or (X = 25 And Y = 0) Or _
                    (X = 31 And Y = 0) Or (X = 3 And Y = 30) Or (X = 11 And Y = 30) Or _
                    (X = 14 And Y = 29) Or (X = 16 And Y = 28) Or (X = 19 And Y = 27) Or _
                    (X = 22 And Y = 26) Or (X = 26 And Y = 25) Then
                    Me.MapList(X, Y).PicNo = 6
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 3 And Y = 11) Or (X = 5 And Y = 10) Or (X = 7 And Y = 9) Or _
                    (X = 9 And Y = 8) Or (X = 11 And Y = 7) Or (X = 14 And Y = 6) Or _
                    (X = 16 And Y = 5) Or (X = 18 And Y = 4) Or (X = 20 And Y = 3) Or _
                    (X = 22 And Y = 2) Or (X = 24 And Y = 1) Or (X = 26 And Y = 0) Or _
                    (X = 4 And Y = 30) Or (X = 12 And Y = 30) Or (X = 15 And Y = 29) Or _
                    (X = 17 And Y = 28) Or (X = 20 And Y = 27) Or (X = 23 And Y = 26) Or _
                    (X = 27 And Y = 25) Then
                    Me.MapList(X, Y).PicNo = 7
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 12 And Y = 7) Or (X = 13 And Y = 30) Or (X = 21 And Y = 27) Or _
                    (X = 30 And Y = 25) Then
                    Me.MapList(X, Y).PicNo = 10
                ElseIf (X = 27 And Y = 0) Or (X = 0 And Y = 30) Or (X = 5 And Y = 30) Then
                    Me.MapList(X, Y).PicNo = 11
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 28 And Y = 0) Or (X = 1 And Y = 30) Or (X = 6 And Y = 30) Then
                    Me.MapList(X, Y).PicNo = 12
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 27 And Y = 1) Or (X = 0 And Y = 31) Or (X = 5 And Y = 31) Or (X = 14 And Y = 31) Then
                    Me.MapList(X, Y).PicNo = 13
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 28 And Y = 1) Or (X = 1 And Y = 31) Or (X = 6 And Y = 31) Or (X = 15 And Y = 31) Then
                    Me.MapList(X, Y).PicNo = 14
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 23 And Y = 6) Or (X = 24 And Y = 6) Or (X = 25 And Y = 6) Or (X = 26 And Y = 6) Or _
                (X = 27 And Y = 6) Or (X = 20 And Y = 16) Or (X = 19 And Y = 16) Or (X = 19 And Y = 21) Or _
                (X = 20 And Y = 21) Or (X = 21 And Y = 21) Or (X = 17 And Y = 22) Or (X = 16 And Y = 22) Or _
                (X = 15 And Y = 22) Or (X = 14 And Y = 22) Or (X = 13 And Y = 21) Or (X = 12 And Y = 21) Or _
                (X = 11 And Y = 21) Or (X = 10 And Y = 15) Or (X = 11 And Y = 15) Or (X = 12 And Y = 15) Then
                    Me.MapList(X, Y).PicNo = 15
                ElseIf (X = 22 And Y = 7) Or (X = 22 And Y = 8) Or (X = 22 And Y = 9) Or (X = 22 And Y = 10) Or _
                    (X = 21 And Y = 12) Or (X = 21 And Y = 13) Or (X = 21 And Y = 14) Or (X = 21 And Y = 15) Or _
                    (X = 18 And Y = 17) Or (X = 18 And Y = 18) Or (X = 18 And Y = 19) Or (X = 18 And Y = 20) Or _
                    (X = 13 And Y = 14) Or (X = 4 And Y = 27) Or (X = 4 And Y = 26) Or (X = 4 And Y = 25) Or _
                    (X = 8 And Y = 20) Or (X = 8 And Y = 19) Or (X = 8 And Y = 18) Or (X = 9 And Y = 16) Or _
                    (X = 13 And Y = 13) Or (X = 13 And Y = 12) Or (X = 13 And Y = 11) Then
                    Me.MapList(X, Y).PicNo = 16
                ElseIf (X = 22 And Y = 6) Or (X = 21 And Y = 11) Or (X = 18 And Y = 16) Or (X = 8 And Y = 17) Or _
                (X = 9 And Y = 15) Or (X = 13 And Y = 10) Or (X = 10 And Y = 21) Then
                    Me.MapList(X, Y).PicNo = 17
                ElseIf (X = 22 And Y = 11) Or (X = 21 And Y = 16) Or (X = 18 And Y = 22) Or (X = 9 And Y = 17) Then
                    Me.MapList(X, Y).PicNo = 18
                ElseIf (X = 22 And Y = 21) Or (X = 5 And Y = 28) Or (X = 14 And Y = 10) Then
                    Me.MapList(X, Y).PicNo = 19
                ElseIf (X = 18 And Y = 21) Or (X = 4 And Y = 28) Then
                    Me.MapList(X, Y).PicNo = 20
                ElseIf (X = 19 And Y = 18) Or (X = 12 And Y = 25) Or (X = 12 And Y = 26) Or (X = 1 And Y = 25) Or _
                    (X = 9 And Y = 12) Then
                    Me.MapList(X, Y).PicNo = 23
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 19 And Y = 19) Or (X = 1 And Y = 26) Or (X = 9 And Y = 13) Then
                    Me.MapList(X, Y).PicNo = 24
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 21 And Y = 18) Or (X = 14 And Y = 24) Or (X = 14 And Y = 25) Or (X = 3 And Y = 25) Or _
                    (X = 11 And Y = 12) Then
                    Me.MapList(X, Y).PicNo = 25
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 20 And Y = 20) Or (X = 13 And Y = 27) Or (X = 2 And Y = 27) Or (X = 10 And Y = 14) Then
                    Me.MapList(X, Y).PicNo = 26
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 21 And Y = 20) Or (X = 14 And Y = 27) Or (X = 3 And Y = 27) Or (X = 11 And Y = 14) Then
                    Me.MapList(X, Y).PicNo = 27
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 10 And Y = 29) Or (X = 5 And Y = 20) Or (X = 5 And Y = 18) Or (X = 19 And Y = 9) Then
                    Me.MapList(X, Y).PicNo = 28
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 9 And Y = 29) Or (X = 4 And Y = 20) Or (X = 4 And Y = 18) Or (X = 18 And Y = 9) Then
                    Me.MapList(X, Y).PicNo = 29
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 8 And Y = 29) Or (X = 3 And Y = 20) Or (X = 3 And Y = 18) Or (X = 17 And Y = 9) Then
                    Me.MapList(X, Y).PicNo = 30
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 7 And Y = 28) Or (X = 2 And Y = 19) Or (X = 2 And Y = 17) Or (X = 16 And Y = 8) Then
                    Me.MapList(X, Y).PicNo = 31
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 7 And Y = 27) Or (X = 2 And Y = 18) Or (X = 2 And Y = 16) Or (X = 16 And Y = 7) Then
                    Me.MapList(X, Y).PicNo = 32
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 6 And Y = 21) Or (X = 7 And Y = 21) Then
                    Me.MapList(X, Y).PicNo = 33
                ElseIf (X = 9 And Y = 21) Then
                    Me.MapList(X, Y).PicNo = 34
                ElseIf (X = 5 And Y = 24) Or (X = 5 And Y = 23) Or (X = 5 And Y = 22) Then
                    Me.MapList(X, Y).PicNo = 35
                ElseIf (X = 6 And Y = 24) Or (X = 7 And Y = 24) Or (X = 8 And Y = 24) Or (X = 6 And Y = 23) Or _
                    (X = 8 And Y = 23) Or (X = 6 And Y = 22) Or (X = 7 And Y = 22) Or (X = 8 And Y = 22) Then
                    Me.MapList(X, Y).PicNo = 36
                ElseIf (X = 9 And Y = 24) Or (X = 9 And Y = 22) Then
                    Me.MapList(X, Y).PicNo = 37
                ElseIf (X = 5 And Y = 25) Or (X = 10 And Y = 24) Then
                    Me.MapList(X, Y).PicNo = 38
                ElseIf (X = 6 And Y = 25) Or (X = 7 And Y = 25) Or (X = 8 And Y = 25) Then
                    Me.MapList(X, Y).PicNo = 39
                ElseIf (X = 9 And Y = 25) Then
                    Me.MapList(X, Y).PicNo = 40
                ElseIf (X = 7 And Y = 23) Then
                    Me.MapList(X, Y).PicNo = 41
                ElseIf (X = 5 And Y = 21) Then
                    Me.MapList(X, Y).PicNo = 42
                ElseIf (X = 8 And Y = 21) Then
                    Me.MapList(X, Y).PicNo = 43
                ElseIf (X = 9 And Y = 23) Then
                    Me.MapList(X, Y).PicNo = 44
                ElseIf (X = 1 And Y = 24) Or (X = 15 And Y = 10) Or (X = 26 And Y = 23) Or (X = 26 And Y = 16) Or _
                    (X = 28 And Y = 24) Or (X = 30 And Y = 21) Or (X = 18 And Y = 2) Then
                    Me.MapList(X, Y).PicNo = 45
                ElseIf (X = 4 And Y = 29) Or (X = 4 And Y = 22) Or (X = 6 And Y = 20) Or (X = 14 And Y = 11) Or _
                    (X = 28 And Y = 16) Then
                    Me.MapList(X, Y).PicNo = 46
                ElseIf (X = 1 And Y = 14) Then
                    Me.MapList(X, Y).PicNo = 47
                ElseIf (X = 1 And Y = 15) Then
                    Me.MapList(X, Y).PicNo = 48
                ElseIf (X = 1 And Y = 16) Then
                    Me.MapList(X, Y).PicNo = 49
                ElseIf (X = 28 And Y = 6) Then
                    Me.MapList(X, Y).PicNo = 50
                ElseIf (X = 29 And Y = 7) Then
                    Me.MapList(X, Y).PicNo = 51
                ElseIf (X = 29 And Y = 6) Then
                    Me.MapList(X, Y).PicNo = 52
                    ' This cell also gets CellBg 9, the code Load_Map records as the exit point.
                    ' The override runs after Load_Map has read the file, so MapExitX and MapExitY
                    ' still come from the file's own code 9 cell.
                    Me.MapList(X, Y).CellBg = 9
                ElseIf (X = 29 And Y = 5) Then
                    Me.MapList(X, Y).PicNo = 53
                ElseIf (X = 29 And Y = 4) Then
                    Me.MapList(X, Y).PicNo = 54
                ElseIf (X = 30 And Y = 9) Then
                    Me.MapList(X, Y).PicNo = 55
                ElseIf (X = 31 And Y = 9) Then
                    Me.MapList(X, Y).PicNo = 56
                ElseIf (X = 29 And Y = 8) Then
                    Me.MapList(X, Y).PicNo = 57
                ElseIf (X = 30 And Y = 8) Then
                    Me.MapList(X, Y).PicNo = 58
                ElseIf (X = 31 And Y = 4) Then
                    Me.MapList(X, Y).PicNo = 59
                ElseIf (X = 31 And Y = 6) Then
                    Me.MapList(X, Y).PicNo = 60
                ElseIf (X = 10 And Y = 23) Then
                    Me.MapList(X, Y).PicNo = 61
                ElseIf (X = 11 And Y = 24) Then
                    Me.MapList(X, Y).PicNo = 62
                ElseIf (X = 11 And Y = 23) Then
                    Me.MapList(X, Y).PicNo = 63
                ElseIf (X = 12 And Y = 23) Then
                    Me.MapList(X, Y).PicNo = 64
                ElseIf (X = 11 And Y = 22) Then
                    Me.MapList(X, Y).PicNo = 65
                ElseIf (X = 12 And Y = 24) Then
                    Me.MapList(X, Y).PicNo = 66
                ElseIf (X = 28 And Y = 27) Then
                    Me.MapList(X, Y).PicNo = 67
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 28 And Y = 28) Then
                    Me.MapList(X, Y).PicNo = 68
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 29 And Y = 29) Then
                    Me.MapList(X, Y).PicNo = 69
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 30 And Y = 29) Then
                    Me.MapList(X, Y).PicNo = 70
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 15 And Y = 30) Then
                    Me.MapList(X, Y).PicNo = 71
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 14 And Y = 30) Then
                    Me.MapList(X, Y).PicNo = 72
                    Me.MapList(X, Y).CellBg = 10
                ElseIf (X = 28 And Y = 18) Then
                    Me.MapList(X, Y).PicNo = 73
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 28 And Y = 19) Then
                    Me.MapList(X, Y).PicNo = 74
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 29 And Y = 19) Then
                    Me.MapList(X, Y).PicNo = 75
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 11 And Y = 2) Then
                    Me.MapList(X, Y).PicNo = 77
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 12 And Y = 2) Then
                    Me.MapList(X, Y).PicNo = 78
                ElseIf (X = 10 And Y = 16) Then
                    Me.MapList(X, Y).PicNo = 79
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 10 And Y = 17) Then
                    Me.MapList(X, Y).PicNo = 80
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 10 And Y = 18) Or (X = 10 And Y = 22) Then
                    Me.MapList(X, Y).PicNo = 81
                ElseIf (X = 10 And Y = 19) Then
                    Me.MapList(X, Y).PicNo = 82
                ElseIf (X = 10 And Y = 20) Then
                    Me.MapList(X, Y).PicNo = 83
                ElseIf (X = 11 And Y = 20) Then
                    Me.MapList(X, Y).PicNo = 84
                ElseIf (X = 12 And Y = 20) Then
                    Me.MapList(X, Y).PicNo = 85
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 13 And Y = 20) Then
                    Me.MapList(X, Y).PicNo = 86
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 14 And Y = 20) Then
                    Me.MapList(X, Y).PicNo = 87
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 11 And Y = 19) Then
                    Me.MapList(X, Y).PicNo = 88
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 11 And Y = 18) Then
                    Me.MapList(X, Y).PicNo = 89
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 12 And Y = 19) Then
                    Me.MapList(X, Y).PicNo = 90
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 13 And Y = 15) Then
                    Me.MapList(X, Y).PicNo = 91
                ElseIf (X = 14 And Y = 16) Then
                    Me.MapList(X, Y).PicNo = 92
                    Me.MapList(X, Y).CellBg = 2
                ElseIf (X = 15 And Y = 17) Then
                    Me.MapList(X, Y).PicNo = 93
                    Me.MapList(X, Y).CellBg = 2
                Else
                    Me.MapList(X, Y).PicNo = 0
                End If
            Next
        Next
    End Sub

    ''' <summary>
    ''' With no image yet, clones PicSquares(c), so the shared cached picture is never drawn on.
    ''' Otherwise draws PicSquares(c) onto ImgPic at 0,0 and returns that same image.
    ''' GetMapBackGround calls it once per listed index, starting from Nothing.
    ''' </summary>
    Public Function NewPicOrOverlay(ByVal ImgPic As Image, ByVal c As Byte)
        If ImgPic Is Nothing Then
            ImgPic = PicSquares(c).Clone
        Else
            Dim TopGr As Graphics = Graphics.FromImage(ImgPic)
            Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, ImgPic.Width, ImgPic.Height), PicSquares(c), 0, 0)
            TopGr.Dispose()
            TopGr = Nothing
        End If

        Return ImgPic
    End Function

    ''' <summary>
    ''' Clears HasMonster in an 11 by 11 block of cells: X from ScrLhsX - 5 to ScrLhsX + 5 and Y
    ''' from ScrTopY to ScrTopY + 10. Cells outside that block keep their flag.
    ''' </summary>
    Public Sub ResetMapHasMon()
        'Datatypes used to store the cell X, Y
        Dim X As SByte
        Dim Y As SByte

        For X = Diablo.Mn.GameVars.ScrLhsX - 5 To Diablo.Mn.GameVars.ScrLhsX + 5
            For Y = Diablo.Mn.GameVars.ScrTopY To Diablo.Mn.GameVars.ScrTopY + 10
                ' Near the map edge these screen-relative coordinates can fall below 0 or above
                ' MapLen, and the SByte loop variables can hold such values, so each one is
                ' checked before indexing.
                If X >= 0 And X <= MapLen And Y >= 0 And Y <= MapLen Then
                    MapList(X, Y).HasMonster = False
                End If
            Next Y
        Next X
    End Sub

    ''' <summary>
    ''' True only for a cell inside the map that WalkCell accepts. The bounds tests come first, so
    ''' WalkCell is called only with in-map coordinates.
    ''' </summary>
    Public Function MonCheckValid(ByVal x As SByte, ByVal y As SByte) As Boolean
        If x < 0 Or x > Diablo.Mp.MapLen Then
            Return False
        ElseIf y < 0 Or y > Diablo.Mp.MapLen Then
            Return False
        ElseIf Diablo.Cr.WalkCell(x, y) = False Then
            Return False
        Else
            Return True
        End If

    End Function

    ''' <summary>
    ''' Switches the cell to code 6 and rebuilds its PicNo, so the next full redraw shows the new
    ''' picture. Neighbours need no update because codes 5 and 6 join them in the same way.
    ''' </summary>
    Public Sub OpenDoor(ByVal X As Byte, ByVal Y As Byte)
        MapList(X, Y).CellBg = 6
        MapList(X, Y).PicNo = GetMapBackGroundString(X, Y)
    End Sub

    ''' <summary>
    ''' Reverses OpenDoor by setting code 5 and rebuilding the cell's picture.
    ''' </summary>
    Public Sub CloseDoor(ByVal X As Byte, ByVal Y As Byte)
        MapList(X, Y).CellBg = 5
        MapList(X, Y).PicNo = GetMapBackGroundString(X, Y)
    End Sub

    ''' <summary>
    ''' Places Treasure on (X, Y) if that cell holds none and WalkCell accepts it; this first check
    ''' does not look at HasObject. Otherwise it searches outward, ring by ring. On the ring of
    ''' radius RadX it tries eight cells in a fixed order: back-down (X - RadX, Y + RadX), back,
    ''' back-up, up, forward-up, forward, forward-down and down. It takes the first cell with no
    ''' treasure, no object and a walkable square; cells between those eight are never tried. The
    ''' item sound plays on both paths.
    ''' </summary>
    Public Sub AddTreasure(ByVal X As Byte, ByVal Y As Byte, ByVal Treasure As Short)
        Dim RadX As Byte = 1
        If MapList(X, Y).Treasure = 0 And Diablo.Cr.WalkCell(X, Y) = True Then
            MapList(X, Y).Treasure = Treasure
            Diablo.It.PlayItGrSound(Treasure)
            Exit Sub
        End If
        ' Example: at radius 1 around (10,10) the first candidate is (9,11). Each test calls InMap
        ' on Integer copies, so X - RadX can fall below 0 without a Byte overflow, and AndAlso
        ' keeps MapList from being indexed outside the map.
        Do
            'Check corners
            If InMap(CInt(X) - RadX, CInt(Y) + RadX) AndAlso (MapList(X - RadX, Y + RadX).Treasure = 0 And MapList(X - RadX, Y + RadX).HasObject = 0 And _
                Diablo.Cr.WalkCell(X - RadX, Y + RadX) = True) Then
                MapList(X - RadX, Y + RadX).Treasure = Treasure
                Exit Do
            End If

            'Check Sides
            If InMap(CInt(X) - RadX, CInt(Y)) AndAlso (MapList(X - RadX, Y).Treasure = 0 And MapList(X - RadX, Y).HasObject = 0 And Diablo.Cr.WalkCell(X - RadX, Y) = True) Then
                MapList(X - RadX, Y).Treasure = Treasure
                Exit Do
            End If
            If InMap(CInt(X) - RadX, CInt(Y) - RadX) AndAlso (MapList(X - RadX, Y - RadX).Treasure = 0 And MapList(X - RadX, Y - RadX).HasObject = 0 And _
                Diablo.Cr.WalkCell(X - RadX, Y - RadX) = True) Then
                MapList(X - RadX, Y - RadX).Treasure = Treasure
                Exit Do
            End If
            If InMap(CInt(X), CInt(Y) - RadX) AndAlso (MapList(X, Y - RadX).Treasure = 0 And MapList(X, Y - RadX).HasObject = 0 And _
                Diablo.Cr.WalkCell(X, Y - RadX) = True) Then
                MapList(X, Y - RadX).Treasure = Treasure
                Exit Do
            End If
            If InMap(CInt(X) + RadX, CInt(Y) - RadX) AndAlso (MapList(X + RadX, Y - RadX).Treasure = 0 And MapList(X + RadX, Y - RadX).HasObject = 0 And _
                Diablo.Cr.WalkCell(X + RadX, Y - RadX) = True) Then
                MapList(X + RadX, Y - RadX).Treasure = Treasure
                Exit Do
            End If
            If InMap(CInt(X) + RadX, CInt(Y)) AndAlso (MapList(X + RadX, Y).Treasure = 0 And MapList(X + RadX, Y).HasObject = 0 And _
                Diablo.Cr.WalkCell(X + RadX, Y) = True) Then
                MapList(X + RadX, Y).Treasure = Treasure
                Exit Do
            End If
            If InMap(CInt(X) + RadX, CInt(Y) + RadX) AndAlso (MapList(X + RadX, Y + RadX).Treasure = 0 And MapList(X + RadX, Y + RadX).HasObject = 0 And _
                Diablo.Cr.WalkCell(X + RadX, Y + RadX) = True) Then
                MapList(X + RadX, Y + RadX).Treasure = Treasure
                Exit Do
            End If
            If InMap(CInt(X), CInt(Y) + RadX) AndAlso (MapList(X, Y + RadX).Treasure = 0 And MapList(X, Y + RadX).HasObject = 0 And _
                Diablo.Cr.WalkCell(X, Y + RadX) = True) Then
                MapList(X, Y + RadX).Treasure = Treasure
                Exit Do
            End If

            ' No free cell was found on this ring, so the next ring out is searched.
            RadX += 1
        Loop
        'Play a sound for this item
        Diablo.It.PlayItGrSound(Treasure)
    End Sub

    ''' <summary>
    ''' Integer parameters let callers pass values such as X - RadX that fall outside the Byte
    ''' range.
    ''' </summary>
    Private Function InMap(ByVal x As Integer, ByVal y As Integer) As Boolean
        Return x >= 0 And x <= MapLen And y >= 0 And y <= MapLen
    End Function

    ''' <summary>
    ''' Returns the map number stored for LevelNo 1 to 12. Any other level, including the town at 0,
    ''' falls out of the If chain and returns 0, the default for Byte.
    ''' </summary>
    Public Function GetMapNo() As Byte
        If Diablo.Mn.GameVars.LevelNo = 1 Then
            Return Diablo.Mn.GameVars.Map1No
        ElseIf Diablo.Mn.GameVars.LevelNo = 2 Then
            Return Diablo.Mn.GameVars.Map2No
        ElseIf Diablo.Mn.GameVars.LevelNo = 3 Then
            Return Diablo.Mn.GameVars.Map3No
        ElseIf Diablo.Mn.GameVars.LevelNo = 4 Then
            Return Diablo.Mn.GameVars.Map4No
        ElseIf Diablo.Mn.GameVars.LevelNo = 5 Then
            Return Diablo.Mn.GameVars.Map5No
        ElseIf Diablo.Mn.GameVars.LevelNo = 6 Then
            Return Diablo.Mn.GameVars.Map6No
        ElseIf Diablo.Mn.GameVars.LevelNo = 7 Then
            Return Diablo.Mn.GameVars.Map7No
        ElseIf Diablo.Mn.GameVars.LevelNo = 8 Then
            Return Diablo.Mn.GameVars.Map8No
        ElseIf Diablo.Mn.GameVars.LevelNo = 9 Then
            Return Diablo.Mn.GameVars.Map9No
        ElseIf Diablo.Mn.GameVars.LevelNo = 10 Then
            Return Diablo.Mn.GameVars.Map10No
        ElseIf Diablo.Mn.GameVars.LevelNo = 11 Then
            Return Diablo.Mn.GameVars.Map11No
        ElseIf Diablo.Mn.GameVars.LevelNo = 12 Then
            Return Diablo.Mn.GameVars.Map12No
        End If
    End Function

    ''' <summary>
    ''' Sets map numbers 1 and 2 for levels 1 and 2. It then copies the town file and the Map and
    ''' Mon files for those numbers from the Maps folder into MainLoc, overwriting earlier copies.
    ''' Load_Map and SaveMap work on these copies, so the files under Maps are never written here.
    ''' </summary>
    Public Sub NewMapNo()
        Diablo.Mn.GameVars.Map1No = 1
        Diablo.Mn.GameVars.Map2No = 2
        'Copy maps
        System.IO.File.Copy(Diablo.MainLoc & "Maps\Town.dia", Diablo.MainLoc & "Town.dia", True)
        System.IO.File.Copy(Diablo.MainLoc & "Maps\Map" & Diablo.Mn.GameVars.Map1No & ".dia", _
            Diablo.MainLoc & "Map" & Diablo.Mn.GameVars.Map1No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc & "Maps\Mon" & Diablo.Mn.GameVars.Map1No & ".dia", _
            Diablo.MainLoc & "Mon" & Diablo.Mn.GameVars.Map1No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc & "Maps\Map" & Diablo.Mn.GameVars.Map2No & ".dia", _
            Diablo.MainLoc & "Map" & Diablo.Mn.GameVars.Map2No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc & "Maps\Mon" & Diablo.Mn.GameVars.Map2No & ".dia", _
            Diablo.MainLoc & "Mon" & Diablo.Mn.GameVars.Map2No & ".dia", True)
    End Sub

    ''' <summary>
    ''' Redraws only the objects for screen position (DrX, DrY) onto TopGr. It uses the same
    ''' position-to-square mapping as DrawMapBackgroundCell, so UpdateContainer can repaint a
    ''' changed object without redrawing tiles. On the left and top edges, only part of the picture
    ''' is passed as the source rectangle.
    ''' </summary>
    Public Sub DrawCellObjects(ByVal TopGr As Graphics, ByVal DrX As SByte, ByVal DrY As SByte)
        Dim CellObjNo As Byte
        ' At the corner (0,0), the bottom-right quarter of the picture, starting at half its width
        ' and half its height, is drawn at 0,0.
        If DrX = 0 And DrY = 0 Then
            CellObjNo = GetMapSquare(Diablo.Mn.GameVars.ScrLhsX, Diablo.Mn.GameVars.ScrTopY).HasObject
            If CellObjNo = 0 Then Exit Sub
            Diablo.Dr.DrawOverlay(TopGr, New Rectangle(CType(PicObjs(CellObjNo - 1).Width / 2, Integer), CType(PicObjs(CellObjNo - 1).Height / 2, _
                Integer), CType(PicObjs(CellObjNo - 1).Width / 2, Integer), CType(PicObjs(CellObjNo - 1).Height / 2, _
                Integer)), PicObjs(CellObjNo - 1), 0, 0)
        ElseIf DrX = 0 Then
            ' A left-edge position maps to square (ScrLhsX - DrY, ScrTopY + DrY), and the right
            ' half of the picture is drawn at x 0.
            CellObjNo = GetMapSquare(CType(Diablo.Mn.GameVars.ScrLhsX - DrY, SByte), Diablo.Mn.GameVars.ScrTopY + DrY).HasObject
            If CellObjNo = 0 Then Exit Sub
            Diablo.Dr.DrawOverlay(TopGr, New Rectangle(CType(PicObjs(CellObjNo - 1).Width / 2, Integer), 0, CType(PicObjs(CellObjNo - 1).Width / 2, _
                Integer), PicObjs(CellObjNo - 1).Height), PicObjs(CellObjNo - 1), 0, _
                    CType(((((DrY - 1) * Diablo.hei) + (Diablo.hei / 2)) - (PicObjs(CellObjNo - 1).Height - Diablo.hei)) / Diablo.ResType, Short))
        ElseIf DrY = 0 Then
            ' A top-edge position maps to square (ScrLhsX + DrX, ScrTopY + DrX), and the bottom
            ' half of the picture is drawn at y 0.
            CellObjNo = GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + DrX, Diablo.Mn.GameVars.ScrTopY + DrX).HasObject
            If CellObjNo = 0 Then Exit Sub
            Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, CType(PicObjs(CellObjNo - 1).Height / 2, Integer), _
                PicObjs(CellObjNo - 1).Width, CType(PicObjs(CellObjNo - 1).Height / 2, Integer)), PicObjs(CellObjNo - 1), _
                CType((((DrX - 1) * Diablo.wid) + (Diablo.wid / 2) + GetObjOffset(CellObjNo, "x")) / Diablo.ResType, Short), 0)
        Else
            ' After both coordinates are reduced by 1, the first square is (ScrLhsX + DrX - DrY,
            ' ScrTopY + DrX + 1 + DrY), the same square the background uses. The second square is
            ' one step further in map Y.
            DrY -= 1 : DrX -= 1
            'Draw Cell Objects after player has disappared
            CellObjNo = GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + (DrX - DrY), Diablo.Mn.GameVars.ScrTopY + _
                    (DrX + 1 + DrY)).HasObject
            If CellObjNo <> 0 Then
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, PicObjs(CellObjNo - 1).Width, _
                    PicObjs(CellObjNo - 1).Height), PicObjs(CellObjNo - 1), CType(((DrX * Diablo.wid) + GetObjOffset( _
                        CellObjNo, "x")) / Diablo.ResType, Short), CType(((DrY * Diablo.hei) - (PicObjs(CellObjNo - 1).Height _
                            - Diablo.hei)) / Diablo.ResType, Short))
            End If

            ' The second square is skipped when the reduced DrY is 5, that is, for positions
            ' passed in with DrY 6.
            If DrY <> 5 Then
                CellObjNo = GetMapSquare(Diablo.Mn.GameVars.ScrLhsX + (DrX - DrY), Diablo.Mn.GameVars.ScrTopY + _
                    (DrX + 2 + DrY)).HasObject
                If CellObjNo = 0 Then Exit Sub
                Diablo.Dr.DrawOverlay(TopGr, New Rectangle(0, 0, PicObjs(CellObjNo - 1).Width, _
                    PicObjs(CellObjNo - 1).Height), PicObjs(CellObjNo - 1), _
                        CType((((DrX * Diablo.wid) + (Diablo.wid / 2)) + GetObjOffset(CellObjNo, "x")) / _
                            Diablo.ResType, Short), CType(((DrY * Diablo.hei) + (Diablo.hei / 2) - (PicObjs(CellObjNo - 1).Height _
                                - Diablo.hei)) / Diablo.ResType, Short))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Horizontal offset that places an object picture within a cell. Pictures 13 to 15 go to the
    ''' right edge (wid - width), and all others are centred ((wid - width) / 2). Example: if wid
    ''' were 64, a 40-pixel-wide picture would get 12 centred, or 24 for pictures 13 to 15. ObjPic
    ''' is the 1-based HasObject value, and any OffsetType other than "x" gives 0.
    ''' </summary>
    Public Function GetObjOffset(ByVal ObjPic As Byte, ByVal OffsetType As String) As Short
        If OffsetType = "x" Then
            If ObjPic = 13 Or ObjPic = 14 Or ObjPic = 15 Then
                Return CType(Diablo.wid - PicObjs(ObjPic - 1).Width, Short)
            Else
                Return CType((Diablo.wid - PicObjs(ObjPic - 1).Width) / 2, Short)
            End If
        Else
            Return 0
        End If
    End Function

    ''' <summary>
    ''' Advances each recorded side plate one step. HasObject 13 becomes 14 and 14 becomes 15, and
    ''' each is redrawn on MainTop when it lies on screen. A value of 15 turns the cell into CellBg
    ''' 13 with picture 34 and no object. ObjRedraw is cleared first and set only in that last case,
    ''' so after the call it shows whether any cell reached that step.
    ''' </summary>
    Public Sub UpdateContainer()
        Dim X, Y As Short
        Diablo.Mn.ObjRedraw = False

        'Check if there are any side plates changes
        For LoopCount As Short = 0 To SarcObj.Length - 1
            X = SarcObj(LoopCount).x
            Y = SarcObj(LoopCount).y
            ' x = -1 appears only in the single entry Load_Map leaves when no CellBg 11 cell
            ' exists, so this exits before MapList is indexed with -1.
            If X = -1 Then Exit Sub
            If MapList(X, Y).HasObject = 13 Or MapList(X, Y).HasObject = 14 Then
                MapList(X, Y).HasObject += 1
                ' Converts the map offset from the screen origin back to a DrawCellObjects
                ' position: DrX = (dx + dy + 1) \ 2 and DrY = (dy - dx + 1) \ 2. Example: dx = 1
                ' and dy = 4 give SumXY 5 and DiffYX 3, so the position is (3, 2), whose first
                ' square is exactly (ScrLhsX + 1, ScrTopY + 4). A negative sum or difference means
                ' the cell lies above or left of the screen, and it is skipped.
                Dim SumXY As Integer = (X - Diablo.Mn.GameVars.ScrLhsX) + (Y - Diablo.Mn.GameVars.ScrTopY)
                Dim DiffYX As Integer = (Y - Diablo.Mn.GameVars.ScrTopY) - (X - Diablo.Mn.GameVars.ScrLhsX)
                If SumXY >= 0 And DiffYX >= 0 Then
                    Dim TopGr As Graphics = Graphics.FromImage(MainTop)
                    DrawCellObjects(TopGr, CType((SumXY + 1) \ 2, SByte), CType((DiffYX + 1) \ 2, SByte))
                    TopGr.Dispose()
                End If
            ElseIf MapList(X, Y).HasObject = 15 Then
                MapList(X, Y).HasObject = 0
                ' Code 13 is the one GetMapBackGroundString maps to "34", so the PicNo set here
                ' matches what a reload would compute.
                MapList(X, Y).CellBg = 13
                MapList(X, Y).PicNo = "34"
                Diablo.Mn.ObjRedraw = True
            End If
        Next
    End Sub

    ''' <summary>
    ''' Grows RDBounds to cover the rectangle x, y, w, h, clamped to 0 and to MainTop's size.
    ''' Example: with XL 100 and XR 150, a rectangle at x 80 with w 40 moves XL to 80 and leaves XR
    ''' at 150. This method never shrinks the bounds.
    ''' </summary>
    Public Sub UpdateRedrawBounds(ByVal x As Short, ByVal y As Short, ByVal w As Short, ByVal h As Short)
        'Adjust XL
        If x < 0 Then
            RDBounds.XL = 0
        ElseIf x < RDBounds.XL Then
            RDBounds.XL = x
        End If

        'ADjust XR
        If x + w > MainTop.Width Then
            RDBounds.XR = MainTop.Width
        ElseIf x + w > RDBounds.XR Then
            RDBounds.XR = x + w
        End If

        'Adjust YT
        If y < 0 Then
            RDBounds.YT = 0
        ElseIf y < RDBounds.YT Then
            RDBounds.YT = y
        End If

        'ADjust YB
        If y + h > MainTop.Height Then
            RDBounds.YB = MainTop.Height
        ElseIf y + h > RDBounds.YB Then
            RDBounds.YB = y + h
        End If
    End Sub

    ''' <summary>
    ''' Runs first-visit actions for LevelNo 1, 5, 9 and 13. Each sets its Been flag so the action
    ''' happens once, and levels 1 and 9 also play a sound from the character's SoundPrefix folder.
    ''' Other levels do nothing.
    ''' </summary>
    Public Sub MapEntrySound()
        If Diablo.Mn.GameVars.LevelNo = 1 Then 'Church
            If Diablo.Mn.GameVars.BeenChurch = False Then
                Diablo.Mn.SoundPlay(Diablo.Cr.CharVar.SoundPrefix & "\Sanctity.wav")
                Diablo.Mn.GameVars.BeenChurch = True
            End If
        ElseIf Diablo.Mn.GameVars.LevelNo = 5 Then 'Catacombs
            If Diablo.Mn.GameVars.BeenCatacomb = False Then
                Diablo.Mn.GameVars.BeenCatacomb = True
            End If
        ElseIf Diablo.Mn.GameVars.LevelNo = 9 Then
            If Diablo.Mn.GameVars.BeenCaves = False Then
                Diablo.Mn.SoundPlay(Diablo.Cr.CharVar.SoundPrefix & "\Hot.wav")
                Diablo.Mn.GameVars.BeenCaves = True
            End If
        ElseIf Diablo.Mn.GameVars.LevelNo = 13 Then 'Hell
            If Diablo.Mn.GameVars.BeenHell = False Then
                Diablo.Mn.GameVars.BeenHell = True
            End If
        End If
    End Sub

    ''' <summary>
    ''' Loads the 15 object pictures with the number padded to three digits: index 7 reads
    ''' Objects\Obj007.gif and index 12 reads Objects\Obj012.gif.
    ''' </summary>
    Public Sub LoadObjects()
        For LoopCount As Byte = 0 To PicObjs.Length - 1
            If LoopCount < 10 Then
                PicObjs(LoopCount) = Diablo.Dr.DiabGetImage("Objects\Obj00" & LoopCount & ".gif")
            Else
                PicObjs(LoopCount) = Diablo.Dr.DiabGetImage("Objects\Obj0" & LoopCount & ".gif")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Loads the current level: a fresh MainTop, the cells from Town.dia or Map&lt;n&gt;.dia, the
    ''' derived PicNo for every cell and, when LoadPicSquares is True, the tile and object pictures.
    ''' The file must supply 1024 lines, one per cell, with Y in the outer loop and X in the inner.
    ''' Each line holds CellBg, Treasure, HasMonster, HasCorpse and HasObject separated by commas,
    ''' as SaveMap writes them.
    ''' </summary>
    Public Sub Load_Map(ByVal LoadPicSquares As Boolean)
        Dim PicNoCount As Byte
        Dim StringLoc As String = ""
        If Diablo.ResType = 1 Then
            MainTop = New Bitmap(320, 175)
        Else
            MainTop = New Bitmap(640, 352)
        End If

        ' Resets the list to the single x = -1 entry that UpdateContainer treats as having no side
        ' plates.
        ReDim SarcObj(0)
        SarcObj(0).x = -1

        Dim MaNo As StreamReader
        'Check the level var
        If Diablo.Mn.GameVars.LevelNo = 0 Then
            MaNo = New StreamReader(Diablo.MainLoc & "Town.dia")
        Else
            MaNo = New StreamReader(Diablo.MainLoc & "Map" & GetMapNo() & ".dia")
        End If
        ' The Finally block closes the reader even when a line is missing or a field fails to
        ' convert.
        Try

        Dim starti, lenst As Short

        Dim ToLoad As String

        For Y As SByte = 0 To MapLen
            For X As SByte = 0 To MapLen
                ' Parsing trace for the line "2,0,False,0,3": the first comma, at 1-based position
                ' 2, gives Substring(0, 1) = "2". The comma at 4 gives Substring(2, 1) = "0", and
                ' the one at 10 gives Substring(4, 5) = "False". The comma at 12 gives "0", and
                ' the rest of the line from index 12 is "3".
                ToLoad = MaNo.ReadLine

                starti = 0
                lenst = InStr(starti + 1, ToLoad, ",")
                MapList(X, Y).CellBg = CType(ToLoad.Substring(starti, CType(lenst - starti, Int16) - 1), Byte)
                starti = lenst

                lenst = InStr(starti + 1, ToLoad, ",")
                MapList(X, Y).Treasure = CType(ToLoad.Substring(starti, CType(lenst - starti, Int16) - 1), Short)
                starti = lenst

                lenst = InStr(starti + 1, ToLoad, ",")
                ' HasMonster accepts 0 or 1 as well as the True or False text SaveMap writes; the
                ' final branch converts that text.
                If ToLoad.Substring(starti, CType(lenst - starti, Int16) - 1) = "0" Then
                    MapList(X, Y).HasMonster = False
                ElseIf ToLoad.Substring(starti, CType(lenst - starti, Int16) - 1) = "1" Then
                    MapList(X, Y).HasMonster = True
                Else
                    MapList(X, Y).HasMonster = CType(ToLoad.Substring(starti, CType(lenst - starti, Int16) - 1), Boolean)
                End If
                starti = lenst

                lenst = InStr(starti + 1, ToLoad, ",")
                MapList(X, Y).HasCorpse = CType(ToLoad.Substring(starti, CType(lenst - starti, Int16) - 1), Short)
                starti = lenst

                lenst = Len(ToLoad)
                MapList(X, Y).HasObject = CType(ToLoad.Substring(starti, CType(lenst - starti, Int16)), Short)

                'Record location of any side plates
                If MapList(X, Y).CellBg = 11 Then
                    ' The first side plate replaces the empty marker. Later ones grow the array by
                    ' one with ReDim Preserve, which keeps the earlier entries.
                    If SarcObj.Length = 1 And SarcObj(0).x = -1 Then
                        SarcObj(0).x = X
                        SarcObj(0).y = Y
                    Else
                        ReDim Preserve SarcObj(SarcObj.Length)
                        SarcObj(SarcObj.Length - 1).x = X
                        SarcObj(SarcObj.Length - 1).y = Y
                    End If
                ElseIf MapList(X, Y).CellBg = 8 Then
                    'Record the Entry point
                    Diablo.Mn.GameVars.MapEntryX = CType(X, Byte)
                    Diablo.Mn.GameVars.MapEntryY = CType(Y, Byte)
                ElseIf MapList(X, Y).CellBg = 9 Then
                    'Record the exit point
                    Diablo.Mn.GameVars.MapExitX = CType(X, Byte)
                    Diablo.Mn.GameVars.MapExitY = CType(Y, Byte)
                End If
            Next
        Next

        Finally
            MaNo.Close()
        End Try

        'Change the map
        If Diablo.Mn.GameVars.LevelNo = 0 Then
            MakeTownMapBackGround()
        Else
            ' This pass runs only after the whole file is read, because each cell's picture
            ' depends on its neighbours' CellBg.
            For y As SByte = 0 To MapLen
                For x As SByte = 0 To MapLen
                    MapList(x, y).PicNo = GetMapBackGroundString(x, y)
                Next
            Next
        End If

        'Load the images
        If Diablo.Mn.GameVars.LevelNo = 0 Then
            StringLoc = "Town"
            ' The town uses pictures 0 to 93 and levels 1 to 4 use the crypt set 0 to 34. For the
            ' crypt, LoadPicSquares False keeps the pictures already in memory.
            ReDim PicSquares(93)
        ElseIf Diablo.Mn.GameVars.LevelNo <= 4 Then
            StringLoc = "Crypt"
            'Dont load again if the crypt images were already loaded
            If LoadPicSquares = True Then ReDim PicSquares(34)
        End If

        'Only reload the pictures if they haven't been loaded yet.
        If LoadPicSquares = True Then
            For PicNoCount = 0 To PicSquares.Length - 1
                If PicNoCount < 10 Then
                    ' File names combine the folder, its first two letters and a three-digit
                    ' number, so town picture 5 is Town\To005.gif and crypt picture 12 is
                    ' Crypt\Cr012.gif.
                    PicSquares(PicNoCount) = Diablo.Dr.DiabGetImage(StringLoc & "\" & StringLoc.Substring(0, 2) & _
                        "00" & PicNoCount & ".gif")
                Else
                    PicSquares(PicNoCount) = Diablo.Dr.DiabGetImage(StringLoc & "\" & StringLoc.Substring(0, 2) & _
                    "0" & PicNoCount & ".gif")
                End If
            Next
            ' The object pictures are reloaded whenever the tiles are.
            LoadObjects()
        End If
    End Sub

    ''' <summary>
    ''' Overwrites the current level's file with every cell, in the same Y-then-X order and
    ''' five-field layout that Load_Map reads. HasMonster is written as True or False. PicNo is left
    ''' out because Load_Map rebuilds it.
    ''' </summary>
    Public Sub SaveMap()
        Dim ToSave As String
        Dim X, Y As Byte

        Dim SavePlayer As StreamWriter
        If Diablo.Mn.GameVars.LevelNo = 0 Then
            SavePlayer = New StreamWriter(Diablo.MainLoc & "Town.dia")
        Else
            SavePlayer = New StreamWriter(Diablo.MainLoc & "Map" & GetMapNo() & ".dia")
        End If

        For Y = 0 To MapLen
            For X = 0 To MapLen
                ToSave = CStr(MapList(X, Y).CellBg)
                ToSave &= "," & CStr(MapList(X, Y).Treasure)
                ToSave &= "," & CStr(MapList(X, Y).HasMonster)
                ToSave &= "," & CStr(MapList(X, Y).HasCorpse)
                ToSave &= "," & CStr(MapList(X, Y).HasObject)
                SavePlayer.Write(ToSave & vbCrLf)
            Next
        Next
        SavePlayer.Close()
    End Sub
End Class
