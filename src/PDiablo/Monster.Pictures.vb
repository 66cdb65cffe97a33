Imports Microsoft.VisualBasic
Imports System
Imports System.Collections.Generic

Namespace PDiablo
Partial Public Module Monster
    ''' <summary>
    ''' Fills the walk, attack, death and hit frame lists of Mon1 and Mon2 from sprite sheets in
    ''' their MonFolder directories, then the missile frame lists chosen by RangedType, then MonU's
    ''' lists chosen by MonUType. The folders, frame counts, names, ranged types and MonUType must
    ''' already be set for the level. Every path, cut width and recolor comes from them, together
    ''' with GameVars.LevelNo, Diablo.ResType, Diablo.FrameSkip and Diablo.UniqueCells. Each stage
    ''' opens one sheet into bm, cuts and recolors its frames, and disposes the sheet before the
    ''' next one is opened.
    ''' </summary>
    Public Sub LoadMonPics()
        ' All eight Mon1 and Mon2 lists are created together on the first call. Mon1.MonAttack
        ' alone therefore decides whether to clear and reuse them or to create them.
        If Not Mon1.MonAttack Is Nothing Then
            ' The lists are emptied in place, not replaced, so any reference taken to them in an
            ' earlier call sees them emptied and then refilled by this call. Clear does not
            ' dispose the Image objects it drops. It only leaves them for the collection below.
            Mon1.MonAttack.Clear()
            Mon1.MonWalk.Clear()
            Mon1.MonDeath.Clear()
            Mon1.MonHit.Clear()
            Mon2.MonAttack.Clear()
            Mon2.MonWalk.Clear()
            Mon2.MonDeath.Clear()
            Mon2.MonHit.Clear()
            ' Clear only drops the references to the old frames. Collecting and waiting for
            ' finalizers lets their image memory be released before the next large sheets are
            ' loaded.
            GC.Collect()
            ' WaitForPendingFinalizers blocks until the finalizers queued by the collection have
            ' run, so loading does not resume while they are still pending.
            GC.WaitForPendingFinalizers()
        Else
            ' Whether cleared above or created here, every Mon1 and Mon2 list is empty when
            ' loading starts. The i / Diablo.FrameSkip indexing below depends on that, because it
            ' assumes the first frame added sits at position 0.
            Mon1.MonAttack = New System.Collections.Generic.List(Of Image)
            Mon1.MonWalk = New System.Collections.Generic.List(Of Image)
            Mon1.MonDeath = New System.Collections.Generic.List(Of Image)
            Mon1.MonHit = New System.Collections.Generic.List(Of Image)
            Mon2.MonAttack = New System.Collections.Generic.List(Of Image)
            Mon2.MonWalk = New System.Collections.Generic.List(Of Image)
            Mon2.MonDeath = New System.Collections.Generic.List(Of Image)
            Mon2.MonHit = New System.Collections.Generic.List(Of Image)
        End If
        ' MonU is checked separately because an earlier call may have made its lists the same
        ' objects as Mon1's or Mon2's. In that case these Clear calls act on those shared lists.
        If Not MonU.MonAttack Is Nothing Then
            MonU.MonAttack.Clear()
            MonU.MonWalk.Clear()
            MonU.MonDeath.Clear()
            MonU.MonHit.Clear()
        Else
            ' These new lists are separate objects from Mon1's and Mon2's. They only become shared
            ' if the MonUType branches at the end assign Mon1's or Mon2's lists to MonU.
            MonU.MonAttack = New System.Collections.Generic.List(Of Image)
            MonU.MonWalk = New System.Collections.Generic.List(Of Image)
            MonU.MonDeath = New System.Collections.Generic.List(Of Image)
            MonU.MonHit = New System.Collections.Generic.List(Of Image)
        End If
        ' i, hf and LHalf are Bytes, so frame counts must stay below 256.
        Dim i As Byte
        ' Every monster folder needs W, A, D and H sheets, plus W2 or A2 whenever that animation
        ' is split.
        Dim sPath As String = "Monsters\" & Mon1.MonFolder & "\"
        ' PerFr is the frame width divided by ResType and is recomputed for each sheet, and every
        ' cut uses PerFr * ResType as its width. Each trailing-frame step reuses the PerFr left by
        ' the branch just above it, so nothing may change PerFr between a loop and its trailing
        ' step.
        Dim PerFr As Short
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' bm is reassigned to one sheet at a time and disposed before the next DiabGetImage, so
        ' the method never holds two sheets at once. Each sheet stays open across a loop and its
        ' trailing-frame step, because both cut from it.
        Dim bm As Image = DiabGetImage(sPath & "W.png")
        ' Apart from the Mage walk, 104 is the per-sheet frame limit for walk and attack, and any
        ' count above it is read as split across two sheets. Example: 120 walk frames mean frames
        ' 0 to 103 on W.png and 104 to 119 on W2.png.
        If Mon1.MWalkFrames <= 104 Then
            ' Each sheet is one row of equal-width frames that span the full height. The width is
            ' divided by ResType, rounded to a Short, then multiplied back, so the cut width is
            ' always a multiple of ResType. Example: a 1280 px sheet of 16 frames at ResType 2
            ' gives PerFr 40, so frame 3 is cut at x 240 with width 80.
            PerFr = bm.Width / Mon1.MWalkFrames / Diablo.ResType
            ' Only every FrameSkip-th frame is cut, starting at frame 0, so list position k holds
            ' sheet frame k * FrameSkip: 10 frames at FrameSkip 3 keep frames 0, 3, 6 and 9.
            ' Because PerFr is rounded, the cut width can differ from the sheet's true frame
            ' width. A 1000 px sheet of 12 frames at ResType 1 gives 83.33, rounded to 83, so
            ' frame 11 starts at x 913 and the last 4 px are never read.
            For i = 0 To Mon1.MWalkFrames - 1 Step Diablo.FrameSkip
                Mon1.MonWalk.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                ' The recolor checks are separate Ifs, not an ElseIf chain, so several can apply
                ' to one frame in turn. A Corpse Captain on level 8 gets RedToWhite and then
                ' RedToYellow, and swapping the checks changes the result. i / Diablo.FrameSkip is
                ' the position of the entry just added, because i runs over multiples of FrameSkip
                ' from 0 (frame 6 at FrameSkip 2 is entry 3).
                If Mon1.MonName = "Corpse Captain" Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToWhite(Mon1.MonWalk(i / Diablo.FrameSkip))
                ' The level 8 and 12 recolors apply to whichever monster fills Mon1 on those
                ' levels, not to a named one. They run after the Corpse Captain step and before
                ' the Snow Witch and Horror Captain steps, and since LevelNo has one value, at
                ' most one of them applies.
                If GameVars.LevelNo = 8 Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToYellow(Mon1.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 12 Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonWalk(i / Diablo.FrameSkip), False)
                If Mon1.MonName = "Snow Witch" Then Mon1.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(Mon1.MonWalk(i / Diablo.FrameSkip))
                ' Runs last, so on level 12 a Horror Captain frame goes through RedToBlack twice,
                ' first from the level check and then here. On level 8 a Horror Captain frame gets
                ' RedToYellow before RedToBlack.
                If Mon1.MonName = "Horror Captain" Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonWalk(i / Diablo.FrameSkip), False)
            Next
        Else
            ' A sheet holds at most 104 frames, and a longer walk continues in W2.png. PerFr comes
            ' from W.png only and is reused for W2.png, so both sheets must have the same frame
            ' width.
            PerFr = bm.Width / 104 / Diablo.ResType
            ' Frames 0 to 103 come from W.png whatever MWalkFrames is. At FrameSkip 2 that is
            ' frames 0, 2 … 102, giving 52 entries at positions 0 to 51, and the same five recolor
            ' checks follow in the same order as in the single-sheet loop.
            For i = 0 To 103 Step Diablo.FrameSkip
                Mon1.MonWalk.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If Mon1.MonName = "Corpse Captain" Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToWhite(Mon1.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 8 Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToYellow(Mon1.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 12 Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonWalk(i / Diablo.FrameSkip), False)
                If Mon1.MonName = "Snow Witch" Then Mon1.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(Mon1.MonWalk(i / Diablo.FrameSkip))
                If Mon1.MonName = "Horror Captain" Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonWalk(i / Diablo.FrameSkip), False)
            Next
            ' W.png is disposed before W2.png is opened, so the two sheets are never held at the
            ' same time.
            Call bm.Dispose()
            bm = Nothing
            ' W2.png stays in bm after this loop, because the trailing-frame step below cuts from
            ' it before the Dispose that follows that step.
            bm = DiabGetImage(sPath & "W2.png")
            ' i continues from 104 instead of restarting, and x on W2.png is taken from i - 104.
            ' When FrameSkip divides 104, i / FrameSkip still points at the entry just added (at
            ' FrameSkip 2, frame 104 goes to entry 52).
            For i = 104 To Mon1.MWalkFrames - 1 Step Diablo.FrameSkip
                ' x restarts at 0 on W2.png while i keeps counting. Example: frame 110 at PerFr 40
                ' and ResType 2 is cut at (110 - 104) * 80 = 480.
                Mon1.MonWalk.Add(GetPicSection(bm, (i - 104) * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If Mon1.MonName = "Corpse Captain" Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToWhite(Mon1.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 8 Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToYellow(Mon1.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 12 Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonWalk(i / Diablo.FrameSkip), False)
                If Mon1.MonName = "Snow Witch" Then Mon1.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(Mon1.MonWalk(i / Diablo.FrameSkip))
                If Mon1.MonName = "Horror Captain" Then Mon1.MonWalk(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonWalk(i / Diablo.FrameSkip), False)
            Next
        End If
        ' When the list count differs from (MWalkFrames - 1) / FrameSkip, the last frame is cut
        ' and added at the end. Example: 16 frames at FrameSkip 2 keep frames 0, 2 … 14, which is
        ' 8 entries. 15 / 2 = 7.5 is not 8, so frame 15 is appended.
        If Mon1.MonWalk.Count <> (Mon1.MWalkFrames - 1) / Diablo.FrameSkip Then
            i = Mon1.MWalkFrames - 1
            ' bm holds W2.png after a split walk, so i is taken relative to that sheet.
            If Mon1.MWalkFrames > 104 Then i -= 104
            ' PerFr is still the value from the branch taken above: W.png's width over 104 for a
            ' split walk, otherwise W.png's width over MWalkFrames, both divided by ResType. The
            ' recolors that follow act on the last entry, Count - 1, because this frame's position
            ' is not i / FrameSkip.
            Mon1.MonWalk.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            If Mon1.MonName = "Corpse Captain" Then Mon1.MonWalk(Mon1.MonWalk.Count - 1) = RedToWhite(Mon1.MonWalk(Mon1.MonWalk.Count - 1))
            If GameVars.LevelNo = 8 Then Mon1.MonWalk(Mon1.MonWalk.Count - 1) = RedToYellow(Mon1.MonWalk(Mon1.MonWalk.Count - 1))
            If GameVars.LevelNo = 12 Then Mon1.MonWalk(Mon1.MonWalk.Count - 1) = RedToBlack(Mon1.MonWalk(Mon1.MonWalk.Count - 1), False)
            If Mon1.MonName = "Horror Captain" Then Mon1.MonWalk(Mon1.MonWalk.Count - 1) = RedToBlack(Mon1.MonWalk(Mon1.MonWalk.Count - 1), False)
        End If
        ' The walk sheet, W.png or W2.png, is released only here, after the trailing frame has
        ' been cut from it. The collection that follows runs before A.png is loaded.
        Call bm.Dispose()
        bm = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' ShowProgBar is called between some stages with rising values: 10 after Mon1's walk, 14
        ' after its attack, 20 after its death frames, then 23 after Mon2's walk and 26 after
        ' Mon2's attack. No call follows the hit frames of either monster, Mon2's death frames, or
        ' the missile and unique-monster frames.
        Diablo.ShowProgBar(10)
        bm = DiabGetImage(sPath & "A.png")
        ' On levels 11 to 13 and for the Diablo folder, the attack is always split across A.png
        ' and A2.png, whatever MAttFrames is. On levels 11 and 12, A.png holds exactly 56 frames.
        ' Otherwise it holds half of MAttFrames, rounded by the Byte conversion (20 frames give
        ' 10).
        If GameVars.LevelNo = 11 Or GameVars.LevelNo = 12 Or GameVars.LevelNo = 13 Or Mon1.MonFolder = "Diablo" Then
            Dim hf As Byte
            ' On levels 11 and 12 the split point is fixed at 56 rather than taken from
            ' MAttFrames, so A.png's width is divided by 56 even for a Diablo-folder monster on
            ' those levels.
            If GameVars.LevelNo = 11 Or GameVars.LevelNo = 12 Then
                hf = 56
            Else
                ' The Byte conversion rounds halves to the even number, so odd counts split like
                ' this: 21 frames give 10.5, rounded to 10, and 23 give 11.5, rounded to 12. Both
                ' cases leave 11 frames on A2.png.
                hf = Mon1.MAttFrames / 2
            End If
            ' A2.png is later cut with this same width, so both halves must use one frame width.
            ' Example: a 4480 px A.png at hf 56 and ResType 1 gives PerFr 80, and at ResType 2 an
            ' 8960 px sheet also gives PerFr 80, cut 160 px wide.
            PerFr = bm.Width / hf / Diablo.ResType
            For i = 0 To hf - 1 Step Diablo.FrameSkip
                ' In this branch only the level-12 and Snow Witch recolors run. The Corpse
                ' Captain, level-8 and Horror Captain steps used elsewhere in this method are not
                ' applied to these frames.
                Mon1.MonAttack.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If GameVars.LevelNo = 12 Then Mon1.MonAttack(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonAttack(i / Diablo.FrameSkip), False)
                If Mon1.MonName = "Snow Witch" Then Mon1.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(Mon1.MonAttack(i / Diablo.FrameSkip))
            Next
            Call bm.Dispose()
            bm = Nothing
            ' A2.png must exist whenever this branch runs, and MAttFrames must exceed hf, because
            ' after the loop i is set to MAttFrames - 1 - hf, which has to fit the Byte i. On
            ' levels 11 and 12 that means at least 57 attack frames.
            bm = DiabGetImage(sPath & "A2.png")
            ' i continues from hf so list positions keep counting on. x on A2.png is measured from
            ' i - hf, using the frame width taken from A.png. Example: with hf 56 and FrameSkip 2,
            ' A.png yields 28 entries, and frame 56 on A2.png becomes entry 28.
            For i = hf To Mon1.MAttFrames - 1 Step Diablo.FrameSkip
                ' x on A2.png restarts at 0. With hf 56, frame 60 is cut 4 cut widths in, at x 320
                ' when the cut width is 80.
                Mon1.MonAttack.Add(GetPicSection(bm, (i - hf) * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If GameVars.LevelNo = 12 Then Mon1.MonAttack(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonAttack(i / Diablo.FrameSkip), False)
                If Mon1.MonName = "Snow Witch" Then Mon1.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(Mon1.MonAttack(i / Diablo.FrameSkip))
            Next
            ' i is left as the last frame's index within A2.png, because the trailing-frame check
            ' below cuts from bm.
            i = Mon1.MAttFrames - 1 - hf
        Else
            ' Level 12 always takes the split branch above, so these loops need no RedToBlack
            ' step.
            If Mon1.MAttFrames <= 104 Then
                ' The whole attack fits on A.png here, so its width is divided by the full frame
                ' count: a 1600 px sheet of 20 frames at ResType 1 gives PerFr 80.
                PerFr = bm.Width / Mon1.MAttFrames / Diablo.ResType
                For i = 0 To Mon1.MAttFrames - 1 Step Diablo.FrameSkip
                    Mon1.MonAttack.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                    If Mon1.MonName = "Corpse Captain" Then Mon1.MonAttack(i / Diablo.FrameSkip) = RedToWhite(Mon1.MonAttack(i / Diablo.FrameSkip))
                    ' On these one-sheet levels the level-8 recolor reaches every Mon1 attack
                    ' frame, as it does every walk frame.
                    If GameVars.LevelNo = 8 Then Mon1.MonAttack(i / Diablo.FrameSkip) = RedToYellow(Mon1.MonAttack(i / Diablo.FrameSkip))
                    If Mon1.MonName = "Snow Witch" Then Mon1.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(Mon1.MonAttack(i / Diablo.FrameSkip))
                    If Mon1.MonName = "Horror Captain" Then Mon1.MonAttack(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonAttack(i / Diablo.FrameSkip), False)
                Next
                ' i is left as the last frame's index within A.png, for the trailing-frame check
                ' below.
                i = Mon1.MAttFrames - 1
            Else
                ' Above 104 frames, A.png is read as holding exactly frames 0 to 103 and A2.png
                ' the rest, both cut with this width.
                PerFr = bm.Width / 104 / Diablo.ResType
                For i = 0 To 103 Step Diablo.FrameSkip
                    Mon1.MonAttack.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                    If Mon1.MonName = "Corpse Captain" Then Mon1.MonAttack(i / Diablo.FrameSkip) = RedToWhite(Mon1.MonAttack(i / Diablo.FrameSkip))
                    If GameVars.LevelNo = 8 Then Mon1.MonAttack(i / Diablo.FrameSkip) = RedToYellow(Mon1.MonAttack(i / Diablo.FrameSkip))
                    If Mon1.MonName = "Snow Witch" Then Mon1.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(Mon1.MonAttack(i / Diablo.FrameSkip))
                Next
                Call bm.Dispose()
                bm = Nothing
                bm = DiabGetImage(sPath & "A2.png")
                ' A2.png frames continue from 104 with A.png's PerFr, and i / FrameSkip continues
                ' the list positions from the first sheet.
                For i = 104 To Mon1.MAttFrames - 1 Step Diablo.FrameSkip
                    Mon1.MonAttack.Add(GetPicSection(bm, (i - 104) * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                    If Mon1.MonName = "Corpse Captain" Then Mon1.MonAttack(i / Diablo.FrameSkip) = RedToWhite(Mon1.MonAttack(i / Diablo.FrameSkip))
                    If GameVars.LevelNo = 8 Then Mon1.MonAttack(i / Diablo.FrameSkip) = RedToYellow(Mon1.MonAttack(i / Diablo.FrameSkip))
                    If Mon1.MonName = "Snow Witch" Then Mon1.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(Mon1.MonAttack(i / Diablo.FrameSkip))
                    If Mon1.MonName = "Horror Captain" Then Mon1.MonAttack(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonAttack(i / Diablo.FrameSkip), False)
                Next
                ' i is set relative to A2.png, since bm now holds the second sheet.
                i = Mon1.MAttFrames - 1 - 104
            End If
        End If
        ' Uses the sheet-relative i set by whichever attack branch ran above.
        If Mon1.MonAttack.Count <> (Mon1.MAttFrames - 1) / Diablo.FrameSkip Then
            ' bm still holds the last attack sheet opened, A.png or A2.png, and PerFr is the width
            ' from the same branch, so the i left by that branch lands on the right sheet.
            ' Example: 120 frames on a level that is not split at hf leave i at 15 on A2.png.
            Mon1.MonAttack.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            If Mon1.MonName = "Corpse Captain" Then Mon1.MonAttack(Mon1.MonAttack.Count - 1) = RedToWhite(Mon1.MonAttack(Mon1.MonAttack.Count - 1))
            If GameVars.LevelNo = 8 Then Mon1.MonAttack(Mon1.MonAttack.Count - 1) = RedToYellow(Mon1.MonAttack(Mon1.MonAttack.Count - 1))
            If Mon1.MonName = "Snow Witch" Then Mon1.MonAttack(Mon1.MonAttack.Count - 1) = GoatRedToBlue(Mon1.MonAttack(Mon1.MonAttack.Count - 1))
            If Mon1.MonName = "Horror Captain" Then Mon1.MonAttack(Mon1.MonAttack.Count - 1) = RedToBlack(Mon1.MonAttack(Mon1.MonAttack.Count - 1), False)
        End If
        ' Disposing only after the trailing step matters. Moving it above the check would leave
        ' that step cutting from a disposed image.
        Call bm.Dispose()
        bm = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(14)
        bm = DiabGetImage(sPath & "D.png")
        ' Death animations have no second sheet, so all MDeathFrames frames must fit on D.png.
        PerFr = bm.Width / Mon1.MDeathFrames / Diablo.ResType
        ' All death frames come from D.png alone, thinned by FrameSkip and recolored with the same
        ' five checks, in the same order, as the single-sheet walk loop.
        For i = 0 To Mon1.MDeathFrames - 1 Step Diablo.FrameSkip
            Mon1.MonDeath.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            If Mon1.MonName = "Corpse Captain" Then Mon1.MonDeath(i / Diablo.FrameSkip) = RedToWhite(Mon1.MonDeath(i / Diablo.FrameSkip))
            If GameVars.LevelNo = 8 Then Mon1.MonDeath(i / Diablo.FrameSkip) = RedToYellow(Mon1.MonDeath(i / Diablo.FrameSkip))
            If GameVars.LevelNo = 12 Then Mon1.MonDeath(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonDeath(i / Diablo.FrameSkip), False)
            If Mon1.MonName = "Snow Witch" Then Mon1.MonDeath(i / Diablo.FrameSkip) = GoatRedToBlue(Mon1.MonDeath(i / Diablo.FrameSkip))
            If Mon1.MonName = "Horror Captain" Then Mon1.MonDeath(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonDeath(i / Diablo.FrameSkip), False)
        Next
        If Mon1.MonDeath.Count <> (Mon1.MDeathFrames - 1) / Diablo.FrameSkip Then
            ' i is taken directly on D.png, with no offset, because there is no second death
            ' sheet.
            i = Mon1.MDeathFrames - 1
            Mon1.MonDeath.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            If Mon1.MonName = "Corpse Captain" Then Mon1.MonDeath(Mon1.MonDeath.Count - 1) = RedToWhite(Mon1.MonDeath(Mon1.MonDeath.Count - 1))
            If GameVars.LevelNo = 8 Then Mon1.MonDeath(Mon1.MonDeath.Count - 1) = RedToYellow(Mon1.MonDeath(Mon1.MonDeath.Count - 1))
            If GameVars.LevelNo = 12 Then Mon1.MonDeath(Mon1.MonDeath.Count - 1) = RedToBlack(Mon1.MonDeath(Mon1.MonDeath.Count - 1), False)
            If Mon1.MonName = "Snow Witch" Then Mon1.MonDeath(Mon1.MonDeath.Count - 1) = GoatRedToBlue(Mon1.MonDeath(Mon1.MonDeath.Count - 1))
            If Mon1.MonName = "Horror Captain" Then Mon1.MonDeath(Mon1.MonDeath.Count - 1) = RedToBlack(Mon1.MonDeath(Mon1.MonDeath.Count - 1), False)
        End If
        ' Unlike the walk and attack sheets, the death sheet is not followed by a collection, and
        ' H.png is opened straight after.
        Call bm.Dispose()
        bm = Nothing
        Diablo.ShowProgBar(20)
        bm = DiabGetImage(sPath & "H.png")
        ' Levels 11 and 12 use a fixed hit-frame step instead of dividing the sheet width. PerFr *
        ' ResType is 80 px at ResType 1 and 160 * ResType otherwise. Every frame is kept without
        ' FrameSkip, so the list index equals the frame index.
        If GameVars.LevelNo = 11 Or GameVars.LevelNo = 12 Then
            If Diablo.ResType = 1 Then
                PerFr = 80
            Else
                PerFr = 160
            End If
            ' Every frame from 0 to MHitFrames - 1 is cut, with no FrameSkip and no trailing step,
            ' so the list ends with exactly MHitFrames entries. Frame i starts at i cut widths,
            ' for example x 400 for frame 5 at ResType 1, so the last cut ends MHitFrames cut
            ' widths from the left edge.
            For i = 0 To Mon1.MHitFrames - 1
                Mon1.MonHit.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                ' Level 11 hit frames are kept as cut. Level 12 recolors them with RedToBlack, and
                ' no name-based recolor runs in this branch.
                If GameVars.LevelNo = 12 Then Mon1.MonHit(i) = RedToBlack(Mon1.MonHit(i), False)
            Next
        Else
            ' On every other level the hit sheet is divided by MHitFrames and thinned by
            ' FrameSkip, the same way as D.png.
            PerFr = bm.Width / Mon1.MHitFrames / Diablo.ResType
            For i = 0 To Mon1.MHitFrames - 1 Step Diablo.FrameSkip
                Mon1.MonHit.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If Mon1.MonName = "Corpse Captain" Then Mon1.MonHit(i / Diablo.FrameSkip) = RedToWhite(Mon1.MonHit(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 8 Then Mon1.MonHit(i / Diablo.FrameSkip) = RedToYellow(Mon1.MonHit(i / Diablo.FrameSkip))
                If Mon1.MonName = "Snow Witch" Then Mon1.MonHit(i / Diablo.FrameSkip) = GoatRedToBlue(Mon1.MonHit(i / Diablo.FrameSkip))
                If Mon1.MonName = "Horror Captain" Then Mon1.MonHit(i / Diablo.FrameSkip) = RedToBlack(Mon1.MonHit(i / Diablo.FrameSkip), False)
            Next
            If Mon1.MonHit.Count <> (Mon1.MHitFrames - 1) / Diablo.FrameSkip Then
                i = Mon1.MHitFrames - 1
                Mon1.MonHit.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If Mon1.MonName = "Corpse Captain" Then Mon1.MonHit(Mon1.MonHit.Count - 1) = RedToWhite(Mon1.MonHit(Mon1.MonHit.Count - 1))
                If GameVars.LevelNo = 8 Then Mon1.MonHit(Mon1.MonHit.Count - 1) = RedToYellow(Mon1.MonHit(Mon1.MonHit.Count - 1))
                If Mon1.MonName = "Snow Witch" Then Mon1.MonHit(Mon1.MonHit.Count - 1) = GoatRedToBlue(Mon1.MonHit(Mon1.MonHit.Count - 1))
                If Mon1.MonName = "Horror Captain" Then Mon1.MonHit(Mon1.MonHit.Count - 1) = RedToBlack(Mon1.MonHit(Mon1.MonHit.Count - 1), False)
            End If
        End If
        Call bm.Dispose()
        bm = Nothing
        ' Level 30 stops after the first monster. Mon2's lists stay empty, and no missile or
        ' unique-monster frames are loaded or rebuilt.
        If GameVars.LevelNo = 30 Then Exit Sub
        ' From here the same stages repeat for Mon2 from its own folder. Mon2's recolors are
        ' chosen by level and by the Leoric folder only, and Mon1's name-based checks do not
        ' apply.
        sPath = "Monsters\" & Mon2.MonFolder & "\"
        GC.Collect()
        GC.WaitForPendingFinalizers()
        bm = DiabGetImage(sPath & "W.png")
        ' Mage walk frames are all kept regardless of FrameSkip, and they are never recolored.
        If Mon2.MonFolder = "Mage" Then
            ' The Mage walk is read from W.png alone, whatever its frame count, and every frame is
            ' added. A 16-frame walk gives 16 entries even at FrameSkip 2, so each position equals
            ' its frame number.
            PerFr = bm.Width / Mon2.MWalkFrames / Diablo.ResType
            For i = 0 To Mon2.MWalkFrames - 1
                Mon2.MonWalk.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            Next
        ElseIf Mon2.MWalkFrames <= 104 Then
            PerFr = bm.Width / Mon2.MWalkFrames / Diablo.ResType
            For i = 0 To Mon2.MWalkFrames - 1 Step Diablo.FrameSkip
                Mon2.MonWalk.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                ' Mon2 recolors depend on the level alone, except for Leoric, whose RedToWhite
                ' runs after any level recolor.
                If GameVars.LevelNo = 4 Then Mon2.MonWalk(i / Diablo.FrameSkip) = RedToBlue(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 5 Then Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToWhite(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 7 Then Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToOrange(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 8 Then Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(Mon2.MonWalk(i / Diablo.FrameSkip))
                ' Levels 4, 5, 7, 8 and 12 each have one recolor, and only one can match the
                ' current level, so a frame gets at most one level recolor plus the Leoric step.
                ' Example: a Leoric walk frame on level 4 goes through RedToBlue and then
                ' RedToWhite.
                If GameVars.LevelNo = 12 Then Mon2.MonWalk(i / Diablo.FrameSkip) = BlueToOrange(Mon2.MonWalk(i / Diablo.FrameSkip))
                If Mon2.MonFolder = "Leoric" Then Mon2.MonWalk(i / Diablo.FrameSkip) = RedToWhite(Mon2.MonWalk(i / Diablo.FrameSkip))
            Next
        Else
            ' This is the same 104-frame split as Mon1's walk, with W.png's PerFr reused for
            ' W2.png.
            PerFr = bm.Width / 104 / Diablo.ResType
            For i = 0 To 103 Step Diablo.FrameSkip
                Mon2.MonWalk.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If GameVars.LevelNo = 4 Then Mon2.MonWalk(i / Diablo.FrameSkip) = RedToBlue(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 5 Then Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToWhite(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 7 Then Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToOrange(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 8 Then Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 12 Then Mon2.MonWalk(i / Diablo.FrameSkip) = BlueToOrange(Mon2.MonWalk(i / Diablo.FrameSkip))
                If Mon2.MonFolder = "Leoric" Then Mon2.MonWalk(i / Diablo.FrameSkip) = RedToWhite(Mon2.MonWalk(i / Diablo.FrameSkip))
            Next
            Call bm.Dispose()
            bm = Nothing
            bm = DiabGetImage(sPath & "W2.png")
            For i = 104 To Mon2.MWalkFrames - 1 Step Diablo.FrameSkip
                ' x restarts at 0 on W2.png while i keeps counting, so i / FrameSkip continues the
                ' positions from the first sheet. With FrameSkip 2, frame 106 becomes entry 53.
                Mon2.MonWalk.Add(GetPicSection(bm, (i - 104) * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If GameVars.LevelNo = 4 Then Mon2.MonWalk(i / Diablo.FrameSkip) = RedToBlue(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 5 Then Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToWhite(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 7 Then Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToOrange(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 8 Then Mon2.MonWalk(i / Diablo.FrameSkip) = GoatRedToBlue(Mon2.MonWalk(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 12 Then Mon2.MonWalk(i / Diablo.FrameSkip) = BlueToOrange(Mon2.MonWalk(i / Diablo.FrameSkip))
                If Mon2.MonFolder = "Leoric" Then Mon2.MonWalk(i / Diablo.FrameSkip) = RedToWhite(Mon2.MonWalk(i / Diablo.FrameSkip))
            Next
        End If
        ' This is the same trailing-frame rule, written as Count * FrameSkip against MWalkFrames -
        ' 1. For 16 frames at FrameSkip 2, 8 * 2 = 16 is not 15, so frame 15 is appended.
        If (Mon2.MonWalk.Count * Diablo.FrameSkip) <> (Mon2.MWalkFrames - 1) Then
            i = Mon2.MWalkFrames - 1
            ' Mage never opens W2.png, so its trailing frame stays relative to W.png even above
            ' 104 frames. Other folders above 104 are offset, because bm then holds W2.png.
            If Mon2.MonFolder <> "Mage" And Mon2.MWalkFrames > 104 Then i -= 104
            ' For a Mage this appended frame is the only walk frame that passes through the level
            ' recolors below.
            Mon2.MonWalk.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            If GameVars.LevelNo = 4 Then Mon2.MonWalk(Mon2.MonWalk.Count - 1) = RedToBlue(Mon2.MonWalk(Mon2.MonWalk.Count - 1))
            If GameVars.LevelNo = 5 Then Mon2.MonWalk(Mon2.MonWalk.Count - 1) = GoatRedToWhite(Mon2.MonWalk(Mon2.MonWalk.Count - 1))
            If GameVars.LevelNo = 7 Then Mon2.MonWalk(Mon2.MonWalk.Count - 1) = GoatRedToOrange(Mon2.MonWalk(Mon2.MonWalk.Count - 1))
            If GameVars.LevelNo = 8 Then Mon2.MonWalk(Mon2.MonWalk.Count - 1) = GoatRedToBlue(Mon2.MonWalk(Mon2.MonWalk.Count - 1))
            If GameVars.LevelNo = 12 Then Mon2.MonWalk(Mon2.MonWalk.Count - 1) = BlueToOrange(Mon2.MonWalk(Mon2.MonWalk.Count - 1))
            If Mon2.MonFolder = "Leoric" Then Mon2.MonWalk(Mon2.MonWalk.Count - 1) = RedToWhite(Mon2.MonWalk(Mon2.MonWalk.Count - 1))
        End If
        Call bm.Dispose()
        bm = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(23)
        bm = DiabGetImage(sPath & "A.png")
        ' LHalf is assigned only in the Black Knight and Leoric branch and read only in the
        ' matching branch of the trailing step below, so no other folder depends on its value.
        Dim LHalf As Byte
        ' Black Knight and Leoric attacks are always split in half across A.png and A2.png. Only
        ' Leoric is recolored here; the per-level recolors are not applied to either of them.
        If Mon2.MonFolder = "Black Knight" Or Mon2.MonFolder = "Leoric" Then
            ' This uses the same rounding as hf: 15 attack frames give 7.5, rounded to LHalf 8, so
            ' A.png holds 8 frames and A2.png 7.
            LHalf = Mon2.MAttFrames / 2
            ' A2.png is cut with this width too, so both halves must share one frame width.
            PerFr = bm.Width / LHalf / Diablo.ResType
            For i = 0 To LHalf - 1 Step Diablo.FrameSkip
                Mon2.MonAttack.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If Mon2.MonFolder = "Leoric" Then Mon2.MonAttack(i / Diablo.FrameSkip) = RedToWhite(Mon2.MonAttack(i / Diablo.FrameSkip))
            Next
            Call bm.Dispose()
            bm = Nothing
            bm = DiabGetImage(sPath & "A2.png")
            ' i continues from LHalf, so list positions keep counting while x on A2.png is (i -
            ' LHalf) cut widths. With LHalf 8 and FrameSkip 2, A.png gives entries 0 to 3, and
            ' frame 10 is cut 2 widths into A2.png and stored at entry 5.
            For i = LHalf To Mon2.MAttFrames - 1 Step Diablo.FrameSkip
                Mon2.MonAttack.Add(GetPicSection(bm, (i - LHalf) * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                ' Black Knight frames pass through both loops with no recolor at all, and Leoric
                ' frames get RedToWhite only.
                If Mon2.MonFolder = "Leoric" Then Mon2.MonAttack(i / Diablo.FrameSkip) = RedToWhite(Mon2.MonAttack(i / Diablo.FrameSkip))
            Next
        ElseIf Mon2.MAttFrames <= 104 Then
            ' Leoric always takes the split branch above, so these loops need no RedToWhite step.
            PerFr = bm.Width / Mon2.MAttFrames / Diablo.ResType
            ' With at most 104 frames, the whole attack comes from A.png, thinned by FrameSkip and
            ' recolored by level only.
            For i = 0 To Mon2.MAttFrames - 1 Step Diablo.FrameSkip
                Mon2.MonAttack.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If GameVars.LevelNo = 4 Then Mon2.MonAttack(i / Diablo.FrameSkip) = RedToBlue(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 5 Then Mon2.MonAttack(i / Diablo.FrameSkip) = GoatRedToWhite(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 7 Then Mon2.MonAttack(i / Diablo.FrameSkip) = GoatRedToOrange(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 8 Then Mon2.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 12 Then Mon2.MonAttack(i / Diablo.FrameSkip) = BlueToOrange(Mon2.MonAttack(i / Diablo.FrameSkip))
            Next
        Else
            ' Above 104 frames, Mon2's attack splits at 104 as Mon1's does, with A.png's width
            ' over 104 reused for A2.png.
            PerFr = bm.Width / 104 / Diablo.ResType
            For i = 0 To 103 Step Diablo.FrameSkip
                Mon2.MonAttack.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If GameVars.LevelNo = 4 Then Mon2.MonAttack(i / Diablo.FrameSkip) = RedToBlue(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 5 Then Mon2.MonAttack(i / Diablo.FrameSkip) = GoatRedToWhite(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 7 Then Mon2.MonAttack(i / Diablo.FrameSkip) = GoatRedToOrange(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 8 Then Mon2.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 12 Then Mon2.MonAttack(i / Diablo.FrameSkip) = BlueToOrange(Mon2.MonAttack(i / Diablo.FrameSkip))
            Next
            Call bm.Dispose()
            bm = Nothing
            bm = DiabGetImage(sPath & "A2.png")
            For i = 104 To Mon2.MAttFrames - 1 Step Diablo.FrameSkip
                Mon2.MonAttack.Add(GetPicSection(bm, (i - 104) * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
                If GameVars.LevelNo = 4 Then Mon2.MonAttack(i / Diablo.FrameSkip) = RedToBlue(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 5 Then Mon2.MonAttack(i / Diablo.FrameSkip) = GoatRedToWhite(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 7 Then Mon2.MonAttack(i / Diablo.FrameSkip) = GoatRedToOrange(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 8 Then Mon2.MonAttack(i / Diablo.FrameSkip) = GoatRedToBlue(Mon2.MonAttack(i / Diablo.FrameSkip))
                If GameVars.LevelNo = 12 Then Mon2.MonAttack(i / Diablo.FrameSkip) = BlueToOrange(Mon2.MonAttack(i / Diablo.FrameSkip))
            Next
        End If
        If Mon2.MonAttack.Count <> (Mon2.MAttFrames - 1) / Diablo.FrameSkip Then
            ' i starts as the last frame's index in the whole attack and is then offset to the
            ' sheet that bm holds.
            i = Mon2.MAttFrames - 1
            ' After a split attack bm holds A2.png, so i is taken relative to that sheet.
            If Mon2.MonFolder = "Black Knight" Or Mon2.MonFolder = "Leoric" Then
                ' Example: a Leoric with 15 attack frames and LHalf 8 cuts frame 14 at 6 cut
                ' widths into A2.png.
                i -= LHalf
            ElseIf Mon2.MAttFrames > 104 Then
                i -= 104
            End If
            Mon2.MonAttack.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            ' The appended frame goes through the level recolors whatever the folder. On those
            ' levels a Black Knight or Leoric attack gets them on this frame alone, and Leoric's
            ' RedToWhite is not applied here.
            If GameVars.LevelNo = 4 Then Mon2.MonAttack(Mon2.MonAttack.Count - 1) = RedToBlue(Mon2.MonAttack(Mon2.MonAttack.Count - 1))
            If GameVars.LevelNo = 5 Then Mon2.MonAttack(Mon2.MonAttack.Count - 1) = GoatRedToWhite(Mon2.MonAttack(Mon2.MonAttack.Count - 1))
            If GameVars.LevelNo = 7 Then Mon2.MonAttack(Mon2.MonAttack.Count - 1) = GoatRedToOrange(Mon2.MonAttack(Mon2.MonAttack.Count - 1))
            If GameVars.LevelNo = 8 Then Mon2.MonAttack(Mon2.MonAttack.Count - 1) = GoatRedToBlue(Mon2.MonAttack(Mon2.MonAttack.Count - 1))
            If GameVars.LevelNo = 12 Then Mon2.MonAttack(Mon2.MonAttack.Count - 1) = BlueToOrange(Mon2.MonAttack(Mon2.MonAttack.Count - 1))
        End If
        Call bm.Dispose()
        bm = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        Diablo.ShowProgBar(26)
        ' Mon2's death and hit sheets are single sheets, like Mon1's death sheet. They use the
        ' same level and Leoric recolors as Mon2's walk.
        bm = DiabGetImage(sPath & "D.png")
        PerFr = bm.Width / Mon2.MDeathFrames / Diablo.ResType
        For i = 0 To Mon2.MDeathFrames - 1 Step Diablo.FrameSkip
            Mon2.MonDeath.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            If GameVars.LevelNo = 4 Then Mon2.MonDeath(i / Diablo.FrameSkip) = RedToBlue(Mon2.MonDeath(i / Diablo.FrameSkip))
            If GameVars.LevelNo = 5 Then Mon2.MonDeath(i / Diablo.FrameSkip) = GoatRedToWhite(Mon2.MonDeath(i / Diablo.FrameSkip))
            If GameVars.LevelNo = 7 Then Mon2.MonDeath(i / Diablo.FrameSkip) = GoatRedToOrange(Mon2.MonDeath(i / Diablo.FrameSkip))
            If GameVars.LevelNo = 8 Then Mon2.MonDeath(i / Diablo.FrameSkip) = GoatRedToBlue(Mon2.MonDeath(i / Diablo.FrameSkip))
            If GameVars.LevelNo = 12 Then Mon2.MonDeath(i / Diablo.FrameSkip) = BlueToOrange(Mon2.MonDeath(i / Diablo.FrameSkip))
            If Mon2.MonFolder = "Leoric" Then Mon2.MonDeath(i / Diablo.FrameSkip) = RedToWhite(Mon2.MonDeath(i / Diablo.FrameSkip))
        Next
        If Mon2.MonDeath.Count <> (Mon2.MDeathFrames - 1) / Diablo.FrameSkip Then
            i = Mon2.MDeathFrames - 1
            Mon2.MonDeath.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            If GameVars.LevelNo = 4 Then Mon2.MonDeath(Mon2.MonDeath.Count - 1) = RedToBlue(Mon2.MonDeath(Mon2.MonDeath.Count - 1))
            If GameVars.LevelNo = 5 Then Mon2.MonDeath(Mon2.MonDeath.Count - 1) = GoatRedToWhite(Mon2.MonDeath(Mon2.MonDeath.Count - 1))
            If GameVars.LevelNo = 7 Then Mon2.MonDeath(Mon2.MonDeath.Count - 1) = GoatRedToOrange(Mon2.MonDeath(Mon2.MonDeath.Count - 1))
            If GameVars.LevelNo = 8 Then Mon2.MonDeath(Mon2.MonDeath.Count - 1) = GoatRedToBlue(Mon2.MonDeath(Mon2.MonDeath.Count - 1))
            If GameVars.LevelNo = 12 Then Mon2.MonDeath(Mon2.MonDeath.Count - 1) = BlueToOrange(Mon2.MonDeath(Mon2.MonDeath.Count - 1))
            If Mon2.MonFolder = "Leoric" Then Mon2.MonDeath(Mon2.MonDeath.Count - 1) = RedToWhite(Mon2.MonDeath(Mon2.MonDeath.Count - 1))
        End If
        Call bm.Dispose()
        bm = Nothing
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' Mon2's hit frames have no level 11 or 12 case. H.png is always divided by MHitFrames and
        ' thinned by FrameSkip, with the same trailing step as the death frames.
        bm = DiabGetImage(sPath & "H.png")
        PerFr = bm.Width / Mon2.MHitFrames / Diablo.ResType
        For i = 0 To Mon2.MHitFrames - 1 Step Diablo.FrameSkip
            Mon2.MonHit.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            If GameVars.LevelNo = 4 Then Mon2.MonHit(i / Diablo.FrameSkip) = RedToBlue(Mon2.MonHit(i / Diablo.FrameSkip))
            If GameVars.LevelNo = 5 Then Mon2.MonHit(i / Diablo.FrameSkip) = GoatRedToWhite(Mon2.MonHit(i / Diablo.FrameSkip))
            If GameVars.LevelNo = 7 Then Mon2.MonHit(i / Diablo.FrameSkip) = GoatRedToOrange(Mon2.MonHit(i / Diablo.FrameSkip))
            If GameVars.LevelNo = 8 Then Mon2.MonHit(i / Diablo.FrameSkip) = GoatRedToBlue(Mon2.MonHit(i / Diablo.FrameSkip))
            If GameVars.LevelNo = 12 Then Mon2.MonHit(i / Diablo.FrameSkip) = BlueToOrange(Mon2.MonHit(i / Diablo.FrameSkip))
            If Mon2.MonFolder = "Leoric" Then Mon2.MonHit(i / Diablo.FrameSkip) = RedToWhite(Mon2.MonHit(i / Diablo.FrameSkip))
        Next
        If Mon2.MonHit.Count <> (Mon2.MHitFrames - 1) / Diablo.FrameSkip Then
            i = Mon2.MHitFrames - 1
            Mon2.MonHit.Add(GetPicSection(bm, i * PerFr * Diablo.ResType, 0, PerFr * Diablo.ResType, bm.Height))
            If GameVars.LevelNo = 4 Then Mon2.MonHit(Mon2.MonHit.Count - 1) = RedToBlue(Mon2.MonHit(Mon2.MonHit.Count - 1))
            If GameVars.LevelNo = 5 Then Mon2.MonHit(Mon2.MonHit.Count - 1) = GoatRedToWhite(Mon2.MonHit(Mon2.MonHit.Count - 1))
            If GameVars.LevelNo = 7 Then Mon2.MonHit(Mon2.MonHit.Count - 1) = GoatRedToOrange(Mon2.MonHit(Mon2.MonHit.Count - 1))
            If GameVars.LevelNo = 8 Then Mon2.MonHit(Mon2.MonHit.Count - 1) = GoatRedToBlue(Mon2.MonHit(Mon2.MonHit.Count - 1))
            If GameVars.LevelNo = 12 Then Mon2.MonHit(Mon2.MonHit.Count - 1) = BlueToOrange(Mon2.MonHit(Mon2.MonHit.Count - 1))
            If Mon2.MonFolder = "Leoric" Then Mon2.MonHit(Mon2.MonHit.Count - 1) = RedToWhite(Mon2.MonHit(Mon2.MonHit.Count - 1))
        End If
        Call bm.Dispose()
        bm = Nothing
        ' This final collection runs after the Mon2 hit sheet is disposed and before the missile
        ' frames are read. bm stays Nothing from here on.
        GC.Collect()
        GC.WaitForPendingFinalizers()
        ' Types 3 and 4 both fill MonRangedPics, so type 3 wins when the two monsters differ. If
        ' neither monster is type 3 or 4, MonRangedPics keeps whatever it already held.
        If Mon1.RangedType = 3 Or Mon2.RangedType = 3 Then
            ' The list object is kept and emptied when it exists, so any earlier reference to it
            ' sees the new frames. Otherwise it is created here.
            If Not Ranged.MonRangedPics Is Nothing Then
                Ranged.MonRangedPics.Clear()
            Else
                Ranged.MonRangedPics = New System.Collections.Generic.List(Of Image)
            End If
            ' Each missile has sixteen frames named with a three-digit index: i below 10 gives 000
            ' to 009, and the rest give 010 to 015.
            For i = 0 To 15
                If i < 10 Then
                    ' Each missile frame is a whole file rather than a section of a sheet, so no
                    ' PerFr, FrameSkip or recolor applies. All sixteen are kept, in file order.
                    Ranged.MonRangedPics.Add(DiabGetImage("Missiles\Acid\Acid00" & i & ".png"))
                Else
                    Ranged.MonRangedPics.Add(DiabGetImage("Missiles\Acid\Acid0" & i & ".png"))
                End If
            Next
        ElseIf Mon1.RangedType = 4 Or Mon2.RangedType = 4 Then
            If Not Ranged.MonRangedPics Is Nothing Then
                Ranged.MonRangedPics.Clear()
            Else
                Ranged.MonRangedPics = New System.Collections.Generic.List(Of Image)
            End If
            ' This is the same sixteen-file pattern from the BStar folder, Blood000 to Blood015.
            ' The branch is reached only when neither monster has RangedType 3.
            For i = 0 To 15
                If i < 10 Then
                    Ranged.MonRangedPics.Add(DiabGetImage("Missiles\BStar\Blood00" & i & ".png"))
                Else
                    Ranged.MonRangedPics.Add(DiabGetImage("Missiles\BStar\Blood0" & i & ".png"))
                End If
            Next
        End If
        ' Fireball frames go to a separate list, so a type-5 monster can share the level with a
        ' type-3 or type-4 one.
        If Mon1.RangedType = 5 Or Mon2.RangedType = 5 Then
            ' MonRangedPics2 is kept and emptied, or created, the same way as MonRangedPics.
            If Not Ranged.MonRangedPics2 Is Nothing Then
                Ranged.MonRangedPics2.Clear()
            Else
                Ranged.MonRangedPics2 = New System.Collections.Generic.List(Of Image)
            End If
            ' Fire000 to Fire015 are loaded in order, with the same naming as the other missiles.
            For i = 0 To 15
                If i < 10 Then
                    Ranged.MonRangedPics2.Add(DiabGetImage("Missiles\Fireball\Fire00" & i & ".png"))
                Else
                    Ranged.MonRangedPics2.Add(DiabGetImage("Missiles\Fireball\Fire0" & i & ".png"))
                End If
            Next
        Else
            ' Unlike MonRangedPics, this list is emptied when no monster on the level uses type 5.
            If Not Ranged.MonRangedPics2 Is Nothing Then Ranged.MonRangedPics2.Clear()
        End If
        ' MonUType 3 builds the unique monster from Mon1's frames, and type 4 builds it from
        ' Mon2's. With UniqueCells set, each frame is cloned before it is recolored, so the
        ' recolor works on a separate image object from Mon1's frame.
        If MonUType = 3 Then
            ' Clones are taken from Mon1's finished lists, so the unique recolor stacks on any
            ' recolor Mon1 already received: on level 8 a Mon1 walk frame has been through
            ' RedToYellow, and its clone then gets RedToBlue. On levels 1 to 15 each MonU list
            ' gets one entry per Mon1 entry, in the same order, so frame positions match Mon1's.
            If Diablo.UniqueCells Then
                ' Only levels 1 to 15 have a recolor here. On any other level nothing is added,
                ' and the unique monster's lists stay empty.
                For i = 0 To Mon1.MonWalk.Count - 1
                    ' The level table is the same in all four loops of this branch: RedToBlue on
                    ' 1, 8, 9, 11 and 13, RedToGreen on 6, 7 and 10, RedToBlack on 5 and 15,
                    ' BlueToOrange on 2, RedToYellow on 3, WhiteToGray on 4, BlackToGray on 12 and
                    ' BlueToGreen on 14. A change to one level must be made in all four loops for
                    ' the animations to stay alike.
                    If GameVars.LevelNo = 1 Then
                        MonU.MonWalk.Add(RedToBlue(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 2 Then
                        MonU.MonWalk.Add(BlueToOrange(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 3 Then
                        MonU.MonWalk.Add(RedToYellow(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 4 Then
                        MonU.MonWalk.Add(WhiteToGray(Mon1.MonWalk(i).Clone, False))
                    ElseIf GameVars.LevelNo = 5 Then
                        MonU.MonWalk.Add(RedToBlack(Mon1.MonWalk(i).Clone, False))
                    ElseIf GameVars.LevelNo = 6 Then
                        MonU.MonWalk.Add(RedToGreen(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 7 Then
                        MonU.MonWalk.Add(RedToGreen(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 8 Then
                        MonU.MonWalk.Add(RedToBlue(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 9 Then
                        MonU.MonWalk.Add(RedToBlue(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 10 Then
                        MonU.MonWalk.Add(RedToGreen(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 11 Then
                        MonU.MonWalk.Add(RedToBlue(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 12 Then
                        MonU.MonWalk.Add(BlackToGray(Mon1.MonWalk(i).Clone, False))
                    ElseIf GameVars.LevelNo = 13 Then
                        MonU.MonWalk.Add(RedToBlue(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 14 Then
                        MonU.MonWalk.Add(BlueToGreen(Mon1.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 15 Then
                        MonU.MonWalk.Add(RedToBlack(Mon1.MonWalk(i).Clone, False))
                    End If
                Next
                ' Attack frames follow walk frames. Each loop reads only its own Mon1 list, so the
                ' loops do not depend on each other's order.
                For i = 0 To Mon1.MonAttack.Count - 1
                    If GameVars.LevelNo = 1 Then
                        MonU.MonAttack.Add(RedToBlue(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 2 Then
                        MonU.MonAttack.Add(BlueToOrange(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 3 Then
                        MonU.MonAttack.Add(RedToYellow(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 4 Then
                        MonU.MonAttack.Add(WhiteToGray(Mon1.MonAttack(i).Clone, False))
                    ElseIf GameVars.LevelNo = 5 Then
                        MonU.MonAttack.Add(RedToBlack(Mon1.MonAttack(i).Clone, False))
                    ElseIf GameVars.LevelNo = 6 Then
                        MonU.MonAttack.Add(RedToGreen(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 7 Then
                        MonU.MonAttack.Add(RedToGreen(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 8 Then
                        MonU.MonAttack.Add(RedToBlue(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 9 Then
                        MonU.MonAttack.Add(RedToBlue(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 10 Then
                        MonU.MonAttack.Add(RedToGreen(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 11 Then
                        MonU.MonAttack.Add(RedToBlue(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 12 Then
                        MonU.MonAttack.Add(BlackToGray(Mon1.MonAttack(i).Clone, False))
                    ElseIf GameVars.LevelNo = 13 Then
                        MonU.MonAttack.Add(RedToBlue(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 14 Then
                        MonU.MonAttack.Add(BlueToGreen(Mon1.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 15 Then
                        MonU.MonAttack.Add(RedToBlack(Mon1.MonAttack(i).Clone, False))
                    End If
                Next
                ' Hit frames are copied next, using the same level table.
                For i = 0 To Mon1.MonHit.Count - 1
                    If GameVars.LevelNo = 1 Then
                        MonU.MonHit.Add(RedToBlue(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 2 Then
                        MonU.MonHit.Add(BlueToOrange(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 3 Then
                        MonU.MonHit.Add(RedToYellow(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 4 Then
                        MonU.MonHit.Add(WhiteToGray(Mon1.MonHit(i).Clone, False))
                    ElseIf GameVars.LevelNo = 5 Then
                        MonU.MonHit.Add(RedToBlack(Mon1.MonHit(i).Clone, False))
                    ElseIf GameVars.LevelNo = 6 Then
                        MonU.MonHit.Add(RedToGreen(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 7 Then
                        MonU.MonHit.Add(RedToGreen(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 8 Then
                        MonU.MonHit.Add(RedToBlue(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 9 Then
                        MonU.MonHit.Add(RedToBlue(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 10 Then
                        MonU.MonHit.Add(RedToGreen(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 11 Then
                        MonU.MonHit.Add(RedToBlue(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 12 Then
                        MonU.MonHit.Add(BlackToGray(Mon1.MonHit(i).Clone, False))
                    ElseIf GameVars.LevelNo = 13 Then
                        MonU.MonHit.Add(RedToBlue(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 14 Then
                        MonU.MonHit.Add(BlueToGreen(Mon1.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 15 Then
                        MonU.MonHit.Add(RedToBlack(Mon1.MonHit(i).Clone, False))
                    End If
                Next
                ' Death frames are copied last here, though Mon1 loaded them before its hit
                ' frames. That order has no effect, since each MonU list is filled only from the
                ' matching Mon1 list.
                For i = 0 To Mon1.MonDeath.Count - 1
                    If GameVars.LevelNo = 1 Then
                        MonU.MonDeath.Add(RedToBlue(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 2 Then
                        MonU.MonDeath.Add(BlueToOrange(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 3 Then
                        MonU.MonDeath.Add(RedToYellow(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 4 Then
                        MonU.MonDeath.Add(WhiteToGray(Mon1.MonDeath(i).Clone, False))
                    ElseIf GameVars.LevelNo = 5 Then
                        MonU.MonDeath.Add(RedToBlack(Mon1.MonDeath(i).Clone, False))
                    ElseIf GameVars.LevelNo = 6 Then
                        MonU.MonDeath.Add(RedToGreen(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 7 Then
                        MonU.MonDeath.Add(RedToGreen(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 8 Then
                        MonU.MonDeath.Add(RedToBlue(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 9 Then
                        MonU.MonDeath.Add(RedToBlue(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 10 Then
                        MonU.MonDeath.Add(RedToGreen(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 11 Then
                        MonU.MonDeath.Add(RedToBlue(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 12 Then
                        MonU.MonDeath.Add(BlackToGray(Mon1.MonDeath(i).Clone, False))
                    ElseIf GameVars.LevelNo = 13 Then
                        MonU.MonDeath.Add(RedToBlue(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 14 Then
                        MonU.MonDeath.Add(BlueToGreen(Mon1.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 15 Then
                        MonU.MonDeath.Add(RedToBlack(Mon1.MonDeath(i).Clone, False))
                    End If
                Next
            Else
                ' Without UniqueCells the unique monster uses Mon1's list objects rather than
                ' copies. MonU and Mon1 then hold the same four lists, so a Clear on either
                ' empties both.
                MonU.MonWalk = Mon1.MonWalk
                MonU.MonAttack = Mon1.MonAttack
                MonU.MonHit = Mon1.MonHit
                MonU.MonDeath = Mon1.MonDeath
            End If
        ElseIf MonUType = 4 Then
            ' The Mon2 case mirrors the Mon1 one with its own level table. It clones from Mon2's
            ' lists as left by the level and Leoric recolors above, so those recolors carry over:
            ' a Mon2 death frame on level 4 gets RedToBlue above, and its clone then gets
            ' BlueToBlack with False.
            If Diablo.UniqueCells Then
                ' Mon2-based uniques are recolored on levels 1 to 14 only. Any other level leaves
                ' MonU's lists empty.
                For i = 0 To Mon2.MonWalk.Count - 1
                    ' Levels 1 and 2 share RedToBlue. Levels 4 and 8 both use BlueToBlack, with
                    ' False on 4 and True on 8. Level 5 uses WhiteToGray with True, and levels 13
                    ' and 14 share BlackToGray with False.
                    If GameVars.LevelNo = 1 Or GameVars.LevelNo = 2 Then
                        MonU.MonWalk.Add(RedToBlue(Mon2.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 3 Then
                        MonU.MonWalk.Add(RedToYellow(Mon2.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 4 Then
                        MonU.MonWalk.Add(BlueToBlack(Mon2.MonWalk(i).Clone, False))
                    ElseIf GameVars.LevelNo = 5 Then
                        MonU.MonWalk.Add(WhiteToGray(Mon2.MonWalk(i).Clone, True))
                    ElseIf GameVars.LevelNo = 6 Then
                        MonU.MonWalk.Add(RedToBlue(Mon2.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 7 Then
                        MonU.MonWalk.Add(RedToGreen(Mon2.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 8 Then
                        MonU.MonWalk.Add(BlueToBlack(Mon2.MonWalk(i).Clone, True))
                    ElseIf GameVars.LevelNo = 9 Then
                        MonU.MonWalk.Add(RedToGreen(Mon2.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 10 Then
                        MonU.MonWalk.Add(GreenToBlue(Mon2.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 11 Then
                        MonU.MonWalk.Add(GreenToRed(Mon2.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 12 Then
                        MonU.MonWalk.Add(RedToGreen(Mon2.MonWalk(i).Clone))
                    ElseIf GameVars.LevelNo = 13 Then
                        MonU.MonWalk.Add(BlackToGray(Mon2.MonWalk(i).Clone, False))
                    ElseIf GameVars.LevelNo = 14 Then
                        MonU.MonWalk.Add(BlackToGray(Mon2.MonWalk(i).Clone, False))
                    End If
                Next
                ' The attack table matches the walk table level for level.
                For i = 0 To Mon2.MonAttack.Count - 1
                    If GameVars.LevelNo = 1 Or GameVars.LevelNo = 2 Then
                        MonU.MonAttack.Add(RedToBlue(Mon2.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 3 Then
                        MonU.MonAttack.Add(RedToYellow(Mon2.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 4 Then
                        MonU.MonAttack.Add(BlueToBlack(Mon2.MonAttack(i).Clone, False))
                    ElseIf GameVars.LevelNo = 5 Then
                        MonU.MonAttack.Add(WhiteToGray(Mon2.MonAttack(i).Clone, True))
                    ElseIf GameVars.LevelNo = 6 Then
                        MonU.MonAttack.Add(RedToBlue(Mon2.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 7 Then
                        MonU.MonAttack.Add(RedToGreen(Mon2.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 8 Then
                        MonU.MonAttack.Add(BlueToBlack(Mon2.MonAttack(i).Clone, True))
                    ElseIf GameVars.LevelNo = 9 Then
                        MonU.MonAttack.Add(RedToGreen(Mon2.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 10 Then
                        MonU.MonAttack.Add(GreenToBlue(Mon2.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 11 Then
                        MonU.MonAttack.Add(GreenToRed(Mon2.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 12 Then
                        MonU.MonAttack.Add(RedToGreen(Mon2.MonAttack(i).Clone))
                    ElseIf GameVars.LevelNo = 13 Then
                        MonU.MonAttack.Add(BlackToGray(Mon2.MonAttack(i).Clone, False))
                    ElseIf GameVars.LevelNo = 14 Then
                        MonU.MonAttack.Add(BlackToGray(Mon2.MonAttack(i).Clone, False))
                    End If
                Next
                ' The hit table matches the walk table except on level 9, where hit frames use
                ' BlueToBlack with False rather than RedToGreen.
                For i = 0 To Mon2.MonHit.Count - 1
                    If GameVars.LevelNo = 1 Or GameVars.LevelNo = 2 Then
                        MonU.MonHit.Add(RedToBlue(Mon2.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 3 Then
                        MonU.MonHit.Add(RedToYellow(Mon2.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 4 Then
                        MonU.MonHit.Add(BlueToBlack(Mon2.MonHit(i).Clone, False))
                    ElseIf GameVars.LevelNo = 5 Then
                        MonU.MonHit.Add(WhiteToGray(Mon2.MonHit(i).Clone, True))
                    ElseIf GameVars.LevelNo = 6 Then
                        MonU.MonHit.Add(RedToBlue(Mon2.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 7 Then
                        MonU.MonHit.Add(RedToGreen(Mon2.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 8 Then
                        MonU.MonHit.Add(BlueToBlack(Mon2.MonHit(i).Clone, True))
                    ElseIf GameVars.LevelNo = 9 Then
                        MonU.MonHit.Add(BlueToBlack(Mon2.MonHit(i).Clone, False))
                    ElseIf GameVars.LevelNo = 10 Then
                        MonU.MonHit.Add(GreenToBlue(Mon2.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 11 Then
                        MonU.MonHit.Add(GreenToRed(Mon2.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 12 Then
                        MonU.MonHit.Add(RedToGreen(Mon2.MonHit(i).Clone))
                    ElseIf GameVars.LevelNo = 13 Then
                        MonU.MonHit.Add(BlackToGray(Mon2.MonHit(i).Clone, False))
                    ElseIf GameVars.LevelNo = 14 Then
                        MonU.MonHit.Add(BlackToGray(Mon2.MonHit(i).Clone, False))
                    End If
                Next
                ' The death table matches the walk table, including RedToGreen on level 9.
                For i = 0 To Mon2.MonDeath.Count - 1
                    If GameVars.LevelNo = 1 Or GameVars.LevelNo = 2 Then
                        MonU.MonDeath.Add(RedToBlue(Mon2.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 3 Then
                        MonU.MonDeath.Add(RedToYellow(Mon2.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 4 Then
                        MonU.MonDeath.Add(BlueToBlack(Mon2.MonDeath(i).Clone, False))
                    ElseIf GameVars.LevelNo = 5 Then
                        MonU.MonDeath.Add(WhiteToGray(Mon2.MonDeath(i).Clone, True))
                    ElseIf GameVars.LevelNo = 6 Then
                        MonU.MonDeath.Add(RedToBlue(Mon2.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 7 Then
                        MonU.MonDeath.Add(RedToGreen(Mon2.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 8 Then
                        MonU.MonDeath.Add(BlueToBlack(Mon2.MonDeath(i).Clone, True))
                    ElseIf GameVars.LevelNo = 9 Then
                        MonU.MonDeath.Add(RedToGreen(Mon2.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 10 Then
                        MonU.MonDeath.Add(GreenToBlue(Mon2.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 11 Then
                        MonU.MonDeath.Add(GreenToRed(Mon2.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 12 Then
                        MonU.MonDeath.Add(RedToGreen(Mon2.MonDeath(i).Clone))
                    ElseIf GameVars.LevelNo = 13 Then
                        MonU.MonDeath.Add(BlackToGray(Mon2.MonDeath(i).Clone, False))
                    ElseIf GameVars.LevelNo = 14 Then
                        MonU.MonDeath.Add(BlackToGray(Mon2.MonDeath(i).Clone, False))
                    End If
                Next
            Else
                ' The same sharing as in the Mon1 case: after this, MonU and Mon2 hold the same
                ' list objects.
                MonU.MonWalk = Mon2.MonWalk
                MonU.MonAttack = Mon2.MonAttack
                MonU.MonHit = Mon2.MonHit
                ' Until the next call, anything that adds to or clears MonU's lists changes Mon2's
                ' as well.
                MonU.MonDeath = Mon2.MonDeath
            End If
        End If
    End Sub
End Module

End Namespace
