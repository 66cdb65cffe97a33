' Rolls a named suffix's bonus for one item and records it. The suffix is looked up by name. Its
' Title picks one group of effects, and an amount is drawn from its MinValue..MaxValue range. That
' amount is appended as text to the item's Affects string and stored in the ItemAff entry chosen
' by the item's MagNo. Finally the item's Value is raised in proportion to the roll. The item's
' MagNo must already point at a valid ItemAff slot, since every matching branch writes through it.
Imports Microsoft.WindowsCE.Forms

Namespace PDiablo

Partial Public Module Items

    Sub AddSuffixInfo(ByVal ItemNo As Short, ByVal SuffixName As String)
        Dim SuffixNo As Short
        ' X is zero-initialised, so a title matching no rolling group leaves it at 0, and the
        ' price step at the end then adds only the suffix's Min.
        Dim X As Short
        ' One generator is kept across calls, so rolls are not reproducible between runs.
        Dim rng As Random = ItemRand

        SuffixNo = FindItSuffix(SuffixName)

        ' No title is repeated across the groups, so at most one of these independent If blocks
        ' runs per call. Or evaluates every comparison rather than stopping at the first match.
        If Suffix(SuffixNo).Title = "frailty" Or Suffix(SuffixNo).Title = "weakness" Or Suffix(SuffixNo).Title = "strength" Or _
            Suffix(SuffixNo).Title = "might" Or Suffix(SuffixNo).Title = "power" Or Suffix(SuffixNo).Title = "giants" Or _
            Suffix(SuffixNo).Title = "titans" Then
            ' Random.Next excludes its upper bound, hence the +1: MinValue -5 and MaxValue 5 yield
            ' any whole number from -5 to 5. Next throws if MinValue exceeds MaxValue.
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            ' A negative X already converts to text with its own minus sign, so only positive
            ' rolls get an explicit "+": 3 gives "+3 Strength", -3 gives "-3 Strength", and 0
            ' gives "0 Strength".
            If X > 0 Then
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & " Strength"
            Else
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & X & " Strength"
            End If
            ' CSByte throws OverflowException for rolls outside -128 to 127, so the suffix range
            ' must stay within that.
            ItemAff(ItemList(ItemNo).MagNo).IncStr = CSByte(X)
        End If
        If Suffix(SuffixNo).Title = "the fool" Or Suffix(SuffixNo).Title = "dyslexia" Or Suffix(SuffixNo).Title = "magic" Or _
            Suffix(SuffixNo).Title = "the mind" Or Suffix(SuffixNo).Title = "brilliance" Or Suffix(SuffixNo).Title = "sorcery" Or _
            Suffix(SuffixNo).Title = "wizardry" Then
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            If X > 0 Then
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & " Magic"
            Else
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & X & " Magic"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncMag = CSByte(X)
        End If
        If Suffix(SuffixNo).Title = "paralysis" Or Suffix(SuffixNo).Title = "atrophy" Or Suffix(SuffixNo).Title = "dexterity" Or _
             Suffix(SuffixNo).Title = "skill" Or Suffix(SuffixNo).Title = "accuracy" Or Suffix(SuffixNo).Title = "precision" Or _
             Suffix(SuffixNo).Title = "perfection" Then
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            If X > 0 Then
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & " Dexterity"
            Else
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & X & " Dexterity"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncDex = CSByte(X)
        End If
        If Suffix(SuffixNo).Title = "illness" Or Suffix(SuffixNo).Title = "disease" Or Suffix(SuffixNo).Title = "vitality" Or _
             Suffix(SuffixNo).Title = "zest" Or Suffix(SuffixNo).Title = "vim" Or Suffix(SuffixNo).Title = "vigor" Or _
             Suffix(SuffixNo).Title = "life" Then
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            If X > 0 Then
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & " Vitality"
            Else
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & X & " Vitality"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncVit = CSByte(X)
        End If

        ' The roll is shown once but added to all four attributes.
        If Suffix(SuffixNo).Title = "trouble" Or Suffix(SuffixNo).Title = "the pit" Or Suffix(SuffixNo).Title = "the sky" Or _
            Suffix(SuffixNo).Title = "the moon" Or Suffix(SuffixNo).Title = "the stars" Or Suffix(SuffixNo).Title = "the heavens" Or _
            Suffix(SuffixNo).Title = "the zodiac" Then
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            If X > 0 Then
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & " All Attributes"
            Else
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & X & " All Attributes"
            End If
            ' These use += rather than assignment, so any stat bonus already in this ItemAff slot
            ' is kept and the roll is added on top.
            ItemAff(ItemList(ItemNo).MagNo).IncStr += X
            ItemAff(ItemList(ItemNo).MagNo).IncMag += X
            ItemAff(ItemList(ItemNo).MagNo).IncDex += X
            ItemAff(ItemList(ItemNo).MagNo).IncVit += X
        End If

        If Suffix(SuffixNo).Title = "the vulture" Or Suffix(SuffixNo).Title = "the jackal" Or Suffix(SuffixNo).Title = "the fox" Or _
            Suffix(SuffixNo).Title = "the jaguar" Or Suffix(SuffixNo).Title = "the eagle" Or Suffix(SuffixNo).Title = "the wolf" Or _
            Suffix(SuffixNo).Title = "the tiger" Or Suffix(SuffixNo).Title = "the lion" Or Suffix(SuffixNo).Title = "the mammoth" Or _
            Suffix(SuffixNo).Title = "the whale" Then
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            If X > 0 Then
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & " Life"
            Else
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & X & " Life"
            End If
            ' Life is the one attribute-style bonus stored as a Short, so its range is not limited
            ' to the SByte bounds used for the four attributes.
            ItemAff(ItemList(ItemNo).MagNo).IncLife = CShort(X)
        End If

        If Suffix(SuffixNo).Title = "quality" Or Suffix(SuffixNo).Title = "maiming" Or Suffix(SuffixNo).Title = "slaying" Or _
            Suffix(SuffixNo).Title = "gore" Or Suffix(SuffixNo).Title = "carnage" Or Suffix(SuffixNo).Title = "slaughter" Then
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            If X > 0 Then
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & " Damage Done"
            Else
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & X & " Damage Done"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncDamage = X
        End If

        If Suffix(SuffixNo).Title = "pain" Or Suffix(SuffixNo).Title = "tears" Or Suffix(SuffixNo).Title = "health" Or _
            Suffix(SuffixNo).Title = "protection" Or Suffix(SuffixNo).Title = "absorption" Or Suffix(SuffixNo).Title = "deflection" Or _
            Suffix(SuffixNo).Title = "osmosis" Then
            ' The text here runs opposite to the stored value: a positive roll is a reduction. X =
            ' 4 shows "-4 Damage Taken" and X = -2 shows "+2 Damage Taken", while LessDmgTaken
            ' keeps X as rolled.
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            If X > 0 Then
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "-" & X & " Damage Taken"
            Else
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & -X & " Damage Taken"
            End If
            ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = CSByte(X)
        End If

        ' Corruption draws no roll and writes nothing to ItemAff, so X stays 0 and only Min is
        ' added to Value below.
        If Suffix(SuffixNo).Title = "corruption" Then ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "-999 Mana"

        If Suffix(SuffixNo).Title = "flame" Or Suffix(SuffixNo).Title = "fire" Or Suffix(SuffixNo).Title = "burning" Then
            ' Fire, lightning and steal suffixes write "+" without checking the sign of the roll.
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & " Fire Damage"
            ItemAff(ItemList(ItemNo).MagNo).FireDam = X
        End If

        If Suffix(SuffixNo).Title = "shock" Or Suffix(SuffixNo).Title = "lightning" Or Suffix(SuffixNo).Title = "thunder" Then
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & " Lightning Damage"
            ItemAff(ItemList(ItemNo).MagNo).LightningDam = X
        End If

        If Suffix(SuffixNo).Title = "the leech" Or Suffix(SuffixNo).Title = "blood" Then
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & "% Steal Life"
            ' The steal percentages go through CSByte, so their ranges must stay within -128 to
            ' 127.
            ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = CSByte(X)
        End If

        If Suffix(SuffixNo).Title = "the bat" Or Suffix(SuffixNo).Title = "vampires" Then
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))
            ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & X & "% Steal Mana"
            ItemAff(ItemList(ItemNo).MagNo).PercentStealMana = CSByte(X)
        End If

        If Suffix(SuffixNo).Title = "fragility" Or Suffix(SuffixNo).Title = "brittleness" Or Suffix(SuffixNo).Title = "sturdiness" Or _
            Suffix(SuffixNo).Title = "craftsmanship" Or Suffix(SuffixNo).Title = "structure" Or Suffix(SuffixNo).Title = "many" Or _
            Suffix(SuffixNo).Title = "plenty" Or Suffix(SuffixNo).Title = "the ages" Then
            ' As with damage taken, the display is inverted: a positive X shows as lost
            ' durability, e.g. 25 gives "-25% Durability" and -50 gives "+50% Durability".
            ' PercentDurability stores X unchanged.
            X = CShort(rng.Next(Suffix(SuffixNo).MinValue, Suffix(SuffixNo).MaxValue + 1))

            If X > 0 Then
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "-" & X & "% Durability"
            Else
                ItemList(ItemNo).Affects = ItemList(ItemNo).Affects & "+" & -X & "% Durability"
            End If

            ItemAff(ItemList(ItemNo).MagNo).PercentDurability = X
        End If


        ' The price rises by the suffix's Min whether or not anything was rolled.
        ItemList(ItemNo).Value += Suffix(SuffixNo).Min
        ' The rest of the Min..Max span is added in proportion to how far X sits toward MaxValue.
        ' With Min 100, Max 300, MaxValue 10 and X 5, Value gains 100 and then 0.5 × 200 = 100, so
        ' 200 in all. CInt rounds halves to even. A MaxValue of 0 gives a non-finite quotient,
        ' which CInt rejects with an OverflowException.
        ItemList(ItemNo).Value = CInt(ItemList(ItemNo).Value + CDbl(X) / CDbl(Suffix(SuffixNo).MaxValue) * (Suffix(SuffixNo).Max - Suffix(SuffixNo).Min))

    End Sub


End Module

End Namespace
