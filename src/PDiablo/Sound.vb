Namespace PDiablo
    ''' <summary>
    ''' One .wav file, played without blocking the game while Diablo.PlaySounds is on.
    ''' </summary>
    Public Class Sound
        Private SndPath As String

        Public Sub New(ByVal path As String)
            SndPath = path.Replace("\", "/")
        End Sub

        Public Sub DiabPlaySnd()
            If Diablo.PlaySounds = False Or IO.File.Exists(SndPath) = False Then Exit Sub
            Dim Player As New System.Media.SoundPlayer(SndPath)
            Player.Play()
        End Sub
    End Class
End Namespace
