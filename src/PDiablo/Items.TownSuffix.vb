' Applies a named suffix to a town-sold item. It looks the suffix record up by name, rolls a bonus
' within that record's range, appends a readable description to the item's Affects text, stores
' the number in the TnItemAff entry chosen by the item's MagNo, and raises the item's Value. The
' function depends on shared module state: the Suffix table, the ItemRand generator and the
' TnItemAff array, which must already have an entry at MagNo. No title appears in more than one
' group, so at most one effect branch runs per call.
Imports PDiablo.PDiablo
Imports Microsoft.VisualBasic.Strings
Imports System.Drawing
Imports Microsoft.WindowsCE.Forms
Namespace PDiablo
Partial Public Module Items
#Region " Private Arrays "
#End Region
#Region "Magic Additions to Regular Items"
    Function TnAddSuffixInfo(ByVal IVar As ItemVar, ByVal SuffixName As String) As ItemVar
        ' The module's shared generator is used, so calls within one tick do not repeat rolls.
        Dim Ran As System.Random = ItemRand
        ' m keeps its default of 0 when no branch rolls a value, such as for "corruption" or an
        ' unlisted title, and the value formula at the end still reads it.
        Dim m, s As Short
        ' s indexes the Suffix table, and every later check reads the title, roll range and price
        ' bounds from that record.
        s = FindItSuffix(SuffixName)

        'Strength
        If Suffix(s).Title = "frailty" Or Suffix(s).Title = "weakness" _
            Or Suffix(s).Title = "strength" Or Suffix(s).Title = "might" _
            Or Suffix(s).Title = "power" Or Suffix(s).Title = "giants" Or _
            Suffix(s).Title = "titans" Then
            ' Random.Next excludes its upper bound, so the +1 makes MaxValue reachable. With
            ' MinValue 1 and MaxValue 5, the roll is 1 to 5 inclusive.
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            ' Only positive rolls get an explicit "+", because a negative Short already formats
            ' with its own "-". A roll of 3 shows "+3 Strength" and a roll of -3 shows "-3
            ' Strength".
            If m > 0 Then
                IVar.Affects &= "+" & m & " Strength"
            Else
                IVar.Affects &= m & " Strength"
            End If
            ' CSByte raises an OverflowException if the roll falls outside -128 to 127, so the
            ' suffix range must stay inside that span.
            TnItemAff(IVar.MagNo).IncStr = CSByte(m)
        End If

        'Intelligence
        If Suffix(s).Title = "the fool" Or Suffix(s).Title = "dyslexia" Or _
            Suffix(s).Title = "magic" Or Suffix(s).Title = "the mind" Or _
            Suffix(s).Title = "brilliance" Or Suffix(s).Title = "sorcery" Or _
            Suffix(s).Title = "wizardry" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            If m > 0 Then
                IVar.Affects &= "+" & m & " Magic"
            Else
                IVar.Affects &= m & " Magic"
            End If
            TnItemAff(IVar.MagNo).IncMag = CSByte(m)
        End If

        'Dexterity
        If Suffix(s).Title = "paralysis" Or Suffix(s).Title = "atrophy" Or _
            Suffix(s).Title = "dexterity" Or Suffix(s).Title = "skill" Or _
            Suffix(s).Title = "accuracy" Or Suffix(s).Title = "precision" _
             Or Suffix(s).Title = "perfection" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            If m > 0 Then
                IVar.Affects &= "+" & m & " Dexterity"
            Else
                IVar.Affects &= m & " Dexterity"
            End If
            TnItemAff(IVar.MagNo).IncDex = CSByte(m)
        End If

        'Vitality
        If Suffix(s).Title = "illness" Or Suffix(s).Title = "disease" Or _
            Suffix(s).Title = "vitality" Or Suffix(s).Title = "zest" Or _
            Suffix(s).Title = "vim" Or Suffix(s).Title = "vigor" Or _
            Suffix(s).Title = "life" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            If m > 0 Then
                IVar.Affects &= "+" & m & " Vitality"
            Else
                IVar.Affects &= m & " Vitality"
            End If
            TnItemAff(IVar.MagNo).IncVit = CSByte(m)
        End If

        'All attributes
        If Suffix(s).Title = "trouble" Or Suffix(s).Title = "the pit" Or _
            Suffix(s).Title = "the sky" Or Suffix(s).Title = "the moon" Or _
            Suffix(s).Title = "the stars" Or Suffix(s).Title = "the heavens" Or _
            Suffix(s).Title = "the zodiac" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            If m > 0 Then
                IVar.Affects &= "+" & m & " All Attributes"
            Else
                IVar.Affects &= m & " All Attributes"
            End If
            ' One roll is copied into all four attribute fields, so each attribute gets the same
            ' bonus.
            TnItemAff(IVar.MagNo).IncStr = CSByte(m)
            TnItemAff(IVar.MagNo).IncMag = CSByte(m)
            TnItemAff(IVar.MagNo).IncDex = CSByte(m)
            TnItemAff(IVar.MagNo).IncVit = CSByte(m)
        End If

        'Life
        If Suffix(s).Title = "the vulture" Or Suffix(s).Title = "the jackal" Or _
            Suffix(s).Title = "the fox" Or Suffix(s).Title = "the jaguar" Or _
            Suffix(s).Title = "the eagle" Or Suffix(s).Title = "the wolf" Or _
            Suffix(s).Title = "the tiger" Or Suffix(s).Title = "the lion" Or _
            Suffix(s).Title = "the mammoth" Or Suffix(s).Title = "the whale" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            If m > 0 Then
                IVar.Affects &= "+" & m & " Life"
            Else
                IVar.Affects &= m & " Life"
            End If
            ' The life bonus is stored as the full Short without a CSByte conversion, so it is not
            ' limited to the sbyte range.
            TnItemAff(IVar.MagNo).IncLife = m
        End If
        'Damage Done
        If Suffix(s).Title = "quality" Or Suffix(s).Title = "maiming" Or _
            Suffix(s).Title = "slaying" Or Suffix(s).Title = "gore" Or _
            Suffix(s).Title = "carnage" Or Suffix(s).Title = "slaughter" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            If m > 0 Then
                IVar.Affects &= "+" & m & " Damage Done"
            Else
                IVar.Affects &= m & " Damage Done"
            End If
            TnItemAff(IVar.MagNo).IncDamage = m
        End If
        'Less Damage Taken
        If Suffix(s).Title = "pain" Or Suffix(s).Title = "tears" Or _
            Suffix(s).Title = "health" Or Suffix(s).Title = "protection" Or _
            Suffix(s).Title = "absorption" Or Suffix(s).Title = "deflection" Or _
            Suffix(s).Title = "osmosis" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            If m > 0 Then
                ' A positive roll means a reduction, so it is shown with "-". A negative roll is
                ' negated and shown with "+". For example, m = 2 shows "-2 Damage Taken" and m =
                ' -2 shows "+2 Damage Taken". The raw m is what gets stored.
                IVar.Affects &= "-" & m & " Damage Taken"
            Else
                IVar.Affects &= "+" & -m & " Damage Taken"
            End If
            TnItemAff(IVar.MagNo).LessDmgTaken = CSByte(m)
        End If

        'Corruption
        If Suffix(s).Title = "corruption" Then
            ' This plain assignment replaces any existing Affects text instead of appending to it.
            ' No roll happens, so m stays 0 and no TnItemAff field changes.
            IVar.Affects = "-999 Mana"
        End If

        'Fire Damage
        If Suffix(s).Title = "flame" Or Suffix(s).Title = "fire" Or _
            Suffix(s).Title = "burning" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            ' Elemental damage is always labelled with "+", whatever the sign of the roll.
            IVar.Affects &= "+" & m & " Fire Damage"
            TnItemAff(IVar.MagNo).FireDam = m
        End If
        'Lightning Damage
        If Suffix(s).Title = "shock" Or Suffix(s).Title = "lightning" Or _
            Suffix(s).Title = "thunder" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            IVar.Affects &= "+" & m & " Lightning Damage"
            TnItemAff(IVar.MagNo).LightningDam = m
        End If

        'Steal Life
        If Suffix(s).Title = "the leech" Or Suffix(s).Title = "blood" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            ' Steal percentages are shown with a "%" suffix. They are stored through CSByte and so
            ' share the -128 to 127 limit.
            IVar.Affects &= "+" & m & "% Steal Life"
            TnItemAff(IVar.MagNo).PercentStealLife = CSByte(m)
        End If
        'Steal Mana
        If Suffix(s).Title = "the bat" Or Suffix(s).Title = "vampires" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            IVar.Affects &= "+" & m & "% Steal Mana"
            TnItemAff(IVar.MagNo).PercentStealMana = CSByte(m)
        End If

        'Durability
        If Suffix(s).Title = "fragility" Or Suffix(s).Title = "brittleness" Or _
            Suffix(s).Title = "sturdiness" Or Suffix(s).Title = "craftsmanship" Or _
            Suffix(s).Title = "structure" Or Suffix(s).Title = "many" Or _
            Suffix(s).Title = "plenty" Or Suffix(s).Title = "the ages" Then
            m = CShort(Ran.Next(Suffix(s).MinValue, Suffix(s).MaxValue + 1))
            If m > 0 Then
                IVar.Affects &= "-" & m & "% Durability"
            Else
                IVar.Affects &= "+" & -m & "% Durability"
            End If
            TnItemAff(IVar.MagNo).PercentDurability = m
        End If

        ' The suffix's Min price is always added, whichever branch ran.
        IVar.Value = IVar.Value + Suffix(s).Min
        ' The roll then scales the price span linearly, and "/" does floating-point division
        ' before CInt rounds. For example, with Min 1000, Max 2000, MaxValue 10 and m 5, the item
        ' gains 1000 from the line above plus 5/10 of 1000, which is 500, for a total of 1500.
        ' When m is 0, only Min is added.
        IVar.Value = CInt(IVar.Value + (m / Suffix(s).MaxValue * (Suffix(s).Max - Suffix(s).Min)))

        ' The returned item carries the updated Affects and Value, while the numeric bonuses live
        ' in TnItemAff.
        Return IVar
    End Function
#End Region
End Module
End Namespace
