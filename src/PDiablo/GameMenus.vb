' Runs the in-game menu panels and the carried-item system: the character sheet, spell book, quest
' log and inventory, plus the eight-slot belt. LowerClick and UpperClick turn taps on the control
' bar and panels into state changes. Those changes pass through ItemClick, InvItClick,
' AddToInvCell and the gold helpers, and then DrawMenus, DrawInv and WriteItemInfo repaint. The
' open-panel flags, SelectedItem (the held item) and ReDrawVar are shared module state. Opening a
' panel stops MainTimer and records the sprite prefixes, and CloseMenus must then run to restart
' play, reload changed sprites and drop any held item. The inventory is a 10-by-4 grid in
' CharVar.InvCells: each item's top-left cell holds its ItemList index, and every other cell it
' covers holds the negated index.
Namespace PDiablo
Public Module GameMenus

    ''' <summary>
    ''' When SellItem or RepairItem is set, DrawInv labels the left action box Sell or Repair,
    ''' InvClick sells or repairs the held item instead of dropping it, and WriteItemInfo appends a
    ''' price to the name. CloseMenus clears both flags.
    ''' </summary>
    Public SellItem As Boolean = False
    Public RepairItem As Boolean = False

    ''' <summary>
    ''' Panel backgrounds loaded once by LoadGameMenus. CharScr's width, divided by ResType, is also
    ''' the boundary that splits clicks and drawing between the left panel and the right panel, so
    ''' CharScr must be loaded before any click or draw here.
    ''' </summary>
    Private CharScr, InvScr, SpellScr, QuestScr, StatsUp As Image

    ''' <summary>
    ''' The left side shows the character sheet when CharScrOpen is set and the spell book
    ''' otherwise. The right side shows the inventory when InvScrOpen is set and the quest log
    ''' otherwise. LowerClick sets them in pairs, one per side, and CloseMenus clears all four.
    ''' </summary>
    Private CharScrOpen, InvScrOpen, SpellScrOpen, QuestScrOpen As Boolean
    ''' <summary>
    ''' Set by ItemClick and InvClick when an equip, drop or use changed something. InvClick checks
    ''' it at its end, recalculates stats, repaints once, and clears it.
    ''' </summary>
    Private ReDrawVar As Boolean
    ''' <summary>
    ''' ItemList index of the item the player has picked up and is holding, or 0 for none.
    ''' ItemClick, InvItClick and BeltClick take or swap it, WriteItemInfo shows it, and CloseMenus
    ''' drops it on the ground if it is still held.
    ''' </summary>
    Private SelectedItem As Int16

    ''' <summary>
    ''' Spell icons cut from one strip by LoadGameMenus and drawn by DrawSpellBook at each learned
    ''' spell's row.
    ''' </summary>
    Public SpellBtns() As Image
    ''' <summary>
    ''' Current spell book tab, 1 to 4 as UpperClick sets it. A row r on page p picks spell 7 * (p -
    ''' 1) + r, so page 2 row 3 is spell 10.
    ''' </summary>
    Private SpellBookPage As Byte = 1

    ''' <summary>
    ''' Sprite prefixes captured when a menu opens (CharPicPrefix also by DrawMenus). CloseMenus
    ''' compares them with the current prefixes so it reloads only the sprite sets that changed. It
    ''' then resets them to empty, which marks them for capture at the next open.
    ''' </summary>
    Private CharPicPrefix, MagPicPrefix, MagRangedPic As String
    ''' <summary>
    ''' Set by a Scroll of Identify in UseItem. The next tap on an equipped slot or on a grid item
    ''' marks that item identified and clears the flag, instead of moving the item.
    ''' </summary>
    Private IdentifyIt As Boolean = False

    ''' <summary>
    ''' This loads the panel images and cuts the spell icon strip. The class's inventory picture and
    ''' the closed panels are set at every game start; the rest loads once, as CharScr doubles as
    ''' the loaded flag.
    ''' </summary>
    Public Sub LoadGameMenus()
        InvScr = DiabGetImage("Main\Inv" & CharVar.CharPrefix & ".gif")
        CharScrOpen = False
        InvScrOpen = False
        SpellScrOpen = False
        QuestScrOpen = False
        SelectedItem = 0

        'If gameMenus has already been loaded then exit sub
        If CharScr IsNot Nothing Then Return

        CharScr = DiabGetImage("Main\Char.gif")
        SpellScr = DiabGetImage("Main\SpellBk.gif")
        QuestScr = DiabGetImage("Main\Quest.gif")
        StatsUp = DiabGetImage("Main\LvlButton.gif")

        ' The array has indices 0 to 42, but the loops below fill only 0 to 41, so the last entry
        ' stays Nothing.
        ReDim SpellBtns(42)

        ' A full collection runs, with pending finalizers awaited, before the large icon strip is
        ' loaded and again after it is cut, so images released earlier are reclaimed around the
        ' peak.
        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()

        Dim SpellImg As Image = DiabGetImage("Main\sp.png")
        Dim counter As Byte
        ' At ResType 1 the icons are stepped 18.5 apart and cut 19 by 19. Otherwise they are
        ' stepped 37 apart and cut 37 by 38. Icon 3 therefore starts at 55.5 in the first case and
        ' at 111 in the second.
        If Diablo.ResType = 1 Then
            For counter = 0 To 41
                SpellBtns(counter) = GetPicSection(SpellImg, 18.5 * counter, 0, 19, 19)
            Next
        Else
            For counter = 0 To 41
                SpellBtns(counter) = GetPicSection(SpellImg, 37 * counter, 0, 37, 38)
            Next
        End If
        ' The strip itself is disposed once all 42 icons have been cut from it.
        SpellImg.Dispose()
        SpellImg = Nothing

        System.GC.Collect()
        System.GC.WaitForPendingFinalizers()

    End Sub

    ''' <summary>
    ''' Handles a tap on the bottom control bar. ActY is a screen coordinate and is turned into Y
    ''' relative to the bar's top. X is used as given. Both are compared against layout numbers
    ''' multiplied by ResType. The left button column at X 3 to 41 holds the character, quest and
    ''' main menu buttons. The right column at X 279 to 316 holds the inventory, spell book and
    ''' spell buttons. Between them, the belt row spans Y 3 to 18.
    ''' </summary>
    Public Sub LowerClick(ByVal X As Int16, ByVal ActY As Int16)

        ' MainTop's height minus one is the bar's top edge. With a MainTop 100 high, a tap at ActY
        ' 110 gives Y 11, which falls in the first button row (4 to 15 at ResType 1).
        Dim Y As Int16 = ActY - (Map.MainTop.Height - 1)

        'Change screens if button is clicked
        If X >= 3 * Diablo.ResType And X < 41 * Diablo.ResType Then
            If Y >= 4 * Diablo.ResType And Y < 15 * Diablo.ResType Then
                'Char Button Clicked
                If CharScrOpen Then
                    CloseMenus()
                    Exit Sub
                Else
                    ' With the spell book closed, nothing on the left is open, so the sheet opens
                    ' with the inventory beside it and the main timer stops. With the spell book
                    ' open, the sheet takes its place on the left and the right panel keeps what
                    ' it shows.
                    If SpellScrOpen = False Then
                        MainTimer.Enabled = False
                        CharScrOpen = True
                        InvScrOpen = True
                    Else
                        CharScrOpen = True
                        SpellScrOpen = False
                    End If
                    ' Prefixes are captured only while empty. The value recorded at the first
                    ' opening therefore survives later panel switches until CloseMenus compares
                    ' and clears it. The same capture repeats for each button below.
                    If CharPicPrefix = "" Then
                        CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
                        MagPicPrefix = Magic.CharMagPrefix
                        MagRangedPic = Magic.MagRangedPic
                    End If
                    DrawMenus()
                End If
            ElseIf Y >= 17 * Diablo.ResType And Y < 28 * Diablo.ResType Then
                'Quest Button Clicked
                If QuestScrOpen Then
                    CloseMenus()
                    Exit Sub
                Else
                    ' If the inventory is closed, the quest log opens with the spell book on the
                    ' left and the timer stops. Otherwise the log replaces the inventory and the
                    ' left panel stays as it is.
                    If InvScrOpen = False Then
                        MainTimer.Enabled = False
                        QuestScrOpen = True
                        SpellScrOpen = True
                    Else
                        QuestScrOpen = True
                        InvScrOpen = False
                    End If
                    If CharPicPrefix = "" Then
                        CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
                        MagPicPrefix = Magic.CharMagPrefix
                        MagRangedPic = Magic.MagRangedPic
                    End If
                    DrawMenus()
                End If
            ElseIf Y >= 74 * Diablo.ResType And Y < 48 * Diablo.ResType Then
                'Magic Button Clicked
            ElseIf Y >= 50 * Diablo.ResType And Y < 61 * Diablo.ResType Then
                'Main Menu Button Clicked
                MainTimer.Enabled = False
                ' The game status switches to the main menu and the menu is drawn over the current
                ' frame. The panel flags are left untouched.
                Diablo.Status = GameStatus.MainMenu
                DrawOverlay(DrGr, New Rectangle(0, 0, Diablo.MainMenu.Width, Diablo.MainMenu.Height), Diablo.MainMenu, 96, 87)
                DrawToScreen()
                If CharPicPrefix = "" Then
                    CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
                    MagPicPrefix = Magic.CharMagPrefix
                    MagRangedPic = Magic.MagRangedPic
                End If
            End If
            'Change screens if button is clicked
        ElseIf X >= 279 * Diablo.ResType And X < 316 * Diablo.ResType Then
            If Y >= 4 * Diablo.ResType And Y < 15 * Diablo.ResType Then
                'INV Button Clicked
                If InvScrOpen Then
                    CloseMenus()
                    Exit Sub
                Else
                    ' If the quest log is closed, the inventory opens with the character sheet and
                    ' the timer stops. Otherwise the inventory replaces the log and the left panel
                    ' stays.
                    If QuestScrOpen = False Then
                        MainTimer.Enabled = False
                        InvScrOpen = True
                        CharScrOpen = True
                    Else
                        InvScrOpen = True
                        QuestScrOpen = False
                    End If
                    If CharPicPrefix = "" Then
                        CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
                        MagPicPrefix = Magic.CharMagPrefix
                        MagRangedPic = Magic.MagRangedPic
                    End If
                    DrawMenus()
                End If
            ElseIf Y >= 17 * Diablo.ResType And Y < 28 * Diablo.ResType Then
                'Spell Button Clicked
                If SpellScrOpen Then
                    CloseMenus()
                    Exit Sub
                Else
                    ' If the character sheet is closed, the spell book opens with the quest log
                    ' and the timer stops. Otherwise the book replaces the sheet on the left.
                    If CharScrOpen = False Then
                        MainTimer.Enabled = False
                        SpellScrOpen = True
                        QuestScrOpen = True
                    Else
                        SpellScrOpen = True
                        CharScrOpen = False
                    End If
                    If CharPicPrefix = "" Then
                        CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
                        MagPicPrefix = Magic.CharMagPrefix
                        MagRangedPic = Magic.MagRangedPic
                    End If
                    DrawMenus()
                End If
            ElseIf Y >= 31 * Diablo.ResType And Y < 61 * Diablo.ResType Then
                'Map Button Clicked
                If Magic.ActiveSpell = 1 Or Magic.ActiveSpell = 2 Or Magic.ActiveSpell = 3 Or _
                   Magic.ActiveSpell = 6 Or Magic.ActiveSpell = 8 Or Magic.ActiveSpell = 9 Or _
                   Magic.ActiveSpell = 10 Or Magic.ActiveSpell = 12 Or Magic.ActiveSpell = 13 Or _
                   Magic.ActiveSpell = 17 Or Magic.ActiveSpell = 18 Or Magic.ActiveSpell = 23 Or _
                   Magic.ActiveSpell = 25 Or Magic.ActiveSpell = 26 Or Magic.ActiveSpell = 27 Or _
                   Magic.ActiveSpell = 28 Then
                    ' For the listed spell numbers the button toggles SpellOnly and redraws the
                    ' bar when it turns off. Any other spell clears SpellOnly and is cast at once.
                    If Diablo.SpellOnly Then
                        Diablo.SpellOnly = False
                        DrawMainBottom(True)
                    Else
                        Diablo.SpellOnly = True
                    End If
                ElseIf Magic.ActiveSpell <> -1 Then
                    Diablo.SpellOnly = False
                    CharActCounter = 0
                    CharAction = PlayerAction.Casting
                End If
            End If
        ElseIf Y >= 3 * Diablo.ResType And Y < 18 * Diablo.ResType Then
            ' The eight belt slots start at X 102, 117, 131, 146, 160, 175, 189 and 204, about
            ' 14.5 apart at ResType 1. Each tap passes the slot to BeltClick, which returns what
            ' the slot holds afterwards, and then the bar is repainted and shown.
            If X >= 102 * Diablo.ResType And X < 116 * Diablo.ResType Then
                CharVar.Quick1 = BeltClick(CharVar.Quick1)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= 117 * Diablo.ResType And X < 131 * Diablo.ResType Then
                CharVar.Quick2 = BeltClick(CharVar.Quick2)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= 131 * Diablo.ResType And X < 145 * Diablo.ResType Then
                CharVar.Quick3 = BeltClick(CharVar.Quick3)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= 146 * Diablo.ResType And X < 160 * Diablo.ResType Then
                CharVar.Quick4 = BeltClick(CharVar.Quick4)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= 160 * Diablo.ResType And X < 174 * Diablo.ResType Then
                CharVar.Quick5 = BeltClick(CharVar.Quick5)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= 175 * Diablo.ResType And X < 189 * Diablo.ResType Then
                CharVar.Quick6 = BeltClick(CharVar.Quick6)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= 189 * Diablo.ResType And X < 203 * Diablo.ResType Then
                CharVar.Quick7 = BeltClick(CharVar.Quick7)
                DrawMainBottom(True)
                DrawToScreen()
            ElseIf X >= 204 * Diablo.ResType And X < 218 * Diablo.ResType Then
                CharVar.Quick8 = BeltClick(CharVar.Quick8)
                DrawMainBottom(True)
                DrawToScreen()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Handles a tap in the panel area above the bar. X and Y are first scaled back to layout
    ''' units; VB's / gives a Double that is rounded back into the Int16. The left panel width,
    ''' CharScr.Width / ResType, then decides whether the tap belongs to the right panel or to the
    ''' character sheet or spell book on the left.
    ''' </summary>
    Public Sub UpperClick(ByVal X As Int16, ByVal Y As Int16)
        Dim TempHP, TempMana As Int16
        Dim UpdateStats As Boolean = False

        'Record the actual cell clicked
        X /= Diablo.ResType
        Y /= Diablo.ResType

        ' A tap exactly on the boundary counts as the left panel.
        If X > CharScr.Width / Diablo.ResType Then
            'Main Screen clicked        
            If InvScrOpen Then
                ' The right panel receives X relative to its own left edge, which is what the
                ' layout numbers in InvClick and QuestClick assume.
                InvClick(X - (CharScr.Width / Diablo.ResType), Y)
            Else
                QuestClick(X - (CharScr.Width / Diablo.ResType), Y)
            End If
        Else
            'Main Screen not clicked
            If CharScrOpen And CharVar.DisbPoints > 0 Then
                'Stats screen clicked
                'Increase Str = True if clicked in str increase area
                If X >= 69 And X < 89 And Y >= 69 And Y < 81 Then
                    ' The four plus buttons sit at X 69 to 89, in rows 14 apart from Y 69, where
                    ' DrawMenus draws StatsUp. The caps for strength, magic, dexterity and
                    ' vitality are: warrior 250, 50, 60 and 100; rogue 55, 70, 250 and 80;
                    ' sorceror 45, 250, 85 and 80. UseItem applies the same caps to elixirs. A
                    ' capped stat spends no point.
                    If CharVar.CharPrefix = "w" And CharVar.BaseStr >= 250 Then
                        UpdateStats = False
                    ElseIf CharVar.CharPrefix = "r" And CharVar.BaseStr >= 55 Then
                        UpdateStats = False
                    ElseIf CharVar.CharPrefix = "s" And CharVar.BaseStr >= 45 Then
                        UpdateStats = False
                    Else
                        CharVar.BaseStr += 1
                        CharVar.CurrStr += 1
                        UpdateStats = True
                    End If
                ElseIf X >= 69 And X < 89 And Y >= 83 And Y < 95 Then
                    If CharVar.CharPrefix = "w" And CharVar.BaseMag >= 50 Then
                        UpdateStats = False
                    ElseIf CharVar.CharPrefix = "r" And CharVar.BaseMag >= 70 Then
                        UpdateStats = False
                    ElseIf CharVar.CharPrefix = "s" And CharVar.BaseMag >= 250 Then
                        UpdateStats = False
                    Else
                        CharVar.BaseMag += 1
                        CharVar.CurrMag += 1
                        UpdateStats = True
                    End If
                ElseIf X >= 69 And X < 89 And Y >= 97 And Y < 109 Then
                    If CharVar.CharPrefix = "w" And CharVar.BaseDex >= 60 Then
                        UpdateStats = False
                    ElseIf CharVar.CharPrefix = "r" And CharVar.BaseDex >= 250 Then
                        UpdateStats = False
                    ElseIf CharVar.CharPrefix = "s" And CharVar.BaseDex >= 85 Then
                        UpdateStats = False
                    Else
                        CharVar.BaseDex += 1
                        CharVar.CurrDex += 1
                        UpdateStats = True
                    End If
                ElseIf X >= 69 And X < 89 And Y >= 111 And Y < 123 Then
                    If CharVar.CharPrefix = "w" And CharVar.BaseVit >= 100 Then
                        UpdateStats = False
                    ElseIf CharVar.CharPrefix = "r" And CharVar.BaseVit >= 80 Then
                        UpdateStats = False
                    ElseIf CharVar.CharPrefix = "s" And CharVar.BaseVit >= 80 Then
                        UpdateStats = False
                    Else
                        CharVar.BaseVit += 1
                        CharVar.CurrVit += 1
                        UpdateStats = True
                    End If
                End If

                ' One point is spent. CalcHPMana may raise the base maximums, and only the rise is
                ' added to the current values. If BaseHP goes from 70 to 72 and CurrHP was 50,
                ' CurrHP ends at 52, so a hurt character keeps the same gap to full.
                If UpdateStats Then
                    CharVar.DisbPoints -= 1
                    UpdateStats = False
                    TempHP = CharVar.BaseHP
                    TempMana = CharVar.BaseMana
                    CalcHPMana()
                    CharVar.CurrHP += CharVar.BaseHP - TempHP
                    CharVar.CurrMana += CharVar.BaseMana - TempMana
                    CalcStats()
                    CalcAC()
                    CalcDam()
                    DrawMenus()
                    DrawMainBottom(True)
                    ' The held item's details are rewritten, because the repaint above covers the
                    ' text strip.
                    WriteItemInfo(SelectedItem)
                    DrawToScreen()
                End If

            ElseIf SpellScrOpen Then
                'Spell Book Clicked
                If X >= 4 And X < 41 And Y >= 161 And Y < 174 Then
                    ' Four tabs lie along Y 161 to 174, each 37 units wide from X 4. A tap at X 50
                    ' selects page 2. Choosing a tab changes nothing but the page and a redraw.
                    SpellBookPage = 1
                    UpdateStats = True
                ElseIf X >= 42 And X < 79 And Y >= 161 And Y < 174 Then
                    SpellBookPage = 2
                    UpdateStats = True
                ElseIf X >= 80 And X < 117 And Y >= 161 And Y < 174 Then
                    SpellBookPage = 3
                    UpdateStats = True
                ElseIf X >= 118 And X < 155 And Y >= 161 And Y < 174 Then
                    SpellBookPage = 4
                    UpdateStats = True
                ElseIf X >= 5 And X < 24 Then 'Page col1
                    If Y >= 9 And Y < 29 Then 'Page row1
                        ' Rows are about 21.5 units apart from Y 9, matching DrawSpellBook. On
                        ' page 3, a tap at Y 40 hits row 1 and picks spell 1 + 14 = 15. A tap in
                        ' the column but in a gap between rows keeps the previous ActiveSpell
                        ' before the check below.
                        Magic.ActiveSpell = 7 * (SpellBookPage - 1)
                    ElseIf Y >= 31 And Y < 51 Then
                        Magic.ActiveSpell = 1 + 7 * (SpellBookPage - 1)
                    ElseIf Y >= 52 And Y < 72 Then
                        Magic.ActiveSpell = 2 + 7 * (SpellBookPage - 1)
                    ElseIf Y >= 74 And Y < 94 Then
                        Magic.ActiveSpell = 3 + 7 * (SpellBookPage - 1)
                    ElseIf Y >= 95 And Y < 115 Then
                        Magic.ActiveSpell = 4 + 7 * (SpellBookPage - 1)
                    ElseIf Y >= 117 And Y < 137 Then
                        Magic.ActiveSpell = 5 + 7 * (SpellBookPage - 1)
                    ElseIf Y >= 138 And Y < 158 Then
                        Magic.ActiveSpell = 6 + 7 * (SpellBookPage - 1)
                    End If
                    UpdateStats = True
                    ' A row whose spell is at level 0, or a tap between rows with no spell chosen,
                    ' clears the selection to -1. A learned spell also switches the sprite
                    ' prefixes that CloseMenus compares.
                    If Magic.ActiveSpell = -1 OrElse Magic.Spells(Magic.ActiveSpell).SpellLvl = 0 Then
                        Magic.ActiveSpell = -1
                    Else
                        Magic.CharMagPrefix = Magic.Spells(Magic.ActiveSpell).PicName
                        Magic.MagRangedPic = Magic.Spells(Magic.ActiveSpell).RangedPic
                    End If
                End If
                If UpdateStats Then
                    UpdateStats = False
                    DrawMenus()
                    DrawMainBottom(True)
                    DrawToScreen()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Leaves the menus and returns to play. Stats are recalculated before IsRanged is derived from
    ''' the first-hand weapon. Sprite sets are reloaded only where the prefix recorded at opening
    ''' differs from the current one. A still-held item is dropped at the player's map cell rather
    ''' than left held. The main timer restarts and the scene is redrawn last.
    ''' </summary>
    Public Sub CloseMenus()

        CharScrOpen = False
        InvScrOpen = False
        SpellScrOpen = False
        QuestScrOpen = False
        SellItem = False
        RepairItem = False
        Diablo.Status = GameStatus.Game

        CalcStats()
        CalcAC()
        CalcDam()

        ' An item of class B in the first hand makes the character ranged. Any other class, or an
        ' empty hand, does not.
        If FindItType(CharVar.ItHand1).ItemClass = "B" Then
            CharVar.IsRanged = True
        Else
            CharVar.IsRanged = False
        End If

        ' Because the comparison is against the recorded prefix, swapping to another armour or
        ' weapon with the same prefix costs no reload. Clearing the prefix to empty afterwards
        ' lets the next opening capture fresh values.
        If CharPicPrefix <> CharVar.CharArmPrefix & CharVar.CharWeapPrefix Then
            LoadCharPics()
        End If
        CharPicPrefix = ""

        If MagPicPrefix <> Magic.CharMagPrefix Then
            Magic.LoadCharMagPics()
        End If
        MagPicPrefix = ""

        If MagRangedPic <> Magic.MagRangedPic Then
            Magic.LoadCharMagRangedPics()
        End If
        MagRangedPic = ""

        If SelectedItem <> 0 Then
            ' The drop cell is the screen's left and top map offsets plus the character's
            ' on-screen cell.
            AddTreasure(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, SelectedItem)
            SelectedItem = 0
        End If
        StartMainTimer()
        DrawMain(1)
    End Sub

    ''' <summary>
    ''' Repaints both panels from the current state, then repaints the bar and pushes the frame to
    ''' the screen. LoadGameMenus must have run first, because CharScr's width places the right
    ''' panel.
    ''' </summary>
    Public Sub DrawMenus()

        If CharScrOpen Then
            ' After the sheet background is drawn, each text is centred by subtracting 4 units per
            ' character from a midpoint. A six-letter name starts at 42 - 4 * 3 = 30. Midpoints
            ' 55, 78, 129 and 139 centre the numbers below in the same way.
            DiabDrawImage(CharScr, 0, 0)

            'Write name, class, level
            WriteGametext(CharVar.CharName, 42 - (4 * (CharVar.CharName.Length / 2)), 8, 7, Color.White)
            If CharVar.CharPrefix = "r" Then
                WriteGametext("Rogue", 109, 8, 7, Color.White)
            ElseIf CharVar.CharPrefix = "w" Then
                WriteGametext("Warrior", 105, 8, 7, Color.White)
            ElseIf CharVar.CharPrefix = "s" Then
                WriteGametext("Sorceror", 101, 8, 7, Color.White)
            End If
            ' The level is written at a fixed position, not centred.
            WriteGametext(CharVar.Level, 40, 27, 7, Color.White)

            'Write xp and to level-up xp
            WriteGametext(CharVar.XP, 129 - (4 * (CharVar.XP.ToString.Length / 2)), 27, 7, Color.White)
            ' The XP needed for the next level is centred on the same midpoint as the current XP,
            ' one line lower.
            WriteGametext(NextLevelXP, 129 - (4 * (NextLevelXP.ToString.Length / 2)), 41, 7, Color.White)

            'Write str, mag, dex and vit
            WriteGametext(CharVar.BaseStr, 55 - (4 * (CharVar.BaseStr.ToString.Length / 2)), 69, 7, Color.White)
            ' Each current value is coloured by GetStatColour against its base: blue when above,
            ' crimson when below, white when equal.
            WriteGametext(CharVar.CurrStr, 78 - (4 * (CharVar.CurrStr.ToString.Length / 2)), 69, 7, GetStatColour(CharVar.BaseStr, CharVar.CurrStr))
            WriteGametext(CharVar.BaseMag, 55 - (4 * (CharVar.BaseMag.ToString.Length / 2)), 83, 7, Color.White)
            WriteGametext(CharVar.CurrMag, 78 - (4 * (CharVar.CurrMag.ToString.Length / 2)), 83, 7, GetStatColour(CharVar.BaseMag, CharVar.CurrMag))
            WriteGametext(CharVar.BaseDex, 55 - (4 * (CharVar.BaseDex.ToString.Length / 2)), 97, 7, Color.White)
            WriteGametext(CharVar.CurrDex, 78 - (4 * (CharVar.CurrDex.ToString.Length / 2)), 97, 7, GetStatColour(CharVar.BaseDex, CharVar.CurrDex))
            WriteGametext(CharVar.BaseVit, 55 - (4 * (CharVar.BaseVit.ToString.Length / 2)), 111, 7, Color.White)
            WriteGametext(CharVar.CurrVit, 78 - (4 * (CharVar.CurrVit.ToString.Length / 2)), 111, 7, GetStatColour(CharVar.BaseVit, CharVar.CurrVit))

            WriteGametext(CharVar.DisbPoints, 55 - (4 * (CharVar.DisbPoints.ToString.Length / 2)), 125, 7, Color.White)

            WriteGametext(CharVar.MaxHP, 55 - (4 * (CharVar.MaxHP.ToString.Length / 2)), 144, 7, Color.White)
            ' Compared with MaxHP, any damage shows current HP in crimson; current mana below
            ' MaxMana is shown the same way.
            WriteGametext(CharVar.CurrHP, 78 - (4 * (CharVar.CurrHP.ToString.Length / 2)), 144, 7, GetStatColour(CharVar.MaxHP, CharVar.CurrHP))
            WriteGametext(CharVar.MaxMana, 55 - (4 * (CharVar.MaxMana.ToString.Length / 2)), 158, 7, Color.White)
            WriteGametext(CharVar.CurrMana, 78 - (4 * (CharVar.CurrMana.ToString.Length / 2)), 158, 7, GetStatColour(CharVar.MaxMana, CharVar.CurrMana))

            'Write gold, defence, attack and damage
            WriteGametext(CalcGold(), 129 - (4 * (CalcGold.ToString.Length / 2)), 65, 7, Color.White)
            WriteGametext(CharVar.AC, 139 - (4 * (CharVar.AC.ToString.Length / 2)), 83, 7, Color.White)
            ' Gold comes from CalcGold over the grid. The chance to hit is 50 plus half the
            ' current dexterity plus the level, so dexterity 31 at level 5 gives 70.5.
            WriteGametext(((50 + (CharVar.CurrDex / 2) + CharVar.Level)), 139 - (4 * ((50 + (CharVar.CurrDex / 2) + CharVar.Level).ToString.Length / 2)), 97, 7, Color.White)
            ' The damage text reads "min - max", and its width counts both numbers plus the three
            ' separator characters. "2 - 6" is 5 characters and starts at 139 - 10 = 129.
            WriteGametext(CharVar.MinDam & " - " & CharVar.MaxDam, 139 - (4 * ((CharVar.MinDam.ToString.Length + CharVar.MaxDam.ToString.Length + 3) / 2)), 111, 7, Color.White)

            'Write magic, lightning and fire resistance
            WriteGametext(CharVar.ResMagic, 139 - (4 * (CharVar.ResMagic.ToString.Length / 2)), 130, 7, Color.White)
            WriteGametext(CharVar.ResFire, 139 - (4 * (CharVar.ResFire.ToString.Length / 2)), 144, 7, Color.White)
            WriteGametext(CharVar.ResLgtning, 139 - (4 * (CharVar.ResLgtning.ToString.Length / 2)), 158, 7, Color.White)

            ' The plus buttons appear only while points remain, at the same positions UpperClick
            ' tests.
            If CharVar.DisbPoints > 0 Then
                DiabDrawImage(StatsUp, 69, 69)
                DiabDrawImage(StatsUp, 69, 83)
                DiabDrawImage(StatsUp, 69, 97)
                DiabDrawImage(StatsUp, 69, 111)
            End If
        Else
            ' With the sheet closed, the left panel shows the spell book.
            DrawSpellBook()
        End If

        If InvScrOpen Then
            DrawInv()
        Else
            ' The quest log is drawn at the right panel's offset, and then its entries are listed.
            DiabDrawImage(QuestScr, CharScr.Width / Diablo.ResType, 0)
            DrawQuest()
        End If


        ' This covers openings that did not capture the prefix, so CloseMenus always has a value
        ' to compare.
        If CharPicPrefix = "" Then
            CharPicPrefix = CharVar.CharArmPrefix & CharVar.CharWeapPrefix
        End If

        DrawMainBottom(True)
        DrawToScreen()
    End Sub

    ''' <summary>
    ''' Colour for a current stat against its base value: SteelBlue when raised, Crimson when
    ''' lowered, White when equal.
    ''' </summary>
    Public Function GetStatColour(ByVal BaseStat As Int16, ByVal CurrStat As Int16) As Color
        If BaseStat < CurrStat Then
            Return Color.SteelBlue
        ElseIf BaseStat > CurrStat Then
            Return Color.Crimson
        Else
            Return Color.White
        End If
    End Function

    ' Begin InvClick functions

    Public Sub DrawInv()
        Dim counter As Byte
        Dim PicNo As Int16

        ' Draws the inventory at the right panel's offset, then each equipped slot at fixed
        ' offsets from it, then the grid, then the two action boxes. An item whose CurrDurability
        ' is 0 is drawn through InvPicRed on a clone of its picture rather than on the InvPics
        ' entry itself.
        DiabDrawImage(InvScr, CharScr.Width / Diablo.ResType, 0)

        'Draw head
        If CharVar.ItHead <> 0 Then
            PicNo = FindItPicNo(CharVar.ItHead)
            If ItemList(CharVar.ItHead).CurrDurability = 0 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPicRed(InvPics(PicNo).Clone), (CharScr.Width / Diablo.ResType) + (67), 2)
            Else
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPics(PicNo), (CharScr.Width / Diablo.ResType) + (67), 2)
            End If
        End If

        'Draw neck
        If CharVar.ItNeck <> 0 Then
            PicNo = FindItPicNo(CharVar.ItNeck)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPics(PicNo), (CharScr.Width / Diablo.ResType) + (104), 17)
        End If

        'Draw body
        If CharVar.ItBody <> 0 Then
            PicNo = FindItPicNo(CharVar.ItBody)
            If ItemList(CharVar.ItBody).CurrDurability = 0 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPicRed(InvPics(PicNo).Clone), (CharScr.Width / Diablo.ResType) + (67), 38)
            Else
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPics(PicNo), (CharScr.Width / Diablo.ResType) + (67), 38)
            End If
        End If
        'Draw hands
        'Draw 1st hand
        If CharVar.ItHand1 <> 0 Then
            PicNo = FindItPicNo(CharVar.ItHand1)
            If ItemList(CharVar.ItHand1).CurrDurability = 0 Then
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPicRed(InvPics(PicNo).Clone), (CharScr.Width / Diablo.ResType) + (10), 38)
            Else
                DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPics(PicNo), (CharScr.Width / Diablo.ResType) + (10), 38)
            End If
        End If
        '2nd hand or shield
        If FindItType(CharVar.ItHand1).TwoHanded Then
            ' A two-handed first-hand weapon fills both hands. Its picture, still in PicNo from
            ' the first hand, is drawn again in the second-hand box, and ItHand2 is not consulted.
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPics(PicNo), (CharScr.Width / Diablo.ResType) + (125), 38)
        Else
            If CharVar.ItHand2 <> 0 Then
                PicNo = FindItPicNo(CharVar.ItHand2)
                If ItemList(CharVar.ItHand2).CurrDurability = 0 Then
                    DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPicRed(InvPics(PicNo).Clone), (CharScr.Width / Diablo.ResType) + (125), 38)
                Else
                    DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPics(PicNo), (CharScr.Width / Diablo.ResType) + (125), 38)
                End If
            End If
        End If

        'Draw ring1
        If CharVar.ItRing1 <> 0 Then
            PicNo = FindItPicNo(CharVar.ItRing1)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPics(PicNo), (CharScr.Width / Diablo.ResType) + (24), 89)
        End If
        'Draw ring2
        If CharVar.ItRing2 <> 0 Then
            PicNo = FindItPicNo(CharVar.ItRing2)
            DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPics(PicNo), (CharScr.Width / Diablo.ResType) + (124), 89)
        End If

        Dim counterY As Byte
        For counterY = 0 To 3
            For counter = 0 To 9
                ' Only anchor cells, which hold positive indices, are drawn. Covered cells hold
                ' negatives and are skipped, so a multi-cell item is drawn once at its top-left.
                ' Cells are 14.5 units apart: column 9, row 3 draws at X 8 + 126 + 4.5 = 138.5 and
                ' Y 111 + 42 + 1 = 154, past the panel edge.
                If CharVar.InvCells(counter, counterY) <> 0 And CharVar.InvCells(counter, counterY) > 0 Then
                    PicNo = FindItPicNo(CharVar.InvCells(counter, counterY))
                    If ItemList(CharVar.InvCells(counter, counterY)).CurrDurability = 0 Then
                        DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPicRed(InvPics(PicNo).Clone), (CharScr.Width / Diablo.ResType) + (8 + (counter * 14) + ((counter * 1) / 2)), 111 + counterY * 14 + 1)
                    Else
                        DrawOverlay(DrGr, New Rectangle(0, 0, InvPics(PicNo).Width, InvPics(PicNo).Height), InvPics(PicNo), (CharScr.Width / Diablo.ResType) + (8 + (counter * 14) + ((counter * 1) / 2)), 111 + counterY * 14 + 1)
                    End If
                End If
            Next counter
        Next counterY

        ' The rectangles are placed in screen pixels, so CharScr.Width stays unscaled and the
        ' other numbers are multiplied by ResType. The labels use layout units. The left box's
        ' label follows the sell and repair modes.
        DrGr.DrawRectangle(Pens.LightYellow, CharScr.Width + (8 * Diablo.ResType), 10 * Diablo.ResType, 29 * Diablo.ResType, 16 * Diablo.ResType)

        If SellItem Then
            WriteGametext("Sell", (CharScr.Width / Diablo.ResType) + (12), 13, 7, Color.White)
        ElseIf RepairItem Then
            WriteGametext("Repair", (CharScr.Width / Diablo.ResType) + (8), 13, 7, Color.White)
        Else
            WriteGametext("Drop", (CharScr.Width / Diablo.ResType) + (12), 13, 7, Color.White)
        End If
        DrGr.DrawRectangle(Pens.LightYellow, CharScr.Width + (124 * Diablo.ResType), 10 * Diablo.ResType, 29 * Diablo.ResType, 16 * Diablo.ResType)
        WriteGametext("Use", (CharScr.Width / Diablo.ResType) + (130), 13, 7, Color.White)


    End Sub

    ''' <summary>
    ''' Draws the book, then, for the current page, the icon of each spell whose level is above 0 at
    ''' that spell's row. Rows sit at Y 9, 31, 52, 74, 95, 117 and 138, the bands UpperClick tests,
    ''' and the spell number is the row plus 7 * (page - 1). On page 1, rows 0 and 5 get no icon.
    ''' The SpellBtns indices are chosen per spell and do not follow spell order. Last, the active
    ''' spell's details are written.
    ''' </summary>
    Public Sub DrawSpellBook()
        DiabDrawImage(SpellScr, 0, 0)

        If SpellBookPage = 1 Then
            If Magic.Spells(1).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(0), 5 * Diablo.ResType, 31 * Diablo.ResType)
            End If
            If Magic.Spells(2).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(38), 5 * Diablo.ResType, 52 * Diablo.ResType)
            End If
            If Magic.Spells(3).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(41), 5 * Diablo.ResType, 74 * Diablo.ResType)
            End If
            If Magic.Spells(4).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(1), 5 * Diablo.ResType, 95 * Diablo.ResType)
            End If
            If Magic.Spells(6).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(14), 5 * Diablo.ResType, 138 * Diablo.ResType)
            End If
        ElseIf SpellBookPage = 2 Then
            If Magic.Spells(8).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(5), 5 * Diablo.ResType, 31 * Diablo.ResType)
            End If
            If Magic.Spells(9).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(39), 5 * Diablo.ResType, 52 * Diablo.ResType)
            End If
            If Magic.Spells(10).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(2), 5 * Diablo.ResType, 74 * Diablo.ResType)
            End If
            If Magic.Spells(11).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(6), 5 * Diablo.ResType, 95 * Diablo.ResType)
            End If
            If Magic.Spells(12).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(3), 5 * Diablo.ResType, 117 * Diablo.ResType)
            End If
            If Magic.Spells(13).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(7), 5 * Diablo.ResType, 138 * Diablo.ResType)
            End If
        ElseIf SpellBookPage = 3 Then
            If Magic.Spells(14).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(27), 5 * Diablo.ResType, 9 * Diablo.ResType)
            End If
            If Magic.Spells(15).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(12), 5 * Diablo.ResType, 31 * Diablo.ResType)
            End If
            If Magic.Spells(16).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(37), 5 * Diablo.ResType, 52 * Diablo.ResType)
            End If
            If Magic.Spells(17).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 74 * Diablo.ResType)
            End If
            If Magic.Spells(18).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(13), 5 * Diablo.ResType, 95 * Diablo.ResType)
            End If
            If Magic.Spells(19).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(15), 5 * Diablo.ResType, 117 * Diablo.ResType)
            End If
            If Magic.Spells(20).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(17), 5 * Diablo.ResType, 138 * Diablo.ResType)
            End If
        ElseIf SpellBookPage = 4 Then
            If Magic.Spells(21).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(10), 5 * Diablo.ResType, 9 * Diablo.ResType)
            End If
            If Magic.Spells(22).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(20), 5 * Diablo.ResType, 31 * Diablo.ResType)
            End If
            If Magic.Spells(23).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(19), 5 * Diablo.ResType, 52 * Diablo.ResType)
            End If
            If Magic.Spells(24).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 74 * Diablo.ResType)
            End If
            If Magic.Spells(25).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(29), 5 * Diablo.ResType, 95 * Diablo.ResType)
            End If
            If Magic.Spells(26).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(35), 5 * Diablo.ResType, 117 * Diablo.ResType)
            End If
        Else
            If Magic.Spells(27).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 9 * Diablo.ResType)
            End If
            If Magic.Spells(28).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 31 * Diablo.ResType)
            End If
            If Magic.Spells(29).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 52 * Diablo.ResType)
            End If
            If Magic.Spells(30).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 74 * Diablo.ResType)
            End If
            If Magic.Spells(31).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 95 * Diablo.ResType)
            End If
            If Magic.Spells(32).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 117 * Diablo.ResType)
            End If
            If Magic.Spells(33).SpellLvl > 0 Then
                DiabDrawImage(SpellBtns(11), 5 * Diablo.ResType, 138 * Diablo.ResType)
            End If
        End If


        Magic.WriteActiveSpellData()

    End Sub

    Public Sub DrawQuest()
        Dim counter As Byte = 0

        If GameVars.ButcherQuest = 2 Then
            WriteGametext("The Butcher", 218, 25, 8, Color.Gold)
            counter += 1
        End If
        If GameVars.GharbadQuest = 2 Then
            WriteGametext("Gharbad the Weak", 204, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.OgdenQuest = 2 Then
            WriteGametext("Ogden's Sign", 216, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.LeoricQuest = 2 Then
            WriteGametext("The Curse of King Leoric", 188, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.WaterQuest = 2 Then
            WriteGametext("Poisoned Water Supply", 200, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.RockQuest = 3 Or GameVars.RockQuest = 4 Then
            WriteGametext("The Magic Rock", 212, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.ValorQuest = 2 Or GameVars.ValorQuest = 3 Then
            WriteGametext("Valor", 232, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.BlindQuest > 1 And GameVars.BlindQuest < 10 Then
            WriteGametext("Halls of the Blind", 204, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.ZharQuest > 1 And GameVars.ZharQuest < 9 Then
            WriteGametext("Zhar the Mad", 216, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.MushroomQuest > 3 And GameVars.MushroomQuest < 10 Then
            WriteGametext("Black Mushroom", 212, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.AnvilQuest > 3 And GameVars.AnvilQuest < 10 Then
            WriteGametext("Anvil of Fury", 216, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.WarlordQuest = 2 Then
            WriteGametext("Warlord of Blood", 208, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.LachdananQuest = 2 Then
            WriteGametext("Lachdanan", 208, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.BoneQuest > 1 And GameVars.BoneQuest < 10 Then
            WriteGametext("The Chamber of Bone", 202, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.LazarusQuest = 2 Then
            WriteGametext("Archbishop Lazarus", 204, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
        If GameVars.DiabloQuest = 2 Then
            WriteGametext("Diablo", 228, 25 + (counter * 12), 8, Color.Gold)
            counter += 1
        End If
    End Sub

    ''' <summary>
    ''' Stores an existing ItemList entry with the player. Potions and scrolls (classes M and C) go
    ''' into the first empty belt slot; with the belt full they fall through to the grid. Gold
    ''' merges into existing stacks first. Certain quest items advance their quest state on pickup.
    ''' If nothing fits, the function plays a random cant-carry sound and returns False.
    ''' </summary>
    Public Function AddToInv(ByVal ItemNo As Int16) As Boolean
        Dim counterX As Byte
        Dim counterY, counterZ, counterW As Byte
        Dim WidFree, HeiFree As Boolean
        Dim tempItType As Char

        tempItType = FindItType(ItemNo).ItemClass
        If tempItType = "M" Or tempItType = "C" Then
            If CharVar.Quick1 = 0 Then
                CharVar.Quick1 = ItemNo
                Return True
            ElseIf CharVar.Quick2 = 0 Then
                CharVar.Quick2 = ItemNo
                Return True
            ElseIf CharVar.Quick3 = 0 Then
                CharVar.Quick3 = ItemNo
                Return True
            ElseIf CharVar.Quick4 = 0 Then
                CharVar.Quick4 = ItemNo
                Return True
            ElseIf CharVar.Quick5 = 0 Then
                CharVar.Quick5 = ItemNo
                Return True
            ElseIf CharVar.Quick6 = 0 Then
                CharVar.Quick6 = ItemNo
                Return True
            ElseIf CharVar.Quick7 = 0 Then
                CharVar.Quick7 = ItemNo
                Return True
            ElseIf CharVar.Quick8 = 0 Then
                CharVar.Quick8 = ItemNo
                Return True
            End If
        End If

        ' Gold that AddInvGold fully absorbs into stacks is finished. Leftover gold, or gold with
        ' no stack to join, goes on to take its own cells below.
        If ItemList(ItemNo).ItType = "Gold" Then
            If AddInvGold(ItemNo) Then
                Return True
            End If
        Else
            ' The Magic Rock sets RockQuest to 9 while it is below 4. Arkaine's Valor sets
            ' ValorQuest to 10 while it is below 10. The Giant Mushroom moves MushroomQuest from 4
            ' to 5. Each sound plays only once, because the new state lies outside its trigger.
            If ItemList(ItemNo).ItType = "Magic Rock" Then
                If GameVars.RockQuest < 4 Then
                    GameVars.RockQuest = 9
                    SoundPlay(CharVar.SoundPrefix & "\Rock.wav")
                End If
            ElseIf ItemList(ItemNo).ItType = "Arkaine's Valor" Then
                If GameVars.ValorQuest < 10 Then
                    GameVars.ValorQuest = 10
                    SoundPlay(CharVar.SoundPrefix & "\ValorFin.wav")
                End If
            ElseIf ItemList(ItemNo).ItType = "Giant Mushroom" Then
                If GameVars.MushroomQuest = 4 Then
                    GameVars.MushroomQuest = 5
                    SoundPlay(CharVar.SoundPrefix & "\Mushroom.wav")
                End If
            End If
        End If

        Dim ItemHeight As Byte = FindItType(ItemNo).InvHei
        Dim ItemWidth As Byte = FindItType(ItemNo).InvWid

        ' The scan goes top to bottom, then left to right. The first anchor whose column downward
        ' and columns rightward, over the item's height, are in bounds and empty takes the item.
        For counterY = 0 To 3
            For counterX = 0 To 9
                WidFree = True
                HeiFree = True
                For counterZ = 0 To (ItemHeight - 1)
                    If counterY + counterZ > 3 Then
                        WidFree = False
                        Exit For
                    ElseIf CharVar.InvCells(counterX, counterY + counterZ) <> 0 Then
                        WidFree = False
                        Exit For
                    End If
                Next counterZ
                For counterZ = 0 To (ItemWidth - 1)
                    If counterX + counterZ > 9 Then
                        HeiFree = False
                        Exit For
                    ElseIf WidFree AndAlso ColumnTaken(counterX + counterZ, counterY, ItemHeight) Then
                        HeiFree = False
                        Exit For
                    End If
                Next counterZ
                If WidFree And HeiFree Then
                    For counterZ = 0 To (ItemWidth - 1)
                        For counterW = 0 To (ItemHeight - 1)
                            ' Every covered cell first gets the negated index. The anchor is then
                            ' overwritten with the positive index, which is how DrawInv,
                            ' RemoveFromInv and the gold helpers find the item's top-left.
                            CharVar.InvCells(counterX + counterZ, counterY + counterW) = -1 * ItemNo
                        Next counterW
                    Next counterZ
                    CharVar.InvCells(counterX, counterY) = ItemNo
                    Return True
                End If
            Next counterX
        Next counterY

        ' Random.Next's upper bound is exclusive, so one of the sounds numbered 1 to 3 is played.
        Dim RandGen As New Random()
        SoundPlay(CharVar.SoundPrefix & "\CantCarry" & RandGen.Next(1, 4) & ".wav")
        Return False

    End Function

    ''' <summary>
    ''' Works like AddToInv, but takes an item value not yet in ItemList. It appends that value to
    ''' ItemList only once a belt slot or grid space has been found, so a failed add leaves ItemList
    ''' as it was. There is no gold merging or quest handling here, and belt placements repaint the
    ''' bar at once.
    ''' </summary>
    Public Function TnAddToInv(ByVal IVar As Items.ItemVar) As Boolean
        Dim counterX As Byte
        Dim counterY, counterZ, counterW As Byte
        Dim WidFree, HeiFree As Boolean
        Dim tempItType As Char

        tempItType = Items.TnFindItType(IVar).ItemClass
        If tempItType = "M" Or tempItType = "C" Then
            If CharVar.Quick1 = 0 Then
                ' ReDim Preserve to ItemList.Length makes the upper bound equal the old length,
                ' adding one slot at the end. Its index, ItemList.Length - 1, is what the slot
                ' then stores.
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick1 = ItemList.Length - 1
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick2 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick2 = ItemList.Length - 1
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick3 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick3 = ItemList.Length - 1
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick4 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick4 = ItemList.Length - 1
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick5 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick5 = ItemList.Length - 1
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick6 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick6 = ItemList.Length - 1
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick7 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick7 = ItemList.Length - 1
                DrawMainBottom(True)
                Return True
            ElseIf CharVar.Quick8 = 0 Then
                ReDim Preserve ItemList(ItemList.Length)
                ItemList(ItemList.Length - 1) = IVar
                CharVar.Quick8 = ItemList.Length - 1
                DrawMainBottom(True)
                Return True
            End If
        End If

        Dim ItemHeight As Byte = Items.TnFindItType(IVar).InvHei
        Dim ItemWidth As Byte = Items.TnFindItType(IVar).InvWid
        For counterY = 0 To 3
            For counterX = 0 To 9
                WidFree = True
                HeiFree = True
                For counterZ = 0 To (ItemHeight - 1)
                    If counterY + counterZ > 3 Then
                        WidFree = False
                        Exit For
                    ElseIf CharVar.InvCells(counterX, counterY + counterZ) <> 0 Then
                        WidFree = False
                        Exit For
                    End If
                Next counterZ
                For counterZ = 0 To (ItemWidth - 1)
                    If counterX + counterZ > 9 Then
                        HeiFree = False
                        Exit For
                    ElseIf WidFree AndAlso ColumnTaken(counterX + counterZ, counterY, ItemHeight) Then
                        HeiFree = False
                        Exit For
                    End If
                Next counterZ
                If WidFree And HeiFree Then
                    ReDim Preserve ItemList(ItemList.Length)
                    ItemList(ItemList.Length - 1) = IVar

                    For counterZ = 0 To (ItemWidth - 1)
                        For counterW = 0 To (ItemHeight - 1)
                            CharVar.InvCells(counterX + counterZ, counterY + counterW) = -1 * (ItemList.Length - 1)
                        Next counterW
                    Next counterZ

                    CharVar.InvCells(counterX, counterY) = ItemList.Length - 1

                    ' A magic item gets its own affects record from TnItemAff, pointed back at the
                    ' new ItemList index. That record is stored in ItemAff, and the item's MagNo
                    ' is rewritten to the record's position there.
                    If IVar.MagNo <> 0 Then
                        Dim IA As Items.ItemAffects = Items.TnItemAff(IVar.MagNo)
                        Dim IANo As Int16
                        IA.ItemListLocation = ItemList.Length - 1
                        If ItemAff.Length = 0 And ItemAff(0).ItemListLocation = 0 Then
                            IANo = 0
                        Else
                            IANo = ItemAff.Length
                            ReDim Preserve ItemAff(IANo)
                        End If
                        ItemAff(IANo) = IA
                        ItemList(ItemList.Length - 1).MagNo = IANo
                    End If
                    Return True
                End If
            Next counterX
        Next counterY

        Dim RandGen As New Random()
        SoundPlay(CharVar.SoundPrefix & "\CantCarry" & RandGen.Next(1, 4) & ".wav")
        Return False


    End Function

    Public Sub QuestClick(ByVal X As Int16, ByVal Y As Int16)

        Dim counter As Byte = 0
        Dim Selected As Short

        ' The row index uses DrawQuest's 12-unit spacing from Y 25. Y = 50 gives (25 - 1) / 12 =
        ' 2, which is the third row; a tap above the first row gives -1.
        Selected = Math.Round((((Y - 25) - ((Y - 25) Mod 12)) / 12))

        ' counter must step once for every quest DrawQuest lists, in the same order. Quests with
        ' no talk here only advance it. A talk is replayed from the state that opens it, and the
        ' quest's own state is restored afterwards.
        If GameVars.ButcherQuest = 2 Then
            ' Pepin's talk replays with ButcherQuest left at 2. The others first step their state
            ' back and restore it afterwards.
            If counter = Selected Then
                PerTalk = Person.Pepin
                TalkAction = 6
                TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                ' CloseMenus follows every replayed talk, so the menus close and the main timer
                ' restarts. The remaining checks only advance counter, which is already past
                ' Selected.
                CloseMenus()
            End If
            counter += 1
        End If
        If GameVars.GharbadQuest = 2 Then
            If counter = Selected Then
                GameVars.GharbadQuest = 1
                PerTalk = Person.OldHag
                TalkAction = 6
                TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                GameVars.GharbadQuest = 2
                CloseMenus()
            End If
            counter += 1
        End If
        If GameVars.OgdenQuest = 2 Then counter += 1

        If GameVars.LeoricQuest = 2 Then
            If counter = Selected Then
                GameVars.LeoricQuest = 1
                PerTalk = Person.Skelking
                TalkAction = 6
                TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                GameVars.LeoricQuest = 2
                CloseMenus()
            End If
            counter += 1
        End If
        If GameVars.WaterQuest = 2 Then
            If counter = Selected Then
                GameVars.WaterQuest = 1
                PerTalk = Person.Pegboy
                TalkAction = 6
                TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                GameVars.WaterQuest = 2
                CloseMenus()
            End If
            counter += 1
        End If
        If GameVars.RockQuest = 3 Or GameVars.RockQuest = 4 Then
            Dim TempRockQuest As Byte = GameVars.RockQuest

            If counter = Selected Then
                GameVars.RockQuest = 2
                PerTalk = Person.Cain
                TalkAction = 6
                TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                GameVars.RockQuest = TempRockQuest
                CloseMenus()
            End If
            counter += 1
        End If
        If GameVars.ValorQuest = 2 Or GameVars.ValorQuest = 3 Then
            Dim TempValorQuest As Byte = GameVars.ValorQuest

            If counter = Selected Then
                GameVars.ValorQuest = 2
                PerTalk = Person.Izual
                TalkAction = 6
                TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                GameVars.ValorQuest = TempValorQuest
                CloseMenus()
            End If
            counter += 1
        End If
        If GameVars.BlindQuest >= 2 And GameVars.BlindQuest < 10 Then
            Dim TempBlindQuest = GameVars.BlindQuest

            If counter = Selected Then
                GameVars.BlindQuest = 2
                PerTalk = Person.Wirt
                TalkAction = 6
                TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                GameVars.BlindQuest = TempBlindQuest
                CloseMenus()
            End If
            counter += 1
        End If
        If GameVars.ZharQuest > 1 And GameVars.ZharQuest < 9 Then
            Dim TempZharQuest = GameVars.ZharQuest

            ' Zhar's talk runs from state 2, which drops no book, and then the saved state is
            ' restored.
            If counter = Selected Then
                GameVars.ZharQuest = 2
                PerTalk = Person.Akara
                TalkAction = 6
                TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                GameVars.ZharQuest = TempZharQuest
                CloseMenus()
            End If
            counter += 1
        End If
        If GameVars.MushroomQuest > 3 And GameVars.MushroomQuest < 10 Then counter += 1

        If GameVars.AnvilQuest > 3 And GameVars.AnvilQuest < 10 Then counter += 1

        If GameVars.WarlordQuest = 2 Then counter += 1

        If GameVars.LachdananQuest = 2 Then counter += 1

        If GameVars.BoneQuest >= 2 And GameVars.BoneQuest < 10 Then
            Dim TempBoneQuest = GameVars.BoneQuest

            If counter = Selected Then
                GameVars.BoneQuest = 3
                PerTalk = Person.Drognan
                TalkAction = 6
                TalkClick(85 * Diablo.ResType, 56 * Diablo.ResType)
                GameVars.BoneQuest = TempBoneQuest
                CloseMenus()
            End If
            counter += 1
        End If
        If GameVars.LazarusQuest = 2 Then counter += 1

        If GameVars.DiabloQuest = 2 Then counter += 1

    End Sub

    ''' <summary>
    ''' Handles a tap on the inventory panel, with X relative to the panel's left edge. Equipment
    ''' slots are tested first, then the drop, sell or repair box and the use box, then the 10-by-4
    ''' grid. While IdentifyIt is set, a slot tap identifies the item there instead of moving it.
    ''' Equipment taps go through ItemClick, which returns what the slot holds afterwards. Anything
    ''' that set ReDrawVar is settled once at the end.
    ''' </summary>
    Public Sub InvClick(ByVal X As Int16, ByVal Y As Int16)

        If X >= 67 And X < 95 And Y >= 2 And Y < 30 Then
            'helm
            If IdentifyIt = True Then
                ItemList(CharVar.ItHead).Identified = True
                IdentifyIt = False
            Else
                ' The slot letter passed here is the class ClassCheck tests, and the third
                ' argument selects the two-handed rule (0 for none).
                CharVar.ItHead = ItemClick(CharVar.ItHead, "H", 0)
            End If
        ElseIf X >= 104 And X < 116 And Y >= 17 And Y < 31 Then
            'neck
            If IdentifyIt = True Then
                ItemList(CharVar.ItNeck).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItNeck = ItemClick(CharVar.ItNeck, "N", 0)
            End If
        ElseIf X >= 67 And X < 95 And Y >= 38 And Y < 80 Then
            'body
            If IdentifyIt = True Then
                ItemList(CharVar.ItBody).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItBody = ItemClick(CharVar.ItBody, "A", 0)
                ' The armour and weapon prefixes are recomputed after every body or hand change.
                ' GetPrefix("W") also resets the attack frame counts through GetAttFrames.
                CharVar.CharArmPrefix = GetPrefix("A")
            End If
        ElseIf X >= 10 And X < 37 And Y >= 38 And Y < 80 Then
            '1st hand
            If IdentifyIt = True Then
                ItemList(CharVar.ItHand1).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItHand1 = ItemClick(CharVar.ItHand1, "W", 1)
                CharVar.CharWeapPrefix = GetPrefix("W")
            End If
        ElseIf X >= 125 And X < 153 And Y >= 38 And Y < 80 Then
            '2nd hand or shield
            If IdentifyIt = True Then
                ' A two-handed weapon in the first hand makes this box act on the first hand,
                ' matching how DrawInv shows it in both boxes.
                If FindItType(CharVar.ItHand1).TwoHanded Then
                    ItemList(CharVar.ItHand1).Identified = True
                Else
                    ItemList(CharVar.ItHand2).Identified = True
                End If
                IdentifyIt = False
            Else
                If FindItType(CharVar.ItHand1).TwoHanded Then
                    CharVar.ItHand1 = ItemClick(CharVar.ItHand1, "W", 1)
                Else
                    CharVar.ItHand2 = ItemClick(CharVar.ItHand2, "S", 2)
                End If
                CharVar.CharWeapPrefix = GetPrefix("W")
            End If
        ElseIf X >= 24 And X < 37 And Y >= 89 And Y < 103 Then
            'ring1
            If IdentifyIt = True Then
                ItemList(CharVar.ItRing1).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItRing1 = ItemClick(CharVar.ItRing1, "R", 0)
            End If
        ElseIf X >= 124 And X < 137 And Y >= 89 And Y < 103 Then
            'ring2
            If IdentifyIt = True Then
                ItemList(CharVar.ItRing2).Identified = True
                IdentifyIt = False
            Else
                CharVar.ItRing2 = ItemClick(CharVar.ItRing2, "R", 0)
            End If
        ElseIf X >= 8 And X < 37 And Y >= 10 And Y < 26 Then
            'drop
            If SelectedItem Then
                If SellItem Then
                    'sell
                    Dim GoldIt As Items.ItemVar
                    ' Selling turns a quarter of the held item's Value into a new gold item
                    ' appended to ItemList and stored through AddToInv, so a value of 200 gives 50
                    ' gold. The sold entry is then blanked with a zero count and an empty type
                    ' rather than removed, so the indices of other items stay the same.
                    GoldIt.ItType = "Gold" : GoldIt = Items.LoadShopItemDefaults(GoldIt)
                    GoldIt.Count = ItemList(SelectedItem).Value / 4
                    ReDim Preserve ItemList(ItemList.Length)
                    ItemList(ItemList.Length - 1) = GoldIt
                    AddToInv(ItemList.Length - 1)
                    ItemList(SelectedItem).Count = 0
                    ItemList(SelectedItem).ItType = ""
                    DrawMenus()
                    SelectedItem = 0
                ElseIf RepairItem Then
                    If SelectedItem <> 0 Then
                        ' The repair is charged only when the carried gold covers RepairCost. The
                        ' item's durability is then set back to its type's full value. The item
                        ' stays held either way.
                        If CalcGold() >= RepairCost(ItemList(SelectedItem), SelectedItem) Then
                            RemInvGold(RepairCost(ItemList(SelectedItem), SelectedItem))
                            ItemList(SelectedItem).CurrDurability = FindItType(SelectedItem).Durability
                            SoundPlay("Misc\repair.wav")
                        End If
                    End If
                    DrawMenus()
                Else
                    ' Dropping places the held item on the map at the player's cell and empties
                    ' the hand.
                    AddTreasure(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY, SelectedItem)
                    SelectedItem = 0
                    ReDrawVar = True
                End If
            End If
        ElseIf X >= 124 And X < 153 And Y >= 10 And Y < 26 Then
            'use
            If SelectedItem Then
                ' UseItem returns 0 for a consumed item and the same index when the item had no
                ' effect, so the held item either disappears or stays held.
                SelectedItem = UseItem(SelectedItem)
                ReDrawVar = True
            End If
        Else
            Dim counterX As Byte
            Dim counterY As Byte
            For counterY = 0 To 3
                For counterX = 0 To 9
                    ' Cells are 14.5 wide as DrawInv places them, starting at X 8 and Y 112. Cell
                    ' (3,2) spans X 51.5 to 66 and Y 140 to 153.
                    If X >= 8 + (counterX * 14) + (counterX / 2) And _
                       X < 8 + ((counterX + 1) * 14) + ((counterX + 1) / 2) And _
                       Y >= 111 + (counterY * 14) + 1 And _
                       Y < 111 + ((counterY + 1) * 14) + 1 Then
                        InvItClick(CharVar.InvCells(counterX, counterY), counterX, counterY)
                    End If
                Next counterX
            Next counterY
        End If

        If ReDrawVar Then
            ReDrawVar = False
            CalcStats()
            CalcAC()
            CalcDam()
            DrawMenus()
            DrawMainBottom(True)
            WriteItemInfo(SelectedItem)
            DrawToScreen()
        End If

    End Sub

    ''' <summary>
    ''' Resolves a tap on an equipment slot holding ItemNo (0 for empty) and returns the slot's new
    ''' content. With nothing held, the slot's item is picked up. With a held item that passes
    ''' ClassCheck for the slot, the two swap, or the held item goes into the empty slot.
    ''' NoTwoHanded 1 (first hand) refuses a two-handed item while the second hand is full.
    ''' NoTwoHanded 2 (second hand) refuses any two-handed item. A refused item leaves both the slot
    ''' and the held item unchanged.
    ''' </summary>
    Public Function ItemClick(ByVal ItemNo As Int16, ByVal ItemClass As String, ByVal NoTwoHanded As Byte) As Int16

        If ItemNo <> 0 Then
            If SelectedItem = 0 Then
                'No item has been selected yet, so select the one that was clicked
                SoundPlay("inv\invgrab.wav")
                SelectedItem = ItemNo
                ItemClick = 0
                ReDrawVar = True
            Else
                'Selected Item already exists, process according to item type
                If ClassCheck(SelectedItem, ItemClass) Then
                    If NoTwoHanded = 1 Then
                        If FindItType(SelectedItem).TwoHanded And CharVar.ItHand2 <> 0 Then
                            'Return the same item as nothing's happened
                            ItemClick = ItemNo
                            Exit Function
                        End If
                    ElseIf NoTwoHanded = 2 Then
                        If FindItType(SelectedItem).TwoHanded Then
                            'Return the same item as nothing's happened
                            ItemClick = ItemNo
                            Exit Function
                        End If
                    End If
                    Dim Temp As Int16
                    Temp = SelectedItem
                    SelectedItem = ItemNo
                    ItemClick = Temp
                    PlayInvSound(Temp)
                    CalcStats()
                    CalcAC()
                    CalcDam()
                    ReDrawVar = True
                Else
                    'Because the selected item does not match the ItemList
                    'return the same item
                    ItemClick = ItemNo
                End If
            End If
        Else
            'No item in position but check if selecteditem
            If SelectedItem = 0 Then
                'If no item selected then exit
            Else
                ' Tapping an empty slot with nothing held returns the default 0, so the slot stays
                ' empty.
                If ClassCheck(SelectedItem, ItemClass) Then
                    If NoTwoHanded = 1 Then
                        If FindItType(SelectedItem).TwoHanded And CharVar.ItHand2 <> 0 Then
                            'Return the same item as nothing's happened
                            ItemClick = ItemNo
                            Exit Function
                        End If
                    ElseIf NoTwoHanded = 2 Then
                        If FindItType(SelectedItem).TwoHanded Then
                            'Return the same item as nothing's happened
                            ItemClick = ItemNo
                            Exit Function
                        End If
                    End If
                    ItemClick = SelectedItem
                    PlayInvSound(SelectedItem)
                    SelectedItem = 0
                    CalcStats()
                    CalcAC()
                    CalcDam()
                    ReDrawVar = True
                Else
                    ItemClick = ItemNo
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Resolves a tap on grid cell (InvX, InvY). With nothing held, the item there is lifted. With
    ''' an item held, a gold target takes a merge and any other target is swapped. An empty cell
    ''' takes the held item, anchored there, if it fits. Only the inventory, the bar and the item
    ''' text are repainted here.
    ''' </summary>
    Public Sub InvItClick(ByVal ItemNo As Int16, ByVal InvX As Byte, ByVal InvY As Byte)
        Dim Result As Boolean
        Dim AnchorX As Byte = InvX, AnchorY As Byte = InvY

        Dim RedrawInv As Boolean = False

        ' A covered cell holds the negated index, so the sign is flipped to get the item's own
        ' index. A value of 0 means an empty cell.
        If ItemNo < 0 Then ItemNo *= -1

        If ItemNo Then
            If IdentifyIt = True Then
                ItemList(ItemNo).Identified = True
                IdentifyIt = False
            End If
            If SelectedItem = 0 Then
                SelectedItem = ItemNo
                SoundPlay("inv\invgrab.wav")
                RemoveFromInv(ItemNo)
                RedrawInv = True
            Else
                Dim TempItemNo As Int16
                TempItemNo = SelectedItem
                SelectedItem = ItemNo
                ' When the target is gold, AddToInvCell merges a held gold item into that stack,
                ' and the stack stays where it is. A held non-gold item cannot be placed on the
                ' occupied cell, so that add fails and the held item is restored below.
                If ItemList(ItemNo).ItType = "Gold" Then
                    Result = AddToInvCell(TempItemNo, InvX, InvY)
                    If Result Then SelectedItem = 0
                Else
                    ' The target is lifted and the held item is placed with its anchor at the
                    ' tapped cell. If it does not fit, the target goes back at its own anchor and
                    ' the held item stays on the cursor.
                    For counterY As Byte = 0 To 3
                        For counterX As Byte = 0 To 9
                            ' The anchor is the one cell holding the positive index. It is
                            ' recorded so that a failed swap can put the target back exactly where
                            ' it was.
                            If CharVar.InvCells(counterX, counterY) = ItemNo Then AnchorX = counterX : AnchorY = counterY
                        Next
                    Next
                    RemoveFromInv(ItemNo)
                    Result = AddToInvCell(TempItemNo, InvX, InvY)
                End If
                ' On failure, the lifted target goes back at its anchor, except gold, which was
                ' never lifted, and the original held item is held again.
                If Not Result Then
                    If ItemList(ItemNo).ItType <> "Gold" Then Result = AddToInvCell(ItemNo, AnchorX, AnchorY)
                    SelectedItem = TempItemNo
                Else
                    RedrawInv = True
                    PlayInvSound(TempItemNo)
                End If
            End If
        ElseIf SelectedItem Then
            Result = AddToInvCell(SelectedItem, InvX, InvY)
            ' An empty cell takes the held item only if the item's whole block fits with its
            ' top-left there.
            If Result Then
                PlayInvSound(SelectedItem)
                SelectedItem = 0
                RedrawInv = True
            End If
        End If
        If RedrawInv Then
            DrawInv()
            DrawMainBottom(True)
            WriteItemInfo(SelectedItem)
            DrawToScreen()
        End If
    End Sub

    ''' <summary>
    ''' Clears an item's cells by finding its anchor, the only cell holding the positive index, and
    ''' zeroing a width-by-height block from there. ItemList is not touched. An index with no anchor
    ''' on the grid changes nothing.
    ''' </summary>
    Public Sub RemoveFromInv(ByVal ItemNo As Int16)
        Dim ItemHeight As Byte = FindItType(ItemNo).InvHei
        Dim ItemWidth As Byte = FindItType(ItemNo).InvWid
        Dim counterX, counterY, counterZ, counterW As Byte

        For counterY = 0 To 3
            For counterX = 0 To 9
                If CharVar.InvCells(counterX, counterY) = ItemNo Then
                    For counterZ = 0 To (ItemWidth - 1)
                        For counterW = 0 To (ItemHeight - 1)
                            CharVar.InvCells(counterX + counterZ, counterY + counterW) = 0
                        Next counterW
                    Next counterZ
                End If
            Next counterX
        Next counterY
    End Sub

    ''' <summary>
    ''' Removes the first anchored item, in row-then-column order, whose type matches ItType. It
    ''' clears that item's cells and stops, so later items of the same type stay. The ItemList entry
    ''' is left as it is.
    ''' </summary>
    Public Sub RemoveFromInvType(ByVal ItType As String)
        Dim counterX, counterY, counterZ, counterW As Byte
        Dim ItNo As Int16
        Dim ItHeight, ItWidth As Byte

        For counterY = 0 To 3
            For counterX = 0 To 9
                If CharVar.InvCells(counterX, counterY) > 0 Then
                    If ItemList(CharVar.InvCells(counterX, counterY)).ItType = ItType Then
                        ItNo = CharVar.InvCells(counterX, counterY)
                        ItHeight = FindItType(ItNo).InvHei
                        ItWidth = FindItType(ItNo).InvWid
                        For counterZ = 0 To (ItWidth - 1)
                            For counterW = 0 To (ItHeight - 1)
                                CharVar.InvCells(CInt(counterX + counterZ), CInt(counterY + counterW)) = 0
                            Next counterW
                        Next counterZ
                        Exit Sub
                    End If
                End If
            Next counterX
        Next counterY
    End Sub

    ''' <summary>
    ''' Places ItemNo with its top-left at (InvX, InvY) if the whole block is inside the grid and
    ''' empty. It writes the same negative-plus-anchor pattern as AddToInv and leaves the grid
    ''' unchanged on failure. Gold is first offered to a gold stack at exactly that cell, and the
    ''' placement check runs only if that stack does not absorb all of it.
    ''' </summary>
    Public Function AddToInvCell(ByVal ItemNo As Int16, ByVal InvX As Byte, ByVal InvY As Byte) As Boolean
        Dim ItemHeight As Byte = FindItType(ItemNo).InvHei
        Dim ItemWidth As Byte = FindItType(ItemNo).InvWid
        Dim counterX, counterY, counterZ As Byte
        Dim WidFree, HeiFree As Boolean


        If ItemList(ItemNo).ItType = "Gold" Then
            If AddInvGold(ItemNo, InvX, InvY) Then
                AddToInvCell = True
                Exit Function
            End If
        End If

        WidFree = True
        HeiFree = True

        AddToInvCell = False
        For counterZ = 0 To (ItemHeight - 1)
            If CInt(InvY + counterZ) > 3 Then
                WidFree = False
                Exit For
            ElseIf CharVar.InvCells(InvX, InvY + counterZ) <> 0 Then
                WidFree = False
                Exit For
            End If
        Next counterZ

        For counterX = 0 To (ItemWidth - 1)
            If CInt(InvX + counterX) > 9 Then
                HeiFree = False
                Exit For
            ElseIf WidFree AndAlso ColumnTaken(InvX + counterX, InvY, ItemHeight) Then
                HeiFree = False
                Exit For
            End If
        Next counterX

        If WidFree = True And HeiFree = True Then
            For counterX = 0 To (ItemWidth - 1)
                For counterY = 0 To (ItemHeight - 1)
                    CharVar.InvCells(CInt(InvX + counterX), CInt(InvY + counterY)) = -1 * ItemNo
                Next counterY
            Next counterX
            CharVar.InvCells(InvX, InvY) = ItemNo
            AddToInvCell = True
        End If
    End Function

    ''' <summary>
    ''' True when any of the Hei cells going down from row TopY in column ColX is occupied, by an
    ''' anchor or by a covered cell. Callers must keep TopY + Hei - 1 at 3 or less.
    ''' </summary>
    Private Function ColumnTaken(ByVal ColX As Integer, ByVal TopY As Integer, ByVal Hei As Integer) As Boolean
        For k As Integer = 0 To Hei - 1
            If CharVar.InvCells(ColX, TopY + k) <> 0 Then Return True
        Next
        Return False
    End Function

    ''' <summary>
    ''' Decides whether an item may go into a slot class. Most slots accept only the types whose
    ''' graphic name is in a short list. The W, B and T slots accept any type with non-zero MinDam.
    ''' Any other class letter is refused. A match still has to pass RequirementsCheck.
    ''' </summary>
    Public Function ClassCheck(ByVal ItemNo As Int16, ByVal ItemClass As String) As Boolean
        ClassCheck = False

        If ItemClass = "H" Then
            'Works for Rogues and Sorcerors
            If FindItType(ItemNo).GrPicNo = "He012.gif" Or FindItType(ItemNo).GrPicNo = "Cr012.gif" Then
                ClassCheck = True
            End If
        ElseIf ItemClass = "N" Then
            If FindItType(ItemNo).GrPicNo = "Am012.gif" Then
                ClassCheck = True
            End If
        ElseIf ItemClass = "A" Then
            'Only applies to Warriors
            If FindItType(ItemNo).GrPicNo = "La012.gif" Or FindItType(ItemNo).GrPicNo = "Ar014.gif" Then
                ClassCheck = True
            End If
        ElseIf ItemClass = "W" Or ItemClass = "B" Or ItemClass = "T" Then
            If FindItType(ItemNo).MinDam Then
                ClassCheck = True
            End If
        ElseIf ItemClass = "S" Then
            If FindItType(ItemNo).GrPicNo = "Ws012.gif" Or FindItType(ItemNo).GrPicNo = "Sh012.gif" Then
                ClassCheck = True
            End If
        ElseIf ItemClass = "R" Then
            If FindItType(ItemNo).GrPicNo = "Ri012.gif" Then
                ClassCheck = True
            End If
        End If

        If ClassCheck Then
            ClassCheck = RequirementsCheck(ItemNo)
        End If
    End Function

    ''' <summary>
    ''' Reads the type's requirement text, upper-cased, for the numbers written before STR, DEX and
    ''' MAG, and compares each with the current stat. Text with no requirements passes.
    ''' </summary>
    Public Function RequirementsCheck(ByVal ItemNo As Int16) As Boolean
        Dim Temp As Int16
        Dim ReqsMet As Boolean = False
        Dim Value As Byte
        Dim Affects As String = FindItType(ItemNo).Requirements.ToUpper

        If Affects = "" Then
            ReqsMet = True
            Return ReqsMet
        End If

        If Affects.IndexOf("STR") > 0 Then
            ' Temp is the assumed start of a number up to three characters before the token. With
            ' "25 STR", STR is at 3, Temp is 0 and Substring(0, 2) gives 25. With "100 STR", STR
            ' is at 4, Temp is 1, and the character at 0 is not a space, so the else branch takes
            ' Substring(0, 3), which is 100.
            Temp = Affects.IndexOf("STR") - 3
            If Temp = 0 Then
                Value = CInt(Affects.Substring(0, Affects.IndexOf("STR") - 1))
            ElseIf Affects.Substring(Temp - 1, 1) = " " Then
                Value = CInt(Affects.Substring(Temp, Affects.IndexOf("STR") - Temp - 1))
            Else
                Value = CInt(Affects.Substring(Temp - 1, Affects.IndexOf("STR") - Temp))
            End If
            If Value <= CharVar.CurrStr Then
                ReqsMet = True
            End If
        End If

        If Affects.IndexOf("DEX") > 0 Then
            Temp = Affects.IndexOf("DEX") - 3
            If Temp = 0 Then
                Value = CInt(Affects.Substring(0, Affects.IndexOf("DEX") - 1))
            ElseIf Affects.Substring(Temp - 1, 1) = " " Then
                Value = CInt(Affects.Substring(Temp, Affects.IndexOf("DEX") - Temp - 1))
            Else
                Value = CInt(Affects.Substring(Temp - 1, Affects.IndexOf("DEX") - Temp))
            End If
            If Value <= CharVar.CurrDex Then
                ' A met dexterity keeps the result True only if strength was met or is not listed.
                ' A missed one makes the result False. With both listed, both must be met.
                ReqsMet = ReqsMet Or Affects.IndexOf("STR") <= 0
            Else
                ReqsMet = False
            End If
        End If


        If Affects.IndexOf("MAG") > 0 Then
            Temp = Affects.IndexOf("MAG") - 3
            If Temp = 0 Then
                Value = CInt(Affects.Substring(0, Affects.IndexOf("MAG") - 1))
            ElseIf Affects.Substring(Temp - 1, 1) = " " Then
                Value = CInt(Affects.Substring(Temp, Affects.IndexOf("MAG") - Temp - 1))
            Else
                Value = CInt(Affects.Substring(Temp - 1, Affects.IndexOf("MAG") - Temp))
            End If
            If Value <= CharVar.CurrMag Then
                ' Magic follows the same rule: a met value counts only if every earlier listed
                ' requirement was met, or if none was listed.
                ReqsMet = ReqsMet Or (Affects.IndexOf("STR") <= 0 And Affects.IndexOf("DEX") <= 0)
            Else
                ReqsMet = False
            End If
        End If

        Return ReqsMet
    End Function

    ''' <summary>
    ''' Returns the one-letter armour or weapon prefix used for character sprites. It reads the body
    ''' item for "A" and the hand items for anything else. The weapon branch also calls GetAttFrames
    ''' with the chosen letter, so the attack timing follows the new weapon.
    ''' </summary>
    Public Function GetPrefix(ByVal PrefixType As String) As String
        Dim Prefix As String = ""
        Dim ItName, Temp As String

        If PrefixType = "A" Then
            'armour
            ItName = ItemList(CharVar.ItBody).ItType
            ' Unique items, which have "(U)" in their name, are classed by name. Others are
            ' classed by base type: the listed mail types give m, the plate types give h, and
            ' anything else gives l. An empty body slot (item 0, which has no name) gives l too.
            If CharVar.ItBody <> 0 AndAlso ItemList(CharVar.ItBody).ItName.IndexOf("(U)") > 0 Then
                If ItName = "Sparking Mail" Or ItName = "Arkaine's Valor" Or ItName = "Bone Chain Armor" Then
                    Prefix = "m"
                ElseIf ItName = "Armor of Gloom" Or ItName = "Demon Plate Armor" Or ItName = "Naj's Light Plate" Then
                    Prefix = "h"
                Else
                    Prefix = "l"
                End If
            Else
                If ItName = "Ring Mail" Or ItName = "Chain Mail" Or ItName = "Scale Mail" Or ItName = "Splint Mail" Then
                    Prefix = "m"
                ElseIf ItName = "Breast Plate" Or ItName = "Plate Mail" Or ItName = "Field Plate" Or ItName = "Gothic Plate" Or ItName = "Full Plate Mail" Then
                    Prefix = "h"
                Else
                    Prefix = "l"
                End If
            End If
        Else
            'Weapons
            ItName = ItemList(CharVar.ItHand1).ItType
            ' Weapons are sorted by their type's graphic name. With the first hand empty, an item
            ' in the second hand alone gives u. For two groups, a filled second hand switches the
            ' letter: m becomes h and s becomes d.
            Temp = FindItType(CharVar.ItHand1).GrPicNo
            If CharVar.ItHand1 = 0 Then
                If CharVar.ItHand2 = 0 Then
                    Prefix = "n"
                    GetAttFrames("n")
                Else
                    Prefix = "u"
                    GetAttFrames("u")
                End If
            ElseIf Temp = "Ax012.gif" Then
                Prefix = "a"
                GetAttFrames("a")
            ElseIf Temp = "Bo012.gif" Then
                Prefix = "b"
                GetAttFrames("b")
            ElseIf Temp = "Ma012.gif" Then
                If CharVar.ItHand2 = 0 Then
                    Prefix = "m"
                    GetAttFrames("m")
                Else
                    Prefix = "h"
                    GetAttFrames("h")
                End If
            ElseIf Temp = "St012.gif" Then
                Prefix = "t"
                GetAttFrames("t")
            Else
                If CharVar.ItHand2 = 0 Then
                    Prefix = "s"
                    GetAttFrames("s")
                Else
                    Prefix = "d"
                    GetAttFrames("d")
                End If
            End If
        End If

        Return Prefix
    End Function

    ''' <summary>
    ''' Writes one item's details into the strip below the panels. Each entry is one 8-unit line
    ''' from Y 195, centred on X 161 at 4 units per character. The lines are: the name, with a price
    ''' while selling or repairing; damage, armour class or gold count, depending on the class;
    ''' durability; requirements; and the affects text once the item is identified. Item 0 writes
    ''' nothing and leaves the strip as it was.
    ''' </summary>
    Public Sub WriteItemInfo(ByVal ItemNo As Int16)
        If ItemNo = 0 Then Exit Sub

        Dim item As Items.ItemVar = ItemList(ItemNo)
        Dim ItemClass As String = FindItType(ItemNo).ItemClass
        Dim TempCost As String = ""
        If SellItem Then
            ' The sell price is the same quarter of Value that InvClick pays out.
            TempCost = " (" & CShort(item.Value / 4) & " gp)"
        ElseIf RepairItem Then
            TempCost = " (" & RepairCost(item, ItemNo) & " gp)"
        End If

        Dim SectionWid As Integer = 150 * Diablo.ResType

        ' The strip is cleared to black before the new text is written, so text from a previous
        ' item does not show through.
        DrGr.FillRectangle(Brushes.Black, New Rectangle(SectionWid, 195 * Diablo.ResType, 60, (24 * Diablo.ResType)))
        Dim y As Int16 = 195

        'Name
        If item.Affects = "" Then
            ' An item with no affects shows its name in white. An unidentified magic item shows
            ' only its base type, in gold if its name contains "(U)" and in blue otherwise. An
            ' identified item shows its full name in the same colours.
            WriteGametext(item.ItName & TempCost, 161 - (4 * ((item.ItName.Length + TempCost.Length) / 2)), y, 7, Color.White)
        ElseIf item.Identified = False Then
            If item.ItName.IndexOf("(U)") > 0 Then
                WriteGametext(item.ItType & TempCost, 161 - (4 * ((item.ItName.Length + TempCost.Length) / 2)), y, 7, Color.Gold)
            Else
                WriteGametext(item.ItType & TempCost, 161 - (4 * ((item.ItName.Length + TempCost.Length) / 2)), y, 7, Color.SteelBlue)
            End If
        Else
            If item.ItName.IndexOf("(U)") > 0 Then
                WriteGametext(item.ItName & TempCost, 161 - (4 * ((item.ItName.Length + TempCost.Length) / 2)), y, 7, Color.Gold)
            Else
                WriteGametext(item.ItName & TempCost, 161 - (4 * ((item.ItName.Length + TempCost.Length) / 2)), y, 7, Color.SteelBlue)
            End If
        End If

        y += 8
        'Damage or AC
        If ItemClass = "W" Or ItemClass = "T" Or ItemClass = "B" Then
            ' Each detail line is centred by its full text length. "Damage :   2 - 6" is 16
            ' characters, so it starts at 161 - 32 = 129.
            WriteGametext("Damage :   " & item.MinDam & " - " & item.MaxDam, 161 - (4 * Len("Damage :   " & item.MinDam & " - " & item.MaxDam) / 2), y, 7, Color.White)
            y += 8
        ElseIf ItemClass = "A" Or ItemClass = "S" Then
            WriteGametext("Armour Class :   " & item.AC, 161 - (4 * Len("Armour Class :   " & item.AC) / 2), y, 7, Color.White)
            y += 8
        ElseIf ItemClass = "G" Then
            ' Gold shows only its count.
            WriteGametext(item.Count, 161 - (4 * Len(CStr(item.Count)) / 2), y, 7, Color.White)
            y += 8
        End If

        'durability
        If FindItType(ItemNo).Durability <> 999 Then
            ' A type whose durability is 999 shows no durability line.
            WriteGametext("Durability :   " & item.CurrDurability & "/" & FindItType(ItemNo).Durability, 161 - (4 * Len("Durability :   " & item.CurrDurability & "/" & FindItType(ItemNo).Durability) / 2), y, 7, Color.White)
            y += 8
        End If

        If FindItType(ItemNo).Requirements <> "" Then
            WriteGametext("Requirements :   " & FindItType(ItemNo).Requirements, 161 - (4 * Len("Requirements :   " & FindItType(ItemNo).Requirements) / 2), y, 7, Color.White)
            y += 8
        End If

        If item.Identified Then
            ' The affects text is written from a fixed X of 120 rather than centred.
            WriteGametext(item.Affects, 120, y, 7, Color.White)
        End If
    End Sub

    Public Function RepairCost(ByRef TempIt As Items.ItemVar, ByRef ItemNo As Int16) As Int16
        'Full repair costs 50% of the value for plain items and 15% for magic items, scaled by wear
        If TempIt.CurrDurability = FindItType(ItemNo).Durability Then
            ' Full durability costs nothing. An item with value 1000 at 20 of 40 durability costs
            ' 0.5 * 1000 * 0.5 = 250 if plain and 75 if magic. The Double result is rounded into
            ' the Int16 on return.
            Return 0
        ElseIf TempIt.Affects = "" Then
            Return 0.5 * TempIt.Value * (1 - TempIt.CurrDurability / FindItType(ItemNo).Durability)
        Else
            Return 0.15 * TempIt.Value * (1 - TempIt.CurrDurability / FindItType(ItemNo).Durability)
        End If
    End Function

#Region "Sound functions"
    ''' <summary>
    ''' Plays the handling sound for an ItemList entry, chosen from its type name and class.
    ''' </summary>
    Public Sub PlayInvSound(ByVal ItemNo As Int16)
        Dim IType, ItemClass As String
        IType = ItemList(ItemNo).ItType
        ItemClass = FindItType(ItemNo).ItemClass
        PlayBuyInvSound(IType, ItemClass)
    End Sub

    ''' <summary>
    ''' Chooses a sound by class letter, and within armour and weapons by base type name. The mail
    ''' and plate types share one sound. An unknown class plays nothing.
    ''' </summary>
    Public Sub PlayBuyInvSound(ByVal IType As String, ByVal ItemClass As String)
        If ItemClass = "H" Then
            SoundPlay("inv\invcap.wav")
        ElseIf ItemClass = "A" Then
            If IType = "Ring Mail" Or IType = "Chain Mail" Or IType = "Scale Mail" Or IType = "Splint Mail" Then
                SoundPlay("inv\invharm.wav")
            ElseIf IType = "Breast Plate" Or IType = "Plate Mail" Or IType = "Field Plate" Or IType = "Gothic Plate" Or IType = "Full Plate Mail" Then
                SoundPlay("inv\invharm.wav")
            Else
                SoundPlay("inv\invlarm.wav")
            End If
        ElseIf ItemClass = "W" Then
            If IType = "Small Axe" Or IType = "Axe" Or IType = "Large Axe" Or IType = "Broad Axe" Or IType = "Battle Axe" Or IType = "Great Axe" Then
                SoundPlay("inv\invaxe.wav")
            ElseIf IType = "Club" Or IType = "Spiked Club" Or IType = "Mace" Or IType = "Morning Star" Or IType = "Flail" Or IType = "War Hammer" Or IType = "Maul" Then
                SoundPlay("inv\invstaf.wav")
            Else
                SoundPlay("inv\invsword.wav")
            End If
        ElseIf ItemClass = "B" Then
            SoundPlay("inv\invbow.wav")
        ElseIf ItemClass = "T" Then
            SoundPlay("inv\invstaf.wav")
        ElseIf ItemClass = "S" Then
            SoundPlay("inv\invshiel.wav")
        ElseIf ItemClass = "J" Then
            SoundPlay("inv\invring.wav")
        ElseIf ItemClass = "M" Then
            SoundPlay("inv\invpot.wav")
        ElseIf ItemClass = "G" Then
            SoundPlay("inv\gold.wav")
        ElseIf ItemClass = "O" Then
            SoundPlay("inv\invbook.wav")
        ElseIf ItemClass = "C" Then
            SoundPlay("inv\invscrol.wav")
        End If
    End Sub

    ''' <summary>
    ''' Resolves a tap on a belt slot holding ItemNo and returns the slot's new content. A dead
    ''' character changes nothing. While the main timer runs, the item is used at once. With the
    ''' menus open, the slot works like an equipment slot that accepts only potions and scrolls (M
    ''' and C): with nothing held it picks the item up, a held potion or scroll swaps in or fills
    ''' the empty slot, and anything else is refused.
    ''' </summary>
    Public Function BeltClick(ByVal ItemNo As Int16) As Int16
        If CharVar.CurrHP <= 0 Then
            Return ItemNo
        End If
        If MainTimer.Enabled Then
            Return UseItem(ItemNo)
        Else
            If ItemNo Then
                If SelectedItem = 0 Then
                    SelectedItem = ItemNo
                    WriteItemInfo(SelectedItem)
                    Return 0
                Else
                    If FindItType(SelectedItem).ItemClass = "M" Or FindItType(SelectedItem).ItemClass = "C" Then
                        Dim Temp As Int16
                        Temp = SelectedItem
                        SelectedItem = ItemNo
                        BeltClick = Temp
                        WriteItemInfo(SelectedItem)
                    Else
                        BeltClick = ItemNo
                    End If
                End If
            Else
                ' Tapping an empty slot with nothing held returns the default 0.
                If SelectedItem Then
                    If FindItType(SelectedItem).ItemClass = "M" Or FindItType(SelectedItem).ItemClass = "C" Then
                        BeltClick = SelectedItem
                        SelectedItem = 0
                    Else
                        BeltClick = ItemNo
                    End If
                End If
            End If
        End If
    End Function

    ''' <summary>
    ''' Applies a used item and returns what should remain: 0 when the item was consumed, and ItemNo
    ''' when it had no effect. Callers write that result back into the slot or the held item.
    ''' Potions restore by class, elixirs raise a base stat up to the class caps, and scrolls
    ''' identify or open a portal. An unhandled type comes back unchanged.
    ''' </summary>
    Public Function UseItem(ByVal ItemNo As Int16) As Int16
        Dim mult As Double
        Dim r As New Random()

        If ItemList(ItemNo).ItType = "Healing Potion" Or _
           ItemList(ItemNo).ItType = "Potion of Healing" Or _
           ItemList(ItemNo).ItType = "Scroll of Healing" Then
            'Healing Potion

            If CharVar.CharPrefix = "w" Then
                ' Healing adds a random amount from mult * MaxHP / 8 up to 3 * mult * MaxHP / 8.
                ' The + 1 makes that top value reachable under Random.Next's exclusive upper
                ' bound, and the result is then clamped at MaxHP. A warrior (mult 2) with MaxHP 80
                ' gets 20 to 60.
                mult = 2
            ElseIf CharVar.CharPrefix = "r" Then
                mult = 1.5
            ElseIf CharVar.CharPrefix = "s" Then
                mult = 1
            End If
            CharVar.CurrHP += r.Next((mult * (CharVar.MaxHP / 8)), (mult * (3 * (CharVar.MaxHP / 8)) + 1))
            If CharVar.CurrHP > CharVar.MaxHP Then CharVar.CurrHP = CharVar.MaxHP
            UseItem = 0
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Mana Potion" Or _
               ItemList(ItemNo).ItType = "Potion of Mana" Then
            'Mana Potion

            If CharVar.CharPrefix = "w" Then
                ' Mana multipliers run the other way from healing: the sorceror gets 2 and the
                ' warrior 1.
                mult = 1
            ElseIf CharVar.CharPrefix = "r" Then
                mult = 1.5
            ElseIf CharVar.CharPrefix = "s" Then
                mult = 2
            End If
            CharVar.CurrMana += r.Next((mult * (CharVar.MaxMana / 8)), (mult * (3 * (CharVar.MaxMana / 8)) + 1))
            If CharVar.CurrMana > CharVar.MaxMana Then CharVar.CurrMana = CharVar.MaxMana
            UseItem = 0
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Potion of Rejuvenation" Then
            'Rejuv Pot

            If CharVar.CharPrefix = "w" Then
                ' Rejuvenation applies the healing roll and then the mana roll, each with its own
                ' class multiplier.
                mult = 2
            ElseIf CharVar.CharPrefix = "r" Then
                mult = 1.5
            ElseIf CharVar.CharPrefix = "s" Then
                mult = 1
            End If
            CharVar.CurrHP += r.Next((mult * (CharVar.MaxHP / 8)), (mult * (3 * (CharVar.MaxHP / 8)) + 1))
            If CharVar.CurrHP > CharVar.MaxHP Then CharVar.CurrHP = CharVar.MaxHP
            If CharVar.CharPrefix = "w" Then
                mult = 1
            ElseIf CharVar.CharPrefix = "r" Then
                mult = 1.5
            ElseIf CharVar.CharPrefix = "s" Then
                mult = 2
            End If
            CharVar.CurrMana += r.Next((mult * (CharVar.MaxMana / 8)), (mult * (3 * (CharVar.MaxMana / 8)) + 1))
            If CharVar.CurrMana > CharVar.MaxMana Then CharVar.CurrMana = CharVar.MaxMana
            UseItem = 0
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Potion of Full Rejuvenation" Then
            'Full Rejuv

            CharVar.CurrHP = CharVar.MaxHP
            CharVar.CurrMana = CharVar.MaxMana
            UseItem = 0
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Potion of Full Healing" Then
            'Full Health

            CharVar.CurrHP = CharVar.MaxHP
            UseItem = 0
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Potion of Full Mana" Then
            'Full Mana

            CharVar.CurrMana = CharVar.MaxMana
            UseItem = 0
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Elixir of Strength" Then
            'Str Elixir

            If CharVar.CharPrefix = "w" And CharVar.BaseStr >= 250 Then
                ' Returning ItemNo at the cap leaves the elixir unused, whether it is held or in
                ' the belt.
                UseItem = ItemNo
                Exit Function
            ElseIf CharVar.CharPrefix = "r" And CharVar.BaseStr >= 55 Then
                UseItem = ItemNo
                Exit Function
            ElseIf CharVar.CharPrefix = "s" And CharVar.BaseStr >= 45 Then
                UseItem = ItemNo
                Exit Function
            End If
            CharVar.BaseStr += 1
            CharVar.CurrStr += 1
            UseItem = 0
            CalcStats()
            CalcAC()
            CalcDam()
            If CharScrOpen Then DrawMenus()
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Elixir of Magic" Then
            'Mag Elixir

            If CharVar.CharPrefix = "w" And CharVar.BaseMag >= 50 Then
                UseItem = ItemNo
                Exit Function
            ElseIf CharVar.CharPrefix = "r" And CharVar.BaseMag >= 70 Then
                UseItem = ItemNo
                Exit Function
            ElseIf CharVar.CharPrefix = "s" And CharVar.BaseMag >= 250 Then
                UseItem = ItemNo
                Exit Function
            End If
            CharVar.BaseMag += 1
            CharVar.CurrMag += 1
            UseItem = 0
            CalcStats()
            CalcAC()
            CalcDam()
            ' Stats are recalculated before the refill, so mana fills to the new maximum. The
            ' vitality elixir refills HP the same way.
            CharVar.CurrMana = CharVar.MaxMana
            If CharScrOpen Then DrawMenus()
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Elixir of Dexterity" Then
            'Dex Elixir

            If CharVar.CharPrefix = "w" And CharVar.BaseDex >= 60 Then
                UseItem = ItemNo
                Exit Function
            ElseIf CharVar.CharPrefix = "r" And CharVar.BaseDex >= 250 Then
                UseItem = ItemNo
                Exit Function
            ElseIf CharVar.CharPrefix = "s" And CharVar.BaseDex >= 85 Then
                UseItem = ItemNo
                Exit Function
            End If
            CharVar.BaseDex += 1
            CharVar.CurrDex += 1
            UseItem = 0
            CalcStats()
            CalcAC()
            CalcDam()
            If CharScrOpen Then DrawMenus()
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Elixir of Vitality" Then
            'Vit Elixir

            If CharVar.CharPrefix = "w" And CharVar.BaseVit >= 100 Then
                UseItem = ItemNo
                Exit Function
            ElseIf CharVar.CharPrefix = "r" And CharVar.BaseVit >= 80 Then
                UseItem = ItemNo
                Exit Function
            ElseIf CharVar.CharPrefix = "s" And CharVar.BaseVit >= 80 Then
                UseItem = ItemNo
                Exit Function
            End If
            CharVar.BaseVit += 1
            CharVar.CurrVit += 1
            UseItem = 0
            CalcStats()
            CalcAC()
            CalcDam()
            CharVar.CurrHP = CharVar.MaxHP
            If CharScrOpen Then DrawMenus()
            DrawMainBottom(True)
        ElseIf ItemList(ItemNo).ItType = "Spectral Elixir" And GameVars.MushroomQuest = 10 Then
            'Spectral Elixir

            If CharVar.CharPrefix = "w" Then
                ' Applies only once MushroomQuest is 10. Each base stat below its class cap gains
                ' 3, and the recalculation follows. In any other quest state, this item is
                ' returned unused.
                If CharVar.BaseStr < 250 Then CharVar.BaseStr += 3
                If CharVar.BaseMag < 50 Then CharVar.BaseMag += 3
                If CharVar.BaseDex < 60 Then CharVar.BaseDex += 3
                If CharVar.BaseVit < 100 Then CharVar.BaseVit += 3
            ElseIf CharVar.CharPrefix = "r" Then
                If CharVar.BaseStr < 55 Then CharVar.BaseStr += 3
                If CharVar.BaseMag < 70 Then CharVar.BaseMag += 3
                If CharVar.BaseDex < 250 Then CharVar.BaseDex += 3
                If CharVar.BaseVit < 80 Then CharVar.BaseVit += 3
            ElseIf CharVar.CharPrefix = "s" Then
                If CharVar.BaseStr < 45 Then CharVar.BaseStr += 3
                If CharVar.BaseMag < 250 Then CharVar.BaseMag += 3
                If CharVar.BaseDex < 85 Then CharVar.BaseDex += 3
                If CharVar.BaseVit < 80 Then CharVar.BaseVit += 3
            End If
            UseItem = 0
            CalcStats()
            CalcAC()
            CalcDam()
            CharVar.CurrHP = CharVar.MaxHP
            If CharScrOpen Then DrawMenus()
            DrawMainBottom(True)
        ElseIf FindItType(ItemNo).ItemClass = "O" Then
            'Open the spellbook page
            ReadBook(ItemNo)
        ElseIf ItemList(ItemNo).ItType = "Scroll of Identify" Then
            'Apply the identify scroll effect
            IdentifyIt = True
            ' Identify acts on nothing yet; it arms IdentifyIt for the next tap. This branch
            ' returns 0, and the book and portal branches leave the result at its default of 0, so
            ' all three items are consumed.
            UseItem = 0
        ElseIf ItemList(ItemNo).ItType = "Scroll of Town Portal" Then
            'Apply the town portal effect
            Dim Portal As CellLoc
            ' The portal is added at the player's map cell and also recorded in Map.SarcObj. A
            ' single entry with x = -1 is treated as an empty list and overwritten rather than
            ' appended to. The portal cell and the current level number are kept in GameVars.
            Portal = Magic.AddPortal(GameVars.CharX + GameVars.ScrLhsX, GameVars.CharY + GameVars.ScrTopY)
            SoundPlay("obj\portal.wav")
            If Map.SarcObj.Length = 1 And Map.SarcObj(0).x = -1 Then
                Map.SarcObj(0).x = Portal.x
                Map.SarcObj(0).y = Portal.y
            Else
                ReDim Preserve Map.SarcObj(Map.SarcObj.Length)
                Map.SarcObj(Map.SarcObj.Length - 1).x = Portal.x
                Map.SarcObj(Map.SarcObj.Length - 1).y = Portal.y
            End If
            GameVars.TPortalX = Portal.x
            GameVars.TPortalY = Portal.y
            GameVars.TPortalLvl = GameVars.LevelNo
            If MainTimer.Enabled = True Then DrawMain(1)
        Else
            UseItem = ItemNo
        End If
        ' With MainTimer stopped, the bar is repainted here to show the change.
        If MainTimer.Enabled = False Then DrawMainBottom(True)
    End Function

#End Region

    ''' <summary>
    ''' Sets the character's animation frame counts and attack speed for the class and the weapon
    ''' letter from GetPrefix. CStandFrames defaults to 8, and most warrior letters raise it to 10.
    ''' CharAttSpeed is a per-weapon number divided by attack frames over FrameSkip, so a rogue with
    ''' b gets 350 / (12 / FrameSkip), about 29.2 at FrameSkip 1. CBlockFrames is non-zero only for
    ''' d, h and u. CHitFrames is 7, 6 or 8 by class, and any class other than r or w takes the last
    ''' branch.
    ''' </summary>
    Public Sub GetAttFrames(ByVal Weapon As String)
        CharVar.CStandFrames = 8
        If CharVar.CharPrefix = "r" Then
            If Weapon = "a" Then
                CharVar.CAttFrames = 22
                CharVar.CharAttSpeed = 650 / (22 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "b" Then
                CharVar.CAttFrames = 12
                CharVar.CharAttSpeed = 350 / (12 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "d" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 4
            ElseIf Weapon = "h" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 4
            ElseIf Weapon = "m" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "n" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "s" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "t" Then
                If CharVar.CharArmPrefix = "l" Then
                    CharVar.CAttFrames = 16
                    CharVar.CharAttSpeed = 550 / (16 / Diablo.FrameSkip)
                Else
                    CharVar.CAttFrames = 18
                    CharVar.CharAttSpeed = 550 / (18 / Diablo.FrameSkip)
                End If
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "u" Then
                CharVar.CAttFrames = 18
                CharVar.CharAttSpeed = 500 / (18 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 4
            End If
            CharVar.CHitFrames = 7
        ElseIf CharVar.CharPrefix = "w" Then
            If Weapon = "a" Then
                CharVar.CAttFrames = 20
                CharVar.CStandFrames = 10
                CharVar.CharAttSpeed = 500 / (20 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "b" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 550 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "d" Then
                CharVar.CAttFrames = 16
                CharVar.CStandFrames = 10
                CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 2
            ElseIf Weapon = "h" Then
                CharVar.CAttFrames = 16
                CharVar.CStandFrames = 10
                CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 2
            ElseIf Weapon = "m" Then
                CharVar.CStandFrames = 10
                If CharVar.CharArmPrefix = "h" Then
                    CharVar.CAttFrames = 17
                    CharVar.CharAttSpeed = 450 / (17 / Diablo.FrameSkip)
                Else
                    CharVar.CAttFrames = 16
                    CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
                End If
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "n" Then
                CharVar.CStandFrames = 10
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "s" Then
                CharVar.CStandFrames = 10
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "t" Then
                CharVar.CStandFrames = 10
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 550 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "u" Then
                CharVar.CStandFrames = 10
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 2
            End If
            CharVar.CHitFrames = 6
        Else    'Sorceror
            If Weapon = "a" Then
                CharVar.CAttFrames = 24
                CharVar.CharAttSpeed = 800 / (24 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "b" Then
                CharVar.CAttFrames = 20
                CharVar.CharAttSpeed = 800 / (20 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "d" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 600 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 6
            ElseIf Weapon = "h" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 600 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 6
            ElseIf Weapon = "m" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 600 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "n" Then
                CharVar.CAttFrames = 20
                CharVar.CharAttSpeed = 450 / (20 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "s" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 600 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "t" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 600 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 0
            ElseIf Weapon = "u" Then
                CharVar.CAttFrames = 16
                CharVar.CharAttSpeed = 450 / (16 / Diablo.FrameSkip)
                CharVar.CBlockFrames = 6
            End If
            CharVar.CHitFrames = 8
        End If
    End Sub

    ''' <summary>
    ''' Sums the counts of all gold items anchored on the grid. Gold that is held is not counted.
    ''' </summary>
    Public Function CalcGold() As Long
        Dim counterX, counterY As Byte
        CalcGold = 0

        For counterY = 0 To 3
            For counterX = 0 To 9
                If CharVar.InvCells(counterX, counterY) > 0 Then
                    If ItemList(CharVar.InvCells(counterX, counterY)).ItType = "Gold" Then
                        CalcGold += ItemList(CharVar.InvCells(counterX, counterY)).Count
                    End If
                End If
            Next counterX
        Next counterY
    End Function

    ''' <summary>
    ''' Merges gold item ItemNo into the gold stacks on the grid, each capped at 5000. AddX and AddY
    ''' restrict the scan to one column and one row, with -1 meaning any. An overflow stays on
    ''' ItemNo and the scan moves on: stacks of 4800 and 100 with 500 incoming end at 5000 and 400,
    ''' with the incoming item emptied. Returns True only when ItemNo is fully absorbed, in which
    ''' case it is blanked.
    ''' </summary>
    Public Function AddInvGold(ByVal ItemNo As Int16, Optional ByVal AddX As SByte = -1, Optional ByVal AddY As SByte = -1) As Boolean
        Dim counterX, counterY As Byte

        AddInvGold = False

        ' A count of zero or less is treated as 1.
        If ItemList(ItemNo).Count <= 0 Then ItemList(ItemNo).Count = 1

        For counterY = 0 To 3
            ' Both coordinates given limits the search to that single cell, which is how
            ' AddToInvCell merges gold into the stack under a tap.
            If counterY = AddY Or AddY = -1 Then
                For counterX = 0 To 9
                    If counterX = AddX Or AddX = -1 Then
                        If CharVar.InvCells(counterX, counterY) > 0 Then
                            If ItemList(CharVar.InvCells(counterX, counterY)).ItType = "Gold" Then
                                If ItemList(CharVar.InvCells(counterX, counterY)).Count < 5000 Then
                                    If ItemList(ItemNo).Count > 0 Then
                                        ItemList(CharVar.InvCells(counterX, counterY)).Count += ItemList(ItemNo).Count
                                        If ItemList(CharVar.InvCells(counterX, counterY)).Count > 5000 Then
                                            ItemList(ItemNo).Count = ItemList(CharVar.InvCells(counterX, counterY)).Count - 5000
                                            ItemList(CharVar.InvCells(counterX, counterY)).Count = 5000
                                        Else
                                            ItemList(ItemNo).Count = 0
                                            ItemList(ItemNo).ItType = ""
                                            AddInvGold = True
                                            Exit Function
                                        End If
                                    End If
                                End If
                            End If
                        End If
                    End If
                Next counterX
            End If
        Next counterY
        ' Reaching this point means gold is left over or no stack had room, so the result stays
        ' False and the caller places the remainder.
        If ItemList(ItemNo).Count > 0 Then AddInvGold = False
    End Function

    ''' <summary>
    ''' Takes Amount out of the gold stacks in grid order. A stack no larger than what is still owed
    ''' is emptied and removed, and the rest comes from the next stack. Stacks of 300 and 5000
    ''' paying 500 leave none and 4800. Returns True once the full amount is paid. If the gold runs
    ''' out first, it returns False with the emptied stacks already removed. InvClick checks
    ''' CalcGold before calling it.
    ''' </summary>
    Public Function RemInvGold(ByVal Amount As Long) As Boolean
        Dim counterX, counterY As Byte
        RemInvGold = False

        For counterY = 0 To 3
            For counterX = 0 To 9
                If CharVar.InvCells(counterX, counterY) > 0 Then
                    If ItemList(CharVar.InvCells(counterX, counterY)).ItType = "Gold" Then
                        If ItemList(CharVar.InvCells(counterX, counterY)).Count <= Amount Then
                            Amount -= ItemList(CharVar.InvCells(counterX, counterY)).Count
                            ItemList(CharVar.InvCells(counterX, counterY)).Count = 0
                            ItemList(CharVar.InvCells(counterX, counterY)).ItType = ""
                            CharVar.InvCells(counterX, counterY) = 0
                            If Amount = 0 Then RemInvGold = True : Exit Function
                        Else
                            ItemList(CharVar.InvCells(counterX, counterY)).Count -= Amount
                            If ItemList(CharVar.InvCells(counterX, counterY)).Count = 0 Then
                                ItemList(CharVar.InvCells(counterX, counterY)).ItType = ""
                            End If
                            RemInvGold = True
                            Exit Function
                        End If
                    End If
                End If
            Next counterX
        Next counterY
    End Function
    ''' <summary>
    ''' True if any grid anchor holds an item of type ItType. Belt and equipped items are not
    ''' searched.
    ''' </summary>
    Public Function InInv(ByVal ItType As String) As Boolean
        Dim counterx, countery As Byte
        For countery = 0 To 3
            For counterx = 0 To 9
                If CharVar.InvCells(counterx, countery) > 0 Then
                    If ItemList(CharVar.InvCells(counterx, countery)).ItType = ItType Then
                        Return True
                    End If
                End If
            Next counterx
        Next countery
        Return False
    End Function

End Module
End Namespace
