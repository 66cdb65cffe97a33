' Rolls a named prefix's bonus for an item and records it in two places: as display text in the
' item's Affects, and as a numeric field of the TnItemAff entry selected by the item's MagNo.
' TnAddPrefixInfo finds the prefix row by name and picks the stat group whose title list holds
' that row's Title. It draws a value from the row's MinValue..MaxValue range with the shared
' ItemRand generator, then raises the item's Value from the row's Min and Max. The updated item is
' handed back as the return value.
Option Strict Off
Option Explicit On
Namespace PDiablo
Partial Public Module Items

    Public Function TnAddPrefixInfo(ByVal IVar As ItemVar, ByVal PrefixName As String) As ItemVar
        ' ItemRand is shared, so each draw here advances its state for whoever draws next. The
        ' to-hit-and-damage group draws twice, the others once.
        Dim myrand As System.Random = ItemRand
        ' Stays 0 when the title matches no group. Affects is then left untouched, and with a
        ' nonzero MaxValue the Value step adds only Min.
        Dim plmod As Short
        Dim PreNum As Short

        ' Every later lookup goes through this index, and the groups below are separate Ifs keyed
        ' on the row's Title rather than on PrefixName.
        PreNum = FindItPrefix(PrefixName)

        ' Next's upper bound is exclusive, hence MaxValue + 1, so the maximum itself can be
        ' rolled; MinValue 1 and MaxValue 5 give 1 to 5. A MinValue above MaxValue + 1 makes Next
        ' throw.
        If Prefix(PreNum).Title = "hyena" Or Prefix(PreNum).Title = "frog" Or Prefix(PreNum).Title = "spider" Or Prefix(PreNum).Title = "raven" Or Prefix(PreNum).Title = "snake" Or Prefix(PreNum).Title = "serpent" Or Prefix(PreNum).Title = "drake" Or Prefix(PreNum).Title = "dragon" Or Prefix(PreNum).Title = "wyrm" Or Prefix(PreNum).Title = "hydra" Then
            'Gives + to mana
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            ' Only positive rolls get an explicit "+". Negatives already carry "-" from CStr, and
            ' zero prints as "0 Mana".
            If plmod > 0 Then
                IVar.Affects = "+" & CStr(plmod) & " Mana"
            Else
                IVar.Affects = CStr(plmod) & " Mana"
            End If
            ' Writes into per-MagNo affect state, so two items sharing a MagNo overwrite each
            ' other's field.
            TnItemAff(IVar.MagNo).IncMana = plmod
        End If

        If Prefix(PreNum).Title = "vulnerable" Or Prefix(PreNum).Title = "rusted" Or Prefix(PreNum).Title = "fine" Or Prefix(PreNum).Title = "strong" Or Prefix(PreNum).Title = "grand" Or Prefix(PreNum).Title = "valiant" Or Prefix(PreNum).Title = "glorious" Or Prefix(PreNum).Title = "blessed" Or Prefix(PreNum).Title = "saintly" Or Prefix(PreNum).Title = "awesome" Or Prefix(PreNum).Title = "holy" Or Prefix(PreNum).Title = "godly" Then
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            If plmod > 0 Then
                IVar.Affects = "+" & CStr(plmod) & "% Armour Class"
            Else
                IVar.Affects = CStr(plmod) & "% Armour Class"
            End If

            TnItemAff(IVar.MagNo).PercentAC = plmod
        End If

        If Prefix(PreNum).Title = "tin" Or Prefix(PreNum).Title = "brass" Or Prefix(PreNum).Title = "bronze" Or Prefix(PreNum).Title = "iron" Or Prefix(PreNum).Title = "steel" Or Prefix(PreNum).Title = "silver" Or Prefix(PreNum).Title = "gold" Or Prefix(PreNum).Title = "platinum" Or Prefix(PreNum).Title = "mithril" Or Prefix(PreNum).Title = "meteoric" Or Prefix(PreNum).Title = "weird" Or Prefix(PreNum).Title = "strange" Then
            'Gives + to hit %
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            If plmod > 0 Then
                IVar.Affects = "+" & CStr(plmod) & "% To Hit"
            Else
                IVar.Affects = CStr(plmod) & "% To Hit"
            End If

            TnItemAff(IVar.MagNo).PercentToHit = plmod
        End If

        ' "fine." differs from the armour group's "fine" by its trailing period, so each of the
        ' two titles lands in one group only.
        If Prefix(PreNum).Title = "clumsy" Or _
          Prefix(PreNum).Title = "dull" Or _
          Prefix(PreNum).Title = "sharp" Or _
          Prefix(PreNum).Title = "fine." Or _
          Prefix(PreNum).Title = "Warrior's" Or _
          Prefix(PreNum).Title = "soldier's" Or _
          Prefix(PreNum).Title = "lord's" Or _
          Prefix(PreNum).Title = "knight's" Or _
          Prefix(PreNum).Title = "master's" Or _
          Prefix(PreNum).Title = "champion's" Or _
          Prefix(PreNum).Title = "king's" Or _
          Prefix(PreNum).Title = "doppelganger's" Then

            'Gives + to hit as well as +damage
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            If plmod > 0 Then
                IVar.Affects = "+" & CStr(plmod) & "% To Hit"
            Else
                IVar.Affects = CStr(plmod) & "% To Hit"
            End If

            TnItemAff(IVar.MagNo).PercentToHit = plmod
            ' The damage range comes from a second row named PrefixName plus "d". The damage roll
            ' reuses plmod and replaces the to-hit text in Affects, so Affects ends with only the
            ' damage line while both TnItemAff fields are set.
            Dim DamNum As Integer = FindItPrefix(PrefixName & "d")
            plmod = myrand.Next(Prefix(DamNum).MinValue, Prefix(DamNum).MaxValue + 1)
            If plmod > 0 Then
                IVar.Affects = "+" & CStr(plmod) & "% To Damage"
            Else
                IVar.Affects = CStr(plmod) & "% To Damage"
            End If

            TnItemAff(IVar.MagNo).PercentDamage = plmod
        End If

        If Prefix(PreNum).Title = "useless" Or Prefix(PreNum).Title = "bent" Or Prefix(PreNum).Title = "weak" Or Prefix(PreNum).Title = "jagged" Or Prefix(PreNum).Title = "deadly" Or Prefix(PreNum).Title = "heavy" Or Prefix(PreNum).Title = "vicious" Or Prefix(PreNum).Title = "brutal" Or Prefix(PreNum).Title = "massive" Or Prefix(PreNum).Title = "savage" Or Prefix(PreNum).Title = "ruthless" Or Prefix(PreNum).Title = "merciless" Or Prefix(PreNum).Title = "decay" Or Prefix(PreNum).Title = "crystalline" Then
            'Gives + to damage
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            If plmod > 0 Then
                IVar.Affects = "+" & CStr(plmod) & "% To Damage"
            Else
                IVar.Affects = CStr(plmod) & "% To Damage"
            End If

            TnItemAff(IVar.MagNo).PercentDamage = plmod
        End If

        ' Fire and lightning text always gets "+", even for a zero or negative roll.
        If Prefix(PreNum).Title = "flaming" Then
            'Flaming
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            IVar.Affects = "+" & CStr(plmod) & " Fire Damage"
            TnItemAff(IVar.MagNo).FireDam = plmod
        End If
        If Prefix(PreNum).Title = "lightning" Then
            'lightning
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            IVar.Affects = "+" & CStr(plmod) & " Lightning Damage"
            TnItemAff(IVar.MagNo).LightningDam = plmod
        End If

        If Prefix(PreNum).Title = "white" Or Prefix(PreNum).Title = "pearl" Or Prefix(PreNum).Title = "ivory" Or Prefix(PreNum).Title = "crystal" Or Prefix(PreNum).Title = "diamond" Then
            'Resist Magic
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            If plmod > 0 Then
                IVar.Affects = "+" & CStr(plmod) & "% Resist Magic"
            Else
                IVar.Affects = CStr(plmod) & "% Resist Magic"
            End If

            TnItemAff(IVar.MagNo).MagicRes = plmod
        End If

        If Prefix(PreNum).Title = "red" Or Prefix(PreNum).Title = "crimson" Or Prefix(PreNum).Title = "crimson" Or Prefix(PreNum).Title = "garnet" Or Prefix(PreNum).Title = "ruby" Then
            'Resist Fire
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            If plmod > 0 Then
                IVar.Affects = "+" & CStr(plmod) & "% Resist Fire"
            Else
                IVar.Affects = CStr(plmod) & "% Resist Fire"
            End If
            TnItemAff(IVar.MagNo).FireRes = plmod
        End If

        If Prefix(PreNum).Title = "blue" Or Prefix(PreNum).Title = "azure" Or Prefix(PreNum).Title = "lapis" Or Prefix(PreNum).Title = "cobalt" Or Prefix(PreNum).Title = "sapphire" Then
            'Resist Lightning
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            If plmod > 0 Then
                IVar.Affects = "+" & CStr(plmod) & "% Resist Lightning"
            Else
                IVar.Affects = CStr(plmod) & "% Resist Lightning"
            End If
            TnItemAff(IVar.MagNo).LightningRes = plmod
        End If

        ' One roll is applied equally to all three resistances; a roll of 10 sets FireRes,
        ' LightningRes and MagicRes to 10.
        If Prefix(PreNum).Title = "topaz" Or Prefix(PreNum).Title = "amber" Or Prefix(PreNum).Title = "jade" Or Prefix(PreNum).Title = "obsidian" Or Prefix(PreNum).Title = "emerald" Then
            'Resist All
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            If plmod > 0 Then
                IVar.Affects = "+" & CStr(plmod) & "% Resist All"
            Else
                IVar.Affects = CStr(plmod) & "% Resist All"
            End If

            TnItemAff(IVar.MagNo).FireRes = plmod
            TnItemAff(IVar.MagNo).LightningRes = plmod
            TnItemAff(IVar.MagNo).MagicRes = plmod
        End If

        If Prefix(PreNum).Title = "angel's" Or Prefix(PreNum).Title = "arch-angel's" Then
            'Spell Levels
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            IVar.Affects = "+" & CStr(plmod) & " Spell Levels"
            TnItemAff(IVar.MagNo).IncSpellLvl = plmod
        End If

        ' Charges prefixes only set the text and write no TnItemAff field, though plmod still
        ' feeds the Value step below.
        If Prefix(PreNum).Title = "plentiful" Or Prefix(PreNum).Title = "bountiful" Then
            plmod = myrand.Next(Prefix(PreNum).MinValue, Prefix(PreNum).MaxValue + 1)
            IVar.Affects = "+" & CStr(plmod) & " * Charges"
        End If

        ' Value gains Min outright, then a share of Max − Min in proportion to plmod / MaxValue;
        ' "/" is floating division and CInt rounds the sum. With Min 100, Max 500, MaxValue 10 and
        ' a roll of 5, Value gains 100 and then 5/10 × 400 = 200, 300 in all. A roll equal to
        ' MaxValue adds Max in total. For the to-hit-and-damage group, plmod holds the damage roll
        ' but is scaled against this row's MaxValue.
        IVar.Value = IVar.Value + Prefix(PreNum).Min
        IVar.Value = CInt(IVar.Value + plmod / Prefix(PreNum).MaxValue * (Prefix(PreNum).Max - Prefix(PreNum).Min))

        ' Assigning to the function name sets the returned item.
        TnAddPrefixInfo = IVar
    End Function

End Module
End Namespace
