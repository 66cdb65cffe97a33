' Copies the current game's working files from the game folder into a per-character save folder.
' The copy runs in a fixed order: character and shared data first, then a map file and monster
' file for each of sixteen numbered map slots, then the data for each quest. Folder and file names
' are built from Diablo.MainLoc, the character name in DiabChar.CharVar and the map numbers and
' quest values in GameVars, so all of these must be set before the save runs. Each copy
' overwrites, and nothing in the save folder is deleted.
Imports System.IO
Namespace PDiablo
Partial Public Module DiaMain

    ''' <summary>
    ''' The target folder is MainLoc &amp; "Save\" &amp; CharName, so MainLoc must end with a
    ''' separator; with MainLoc "C:\Game\" and CharName "Hero", Item.dia goes to
    ''' "C:\Game\Save\Hero\Item.dia". The working files stay in place, since File.Copy only reads
    ''' them. A missing source file or a failed copy throws at that point, and the files after it
    ''' are not copied, so the folder can hold new and older files side by side.
    ''' </summary>
    Public Sub SaveAllFiles()
        ' The test looks for Char.dia, not the folder itself, so the folder is created on the
        ' first save or whenever an earlier save lacks Char.dia. Both this path and the one below
        ' have backslashes turned into forward slashes; the copy paths further down keep the
        ' separators as built.
        If File.Exists((Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Char.dia").Replace("\", "/")) = False Then
            ' The character folder is created under the Save folder, so the character name is used
            ' as a folder name as it stands.
            Dim SaveDir As New DirectoryInfo((Diablo.MainLoc & "Save").Replace("\", "/"))
            SaveDir.CreateSubdirectory(DiabChar.CharVar.CharName)
        End If

        ' These six files are copied on every save, whatever the map and quest state; the True
        ' argument replaces any copy from an earlier save.
        File.Copy(Diablo.MainLoc & "Item.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Item.dia", True)
        File.Copy(Diablo.MainLoc & "MgAff.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\MgAff.dia", True)
        File.Copy(Diablo.MainLoc & "Char.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Char.dia", True)
        File.Copy(Diablo.MainLoc & "GV.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\GV.dia", True)
        File.Copy(Diablo.MainLoc & "Spell.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Spell.dia", True)
        File.Copy(Diablo.MainLoc & "Town.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Town.dia", True)

        ' Each of the sixteen slots copies a pair, Map{n}.dia and Mon{n}.dia, where n is the
        ' number held in that slot; if Map1No is 5, Map5.dia and Mon5.dia are saved under those
        ' same names. The file number comes from the slot's value, not from the slot's position.
        Dim PrevMapLoc As String = Diablo.MainLoc & "Map" & GameVars.Map1No & ".dia"
        ' The map file is copied before its monster file in each slot; if the map copy throws, the
        ' monster file for that slot and every later file are not copied.
        File.Copy(PrevMapLoc, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map1No & ".dia", True)

        Dim PrevMonLoc As String = Diablo.MainLoc & "Mon" & GameVars.Map1No & ".dia"
        File.Copy(PrevMonLoc, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map1No & ".dia", True)

        ' If two slots hold the same number, that pair is copied twice, and the second copy
        ' overwrites the first with the same source.
        Dim PrevMapLoc2 As String = Diablo.MainLoc & "Map" & GameVars.Map2No & ".dia"
        File.Copy(PrevMapLoc2, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map2No & ".dia", True)

        Dim PrevMonLoc2 As String = Diablo.MainLoc & "Mon" & GameVars.Map2No & ".dia"
        File.Copy(PrevMonLoc2, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map2No & ".dia", True)

        Dim PrevMapLoc3 As String = Diablo.MainLoc & "Map" & GameVars.Map3No & ".dia"
        File.Copy(PrevMapLoc3, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map3No & ".dia", True)

        Dim PrevMonLoc3 As String = Diablo.MainLoc & "Mon" & GameVars.Map3No & ".dia"
        File.Copy(PrevMonLoc3, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map3No & ".dia", True)

        Dim PrevMapLoc4 As String = Diablo.MainLoc & "Map" & GameVars.Map4No & ".dia"
        File.Copy(PrevMapLoc4, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map4No & ".dia", True)

        Dim PrevMonLoc4 As String = Diablo.MainLoc & "Mon" & GameVars.Map4No & ".dia"
        File.Copy(PrevMonLoc4, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map4No & ".dia", True)

        Dim PrevMapLoc5 As String = Diablo.MainLoc & "Map" & GameVars.Map5No & ".dia"
        File.Copy(PrevMapLoc5, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map5No & ".dia", True)

        Dim PrevMonLoc5 As String = Diablo.MainLoc & "Mon" & GameVars.Map5No & ".dia"
        File.Copy(PrevMonLoc5, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map5No & ".dia", True)

        Dim PrevMapLoc6 As String = Diablo.MainLoc & "Map" & GameVars.Map6No & ".dia"
        File.Copy(PrevMapLoc6, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map6No & ".dia", True)

        Dim PrevMonLoc6 As String = Diablo.MainLoc & "Mon" & GameVars.Map6No & ".dia"
        File.Copy(PrevMonLoc6, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map6No & ".dia", True)

        Dim PrevMapLoc7 As String = Diablo.MainLoc & "Map" & GameVars.Map7No & ".dia"
        File.Copy(PrevMapLoc7, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map7No & ".dia", True)

        Dim PrevMonLoc7 As String = Diablo.MainLoc & "Mon" & GameVars.Map7No & ".dia"
        File.Copy(PrevMonLoc7, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map7No & ".dia", True)

        Dim PrevMapLoc8 As String = Diablo.MainLoc & "Map" & GameVars.Map8No & ".dia"
        File.Copy(PrevMapLoc8, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map8No & ".dia", True)

        Dim PrevMonLoc8 As String = Diablo.MainLoc & "Mon" & GameVars.Map8No & ".dia"
        File.Copy(PrevMonLoc8, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map8No & ".dia", True)

        Dim PrevMapLoc9 As String = Diablo.MainLoc & "Map" & GameVars.Map9No & ".dia"
        File.Copy(PrevMapLoc9, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map9No & ".dia", True)

        Dim PrevMonLoc9 As String = Diablo.MainLoc & "Mon" & GameVars.Map9No & ".dia"
        File.Copy(PrevMonLoc9, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map9No & ".dia", True)

        ' Slots ten to sixteen follow the same pattern; files for map numbers not held in any slot
        ' are not copied and keep whatever an earlier save left.
        Dim PrevMapLoc10 As String = Diablo.MainLoc & "Map" & GameVars.Map10No & ".dia"
        File.Copy(PrevMapLoc10, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map10No & ".dia", True)

        Dim PrevMonLoc10 As String = Diablo.MainLoc & "Mon" & GameVars.Map10No & ".dia"
        File.Copy(PrevMonLoc10, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map10No & ".dia", True)

        Dim PrevMapLoc11 As String = Diablo.MainLoc & "Map" & GameVars.Map11No & ".dia"
        File.Copy(PrevMapLoc11, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map11No & ".dia", True)

        Dim PrevMonLoc11 As String = Diablo.MainLoc & "Mon" & GameVars.Map11No & ".dia"
        File.Copy(PrevMonLoc11, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map11No & ".dia", True)

        Dim PrevMapLoc12 As String = Diablo.MainLoc & "Map" & GameVars.Map12No & ".dia"
        File.Copy(PrevMapLoc12, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map12No & ".dia", True)

        Dim PrevMonLoc12 As String = Diablo.MainLoc & "Mon" & GameVars.Map12No & ".dia"
        File.Copy(PrevMonLoc12, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map12No & ".dia", True)

        Dim PrevMapLoc13 As String = Diablo.MainLoc & "Map" & GameVars.Map13No & ".dia"
        File.Copy(PrevMapLoc13, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map13No & ".dia", True)

        Dim PrevMonLoc13 As String = Diablo.MainLoc & "Mon" & GameVars.Map13No & ".dia"
        File.Copy(PrevMonLoc13, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map13No & ".dia", True)

        Dim PrevMapLoc14 As String = Diablo.MainLoc & "Map" & GameVars.Map14No & ".dia"
        File.Copy(PrevMapLoc14, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map14No & ".dia", True)

        Dim PrevMonLoc14 As String = Diablo.MainLoc & "Mon" & GameVars.Map14No & ".dia"
        File.Copy(PrevMonLoc14, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map14No & ".dia", True)

        Dim PrevMapLoc15 As String = Diablo.MainLoc & "Map" & GameVars.Map15No & ".dia"
        File.Copy(PrevMapLoc15, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map15No & ".dia", True)

        Dim PrevMonLoc15 As String = Diablo.MainLoc & "Mon" & GameVars.Map15No & ".dia"
        File.Copy(PrevMonLoc15, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map15No & ".dia", True)

        ' Slot sixteen is the last numbered slot copied, so a map number held only outside Map1No
        ' to Map16No is not saved.
        Dim PrevMapLoc16 As String = Diablo.MainLoc & "Map" & GameVars.Map16No & ".dia"
        File.Copy(PrevMapLoc16, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Map" & GameVars.Map16No & ".dia", True)

        Dim PrevMonLoc16 As String = Diablo.MainLoc & "Mon" & GameVars.Map16No & ".dia"
        File.Copy(PrevMonLoc16, Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Mon" & GameVars.Map16No & ".dia", True)

        ' Quest files are copied only when the quest value is above zero; at zero or below they
        ' are skipped. A file saved earlier, when the value was positive, stays in the folder.
        If GameVars.ButcherQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Butcher.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Butcher.dia", True)
            File.Copy(Diablo.MainLoc & "MonButcher.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\MonButcher.dia", True)
        End If

        ' The same pattern as the quest above: a level file and its Mon-prefixed monster file are
        ' copied together, or neither is.
        If GameVars.GharbadQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Gharbad.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Gharbad.dia", True)
            File.Copy(Diablo.MainLoc & "MonGharbad.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\MonGharbad.dia", True)
        End If

        If GameVars.OgdenQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Ogden.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Ogden.dia", True)
            File.Copy(Diablo.MainLoc & "MonOgden.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\MonOgden.dia", True)
        End If

        ' Only one of the two pairs is copied on each save: Leoric.dia and MonLeoric.dia when
        ' LeoricQuest is positive, Water.dia and MonWater.dia otherwise. A pair from an earlier
        ' save is not removed when the other pair is written.
        If GameVars.LeoricQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Leoric.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Leoric.dia", True)
            File.Copy(Diablo.MainLoc & "MonLeoric.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\MonLeoric.dia", True)
        Else
            ' This branch also covers zero and negative values of LeoricQuest, so the Water pair
            ' is saved whenever the Leoric pair is not.
            File.Copy(Diablo.MainLoc & "Water.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Water.dia", True)
            File.Copy(Diablo.MainLoc & "MonWater.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\MonWater.dia", True)
        End If

        ' The quest pairs are copied one after another; a failed copy here stops the later quest
        ' and Bone copies.
        If GameVars.ValorQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Valor.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Valor.dia", True)
            File.Copy(Diablo.MainLoc & "MonValor.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\MonValor.dia", True)
        End If

        If GameVars.BlindQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Blind.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Blind.dia", True)
            File.Copy(Diablo.MainLoc & "MonBlind.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\MonBlind.dia", True)
        End If

        ' The Bone pair has no quest check and is copied on every save, so both source files must
        ' exist or the save stops here with an exception.
        File.Copy(Diablo.MainLoc & "Bone.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Bone.dia", True)
        File.Copy(Diablo.MainLoc & "MonBone.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\MonBone.dia", True)

        ' The Zhar pair is the last copy; once it finishes, or is skipped when ZharQuest is zero
        ' or below, the save folder holds every file this method writes.
        If GameVars.ZharQuest > 0 Then
            File.Copy(Diablo.MainLoc & "Zhar.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\Zhar.dia", True)
            File.Copy(Diablo.MainLoc & "MonZhar.dia", Diablo.MainLoc & "Save\" & DiabChar.CharVar.CharName & "\MonZhar.dia", True)
        End If

    End Sub
End Module
End Namespace
