' Keeps the game's spell table and the player's active spell. InitSpells fills 34 entries with
' fixed names, icons and mana figures, AddSpell raises a spell's level and refreshes its combat
' figures when a book is read, and LoadSpells and SaveSpells carry the table through the file
' Spell.dia. CastSpell charges mana by the same formula WriteActiveSpellData displays, and for
' Healing, Telekinesis and Town Portal it also applies the effect here, with AddPortal placing the
' portal on a free cell. GetSpellMin and GetSpellMax turn spell level, magic and character level
' into the ranges used for healing and for the spell panel. LoadCharMagPics and
' LoadCharMagRangedPics load the casting animation and the active spell's missile frames.
' InitSpells must run before LoadSpells, which reads one line per existing entry, and CastSpell
' indexes Spells with ActiveSpell without checking it for -1.
Namespace PDiablo
Public Module Magic
''' <summary>
''' One row of the spell table. InitSpells sets the icon, picture and mana fields, AddSpell sets
''' SpellType through Blockable, and LoadSpells restores name, type, level and the combat fields.
''' </summary>
Public Structure SpellStruct
    Dim SpellName As String
    ''' <summary>
    ''' LoadSpells skips the saved SpellPic column, so this value always comes from InitSpells.
    ''' </summary>
    Dim SpellPic As Byte
    Dim SpellType As String
    Dim SpellLvl As Byte
    ''' <summary>
    ''' Scale differs per spell: AddSpell multiplies by 1000 for Fire Wall and Stone Curse, but
    ''' stores small constants or rounded fractions for the others.
    ''' </summary>
    Dim Duration As Integer
    Dim Range As Byte
    Dim Speed As Short
    Dim Blockable As Boolean
    Dim PicName As String
    Dim RangedPic As String
    Dim SpellFrames As Byte
    Dim ManaCost As Byte
    ''' <summary>
    ''' Mana taken off for each spell level above 1, in CastSpell and WriteActiveSpellData. It is a
    ''' Double so that fractional steps such as Firebolt's 0.5 work.
    ''' </summary>
    Dim ManaSLvlDec As Double
    ''' <summary>
    ''' Floor applied after the per-level reduction and the class discount, so the cost never drops
    ''' below it.
    ''' </summary>
    Dim MinManaCost As Byte
End Structure

''' <summary>
''' Indexed by spell number. CastSpell, AddSpell and GetSpellMin/GetSpellMax use fixed indices (4
''' Healing, 9 Telekinesis, 11 Town Portal, 17 Fireball), so the order set in InitSpells must not
''' change.
''' </summary>
Public Spells() As SpellStruct
''' <summary>
''' -1 means no spell is selected. WriteActiveSpellData and LoadCharMagRangedPics test for it;
''' CastSpell does not.
''' </summary>
Public ActiveSpell As SByte = -1
''' <summary>
''' Last part of the casting strip's file name in LoadCharMagPics. LoadSpells restores it from the
''' file.
''' </summary>
Public CharMagPrefix As String
Public MagRangedPic As String
''' <summary>
''' LoadCharMagPics cuts 8 × this many slices from the casting strip. SaveSpells writes it, but
''' LoadSpells does not read it back.
''' </summary>
Public CharMagFrames As Byte
'What is shown for Active and Magic books
Public ActSpellPics() As Image
''' <summary>
''' Casting slices, keeping every FrameSkip-th one. ActSpellPics above holds SpellFrames + 1 missile
''' frames for the active spell.
''' </summary>
Public CharMagic() As Image

Public Sub InitSpells()
    ' Upper bound 33 gives 34 fresh entries, 0 to 33, with every level at zero. Calling this after
    ' LoadSpells throws away the loaded levels.
    ReDim Spells(33)
    ' Entry 0 gets only a name. No case in AddSpell, CastSpell or the damage functions uses it.
    Spells(0).SpellName = "Skill"
    
    Spells(1).SpellName = "Firebolt"
    Spells(1).SpellPic = 0
    Spells(1).PicName = "f"
    Spells(1).RangedPic = "Missiles\Fireball\Fire"
    Spells(1).SpellFrames = 15
    Spells(1).ManaCost = 6
    Spells(1).ManaSLvlDec = 0.5
    Spells(1).MinManaCost = 3
    
    Spells(2).SpellName = "Charged Bolt"
    Spells(2).SpellPic = 38
    Spells(2).PicName = "l"
    Spells(2).RangedPic = "Missiles\Lght\Lght"
    Spells(2).SpellFrames = 7
    Spells(2).ManaCost = 6
    Spells(2).ManaSLvlDec = 0
    Spells(2).MinManaCost = 6
    
    Spells(3).SpellName = "Holy Bolt"
    Spells(3).SpellPic = 41
    Spells(3).PicName = "f"
    Spells(3).RangedPic = "Missiles\Holy\Holy"
    Spells(3).SpellFrames = 15
    Spells(3).ManaCost = 7
    Spells(3).ManaSLvlDec = 1
    Spells(3).MinManaCost = 3
    
    Spells(4).SpellName = "Healing"
    Spells(4).SpellPic = 1
    Spells(4).PicName = "q"
    Spells(4).RangedPic = ""
    Spells(4).SpellFrames = 0
    ' Cost depends on character level and spell level, which is 0 here. At character level 5 this
    ' gives 8 + 10 = 18. AddSpell recomputes it each time a Healing book is read.
    Spells(4).ManaCost = 8 + 2 * CharVar.Level - 3 * Spells(4).SpellLvl
    Spells(4).ManaSLvlDec = 0
    Spells(4).MinManaCost = 8 + 2 * CharVar.Level - 3 * Spells(4).SpellLvl
    
    Spells(5).SpellName = "Heal Other"
    Spells(5).SpellPic = 9
    Spells(5).PicName = "q"
    Spells(5).RangedPic = ""
    Spells(5).SpellFrames = 0
    ' AddSpell has no "Heal Other" case, so this cost stays at the character level it had when
    ' InitSpells ran.
    Spells(5).ManaCost = 8 + 2 * CharVar.Level - 3 * Spells(5).SpellLvl
    Spells(5).ManaSLvlDec = 0
    Spells(5).MinManaCost = 8 + 2 * CharVar.Level - 3 * Spells(5).SpellLvl
    
    Spells(6).SpellName = "Inferno"
    Spells(6).SpellPic = 14
    Spells(6).PicName = "f"
    Spells(6).RangedPic = "Missiles\Inferno\Inferno"
    Spells(6).SpellFrames = 19
    Spells(6).ManaCost = 11
    Spells(6).ManaSLvlDec = 1
    Spells(6).MinManaCost = 6
    
    Spells(7).SpellName = "Resurrect"
    Spells(7).SpellPic = 40
    Spells(7).PicName = "q"
    Spells(7).RangedPic = ""
    Spells(7).SpellFrames = 0
    Spells(7).ManaCost = 0
    Spells(7).ManaSLvlDec = 0
    Spells(7).MinManaCost = 0
    
    Spells(8).SpellName = "Fire Wall"
    Spells(8).SpellPic = 5
    Spells(8).PicName = "f"
    Spells(8).RangedPic = "Missiles\FWall\FWall"
    Spells(8).SpellFrames = 11
    Spells(8).ManaCost = 28
    Spells(8).ManaSLvlDec = 2
    Spells(8).MinManaCost = 16
    
    Spells(9).SpellName = "Telekinesis"
    Spells(9).SpellPic = 39
    Spells(9).PicName = "q"
    Spells(9).RangedPic = ""
    Spells(9).SpellFrames = 0
    Spells(9).ManaCost = 15
    Spells(9).ManaSLvlDec = 2
    Spells(9).MinManaCost = 8
    
    Spells(10).SpellName = "Lightning"
    Spells(10).SpellPic = 2
    Spells(10).PicName = "l"
    Spells(10).RangedPic = "Missiles\Lght\Lght"
    Spells(10).SpellFrames = 7
    Spells(10).ManaCost = 10
    Spells(10).ManaSLvlDec = 1
    Spells(10).MinManaCost = 6
    
    Spells(11).SpellName = "Town Portal"
    Spells(11).SpellPic = 6
    Spells(11).PicName = "q"
    Spells(11).RangedPic = "Missiles\TPortal\TPortal"
    Spells(11).SpellFrames = 15
    Spells(11).ManaCost = 35
    Spells(11).ManaSLvlDec = 3
    Spells(11).MinManaCost = 18
    
    Spells(12).SpellName = "Flash"
    Spells(12).SpellPic = 3
    Spells(12).PicName = "q"
    Spells(12).RangedPic = "Missiles\Flash\Flash"
    Spells(12).SpellFrames = 16
    Spells(12).ManaCost = 30
    Spells(12).ManaSLvlDec = 2
    Spells(12).MinManaCost = 16
    
    Spells(13).SpellName = "Stone Curse"
    Spells(13).SpellPic = 7
    Spells(13).PicName = "q"
    Spells(13).RangedPic = ""
    Spells(13).SpellFrames = 0
    Spells(13).ManaCost = 60
    Spells(13).ManaSLvlDec = 3
    Spells(13).MinManaCost = 40
    
    Spells(14).SpellName = "Phasing"
    Spells(14).SpellPic = 27
    Spells(14).PicName = "q"
    Spells(14).RangedPic = ""
    Spells(14).SpellFrames = 0
    Spells(14).ManaCost = 12
    Spells(14).ManaSLvlDec = 2
    Spells(14).MinManaCost = 4
    
    Spells(15).SpellName = "Mana Shield"
    Spells(15).SpellPic = 12
    Spells(15).PicName = "q"
    Spells(15).ManaCost = 33
    Spells(15).ManaSLvlDec = 0
    Spells(15).MinManaCost = 33
    
    Spells(16).SpellName = "Elemental"
    Spells(16).SpellPic = 37
    Spells(16).PicName = "f"
    Spells(16).ManaCost = 35
    Spells(16).ManaSLvlDec = 2
    Spells(16).MinManaCost = 20
    
    Spells(17).SpellName = "Fireball"
    Spells(17).SpellPic = 11
    Spells(17).PicName = "f"
    Spells(17).RangedPic = "Missiles\Fireball\Fire"
    Spells(17).SpellFrames = 15
    Spells(17).ManaCost = 16
    Spells(17).ManaSLvlDec = 1
    Spells(17).MinManaCost = 10
    
    Spells(18).SpellName = "Flame Wave"
    Spells(18).SpellPic = 13
    Spells(18).PicName = "f"
    Spells(18).RangedPic = "Missiles\FWall\FWall"
    Spells(18).SpellFrames = 11
    Spells(18).ManaCost = 35
    Spells(18).ManaSLvlDec = 3
    Spells(18).MinManaCost = 20
    
    Spells(19).SpellName = "Chain Lightning"
    Spells(19).SpellPic = 15
    Spells(19).PicName = "l"
    Spells(19).ManaCost = 30
    Spells(19).ManaSLvlDec = 1
    Spells(19).MinManaCost = 18
    
    Spells(20).SpellName = "Guardian"
    Spells(20).SpellPic = 17
    Spells(20).PicName = "f"
    Spells(20).ManaCost = 50
    Spells(20).ManaSLvlDec = 2
    Spells(20).MinManaCost = 30
    
    Spells(21).SpellName = "Nova"
    Spells(21).SpellPic = 10
    Spells(21).PicName = "l"
    Spells(21).ManaCost = 60
    Spells(21).ManaSLvlDec = 3
    Spells(21).MinManaCost = 36
    
    Spells(22).SpellName = "Golem"
    Spells(22).SpellPic = 20
    Spells(22).PicName = "f"
    Spells(22).ManaCost = 100
    Spells(22).ManaSLvlDec = 6
    Spells(22).MinManaCost = 60
    
    Spells(23).SpellName = "Teleport"
    Spells(23).SpellPic = 19
    Spells(23).PicName = "q"
    Spells(23).RangedPic = ""
    Spells(23).ManaCost = 35
    Spells(23).ManaSLvlDec = 3
    Spells(23).MinManaCost = 15
    
    Spells(24).SpellName = "Apocalypse"
    Spells(24).SpellPic = 11
    Spells(24).PicName = "f"
    Spells(24).ManaCost = 150
    Spells(24).ManaSLvlDec = 6
    Spells(24).MinManaCost = 90
    
    Spells(25).SpellName = "Bone Spirit"
    Spells(25).SpellPic = 29
    Spells(25).PicName = "q"
    Spells(25).RangedPic = "Missiles\Holy\Holy"
    Spells(25).SpellFrames = 15
    Spells(25).ManaCost = 24
    Spells(25).ManaSLvlDec = 1
    Spells(25).MinManaCost = 12
    
    Spells(26).SpellName = "Blood Star"
    Spells(26).SpellPic = 35
    Spells(26).PicName = "q"
    Spells(26).RangedPic = "Missiles\BStar\Blood"
    Spells(26).SpellFrames = 15
    Spells(26).ManaCost = 25
    Spells(26).ManaSLvlDec = 2
    Spells(26).MinManaCost = 14
    
    Spells(27).SpellName = "Lightning Wall"
    Spells(27).SpellPic = 11
    Spells(27).PicName = "l"
    Spells(27).ManaCost = 28
    Spells(27).ManaSLvlDec = 2
    Spells(27).MinManaCost = 16
    
    Spells(28).SpellName = "Immolation"
    Spells(28).SpellPic = 11
    Spells(28).PicName = "f"
    Spells(28).ManaCost = 60
    Spells(28).ManaSLvlDec = 3
    Spells(28).MinManaCost = 35
    
    Spells(29).SpellName = "Warp"
    Spells(29).SpellPic = 11
    Spells(29).PicName = "q"
    Spells(29).RangedPic = ""
    Spells(29).ManaCost = 35
    Spells(29).ManaSLvlDec = 3
    Spells(29).MinManaCost = 18
    
    Spells(30).SpellName = "Reflect"
    Spells(30).SpellPic = 11
    Spells(30).PicName = "q"
    Spells(30).ManaCost = 35
    Spells(30).ManaSLvlDec = 3
    Spells(30).MinManaCost = 15
    
    Spells(31).SpellName = "Berserk"
    Spells(31).SpellPic = 11
    Spells(31).PicName = "q"
    Spells(31).ManaCost = 35
    Spells(31).ManaSLvlDec = 3
    Spells(31).MinManaCost = 15
    
    Spells(32).SpellName = "Ring of Fire"
    Spells(32).SpellPic = 11
    Spells(32).PicName = "f"
    Spells(32).ManaCost = 28
    Spells(32).ManaSLvlDec = 2
    Spells(32).MinManaCost = 16
    
    Spells(33).SpellName = "Search"
    Spells(33).SpellPic = 11
    Spells(33).PicName = "q"
    Spells(33).RangedPic = ""
    Spells(33).SpellFrames = 0
    Spells(33).ManaCost = 15
    Spells(33).ManaSLvlDec = 1
    Spells(33).MinManaCost = 1
    
    'Set all spells at 0
    Dim X As Integer
    ' Every spell starts unlearned; AddSpell raises the level by one per book read.
    For X = 0 To 33
        Spells(X).SpellLvl = 0
    Next
End Sub

Public Sub ReadBook(ItemNo As Short)
    ' Drops the first 8 characters of the item name and passes the rest on. For example, "Book of
    ' Firebolt" yields "Firebolt", which has to match an AddSpell case label exactly.
    AddSpell(Items.ItemList(ItemNo).ItName.Substring(8, Items.ItemList(ItemNo).ItName.Length - 8))
    'The sound for books: CD2_Book
    DiaMain.SoundPlay("inv\readbook.wav")
End Sub

Public Sub AddSpell(ByVal SpellName As String)
    'Just set the ranged portion of the skill each time.
    'Let it check for which missile to draw.
    Select Case SpellName
        ' A name that matches no case, such as "Heal Other" or "Mana Shield", leaves the table
        ' unchanged, so reading that book raises nothing.
        Case "Firebolt"
            Spells(1).SpellType = "Fire"
            Spells(1).SpellLvl += 1
            ' The level is raised first, so the formula sees the new level. At level 1, (0.5 + 6)
            ' / 20 = 0.325 is stored as 0. At level 8 the result is exactly 0.5, which banker's
            ' rounding also stores as 0. Level 9 gives 0.525, stored as 1.
            Spells(1).Duration = (Spells(1).SpellLvl / 2 + 6) / 20
            Spells(1).Range = 99
            ' Speed reads the level of entry 17 (Fireball), not Firebolt's own. It is fixed at the
            ' value it had when this book was read.
            Spells(1).Speed = 16 + 2 * Spells(17).SpellLvl
            Spells(1).Blockable = True
        Case "Charged Bolt"
            Spells(2).SpellType = "Lightning"
            Spells(2).SpellLvl += 1
            Spells(2).Duration = (Spells(2).SpellLvl / 2 + 6) / 20
            ' Range grows with level: 3 at level 1, 4 at level 2.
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
            ' Cost is recomputed on each new level. At character level 10 and spell level 2 it is
            ' 8 + 20 - 6 = 22. ManaCost equals MinManaCost, so CastSpell's class discount is
            ' undone by the floor.
            Spells(4).ManaCost = 8 + 2 * CharVar.Level - 3 * Spells(4).SpellLvl
            Spells(4).MinManaCost = 8 + 2 * CharVar.Level - 3 * Spells(4).SpellLvl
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
            ' Level 1 gives (8 + 8) × 1000 = 16000, and each further level adds 8000.
            Spells(8).Duration = (8 + 8 * Spells(8).SpellLvl) * 1000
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
        Case "Town Portal"
            Spells(11).SpellType = "Town Portal"
            Spells(11).SpellLvl += 1
            Spells(11).Duration = 99
            Spells(11).Range = 99
            Spells(11).Speed = 1
            Spells(11).Blockable = False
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
            Spells(13).Duration = (4.8 + 0.8 * Spells(13).SpellLvl) * 1000
            ' Level 1 gives 5600. Level 9 reaches exactly 12000, and every higher level is clamped
            ' to that value.
            If Spells(13).Duration > 12000 Then
                Spells(13).Duration = 12000
            End If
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
            ' Uses the level just raised, so the first Fireball book gives 16 + 2 = 18. Firebolt,
            ' Holy Bolt and Fire Wall pick up this level only when their own books are next read.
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
            ' Same range rule as Charged Bolt: 2 plus the current level.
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
''' Works out the cost, refuses the cast with a sound when mana is short, otherwise deducts it and
''' then runs the effect of the active spell. Spells without a branch below only spend mana here.
''' </summary>
Public Sub CastSpell()
    'Start casting the spell. Check for mana, etc.
    'Get mana cost:
    
    Dim ManaCost As Byte = Spells(ActiveSpell).ManaCost
    ' Reduces the base cost by ManaSLvlDec per level above 1. Firebolt at level 3 gives 6 - 0.5 ×
    ' 2 = 5. Math.Max keeps the result from going below 0 before it is stored in a Byte.
    ManaCost = Math.Max(0, ManaCost - Spells(ActiveSpell).ManaSLvlDec * (Spells(ActiveSpell).SpellLvl - 1))
    If CharVar.CharPrefix = "r" Then
        ManaCost = CInt(ManaCost * 0.75)
    ElseIf CharVar.CharPrefix = "s" Then
        ManaCost = CInt(ManaCost * 0.5)
    End If
    If ManaCost < Spells(ActiveSpell).MinManaCost Then ManaCost = Spells(ActiveSpell).MinManaCost
    ' When mana is short, only the sound plays; mana and the screen are left as they were.
    If ManaCost > CharVar.CurrMana Then
        DiaMain.SoundPlay(CharVar.SoundPrefix & "\NoMana.wav")
        Exit Sub
    End If
    
    ' Mana is spent before any target checks, so a Telekinesis that ends at NoSpell has still cost
    ' its mana.
    CharVar.CurrMana -= ManaCost
    DiaMain.DrawMainBottom(False)
    
    If ActiveSpell = 4 Then  'Healing
        'Get spell stuff, make spell.
        Dim nRand As New Random
        ' Random.Next excludes its upper bound, hence the + 1, so the full GetSpellMin to
        ' GetSpellMax range can be rolled. The result is then clamped to MaxHP.
        CharVar.CurrHP += nRand.Next(GetSpellMin(4), GetSpellMax(4) + 1)
        If CharVar.CurrHP > CharVar.MaxHP Then CharVar.CurrHP = CharVar.MaxHP
        DiaMain.DrawMainBottom(True)
    
    ElseIf ActiveSpell = 9 Then  'Telekinesis
        ' Turns the click position into a screen cell, then adds the screen's top-left map
        ' coordinates to get the map cell.
        Dim nCell As DiaMain.CellLoc = DiaMain.ClickCell(DiaMain.GameVars.RangedX, DiaMain.GameVars.RangedY)
        Dim TargetX As Byte = DiaMain.GameVars.ScrLhsX + nCell.x
        Dim TargetY As Byte = DiaMain.GameVars.ScrTopY + nCell.y
        If GetMapSquare(TargetX, TargetY).HasMonster = True Then GoTo NoSpell
        'See if it can be used on:
        If GetMapSquare(TargetX, TargetY).Treasure <> 0 Then
            Dim TakenItems As Boolean = GameMenus.AddToInv(GetMapSquare(TargetX, TargetY).Treasure)
            ' The treasure is removed from the map only when AddToInv reports that it was taken.
            If TakenItems = True Then
                'Items added
                MapList(TargetX, TargetY).Treasure = 0
                DiaMain.DrawMain(1)
            End If
        ElseIf GetMapSquare(TargetX, TargetY).CellBg = 5 Then 'Closed Door
            DiaMain.SoundPlay("obj\dooropen.wav")
            OpenDoor(TargetX, TargetY)
            DiaMain.DrawMain(1)
        ElseIf GetMapSquare(TargetX, TargetY).CellBg = 6 Then 'Open Door
            DiaMain.SoundPlay("obj\doorclos.wav")
            CloseDoor(TargetX, TargetY)
            DiaMain.DrawMain(1)
        ElseIf GetMapSquare(TargetX, TargetY).CellBg = 11 And GetMapSquare(TargetX, TargetY).HasObject <> 13 Then 'Sarcophagus
            DiaMain.SoundPlay("obj\sarc.wav")
            MapList(TargetX, TargetY).HasObject = 13 'Open sarcophagus
            AddTreasure(TargetX, TargetY, Items.GenerateContainerItem(DiaMain.GameVars.LevelNo * 2, "Sarc", TargetX, TargetY))
            DiaMain.DrawMain(1)
         ElseIf GetMapSquare(TargetX, TargetY).HasObject = 1 Or GetMapSquare(TargetX, TargetY).HasObject = 3 Or GetMapSquare(TargetX, TargetY).HasObject = 5 Then 'Chests
            DiaMain.SoundPlay("obj\chest.wav")
            ' Object codes 1, 3 and 5 become 2, 4 and 6, so the same chest no longer matches this
            ' branch.
            MapList(TargetX, TargetY).HasObject += 1
            Dim nRand As New Random
            Dim ChestItems As Byte = Items.GetChestItemCount(nRand.Next(1, 1001), TargetX, TargetY)
            Dim nLoop As Byte
            ' The loop runs ChestItems + 1 times, so a count of 0 still drops one item.
            For nLoop = 0 To ChestItems
                AddTreasure(TargetX, TargetY, Items.GenerateContainerItem(DiaMain.GameVars.LevelNo, "Chest", TargetX, TargetY))
            Next
            DiaMain.DrawMain(1)
        ElseIf GetMapSquare(TargetX, TargetY).HasObject = 9 Then 'Shelf
            DiaMain.SoundPlay("obj\flipbook.wav")
            ' Shelf code 9 becomes 10, so each shelf yields one book.
            MapList(TargetX, TargetY).HasObject += 1
            AddTreasure(TargetX, TargetY, Items.GenerateBookItem(DiaMain.GameVars.LevelNo, "Shelf"))
            DiaMain.DrawMain(1)
        ElseIf GetMapSquare(TargetX, TargetY).HasObject = 11 Then 'Urn stand
            DiaMain.SoundPlay("obj\flipscrl.wav")
            ' Urn stand code 11 becomes 12, so each stand yields one item.
            MapList(TargetX, TargetY).HasObject += 1
            AddTreasure(TargetX, TargetY, Items.GenerateBookItem(DiaMain.GameVars.LevelNo, "Stand"))
            DiaMain.DrawMain(1)
        End If
    ElseIf ActiveSpell = 11 Then  'Town Portal
        'Check here for known levels:
        'Lv 10-13 have leads to Lv 1: 36, 70, 103, 135
        'Lv 21-23 and 26-28 go to the Lv 20 pathway: 47, 81, 114, 147
        'How would I check for all levels? 17 doesn't have a leads to the town...
        Dim ToCell As DiaMain.CellLoc = Magic.AddPortal(DiaMain.GameVars.CharX + DiaMain.GameVars.ScrLhsX, _
                                                        DiaMain.GameVars.CharY + DiaMain.GameVars.ScrTopY)
        ' An array holding a single entry with x = -1 is treated as empty, and that entry is
        ' overwritten instead of the array being grown.
        If SarcObj.Length = 1 And SarcObj(0).x = -1 Then
            SarcObj(0).x = ToCell.x
            SarcObj(0).y = ToCell.y
        Else
            ' Grows the array by one, keeping the old entries. The new last index equals the old
            ' Length.
            ReDim Preserve SarcObj(SarcObj.Length)
            SarcObj(SarcObj.Length - 1).x = ToCell.x
            SarcObj(SarcObj.Length - 1).y = ToCell.y
        End If
        ' CByte throws if the portal cell lies outside 0 to 255.
        DiaMain.GameVars.TPortalX = CByte(ToCell.x)
        DiaMain.GameVars.TPortalY = CByte(ToCell.y)
        DiaMain.GameVars.TPortalLvl = DiaMain.GameVars.LevelNo
        DiaMain.DrawMain(1)
    ElseIf ActiveSpell = 14 Then  'Phasing
        
    End If
    
' Jump target for a Telekinesis cast on a monster; mana has already been deducted by then.
NoSpell:
End Sub

''' <summary>
''' Searches outward from (X, Y) for a cell with no object that WalkCell accepts, marks it with
''' object 16 and returns it.
''' </summary>
Public Function AddPortal(ByVal X As SByte, ByVal Y As SByte) As DiaMain.CellLoc
    'Check for an empty spot
    Dim ao As SByte = 1  'Angle Offset
    ' At each distance ao only eight cells are tried: the four on the axes and the four on the
    ' diagonals. The loop ends only when one of them is accepted.
    Do
        'Force it clockwise,
        If GetMapSquare(X - ao, Y + ao).HasObject = 0 And WalkCell(X - ao, Y + ao) = True Then
            ' Object 16 makes the cell fail the HasObject = 0 test, so a later portal search skips
            ' it.
            MapList(X - ao, Y + ao).HasObject = 16
            AddPortal.x = X - ao
            AddPortal.y = Y + ao
            Exit Function
        ElseIf GetMapSquare(X - ao, Y).HasObject = 0 And WalkCell(X - ao, Y) = True Then
            MapList(X - ao, Y).HasObject = 16
            AddPortal.x = X - ao
            AddPortal.y = Y
            Exit Function
        ElseIf GetMapSquare(X - ao, Y - ao).HasObject = 0 And WalkCell(X - ao, Y - ao) = True Then
            MapList(X - ao, Y - ao).HasObject = 16
            AddPortal.x = X - ao
            AddPortal.y = Y - ao
            Exit Function
        ElseIf GetMapSquare(X, Y - ao).HasObject = 0 And WalkCell(X, Y - ao) = True Then
            MapList(X, Y - ao).HasObject = 16
            AddPortal.x = X
            AddPortal.y = Y - ao
            Exit Function
        ElseIf GetMapSquare(X + ao, Y - ao).HasObject = 0 And WalkCell(X + ao, Y - ao) = True Then
            MapList(X + ao, Y - ao).HasObject = 16
            AddPortal.x = X + ao
            AddPortal.y = Y - ao
            Exit Function
        ElseIf GetMapSquare(X + ao, Y).HasObject = 0 And WalkCell(X + ao, Y) = True Then
            MapList(X + ao, Y).HasObject = 16
            AddPortal.x = X + ao
            AddPortal.y = Y
            Exit Function
        ElseIf GetMapSquare(X + ao, Y + ao).HasObject = 0 And WalkCell(X + ao, Y + ao) = True Then
            MapList(X + ao, Y + ao).HasObject = 16
            AddPortal.x = X + ao
            AddPortal.y = Y + ao
            Exit Function
        ElseIf GetMapSquare(X, Y + ao).HasObject = 0 And WalkCell(X, Y + ao) = True Then
            MapList(X, Y + ao).HasObject = 16
            AddPortal.x = X
            AddPortal.y = Y + ao
            Exit Function
        End If
        ' If all eight cells at distance 1 fail, the next pass tries (X-2, Y+2) first, and so on.
        ao += 1
    Loop
End Function

Public Sub WriteActiveSpellData()
    'Show the spell's name, current level, current damage range, and current cost
    If ActiveSpell = -1 Then Exit Sub
    ' Starts the name 2 units left of x = 88 per character (half of 4 × length). "Firebolt" (8
    ' characters) starts at 88 - 16 = 72.
    Dim SpellNamePos As Short = 88 - 4 * Spells(ActiveSpell).SpellName.Length / 2
    Drawing.WriteGametext(Spells(ActiveSpell).SpellName, SpellNamePos, 27, 7, Color.White)
    Drawing.WriteGametext("Level:    " & Spells(ActiveSpell).SpellLvl, 58, 39, 7, Color.White)
    ' Spells with no formula in GetSpellMin/GetSpellMax show "0 - 0".
    Drawing.WriteGametext("Damage:  " & GetSpellMin(ActiveSpell) & " - " & GetSpellMax(ActiveSpell), 58, 51, 7, Color.White)
    'Calculate Mana
    Dim ManaCost As Byte = Spells(ActiveSpell).ManaCost
    ' Same cost steps as CastSpell. Both copies have to change together, or the panel will show a
    ' cost different from what is charged.
    ManaCost = Math.Max(0, ManaCost - Spells(ActiveSpell).ManaSLvlDec * (Spells(ActiveSpell).SpellLvl - 1))
    If CharVar.CharPrefix = "r" Then
        ManaCost = CInt(ManaCost * 0.75)
    ElseIf CharVar.CharPrefix = "s" Then
        ManaCost = CInt(ManaCost * 0.5)
    End If
    If ManaCost < Spells(ActiveSpell).MinManaCost Then ManaCost = Spells(ActiveSpell).MinManaCost
    Drawing.WriteGametext("Mana:    " & ManaCost, 58, 63, 7, Color.White)
End Sub

''' <summary>
''' Returns the lower damage or heal bound for a spell index. Any case without an assignment returns
''' 0, the function's default value.
''' </summary>
Function GetSpellMin(ByVal SpellType As Byte) As Short
    Dim SCount As Byte
    Dim ScaleAmt As Double
    Select Case SpellType
        Case 1  'Firebolt
            ' CurrMag / 8 is a floating-point division. At spell level 2 with CurrMag 24, the
            ' result is 1 + 2 + 3 = 6.
            GetSpellMin = CInt(1 + Spells(1).SpellLvl + CharVar.CurrMag / 8)
        Case 2  'Charged Bolt (Lightning)
            GetSpellMin = 1
        Case 3  'Holy Bolt
            GetSpellMin = 9 + CharVar.Level
        Case 4, 5  'Healing &  'Heal Other
            ' A CharPrefix other than "w", "r" or "s" leaves the result at 0. With "r", character
            ' level 10 and spell level 2, CInt(1.5 × 13) = CInt(19.5) = 20 by banker's rounding.
            If CharVar.CharPrefix = "w" Then
                GetSpellMin = 2 * (1 + CharVar.Level + Spells(SpellType).SpellLvl)
            ElseIf CharVar.CharPrefix = "r" Then
                GetSpellMin = CInt(1.5 * (1 + CharVar.Level + Spells(SpellType).SpellLvl))
            ElseIf CharVar.CharPrefix = "s" Then
                GetSpellMin = 1 * (1 + CharVar.Level + Spells(SpellType).SpellLvl)
            End If
        Case 6  'Inferno
            GetSpellMin = 3
        Case 8  'Fire Wall
            GetSpellMin = 4 + CharVar.Level * 2
        Case 10  'Lightning
            GetSpellMin = 4
        Case 11  'Town Portal
        Case 12  'Flash
            ScaleAmt = CharVar.Level
            ' Multiplies the character level by 1.125 once per Flash level. Level 10 with Flash
            ' level 2 gives 12.65625, and × 3 / 2 = 18.98, rounded to 19. At Flash level 0 the
            ' loop does not run.
            For SCount = 1 To Spells(12).SpellLvl
                ScaleAmt *= 1.125
            Next
            ScaleAmt = 3 * ScaleAmt / 2
            GetSpellMin = CInt(ScaleAmt)
        Case 13  'Stone Curse
        Case 14  'Phasing
        Case 15  'Mana Shield
        Case 16  'Elemental
        Case 17  'Fireball
            GetSpellMin = 4 + CharVar.Level * 2
        Case 18  'Flame Wave
            GetSpellMin = 4 + CharVar.Level * 2
        Case 19  'Chain Lightning
        Case 20  'Guardian
        Case 21  'Nova
        Case 22  'Golem
        Case 23  'Teleport
        Case 24  'Apocalypse
        Case 25  'Bone Spirit
            GetSpellMin = 9 + CharVar.Level
        Case 26  'Blood Star
            GetSpellMin = CInt(1 + Spells(26).SpellLvl + CharVar.CurrMag / 8)
        Case 27  'Lightning Wall
        Case 28  'Immolation
        Case 29  'Warp
        Case 30  'Reflect
        Case 31  'Berserk
        Case 32  'Ring of Fire
        Case 33  'Search
    End Select
End Function

''' <summary>
''' Upper bound matching GetSpellMin case by case. Unlisted cases likewise return 0.
''' </summary>
Function GetSpellMax(ByVal SpellType As Byte) As Short
    Dim SCount As Integer
    Dim ScaleAmt As Double
    Dim ScaleLvl As Double
    Select Case SpellType
        Case 1  'Firebolt
            GetSpellMax = CInt(10 + Spells(1).SpellLvl + CharVar.CurrMag / 8)
        Case 2  'Charged Bolt (Lightning)
            ' CurrMag 30 gives 1 + 7.5 = 8.5, and CInt rounds that to 8 (banker's rounding).
            GetSpellMax = CInt(1 + CharVar.CurrMag / 4)
        Case 3  'Holy Bolt
            GetSpellMax = 18 + CharVar.Level
        Case 4, 5  'Healing &  'Heal Other
            If CharVar.CharPrefix = "w" Then
                ScaleLvl = 2
            ElseIf CharVar.CharPrefix = "r" Then
                ScaleLvl = 1.5
            ElseIf CharVar.CharPrefix = "s" Then
                ScaleLvl = 1
            End If
            ' ScaleLvl stays 0 for any other prefix, giving 0. With "w", character level 10 and
            ' spell level 2: 2 × (10 + 40 + 12) = 124.
            GetSpellMax = CInt(ScaleLvl * (10 + 4 * CharVar.Level + 6 * Spells(SpellType).SpellLvl))
        Case 6  'Inferno
            ' Character level 10 gives 6 + 15 = 21.
            GetSpellMax = CInt(6 + 3 * CharVar.Level / 2)
        Case 8  'Fire Wall
            GetSpellMax = 40 + CharVar.Level * 2
        Case 10  'Lightning
            GetSpellMax = 4 + CharVar.Level * 2
        Case 11  'Town Portal
        Case 12  'Flash
            ScaleAmt = CharVar.Level
            For SCount = 1 To Spells(12).SpellLvl
                ScaleAmt *= 1.125
            Next
            ' Exactly double the Flash minimum before rounding: 37.97 rounds to 38 in the level
            ' 10, Flash level 2 example.
            ScaleAmt = 2 * (3 * ScaleAmt / 2)
            GetSpellMax = CInt(ScaleAmt)
        Case 13  'Stone Curse
        Case 14  'Phasing
        Case 15  'Mana Shield
        Case 16  'Elemental
        Case 17  'Fireball
            GetSpellMax = 40 + CharVar.Level * 2
        Case 18  'Flame Wave
            GetSpellMax = 40 + CharVar.Level * 2
        Case 19  'Chain Lightning
        Case 20  'Guardian
        Case 21  'Nova
        Case 22  'Golem
        Case 23  'Teleport
        Case 24  'Apocalypse
        Case 25  'Bone Spirit
            GetSpellMax = 18 + CharVar.Level
        Case 26  'Blood Star
            GetSpellMax = CInt(10 + Spells(26).SpellLvl + CharVar.CurrMag / 8)
        Case 27  'Lightning Wall
        Case 28  'Immolation
        Case 29  'Warp
        Case 30  'Reflect
        Case 31  'Berserk
        Case 32  'Ring of Fire
        Case 33  'Search
    End Select
End Function

''' <summary>
''' Loads one horizontal strip and cuts it into frames 48 × ResType wide. With CharMagFrames 16 and
''' FrameSkip 2, the array gets 64 entries and frames 0, 2, … 126 are kept.
''' </summary>
Sub LoadCharMagPics()
    'Get Amount first
    ReDim CharMagic(((8 * CharMagFrames) / My.Forms.Diablo.FrameSkip) - 1)
    ' A Byte counter, so 8 × CharMagFrames - 1 has to fit in a Byte.
    Dim CmCount As Byte
    Dim FolderString As String = CharVar.FolderPrefix & "\Mag\"
    
    Dim MergeImage As Image
    
    ' Forces a collection so that images dropped by the ReDim are reclaimed before the large strip
    ' is loaded.
    GC.Collect()
    GC.WaitForPendingFinalizers()
    
    'Get the three images
    MergeImage = Drawing.DiabGetImage(FolderString & CharVar.CharPrefix & CharVar.CharArmPrefix & CharMagPrefix & ".png")
        
    'The next series populates the pictures
    'Drawing list for Attack: 0 to 16 by 1 or 2
    For CmCount = 0 To (8 * CharMagFrames) - 1 Step My.Forms.Diablo.FrameSkip
        ' Slice n starts at x = n × 48 × ResType and spans the full height. It is stored at n /
        ' FrameSkip, so with FrameSkip 2, frame 4 at x = 192 lands in entry 2.
        CharMagic(CInt(CmCount / My.Forms.Diablo.FrameSkip)) = Drawing.GetPicSection(MergeImage, CmCount * 48 * My.Forms.Diablo.ResType, 0, 48 * My.Forms.Diablo.ResType, MergeImage.Height)
    Next CmCount
    ' The strip is disposed right after slicing, which relies on GetPicSection returning images
    ' that stay usable once the source is gone.
    MergeImage.Dispose()
    MergeImage = Nothing
    
    GC.Collect()
    GC.WaitForPendingFinalizers()
    
End Sub

''' <summary>
''' Replaces the missile frames for the active spell and then calls Ranged.RemSpells. It must be
''' rerun whenever ActiveSpell changes.
''' </summary>
Sub LoadCharMagRangedPics()
    If ActiveSpell = -1 Then
        ReDim ActSpellPics(0)
    Else
        ' The upper bound is SpellFrames, so SpellFrames + 1 slots; Firebolt's 15 gives 16.
        ReDim ActSpellPics(Spells(ActiveSpell).SpellFrames)
        ' In VB, Nothing compares equal to "", so spells whose RangedPic was never set also skip
        ' loading and keep empty slots.
        If Not Spells(ActiveSpell).RangedPic = "" Then
            GC.Collect()
            GC.WaitForPendingFinalizers()
            For SCount As Byte = 0 To Spells(ActiveSpell).SpellFrames
                ' Pads the frame number to three digits: frame 7 becomes "007" and frame 12
                ' becomes "012", e.g. "Missiles\Fireball\Fire012.png".
                If SCount < 10 Then
                    ActSpellPics(SCount) = Drawing.DiabGetImage(Spells(ActiveSpell).RangedPic & "00" & SCount & ".png")
                Else
                    ActSpellPics(SCount) = Drawing.DiabGetImage(Spells(ActiveSpell).RangedPic & "0" & SCount & ".png")
                End If
            Next
            GC.Collect()
            GC.WaitForPendingFinalizers()
        End If
    End If
    ' Called on every path, including when no spell is active.
    Ranged.RemSpells()
End Sub

''' <summary>
''' Reads Spell.dia in the layout SaveSpells writes. The header line comes first, then one
''' comma-separated line per entry already in Spells.
''' </summary>
Sub LoadSpells()
    ' The reader is opened before the Try, so a missing file throws without reaching Finally.
    Dim strReader As New System.IO.StreamReader(My.Forms.Diablo.MainLoc & "Spell.dia")
    Try
    Dim ReadString As String = strReader.ReadLine()
    Dim PrevComma As Short = 0
    ' InStr is 1-based and Substring is 0-based, so PrevComma is also the 0-based start of the
    ' next field, and NextComma - PrevComma - 1 is its length. For "3,ab,": InStr gives 2, and
    ' Substring(0, 1) = "3". Then InStr(3) gives 5, and Substring(2, 2) = "ab".
    Dim NextComma As Short = InStr(PrevComma + 1, ReadString, ",")  'Find next comma
    
    'Save config settings
    ActiveSpell = CSByte(ReadString.Substring(PrevComma, NextComma - PrevComma - 1))
    PrevComma = NextComma
    NextComma = InStr(PrevComma + 1, ReadString, ",")
    
    CharMagPrefix = ReadString.Substring(PrevComma, NextComma - PrevComma - 1)
    PrevComma = NextComma
    NextComma = InStr(PrevComma + 1, ReadString, ",")

    ' The header field after MagRangedPic is not parsed.
    MagRangedPic = ReadString.Substring(PrevComma, NextComma - PrevComma - 1)
    PrevComma = NextComma
    NextComma = Len(ReadString)
    
    Dim LoopChar As Byte
    ' Expects exactly Spells.Length lines, so InitSpells must have sized the array first. A
    ' shorter file leaves ReadString as Nothing, and InStr then finds no comma.
    For LoopChar = 0 To Spells.Length - 1
        ReadString = strReader.ReadLine()
        PrevComma = 0
        NextComma = InStr(PrevComma + 1, ReadString, ",")
        Spells(LoopChar).SpellName = ReadString.Substring(PrevComma, NextComma - PrevComma - 1)
        'All drawn images come straight from the book...
        PrevComma = NextComma
        ' Steps over the saved SpellPic field without storing it.
        NextComma = InStr(PrevComma + 1, ReadString, ",")
        
        PrevComma = NextComma
        NextComma = InStr(PrevComma + 1, ReadString, ",")
        Spells(LoopChar).SpellType = ReadString.Substring(PrevComma, NextComma - PrevComma - 1)
        PrevComma = NextComma
        NextComma = InStr(PrevComma + 1, ReadString, ",")
        Spells(LoopChar).SpellLvl = CByte(ReadString.Substring(PrevComma, NextComma - PrevComma - 1))
        PrevComma = NextComma
        NextComma = InStr(PrevComma + 1, ReadString, ",")
        Spells(LoopChar).Duration = CInt(ReadString.Substring(PrevComma, NextComma - PrevComma - 1))
        PrevComma = NextComma
        NextComma = InStr(PrevComma + 1, ReadString, ",")
        Spells(LoopChar).Range = CByte(ReadString.Substring(PrevComma, NextComma - PrevComma - 1))
        PrevComma = NextComma
        NextComma = InStr(PrevComma + 1, ReadString, ",")
        Spells(LoopChar).Speed = CShort(ReadString.Substring(PrevComma, NextComma - PrevComma - 1))
        PrevComma = NextComma
        NextComma = InStr(PrevComma + 1, ReadString, ",")
        
        ' Accepts "0" or "1" and otherwise falls back to CBool. That fallback handles the
        ' "True"/"False" text that SaveSpells writes.
        If ReadString.Substring(PrevComma, NextComma - PrevComma - 1) = "0" Then
            Spells(LoopChar).Blockable = False
        ElseIf ReadString.Substring(PrevComma, NextComma - PrevComma - 1) = "1" Then
            Spells(LoopChar).Blockable = True
        Else
            Spells(LoopChar).Blockable = CBool(ReadString.Substring(PrevComma, NextComma - PrevComma - 1))
        End If
        ' Steps past PicName, RangedPic and SpellFrames without storing them, so those keep their
        ' InitSpells values.
        PrevComma = NextComma
        NextComma = InStr(PrevComma + 1, ReadString, ",")
        PrevComma = NextComma
        NextComma = InStr(PrevComma + 1, ReadString, ",")
        PrevComma = NextComma
        NextComma = Len(ReadString)
        
    Next LoopChar
    
    Finally
        ' Closes the reader whether parsing succeeds or throws.
        strReader.Close()
    End Try
    
End Sub

''' <summary>
''' Writes the header and one line per spell, in the field order LoadSpells reads. No field may
''' contain a comma, or every later field on that line shifts.
''' </summary>
Sub SaveSpells()
    ' False overwrites any existing Spell.dia rather than appending to it.
    Dim strWriter As New System.IO.StreamWriter(My.Forms.Diablo.MainLoc & "Spell.dia", False)
    Dim WriteString As String = ActiveSpell & ","
    WriteString &= CharMagPrefix & ","
    WriteString &= MagRangedPic & ","
    ' The fourth header field has no trailing comma; LoadSpells stops parsing before it.
    WriteString &= CharMagFrames
    strWriter.Write(WriteString)
    strWriter.Write(vbCrLf)

    Dim LoopChar As Byte
    For LoopChar = 0 To Spells.Length - 1
        'All drawn images come straight from the book...
        WriteString = Spells(LoopChar).SpellName & ","
        WriteString &= Spells(LoopChar).SpellPic & ","
        WriteString &= Spells(LoopChar).SpellType & ","
        WriteString &= Spells(LoopChar).SpellLvl & ","
        WriteString &= Spells(LoopChar).Duration & ","
        WriteString &= Spells(LoopChar).Range & ","
        WriteString &= Spells(LoopChar).Speed & ","
        ' A Boolean concatenated into a string is written as "True" or "False", which LoadSpells
        ' handles through CBool.
        WriteString &= Spells(LoopChar).Blockable & ","
        WriteString &= Spells(LoopChar).PicName & ","
        WriteString &= Spells(LoopChar).RangedPic & ","
        ' The last field has no trailing comma; LoadSpells steps past the fields before it and
        ' does not read this one.
        WriteString &= Spells(LoopChar).SpellFrames
        strWriter.Write(WriteString & vbCrLf)
    Next LoopChar
    
    strWriter.Close()
    
End Sub

End Module
End Namespace
