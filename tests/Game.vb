Imports System.Reflection
Imports PDiablo.PDiablo

''' <summary>
''' Drives the game's one form as a player would: taps go through Diablo_Click at a cursor position
''' on the form, and time passes through the game timer's own tick handlers. The game runs behind
''' the diabloui.dll check, which a test passes by setting Status, as the tests' own step.
''' </summary>
Public Module Game
    Private CellPixels As Dictionary(Of Integer, Point)

    Public ReadOnly Property Form As Global.PDiablo.Diablo
        Get
            Return Global.PDiablo.My.MyProject.Forms.Diablo
        End Get
    End Property

    ''' <summary>
    ''' Starts the program's form afresh, as a new run does: Diablo_Load runs, and takes the
    ''' higher resolution on a screen wider than 320.
    ''' </summary>
    Public Sub StartForm(Optional ByVal Width As Integer = 320)
        If Global.PDiablo.My.MyProject.Forms.m_Diablo IsNot Nothing Then
            MainTimer.Enabled = False
            Global.PDiablo.My.MyProject.Forms.Diablo = Nothing
        End If
        Form.ClientSize = New Size(Width, Width * 3 \ 4)
        Form.Show()
        Application.DoEvents()
    End Sub

    ''' <summary>A fresh form on the title menu.</summary>
    Public Sub ToTitle(Optional ByVal Width As Integer = 320)
        StartForm(Width)
        Form.Status = 0
    End Sub

    ''' <summary>Taps the form at client pixel (x, y), as the device's stylus would.</summary>
    Public Sub Tap(ByVal x As Integer, ByVal y As Integer)
        Cursor.Position = Form.PointToScreen(New Point(x, y))
        GetType(Control).GetMethod("OnClick", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, {EventArgs.Empty})
    End Sub

    ''' <summary>Taps at base units (as the code writes its bands), scaled by ResType.</summary>
    Public Sub TapAt(ByVal x As Integer, ByVal y As Integer)
        Tap(x * Form.ResType, y * Form.ResType)
    End Sub

    ''' <summary>Taps the bottom bar at base units (x, y) from its top edge, as LowerClick reads them.</summary>
    Public Sub TapBar(ByVal x As Integer, ByVal y As Integer)
        Tap(x * Form.ResType, Map.MainTop.Height - 1 + y * Form.ResType)
    End Sub

    ''' <summary>Presses a key on the form, as EoB_KeyDown receives it.</summary>
    Public Sub Press(ByVal Key As Keys)
        GetType(Control).GetMethod("OnKeyDown", BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(Form, {New KeyEventArgs(Key)})
    End Sub

    ''' <summary>A new game from the title menu: class chooser row (0 warrior, 1 rogue, 2 sorcerer), name, Done.</summary>
    Public Sub NewGame(ByVal ClassRow As Integer, Optional ByVal Name As String = "Tester", Optional ByVal Width As Integer = 320)
        ' A run of the program plays one new game; the modules' state from the last test's game is
        ' cleared as a fresh run has it (nothing in the game resets the hero's grid, belt and
        ' equipment, the talk box, the sell and repair modes or the chosen spell).
        DiabChar.CharVar = Nothing
        PerTalk = -1 : TalkAction = 0 : TalkCounter = 0
        GameMenus.SellItem = False : GameMenus.RepairItem = False
        Magic.ActiveSpell = -1 : Magic.CharMagPrefix = Nothing : Magic.MagRangedPic = Nothing
        ToTitle(Width)
        TapAt(100, 90)
        TapAt(50, 40 + 38 * ClassRow)
        Form.Controls.OfType(Of TextBox).Last.Text = Name
        TapAt(110, 120)
    End Sub

    ''' <summary>Runs the game timer's handler for n ticks, while the timer is on.</summary>
    Public Sub Tick(Optional ByVal n As Integer = 1)
        For i As Integer = 1 To n
            If Not MainTimer.Enabled Then Exit Sub
            If GameVars.LevelNo = 0 Then OnTownTimer(Nothing, EventArgs.Empty) Else OnMainTimer(Nothing, EventArgs.Empty)
        Next
    End Sub

    ''' <summary>The hero's map cell.</summary>
    Public Function Hero() As Point
        Return New Point(GameVars.ScrLhsX + GameVars.CharX, GameVars.ScrTopY + GameVars.CharY)
    End Function

    ''' <summary>Stands the hero on a map cell, in the screen place the game gives on arrival.</summary>
    Public Sub PlaceHero(ByVal x As Integer, ByVal y As Integer)
        GameVars.ScrLhsX = x : GameVars.ScrTopY = y - 5
        GameVars.CharX = 0 : GameVars.CharY = 5
        GameVars.DestX = 0 : GameVars.DestY = 5
        CharAction = 1 : CharActCounter = 0
        DrawMain(1)
    End Sub

    ''' <summary>Taps the screen where ClickCell finds map cell (x, y).</summary>
    Public Sub TapCell(ByVal x As Integer, ByVal y As Integer)
        If CellPixels Is Nothing Then
            CellPixels = New Dictionary(Of Integer, Point)
            For py As Integer = 2 To Map.MainTop.Height - 2 Step 4
                For px As Integer = 2 To Form.ClientSize.Width - 2 Step 4
                    Dim c As CellLoc = ClickCell(px, py)
                    Dim key As Integer = (c.x + 100) * 1000 + c.y + 100
                    If Not CellPixels.ContainsKey(key) Then CellPixels(key) = New Point(px, py)
                Next
            Next
        End If
        Dim p As Point = CellPixels((x - GameVars.ScrLhsX + 100) * 1000 + y - GameVars.ScrTopY + 100)
        Tap(p.X, p.Y)
    End Sub

    ''' <summary>A new item of the type at the end of ItemList, with its type's defaults; returns its index.</summary>
    Public Function NewItem(ByVal Type As String) As Short
        Dim n As Short = CShort(Items.ItemList.Length)
        ReDim Preserve Items.ItemList(n)
        Items.ItemList(n).ItType = Type
        Items.LoadItemDefaults(n)
        Return n
    End Function

    ''' <summary>The inventory grid cell (column, row) that holds the item, or (-1, -1).</summary>
    Public Function CellOf(ByVal ItemNo As Short) As Point
        For r As Integer = 0 To 3
            For c As Integer = 0 To 9
                If DiabChar.CharVar.InvCells(c, r) = ItemNo Then Return New Point(c, r)
            Next
        Next
        Return New Point(-1, -1)
    End Function

    ''' <summary>Taps the open inventory's grid cell (c, r) just inside the left edge where DrawInv draws it (the panel starts at 160).</summary>
    Public Sub TapGrid(ByVal c As Integer, ByVal r As Integer)
        TapAt(160 + 8 + CInt(Math.Floor(14.5 * c)) + 1, 112 + 14 * r + 7)
    End Sub

    ''' <summary>Ticks until the condition holds (at most n ticks); returns whether it did.</summary>
    Public Function TickUntil(ByVal Done As Func(Of Boolean), Optional ByVal n As Integer = 3000) As Boolean
        For i As Integer = 1 To n
            If Done() Then Return True
            Tick()
        Next
        Return Done()
    End Function

    ''' <summary>The level's monsters (Monster.MonList, private), read and written in place.</summary>
    Public Function Mons() As Monster.Mon_Individual()
        Return CType(GetType(Monster).GetField("MonList", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Monster.Mon_Individual())
    End Function

    ''' <summary>The frame the game draws before it is copied to the form (Drawing.DrScr, private).</summary>
    Public Function Frame() As Bitmap
        Return CType(GetType(Global.PDiablo.Diablo).Assembly.GetType("PDiablo.PDiablo.Drawing").GetField("DrScr", BindingFlags.NonPublic Or BindingFlags.Static).GetValue(Nothing), Bitmap)
    End Function

    ''' <summary>Ticks until the hero stops (at most n ticks).</summary>
    Public Sub TickUntilStill(Optional ByVal n As Integer = 2000)
        For i As Integer = 1 To n
            Tick()
            If CharAction = 1 Then Exit Sub
        Next
    End Sub
End Module
