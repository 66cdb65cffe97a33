' Defines the per-monster, per-species and on-screen monster records, loads animation frames for
' the two species held in Mon1 and Mon2, and writes the current level's monsters to a save file.
' LoadTownPics cuts each species' horizontal sprite sheets into fixed-width slices, so MonFolder
' and the frame-count fields of Mon1 and Mon2 must be set before it runs. SaveMon reads the shared
' MonList array and writes a count line, then one comma-separated line per monster whose MonDead
' flag is False.
Option Strict On
Option Explicit On
Imports System.IO
Imports System.Drawing.Imaging
Imports System
Imports System.Drawing
Imports System.Collections.Generic

Namespace PDiablo
Partial Public Module Monster
#Region "Variables & Types"

    ''' <summary>
    ''' State of one monster on the current level; SaveMon writes eight of these fields, leaving out
    ''' DestX, DestY and MonDead.
    ''' </summary>
    Structure Mon_Individual
        Dim MonType As Byte
        ''' <summary>
        ''' X and Y are SByte, so positions stay within -128 to 127; SaveMon widens them to Integer
        ''' so the sign is written.
        ''' </summary>
        Dim X As SByte                  ' Monsters X Position
        Dim Y As SByte                  ' Monsters Y Position
        Dim Facing As Byte         ' Which direction monster is facing
        Dim CurrHP As Short            ' How many hit points the monster has remaining. 0=dead
        Dim MonAction As Byte      ' What the monster is currently doing   0=Walking 1=Attacking 2=Dying 3=Getting hit
        Dim MonActCounter As Byte    ' Number of ticks to find out what to do
        Dim MonTimerTick As Short      ' Toggle to switch between action pics
        Dim DestX As SByte          ' Where to move to / attack
        Dim DestY As SByte
        Dim MonDead As Boolean ' If True monster is still showing part of corpse and listed in the array, if False it is gone
    End Structure
    ''' <summary>
    ''' Shared data for one monster species: stats, its sprite folder, frame counts, and the frame
    ''' lists that LoadTownPics fills.
    ''' </summary>
    Structure Mon_Generic
        Dim MonName As String
        Dim MonFolder As String
        ''' <summary>
        ''' Frame counts are the number of 48-pixel-wide frames (scaled by ResType) laid side by
        ''' side in each sprite sheet.
        ''' </summary>
        Dim MWalkFrames As Byte
        Dim MAttFrames As Byte
        Dim MDeathFrames As Byte
        Dim MHitFrames As Byte
        Dim MonLevel As SByte
        Dim RangedType As Byte
        Dim AC As Short
        Dim ToHit As Short
        Dim MinDam As Short
        Dim MaxDam As Short
        Dim XP As Short
        Dim ResMag As Byte
        Dim ResFire As Byte
        Dim ResLtng As Byte
        Dim MonAttack As List(Of Image)
        Dim MonWalk As List(Of Image)
        Dim MonDeath As List(Of Image)
        Dim MonHit As List(Of Image)
    End Structure
    ''' <summary>
    ''' Entry for something on screen; MonNo indexes MonList, or is negative for the current player.
    ''' </summary>
    Structure Mon_Screen
        Dim MonNo As SByte                  ' Monster No (corresponds to an index in the Monlist array) Negative = current player
        Dim MonLos As Boolean
    End Structure

#End Region

#Region "Load Pictures"

    Public Sub LoadTownPics()
        Dim i As Byte
        Dim MonPic As Image
        Dim strLoc As String

        ' Sheets are read from Monsters\<MonFolder>\ as W.png (walk), A.png (attack) and D.png
        ' (death).
        strLoc = "Monsters\" & Mon1.MonFolder & "\"
        ' Only Mon1.MonAttack is tested, because all eight lists are created together in the Else
        ' branch, so one existing list means all exist and can be emptied for reuse.
        If Not Mon1.MonAttack Is Nothing Then
            Mon1.MonAttack.Clear()
            Mon1.MonWalk.Clear()
            Mon1.MonDeath.Clear()
            Mon1.MonHit.Clear()
            Mon2.MonAttack.Clear()
            Mon2.MonWalk.Clear()
            Mon2.MonDeath.Clear()
            Mon2.MonHit.Clear()
        Else
            Mon1.MonAttack = New List(Of Image)
            Mon1.MonWalk = New List(Of Image)
            Mon1.MonDeath = New List(Of Image)
            Mon1.MonHit = New List(Of Image)
            Mon2.MonAttack = New List(Of Image)
            Mon2.MonWalk = New List(Of Image)
            Mon2.MonDeath = New List(Of Image)
            Mon2.MonHit = New List(Of Image)
        End If
        ' Forcing a collection and waiting for finalizers after each large sheet is released frees
        ' its memory before the next sheet is loaded.
        GC.Collect()
        GC.WaitForPendingFinalizers()

        MonPic = Drawing.DiabGetImage(strLoc & "W.png")
        ' W
        For i = 0 To CByte(Mon1.MWalkFrames - 1) Step Diablo.FrameSkip
            ' Each slice starts at i times the frame width and spans the full sheet height; with
            ' ResType 2 and FrameSkip 2, an 8-frame sheet gives slices at x = 0, 192, 384 and 576,
            ' each 96 wide, so 4 frames are stored.
            Mon1.MonWalk.Add(Drawing.GetPicSection(MonPic, CShort(i * (48 * CInt(Diablo.ResType))), 0S, CShort(48 * CInt(Diablo.ResType)), CShort(MonPic.Height)))
        Next
        ' The full sheet is disposed once its slices are cut, since only the slices are kept.
        MonPic.Dispose()
        MonPic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' A
        Diablo.ShowProgBar(10)
        MonPic = Drawing.DiabGetImage(strLoc & "A.png")
        For i = 0 To CByte(Mon1.MAttFrames - 1) Step Diablo.FrameSkip
            Mon1.MonAttack.Add(Drawing.GetPicSection(MonPic, CShort(i * (48 * CInt(Diablo.ResType))), 0S, CShort(48 * CInt(Diablo.ResType)), CShort(MonPic.Height)))
        Next
        MonPic.Dispose()
        MonPic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' D
        Diablo.ShowProgBar(14)
        MonPic = Drawing.DiabGetImage(strLoc & "D.png")
        For i = 0 To CByte(Mon1.MDeathFrames - 1) Step Diablo.FrameSkip
            Mon1.MonDeath.Add(Drawing.GetPicSection(MonPic, CShort(i * (48 * CInt(Diablo.ResType))), 0S, CShort(48 * CInt(Diablo.ResType)), CShort(MonPic.Height)))
        Next
        MonPic.Dispose()
        MonPic = Nothing
        Diablo.ShowProgBar(20)

        ' Mon2 is loaded exactly like Mon1, but from its own folder.
        strLoc = "Monsters\" & Mon2.MonFolder & "\"
        GC.Collect()
        GC.WaitForPendingFinalizers()

        MonPic = Drawing.DiabGetImage(strLoc & "W.png")
        ' W
        For i = 0 To CByte(Mon2.MWalkFrames - 1) Step Diablo.FrameSkip
            Mon2.MonWalk.Add(Drawing.GetPicSection(MonPic, CShort(i * (48 * CInt(Diablo.ResType))), 0S, CShort(48 * CInt(Diablo.ResType)), CShort(MonPic.Height)))
        Next
        MonPic.Dispose()
        MonPic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' A
        Diablo.ShowProgBar(23)
        MonPic = Drawing.DiabGetImage(strLoc & "A.png")
        For i = 0 To CByte(Mon2.MAttFrames - 1) Step Diablo.FrameSkip
            Mon2.MonAttack.Add(Drawing.GetPicSection(MonPic, CShort(i * (48 * CInt(Diablo.ResType))), 0S, CShort(48 * CInt(Diablo.ResType)), CShort(MonPic.Height)))
        Next
        MonPic.Dispose()
        MonPic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' D
        Diablo.ShowProgBar(26)
        MonPic = Drawing.DiabGetImage(strLoc & "D.png")
        For i = 0 To CByte(Mon2.MDeathFrames - 1) Step Diablo.FrameSkip
            Mon2.MonDeath.Add(Drawing.GetPicSection(MonPic, CShort(i * (48 * CInt(Diablo.ResType))), 0S, CShort(48 * CInt(Diablo.ResType)), CShort(MonPic.Height)))
        Next
        MonPic.Dispose()
        MonPic = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
    End Sub

#End Region

#Region "Save"

    Public Sub SaveMon()
        ' Save  the monsters for current level to a text file
        Dim i As Byte
        Dim MonCount As Byte
        Dim StrMonSave As String
        Dim fileWrite1 As StreamWriter

        MonCount = 0

        ' Level 0 is town, so the method returns without creating or overwriting any file.
        If DiaMain.GameVars.LevelNo = 0 Then Exit Sub ' Nothing to save in town
        ' Levels 30 to 38 each get a fixed file name; any other level uses "Mon" plus the map
        ' number, so map 5 gives Mon5.dia in MainLoc.
        If DiaMain.GameVars.LevelNo = 30 Then                 ' Check for special quest levels
            fileWrite1 = New StreamWriter(Diablo.MainLoc & "MonButcher.dia", False) ' false = overwrite, true = append
        ElseIf DiaMain.GameVars.LevelNo = 31 Then
            fileWrite1 = New StreamWriter(Diablo.MainLoc & "MonLeoric.dia", False)
        ElseIf DiaMain.GameVars.LevelNo = 32 Then
            fileWrite1 = New StreamWriter(Diablo.MainLoc & "MonWater.dia", False)
        ElseIf DiaMain.GameVars.LevelNo = 33 Then
            fileWrite1 = New StreamWriter(Diablo.MainLoc & "MonGharbad.dia", False)
        ElseIf DiaMain.GameVars.LevelNo = 34 Then
            fileWrite1 = New StreamWriter(Diablo.MainLoc & "MonOgden.dia", False)
        ElseIf DiaMain.GameVars.LevelNo = 35 Then
            fileWrite1 = New StreamWriter(Diablo.MainLoc & "MonValor.dia", False)
        ElseIf DiaMain.GameVars.LevelNo = 36 Then
            fileWrite1 = New StreamWriter(Diablo.MainLoc & "MonBlind.dia", False)
        ElseIf DiaMain.GameVars.LevelNo = 37 Then
            fileWrite1 = New StreamWriter(Diablo.MainLoc & "MonBone.dia", False)
        ElseIf DiaMain.GameVars.LevelNo = 38 Then
            fileWrite1 = New StreamWriter(Diablo.MainLoc & "MonZhar.dia", False)
        Else
            fileWrite1 = New StreamWriter(Diablo.MainLoc & "Mon" & CStr(Map.GetMapNo) & ".dia", False)
        End If

        ' Determine how many conscious monsters there are
        For i = 0 To CByte(MonList.Length - 1)
            ' Monsters with MonDead True are left out of both the count and the lines, so the
            ' count always matches the number of lines written.
            If MonList(i).MonDead = False Then MonCount += CByte(1)
        Next

        fileWrite1.WriteLine(CInt(MonCount))

        For i = 0 To CByte(MonList.Length - 1)
            If MonList(i).MonDead = False Then
                ' Field order per line is type, X, Y, facing, HP, action, action counter, timer
                ' tick; a monster of type 3 at (10, -2) facing 4 with 25 HP, action 0, counter 1
                ' and tick 0 is written as 3,10,-2,4,25,0,1,0.
                StrMonSave = CStr(MonList(i).MonType) & ","
                StrMonSave &= CStr(CInt(MonList(i).X)) & ","
                StrMonSave &= CStr(CInt(MonList(i).Y)) & ","
                StrMonSave &= CStr(MonList(i).Facing) & ","
                StrMonSave &= CStr(CInt(MonList(i).CurrHP)) & ","
                StrMonSave &= CStr(MonList(i).MonAction) & ","
                StrMonSave &= CStr(MonList(i).MonActCounter) & ","
                StrMonSave &= CStr(CInt(MonList(i).MonTimerTick))
                fileWrite1.Write(StrMonSave & vbCrLf)
            End If
        Next
        ' Closing flushes the buffered text to disk.
        fileWrite1.Close()
    End Sub

#End Region

End Module
End Namespace
