' Applies one named prefix to an item by finding the prefix record by name and sorting its title
' into a stat group. It then rolls a value inside that record's MinValue to MaxValue range. The
' roll becomes display text in the item's Affects field and a stat in the ItemAff entry addressed
' by the item's MagNo, so MagNo must already point at a valid ItemAff slot. Every roll draws from
' the shared ItemRand generator, so each call advances it and shifts later rolls made from it.
' Last, the item's Value is raised by an amount scaled from the prefix's Min and Max price span.
Namespace PDiablo
Partial Public Module Items

#Region "Prefix / Suffics"

    ''' <summary>
    ''' ItemNo indexes ItemList and PrefixName must be a name FindItPrefix resolves. Each title
    ''' group is a separate If rather than ElseIf, so every check runs in order. No title string
    ''' appears in more than one group, so at most one group fires per call.
    ''' </summary>
    Public Sub AddPrefixInfo(ByVal ItemNo As Short, ByVal PrefixName As String)

        Dim Ret As Short
        ' Random is a reference type, so RndNumAffect is the same shared ItemRand object and not a
        ' fresh generator; rolls here consume the sequence other item code also reads.
        Dim RndNumAffect As Random = ItemRand
        ' PrefixNum starts at 0. A title that matches no group leaves it at 0, so the price step
        ' adds only the prefix's Min and no scaled share.
        Dim PrefixNum As Short

        Ret = FindItPrefix(PrefixName)
        ' j starts on the same entry as Ret so the price step divides by this prefix's own
        ' MaxValue; only the to-hit-and-damage group moves it to another entry.
        Dim j As Integer = Ret

        If Prefix(Ret).Title = "hyena" Or Prefix(Ret).Title = "frog" Or Prefix(Ret).Title = "spider" Or Prefix(Ret).Title = "raven" Or Prefix(Ret).Title = "snake" Or Prefix(Ret).Title = "serpent" Or Prefix(Ret).Title = "drake" Or Prefix(Ret).Title = "dragon" Or Prefix(Ret).Title = "wyrm" Or Prefix(Ret).Title = "hydra" Then

            ' Random.Next excludes its upper bound, hence the +1: with MinValue 1 and MaxValue 5
            ' the roll is one of 1 through 5 inclusive.
            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            ' Only positive rolls get an explicit plus sign; a roll of -3 reads "-3 Mana" and a
            ' roll of 0 reads "0 Mana".
            If PrefixNum > 0 Then
                ItemList(ItemNo).Affects = "+" & PrefixNum & " Mana"
            Else
                ItemList(ItemNo).Affects = PrefixNum & " Mana"
            End If

            ' The stat is written at the item's MagNo rather than at ItemNo, so any items that
            ' share a MagNo also share these values.
            ItemAff(ItemList(ItemNo).MagNo).IncMana = PrefixNum

        End If
        If Prefix(Ret).Title = "vulnerable" Or Prefix(Ret).Title = "rusted" Or Prefix(Ret).Title = "fine" Or Prefix(Ret).Title = "strong" Or Prefix(Ret).Title = "grand" Or Prefix(Ret).Title = "valiant" Or Prefix(Ret).Title = "glorious" Or Prefix(Ret).Title = "blessed" Or Prefix(Ret).Title = "saintly" Or Prefix(Ret).Title = "awesome" Or Prefix(Ret).Title = "holy" Or Prefix(Ret).Title = "godly" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            If PrefixNum > 0 Then
                ItemList(ItemNo).Affects = "+" & PrefixNum & "% Armour Class"
            Else
                ItemList(ItemNo).Affects = PrefixNum & "% Armour Class"
            End If

            ItemAff(ItemList(ItemNo).MagNo).PercentAC = PrefixNum

        End If
        If Prefix(Ret).Title = "tin" Or Prefix(Ret).Title = "brass" Or Prefix(Ret).Title = "bronze" Or Prefix(Ret).Title = "iron" Or Prefix(Ret).Title = "steel" Or Prefix(Ret).Title = "silver" Or Prefix(Ret).Title = "gold" Or Prefix(Ret).Title = "platinum" Or Prefix(Ret).Title = "mithril" Or Prefix(Ret).Title = "meteoric" Or Prefix(Ret).Title = "weird" Or Prefix(Ret).Title = "strange" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            If PrefixNum > 0 Then
                ItemList(ItemNo).Affects = "+" & PrefixNum & "% To Hit"
            Else
                ItemList(ItemNo).Affects = PrefixNum & "% To Hit"
            End If

            ItemAff(ItemList(ItemNo).MagNo).PercentToHit = PrefixNum

        End If
        If Prefix(Ret).Title = "clumsy" Or Prefix(Ret).Title = "dull" Or Prefix(Ret).Title = "sharp" Or Prefix(Ret).Title = "fine." Or Prefix(Ret).Title = "Warrior's" Or Prefix(Ret).Title = "soldier's" Or Prefix(Ret).Title = "lord's" Or Prefix(Ret).Title = "knight's" Or Prefix(Ret).Title = "master's" Or Prefix(Ret).Title = "champion's" Or Prefix(Ret).Title = "king's" Or Prefix(Ret).Title = "doppelganger's" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            If PrefixNum > 0 Then
                ItemList(ItemNo).Affects = "+" & PrefixNum & "% To Hit"
            Else
                ItemList(ItemNo).Affects = PrefixNum & "% To Hit"
            End If

            ItemAff(ItemList(ItemNo).MagNo).PercentToHit = PrefixNum

            ' These titles carry two stats. A companion entry named PrefixName plus "d" holds the
            ' damage range, so "sharp" looks up "sharpd". The to-hit roll is stored first, then
            ' PrefixNum is replaced by the damage roll, and that damage roll is the one the price
            ' step scales.
            j = FindItPrefix(PrefixName & "d")

            ' The damage roll draws from the same generator right after the to-hit roll, so the
            ' two values come from consecutive positions in the ItemRand sequence.
            PrefixNum = RndNumAffect.Next(Prefix(j).MinValue, Prefix(j).MaxValue + 1)

            If PrefixNum > 0 Then
                ItemList(ItemNo).Affects = "+" & PrefixNum & "% Dmg"
            Else
                ItemList(ItemNo).Affects = PrefixNum & "% Dmg"
            End If

            ItemAff(ItemList(ItemNo).MagNo).PercentDamage = PrefixNum
        End If
        If Prefix(Ret).Title = "useless" Or Prefix(Ret).Title = "bent" Or Prefix(Ret).Title = "weak" Or Prefix(Ret).Title = "jagged" Or Prefix(Ret).Title = "deadly" Or Prefix(Ret).Title = "heavy" Or Prefix(Ret).Title = "vicious" Or Prefix(Ret).Title = "brutal" Or Prefix(Ret).Title = "massive" Or Prefix(Ret).Title = "savage" Or Prefix(Ret).Title = "ruthless" Or Prefix(Ret).Title = "merciless" Or Prefix(Ret).Title = "decay" Or Prefix(Ret).Title = "crystalline" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            If PrefixNum > 0 Then
                ItemList(ItemNo).Affects = "+" & PrefixNum & "% Dmg"
            Else
                ItemList(ItemNo).Affects = PrefixNum & "% Dmg"
            End If

            ItemAff(ItemList(ItemNo).MagNo).PercentDamage = PrefixNum
        End If
        If Prefix(Ret).Title = "flaming" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            ' No sign check here, so the text always carries a plus sign, even for a zero roll.
            ItemList(ItemNo).Affects = "+" & PrefixNum & " Fire Dmg"

            ItemAff(ItemList(ItemNo).MagNo).FireDam = PrefixNum

        End If
        If Prefix(Ret).Title = "lightning" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            ItemList(ItemNo).Affects = "+" & PrefixNum & " Lightning Dmg"

            ItemAff(ItemList(ItemNo).MagNo).LightningDam = PrefixNum

        End If
        If Prefix(Ret).Title = "white" Or Prefix(Ret).Title = "pearl" Or Prefix(Ret).Title = "ivory" Or Prefix(Ret).Title = "crystal" Or Prefix(Ret).Title = "diamond" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            If PrefixNum > 0 Then
                ItemList(ItemNo).Affects = "+" & PrefixNum & "% Magic Res"
            Else
                ItemList(ItemNo).Affects = PrefixNum & "% Magic Res"
            End If

            ' CSByte throws OverflowException for any roll outside -128 to 127, so the MinValue
            ' and MaxValue of these resistance entries must stay within that range.
            ItemAff(ItemList(ItemNo).MagNo).MagicRes = CSByte(PrefixNum)

        End If
        If Prefix(Ret).Title = "red" Or Prefix(Ret).Title = "crimson" Or Prefix(Ret).Title = "crimson" Or Prefix(Ret).Title = "garnet" Or Prefix(Ret).Title = "ruby" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            If PrefixNum > 0 Then
                ItemList(ItemNo).Affects = "+" & PrefixNum & "% Fire Res"
            Else
                ItemList(ItemNo).Affects = PrefixNum & "% Fire Res"
            End If

            ItemAff(ItemList(ItemNo).MagNo).FireRes = CSByte(PrefixNum)

        End If
        If Prefix(Ret).Title = "blue" Or Prefix(Ret).Title = "azure" Or Prefix(Ret).Title = "lapis" Or Prefix(Ret).Title = "cobalt" Or Prefix(Ret).Title = "sapphire" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            If PrefixNum > 0 Then
                ItemList(ItemNo).Affects = "+" & PrefixNum & "% Lightning Res"
            Else
                ItemList(ItemNo).Affects = PrefixNum & "% Lightning Res"
            End If

            ItemAff(ItemList(ItemNo).MagNo).LightningRes = CSByte(PrefixNum)

        End If
        If Prefix(Ret).Title = "topaz" Or Prefix(Ret).Title = "amber" Or Prefix(Ret).Title = "jade" Or Prefix(Ret).Title = "obsidian" Or Prefix(Ret).Title = "emerald" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            If PrefixNum > 0 Then
                ItemList(ItemNo).Affects = "+" & PrefixNum & "% Resist All"
            Else
                ItemList(ItemNo).Affects = PrefixNum & "% All Res"
            End If

            ' A single roll is copied into all three resistance fields, so fire, lightning and
            ' magic resistance always match for this group.
            ItemAff(ItemList(ItemNo).MagNo).FireRes = CSByte(PrefixNum)
            ItemAff(ItemList(ItemNo).MagNo).LightningRes = CSByte(PrefixNum)
            ItemAff(ItemList(ItemNo).MagNo).MagicRes = CSByte(PrefixNum)

        End If
        If Prefix(Ret).Title = "angel's" Or Prefix(Ret).Title = "arch-angel's" Then

            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            ItemList(ItemNo).Affects = "+" & PrefixNum & " Spell Levels"

            ' The spell level bonus is also narrowed with CSByte and carries the same -128 to 127
            ' limit.
            ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = CSByte(PrefixNum)

        End If
        If Prefix(Ret).Title = "plentiful" Or Prefix(Ret).Title = "bountiful" Then

            ' This group writes only the text and sets no ItemAff field, but its roll still feeds
            ' the price scaling below.
            PrefixNum = RndNumAffect.Next(Prefix(Ret).MinValue, Prefix(Ret).MaxValue + 1)

            ItemList(ItemNo).Affects = "+" & PrefixNum & " * Charges"
        End If

        ' Min is added before the scaled share, so an item with any resolved prefix gains at least
        ' Min even when the roll equals 0.
        ItemList(ItemNo).Value += Prefix(Ret).Min
        ' Scales the rest of the price span by how high the roll landed. Example: Min 100, Max
        ' 500, MaxValue 20, roll 10 gives 100 + 0.5 * 400, so 300 is added in total. For the
        ' two-stat weapon group the roll is the damage one, and it is divided by the damage
        ' entry's MaxValue. A MaxValue of 0 makes the division infinite or NaN, and CInt then
        ' throws OverflowException.
        ItemList(ItemNo).Value = CInt(ItemList(ItemNo).Value + ((PrefixNum / Prefix(j).MaxValue) * (Prefix(Ret).Max - Prefix(Ret).Min)))

    End Sub

#End Region


End Module
End Namespace
