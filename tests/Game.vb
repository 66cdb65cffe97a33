Imports System.Reflection
Imports PDiablo.PDiablo

''' <summary>
''' Drives the game's one form as a player would: taps go through Diablo_Click at a cursor position
''' on the form. The game runs behind the diabloui.dll check, which a test passes by setting Status.
''' </summary>
Public Module Game
    Public ReadOnly Property Form As Global.PDiablo.Diablo
        Get
            Return Global.PDiablo.My.MyProject.Forms.Diablo
        End Get
    End Property

    ''' <summary>Shows the form (Diablo_Load runs) and puts it on the title menu.</summary>
    Public Sub ToTitle()
        If Not Form.Visible Then Form.Show()
        Application.DoEvents()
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

    ''' <summary>A new game from the title menu: class chooser row (0 warrior, 1 rogue, 2 sorcerer), name, Done.</summary>
    Public Sub NewGame(ByVal ClassRow As Integer, ByVal Name As String)
        ToTitle()
        TapAt(100, 90)
        TapAt(50, 40 + 38 * ClassRow)
        Form.Controls.OfType(Of TextBox).Last.Text = Name
        TapAt(110, 120)
    End Sub
End Module
