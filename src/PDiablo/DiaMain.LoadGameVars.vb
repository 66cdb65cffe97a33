' Loads saved game state from the text file GV.dia under Diablo.MainLoc into the shared GameVars
' fields. Each line is read as one comma-separated record, split by a running pair of positions,
' startpos and commapos. Records may end early. If a record ends after the Butcher field, after
' TPortalLvl or after Map15No, the later fields are filled with defaults, or QuestGen is called
' instead of reading them. When a map-number field is missing or zero, its map file is copied out
' of the Save folder, CreateMapMonsterList builds its monster list, and the resulting Mon file is
' copied back into Save.
Imports System, System.Collections, Microsoft.VisualBasic, Microsoft.VisualBasic.ControlChars
Namespace PDiablo
Partial Public Module DiaMain

    ''' <summary>
    ''' Every field is assigned as a string and converted implicitly to the type of the GameVars
    ''' field. A non-numeric value in a numeric field therefore raises a conversion error partway
    ''' through the record.
    ''' </summary>
    Public Sub LoadGameVars()
        ' The reader is created before the Try, so if GV.dia cannot be opened the exception leaves
        ' at once and there is no reader for the Finally to close.
        Dim InReader As New System.IO.StreamReader(Diablo.MainLoc + "GV.dia")
        Try
        Dim GVStr As String
        ' Positions are Int16, so a record longer than 32,767 characters would overflow them.
        Dim startpos, commapos As Int16
        ' Each record overwrites the same GameVars fields, so with several lines the last one
        ' wins. An empty file leaves GameVars untouched.
        Do While Not InReader.EndOfStream
            GVStr = InReader.ReadLine()
            startpos = 0
            ' commapos is the 1-based InStr position of the next comma, and startpos is the
            ' 0-based index of the field's first character. For "3,10,", InStr gives 2, and
            ' Substring(0, 2-0-1) yields "3". startpos then becomes 2, the next comma is at 5, and
            ' Substring(2, 5-2-1) yields "10".
            commapos = InStr(startpos + 1, GVStr, ",")
            ' If a comma is missing here, InStr returns 0 and the negative length makes Substring
            ' throw. The Finally still closes the reader.
            GameVars.LevelNo = GVStr.Substring(startpos, commapos - startpos - 1)
            ' Setting startpos to the 1-based comma position lands it on the 0-based index just
            ' past that comma.
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.ScrLhsX = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.ScrTopY = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.CharX = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.CharY = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.DestX = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.DestY = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.RangedX = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.RangedY = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Facing = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map1No = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map2No = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map3No = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map4No = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map5No = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map6No = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map7No = GVStr.Substring(startpos, commapos - startpos - 1)
            ' A zero in slots 7 to 12 means the record carries no map number for that slot. A
            ' fixed number is filled in: 13, 14, 21, 22, 23 and 24 for slots 7 to 12.
            If GameVars.Map7No = 0 Then
                Dim tlvl As Byte
                ' LevelNo is held in tlvl and restored after CreateMapMonsterList. The level read
                ' from the file is what stays in GameVars.
                tlvl = GameVars.LevelNo
                GameVars.Map7No = 13
                ' The saved map is copied out of Save, overwriting any working copy, before the
                ' monster list is generated. The generated Mon file is then copied back into Save.
                System.IO.File.Copy(Diablo.MainLoc + "Save\Map13.dia", Diablo.MainLoc + "Map13.dia", True)
                CreateMapMonsterList(7)
                System.IO.File.Copy(Diablo.MainLoc + "Mon13.dia", Diablo.MainLoc + "Save\Mon13.dia", True)
                GameVars.LevelNo = tlvl
            End If
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map8No = GVStr.Substring(startpos, commapos - startpos - 1)
            If GameVars.Map8No = 0 Then
                Dim tlvl As Byte
                tlvl = GameVars.LevelNo
                GameVars.Map8No = 14
                System.IO.File.Copy(Diablo.MainLoc + "Save\Map14.dia", Diablo.MainLoc + "Map14.dia", True)
                CreateMapMonsterList(8)
                System.IO.File.Copy(Diablo.MainLoc + "Mon14.dia", Diablo.MainLoc + "Save\Mon14.dia", True)
                GameVars.LevelNo = tlvl
            End If
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map9No = GVStr.Substring(startpos, commapos - startpos - 1)
            If GameVars.Map9No = 0 Then
                Dim tlvl As Byte
                tlvl = GameVars.LevelNo
                GameVars.Map9No = 21
                System.IO.File.Copy(Diablo.MainLoc + "Save\Map21.dia", Diablo.MainLoc + "Map21.dia", True)
                CreateMapMonsterList(9)
                System.IO.File.Copy(Diablo.MainLoc + "Mon21.dia", Diablo.MainLoc + "Save\Mon21.dia", True)
                GameVars.LevelNo = tlvl
            End If
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map10No = GVStr.Substring(startpos, commapos - startpos - 1)
            If GameVars.Map10No = 0 Then
                Dim tlvl As Byte
                tlvl = GameVars.LevelNo
                GameVars.Map10No = 22
                System.IO.File.Copy(Diablo.MainLoc + "Save\Map22.dia", Diablo.MainLoc + "Map22.dia", True)
                CreateMapMonsterList(10)
                System.IO.File.Copy(Diablo.MainLoc + "Mon22.dia", Diablo.MainLoc + "Save\Mon22.dia", True)
                GameVars.LevelNo = tlvl
            End If
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map11No = GVStr.Substring(startpos, commapos - startpos - 1)
            If GameVars.Map11No = 0 Then
                Dim tlvl As Byte
                tlvl = GameVars.LevelNo
                GameVars.Map11No = 23
                System.IO.File.Copy(Diablo.MainLoc + "Save\Map23.dia", Diablo.MainLoc + "Map23.dia", True)
                CreateMapMonsterList(11)
                System.IO.File.Copy(Diablo.MainLoc + "Mon23.dia", Diablo.MainLoc + "Save\Mon23.dia", True)
                GameVars.LevelNo = tlvl
            End If
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map12No = GVStr.Substring(startpos, commapos - startpos - 1)
            If GameVars.Map12No = 0 Then
                Dim tlvl As Byte
                tlvl = GameVars.LevelNo
                GameVars.Map12No = 24
                System.IO.File.Copy(Diablo.MainLoc + "Save\Map24.dia", Diablo.MainLoc + "Map24.dia", True)
                CreateMapMonsterList(12)
                System.IO.File.Copy(Diablo.MainLoc + "Mon24.dia", Diablo.MainLoc + "Save\Mon24.dia", True)
                GameVars.LevelNo = tlvl
            End If
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.BeenChurch = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.BeenCatacomb = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.BeenCaves = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.BeenHell = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            ' No further comma means the record ends with the Butcher field. This shorter layout
            ' has no teleport-portal fields.
            If InStr(startpos + 1, GVStr, ",") = 0 Then
                commapos = Len(GVStr)
                ' Butcher may be stored as True or False, which map to 1 and 0, or as a number,
                ' which is used as is.
                If GVStr.Substring(startpos, commapos - startpos) = "True" Then
                    GameVars.ButcherQuest = 1
                ElseIf GVStr.Substring(startpos, commapos - startpos) = "False" Then
                    GameVars.ButcherQuest = 0
                Else
                    GameVars.ButcherQuest = GVStr.Substring(startpos, commapos - startpos)
                End If
                ' Portal values are zeroed so nothing from an earlier record survives in the short
                ' layout.
                GameVars.TPortalX = 0
                GameVars.TPortalY = 0
                GameVars.TPortalLvl = 0
            Else
                ' In the longer layout the Butcher field is followed by TPortalX and TPortalY.
                commapos = InStr(startpos + 1, GVStr, ",")
                If GVStr.Substring(startpos, commapos - startpos - 1) = "True" Then
                    GameVars.ButcherQuest = 1
                ElseIf GVStr.Substring(startpos, commapos - startpos - 1) = "False" Then
                    GameVars.ButcherQuest = 0
                Else
                    GameVars.ButcherQuest = GVStr.Substring(startpos, commapos - startpos - 1)
                End If
                startpos = commapos
                commapos = InStr(startpos + 1, GVStr, ",")
                GameVars.TPortalX = GVStr.Substring(startpos, commapos - startpos - 1)
                startpos = commapos
                commapos = InStr(startpos + 1, GVStr, ",")
                GameVars.TPortalY = GVStr.Substring(startpos, commapos - startpos - 1)
            End If
            ' In the short branch commapos was set to Len(GVStr), so startpos now sits at the end
            ' of the line. InStr then finds no comma and the next branch is taken.
            startpos = commapos
            If InStr(startpos + 1, GVStr, ",") = 0 Then
                commapos = Len(GVStr)
                ' The guard matters only when startpos is already at the end of the line. In that
                ' case TPortalLvl keeps the 0 set earlier; otherwise it takes the remaining text.
                If startpos < commapos Then GameVars.TPortalLvl = GVStr.Substring(startpos, commapos - startpos)
                Dim tlvl As Byte
                tlvl = GameVars.LevelNo
                ' A record without map slots 13 to 16 gets maps 31 to 34. Each goes through the
                ' same copy, generate and copy-back sequence as the earlier slots.
                GameVars.Map13No = 31
                System.IO.File.Copy(Diablo.MainLoc + "Save\Map31.dia", Diablo.MainLoc + "Map31.dia", True)
                CreateMapMonsterList(13)
                System.IO.File.Copy(Diablo.MainLoc + "Mon31.dia", Diablo.MainLoc + "Save\Mon31.dia", True)
                GameVars.Map14No = 32
                System.IO.File.Copy(Diablo.MainLoc + "Save\Map32.dia", Diablo.MainLoc + "Map32.dia", True)
                CreateMapMonsterList(14)
                System.IO.File.Copy(Diablo.MainLoc + "Mon32.dia", Diablo.MainLoc + "Save\Mon32.dia", True)
                GameVars.Map15No = 33
                System.IO.File.Copy(Diablo.MainLoc + "Save\Map33.dia", Diablo.MainLoc + "Map33.dia", True)
                CreateMapMonsterList(15)
                System.IO.File.Copy(Diablo.MainLoc + "Mon33.dia", Diablo.MainLoc + "Save\Mon33.dia", True)
                GameVars.Map16No = 34
                System.IO.File.Copy(Diablo.MainLoc + "Save\Map34.dia", Diablo.MainLoc + "Map34.dia", True)
                CreateMapMonsterList(16)
                System.IO.File.Copy(Diablo.MainLoc + "Mon34.dia", Diablo.MainLoc + "Save\Mon34.dia", True)
                GameVars.LevelNo = tlvl
                ' Quest fields are absent in this layout, so QuestGen is called. The jump to
                ' EndQuests then skips all remaining parsing for this record.
                QuestGen()
                GoTo EndQuests
            End If
            ' More fields follow, so TPortalLvl is read up to the next comma, followed by map
            ' slots 13 to 15.
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.TPortalLvl = GVStr.Substring(startpos, commapos - startpos)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map13No = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map14No = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map15No = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            ' A record that ends at Map16No takes the final field to end of line, then calls
            ' QuestGen and skips the quest fields, as the earlier short layout does.
            If InStr(startpos + 1, GVStr, ",") = 0 Then
                commapos = Len(GVStr)
                GameVars.Map16No = GVStr.Substring(startpos, commapos - startpos)
                QuestGen()
                GoTo EndQuests
            End If
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.Map16No = GVStr.Substring(startpos, commapos - startpos - 1)
            ' From here on, the full layout stores each quest state in a fixed order, Gharbad
            ' first.
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.GharbadQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.OgdenQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.LeoricQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.WaterQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.RockQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.ValorQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.BlindQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.ZharQuest = GVStr.Substring(startpos, commapos - startpos - 1)

            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.MushroomQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.AnvilQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.WarlordQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.LachdananQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.BoneQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            commapos = InStr(startpos + 1, GVStr, ",")
            GameVars.LazarusQuest = GVStr.Substring(startpos, commapos - startpos - 1)
            startpos = commapos
            ' DiabloQuest is the last field and has no trailing comma. It runs from startpos to
            ' the end of the line.
            commapos = Len(GVStr)
            GameVars.DiabloQuest = GVStr.Substring(startpos, commapos - startpos)
' Both early exits jump here, so the loop continues with the next record.
EndQuests:
        Loop
        Finally
            ' Closing happens on success and on any exception thrown while parsing, after the
            ' reader was opened.
            InReader.Close()
        End Try
    End Sub

End Module
End Namespace
