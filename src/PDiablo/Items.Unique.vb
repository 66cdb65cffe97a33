Namespace PDiablo
Partial Public Module Items
    '----GENERATE ITEM TYPE FUNCTIONS----
    'Purpose: Generates a unique item based on it's level and unique name
    Public Sub GetItUnique(ByVal ItemNo As Short, ByVal iLvl As Byte, Optional ByVal ItType As String = "")
        ' ItemNo indexes ItemList and must already be a valid slot. With ItType left empty, a type
        ' is drawn from the Unique entries whose qlvl is at or below iLvl. A given ItType is used
        ' as is, with no level check and no check that a case below handles it.
        Dim i As Short
        ' One Random serves both the type draw and the per-item rolls below. Every Next(a, b) call
        ' here returns a value from a up to b - 1.
        Dim Ran As Random = ItemRand
        ' Candidate type names, one slot per qualifying Unique entry, so a name listed twice in
        ' Unique is twice as likely to be drawn.
        Dim t() As String

        ' Only the empty string starts a draw. VB's string "=" treats Nothing as equal to "", so
        ' passing Nothing for ItType also takes this branch. Any other text, even a name no case
        ' below knows, skips the level filter entirely.
        If ItType = "" Then ' Random Unique type
            ' Start with one unset slot, which the first match fills in place rather than growing
            ' the array.
            ReDim t(0)
            ' The scan visits Unique in index order, so t lists names in the same order. Only how
            ' many times a name qualifies changes its odds, not where it sits. An empty Unique
            ' skips the loop and leaves t with its single unset slot.
            For i = 0 To Unique.Length - 1
                ' "<=" lets an entry whose qlvl equals iLvl qualify; with iLvl 5, qlvl 5 entries
                ' are candidates and qlvl 6 entries are not.
                If Unique(i).qlvl <= iLvl Then
                    ' A freshly ReDim'd string element is Nothing, and VB's string "=" treats
                    ' Nothing as equal to "". This test is therefore true only until the first
                    ' match is stored, and from then on every match grows the array instead.
                    If t.Length = 1 And t(0) = "" Then
                        ' Filling slot 0 in place keeps an unset element from sitting at the front
                        ' where the draw could pick it. If a stored ItType is itself empty, the
                        ' test above stays true, and the next match overwrites this slot instead
                        ' of growing the array.
                        t(0) = Unique(i).ItType
                    Else
                        ' ReDim to upper bound t.Length grows the array by exactly one; 3 slots (0
                        ' to 2) become 4, and the new name goes into index 3.
                        ReDim Preserve t(t.Length)
                        ' t.Length is read after the ReDim, so it already counts the new slot.
                        ' With 4 slots after growth, t.Length - 1 is 3, the slot just added.
                        t(t.Length - 1) = Unique(i).ItType
                    End If
                End If
            Next i
            ' The upper bound is exclusive, so with 4 candidates i is 0 to 3. If nothing
            ' qualified, t still holds its one unset slot, so ItType ends up empty, no case below
            ' matches, and the name becomes just " (U)".
            i = Ran.Next(0, t.Length)
            ' With candidates "A", "B", "A", Next(0, 3) returns 0, 1 or 2 with equal chance, so
            ' "A" is chosen two times in three. The cases below match on the drawn name, not on
            ' its index.
            ItemList(ItemNo).ItType = t(i)
        Else
            ' The passed name is stored unchanged, so its spelling must equal a Case label below
            ' for any ItemAff field or Affects text to be set.
            ItemList(ItemNo).ItType = ItType
        End If
        ' It is given only the slot number, so it runs after ItType is set. Everything assigned
        ' after it (name, Count, affix fields, Affects) overwrites what it loaded, so those lines
        ' must stay below this call. The case block writes through ItemList(ItemNo).MagNo, so that
        ' field must point at this item's ItemAff entry by the time the block runs.
        Call LoadItemDefaults(ItemNo)
        ' The name is built from the final ItType, so a drawn "Windforce" becomes "Windforce (U)".
        ' Because it follows LoadItemDefaults, it replaces any name that call set.
        ItemList(ItemNo).ItName = ItemList(ItemNo).ItType & " (U)"
        ' This stays zero for every type except the six whose Affects end in a Cast effect
        ' (Gleamsong, Mindcry, Naj's Puzzler, The Protector, Rod of Onan, Thundercall), which set
        ' it again in their case.
        ItemList(ItemNo).Count = 0

        ' Names must match the strings stored in Unique exactly. A type with no case keeps its
        ' loaded defaults and gets no Affects text here. Each case sets only the fields it names,
        ' and every other ItemAff field stays as LoadItemDefaults left it. Affects is a fixed,
        ' hand-written string kept apart from the numbers, so changing a value does not change its
        ' text. Only Ice Shank builds its text from the stored roll.
        Select Case ItemList(ItemNo).ItType
            ' Nothing in this block assigns MagNo, so every line of a case writes to the same
            ' ItemAff entry. Two items that shared a MagNo would therefore share these stats.
            Case "Arkaine's Valor"
                ' A positive LessDmgTaken of 3 is shown as "-3 Dmg Taken". This follows the
                ' convention in TnAddSuffixInfo, where a positive stored value is printed with a
                ' minus sign because it means less damage taken.
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 10
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 3
                ' "Fastest Hit Rec" has no ItemAff field set in this case, so within this routine
                ' it exists only as display text.
                ItemList(ItemNo).Affects = "+10 Vit -3 Dmg Taken Fastest Hit Rec"
            Case "Demonspike Coat"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ' Only fire resistance is set here, so this item's lightning and magic resistance
                ' stay at whatever LoadItemDefaults left.
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 50
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 6
                ItemList(ItemNo).Affects = "+10 Str +50 Fire Res -6 Dmg Taken"
            Case "The Gladiator's Bane"
                ' All four attributes take the same -3. The texts in this block call that pattern
                ' "All Attributes", and several later cases repeat it with other numbers.
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -3
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -3
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -3
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -3
                ' A penalty item can still reduce damage taken. The 2 is stored as a positive
                ' number, and every fixed LessDmgTaken in this block is positive.
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 2
                ItemList(ItemNo).Affects = "-3 All Attributes -2 Dmg Taken"
            Case "Leather of Aut"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ' The text lists the three stored values in the same order and with the same
                ' signs. Because Affects is a fixed string, changing any of the three lines above
                ' needs a matching edit here.
                ItemList(ItemNo).Affects = "+5 Str -5 Mag +5 Dex"
            Case "Naj's Light Plate"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 20
                ' The same 20 goes into the fire, lightning and magic fields, which the text
                ' shortens to "All Res". The three fields must be changed together to keep that
                ' label accurate.
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ' IncSpellLvl counts whole spell levels, the same field TnAddPrefixInfo prints as
                ' "+n Spell Levels". So 1 here is one extra level, not a percentage.
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
                ItemList(ItemNo).Affects = "+5 Mag +20 Mana +20 All Res +1 Spell Lvl"
            Case "Nightscape"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 3
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemList(ItemNo).Affects = "+3 Dex +20 All Res Fastest Hit Rec Reduced Light Radius"
            Case "The Rainbow Cloak"
                ' Four attribute lines with the same value make up "+1 All Attributes". IncLife 5
                ' is a separate field and appears on its own as "+5 Life".
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 1
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 1
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 1
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 1
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 5
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemList(ItemNo).Affects = "+1 All Attributes +5 Life +10 All Res"
            Case "Scavenger Carapace"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 25
                ' At 15, this is the largest fixed LessDmgTaken in this block. The rolled ones,
                ' Wicked Axe and Fool's Crest, reach at most 6.
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 15
                ItemList(ItemNo).Affects = "+5 Dex +25 Lightning Res -15 Dmg Taken"
            ' When the type was drawn above, that draw has already advanced the shared ItemRand
            ' before this case rolls. Adding or removing a draw therefore shifts every later roll
            ' in the sequence.
            Case "Sparking Mail"
                ' Rolled once when the item is created and stored in its ItemAff entry, so each
                ' item keeps its own value; here 4 to 10.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = Ran.Next(4, 11)
                ItemList(ItemNo).Affects = "+1-10 Lightning Dmg"
            Case "Torn Flesh of Souls"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 10
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
                ItemList(ItemNo).Affects = "+10 Vit -1 Dmg Taken"
            Case "Wisdom's Wrap"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 25
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
                ItemList(ItemNo).Affects = "+5 Mag +10 Mana +20 All Res +1 Spell Lvl"
            Case "Armor of Gloom"
                ' Negative values are stored as given; nothing in this routine bounds them.
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -100
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -100
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -100
                ItemList(ItemNo).Affects = "All Res = 0 -20% Light Radius"
            ' Text only; this case sets no ItemAff field, so the item's stats are whatever the
            ' defaults gave.
            Case "Bone Chain Armor"
                ItemList(ItemNo).Affects = "+60 AC vs Undead"
            ' Text only; no ItemAff field is set.
            Case "Demon Plate Armor"
                ItemList(ItemNo).Affects = "+60 AC vs Demons"
            Case "Aguinara's Hatchet"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 75
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
                ItemList(ItemNo).Affects = "+5 Mag +75 Magic Res +1 Spell Lvl"
            Case "Bloodslayer"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ' PercentDamage holds a whole percentage, as the prefix code shows by printing
                ' this field after "% To Damage". 100 reads as +100% Dam. The demon bonus in the
                ' text has no field in this case.
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ' A negative IncSpellLvl takes a level away. This -1 is the counterpart of the +1
                ' that cases such as Naj's Light Plate give.
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = -1
                ItemList(ItemNo).Affects = "-5 All Attributes +100% Dam +200% Dam vs Demons -1 Spell Lvl"
            Case "The Butcher's Cleaver"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemList(ItemNo).Affects = "+10 Str"
            Case "The Celestial Axe"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -15
                ' Penalties and bonuses are stored in independent fields. The -15 Str and +15 Life
                ' here are not netted against each other anywhere in this routine.
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 15
                ' This text matches the three stored values one for one, in order and sign. It is
                ' the pattern to follow when a case's numbers are edited.
                ItemList(ItemNo).Affects = "-15 Str +15 Life +15% To Hit"
            Case "Hellslayer"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 8
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 8
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 25
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -25
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemList(ItemNo).Affects = "+8 Str +15 Life +15% To Hit"
            Case "The Mangler"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
                ItemList(ItemNo).Affects = "-5 Mag -5 Dex -10 Mana +200% Dam"
            Case "Messerschmidt's Reaver"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -50
                ' IncDamage is a flat amount and PercentDamage a percentage. They are separate
                ' fields, so a flat +15 and a +200% sit on the same item at once.
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
                ' 5 to 12.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = Ran.Next(5, 13)
                ItemList(ItemNo).Affects = "+5 All Attributes -50 Life +15 Dam +200% Dam +1-12 Fire Dam"
            Case "Sharp Beak"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -10
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 20
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -10
                ItemList(ItemNo).Affects = "-10 Mag +20 Life -10 Mana"
            Case "Stonecleaver"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 30
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 40
                ItemList(ItemNo).Affects = "+30 Life +20% To Hit +50% Dam +40 Lightning Res"
            Case "Wicked Axe"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 30
                ' 1 to 6.
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = Ran.Next(1, 7)
                ItemList(ItemNo).Affects = "+10 Dex -10 Vit +30% To Hit -1-6 Dmg Taken"
            Case "The Blackoak Bow"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 50
                ItemList(ItemNo).Affects = "+10 Dex +10 Vit +50% Dam -10% Light Radius"
            Case "Bow of the Dead"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -3
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 4
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 10
                ItemList(ItemNo).Affects = "-3 Vit +4 Dex +10% To Hit -20% Light Radius"
            Case "The Celestial Bow"
                ' IncDamage is the flat field, so 2 here means +2 damage, unlike a percentage in
                ' PercentDamage.
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 2
                ItemList(ItemNo).Affects = "+2 Dam"
            Case "Deadly Hunter"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ' "+200% Dam vs Demons" lives only in this text. No field set here carries a bonus
                ' limited to demons.
                ItemList(ItemNo).Affects = "-5 Mag +20% To Hit +200% Dam vs Demons"
            Case "Eaglehorn"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemList(ItemNo).Affects = "+20 Dex +50% To Hit +100% Dam"
            Case "Flamedart"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ' FireRes and FireDam are separate fields, so one item can both resist fire (40)
                ' and deal rolled fire damage.
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 40
                ' 2 to 6.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = Ran.Next(2, 7)
                ItemList(ItemNo).Affects = "+20% To Hit +40 Fire Res +1-6 Fire Dam"
            Case "Fleshstinger"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 40
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 80
                ItemList(ItemNo).Affects = "+15 Dex +40% To Hit +80% Dam"
            Case "The Needler"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 50
                ItemList(ItemNo).Affects = "+50% To Hit Fast Attack"
            Case "The Rift Bow"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -3
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 2
                ItemList(ItemNo).Affects = "-3 Dex +2 Dam Random Speed Arrows"
            Case "Windforce"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
                ItemList(ItemNo).Affects = "+5 Str +200% Dam Knock Back Enemies"
            Case "Blitzen"
                ' 10 to 15, since 16 is excluded.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = Ran.Next(10, 16)
                ItemList(ItemNo).Affects = "+10-15 Lightning Dam"
            Case "Flambeau"
                ' 15 to 20, since 21 is excluded.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = Ran.Next(15, 21)
                ItemList(ItemNo).Affects = "+15-20 Fire Dam"
            ' Text only; no ItemAff field is set.
            Case "Gnat Sting"
                ItemList(ItemNo).Affects = "Multiple Arrows Quick Attack"
            Case "Baranar's Star"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -4
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 4
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 12
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 80
                ItemList(ItemNo).Affects = "-4 Dex +4 Vit +12% To Hit +80% Dam Quick Attack"
            Case "The Celestial Star"
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 10
                ItemList(ItemNo).Affects = "+10 Dam +20% Light Radius"
            Case "Civerb's Cudgel"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemList(ItemNo).Affects = "-2 Mag -5 Dex +200% Dam vs Demons"
            Case "Crackrust"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 15
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 15
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 50
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = -1
                ' "All Attribs" is only a shorter spelling in the display text. Nothing in this
                ' routine reads Affects back, so the wording has no effect on the stored stats.
                ItemList(ItemNo).Affects = "+2 All Attribs +15 All Res +50% Dam -1 Spell Lvl"
            Case "The Cranium Basher"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 15
                ' At -150, this is the largest mana penalty set in this block. Like other negative
                ' values, it is written straight into IncMana.
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -150
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 5
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 5
                ItemList(ItemNo).Affects = "+15 Str -150 Mana +20 Dam +5 All Res"
            Case "Dreamflange"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 30
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 50
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 50
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
                ItemList(ItemNo).Affects = "+30 Mag +50 Mana +50 Magic Res +1 Spell Lvl +20% Light Radius"
            Case "Gnarled Root"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ' At 300, this is the highest PercentDamage in this block. As a whole percentage
                ' it reads as +300% Dam.
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 300
                ItemList(ItemNo).Affects = "+5 Mag +10 Dex +20% To Hit +10 All Res +300% Dam"
            Case "Hammer of Jholm"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 3
                ' A percentage roll, 4 to 10.
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = Ran.Next(4, 11)
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 15
                ' The text shows the roll's full range, 4-10, not the value this item actually
                ' stored. Two Hammers of Jholm with different rolls show the same string.
                ItemList(ItemNo).Affects = "+3 Str +4-10% Dam +15% To Hit"
            Case "Lightforge"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 8
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 8
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 8
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 8
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 150
                ' 10 to 20.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = Ran.Next(10, 21)
                ItemList(ItemNo).Affects = "+8 All Attributes +25% To Hit +150% Dam +10-20 Fire Dam"
            Case "Schaefer's Hammer"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 75
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 30
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = -100
                ' 15 to 50.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = Ran.Next(15, 51)
                ItemList(ItemNo).Affects = "+50 Life +75 Lightning Res +30% To Hit -100% Dam +15-50 Lightning Dam +10% Light Raduis"
            Case "Thunderclap"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 30
                ' 3 to 6.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = Ran.Next(3, 7)
                ItemList(ItemNo).Affects = "+20 Str +30 Lightning Res +3-6 Lightning Dam +20% Light Radius"
            Case "Fool's Crest"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -4
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -4
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -4
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -4
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 100
                ' 1 to 6.
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = Ran.Next(1, 7)
                ' 1 to 3.
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = Ran.Next(1, 4)
                ItemList(ItemNo).Affects = "-4 All Attributes +100 Life -1-6 Dam Taken +1-3 Dam"
            Case "Gotterdamerung"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 20
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 20
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -100
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -100
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -100
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 4
                ItemList(ItemNo).Affects = "+20 All Attributes All Res = 0 -4 Dam Taken -40% Light Radius"
            Case "Harlequin Crest"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 7
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 7
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
                ItemList(ItemNo).Affects = "+2 All Attributes +7 Mana + 7 Life -1 Dam Taken"
            Case "Helm of Sprits"
                ' The label is spelled "Sprits", so an ItType must use exactly that spelling to
                ' reach this case. Any other spelling falls through the Select with default stats
                ' and no Affects text.
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = 5
                ItemList(ItemNo).Affects = "+5% Steal Life"
            Case "Overlord's Helm"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -20
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 15
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemList(ItemNo).Affects = "+20 Str -20 Mag +15 Dex +5 Dex"
            Case "Royal Circlet"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 40
                ItemList(ItemNo).Affects = "+10 All Attributes +40 Mana +10% Light Radius"
            Case "Thinking Cap"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 30
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ' With 2, this is the largest spell-level bonus in this block. The other cases
                ' that set IncSpellLvl use 1 or -1.
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 2
                ItemList(ItemNo).Affects = "+30 Mana +20 All Res +2 Spell Lvl"
            Case "The Undead Crown"
                ' 4 to 14.
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = Ran.Next(4, 15)
                ItemList(ItemNo).Affects = "+4-14% Steal Life"
            Case "Veil of Steel"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 15
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 15
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -30
                ' This is the only case here that sets PercentAC, the field that the armour-class
                ' prefixes fill in TnAddPrefixInfo.
                ItemAff(ItemList(ItemNo).MagNo).PercentAC = 60
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 50
                ItemList(ItemNo).Affects = "+15 Str +15 Vit -30 Mana +60% AC +50 All Res -20% Light Radius"
            Case "The Bleeder"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 30
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemList(ItemNo).Affects = "+30 Mana -10 Life +20 Magic Res"
            Case "Bramble"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -2
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 3
                ItemList(ItemNo).Affects = "-2 All Attributes +10 Mana +3 Dam"
            Case "Constricting Ring"
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 75
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 75
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 75
                ItemList(ItemNo).Affects = "+75 All Res Continuous Dam while worn"
            Case "Empyrean Band"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemList(ItemNo).Affects = "+2 All Attributes Fast Hit Rec Half Trap Dam +20% Light Radius"
            Case "Optic Amulet"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
                ItemList(ItemNo).Affects = "+5 Mag +20 Lightning Res -1 Dam Taken +20% Light Radius"
            Case "Ring of Engagement"
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 2
                ' 1 to 3.
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = Ran.Next(1, 4)
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 13
                ItemList(ItemNo).Affects = "-2 Dam Taken +1-3 Dam Damages Enemy Armour"
            Case "Ring of Regha"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -3
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -3
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemList(ItemNo).Affects = "-3 Str +10 Mag -3 Dex +10 Magic Res +10% Light Radius"
            Case "Ring of Truth"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 10
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
                ItemList(ItemNo).Affects = "+10 Life +10 All Res -1 Dam Taken"
            Case "Amulet of Warding"
                ' At -100, this is the largest life penalty set in this block. It is paired with
                ' +40 in all three resistances.
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -100
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 40
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 40
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 40
                ItemList(ItemNo).Affects = "-100 Life +40 All Res"
            ' Text only; no ItemAff field is set.
            Case "Acolytes Amulet"
                ItemList(ItemNo).Affects = "Half Mana moved to Life"
            Case "Giant's Knuckle"
                ' This case and the other 60 / -30 rings trade one attribute for another. Each
                ' pair is two separate assignments, and nothing keeps them in step if one is
                ' edited.
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 60
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -30
                ItemList(ItemNo).Affects = "+60 Str -30 Dex"
            ' Text only; no ItemAff field is set.
            Case "Gladiators Ring"
                ItemList(ItemNo).Affects = "Half Life moved to Mana"
            Case "Karik's Ring"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -30
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 60
                ItemList(ItemNo).Affects = "-30 Mag +60 Vit"
            Case "Mercurial Ring"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -30
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 60
                ItemList(ItemNo).Affects = "-30 Str +60 Dex"
            Case "Ring of Magma"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -30
                ' The three resistance rings each put +60 in one resistance and -30 in the other
                ' two. The text order differs from case to case, so each string must be checked
                ' against its own three lines.
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 60
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -30
                ItemList(ItemNo).Affects = "-30 Magic Res +60 Fire Res -30 Lightning Res"
            Case "Ring of the Mystics"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 60
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -30
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -30
                ItemList(ItemNo).Affects = "+60 Magic Res -30 Fire Res -30 Lightning Res"
            Case "Ring of Thunder"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -30
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -30
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 60
                ItemList(ItemNo).Affects = "-30 Magic Res -30 Fire Res +60 Lightning Res"
            Case "Xorine's Ring"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -30
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 60
                ItemList(ItemNo).Affects = "-30 Str +60 Mag"
            Case "Blackoak Shield"
                ' Blackoak Shield has the same +10 Dex and -10 Vit as The Blackoak Bow, but each
                ' case sets its own fields, so editing one leaves the other unchanged.
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -10
                ItemList(ItemNo).Affects = "+10 Dex -10 Vit -10% Light Radius"
            Case "The Deflector"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = -20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = -5
                ' Negative percentages are stored as they are: -20 lowers PercentDamage and -5
                ' lowers PercentToHit, as the text shows.
                ItemList(ItemNo).Affects = "+10 All Res -20% Dam -5% To Hit"
            Case "Dragon's Breach"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 25
                ItemList(ItemNo).Affects = "+5 Str -5 Mag +25 Fire Res"
            Case "Holy Defender"
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 2
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemList(ItemNo).Affects = "-2 Dmg Taken +20 Fire Res Fast Block"
            Case "Split Skull Shield"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 10
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemList(ItemNo).Affects = "+10 Life +2 Str -10% Light Radius"
            Case "Stormshield"
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 4
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemList(ItemNo).Affects = "-4 Dmg Taken +10 Str Fast Block"
            Case "Gleamsong"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 25
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -3
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -3
                ' This overwrites the 0 set before the Select. Each Cast case carries its own
                ' Count, so moving a value between cases would attach it to the wrong item.
                ItemList(ItemNo).Count = 76
                ItemList(ItemNo).Affects = "+25 Mana -3 Str -3 Vit Cast Phasing"
            Case "Immolator"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ' FireDam is fixed at 4 and not rolled, so every Immolator gets the same fire
                ' damage, unlike Flamedart or Inferno.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = 4
                ItemList(ItemNo).Affects = "+10 Mana -5 Vit +20 Fire Res +4 Fire Dam"
            Case "Mindcry"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 15
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 15
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 15
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 15
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
                ' Count is written after the stats and before Affects. No line in this case reads
                ' another, so the order of these lines does not change the result, unlike Ice
                ' Shank.
                ItemList(ItemNo).Count = 69
                ItemList(ItemNo).Affects = "+15 Mag +15 All Res +1 Spell Lvl Cast Guardian"
            Case "Naj's Puzzler"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 20
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -25
                ' Because the Count line runs last in the switch for this type, it always replaces
                ' the 0 set above for a Naj's Puzzler.
                ItemList(ItemNo).Count = 57
                ItemList(ItemNo).Affects = "+20 Mag +10 Dex +20 All Res -25 Life Cast Teleport"
            Case "The Protector"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 5
                ' 1 to 3.
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = Ran.Next(1, 4)
                ItemList(ItemNo).Count = 86
                ItemList(ItemNo).Affects = "+5 Vit -5 Dmg Taken +1-3 Dam Cast Healing"
            Case "Rod of Onan"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemList(ItemNo).Count = 50
                ItemList(ItemNo).Affects = "+5 All Attributes +100% Dam Cast Golem"
            Case "Staff of Shadows"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 60
                ItemList(ItemNo).Affects = "-10 Mag +10% To Hit +60% Dam -20% Light Radius Quick Attack"
            Case "Storm Spire"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ' 4 to 8.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = Ran.Next(4, 9)
                ItemList(ItemNo).Affects = "+10 Str -10 Mag +50 Lightning Res +2-8 Lightning Dam"
            Case "Thundercall"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 35
                ' 4 to 10.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = Ran.Next(4, 11)
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 30
                ItemList(ItemNo).Count = 76
                ItemList(ItemNo).Affects = "+35% To Hit +1-10 Lightning Dam +30 Lightning Res +20% Light Radius Cast Lightning"
            Case "Black Razor"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 150
                ItemList(ItemNo).Affects = "+2 Vit +150% Dam"
            Case "The Bonesaw"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -10
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 10
                ItemList(ItemNo).Affects = "+10 Str -5 Dex -5 Mag +10 Life -10 Mana +10 Dam"
            Case "The Defender"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = -5
                ItemList(ItemNo).Affects = "+5 Vit -5% To Hit"
            Case "Doombringer"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -25
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 250
                ItemList(ItemNo).Affects = "-5 All Attributes -25 Life +25% To Hit +250% Dam -20% Light Radius"
            Case "The Executioner's Blade"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 150
                ItemList(ItemNo).Affects = "-10 Life +150% Dam -10% Light Radius"
            Case "The Falcon's Talon"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = -33
                ItemList(ItemNo).Affects = "+10 Dex +20% To Hit -33% Dam Fastest Attack"
            Case "Gibbous Moon"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 25
                ItemList(ItemNo).Affects = "+2 All Attributes +15 Mana +25% Dam -30% Light Radius"
            Case "Gonnagal's Dirk"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 4
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 25
                ItemList(ItemNo).Affects = "-5 Dex +4 Dam +25 Fire Res Fast Attack"
            Case "The Grandfather"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 70
                ItemList(ItemNo).Affects = "+5 All Attributes +20 Life +20% To Hit +70% Dam"
            Case "Griswold's Edge"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -20
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ' 4 to 10.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = Ran.Next(4, 11)
                ItemList(ItemNo).Affects = "-20 Life +20 Mana +25% To Hit +1-10 Fire Dam Fast Attack Knocks Target Back"
            Case "The Grizzly"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
                ItemList(ItemNo).Affects = "+20 Str -5 Vit +200% Dam Knocks Target Back"
            ' The label has no apostrophe, "Gryphons Claw", as do "Acolytes Amulet" and
            ' "Gladiators Ring". A name passed in with an apostrophe matches none of them.
            Case "Gryphons Claw"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemList(ItemNo).Affects = "-2 Mag -5 Dex +100% Dam"
            Case "Ice Shank"
                ' This gives 5 to 10. The roll must be stored before the Affects line reads it
                ' back to build the text; a roll of 7, for example, gives "+7 Str +40 Fire Res".
                ItemAff(ItemList(ItemNo).MagNo).IncStr = Ran.Next(5, 11)
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 40
                ItemList(ItemNo).Affects = "+" & ItemAff(ItemList(ItemNo).MagNo).IncStr & " Str +40 Fire Res"
            Case "Inferno"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 75
                ' 5 to 12.
                ItemAff(ItemList(ItemNo).MagNo).FireDam = Ran.Next(5, 13)
                ItemList(ItemNo).Affects = "+20 Mana +75 Fire Res +1-12 Fire Dam +20% Light Radius"
            Case "Lightsabre"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ' 4 to 10.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = Ran.Next(4, 11)
                ItemList(ItemNo).Affects = "+20% To Hit +50 Lightning Res +1-10 Lightning Dam +20% Light Radius"
            Case "Shadowhawk"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 15
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 5
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = 5
                ItemList(ItemNo).Affects = "+15% To Hit +5 All Res +5% Steal Life -20% Light Radius"
            Case "Wizardspike"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 15
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 35
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 15
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 15
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 15
                ItemList(ItemNo).Affects = "+15 Mag +35 Mana +25% To Hit +15 All Res"
            Case "Diamondedge"
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemList(ItemNo).Affects = "+50 Lightning Res +50% To Hit +100% Dam"
            Case "Eater of Souls"
                ' This is the only case that sets both PercentStealLife and PercentStealMana, each
                ' to 5.
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentStealMana = 5
                ItemList(ItemNo).Affects = "+50 Life +5% Steal Life +5% Steal Mana Causes constant Dam when worn"
            Case "Shirotachi"
                ' Unlike the rolled lightning cases such as Sparking Mail and Blitzen, this
                ' LightningDam is a constant 6, so every Shirotachi stores the same value.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = 6
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 13
                ItemList(ItemNo).Affects = "+6 Lightning Dam Penetrates Target's Armor Fastest Attack"
        End Select
    End Sub

End Module
End Namespace
