''' <summary>
''' Holds a table of 34 spell entries and the player's chosen spell, and turns that table into mana
''' costs, damage or healing ranges, cast effects and loaded images. InitSpells must run first: it
''' sizes Spells and fills the fixed data, and every other method indexes that array. AddSpell,
''' reached through ReadBook, raises a spell's level and recomputes its derived fields. CastSpell
''' and WriteActiveSpellData both work on ActiveSpell, with the same cost formula and the
''' GetSpellMin and GetSpellMax pair. SaveSpells and LoadSpells keep the header values and part of
''' each spell row in Spell.dia, while the two image loaders fill CharMagic and ActSpellPics.
''' </summary>
Public Class Magic
    ''' <summary>
    ''' Sized to indices 0 to 33 by InitSpells, where entry 0 only gets a name. The spell numbers
    ''' tested in CastSpell, GetSpellMin and GetSpellMax are indices into this array.
    ''' </summary>
    Public Spells() As SpellStruct
    ''' <summary>
    ''' Index into Spells of the selected spell, or -1 for none. WriteActiveSpellData and
    ''' LoadCharMagRangedPics test for -1, but CastSpell indexes Spells with it directly, so it must
    ''' be a valid index there.
    ''' </summary>
    Public ActiveSpell As SByte = -1
    ''' <summary>
    ''' Part of the file name of the character's casting sheet in LoadCharMagPics; stored as the
    ''' second header field of Spell.dia.
    ''' </summary>
    Public CharMagPrefix As String
    ''' <summary>
    ''' Stored as the third header field of Spell.dia.
    ''' </summary>
    Public MagRangedPic As String
    '----------------------------
    Public CharMagFrames As Byte
    ''' <summary>
    ''' One image per missile frame of the active spell, SpellFrames + 1 slots, filled by
    ''' LoadCharMagRangedPics.
    ''' </summary>
    Public ActSpellPics() As Image
    ''' <summary>
    ''' Cropped casting frames, one slot per frame kept after FrameSkip thinning.
    ''' </summary>
    Public CharMagic() As Image

    ''' <summary>
    ''' One spell's record. Art and cost data come from InitSpells, and type, level, duration,
    ''' range, speed and Blockable are set by AddSpell or restored by LoadSpells.
    ''' </summary>
    Structure SpellStruct
        Dim SpellName As String
        Dim SpellPic As Byte
        Dim SpellType As String
        Dim SpellLvl As Byte
        Dim Duration As Integer
        Dim Range As Byte
        Dim Speed As Short
        Dim Blockable As Boolean
        Dim PicName As String
        Dim RangedPic As String
        ''' <summary>
        ''' Highest missile frame number: frames 0 through SpellFrames are loaded, so 15 means 16
        ''' images.
        ''' </summary>
        Dim SpellFrames As Byte
        Dim ManaCost As Byte
        ''' <summary>
        ''' Mana taken off ManaCost for each level above 1, before the class discount in CastSpell.
        ''' </summary>
        Dim ManaSLvlDec As Double
        ''' <summary>
        ''' Floor applied after every reduction, so the charged cost never drops below it.
        ''' </summary>
        Dim MinManaCost As Byte
    End Structure
    ''' <summary>
    ''' ReDim discards any earlier levels and loaded data, so this must run before LoadSpells, not
    ''' after it. Spells with no missile leave RangedPic empty or unset (Nothing compares equal to
    ''' "" in VB), which LoadCharMagRangedPics treats as nothing to load.
    ''' </summary>
    Public Sub InitSpells()
        ReDim Spells(33)
        Spells(0).SpellName = "Skill"
        Spells(1).SpellName = "Firebolt" : Spells(1).SpellPic = 0 : Spells(1).PicName = "f" : Spells(1).RangedPic = "Missiles\Fireball\Fire" : Spells(1).SpellFrames = 15 : Spells(1).ManaCost = 6 : Spells(1).ManaSLvlDec = 0.5 : Spells(1).MinManaCost = 3
        Spells(2).SpellName = "Charged Bolt" : Spells(2).SpellPic = 38 : Spells(2).PicName = "l" : Spells(2).RangedPic = "Missiles\Lght\Lght" : Spells(2).SpellFrames = 7 : Spells(2).ManaCost = 6 : Spells(2).ManaSLvlDec = 0 : Spells(2).MinManaCost = 6
        Spells(3).SpellName = "Holy Bolt" : Spells(3).SpellPic = 41 : Spells(3).PicName = "f" : Spells(3).RangedPic = "Missiles\Holy\Holy" : Spells(3).SpellFrames = 15 : Spells(3).ManaCost = 7 : Spells(3).ManaSLvlDec = 1 : Spells(3).MinManaCost = 3
        ' The cost reads the character's level, so Diablo.Cr.CharVar must be filled before this
        ' runs. SpellLvl is still 0 here, so both fields start at 8 + 2 * Level (18 at level 5)
        ' and must fit in a Byte.
        Spells(4).SpellName = "Healing" : Spells(4).SpellPic = 1 : Spells(4).PicName = "q" : Spells(4).RangedPic = "" : Spells(4).SpellFrames = 0 : Spells(4).ManaCost = 8 + (2 * Diablo.Cr.CharVar.Level) - (3 * Spells(4).SpellLvl) : Spells(4).ManaSLvlDec = 0 : Spells(4).MinManaCost = 8 + (2 * Diablo.Cr.CharVar.Level) - (3 * Spells(4).SpellLvl)
        Spells(5).SpellName = "Heal Other" : Spells(5).SpellPic = 9 : Spells(5).PicName = "q" : Spells(5).RangedPic = "" : Spells(5).SpellFrames = 0 : Spells(5).ManaCost = 8 + (2 * Diablo.Cr.CharVar.Level) - (3 * Spells(5).SpellLvl) : Spells(5).ManaSLvlDec = 0 : Spells(5).MinManaCost = 8 + (2 * Diablo.Cr.CharVar.Level) - (3 * Spells(5).SpellLvl)
        Spells(6).SpellName = "Inferno" : Spells(6).SpellPic = 14 : Spells(6).PicName = "f" : Spells(6).RangedPic = "Missiles\Inferno\Inferno" : Spells(6).SpellFrames = 19 : Spells(6).ManaCost = 11 : Spells(6).ManaSLvlDec = 1 : Spells(6).MinManaCost = 6
        Spells(7).SpellName = "Resurrect" : Spells(7).SpellPic = 40 : Spells(7).PicName = "q" : Spells(7).RangedPic = "" : Spells(7).SpellFrames = 0 : Spells(7).ManaCost = 0 : Spells(7).ManaSLvlDec = 0 : Spells(7).MinManaCost = 0
        Spells(8).SpellName = "Fire Wall" : Spells(8).SpellPic = 5 : Spells(8).PicName = "f" : Spells(8).RangedPic = "Missiles\FWall\FWall" : Spells(8).SpellFrames = 11 : Spells(8).ManaCost = 28 : Spells(8).ManaSLvlDec = 2 : Spells(8).MinManaCost = 16
        Spells(9).SpellName = "Telekinesis" : Spells(9).SpellPic = 39 : Spells(9).PicName = "q" : Spells(9).RangedPic = "" : Spells(9).SpellFrames = 0 : Spells(9).ManaCost = 15 : Spells(9).ManaSLvlDec = 2 : Spells(9).MinManaCost = 8
        Spells(10).SpellName = "Lightning" : Spells(10).SpellPic = 2 : Spells(10).PicName = "l" : Spells(10).RangedPic = "Missiles\Lght\Lght" : Spells(10).SpellFrames = 7 : Spells(10).ManaCost = 10 : Spells(10).ManaSLvlDec = 1 : Spells(10).MinManaCost = 6
        Spells(11).SpellName = "Town Portal" : Spells(11).SpellPic = 6 : Spells(11).PicName = "q" : Spells(11).ManaCost = 35 : Spells(11).ManaSLvlDec = 3 : Spells(11).MinManaCost = 18
        Spells(12).SpellName = "Flash" : Spells(12).SpellPic = 3 : Spells(12).PicName = "q" : Spells(12).RangedPic = "Missiles\Flash\Flash" : Spells(12).SpellFrames = 16 : Spells(12).ManaCost = 30 : Spells(12).ManaSLvlDec = 2 : Spells(12).MinManaCost = 16
        Spells(13).SpellName = "Stone Curse" : Spells(13).SpellPic = 7 : Spells(13).PicName = "q" : Spells(13).RangedPic = "" : Spells(13).SpellFrames = 0 : Spells(13).ManaCost = 60 : Spells(13).ManaSLvlDec = 3 : Spells(13).MinManaCost = 40
        Spells(14).SpellName = "Phasing" : Spells(14).SpellPic = 27 : Spells(14).PicName = "q" : Spells(14).RangedPic = "" : Spells(14).SpellFrames = 0 : Spells(14).ManaCost = 12 : Spells(14).ManaSLvlDec = 2 : Spells(14).MinManaCost = 4
        Spells(15).SpellName = "Mana Shield" : Spells(15).SpellPic = 12 : Spells(15).PicName = "q" : Spells(15).ManaCost = 33 : Spells(15).ManaSLvlDec = 0 : Spells(15).MinManaCost = 33
        Spells(16).SpellName = "Elemental" : Spells(16).SpellPic = 37 : Spells(16).PicName = "f" : Spells(16).ManaCost = 35 : Spells(16).ManaSLvlDec = 2 : Spells(16).MinManaCost = 20
        Spells(17).SpellName = "Fireball" : Spells(17).SpellPic = 11 : Spells(17).PicName = "f" : Spells(17).RangedPic = "Missiles\Fireball\Fire" : Spells(17).SpellFrames = 15 : Spells(17).ManaCost = 16 : Spells(17).ManaSLvlDec = 1 : Spells(17).MinManaCost = 10
        Spells(18).SpellName = "Flame Wave" : Spells(18).SpellPic = 13 : Spells(18).PicName = "f" : Spells(18).ManaCost = 35 : Spells(18).ManaSLvlDec = 3 : Spells(18).MinManaCost = 20
        Spells(19).SpellName = "Chain Lightning" : Spells(19).SpellPic = 15 : Spells(19).PicName = "l" : Spells(19).ManaCost = 30 : Spells(19).ManaSLvlDec = 1 : Spells(19).MinManaCost = 18
        Spells(20).SpellName = "Guardian" : Spells(20).SpellPic = 17 : Spells(20).PicName = "f" : Spells(20).ManaCost = 50 : Spells(20).ManaSLvlDec = 2 : Spells(20).MinManaCost = 30
        Spells(21).SpellName = "Nova" : Spells(21).SpellPic = 10 : Spells(21).PicName = "l" : Spells(21).ManaCost = 60 : Spells(21).ManaSLvlDec = 3 : Spells(21).MinManaCost = 36
        Spells(22).SpellName = "Golem" : Spells(22).SpellPic = 20 : Spells(22).PicName = "f" : Spells(22).ManaCost = 100 : Spells(22).ManaSLvlDec = 6 : Spells(22).MinManaCost = 60
        Spells(23).SpellName = "Teleport" : Spells(23).SpellPic = 19 : Spells(23).PicName = "q" : Spells(23).RangedPic = "" : Spells(23).ManaCost = 35 : Spells(23).ManaSLvlDec = 3 : Spells(23).MinManaCost = 15
        Spells(24).SpellName = "Apocalypse" : Spells(24).SpellPic = 11 : Spells(24).PicName = "f" : Spells(24).ManaCost = 150 : Spells(24).ManaSLvlDec = 6 : Spells(24).MinManaCost = 90
        Spells(25).SpellName = "Bone Spirit" : Spells(25).SpellPic = 29 : Spells(25).PicName = "q" : Spells(25).ManaCost = 24 : Spells(25).ManaSLvlDec = 1 : Spells(25).MinManaCost = 12
        Spells(26).SpellName = "Blood Star" : Spells(26).SpellPic = 35 : Spells(26).PicName = "q" : Spells(26).ManaCost = 25 : Spells(26).ManaSLvlDec = 2 : Spells(26).MinManaCost = 14
        Spells(27).SpellName = "Lightning Wall" : Spells(27).SpellPic = 11 : Spells(27).PicName = "l" : Spells(27).ManaCost = 28 : Spells(27).ManaSLvlDec = 2 : Spells(27).MinManaCost = 16
        Spells(28).SpellName = "Immolation" : Spells(28).SpellPic = 11 : Spells(28).PicName = "f" : Spells(28).ManaCost = 60 : Spells(28).ManaSLvlDec = 3 : Spells(28).MinManaCost = 35
        Spells(29).SpellName = "Warp" : Spells(29).SpellPic = 11 : Spells(29).PicName = "q" : Spells(29).RangedPic = "" : Spells(29).ManaCost = 35 : Spells(29).ManaSLvlDec = 3 : Spells(29).MinManaCost = 18
        Spells(30).SpellName = "Reflect" : Spells(30).SpellPic = 11 : Spells(30).PicName = "q" : Spells(30).ManaCost = 35 : Spells(30).ManaSLvlDec = 3 : Spells(30).MinManaCost = 15
        Spells(31).SpellName = "Berserk" : Spells(31).SpellPic = 11 : Spells(31).PicName = "q" : Spells(31).ManaCost = 35 : Spells(31).ManaSLvlDec = 3 : Spells(31).MinManaCost = 15
        Spells(32).SpellName = "Ring of Fire" : Spells(32).SpellPic = 11 : Spells(32).PicName = "f" : Spells(32).ManaCost = 28 : Spells(32).ManaSLvlDec = 2 : Spells(32).MinManaCost = 16
        Spells(33).SpellName = "Search" : Spells(33).SpellPic = 11 : Spells(33).PicName = "q" : Spells(33).RangedPic = "" : Spells(33).SpellFrames = 0 : Spells(33).ManaCost = 15 : Spells(33).ManaSLvlDec = 1 : Spells(33).MinManaCost = 1

        ' Leaves every entry at level 0, so the first AddSpell for a spell brings it to level 1.
        For i As Byte = 0 To 33
            Spells(i).SpellLvl = 0
        Next
    End Sub
    ''' <summary>
    ''' Takes the spell name from the item name by dropping its first eight characters, and a name
    ''' shorter than that throws. The rest must match an AddSpell case label exactly, and the sound
    ''' plays even when no case matches.
    ''' </summary>
    Public Sub ReadBook(ByVal ItemNo As Short)
        AddSpell(Diablo.It.ItemList(ItemNo).ItName.Substring(8, Diablo.It.ItemList(ItemNo).ItName.Length - 8))
        Diablo.Mn.SoundPlay("inv\readbook.wav")
    End Sub
    ''' <summary>
    ''' Each matched name raises that spell's level by one and recomputes its derived fields from
    ''' the new level. Names without a case, such as Heal Other or Town Portal, change nothing. The
    ''' Integer Duration fields round the floating result of /: a bolt stays at 0 through level 8,
    ''' where (4 + 6) / 20 = 0.5 rounds to even, and becomes 1 at level 9 (0.525).
    ''' </summary>
    Public Sub AddSpell(ByVal SpellName As String)
        Select Case SpellName
            Case "Firebolt"
                Spells(1).SpellType = "Fire"
                Spells(1).SpellLvl += 1
                Spells(1).Duration = (Spells(1).SpellLvl / 2 + 6) / 20
                Spells(1).Range = 99
                ' Speed uses the level of entry 17 (Fireball), 2 per level: 16 while Fireball is
                ' at level 0 and 20 at Fireball level 2.
                Spells(1).Speed = 16 + 2 * Spells(17).SpellLvl
                Spells(1).Blockable = True

            Case "Charged Bolt"
                Spells(2).SpellType = "Lightning"
                Spells(2).SpellLvl += 1
                Spells(2).Duration = (Spells(2).SpellLvl / 2 + 6) / 20
                ' Range is 3 at level 1 and grows by one per level.
                Spells(2).Range = 2 + Spells(2).SpellLvl
                Spells(2).Speed = 8
                Spells(2).Blockable = True

            Case "Holy Bolt"
                Spells(3).SpellType = "Fire"
                Spells(3).SpellLvl += 1
                Spells(3).Duration = (Spells(3).SpellLvl / 2 + 6) / 20
                Spells(3).Range = 99
                Spells(3).Speed = 16 + 2 * Spells(17).SpellLvl
                Spells(3).Blockable = True

            Case "Healing"
                Spells(4).SpellType = "Magic"
                Spells(4).SpellLvl += 1
                Spells(4).Duration = 1
                Spells(4).Range = 99
                Spells(4).Speed = 1
                Spells(4).Blockable = False
                ' Recomputed after the level rise: each spell level takes 3 off the cost, while
                ' each character level adds 2. Character level 5 at spell level 2 gives 8 + 10 - 6
                ' = 12, and the result must stay within Byte range.
                Spells(4).ManaCost = 8 + (2 * Diablo.Cr.CharVar.Level) - (3 * Spells(4).SpellLvl)
                Spells(4).MinManaCost = 8 + (2 * Diablo.Cr.CharVar.Level) - (3 * Spells(4).SpellLvl)

            Case "Inferno"
                Spells(6).SpellType = "Fire"
                Spells(6).SpellLvl += 1
                Spells(6).Duration = 1000
                Spells(6).Range = 3
                Spells(6).Speed = 1
                Spells(6).Blockable = False

            Case "Fire Wall"
                Spells(8).SpellType = "Fire"
                Spells(8).SpellLvl += 1
                ' Duration is an Integer. Level 1 gives 16000 and level 4 gives 40000.
                Spells(8).Duration = (8 + (8 * Spells(8).SpellLvl)) * 1000
                Spells(8).Range = 99
                Spells(8).Speed = 16 + 2 * Spells(17).SpellLvl
                Spells(8).Blockable = False

            Case "Telekinesis"
                Spells(9).SpellType = "Magic"
                Spells(9).SpellLvl += 1
                Spells(9).Duration = 1
                Spells(9).Range = 99
                Spells(9).Speed = 1
                Spells(9).Blockable = False

            Case "Lightning"
                Spells(10).SpellType = "Lightning"
                Spells(10).SpellLvl += 1
                Spells(10).Duration = (Spells(10).SpellLvl / 2 + 6) / 20
                Spells(10).Range = 99
                Spells(10).Speed = 32
                Spells(10).Blockable = False

            Case "Flash"
                Spells(12).SpellType = "Magic"
                Spells(12).SpellLvl += 1
                Spells(12).Duration = 1
                Spells(12).Range = 99
                Spells(12).Speed = 99
                Spells(12).Blockable = False

            Case "Stone Curse"
                Spells(13).SpellType = "Magic"
                Spells(13).SpellLvl += 1
                ' Level 1 gives 5600, and each level adds 800 until level 9 reaches 12000; the
                ' check below caps higher levels at that value.
                Spells(13).Duration = (4.8 + 0.8 * Spells(13).SpellLvl) * 1000
                If Spells(13).Duration > 12000 Then Spells(13).Duration = 12000
                Spells(13).Range = 99
                Spells(13).Speed = 99
                Spells(13).Blockable = False

            Case "Elemental"
                Spells(16).SpellType = "Fire"
                Spells(16).SpellLvl += 1
                Spells(16).Duration = 99
                Spells(16).Range = 99
                Spells(16).Speed = 16
                Spells(16).Blockable = True

            Case "Fireball"
                Spells(17).SpellType = "Fire"
                Spells(17).SpellLvl += 1
                Spells(17).Duration = 99
                Spells(17).Range = 99
                ' Firebolt, Holy Bolt and Fire Wall read this same level when they are added, so
                ' their speeds reflect the Fireball level at that moment.
                Spells(17).Speed = 16 + 2 * Spells(17).SpellLvl
                Spells(17).Blockable = True

            Case "Flame Wave"
                Spells(18).SpellType = "Fire"
                Spells(18).SpellLvl += 1
                Spells(18).Duration = 99
                Spells(18).Range = 99
                Spells(18).Speed = 16
                Spells(18).Blockable = True

            Case "Chain Lightning"
                Spells(19).SpellType = "Lightning"
                Spells(19).SpellLvl += 1
                Spells(19).Duration = (Spells(19).SpellLvl / 2 + 6) / 20
                ' Range is 3 at level 1 and grows by one per level.
                Spells(19).Range = 2 + Spells(19).SpellLvl
                Spells(19).Speed = 32
                Spells(19).Blockable = False

            Case "Apocalypse"
                Spells(24).SpellType = ""
                Spells(24).SpellLvl += 1
                Spells(24).Duration = 5
                Spells(24).Range = 99
                Spells(24).Speed = 99
                Spells(24).Blockable = True

            Case "Bone Spirit"
                Spells(25).SpellType = "Magic"
                Spells(25).SpellLvl += 1
                Spells(25).Duration = 1
                Spells(25).Range = 99
                Spells(25).Speed = 16
                Spells(25).Blockable = True

            Case "Blood Star"
                Spells(26).SpellType = "Magic"
                Spells(26).SpellLvl += 1
                Spells(26).Duration = 5
                Spells(26).Range = 99
                Spells(26).Speed = 16
                Spells(26).Blockable = True

        End Select
    End Sub
    ''' <summary>
    ''' Needs ActiveSpell not to be -1. The cost is computed first and charged only if the character
    ''' has enough mana, and the effect runs after the charge. Of all the spells, only Healing (4)
    ''' and Telekinesis (9) have an effect here.
    ''' </summary>
    Public Sub CastSpell()
        ' Local cost value, not the character's pool, which is Diablo.Cr.CharVar.CurrMana.
        Dim CurrMana As Byte = Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).ManaCost
        ' The cost falls by ManaSLvlDec for each level above 1 and never goes below 0. At level 0
        ' the factor is -1, so the cost rises by ManaSLvlDec instead. Fireball at level 3 gives 16
        ' - 1 * 2 = 14.
        CurrMana = Math.Max(0.0, CurrMana - Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).ManaSLvlDec * (Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).SpellLvl - 1))
        ' Class discount: prefix r pays three quarters and s half, and other prefixes pay in full.
        ' The product is rounded back into the Byte, so the Fireball cost of 14 becomes 10.5 and
        ' then 10 for r, and 7 for s.
        If Diablo.Cr.CharVar.CharPrefix = "r" Then
            CurrMana *= 0.75
        ElseIf Diablo.Cr.CharVar.CharPrefix = "s" Then
            CurrMana *= 0.5
        End If
        ' The floor overrides every discount: the s Fireball cost of 7 is raised to its
        ' MinManaCost of 10.
        If CurrMana < Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).MinManaCost Then CurrMana = Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).MinManaCost

        ' Not enough mana: the spell fails with a sound and nothing is charged.
        If CurrMana > Diablo.Cr.CharVar.CurrMana Then
            Diablo.Mn.SoundPlay(Diablo.Cr.CharVar.SoundPrefix & "\NoMana.wav")
            Exit Sub
        End If

        Diablo.Cr.CharVar.CurrMana -= CurrMana
        Diablo.Mn.DrawMainBottom(False)
        If ActiveSpell = 4 Then 'healing
            Dim r As New Random
            ' Random.Next excludes its upper bound, hence the + 1 so that GetSpellMax itself can
            ' be rolled. Any heal past MaxHP is then cut back.
            Diablo.Cr.CharVar.CurrHP += r.Next(GetSpellMin(4), GetSpellMax(4) + 1)
            If Diablo.Cr.CharVar.CurrHP > Diablo.Cr.CharVar.MaxHP Then Diablo.Cr.CharVar.CurrHP = Diablo.Cr.CharVar.MaxHP
            Diablo.Mn.DrawMainBottom(True)

        ElseIf ActiveSpell = 9 Then 'telekinesis
            ' Converts the ranged target point to a screen cell, then adds the screen's top-left
            ' map position to get map coordinates, which are held in Bytes.
            Dim Loc As Main.CellLoc = Diablo.Mn.ClickCell(Diablo.Mn.GameVars.RangedX, Diablo.Mn.GameVars.RangedY)
            Dim x As Byte = Diablo.Mn.GameVars.ScrLhsX + Loc.x
            Dim y As Byte = Diablo.Mn.GameVars.ScrTopY + Loc.y
            ' A monster on the target cell cancels the effect, but the mana is already spent.
            If Diablo.Mp.GetMapSquare(x, y).HasMonster = True Then Exit Sub
            ' Branches are tried in order, so loose treasure on a cell is picked up before any
            ' door or container there is used.
            If Diablo.Mp.GetMapSquare(x, y).Treasure Then
                ' The treasure leaves the map only when AddToInv returns True.
                If Diablo.Gm.AddToInv(Diablo.Mp.GetMapSquare(x, y).Treasure) = True Then
                    Diablo.Mp.MapList(x, y).Treasure = 0
                    Diablo.Mn.DrawMain(1)
                End If
            ElseIf Diablo.Mp.GetMapSquare(x, y).CellBg = 5 Then   'open door
                Diablo.Mn.SoundPlay("obj\dooropen.wav")
                Diablo.Mp.OpenDoor((x), (y))
                Diablo.Mn.DrawMain(1)
            ElseIf Diablo.Mp.GetMapSquare(x, y).CellBg = 6 Then   'close door
                Diablo.Mn.SoundPlay("obj\doorclos.wav")
                Diablo.Mp.CloseDoor((x), (y))
                Diablo.Mn.DrawMain(1)
            ElseIf Diablo.Mp.GetMapSquare(x, y).CellBg = 11 And Diablo.Mp.GetMapSquare(x, y).HasObject <> 13 Then   'Sarc
                Diablo.Mn.SoundPlay("obj\sarc.wav")
                Diablo.Mp.MapList(x, y).HasObject = 13
                Diablo.Mp.AddTreasure((x), (y), Diablo.It.GenerateContainerItem(2 * Diablo.Mn.GameVars.LevelNo, "Sarc", x, y))
                Diablo.Mn.DrawMain(1)
            ElseIf Diablo.Mp.GetMapSquare(x, y).HasObject = 1 Or Diablo.Mp.GetMapSquare(x, y).HasObject = 3 Or Diablo.Mp.GetMapSquare(x, y).HasObject = 5 Then
                Diablo.Mn.SoundPlay("obj\chest.wav")
                Diablo.Mp.MapList(x, y).HasObject += 1
                ' The item count comes from a roll of 1 to 1000, since the upper bound of Next is
                ' exclusive.
                Dim r As New Random : Dim ChestItemNo As Byte = Diablo.It.GetChestItemCount(r.Next(1, 1001), x, y)
                ' The loop is inclusive, so ChestItemNo + 1 items are added, and a count of 0
                ' still drops one item.
                For i As Byte = 0 To ChestItemNo
                    Diablo.Mp.AddTreasure(x, y, Diablo.It.GenerateContainerItem(Diablo.Mn.GameVars.LevelNo, "Chest", x, y))
                Next
                Diablo.Mn.DrawMain(1)
            ElseIf Diablo.Mp.GetMapSquare(x, y).HasObject = 9 Then
                Diablo.Mn.SoundPlay("obj\flipbook.wav")
                ' Codes 9 and 11 become 10 and 12 after use, so each shelf or stand gives one book
                ' item.
                Diablo.Mp.MapList(x, y).HasObject += 1
                Diablo.Mp.AddTreasure(x, y, Diablo.It.GenerateBookItem(Diablo.Mn.GameVars.LevelNo, "Shelf", x, y))
                Diablo.Mn.DrawMain(1)
            ElseIf Diablo.Mp.GetMapSquare(x, y).HasObject = 11 Then
                Diablo.Mn.SoundPlay("obj\flipscrl.wav")
                Diablo.Mp.MapList(x, y).HasObject += 1
                Diablo.Mp.AddTreasure(x, y, Diablo.It.GenerateBookItem(Diablo.Mn.GameVars.LevelNo, "Stand", x, y))
                Diablo.Mn.DrawMain(1)
            End If

        ElseIf ActiveSpell = 14 Then 'Phasing
        End If
    End Sub
    ''' <summary>
    ''' Draws the name, level, damage range and mana cost of ActiveSpell, and draws nothing when it
    ''' is -1. The mana figure repeats CastSpell's formula step by step, so the shown cost matches
    ''' the charged cost only while the two stay identical.
    ''' </summary>
    Public Sub WriteActiveSpellData()
        If ActiveSpell = -1 Then Exit Sub
        ' Centres the name on x = 88 by moving left 2 units per character: Firebolt, with 8
        ' characters, starts at 72.
        Diablo.Dr.WriteGametext(Spells(ActiveSpell).SpellName, 88 - (4 * (Spells(ActiveSpell).SpellName.Length / 2)), 27, 7, Color.White)
        Diablo.Dr.WriteGametext("Level:    " & (Spells(ActiveSpell).SpellLvl), 58, 39, 7, Color.White)
        Diablo.Dr.WriteGametext("Damage:  " & GetSpellMin(ActiveSpell) & " - " & GetSpellMax(ActiveSpell), 58, 51, 7, Color.White)
        Dim t As Byte = Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).ManaCost
        t = Math.Max(0.0, t - Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).ManaSLvlDec * (Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).SpellLvl - 1))
        If Diablo.Cr.CharVar.CharPrefix = "r" Then
            t *= 0.75
        ElseIf Diablo.Cr.CharVar.CharPrefix = "s" Then
            t *= 0.5
        End If
        If t < Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).MinManaCost Then t = Diablo.Ma.Spells(Diablo.Ma.ActiveSpell).MinManaCost
        Diablo.Dr.WriteGametext("Mana:    " & t, 58, 63, 7, Color.White)
    End Sub
    ''' <summary>
    ''' Lower end of the damage or healing roll for a spell index, returned as a Short. Indices with
    ''' no assignment (0, 7, 9, 11 and 13 to 33) return the default 0. Double results are rounded
    ''' when stored: Firebolt at level 2 with CurrMag 20 gives 1 + 2 + 2.5 = 5.5, stored as 6.
    ''' </summary>
    Public Function GetSpellMin(ByVal SpellType As Byte) As Short
        Select Case SpellType
            Case 1 'Firebolt
                GetSpellMin = 1 + (Spells(1).SpellLvl) + (Diablo.Cr.CharVar.CurrMag / 8)
            Case 2 'Charged bolt
                GetSpellMin = 1
            Case 3 'Holy bolt
                GetSpellMin = 9 + Diablo.Cr.CharVar.Level
            Case 4, 5 'healing, Heal other
                ' Only the prefixes w, r and s set a value, and any other prefix leaves 0.
                ' Character level 5 at spell level 1 gives 2 * 7 = 14 for w.
                If Diablo.Cr.CharVar.CharPrefix = "w" Then
                    GetSpellMin = 2 * (1 + Diablo.Cr.CharVar.Level + Spells(SpellType).SpellLvl)
                ElseIf Diablo.Cr.CharVar.CharPrefix = "r" Then
                    GetSpellMin = 1.5 * (1 + Diablo.Cr.CharVar.Level + Spells(SpellType).SpellLvl)
                ElseIf Diablo.Cr.CharVar.CharPrefix = "s" Then
                    GetSpellMin = 1 * (1 + Diablo.Cr.CharVar.Level + Spells(SpellType).SpellLvl)
                End If
            Case 6 'Inferno
                GetSpellMin = 3
            Case 8 'Fire wall
                GetSpellMin = 4 + (2 * Diablo.Cr.CharVar.Level)
            Case 10 'Lightning
                GetSpellMin = 4
            Case 11
            Case 12 'Flash
                ' Starts from the character level, multiplies it by 1.125 once per spell level,
                ' then by 1.5. Level 10 at spell level 2 gives 10 * 1.265625 * 1.5 = 18.98, stored
                ' as 19.
                Dim SpellDmg As Double = Diablo.Cr.CharVar.Level
                For i As Byte = 1 To Spells(12).SpellLvl
                    SpellDmg *= 1.125
                Next
                SpellDmg = 3 * SpellDmg / 2
                GetSpellMin = SpellDmg
            Case 13
            Case 14
            Case 15
            Case 16
            Case 17
            Case 18
            Case 19
            Case 20
            Case 21
            Case 22
            Case 23
            Case 24
            Case 25
            Case 26
            Case 27
            Case 28
            Case 29
            Case 30
            Case 31
            Case 32
            Case 33
        End Select
    End Function
    ''' <summary>
    ''' Upper end of the roll, paired with GetSpellMin for the same index. The unlisted indices
    ''' likewise return 0, so the damage line for them shows 0 - 0.
    ''' </summary>
    Public Function GetSpellMax(ByVal SpellType As Byte) As Short
        Select Case SpellType
            Case 1 'Firebolt
                GetSpellMax = 10 + (Spells(1).SpellLvl) + (Diablo.Cr.CharVar.CurrMag / 8)
            Case 2 'Charged bolt
                GetSpellMax = 1 + (Diablo.Cr.CharVar.CurrMag / 4)
            Case 3 'Holy bolt
                GetSpellMax = 18 + Diablo.Cr.CharVar.Level
            Case 4, 5 'healing, Heal other
                ' Uses the same class multiplier as GetSpellMin, left at 0 for other prefixes so
                ' the maximum is 0 too. Character level 5, spell level 1 and prefix w give 2 * (10
                ' + 20 + 6) = 72.
                Dim SpellDmg As Double
                If Diablo.Cr.CharVar.CharPrefix = "w" Then
                    SpellDmg = 2
                ElseIf Diablo.Cr.CharVar.CharPrefix = "r" Then
                    SpellDmg = 1.5
                ElseIf Diablo.Cr.CharVar.CharPrefix = "s" Then
                    SpellDmg = 1
                End If
                GetSpellMax = SpellDmg * (10 + (4 * Diablo.Cr.CharVar.Level) + (6 * Spells(SpellType).SpellLvl))
            Case 6 'Inferno
                ' Character level 5 gives 6 + 7.5 = 13.5, which rounds to 14.
                GetSpellMax = 6 + (3 * Diablo.Cr.CharVar.Level) / 2
            Case 8 'Fire wall
                GetSpellMax = 40 + (2 * Diablo.Cr.CharVar.Level)
            Case 10 'Lightning
                GetSpellMax = 4 + (2 * Diablo.Cr.CharVar.Level)
            Case 11
            Case 12 'Flash
                Dim SpellDmg As Double = Diablo.Cr.CharVar.Level
                For i As Byte = 1 To Spells(12).SpellLvl
                    SpellDmg *= 1.125
                Next
                ' Exactly twice the Flash minimum before rounding: 37.97 for the example there,
                ' stored as 38.
                SpellDmg = 2 * (3 * SpellDmg / 2)
                GetSpellMax = SpellDmg
            Case 13
            Case 14
            Case 15
            Case 16
            Case 17
            Case 18
            Case 19
            Case 20
            Case 21
            Case 22
            Case 23
            Case 24
            Case 25
            Case 26
            Case 27
            Case 28
            Case 29
            Case 30
            Case 31
            Case 32
            Case 33
        End Select
    End Function
    '---------------------------------------------------------------------------
    Public Sub LoadCharMagPics()
        ' One slot per kept frame: CharMagFrames * 8 frames thinned by FrameSkip. For example, 12
        ' frames with FrameSkip 2 give 48 slots, 0 to 47.
        ReDim CharMagic((((CharMagFrames * 8) / Diablo.FrameSkip) - 1))
        Dim MyImage As Image
        Dim FolderName As String = Diablo.Cr.CharVar.FolderPrefix & "\Mag\"
        GC.Collect() : GC.WaitForPendingFinalizers()
        ' The sheet name joins CharPrefix, CharArmPrefix and CharMagPrefix under the character's
        ' Mag folder.
        MyImage = Diablo.Dr.DiabGetImage(FolderName & Diablo.Cr.CharVar.CharPrefix & Diablo.Cr.CharVar.CharArmPrefix & CharMagPrefix & ".png")
        For i As Byte = 0 To ((CharMagFrames * 8) - 1) Step Diablo.FrameSkip
            ' Frames sit side by side in one row, each a square 48 * ResType wide. Frame i starts
            ' at x = i * 48 * ResType and lands in slot i / FrameSkip, so with FrameSkip 2, frame
            ' 4 goes to slot 2.
            CharMagic(i / Diablo.FrameSkip) = Diablo.Dr.GetPicSection(MyImage, i * (48 * Diablo.ResType), 0, 48 * Diablo.ResType, 48 * Diablo.ResType)
        Next
        ' The source sheet is disposed only after every section has been cut from it.
        MyImage.Dispose()
        MyImage = Nothing
        GC.Collect() : GC.WaitForPendingFinalizers()
    End Sub
    ''' <summary>
    ''' Rebuilds the missile frames for ActiveSpell, leaving a single empty slot when no spell is
    ''' chosen. Every path ends in Diablo.Ra.RemSpells.
    ''' </summary>
    Public Sub LoadCharMagRangedPics()
        If ActiveSpell = -1 Then
            ReDim ActSpellPics(0)
        Else
            ' SpellFrames is the last index, so 15 means 16 slots. Spells with no RangedPic keep
            ' empty slots.
            ReDim ActSpellPics(Spells(ActiveSpell).SpellFrames)

            If Spells(ActiveSpell).RangedPic <> "" Then
                GC.Collect() : GC.WaitForPendingFinalizers()
                For i As Byte = 0 To Spells(ActiveSpell).SpellFrames
                    ' Frame numbers are padded to three digits, so frame 7 of Fire loads
                    ' Fire007.png and frame 12 loads Fire012.png. This covers frames up to 99.
                    If i < 10 Then
                        ActSpellPics(i) = Diablo.Dr.DiabGetImage(Spells(ActiveSpell).RangedPic & "00" & i & ".png")
                    Else
                        ActSpellPics(i) = Diablo.Dr.DiabGetImage(Spells(ActiveSpell).RangedPic & "0" & i & ".png")
                    End If
                Next
                GC.Collect() : GC.WaitForPendingFinalizers()
            End If
        End If
        Diablo.Ra.RemSpells()
    End Sub
    '---------------------------------------------------------------------------
    Public Sub LoadSpells()

        ' Reads the file written by SaveSpells, overwriting ActiveSpell, CharMagPrefix and
        ' MagRangedPic, plus each entry's name, type, level, duration, range, speed and Blockable.
        ' Spells must already be sized by InitSpells, because one row is read per existing entry.
        ' SpellPic, PicName, RangedPic, SpellFrames and the header's CharMagFrames are stepped
        ' over and keep their values. The Finally closes the reader even when parsing throws.
        Dim SR As New IO.StreamReader(Diablo.MainLoc & "Spell.dia")
        Try
        Dim CurrStrLoc As Short = 0
        Dim CurrMaxStrLoc As Short
        Dim LineReader As String
        LineReader = SR.ReadLine()
        ' InStr is 1-based and returns the comma's position, which as a 0-based Substring index is
        ' the character after the comma. For a line starting 3,ab, the first comma is at 2, so
        ' Substring(0, 1) gives 3; the next search starts at 3, finds the comma at 5, and
        ' Substring(2, 2) gives ab. Field values must not contain commas.
        CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
        ' The text is converted to SByte, so it must be a number from -128 to 127.
        ActiveSpell = LineReader.Substring(CurrStrLoc, CurrMaxStrLoc - CurrStrLoc - 1)
        CurrStrLoc = CurrMaxStrLoc
        CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
        CharMagPrefix = LineReader.Substring(CurrStrLoc, CurrMaxStrLoc - CurrStrLoc - 1)
        CurrStrLoc = CurrMaxStrLoc
        CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
        MagRangedPic = LineReader.Substring(CurrStrLoc, CurrMaxStrLoc - CurrStrLoc - 1)
        CurrStrLoc = CurrMaxStrLoc
        ' The rest of the header, CharMagFrames, is not parsed.
        CurrMaxStrLoc = Len(LineReader)
        For i As Byte = 0 To Spells.Length - 1
            LineReader = SR.ReadLine() : CurrStrLoc = 0
            CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
            Spells(i).SpellName = LineReader.Substring(CurrStrLoc, CurrMaxStrLoc - CurrStrLoc - 1)
            CurrStrLoc = CurrMaxStrLoc
            ' The second field, SpellPic, is skipped by moving past its comma without reading it.
            CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
            CurrStrLoc = CurrMaxStrLoc
            CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
            Spells(i).SpellType = LineReader.Substring(CurrStrLoc, CurrMaxStrLoc - CurrStrLoc - 1)
            CurrStrLoc = CurrMaxStrLoc
            CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
            Spells(i).SpellLvl = LineReader.Substring(CurrStrLoc, CurrMaxStrLoc - CurrStrLoc - 1)
            CurrStrLoc = CurrMaxStrLoc
            CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
            Spells(i).Duration = LineReader.Substring(CurrStrLoc, CurrMaxStrLoc - CurrStrLoc - 1)
            CurrStrLoc = CurrMaxStrLoc
            CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
            Spells(i).Range = LineReader.Substring(CurrStrLoc, CurrMaxStrLoc - CurrStrLoc - 1)
            CurrStrLoc = CurrMaxStrLoc
            CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
            Spells(i).Speed = LineReader.Substring(CurrStrLoc, CurrMaxStrLoc - CurrStrLoc - 1)
            CurrStrLoc = CurrMaxStrLoc
            CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
            Dim BlockString As String = LineReader.Substring(CurrStrLoc, CurrMaxStrLoc - CurrStrLoc - 1)
            ' Accepts 0 or 1 as well as the True or False text that SaveSpells writes. Other text
            ' goes to CBool, which throws if the text is not a Boolean.
            If BlockString = "0" Then
                Spells(i).Blockable = False
            ElseIf BlockString = "1" Then
                Spells(i).Blockable = True
            Else
                Spells(i).Blockable = CBool(BlockString)
            End If
            ' PicName and RangedPic are passed over the same way, and the SpellFrames field after
            ' them is not read.
            CurrStrLoc = CurrMaxStrLoc
            CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
            CurrStrLoc = CurrMaxStrLoc
            CurrMaxStrLoc = InStr(CurrStrLoc + 1, LineReader, ",")
            CurrStrLoc = CurrMaxStrLoc
            CurrMaxStrLoc = Len(LineReader)
        Next i
        Finally
            SR.Close()
        End Try

    End Sub
    Public Sub SaveSpells()
        ' Overwrites Spell.dia (False means no append). It writes a header of ActiveSpell,
        ' CharMagPrefix, MagRangedPic and CharMagFrames, then one row of eleven comma-separated
        ' fields per entry in index order, which is the order LoadSpells expects. Blockable is
        ' written as the text True or False.
        Dim SW As New IO.StreamWriter(Diablo.MainLoc & "Spell.dia", False)
        Dim TotalString As String
        TotalString = ActiveSpell & ","
        TotalString = TotalString & CharMagPrefix & ","
        TotalString = TotalString & MagRangedPic & ","
        TotalString = TotalString & CharMagFrames
        SW.Write(TotalString)
        SW.Write(vbNewLine)
        For i As Byte = 0 To Spells.Length - 1
            TotalString = Spells(i).SpellName & ","
            TotalString = TotalString & Spells(i).SpellPic & ","
            TotalString = TotalString & Spells(i).SpellType & ","
            TotalString = TotalString & Spells(i).SpellLvl & ","
            TotalString = TotalString & Spells(i).Duration & ","
            TotalString = TotalString & Spells(i).Range & ","
            TotalString = TotalString & Spells(i).Speed & ","
            TotalString = TotalString & Spells(i).Blockable & ","
            TotalString = TotalString & Spells(i).PicName & ","
            TotalString = TotalString & Spells(i).RangedPic & ","
            TotalString = TotalString & Spells(i).SpellFrames
            SW.Write(TotalString & vbNewLine)
        Next i
        SW.Close()
    End Sub
End Class
