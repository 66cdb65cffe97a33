' Handles clicks inside the townsfolk conversation panel and converts screen pixels to isometric
' map cells. TalkClick is a state machine driven by the shared PerTalk (who is speaking, -1 for
' none) and TalkAction (which panel is open). It either changes TalkAction, starts a purchase
' through BuyItem, or sets TalkString. LoadTalkString then reads that line of dialogue from disk
' and wraps it into TalkStrArr. ClickCell finds the half-tile rectangle under a point and which
' side of its diagonal was hit, and GetClickCell turns that into cell coordinates. GetPixelCellLoc
' maps a cell back to pixels.
Imports System.IO

Namespace PDiablo
Partial Public Module DiaMain

    ''' <summary>
    ''' Every band test below uses strict inequalities on unscaled units multiplied by ResType, so a
    ''' click exactly on a band edge hits nothing. For example, with ResType 2 and y 130, neither
    ''' 110&lt;y&lt;130 nor 130&lt;y&lt;150 holds.
    ''' </summary>
    Public Sub TalkClick(ByVal x As Integer, ByVal y As Integer)
        ' Only clicks in the text column, 84 to 237 scaled units across, are handled; anything
        ' else is ignored.
        If x > 84 * Diablo.ResType And x < 237 * Diablo.ResType Then
            ' TalkAction 0 is the speaker's main menu. Its rows are 10-unit bands starting at 55,
            ' and their meaning depends on PerTalk.
            If TalkAction = 0 Then
                ' The 120 to 131 band on the main menu ends the conversation and redraws the main
                ' view.
                If y > 120 * Diablo.ResType And y < 131 * Diablo.ResType Then
                    PerTalk = -1
                    TalkAction = 0
                    DrawMain(1)
                ElseIf y > (55) * Diablo.ResType And y < (65) * Diablo.ResType Then
                    TalkAction = 6
                ElseIf y > (65) * Diablo.ResType And y < (75) * Diablo.ResType Then
                    ' Second row: speakers 2, 4, 6 and 7 open their shop lists as TalkAction 2, 4,
                    ' 1 and 5. Speaker 3 identifies items instead of opening a panel.
                    Select Case PerTalk
                        Case 2
                            ' Buys
                            TalkAction = 2
                        ' AndAlso means RemInvGold runs only after CalcGold confirms 100 gold, so
                        ' nothing is taken when the player is short.
                        Case 3
                            ' Cain identifies items only when the gold covers his fee.
                            If CalcGold() >= 100 AndAlso RemInvGold(100) = True Then
                                ' Identify Items
                                SoundPlay("Misc\cast9.wav")
                                ' InvCells is 10 rows by 4 columns of ItemList indices, with 0
                                ' meaning an empty cell.
                                For col As Byte = 0 To 3
                                    For row As Byte = 0 To 9
                                        If CharVar.InvCells(row, col) > 0 Then
                                            ItemList(CharVar.InvCells(row, col)).Identified = True
                                        End If
                                    Next
                                Next
                                ' Equipped slots are not in InvCells, so each is marked
                                ' separately.
                                ItemList(CharVar.ItBody).Identified = True
                                ItemList(CharVar.ItHand1).Identified = True
                                ItemList(CharVar.ItHand2).Identified = True
                                ItemList(CharVar.ItHead).Identified = True
                                ItemList(CharVar.ItNeck).Identified = True
                                ItemList(CharVar.ItRing1).Identified = True
                                ItemList(CharVar.ItRing2).Identified = True
                            End If
                        Case 4
                            'healer - pbuys
                            TalkAction = 4
                        Case 6
                            ' Buys
                            TalkAction = 1
                        ' Wirt's list (TalkAction 5) opens only after 50 gold is paid; the paging
                        ' code treats it as a single item.
                        Case 7
                            'wirt Buys
                            If CalcGold() >= 50 AndAlso RemInvGold(50) = True Then
                                TalkAction = 5
                            End If
                        Case 5
                            'farnham
                    End Select
                ElseIf y > (75) * Diablo.ResType And y < (85) * Diablo.ResType Then
                    Select Case PerTalk
                        Case 2
                            ' griswold's premium items
                            TalkAction = 3
                        Case 3
                            'cain options
                        Case 4
                            'healer - options
                        Case 5
                            'farnham
                        Case 6
                            'adria options
                        Case 7
                            'wirt options
                    End Select
                ElseIf y > (85) * Diablo.ResType And y < (95) * Diablo.ResType Then
                    ' Griswold and Adria close the conversation, raise SellItem and pass a fixed
                    ' synthetic point to LowerClick. Repair below follows the same pattern with
                    ' RepairItem.
                    Select Case PerTalk
                        Case 2
                            PerTalk = -1
                            TalkAction = 0
                            SellItem = True
                            ' The y value adds MainTop.Height, so the point sits just below the
                            ' top bar whatever its height.
                            LowerClick(280 * Diablo.ResType, (5) * Diablo.ResType + MainTop.Height)
                        Case 3
                            'cain
                        Case 4
                            'healer
                        Case 5
                            'farnham
                        Case 6
                            PerTalk = -1
                            TalkAction = 0
                            SellItem = True
                            LowerClick(280 * Diablo.ResType, (5) * Diablo.ResType + MainTop.Height)
                        Case 7
                            'wirt
                    End Select
                ElseIf y > (95) * Diablo.ResType And y < (105) * Diablo.ResType Then
                    Select Case PerTalk
                        Case 2
                            PerTalk = -1
                            TalkAction = 0
                            RepairItem = True
                            LowerClick(280 * Diablo.ResType, (5) * Diablo.ResType + MainTop.Height)
                        Case 3
                            'cain
                        Case 4
                            'healer
                        Case 5
                            'farnham
                        Case 6
                            'adria
                        Case 7
                            'wirt
                    End Select
                End If
            Else
                ' Any panel other than the main menu shares this back band.
                If y > (120) * Diablo.ResType And y < (131) * Diablo.ResType Then
                    ' Speakers 8 and above have no menu of their own, so back closes the
                    ' conversation. Townsfolk 0 to 7 return to their main menu with the string
                    ' reset. Paging starts again either way.
                    If PerTalk >= 8 Then
                        PerTalk = -1 ' exit
                    Else
                        TalkString = 0
                    End If
                    TalkCounter = 0
                    TalkAction = 0
                    DrawMain(1)
                ElseIf TalkAction <= 5 Then
                    ' In a shop list (TalkAction 1 to 5), the 110 to 120 band pages forward
                    ' through items five at a time, matching the five BuyItem rows below.
                    If y > (110) * Diablo.ResType And y < (120) * Diablo.ResType Then
                        ' totalarr is a Byte, so a list count above 255 would not fit.
                        Dim totalarr As Byte
                        Select Case TalkAction
                            Case 1
                                totalarr = AdriaIt.Count
                            Case 2
                                totalarr = GriswIt.Count
                            Case 3
                                totalarr = GriswPrIt.Count
                            Case 4
                                totalarr = PepinIt.Count
                            Case 5
                                totalarr = 1
                        End Select
                        ' Wraps to the first page once the current page holds the last item. For
                        ' example, with 12 items: counter 0 checks 5>12 and goes to 1, then 10>12
                        ' goes to 2, then 15>12 goes back to 0. Wirt's count of 1 always stays on
                        ' page 0.
                        If TalkCounter * 5 + 5 > totalarr Then
                            TalkCounter = 0
                        Else
                            TalkCounter = TalkCounter + 1
                        End If
                    ElseIf y > (55) * Diablo.ResType And y < (65) * Diablo.ResType Then
                        ' The row number is the position within the current page; BuyItem combines
                        ' it with TalkCounter.
                        BuyItem(0)
                    ElseIf y > (65) * Diablo.ResType And y < (75) * Diablo.ResType Then
                        BuyItem(1)
                    ElseIf y > (75) * Diablo.ResType And y < (85) * Diablo.ResType Then
                        BuyItem(2)
                    ElseIf y > (85) * Diablo.ResType And y < (95) * Diablo.ResType Then
                        BuyItem(3)
                    ElseIf y > (95) * Diablo.ResType And y < (105) * Diablo.ResType Then
                        BuyItem(4)
                    End If
                ElseIf TalkAction = 6 Then
                    ' In the talk submenu (TalkAction 6), the first row gives a line of gossip for
                    ' townsfolk 0 to 7. For speakers 8 and above, it advances their quest
                    ' dialogue.
                    If y > 55 * Diablo.ResType And y < 65 * Diablo.ResType Then
                        ' A new Random is made on each click. Next's upper bound is exclusive, so
                        ' 50 to 58 picks a line from 50 to 57.
                        Dim ra As New Random
                        Select Case PerTalk
                            Case 0
                                TalkString = ra.Next(50, 58)
                                SoundPlay("Town\Ogden\Goss" & TalkString & ".wav")
                            Case 1
                                TalkString = ra.Next(58, 66)
                                SoundPlay("Town\Gillian\Goss" & TalkString & ".wav")
                            Case 2
                                TalkString = ra.Next(21, 32)
                                SoundPlay("Town\Griswald\Goss" & TalkString & ".wav")
                            Case 3
                                TalkString = ra.Next(1, 10)
                                SoundPlay("Town\Cain\Goss" & TalkString & ".wav")
                            Case 4
                                TalkString = ra.Next(41, 50)
                                SoundPlay("Town\Pepin\Goss" & TalkString & ".wav")
                            Case 5
                                TalkString = ra.Next(66, 76)
                                SoundPlay("Town\Farnham\Goss" & TalkString & ".wav")
                            Case 6
                                TalkString = ra.Next(10, 21)
                                SoundPlay("Town\Adria\Goss" & TalkString & ".wav")
                            Case 7
                                TalkString = ra.Next(32, 41)
                                SoundPlay("Town\Wirt\Goss" & TalkString & ".wav")
                            Case 8
                                TalkString = 77
                                SoundPlay("Town\wound01.wav")
                            Case 9
                                ' Quest stages are held as small integers in GameVars. Each branch
                                ' plays a line and moves the stage on, and chains end by setting
                                ' 10.
                                If GameVars.WaterQuest = 1 Then
                                    TalkString = 86
                                    SoundPlay("Town\Pepin\Goss86.wav")
                                    GameVars.WaterQuest = 2
                                Else
                                    TalkString = 95
                                    GameVars.WaterQuest = 10
                                    ' The reward is appended by growing ItemList by one. The new
                                    ' index equals the old Length, so lst points to the fresh
                                    ' slot.
                                    Dim lst As Short = ItemList.Length
                                    ReDim Preserve ItemList(lst)
                                    ItemList(lst).ItType = "Ring of Truth"
                                    ItemList(lst).MagNo = DefaultMagicItem(lst)
                                    GetItUnique(lst, 1, "Ring of Truth")
                                    ItemList(lst).Identified = False
                                    AddTreasure(5, 21, lst)
                                    SoundPlay("Town\Pepin\Goss95.wav")
                                End If
                            Case 10
                                If GameVars.LeoricQuest = 1 Then
                                    TalkString = 96
                                    SoundPlay("Town\Ogden\Goss96.wav")
                                    GameVars.LeoricQuest = 2
                                ElseIf GameVars.LeoricQuest = 9 Then
                                    TalkString = 105
                                    SoundPlay("Town\Ogden\Goss105.wav")
                                    GameVars.LeoricQuest = 10
                                ElseIf GameVars.OgdenQuest = 1 And GameVars.BeenChurch = True Then
                                    TalkString = 110
                                    SoundPlay("Town\Ogden\Goss110.wav")
                                    GameVars.OgdenQuest = 2
                                ElseIf GameVars.OgdenQuest = 9 Then
                                    TalkString = 121
                                    GameVars.OgdenQuest = 10
                                    RemoveFromInvType("Ogden's Sign")
                                    Dim lst As Short = ItemList.Length
                                    ReDim Preserve ItemList(lst)
                                    ItemList(lst).ItType = "Harlequin Crest"
                                    ItemList(lst).MagNo = DefaultMagicItem(lst)
                                    GetItUnique(lst, 1, "Harlequin Crest")
                                    ItemList(lst).Identified = False
                                    AddTreasure(11, 18, lst)
                                    SoundPlay("Town\Ogden\Goss121.wav")
                                End If
                            Case 11
                                If GameVars.GharbadQuest = 1 Then
                                    TalkString = 106
                                    SoundPlay("Gharbad\garbud01.wav")
                                    GameVars.GharbadQuest = 2
                                ElseIf GameVars.GharbadQuest = 2 Then
                                    ' The item is generated and handed to AddTreasure before the
                                    ' line is shown, and only on the second visit.
                                    AddTreasure(18, 14, GenerateMonItem(7, True))
                                    TalkString = 107
                                    SoundPlay("Gharbad\garbud02.wav")
                                    GameVars.GharbadQuest = 3
                                ElseIf GameVars.GharbadQuest = 3 Then
                                    TalkString = 108
                                    SoundPlay("Gharbad\garbud03.wav")
                                    GameVars.GharbadQuest = 4
                                ElseIf GameVars.GharbadQuest = 4 Then
                                    TalkString = 109
                                    SoundPlay("Gharbad\garbud04.wav")
                                    GameVars.GharbadQuest = 10
                                End If
                            Case 12
                                ' Any stage below 3 gives the first line and jumps straight to
                                ' stage 3.
                                If GameVars.OgdenQuest < 3 Then
                                    TalkString = 118
                                    SoundPlay("Snotspill\snot01.wav")
                                    GameVars.OgdenQuest = 3
                                ElseIf (GameVars.OgdenQuest = 3 Or GameVars.OgdenQuest = 4) Then
                                    ' At stages 3 and 4 the line depends on whether the sign is
                                    ' carried. Only carrying it moves the stage to 8.
                                    If InInv("Ogden's Sign") = False Then
                                        TalkString = 119
                                        SoundPlay("Snotspill\snot02.wav")
                                    Else
                                        TalkString = 120
                                        SoundPlay("Snotspill\snot03.wav")
                                        GameVars.OgdenQuest = 8
                                    End If
                                End If
                            Case 13
                                If GameVars.RockQuest = 2 Then
                                    TalkString = 122
                                    SoundPlay("Town\Griswald\Goss122.wav")
                                    GameVars.RockQuest = 3
                                ElseIf GameVars.RockQuest = 9 Then
                                    TalkString = 131
                                    GameVars.RockQuest = 10
                                    RemoveFromInvType("Magic Rock")
                                    Dim lst As Short = ItemList.Length
                                    ReDim Preserve ItemList(lst)
                                    ItemList(lst).ItType = "Empyrean Band"
                                    ItemList(lst).MagNo = DefaultMagicItem(lst)
                                    GetItUnique(lst, 1, "Empyrean Band")
                                    ItemList(lst).Identified = False
                                    AddTreasure(11, 22, lst)
                                    SoundPlay("Town\Griswald\Goss131.wav")
                                End If
                            Case 14
                                TalkString = 132
                                SoundPlay(CharVar.SoundPrefix & "\Valor.wav")
                                ' This line plays every time, but the stage moves only from 2 to
                                ' 3, so repeat visits change nothing.
                                If GameVars.ValorQuest = 2 Then GameVars.ValorQuest = 3
                            Case 15
                                TalkString = 141
                                SoundPlay(CharVar.SoundPrefix & "\Blind.wav")
                                If GameVars.BlindQuest = 2 Then GameVars.BlindQuest = 3
                            Case 16
                                If GameVars.BoneQuest = 3 Then
                                    TalkString = 150
                                    SoundPlay(CharVar.SoundPrefix & "\Bone.wav")
                                    GameVars.BoneQuest = 4
                                ElseIf GameVars.BoneQuest = 9 Then
                                    GameVars.BoneQuest = 10
                                    PerTalk = -1
                                    TalkAction = 0
                                End If
                            Case 17
                                If GameVars.ZharQuest = 1 Then
                                    AddTreasure(16, 14, GenerateBookItem(16, "Shelf"))
                                    TalkString = 159
                                    SoundPlay("Zhar\Zhar01.wav")
                                    GameVars.ZharQuest = 2
                                ElseIf GameVars.ZharQuest = 2 Then
                                    TalkString = 160
                                    SoundPlay("Zhar\Zhar02.wav")
                                    GameVars.ZharQuest = 9
                                ElseIf GameVars.ZharQuest = 9 Then
                                    GameVars.ZharQuest = 10
                                    SoundPlay(CharVar.SoundPrefix & "\Zhar.wav")
                                    PerTalk = -1
                                    TalkAction = 0
                                End If
                            Case 18
                                If GameVars.MushroomQuest = 2 And InInv("Fungal Tome") Then
                                    TalkString = 161
                                    SoundPlay("Town\Adria\Goss161.wav")
                                    GameVars.MushroomQuest = 3
                                    RemoveFromInvType("Fungal Tome")
                                ElseIf GameVars.MushroomQuest = 5 And InInv("Giant Mushroom") Then
                                    TalkString = 170
                                    SoundPlay("Town\Adria\Goss170.wav")
                                    GameVars.MushroomQuest = 6
                                    RemoveFromInvType("Giant Mushroom")
                                ElseIf GameVars.MushroomQuest = 7 And InInv("Demon's Brain") Then
                                    Dim lst As Short = ItemList.Length
                                    ReDim Preserve ItemList(lst)
                                    ItemList(lst).ItType = "Spectral Elixir"
                                    LoadItemDefaults(lst)
                                    AddTreasure(5, 21, lst)
                                    TalkString = 171
                                    SoundPlay("Town\Pepin\Goss171.wav")
                                    GameVars.MushroomQuest = 8
                                    RemoveFromInvType("Demon's Brain")
                                ElseIf GameVars.MushroomQuest = 8 And InInv("Spectral Elixir") Then
                                    ' ending
                                    TalkString = 172
                                    SoundPlay("Town\Adria\Goss172.wav")
                                    GameVars.MushroomQuest = 10
                                    PerTalk = -1
                                    TalkAction = 0
                                End If
                        End Select
                        ' Any of the branches above that set no TalkString reload whatever
                        ' TalkString already held.
                        LoadTalkString()
                        ' 7 marks a dialogue on screen; a later click in the 120 to 131 band
                        ' leaves it. A talk that ended the conversation leaves none.
                        If PerTalk <> -1 Then TalkAction = 7
                    ElseIf y > Diablo.ResType * 66 And y < 132 * Diablo.ResType Then ' quest click
                        ' Turns y into a row index of 11-unit rows starting at 66. For example,
                        ' with ResType 1 and y 90: 24 minus (24 Mod 11 = 2) is 22, and 22 / 11
                        ' gives 2. The 55 to 65 band is tested first, so row 0 covers 66 to 76.
                        Dim clk As Byte = ((y / Diablo.ResType - 66) - ((y / Diablo.ResType - 66) Mod 11)) / 11
                        ' Each townsperson has their own copy of every quest line;
                        ' GetQuestGossTalkString offsets the base line by PerTalk.
                        Select Case PerTalk
                            Case 0
                                TalkString = GetQuestGossTalkString(clk)
                                SoundPlay("Town\Ogden\Goss" & TalkString & ".wav")
                            Case 1
                                TalkString = GetQuestGossTalkString(clk)
                                SoundPlay("Town\Gillian\Goss" & TalkString & ".wav")
                            Case 2
                                TalkString = GetQuestGossTalkString(clk)
                                SoundPlay("Town\Griswald\Goss" & TalkString & ".wav")
                            Case 3
                                TalkString = GetQuestGossTalkString(clk)
                                SoundPlay("Town\Cain\Goss" & TalkString & ".wav")
                            Case 4
                                TalkString = GetQuestGossTalkString(clk)
                                SoundPlay("Town\Pepin\Goss" & TalkString & ".wav")
                            Case 5
                                TalkString = GetQuestGossTalkString(clk)
                                SoundPlay("Town\Farnham\Goss" & TalkString & ".wav")
                            Case 6
                                TalkString = GetQuestGossTalkString(clk)
                                SoundPlay("Town\Adria\Goss" & TalkString & ".wav")
                            Case 7
                                TalkString = GetQuestGossTalkString(clk)
                                SoundPlay("Town\Wirt\Goss" & TalkString & ".wav")
                        End Select
                        LoadTalkString()
                        TalkAction = 7
                    End If
                End If
            End If
        End If
    End Sub
    ''' <summary>
    ''' TalkString is a 1-based count of non-comment lines in Dialogue.dia, since lines starting
    ''' with # are skipped. If the file ends first, line keeps the last line read.
    ''' </summary>
    Public Sub LoadTalkString()
        Dim lineIdx As Short = 0
        Dim line As String = ""
        ' The Finally block closes the reader even if reading throws.
        Dim sr As New StreamReader(Diablo.MainLoc & "\Data\Dialogue.dia")
        Try
        Do While Not sr.EndOfStream
            line = sr.ReadLine
            ' Substring(0, 1) needs at least one character, so the file is expected to contain no
            ' empty lines.
            If line.Substring(0, 1) <> "#" Then
                lineIdx += 1
                If lineIdx = TalkString Then
                    Exit Do
                End If
            End If
        Loop
        Finally
            sr.Close()
        End Try
        ' TalkStrArr is rebuilt from scratch, one entry per wrapped display line.
        TalkStrArr.Clear()

        Dim splitcnt As Short = 0  'wordwrap
        ' Wraps at up to 33 characters, breaking at the last space in the window; the space itself
        ' is dropped. For example, with a 50-character line and a space at 30: the first piece is
        ' 30 characters, splitcnt becomes 31, then the rest fits and is taken whole.
        While splitcnt < line.Length
            Dim chr As Short = 33
            ' The inner scan runs only when the 33-character window still ends inside the line.
            ' Otherwise chr stays 33 and is clamped below.
            Do While splitcnt + chr < line.Length
                If line.Substring(splitcnt + chr, 1) = " " Then
                    Exit Do
                Else
                    chr -= 1
                End If
            Loop
            ' When the window reaches past the end, chr takes the rest of the line, so splitcnt
            ' passes line.Length and the loop ends.
            If splitcnt + chr >= line.Length Then
                chr = line.Length - splitcnt
            End If
            TalkStrArr.Add(line.Substring(splitcnt, chr))
            ' The +1 skips the space that ended the piece.
            splitcnt += chr + 1
        End While

    End Sub

    ''' <summary>
    ''' The quest menu lists only quests in certain stages, in the fixed order of these checks.
    ''' target is the clicked row, and currIdx counts the rows listed so far. Inserting or
    ''' reordering a check shifts every later row.
    ''' </summary>
    Public Function GetQuestGossTalkString(ByVal target As Byte) As Byte
        Dim currIdx As Byte = 0
        Dim outp As Byte
        'if butch offered a quest is +1
        ' butcher
        If GameVars.ButcherQuest = 2 Then
            ' A matching row returns base + PerTalk, so each quest keeps eight consecutive
            ' dialogue lines, one per townsperson 0 to 7. For example, ButcherQuest 2 and
            ' LeoricQuest 2 with target 1 give 97 + PerTalk.
            If currIdx = target Then outp = 78 + PerTalk
            currIdx += 1
        End If
        ' ogden
        If GameVars.OgdenQuest = 2 Then
            If currIdx = target Then outp = 110 + PerTalk
            currIdx += 1
        End If
        ' leoric
        If GameVars.LeoricQuest = 2 Then
            If currIdx = target Then outp = 97 + PerTalk
            currIdx += 1
        End If
        ' pepin
        If GameVars.WaterQuest = 2 Then
            If currIdx = target Then outp = 87 + PerTalk
            currIdx += 1
        End If
        ' rock
        If GameVars.RockQuest = 3 Or GameVars.RockQuest = 4 Then
            If currIdx = target Then outp = 123 + PerTalk
            currIdx += 1
        End If
        ' valor
        If GameVars.ValorQuest = 2 Or GameVars.ValorQuest = 3 Then
            If currIdx = target Then outp = 133 + PerTalk
            currIdx += 1
        End If
        ' blind
        If GameVars.BlindQuest = 2 Or GameVars.BlindQuest = 3 Then
            If currIdx = target Then outp = 142 + PerTalk
            currIdx += 1
        End If
        ' mushroom
        If GameVars.MushroomQuest > 2 And GameVars.MushroomQuest < 10 Then
            If currIdx = target Then outp = 162 + PerTalk
            currIdx += 1
        End If
        ' anvil
        If GameVars.AnvilQuest > 2 And GameVars.AnvilQuest < 10 Then
            ' This quest and the others without an outp assignment still take up a row, so later
            ' quests keep their positions. Clicking such a row leaves outp at its default of 0.
            currIdx += 1
        End If
        ' warlord
        If GameVars.WarlordQuest = 2 Then
            currIdx += 1
        End If
        ' lacda
        If GameVars.LachdananQuest = 2 Then
            currIdx += 1
        End If
        ' bone
        If GameVars.BoneQuest = 2 Or GameVars.BoneQuest = 3 Then
            If currIdx = target Then outp = 151 + PerTalk
            currIdx += 1
        End If
        ' lazarus
        If GameVars.LazarusQuest = 2 Then
            currIdx += 1
        End If
        ' diablo
        If GameVars.DiabloQuest = 2 Then
            currIdx += 1
        End If
        ' If target is past the last listed row, outp is also 0.
        Return outp
    End Function
    ''' <summary>
    ''' The view is split into half-tile rectangles wid/2 wide and hei/2 tall, 10 columns by 11
    ''' rows, numbered from 1. A point outside leaves fx or fy at 0. If no pixel matches, the
    ''' function returns a default CellLoc.
    ''' </summary>
    Public Function ClickCell(ByVal x As Short, ByVal y As Short) As CellLoc
        ' clicking on cell
        Dim col, row, fx, fy As Byte
        For col = 1 To 10
            If x >= (col - 1) * (Diablo.wid / 2) And x < col * (Diablo.wid / 2) Then
                fx = col
                Exit For
            End If
        Next
        For row = 1 To 11
            If y >= (row - 1) * (Diablo.hei / 2) And y < row * (Diablo.hei / 2) Then
                fy = row
                Exit For
            End If
        Next
        ' The nested scan visits the rectangle's pixels until it reaches (x, y). In effect it only
        ' yields the point's offsets within the rectangle, xf - left edge and yf - top edge.
        Dim k As Byte = 0 ' check
        Dim yf, xf As Short
        For yf = (fy - 1) * (Diablo.hei / 2) To fy * (Diablo.hei / 2) - 1
            For xf = (fx - 1) * (Diablo.wid / 2) To fx * (Diablo.wid / 2) - 1
                If xf = x And yf = y Then
                    'find side
                    Dim WLeft As Boolean
                    ' The diagonal's direction alternates like a checkerboard. It depends on
                    ' whether fx and fy have the same parity, and SplitAngle passes that on to
                    ' GetClickCell.
                    If fx Mod 2 = 1 And fy Mod 2 = 1 Or fx Mod 2 = 0 And fy Mod 2 = 0 Then
                        ' Same-parity rectangles split along a line falling two pixels left for
                        ' each pixel down. For example, with a 32 by 16 rectangle: at local y 0
                        ' the left side is local x 0 to 31, and at local y 5 it is 0 to 21.
                        If xf - (fx - 1) * (Diablo.wid / 2) <= (Diablo.wid / 2) - ((yf - (fy - 1) * (Diablo.hei / 2)) * 2) - 1 Then
                            WLeft = True
                        Else
                            WLeft = False
                        End If
                        ClickCell = GetClickCell(fx, fy, WLeft, True)
                    Else
                        ' The other parity uses the mirrored line, two pixels right per pixel
                        ' down, starting at local x 1.
                        If xf - (fx - 1) * (Diablo.wid / 2) <= ((yf - (fy - 1) * (Diablo.hei / 2)) * 2) + 1 Then
                            WLeft = True
                        Else
                            WLeft = False
                        End If
                        ClickCell = GetClickCell(fx, fy, WLeft, False)
                    End If
                    k = 1 ' found
                End If
                If k = 1 Then Exit For
            Next
            If k = 1 Then Exit For
        Next
    End Function

    ''' <summary>
    ''' Maps a 1-based half-tile rectangle (CellX, CellY) and the side of its diagonal to an
    ''' isometric cell. Odd and even rows use different offsets because the rectangle grid shifts by
    ''' half a column every row. VB's / is floating-point division, and the result is converted when
    ''' stored in CellLoc's fields.
    ''' </summary>
    Public Function GetClickCell(ByVal CellX As Byte, ByVal CellY As Byte, ByVal LorR As Boolean, ByVal SplitAngle As Boolean) As CellLoc
        If CellY Mod 2 = 1 Then
            If SplitAngle = True Then
                If LorR = True Then
                    ' For example, rectangle (1, 1) on the left of the split gives cell (0, 0),
                    ' and its right side gives (0, 1).
                    GetClickCell.x = (CellX - 1) / 2 - (CellY - 1) / 2
                    GetClickCell.y = (CellX - 1) / 2 + (CellY - 1) / 2
                Else
                    GetClickCell.x = (CellX - 1) / 2 - (CellY - 1) / 2
                    GetClickCell.y = (CellX - 1) / 2 + (CellY - 1) / 2 + 1
                End If
            Else
                If LorR Then
                    GetClickCell.x = CellX / 2 - (CellY - 1) / 2 - 1
                    GetClickCell.y = CellX / 2 + (CellY - 1) / 2
                Else
                    GetClickCell.x = CellX / 2 - (CellY - 1) / 2
                    GetClickCell.y = CellX / 2 + (CellY - 1) / 2
                End If
            End If
        Else
            If SplitAngle = True Then
                If LorR = True Then
                    GetClickCell.x = CellX / 2 - CellY / 2
                    GetClickCell.y = (CellX - 2) / 2 + CellY / 2
                Else
                    GetClickCell.x = CellX / 2 - CellY / 2
                    GetClickCell.y = (CellX - 2) / 2 + CellY / 2 + 1
                End If
            Else
                If LorR Then
                    GetClickCell.x = (CellX - 1) / 2 - (CellY - 2) / 2 - 1
                    GetClickCell.y = (CellX - 1) / 2 + CellY / 2
                Else
                    GetClickCell.x = (CellX - 1) / 2 - (CellY - 2) / 2
                    GetClickCell.y = (CellX - 1) / 2 + CellY / 2
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Counts the cell itself and all eight neighbours, diagonals included, as adjacent.
    ''' </summary>
    Public Function IsAdjacent(ByVal X As SByte, ByVal Y As SByte, ByVal DestX As SByte, ByVal DestY As SByte) As Boolean
        If (X = DestX Or X = DestX + 1 Or X = DestX - 1) And (Y = DestY Or Y = DestY + 1 Or Y = DestY - 1) Then
            Return True
        Else
            Return False
        End If
    End Function
    ''' <summary>
    ''' Inverse of the click mapping: moving one cell along x shifts the pixel position by +wid/2
    ''' across and -hei/2 down, and one cell along y by +wid/2 and +hei/2.
    ''' </summary>
    Public Function GetPixelCellLoc(ByVal CellX As SByte, ByVal CellY As SByte) As CellLoc
        ' The two special cases produce the same values as the general formula. For example, CellX
        ' = CellY = 3 gives 6 * wid / 2 = 3 * wid and a y of 0.
        If CellX = CellY Then
            GetPixelCellLoc.x = Diablo.wid * CellX
            GetPixelCellLoc.y = 0
        ElseIf CellX * -1 = CellY Then
            GetPixelCellLoc.x = 0
            GetPixelCellLoc.y = Diablo.hei * CellY
        Else
            ' For example, cell (1, 2) lands at 1.5 * wid across and hei / 2 down.
            GetPixelCellLoc.x = ((CellY + CellX) * (Diablo.wid / 2))
            GetPixelCellLoc.y = ((CellY - CellX) * (Diablo.hei / 2))
        End If
    End Function


End Module

End Namespace
