' Runs the game's main form: Load reads settings from a config text file beside the executable, or
' falls back to defaults, then checks a required DLL's presence and length, picks a 1x or 2x
' screen scale and loads the menu images. The Status byte is the state machine shared by every
' handler: Click sends each tap to a per-status handler, OnPaint draws only the title and the two
' error screens, and the handlers move Status through class choice, name entry, overwrite
' confirmation and save loading. Initialisegame loads all game data while drawing a progress bar
' and then sets Status to 1. Focus events force a screen orientation while the form is active and
' restore the captured original afterwards.
Imports Microsoft.WindowsCE.Forms
Imports PDiablo.PDiablo

Public Partial Class Diablo
    Inherits System.Windows.Forms.Form

    ''' <summary>
    ''' Runs the message loop on the form's default instance until it closes.
    ''' </summary>
    Public Shared Sub Main()
        Application.Run(Diablo)
    End Sub

    ''' <summary>
    ''' Width and height in pixels of one character graphic cell, set in Load from ResType: 64x32 at
    ''' ResType 1, 128x64 at ResType 2.
    ''' </summary>
    Public wid As Byte
    Public hei As Byte
    ''' <summary>
    ''' MainLoc is the game folder and ends with a backslash in both Load branches, because ImgLoc,
    ''' the save paths and the DLL path are all formed by appending to it.
    ''' </summary>
    Public ImgLoc, MainLoc As String
    ''' <summary>
    ''' ResType is the screen scale factor, 1 for a client width up to 320 and 2 otherwise; menu
    ''' coordinates in the click handlers are written in 320x240 units and multiplied by it.
    ''' </summary>
    Public ResType, TimerInt, FrameSkip As Byte
    Public PlaySounds, PlayMusic As Boolean
    Public ContWalk As Byte
    Public CellShading, MonLoS, UniqueCells, SwingOnly, SpellOnly As Boolean
    ''' <summary>
    ''' Screen state read by Click and OnPaint: 0 title menu, 1 playing, 2 class choice, 3 name
    ''' entry, 4 in-game menu, 5 save list, 6 overwrite prompt, 12 missing DLL, 13 wrong DLL size.
    ''' </summary>
    Public Status As Byte = 0
    Public MainMenu As Image
    ''' <summary>
    ''' This Graphics is made from the form at construction, and made again once the form is shown
    ''' at its size. Drawing through it bypasses OnPaint.
    ''' </summary>
    Public DGr As Graphics = Me.CreateGraphics
    ''' <summary>
    ''' Original screen orientation, captured on the first GotFocus and written back on LostFocus,
    ''' on Closed and when quitting from the menu.
    ''' </summary>
    Dim ScrOrient As Object
    Dim Background, ChooseChar, Done As Image
    ''' <summary>
    ''' Save folder names in the order they were drawn on the load screen, so a row index worked out
    ''' in StatusFiveClick maps straight to a name.
    ''' </summary>
    Dim LoadCharName As List(Of String)
    ''' <summary>
    ''' Name entry box; Initialisegame disposes it and sets it to Nothing, and StatusTwoClick builds
    ''' a new one whenever class choice leads to Status 3.
    ''' </summary>
    Dim PName As New TextBox

    Private Sub Diablo_Load(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles MyBase.Load
        Dim LineCount As Byte = 1
        Dim ConfigName As String = System.IO.Path.Combine(System.IO.Path.GetDirectoryName([System].Reflection.Assembly.GetExecutingAssembly.Location), "config.txt")

        If IO.File.Exists(ConfigName) Then
            Dim ConfigFile As New System.IO.StreamReader(ConfigName)
            While ConfigFile.EndOfStream = False
                Dim ContLine As String = ConfigFile.ReadLine
                If LineCount = 1 Then
                    ' Only the first character is used, and it is compared as a number, so 0 turns
                    ' the option off and any other digit turns it on; each line must therefore
                    ' start with a digit.
                    If ContLine.Substring(0, 1) = 0 Then PlaySounds = False Else PlaySounds = True
                ElseIf LineCount = 2 Then
                    If ContLine.Substring(0, 1) = 0 Then PlayMusic = False Else PlayMusic = True
                ElseIf LineCount = 3 Then
                ElseIf LineCount = 4 Then
                    ' The timer value is one or two digits followed by a semicolon: "8;" gives 8,
                    ' while "20;" reads 20 and is then capped to 15. The line needs at least two
                    ' characters for this test.
                    If ContLine.Substring(1, 1) = ";" Then
                        TimerInt = CInt(ContLine.Substring(0, 1))
                    Else
                        TimerInt = CInt(ContLine.Substring(0, 2))
                        If TimerInt > 15 Then TimerInt = 15
                    End If
                ElseIf LineCount = 5 Then
                    ' Only one digit is read here, so values above 9 cannot be set from the file.
                    FrameSkip = CInt(ContLine.Substring(0, 1))
                ElseIf LineCount = 6 Then
                    ContWalk = CInt(ContLine.Substring(0, 1))
                ElseIf LineCount = 7 Then
                    If ContLine.Substring(0, 1) = 0 Then CellShading = False Else CellShading = True
                ElseIf LineCount = 8 Then
                    If ContLine.Substring(0, 1) = 0 Then MonLoS = False Else MonLoS = True
                ElseIf LineCount = 9 Then
                    If ContLine.Substring(0, 1) = 0 Then UniqueCells = False Else UniqueCells = True
                End If
                LineCount = LineCount + 1
            End While
            ConfigFile.Close()
            ' With a config file present, the game folder is the executable's own folder; without
            ' one, it is the fixed storage-card path set below.
            MainLoc = System.IO.Path.GetDirectoryName([System].Reflection.Assembly.GetExecutingAssembly.Location) + "\"
        Else
            PlaySounds = False
            PlayMusic = False
            TimerInt = 10
            FrameSkip = 2
            MainLoc = "Storage Card\Diablo\"
            ContWalk = 1
            CellShading = True
            MonLoS = True
            UniqueCells = True
        End If

        'FOR DISPLAY RESOLUTION
        If Me.ClientSize.Width <= 320 Then ResType = 1 Else ResType = 2

        ' Backslashes are turned into forward slashes before the existence check. A missing file
        ' sets Status 12, and either error status makes OnPaint draw a message and the next tap
        ' close the form.
        If IO.File.Exists((MainLoc & "diabloui.dll").Replace("\", "/")) = False Then
            Status = 12
        ElseIf (FileLength(MainLoc & "diabloui.dll") < 257000 Or FileLength(MainLoc & "diabloui.dll") > 266300) And FileLength(MainLoc & "diabloui.dll") <> 272384 Then
            Status = 13
        End If

        'IMAGE AND CHARACTER GRAPHIC SIZE
        ImgLoc = MainLoc & "Images\"
        If ResType = 1 Then
            wid = 64
            hei = 32
        Else
            wid = 128
            hei = 64
        End If

        'LOAD MAIN GRAPHICS
        Background = DiabGetImage("Main\Title.jpg")
        MainMenu = DiabGetImage("Main\Options.bmp")
        ChooseChar = DiabGetImage("Main\ChooseChar.gif")
        Done = DiabGetImage("Main\Done.bmp")
        Load_Drawing()

        SwingOnly = False
    End Sub

    Private Sub Diablo_Shown(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Shown
        DGr = Me.CreateGraphics
    End Sub

    Private Sub Diablo_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Click
        ' Click carries no position, so the tap point is read from the global cursor and converted
        ' to client coordinates.
        Dim MousePos As Point = PointToClient(Windows.Forms.Control.MousePosition)
        Dim MouseX As Short = MousePos.X
        Dim MouseY As Short = MousePos.Y

        'MAIN MENU
        If Status = 0 Then
            StatusZeroClick(MouseX, MouseY, 0)

        ElseIf Status = 1 Then
            ' While playing, taps above MainTop's height go to the game view only while MainTimer
            ' runs: TownClick when LevelNo is 0 and MainClick on any other level. With the timer
            ' stopped they go to UpperClick. Taps at or below that height go to LowerClick.
            If MouseY < MainTop.Height Then
                If MainTimer.Enabled = True Then
                    If GameVars.LevelNo = 0 Then
                        TownClick(MouseX, MouseY)
                    Else
                        MainClick(MouseX, MouseY)
                    End If
                Else
                    UpperClick(MouseX, MouseY)
                End If

            Else
                LowerClick(MouseX, MouseY)
            End If

            'CHOOSE NEW OR LOAD CHARACTER
        ElseIf Status = 2 Then
            StatusTwoClick(MouseX, MouseY)

            'CHOOSE CHARACTER NAME
        ElseIf Status = 3 Then
            StatusThreeClick(MouseX, MouseY)

            'INGAME MAIN MENU CLICK
        ElseIf Status = 4 Then
            ' The in-game menu reuses the title-menu hit bands, and InGame 1 turns the first band
            ' into saving.
            StatusZeroClick(MouseX, MouseY, 1)

            'LOAD SAVED CHARACTER
        ElseIf Status = 5 Then
            StatusFiveClick(MouseX, MouseY)

            'DO YOU WISH TO OVERWRITE
        ElseIf Status = 6 Then
            StatusSixClick(MouseX, MouseY)

        ElseIf Status = 12 Or Status = 13 Then
            ' Either error screen closes the app on any tap.
            Me.Close()

        End If
    End Sub

    ''' <summary>
    ''' Only the title menu and the two error screens are painted here; the other states are drawn
    ''' by the click handlers and the game drawing code. The error sign uses fixed 320x240
    ''' coordinates whatever the ResType.
    ''' </summary>
    Protected Overrides Sub OnPaint(ByVal e As System.Windows.Forms.PaintEventArgs)
        If Status = 0 Then
            e.Graphics.DrawImage(Background, 0, 0)
            ' The menu overlay is placed at 96,87, the same origin that StatusZeroClick scales by
            ' ResType for its hit test.
            DrawOverlay(e.Graphics, New Rectangle(0, 0, MainMenu.Width, MainMenu.Height), MainMenu, 96, 87)
        ElseIf Status = 12 Then
            Dim MainSign As New Rectangle(0, 0, 320, 240)
            e.Graphics.FillRectangle(New SolidBrush(Color.Black), MainSign)
            MainSign = New Rectangle(75, 100, 170, 40)
            e.Graphics.FillRectangle(New SolidBrush(Color.RoyalBlue), MainSign)
            e.Graphics.DrawString("Can't find ""diabloui.dll"" " & vbCrLf & "in the ""Diablo"" folder", New Font("Arial", 7, FontStyle.Regular), New SolidBrush(Color.White), 85, 110)
        ElseIf Status = 13 Then
            Dim MainSign As New Rectangle(0, 0, 320, 240)
            e.Graphics.FillRectangle(New SolidBrush(Color.Black), MainSign)
            MainSign = New Rectangle(75, 100, 170, 40)
            e.Graphics.FillRectangle(New SolidBrush(Color.RoyalBlue), MainSign)
            e.Graphics.DrawString("Incorrect ""diabloui.dll"" file " & vbCrLf & "in the ""Diablo"" folder", New Font("Arial", 7, FontStyle.Regular), New SolidBrush(Color.White), 85, 110)
        End If
    End Sub

    ''' <summary>
    ''' Draws a loading bar straight onto the form graphics. The inner bar is 3 units per percent,
    ''' times ResType: at 30 percent and ResType 2 it is 3*30*2 = 180 pixels wide inside a 604-pixel
    ''' frame, and at 100 it fills 600 of those pixels.
    ''' </summary>
    Public Sub ShowProgBar(ByVal Percent As Byte)
        Dim SurroundBar As New Rectangle(9 * ResType, 181 * ResType, 302 * ResType, 9 * ResType)
        Dim ProgBar As New Rectangle(10 * ResType, 182 * ResType, 3 * Percent * ResType, 7 * ResType)

        If Percent <> 100 Then
            ' Initialisegame disposes Background before its first call, so while loading, this
            ' guard skips the redraw and the bar is drawn over whatever is already on screen.
            If Background IsNot Nothing Then DiabDrawImage(Background, 0, 0)
        Else
            ' At 100 percent the screen is cleared and the game view is drawn first, so the final
            ' bar appears over the game view.
            If ResType = 1 Then
                Dim ClearMainScr As New Rectangle(0, 0, 320, 240)
                DGr.FillRectangle(Brushes.Black, ClearMainScr)
            Else
                Dim ClearMainScr As New Rectangle(0, 0, 640, 480)
                DGr.FillRectangle(Brushes.Black, ClearMainScr)
            End If
            DiaMain.DrawMain(1)
        End If

        DGr.FillRectangle(Brushes.Gray, SurroundBar)
        DGr.FillRectangle(Brushes.ForestGreen, ProgBar)
        DGr.DrawString("www.pocketgames.example    -    Pocket Diablo v0.7", New Font("Arial", 7, FontStyle.Regular), Brushes.White, SurroundBar.X + (20 * ResType), SurroundBar.Y - 1)
    End Sub

    Private Sub Diablo_Closed(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.Closed
        ' Puts back the orientation captured on first focus.
        SystemSettings.ScreenOrientation = ScrOrient
    End Sub

    Private Sub Diablo_LostFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.LostFocus
        SystemSettings.ScreenOrientation = ScrOrient
    End Sub

    Private Sub Diablo_GotFocus(ByVal sender As Object, ByVal e As System.EventArgs) Handles Me.GotFocus
        ' Only the first capture is kept, so a later GotFocus never records the forced value 1 as
        ' the original.
        If ScrOrient Is Nothing Then
            ScrOrient = SystemSettings.ScreenOrientation
        End If
        SystemSettings.ScreenOrientation = 1
    End Sub

    Private Sub EoB_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles Me.KeyDown
        If e.KeyCode = Keys.Up Then
        ElseIf e.KeyCode = Keys.Down Then
        ElseIf e.KeyCode = Keys.Left Then
            If Status = 3 Then
            End If
        ElseIf e.KeyCode = Keys.Right Then
        ElseIf e.KeyCode = Keys.Enter Then
            ' Enter toggles SwingOnly; each switch resets CharActCounter and sets CharAction to 3
            ' when turning it on and to 1 when turning it off.
            If SwingOnly = False Then
                SwingOnly = True
                CharActCounter = 0
                CharAction = 3
            Else
                SwingOnly = False
                CharActCounter = 0
                CharAction = 1
            End If
        End If
    End Sub

    ''' <summary>
    ''' Starts play for a saved character when given L, and for a new one on any other value. Title
    ''' and name-entry resources are released first, then item and spell tables load, then character
    ''' state, and only after that does the class prefix set the spell frame count. Monster,
    ''' picture, map, menu and shop loading follow, with progress shown at 0, 30, 60, 80 and 100.
    ''' </summary>
    Public Sub Initialisegame(ByVal NewOrLoad As String)
        If PName IsNot Nothing Then
            PName.Dispose()
            PName = Nothing
        End If

        ' ChooseChar and Done are loaded and released together, so one check covers both.
        If ChooseChar IsNot Nothing Then
            ChooseChar.Dispose()
            ChooseChar = Nothing
            Done.Dispose()
            Done = Nothing
        End If

        If Background IsNot Nothing Then
            Background.Dispose()
            Background = Nothing
        End If

        ShowProgBar(0)

        LoadItType()
        LoadPrefix()
        LoadSuffix()
        Magic.InitSpells()

        ' A load reads the saved game variables, character and items before LoadDefaults and
        ' GetAttFrames, which take the prefixes just read. A new game instead generates quests and
        ' a map number and puts the hero at 0,5 facing 1, with the screen origin at 10,25 on level
        ' 0.
        If NewOrLoad = "L" Then
            LoadGameVars()
            LoadChar()
            LoadItems()
            LoadDefaults(CharVar.CharPrefix)
            GetAttFrames(CharVar.CharWeapPrefix)
            Magic.LoadSpells()
        Else
            QuestGen()
            Map.NewMapNo()
            GameVars.LevelNo = 0
            GameVars.ScrLhsX = 10
            GameVars.ScrTopY = 25
            GameVars.CharX = 0
            GameVars.CharY = 5
            GameVars.DestX = 0
            GameVars.DestY = 5
            GameVars.Facing = 1
        End If

        ' The spell-cast frame count is the class base count divided by FrameSkip and rounded:
        ' with FrameSkip 3, 20/3 = 6.67 gives 7 and 8/3 = 2.67 gives 3. Any prefix other than r, w
        ' or s leaves the value unchanged.
        If CharVar.CharPrefix = "r" Then
            Magic.CharMagFrames = Math.Round(16 / FrameSkip)
        ElseIf CharVar.CharPrefix = "w" Then
            Magic.CharMagFrames = Math.Round(20 / FrameSkip)
        ElseIf CharVar.CharPrefix = "s" Then
            Magic.CharMagFrames = Math.Round(8 / FrameSkip)
        End If

        ' Both Nothing and an empty string fall back to q, so the magic picture loading further
        ' down has a prefix to use.
        If Magic.CharMagPrefix Is Nothing Then Magic.CharMagPrefix = "q"
        If Magic.CharMagPrefix = "" Then Magic.CharMagPrefix = "q"
        ' Set to an empty string so it is not Nothing when the ranged-spell pictures load further
        ' down.
        If Magic.MagRangedPic Is Nothing Then Magic.MagRangedPic = ""

        LoadMon()
        ShowProgBar(30)

        LoadCharPics()
        ShowProgBar(60)

        Load_Map(True)
        LoadGameMenus()
        LoadCharMagPics()
        LoadCharMagRangedPics()
        ShowProgBar(80)

        LoadRanged()

        Load_Main()
        LoadItemPics()
        LoadShopLists()
        ShowProgBar(100)

        ' The title menu image is replaced by the in-game one, whose size StatusZeroClick then
        ' uses for its hit bands.
        MainMenu = DiabGetImage("Main\OptionsInGame.bmp")

        DrawMain(1)
        Status = 1
    End Sub

    ''' <summary>
    ''' Handles taps on the menu image for both the title (InGame 0) and the in-game menu (InGame
    ''' 1). The bands lie within the image's width from x = 96*ResType: with ResType 2 the first
    ''' covers y 174 to 215, the second 216 to 261, and the third runs from 262 to 174 plus the
    ''' image height.
    ''' </summary>
    Public Sub StatusZeroClick(ByVal x As Short, ByVal y As Short, ByVal InGame As Byte)
        If x >= (96 * ResType) And x < (96 * ResType) + MainMenu.Width Then
            Dim CharNo As Byte

            If y >= (87 * ResType) And y < (108 * ResType) Then
                ' From the title this band opens class choice; in game it saves monsters, items,
                ' variables, character, map and spells and then calls SaveAllFiles, but only while
                ' the hero's HP is above 0.
                If InGame = 0 Then
                    Status = 2
                    DrGr.FillRectangle(Brushes.Black, New Rectangle(0, 0, Background.Width, Background.Height))
                    DiabDrawImage(ChooseChar, 46, 37)
                    DrGr.DrawString("SELECT A CHARACTER", New Font("Arial", 9, FontStyle.Regular), Brushes.Gold, 150 * ResType, 47 * ResType)
                    DrawToScreen()
                    SoundPlay("titlslct.wav")
                    LoadItType()
                Else
                    If CharVar.CurrHP > 0 Then
                        CloseMenus()
                        SoundPlay("titlslct.wav")
                        SaveMon()
                        SaveItems()
                        SaveGameVars()
                        SaveChar()
                        SaveMap()
                        Magic.SaveSpells()
                        SaveAllFiles()
                    End If
                End If

            ElseIf y >= (108 * ResType) And y < (131 * ResType) Then
                SoundPlay("titlslct.wav")
                ' Lists each subfolder of the Save folder as a character, one row every 12 units
                ' from y 62, and records the names in the same order for StatusFiveClick. The list
                ' is created once and cleared on later visits.
                Status = 5
                If LoadCharName Is Nothing Then
                    LoadCharName = New List(Of String)
                Else
                    LoadCharName.Clear()
                End If
                DrGr.FillRectangle(Brushes.Black, New Rectangle(0, 0, Me.Width, Me.Height))
                DrGr.DrawString("SELECT A CHARACTER", New Font("Arial", 9, FontStyle.Regular), Brushes.Gold, 80 * ResType, 47 * ResType)
                Dim CharName As String = ""
                Dim SaveFile As New System.IO.DirectoryInfo(MainLoc & "Save")
                CharNo = 0
                Dim MainDirectory As System.IO.DirectoryInfo
                ' An empty Save folder leaves only the heading and CANCEL on screen.
                For Each MainDirectory In SaveFile.GetDirectories
                    CharNo = CharNo + 1
                    DrGr.DrawString(MainDirectory.Name, New Font("Arial", 7, FontStyle.Regular), Brushes.Gold, 80 * ResType, (50 + (CharNo * 12)) * ResType)
                    LoadCharName.Add(MainDirectory.Name)
                Next
                DrGr.DrawString("CANCEL", New Font("Arial", 9, FontStyle.Regular), Brushes.Gold, 150 * ResType, 220 * ResType)

                DrawToScreen()
                SoundPlay("titlslct.wav")

            ElseIf y >= (131 * ResType) And y < (87 * ResType) + MainMenu.Height Then
                SoundPlay("titlslct.wav")
                ' Quitting calls DeleteAllFiles, restores the orientation, then disposes and
                ' closes the form.
                DeleteAllFiles()
                SystemSettings.ScreenOrientation = ScrOrient
                Me.Dispose()
                GC.Collect()
                GC.WaitForPendingFinalizers()
                Me.Close()

            Else
                ' In game, a tap outside the bands closes the menus, unless the hero's HP is 0 or
                ' below.
                If InGame = 1 Then
                    If CharVar.CurrHP > 0 Then CloseMenus()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Class choice: three 38-unit bands starting at y 37 pick w, r and s, each passing that prefix
    ''' to NewGame and LoadDefaults, and the band from 151 returns to the title menu. Reaching
    ''' Status 3 builds a new name box and draws the Done button at 100,115, the area that
    ''' StatusThreeClick tests.
    ''' </summary>
    Public Sub StatusTwoClick(ByVal x As Short, ByVal y As Short)
        If x >= (46 * ResType) And x < (46 * ResType) + ChooseChar.Width Then
            If y >= (37 * ResType) And y < (75 * ResType) Then
                NewGame("w")
                LoadDefaults("w")
                Status = 3
                SoundPlay("titlslct.wav")

            ElseIf y >= (75 * ResType) And y < (113 * ResType) Then
                NewGame("r")
                LoadDefaults("r")
                Status = 3
                SoundPlay("titlslct.wav")

            ElseIf y >= (113 * ResType) And y < (151 * ResType) Then
                NewGame("s")
                LoadDefaults("s")
                Status = 3
                SoundPlay("titlslct.wav")

            ElseIf y >= (151 * ResType) And y < (189 * ResType) + MainMenu.Height Then
                Status = 0
                DiabDrawImage(Background, 0, 0)
                DrawOverlay(DrGr, New Rectangle(0, 0, MainMenu.Width, MainMenu.Height), MainMenu, 96, 87)
                DrawToScreen()

            End If
            If Status = 3 Then
                PName = New TextBox()
                PName.Left = (100 * ResType)
                PName.Top = (60 * ResType)
                PName.Height = 11
                PName.Width = 100
                PName.BorderStyle = BorderStyle.FixedSingle
                PName.BackColor = Color.DarkGray
                PName.ForeColor = Color.White
                PName.Font = New Font("Arial", 7, FontStyle.Regular)
                PName.Text = "Player"
                Controls.Add(PName)
                Menu = New MainMenu()


                Me.Refresh()
                PName.Focus()

                ' Moving focus to the name box can raise the form's LostFocus, which restores the
                ' original orientation, so the forced value is set again here.
                SystemSettings.ScreenOrientation = 1

                DrGr.FillRectangle(Brushes.Black, New Rectangle(0, 0, Background.Width, Background.Height))

                DiabDrawImage(Done, 100, 115)
                DrGr.DrawString("ENTER YOUR NAME", New Font("Arial", 9, FontStyle.Regular), Brushes.Gold, 100 * ResType, 47 * ResType)
                DrawToScreen()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The Done button spans 100 to 164 by 115 to 133 units, and a tap there is ignored while the
    ''' name is empty. The name is stored first; if a Char.dia already exists in that name's save
    ''' folder the overwrite prompt appears, otherwise a new game starts.
    ''' </summary>
    Public Sub StatusThreeClick(ByVal x As Short, ByVal y As Short)
        If x >= (100 * ResType) And x < (164 * ResType) Then
            If y >= (115 * ResType) And y < (133 * ResType) And PName.Text <> "" Then
                CharVar.CharName = PName.Text
                If System.IO.File.Exists((MainLoc & "Save\" & PName.Text & "\Char.dia").Replace("\", "/")) = True Then
                    Status = 6
                    DrGr.FillRectangle(Brushes.Black, New Rectangle(0, 0, Me.Width, Me.Height))
                    DrGr.DrawString("CHARACTER NAME PROFILE ALREADY EXISTS", New Font("Arial", 9, FontStyle.Regular), Brushes.Gold, 20 * ResType, 7 * ResType)
                    DrGr.DrawString("If you save using this character name, you will", New Font("Arial", 9, FontStyle.Regular), Brushes.Gold, 20 * ResType, 20 * ResType)
                    DrGr.DrawString("overwrite any existing saves. Continue?", New Font("Arial", 9, FontStyle.Regular), Brushes.Gold, 20 * ResType, 33 * ResType)
                    DrGr.DrawString("CANCEL", New Font("Arial", 9, FontStyle.Regular), Brushes.Gold, 180 * ResType, 190 * ResType)
                    DrGr.DrawString("YES", New Font("Arial", 9, FontStyle.Regular), Brushes.Gold, 120 * ResType, 190 * ResType)
                    DrawToScreen()
                Else
                    Menu.Dispose()
                    Initialisegame("N")
                End If
            End If
        End If
    End Sub

    Public Sub StatusFiveClick(ByVal x As Short, ByVal y As Short)
        ' CANCEL at the bottom right is tested before the rows, so a tap there never selects a
        ' name.
        If x > (150 * ResType) And y > (220 * ResType) Then
            If Background Is Nothing Then
                ' Opened from the in-game menu: back to it, over the game (red once the hero died).
                Status = 4
                DrawMain(If(CharVar.CurrHP > 0, 1, 3))
            Else
                Status = 0
                DiabDrawImage(Background, 0, 0)
            End If
            DrawOverlay(DrGr, New Rectangle(0, 0, MainMenu.Width, MainMenu.Height), MainMenu, 96, 87)
            DrawToScreen()
        ElseIf x > (80 * ResType) AndAlso y > (50 * ResType) Then
            ' Maps the tapped row back to a list index. Rows are drawn at (50 + n*12)*ResType for
            ' n starting at 1. For example, with ResType 1 and y = 75, the offset is 25, it rounds
            ' down to 24, 24/12 = 2, and minus 1 gives index 1, the second name. A tap above the
            ' first name gives -1.
            Dim CharNo As Short = ((y - (50 * ResType) - ((y - (50 * ResType)) Mod (12 * ResType))) / (12 * ResType)) - 1
            ' Taps above the first name or below the last give an index outside the list and are
            ' ignored.
            If CharNo >= 0 And CharNo < LoadCharName.Count Then
                LoadAllFiles(LoadCharName.Item(CharNo))
                Initialisegame("L")
            End If
        End If
    End Sub

    ''' <summary>
    ''' YES lies between 120 and 180 units and starts the new game under the existing name; CANCEL
    ''' lies to the right of 180 and returns to name entry with the same name box still in place.
    ''' </summary>
    Public Sub StatusSixClick(ByVal x As Short, ByVal y As Short)
        If x > (120 * ResType) And x < (180 * ResType) And y > (190 * ResType) Then
            Menu.Dispose()
            Initialisegame("N")
        ElseIf x > (180 * ResType) And y > (190 * ResType) Then
            Status = 3
            DrGr.FillRectangle(Brushes.Black, New Rectangle(0, 0, Background.Width, Background.Height))
            DiabDrawImage(Done, 100, 115)
            DrGr.DrawString("ENTER YOUR NAME", New Font("Arial", 9, FontStyle.Regular), Brushes.Gold, 100 * ResType, 47 * ResType)
            DrawToScreen()
        End If
    End Sub

    ''' <summary>
    ''' Backslashes become forward slashes to match the path form used by the existence checks; Load
    ''' calls this only after the file is known to exist, because FileInfo.Length throws for a
    ''' missing file.
    ''' </summary>
    Public Function FileLength(ByVal filepath As String) As Long
        Dim MyFileinfo As New System.IO.FileInfo(filepath.Replace("\", "/"))
        FileLength = MyFileinfo.Length
    End Function

End Class
