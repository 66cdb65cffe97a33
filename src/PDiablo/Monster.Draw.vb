' Draws each monster in the on-screen list onto the shared drawing surface for the current frame.
' For each entry it checks line of sight and whether the monster is dead. It then turns the
' monster's tile position into isometric screen pixels plus a movement offset, lifts the sprite so
' its bottom sits on the tile, and clips it against the height of the main top map. Monster type
' picks the sprite set (Mon1, Mon2 or MonU), the current action picks the frame array, and each
' drawn area goes to UpdateRedrawBounds. Monsters in any other action are drawn as a recoloured
' walking frame.
Imports PDiablo.PDiablo.Monster_Enum
Imports PDiablo.PDiablo.MonsterData_Enum
Imports PDiablo.PDiablo.Map_Enum

Namespace PDiablo
Partial Public Module Monster


    ''' <summary>
    ''' Walks MonScrList in order and draws each visible, living monster. It reads the frame number
    ''' from GetMonPic and the sub-tile offset from MonMoveOffset, and does no animation or state
    ''' change of its own.
    ''' </summary>
    Public Sub DrawMonsters()
        ' This check is needed because with an empty list Count - 1 would be -1, which cannot be
        ' converted to the Byte loop limit below.
        If MonScrList.Count = 0 Then
            Exit Sub
        End If
        ' One rectangle is reused for every monster. Each branch sets all four of its fields
        ' before use, so nothing carries over from the previous monster.
        Dim rct As Rectangle
        ' The index is a Byte, so the loop limit Count - 1 has to fit in 0 to 255.
        For j As Byte = 0 To MonScrList.Count - 1
            ' MonNo indexes MonList; -1 marks an entry that holds no monster.
            Dim MonsterNo As SByte = MonScrList.Item(j).MonNo
            Dim TheirPicNo As Byte, theirX As Short, theirY As Short
            ' A -1 entry ends the whole draw, not just this entry, so any entries after it in
            ' MonScrList are not drawn this frame.
            If MonsterNo = -1 Then
                Exit Sub
            End If
            ' Only entries flagged MonLos whose monster is not dead are drawn. Others are skipped
            ' and add nothing to the redraw bounds.
            If MonScrList.Item(j).MonLos AndAlso MonList(MonsterNo).MonDead = False Then
                ' This one frame number indexes whichever array the action selects below: Walk,
                ' Attack, Hit or Death.
                TheirPicNo = GetMonPic(MonsterNo)
                Dim movex, movey As Short
                ' MonMoveOffset gives the pixel shift for a monster part-way between tiles. It is
                ' added after the tile projection, so movement between tiles is drawn smoothly.
                movex = MonMoveOffset("x", MonList(MonsterNo))
                movey = MonMoveOffset("y", MonList(MonsterNo))
                ' Isometric projection: with dy = Y - ScrTopY and dx = X - ScrLhsX, screen x is
                ' (dy + dx - 1) half tile widths. A monster 3 rows down and 1 column right gives
                ' (3 + 1 - 1) = 3, so x = 3 * wid / 2 plus movex. The / operator yields a Double,
                ' which is rounded when stored in the Short.
                theirX = ((MonList(MonsterNo).Y - GameVars.ScrTopY + (MonList(MonsterNo).X - GameVars.ScrLhsX)) - 1) * (Diablo.wid / 2) + movex
                ' Screen y uses the difference instead. The same monster gives (3 - 1 - 1) = 1, so
                ' y = hei / 2 plus movey, the top of a tile-high box before the sprite is lifted.
                theirY = ((MonList(MonsterNo).Y - GameVars.ScrTopY - (MonList(MonsterNo).X - GameVars.ScrLhsX)) - 1) * (Diablo.hei / 2) + movey
                Dim MonSpr As Bitmap
                ' Mon and Skell take their frame sizes from Mon1. Mon draws Mon1 images and Skell
                ' draws MonU images, and every other type goes to the Mon2 branch further down.
                If MonList(MonsterNo).MonType = Mon_Type.Mon Or MonList(MonsterNo).MonType = Mon_Type.Skell Then 'If fullset
                    ' Walking and Looking share the walk frames. Attacking, Hit and Dying each
                    ' have their own array, and any other action falls through to the recoloured
                    ' branch.
                    If MonList(MonsterNo).MonAction = Mon_Action.Walking Or MonList(MonsterNo).MonAction = Mon_Action.Looking Then
                        ' On level 7, a Mon or Skell monster that is walking or looking is not
                        ' drawn and adds nothing to the redraw bounds. Its other actions are still
                        ' drawn there.
                        If GameVars.LevelNo <> 7 Then
                            ' Lifts the sprite so its bottom edge lands on the bottom of the tile
                            ' box. A frame twice the tile height moves up one tile height, and a
                            ' frame exactly one tile high does not move.
                            theirY -= Mon1.MonWalk(TheirPicNo).Height - Diablo.hei
                            ' Clipping happens only at the bottom, against the main top map's
                            ' height. The top, left and right edges are passed through unchanged.
                            If theirY + Mon1.MonWalk(TheirPicNo).Height > Map.MainTop.Height Then 'If below main top map, clip
                                With rct
                                    .Width = Mon1.MonWalk(TheirPicNo).Width
                                    ' The height is cut by the amount the bottom overflows. With
                                    ' theirY = 500, a frame height of 120 and a map height of 560,
                                    ' the bottom is 620, the overflow is 60, and the rectangle
                                    ' height becomes 60.
                                    .Height = Mon1.MonWalk(TheirPicNo).Height - ((theirY + Mon1.MonWalk(TheirPicNo).Height) - Map.MainTop.Height)
                                    .X = 0
                                    .Y = 0
                                End With
                                ' The image drawn depends on the type, but the rectangle was
                                ' measured from Mon1. So a Skell's MonU frame with the same index
                                ' is drawn with Mon1's width and clipped height.
                                If MonList(MonsterNo).MonType = Mon_Type.Mon Then
                                    ' DrawOverlay receives the position divided by Diablo.ResType,
                                    ' while UpdateRedrawBounds below receives the undivided theirX
                                    ' and theirY.
                                    DrawOverlay(DrGr, rct, Mon1.MonWalk(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                                Else
                                    DrawOverlay(DrGr, rct, MonU.MonWalk(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                                End If
                                ' The redraw area gets the same clipped height as the drawn
                                ' rectangle, so the invalidated region matches the painted one.
                                UpdateRedrawBounds(theirX, theirY, Mon1.MonWalk(TheirPicNo).Width, Mon1.MonWalk(TheirPicNo).Height - ((theirY + Mon1.MonWalk(TheirPicNo).Height) - Map.MainTop.Height))
                            Else
                                With rct
                                    .Width = Mon1.MonWalk(TheirPicNo).Width
                                    .Height = Mon1.MonWalk(TheirPicNo).Height
                                    .X = 0
                                    .Y = 0
                                End With
                                If MonList(MonsterNo).MonType = Mon_Type.Mon Then
                                    DrawOverlay(DrGr, rct, Mon1.MonWalk(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                                Else
                                    DrawOverlay(DrGr, rct, MonU.MonWalk(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                                End If
                                ' When no clipping is needed, the full Mon1 walk frame size is
                                ' reported.
                                UpdateRedrawBounds(theirX, theirY, Mon1.MonWalk(TheirPicNo).Width, Mon1.MonWalk(TheirPicNo).Height)
                            End If
                        End If
                    ElseIf MonList(MonsterNo).MonAction = Mon_Action.Attacking Then
                        ' The lift comes from the attack frame's own height, so attack frames of a
                        ' different height still stand on the same tile line as walk frames.
                        theirY -= Mon1.MonAttack(TheirPicNo).Height - Diablo.hei
                        If theirY + Mon1.MonAttack(TheirPicNo).Height > Map.MainTop.Height Then 'If below main top map, clip
                            With rct
                                .Width = Mon1.MonAttack(TheirPicNo).Width
                                .Height = Mon1.MonAttack(TheirPicNo).Height - ((theirY + Mon1.MonAttack(TheirPicNo).Height) - Map.MainTop.Height)
                                .X = 0
                                .Y = 0
                            End With
                            ' Same type split as in the walk branch: Mon draws Mon1 and Skell
                            ' draws MonU, both sized from Mon1.
                            If MonList(MonsterNo).MonType = Mon_Type.Mon Then
                                DrawOverlay(DrGr, rct, Mon1.MonAttack(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonAttack(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon1.MonAttack(TheirPicNo).Width, Mon1.MonAttack(TheirPicNo).Height - ((theirY + Mon1.MonAttack(TheirPicNo).Height) - Map.MainTop.Height))
                        Else
                            With rct
                                .Width = Mon1.MonAttack(TheirPicNo).Width
                                .Height = Mon1.MonAttack(TheirPicNo).Height
                                .X = 0
                                .Y = 0
                            End With
                            If MonList(MonsterNo).MonType = Mon_Type.Mon Then
                                DrawOverlay(DrGr, rct, Mon1.MonAttack(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonAttack(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon1.MonAttack(TheirPicNo).Width, Mon1.MonAttack(TheirPicNo).Height)
                        End If
                    ElseIf MonList(MonsterNo).MonAction = Mon_Action.Hit Then
                        ' Hit frames follow the same lift, clip, draw and bounds steps as walking.
                        ' Unlike walking, this branch and the ones after it are not skipped on
                        ' level 7.
                        theirY -= Mon1.MonHit(TheirPicNo).Height - Diablo.hei
                        If theirY + Mon1.MonHit(TheirPicNo).Height > Map.MainTop.Height Then 'If below main top map, clip
                            With rct
                                .Width = Mon1.MonHit(TheirPicNo).Width
                                .Height = Mon1.MonHit(TheirPicNo).Height - ((theirY + Mon1.MonHit(TheirPicNo).Height) - Map.MainTop.Height)
                                .X = 0
                                .Y = 0
                            End With
                            ' As above, the image follows the type while the rectangle and bounds
                            ' come from Mon1's hit frame.
                            If MonList(MonsterNo).MonType = Mon_Type.Mon Then
                                DrawOverlay(DrGr, rct, Mon1.MonHit(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonHit(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon1.MonHit(TheirPicNo).Width, Mon1.MonHit(TheirPicNo).Height - ((theirY + Mon1.MonHit(TheirPicNo).Height) - Map.MainTop.Height))
                        Else
                            With rct
                                .Width = Mon1.MonHit(TheirPicNo).Width
                                .Height = Mon1.MonHit(TheirPicNo).Height
                                .X = 0
                                .Y = 0
                            End With
                            If MonList(MonsterNo).MonType = Mon_Type.Mon Then
                                DrawOverlay(DrGr, rct, Mon1.MonHit(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonHit(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon1.MonHit(TheirPicNo).Width, Mon1.MonHit(TheirPicNo).Height)
                        End If
                    ElseIf MonList(MonsterNo).MonAction = Mon_Action.Dying Then
                        ' Unlike the Mon2 dying branch, this branch does not wrap the frame number
                        ' against the death array. The index from GetMonPic is used on
                        ' Mon1.MonDeath as it stands.
                        theirY -= Mon1.MonDeath(TheirPicNo).Height - Diablo.hei
                        If theirY + Mon1.MonDeath(TheirPicNo).Height > Map.MainTop.Height Then 'If below main top map, clip
                            With rct
                                .Width = Mon1.MonDeath(TheirPicNo).Width
                                .Height = Mon1.MonDeath(TheirPicNo).Height - ((theirY + Mon1.MonDeath(TheirPicNo).Height) - Map.MainTop.Height)
                                .X = 0
                                .Y = 0
                            End With
                            ' Mon draws Mon1 death frames and Skell draws MonU death frames; both
                            ' are lifted and clipped by Mon1's size.
                            If MonList(MonsterNo).MonType = Mon_Type.Mon Then
                                DrawOverlay(DrGr, rct, Mon1.MonDeath(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonDeath(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon1.MonDeath(TheirPicNo).Width, Mon1.MonDeath(TheirPicNo).Height - ((theirY + Mon1.MonDeath(TheirPicNo).Height) - Map.MainTop.Height))
                        Else
                            With rct
                                .Width = Mon1.MonDeath(TheirPicNo).Width
                                .Height = Mon1.MonDeath(TheirPicNo).Height
                                .X = 0
                                .Y = 0
                            End With
                            If MonList(MonsterNo).MonType = Mon_Type.Mon Then
                                DrawOverlay(DrGr, rct, Mon1.MonDeath(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonDeath(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon1.MonDeath(TheirPicNo).Width, Mon1.MonDeath(TheirPicNo).Height)
                        End If
                    Else
                        ' A frame number at or past the death array's count is reset to 0, and the
                        ' resulting index is then used on the walk arrays.
                        If TheirPicNo >= Mon1.MonDeath.Count Then
                            TheirPicNo = 0
                        End If
                        'Other
                        If MonList(MonsterNo).MonType = PDiablo.Monster_Enum.Mon_Type.Mon Then
                            ' Clone hands over a fresh bitmap, so the recolouring by
                            ' UpdateMonsterColour (with 0 and -90) does not touch the cached walk
                            ' frame that other monsters of this set also draw from.
                            MonSpr = UpdateMonsterColour(Mon1.MonWalk(TheirPicNo).Clone, 0, -90)
                        Else
                            MonSpr = UpdateMonsterColour(MonU.MonWalk(TheirPicNo).Clone, 0, -90)
                        End If
                        ' Lift and clip use Mon1's walk frame size even when the picture came from
                        ' MonU.
                        theirY -= Mon1.MonWalk(TheirPicNo).Height - Diablo.hei
                        If theirY + Mon1.MonWalk(TheirPicNo).Height > Map.MainTop.Height Then 'If below main top map, clip
                            With rct
                                .Width = Mon1.MonWalk(TheirPicNo).Width
                                .Height = Mon1.MonWalk(TheirPicNo).Height - ((theirY + Mon1.MonWalk(TheirPicNo).Height) - Map.MainTop.Height)
                                .X = 0
                                .Y = 0
                            End With
                            ' The recoloured bitmap is drawn in place of a stored frame; the type
                            ' split was already made when MonSpr was built.
                            DrawOverlay(DrGr, rct, MonSpr, theirX / Diablo.ResType, theirY / Diablo.ResType)
                            UpdateRedrawBounds(theirX, theirY, Mon1.MonWalk(TheirPicNo).Width, Mon1.MonWalk(TheirPicNo).Height - ((theirY + Mon1.MonWalk(TheirPicNo).Height) - Map.MainTop.Height))
                        Else
                            With rct
                                .Width = Mon1.MonWalk(TheirPicNo).Width
                                .Height = Mon1.MonWalk(TheirPicNo).Height
                                .X = 0
                                .Y = 0
                            End With
                            DrawOverlay(DrGr, rct, MonSpr, theirX / Diablo.ResType, theirY / Diablo.ResType)
                            UpdateRedrawBounds(theirX, theirY, Mon1.MonWalk(TheirPicNo).Width, Mon1.MonWalk(TheirPicNo).Height)
                        End If
                        ' MonSpr is built anew for each monster on every call and is disposed
                        ' right after drawing, so it must not be kept past this point.
                        MonSpr.Dispose()
                    End If
                Else
                    ' This branch covers every type other than Mon and Skell. In most actions
                    ' Unique draws Mon2 images and other types draw MonU images, with sizes always
                    ' taken from Mon2.
                    If MonList(MonsterNo).MonAction = Mon_Action.Walking Or MonList(MonsterNo).MonAction = Mon_Action.Looking Then
                        ' There is no level 7 test here, so these monsters are drawn walking and
                        ' looking on every level.
                        theirY -= Mon2.MonWalk(TheirPicNo).Height - Diablo.hei
                        If theirY + Mon2.MonWalk(TheirPicNo).Height > Map.MainTop.Height Then 'If below main top map, clip
                            With rct
                                .Width = Mon2.MonWalk(TheirPicNo).Width
                                .Height = Mon2.MonWalk(TheirPicNo).Height - ((theirY + Mon2.MonWalk(TheirPicNo).Height) - Map.MainTop.Height)
                                .X = 0
                                .Y = 0
                            End With
                            ' In the clipped walk case, Unique draws Mon2 and any other type draws
                            ' MonU.
                            If MonList(MonsterNo).MonType = Mon_Type.Unique Then
                                DrawOverlay(DrGr, rct, Mon2.MonWalk(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonWalk(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon2.MonWalk(TheirPicNo).Width, Mon2.MonWalk(TheirPicNo).Height - ((theirY + Mon2.MonWalk(TheirPicNo).Height) - Map.MainTop.Height))
                        Else
                            With rct
                                .Width = Mon2.MonWalk(TheirPicNo).Width
                                .Height = Mon2.MonWalk(TheirPicNo).Height
                                .X = 0
                                .Y = 0
                            End With
                            ' The unclipped walk case tests Skell2 instead: Skell2 draws MonU, and
                            ' every other type, Unique included, draws Mon2.
                            If MonList(MonsterNo).MonType = Mon_Type.Skell2 Then
                                DrawOverlay(DrGr, rct, MonU.MonWalk(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, Mon2.MonWalk(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon2.MonWalk(TheirPicNo).Width, Mon2.MonWalk(TheirPicNo).Height)
                        End If
                    ElseIf MonList(MonsterNo).MonAction = Mon_Action.Attacking Then
                        ' Attack frames come from Mon2, lifted by their own height and clipped the
                        ' same way as walking.
                        theirY -= Mon2.MonAttack(TheirPicNo).Height - Diablo.hei
                        If theirY + Mon2.MonAttack(TheirPicNo).Height > Map.MainTop.Height Then 'If below main top map, clip
                            With rct
                                .Width = Mon2.MonAttack(TheirPicNo).Width
                                .Height = Mon2.MonAttack(TheirPicNo).Height - ((theirY + Mon2.MonAttack(TheirPicNo).Height) - Map.MainTop.Height)
                                .X = 0
                                .Y = 0
                            End With
                            ' Unique draws Mon2 attack frames; all other types in this branch draw
                            ' MonU, with Mon2 sizes.
                            If MonList(MonsterNo).MonType = Mon_Type.Unique Then
                                DrawOverlay(DrGr, rct, Mon2.MonAttack(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonAttack(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon2.MonAttack(TheirPicNo).Width, Mon2.MonAttack(TheirPicNo).Height - ((theirY + Mon2.MonAttack(TheirPicNo).Height) - Map.MainTop.Height))
                        Else
                            With rct
                                .Width = Mon2.MonAttack(TheirPicNo).Width
                                .Height = Mon2.MonAttack(TheirPicNo).Height
                                .X = 0
                                .Y = 0
                            End With
                            If MonList(MonsterNo).MonType = Mon_Type.Unique Then
                                DrawOverlay(DrGr, rct, Mon2.MonAttack(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonAttack(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon2.MonAttack(TheirPicNo).Width, Mon2.MonAttack(TheirPicNo).Height)
                        End If
                    ElseIf MonList(MonsterNo).MonAction = Mon_Action.Hit Then
                        ' Mon2 hit frames follow the same lift, clip, draw and bounds steps as the
                        ' attack frames above.
                        theirY -= Mon2.MonHit(TheirPicNo).Height - Diablo.hei
                        If theirY + Mon2.MonHit(TheirPicNo).Height > Map.MainTop.Height Then 'If below main top map, clip
                            With rct
                                .Width = Mon2.MonHit(TheirPicNo).Width
                                .Height = Mon2.MonHit(TheirPicNo).Height - ((theirY + Mon2.MonHit(TheirPicNo).Height) - Map.MainTop.Height)
                                .X = 0
                                .Y = 0
                            End With
                            If MonList(MonsterNo).MonType = Mon_Type.Unique Then
                                DrawOverlay(DrGr, rct, Mon2.MonHit(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonHit(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon2.MonHit(TheirPicNo).Width, Mon2.MonHit(TheirPicNo).Height - ((theirY + Mon2.MonHit(TheirPicNo).Height) - Map.MainTop.Height))
                        Else
                            With rct
                                .Width = Mon2.MonHit(TheirPicNo).Width
                                .Height = Mon2.MonHit(TheirPicNo).Height
                                .X = 0
                                .Y = 0
                            End With
                            If MonList(MonsterNo).MonType = Mon_Type.Unique Then
                                DrawOverlay(DrGr, rct, Mon2.MonHit(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonHit(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon2.MonHit(TheirPicNo).Width, Mon2.MonHit(TheirPicNo).Height)
                        End If
                    ElseIf MonList(MonsterNo).MonAction = Mon_Action.Dying Then
                        ' A frame number at or past the Mon2 death array's count restarts at 0,
                        ' which keeps the index within that array.
                        If TheirPicNo >= Mon2.MonDeath.Count Then
                            TheirPicNo = 0
                        End If
                        ' The lift uses the death frame's height, so a dying monster stays on its
                        ' tile even when its death frame is taller or shorter than its walk frame.
                        theirY -= Mon2.MonDeath(TheirPicNo).Height - Diablo.hei
                        If theirY + Mon2.MonDeath(TheirPicNo).Height > Map.MainTop.Height Then 'If below main top map, clip
                            With rct
                                .Width = Mon2.MonDeath(TheirPicNo).Width
                                .Height = Mon2.MonDeath(TheirPicNo).Height - ((theirY + Mon2.MonDeath(TheirPicNo).Height) - Map.MainTop.Height)
                                .X = 0
                                .Y = 0
                            End With
                            If MonList(MonsterNo).MonType = Mon_Type.Unique Then
                                DrawOverlay(DrGr, rct, Mon2.MonDeath(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonDeath(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon2.MonDeath(TheirPicNo).Width, Mon2.MonDeath(TheirPicNo).Height - ((theirY + Mon2.MonDeath(TheirPicNo).Height) - Map.MainTop.Height))
                        Else
                            With rct
                                .Width = Mon2.MonDeath(TheirPicNo).Width
                                .Height = Mon2.MonDeath(TheirPicNo).Height
                                .X = 0
                                .Y = 0
                            End With
                            If MonList(MonsterNo).MonType = Mon_Type.Unique Then
                                DrawOverlay(DrGr, rct, Mon2.MonDeath(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            Else
                                DrawOverlay(DrGr, rct, MonU.MonDeath(TheirPicNo), theirX / Diablo.ResType, theirY / Diablo.ResType)
                            End If
                            UpdateRedrawBounds(theirX, theirY, Mon2.MonDeath(TheirPicNo).Width, Mon2.MonDeath(TheirPicNo).Height)
                        End If
                    Else
                        'Other
                        If TheirPicNo >= Mon2.MonDeath.Count Then
                            TheirPicNo = 0
                        End If
                        ' Recolours a clone of a walk frame, taken from Mon2 for Unique and from
                        ' MonU otherwise. The wrap above uses the Mon2 death array's count as its
                        ' limit.
                        If MonList(MonsterNo).MonType = Mon_Type.Unique Then
                            MonSpr = UpdateMonsterColour(Mon2.MonWalk(TheirPicNo).Clone, 0, -90)
                        Else
                            MonSpr = UpdateMonsterColour(MonU.MonWalk(TheirPicNo).Clone, 0, -90)
                        End If
                        ' Lift and clip are measured from Mon2's walk frame, whichever set
                        ' supplied the image.
                        theirY -= Mon2.MonWalk(TheirPicNo).Height - Diablo.hei
                        If theirY + Mon2.MonWalk(TheirPicNo).Height > Map.MainTop.Height Then 'If below main top map, clip
                            With rct
                                .Width = Mon2.MonWalk(TheirPicNo).Width
                                .Height = Mon2.MonWalk(TheirPicNo).Height - ((theirY + Mon2.MonWalk(TheirPicNo).Height) - Map.MainTop.Height)
                                .X = 0
                                .Y = 0
                            End With
                            DrawOverlay(DrGr, rct, MonSpr, theirX / Diablo.ResType, theirY / Diablo.ResType)
                            UpdateRedrawBounds(theirX, theirY, Mon2.MonWalk(TheirPicNo).Width, Mon2.MonWalk(TheirPicNo).Height - ((theirY + Mon2.MonWalk(TheirPicNo).Height) - Map.MainTop.Height))
                        Else
                            With rct
                                .Width = Mon2.MonWalk(TheirPicNo).Width
                                .Height = Mon2.MonWalk(TheirPicNo).Height
                                .X = 0
                                .Y = 0
                            End With
                            DrawOverlay(DrGr, rct, MonSpr, theirX / Diablo.ResType, theirY / Diablo.ResType)
                            ' When no clipping is needed, the full Mon2 walk frame size is
                            ' reported for redraw.
                            UpdateRedrawBounds(theirX, theirY, Mon2.MonWalk(TheirPicNo).Width, Mon2.MonWalk(TheirPicNo).Height)
                        End If
                        ' Releases the per-monster recoloured bitmap as in the Mon1 branch, before
                        ' the loop moves to the next entry.
                        MonSpr.Dispose()
                    End If
                End If
            End If
        Next
    End Sub
End Module
End Namespace
