' Rolls magic prefixes and suffixes onto items sold in town, handles buying from the town vendors,
' wears down the durability of equipped gear, and loads the base and unique item tables from
' comma-separated data files. TnGetItMagic reads the shared Prefix and Suffix tables, hands the
' chosen titles to TnAddPrefixInfo and TnAddSuffixInfo, and scales Value by their Multiplier.
' BuyItem picks from a vendor list chosen by TalkAction and paged by TalkCounter, and asks
' GameMenus about gold and inventory space before it takes any gold. RemDurability lowers
' CurrDurability on the ItemList entries for the character's equipped slots and recalculates the
' character when one reaches zero. LoadItType fills ItType and Unique only when one of them is
' Nothing, and appends every unique row to ItType as well.
Option Strict Off
Option Explicit On

Imports System.IO

Namespace PDiablo
Partial Public Module Items

#Region "  Typedefs "

    'Item Variables - Item Types

#End Region

#Region "  Town Procedures "

    ''' <summary>
    ''' A roll of 1 to 1000 picks the outcome: 1-208 gives a prefix only (20.8%), 209-833 a suffix
    ''' only (62.5%), and 834-1000 both (16.7%). For each affix, the candidates are titles whose
    ''' qLvl is from half of iLvl up to iLvl. If there are none, the search widens to any qLvl up to
    ''' iLvl. Potions come back unchanged, and every other item comes back identified.
    ''' </summary>
    Public Function TnGetItMagic(ByVal IVar As ItemVar, ByVal iLvl As Byte, ByVal IClass As String) As ItemVar
        Dim PreCount As Short
        Dim i As Short
        Dim PossIt() As String
        Dim Mult As SByte
        Dim TRand As Random = ItemRand

        'Don't modify certain items names with magic attributes.
        If IVar.ItType = "Healing Potion" Or IVar.ItType = "Mana Potion" Or _
        IVar.ItType = "Potion of Healing" Or IVar.ItType = "Potion of Mana" Or _
            IVar.ItType = "Potion of Full Healing" Or IVar.ItType = "Potion of Full Mana" Then
            Return IVar
        End If

        'Clear affects
        IVar.Affects = ""

        'Get random prefixes
        PreCount = TRand.Next(1, 1001)

        If PreCount <= 208 Then

            Array.Resize(PossIt, 1)
            PossIt(0) = ""
            For i = 0 To Prefix.Length - 1
                ' iLvl / 2 is a floating division, so with iLvl 15 only qLvl 8 to 15 pass.
                ' Occurance.IndexOf(IClass) must be greater than 0, so a match at the very start
                ' of Occurance is not counted. Entries with a Multiplier of zero or less are never
                ' offered.
                If Prefix(i).qLvl >= iLvl / 2 And Prefix(i).qLvl <= iLvl _
                        And Prefix(i).Occurance.IndexOf(IClass) > 0 _
                        AndAlso Prefix(i).Multiplier > 0 Then
                    ' PossIt starts as one empty placeholder. The first match overwrites that slot
                    ' and later matches grow the array, so the placeholder never sits beside real
                    ' titles.
                    If PossIt.Length = 1 And PossIt(0) = "" Then
                        PossIt(0) = Prefix(i).Title
                    Else
                        Array.Resize(PossIt, PossIt.Length + 1)
                        PossIt(PossIt.Length - 1) = Prefix(i).Title
                    End If
                End If
            Next

            ' This fallback runs only when the level window found nothing. It drops the lower
            ' bound so that any affix up to iLvl can be used.
            If PossIt.Length = 1 And PossIt(0) = "" Then
                For i = 0 To Prefix.Length - 1
                    If Prefix(i).qLvl <= iLvl And Prefix(i).Occurance.IndexOf(IClass) > 0 _
                            AndAlso Prefix(i).Multiplier > 0 Then
                        If PossIt.Length = 1 And PossIt(0) = "" Then
                            PossIt(0) = Prefix(i).Title
                        Else
                            Array.Resize(PossIt, PossIt.Length + 1)
                            PossIt(PossIt.Length - 1) = Prefix(i).Title
                        End If
                    End If
                Next
            End If

            If PossIt.Length = 1 And PossIt(0) = "" Then
                i = 0
            End If

            ' Next(0, Length) picks uniformly among the collected titles. If nothing was found,
            ' the single empty placeholder is the only choice.
            i = TRand.Next(0, PossIt.Length)
            ' Prefix items are named "Title ItType", built from ItType so any earlier name is
            ' discarded.
            IVar.ItName = PossIt(i) & " " & IVar.ItType
            IVar = TnAddPrefixInfo(IVar, PossIt(i))

            ' The chosen title is looked up again by name to get its multiplier. For example, a
            ' Value of 100 with a multiplier of 3 becomes 300.
            Mult = Prefix(FindItPrefix(PossIt(i))).Multiplier
            IVar.Value = IVar.Value * Mult

        ElseIf PreCount <= 833 Then

            'Get random suffixes
            Array.Resize(PossIt, 1)
            ' The suffix search reuses the same placeholder array and the same two-pass level
            ' window as the prefix search above.
            PossIt(0) = ""
            For i = 0 To Suffix.Length - 1
                If Suffix(i).qLvl >= iLvl / 2 And Suffix(i).qLvl <= iLvl _
                        And Suffix(i).Occurance.IndexOf(IClass) > 0 _
                        AndAlso Suffix(i).Multiplier > 0 Then
                    If PossIt.Length = 1 And PossIt(0) = "" Then
                        PossIt(0) = Suffix(i).Title
                    Else
                        Array.Resize(PossIt, PossIt.Length + 1)
                        PossIt(PossIt.Length - 1) = Suffix(i).Title
                    End If
                End If
            Next

            If PossIt.Length = 1 And PossIt(0) = "" Then
                For i = 0 To Suffix.Length - 1
                    If Suffix(i).qLvl <= iLvl And Suffix(i).Occurance.IndexOf(IClass) > 0 _
                                AndAlso Suffix(i).Multiplier > 0 Then
                        If PossIt.Length = 1 And PossIt(0) = "" Then
                            PossIt(0) = Suffix(i).Title
                        Else
                            Array.Resize(PossIt, PossIt.Length + 1)
                            PossIt(PossIt.Length - 1) = Suffix(i).Title
                        End If
                    End If

                Next
            End If

            If PossIt.Length = 1 And PossIt(0) = "" Then
                i = 0
            End If

            i = TRand.Next(0, PossIt.Length)
            ' Suffix items are named "ItType of Title".
            IVar.ItName = IVar.ItType & " of " & PossIt(i)
            IVar = TnAddSuffixInfo(IVar, PossIt(i))

            Mult = Suffix(FindItSuffix(PossIt(i))).Multiplier
            IVar.Value = IVar.Value * Mult

        Else

            'Get both a preffix and a suffix
            Array.Resize(PossIt, 1)
            PossIt(0) = ""
            For i = 0 To Prefix.Length - 1
                ' Only this prefix search rounds with CInt, which uses banker's rounding. With
                ' iLvl 13, the bound becomes 6 rather than 6.5, so a qLvl 6 prefix qualifies here
                ' but not in the prefix-only branch.
                If Prefix(i).qLvl >= CInt(iLvl / 2) And Prefix(i).qLvl <= iLvl _
                        And Prefix(i).Occurance.IndexOf(IClass) > 0 _
                        AndAlso Prefix(i).Multiplier > 0 Then
                    If PossIt.Length = 1 And PossIt(0) = "" Then
                        PossIt(0) = Prefix(i).Title
                    Else
                        Array.Resize(PossIt, PossIt.Length + 1)
                        PossIt(PossIt.Length - 1) = Prefix(i).Title
                    End If
                End If
            Next

            If PossIt.Length = 1 And PossIt(0) = "" Then
                For i = 0 To Prefix.Length - 1
                    If Prefix(i).qLvl <= iLvl And Prefix(i).Occurance.IndexOf(IClass) > 0 _
                            AndAlso Prefix(i).Multiplier > 0 Then
                        If PossIt.Length = 1 And PossIt(0) = "" Then
                            PossIt(0) = Prefix(i).Title
                        Else
                            Array.Resize(PossIt, PossIt.Length + 1)
                            PossIt(PossIt.Length - 1) = Prefix(i).Title
                        End If
                    End If

                Next
            End If

            If PossIt.Length = 1 And PossIt(0) = "" Then
                i = 0
            End If

            i = TRand.Next(0, PossIt.Length)
            ' The prefix name is written first, and the suffix is appended to it below, giving
            ' "Prefix ItType of Suffix".
            IVar.ItName = PossIt(i) & " " & IVar.ItType
            IVar = TnAddPrefixInfo(IVar, PossIt(i))

            ' The prefix multiplier is held in Mult and not applied yet. The two multipliers are
            ' summed and applied once, after the suffix is chosen.
            Mult = Prefix(FindItPrefix(PossIt(i))).Multiplier

            'Get random suffixes
            Array.Resize(PossIt, 1)
            ' The array is reset to the placeholder so the suffix search starts empty and does not
            ' pick up prefix titles.
            PossIt(0) = ""
            For i = 0 To Suffix.Length - 1
                If Suffix(i).qLvl >= iLvl / 2 And Suffix(i).qLvl <= iLvl _
                        And Suffix(i).Occurance.IndexOf(IClass) > 0 _
                        AndAlso Suffix(i).Multiplier > 0 Then
                    If PossIt.Length = 1 And PossIt(0) = "" Then
                        PossIt(0) = Suffix(i).Title
                    Else
                        Array.Resize(PossIt, PossIt.Length + 1)
                        PossIt(PossIt.Length - 1) = Suffix(i).Title
                    End If
                End If
            Next

            If PossIt.Length = 1 And PossIt(0) = "" Then
                For i = 0 To Suffix.Length - 1
                    If Suffix(i).qLvl <= iLvl And Suffix(i).Occurance.IndexOf(IClass) > 0 _
                                AndAlso Suffix(i).Multiplier > 0 Then
                        If PossIt.Length = 1 And PossIt(0) = "" Then
                            PossIt(0) = Suffix(i).Title
                        Else
                            Array.Resize(PossIt, PossIt.Length + 1)
                            PossIt(PossIt.Length - 1) = Suffix(i).Title
                        End If
                    End If

                Next
            End If

            If PossIt.Length = 1 And PossIt(0) = "" Then
                i = 0
            End If

            i = TRand.Next(0, PossIt.Length)
            ' This appends to the ItName set from the prefix, rather than rebuilding the name from
            ' ItType.
            IVar.ItName = IVar.ItName & " of " & PossIt(i)
            IVar = TnAddSuffixInfo(IVar, PossIt(i))
            ' The multipliers add rather than multiply. For example, prefix 2 and suffix 3 give 5,
            ' so a Value of 100 becomes 500.
            Mult = Mult + Suffix(FindItSuffix(PossIt(i))).Multiplier
            ' A zero sum falls back to 1, which keeps Value unchanged instead of setting it to
            ' zero.
            If Mult = 0 Then Mult = 1
            IVar.Value = IVar.Value * Mult
        End If

        'Identify the item -- automatically identifie all magical items in town
        IVar.Identified = True

        ' A result of zero or below is re-rolled by calling this function again with the same
        ' level and class. The call clears Affects again and rebuilds the name from ItType.
        If IVar.Value <= 0 Then
            IVar = TnGetItMagic(IVar, iLvl, IClass)
        End If

        Return IVar

    End Function

    'Buys an item for the player
    Public Sub BuyItem(ByVal ItemNo As Byte)
        ' Looks up the item shown at position ItemNo on the current talk page. The purchase only
        ' proceeds if the player has enough gold and the item fits in the inventory; the gold is
        ' removed only after the item has been added.
        Dim it As ItemVar
        Dim i As Byte

        ' Vendor lists are shown five items per page. For example, TalkCounter 2 and ItemNo 3
        ' select list index 13.
        i = TalkCounter * 5 + ItemNo

        ' TalkAction selects the vendor: 1 to 4 are list-backed shops, and 5 is the single WirtIt
        ' item.
        Select Case TalkAction
            Case 1 'Adria

                ' A slot past the end of the list, such as an empty row on the last page, does
                ' nothing.
                If i >= AdriaIt.Count Then Exit Sub
                it = AdriaIt(i)
                ' Gold is checked before the inventory add. The add comes before RemInvGold, so a
                ' full inventory costs the player nothing.
                If GameMenus.CalcGold < it.Value Then Exit Sub
                If Not GameMenus.TnAddToInv(it) Then Exit Sub
                GameMenus.RemInvGold(it.Value)
                ' The purchase sound depends on both the type name and the ItemClass found through
                ' TnFindItType.
                GameMenus.PlayBuyInvSound(it.ItType, TnFindItType(it).ItemClass)
                ' Indexes 0 to 2 are never removed from Adria's list, so those items can be bought
                ' again and again. Any other purchased item leaves the list.
                If i <> 0 And i <> 1 And i <> 2 Then AdriaIt.RemoveAt(i)

            Case 2 'GriswOldLady

                If i >= GriswIt.Count Then Exit Sub
                it = GriswIt(i)
                If GameMenus.CalcGold < it.Value Then Exit Sub
                If Not GameMenus.TnAddToInv(it) Then Exit Sub 'Inventory full or error
                GameMenus.RemInvGold(it.Value)
                GameMenus.PlayBuyInvSound(it.ItType, TnFindItType(it).ItemClass)
                ' Every purchase from this list removes the item, which shifts later items down by
                ' one index.
                GriswIt.RemoveAt(i)

            Case 3 'GriswPrinc

                If i >= GriswPrIt.Count Then Exit Sub
                it = GriswPrIt(i)
                If GameMenus.CalcGold < it.Value Then Exit Sub
                If Not GameMenus.TnAddToInv(it) Then Exit Sub
                GameMenus.RemInvGold(it.Value)
                GameMenus.PlayBuyInvSound(it.ItType, TnFindItType(it).ItemClass)
                GriswPrIt.RemoveAt(i)

            Case 4 'Pepin

                If i >= PepinIt.Count Then Exit Sub
                it = PepinIt(i)
                If GameMenus.CalcGold < it.Value Then Exit Sub
                If Not GameMenus.TnAddToInv(it) Then Exit Sub
                GameMenus.RemInvGold(it.Value)
                GameMenus.PlayBuyInvSound(it.ItType, TnFindItType(it).ItemClass)
                ' Pepin keeps indexes 0 and 1 in stock permanently; other items are removed when
                ' bought.
                If i <> 0 And i <> 1 Then PepinIt.RemoveAt(i)

            Case 5 'OgdenWirt

                'Check to see if the item number selected is zero (you must choose the first item).
                If ItemNo <> 0 Then Exit Sub
                ' This vendor has one item, so only the first row can be bought. After the sale,
                ' MakeWirtIt replaces the item.
                it = WirtIt
                If GameMenus.CalcGold < it.Value Then Exit Sub
                If Not GameMenus.TnAddToInv(it) Then Exit Sub
                GameMenus.RemInvGold(it.Value)
                GameMenus.PlayBuyInvSound(it.ItType, TnFindItType(it).ItemClass)
                'Make new item to sell
                MakeWirtIt()

        End Select
    End Sub

    ''' <summary>
    ''' RemType selects the target: "B" is body or head armor, "S" is the shield, "W" is the weapon
    ''' when attacking, and "O" is the weapon when struck. A CurrDurability of 999 is never reduced,
    ''' and the method exits without recalculating. Reaching zero triggers CalcStats, CalcAC and
    ''' CalcDam.
    ''' </summary>
    Public Sub RemDurability(ByVal RemType As Char)
        Dim TRand As New Random
        Dim i As Byte
        Dim BrokeIt As Boolean
        ' BrokeIt is set only when a decrement lands exactly on zero, so stats are recalculated
        ' once per break.
        BrokeIt = False

        If RemType = "B" Then
            'Remove durability points from body and head armor.

            If DiabChar.CharVar.ItBody <> Nothing And DiabChar.CharVar.ItHead <> Nothing Then
                ' Next(1, 100) returns 1 to 99. With both pieces worn, 1-50 targets the body
                ' first, 51-75 targets the head first, and 76-99 causes no wear.
                i = TRand.Next(1, 100)
                If i <= 50 Then
                    ' Only pieces above zero are worn down. A body already at zero passes the loss
                    ' to the head, so a broken piece is never decremented further.
                    If ItemList(DiabChar.CharVar.ItBody).CurrDurability > 0 Then
                        'Remove a durability from the body
                        With ItemList(DiabChar.CharVar.ItBody)
                            ' The 999 check sits inside the With, so an indestructible piece ends
                            ' the whole call rather than passing the loss to the other slot.
                            If .CurrDurability = 999 Then Exit Sub
                            .CurrDurability -= 1
                            If .CurrDurability = 0 Then BrokeIt = True
                        End With
                    ElseIf ItemList(DiabChar.CharVar.ItHead).CurrDurability > 0 Then
                        'Remove a durability from the head
                        With ItemList(DiabChar.CharVar.ItHead)
                            If .CurrDurability = 999 Then Exit Sub
                            .CurrDurability -= 1
                            If .CurrDurability = 0 Then BrokeIt = True
                        End With
                    End If
                ElseIf i <= 75 Then
                    If ItemList(DiabChar.CharVar.ItHead).CurrDurability > 0 Then
                        'Remove a durability from the head
                        With ItemList(DiabChar.CharVar.ItHead)
                            If .CurrDurability = 999 Then Exit Sub
                            .CurrDurability -= 1
                            If .CurrDurability = 0 Then BrokeIt = True
                        End With
                    ElseIf ItemList(DiabChar.CharVar.ItBody).CurrDurability > 0 Then
                        'Remove a durability from the body
                        With ItemList(DiabChar.CharVar.ItBody)
                            If .CurrDurability = 999 Then Exit Sub
                            .CurrDurability -= 1
                            If .CurrDurability = 0 Then BrokeIt = True
                        End With
                    End If
                End If

            ElseIf DiabChar.CharVar.ItBody <> Nothing Then
                ' With only one armor piece worn, a roll of 1 to 75 out of 99 wears it. There is
                ' no fallback to another slot.
                i = TRand.Next(1, 100)
                If i <= 75 Then
                    'Remove a durability from the body
                    If ItemList(DiabChar.CharVar.ItBody).CurrDurability > 0 Then
                        With ItemList(DiabChar.CharVar.ItBody)
                            If .CurrDurability = 999 Then Exit Sub
                            .CurrDurability -= 1
                            If .CurrDurability = 0 Then BrokeIt = True
                        End With
                    End If
                End If

            ElseIf DiabChar.CharVar.ItHead <> Nothing Then
                i = TRand.Next(1, 100)
                If i <= 75 Then
                    'Remove a durability from the head
                    If ItemList(DiabChar.CharVar.ItHead).CurrDurability > 0 Then
                        With ItemList(DiabChar.CharVar.ItHead)
                            If .CurrDurability = 999 Then Exit Sub
                            .CurrDurability -= 1
                            If .CurrDurability = 0 Then BrokeIt = True
                        End With
                    End If
                End If
            Else
                Exit Sub
            End If

        ElseIf RemType = "S" Then
            'Remove durability points from shield.
            If DiabChar.CharVar.ItHand2 <> Nothing Then
                'Remove a durability
                i = TRand.Next(1, 100)
                ' A shield loses a point on 10 of the 99 possible rolls.
                If i <= 10 Then
                    If ItemList(DiabChar.CharVar.ItHand2).CurrDurability > 0 Then
                        'Remove a durability from the shield
                        With ItemList(DiabChar.CharVar.ItHand2)
                            If .CurrDurability = 999 Then Exit Sub
                            .CurrDurability -= 1
                            If .CurrDurability = 0 Then BrokeIt = True
                        End With
                    End If
                End If
            Else
                Exit Sub
            End If

        ElseIf RemType = "W" Then
            'Remove durability points from a weapon during combat
            If DiabChar.CharVar.ItHand1 <> Nothing Then
                'Remove a durability
                i = TRand.Next(1, 100)
                ' A weapon loses a point on 5 of the 99 possible rolls when the player attacks.
                If i <= 5 Then
                    If ItemList(DiabChar.CharVar.ItHand1).CurrDurability > 0 Then
                        'Remove a durability from the weapon
                        With ItemList(DiabChar.CharVar.ItHand1)
                            If .CurrDurability = 999 Then Exit Sub
                            .CurrDurability -= 1
                            If .CurrDurability = 0 Then BrokeIt = True
                        End With
                    End If
                End If
            Else
                Exit Sub
            End If

        ElseIf RemType = "O" Then
            'Remove durability points from a weapon on a hit from a monster (shield bash or hand hit)
            If DiabChar.CharVar.ItHand1 <> Nothing Then
                'Remove a durability
                If TRand.Next(1, 1000) <= 25 Then
                    ' Next(1, 1000) gives 1 to 999, so a hit from a monster wears the weapon on 25
                    ' of those rolls.
                    If ItemList(DiabChar.CharVar.ItHand1).CurrDurability > 0 Then
                        'Remove a durability from the weapon
                        With ItemList(DiabChar.CharVar.ItHand1)
                            If .CurrDurability = 999 Then Exit Sub
                            .CurrDurability -= 1
                            If .CurrDurability = 0 Then BrokeIt = True
                        End With
                    End If
                End If
            Else
                Exit Sub
            End If

        End If

        'If an item break then recalculate stats
        If BrokeIt Then
            ' Recalculation runs only after a break, because a piece at zero durability is treated
            ' differently when stats, armor class and damage are computed.
            DiabChar.CalcStats()
            DiabChar.CalcAC()
            DiabChar.CalcDam()
        End If
    End Sub

#End Region

#Region "  File Handling "

    ''' <summary>
    ''' Each file is read line by line, and lines starting with an apostrophe are skipped as
    ''' comments. Each data line holds 15 fields: 14 are ended by commas and the last runs to the
    ''' end of the line. Nothing is reloaded once both arrays exist.
    ''' </summary>
    Public Sub LoadItType()
        'Load item types from file.
        Dim i As Short
        Dim z As Short
        Dim sr As StreamReader
        Dim TLine As String

        'Check to see if the array needs to be initialized.
        If ItType Is Nothing Or Unique Is Nothing Then

            ' ReDim leaves one default element, which the first data line overwrites. A file with
            ' no data lines therefore leaves ItType holding one empty entry.
            ReDim ItType(0)
            i = 0

            'Open file and parse lines.
            sr = New StreamReader(Diablo.MainLoc & "\Data\BaseIt.dia")
            ' Finally closes the reader even if a malformed line throws partway through parsing.
            Try
            While Not sr.EndOfStream
                TLine = sr.ReadLine()
                If Left(TLine, 1) <> "'" Then
                    'Resize the array
                    Array.Resize(ItType, i + 1)

                    'Parse Tline
                    z = 0 : Dim EndComma As Short = InStr(z + 1, TLine, ",")
                    ' InStr is 1-based and Substring is 0-based, so z is both the previous comma's
                    ' position and the start of the next field. For example, for "Axe,4,...",
                    ' InStr gives 4 and Substring(0, 3) gives "Axe". A line missing a comma makes
                    ' InStr return 0, so the length goes negative and Substring throws.
                    ItType(i).ItType = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ' Continuing the example, z is 4 and the next comma is at 6, so Substring(4,
                    ' 1) yields "4". Option Strict Off lets the text convert implicitly to the
                    ' field's type.
                    ItType(i).MinDam = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).MaxDam = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).MinAC = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).MaxAC = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).Durability = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).Requirements = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).Value = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).qlvl = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).InvPicNo = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).GrPicNo = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).InvWid = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).InvHei = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    ItType(i).TwoHanded = TLine.Substring(z, EndComma - z - 1)
                    ' The final field has no trailing comma, so its length is measured to the end
                    ' of the line without the minus one.
                    z = EndComma : EndComma = Len(TLine)
                    ItType(i).ItemClass = TLine.Substring(z, EndComma - z)

                    i += 1
                End If
            End While
            Finally
                sr.Close()
            End Try

            'Open unique item file and parse lines
            ReDim Unique(0)
            ' The unique file uses the same 15-field layout and the same comment-line rule as the
            ' base file.
            i = 0
            sr = New StreamReader(Diablo.MainLoc & "\Data\Unique.dia")
            Try
            While Not sr.EndOfStream
                TLine = sr.ReadLine
                If Left(TLine, 1) <> "'" Then
                    'Resize Unique array
                    Array.Resize(Unique, i + 1)
                    'Parse TLine
                    z = 0 : Dim EndComma As Short = InStr(z + 1, TLine, ",")
                    Unique(i).ItType = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).MinDam = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).MaxDam = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).MinAC = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).MaxAC = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).Durability = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).Requirements = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).Value = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).qlvl = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).InvPicNo = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).GrPicNo = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).InvWid = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).InvHei = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = InStr(z + 1, TLine, ",")
                    Unique(i).TwoHanded = TLine.Substring(z, EndComma - z - 1)
                    z = EndComma : EndComma = Len(TLine)
                    Unique(i).ItemClass = TLine.Substring(z, EndComma - z)

                    'Combine base item information with special properties for 'common items'
                    Array.Resize(ItType, ItType.Length + 1)
                    ' Every unique row is also appended to ItType after the base rows. The
                    ' appended ItType entry gets a qlvl of 255, regardless of the value in the
                    ' file.
                    ItType(ItType.Length - 1) = Unique(i)
                    ItType(ItType.Length - 1).qlvl = 255

                    i += 1
                End If
            End While
            Finally
                ' Unique.dia is read by the same StreamReader variable, so it is closed here
                ' separately from the base file.
                sr.Close()
            End Try

        End If

    End Sub

#End Region

End Module
End Namespace
