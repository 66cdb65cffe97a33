' Restores a saved character by copying its .dia files from the character's folder under Save into
' the main game folder, overwriting the files already there. The core files come first, including
' GV.dia. LoadGameVars is then called, and only after that are file names built from GameVars. The
' map numbers and quest values read from GameVars after that call decide which level, monster and
' quest files are copied. File.Copy throws if any source file is missing, which ends the method
' part way, with the files copied so far left in place.
Namespace PDiablo
Partial Public Module DiaMain

#Region "Manage All Files"

    ''' <summary>
    ''' Paths are built by plain concatenation, so Diablo.MainLoc must already end with a separator.
    ''' For example, CharName "Ann" copies MainLoc + "Save\Ann\Item.dia" to MainLoc + "Item.dia".
    ''' CharName is used as given, so an empty name reads from the Save folder itself.
    ''' </summary>
    Public Sub LoadAllFiles(ByVal CharName As String)
        ' The third argument True lets File.Copy replace an existing working file. Without it, the
        ' copy would throw whenever a previous game had left a file of that name.
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Item.dia", Diablo.MainLoc + "Item.dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\MgAff.dia", Diablo.MainLoc + "MgAff.dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Char.dia", Diablo.MainLoc + "Char.dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\GV.dia", Diablo.MainLoc + "GV.dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Spell.dia", Diablo.MainLoc + "Spell.dia", True)
        ' This call sits between copying GV.dia and the first read of GameVars. Every Map, Mon and
        ' quest file name below depends on the values it leaves there, so moving it after those
        ' lines would copy files chosen by whatever GameVars held before.
        LoadGameVars()
        ' Town.dia is copied for every character, with no GameVars check.
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Town.dia", Diablo.MainLoc + "Town.dia", True)
        ' Each of the sixteen slots Map1No to Map16No copies a Map file and a Mon file named after
        ' its number, and & turns the number into text. For example, Map1No = 3 copies Map3.dia
        ' and Mon3.dia. If two slots hold the same number, that pair is simply copied twice.
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map1No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map1No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map1No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map1No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map2No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map2No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map2No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map2No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map3No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map3No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map3No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map3No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map4No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map4No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map4No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map4No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map5No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map5No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map5No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map5No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map6No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map6No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map6No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map6No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map7No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map7No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map7No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map7No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map8No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map8No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map8No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map8No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map9No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map9No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map9No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map9No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map10No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map10No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map10No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map10No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map11No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map11No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map11No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map11No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map12No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map12No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map12No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map12No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map13No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map13No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map13No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map13No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map14No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map14No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map14No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map14No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map15No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map15No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map15No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map15No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Map" & GameVars.Map16No & ".dia", Diablo.MainLoc + "Map" & GameVars.Map16No & ".dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Mon" & GameVars.Map16No & ".dia", Diablo.MainLoc + "Mon" & GameVars.Map16No & ".dia", True)
        ' From here on, each quest pair is copied only when its GameVars value is above zero. When
        ' the value is zero or less, no file of that name is copied, and any copy already in the
        ' main folder is left untouched.
        If GameVars.ButcherQuest > 0 Then
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Butcher.dia", Diablo.MainLoc + "Butcher.dia", True)
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\MonButcher.dia", Diablo.MainLoc + "MonButcher.dia", True)
        End If
        If GameVars.GharbadQuest > 0 Then
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Gharbad.dia", Diablo.MainLoc + "Gharbad.dia", True)
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\MonGharbad.dia", Diablo.MainLoc + "MonGharbad.dia", True)
        End If
        If GameVars.OgdenQuest > 0 Then
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Ogden.dia", Diablo.MainLoc + "Ogden.dia", True)
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\MonOgden.dia", Diablo.MainLoc + "MonOgden.dia", True)
        End If
        ' Leoric and Water form an either-or branch. Exactly one of the two pairs is copied,
        ' chosen by whether LeoricQuest is above zero, so the save folder must hold the pair that
        ' matches that value.
        If GameVars.LeoricQuest > 0 Then
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Leoric.dia", Diablo.MainLoc + "Leoric.dia", True)
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\MonLeoric.dia", Diablo.MainLoc + "MonLeoric.dia", True)
        Else
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Water.dia", Diablo.MainLoc + "Water.dia", True)
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\MonWater.dia", Diablo.MainLoc + "MonWater.dia", True)
        End If
        If GameVars.ValorQuest > 0 Then
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Valor.dia", Diablo.MainLoc + "Valor.dia", True)
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\MonValor.dia", Diablo.MainLoc + "MonValor.dia", True)
        End If
        If GameVars.BlindQuest > 0 Then
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Blind.dia", Diablo.MainLoc + "Blind.dia", True)
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\MonBlind.dia", Diablo.MainLoc + "MonBlind.dia", True)
        End If
        ' The Bone pair is copied with no quest check, so Bone.dia and MonBone.dia must exist in
        ' every character's save folder. Otherwise the method throws here, before the Zhar files
        ' are reached.
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Bone.dia", Diablo.MainLoc + "Bone.dia", True)
        System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\MonBone.dia", Diablo.MainLoc + "MonBone.dia", True)
        ' Zhar comes last, so a failure on any earlier copy means the Zhar files are never copied,
        ' even when ZharQuest is above zero.
        If GameVars.ZharQuest > 0 Then
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\Zhar.dia", Diablo.MainLoc + "Zhar.dia", True)
            System.IO.File.Copy(Diablo.MainLoc + "Save\" + CharName + "\MonZhar.dia", Diablo.MainLoc + "MonZhar.dia", True)
        End If
    End Sub

#End Region

End Module
End Namespace
