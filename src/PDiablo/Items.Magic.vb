' Turns a dropped item into a magic one and manages the records that hold item bonuses. GetItMagic
' decides whether an item becomes unique or gets a prefix, a suffix or both. It picks affix titles
' from the Prefix and Suffix tables by quality level and item class, then renames the item and
' scales its value by the affix multipliers. FindItPrefix and FindItSuffix turn a chosen title
' back into its table index for that lookup. DefaultMagicItem and TnDefaultMagicItem claim or
' reuse a slot in ItemAff or TnItemAff and zero every bonus in it, the first for an entry of
' ItemList and the second for a separate ItemVar.
Imports System.Math
Namespace PDiablo
Partial Public Module Items

    ''' <summary>
    ''' Rolls the magic outcome for ItemList(ItemNo) in place. iLvl sets which affix quality levels
    ''' qualify, AllowCursed lets affixes with a multiplier of zero or below be picked, and
    ''' UniqueMon raises the unique chance.
    ''' </summary>
    Public Sub GetItMagic(ByVal ItemNo As Short, ByVal iLvl As Byte, ByVal AllowCursed As Boolean, Optional ByVal UniqueMon As Boolean = False)
        Dim i As Short, Ut As Short, mMult As SByte
        Dim tArry() As String
        ' The module's one Random is kept across calls, so drops made in quick succession roll
        ' different numbers.
        Dim rand2 As Random = ItemRand
        ' Potions and items whose class is "O" or "C" never become magic, so they leave unchanged.
        If ItemList(ItemNo).ItType = "Healing Potion" Or ItemList(ItemNo).ItType = "Mana Potion" Or ItemList(ItemNo).ItType = "Potion of Healing" Or ItemList(ItemNo).ItType = "Potion of Mana" Or ItemList(ItemNo).ItType = "Potion of Full Healing" Or ItemList(ItemNo).ItType = "Potion of Full Mana" Or FindItType(ItemNo).ItemClass = "O" Or FindItType(ItemNo).ItemClass = "C" Then Exit Sub
        ' Ut is 1 to 1000, so a unique comes on 50 rolls in 1000 (5%) normally and on 160 in 1000
        ' (16%) for a unique monster.
        Ut = rand2.Next(1, 1001)
        If (Not UniqueMon And Ut <= 50) Or (UniqueMon And Ut <= 160) Then
            'Unique Item
            GetItUnique(ItemNo, iLvl, "")
        Else
            ' Affects is emptied before AddPrefixInfo and AddSuffixInfo run.
            ItemList(ItemNo).Affects = ""
            ' A second roll picks the affix kind: 1 to 208 gives a prefix only (20.8%), 209 to 833
            ' a suffix only (62.5%), and 834 to 1000 both (16.7%).
            Ut = rand2.Next(1, 1001)
            If Ut <= 208 Then
                'Prefix
                ReDim tArry(0)
                For i = 0 To Prefix.Length - 1
                    ' A prefix qualifies when its qLvl lies from half of iLvl up to iLvl and the
                    ' item's class letter appears in Occurance. With iLvl 9 that means qLvl 5 to
                    ' 9, because iLvl / 2 is 4.5 here.
                    If Prefix(i).qLvl >= iLvl / 2 And Prefix(i).qLvl <= iLvl And (Prefix(i).Occurance.IndexOf(FindItType(ItemNo).ItemClass)) > 0 And (AllowCursed Or Prefix(i).Multiplier > 0) Then
                        ' ReDim leaves one slot holding Nothing, which VB compares equal to "", so
                        ' this test means no title has been stored yet.
                        If tArry.Length = 1 And tArry(0) = "" Then
                            tArry(0) = Prefix(i).Title
                        Else
                            ' Grows the array by one slot; the new title then goes into that last
                            ' slot.
                            ReDim Preserve tArry(tArry.Length)
                            tArry(tArry.Length - 1) = Prefix(i).Title
                        End If
                    End If
                Next
                ' If no prefix met the half-level floor, the floor is dropped and any matching
                ' prefix with qLvl up to iLvl counts.
                If tArry.Length = 1 And tArry(0) = "" Then
                    For i = 0 To Prefix.Length - 1
                        If Prefix(i).qLvl <= iLvl And (Prefix(i).Occurance.IndexOf(FindItType(ItemNo).ItemClass)) > 0 And (AllowCursed Or Prefix(i).Multiplier > 0) Then
                            If tArry.Length = 1 And tArry(0) = "" Then
                                tArry(0) = Prefix(i).Title
                            Else
                                ReDim Preserve tArry(tArry.Length)
                                tArry(tArry.Length - 1) = Prefix(i).Title
                            End If
                        End If
                    Next
                End If
                ' If both passes found nothing, the array still holds its single empty slot, and
                ' that slot is what gets picked here.
                i = rand2.Next(0, tArry.Length)
                ItemList(ItemNo).ItName = tArry(i) & " " & ItemList(ItemNo).ItType
                AddPrefixInfo(ItemNo, tArry(i))
                ' FindItPrefix gives 0 when no title matches, so that case reads the first table
                ' entry's multiplier.
                mMult = Prefix(FindItPrefix(tArry(i))).Multiplier
                ' A positive multiplier scales the value, for example 200 * 3 = 600. A negative
                ' one divides the value by the multiplier.
                If mMult > 0 Then
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value * mMult
                ElseIf mMult < 0 Then
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value / mMult
                End If
            ElseIf Ut <= 833 Then
                'Suffix
                ReDim tArry(0)
                For i = 0 To Suffix.Length - 1
                    ' Applies the same level window and class test as the prefix pass, this time
                    ' against the Suffix table.
                    If Suffix(i).qLvl >= iLvl / 2 And Suffix(i).qLvl <= iLvl And (Suffix(i).Occurance.IndexOf(FindItType(ItemNo).ItemClass)) > 0 And (AllowCursed Or Suffix(i).Multiplier > 0) Then
                        If tArry.Length = 1 And tArry(0) = "" Then
                            tArry(0) = Suffix(i).Title
                        Else
                            ReDim Preserve tArry(tArry.Length)
                            tArry(tArry.Length - 1) = Suffix(i).Title
                        End If
                    End If
                Next
                ' As with prefixes, the suffix lower bound is dropped when the windowed pass finds
                ' nothing.
                If tArry.Length = 1 And tArry(0) = "" Then
                    For i = 0 To Suffix.Length - 1
                        If Suffix(i).qLvl <= iLvl And (Suffix(i).Occurance.IndexOf(FindItType(ItemNo).ItemClass)) > 0 And (AllowCursed Or Suffix(i).Multiplier > 0) Then
                            If tArry.Length = 1 And tArry(0) = "" Then
                                tArry(0) = Suffix(i).Title
                            Else
                                ReDim Preserve tArry(tArry.Length)
                                tArry(tArry.Length - 1) = Suffix(i).Title
                            End If
                        End If
                    Next
                End If
                i = rand2.Next(0, tArry.Length)
                ' A suffix-only name is the item type followed by " of " and the suffix title.
                ItemList(ItemNo).ItName = ItemList(ItemNo).ItType & " of " & tArry(i)
                AddSuffixInfo(ItemNo, tArry(i))
                mMult = Suffix(FindItSuffix(tArry(i))).Multiplier
                If mMult > 0 Then
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value * mMult
                ElseIf mMult < 0 Then
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value / mMult
                End If
            Else
                'Both
                ReDim tArry(0)
                For i = 0 To Prefix.Length - 1
                    ' Here the floor is CInt(iLvl / 2), which rounds. With iLvl 9 it becomes 4
                    ' rather than 4.5, so a qLvl 4 prefix also qualifies in this branch.
                    If Prefix(i).qLvl >= CInt(iLvl / 2) And Prefix(i).qLvl <= iLvl And (Prefix(i).Occurance.IndexOf(FindItType(ItemNo).ItemClass)) > 0 And (AllowCursed Or Prefix(i).Multiplier > 0) Then
                        If tArry.Length = 1 And tArry(0) = "" Then
                            tArry(0) = Prefix(i).Title
                        Else
                            ReDim Preserve tArry(tArry.Length)
                            tArry(tArry.Length - 1) = Prefix(i).Title
                        End If
                    End If
                Next
                If tArry.Length = 1 And tArry(0) = "" Then
                    For i = 0 To Prefix.Length - 1
                        If Prefix(i).qLvl <= iLvl And (Prefix(i).Occurance.IndexOf(FindItType(ItemNo).ItemClass)) > 0 And (AllowCursed Or Prefix(i).Multiplier > 0) Then
                            If tArry.Length = 1 And tArry(0) = "" Then
                                tArry(0) = Prefix(i).Title
                            Else
                                ReDim Preserve tArry(tArry.Length)
                                tArry(tArry.Length - 1) = Prefix(i).Title
                            End If
                        End If
                    Next
                End If
                i = rand2.Next(0, tArry.Length)
                ItemList(ItemNo).ItName = tArry(i) & " " & ItemList(ItemNo).ItType
                AddPrefixInfo(ItemNo, tArry(i))
                ' Only the prefix multiplier is kept here; the value is not changed until the
                ' suffix multiplier has been added.
                mMult = Prefix(FindItPrefix(tArry(i))).Multiplier
                ' Resets the candidate list so that the suffix pass starts empty.
                ReDim tArry(0)
                For i = 0 To Suffix.Length - 1
                    If Suffix(i).qLvl >= iLvl / 2 And Suffix(i).qLvl <= iLvl And (Suffix(i).Occurance.IndexOf(FindItType(ItemNo).ItemClass)) > 0 And (AllowCursed Or Suffix(i).Multiplier > 0) Then
                        If tArry.Length = 1 And tArry(0) = "" Then
                            tArry(0) = Suffix(i).Title
                        Else
                            ReDim Preserve tArry(tArry.Length)
                            tArry(tArry.Length - 1) = Suffix(i).Title
                        End If
                    End If
                Next
                If tArry.Length = 1 And tArry(0) = "" Then
                    For i = 0 To Suffix.Length - 1
                        If Suffix(i).qLvl <= iLvl And (Suffix(i).Occurance.IndexOf(FindItType(ItemNo).ItemClass)) > 0 And (AllowCursed Or Suffix(i).Multiplier > 0) Then
                            If tArry.Length = 1 And tArry(0) = "" Then
                                tArry(0) = Suffix(i).Title
                            Else
                                ReDim Preserve tArry(tArry.Length)
                                tArry(tArry.Length - 1) = Suffix(i).Title
                            End If
                        End If
                    Next
                End If
                i = rand2.Next(0, tArry.Length)
                ' The suffix is appended to the already prefixed name, for example a prefixed
                ' title, the type, " of " and then the suffix.
                ItemList(ItemNo).ItName = ItemList(ItemNo).ItName & " of " & tArry(i)
                AddSuffixInfo(ItemNo, tArry(i))
                ' The two multipliers are summed, not multiplied. With a prefix of 2 and a suffix
                ' of 3 the value is multiplied by 5. With -2 and 3 the sum is 1, so the value
                ' stays as it was.
                mMult = mMult + Suffix(FindItSuffix(tArry(i))).Multiplier
                If mMult > 0 Then
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value * mMult
                ElseIf mMult < 0 Then
                    ItemList(ItemNo).Value = ItemList(ItemNo).Value / mMult
                End If
            End If
            ' Whichever affixes were rolled, the value is kept at 1 or more.
            If ItemList(ItemNo).Value < 1 Then ItemList(ItemNo).Value = 1
        End If
    End Sub

    ''' <summary>
    ''' Searches from the start of the table and returns the index of the first prefix whose Title
    ''' equals PrefixName. If none matches, the function's default 0 is returned.
    ''' </summary>
    Public Function FindItPrefix(ByVal PrefixName As String) As Short
        Dim i As Short
        For i = 0 To Prefix.Length - 1
            If Prefix(i).Title = PrefixName Then
                FindItPrefix = i
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Works like FindItPrefix, but over the Suffix table.
    ''' </summary>
    Public Function FindItSuffix(ByVal SuffixName As String) As Short
        Dim i As Short
        For i = 0 To Suffix.Length - 1
            If Suffix(i).Title = SuffixName Then
                FindItSuffix = i
                Exit For
            End If
        Next
    End Function

    ''' <summary>
    ''' Gets a zeroed bonus record in ItemAff for ItemList(ItemNo) and returns its index. It does
    ''' not write that index to MagNo, so the caller must store it.
    ''' </summary>
    Public Function DefaultMagicItem(ByVal ItemNo As Short) As Short
        Dim ItemPos As Short
        ' A MagNo of 0 means the item has no record yet.
        If ItemList(ItemNo).MagNo = 0 Then
            If ItemAff.Length = 0 And ItemAff(0).ItemListLocation = 0 Then
                ItemPos = 0
            Else
                ' Taking the old length as the new index and then ReDim Preserve to that index
                ' adds exactly one slot at the end.
                ItemPos = ItemAff.Length
                ReDim Preserve ItemAff(ItemPos)
            End If
        Else
            ' An item that already has a record reuses its slot, and its value goes back to its
            ' base type's value before new affixes are applied.
            ItemPos = ItemList(ItemNo).MagNo
            ItemList(ItemNo).Value = FindItType(ItemNo).Value
        End If
        ' Links the slot back to its item, then clears every bonus so no earlier affix stays in
        ' effect.
        ItemAff(ItemPos).ItemListLocation = ItemNo
        ItemAff(ItemPos).IncMana = 0
        ItemAff(ItemPos).IncLife = 0
        ItemAff(ItemPos).IncStr = 0
        ItemAff(ItemPos).IncMag = 0
        ItemAff(ItemPos).IncDex = 0
        ItemAff(ItemPos).IncVit = 0
        ItemAff(ItemPos).IncSpellLvl = 0
        ItemAff(ItemPos).IncDamage = 0
        ItemAff(ItemPos).LessDmgTaken = 0
        ItemAff(ItemPos).PercentAC = 0
        ItemAff(ItemPos).PercentToHit = 0
        ItemAff(ItemPos).PercentDamage = 0
        ItemAff(ItemPos).PercentStealLife = 0
        ItemAff(ItemPos).PercentStealMana = 0
        ItemAff(ItemPos).PercentDurability = 0
        ItemAff(ItemPos).FireDam = 0
        ItemAff(ItemPos).FireRes = 0
        ItemAff(ItemPos).LightningDam = 0
        ItemAff(ItemPos).LightningRes = 0
        ItemAff(ItemPos).MagicRes = 0
        DefaultMagicItem = ItemPos
    End Function

    ''' <summary>
    ''' Does the same as DefaultMagicItem for an ItemVar that is passed in, using TnItemAff. Its
    ''' ItemListLocation is set to 0 instead of an ItemList index.
    ''' </summary>
    Public Function TnDefaultMagicItem(ByVal IVar As ItemVar) As ItemVar
        Dim ItemPos As Short
        If IVar.MagNo = 0 Then
            If TnItemAff.Length = 0 And TnItemAff(0).ItemListLocation = 0 Then
                ItemPos = 0
            Else
                ItemPos = TnItemAff.Length
                ReDim Preserve TnItemAff(ItemPos)
            End If
        Else
            ItemPos = IVar.MagNo
            IVar.Value = TnFindItType(IVar).Value
        End If
        TnItemAff(ItemPos).ItemListLocation = 0
        TnItemAff(ItemPos).IncMana = 0
        TnItemAff(ItemPos).IncLife = 0
        TnItemAff(ItemPos).IncStr = 0
        TnItemAff(ItemPos).IncMag = 0
        TnItemAff(ItemPos).IncDex = 0
        TnItemAff(ItemPos).IncVit = 0
        TnItemAff(ItemPos).IncSpellLvl = 0
        TnItemAff(ItemPos).IncDamage = 0
        TnItemAff(ItemPos).LessDmgTaken = 0
        TnItemAff(ItemPos).PercentAC = 0
        TnItemAff(ItemPos).PercentToHit = 0
        TnItemAff(ItemPos).PercentDamage = 0
        TnItemAff(ItemPos).PercentStealLife = 0
        TnItemAff(ItemPos).PercentStealMana = 0
        TnItemAff(ItemPos).PercentDurability = 0
        TnItemAff(ItemPos).FireDam = 0
        TnItemAff(ItemPos).FireRes = 0
        TnItemAff(ItemPos).LightningDam = 0
        TnItemAff(ItemPos).LightningRes = 0
        TnItemAff(ItemPos).MagicRes = 0
        ' The slot index goes into MagNo of the changed IVar, which is returned, so callers must
        ' use the returned value.
        IVar.MagNo = ItemPos
        TnDefaultMagicItem = IVar
    End Function

End Module
End Namespace
