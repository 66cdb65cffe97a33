Namespace PDiablo
Public Module Map
    Public Structure MapCell
        ''' <summary>
        ''' Terrain code read from the file. GetMapBackGroundString turns it and the codes of the
        ''' eight neighbours into tile numbers; Load_Map also treats 8, 9 and 14 as the entry, exit
        ''' and quest exit, and 11 on levels up to 4 as a container. Cells off the map read as 0,
        ''' the dark code.
        ''' </summary>
        Dim CellBg As Byte
        ''' <summary>
        ''' Index into ItemList of the item lying on this cell; 0 means nothing lies here, which
        ''' AddTreasure and FreeForTreasure test before placing an item.
        ''' </summary>
        Dim Treasure As Short
        ''' <summary>
        ''' Read from the file as "0" or "1", or as the "True" or "False" text that SaveMap writes;
        ''' ResetMapHasMon clears it in a box around the screen.
        ''' </summary>
        Dim HasMonster As Boolean
        ''' <summary>
        ''' Kept as a number and written back unchanged by SaveMap; DrawDeadMonsters is given only
        ''' the cell coordinates, not this field.
        ''' </summary>
        Dim HasCorpse As Short
        ''' <summary>
        ''' Object picture number, 1-based: the sprite is PicObjs(HasObject - 1) and 0 means no
        ''' object. UpdateContainer steps the values 13 to 15 and 16 to 18 as container states.
        ''' </summary>
        Dim HasObject As Short
        ''' <summary>
        ''' Tile string for the cell: one PicSquares index, or several joined by commas and layered
        ''' first to last by GetMapBackGround. SaveMap does not write it; Load_Map rebuilds it after
        ''' every read.
        ''' </summary>
        Dim PicNo As String
    End Structure

    ''' <summary>
    ''' Four shaded copies of PicSquares stored back to back, built by LoadShadePics; GetShadPic
    ''' adds 0, 1, 2 or 3 times PicSquares.Length to a tile number to land in the right band.
    ''' </summary>
    Private ShadeSquares As List(Of Image)
    ''' <summary>
    ''' Loaded by the first Load_Map and kept for later levels; DrawTalkBox paints it at (84, 45)
    ''' before any text.
    ''' </summary>
    Private TalkBox As Image
    ''' <summary>
    ''' Cells holding containers that UpdateContainer animates. When none were found it holds one
    ''' entry with x = -1, which UpdateContainer treats as an empty list.
    ''' </summary>
    Public SarcObj() As DiaMain.CellLoc
    ''' <summary>
    ''' Backing bitmap for the map view, recreated by each Load_Map at 320 by 175 or 640 by 352
    ''' depending on Diablo.ResType; the map drawing methods here paint into it.
    ''' </summary>
    Public MainTop As Image

    ''' <summary>
    ''' Pixel edges, in MainTop coordinates, of the part a partial DrawMapBackGround copies; XR and
    ''' YB act as exclusive edges because width and height are taken as XR - XL and YB - YT.
    ''' </summary>
    Public Structure RedrawBounds
        Dim XL As Integer
        Dim XR As Integer
        Dim YT As Integer
        Dim YB As Integer
    End Structure
    Public RDBounds As RedrawBounds

    ''' <summary>
    ''' Highest grid index, not the size: every array and loop runs 0 To MapLen, so the map is 32 by
    ''' 32 cells, which is also why random placement uses Next(0, 32).
    ''' </summary>
    Private MapLen As Byte = 31
    ''' <summary>
    ''' Tile pictures for the current tile set; Load_Map resizes it to 94, 36, 22, 40 or 29 entries
    ''' for town, crypt, catacomb, cave and hell levels.
    ''' </summary>
    Private PicSquares(34) As Image
    ''' <summary>
    ''' Twenty-five object sprites, indexed by HasObject - 1 and filled by LoadObjects.
    ''' </summary>
    Private PicObjs(24) As Image
    ''' <summary>
    ''' Indexed (x, y); Load_Map fills it with y in the outer loop and x in the inner one, one file
    ''' line per cell.
    ''' </summary>
    Public MapList(MapLen, MapLen) As MapCell

    ''' <summary>
    ''' Redraw = 1 repaints every slot into MainTop; any other value only passes the RDBounds
    ''' rectangle of the existing MainTop to DiabDrawImagePart, so it relies on whatever the last
    ''' paint left in MainTop.
    ''' </summary>
    Public Sub DrawMapBackGround(ByVal Redraw As Integer)
        Dim DrawGr As Graphics

        If Redraw = 1 Then 'Redraw the entire map background?
            DrawGr = Graphics.FromImage(MainTop)

            ' Slots are painted in bands sharing one value of DrX - DrY, from 5 down to -5, with
            ' DrX + DrY rising inside a band. Each band is one map column (ScrLhsX plus that
            ' difference) drawn from smaller to larger y, and later calls paint over earlier ones,
            ' so changing the order changes which tile or sprite ends up on top where tall
            ' pictures overlap.
            DrawMapBackgroundCell(DrawGr, 5, 0)
            DrawMapBackgroundCell(DrawGr, 4, 0)
            DrawMapBackgroundCell(DrawGr, 5, 1)

            DrawMapBackgroundCell(DrawGr, 3, 0)
            DrawMapBackgroundCell(DrawGr, 4, 1)
            DrawMapBackgroundCell(DrawGr, 5, 2)

            DrawMapBackgroundCell(DrawGr, 2, 0)
            DrawMapBackgroundCell(DrawGr, 3, 1)
            DrawMapBackgroundCell(DrawGr, 4, 2)
            DrawMapBackgroundCell(DrawGr, 5, 3)

            DrawMapBackgroundCell(DrawGr, 1, 0)
            DrawMapBackgroundCell(DrawGr, 2, 1)
            DrawMapBackgroundCell(DrawGr, 3, 2)
            DrawMapBackgroundCell(DrawGr, 4, 3)
            DrawMapBackgroundCell(DrawGr, 5, 4)

            DrawMapBackgroundCell(DrawGr, 0, 0)
            DrawMapBackgroundCell(DrawGr, 1, 1)
            DrawMapBackgroundCell(DrawGr, 2, 2)
            DrawMapBackgroundCell(DrawGr, 3, 3)
            DrawMapBackgroundCell(DrawGr, 4, 4)
            DrawMapBackgroundCell(DrawGr, 5, 5)

            DrawMapBackgroundCell(DrawGr, 0, 1)
            DrawMapBackgroundCell(DrawGr, 1, 2)
            DrawMapBackgroundCell(DrawGr, 2, 3)
            DrawMapBackgroundCell(DrawGr, 3, 4)
            DrawMapBackgroundCell(DrawGr, 4, 5)

            DrawMapBackgroundCell(DrawGr, 0, 2)
            DrawMapBackgroundCell(DrawGr, 1, 3)
            DrawMapBackgroundCell(DrawGr, 2, 4)
            DrawMapBackgroundCell(DrawGr, 3, 5)

            DrawMapBackgroundCell(DrawGr, 0, 3)
            DrawMapBackgroundCell(DrawGr, 1, 4)
            DrawMapBackgroundCell(DrawGr, 2, 5)

            DrawMapBackgroundCell(DrawGr, 0, 4)
            DrawMapBackgroundCell(DrawGr, 1, 5)

            DrawMapBackgroundCell(DrawGr, 0, 5)

            ' Rows 6 and 7 hold only interior slots and are painted after all bands, so their
            ' pictures overlap anything drawn before them.
            DrawMapBackgroundCell(DrawGr, 1, 6)
            DrawMapBackgroundCell(DrawGr, 2, 6)
            DrawMapBackgroundCell(DrawGr, 3, 6)
            DrawMapBackgroundCell(DrawGr, 4, 6)
            DrawMapBackgroundCell(DrawGr, 5, 6)

            DrawMapBackgroundCell(DrawGr, 1, 7)
            DrawMapBackgroundCell(DrawGr, 2, 7)
            DrawMapBackgroundCell(DrawGr, 3, 7)
            DrawMapBackgroundCell(DrawGr, 4, 7)
            DrawMapBackgroundCell(DrawGr, 5, 7)

            ' The Graphics wraps MainTop and is released only once every slot is painted.
            DrawGr.Dispose()
            DrawGr = Nothing
        Else 'Redraw part of the map background
            Dim SourceRec As Rectangle

            ' Width and height come from the right and bottom edges, so XL = 10, XR = 50, YT = 20,
            ' YB = 40 gives a 40 by 20 block, and (10, 20) is passed as its drawing position.
            SourceRec = New Rectangle(RDBounds.XL, _
                                      RDBounds.YT, _
                                      RDBounds.XR - RDBounds.XL, _
                                      RDBounds.YB - RDBounds.YT)
            DiabDrawImagePart(MainTop, RDBounds.XL, RDBounds.YT, SourceRec)
        End If
    End Sub
    ''' <summary>
    ''' Paints one screen slot. Edge slots (DrX or DrY zero) hold one cell shifted half a tile up
    ''' and left; all other slots hold two cells of the same map column, one at the slot corner and
    ''' one half a tile down and right. For each cell the layers go floor tile, dead monsters,
    ''' object sprite, then ground item, so each later layer covers the earlier ones.
    ''' </summary>
    Public Sub DrawMapBackgroundCell(ByVal TopGr As Graphics, ByVal DrX As Integer, ByVal DrY As Integer)
        Dim MpBg As Image
        Dim ObjNo As Integer
        Dim PicMB As String
        Dim DrXY, CellY As Integer
        Dim DrawX, DrawY As Integer
        Dim LgRad As Byte
        Dim CellPsud As MapCell

        ' Either index zero marks a slot on the top or left edge; its single cell is offset by
        ' minus half a tile in both directions, so it lies only partly inside MainTop.
        If (DrX = 0) Or (DrY = 0) Then
            DrawX = (DrX * Diablo.wid) - (Diablo.wid / 2)
            DrawY = (DrY * Diablo.hei) - (Diablo.hei / 2)

            ' Slot to cell: column ScrLhsX + DrX - DrY, row ScrTopY + DrX + DrY. With ScrLhsX = 10
            ' and ScrTopY = 4, slot (0, 3) shows cell (7, 7) and slot (2, 0) shows cell (12, 6).
            DrXY = GameVars.ScrLhsX + (DrX - DrY)
            CellY = GameVars.ScrTopY + (DrX + DrY)

            'Draw map background and objects
            CellPsud = GetMapSquare(DrXY, CellY)
            ' GetMapSquare returns a copy of the cell, since MapCell is a Structure, or a freshly
            ' built dark cell for coordinates off the map, so the lookups below never index
            ' MapList out of range.
            PicMB = CellPsud.PicNo
            LgRad = GetLightRadValue(DrXY, CellY)
            ' A single tile number without commas is drawn straight from PicSquares, the string
            ' being converted to an integer index; an empty string or a comma list goes to
            ' GetMapBackGround, which builds and returns a new bitmap.
            If (InStr(PicMB, ",") = 0) And (PicMB <> "") Then
                ' 100 means full light and uses the original tile; any lower value from
                ' GetLightRadValue picks a pre-shaded copy through GetShadPic.
                If LgRad = 100 Then
                    ' The tile's bottom stays on the cell's base line: a picture 20 pixels taller
                    ' than Diablo.hei is drawn 20 pixels higher, so tall tiles extend upward over
                    ' cells drawn earlier. Both coordinates are divided by Diablo.ResType like
                    ' every other position in this module.
                    DrawOverlay(TopGr, _
                                New Rectangle(0, 0, PicSquares(PicMB).Width, _
                                                    PicSquares(PicMB).Height), _
                                PicSquares(PicMB), _
                                DrawX / Diablo.ResType, _
                                (DrawY - (PicSquares(PicMB).Height - Diablo.hei)) / Diablo.ResType)
                Else
                    ' The source rectangle is sized from the unshaded tile; the shaded entry was
                    ' built by LoadShadePics from a clone of that same tile.
                    DrawOverlay(TopGr, _
                                New Rectangle(0, 0, PicSquares(PicMB).Width, _
                                                    PicSquares(PicMB).Height), _
                                ShadeSquares(GetShadPic(PicMB, LgRad)), _
                                DrawX / Diablo.ResType, _
                                (DrawY - (PicSquares(PicMB).Height - Diablo.hei)) / Diablo.ResType)
                End If
            Else
                ' The composite bitmap belongs to this method and is disposed right after drawing;
                ' its layers were already shaded inside GetMapBackGround.
                MpBg = GetMapBackGround(DrXY, CellY)
                DrawOverlay(TopGr, _
                            New Rectangle(0, 0, MpBg.Width, MpBg.Height), _
                            MpBg, _
                            DrawX / Diablo.ResType, _
                            (DrawY - (MpBg.Height - Diablo.hei)) / Diablo.ResType)
                MpBg.Dispose()
                MpBg = Nothing
            End If

            ' Corpses go on top of the floor but under the object sprite and ground item drawn
            ' next.
            DrawDeadMonsters(TopGr, DrXY, CellY)

            CellPsud = GetMapSquare(DrXY, CellY)
            ' HasObject is 1-based, so object 1 uses PicObjs(0) and 0 skips the sprite.
            ObjNo = CellPsud.HasObject
            If ObjNo <> 0 Then
                ' GetObjOffset centres most sprites in the cell width and right-aligns objects 13
                ' to 15; the vertical position lifts the sprite by its extra height, as for the
                ' floor tile.
                DrawOverlay(TopGr, _
                            New Rectangle(0, 0, PicObjs(ObjNo - 1).Width, _
                                                PicObjs(ObjNo - 1).Height), _
                            PicObjs(ObjNo - 1), _
                            (DrawX + GetObjOffset(ObjNo, "x")) / Diablo.ResType, _
                            (DrawY - (PicObjs(ObjNo - 1).Height - Diablo.hei)) / Diablo.ResType)
            End If

            CellPsud = GetMapSquare(DrXY, CellY)
            ' Treasure holds an ItemList index; comparing it with "0" converts the text to a
            ' number, so any non-zero index draws the item.
            If CellPsud.Treasure <> "0" Then 'item on ground
                ' The ground item is drawn at the cell's top-left position without the height lift
                ' used for tiles and sprites; the picture from Items.FindGrPic is not disposed
                ' here, unlike the composite tiles.
                MpBg = Items.FindGrPic(GetMapSquare(DrXY, CellY).Treasure)
                DrawOverlay(TopGr, _
                            New Rectangle(0, 0, MpBg.Width, MpBg.Height), _
                            MpBg, _
                            DrawX / Diablo.ResType, _
                            (DrawY) / Diablo.ResType)
            End If
        Else 'ordinary map cell (as opposed to top-left and bottom-left edge of map)
            ' Interior slots are shifted to 0-based indices first: slot (3, 2) becomes (2, 1), is
            ' drawn from pixel (2 wid, 1 hei) and covers cells (ScrLhsX + 1, ScrTopY + 4) and then
            ' (ScrLhsX + 1, ScrTopY + 5).
            DrY -= 1 : DrX -= 1

            DrawX = DrX * Diablo.wid
            DrawY = DrY * Diablo.hei

            'Draw bottom half of previous cell
            DrXY = GameVars.ScrLhsX + (DrX - DrY)
            ' Row ScrTopY + DrX + DrY + 1, one below what the same indices give an edge slot; the
            ' column formula is unchanged.
            CellY = GameVars.ScrTopY + (DrX + 1) + DrY

            'Draw map background and objects

            'Map Bg
            PicMB = GetMapSquare(DrXY, CellY).PicNo
            ' Light is computed per cell, so the two cells of one slot can get different shading.
            LgRad = GetLightRadValue(DrXY, CellY)
            If (InStr(PicMB, ",") = 0) And (PicMB <> "") Then
                If LgRad = 100 Then
                    DrawOverlay(TopGr, _
                                New Rectangle(0, 0, PicSquares(PicMB).Width, _
                                                     PicSquares(PicMB).Height), _
                                PicSquares(PicMB), _
                                DrawX / Diablo.ResType, _
                                (DrawY - (PicSquares(PicMB).Height - Diablo.hei)) / Diablo.ResType)
                Else
                    DrawOverlay(TopGr, _
                                New Rectangle(0, 0, PicSquares(PicMB).Width, _
                                                     PicSquares(PicMB).Height), _
                                ShadeSquares(GetShadPic(PicMB, LgRad)), _
                                DrawX / Diablo.ResType, _
                                (DrawY - (PicSquares(PicMB).Height - Diablo.hei)) / Diablo.ResType)
                End If
            Else
                MpBg = GetMapBackGround(DrXY, CellY)
                DrawOverlay(TopGr, _
                            New Rectangle(0, 0, MpBg.Width, MpBg.Height), _
                            MpBg, _
                            DrawX / Diablo.ResType, _
                            (DrawY - (MpBg.Height - Diablo.hei)) / Diablo.ResType)
                MpBg.Dispose()
                MpBg = Nothing
            End If

            ' Anything drawn for this first cell can be covered by the second cell, which is
            ' painted after it half a tile lower.
            DrawDeadMonsters(TopGr, DrXY, CellY)

            'Object is on the updated cell
            ObjNo = GetMapSquare(DrXY, CellY).HasObject
            If ObjNo <> 0 Then
                DrawOverlay(TopGr, _
                            New Rectangle(0, 0, PicObjs(ObjNo - 1).Width, _
                                                PicObjs(ObjNo - 1).Height), _
                            PicObjs(ObjNo - 1), _
                            (DrawX + GetObjOffset(ObjNo, "x")) / Diablo.ResType, _
                            (DrawY - (PicObjs(ObjNo - 1).Height - Diablo.hei)) / Diablo.ResType)
            End If

            'Treasure is on the updated cell
            If GetMapSquare(DrXY, CellY).Treasure <> "0" Then 'item on ground
                ' The cell is read once more only to fetch the ItemList index passed to
                ' Items.FindGrPic.
                CellPsud = GetMapSquare(DrXY, CellY)
                MpBg = Items.FindGrPic(CellPsud.Treasure)
                DrawOverlay(TopGr, _
                            New Rectangle(0, 0, MpBg.Width, MpBg.Height), _
                            MpBg, _
                            (DrawX) / Diablo.ResType, _
                            (DrawY) / Diablo.ResType)
            End If

            ' Moves half a tile right and down to the slot's second cell.
            DrawX += Diablo.wid / 2
            DrawY += Diablo.hei / 2

            'Lower right background section
            DrXY = GameVars.ScrLhsX + (DrX - DrY)
            ' Same column as the first cell, next row down: ScrTopY + DrX + DrY + 2.
            CellY = GameVars.ScrTopY + (DrX + 2) + DrY

            'Draw map background and objects

            'Map Bg
            PicMB = GetMapSquare(DrXY, CellY).PicNo
            ' From here the layers repeat for the second cell, painting over whatever of the first
            ' cell it overlaps.
            LgRad = GetLightRadValue(DrXY, CellY)
            If (InStr(PicMB, ",") = 0) And (PicMB <> "") Then
                If LgRad = 100 Then
                    DrawOverlay(TopGr, _
                                New Rectangle(0, 0, PicSquares(PicMB).Width, _
                                                    PicSquares(PicMB).Height), _
                                PicSquares(PicMB), _
                                DrawX / Diablo.ResType, _
                                (DrawY - (PicSquares(PicMB).Height - Diablo.hei)) / Diablo.ResType)
                Else
                    DrawOverlay(TopGr, _
                                New Rectangle(0, 0, PicSquares(PicMB).Width, _
                                                    PicSquares(PicMB).Height), _
                                ShadeSquares(GetShadPic(PicMB, LgRad)), _
                                DrawX / Diablo.ResType, _
                                (DrawY - (PicSquares(PicMB).Height - Diablo.hei)) / Diablo.ResType)
                End If
            Else
                MpBg = GetMapBackGround(DrXY, CellY)
                DrawOverlay(TopGr, _
                            New Rectangle(0, 0, MpBg.Width, MpBg.Height), _
                            MpBg, _
                            DrawX / Diablo.ResType, _
                            (DrawY - (MpBg.Height - Diablo.hei)) / Diablo.ResType)
                MpBg.Dispose()
                MpBg = Nothing
            End If

            ' Corpses of the second cell sit above everything drawn for the first cell.
            DrawDeadMonsters(TopGr, DrXY, CellY)

            'Object is on the updated cell
            ObjNo = GetMapSquare(DrXY, CellY).HasObject
            If ObjNo <> 0 Then
                DrawOverlay(TopGr, _
                            New Rectangle(0, 0, PicObjs(ObjNo - 1).Width, _
                                                PicObjs(ObjNo - 1).Height), _
                            PicObjs(ObjNo - 1), _
                            (DrawX + GetObjOffset(ObjNo, "x")) / Diablo.ResType, _
                            (DrawY - (PicObjs(ObjNo - 1).Height - Diablo.hei)) / Diablo.ResType)
            End If

            'Treasure is on the updated cell
            If GetMapSquare(DrXY, CellY).Treasure <> "0" Then 'item on ground
                CellPsud = GetMapSquare(DrXY, CellY)
                MpBg = Items.FindGrPic(CellPsud.Treasure)
                DrawOverlay(TopGr, _
                            New Rectangle(0, 0, MpBg.Width, MpBg.Height), _
                            MpBg, _
                            (DrawX) / Diablo.ResType, _
                            (DrawY) / Diablo.ResType)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Draws the talk box and its text for the current conversation state: TalkAction 0 shows the
    ''' menu for the person in PerTalk, other values show a paged item list, the gossip list or
    ''' scrolling talk text. Rows are 10 pixels apart from y = 55, and each screen ends with Close
    ''' in gold at y = 120.
    ''' </summary>
    Public Sub DrawTalkBox()
        Dim cx, kx As Byte
        ' Used only to pick one of two sound files, Dia.Next(1, 3) giving 1 or 2, when a talk text
        ' for PerTalk 8 ends.
        Dim Dia As New Random
        DiabDrawImage(TalkBox, 84, 45)

        ' PerTalk values 0 to 7 each have a menu; any other value leaves the box with no text.
        If DiaMain.TalkAction = 0 Then 'Main character talk options
            Select Case DiaMain.PerTalk
                Case 0 'Ogden
                    WriteGametext("Talk to Ogden", 128, 55, 7, Color.White)
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                Case 1 'Gillian
                    WriteGametext("Talk to Gillian", 124, 55, 7, Color.White)
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                Case 2 'Griswold
                    WriteGametext("Talk to Griswold", 124, 55, 7, Color.White)
                    WriteGametext("Buy Items", 137, 65, 7, Color.White)
                    WriteGametext("Buy Special Items", 123, 75, 7, Color.White)
                    WriteGametext("Sell Items", 137, 85, 7, Color.White)
                    WriteGametext("Repair Items", 134, 95, 7, Color.White)
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                Case 3 'Cain
                    WriteGametext("Talk to Cain", 130, 55, 7, Color.White)
                    WriteGametext("Identify Items", 127, 65, 7, Color.White)
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                Case 4 'Pepin
                    WriteGametext("Talk to Pepin", 128, 55, 7, Color.White)
                    WriteGametext("Buy Items", 137, 65, 7, Color.White)
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                Case 5 'Farnham
                    WriteGametext("Talk to Farnham", 124, 55, 7, Color.White)
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                Case 6 'Adria
                    WriteGametext("Talk to Adria", 128, 55, 7, Color.White)
                    WriteGametext("Buy Items", 137, 65, 7, Color.White)
                    WriteGametext("Recharge Staves", 134, 75, 7, Color.White)
                    WriteGametext("Sell Items", 137, 85, 7, Color.White)
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                Case 7 'Wirt
                    WriteGametext("Talk to Wirt", 130, 55, 7, Color.White)
                    WriteGametext("Buy Items", 137, 65, 7, Color.White)
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
            End Select
        Else 'This data appears if you've chosen a talk action (buy, sell, gossip ect.)
            Select Case DiaMain.TalkAction
                Case 1 'Buy items (Adria)
                    ' Five items per page: TalkCounter is the page number, so page 2 lists items
                    ' 10 to 14, names at x = 95 and prices at x = 200.
                    kx = DiaMain.TalkCounter * 5
                    For cx = 0 To 4
                        ' Rows past the end of the list stay blank on the last page.
                        If cx + kx < Items.AdriaIt.Count Then
                            WriteGametext(Items.AdriaIt(cx + kx).ItName, 95, 55 + (cx * 10), 7, Color.White)
                            WriteGametext(CStr(Items.AdriaIt(cx + kx).Value), 200, 55 + (cx * 10), 7, Color.White)
                        End If
                    Next cx
                    ' Start replaces Next once this page reaches the end: with 12 items, page 1
                    ' shows Next because 10 is not above 12, and page 2 shows Start because 15 is.
                    If DiaMain.TalkCounter * 5 + 5 > Items.AdriaIt.Count Then
                        WriteGametext("Start", 145, 110, 7, Color.Gray)
                    Else
                        WriteGametext("Next", 145, 110, 7, Color.Gray)
                    End If
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                ' Same five-item paging as the previous case, over Items.GriswIt.
                Case 2 'Buy items (Griswold)
                    kx = DiaMain.TalkCounter * 5
                    For cx = 0 To 4
                        If cx + kx < Items.GriswIt.Count Then
                            WriteGametext(Items.GriswIt(cx + kx).ItName, 95, 55 + (cx * 10), 7, Color.White)
                            WriteGametext(CStr(Items.GriswIt(cx + kx).Value), 200, 55 + (cx * 10), 7, Color.White)
                        End If
                    Next cx
                    If DiaMain.TalkCounter * 5 + 5 > Items.GriswIt.Count Then
                        WriteGametext("Start", 145, 110, 7, Color.Gray)
                    Else
                        WriteGametext("Next", 145, 110, 7, Color.Gray)
                    End If
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                ' Same paging over Items.GriswPrIt; names are drawn in SteelBlue instead of white.
                Case 3 'Buy special items (Griswold)
                    kx = DiaMain.TalkCounter * 5
                    For cx = 0 To 4
                        If cx + kx < Items.GriswPrIt.Count Then
                            WriteGametext(Items.GriswPrIt(cx + kx).ItName, 95, 55 + (cx * 10), 7, Color.SteelBlue)
                            WriteGametext(CStr(Items.GriswPrIt(cx + kx).Value), 200, 55 + (cx * 10), 7, Color.White)
                        End If
                    Next cx
                    If DiaMain.TalkCounter * 5 + 5 > Items.GriswPrIt.Count Then
                        WriteGametext("Start", 145, 110, 7, Color.Gray)
                    Else
                        WriteGametext("Next", 145, 110, 7, Color.Gray)
                    End If
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                ' Same paging over Items.PepinIt.
                Case 4 'Buy Items (Pepin)
                    kx = DiaMain.TalkCounter * 5
                    For cx = 0 To 4
                        If cx + kx < Items.PepinIt.Count Then
                            WriteGametext(Items.PepinIt(cx + kx).ItName, 95, 55 + (cx * 10), 7, Color.White)
                            WriteGametext(CStr(Items.PepinIt(cx + kx).Value), 200, 55 + (cx * 10), 7, Color.White)
                        End If
                    Next cx
                    If DiaMain.TalkCounter * 5 + 5 > Items.PepinIt.Count Then
                        WriteGametext("Start", 145, 110, 7, Color.Gray)
                    Else
                        WriteGametext("Next", 145, 110, 7, Color.Gray)
                    End If
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                ' Items.WirtIt is a single item, so there is no paging and no Next or Start row.
                Case 5 'Buy Items (Wirt)
                    WriteGametext(Items.WirtIt.ItName, 95, 55, 7, Color.SteelBlue)
                    WriteGametext(CStr(Items.WirtIt.Value), 200, 55, 7, Color.White)
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                ' Title on the first row, then QuestGossip fills rows from y = 66 with each topic
                ' whose quest state qualifies.
                Case 6 'Gossip
                    WriteGametext("Gossip", 124, 55, 7, Color.White)
                    QuestGossip()
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
                Case 7 'Talk text
                    ' TalkCounter rises by one per call at the end of this case and drives the
                    ' scroll: LnY = TalkCounter \ 10 is the newest line shown, and TalkCounter Mod
                    ' 10 is how many pixels the block has moved up since that line appeared.
                    Dim LnY As Short = CShort((DiaMain.TalkCounter - DiaMain.TalkCounter Mod 10) / 10)
                    Dim LnNo, zj As Short
                    For LnNo = 0 To DiaMain.TalkStrArr.Count - 1
                        If LnNo <= LnY Then
                            zj = 110 - ((LnY - LnNo) * 10) - (DiaMain.TalkCounter Mod 10)
                            If zj > 50 Then
                                WriteGametext(DiaMain.TalkStrArr(LnNo), 90, zj, 7, Color.White)
                            Else
                                ' The conversation ends when the last line scrolls to y 50 or
                                ' less: TalkAction returns to the menu state, the counter
                                ' restarts, PerTalk 8 and anything from 9 up become -1 (8 also
                                ' plays a sound), and the main screen is redrawn.
                                If LnNo = DiaMain.TalkStrArr.Count - 1 Then
                                    DiaMain.TalkAction = 0
                                    DiaMain.TalkCounter = 0 'reset talk index
                                    If DiaMain.PerTalk = 8 Then
                                        DiaMain.PerTalk = -1
                                        DiaMain.SoundPlay(DiabChar.CharVar.SoundPrefix & "\Butcher0" & CStr(Dia.Next(1, 3)) & ".wav")
                                    ElseIf DiaMain.PerTalk >= 9 Then
                                        DiaMain.PerTalk = -1
                                    End If
                                    DiaMain.DrawMain(1) 'redraw main screen
                                End If
                            End If
                        End If
                    Next LnNo
                    DiaMain.TalkCounter += 1
                    WriteGametext("Close", 145, 120, 7, Color.Gold)
            End Select
        End If
    End Sub

    ''' <summary>
    ''' Lists a gossip topic for each quest whose GameVars state is in that quest's range, in a
    ''' fixed order, packed into rows 11 pixels apart from y = 66. Most topics need state 2;
    ''' RockQuest needs 3 or 4, ValorQuest, BlindQuest and BoneQuest accept 2 or 3, and
    ''' MushroomQuest and AnvilQuest accept 3 to 9.
    ''' </summary>
    Public Sub QuestGossip()
        ' Counts topics already written, so a quest that does not qualify leaves no gap: if only
        ' OgdenQuest and ValorQuest qualify, their topics land at y 66 and 77.
        Dim DrY As Byte = 0
        If GameVars.ButcherQuest = 2 Then
            WriteGametext("The Butcher", 124, 66, 7, Color.White)
            DrY += 1
        End If

        If GameVars.OgdenQuest = 2 Then
            WriteGametext("Ogden's Sign", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.LeoricQuest = 2 Then
            WriteGametext("The Curse of King Leoric", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.WaterQuest = 2 Then
            WriteGametext("Poisoned Water Supply", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.RockQuest = 3 Or GameVars.RockQuest = 4 Then
            WriteGametext("The Magic Rock", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.ValorQuest = 2 Or GameVars.ValorQuest = 3 Then
            WriteGametext("Valor", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.BlindQuest = 2 Or GameVars.BlindQuest = 3 Then
            WriteGametext("Halls of the Blind", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.MushroomQuest > 2 And GameVars.MushroomQuest < 10 Then
            WriteGametext("Black Mushroom", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.AnvilQuest > 2 And GameVars.AnvilQuest < 10 Then
            WriteGametext("Anvil of Fury", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.WarlordQuest = 2 Then
            WriteGametext("Warlord of Blood", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.LachdananQuest = 2 Then
            WriteGametext("Lachdanan", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.BoneQuest = 2 Or GameVars.BoneQuest = 3 Then
            WriteGametext("The Chamber of Bone", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.LazarusQuest = 2 Then
            WriteGametext("Archbishop Lazarus", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If

        If GameVars.DiabloQuest = 2 Then
            WriteGametext("Diablo", 124, 66 + (DrY * 11), 7, Color.White)
            DrY += 1
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds ShadeSquares from the current PicSquares as four bands of shaded clones, passing
    ''' 80, 60, 40 and 20 to CellShader in that order; GetShadPic depends on that order and on each
    ''' band being exactly PicSquares.Length long, so this must run after PicSquares is loaded.
    ''' </summary>
    Public Sub LoadShadePics()
        'Load shaded cells into the ShadeSquares of list
        Dim cx As Byte
        ' The list is created on first use and emptied on later calls, so bands from an earlier
        ' tile set never sit in front of the new ones.
        If ShadeSquares Is Nothing Then
            ShadeSquares = New Generic.List(Of System.Drawing.Image)
        Else
            ShadeSquares.Clear()
        End If

        ' Town keeps the list empty; GetLightRadValue returns 100 whenever LevelNo is 0, so no
        ' shaded lookup is made there.
        If GameVars.LevelNo = 0 Then
            Exit Sub
        End If

        For cx = 0 To PicSquares.Length - 1
            ' Each tile is cloned before shading, so CellShader receives a copy and the unshaded
            ' picture in PicSquares is left as it was.
            ShadeSquares.Add(CellShader(CType(PicSquares(cx).Clone, Bitmap), 80))
        Next
        'nearly 30% of pics
        For cx = 0 To PicSquares.Length - 1
            ShadeSquares.Add(CellShader(CType(PicSquares(cx).Clone, Bitmap), 60))
        Next
        'nearly 60% of pics
        For cx = 0 To PicSquares.Length - 1
            ShadeSquares.Add(CellShader(CType(PicSquares(cx).Clone, Bitmap), 40))
        Next
        'nearly 90% of pics
        For cx = 0 To PicSquares.Length - 1
            ShadeSquares.Add(CellShader(CType(PicSquares(cx).Clone, Bitmap), 20))
        Next
    End Sub
    ''' <summary>
    ''' Fills PicObjs from Objects\Obj files with the number padded to three digits: index 7 loads
    ''' Obj007.gif and index 15 loads Obj015.gif. Pictures 18 to 24 load their own files only on
    ''' LevelNo 5 to 8 and 35 to 37 and use ObjTemp.gif elsewhere; that range covers the objects 19,
    ''' 20, 22 and 24 that Load_Map places on levels 35 to 37.
    ''' </summary>
    Public Sub LoadObjects()
        Dim cx As Byte
        For cx = 0 To PicObjs.Length - 1
            If cx < 10 Then
                PicObjs(cx) = DiabGetImage("Objects\Obj00" & CStr(cx) & ".gif")
            ElseIf cx = 18 Or cx = 19 Or cx = 20 Or cx = 23 Or cx = 24 Then
                If GameVars.LevelNo = 5 Or GameVars.LevelNo = 6 Or GameVars.LevelNo = 7 Or GameVars.LevelNo = 8 Or GameVars.LevelNo = 35 Or GameVars.LevelNo = 36 Or GameVars.LevelNo = 37 Then
                    PicObjs(cx) = DiabGetImage("Objects\Obj0" & CStr(cx) & ".gif")
                Else
                    PicObjs(cx) = DiabGetImage("Objects\ObjTemp.gif")
                End If
            ElseIf cx = 21 Or cx = 22 Then
                If GameVars.LevelNo = 5 Or GameVars.LevelNo = 6 Or GameVars.LevelNo = 7 Or GameVars.LevelNo = 8 Or GameVars.LevelNo = 35 Or GameVars.LevelNo = 36 Or GameVars.LevelNo = 37 Then
                    PicObjs(cx) = DiabGetImage("Objects\Obj0" & CStr(cx) & ".gif")
                Else
                    PicObjs(cx) = DiabGetImage("Objects\ObjTemp.gif")
                End If
            Else
                PicObjs(cx) = DiabGetImage("Objects\Obj0" & CStr(cx) & ".gif")
            End If
        Next
    End Sub
    'Loads the map floor background and object list
    Public Sub Load_Map(ByVal LoadPicSquares As Boolean)
        ' Steps run in a fixed order: reset ranged state, recreate MainTop and SarcObj, read the
        ' level file into MapList, build every PicNo, place one-off quest items, then, if
        ' LoadPicSquares is True, load the tile set, shaded tiles and object pictures. Passing
        ' False keeps the previous PicSquares, ShadeSquares and PicObjs, so the previous load must
        ' have used the same tile set.
        Dim cx As Byte
        Dim FolderPref As String = ""
        Dim mrdr As IO.StreamReader
        Dim y, x As SByte
        Dim Loc1, Loc2 As Short
        Dim MapStr As String
        Dim RockRnd As Random
        Dim RockIt As Short
        Dim TomeRnd As Random
        Dim TomeIt As Short
        Dim MushRnd As Random
        Dim MushIt As Short
        Dim AnvilRnd As Random
        Dim AnvilIt As Short

        ' Missiles in flight stay on the map they were fired on.
        Ranged.ResetRangedList(True)

        'Set the size of the map
        If Diablo.ResType = 1 Then
            ' MainTop is replaced on every load, so a Graphics made from the earlier bitmap no
            ' longer draws into the one shown.
            MainTop = New Bitmap(320, 175)
        Else
            MainTop = New Bitmap(640, 352)
        End If
        ' One entry with x = -1 marks the container list as empty; the scan below overwrites it
        ' with the first container found.
        ReDim SarcObj(0) : SarcObj(0).x = -1

        If TalkBox Is Nothing Then
            TalkBox = DiabGetImage("Main\Talk.png")
        End If

        ' Level 0 and levels 30 to 38 have named files; every other level reads Map<n>.dia, where
        ' GetMapNo gives the template number NewMapNo chose. These are the files SaveMap writes
        ' and NewMapNo copies from Maps\.
        If GameVars.LevelNo = 0 Then
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Town.dia")
        ElseIf GameVars.LevelNo = 30 Then
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Butcher.dia")
        ElseIf GameVars.LevelNo = 31 Then
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Leoric.dia")
        ElseIf GameVars.LevelNo = 32 Then
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Water.dia")
        ElseIf GameVars.LevelNo = 33 Then
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Gharbad.dia")
        ElseIf GameVars.LevelNo = 34 Then
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Ogden.dia")
        ElseIf GameVars.LevelNo = 35 Then
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Valor.dia")
        ElseIf GameVars.LevelNo = 36 Then
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Blind.dia")
        ElseIf GameVars.LevelNo = 37 Then
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Bone.dia")
        ElseIf GameVars.LevelNo = 38 Then
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Zhar.dia")
        Else
            mrdr = New IO.StreamReader(Diablo.MainLoc & "Map" & CStr(GetMapNo()) & ".dia")
        End If
        Try

        For y = 0 To MapLen
            For x = 0 To MapLen
                ' One line per cell, 1024 in all, each holding CellBg, Treasure, HasMonster,
                ' HasCorpse and HasObject separated by commas. A short file or a bad field throws
                ' out of the loops; the Finally still closes the reader, but MapList is then only
                ' partly refreshed.
                MapStr = mrdr.ReadLine() 'MapStr = "0,0,0,0,0," 
                'Cell Background
                Loc1 = 0
                ' InStr is 1-based and Substring 0-based, so Loc1, the 1-based position of the
                ' previous comma, is also the 0-based start of the next field. For
                ' "12,0,False,0,3" the first comma is at 3, giving Substring(0, 2) = "12", and the
                ' following fields start at 3, 5, 11 and 13.
                Loc2 = InStr(Loc1 + 1, MapStr, ",")
                MapList(x, y).CellBg = CByte(MapStr.Substring(Loc1, Loc2 - Loc1 - 1))
                Loc1 = Loc2
                'Treasure
                Loc2 = InStr(Loc1 + 1, MapStr, ",")
                MapList(x, y).Treasure = CShort(MapStr.Substring(Loc1, Loc2 - Loc1 - 1))
                Loc1 = Loc2
                'HasMonster
                Loc2 = InStr(Loc1 + 1, MapStr, ",")
                ' Template files hold 0 or 1; SaveMap writes True or False, which the CBool branch
                ' reads back.
                If MapStr.Substring(Loc1, Loc2 - Loc1 - 1) = "0" Then
                    MapList(x, y).HasMonster = False
                ElseIf MapStr.Substring(Loc1, Loc2 - Loc1 - 1) = "1" Then
                    MapList(x, y).HasMonster = True
                Else
                    MapList(x, y).HasMonster = CBool(MapStr.Substring(Loc1, Loc2 - Loc1 - 1))
                End If
                Loc1 = Loc2
                'HasCorpse
                Loc2 = InStr(Loc1 + 1, MapStr, ",")
                MapList(x, y).HasCorpse = CShort(MapStr.Substring(Loc1, Loc2 - Loc1 - 1))
                Loc1 = Loc2
                'HasObject
                Loc2 = Len(MapStr)
                MapList(x, y).HasObject = CShort(MapStr.Substring(Loc1, Loc2 - Loc1))

                ' Containers come from cells with terrain 11 on levels up to 4, level 0 included,
                ' and from objects 16 to 18 below. For codes 8, 9 and 14 the last matching cell in
                ' file order sets the entry, exit or quest exit.
                If MapList(x, y).CellBg = 11 And GameVars.LevelNo <= 4 Then 'Sarcophagus
                    If (SarcObj.Length = 1) And (SarcObj(0).x = -1) Then
                        SarcObj(0).x = x : SarcObj(0).y = y
                    Else
                        ' ReDim Preserve grows the array by one and keeps earlier entries, so
                        ' SarcObj stays in file order.
                        ReDim Preserve SarcObj(SarcObj.Length)
                        SarcObj(SarcObj.Length - 1).x = x
                        SarcObj(SarcObj.Length - 1).y = y
                    End If
                ElseIf MapList(x, y).CellBg = 8 Then 'characters entry point
                    GameVars.MapEntryX = x
                    GameVars.MapEntryY = y
                ElseIf MapList(x, y).CellBg = 9 Then 'characters exit point
                    GameVars.MapExitX = x
                    GameVars.MapExitY = y
                ElseIf MapList(x, y).CellBg = 14 Then 'Quest exit point
                    GameVars.MapQExitX = x
                    GameVars.MapQExitY = y
                End If
                ' Objects 16 to 18 are collected too; UpdateContainer cycles exactly these three
                ' values.
                If MapList(x, y).HasObject = 16 Or MapList(x, y).HasObject = 17 Or MapList(x, y).HasObject = 18 Then 'Sarcophagus/Urn/Barrel
                    If (SarcObj.Length = 1) And (SarcObj(0).x = -1) Then
                        SarcObj(0).x = x : SarcObj(0).y = y
                    Else
                        ReDim Preserve SarcObj(SarcObj.Length)
                        SarcObj(SarcObj.Length - 1).x = x
                        SarcObj(SarcObj.Length - 1).y = y
                    End If
                End If
            Next x
        Next y

        Finally
            ' Closing in Finally releases the file even when a line fails to parse.
            mrdr.Close()
        End Try

        ' Town tiles come from the fixed layout in MakeTownMapBackGround; other levels derive each
        ' cell's string from its code and its neighbours, which is why this pass waits until the
        ' whole grid is read.
        If GameVars.LevelNo = 0 Then
            MakeTownMapBackGround()
        Else
            For y = 0 To MapLen
                For x = 0 To MapLen
                    MapList(x, y).PicNo = GetMapBackGroundString(x, y)
                Next x
            Next y
        End If

        ' Quest items are placed only while the quest is in its starting state, and the state is
        ' advanced right after, so loading the level again does not place a second copy.
        If GameVars.LevelNo = 5 And GameVars.RockQuest = 1 Then
            RockRnd = New Random
            cx = 0
            Do Until cx = 1
                ' Next(0, 32) yields 0 to 31. A cell is kept when WalkCell accepts it, it lies
                ' outside the 9 by 9 square centred on the entry, and none of (x-1, y), (x, y+1)
                ' and (x-1, y+1) has wall code 2. The loop keeps drawing until a cell passes, so
                ' the map must contain one.
                x = RockRnd.Next(0, 32)
                y = RockRnd.Next(0, 32)
                If WalkCell(x, y) Then
                    If Not (x > GameVars.MapEntryX - 5 And x < GameVars.MapEntryX + 5 And _
                            y > GameVars.MapEntryY - 5 And y < GameVars.MapEntryY + 5) And _
                            GetMapSquare(x - 1, y).CellBg <> 2 And _
                            GetMapSquare(x, y + 1).CellBg <> 2 And _
                            GetMapSquare(x - 1, y + 1).CellBg <> 2 Then
                        ' The item is appended to ItemList, given its defaults, and its new index
                        ' stored as the cell's Treasure through AddTreasure, which also plays the
                        ' drop sound.
                        RockIt = ItemList.Length
                        ReDim Preserve ItemList(RockIt)
                        ItemList(RockIt).ItType = "Magic Rock"
                        LoadItemDefaults(RockIt)
                        AddTreasure(CByte(x), CByte(y), RockIt)
                        cx += 1
                    End If
                End If
            Loop
            GameVars.RockQuest = 2
        ElseIf GameVars.LevelNo = 35 And GameVars.ValorQuest = 1 Then
            ' Three Blood Stones and the unique item go to fixed cells at consecutive new ItemList
            ' indices, and three cells get objects 20, 19 and 22, whose sprites PicObjs(19), (18)
            ' and (21) LoadObjects loads for level 35.
            Dim i As Short = ItemList.Length
            ReDim Preserve ItemList(i)
            ItemList(i).ItType = "Blood Stone"
            LoadItemDefaults(i)
            AddTreasure(13, 19, i)
            i += 1
            ReDim Preserve ItemList(i)
            ItemList(i).ItType = "Blood Stone"
            LoadItemDefaults(i)
            AddTreasure(12, 8, i)
            i += 1
            ReDim Preserve ItemList(i)
            ItemList(i).ItType = "Blood Stone"
            LoadItemDefaults(i)
            AddTreasure(18, 8, i)
            i += 1
            ReDim Preserve ItemList(i)
            ItemList(i).ItType = "Arkaine's Valor"
            ' The unique item takes its magic number from DefaultMagicItem and its properties from
            ' GetItUnique instead of LoadItemDefaults, and starts unidentified.
            ItemList(i).MagNo = DefaultMagicItem(i)
            GetItUnique(i, 1, "Arkaine's Valor")
            ItemList(i).Identified = False
            AddTreasure(15, 3, i)

            MapList(14, 19).HasObject = 20 'Valor Warrior portal
            MapList(15, 12).HasObject = 19 'Valor sanctuary portal
            MapList(14, 23).HasObject = 22 '2xblood fountain
            GameVars.ValorQuest = 2
        ElseIf GameVars.LevelNo = 36 And GameVars.BlindQuest = 1 Then
            ' Object 22 uses PicObjs(21), which LoadObjects loads for level 36.
            MapList(14, 14).HasObject = 22 'Blood fountain
            GameVars.BlindQuest = 2
        ElseIf GameVars.LevelNo = 37 And GameVars.BoneQuest = 1 Then
            ' Objects 22 and 24 use PicObjs(21) and (23), both loaded for level 37.
            MapList(15, 28).HasObject = 22 'Blood fountain (NA)
            MapList(16, 9).HasObject = 22 'Blood fountain (NB)
            MapList(12, 13).HasObject = 24 'Poison water (West)
            MapList(19, 13).HasObject = 24 'Poison water (East)
            GameVars.BoneQuest = 2
        ElseIf GameVars.LevelNo = 9 Then
            If GameVars.MushroomQuest = 1 Then
                TomeRnd = New Random
                cx = 0
                Do Until cx = 1
                    x = TomeRnd.Next(0, 32)
                    y = TomeRnd.Next(0, 32)
                    If WalkCell(x, y) Then
                        If Not (x > GameVars.MapEntryX - 5 And x < GameVars.MapEntryX + 5 And _
                                y > GameVars.MapEntryY - 5 And y < GameVars.MapEntryY + 5) And _
                                GetMapSquare(x - 1, y).CellBg <> 2 And _
                                GetMapSquare(x, y + 1).CellBg <> 2 And _
                                GetMapSquare(x - 1, y + 1).CellBg <> 2 Then
                            TomeIt = ItemList.Length
                            ReDim Preserve ItemList(TomeIt)
                            ItemList(TomeIt).ItType = "Fungal Tome"
                            LoadItemDefaults(TomeIt)
                            AddTreasure(CByte(x), CByte(y), TomeIt)
                            cx += 1
                        End If
                    End If
                Loop
                GameVars.MushroomQuest = 2
            ElseIf GameVars.MushroomQuest = 3 Then
                MushRnd = New Random
                cx = 0
                Do Until cx = 1
                    x = MushRnd.Next(0, 32)
                    y = MushRnd.Next(0, 32)
                    If WalkCell(x, y) Then
                        If Not (x > GameVars.MapEntryX - 5 And x < GameVars.MapEntryX + 5 And _
                                y > GameVars.MapEntryY - 5 And y < GameVars.MapEntryY + 5) And _
                                GetMapSquare(x - 1, y).CellBg <> 2 And _
                                GetMapSquare(x, y + 1).CellBg <> 2 And _
                                GetMapSquare(x - 1, y + 1).CellBg <> 2 Then
                            MushIt = ItemList.Length
                            ReDim Preserve ItemList(MushIt)
                            ItemList(MushIt).ItType = "Giant Mushroom"
                            LoadItemDefaults(MushIt)
                            AddTreasure(CByte(x), CByte(y), MushIt)
                            cx += 1
                        End If
                    End If
                Loop
                GameVars.MushroomQuest = 5
            End If
        ElseIf GameVars.LevelNo = 10 And GameVars.AnvilQuest = 1 Then
            ' Same random placement rules as above, for the anvil while AnvilQuest is 1.
            AnvilRnd = New Random
            cx = 0
            Do Until cx = 1
                x = AnvilRnd.Next(0, 32)
                y = AnvilRnd.Next(0, 32)
                If WalkCell(x, y) Then
                    If Not (x > GameVars.MapEntryX - 5 And x < GameVars.MapEntryX + 5 And _
                            y > GameVars.MapEntryY - 5 And y < GameVars.MapEntryY + 5) And _
                            GetMapSquare(x - 1, y).CellBg <> 2 And _
                            GetMapSquare(x, y + 1).CellBg <> 2 And _
                            GetMapSquare(x - 1, y + 1).CellBg <> 2 Then
                        AnvilIt = ItemList.Length
                        ReDim Preserve ItemList(AnvilIt)
                        ItemList(AnvilIt).ItType = "Anvil of Fury"
                        LoadItemDefaults(AnvilIt)
                        AddTreasure(CByte(x), CByte(y), AnvilIt)
                        cx += 1
                    End If
                End If
            Loop
            GameVars.AnvilQuest = 2
        End If

        ' Tile sets: level 0 town (94 tiles), up to 4 plus 30, 31, 33 and 34 crypt (36), up to 8
        ' plus 35 to 38 catacomb (22), up to 12 plus 32 cave (40), up to 16 hell (29). The tests
        ' run in this order, so 32 reaches the cave branch only after failing the first two.
        If GameVars.LevelNo = 0 Then
            FolderPref = "Town"
            If LoadPicSquares = True Then
                ReDim PicSquares(93)
            End If
        ElseIf GameVars.LevelNo <= 4 Or GameVars.LevelNo = 30 Or GameVars.LevelNo = 31 _
                Or GameVars.LevelNo = 33 Or GameVars.LevelNo = 34 Then 'Is this a crypt level?
            FolderPref = "Crypt"
            If LoadPicSquares = True Then
                ReDim PicSquares(35)
            End If
        ElseIf GameVars.LevelNo <= 8 Or GameVars.LevelNo = 35 Or GameVars.LevelNo = 36 _
                Or GameVars.LevelNo = 37 Or GameVars.LevelNo = 38 Then 'Catacombs
            FolderPref = "Catacomb"
            If LoadPicSquares = True Then
                ReDim PicSquares(21)
            End If
        ElseIf GameVars.LevelNo <= 12 Or GameVars.LevelNo = 32 Then 'Cave
            FolderPref = "Cave"
            If LoadPicSquares = True Then
                ReDim PicSquares(39)
            End If
        ElseIf GameVars.LevelNo <= 16 Then 'Hell
            FolderPref = "Hell"
            If LoadPicSquares = True Then
                ReDim PicSquares(28)
            End If
        End If

        If LoadPicSquares = True Then
            ' File names use the folder's first two letters and a three-digit number: catacomb
            ' tile 12 loads Catacomb\Ca012.gif and town tile 3 loads Town\To003.gif.
            For cx = 0 To PicSquares.Length - 1
                If cx < 10 Then
                    PicSquares(cx) = DiabGetImage(FolderPref & "\" & FolderPref.Substring(0, 2) & "00" & CStr(cx) & ".gif")
                Else
                    PicSquares(cx) = DiabGetImage(FolderPref & "\" & FolderPref.Substring(0, 2) & "0" & CStr(cx) & ".gif")
                End If
            Next
            ' Shaded copies are made only when cell shading is on, and only after PicSquares is
            ' filled, since they are clones of it.
            If Diablo.CellShading = True Then LoadShadePics() 'Shade Squares list for cell shading
            LoadObjects() 'Objects pic store
        End If
    End Sub
    ''' <summary>
    ''' Plays a sound the first time levels 1, 5 and 9 are entered, using the Been flags to remember
    ''' it; level 13 only sets BeenHell. BeenCatacomb, BeenCaves and BeenHell also make
    ''' MakeTownMapBackGround give particular town cells exit code 9. Levels 30 and 31 play their
    ''' sound on every entry until ButcherQuest reaches 10 or LeoricQuest reaches 9.
    ''' </summary>
    Public Sub MapEntrySound()
        If GameVars.LevelNo = 1 Then 'Entered Church first time?
            If GameVars.BeenChurch = False Then
                SoundPlay(DiabChar.CharVar.SoundPrefix & "\Sanctity.wav")
                GameVars.BeenChurch = True
            End If
        ElseIf GameVars.LevelNo = 5 Then 'Entered Catacombs first time?
            If GameVars.BeenCatacomb = False Then
                SoundPlay(DiabChar.CharVar.SoundPrefix & "\Smell.wav")
                GameVars.BeenCatacomb = True
            End If
        ElseIf GameVars.LevelNo = 9 Then 'Entered Caves first time?
            If GameVars.BeenCaves = False Then
                SoundPlay(DiabChar.CharVar.SoundPrefix & "\Hot.wav")
                GameVars.BeenCaves = True
            End If
        ElseIf GameVars.LevelNo = 13 Then 'Entered Hell first time?
            If GameVars.BeenHell = False Then
                GameVars.BeenHell = True
            End If
        ElseIf GameVars.LevelNo = 30 Then 'Entered Butchers last level?
            If GameVars.ButcherQuest < 10 Then
                SoundPlay("Butcher\Butcher.wav")
            End If
        ElseIf GameVars.LevelNo = 31 Then 'Entered Leoric's last level?
            If GameVars.LeoricQuest < 9 Then
                SoundPlay("Leoric\sking01.wav")
            End If
        End If
    End Sub
    'Gets which Shade value the cell should have based on where it is on the screen
    Public Function GetLightRadValue(ByRef x As SByte, ByRef y As SByte) As Byte
        ' Returns 100, 80, 60, 40 or 20: full light when shading is off, in town, or when
        ' IsAdjacent accepts the cell; 20 for a negative coordinate; otherwise 100 minus 20 per
        ' step of Manhattan distance beyond the first. With the character at map cell (12, 10),
        ' cell (14, 11) is 3 steps away and gets 60 unless IsAdjacent accepts it. The ByRef
        ' parameters are not changed.
        Dim PType As Short
        If Not Diablo.CellShading Then
            Return 100
        ElseIf GameVars.LevelNo = 0 Then
            Return 100
        ElseIf (x < 0) Or (y < 0) Then
            Return 20
        ElseIf IsAdjacent(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, x, y) = True Then
            Return 100
        Else
            PType = 100 - ((CSByte((Math.Abs((GameVars.CharX + GameVars.ScrLhsX) - x)) _
                            + (Math.Abs((GameVars.CharY + GameVars.ScrTopY) - y))) - 1) * 20)
            ' Clamp: distance 0 would give 120 and is cut to 100; distances of 6 or more go below
            ' 20 and are lifted to 20.
            If PType > 100 Then
                PType = 100
            ElseIf PType < 20 Then
                PType = 20
            End If
            Return CByte(PType)
        End If
    End Function
    'Gets the PicSquares index number for the darkened image
    Public Function GetShadPic(ByVal PicNo As Byte, ByVal ShadVal As Byte) As Byte
        If ShadVal >= 70 Then
            Return PicNo
        ElseIf ShadVal >= 50 Then
            Return CByte(PicNo + PicSquares.Length)
        ElseIf ShadVal >= 30 Then
            Return CByte(PicNo + PicSquares.Length * 2)
        Else
            Return CByte(PicNo + PicSquares.Length * 3)
        End If
    End Function
    'Returns the cell from the MapList (a dark default cell outside the map)
    Public Function GetMapSquare(ByVal x As SByte, ByVal y As SByte) As MapCell
        If x < 0 Or x > MapLen Or y < 0 Or y > MapLen Then
            Dim bga As MapCell
            bga.CellBg = 0 : bga.Treasure = 0 : bga.HasMonster = False
            bga.HasCorpse = 0

            If GameVars.LevelNo = 0 Then
                bga.PicNo = "2"
            ElseIf GameVars.LevelNo <= 4 Then
                bga.PicNo = "33"
            ElseIf GameVars.LevelNo <= 8 Then
                bga.PicNo = "19"
            ElseIf GameVars.LevelNo <= 12 Then
                bga.PicNo = "39"
            ElseIf GameVars.LevelNo <= 16 Then
                bga.PicNo = "20"
            ElseIf GameVars.LevelNo = 32 Then
                bga.PicNo = "39"
            ElseIf GameVars.LevelNo = 35 Or GameVars.LevelNo = 36 Or GameVars.LevelNo = 37 Or GameVars.LevelNo = 38 Then
                bga.PicNo = "19"
            Else
                bga.PicNo = "33"
            End If

            Return bga
        Else
            Return MapList(x, y)
        End If
    End Function
    ''' <summary>
    ''' Builds a new bitmap for a cell whose tile string is empty or lists several tiles. Each
    ''' number is layered in order through NewPicOrOverlay, the first creating the bitmap: "6,2,4"
    ''' draws tile 6, then 2 over it, then 4 on top, all at the cell's light level. An empty string
    ''' yields an unshaded clone of tile 3 in town or 33 elsewhere. The caller owns the returned
    ''' image and disposes it.
    ''' </summary>
    Public Function GetMapBackGround(ByVal DrX As Byte, ByVal DrY As Byte) As Image
        'Joins multiple images on top of each other to give the illusion of a much larger selection of different cells
        Dim CellStr As String
        Dim Cell1 As Image = Nothing
        Dim LPos, CPos As Short
        Dim ShadeVal As Byte

        CellStr = GetMapSquare(DrX, DrY).PicNo

        LPos = 0 : CPos = 0
        ShadeVal = GetLightRadValue(DrX, DrY)

        If String.IsNullOrEmpty(CellStr) Then
            If GameVars.LevelNo = 0 Then
                Cell1 = CType(PicSquares(3).Clone, Image)
            Else
                Cell1 = CType(PicSquares(33).Clone, Image)
            End If
        Else
            ' LPos is the 1-based position of the last comma, which is also the 0-based start of
            ' the next number; for "6,2,4" the loop reads "6" and "2" and leaves LPos at 4 for the
            ' final number.
            Do While InStr(LPos + 1, CellStr, ",") > 0
                CPos = InStr(LPos + 1, CellStr, ",")
                Cell1 = CType(NewPicOrOverlay(Cell1, CByte(CellStr.Substring(LPos, CPos - LPos - 1)), ShadeVal), Image)
                LPos = CPos
            Loop
            'Last cell in string
            CPos = Len(CellStr)
            Cell1 = CType(NewPicOrOverlay(Cell1, CByte(CellStr.Substring(LPos, CPos - LPos)), ShadeVal), Image)
        End If

        Return Cell1
    End Function
    'Changes to a terrain string that joins appropriate cells
    Public Function GetMapBackGroundString(ByVal DrX As Byte, ByVal DrY As Byte) As String
        ' Chooses the tile string from the cell's code and its eight neighbours: L1 is x+1, L2
        ' x-1, L3 y+1, L4 y-1, L5 (x+1, y+1), L6 (x-1, y-1), L7 (x+1, y-1), L8 (x-1, y+1). The
        ' numbers refer to the tile set Load_Map picks for the level, so one code maps to
        ' different numbers in each branch. Levels outside the four dungeon sets get an empty
        ' string.
        Dim DrawCell, L1, L2, L3, L4, L5, L6, L7, L8 As SByte
        Dim MainPic As String = ""

        'Get Cell back ground values
        DrawCell = GetMapSquare(DrX, DrY).CellBg
        ' The guards keep each neighbour inside the grid; a neighbour past the edge stays 0, the
        ' same code GetMapSquare gives off-map cells.
        If DrX < MapLen Then
            L1 = GetMapSquare(DrX + 1, DrY).CellBg
        End If
        If DrX > 0 Then
            L2 = GetMapSquare(DrX - 1, DrY).CellBg
        End If
        If DrY < MapLen Then
            L3 = GetMapSquare(DrX, DrY + 1).CellBg
        End If
        If DrY > 0 Then
            L4 = GetMapSquare(DrX, DrY - 1).CellBg
        End If

        If (DrX < MapLen) And (DrY < MapLen) Then
            L5 = GetMapSquare(DrX + 1, DrY + 1).CellBg
        End If
        If (DrX > 0) And (DrY > 0) Then
            L6 = GetMapSquare(DrX - 1, DrY - 1).CellBg
        End If
        If (DrX < MapLen) And (DrY > 0) Then
            L7 = GetMapSquare(DrX + 1, DrY - 1).CellBg
        End If
        If (DrX > 0) And (DrY < MapLen) Then
            L8 = GetMapSquare(DrX - 1, DrY + 1).CellBg
        End If

        ' And binds tighter than Or, so L1 = 9 Or L1 = 14 And QuestExit() means an arch next door
        ' always counts while a gate code 14 counts only when QuestExit() is True. Both sides are
        ' evaluated every time, since Or and And do not short-circuit.
        If GameVars.LevelNo <= 4 Or GameVars.LevelNo = 30 Or GameVars.LevelNo = 31 _
                Or GameVars.LevelNo = 33 Or GameVars.LevelNo = 34 Then 'Is this a crypt level?
            If DrawCell = 0 Then 'Dark Square (can not walk over)
                MainPic = "33"
            ElseIf DrawCell = 1 Then 'Cell With black border
                If L1 = 9 Or L1 = 14 And QuestExit() Then 'Exit
                    MainPic = "21"
                ElseIf L7 = 9 Or L7 = 14 And QuestExit() Then
                    MainPic = "23"
                ElseIf L4 = 9 Or L4 = 14 And QuestExit() Then
                    MainPic = "24"
                ElseIf GameVars.LevelNo = 31 And L1 = 14 Then 'Leoric portal
                    MainPic = "29"
                Else
                    MainPic = "0"
                End If
            ElseIf DrawCell = 2 Then 'Wall
                ' Wall pieces: the first matching test wins, so the order decides the tile. Codes
                ' 2, 5, 6 and 10 count as wall-like neighbours, and several tests also accept
                ' lattice 3.
                If L3 = 8 Then 'warp left
                    MainPic = "17"
                ElseIf L4 = 8 Then 'warp right
                    MainPic = "20"
                ElseIf L2 <> 4 And L3 <> 4 And L8 <> 4 Then
                    If L2 = 4 Or L3 = 4 Or L8 = 4 Then 'Door
                        MainPic = "0"
                    ElseIf (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10 Or L1 = 3) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Or L2 = 3) Then
                        MainPic = "2"
                        If L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Then
                            MainPic = MainPic & ",4"
                        ElseIf L3 = 3 Then
                            MainPic = "6" & "," & MainPic
                        End If
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Or L3 = 3) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10 Or L4 = 3) Then
                        MainPic = "4"
                        If L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Then
                            MainPic = "2" & "," & MainPic
                        ElseIf L2 = 3 Then
                            MainPic = "5" & "," & MainPic
                        End If
                    ElseIf (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10 Or L1 = 3) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10 Or L4 = 3) Then
                        MainPic = "1,3"
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Or L3 = 3) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Or L2 = 3) Then
                        MainPic = "2,4"
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) Then
                        MainPic = "4"
                    ElseIf (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                        MainPic = "2"
                    Else
                        MainPic = "0"
                    End If
                Else
                    If L2 = 4 Or L3 = 4 Or L8 = 4 Then 'Door
                        If L4 = 2 And L1 = 2 And L8 = 4 Then
                            MainPic = "11,10"
                        ElseIf L4 = 2 Then
                            MainPic = "10"
                        ElseIf L1 = 2 Then
                            MainPic = "11"
                        Else
                            MainPic = "0"
                        End If
                    Else
                        MainPic = "0"
                    End If
                End If
            ElseIf DrawCell = 3 Then 'Lattice Wall
                ' Lattice pieces build up from each wall-like side, with the y-side piece 6 added
                ' before or after the x-side piece; the three pair checks at the end replace the
                ' whole string. L1 = 2 and L3 = 2 give "6,5", L4 = 3 with L1 = 3 gives "7", and no
                ' wall-like neighbour gives 9.
                If L1 = 2 Or L1 = 3 Or L1 = 5 Or L1 = 6 Or L1 = 10 Then
                    MainPic = "5"
                End If
                If L2 = 2 Or L2 = 3 Or L2 = 5 Or L2 = 6 Or L2 = 10 Then
                    MainPic = "5"
                End If
                If L3 = 2 Or L3 = 3 Or L3 = 5 Or L3 = 6 Or L3 = 10 Then
                    If MainPic = "" Then
                        MainPic = "6"
                    Else
                        MainPic = "6" & "," & MainPic
                    End If
                End If
                If L4 = 2 Or L4 = 3 Or L4 = 5 Or L4 = 6 Or L4 = 10 Then
                    If MainPic = "" Then
                        MainPic = "6"
                    Else
                        MainPic = MainPic & "," & "6"
                    End If
                End If
                If (L4 = 3 And L1 = 3) Then MainPic = "7"
                If (L4 = 3 And L2 = 3 And L3 <> 3) Then MainPic = "5"
                If (L3 = 3 And L1 = 3 And L2 <> 3) Then MainPic = "6"
                If MainPic = "" Then MainPic = "9"
            ElseIf DrawCell = 4 Then 'Open Door
                ' An open door shows the torch variant 18 when a torch code 8 is at x-1.
                If L2 = 8 Then
                    MainPic = "18" 'Torch and open door
                Else
                    MainPic = "12" 'Plain open door
                End If
            ElseIf DrawCell = 5 Then 'Closed Door
                ' Closed and locked doors pick a tile by which axis has walls on both sides; a
                ' locked door layers a second tile over the closed one, "13,15" or "14,16". A door
                ' with no such wall pair gets floor tile 0.
                If (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                    MainPic = "13"
                ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) Then
                    MainPic = "14"
                Else
                    MainPic = "0"
                End If
            ElseIf DrawCell = 6 Then 'Locked Door
                If (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                    MainPic = "13,15"
                ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) Then
                    MainPic = "14,16"
                Else
                    MainPic = "0"
                End If
            ElseIf DrawCell = 7 Then 'Blood Fountain
                MainPic = "35"
            ElseIf DrawCell = 8 Then 'Torch
                MainPic = "19"
            ElseIf DrawCell = 9 Then 'Arch
                MainPic = "22"
            ElseIf DrawCell = 10 Then 'Broken Wall
                If (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                    MainPic = "27"
                ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) Then
                    MainPic = "28"
                Else
                    MainPic = "0"
                End If
            ElseIf DrawCell = 11 Then 'Cracked Wall
                MainPic = "26"
            ElseIf DrawCell = 12 Then
            ElseIf DrawCell = 13 Then 'Hatch
                MainPic = "34"
            ElseIf DrawCell = 14 Then 'Town Gate
                If QuestExit() Then
                    MainPic = "22"
                ElseIf GameVars.LevelNo = 31 Then
                    MainPic = "30"
                Else
                    MainPic = "0"
                End If
            Else 'Missing square
                ' Any code without its own branch, including 15 and above, draws the dark tile.
                MainPic = "33"
            End If
        ElseIf GameVars.LevelNo <= 8 Or GameVars.LevelNo = 35 Or GameVars.LevelNo = 36 _
                Or GameVars.LevelNo = 37 Or GameVars.LevelNo = 38 Then 'Catacombs
            ' Catacomb floor cells show tile 13 next to a torch at y+1, or next to a gate at y-1
            ' on level 5, and tile 16 beside an exit; by the And-before-Or rule the first test
            ' reads L3 = 8, or L4 = 14 on level 5.
            If DrawCell = 0 Then 'Dark Square (can not walk over)
                MainPic = "19"
            ElseIf DrawCell = 1 Then 'Cell With black border
                If L3 = 8 Or L4 = 14 And GameVars.LevelNo = 5 Then 'Is there a torch on the left or on the back square?
                    MainPic = "13"
                ElseIf L1 = 9 Or L1 = 14 And QuestExit() Or L1 = 15 And GameVars.LevelNo = 5 Then
                    MainPic = "16"
                Else
                    MainPic = "0"
                End If
            ElseIf DrawCell = 2 Then 'Wall
                If L2 <> 4 And L3 <> 4 And L8 <> 4 Then
                    If L2 = 4 Or L3 = 4 Or L8 = 4 Then 'Door
                        MainPic = "0"
                    ElseIf (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10 Or L1 = 3) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Or L2 = 3) Then
                        MainPic = "1"
                        If L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Then
                            MainPic = MainPic & ",2"
                        ElseIf L3 = 3 Then
                            MainPic = "4" & "," & MainPic
                        End If
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Or L3 = 3) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10 Or L4 = 3) Then
                        MainPic = "2"
                        If L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Then
                            MainPic = "1" & "," & MainPic
                        ElseIf L2 = 3 Then
                            MainPic = "3" & "," & MainPic
                        End If
                    ElseIf (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10 Or L1 = 3) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10 Or L4 = 3) Then
                        MainPic = "5"
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Or L3 = 3) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Or L2 = 3) Then
                        MainPic = "21"
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) Then
                        MainPic = "2"
                    ElseIf (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                        MainPic = "1"
                    Else
                        MainPic = "0"
                    End If
                Else
                    If L2 = 4 Or L3 = 4 Or L8 = 4 Then 'Door
                        If L4 = 2 And L1 = 2 And L8 = 4 Then
                            MainPic = "7,6"
                        ElseIf L4 = 2 Then
                            MainPic = "6"
                        ElseIf L1 = 2 Then
                            MainPic = "7"
                        Else
                            MainPic = "0"
                        End If
                    Else
                        MainPic = "0"
                    End If
                End If
            ElseIf DrawCell = 3 Then 'Lattice Wall
                ' Catacomb lattices follow the crypt rules with tiles 3, 4 and 5, and fall back to
                ' 5 when no side is wall-like.
                If L1 = 2 Or L1 = 3 Or L1 = 5 Or L1 = 6 Or L1 = 10 Then
                    MainPic = "3"
                End If
                If L2 = 2 Or L2 = 3 Or L2 = 5 Or L2 = 6 Or L2 = 10 Then
                    MainPic = "3"
                End If
                If L3 = 2 Or L3 = 3 Or L3 = 5 Or L3 = 6 Or L3 = 10 Then
                    If MainPic = "" Then
                        MainPic = "4"
                    Else
                        MainPic = "4" & "," & MainPic
                    End If
                End If
                If L4 = 2 Or L4 = 3 Or L4 = 5 Or L4 = 6 Or L4 = 10 Then
                    If MainPic = "" Then
                        MainPic = "4"
                    Else
                        MainPic = MainPic & "," & "4"
                    End If
                End If
                If (L4 = 3 And L1 = 3) Then MainPic = "5"
                If (L4 = 3 And L2 = 3 And L3 <> 3) Then MainPic = "3"
                If (L3 = 3 And L1 = 3 And L2 <> 3) Then MainPic = "4"
                If MainPic = "" Then MainPic = "5"
            ElseIf DrawCell = 4 Then 'Open Door
                MainPic = "8"
            ElseIf DrawCell = 5 Then 'Closed Door
                If (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                    MainPic = "9"
                ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) Then
                    MainPic = "10"
                Else
                    MainPic = "0"
                End If
            ElseIf DrawCell = 6 Then 'Locked Door
                If (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                    MainPic = "9,11"
                ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) Then
                    MainPic = "10,12"
                Else
                    MainPic = "0"
                End If
            ElseIf DrawCell = 7 Then 'Blood Fountain
                MainPic = "20"
            ElseIf DrawCell = 8 Then 'Torch
                MainPic = "14"
            ElseIf DrawCell = 9 Then 'Arch
                MainPic = "15"
            ElseIf DrawCell = 10 Then 'Broken Wall
                ' Broken walls reuse the wall piece rules of code 2 with the same tile numbers.
                If L2 <> 4 And L3 <> 4 And L8 <> 4 Then
                    If L2 = 4 Or L3 = 4 Or L8 = 4 Then 'Door
                        MainPic = "0"
                    ElseIf (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10 Or L1 = 3) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Or L2 = 3) Then
                        MainPic = "1"
                        If L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Then
                            MainPic = MainPic & ",2"
                        ElseIf L3 = 3 Then
                            MainPic = "4" & "," & MainPic
                        End If
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Or L3 = 3) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10 Or L4 = 3) Then
                        MainPic = "2"
                        If L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Then
                            MainPic = "1" & "," & MainPic
                        ElseIf L2 = 3 Then
                            MainPic = "3" & "," & MainPic
                        End If
                    ElseIf (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10 Or L1 = 3) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10 Or L4 = 3) Then
                        MainPic = "5"
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Or L3 = 3) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Or L2 = 3) Then
                        MainPic = "21"
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) Then
                        MainPic = "2"
                    ElseIf (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                        MainPic = "1"
                    Else
                        MainPic = "0"
                    End If
                End If
            ElseIf DrawCell = 11 Then 'Cracked Wall
                MainPic = "17"
            ElseIf DrawCell = 12 Then
            ElseIf DrawCell = 13 Then 'Hatch
                MainPic = "18"
            ElseIf DrawCell = 14 Then 'Town Gate
                ' Level 5 shows the gate code as tile 14, the torch tile; other catacomb levels
                ' show it as arch tile 15 only when QuestExit() is True.
                If GameVars.LevelNo = 5 Then
                    MainPic = "14"
                ElseIf QuestExit() Then
                    MainPic = "15"
                Else
                    MainPic = "0"
                End If
            ElseIf DrawCell = 15 Then 'closed hidden door
                ' Code 15 has a picture only on level 5, where it uses the arch tile 15.
                If GameVars.LevelNo = 5 Then
                    MainPic = "15"
                Else
                    MainPic = "0"
                End If
            Else 'Missing square
                MainPic = "19"
            End If
        ElseIf GameVars.LevelNo <= 12 Or GameVars.LevelNo = 32 Then 'Cave
            ' Cave set: codes 5 and 6 have no branch here and fall to the dark tile 39, and code 7
            ' is drawn as a patch shaped by which of the four direct neighbours are also 7.
            If DrawCell = 0 Then 'Dark Square (is not walked over)
                MainPic = "39"
            ElseIf DrawCell = 1 Then 'Cell With black border
                MainPic = "0"
            ElseIf DrawCell = 2 Then 'Wall
                If L2 <> 4 And L3 <> 4 And L8 <> 4 Then
                    If L2 = 4 Or L3 = 4 Or L8 = 4 Then 'Door
                        MainPic = "0"
                    ElseIf L4 = 8 Or L4 = 14 And GameVars.LevelNo = 9 Then 'Torch
                        MainPic = "32"
                    ElseIf L1 = 9 Or L1 = 14 And QuestExit() Then 'Exit
                        MainPic = "29"
                    ElseIf (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10 Or L1 = 3) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Or L2 = 3 Or L2 = 9) Then
                        MainPic = "1"
                        If L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Then
                            MainPic = MainPic & ",2"
                        ElseIf L3 = 7 Then
                            MainPic = "22"
                        End If
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Or L3 = 3 Or L3 = 8) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10 Or L4 = 3) Then
                        MainPic = "2"
                        If L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Then
                            MainPic = "1" & "," & MainPic
                        ElseIf L2 = 7 Then
                            MainPic = "23"
                        End If
                    ElseIf (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10 Or L1 = 3) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10 Or L4 = 3) Then
                        ' When a door sits at (x-1, y+1) the corner uses tile 11, or "6,7" in the
                        ' next case, instead of the plain corner.
                        If L8 = 4 Then
                            MainPic = "11"
                        Else
                            MainPic = "13"
                        End If
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Or L3 = 3) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Or L2 = 3) Then
                        If L8 = 4 Then
                            MainPic = "6,7"
                        Else
                            MainPic = "12"
                        End If
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) Then
                        If L5 = 4 Then
                            MainPic = "14"
                        Else
                            MainPic = "1"
                        End If
                    ElseIf (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                        If L6 = 4 Then
                            MainPic = "15"
                        Else
                            MainPic = "2"
                        End If
                    Else
                        MainPic = "0"
                    End If
                Else
                    If L2 = 4 Or L3 = 4 Or L8 = 4 Then 'Door
                        If L4 = 2 And L1 = 2 And L8 = 4 Then
                            MainPic = "11"
                        ElseIf L3 = 2 And L1 = 2 Then
                            If L5 = 4 Then
                                MainPic = "14"
                            Else
                                MainPic = "1"
                            End If
                        ElseIf L4 = 2 And L2 = 2 Then
                            If L6 = 4 Then
                                MainPic = "15"
                            Else
                                MainPic = "2"
                            End If
                        ElseIf L4 = 2 Then
                            MainPic = "6"
                        ElseIf L1 = 2 Then
                            MainPic = "7"
                        Else
                            MainPic = "0"
                        End If
                    Else
                        MainPic = "0"
                    End If
                End If
            ElseIf DrawCell = 3 Then 'Lattice Wall
                ' Unlike the crypt and catacomb sets, cave and hell lattices take one tile from
                ' the first wall-like side found, tested x+1, x-1, y+1, y-1.
                If L1 = 2 Or L1 = 3 Or L1 = 5 Or L1 = 6 Or L1 = 10 Then
                    MainPic = "3"
                ElseIf L2 = 2 Or L2 = 3 Or L2 = 5 Or L2 = 6 Or L2 = 10 Then
                    MainPic = "4"
                ElseIf L3 = 2 Or L3 = 3 Or L3 = 5 Or L3 = 6 Or L3 = 10 Then
                    MainPic = "9"
                ElseIf L4 = 2 Or L4 = 3 Or L4 = 5 Or L4 = 6 Or L4 = 10 Then
                    MainPic = MainPic & "10"
                Else
                    MainPic = "5" 'Normal Value
                End If
            ElseIf DrawCell = 4 Then 'Open Door
                If L2 = 8 Then
                    MainPic = "34" 'Torch and open door
                ElseIf L6 = 8 Then
                    MainPic = "33" 'Torch and open door
                Else
                    MainPic = "8" 'Plain open door
                End If
            ElseIf DrawCell = 7 Then 'Corpse
                ' Full pattern first, then three-of-four and two-of-four patterns; L1 and L3 at 7
                ' with L2 and L4 not gives 20. Anything else uses 17 if a neighbour on the x axis
                ' is 7, 16 if one on the y axis is, and 28 when none are.
                If L1 = 7 And L2 = 7 And L3 = 7 And L4 = 7 Then
                    MainPic = MainPic & "28"
                ElseIf L1 = 7 And L2 = 7 And L3 = 7 And L4 <> 7 Then
                    MainPic = MainPic & "24"
                ElseIf L1 = 7 And L2 = 7 And L3 <> 7 And L4 = 7 Then
                    MainPic = MainPic & "27"
                ElseIf L1 = 7 And L2 <> 7 And L3 = 7 And L4 = 7 Then
                    MainPic = MainPic & "26"
                ElseIf L1 <> 7 And L2 = 7 And L3 = 7 And L4 = 7 Then
                    MainPic = MainPic & "25"
                ElseIf L1 = 7 And L2 <> 7 And L3 = 7 And L4 <> 7 Then
                    MainPic = MainPic & "20"
                ElseIf L1 = 7 And L2 <> 7 And L3 <> 7 And L4 = 7 Then
                    MainPic = MainPic & "21"
                ElseIf L1 <> 7 And L2 = 7 And L3 = 7 And L4 <> 7 Then
                    MainPic = MainPic & "18"
                ElseIf L1 <> 7 And L2 = 7 And L3 <> 7 And L4 = 7 Then
                    MainPic = MainPic & "19"
                Else
                    If L1 = 7 Or L2 = 7 Then
                        MainPic = MainPic & "17"
                    ElseIf L3 = 7 Or L4 = 7 Then
                        MainPic = MainPic & "16"
                    Else
                        MainPic = MainPic & "28"
                    End If
                End If
            ElseIf DrawCell = 8 Then 'Torch
                MainPic = "31"
            ElseIf DrawCell = 9 Then 'Arch
                MainPic = "30"
            ElseIf DrawCell = 10 Then 'Broken Wall
                If (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                    MainPic = "36"
                ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) Then
                    MainPic = "35"
                Else
                    MainPic = "0"
                End If
            ElseIf DrawCell = 11 Then 'Cracked Wall
                MainPic = "37"
            ElseIf DrawCell = 12 Then
            ElseIf DrawCell = 13 Then 'Hatch
                MainPic = "38"
            ElseIf DrawCell = 14 Then 'Town Gate
                ' Level 9 shows the gate code as torch tile 31; other cave levels show it as arch
                ' tile 30 only when QuestExit() is True.
                If GameVars.LevelNo = 9 Then
                    MainPic = "31"
                ElseIf QuestExit() Then
                    MainPic = "30"
                Else
                    MainPic = "0"
                End If
            Else 'Missing square
                MainPic = "39"
            End If
        ElseIf GameVars.LevelNo <= 16 Then 'Hell
            ' Hell set: codes 5, 6, 7 and 10 have no branch and fall to the dark tile 20. Floor
            ' cells take a torch or exit edge piece from the first neighbour test that matches, in
            ' the order written.
            If DrawCell = 0 Then 'Dark Square (is not walked over)
                MainPic = "20"
            ElseIf DrawCell = 1 Then 'Cell With black border
                ' On levels 13 to 16 the LevelNo = 5 part is False, so only a torch code 8 on that
                ' side selects these tiles.
                If L4 = 8 Or L4 = 14 And GameVars.LevelNo = 5 Then 'Is there a torch on the left or on the back square?
                    MainPic = "14"
                ElseIf L3 = 8 Or L3 = 14 And GameVars.LevelNo = 5 Then
                    MainPic = "16"
                ElseIf L2 = 8 Or L2 = 14 And GameVars.LevelNo = 5 Then
                    MainPic = "17"
                ElseIf L1 = 9 Or L1 = 14 And QuestExit() Then 'Exit
                    MainPic = "24"
                ElseIf L5 = 9 Or L5 = 14 And QuestExit() Then 'Exit
                    MainPic = "28"
                ElseIf L4 = 9 Or L4 = 14 And QuestExit() Then 'Exit
                    MainPic = "22"
                ElseIf L3 = 9 Or L3 = 14 And QuestExit() Then 'Exit
                    MainPic = "26"
                ElseIf L2 = 9 Or L2 = 14 And QuestExit() Then 'Exit
                    MainPic = "27"
                Else
                    MainPic = "0"
                End If
            ElseIf DrawCell = 2 Then 'Wall
                ' Hell walls follow the same piece rules; corners next to a door at (x-1, y+1)
                ' switch to tile 9 or "10,11".
                If L2 <> 4 And L3 <> 4 And L8 <> 4 Then
                    If L2 = 4 Or L3 = 4 Or L8 = 4 Then 'Door
                        MainPic = "0"
                    ElseIf (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10 Or L1 = 3) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Or L2 = 3) Then
                        MainPic = "1"
                        If L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Then
                            MainPic = MainPic & ",2"
                        End If
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Or L3 = 3 Or L3 = 8) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10 Or L4 = 3) Then
                        MainPic = "2"
                        If L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Then
                            MainPic = "1" & "," & MainPic
                        End If
                    ElseIf (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10 Or L1 = 3) And (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10 Or L4 = 3) Then
                        If L8 = 4 Then
                            MainPic = "9"
                        Else
                            MainPic = "4,5"
                        End If
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10 Or L3 = 3) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10 Or L2 = 3) Then
                        If L8 = 4 Then
                            MainPic = "10,11"
                        Else
                            MainPic = "8"
                        End If
                    ElseIf (L3 = 2 Or L3 = 5 Or L3 = 6 Or L3 = 10) And (L1 = 2 Or L1 = 5 Or L1 = 6 Or L1 = 10) Then
                        MainPic = "2"
                    ElseIf (L4 = 2 Or L4 = 5 Or L4 = 6 Or L4 = 10) And (L2 = 2 Or L2 = 5 Or L2 = 6 Or L2 = 10) Then
                        MainPic = "1"
                    Else
                        MainPic = "0"
                    End If
                Else
                    If L2 = 4 Or L3 = 4 Or L8 = 4 Then 'Door
                        If L4 = 2 And L1 = 2 And L8 = 4 Then
                            MainPic = "10,11"
                        ElseIf L3 = 2 And L1 = 2 Then
                            MainPic = "1"
                        ElseIf L4 = 2 And L2 = 2 Then
                            MainPic = "2"
                        ElseIf L4 = 2 Then
                            MainPic = "11"
                        ElseIf L1 = 2 Then
                            MainPic = "10"
                        Else
                            MainPic = "0"
                        End If
                    Else
                        MainPic = "0"
                    End If
                End If
            ElseIf DrawCell = 3 Then 'Lattice Wall
                If L1 = 2 Or L1 = 3 Or L1 = 5 Or L1 = 6 Or L1 = 10 Then
                    MainPic = "4"
                ElseIf L2 = 2 Or L2 = 3 Or L2 = 5 Or L2 = 6 Or L2 = 10 Then
                    MainPic = "6"
                ElseIf L3 = 2 Or L3 = 3 Or L3 = 5 Or L3 = 6 Or L3 = 10 Then
                    MainPic = "7"
                ElseIf L4 = 2 Or L4 = 3 Or L4 = 5 Or L4 = 6 Or L4 = 10 Then
                    MainPic = MainPic & "5"
                Else
                    MainPic = "3"
                End If
            ElseIf DrawCell = 4 Then 'Open Door
                ' An open door next to a torch at x-1 or at (x-1, y-1) uses torch variant 11 or
                ' 10, otherwise plain 12.
                If L2 = 8 Then
                    MainPic = "11" 'Torch and open door
                ElseIf L6 = 8 Then
                    MainPic = "10" 'Torch and open door
                Else
                    MainPic = "12" 'Plain open door
                End If
            ElseIf DrawCell = 8 Then 'Torch
                MainPic = "15"
            ElseIf DrawCell = 9 Then 'Arch
                MainPic = "25"
            ElseIf DrawCell = 11 Then 'Cracked Wall
                MainPic = "18"
            ElseIf DrawCell = 12 Then
            ElseIf DrawCell = 13 Then 'Hatch
                MainPic = "19"
            ElseIf DrawCell = 14 Then 'Town Gate
                If GameVars.LevelNo = 13 Then
                    MainPic = "15"
                ElseIf QuestExit() Then
                    MainPic = "25"
                Else
                    MainPic = "0"
                End If
            Else 'Missing square
                MainPic = "20"
            End If
        End If

        ' Codes with an empty branch, such as 12, return an empty string, which GetMapBackGround
        ' handles as its empty case.
        Return MainPic
    End Function
    ''' <summary>
    ''' Tells whether a gate code 14 on the current level is drawn as an exit: always on levels 3, 4
    ''' and 6, on levels 2, 5, 7 and 8 only once the matching quest state is above 0, and never
    ''' elsewhere. NewMapNo uses the same quest states to decide whether those quest level files are
    ''' copied.
    ''' </summary>
    Public Function QuestExit() As Boolean
        If GameVars.LevelNo = 2 And GameVars.ButcherQuest > 0 Then 'Exit for butcher quest
            Return True
        ElseIf GameVars.LevelNo = 3 Then 'Exit for Leoric quest
            Return True
        ElseIf GameVars.LevelNo = 4 Then 'Exit for Leoric quest
            Return True
        ElseIf GameVars.LevelNo = 5 And GameVars.ValorQuest > 0 Then 'Exit for Valor quest
            Return True
        ElseIf GameVars.LevelNo = 6 Then 'Exit for Valor quest
            Return True
        ElseIf GameVars.LevelNo = 7 And GameVars.BlindQuest > 0 Then 'Exit for Blind quest
            Return True
        ElseIf GameVars.LevelNo = 8 And GameVars.ZharQuest > 0 Then 'Exit for Zhar quest
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Sets the town's tile for every cell from fixed coordinate lists; town strings are single
    ''' numbers, so town cells always take the direct PicSquares path when drawn. Many lists also
    ''' set CellBg to 2, 10 or 9; cells in lists that set only PicNo, and the default tile 0, keep
    ''' the code read from Town.dia. The first list containing a cell wins. This runs after
    ''' Load_Map's scan, so 9 codes set here leave MapExitX and MapExitY unchanged.
    ''' </summary>
    Public Sub MakeTownMapBackGround()
        Dim bx, by As Byte

        For by = 0 To MapLen
            For bx = 0 To MapLen

                If (bx = 25 And by = 2) Or (bx = 25 And by = 3) Or (bx = 25 And by = 4) Or (bx = 25 And by = 5) Or _
                            (bx = 25 And by = 8) Or (bx = 25 And by = 9) Or (bx = 25 And by = 10) Or (bx = 14 And by = 12) Or (bx = 14 And by = 13) Or _
                            (bx = 27 And by = 12) Or (bx = 31 And by = 14) Or (bx = 31 And by = 15) Or (bx = 31 And by = 16) Or (bx = 31 And by = 17) Or _
                            (bx = 31 And by = 18) Or (bx = 31 And by = 19) Or (bx = 31 And by = 20) Or (bx = 31 And by = 21) Or (bx = 31 And by = 22) Or _
                            (bx = 31 And by = 23) Or (bx = 31 And by = 24) Or (bx = 31 And by = 26) Or (bx = 31 And by = 27) Or (bx = 31 And by = 28) Or _
                            (bx = 31 And by = 29) Or (bx = 31 And by = 30) Then

                    ' Tile 1 with wall code 2, mostly along x = 25 and x = 31.
                    MapList(bx, by).PicNo = CStr(1) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 26 And by = 11) Or (bx = 15 And by = 12) Or (bx = 28 And by = 13) Or (bx = 29 And by = 13) Or (bx = 30 And by = 13) Then 'Door

                    MapList(bx, by).PicNo = CStr(21) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 27 And by = 11) Or (bx = 31 And by = 13) Then 'arch

                    MapList(bx, by).PicNo = CStr(22) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 0 And by = 0) Or (bx = 0 And by = 5) Or (bx = 24 And by = 21) Or (bx = 7 And by = 20) Or _
                        (bx = 11 And by = 6) Or (bx = 0 And by = 2) Or (bx = 11 And by = 1) Or (bx = 12 And by = 1) Or _
                        (bx = 24 And by = 0) Or _
                          (bx = 23 And (by = 0 Or by = 1)) Or (bx = 22 And (by = 0 Or by = 1)) Or (bx = 21 And (by = 0 Or by = 1)) Or _
                          (bx = 20 And (by = 0 Or by = 1 Or by = 2)) Or (bx = 19 And (by = 0 Or by = 1)) Or (bx = 18 And (by = 0 Or by = 1)) Or _
                          (bx = 18 And (by = 0 Or by = 1)) Or (bx = 17 And by = 0) Or (bx = 16 And by = 0) Or (bx = 15 And by = 0) Or _
                          (bx = 14 And (by = 0 Or by = 1)) Or (bx = 13 And (by = 0 Or by = 1)) Or (bx = 12 And (by = 0 Or by = 1)) Or _
                          (bx = 11 And (by = 0 Or by = 1)) Or (bx = 10 And (by = 0 Or by = 1)) Or (bx = 9 And (by = 0 Or by = 1 Or by = 2 Or by = 3)) Or _
                          (bx = 8 And (by = 0 Or by = 1)) Or (bx = 7 And (by = 0 Or by = 1 Or by = 2 Or by = 3 Or by = 4)) Or _
                          (bx = 6 And (by = 0 Or by = 1 Or by = 2 Or by = 3 Or by = 4 Or by = 5 Or by = 6)) Or _
                          (bx = 5 And (by = 0 Or by = 1 Or by = 2 Or by = 3 Or by = 4 Or by = 5 Or by = 6 Or by = 7 Or by = 8)) Or _
                          (bx = 4 And (by = 0 Or by = 1 Or by = 2 Or by = 3 Or by = 4 Or by = 5 Or by = 6 Or by = 7 Or by = 8 Or by = 9)) Or _
                          (bx = 3 And (by = 0 Or by = 1 Or by = 2 Or by = 3 Or by = 4 Or by = 5 Or by = 6 Or by = 7 Or by = 8 Or by = 9 Or by = 10)) Or _
                          (bx = 2 And (by = 0 Or by = 1 Or by = 2 Or by = 3 Or by = 4 Or by = 5 Or by = 6 Or by = 7 Or by = 8 Or by = 9 Or by = 10)) Or _
                          (bx = 1 And (by = 0 Or by = 1 Or by = 2 Or by = 3 Or by = 4 Or by = 5 Or by = 6 Or by = 7 Or by = 8 Or by = 9 Or by = 10)) Or _
                          (bx = 0 And (by = 0 Or by = 1 Or by = 2 Or by = 3 Or by = 4 Or by = 5 Or by = 6 Or by = 7 Or by = 8 Or by = 9 Or by = 10)) Then

                    ' The block near the origin up to y = 10 plus scattered cells get tile 2 and
                    ' code 2, the same tile GetMapSquare gives off the town map.
                    MapList(bx, by).PicNo = CStr(2) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 23 And by = 8) Or (bx = 24 And by = 22) Or (bx = 0 And by = 24) Then 'black gate

                    MapList(bx, by).PicNo = CStr(3) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 23 And by = 9) Or (bx = 24 And by = 23) Or (bx = 0 And by = 25) Then 'black gate

                    MapList(bx, by).PicNo = CStr(4) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 0 And by = 12) Or (bx = 1 And by = 12) Or (bx = 29 And by = 1) Or (bx = 30 And by = 1) Or (bx = 2 And by = 31) Or (bx = 7 And by = 31) Or _
                        (bx = 8 And by = 31) Or (bx = 9 And by = 31) Or (bx = 10 And by = 31) Or (bx = 16 And by = 31) Or (bx = 17 And by = 31) Or _
                        (bx = 18 And by = 31) Or (bx = 19 And by = 31) Or (bx = 20 And by = 31) Or (bx = 21 And by = 31) Or (bx = 22 And by = 31) Or _
                        (bx = 23 And by = 31) Or (bx = 24 And by = 31) Or (bx = 25 And by = 31) Or (bx = 26 And by = 31) Or (bx = 27 And by = 31) Or _
                        (bx = 28 And by = 31) Or (bx = 29 And by = 31) Or (bx = 30 And by = 31) Or (bx = 31 And by = 31) Or (bx = 18 And by = 28) Or _
                        (bx = 24 And by = 26) Or (bx = 25 And by = 26) Or (bx = 28 And by = 25) Or (bx = 29 And by = 25) Or (bx = 31 And by = 25) Then

                    ' Tile 5 with code 10, mostly along the row y = 31.
                    MapList(bx, by).PicNo = CStr(5) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 2 And by = 12) Or (bx = 4 And by = 11) Or (bx = 6 And by = 10) Or (bx = 8 And by = 9) Or (bx = 10 And by = 8) Or _
                        (bx = 13 And by = 7) Or (bx = 15 And by = 6) Or (bx = 17 And by = 5) Or (bx = 19 And by = 4) Or (bx = 21 And by = 3) Or _
                        (bx = 23 And by = 2) Or (bx = 25 And by = 1) Or (bx = 31 And by = 1) Or (bx = 3 And by = 31) Or (bx = 11 And by = 31) Or _
                        (bx = 16 And by = 29) Or (bx = 19 And by = 28) Or (bx = 22 And by = 27) Or (bx = 26 And by = 26) Then

                    MapList(bx, by).PicNo = CStr(8) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 3 And by = 12) Or (bx = 5 And by = 11) Or (bx = 7 And by = 10) Or (bx = 9 And by = 9) Or (bx = 11 And by = 8) Or _
                        (bx = 14 And by = 7) Or (bx = 16 And by = 6) Or (bx = 18 And by = 5) Or (bx = 20 And by = 4) Or (bx = 22 And by = 3) Or _
                        (bx = 24 And by = 2) Or (bx = 26 And by = 1) Or (bx = 4 And by = 31) Or (bx = 12 And by = 31) Or _
                        (bx = 17 And by = 29) Or (bx = 20 And by = 28) Or (bx = 23 And by = 27) Or (bx = 27 And by = 26) Then

                    MapList(bx, by).PicNo = CStr(9) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 2 And by = 11) Or (bx = 4 And by = 10) Or (bx = 6 And by = 9) Or (bx = 8 And by = 8) Or (bx = 10 And by = 7) Or _
                        (bx = 13 And by = 6) Or (bx = 15 And by = 5) Or (bx = 17 And by = 4) Or (bx = 19 And by = 3) Or (bx = 21 And by = 2) Or _
                        (bx = 23 And by = 1) Or (bx = 25 And by = 0) Or (bx = 31 And by = 0) Or (bx = 3 And by = 30) Or (bx = 11 And by = 30) Or _
                        (bx = 14 And by = 29) Or (bx = 16 And by = 28) Or (bx = 19 And by = 27) Or (bx = 22 And by = 26) Or (bx = 26 And by = 25) Then

                    MapList(bx, by).PicNo = CStr(6) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 3 And by = 11) Or (bx = 5 And by = 10) Or (bx = 7 And by = 9) Or (bx = 9 And by = 8) Or (bx = 11 And by = 7) Or _
                        (bx = 14 And by = 6) Or (bx = 16 And by = 5) Or (bx = 18 And by = 4) Or (bx = 20 And by = 3) Or (bx = 22 And by = 2) Or _
                        (bx = 24 And by = 1) Or (bx = 26 And by = 0) Or (bx = 4 And by = 30) Or (bx = 12 And by = 30) Or _
                        (bx = 15 And by = 29) Or (bx = 17 And by = 28) Or (bx = 20 And by = 27) Or (bx = 23 And by = 26) Or (bx = 27 And by = 25) Then

                    MapList(bx, by).PicNo = CStr(7) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 12 And by = 7) Or (bx = 13 And by = 30) Or (bx = 21 And by = 27) Or (bx = 30 And by = 25) Then

                    MapList(bx, by).PicNo = CStr(10)

                ElseIf (bx = 27 And by = 0) Or (bx = 0 And by = 30) Or (bx = 5 And by = 30) Then

                    MapList(bx, by).PicNo = CStr(11) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 28 And by = 0) Or (bx = 1 And by = 30) Or (bx = 6 And by = 30) Then

                    MapList(bx, by).PicNo = CStr(12) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 27 And by = 1) Or (bx = 0 And by = 31) Or (bx = 5 And by = 31) Or (bx = 14 And by = 31) Then

                    MapList(bx, by).PicNo = CStr(13) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 28 And by = 1) Or (bx = 1 And by = 31) Or (bx = 6 And by = 31) Or (bx = 15 And by = 31) Then

                    MapList(bx, by).PicNo = CStr(14) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 23 And by = 6) Or (bx = 24 And by = 6) Or (bx = 25 And by = 6) Or (bx = 26 And by = 6) Or (bx = 27 And by = 6) Or _
                        (bx = 20 And by = 16) Or (bx = 19 And by = 16) Or (bx = 19 And by = 21) Or (bx = 20 And by = 21) Or (bx = 21 And by = 21) Or _
                        (bx = 17 And by = 22) Or (bx = 16 And by = 22) Or (bx = 15 And by = 22) Or (bx = 14 And by = 22) Or (bx = 13 And by = 21) Or _
                        (bx = 12 And by = 21) Or (bx = 11 And by = 21) Or (bx = 10 And by = 15) Or (bx = 11 And by = 15) Or (bx = 12 And by = 15) Then

                    MapList(bx, by).PicNo = CStr(15)

                ElseIf (bx = 22 And by = 7) Or (bx = 22 And by = 8) Or (bx = 22 And by = 9) Or (bx = 22 And by = 10) Or (bx = 21 And by = 12) Or _
                        (bx = 21 And by = 13) Or (bx = 21 And by = 14) Or (bx = 21 And by = 15) Or (bx = 18 And by = 17) Or (bx = 18 And by = 18) Or _
                        (bx = 18 And by = 19) Or (bx = 18 And by = 20) Or (bx = 13 And by = 14) Or (bx = 4 And by = 27) Or (bx = 4 And by = 26) Or _
                        (bx = 4 And by = 25) Or (bx = 8 And by = 20) Or (bx = 8 And by = 19) Or (bx = 8 And by = 18) Or (bx = 9 And by = 16) Or _
                        (bx = 13 And by = 13) Or (bx = 13 And by = 12) Or (bx = 13 And by = 11) Then

                    MapList(bx, by).PicNo = CStr(16)

                ElseIf (bx = 22 And by = 6) Or (bx = 21 And by = 11) Or (bx = 18 And by = 16) Or (bx = 8 And by = 17) Or (bx = 9 And by = 15) Or _
                        (bx = 13 And by = 10) Or (bx = 10 And by = 21) Then

                    MapList(bx, by).PicNo = CStr(17)

                ElseIf (bx = 22 And by = 11) Or (bx = 21 And by = 16) Or (bx = 18 And by = 22) Or (bx = 9 And by = 17) Then

                    MapList(bx, by).PicNo = CStr(18)

                ElseIf (bx = 22 And by = 21) Or (bx = 5 And by = 28) Or (bx = 14 And by = 10) Then

                    MapList(bx, by).PicNo = CStr(19)
                ElseIf (bx = 18 And by = 21) Or (bx = 4 And by = 28) Then

                    MapList(bx, by).PicNo = CStr(20)

                ElseIf (bx = 19 And by = 18) Or (bx = 12 And by = 25) Or (bx = 12 And by = 26) Or (bx = 1 And by = 25) Or (bx = 9 And by = 12) Then

                    MapList(bx, by).PicNo = CStr(23) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 19 And by = 19) Or (bx = 1 And by = 26) Or (bx = 9 And by = 13) Then

                    MapList(bx, by).PicNo = CStr(24) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 21 And by = 18) Or (bx = 14 And by = 24) Or (bx = 14 And by = 25) Or (bx = 3 And by = 25) Or (bx = 11 And by = 12) Then

                    MapList(bx, by).PicNo = CStr(25) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 20 And by = 20) Or (bx = 13 And by = 27) Or (bx = 2 And by = 27) Or (bx = 10 And by = 14) Then

                    MapList(bx, by).PicNo = CStr(26) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 21 And by = 20) Or (bx = 14 And by = 27) Or (bx = 3 And by = 27) Or (bx = 11 And by = 14) Then

                    MapList(bx, by).PicNo = CStr(27) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 10 And by = 29) Or (bx = 5 And by = 20) Or (bx = 5 And by = 18) Or (bx = 19 And by = 9) Then

                    MapList(bx, by).PicNo = CStr(28) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 9 And by = 29) Or (bx = 4 And by = 20) Or (bx = 4 And by = 18) Or (bx = 18 And by = 9) Then

                    MapList(bx, by).PicNo = CStr(29) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 8 And by = 29) Or (bx = 3 And by = 20) Or (bx = 3 And by = 18) Or (bx = 17 And by = 9) Then

                    MapList(bx, by).PicNo = CStr(30) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 7 And by = 28) Or (bx = 2 And by = 19) Or (bx = 2 And by = 17) Or (bx = 16 And by = 8) Then

                    MapList(bx, by).PicNo = CStr(31) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 7 And by = 27) Or (bx = 2 And by = 18) Or (bx = 2 And by = 16) Or (bx = 16 And by = 7) Then

                    MapList(bx, by).PicNo = CStr(32) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 6 And by = 21) Or (bx = 7 And by = 21) Then

                    MapList(bx, by).PicNo = CStr(33)

                ElseIf (bx = 9 And by = 21) Then

                    MapList(bx, by).PicNo = CStr(34)

                ElseIf (bx = 5 And by = 24) Or (bx = 5 And by = 23) Or (bx = 5 And by = 22) Then

                    MapList(bx, by).PicNo = CStr(35)

                ElseIf (bx = 6 And by = 24) Or (bx = 7 And by = 24) Or (bx = 8 And by = 24) Or (bx = 6 And by = 23) Or (bx = 8 And by = 23) Or _
                        (bx = 6 And by = 22) Or (bx = 7 And by = 22) Or (bx = 8 And by = 22) Then

                    MapList(bx, by).PicNo = CStr(36)

                ElseIf (bx = 9 And by = 24) Or (bx = 9 And by = 22) Then

                    MapList(bx, by).PicNo = CStr(37)

                ElseIf (bx = 5 And by = 25) Or (bx = 10 And by = 24) Then

                    MapList(bx, by).PicNo = CStr(38)

                ElseIf (bx = 6 And by = 25) Or (bx = 7 And by = 25) Or (bx = 8 And by = 25) Then

                    MapList(bx, by).PicNo = CStr(39)

                ElseIf (bx = 9 And by = 25) Then 'middle of fence

                    MapList(bx, by).PicNo = CStr(40)

                ElseIf bx = 7 And by = 23 Then 'Well

                    ' The well picture depends on WaterQuest: tile 76 while it is 1 or 2, tile 41
                    ' otherwise.
                    If GameVars.WaterQuest = 1 Or GameVars.WaterQuest = 2 Then
                        MapList(bx, by).PicNo = CStr(76)
                    Else
                        MapList(bx, by).PicNo = CStr(41)
                    End If

                ElseIf (bx = 5 And by = 21) Then

                    MapList(bx, by).PicNo = CStr(42)

                ElseIf (bx = 8 And by = 21) Then

                    MapList(bx, by).PicNo = CStr(43)

                ElseIf (bx = 9 And by = 23) Then 'filled lattace

                    MapList(bx, by).PicNo = CStr(44)

                ElseIf (bx = 1 And by = 24) Or (bx = 15 And by = 10) Or (bx = 26 And by = 23) Or (bx = 26 And by = 16) _
                        Or (bx = 28 And by = 24) Or (bx = 30 And by = 21) Or (bx = 18 And by = 2) Then 'Tree

                    MapList(bx, by).PicNo = CStr(45)

                ElseIf (bx = 4 And by = 29) Or (bx = 4 And by = 22) Or (bx = 6 And by = 20) Or (bx = 14 And by = 11) Or (bx = 28 And by = 16) Then 'Black tree

                    MapList(bx, by).PicNo = CStr(46)

                ElseIf (bx = 1 And by = 14) Then 'arch1

                    MapList(bx, by).PicNo = CStr(47)

                ElseIf (bx = 1 And by = 15) Then 'arch2

                    MapList(bx, by).PicNo = CStr(48)
                    ' This arch gets exit code 9 only after MapEntrySound has set BeenHell; before
                    ' that it keeps the file's code.
                    If GameVars.BeenHell = True Then
                        MapList(bx, by).CellBg = 9
                    End If

                ElseIf (bx = 1 And by = 16) Then 'arch3

                    MapList(bx, by).PicNo = CStr(49)

                ElseIf (bx = 28 And by = 6) Then 'barrel like gate 1

                    MapList(bx, by).PicNo = CStr(50)

                ElseIf (bx = 29 And by = 7) Then

                    MapList(bx, by).PicNo = CStr(51)

                ElseIf (bx = 29 And by = 6) Then

                    MapList(bx, by).PicNo = CStr(52)
                    ' This cell always gets exit code 9, whatever the file holds.
                    MapList(bx, by).CellBg = 9

                ElseIf (bx = 29 And by = 5) Then 'barrel like gate 2

                    MapList(bx, by).PicNo = CStr(53)

                ElseIf (bx = 29 And by = 4) Then 'barrel like gate 3

                    MapList(bx, by).PicNo = CStr(54)

                ElseIf (bx = 30 And by = 9) Then 'barrel like gate 4

                    MapList(bx, by).PicNo = CStr(55)

                ElseIf (bx = 31 And by = 9) Then

                    MapList(bx, by).PicNo = CStr(56)

                ElseIf (bx = 29 And by = 8) Then 'barrel like gate 5

                    MapList(bx, by).PicNo = CStr(57)

                ElseIf (bx = 30 And by = 8) Then

                    MapList(bx, by).PicNo = CStr(58)

                ElseIf (bx = 31 And by = 4) Then 'barrel like gate 6

                    MapList(bx, by).PicNo = CStr(59)

                ElseIf (bx = 31 And by = 6) Then

                    MapList(bx, by).PicNo = CStr(60)

                ElseIf (bx = 10 And by = 23) Then 'HomeSteaDfence 1

                    MapList(bx, by).PicNo = CStr(61)

                ElseIf (bx = 11 And by = 24) Then 'HomeSteaDfence 1

                    MapList(bx, by).PicNo = CStr(62)

                ElseIf (bx = 11 And by = 23) Then 'HomeSteaDfence 1

                    MapList(bx, by).PicNo = CStr(63)

                ElseIf (bx = 12 And by = 23) Then 'HomeSteaDfence 1

                    MapList(bx, by).PicNo = CStr(64)

                ElseIf (bx = 11 And by = 22) Then 'HomeSteaDfence 1

                    MapList(bx, by).PicNo = CStr(65)

                ElseIf (bx = 12 And by = 24) Then 'HomeSteaDfence 1

                    MapList(bx, by).PicNo = CStr(66)

                ElseIf (bx = 28 And by = 27) Then 'wall door entry cave

                    MapList(bx, by).PicNo = CStr(67) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 28 And by = 28) Then 'wall door entry cave

                    MapList(bx, by).PicNo = CStr(68) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 29 And by = 29) Then 'wall door entry cave

                    MapList(bx, by).PicNo = CStr(69) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 30 And by = 29) Then 'wall door entry cave

                    MapList(bx, by).PicNo = CStr(70) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 15 And by = 30) Then 'wall door entry cave passage

                    MapList(bx, by).PicNo = CStr(71) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 14 And by = 30) Then 'wall door entry cave passage

                    MapList(bx, by).PicNo = CStr(72) : MapList(bx, by).CellBg = 10

                ElseIf (bx = 28 And by = 18) Then 'wall door entry Catacombs

                    MapList(bx, by).PicNo = CStr(73)
                    ' Exit code 9 once BeenCatacomb is set, wall code 2 until then.
                    If GameVars.BeenCatacomb = True Then
                        MapList(bx, by).CellBg = 9
                    Else
                        MapList(bx, by).CellBg = 2
                    End If

                ElseIf (bx = 28 And by = 19) Then 'wall door entry Catacombs

                    MapList(bx, by).PicNo = CStr(74) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 29 And by = 19) Then 'wall door entry Catacombs

                    MapList(bx, by).PicNo = CStr(75) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 11 And by = 2) Then 'wall door entry Hell

                    MapList(bx, by).PicNo = CStr(77) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 12 And by = 2) Then 'wall door entry Hell

                    MapList(bx, by).PicNo = CStr(78)
                    ' Exit code 9 once BeenCaves is set; otherwise the file's code stays.
                    If GameVars.BeenCaves = True Then
                        MapList(bx, by).CellBg = 9
                    End If

                ElseIf (bx = 10 And by = 16) Then 'wall door entry 

                    MapList(bx, by).PicNo = CStr(79) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 10 And by = 17) Then 'wall door entry

                    MapList(bx, by).PicNo = CStr(80) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 10 And by = 18) Or (bx = 10 And by = 22) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(81)

                ElseIf (bx = 10 And by = 19) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(82)

                ElseIf (bx = 10 And by = 20) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(83)

                ElseIf (bx = 11 And by = 20) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(84)

                ElseIf (bx = 12 And by = 20) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(85) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 13 And by = 20) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(86) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 14 And by = 20) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(87) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 11 And by = 19) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(88) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 11 And by = 18) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(89) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 12 And by = 19) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(90) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 13 And by = 15) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(91)

                ElseIf (bx = 14 And by = 16) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(92) : MapList(bx, by).CellBg = 2

                ElseIf (bx = 15 And by = 17) Then 'Port Hold Entry

                    MapList(bx, by).PicNo = CStr(93) : MapList(bx, by).CellBg = 2

                Else
                    ' Every cell not listed shows tile 0 and keeps its file code.
                    MapList(bx, by).PicNo = CStr(0)
                End If
            Next
        Next

        ' The object 16, sprite PicObjs(15), is placed at (23, 22) only while TPortalLvl is above
        ' 0, whatever the file held; a later SaveMap writes that value back.
        If GameVars.TPortalLvl > 0 Then
            MapList(23, 22).HasObject = 16
        Else
            MapList(23, 22).HasObject = 0
        End If
    End Sub
    'This function can return both Overlay and Image
    Public Function NewPicOrOverlay(ByVal ImgPic As System.Drawing.Image, ByVal c As Byte, ByVal ShadVal As Byte)
        ' Adds tile c on top of ImgPic and returns it; with ImgPic Nothing it first makes a bitmap
        ' the size of PicSquares(c) filled with a fixed colour, so the first layer of a composite
        ' sets its size. Later layers are drawn with a source rectangle the size of that bitmap.
        ' The return type is unspecified, so callers convert the result with CType.
        Dim cx As Graphics
        Dim FoundNew As Boolean = False

        If ImgPic Is Nothing Then
            ImgPic = New Bitmap(PicSquares(c).Width, PicSquares(c).Height) : FoundNew = True
        End If
        cx = Graphics.FromImage(ImgPic)

        If FoundNew = True Then
            cx.FillRectangle(New SolidBrush(Color.FromArgb(202, 206, 234)), _
                             New Rectangle(0, 0, ImgPic.Width, ImgPic.Height))
        End If
        ' Each layer uses the same light value: the original tile at 100, a GetShadPic index into
        ' ShadeSquares otherwise.
        If ShadVal = 100 Then
            DrawOverlay(cx, _
                        New Rectangle(0, 0, ImgPic.Width, ImgPic.Height), _
                        PicSquares(c), 0, 0)
        Else
            DrawOverlay(cx, _
                        New Rectangle(0, 0, ImgPic.Width, ImgPic.Height), _
                        ShadeSquares(GetShadPic(c, ShadVal)), 0, 0)
        End If

        ' Only the Graphics is released; the bitmap itself goes back to the caller.
        cx.Dispose()
        cx = Nothing

        Return ImgPic
    End Function
    Public Sub ResetMapHasMon()
        Dim y, x As SByte

        ' The box may run off the map, and the guard skips those cells, including negative x.
        For x = GameVars.ScrLhsX - 5 To GameVars.ScrLhsX + 5
            ' The x range ScrLhsX - 5 to + 5 and y range ScrTopY to + 10 match the columns ScrLhsX
            ' + DrX - DrY and rows ScrTopY + DrX + DrY that slots with DrX and DrY from 0 to 5
            ' reach.
            For y = GameVars.ScrTopY To GameVars.ScrTopY + 10
                If (x >= 0) And (x <= MapLen) And (y >= 0) And (y <= MapLen) Then
                    MapList(x, y).HasMonster = False
                End If
            Next
        Next
    End Sub
    Public Function MonCheckValid(ByVal x As SByte, ByVal y As SByte) As Boolean
        ' Bounds are tested first, so WalkCell is asked only about cells inside the grid.
        If (x < 0) Or (x > MapLen) Then
            Return False
        ElseIf (y < 0) Or (y > MapLen) Then
            Return False
        ElseIf Not WalkCell(x, y) Then
            Return False
        Else
            Return True
        End If
    End Function
    Public Sub OpenDoor(ByVal X As Byte, ByVal Y As Byte)
        ' Sets code 6 and rebuilds only this cell's tile string; neighbours whose strings depend
        ' on this cell keep the ones computed from its old code.
        MapList(X, Y).CellBg = 6 : MapList(X, Y).PicNo = GetMapBackGroundString(X, Y) 'open door
    End Sub
    Public Sub CloseDoor(ByVal X As Byte, ByVal Y As Byte)
        ' Sets code 5 and rebuilds only this cell's tile string, so neighbours keep strings built
        ' from the old code.
        MapList(X, Y).CellBg = 5 : MapList(X, Y).PicNo = GetMapBackGroundString(X, Y) 'close door
    End Sub
    Private Function FreeForTreasure(ByVal X As Integer, ByVal Y As Integer) As Boolean
        ' A ring cell qualifies only if it is on the grid, holds no item and no object, and
        ' WalkCell accepts it; the bounds test comes first, so out-of-range coordinates from
        ' AddTreasure never index MapList.
        If X < 0 Or X > MapLen Or Y < 0 Or Y > MapLen Then Return False
        Return MapList(X, Y).Treasure = 0 And MapList(X, Y).HasObject = 0 And WalkCell(X, Y)
    End Function
    Public Sub AddTreasure(ByVal X As Byte, ByVal Y As Byte, ByVal Treasure As Short)
        'Puts the treasure as close to the x,y cell as possible
        Dim CellDist As Byte = 1

        ' The cell itself is used if it is free and walkable. Otherwise rings of growing distance
        ' are searched in the order south-west, west, north-west, north, north-east, east,
        ' south-east, south. A ring cell off the map is skipped.
        If (MapList(X, Y).Treasure = 0) And (WalkCell(X, Y) = True) Then
            ' The starting cell needs only Treasure 0 and WalkCell. Around it, each distance tries
            ' just the eight cells on the diagonals and straight lines: at distance 2 around (10,
            ' 10) the first try is (8, 12), and (8, 11) is never checked. The loop has no limit,
            ' so some qualifying cell must exist.
            MapList(X, Y).Treasure = Treasure
        Else
            Do
                ' CInt widens X before subtracting, so a distance past the edge gives a negative
                ' value that FreeForTreasure rejects.
                If FreeForTreasure(CInt(X) - CellDist, CInt(Y) + CellDist) Then
                    MapList(CByte(X - CellDist), CByte(Y + CellDist)).Treasure = Treasure
                    Exit Do
                ElseIf FreeForTreasure(CInt(X) - CellDist, Y) Then
                    MapList(CByte(X - CellDist), Y).Treasure = Treasure
                    Exit Do
                ElseIf FreeForTreasure(CInt(X) - CellDist, CInt(Y) - CellDist) Then
                    MapList(CByte(X - CellDist), CByte(Y - CellDist)).Treasure = Treasure
                    Exit Do
                ElseIf FreeForTreasure(X, CInt(Y) - CellDist) Then
                    MapList(X, CByte(Y - CellDist)).Treasure = Treasure
                    Exit Do
                ElseIf FreeForTreasure(CInt(X) + CellDist, CInt(Y) - CellDist) Then
                    MapList(CByte(X + CellDist), CByte(Y - CellDist)).Treasure = Treasure
                    Exit Do
                ElseIf FreeForTreasure(CInt(X) + CellDist, Y) Then
                    MapList(CByte(X + CellDist), Y).Treasure = Treasure
                    Exit Do
                ElseIf FreeForTreasure(CInt(X) + CellDist, CInt(Y) + CellDist) Then
                    MapList(CByte(X + CellDist), CByte(Y + CellDist)).Treasure = Treasure
                    Exit Do
                ElseIf FreeForTreasure(X, CInt(Y) + CellDist) Then
                    MapList(X, CByte(Y + CellDist)).Treasure = Treasure
                    Exit Do
                Else
                    CellDist += 1
                End If
            Loop
        End If
        'Play sound when treasure is dropped on ground
        Items.PlayItGrSound(Treasure)
    End Sub
    ''' <summary>
    ''' Levels 1 to 16 return the template number NewMapNo stored for them; any other level reaches
    ''' the end without a Return and gives 0.
    ''' </summary>
    Public Function GetMapNo() As Byte
        If GameVars.LevelNo = 1 Then
            Return GameVars.Map1No
        ElseIf GameVars.LevelNo = 2 Then
            Return GameVars.Map2No
        ElseIf GameVars.LevelNo = 3 Then
            Return GameVars.Map3No
        ElseIf GameVars.LevelNo = 4 Then
            Return GameVars.Map4No
        ElseIf GameVars.LevelNo = 5 Then
            Return GameVars.Map5No
        ElseIf GameVars.LevelNo = 6 Then
            Return GameVars.Map6No
        ElseIf GameVars.LevelNo = 7 Then
            Return GameVars.Map7No
        ElseIf GameVars.LevelNo = 8 Then
            Return GameVars.Map8No
        ElseIf GameVars.LevelNo = 9 Then
            Return GameVars.Map9No
        ElseIf GameVars.LevelNo = 10 Then
            Return GameVars.Map10No
        ElseIf GameVars.LevelNo = 11 Then
            Return GameVars.Map11No
        ElseIf GameVars.LevelNo = 12 Then
            Return GameVars.Map12No
        ElseIf GameVars.LevelNo = 13 Then
            Return GameVars.Map13No
        ElseIf GameVars.LevelNo = 14 Then
            Return GameVars.Map14No
        ElseIf GameVars.LevelNo = 15 Then
            Return GameVars.Map15No
        ElseIf GameVars.LevelNo = 16 Then
            Return GameVars.Map16No
        End If
    End Function
    ''' <summary>
    ''' Gives each dungeon level a distinct template number: levels 1 to 4 from 1 to 6, 5 to 8 from
    ''' 11 to 16, 9 to 12 from 21 to 24, 13 and 14 from 31 and 32, and 15 and 16 fixed at 33 and 34.
    ''' It then overwrites each working .dia file with its template from Maps\ and runs
    ''' CreateMapMonsterList for that level, so those files lose any changes SaveMap wrote.
    ''' </summary>
    Public Sub NewMapNo()
        Dim cx As Byte = 1
        Dim Rand As New Random
        Dim RandNo As Byte
        Dim bp As New Generic.List(Of Byte)

        ' Each loop redraws until it gets a number not yet in bp, so its range must hold at least
        ' as many values as levels: 6 for 4, 6 for 4, and exactly 4 for 4.
        Do Until cx = 5
            RandNo = CByte(Rand.Next(1, 7))
            If bp.Contains(RandNo) = False Then
                If cx = 1 Then
                    GameVars.Map1No = RandNo
                ElseIf cx = 2 Then
                    GameVars.Map2No = RandNo
                ElseIf cx = 3 Then
                    GameVars.Map3No = RandNo
                ElseIf cx = 4 Then
                    GameVars.Map4No = RandNo
                End If
                bp.Add(RandNo)
                cx += 1
            End If
        Loop

        Do Until cx = 9
            ' Levels 5 to 8 draw from 11 to 16, a range that cannot collide with the numbers
            ' levels 1 to 4 took.
            RandNo = CByte(Rand.Next(11, 17))
            If bp.Contains(RandNo) = False Then
                If cx = 5 Then
                    GameVars.Map5No = RandNo
                ElseIf cx = 6 Then
                    GameVars.Map6No = RandNo
                ElseIf cx = 7 Then
                    GameVars.Map7No = RandNo
                ElseIf cx = 8 Then
                    GameVars.Map8No = RandNo
                End If
                bp.Add(RandNo)
                cx += 1
            End If
        Loop

        Do Until cx = 13
            ' Next(21, 25) gives 21 to 24, so levels 9 to 12 always receive those four numbers in
            ' some order.
            RandNo = CByte(Rand.Next(21, 25))
            If bp.Contains(RandNo) = False Then
                If cx = 9 Then
                    GameVars.Map9No = RandNo
                ElseIf cx = 10 Then
                    GameVars.Map10No = RandNo
                ElseIf cx = 11 Then
                    GameVars.Map11No = RandNo
                ElseIf cx = 12 Then
                    GameVars.Map12No = RandNo
                End If
                bp.Add(RandNo)
                cx += 1
            End If
        Loop

        Do Until cx = 15
            ' 33 and 34 are marked as taken before each check, so only 31 and 32 are accepted and
            ' levels 13 and 14 get them in random order.
            RandNo = CByte(Rand.Next(31, 34))
            bp.Add(33)
            bp.Add(34)
            If bp.Contains(RandNo) = False Then
                If cx = 13 Then
                    GameVars.Map13No = RandNo
                ElseIf cx = 14 Then
                    GameVars.Map14No = RandNo
                ElseIf cx = 15 Then
                    'Do Nothing
                End If
                bp.Add(RandNo)
                cx += 1
            End If
        Loop
        ' Levels 15 and 16 always use templates 33 and 34.
        GameVars.Map15No = 33
        GameVars.Map16No = 34

        ' The True argument overwrites the working copy, so changes saved into the town file are
        ' discarded.
        IO.File.Copy(Diablo.MainLoc & "Maps\Town.dia", Diablo.MainLoc & "Town.dia", True)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map1No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map1No) & ".dia", True)
        ' Each level's working file is copied from its template before CreateMapMonsterList runs
        ' for that level number.
        CreateMapMonsterList(1)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map2No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map2No) & ".dia", True)
        CreateMapMonsterList(2)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map3No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map3No) & ".dia", True)
        CreateMapMonsterList(3)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map4No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map4No) & ".dia", True)
        CreateMapMonsterList(4)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map5No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map5No) & ".dia", True)
        CreateMapMonsterList(5)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map6No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map6No) & ".dia", True)
        CreateMapMonsterList(6)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map7No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map7No) & ".dia", True)
        CreateMapMonsterList(7)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map8No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map8No) & ".dia", True)
        CreateMapMonsterList(8)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map9No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map9No) & ".dia", True)
        CreateMapMonsterList(9)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map10No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map10No) & ".dia", True)
        CreateMapMonsterList(10)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map11No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map11No) & ".dia", True)
        CreateMapMonsterList(11)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map12No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map12No) & ".dia", True)
        CreateMapMonsterList(12)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map13No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map13No) & ".dia", True)
        CreateMapMonsterList(13)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map14No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map14No) & ".dia", True)
        CreateMapMonsterList(14)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map15No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map15No) & ".dia", True)
        CreateMapMonsterList(15)

        IO.File.Copy(Diablo.MainLoc & "Maps\Map" & CStr(GameVars.Map16No) & ".dia", Diablo.MainLoc & "Map" & CStr(GameVars.Map16No) & ".dia", True)
        CreateMapMonsterList(16)

        If GameVars.ButcherQuest > 0 Then
            IO.File.Copy(Diablo.MainLoc & "Maps\Butcher.dia", Diablo.MainLoc & "Butcher.dia", True)
            CreateMapMonsterList(30)
        End If

        ' Exactly one of the Leoric and Water files is refreshed, depending on whether LeoricQuest
        ' is above 0.
        If GameVars.LeoricQuest > 0 Then
            IO.File.Copy(Diablo.MainLoc & "Maps\Leoric.dia", Diablo.MainLoc & "Leoric.dia", True)
            CreateMapMonsterList(31)
        Else
            IO.File.Copy(Diablo.MainLoc & "Maps\Water.dia", Diablo.MainLoc & "Water.dia", True)
            CreateMapMonsterList(32)
        End If

        If GameVars.GharbadQuest > 0 Then
            ' The Gharbad and Ogden level files are both made from the Butcher template under
            ' their own names.
            IO.File.Copy(Diablo.MainLoc & "Maps\Butcher.dia", Diablo.MainLoc & "Gharbad.dia", True)
            CreateMapMonsterList(33)
        End If

        If GameVars.OgdenQuest > 0 Then
            IO.File.Copy(Diablo.MainLoc & "Maps\Butcher.dia", Diablo.MainLoc & "Ogden.dia", True)
            CreateMapMonsterList(34)
        End If

        If GameVars.ValorQuest > 0 Then
            IO.File.Copy(Diablo.MainLoc & "Maps\Valor.dia", Diablo.MainLoc & "Valor.dia", True)
            CreateMapMonsterList(35)
        End If

        If GameVars.BlindQuest > 0 Then
            IO.File.Copy(Diablo.MainLoc & "Maps\Blind.dia", Diablo.MainLoc & "Blind.dia", True)
            CreateMapMonsterList(36)
        End If

        ' Bone.dia is refreshed whatever the quest states are.
        IO.File.Copy(Diablo.MainLoc & "Maps\Bone.dia", Diablo.MainLoc & "Bone.dia", True)
        CreateMapMonsterList(37)

        If GameVars.ZharQuest > 0 Then
            IO.File.Copy(Diablo.MainLoc & "Maps\Zhar.dia", Diablo.MainLoc & "Zhar.dia", True)
            CreateMapMonsterList(38)
        End If
    End Sub
    ''' <summary>
    ''' Redraws only the object sprites of one screen slot, with the same slot-to-cell mapping and
    ''' pixel positions as DrawMapBackgroundCell, so an object can be updated without repainting
    ''' tiles. Edge slots draw just the part of the sprite that falls inside MainTop; interior slots
    ''' draw both of the slot's cells, except that the second cell is skipped on slot row 6.
    ''' </summary>
    Public Sub DrawCellObjects(ByVal TopGr As Graphics, ByVal DrX As SByte, ByVal DrY As SByte)
        Dim ObjPic As Byte

        'Draw Sprites/objects
        If (DrX = 0) And (DrY = 0) Then
            ' Slot (0, 0) shows the cell at (ScrLhsX, ScrTopY) and draws only the sprite's
            ' bottom-right quarter at the bitmap corner.
            ObjPic = GetMapSquare(GameVars.ScrLhsX, GameVars.ScrTopY).HasObject
            If ObjPic = 0 Then Exit Sub
            DrawOverlay(TopGr, _
                New Rectangle(PicObjs(ObjPic - 1).Width / 2, _
                              PicObjs(ObjPic - 1).Height / 2, _
                              PicObjs(ObjPic - 1).Width / 2, _
                              PicObjs(ObjPic - 1).Height / 2), _
                PicObjs(ObjPic - 1), 0, 0)
            Exit Sub
        ElseIf DrX = 0 Then
            ' Left edge: the right half of the sprite at x = 0, at the same y as the edge cell in
            ' DrawMapBackgroundCell, since (DrY - 1) * hei + hei / 2 equals DrY * hei - hei / 2.
            ObjPic = GetMapSquare(GameVars.ScrLhsX - DrY, GameVars.ScrTopY + DrY).HasObject
            If ObjPic = 0 Then Exit Sub
            DrawOverlay(TopGr, _
                New Rectangle(PicObjs(ObjPic - 1).Width / 2, _
                              0, _
                              PicObjs(ObjPic - 1).Width / 2, _
                              PicObjs(ObjPic - 1).Height), _
                PicObjs(ObjPic - 1), _
                0, _
                ((DrY - 1) * Diablo.hei + Diablo.hei / 2 - (PicObjs(ObjPic - 1).Height - Diablo.hei)) / Diablo.ResType)
            Exit Sub
        ElseIf DrY = 0 Then
            ' Top edge: the bottom half of the sprite at y = 0, placed horizontally like the edge
            ' cell plus the object's offset.
            ObjPic = GetMapSquare(GameVars.ScrLhsX + DrX, GameVars.ScrTopY + DrX).HasObject
            If ObjPic = 0 Then Exit Sub
            DrawOverlay(TopGr, _
                New Rectangle(0, _
                              PicObjs(ObjPic - 1).Height / 2, _
                              PicObjs(ObjPic - 1).Width, _
                              PicObjs(ObjPic - 1).Height / 2), _
                PicObjs(ObjPic - 1), _
                ((DrX - 1) * Diablo.wid + Diablo.wid / 2 + GetObjOffset(ObjPic, "x")) / Diablo.ResType, _
                0)
            Exit Sub
        End If

        ' Same 0-based shift and cell formulas as the interior branch of DrawMapBackgroundCell.
        DrY -= 1 : DrX -= 1
        ObjPic = GetMapSquare(GameVars.ScrLhsX + (DrX - DrY), GameVars.ScrTopY + (DrX + 1 + DrY)).HasObject

        If ObjPic <> 0 Then
            DrawOverlay(TopGr, _
                        New Rectangle(0, 0, PicObjs(ObjPic - 1).Width, PicObjs(ObjPic - 1).Height), _
                        PicObjs(ObjPic - 1), _
                        CShort(DrX * Diablo.wid + GetObjOffset(ObjPic, "x")) / Diablo.ResType, _
                        CShort((DrY * Diablo.hei) - (PicObjs(ObjPic - 1).Height - Diablo.hei)) / Diablo.ResType)
        End If

        ' After the shift DrY = 5 means slot row 6, where only the first cell's sprite is drawn.
        If DrY <> 5 Then
            ObjPic = GetMapSquare(GameVars.ScrLhsX + (DrX - DrY), GameVars.ScrTopY + (DrX + 2 + DrY)).HasObject
            If ObjPic = 0 Then Exit Sub
            DrawOverlay(TopGr, _
                        New Rectangle(0, 0, PicObjs(ObjPic - 1).Width, PicObjs(ObjPic - 1).Height), _
                        PicObjs(ObjPic - 1), _
                        (DrX * Diablo.wid + Diablo.wid / 2 + GetObjOffset(ObjPic, "x")) / Diablo.ResType, _
                        (DrY * Diablo.hei + Diablo.hei / 2 - (PicObjs(ObjPic - 1).Height - Diablo.hei)) / Diablo.ResType)
        End If
    End Sub
    ''' <summary>
    ''' Horizontal offset of a sprite in its cell: objects 13 to 15 are right-aligned (cell width
    ''' minus picture width), all others centred (half that). A picture 20 pixels narrower than
    ''' Diablo.wid gets 10, or 20 for objects 13 to 15. Any OffsetType other than "x" returns 0.
    ''' ObjPic must be at least 1, since PicObjs is indexed ObjPic - 1.
    ''' </summary>
    Public Function GetObjOffset(ByVal ObjPic As Byte, ByVal OffsetType As String) As Short
        If OffsetType = "x" Then
            If (ObjPic = 13) Or (ObjPic = 14) Or (ObjPic = 15) Then
                Return Diablo.wid - PicObjs(ObjPic - 1).Width
            Else
                Return (Diablo.wid - PicObjs(ObjPic - 1).Width) / 2
            End If
        Else
            Return 0
        End If
    End Function
    ''' <summary>
    ''' Advances each container in SarcObj by one step. Objects 13 and 14 move up one and their
    ''' sprites are redrawn on MainTop; at 15 the object is removed, the cell becomes code 13 with
    ''' tile 34, and ObjRedraw is set so the caller can repaint the background. Objects 16 and 17
    ''' step up and 18 returns to 16, cycling 16, 17, 18. ObjRedraw starts False on each call, so it
    ''' reports only this call's changes.
    ''' </summary>
    Public Sub UpdateContainer()
        'Update's sarcophagus display on Map
        Dim cx As Short
        Dim x, y As Short

        DiaMain.ObjRedraw = False

        For cx = 0 To SarcObj.Length - 1
            x = SarcObj(cx).x : y = SarcObj(cx).y
            ' The marker appears only when Load_Map found no container. The cell's screen slot is
            ' found as DrawMapBackgroundCell lays slots out: column ScrLhsX + DrX - DrY.
            If x = -1 Then Exit Sub
            ' The tile string is unchanged in this case, so only the slot's sprites are redrawn.
            If MapList(x, y).HasObject = 13 Or MapList(x, y).HasObject = 14 Then 'update open containers
                Dim zc As Graphics
                MapList(x, y).HasObject += CShort(1)
                zc = Graphics.FromImage(MainTop)
                ' Cell to slot: with dx = x - ScrLhsX and dy = y - ScrTopY the slot is
                ' (ceiling((dx + dy) / 2), ceiling((dy - dx) / 2)). Cell dx = 1, dy = 4 gives slot
                ' (3, 2), whose first cell it is; dy = 5 gives the same slot and its second cell.
                DrawCellObjects(zc, Math.Ceiling((x - GameVars.ScrLhsX + y - GameVars.ScrTopY) / 2), Math.Ceiling((y - GameVars.ScrTopY - x + GameVars.ScrLhsX) / 2))
                zc.Dispose()
            ElseIf MapList(x, y).HasObject = 15 Then 'update broken containers
                ' Object cleared, code 13 and tile string 34 set together, so the cell's stored
                ' code and picture agree without calling GetMapBackGroundString.
                MapList(x, y).HasObject = 0
                MapList(x, y).CellBg = 13 'hatch
                MapList(x, y).PicNo = "34"
                DiaMain.ObjRedraw = True
            ElseIf MapList(x, y).HasObject = 16 Or MapList(x, y).HasObject = 17 Or MapList(x, y).HasObject = 18 Then
                ' 18 wraps back to 16; 16 and 17 step up by one.
                If MapList(x, y).HasObject = 18 Then
                    MapList(x, y).HasObject = 16 'update broken barrell
                Else
                    MapList(x, y).HasObject += CShort(1) 'update exploding barrel
                End If
                Dim zc As Graphics
                zc = Graphics.FromImage(MainTop)
                DrawCellObjects(zc, Math.Ceiling((x - GameVars.ScrLhsX + y - GameVars.ScrTopY) / 2), Math.Ceiling((y - GameVars.ScrTopY - x + GameVars.ScrLhsX) / 2))
                zc.Dispose()
            End If
        Next cx
    End Sub
    ''' <summary>
    ''' Grows RDBounds so it also covers the rectangle (x, y, w, h), clipped at MainTop's edges;
    ''' this method never shrinks the bounds. With XL = 100 and XR = 150, a call with x = 80 and w =
    ''' 30 moves XL to 80 and leaves XR at 150, and a call with x = -5 sets XL to 0.
    ''' </summary>
    Public Sub UpdateRedrawBounds(ByVal x As Short, ByVal y As Short, ByVal w As Short, ByVal h As Short)
        If x < 0 Then
            RDBounds.XL = 0
        ElseIf x < RDBounds.XL Then
            RDBounds.XL = x
        End If
        ' XR and YB are exclusive edges, so they are clipped to MainTop.Width and Height
        ' themselves rather than one less.
        If x + w > MainTop.Width Then
            RDBounds.XR = MainTop.Width
        ElseIf x + w > RDBounds.XR Then
            RDBounds.XR = CShort(x + w)
        End If

        If y < 0 Then
            RDBounds.YT = 0
        ElseIf y < RDBounds.YT Then
            RDBounds.YT = y
        End If
        If y + h > MainTop.Height Then
            RDBounds.YB = MainTop.Height
        ElseIf y + h > RDBounds.YB Then
            RDBounds.YB = CShort(y + h)
        End If
    End Sub
    ''' <summary>
    ''' Writes MapList to the same file Load_Map would open for the current level, one line per cell
    ''' in the same y-outer, x-inner order with the same five fields, so a save followed by a load
    ''' gives back the grid; PicNo is left out because Load_Map rebuilds it.
    ''' </summary>
    Public Sub SaveMap()
        Dim x, y As Byte
        Dim MapStr As String
        Dim mwrt As IO.StreamWriter

        If GameVars.LevelNo = 0 Then
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Town.dia")
        ElseIf GameVars.LevelNo = 30 Then
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Butcher.dia")
        ElseIf GameVars.LevelNo = 31 Then
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Leoric.dia")
        ElseIf GameVars.LevelNo = 32 Then
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Water.dia")
        ElseIf GameVars.LevelNo = 33 Then
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Gharbad.dia")
        ElseIf GameVars.LevelNo = 34 Then
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Ogden.dia")
        ElseIf GameVars.LevelNo = 35 Then
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Valor.dia")
        ElseIf GameVars.LevelNo = 36 Then
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Blind.dia")
        ElseIf GameVars.LevelNo = 37 Then
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Bone.dia")
        ElseIf GameVars.LevelNo = 38 Then
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Zhar.dia")
        Else
            mwrt = New IO.StreamWriter(Diablo.MainLoc & "Map" & CStr(GetMapNo()) & ".dia")
        End If

        For y = 0 To MapLen
            For x = 0 To MapLen
                ' No trailing comma, matching Load_Map's reading of the last field to the end of
                ' the line.
                MapStr = CStr(MapList(x, y).CellBg)
                MapStr &= "," & CStr(MapList(x, y).Treasure)
                ' CStr of a Boolean gives True or False, which Load_Map reads back through its
                ' CBool branch.
                MapStr &= "," & CStr(MapList(x, y).HasMonster)
                MapStr &= "," & CStr(MapList(x, y).HasCorpse)
                MapStr &= "," & CStr(MapList(x, y).HasObject)
                mwrt.Write(MapStr & vbNewLine)
            Next x
        Next y
        mwrt.Close()
    End Sub
End Module
End Namespace
