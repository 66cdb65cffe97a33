Imports System.IO
Namespace PDiablo
Partial Public Module DiaMain

    ''' <summary>
    ''' Pairs two Int16 coordinates, so each axis can hold -32768 to 32767, a wider range than the
    ''' SByte positions in GameInfo.
    ''' </summary>
    Public Structure CellLoc
        Public x, y As Int16
    End Structure
    ''' <summary>
    ''' Value type: assigning GameVars to a local copies every field, so changes must be made on the
    ''' module-level GameVars itself.
    ''' </summary>
    Public Structure GameInfo
        ''' <summary>
        ''' As a Byte, LevelNo holds 0 to 255; a new GameInfo starts every numeric field at 0 and
        ''' every Boolean at False.
        ''' </summary>
        Public LevelNo As Byte
        ''' <summary>
        ''' SByte keeps these within -128 to 127.
        ''' </summary>
        Public ScrLhsX, ScrTopY, CharX, CharY, DestX, DestY As SByte
        ''' <summary>
        ''' Int16 gives RangedX and RangedY a wider range than the SByte character and screen
        ''' positions above.
        ''' </summary>
        Public RangedX, RangedY As Int16
        Public Facing As Byte
        ''' <summary>
        ''' DeleteAllFiles turns each of the sixteen slot numbers into a Map and Mon file name, so a
        ''' slot left at 0 aims at Map0.dia and Mon0.dia.
        ''' </summary>
        Public Map1No As Byte
        Public Map2No As Byte
        Public Map3No As Byte
        Public Map4No As Byte
        Public Map5No As Byte
        Public Map6No As Byte
        Public Map7No As Byte
        Public Map8No As Byte
        Public Map9No As Byte
        Public Map10No As Byte
        Public Map11No As Byte
        Public Map12No As Byte
        Public Map13No As Byte
        Public Map14No As Byte
        Public Map15No As Byte
        Public Map16No As Byte
        Public BeenChurch As Boolean
        Public BeenCatacomb As Boolean
        Public BeenCaves As Boolean
        Public BeenHell As Boolean
        ''' <summary>
        ''' Three Bytes, each limited to 0 to 255.
        ''' </summary>
        Public TPortalX, TPortalY, TPortalLvl As Byte
        ''' <summary>
        ''' DeleteAllFiles tests all three with &gt; 0 and removes that quest's area and monster
        ''' files only for a non-zero stage.
        ''' </summary>
        Public ButcherQuest, GharbadQuest, OgdenQuest As Byte
        ''' <summary>
        ''' Of these, DeleteAllFiles reads only LeoricQuest; WaterQuest and RockQuest are not tested
        ''' there, even though Water files are deleted.
        ''' </summary>
        Public LeoricQuest, WaterQuest, RockQuest As Byte
        ''' <summary>
        ''' DeleteAllFiles reads all three with the same &gt; 0 test.
        ''' </summary>
        Public ValorQuest, BlindQuest, ZharQuest As Byte
        ''' <summary>
        ''' DeleteAllFiles checks none of these seven stages.
        ''' </summary>
        Public MushroomQuest, AnvilQuest, WarlordQuest, LachdananQuest, BoneQuest, LazarusQuest, DiabloQuest As Byte
        Public MapEntryX, MapEntryY, MapExitX, MapExitY, MapQExitX, MapQExitY As Byte
    End Structure

    ''' <summary>
    ''' File names come from the in-memory GameVars, not from GV.dia, so call this before GameVars
    ''' is reset or reloaded; otherwise other map and quest files are targeted. File.Delete raises
    ''' no error for a missing file in an existing folder, so slots sharing a number or never
    ''' visited do no harm.
    ''' </summary>
    Public Sub DeleteAllFiles()
        ' Each path is MainLoc with the name appended and no separator added, so MainLoc must
        ' already end with one. Otherwise "Item.dia" merges into the last folder name. Nothing
        ' here catches an exception, so a Delete that throws stops every later deletion in this
        ' Sub.
        System.IO.File.Delete(Diablo.MainLoc & "Item.dia")
        System.IO.File.Delete(Diablo.MainLoc & "MgAff.dia")
        System.IO.File.Delete(Diablo.MainLoc & "Char.dia")
        System.IO.File.Delete(Diablo.MainLoc & "GV.dia")
        System.IO.File.Delete(Diablo.MainLoc & "Spell.dia")
        System.IO.File.Delete(Diablo.MainLoc & "Town.dia")
        ' The byte becomes text, so Map1No = 3 gives "Map3.dia" and "Mon3.dia"; an unset slot of 0
        ' targets "Map0.dia".
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map1No & ".dia")
        ' Each map slot is removed as a pair, the level file and its monster file under the same
        ' number.
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map1No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map2No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map2No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map3No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map3No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map4No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map4No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map5No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map5No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map6No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map6No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map7No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map7No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map8No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map8No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map9No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map9No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map10No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map10No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map11No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map11No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map12No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map12No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map13No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map13No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map14No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map14No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map15No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map15No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Map" & GameVars.Map16No & ".dia")
        System.IO.File.Delete(Diablo.MainLoc & "Mon" & GameVars.Map16No & ".dia")
        ' Quest area files are removed only when that quest's stage is above 0.
        If GameVars.ButcherQuest > 0 Then
            ' Example: ButcherQuest = 0 skips this block, so Butcher.dia and MonButcher.dia stay
            ' on disk.
            System.IO.File.Delete(Diablo.MainLoc & "Butcher.dia")
            System.IO.File.Delete(Diablo.MainLoc & "MonButcher.dia")
        End If
        If GameVars.GharbadQuest > 0 Then
            System.IO.File.Delete(Diablo.MainLoc & "Gharbad.dia")
            System.IO.File.Delete(Diablo.MainLoc & "MonGharbad.dia")
        End If
        If GameVars.OgdenQuest > 0 Then
            System.IO.File.Delete(Diablo.MainLoc & "Ogden.dia")
            System.IO.File.Delete(Diablo.MainLoc & "MonOgden.dia")
        End If
        ' The two branches aim at different files. With LeoricQuest = 0, Water.dia and
        ' MonWater.dia are deleted and Leoric.dia is kept. With LeoricQuest = 2, Leoric.dia and
        ' MonLeoric.dia go and the Water files stay, whatever WaterQuest holds.
        If GameVars.LeoricQuest > 0 Then
            System.IO.File.Delete(Diablo.MainLoc & "Leoric.dia")
            System.IO.File.Delete(Diablo.MainLoc & "MonLeoric.dia")
        Else
            ' WaterQuest is not read here; this pair is removed only on the LeoricQuest = 0 path.
            System.IO.File.Delete(Diablo.MainLoc & "Water.dia")
            System.IO.File.Delete(Diablo.MainLoc & "MonWater.dia")
        End If
        If GameVars.ValorQuest > 0 Then
            System.IO.File.Delete(Diablo.MainLoc & "Valor.dia")
            System.IO.File.Delete(Diablo.MainLoc & "MonValor.dia")
        End If
        If GameVars.BlindQuest > 0 Then
            System.IO.File.Delete(Diablo.MainLoc & "Blind.dia")
            System.IO.File.Delete(Diablo.MainLoc & "MonBlind.dia")
        End If
        ' The Bone files are removed whatever BoneQuest holds.
        System.IO.File.Delete(Diablo.MainLoc & "Bone.dia")
        System.IO.File.Delete(Diablo.MainLoc & "MonBone.dia")
        ' Each quest block stands alone and reads only GameVars, so the order of the blocks does
        ' not change which files end up deleted.
        If GameVars.ZharQuest > 0 Then
            System.IO.File.Delete(Diablo.MainLoc & "Zhar.dia")
            System.IO.File.Delete(Diablo.MainLoc & "MonZhar.dia")
        End If
    End Sub
End Module
End Namespace
