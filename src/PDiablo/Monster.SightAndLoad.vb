' Decides whether each monster can see the player, and builds the monster lists for a level.
' LoadMon fills MonList, either with a fixed set for level 0 or from a comma-separated file chosen
' by level number. It then loads stats and pictures and starts an empty MonScrList. LoadMonScrList
' fills MonScrList with living monsters inside a window at the scroll origin, and UpdateLoS later
' refreshes their sight flags in place. Both call LineOfSight, which treats cells whose CellBg is
' 2 or 5 as blocking, and which takes the player's map cell as the scroll origin plus CharX/CharY.
Namespace PDiablo
Partial Public Module Monster

    ''' <summary>
    ''' Returns True unless a blocking cell lies between the monster and the player. Straight rows,
    ''' columns and exact diagonals are walked cell by cell in map space. Any other direction is
    ''' sampled along a ray in screen pixels.
    ''' </summary>
    Public Function LineOfSight(ByVal MonNo As Byte) As Boolean

        Dim Counter As Byte
        Dim ManChrDrawX, ManChrDrawY As Short
        Dim ZoomDrawX, ZoomDrawY As Short
        Dim ManZoomDrawX, ManZoomDrawY As Short
        Dim Magnitude As Byte
        Dim LoSCell As CellLoc
        Dim LoSCheckX, LoSCheckY As Short
        Dim ChkX, ChkY As Short
        ' With sight checks switched off, or on level 0, every monster counts as seeing the
        ' player.
        If Diablo.MonLoS = False Or DiaMain.GameVars.LevelNo = 0 Then
            Return True
        ElseIf IsAdjacent(MonList(MonNo).X, MonList(MonNo).Y, DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX, DiaMain.GameVars.ScrTopY + DiaMain.GameVars.CharY) Then
            Return True
        Else

            ' Same column: ChkY starts at the player's offset from the monster and steps toward
            ' zero. For a monster at Y=10 and the player at Y=14, ChkY=4 with step -1, so cells
            ' Y=13, 12, 11 and then the monster's own cell Y=10 are tested, and the player's cell
            ' is not.
            If MonList(MonNo).X = DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX Then
                ChkY = (DiaMain.GameVars.ScrTopY + DiaMain.GameVars.CharY) - MonList(MonNo).Y
                If ChkY < 0 Then
                    LoSCheckY = 1
                Else
                    LoSCheckY = -1
                End If
                Do While ChkY <> 0
                    ChkY += LoSCheckY
                    If GetMapSquare(MonList(MonNo).X, MonList(MonNo).Y + ChkY).CellBg = 2 _
                      Or GetMapSquare(MonList(MonNo).X, MonList(MonNo).Y + ChkY).CellBg = 5 Then Return False
                    LineOfSight = True
                Loop

            ElseIf MonList(MonNo).Y = DiaMain.GameVars.ScrTopY + DiaMain.GameVars.CharY Then

                ' Same row: works like the column case with the roles of X and Y swapped.
                ChkX = (DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX) - MonList(MonNo).X
                If ChkX < 0 Then
                    LoSCheckX = 1
                Else
                    LoSCheckX = -1
                End If
                Do While ChkX <> 0
                    ChkX += LoSCheckX
                    If GetMapSquare(MonList(MonNo).X + ChkX, MonList(MonNo).Y).CellBg = 2 _
                      Or GetMapSquare(MonList(MonNo).X + ChkX, MonList(MonNo).Y).CellBg = 5 Then Return False
                    LineOfSight = True
                Loop

            Else
                ChkX = (DiaMain.GameVars.ScrLhsX + DiaMain.GameVars.CharX) - MonList(MonNo).X
                ChkY = (DiaMain.GameVars.ScrTopY + DiaMain.GameVars.CharY) - MonList(MonNo).Y

                ' Exact diagonal: both offsets step toward zero together, so an offset of (3,-3)
                ' tests (2,-2), (1,-1) and then the monster's own cell.
                If Math.Abs(ChkX) = Math.Abs(ChkY) Then 'Code for checking LoS for squares with equal distances x & y
                    If ChkX > 0 And ChkY > 0 Then
                        LoSCheckX = -1
                        LoSCheckY = -1
                    ElseIf ChkX < 0 And ChkY < 0 Then
                        LoSCheckX = 1
                        LoSCheckY = 1
                    ElseIf ChkX > 0 And ChkY < 0 Then
                        LoSCheckX = -1
                        LoSCheckY = 1
                    Else
                        LoSCheckX = 1
                        LoSCheckY = -1
                    End If
                    Do While ChkX <> 0 And ChkY <> 0
                        ChkX += LoSCheckX
                        ChkY += LoSCheckY
                        If GetMapSquare(MonList(MonNo).X + ChkX, MonList(MonNo).Y + ChkY).CellBg = 2 _
                          Or GetMapSquare(MonList(MonNo).X + ChkX, MonList(MonNo).Y + ChkY).CellBg = 5 Then Return False
                        LineOfSight = True
                    Loop

                Else 'Code for LoS for non-standard squares

                    ' Both points are projected to isometric screen pixels with the same formula,
                    ' using positions relative to the scroll origin. Only the player's point adds
                    ' CharMoveOffset, so a player caught mid-step is measured from where they are
                    ' drawn.
                    ManChrDrawX = (DiaMain.GameVars.CharY + DiaMain.GameVars.CharX - 1) * (Diablo.wid / 2) + CharMoveOffset("x")
                    ManChrDrawY = (DiaMain.GameVars.CharY - DiaMain.GameVars.CharX - 1) * (Diablo.hei / 2) + CharMoveOffset("y")
                    ZoomDrawX = (MonList(MonNo).Y - DiaMain.GameVars.ScrTopY + (MonList(MonNo).X - DiaMain.GameVars.ScrLhsX) - 1) * (Diablo.wid / 2)
                    ZoomDrawY = (MonList(MonNo).Y - DiaMain.GameVars.ScrTopY - (MonList(MonNo).X - DiaMain.GameVars.ScrLhsX) - 1) * (Diablo.hei / 2)
                    ManZoomDrawX = ManChrDrawX - ZoomDrawX
                    ManZoomDrawY = ManChrDrawY - ZoomDrawY
                    ' Magnitude is the number of segments the ray is split into, about one per
                    ' 10*ResType pixels along the longer axis. With ResType=1 and a difference of
                    ' (80,-40), Magnitude is 8.
                    If Math.Abs(ManZoomDrawX) > Math.Abs(ManZoomDrawY) Then
                        Magnitude = Math.Abs(ManZoomDrawX / (10 * Diablo.ResType))
                    Else
                        Magnitude = Math.Abs(ManZoomDrawY / (10 * Diablo.ResType))
                    End If
                    ' A difference shorter than about half a segment rounds Magnitude to 0;
                    ' returning here also keeps the division below from dividing by zero.
                    If Magnitude = 0 Then Return False
                    ' The difference becomes a per-step vector; (80,-40) over 8 segments gives
                    ' (10,-5). Results are rounded into Short, so the steps can fall a little
                    ' short of or beyond the player.
                    ManZoomDrawX = ManZoomDrawX / Magnitude
                    ManZoomDrawY = ManZoomDrawY / Magnitude
                    ' Sampling starts one step from the monster's point toward the player.
                    LoSCheckX = ZoomDrawX + ManZoomDrawX
                    LoSCheckY = ZoomDrawY + ManZoomDrawY

                    ' Magnitude-1 interior points are tested, so neither end is sampled; the
                    ' earlier example gives 7 points, from +10 to +70 pixels in X.
                    For Counter = 1 To Magnitude - 1
                        LoSCell = ClickCell(LoSCheckX, LoSCheckY)
                        ' ClickCell turns the pixel point into a screen-relative cell, and the
                        ' scroll origin is added to reach map coordinates.
                        If GetMapSquare(LoSCell.x + DiaMain.GameVars.ScrLhsX, LoSCell.y + DiaMain.GameVars.ScrTopY).CellBg = 2 _
                        Or GetMapSquare(LoSCell.x + DiaMain.GameVars.ScrLhsX, LoSCell.y + DiaMain.GameVars.ScrTopY).CellBg = 5 Then Return False
                        LoSCheckX += ManZoomDrawX
                        LoSCheckY += ManZoomDrawY
                    Next
                    Return True
                End If

            End If
        End If

    End Function

    ''' <summary>
    ''' Recomputes MonLos for every listed monster without changing which monsters are listed. It
    ''' does nothing when the list is empty or sight checks are off.
    ''' </summary>
    Public Sub UpdateLoS()

        Dim Counter As Byte
        Dim ChkMon As Mon_Screen

        If MonScrList.Count = 0 Then Exit Sub
        If Diablo.MonLoS = False Then Exit Sub

        For Counter = 0 To MonScrList.Count - 1
            ChkMon.MonNo = MonScrList(Counter).MonNo
            ChkMon.MonLos = LineOfSight(MonScrList(Counter).MonNo)
            ' The list holds structures, so the item is copied out; a rebuilt value must be
            ' written back through Item, or the change would be lost.
            MonScrList.Item(Counter) = ChkMon
        Next
    End Sub

    ''' <summary>
    ''' Rebuilds MonScrList from scratch, reusing the existing List object if there is one.
    ''' </summary>
    Public Sub LoadMonScrList()
        Dim Counter As Byte
        Dim ChkMon As Mon_Screen
        ChkMon.MonLos = True

        If MonScrList Is Nothing Then
            MonScrList = New List(Of Mon_Screen)
        Else
            MonScrList.Clear()
        End If

        For Counter = 0 To MonList.Length - 1
            If MonList(Counter).MonDead = True Then Continue For
            ' The window runs from 5 columns either side of ScrLhsX and from ScrTopY down to 10
            ' rows below it. Dead monsters are skipped before this test.
            If MonList(Counter).X >= DiaMain.GameVars.ScrLhsX - 5 And MonList(Counter).X <= DiaMain.GameVars.ScrLhsX + 5 _
            And MonList(Counter).Y >= DiaMain.GameVars.ScrTopY And MonList(Counter).Y <= DiaMain.GameVars.ScrTopY + 10 Then
                ChkMon.MonNo = Counter
                ChkMon.MonLos = LineOfSight(Counter)
                MonScrList.Add(ChkMon)
            End If
        Next
        ' The listed monsters' cells are flagged again, so one that has not stepped since it came
        ' on screen can still be attacked.
        UpdateHasMonster()

    End Sub

    Public Sub LoadMon()

        ' Timer values scale with FrameSkip. Level 0 overrides this to 100 per skipped frame.
        MonTimer = 50 * Diablo.FrameSkip
        MonUType = 0

        If DiaMain.GameVars.LevelNo = 0 Then

            MonTimer = 100 * Diablo.FrameSkip
            ' Level 0 always gets eight fixed monsters (indices 0 to 7) with 1 HP, each given a
            ' type, a cell, an action and a starting counter.
            ReDim MonList(7)
            MonList(0).CurrHP = 1
            MonList(0).MonType = 1
            MonList(0).X = 11
            MonList(0).Y = 19
            MonList(0).MonAction = 3
            MonList(0).MonActCounter = 0
            MonList(1).CurrHP = 1
            MonList(1).MonType = 1
            MonList(1).X = 11
            MonList(1).Y = 14
            MonList(1).MonAction = 3
            ' Some starting counters are divided by FrameSkip, so their phase offset stays the
            ' same number of rendered frames; with FrameSkip 2 this counter starts at 8.
            MonList(1).MonActCounter = 16 / Diablo.FrameSkip
            MonList(2).CurrHP = 1
            MonList(2).MonType = 2
            MonList(2).X = 11
            MonList(2).Y = 23
            MonList(2).MonAction = 4
            MonList(2).MonActCounter = 0
            MonList(3).CurrHP = 1
            MonList(3).MonType = 2
            MonList(3).X = 7
            MonList(3).Y = 24
            MonList(3).MonAction = 3
            MonList(3).MonActCounter = 0
            MonList(4).CurrHP = 1
            MonList(4).MonType = 2
            MonList(4).X = 5
            MonList(4).Y = 20
            MonList(4).MonAction = 2
            MonList(4).MonActCounter = 0
            MonList(5).CurrHP = 1
            MonList(5).MonType = 2
            MonList(5).X = 1
            MonList(5).Y = 26
            MonList(5).MonAction = 2
            MonList(5).MonActCounter = 19 / Diablo.FrameSkip
            MonList(6).CurrHP = 1
            MonList(6).MonType = 1
            MonList(6).X = 28
            MonList(6).Y = 30
            MonList(6).MonAction = 2
            MonList(6).MonActCounter = 0
            MonList(7).CurrHP = 1
            MonList(7).MonType = 1
            MonList(7).X = 18
            MonList(7).Y = 2
            MonList(7).MonAction = 2
            MonList(7).MonActCounter = 18 / Diablo.FrameSkip

            ' When ButcherQuest is 1, the array is grown by one, keeping the first eight, and a
            ' ninth monster is added at (27,6).
            If DiaMain.GameVars.ButcherQuest = 1 Then
                ReDim Preserve MonList(8)
                MonList(8).CurrHP = 1
                MonList(8).MonType = 1
                MonList(8).X = 27
                MonList(8).Y = 6
                MonList(8).MonAction = 4
                MonList(8).MonActCounter = 0
            End If

            ' Level 0 loads its two monster types from the fixed folders and frame counts set
            ' here, and then leaves before any file is read.
            Mon1.MonFolder = "Town"
            Mon1.MWalkFrames = 39
            Mon1.MAttFrames = 34
            Mon1.MDeathFrames = 8
            Mon2.MonFolder = "Town2"
            Mon2.MWalkFrames = 38
            Mon2.MAttFrames = 25
            Mon2.MDeathFrames = 16

            LoadTownPics()
            Exit Sub
        End If

        Dim FR As System.IO.StreamReader
        Dim Counter As Byte
        Dim MonCount As Byte
        Dim CharPos As Short
        Dim CharPos2 As Short

        ' Levels 30 to 38 each read their own named file. Other levels read a file built from
        ' GetMapNo(). A missing file throws here, before the Try block.
        If DiaMain.GameVars.LevelNo = 30 Then
            FR = New System.IO.StreamReader(Diablo.MainLoc & "MonButcher.dia")
        ElseIf DiaMain.GameVars.LevelNo = 31 Then
            FR = New System.IO.StreamReader(Diablo.MainLoc & "MonLeoric.dia")
        ElseIf DiaMain.GameVars.LevelNo = 32 Then
            FR = New System.IO.StreamReader(Diablo.MainLoc & "MonWater.dia")
        ElseIf DiaMain.GameVars.LevelNo = 33 Then
            FR = New System.IO.StreamReader(Diablo.MainLoc & "MonGharbad.dia")
        ElseIf DiaMain.GameVars.LevelNo = 34 Then
            FR = New System.IO.StreamReader(Diablo.MainLoc & "MonOgden.dia")
        ElseIf DiaMain.GameVars.LevelNo = 35 Then
            FR = New System.IO.StreamReader(Diablo.MainLoc & "MonValor.dia")
        ElseIf DiaMain.GameVars.LevelNo = 36 Then
            FR = New System.IO.StreamReader(Diablo.MainLoc & "MonBlind.dia")
        ElseIf DiaMain.GameVars.LevelNo = 37 Then
            FR = New System.IO.StreamReader(Diablo.MainLoc & "MonBone.dia")
        ElseIf DiaMain.GameVars.LevelNo = 38 Then
            FR = New System.IO.StreamReader(Diablo.MainLoc & "MonZhar.dia")
        Else
            FR = New System.IO.StreamReader(Diablo.MainLoc & "Mon" & GetMapNo() & ".dia")
        End If
        ' The first line holds the monster count, converted into a Byte. Each following line holds
        ' eight comma-separated fields: type, X, Y, facing, HP, action, action counter and timer
        ' tick.
        Try
        Dim StrChk As String = FR.ReadLine()
        MonCount = StrChk
        ' A count of 0 still leaves one default entry in MonList.
        If MonCount = 0 Then
            ReDim MonList(0)
        Else
            ReDim MonList(MonCount - 1)
            For Counter = 0 To MonCount - 1
                StrChk = FR.ReadLine()
                CharPos = 0
                ' InStr is 1-based and Substring is 0-based. Reusing the comma's 1-based position
                ' as the next 0-based start lands just past that comma. For "3,12,7,...", the
                ' first comma is at 2, which gives "3"; the search then starts at 3, finds the
                ' comma at 5, and Substring(2,2) gives "12".
                CharPos2 = InStr(CharPos + 1, StrChk, ",")
                MonList(Counter).MonType = StrChk.Substring(CharPos, CharPos2 - CharPos - 1)
                ' MonUType records type 3 or 4 if either appears. If both appear, the type of the
                ' later line is kept.
                If MonList(Counter).MonType = 3 Then MonUType = 3
                If MonList(Counter).MonType = 4 Then MonUType = 4
                CharPos = CharPos2
                CharPos2 = InStr(CharPos + 1, StrChk, ",")
                MonList(Counter).X = StrChk.Substring(CharPos, CharPos2 - CharPos - 1)
                CharPos = CharPos2
                CharPos2 = InStr(CharPos + 1, StrChk, ",")
                MonList(Counter).Y = StrChk.Substring(CharPos, CharPos2 - CharPos - 1)
                CharPos = CharPos2
                CharPos2 = InStr(CharPos + 1, StrChk, ",")
                MonList(Counter).Facing = StrChk.Substring(CharPos, CharPos2 - CharPos - 1)
                CharPos = CharPos2
                CharPos2 = InStr(CharPos + 1, StrChk, ",")
                MonList(Counter).CurrHP = StrChk.Substring(CharPos, CharPos2 - CharPos - 1)
                CharPos = CharPos2
                CharPos2 = InStr(CharPos + 1, StrChk, ",")
                MonList(Counter).MonAction = StrChk.Substring(CharPos, CharPos2 - CharPos - 1)
                CharPos = CharPos2
                CharPos2 = InStr(CharPos + 1, StrChk, ",")
                MonList(Counter).MonActCounter = StrChk.Substring(CharPos, CharPos2 - CharPos - 1)
                CharPos = CharPos2
                ' The last field runs to the end of the line. A line with fewer than seven commas
                ' gives Substring a negative length, which throws.
                CharPos2 = Len(StrChk)
                MonList(Counter).MonTimerTick = StrChk.Substring(CharPos, CharPos2 - CharPos)
                MonList(Counter).MonDead = False
            Next
        End If
        Finally
            ' The reader is closed even when parsing throws.
            FR.Close()
        End Try
        ' Stats and pictures load only after MonList is complete. MonScrList starts empty here,
        ' and LoadMonScrList fills it.
        LoadMonStats()
        LoadMonPics()

        'Monster Screen List
        MonScrList = New List(Of Mon_Screen)
        UpdateHasMonster()
    End Sub

End Module
End Namespace
