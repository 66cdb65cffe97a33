' Stand-in for Windows CE's Microsoft.WindowsCE.Forms, which exists only on the device.
' The desktop has no screen rotation: the orientation is only kept, as the game reads back what it set.
Namespace Microsoft.WindowsCE.Forms
    Public NotInheritable Class SystemSettings
        Public Shared Property ScreenOrientation As Object = 0
    End Class
End Namespace
