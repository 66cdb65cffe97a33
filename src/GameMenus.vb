''' <summary>
''' Runs the in-game panels drawn from the top-left corner (a character sheet or spell book on the
''' left, an inventory or quest panel on the right) and the buttons and potion belt of the bottom
''' bar. LowerClick opens and closes panels and works the belt. UpperClick sends taps in the open
''' panels to stat raising, spell choice or InvClick, which moves items between equipment slots, the
''' 10 by 4 grid and the held item in SelectedItem. Opening from all closed stops MainTimer and
''' snapshots the character and magic picture prefixes; CloseMenus recomputes stats, reloads only
''' the picture sets whose prefix changed, hands off any held item and restarts the timer.
''' LoadGameMenus must run before any drawing or tap, since DrawMenus, DrawInv and UpperClick all
''' read CharScr's width.
''' </summary>
Public Class GameMenus

    ''' <summary>
    ''' Spell icons cut from one strip by LoadGameMenus and picked by a fixed index per spell in
    ''' DrawSpellBook; the array stays Nothing until the first LoadGameMenus call.
    ''' </summary>
    Public SpellBtns As Image()
    ''' <summary>
    ''' InvScr depends on CharPrefix, so it is reloaded on every LoadGameMenus call; the other four
    ''' are loaded once. CharScr's width, divided by ResType, is also the split between the left and
    ''' right panes in UpperClick, DrawMenus and DrawInv.
    ''' </summary>
    Private CharScr As Image, InvScr As Image, SpellScr As Image, QuestScr As Image, StatsUp As Image
    ''' <summary>
    ''' Panel flags. LoadGameMenus and CloseMenus clear all four, and LowerClick only ever leaves
    ''' them all False or with exactly one of CharScrOpen/SpellScrOpen and one of
    ''' InvScrOpen/QuestScrOpen True.
    ''' </summary>
    Private CharScrOpen As Boolean, InvScrOpen As Boolean, SpellScrOpen As Boolean, QuestScrOpen As Boolean
    ''' <summary>
    ''' SelectedItem is the item number picked up and not yet placed, 0 when nothing is held.
    ''' ReDrawVar is set by ItemClick and read and cleared by InvClick.
    ''' </summary>
    Private SelectedItem As Short, ReDrawVar As Boolean
    ''' <summary>
    ''' Snapshots taken when the menus open, with an empty string meaning none has been taken yet;
    ''' CloseMenus compares each with the current value to decide which picture set to reload, then
    ''' empties it.
    ''' </summary>
    Private CharPicPrefix As String, MagPicPrefix As String, MagRangedPic As String
    ''' <summary>
    ''' Spell book tab; UpperClick sets it to 1 to 4, and both DrawSpellBook and the spell number
    ''' formula in UpperClick read it.
    ''' </summary>
    Private SpellBookPage As Byte = 1

    ''' <summary>
    ''' The inventory background (chosen by CharPrefix), the closed panels and the empty hand are
    ''' set at every game start; the rest loads once, as later calls return while CharScr is set.
    ''' </summary>
    Sub LoadGameMenus()
        ' The file name is built from CharPrefix, so a prefix of "w" loads Main\Invw.gif.
        InvScr = Diablo.Dr.DiabGetImage("Main\Inv" & Diablo.Cr.CharVar.CharPrefix & ".gif")
        CharScrOpen = False : InvScrOpen = False : SpellScrOpen = False : QuestScrOpen = False
        SelectedItem = 0
        If CharScr IsNot Nothing Then Exit Sub

        CharScr = Diablo.Dr.DiabGetImage("Main\Char.gif")
        SpellScr = Diablo.Dr.DiabGetImage("Main\SpellBk.gif")
        QuestScr = Diablo.Dr.DiabGetImage("Main\Quest.gif")
        StatsUp = Diablo.Dr.DiabGetImage("Main\LvlButton.gif")

        ' ReDim 42 gives indices 0 to 42; the loops below fill 0 to 41, and every index
        ' DrawSpellBook reads lies in that range.
        ReDim SpellBtns(42)
        GC.Collect() : GC.WaitForPendingFinalizers()

        Dim Pic As Image = Diablo.Dr.DiabGetImage("Main\sp.png"), i As Byte
        ' ResType 1 cuts 19 by 19 icons on an 18.5 pixel step, any other value cuts 37 by 38 icons
        ' every 37 pixels; icon 4 thus starts at X 74 with ResType 1 and at X 148 otherwise.
        If Diablo.ResType = 1 Then
            For i = 0 To 41
                SpellBtns(i) = Diablo.Dr.GetPicSection(Pic, i * 18.5, 0, 19, 19)
            Next
        Else
            For i = 0 To 41
                SpellBtns(i) = Diablo.Dr.GetPicSection(Pic, i * 37, 0, 37, 38)
            Next
        End If
        ' The strip is disposed only after all 42 sections are cut; the icons themselves are kept
        ' in SpellBtns.
        Pic.Dispose() : Pic = Nothing
        GC.Collect() : GC.WaitForPendingFinalizers()
    End Sub

    ''' <summary>
    ''' Handles a tap in the bottom bar. X and ActY arrive unscaled by ResType, so each region below
    ''' is its base rectangle multiplied by ResType. The left column (X 3 to 40) holds the
    ''' CharScrOpen, QuestScrOpen and game menu buttons, the right column (X 279 to 315) the
    ''' InvScrOpen and SpellScrOpen buttons and the current spell area, and the eight belt slots lie
    ''' between them at Y 3 to 17.
    ''' </summary>
    Sub LowerClick(ByVal X As Short, ByVal ActY As Short)
        ' Y becomes relative to the bottom bar: with MainTop.Height 161, ActY 170 gives Y 10.
        Dim Y As Short : Y = ActY - (Diablo.Mp.MainTop.Height - 1)
        ' With ResType 2 the left column spans X 6 to 81 and its top button Y 8 to 29.
        If X >= 3 * Diablo.ResType And X < 41 * Diablo.ResType Then
            If Y >= 4 * Diablo.ResType And Y < 15 * Diablo.ResType Then
                ' Tapping the button of a panel that is already open closes every panel through
                ' CloseMenus and skips the snapshot and redraw below. From all closed, the
                ' character sheet opens with the inventory beside it and MainTimer stops; with the
                ' spell book open, the sheet replaces it and the right pane stays as it was.
                If CharScrOpen Then
                    CloseMenus() : Exit Sub
                ElseIf Not SpellScrOpen Then
                    Diablo.Mn.MainTimer.Enabled = False
                    CharScrOpen = True : InvScrOpen = True
                Else
                    CharScrOpen = True : SpellScrOpen = False
                End If
                ' The snapshot is taken only on the first opening, so later panel swaps while the
                ' menus stay open keep the prefixes from before any equipment change, which is
                ' what CloseMenus needs to detect a change.
                If CharPicPrefix = "" Then
                    CharPicPrefix = Diablo.Cr.CharVar.CharArmPrefix & Diablo.Cr.CharVar.CharWeapPrefix
                    MagPicPrefix = Diablo.Ma.CharMagPrefix : MagRangedPic = Diablo.Ma.MagRangedPic
                End If
                DrawMenus()
            ElseIf Y >= 17 * Diablo.ResType And Y < 28 * Diablo.ResType Then
                ' Same pattern for QuestScrOpen: from all closed it opens with the spell book on
                ' the left; with the inventory open it replaces the inventory and the left pane
                ' stays.
                If QuestScrOpen Then
                    CloseMenus() : Exit Sub
                ElseIf Not InvScrOpen Then
                    Diablo.Mn.MainTimer.Enabled = False
                    QuestScrOpen = True : SpellScrOpen = True
                Else
                    QuestScrOpen = True : InvScrOpen = False
                End If
                If CharPicPrefix = "" Then
                    CharPicPrefix = Diablo.Cr.CharVar.CharArmPrefix & Diablo.Cr.CharVar.CharWeapPrefix
                    MagPicPrefix = Diablo.Ma.CharMagPrefix : MagRangedPic = Diablo.Ma.MagRangedPic
                End If
                DrawMenus()
            ElseIf Y >= 74 * Diablo.ResType And Y < 48 * Diablo.ResType Then
                'Quest Button
            ElseIf Y >= 50 * Diablo.ResType And Y < 61 * Diablo.ResType Then
                ' The game menu button stops MainTimer, sets Status 4 and draws MainMenu over the
                ' frame at 96, 87, leaving the panel flags untouched.
                Diablo.Mn.MainTimer.Enabled = False
                Diablo.Status = 4
                Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.MainMenu.Width, Diablo.MainMenu.Height), Diablo.MainMenu, 96, 87)
                Diablo.Dr.DrawToScreen()
                If CharPicPrefix = "" Then     'Game Menu Button
                    CharPicPrefix = Diablo.Cr.CharVar.CharArmPrefix & Diablo.Cr.CharVar.CharWeapPrefix
                    MagPicPrefix = Diablo.Ma.CharMagPrefix : MagRangedPic = Diablo.Ma.MagRangedPic
                End If
            End If
        ElseIf X >= 279 * Diablo.ResType And X < 316 * Diablo.ResType Then
            ' Mirror of the left column: from all closed the inventory opens with the character
            ' sheet, and with the quest panel open it replaces that panel.
            If Y >= 4 * Diablo.ResType And Y < 15 * Diablo.ResType Then
                If InvScrOpen Then
                    CloseMenus() : Exit Sub
                ElseIf Not QuestScrOpen Then
                    Diablo.Mn.MainTimer.Enabled = False
                    InvScrOpen = True : CharScrOpen = True
                Else
                    InvScrOpen = True : QuestScrOpen = False
                End If
                If CharPicPrefix = "" Then
                    CharPicPrefix = Diablo.Cr.CharVar.CharArmPrefix & Diablo.Cr.CharVar.CharWeapPrefix
                    MagPicPrefix = Diablo.Ma.CharMagPrefix : MagRangedPic = Diablo.Ma.MagRangedPic
                End If
                DrawMenus()
            ElseIf Y >= 17 * Diablo.ResType And Y < 28 * Diablo.ResType Then
                ' From all closed the spell book opens with the quest panel; with the character
                ' sheet open it replaces the sheet.
                If SpellScrOpen Then
                    CloseMenus() : Exit Sub
                ElseIf Not CharScrOpen Then
                    Diablo.Mn.MainTimer.Enabled = False
                    SpellScrOpen = True : QuestScrOpen = True
                Else
                    SpellScrOpen = True : CharScrOpen = False
                End If
                If CharPicPrefix = "" Then
                    CharPicPrefix = Diablo.Cr.CharVar.CharArmPrefix & Diablo.Cr.CharVar.CharWeapPrefix
                    MagPicPrefix = Diablo.Ma.CharMagPrefix : MagRangedPic = Diablo.Ma.MagRangedPic
                End If
                DrawMenus()
            ElseIf Y >= 31 * Diablo.ResType And Y < 61 * Diablo.ResType Then
                ' Spells in this list toggle SpellOnly on each tap, and the bottom panel is
                ' redrawn when it turns off. Any other active spell clears SpellOnly and sets
                ' CharAction to 4; with none chosen (-1) the tap does nothing.
                If Diablo.Ma.ActiveSpell = 1 Or Diablo.Ma.ActiveSpell = 2 Or Diablo.Ma.ActiveSpell = 3 Or Diablo.Ma.ActiveSpell = 6 Or Diablo.Ma.ActiveSpell = 8 Or Diablo.Ma.ActiveSpell = 9 Or Diablo.Ma.ActiveSpell = 10 Or Diablo.Ma.ActiveSpell = 11 Or Diablo.Ma.ActiveSpell = 12 Or Diablo.Ma.ActiveSpell = 13 Or Diablo.Ma.ActiveSpell = 17 Or Diablo.Ma.ActiveSpell = 18 Or Diablo.Ma.ActiveSpell = 23 Or Diablo.Ma.ActiveSpell = 25 Or Diablo.Ma.ActiveSpell = 26 Or Diablo.Ma.ActiveSpell = 27 Or Diablo.Ma.ActiveSpell = 28 Then
                    If Diablo.SpellOnly Then
                        Diablo.SpellOnly = False
                        Diablo.Mn.DrawMainBottom(True)
                    Else
                        Diablo.SpellOnly = True
                    End If
                ElseIf Diablo.Ma.ActiveSpell <> -1 Then
                    Diablo.SpellOnly = False
                    Diablo.Cr.CharAction = 4
                End If
            End If
        ElseIf Y >= 3 * Diablo.ResType And Y < 18 * Diablo.ResType Then
            ' Eight belt slots about 14 units wide; each tap stores BeltClick's result back into
            ' its Quick field and repaints the bottom bar whether or not it changed. With ResType
            ' 2, a tap at X 240 lands in Quick2 (234 to 261), while a tap in a one-unit gap such
            ' as base X 116 hits no slot.
            If X >= 102 * Diablo.ResType And X < 116 * Diablo.ResType Then
                Diablo.Cr.CharVar.Quick1 = BeltClick(Diablo.Cr.CharVar.Quick1)
                Diablo.Mn.DrawMainBottom(True) : Diablo.Dr.DrawToScreen()
            ElseIf X >= 117 * Diablo.ResType And X < 131 * Diablo.ResType Then
                Diablo.Cr.CharVar.Quick2 = BeltClick(Diablo.Cr.CharVar.Quick2)
                Diablo.Mn.DrawMainBottom(True) : Diablo.Dr.DrawToScreen()
            ElseIf X >= 131 * Diablo.ResType And X < 145 * Diablo.ResType Then
                Diablo.Cr.CharVar.Quick3 = BeltClick(Diablo.Cr.CharVar.Quick3)
                Diablo.Mn.DrawMainBottom(True) : Diablo.Dr.DrawToScreen()
            ElseIf X >= 146 * Diablo.ResType And X < 160 * Diablo.ResType Then
                Diablo.Cr.CharVar.Quick4 = BeltClick(Diablo.Cr.CharVar.Quick4)
                Diablo.Mn.DrawMainBottom(True) : Diablo.Dr.DrawToScreen()
            ElseIf X >= 160 * Diablo.ResType And X < 174 * Diablo.ResType Then
                Diablo.Cr.CharVar.Quick5 = BeltClick(Diablo.Cr.CharVar.Quick5)
                Diablo.Mn.DrawMainBottom(True) : Diablo.Dr.DrawToScreen()
            ElseIf X >= 175 * Diablo.ResType And X < 189 * Diablo.ResType Then
                Diablo.Cr.CharVar.Quick6 = BeltClick(Diablo.Cr.CharVar.Quick6)
                Diablo.Mn.DrawMainBottom(True) : Diablo.Dr.DrawToScreen()
            ElseIf X >= 189 * Diablo.ResType And X < 203 * Diablo.ResType Then
                Diablo.Cr.CharVar.Quick7 = BeltClick(Diablo.Cr.CharVar.Quick7)
                Diablo.Mn.DrawMainBottom(True) : Diablo.Dr.DrawToScreen()
            ElseIf X >= 204 * Diablo.ResType And X < 218 * Diablo.ResType Then
                Diablo.Cr.CharVar.Quick8 = BeltClick(Diablo.Cr.CharVar.Quick8)
                Diablo.Mn.DrawMainBottom(True) : Diablo.Dr.DrawToScreen()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles a tap inside the open panels. X and Y are first divided by ResType, so every
    ''' rectangle below is in base panel units. Taps right of the split go to InvClick with X made
    ''' relative to the right pane, but only when the inventory is open. On the left, taps raise a
    ''' stat when the character sheet is open with points to spend, or work the spell book when the
    ''' sheet is closed.
    ''' </summary>
    Sub UpperClick(ByVal X As Short, ByVal Y As Short)
        Dim i As Short, j As Short, ReDr As Boolean = False
        ' Assigning the division to a Short rounds to the nearest whole value, halves to even:
        ' with ResType 2, screen X 139 becomes 70.
        X = X / Diablo.ResType : Y = Y / Diablo.ResType
        ' A tap exactly on the split stays in the left pane, since the test is strictly greater
        ' than.
        If X > CharScr.Width / Diablo.ResType Then
            If InvScrOpen Then InvClick(X - CharScr.Width / Diablo.ResType, Y)
        ElseIf CharScrOpen And Diablo.Cr.CharVar.DisbPoints > 0 Then
            ' Each stat has a cap per class, chosen by CharPrefix; at the cap no point is spent
            ' and nothing is redrawn. A prefix other than "w", "r" or "s" meets no cap here.
            If X >= 69 And X < 89 And Y >= 69 And Y < 81 Then
                If Diablo.Cr.CharVar.CharPrefix = "w" And Diablo.Cr.CharVar.BaseStr = 250 Then
                    ReDr = False
                ElseIf Diablo.Cr.CharVar.CharPrefix = "r" And Diablo.Cr.CharVar.BaseStr = 55 Then
                    ReDr = False
                ElseIf Diablo.Cr.CharVar.CharPrefix = "s" And Diablo.Cr.CharVar.BaseStr = 45 Then
                    ReDr = False
                Else
                    Diablo.Cr.CharVar.BaseStr += 1 : ReDr = True
                End If
            ElseIf X >= 69 And X < 89 And Y >= 83 And Y < 95 Then
                If Diablo.Cr.CharVar.CharPrefix = "w" And Diablo.Cr.CharVar.BaseMag = 50 Then
                    ReDr = False
                ElseIf Diablo.Cr.CharVar.CharPrefix = "r" And Diablo.Cr.CharVar.BaseMag = 70 Then
                    ReDr = False
                ElseIf Diablo.Cr.CharVar.CharPrefix = "s" And Diablo.Cr.CharVar.BaseMag = 250 Then
                    ReDr = False
                Else
                    ' Magic and vitality also raise CurrMag and CurrVit by one, so the current
                    ' values move together with the base.
                    Diablo.Cr.CharVar.BaseMag += 1 : Diablo.Cr.CharVar.CurrMag += 1 : ReDr = True
                End If
            ElseIf X >= 69 And X < 89 And Y >= 97 And Y < 109 Then
                If Diablo.Cr.CharVar.CharPrefix = "w" And Diablo.Cr.CharVar.BaseDex = 60 Then
                    ReDr = False
                ElseIf Diablo.Cr.CharVar.CharPrefix = "r" And Diablo.Cr.CharVar.BaseDex = 250 Then
                    ReDr = False
                ElseIf Diablo.Cr.CharVar.CharPrefix = "s" And Diablo.Cr.CharVar.BaseDex = 85 Then
                    ReDr = False
                Else
                    Diablo.Cr.CharVar.BaseDex += 1 : ReDr = True
                End If
            ElseIf X >= 69 And X < 89 And Y >= 111 And Y < 123 Then
                If Diablo.Cr.CharVar.CharPrefix = "w" And Diablo.Cr.CharVar.BaseVit = 100 Then
                    ReDr = False
                ElseIf Diablo.Cr.CharVar.CharPrefix = "r" And Diablo.Cr.CharVar.BaseVit = 80 Then
                    ReDr = False
                ElseIf Diablo.Cr.CharVar.CharPrefix = "s" And Diablo.Cr.CharVar.BaseVit = 80 Then
                    ReDr = False
                Else
                    Diablo.Cr.CharVar.BaseVit += 1 : Diablo.Cr.CharVar.CurrVit += 1 : ReDr = True
                End If
            End If
            ' Spends the point, then takes BaseHP and BaseMana before and after CalcHPMana and
            ' adds the difference to the current values. With BaseHP rising from 70 to 72 and
            ' CurrHP at 50, CurrHP becomes 52: the current value is lifted by the gain, not
            ' refilled.
            If ReDr Then
                Diablo.Cr.CharVar.DisbPoints -= 1 : ReDr = False
                i = Diablo.Cr.CharVar.BaseHP : j = Diablo.Cr.CharVar.BaseMana
                Diablo.Cr.CalcHPMana()
                Diablo.Cr.CharVar.CurrHP += Diablo.Cr.CharVar.BaseHP - i
                Diablo.Cr.CharVar.CurrMana += Diablo.Cr.CharVar.BaseMana - j
                ' Stats, armour class and damage are recomputed before DrawMenus so the sheet
                ' shows the new totals; WriteItemInfo then writes the held item's text, and it
                ' writes nothing when none is held.
                Diablo.Cr.CalcStats() : Diablo.Cr.CalcAC() : Diablo.Cr.CalcDam()
                DrawMenus() : Diablo.Mn.DrawMainBottom(True) : WriteItemInfo(SelectedItem) : Diablo.Dr.DrawToScreen()
            End If
        ElseIf Not CharScrOpen Then
            ' Tabs along Y 161 to 173, each 37 units wide with one unit between them, pick the
            ' page; a tap in a gap such as X 41 picks nothing and causes no redraw.
            If X >= 4 And X < 41 And Y >= 161 And Y < 174 Then
                SpellBookPage = 1 : ReDr = True
            ElseIf X >= 42 And X < 79 And Y >= 161 And Y < 174 Then
                SpellBookPage = 2 : ReDr = True
            ElseIf X >= 80 And X < 117 And Y >= 161 And Y < 174 Then
                SpellBookPage = 3 : ReDr = True
            ElseIf X >= 118 And X < 155 And Y >= 161 And Y < 174 Then
                SpellBookPage = 4 : ReDr = True
            ElseIf X >= 5 And X < 24 Then
                If Y >= 9 And Y < 29 Then
                    Diablo.Ma.ActiveSpell = 7 * (SpellBookPage - 1)
                ElseIf Y >= 31 And Y < 51 Then
                    Diablo.Ma.ActiveSpell = 1 + 7 * (SpellBookPage - 1)
                ElseIf Y >= 52 And Y < 72 Then
                    Diablo.Ma.ActiveSpell = 2 + 7 * (SpellBookPage - 1)
                ElseIf Y >= 74 And Y < 94 Then
                    Diablo.Ma.ActiveSpell = 3 + 7 * (SpellBookPage - 1)
                ElseIf Y >= 95 And Y < 115 Then
                    Diablo.Ma.ActiveSpell = 4 + 7 * (SpellBookPage - 1)
                ElseIf Y >= 117 And Y < 137 Then
                    Diablo.Ma.ActiveSpell = 5 + 7 * (SpellBookPage - 1)
                ElseIf Y >= 138 And Y < 158 Then
                    Diablo.Ma.ActiveSpell = 6 + 7 * (SpellBookPage - 1)
                End If
                ReDr = True
                ' OrElse keeps Spells from being indexed with -1. A chosen spell the character has
                ' not learned (SpellLvl 0) clears the choice; a learned one copies its picture
                ' names into CharMagPrefix and MagRangedPic, which CloseMenus later compares with
                ' the snapshot.
                If Diablo.Ma.ActiveSpell < 0 OrElse Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).SpellLvl = 0 Then
                    Diablo.Ma.ActiveSpell = -1
                Else : Diablo.Ma.CharMagPrefix = Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).PicName : Diablo.Ma.MagRangedPic = Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).RangedPic
                End If
            End If
            ' Reached for tab taps and for taps in the spell column, including its gaps between
            ' rows; taps elsewhere on the left pane leave ReDr False and nothing is repainted.
            If ReDr Then ReDr = False : DrawMenus() : Diablo.Mn.DrawMainBottom(True) : Diablo.Dr.DrawToScreen()
        End If
    End Sub

    ''' <summary>
    ''' Leaves the menus: every panel flag is cleared, Status returns to WholeScreen, combat values
    ''' are recomputed for any equipment change, and IsRanged follows whether ItHand1's type has
    ''' ItemClass "B". Picture sets are reloaded only where the current prefix differs from the
    ''' snapshot taken at opening.
    ''' </summary>
    Sub CloseMenus()
        CharScrOpen = False : InvScrOpen = False : SpellScrOpen = False : QuestScrOpen = False
        Diablo.Status = WhatToDraw.WholeScreen

        Diablo.Cr.CalcStats() : Diablo.Cr.CalcAC() : Diablo.Cr.CalcDam()
        If Diablo.It.FindItType(Diablo.Cr.CharVar.ItHand1).ItemClass = "B" Then
            Diablo.Cr.CharVar.IsRanged = True
        Else
            Diablo.Cr.CharVar.IsRanged = False
        End If
        ' Each compare must come before its clear: with the snapshot emptied first, any non-empty
        ' current prefix would differ and trigger a reload every time.
        If CharPicPrefix <> Diablo.Cr.CharVar.CharArmPrefix & Diablo.Cr.CharVar.CharWeapPrefix Then Diablo.Cr.LoadCharPics()
        CharPicPrefix = ""
        If MagPicPrefix <> Diablo.Ma.CharMagPrefix Then
            Diablo.Ma.LoadCharMagPics()
        End If
        MagPicPrefix = ""
        If MagRangedPic <> Diablo.Ma.MagRangedPic Then
            Diablo.Ma.LoadCharMagRangedPics()
        End If
        MagRangedPic = ""
        ' Whatever is still held goes to Mp.AddTreasure at ScrLhsX + CharX and ScrTopY + CharY,
        ' and SelectedItem returns to 0, so nothing stays held after the menus close.
        If SelectedItem <> 0 Then
            Diablo.Mp.AddTreasure((Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX), (Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY), SelectedItem) : SelectedItem = 0
        End If

        Diablo.Mn.StartMainTimer()
        Diablo.Mn.DrawMain(1)
    End Sub

    ''' <summary>
    ''' Paints the left pane (character sheet when CharScrOpen, else the spell book) and the right
    ''' pane (inventory when InvScrOpen, else the quest panel), then the bottom bar, then calls
    ''' Dr.DrawToScreen. Text is centred by subtracting 4 units per character, counted in halves,
    ''' from a centre X: a 6-letter CharName starts at 42 - 12 = 30.
    ''' </summary>
    Sub DrawMenus()
        If CharScrOpen Then
            Diablo.Dr.DiabDrawImage(CharScr, 0, 0)
            'Basic info
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.CharName, 42 - 4 * (Diablo.Cr.CharVar.CharName.Length / 2), 8, GameFont.RoyalNew7, Color.White)
            If Diablo.Cr.CharVar.CharPrefix = "r" Then Diablo.Dr.WriteGametext("Rogue", 109, 8, GameFont.RoyalNew7, Color.White)
            If Diablo.Cr.CharVar.CharPrefix = "w" Then Diablo.Dr.WriteGametext("Warrior", 105, 8, GameFont.RoyalNew7, Color.White)
            If Diablo.Cr.CharVar.CharPrefix = "s" Then Diablo.Dr.WriteGametext("Sorceror", 101, 8, GameFont.RoyalNew7, Color.White)

            ' Level is written at a fixed X, unlike the centred values that follow it.
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.Level, 40, 27, GameFont.RoyalNew7, Color.White)
            ' XP and NextLevelXP share the centre 129, on rows 27 and 41.
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.XP, 129 - 4 * (Diablo.Cr.CharVar.XP.ToString.Length / 2), 27, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.NextLevelXP, 129 - 4 * (Diablo.Cr.NextLevelXP.ToString.Length / 2), 41, GameFont.RoyalNew7, Color.White)

            'Attributes
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.BaseStr, 55 - 4 * (Diablo.Cr.CharVar.BaseStr.ToString.Length / 2), 69, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.CurrStr, 78 - 4 * (Diablo.Cr.CharVar.CurrStr.ToString.Length / 2), 69, GameFont.RoyalNew7, GetStatColour(Diablo.Cr.CharVar.BaseStr, Diablo.Cr.CharVar.CurrStr))
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.BaseMag, 55 - 4 * (Diablo.Cr.CharVar.BaseMag.ToString.Length / 2), 83, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.CurrMag, 78 - 4 * (Diablo.Cr.CharVar.CurrMag.ToString.Length / 2), 83, GameFont.RoyalNew7, GetStatColour(Diablo.Cr.CharVar.BaseMag, Diablo.Cr.CharVar.CurrMag))
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.BaseDex, 55 - 4 * (Diablo.Cr.CharVar.BaseDex.ToString.Length / 2), 97, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.CurrDex, 78 - 4 * (Diablo.Cr.CharVar.CurrDex.ToString.Length / 2), 97, GameFont.RoyalNew7, GetStatColour(Diablo.Cr.CharVar.BaseDex, Diablo.Cr.CharVar.CurrDex))
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.BaseVit, 55 - 4 * (Diablo.Cr.CharVar.BaseVit.ToString.Length / 2), 111, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.CurrVit, 78 - 4 * (Diablo.Cr.CharVar.CurrVit.ToString.Length / 2), 111, GameFont.RoyalNew7, GetStatColour(Diablo.Cr.CharVar.BaseVit, Diablo.Cr.CharVar.CurrVit))

            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.DisbPoints, 55 - 4 * (Diablo.Cr.CharVar.DisbPoints.ToString.Length / 2), 125, GameFont.RoyalNew7, Color.White)
            ' HP and mana use MaxHP and MaxMana as the reference, so a CurrHP below MaxHP is drawn
            ' Crimson.
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.MaxHP, 55 - 4 * (Diablo.Cr.CharVar.MaxHP.ToString.Length / 2), 144, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.CurrHP, 78 - 4 * (Diablo.Cr.CharVar.CurrHP.ToString.Length / 2), 144, GameFont.RoyalNew7, GetStatColour(Diablo.Cr.CharVar.MaxHP, Diablo.Cr.CharVar.CurrHP))
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.MaxMana, 55 - 4 * (Diablo.Cr.CharVar.MaxMana.ToString.Length / 2), 158, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.CurrMana, 78 - 4 * (Diablo.Cr.CharVar.CurrMana.ToString.Length / 2), 158, GameFont.RoyalNew7, GetStatColour(Diablo.Cr.CharVar.MaxMana, Diablo.Cr.CharVar.CurrMana))

            'Items Side
            Diablo.Dr.WriteGametext(CalcGold.ToString, 129 - 4 * (CalcGold.ToString.Length / 2), 65, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.AC, 139 - 4 * (Diablo.Cr.CharVar.AC.ToString.Length / 2), 83, GameFont.RoyalNew7, Color.White)
            ' Derived as 50 + CurrDex / 2 + Level: CurrDex 30 at level 5 shows 70. The same
            ' expression is built again to measure its length for centring.
            Diablo.Dr.WriteGametext(50 + (Diablo.Cr.CharVar.CurrDex / 2) + Diablo.Cr.CharVar.Level, 139 - 4 * ((50 + (Diablo.Cr.CharVar.CurrDex / 2) + Diablo.Cr.CharVar.Level).ToString.Length / 2), 97, GameFont.RoyalNew7, Color.White)
            ' The width counts both numbers plus the 3 characters of " - ": "2 - 12" is 6
            ' characters, so it starts at 139 - 12 = 127.
            Diablo.Dr.WriteGametext(CStr(Diablo.Cr.CharVar.MinDam) & " - " & CStr(Diablo.Cr.CharVar.MaxDam), 139 - 4 * ((Diablo.Cr.CharVar.MinDam.ToString.Length + Diablo.Cr.CharVar.MaxDam.ToString.Length + 3) / 2), 111, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.ResMagic, 139 - 4 * (Diablo.Cr.CharVar.ResMagic.ToString.Length / 2), 130, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.ResFire, 139 - 4 * (Diablo.Cr.CharVar.ResFire.ToString.Length / 2), 144, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.WriteGametext(Diablo.Cr.CharVar.ResLgtning, 139 - 4 * (Diablo.Cr.CharVar.ResLgtning.ToString.Length / 2), 158, GameFont.RoyalNew7, Color.White)

            ' The four raise buttons sit at X 69 on the same rows UpperClick tests (69, 83, 97 and
            ' 111) and appear only while points remain.
            If Diablo.Cr.CharVar.DisbPoints > 0 Then
                Diablo.Dr.DiabDrawImage(StatsUp, 69, 69) : Diablo.Dr.DiabDrawImage(StatsUp, 69, 83) : Diablo.Dr.DiabDrawImage(StatsUp, 69, 97) : Diablo.Dr.DiabDrawImage(StatsUp, 69, 111)
            End If
        Else   'Draw Spell Book
            DrawSpellBook()
        End If
        'Draw Inv
        If InvScrOpen Then
            DrawInv()
        Else : Diablo.Dr.DiabDrawImage(QuestScr, CharScr.Width / Diablo.ResType, 0)
        End If

        ' Only the character prefix can be taken here; the magic snapshots still come from
        ' LowerClick.
        If CharPicPrefix = "" Then CharPicPrefix = Diablo.Cr.CharVar.CharArmPrefix & Diablo.Cr.CharVar.CharWeapPrefix
        Diablo.Mn.DrawMainBottom(True) : Diablo.Dr.DrawToScreen()
    End Sub
    ''' <summary>
    ''' Colours a current value by how it compares with its reference: above is SteelBlue, below is
    ''' Crimson, equal is White. CurrStr 35 against BaseStr 30 is SteelBlue; CurrHP 50 against MaxHP
    ''' 80 is Crimson.
    ''' </summary>
    Function GetStatColour(ByVal BaseStat As Short, ByVal CurrStat As Short) As Color
        If BaseStat < CurrStat Then
            Return Color.SteelBlue
        ElseIf BaseStat > CurrStat Then
            Return Color.Crimson
        Else
            Return Color.White
        End If
    End Function

    ''' <summary>
    ''' Paints the right pane: the inventory background, each filled equipment slot at a fixed
    ''' offset from the pane edge CharScr.Width / ResType, the grid items and the Drop and Use
    ''' boxes. The offsets match the slot rectangles InvClick tests, such as the helmet at 67, 2 and
    ''' the rings at 24, 89 and 124, 89.
    ''' </summary>
    Sub DrawInv()
        Dim X As Byte, Y As Byte, GrPicNo As Short

        Diablo.Dr.DiabDrawImage(InvScr, CharScr.Width / Diablo.ResType, 0)
        If Diablo.Cr.CharVar.ItHead <> 0 Then
            GrPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.ItHead) : Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(GrPicNo).Width, Diablo.It.InvPics(GrPicNo).Height), Diablo.It.InvPics(GrPicNo), CharScr.Width / Diablo.ResType + 67, 2)
        End If
        If Diablo.Cr.CharVar.ItNeck <> 0 Then
            GrPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.ItNeck) : Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(GrPicNo).Width, Diablo.It.InvPics(GrPicNo).Height), Diablo.It.InvPics(GrPicNo), CharScr.Width / Diablo.ResType + 104, 17)
        End If
        If Diablo.Cr.CharVar.ItBody <> 0 Then
            GrPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.ItBody) : Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(GrPicNo).Width, Diablo.It.InvPics(GrPicNo).Height), Diablo.It.InvPics(GrPicNo), CharScr.Width / Diablo.ResType + 67, 38)
        End If
        If Diablo.Cr.CharVar.ItHand1 <> 0 Then
            GrPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.ItHand1) : Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(GrPicNo).Width, Diablo.It.InvPics(GrPicNo).Height), Diablo.It.InvPics(GrPicNo), CharScr.Width / Diablo.ResType + 10, 38)
        End If
        ' A two-handed first-hand item is drawn a second time in the second-hand box using the
        ' picture number found just above, and ItHand2 is then not drawn.
        If Diablo.It.FindItType(Diablo.Cr.CharVar.ItHand1).TwoHanded Then
            Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(GrPicNo).Width, Diablo.It.InvPics(GrPicNo).Height), Diablo.It.InvPics(GrPicNo), CharScr.Width / Diablo.ResType + 125, 38)
        ElseIf Diablo.Cr.CharVar.ItHand2 <> 0 Then
            GrPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.ItHand2) : Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(GrPicNo).Width, Diablo.It.InvPics(GrPicNo).Height), Diablo.It.InvPics(GrPicNo), CharScr.Width / Diablo.ResType + 125, 38)
        End If
        If Diablo.Cr.CharVar.ItRing1 <> 0 Then
            GrPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.ItRing1) : Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(GrPicNo).Width, Diablo.It.InvPics(GrPicNo).Height), Diablo.It.InvPics(GrPicNo), CharScr.Width / Diablo.ResType + 24, 89)
        End If
        If Diablo.Cr.CharVar.ItRing2 <> 0 Then
            GrPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.ItRing2) : Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(GrPicNo).Width, Diablo.It.InvPics(GrPicNo).Height), Diablo.It.InvPics(GrPicNo), CharScr.Width / Diablo.ResType + 124, 89)
        End If
        ' Only anchor cells hold a positive number, so each item is drawn once from its top-left
        ' cell. The cell at column 2, row 1 lands at X 8 + 28 + 1 = 37 and Y 111 + 14 + 1 = 126
        ' past the pane edge, on the same grid InvClick hit-tests.
        For Y = 0 To 3
            For X = 0 To 9
                If (Diablo.Cr.CharVar.InvCells(X, Y) <> 0) And Diablo.Cr.CharVar.InvCells(X, Y) > 0 Then
                    GrPicNo = Diablo.It.FindItPicNo(Diablo.Cr.CharVar.InvCells(X, Y))
                    Diablo.Dr.DrawOverlay(Diablo.Dr.DrGr, New Rectangle(0, 0, Diablo.It.InvPics(GrPicNo).Width, Diablo.It.InvPics(GrPicNo).Height), Diablo.It.InvPics(GrPicNo), CharScr.Width / Diablo.ResType + 8 + ((X * 14) + ((1 * X) / 2)), 111 + ((Y * 14) + 1))
                End If
            Next
        Next

        ' The frames are placed in screen pixels (CharScr.Width plus offsets times ResType) while
        ' the labels use pane units; in pane units the boxes cover X 8 to 37 and 124 to 153 at Y
        ' 10 to 26, the Drop and Use rectangles of InvClick.
        Using FramePen As New Pen(Color.LightYellow)
            Diablo.Dr.DrGr.DrawRectangle(FramePen, CharScr.Width + 8 * Diablo.ResType, 10 * Diablo.ResType, 29 * Diablo.ResType, 16 * Diablo.ResType)
            Diablo.Dr.WriteGametext("Drop", CharScr.Width / Diablo.ResType + 12, 13, GameFont.RoyalNew7, Color.White)
            Diablo.Dr.DrGr.DrawRectangle(FramePen, CharScr.Width + 124 * Diablo.ResType, 10 * Diablo.ResType, 29 * Diablo.ResType, 16 * Diablo.ResType)
            Diablo.Dr.WriteGametext("Use", CharScr.Width / Diablo.ResType + 130, 13, GameFont.RoyalNew7, Color.White)
        End Using
    End Sub

    ''' <summary>
    ''' Paints the spell book background, then an icon for each spell on the current page with
    ''' SpellLvl above 0. The row tops 9, 31, 52, 74, 95, 117 and 138 are those UpperClick
    ''' hit-tests, so spell n sits in row n - 7 * (page - 1). Which icon a spell uses is a fixed
    ''' table of SpellBtns indices, and some spells share one.
    ''' </summary>
    Sub DrawSpellBook()
        Diablo.Dr.DiabDrawImage(SpellScr, 0, 0)
        If SpellBookPage = 1 Then
            If Diablo.Ma.Spells(1).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(0), 5 * Diablo.ResType, 31 * Diablo.ResType)
            If Diablo.Ma.Spells(2).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(38), 5 * Diablo.ResType, 52 * Diablo.ResType)
            If Diablo.Ma.Spells(3).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(41), 5 * Diablo.ResType, 74 * Diablo.ResType)
            If Diablo.Ma.Spells(4).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(1), 5 * Diablo.ResType, 95 * Diablo.ResType)
            If Diablo.Ma.Spells(6).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(14), 5 * Diablo.ResType, 138 * Diablo.ResType)
        ElseIf SpellBookPage = 2 Then
            If Diablo.Ma.Spells(8).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(5), 5 * Diablo.ResType, 31 * Diablo.ResType)
            If Diablo.Ma.Spells(9).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(39), 5 * Diablo.ResType, 52 * Diablo.ResType)
            If Diablo.Ma.Spells(10).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(2), 5 * Diablo.ResType, 74 * Diablo.ResType)
            If Diablo.Ma.Spells(11).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(6), 5 * Diablo.ResType, 95 * Diablo.ResType)
            If Diablo.Ma.Spells(12).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(3), 5 * Diablo.ResType, 117 * Diablo.ResType)
            If Diablo.Ma.Spells(13).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(7), 5 * Diablo.ResType, 138 * Diablo.ResType)
        ElseIf SpellBookPage = 3 Then
            If Diablo.Ma.Spells(14).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(27), 5 * Diablo.ResType, 9 * Diablo.ResType)
            If Diablo.Ma.Spells(15).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(12), 5 * Diablo.ResType, 31 * Diablo.ResType)
            If Diablo.Ma.Spells(16).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(37), 5 * Diablo.ResType, 52 * Diablo.ResType)
            If Diablo.Ma.Spells(17).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 74 * Diablo.ResType)
            If Diablo.Ma.Spells(18).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(13), 5 * Diablo.ResType, 95 * Diablo.ResType)
            If Diablo.Ma.Spells(19).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(15), 5 * Diablo.ResType, 117 * Diablo.ResType)
            If Diablo.Ma.Spells(20).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(17), 5 * Diablo.ResType, 138 * Diablo.ResType)
        ElseIf SpellBookPage = 4 Then
            If Diablo.Ma.Spells(21).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(10), 5 * Diablo.ResType, 9 * Diablo.ResType)
            If Diablo.Ma.Spells(22).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(20), 5 * Diablo.ResType, 31 * Diablo.ResType)
            If Diablo.Ma.Spells(23).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(19), 5 * Diablo.ResType, 52 * Diablo.ResType)
            If Diablo.Ma.Spells(24).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 74 * Diablo.ResType)
            If Diablo.Ma.Spells(25).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(29), 5 * Diablo.ResType, 95 * Diablo.ResType)
            If Diablo.Ma.Spells(26).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(35), 5 * Diablo.ResType, 117 * Diablo.ResType)
        Else
            If Diablo.Ma.Spells(27).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 9 * Diablo.ResType)
            If Diablo.Ma.Spells(28).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 31 * Diablo.ResType)
            If Diablo.Ma.Spells(29).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 52 * Diablo.ResType)
            If Diablo.Ma.Spells(30).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 74 * Diablo.ResType)
            If Diablo.Ma.Spells(31).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 95 * Diablo.ResType)
            If Diablo.Ma.Spells(32).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 117 * Diablo.ResType)
            If Diablo.Ma.Spells(33).SpellLvl > 0 Then Diablo.Dr.DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 138 * Diablo.ResType)
        End If
        Diablo.Ma.WriteActiveSpellData()
    End Sub

    ''' <summary>
    ''' Places an item at the first free spot in the grid, scanning rows top to bottom and columns
    ''' left to right, and returns True on success. Gold first tries to merge into an existing
    ''' stack; only gold that overflows a stack, or finds none to merge with, goes on to the scan.
    ''' When nothing fits, one of three CantCarry sounds is picked with Random.Next(1, 4) and False
    ''' is returned with the grid unchanged.
    ''' </summary>
    Function AddToInv(ByVal ItemNo As Short) As Boolean
        Dim X As Byte, Y As Byte, XOK As Boolean, YOK As Boolean, CheckXAdj As Byte, CheckYAdj As Byte, WidAdd As Byte, HeiAdd As Byte

        If Diablo.It.ItemList(ItemNo).ItType = "Gold" Then
            If AddInvGold(ItemNo) Then Return True
        End If

        HeiAdd = Diablo.It.FindItType(ItemNo).InvHei : WidAdd = Diablo.It.FindItType(ItemNo).InvWid

        For Y = 0 To 3
            For X = 0 To 9
                XOK = True : YOK = True
                ' XOK tests the cells going down from (X, Y) for the item's height, and YOK tests
                ' each column going right for its width over the item's full height. Any nonzero
                ' cell counts as taken, whether positive or negative. Running past row 3 or column
                ' 9 rejects the spot.
                For CheckXAdj = 0 To HeiAdd - 1
                    ' Example: a 1-wide, 3-high item tried at row 2 would reach row 4 and fails;
                    ' at row 1 it needs rows 1 to 3 of that column free.
                    If Y + CheckXAdj > 3 Then
                        XOK = False : Exit For
                    ElseIf Diablo.Cr.CharVar.InvCells(X, Y + CheckXAdj) Then
                        XOK = False : Exit For
                    End If
                Next CheckXAdj
                For CheckXAdj = 0 To WidAdd - 1
                    If X + CheckXAdj > 9 Then
                        YOK = False : Exit For
                    ElseIf XOK AndAlso ColumnTaken(X + CheckXAdj, Y, HeiAdd) Then
                        YOK = False : Exit For
                    End If
                Next CheckXAdj
                ' Fill example: a 2 by 3 item numbered 12 at (8, 1) sets (8, 1) to 12 and the
                ' other five cells of columns 8 and 9, rows 1 to 3, to -12. RemoveFromInv, DrawInv
                ' and CalcGold all rely on this anchor-plus-cover layout.
                If XOK And YOK Then
                    For CheckXAdj = 0 To WidAdd - 1
                        For CheckYAdj = 0 To HeiAdd - 1
                            Diablo.Cr.CharVar.InvCells(X + CheckXAdj, Y + CheckYAdj) = -1 * ItemNo
                        Next CheckYAdj
                    Next CheckXAdj
                    ' The anchor is written after the fill so it overwrites the -ItemNo the fill
                    ' put there.
                    Diablo.Cr.CharVar.InvCells(X, Y) = ItemNo : Return True
                End If
            Next X
        Next Y

        Dim tempr As Random = New Random
        Diablo.Mn.SoundPlay(Diablo.Cr.CharVar.SoundPrefix & "\CantCarry" & tempr.Next(1, 4) & ".wav")
        Return False
    End Function

    ''' <summary>
    ''' Reports whether any of the Hei cells going down from (ColX, TopY) is nonzero. Callers must
    ''' keep TopY + Hei - 1 at most 3, which their height check ensures before calling.
    ''' </summary>
    Private Function ColumnTaken(ByVal ColX As Short, ByVal TopY As Short, ByVal Hei As Short) As Boolean
        Dim k As Integer
        For k = 0 To Hei - 1
            If Diablo.Cr.CharVar.InvCells(ColX, TopY + k) <> 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Handles a tap in the right pane, with X relative to the pane edge and both axes in base
    ''' units. Equipment slots go through ItemClick, which returns what the slot holds after the
    ''' tap; grid cells go through InvItClick. After an armour or weapon slot changes, GetPrefix
    ''' recomputes the picture letter, and for weapons this also resets the attack frames through
    ''' GetAttFrames.
    ''' </summary>
    Sub InvClick(ByVal X As Short, ByVal Y As Short)
        Dim i As Byte, j As Byte
        If X >= 67 And X < 95 And Y >= 2 And Y < 30 Then 'Helmet
            Diablo.Cr.CharVar.ItHead = ItemClick(Diablo.Cr.CharVar.ItHead, "H", 0)
        ElseIf X >= 104 And X < 116 And Y >= 17 And Y < 31 Then  'Necklace
            Diablo.Cr.CharVar.ItNeck = ItemClick(Diablo.Cr.CharVar.ItNeck, "N", 0)
        ElseIf X >= 67 And X < 95 And Y >= 38 And Y < 80 Then  'Armor
            Diablo.Cr.CharVar.ItBody = ItemClick(Diablo.Cr.CharVar.ItBody, "A", 0)
            ' GetPrefix reads ItBody, so it must run after the assignment above to see the item
            ' just placed or taken.
            Diablo.Cr.CharVar.CharArmPrefix = GetPrefix("A")
        ElseIf X >= 10 And X < 37 And Y >= 38 And Y < 80 Then 'First Hand
            Diablo.Cr.CharVar.ItHand1 = ItemClick(Diablo.Cr.CharVar.ItHand1, "W", 1)
            Diablo.Cr.CharVar.CharWeapPrefix = GetPrefix("W")
        ElseIf X >= 125 And X < 153 And Y >= 38 And Y < 80 Then 'Second Hand
            ' With a two-handed item in the first hand, the second-hand box acts on that item,
            ' since DrawInv shows it in both boxes.
            If Diablo.It.FindItType(Diablo.Cr.CharVar.ItHand1).TwoHanded Then
                Diablo.Cr.CharVar.ItHand1 = ItemClick(Diablo.Cr.CharVar.ItHand1, "W", 1)
            Else
                Diablo.Cr.CharVar.ItHand2 = ItemClick(Diablo.Cr.CharVar.ItHand2, "S", 2)
            End If
            Diablo.Cr.CharVar.CharWeapPrefix = GetPrefix("W")
        ElseIf X >= 24 And X < 37 And Y >= 89 And Y < 103 Then  'Ring 1
            Diablo.Cr.CharVar.ItRing1 = ItemClick(Diablo.Cr.CharVar.ItRing1, "R", 0)
        ElseIf X >= 124 And X < 137 And Y >= 89 And Y < 103 Then   'Ring 2
            Diablo.Cr.CharVar.ItRing2 = ItemClick(Diablo.Cr.CharVar.ItRing2, "R", 0)
        ElseIf X >= 8 And X < 37 And Y >= 10 And Y < 26 Then    'Drop
            If SelectedItem <> 0 Then
                Diablo.Mp.AddTreasure((Diablo.Mn.GameVars.ScrLhsX + Diablo.Mn.GameVars.CharX), (Diablo.Mn.GameVars.ScrTopY + Diablo.Mn.GameVars.CharY), SelectedItem) : SelectedItem = 0
            End If
        ElseIf X >= 124 And X < 153 And Y >= 10 And Y < 26 Then    'Use
            ' UseItem returns 0 for a consumed item and the item number otherwise, so a potion
            ' used from the hand stops being held while other items stay held.
            If SelectedItem <> 0 Then SelectedItem = UseItem(SelectedItem)
        Else
            For j = 0 To 3
                For i = 0 To 9
                    ' Each inventory cell is 14 pixels plus a half pixel gap, so columns are 14.5
                    ' apart: column 2 covers X 37 to 51. Rows are 14 pixels apart, starting at Y
                    ' 112.
                    If X >= 8 + i * 14 + i / 2 And X < 8 + (i + 1) * 14 + (i + 1) / 2 And Y >= 111 + j * 14 + 1 And Y < 111 + (j + 1) * 14 + 1 Then
                        InvItClick(Diablo.Cr.CharVar.InvCells(i, j), i, j)
                    End If
                Next
            Next
        End If
        'Redraw things
        If ReDrawVar Then
            ReDrawVar = False : Diablo.Cr.CalcStats() : Diablo.Cr.CalcAC() : Diablo.Cr.CalcDam() : DrawMenus() : Diablo.Mn.DrawMainBottom(True) : WriteItemInfo(SelectedItem) : Diablo.Dr.DrawToScreen()
        End If
    End Sub

    ''' <summary>
    ''' Merges gold item ItemNo into the first grid stack below 5000, scanning anchors row by row;
    ''' AddX and AddY at -1 mean any column or row, otherwise only that cell is tried. A full merge
    ''' empties ItemNo (Count 0, ItType "") and returns True. On overflow the stack is capped at
    ''' 5000, ItemNo keeps the rest and the result is False, so the caller places the remainder as
    ''' its own item: 4800 plus 500 leaves the stack at 5000 and the item at 300.
    ''' </summary>
    Function AddInvGold(ByVal ItemNo As Short, Optional ByVal AddX As SByte = -1, Optional ByVal AddY As SByte = -1) As Boolean
        Dim X As Byte, Y As Byte

        For Y = 0 To 3
            If Y = AddY Or AddY = -1 Then
                For X = 0 To 9
                    If (X = AddX Or AddX = -1) Then
                        ' Only positive anchor cells are looked up, so a given AddX, AddY that
                        ' falls on a cover cell of a stack finds nothing to merge with.
                        If Diablo.Cr.CharVar.InvCells(X, Y) > 0 Then
                            If Diablo.It.ItemList(Diablo.Cr.CharVar.InvCells(X, Y)).ItType = "Gold" Then
                                ' Full stacks are skipped; the first stack below the limit takes
                                ' as much as fits, and the search ends there either way.
                                If Diablo.It.ItemList(Diablo.Cr.CharVar.InvCells(X, Y)).Count < 5000 Then
                                    Diablo.It.ItemList(Diablo.Cr.CharVar.InvCells(X, Y)).Count += Diablo.It.ItemList(ItemNo).Count
                                    If Diablo.It.ItemList(Diablo.Cr.CharVar.InvCells(X, Y)).Count > 5000 Then
                                        Diablo.It.ItemList(ItemNo).Count = Diablo.It.ItemList(Diablo.Cr.CharVar.InvCells(X, Y)).Count - 5000
                                        Diablo.It.ItemList(Diablo.Cr.CharVar.InvCells(X, Y)).Count = 5000
                                        Return False
                                    Else : Diablo.It.ItemList(ItemNo).Count = 0 : Diablo.It.ItemList(ItemNo).ItType = ""
                                    End If
                                    Return True
                                End If
                            End If
                        End If
                    End If
                Next X
            End If
        Next Y

        Return False
    End Function
    ''' <summary>
    ''' Returns the item number the equipment slot should hold after a tap: ItemNo is what it holds
    ''' now, ItemClass the slot letter for ClassCheck, and NoTwoHanded 1 for the first hand, 2 for
    ''' the second, 0 for other slots. An empty slot tapped with nothing held never assigns the
    ''' result, so it returns 0. ReDrawVar is set whenever something is picked up, swapped or
    ''' placed.
    ''' </summary>
    Function ItemClick(ByVal ItemNo As Short, ByVal ItemClass As String, ByVal NoTwoHanded As Byte) As Short
        If ItemNo <> 0 Then
            If SelectedItem = 0 Then    'If a item is selected then redraw upper menu
                Diablo.Mn.SoundPlay("inv\invgrab.wav")
                SelectedItem = ItemNo : ItemClick = 0 : ReDrawVar = True
            ElseIf Not ClassCheck(SelectedItem, ItemClass) Then  'Else see if the selected item can be put there
                ItemClick = ItemNo     'not allowed so don't draw
            Else
                If NoTwoHanded = 1 Then  'Can the other hand be used
                    ' A two-handed item enters the first hand only while the second is empty, and
                    ' the second hand refuses two-handed items outright. A refusal leaves both the
                    ' slot and the held item unchanged.
                    If Diablo.It.FindItType(SelectedItem).TwoHanded And Not Diablo.Cr.CharVar.ItHand2 = 0 Then
                        ItemClick = ItemNo : Exit Function
                    End If
                ElseIf NoTwoHanded = 2 Then
                    If Diablo.It.FindItType(SelectedItem).TwoHanded Then
                        ItemClick = ItemNo : Exit Function
                    End If
                End If
                ' Swap: the slot takes the held item and the item it held becomes the held one.
                Dim tempsh As Short = SelectedItem   'Items are same type so switch
                SelectedItem = ItemNo : ItemClick = tempsh
                PlayInvSound(tempsh)
                Diablo.Cr.CalcStats() : Diablo.Cr.CalcAC() : Diablo.Cr.CalcDam()
                ReDrawVar = True
            End If
        ElseIf SelectedItem <> 0 Then  'if there is no dropped item then can drop selected item
            If Not ClassCheck(SelectedItem, ItemClass) Then  'Else see if the selected item can be put there
                ItemClick = ItemNo     'not allowed so don't draw
            Else
                If NoTwoHanded = 1 Then  'Can the other hand be used
                    If Diablo.It.FindItType(SelectedItem).TwoHanded And Not Diablo.Cr.CharVar.ItHand2 = 0 Then
                        ItemClick = ItemNo : Exit Function
                    End If
                ElseIf NoTwoHanded = 2 Then
                    If Diablo.It.FindItType(SelectedItem).TwoHanded Then
                        ItemClick = ItemNo : Exit Function
                    End If
                End If
                ItemClick = SelectedItem
                PlayInvSound(SelectedItem) : SelectedItem = 0
                Diablo.Cr.CalcStats() : Diablo.Cr.CalcAC() : Diablo.Cr.CalcDam()
                ReDrawVar = True
            End If
        End If
    End Function
    ''' <summary>
    ''' Handles a tap on grid cell (InvX, InvY), where ItemNo is the raw cell value. With nothing
    ''' held, the tapped item is picked up and its cells freed; a held item is placed into an empty
    ''' cell, or swapped with the tapped one when it fits there. ReDraw is set only when something
    ''' moved, and only the right pane and bottom bar are then repainted.
    ''' </summary>
    Sub InvItClick(ByVal ItemNo As Short, ByVal InvX As Byte, ByVal InvY As Byte)
        Dim MoveOK As Boolean, ReDraw As Boolean
        Dim AnchorX As Byte = InvX, AnchorY As Byte = InvY

        MoveOK = False : ReDraw = False
        ' Cover cells store -ItemNo, so the sign is dropped and a tap anywhere on an item acts on
        ' the whole item; RemoveFromInv then finds its anchor by the positive number.
        If ItemNo < 0 Then ItemNo = -1 * ItemNo

        If ItemNo <> 0 Then
            If SelectedItem = 0 Then  'An item is in both places so move the selected items
                SelectedItem = ItemNo : Diablo.Mn.SoundPlay("inv\invgrab.wav") : RemoveFromInv(ItemNo) : ReDraw = True
            Else  'An item is selected and one is already in the inv so see if they can be switched
                Dim MoveItem As Short = SelectedItem : SelectedItem = ItemNo  'so switch the clicked on with moving
                ' Tapping gold while holding an item only tries AddToInvCell on that cell: held
                ' gold merges into the tapped stack, and anything else fails because the cell is
                ' taken. After a partial merge the held gold keeps the leftover count and stays
                ' held.
                If Diablo.It.ItemList(ItemNo).ItType = "Gold" Then
                    MoveOK = AddToInvCell(MoveItem, InvX, InvY)
                    If MoveOK Then SelectedItem = 0
                Else
                    ' The clicked item leaves the grid before the held one is tried, so the held
                    ' item may reuse its space. If that fails, the clicked item is put back at its
                    ' own anchor, and the held item stays selected.
                    For Y As Byte = 0 To 3
                        For X As Byte = 0 To 9
                            ' The scan keeps the cell holding +ItemNo, the anchor, so a tap on a
                            ' cover cell still puts the item back at its own top-left if the swap
                            ' fails.
                            If Diablo.Cr.CharVar.InvCells(X, Y) = ItemNo Then AnchorX = X : AnchorY = Y
                        Next
                    Next
                    ' The held item's anchor goes at the tapped cell, not at the removed item's
                    ' anchor, so its whole rectangle must fit from there.
                    RemoveFromInv(ItemNo) : MoveOK = AddToInvCell(MoveItem, InvX, InvY)
                End If
                If Not MoveOK Then
                    ' Gold is never put back here, as the gold branch never removed it.
                    If Diablo.It.ItemList(ItemNo).ItType <> "Gold" Then MoveOK = AddToInvCell(ItemNo, AnchorX, AnchorY)
                    SelectedItem = MoveItem
                Else : ReDraw = True : PlayInvSound(MoveItem)
                End If
            End If
        ElseIf SelectedItem <> 0 Then  'No item but a moved item so possibly move
            ' Placing into an empty cell anchors the held item there; it fails, leaving the item
            ' held, if any cell of its rectangle is taken or it runs past row 3 or column 9.
            MoveOK = AddToInvCell(SelectedItem, InvX, InvY)
            If MoveOK Then
                PlayInvSound(SelectedItem)
                SelectedItem = 0 : ReDraw = True
            End If
        End If

        If ReDraw Then
            DrawInv() : Diablo.Mn.DrawMainBottom(True) : WriteItemInfo(SelectedItem) : Diablo.Dr.DrawToScreen()
        End If
    End Sub

    ''' <summary>
    ''' Clears the rectangle anchored at the cell holding +ItemNo, using the item type's width and
    ''' height. Only the anchor matches, as the other cells hold -ItemNo, so the cleared area is
    ''' exactly what AddToInv or AddToInvCell filled.
    ''' </summary>
    Sub RemoveFromInv(ByVal ItemNo As Short)
        Dim X As Byte, Y As Byte, CheckXAdj As Byte, CheckYAdj As Byte, HeiAdd As Byte, WidAdd As Byte

        HeiAdd = Diablo.It.FindItType(ItemNo).InvHei : WidAdd = Diablo.It.FindItType(ItemNo).InvWid
        For Y = 0 To 3
            For X = 0 To 9
                If Diablo.Cr.CharVar.InvCells(X, Y) = ItemNo Then
                    For CheckXAdj = 0 To WidAdd - 1
                        For CheckYAdj = 0 To HeiAdd - 1
                            Diablo.Cr.CharVar.InvCells(X + CheckXAdj, Y + CheckYAdj) = 0
                        Next CheckYAdj
                    Next CheckXAdj
                End If
            Next X
        Next Y
    End Sub

    ''' <summary>
    ''' Places an item with its anchor at (InvX, InvY) and returns True, or returns False with the
    ''' grid untouched. Gold is first offered only to a stack anchored at that very cell. The checks
    ''' are AddToInv's at a single spot: first the column going down, then each column across, with
    ''' the AndAlso guard keeping reads within row 3.
    ''' </summary>
    Function AddToInvCell(ByVal ItemNo As Short, ByVal InvX As Byte, ByVal InvY As Byte) As Boolean
        Dim X As Byte, Y As Byte, XOK As Boolean, YOK As Boolean, WidAdd As Byte, HeiAdd As Byte

        If Diablo.It.ItemList(ItemNo).ItType = "Gold" Then
            If AddInvGold(ItemNo, InvX, InvY) Then Return True
        End If

        HeiAdd = Diablo.It.FindItType(ItemNo).InvHei : WidAdd = Diablo.It.FindItType(ItemNo).InvWid
        XOK = True : YOK = True : AddToInvCell = False

        For X = 0 To HeiAdd - 1
            If InvY + X > 3 Then  'Will it fit on the screen
                XOK = False : Exit For
            ElseIf Diablo.Cr.CharVar.InvCells(InvX, InvY + X) Then
                XOK = False : Exit For
            End If
        Next X
        For X = 0 To WidAdd - 1
            If InvX + X > 9 Then  'Will it fit on the screen
                YOK = False : Exit For
            ElseIf XOK AndAlso ColumnTaken(InvX + X, InvY, HeiAdd) Then
                YOK = False : Exit For
            End If
        Next X
        If XOK And YOK Then
            For X = 0 To WidAdd - 1
                For Y = 0 To HeiAdd - 1
                    Diablo.Cr.CharVar.InvCells(InvX + X, InvY + Y) = -1 * ItemNo
                Next Y
            Next X
            ' As in AddToInv, the anchor is written after the fill so it replaces the -ItemNo
            ' there.
            Diablo.Cr.CharVar.InvCells(InvX, InvY) = ItemNo : AddToInvCell = True
        End If
    End Function

    ''' <summary>
    ''' Tells whether item ItemNo may go into a slot of class letter ItemClass and meets its stat
    ''' requirements. Most slots accept an item when its type's GrPicNo name is in a fixed list; the
    ''' letters W, B and T accept any type with nonzero MinDam. An unknown letter returns False, and
    ''' RequirementsCheck runs only after a class match.
    ''' </summary>
    Function ClassCheck(ByVal ItemNo As Short, ByVal ItemClass As String) As Boolean
        ClassCheck = False

        If ItemClass = "H" Then 'Helm
            If Diablo.It.FindItType(ItemNo).GrPicNo = "He012.gif" Or Diablo.It.FindItType(ItemNo).GrPicNo = "Cr012.gif" Then ClassCheck = True

        ElseIf ItemClass = "N" Then 'Necklace
            If Diablo.It.FindItType(ItemNo).GrPicNo = "Am012.gif" Then ClassCheck = True

        ElseIf ItemClass = "A" Then 'Armour
            If Diablo.It.FindItType(ItemNo).GrPicNo = "La012.gif" Or Diablo.It.FindItType(ItemNo).GrPicNo = "Ar014.gif" Then ClassCheck = True

        ElseIf ItemClass = "W" Or ItemClass = "B" Or ItemClass = "T" Then 'Weapon
            If Diablo.It.FindItType(ItemNo).MinDam <> 0 Then ClassCheck = True
        ElseIf ItemClass = "S" Then
            If Diablo.It.FindItType(ItemNo).GrPicNo = "Ws012.gif" Or Diablo.It.FindItType(ItemNo).GrPicNo = "Sh012.gif" Then ClassCheck = True

        ElseIf ItemClass = "R" Then 'Ring
            If Diablo.It.FindItType(ItemNo).GrPicNo = "Ri012.gif" Then ClassCheck = True
        End If

        If ClassCheck Then ClassCheck = RequirementsCheck(ItemNo)
    End Function
    ''' <summary>
    ''' Parses the item type's Requirements, upper-cased, for a number written before STR, DEX and
    ''' MAG, and returns True only when every listed stat is met by CurrStr, CurrDex or CurrMag. An
    ''' empty string passes, while a non-empty string naming none of the three returns False, as
    ''' Allowed starts False.
    ''' </summary>
    Function RequirementsCheck(ByVal ItemNo As Short) As Boolean
        Dim tempsh As Short, Reqs As String = Diablo.It.FindItType(ItemNo).Requirements.ToUpper, tempby As Byte

        Dim Allowed As Boolean = False
        If Reqs = "" Then Return True
        If Reqs.IndexOf("STR") > 0 Then
            ' tempsh points 3 characters before the keyword, and the three cases read a two- or
            ' three-digit number. "30 STR": keyword at 3, tempsh 0, reads "30". "20 STR 25 DEX"
            ' for DEX: keyword at 10, tempsh 7, the character at 6 is a space, so it reads 2
            ' characters from 7, "25". "100 STR": keyword at 4, tempsh 1, the character at 0 is
            ' "1", so it reads 3 characters from 0, "100".
            tempsh = Reqs.IndexOf("STR") - 3  'Get start of starting space
            If tempsh = 0 Then
                tempby = CInt(Reqs.Substring(0, Reqs.IndexOf("STR") - 1))
            ElseIf Reqs.Substring(tempsh - 1, 1) = " " Then
                tempby = CInt(Reqs.Substring(tempsh, Reqs.IndexOf("STR") - tempsh - 1))
            Else : tempby = CInt(Reqs.Substring(tempsh - 1, Reqs.IndexOf("STR") - tempsh))
            End If
            If tempby <= Diablo.Cr.CharVar.CurrStr Then Allowed = True
        End If
        If Reqs.IndexOf("DEX") > 0 Then
            tempsh = Reqs.IndexOf("DEX") - 3  'Get start of starting space
            If tempsh = 0 Then
                tempby = CInt(Reqs.Substring(0, Reqs.IndexOf("DEX") - 1))
            ElseIf Reqs.Substring(tempsh - 1, 1) = " " Then
                tempby = CInt(Reqs.Substring(tempsh, Reqs.IndexOf("DEX") - tempsh - 1))
            Else : tempby = CInt(Reqs.Substring(tempsh - 1, Reqs.IndexOf("DEX") - tempsh))
            End If
            ' A met DEX keeps Allowed as STR left it, or sets it when no STR is listed; an unmet
            ' DEX clears it. MAG follows the same rule, so any unmet requirement leaves the result
            ' False.
            If tempby <= Diablo.Cr.CharVar.CurrDex Then Allowed = Allowed Or Reqs.IndexOf("STR") <= 0 Else Allowed = False
        End If
        If Reqs.IndexOf("MAG") > 0 Then
            tempsh = Reqs.IndexOf("MAG") - 3  'Get start of starting space
            If tempsh = 0 Then
                tempby = CInt(Reqs.Substring(0, Reqs.IndexOf("MAG") - 1))
            ElseIf Reqs.Substring(tempsh - 1, 1) = " " Then
                tempby = CInt(Reqs.Substring(tempsh, Reqs.IndexOf("MAG") - tempsh - 1))
            Else : tempby = CInt(Reqs.Substring(tempsh - 1, Reqs.IndexOf("MAG") - tempsh))
            End If
            If tempby <= Diablo.Cr.CharVar.CurrMag Then Allowed = Allowed Or (Reqs.IndexOf("STR") <= 0 And Reqs.IndexOf("DEX") <= 0) Else Allowed = False
        End If
        Return Allowed
    End Function

    ''' <summary>
    ''' Returns the one-letter picture code for the body armour when passed "A", or for the hands
    ''' otherwise. Armour maps mail types to "m", plate types to "h" and any other type to "l". For
    ''' hands: both empty is "n", only the second filled is "u", then axes "a", bows "b", staves
    ''' "t", the club group "m" alone or "h" with a second-hand item, and any other type "s" alone
    ''' or "d" with one. Every hand case also calls GetAttFrames with the same letter.
    ''' </summary>
    Function GetPrefix(ByVal PrefixType As String) As String
        Dim ItemType As String = ""

        If PrefixType = "A" Then
            Select Case Diablo.It.ItemList(Diablo.Cr.CharVar.ItBody).ItType
                Case "Ring Mail", "Chain Mail", "Scale Mail", "Splint Mail" : ItemType = "m"
                Case "Breast Plate", "Plate Mail", "Field Plate", "Gothic Plate", "Full Plate Mail" : ItemType = "h"
                Case Else : ItemType = "l" '"Buff", "Quilted", "Leather", "Hard Leather", "Studded Leather", "Soft Leather"
            End Select
        Else
            If Diablo.Cr.CharVar.ItHand1 = 0 Then
                If Diablo.Cr.CharVar.ItHand2 = 0 Then : ItemType = "n" : GetAttFrames("n")
                Else : ItemType = "u" : GetAttFrames("u")
                End If
            Else
                Select Case Diablo.It.ItemList(Diablo.Cr.CharVar.ItHand1).ItType
                    Case "Small Axe", "Axe", "Large Axe", "Broad Axe", "Battle Axe", "Great Axe" : ItemType = "a" : GetAttFrames("a")
                    Case "Short Bow", "Long Bow", "Hunter's Bow", "Composite Bow", "Short Battle Bow", "Long Battle Bow", "Short War Bow", "Long War Bow" : ItemType = "b" : GetAttFrames("b")
                    Case "Club", "Spiked Club", "Mace", "Morning Star", "Flail", "War Hammer", "Maul"
                        If Diablo.Cr.CharVar.ItHand2 = 0 Then : ItemType = "m" : GetAttFrames("m")
                        Else : ItemType = "h" : GetAttFrames("h")
                        End If
                    Case "Short Staff", "Long Staff", "Composite Staff", "Quarter Staff", "War Staff" : ItemType = "t" : GetAttFrames("t")
                    Case Else 'Knife, Short Sword, Dagger, Scimitar, Sabre
                        If Diablo.Cr.CharVar.ItHand2 = 0 Then : ItemType = "s" : GetAttFrames("s")
                        Else : ItemType = "d" : GetAttFrames("d")
                        End If
                End Select
            End If
        End If

        Return ItemType
    End Function

    Sub WriteItemInfo(ByVal ItemNo As Short)
        If ItemNo = 0 Then Exit Sub
        Dim CItem As Items.ItemVar, CItType As String, CurrY As Short

        CItem = Diablo.It.ItemList(ItemNo)
        CItType = Diablo.It.FindItType(ItemNo).ItemClass

        CurrY = 195
        If CItem.Affects = "" Then
            Diablo.Dr.WriteGametext(CItem.ItName, 161 - 4 * (CItem.ItName.Length / 2), CurrY, GameFont.RoyalNew7, Color.White)
        Else
            If Not CItem.Identified Then
                If CItem.ItName.IndexOf("(U)") > 0 Then
                    Diablo.Dr.WriteGametext(CItem.ItType, 161 - 4 * (CItem.ItType.Length / 2), CurrY, GameFont.RoyalNew7, Color.Gold)
                Else : Diablo.Dr.WriteGametext(CItem.ItType, 161 - 4 * (CItem.ItType.Length / 2), CurrY, GameFont.RoyalNew7, Color.SteelBlue)
                End If
            Else
                If CItem.ItName.IndexOf("(U)") > 0 Then
                    Diablo.Dr.WriteGametext(CItem.ItName, 161 - 4 * (CItem.ItName.Length / 2), CurrY, GameFont.RoyalNew7, Color.Gold)
                Else : Diablo.Dr.WriteGametext(CItem.ItName, 161 - 4 * (CItem.ItName.Length / 2), CurrY, GameFont.RoyalNew7, Color.SteelBlue)
                End If
            End If
        End If
        CurrY += 8

        If CItType = "W" Or CItType = "T" Or CItType = "B" Then
            ' Len is multiplied by 4 before halving, which centres the same way: a 20-character
            ' line starts at 161 - 40 = 121.
            Diablo.Dr.WriteGametext("Damage :   " & CItem.MinDam & " - " & CItem.MaxDam, 161 - 4 * Len("Damage :   " & CItem.MinDam & " - " & CItem.MaxDam) / 2, CurrY, GameFont.RoyalNew7, Color.White)
            CurrY += 8
        ElseIf CItType = "A" Or CItType = "S" Then
            Diablo.Dr.WriteGametext("Armour Class :   " & CItem.AC, 161 - 4 * Len("Armour Class :   " & CItem.AC) / 2, CurrY, GameFont.RoyalNew7, Color.White)
            CurrY += 8
        ElseIf CItType = "G" Then
            Diablo.Dr.WriteGametext(CItem.Count, 161 - 4 * Len(CStr(CItem.Count)) / 2, CurrY, GameFont.RoyalNew7, Color.White)
            CurrY += 8
        End If

        If Diablo.It.FindItType(ItemNo).Durability <> 999 Then
            Diablo.Dr.WriteGametext("Durability :   " & CItem.CurrDurability & "/" & Diablo.It.FindItType(ItemNo).Durability, 161 - 4 * Len("Durability :   " & CItem.CurrDurability & "/" & Diablo.It.FindItType(ItemNo).Durability) / 2, CurrY, GameFont.RoyalNew7, Color.White)
            CurrY += 8
        End If

        If Diablo.It.FindItType(ItemNo).Requirements <> "" Then
            Diablo.Dr.WriteGametext("Requirements :   " & Diablo.It.FindItType(ItemNo).Requirements, 161 - 4 * Len("Requirements :   " & Diablo.It.FindItType(ItemNo).Requirements) / 2, CurrY, GameFont.RoyalNew7, Color.White)
            CurrY += 8
        End If

        Diablo.Dr.WriteGametext(CItem.Affects, 120, CurrY, GameFont.RoyalNew7, Color.White)
    End Sub
    ''' <summary>
    ''' Picks the placement sound from the type's ItemClass and, for armour and weapons, the item's
    ''' ItType; classes not listed play nothing. Mail and plate armour share one sound, and the club
    ''' group shares the staff sound.
    ''' </summary>
    Sub PlayInvSound(ByVal ItemNo As Short)
        Dim ItType As String = Diablo.It.ItemList(ItemNo).ItType, ItemClass As String = Diablo.It.FindItType(ItemNo).ItemClass

        If ItemClass = "H" Then
            Diablo.Mn.SoundPlay("inv\invcap.wav")
        ElseIf ItemClass = "A" Then
            Select Case ItType
                Case "Ring Mail", "Chain Mail", "Scale Mail", "Splint Mail" : Diablo.Mn.SoundPlay("inv\invharm.wav")
                Case "Breast Plate", "Plate Mail", "Field Plate", "Gothic Plate", "Full Plate Mail" : Diablo.Mn.SoundPlay("inv\invharm.wav")
                Case Else : Diablo.Mn.SoundPlay("inv\invlarm.wav")
            End Select
        ElseIf ItemClass = "W" Then 'Weapon
            Select Case ItType
                Case "Small Axe", "Axe", "Large Axe", "Broad Axe", "Battle Axe", "Great Axe" : Diablo.Mn.SoundPlay("inv\invaxe.wav")
                Case "Club", "Spiked Club", "Mace", "Morning Star", "Flail", "War Hammer", "Maul" : Diablo.Mn.SoundPlay("inv\invstaf.wav")
                Case Else : Diablo.Mn.SoundPlay("inv\invsword.wav")
            End Select
        ElseIf ItemClass = "B" Then
            Diablo.Mn.SoundPlay("inv\invbow.wav")
        ElseIf ItemClass = "T" Then
            Diablo.Mn.SoundPlay("inv\invstaf.wav")
        ElseIf ItemClass = "S" Then
            Diablo.Mn.SoundPlay("inv\invshiel.wav")
        ElseIf ItemClass = "J" Then
            Diablo.Mn.SoundPlay("inv\invring.wav")
        ElseIf ItemClass = "M" Then
            Diablo.Mn.SoundPlay("inv\invpot.wav")
        ElseIf ItemClass = "G" Then
            Diablo.Mn.SoundPlay("inv\gold.wav")
        ElseIf ItemClass = "O" Then
            Diablo.Mn.SoundPlay("inv\invbook.wav")
        ElseIf ItemClass = "C" Then
            Diablo.Mn.SoundPlay("inv\invscrol.wav")
        End If
    End Sub

    ''' <summary>
    ''' Returns what a belt slot holds after a tap. A character with CurrHP at or below 0 changes
    ''' nothing. While MainTimer is enabled the slot's item is used through UseItem, which returns 0
    ''' for a consumed potion. With the timer stopped, a tap picks up, swaps or places, but only
    ''' class "M" items may enter the belt; any other held item is refused and stays held.
    ''' </summary>
    Function BeltClick(ByVal ItemNo As Short) As Short
        If Diablo.Cr.CharVar.CurrHP <= 0 Then
            BeltClick = ItemNo
        ElseIf Diablo.Mn.MainTimer.Enabled Then
            BeltClick = UseItem(ItemNo)
        ElseIf ItemNo <> 0 Then
            If SelectedItem = 0 Then
                SelectedItem = ItemNo : BeltClick = 0
            Else
                If Diablo.It.FindItType(SelectedItem).ItemClass = "M" Then
                    Dim tempsh As Short = SelectedItem
                    SelectedItem = ItemNo : BeltClick = tempsh
                Else : BeltClick = ItemNo
                End If
            End If
        ElseIf SelectedItem Then
            If Diablo.It.FindItType(SelectedItem).ItemClass = "M" Then
                BeltClick = SelectedItem : SelectedItem = 0
            Else : BeltClick = ItemNo
            End If
        End If
    End Function
    ''' <summary>
    ''' Applies an item and returns what should remain: 0 when it is consumed, ItemNo when it has no
    ''' use here. Healing and mana potions add a random amount from 1/8 to 3/8 of the maximum,
    ''' scaled by a factor per class and capped at the maximum; full potions set the current value
    ''' to the maximum. The book branch (class "O") calls Ma.ReadBook and never assigns UseItem, so
    ''' it returns the default 0 like a used potion.
    ''' </summary>
    Function UseItem(ByVal ItemNo As Short) As Short
        Dim tempsng As Double, tempr As Random = New Random

        If Diablo.It.ItemList(ItemNo).ItType = "Healing Potion" Or Diablo.It.ItemList(ItemNo).ItType = "Potion of Healing" Then
            If Diablo.Cr.CharVar.CharPrefix = "w" Then  'Warrior
                tempsng = 2
            ElseIf Diablo.Cr.CharVar.CharPrefix = "r" Then 'Rogue
                tempsng = 1.5
            ElseIf Diablo.Cr.CharVar.CharPrefix = "s" Then 'Sorceror
                tempsng = 1
            End If
            ' Random.Next excludes its upper bound, hence the + 1. A warrior (factor 2) with MaxHP
            ' 80 draws from Next(20, 61), healing 20 to 60; a rogue (1.5) draws from Next(15, 46).
            ' A CharPrefix other than w, r or s leaves the factor at 0, giving Next(0, 1), which
            ' adds 0.
            Diablo.Cr.CharVar.CurrHP += tempr.Next(tempsng * (Diablo.Cr.CharVar.MaxHP / 8), (tempsng * (3 * (Diablo.Cr.CharVar.MaxHP / 8))) + 1)
            If Diablo.Cr.CharVar.CurrHP > Diablo.Cr.CharVar.MaxHP Then Diablo.Cr.CharVar.CurrHP = Diablo.Cr.CharVar.MaxHP
            UseItem = 0
        ElseIf Diablo.It.ItemList(ItemNo).ItType = "Mana Potion" Or Diablo.It.ItemList(ItemNo).ItType = "Potion of Mana" Then
            If Diablo.Cr.CharVar.CharPrefix = "w" Then  'Warrior
                tempsng = 1
            ElseIf Diablo.Cr.CharVar.CharPrefix = "r" Then 'Rogue
                tempsng = 1.5
            ElseIf Diablo.Cr.CharVar.CharPrefix = "s" Then 'Sorceror
                tempsng = 2
            End If
            Diablo.Cr.CharVar.CurrMana += tempr.Next(tempsng * (Diablo.Cr.CharVar.MaxMana / 8), (tempsng * (3 * (Diablo.Cr.CharVar.MaxMana / 8))) + 1)
            If Diablo.Cr.CharVar.CurrMana > Diablo.Cr.CharVar.MaxMana Then Diablo.Cr.CharVar.CurrMana = Diablo.Cr.CharVar.MaxMana
            UseItem = 0
        ElseIf Diablo.It.ItemList(ItemNo).ItType = "Potion of Full Healing" Then
            Diablo.Cr.CharVar.CurrHP = Diablo.Cr.CharVar.MaxHP
            UseItem = 0
        ElseIf Diablo.It.ItemList(ItemNo).ItType = "Potion of Full Mana" Then
            Diablo.Cr.CharVar.CurrMana = Diablo.Cr.CharVar.MaxMana
            UseItem = 0
        ElseIf Diablo.It.FindItType(ItemNo).ItemClass = "O" Then
            Diablo.Ma.ReadBook(ItemNo)
        Else : UseItem = ItemNo
        End If

        ' The bottom bar is repainted here only while MainTimer is stopped; LowerClick's belt path
        ' repaints it afterwards in either case.
        If Not Diablo.Mn.MainTimer.Enabled Then Diablo.Mn.DrawMainBottom(True)
    End Function

    ''' <summary>
    ''' Sets the attack length CAttFrames, the stand length CStandFrames and CharAttSpeed for the
    ''' class in CharPrefix and the weapon letter from GetPrefix. CharAttSpeed is a fixed total
    ''' divided by the frames actually shown, CAttFrames / FrameSkip, so speed times shown frames
    ''' equals that total: a rogue with an axe and FrameSkip 2 gets 650 / 11, about 59. An unknown
    ''' letter leaves CAttFrames and CharAttSpeed as they were.
    ''' </summary>
    Sub GetAttFrames(ByVal Weapon As String)   'Balance between look->speed
        ' Eight stand frames for every call, unless a warrior branch below raises it to 10.
        Diablo.Cr.CharVar.CStandFrames = 8

        If Diablo.Cr.CharVar.CharPrefix = "r" Then
            If Weapon = "a" Then
                Diablo.Cr.CharVar.CAttFrames = 22
                Diablo.Cr.CharVar.CharAttSpeed = 650 / (22 / Diablo.FrameSkip)
            ElseIf Weapon = "b" Then
                Diablo.Cr.CharVar.CAttFrames = 12
                Diablo.Cr.CharVar.CharAttSpeed = 350 / (12 / Diablo.FrameSkip)
            ElseIf Weapon = "d" Then
                Diablo.Cr.CharVar.CAttFrames = 18
                Diablo.Cr.CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
            ElseIf Weapon = "h" Then
                Diablo.Cr.CharVar.CAttFrames = 18
                Diablo.Cr.CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
            ElseIf Weapon = "m" Then
                Diablo.Cr.CharVar.CAttFrames = 18
                Diablo.Cr.CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
            ElseIf Weapon = "n" Then
                Diablo.Cr.CharVar.CAttFrames = 18
                Diablo.Cr.CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
            ElseIf Weapon = "s" Then
                Diablo.Cr.CharVar.CAttFrames = 18
                Diablo.Cr.CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
            ElseIf Weapon = "t" Then
                ' A rogue's staff attack is 16 frames with armour prefix "l" and 18 otherwise, so
                ' CharArmPrefix must already be current when this runs.
                If Diablo.Cr.CharVar.CharArmPrefix = "l" Then
                    Diablo.Cr.CharVar.CAttFrames = 16
                    Diablo.Cr.CharVar.CharAttSpeed = 550 / (16 / Diablo.FrameSkip)
                Else
                    Diablo.Cr.CharVar.CAttFrames = 18
                    Diablo.Cr.CharVar.CharAttSpeed = 550 / (18 / Diablo.FrameSkip)
                End If
            ElseIf Weapon = "u" Then
                Diablo.Cr.CharVar.CAttFrames = 18
                Diablo.Cr.CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
            End If

        ElseIf Diablo.Cr.CharVar.CharPrefix = "w" Then
            If Weapon = "a" Then
                Diablo.Cr.CharVar.CAttFrames = 20
                Diablo.Cr.CharVar.CStandFrames = 10
                Diablo.Cr.CharVar.CharAttSpeed = 500 / (20 / Diablo.FrameSkip)
            ElseIf Weapon = "b" Then
                Diablo.Cr.CharVar.CAttFrames = 16
                Diablo.Cr.CharVar.CharAttSpeed = 550 / (16 / Diablo.FrameSkip)
            ElseIf Weapon = "d" Then
                Diablo.Cr.CharVar.CAttFrames = 16
                Diablo.Cr.CharVar.CStandFrames = 10
                Diablo.Cr.CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
            ElseIf Weapon = "h" Then
                Diablo.Cr.CharVar.CAttFrames = 16
                Diablo.Cr.CharVar.CStandFrames = 10
                Diablo.Cr.CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
            ElseIf Weapon = "m" Then
                Diablo.Cr.CharVar.CStandFrames = 10
                ' A warrior's club-group attack takes 17 frames with armour prefix "h" and 16
                ' otherwise, again reading the current CharArmPrefix.
                If Diablo.Cr.CharVar.CharArmPrefix = "h" Then
                    Diablo.Cr.CharVar.CAttFrames = 17
                    Diablo.Cr.CharVar.CharAttSpeed = 450 / (17 / Diablo.FrameSkip)
                Else
                    Diablo.Cr.CharVar.CAttFrames = 16
                    Diablo.Cr.CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
                End If
            ElseIf Weapon = "n" Then
                Diablo.Cr.CharVar.CStandFrames = 10
                Diablo.Cr.CharVar.CAttFrames = 16
                Diablo.Cr.CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
            ElseIf Weapon = "s" Then
                Diablo.Cr.CharVar.CStandFrames = 10
                Diablo.Cr.CharVar.CAttFrames = 16
                Diablo.Cr.CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
            ElseIf Weapon = "t" Then
                Diablo.Cr.CharVar.CStandFrames = 10
                Diablo.Cr.CharVar.CAttFrames = 16
                Diablo.Cr.CharVar.CharAttSpeed = 550 / (16 / Diablo.FrameSkip)
            ElseIf Weapon = "u" Then
                Diablo.Cr.CharVar.CStandFrames = 10
                Diablo.Cr.CharVar.CAttFrames = 16
                Diablo.Cr.CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
            End If

        ElseIf Weapon = "a" Then      'Sorcs
            Diablo.Cr.CharVar.CAttFrames = 24
            Diablo.Cr.CharVar.CharAttSpeed = 800 / (24 / Diablo.FrameSkip)
        ElseIf Weapon = "b" Then
            Diablo.Cr.CharVar.CAttFrames = 20
            Diablo.Cr.CharVar.CharAttSpeed = 800 / (20 / Diablo.FrameSkip)
        ElseIf Weapon = "d" Then
            Diablo.Cr.CharVar.CAttFrames = 16
            Diablo.Cr.CharVar.CharAttSpeed = 600 / (16 / Diablo.FrameSkip)
        ElseIf Weapon = "h" Then
            Diablo.Cr.CharVar.CAttFrames = 16
            Diablo.Cr.CharVar.CharAttSpeed = 600 / (16 / Diablo.FrameSkip)
        ElseIf Weapon = "m" Then
            Diablo.Cr.CharVar.CAttFrames = 16
            Diablo.Cr.CharVar.CharAttSpeed = 600 / (16 / Diablo.FrameSkip)
        ElseIf Weapon = "n" Then
            Diablo.Cr.CharVar.CAttFrames = 20
            Diablo.Cr.CharVar.CharAttSpeed = 450 / (20 / Diablo.FrameSkip)
        ElseIf Weapon = "s" Then
            Diablo.Cr.CharVar.CAttFrames = 16
            Diablo.Cr.CharVar.CharAttSpeed = 600 / (16 / Diablo.FrameSkip)
        ElseIf Weapon = "t" Then
            Diablo.Cr.CharVar.CAttFrames = 16
            Diablo.Cr.CharVar.CharAttSpeed = 600 / (16 / Diablo.FrameSkip)
        ElseIf Weapon = "u" Then
            Diablo.Cr.CharVar.CAttFrames = 16
            Diablo.Cr.CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
        End If
    End Sub

    ''' <summary>
    ''' Sums Count over every gold item anchored in the grid; cover cells are negative and skipped,
    ''' so each stack counts once. Gold held in SelectedItem, or anywhere outside the grid, is not
    ''' counted.
    ''' </summary>
    Function CalcGold() As Long
        Dim TotGold As Long, X As Byte, Y As Byte

        For Y = 0 To 3
            For X = 0 To 9
                If Diablo.Cr.CharVar.InvCells(X, Y) > 0 Then
                    If Diablo.It.ItemList(Diablo.Cr.CharVar.InvCells(X, Y)).ItType = "Gold" Then
                        TotGold += Diablo.It.ItemList(Diablo.Cr.CharVar.InvCells(X, Y)).Count
                    End If
                End If
            Next
        Next

        Return TotGold
    End Function

End Class
