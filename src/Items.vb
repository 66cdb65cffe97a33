' Holds the game's item data: the base-type and unique tables, the magic prefix and suffix tables,
' the live list of items and their magic bonuses, and the inventory and ground pictures. The
' tables come from comma-separated .dia files, so LoadItType, LoadPrefix and LoadSuffix must run
' before any item is generated, and LoadItemPics before any picture lookup. Each generator
' (starting kit, monster drop, container, shelf or stand) appends a slot to ItemList, fills it
' from the type table through LoadItemDefaults and returns the new index, with 0 meaning nothing
' was made. A magic item first gets a zeroed ItemAff slot from DefaultMagicItem, whose index is
' stored in MagNo; GetItMagic then writes prefix, suffix or unique bonuses into that slot and sets
' the display name and Affects text. SaveItems and LoadItems write and read both lists one line
' per slot, so index links between them survive a save.
Imports System.IO
Public Class Items
    ''' <summary>
    ''' One row of the base item table (BaseIt.dia) or of Unique.dia, in file column order.
    ''' LoadItemDefaults copies damage, durability and value from it and rolls AC between MinAC and
    ''' MaxAC. ItemClass is the class letter that the generators, the Occurance test in GetItMagic
    ''' and PlayItGrSound all branch on.
    ''' </summary>
    Structure ItemType
        Dim ItType As String
        Dim MinDam As Short
        Dim MaxDam As Short
        Dim MinAC As Short
        Dim MaxAC As Short
        Dim Durability As Short
        Dim Requirements As String
        Dim Value As Integer
        ''' <summary>
        ''' Level gate: a type is only offered by a generator when qlvl is at or below the level it
        ''' is given.
        ''' </summary>
        Dim qlvl As Byte
        ''' <summary>
        ''' Picture number counted from 11, because LoadItemPics stores picture n at InvPics(n -
        ''' 11); FindItPicNo does that subtraction.
        ''' </summary>
        Dim InvPicNo As Short
        ''' <summary>
        ''' Holds a file name rather than a number: FindGrPic compares it with the .gif names
        ''' gathered into GrItems.
        ''' </summary>
        Dim GrPicNo As String
        Dim InvWid As Byte
        Dim InvHei As Byte
        Dim TwoHanded As Boolean
        Dim ItemClass As String
    End Structure
    ''' <summary>
    ''' One live item. ItemList holds these, and every other reference to an item (hand slots,
    ''' inventory cells, ItemAffects.ItemListLocation) is its index in that list. ItName is what is
    ''' shown; ItType is the key back into the type table.
    ''' </summary>
    Structure ItemVar
        Dim ItType As String
        Dim ItName As String
        Dim AC As Short
        Dim MinDam As Short
        Dim MaxDam As Short
        ''' <summary>
        ''' Gold amount for Gold, 0 for generated gear, and a fixed number that GetItUnique sets for
        ''' a few entries.
        ''' </summary>
        Dim Count As Integer
        Dim CurrDurability As Short 'set at maximum durability in beginning
        Dim Identified As Boolean 'item is identified if can
        ''' <summary>
        ''' Text for the magic bonus. AddPrefixInfo and AddSuffixInfo assign it, and SaveItems
        ''' writes it as a single comma-separated field, so it must not contain a comma.
        ''' </summary>
        Dim Affects As String
        Dim Value As Integer
        ''' <summary>
        ''' Index of this item's slot in ItemAff, taken from DefaultMagicItem's return value;
        ''' LoadItemDefaults resets it to 0.
        ''' </summary>
        Dim MagNo As Short 'magicitem?
    End Structure
    ''' <summary>
    ''' One prefix or suffix row. MinValue..MaxValue is the inclusive range the bonus is rolled in,
    ''' qLvl the level gate, and Occurance a string of class letters that must contain the item's
    ''' ItemClass after its first character before GetItMagic offers the title. Steps, Min, Max and
    ''' Range become 0 when their field is blank.
    ''' </summary>
    Structure MagicItems
        Dim Title As String
        Dim MinValue As Short
        Dim MaxValue As Short
        Dim Occurance As String
        Dim qLvl As Byte
        Dim Steps As Integer
        Dim Min As Integer
        Dim Max As Integer
        Dim Range As Short
        Dim Multiplier As Integer
    End Structure
    ''' <summary>
    ''' Bonus totals for one magic item. ItemListLocation points back to the owning ItemList index
    ''' while the item's MagNo points here, so the two lists are linked both ways. DefaultMagicItem
    ''' zeroes a new slot; the prefix, suffix and unique routines fill it. The SByte fields only
    ''' hold -128..127.
    ''' </summary>
    Structure ItemAffects
        Dim ItemListLocation As Short
        Dim IncMana As Short
        Dim IncLife As Short
        Dim IncStr As SByte
        Dim IncMag As SByte
        Dim IncDex As SByte
        Dim IncVit As SByte
        Dim IncSpellLvl As SByte
        Dim IncDamage As Short
        Dim LessDmgTaken As SByte
        Dim PercentAC As Short
        Dim PercentToHit As Short
        Dim PercentDamage As Short
        Dim PercentStealLife As SByte
        Dim PercentStealMana As SByte
        Dim PercentDurability As Short
        Dim FireDam As Short
        Dim FireRes As SByte
        Dim LightningDam As Short
        Dim LightningRes As SByte
        Dim MagicRes As SByte
    End Structure
    ''' <summary>
    ''' A ground picture paired with the file name it was loaded from; FindGrPic searches by that
    ''' name.
    ''' </summary>
    Structure GroundItems
        Dim GrItPic As Image
        Dim GrItName As String
    End Structure

    ''' <summary>
    ''' Slot 0 is never filled by the generators, which return 0 for "no item". DefaultCharItemList
    ''' puts real items from index 1 onwards, and each generator appends at index Length.
    ''' </summary>
    Public ItemList() As ItemVar
    ''' <summary>
    ''' Magic bonuses addressed by ItemVar.MagNo. DefaultCharItemList and LoadItems reset it to a
    ''' single slot 0.
    ''' </summary>
    Public ItemAff() As ItemAffects
    ''' <summary>
    ''' Inventory pictures indexed by picture number minus 11, filled once by LoadItemPics.
    ''' </summary>
    Public InvPics() As Image
    Public GrItems() As GroundItems
    ''' <summary>
    ''' Filled by LoadItType. Lookups scan ItType linearly by name, so when two rows share a name
    ''' the first row wins.
    ''' </summary>
    Private ItType() As ItemType
    Private Unique() As ItemType
    ''' <summary>
    ''' Filled by LoadPrefix and LoadSuffix and searched by exact Title.
    ''' </summary>
    Private Prefix() As MagicItems
    Private Suffix() As MagicItems

    ''' <summary>
    ''' Cuts the five inventory sheets into single pictures the first time it runs, then loads every
    ''' .gif in the GrItems folder into GrItems. Sizes are in base units scaled by Diablo.ResType:
    ''' with ResType 2, a 14-unit cell is 28 pixels wide.
    ''' </summary>
    Public Sub LoadItemPics()
        Dim ItPic As Short
        'load inventory items
        Dim PicFile() As String
        Dim PicPath As String
        ' The folder is listed on every call, even when the If below skips all loading.
        PicFile = Directory.GetFiles(Diablo.ImgLoc + "GrItems")
        ' InvPics being Nothing is the only guard, so both the inventory pictures and the ground
        ' items are loaded once; later calls leave both lists as they are.
        If InvPics Is Nothing = True Then
            ' Indices 0..167 hold picture numbers 11..178, the span covered by the five loops
            ' below.
            ReDim InvPics(167)
            Dim pic As Image = Diablo.Dr.DiabGetImage("Items\inv1.png")
            ' Each sheet is one row of equal cells, so picture n sits at x = (n - first number on
            ' the sheet) × cell width. This sheet has 50 cells of 14 by 14 units; with ResType 1,
            ' picture 12 starts at x = 14.
            For ItPic = 11 To 60 '24
                InvPics(ItPic - 11) = Diablo.Dr.GetPicSection(pic, (ItPic - 11) * 14 * Diablo.ResType, 0, 14 * Diablo.ResType, 14 * Diablo.ResType)
            Next ItPic
            pic.Dispose()
            pic = Nothing
            pic = Diablo.Dr.DiabGetImage("Items\inv2.png")
            ' Six cells, 14 wide and 28 high; numbers 61..66 land at InvPics(50..55).
            For ItPic = 61 To 66 '6
                InvPics(ItPic - 11) = Diablo.Dr.GetPicSection(pic, (ItPic - 61) * 14 * Diablo.ResType, 0, 14 * Diablo.ResType, 28 * Diablo.ResType)
            Next ItPic
            pic.Dispose()
            pic = Nothing
            pic = Diablo.Dr.DiabGetImage("Items\inv3.png")
            ' Nineteen cells of 14 by 42 units, numbers 67..85.
            For ItPic = 67 To 85 '19
                InvPics(ItPic - 11) = Diablo.Dr.GetPicSection(pic, (ItPic - 67) * 14 * Diablo.ResType, 0, 14 * Diablo.ResType, 42 * Diablo.ResType)
            Next ItPic
            pic.Dispose()
            pic = Nothing
            pic = Diablo.Dr.DiabGetImage("Items\inv4.png")
            ' Twenty-five cells of 28 by 28 units. The x step doubles to 28, so with ResType 2
            ' picture 87 starts at x = 56.
            For ItPic = 86 To 110 '25
                InvPics(ItPic - 11) = Diablo.Dr.GetPicSection(pic, (ItPic - 86) * 28 * Diablo.ResType, 0, 28 * Diablo.ResType, 28 * Diablo.ResType)
            Next ItPic
            pic.Dispose()
            pic = Nothing
            pic = Diablo.Dr.DiabGetImage("Items\inv5.png")
            ' Sixty-eight cells of 28 by 42 units, numbers 111..178, ending at InvPics(167), the
            ' last slot.
            For ItPic = 111 To 178 '68
                InvPics(ItPic - 11) = Diablo.Dr.GetPicSection(pic, (ItPic - 111) * 28 * Diablo.ResType, 0, 28 * Diablo.ResType, 42 * Diablo.ResType)
            Next ItPic
            pic.Dispose()
            pic = Nothing
            'load ground items
            ItPic = 0
            ' GrItems grows by one slot per .gif. Directory.GetFiles does not promise any order,
            ' so ground pictures are looked up by name, never by position.
            For Each PicPath In PicFile
                ' The test is case-sensitive on the last three characters, so a file ending in
                ' "GIF" is skipped.
                If Right(PicPath, 3) = "gif" Then
                    ReDim Preserve GrItems(ItPic)
                    ' Removes the ImgLoc + "GrItems\" prefix and keeps the bare file name, which
                    ' is the key that GrPicNo values must match.
                    PicPath = Right(PicPath, PicPath.Length - Len(Diablo.ImgLoc + "GrItems\"))
                    GrItems(ItPic).GrItName = PicPath
                    GrItems(ItPic).GrItPic = Diablo.Dr.DiabGetImage("GrItems\" + PicPath)
                    ItPic += 1
                End If
            Next
        End If
    End Sub

    ''' <summary>
    ''' Builds the starting kit for a new character. CharType "w", "r" or "s" chooses the kit; any
    ''' other value changes nothing. Each item is placed by setting its ItType and calling
    ''' LoadItemDefaults. The kit then stores item indices in the character's hand slots and
    ''' inventory cells, resets ItemAff because no starting item is magic, and sets the attack and
    ''' stand frame counts.
    ''' </summary>
    Public Sub DefaultCharItemList(ByVal CharType As String)
        Dim ItCt As Short
        If CharType = "w" Then
            ' ReDim without Preserve throws away any earlier items. Indices 1..6 are used and slot
            ' 0 stays empty.
            ReDim ItemList(6)
            ItemList(1).ItType = "Short Sword"
            LoadItemDefaults(1)
            ItemList(2).ItType = "Potion of Healing"
            LoadItemDefaults(2)
            ItemList(3).ItType = "Potion of Healing"
            LoadItemDefaults(3)
            ItemList(4).ItType = "Buckler"
            LoadItemDefaults(4)
            ItemList(5).ItType = "Club"
            LoadItemDefaults(5)
            ItemList(6).ItType = "Gold"
            LoadItemDefaults(6)
            ' Count is set after LoadItemDefaults, which leaves Count alone, so this 100 is the
            ' starting gold.
            ItemList(6).Count = 100
            ' Hand and cell values are ItemList indices: the sword (1) goes in the first hand and
            ' the two potions (2 and 3) in the first two cells.
            Diablo.Cr.CharVar.ItHand1 = 1
            Diablo.Cr.CharVar.InvCells(0, 0) = 2
            Diablo.Cr.CharVar.InvCells(1, 0) = 3

            ' The Buckler (index 4) goes in the second hand; only this kit sets ItHand2.
            Diablo.Cr.CharVar.ItHand2 = 4
            ' The Club (index 5) sits in cell (2,0), and cells (2,1) and (2,2) hold -5, its index
            ' negated, so all three cells are tied to the same item.
            Diablo.Cr.CharVar.InvCells(2, 0) = 5
            Diablo.Cr.CharVar.InvCells(2, 1) = -5
            Diablo.Cr.CharVar.InvCells(2, 2) = -5
            Diablo.Cr.CharVar.InvCells(0, 1) = 6
            ' One zeroed slot remains, so the first later DefaultMagicItem call appends at index
            ' 1.
            ReDim ItemAff(0)
            ' Frame counts differ by kit: 16 and 10 here, 12 and 8 for "r", 16 and 8 for "s".
            Diablo.Cr.CharVar.CAttFrames = 16
            Diablo.Cr.CharVar.CStandFrames = 10
        ElseIf CharType = "r" Then
            ' Four items: a bow in the first hand, then two healing potions and 100 gold in the
            ' inventory cells.
            ReDim ItemList(4)
            ItemList(1).ItType = "Short Bow"
            LoadItemDefaults(1)
            ItemList(2).ItType = "Potion of Healing"
            LoadItemDefaults(2)
            ItemList(3).ItType = "Potion of Healing"
            LoadItemDefaults(3)
            ItemList(4).ItType = "Gold"
            LoadItemDefaults(4)
            ItemList(4).Count = 100
            Diablo.Cr.CharVar.ItHand1 = 1
            Diablo.Cr.CharVar.InvCells(0, 0) = 2
            Diablo.Cr.CharVar.InvCells(1, 0) = 3

            Diablo.Cr.CharVar.InvCells(2, 0) = 4
            ReDim ItemAff(0)
            Diablo.Cr.CharVar.CAttFrames = 12
            Diablo.Cr.CharVar.CStandFrames = 8
        ElseIf CharType = "s" Then
            ' Same layout as the "r" kit, with a staff and two mana potions.
            ReDim ItemList(4)
            ItemList(1).ItType = "Short Staff"
            LoadItemDefaults(1)
            ' Set after LoadItemDefaults has copied the type's value, so this staff starts at 520
            ' whatever BaseIt.dia says.
            ItemList(1).Value = 520
            ItemList(2).ItType = "Potion of Mana"
            LoadItemDefaults(2)
            ItemList(3).ItType = "Potion of Mana"
            LoadItemDefaults(3)
            ItemList(4).ItType = "Gold"
            LoadItemDefaults(4)
            ItemList(4).Count = 100
            Diablo.Cr.CharVar.ItHand1 = 1
            Diablo.Cr.CharVar.InvCells(0, 0) = 2
            Diablo.Cr.CharVar.InvCells(1, 0) = 3

            Diablo.Cr.CharVar.InvCells(2, 0) = 4
            ReDim ItemAff(0)
            Diablo.Cr.CharVar.CAttFrames = 16
            Diablo.Cr.CharVar.CStandFrames = 8
        End If
    End Sub

    ''' <summary>
    ''' Fills ItemList(ItemNo) from the first ItType row whose name equals its ItType. Damage,
    ''' durability and value are copied, AC is rolled, the display name becomes the type name,
    ''' Affects is cleared and MagNo is reset to 0. Count and Identified are left alone, so callers
    ''' set them afterwards. When no row matches, the item is written back unchanged. ItType must
    ''' already be loaded.
    ''' </summary>
    Public Sub LoadItemDefaults(ByVal ItemNo As Short)
        Dim Cnt As Short
        Dim MyItem As ItemVar
        Dim ItPick As Random
        ItPick = New Random
        ' ItemVar is a structure, so this is a copy; changes only reach the list through the
        ' assignment after the loop.
        MyItem = ItemList(ItemNo)

        For Cnt = 0 To ItType.Length - 1
            If MyItem.ItType = ItType(Cnt).ItType Then
                MyItem.ItName = ItType(Cnt).ItType
                ' Next excludes its upper bound, hence the +1. MinAC 3 and MaxAC 5 give Next(3,
                ' 6), which returns 3, 4 or 5; a type with both set to 0 gets AC 0.
                MyItem.AC = ItPick.Next(ItType(Cnt).MinAC, ItType(Cnt).MaxAC + 1)
                MyItem.MinDam = ItType(Cnt).MinDam
                MyItem.MaxDam = ItType(Cnt).MaxDam
                ' Current durability starts at the type's maximum.
                MyItem.CurrDurability = ItType(Cnt).Durability
                MyItem.Value = ItType(Cnt).Value
                MyItem.Affects = ""
                ' MagNo is reset here, which is why GetItUnique saves it and puts it back around
                ' its call to this method.
                MyItem.MagNo = 0
                Exit For
            End If
        Next Cnt
        ItemList(ItemNo) = MyItem
    End Sub

    ''' <summary>
    ''' Returns the index of the first ItType row named ItemType. When nothing matches, the function
    ''' result is never assigned and comes back as 0, so callers then receive row 0's data.
    ''' </summary>
    Public Function FindItTInfo(ByVal ItemType As String) As Short
        Dim Cnt, Display As Short
        For Cnt = 0 To ItType.Length - 1
            If ItType(Cnt).ItType = ItemType Then
                FindItTInfo = Cnt
                Exit For
            End If
        Next Cnt
    End Function
    ''' <summary>
    ''' Turns the item's InvPicNo into an InvPics index by subtracting 11, the first number
    ''' LoadItemPics stores; InvPicNo 61 gives index 50. ItemNo must be a filled slot.
    ''' </summary>
    Public Function FindItPicNo(ByVal ItemNo As Short) As Short
        FindItPicNo = ItType(Me.FindItTInfo(ItemList(ItemNo).ItType)).InvPicNo - 11
    End Function

    ''' <summary>
    ''' Returns the type row for the item at ItemNo. ItemNo 0, the no-item value, returns a default
    ''' ItemType (Nothing strings, zero numbers) instead of looking up slot 0.
    ''' </summary>
    Public Function FindItType(ByVal ItemNo As Short) As ItemType
        If ItemNo <> 0 Then
            FindItType = ItType(Me.FindItTInfo(ItemList(ItemNo).ItType))
        End If
    End Function

    ''' <summary>
    ''' Searches ItemAff for the slot whose ItemListLocation equals ItemNo instead of reading MagNo;
    ''' the first match wins. ItemNo 0 or no match returns a zeroed ItemAffects, which reads as no
    ''' bonuses.
    ''' </summary>
    Public Function FindItAffects(ByVal ItemNo As Short) As ItemAffects
        Dim Cnt As Short
        If ItemNo <> 0 Then
            For Cnt = 0 To ItemAff.Length - 1
                If ItemAff(Cnt).ItemListLocation = ItemNo Then
                    FindItAffects = ItemAff(Cnt)
                    Exit For
                End If
            Next Cnt
        End If
    End Function

    ''' <summary>
    ''' Finds the ground picture whose file name equals the item type's GrPicNo. GrItems must have
    ''' been loaded by LoadItemPics.
    ''' </summary>
    Public Function FindGrPic(ByVal ItemNo As Short) As Image
        Dim Cnt As Byte
        Dim PicName As String
        PicName = FindItType(ItemNo).GrPicNo
        ' The loop does not stop at a match, so when names repeat the last one wins; with no match
        ' the result is Nothing.
        For Cnt = 0 To GrItems.Length - 1
            If GrItems(Cnt).GrItName = PicName Then
                FindGrPic = GrItems(Cnt).GrItPic
            End If
        Next Cnt
    End Function

    ''' <summary>
    ''' Rolls what a slain monster drops; iLvl gates which item types can appear and the chance of
    ''' magic. A drop is appended to ItemList and its index returned, while 0 means no drop.
    ''' </summary>
    Public Function GenerateMonItem(ByVal iLvl As Byte) As Short

        Dim iType As String
        Dim iTypes() As String
        Dim Cnt, Chance, ItNo As Short
        Dim ItCnBegin As Short
        Dim ItGenerated As Boolean
        ItGenerated = False
        Dim Ctr As Short 'gold count
        Dim MyItem As Random
        MyItem = New Random
        ' The new item goes at index Length, one past the current last slot, which the ReDim
        ' Preserve in each branch creates.
        ItCnBegin = ItemList.Length

        ' One roll from 1 to 1000 decides: 1..303 gold (30.3%), 304..410 an item (10.7%),
        ' 411..1000 nothing.
        Chance = MyItem.Next(1, 1001)
        If Chance <= 303 Then
            ReDim Preserve ItemList(ItCnBegin)
            ItemList(ItCnBegin).ItType = "Gold"
            LoadItemDefaults(ItCnBegin)
            ' Next excludes its upper bound: at LevelNo 2 the gold is 10..29. At LevelNo 0 both
            ' bounds are 0 and the amount is 0.
            ItemList(ItCnBegin).Count = MyItem.Next(5 * Diablo.Mn.GameVars.LevelNo, 15 * Diablo.Mn.GameVars.LevelNo)
            GenerateMonItem = ItCnBegin
        ElseIf Chance <= 410 Then
            ReDim Preserve ItemList(ItCnBegin)
            ' ReDim leaves one element holding Nothing, and VB compares Nothing equal to "", so
            ' the first type that qualifies fills slot 0 and each later one is appended.
            ReDim iTypes(0)
            For Cnt = 0 To ItType.Length - 1
                ' Class "O" types are left out here; GenerateBookItem is where they are drawn.
                If ItType(Cnt).qlvl <= iLvl And ItType(Cnt).ItemClass <> "O" Then
                    If iTypes.Length = 1 And iTypes(0) = "" Then
                        iTypes(0) = ItType(Cnt).ItType 'first ityp
                    Else
                        ReDim Preserve iTypes(iTypes.Length)
                        iTypes(iTypes.Length - 1) = ItType(Cnt).ItType
                    End If
                End If
            Next Cnt
            ' Uniform pick among the candidates. If none qualified, the only element is still
            ' Nothing and becomes the item's ItType, which LoadItemDefaults cannot match.
            Cnt = MyItem.Next(0, iTypes.Length)
            ItemList(ItCnBegin).ItType = iTypes(Cnt)
            LoadItemDefaults(ItCnBegin)
            ItemList(ItCnBegin).Count = 0
            GenerateMonItem = ItCnBegin
            ' The chance of magic per thousand is (11 + 0.89 × (iLvl + 1)) × 10. At iLvl 5 that is
            ' (11 + 5.34) × 10 = 163.4, so rolls 1..163 make the item magic, about 16.3%.
            If MyItem.Next(1, 1001) <= (11 + 0.89 * (iLvl + 1)) * 10 Then
                ' The order matters: the ItemAff slot must exist and MagNo must point at it before
                ' GetItMagic runs, because every prefix, suffix and unique write goes to
                ' ItemAff(MagNo).
                ItemList(ItCnBegin).MagNo = DefaultMagicItem(ItCnBegin)
                GetItMagic(ItCnBegin, iLvl)
                ' Magic items start unidentified; plain items are identified at once and show the
                ' bare type name.
                ItemList(ItCnBegin).Identified = False
            Else
                ItemList(ItCnBegin).ItName = ItemList(ItCnBegin).ItType 'make it first name only
                ItemList(ItCnBegin).Identified = True
            End If
        Else
            ' A roll above 410 makes nothing, and ItemList is left unchanged.
            GenerateMonItem = 0
        End If
    End Function

    ''' <summary>
    ''' Rolls the contents of a container opened at (X, Y). Sarc: 1..225 gold, 226..300 an item,
    ''' 301..500 a monster at (X, Y), 501..1000 nothing. Chest: 1..750 gold and the rest an item,
    ''' never a monster. Any other ContainerType leaves all three thresholds at 0, so every roll
    ''' falls through to the nothing branch. Returns the new ItemList index, or 0.
    ''' </summary>
    Public Function GenerateContainerItem(ByVal dLvl As Byte, ByVal ContainerType As String, ByVal X As Byte, ByVal Y As Byte) As Short
        '                                 gold / item / monster
        Dim Chance, ItNo As Short
        Dim Ctr As Short 'gold count
        Dim ItCnBegin As Short
        Dim MagicChance As SByte
        Dim dLvlAdj As Byte
        Dim iType As String
        Dim iTypes() As String
        Dim Cnt As Short
        Dim GoldChance, ItChance, MonChance As Short
        Dim MyItem As Random
        MyItem = New Random
        dLvlAdj = dLvl
        If ContainerType = "Sarc" Then
            GoldChance = 225
            ItChance = 300
            MonChance = 500
            ' -1 makes the item use the same level formula for magic as GenerateMonItem.
            MagicChance = -1 '-1 means the magic chance depends on the level
        ElseIf ContainerType = "Chest" Then
            GoldChance = 750
            ItChance = 1000
            MonChance = 1000
            ' A chest decides its magic mode before anything else. In 87.5% of cases the item is
            ' never magic, but types are drawn at double the level (dLvl 3 admits qlvl up to 6).
            ' Otherwise magic is forced and the plain level is used.
            If MyItem.Next(1, 1001) <= 875 Then
                MagicChance = 0
                dLvlAdj *= 2
            Else
                MagicChance = 1
            End If
        End If
        ' Read after the chest's roll, so the new slot still lands one past the current end.
        ItCnBegin = ItemList.Length

        Chance = MyItem.Next(1, 1001)
        If Chance <= GoldChance Then
            ReDim Preserve ItemList(ItCnBegin)
            ItemList(ItCnBegin).ItType = "Gold"
            LoadItemDefaults(ItCnBegin)
            ' The gold amount uses the game's LevelNo, not dLvl, just as GenerateMonItem does.
            ItemList(ItCnBegin).Count = MyItem.Next(5 * Diablo.Mn.GameVars.LevelNo, 15 * Diablo.Mn.GameVars.LevelNo)
            GenerateContainerItem = ItCnBegin
        ElseIf Chance <= ItChance Then
            ReDim Preserve ItemList(ItCnBegin)
            ReDim iTypes(0)
            For Cnt = 0 To ItType.Length - 1
                ' dLvlAdj is the gate here, so a doubled chest level widens the list of
                ' candidates.
                If ItType(Cnt).qlvl <= dLvlAdj And ItType(Cnt).ItemClass <> "O" Then
                    If iTypes.Length = 1 And iTypes(0) = "" Then
                        iTypes(0) = ItType(Cnt).ItType 'first ItemType with qlvl below or equal
                    Else
                        ReDim Preserve iTypes(iTypes.Length)
                        iTypes(iTypes.Length - 1) = ItType(Cnt).ItType
                    End If
                End If
            Next Cnt
            Cnt = MyItem.Next(0, iTypes.Length)
            ItemList(ItCnBegin).ItType = iTypes(Cnt)
            LoadItemDefaults(ItCnBegin)
            ItemList(ItCnBegin).Count = 0
            GenerateContainerItem = ItCnBegin
            ' Magic comes either from a passing sarc formula roll (dLvl 4 gives (11 + 4.45) × 10 =
            ' 154.5, so rolls up to 154) or from a chest that forced it. MagicChance 0 never gives
            ' magic.
            If (MagicChance = -1 And MyItem.Next(1, 1001) <= (11 + 0.89 * (dLvlAdj + 1)) * 10) Or MagicChance = 1 Then
                ItemList(ItCnBegin).MagNo = DefaultMagicItem(ItCnBegin)
                GetItMagic(ItCnBegin, dLvlAdj)
                ItemList(ItCnBegin).Identified = False
            Else
                ItemList(ItCnBegin).ItName = ItemList(ItCnBegin).ItType 'make it first name only
                ItemList(ItCnBegin).Identified = True
            End If
        ElseIf Chance <= MonChance Then
            ' A monster appears on the container's square and no item is made, hence the 0.
            Diablo.Mon.CreateMonster(2, X, Y)
            GenerateContainerItem = 0
        Else
            GenerateContainerItem = 0
        End If

    End Function
    ''' <summary>
    ''' Turns a 1..1000 roll into the number of items the object on map square (X, Y) gives, chosen
    ''' by its HasObject code. Code 2 gives 0 or 1 at even odds, 4 gives 0, 1 or 2 in thirds, and 6
    ''' gives 0 to 3 in quarters (a roll of 600 on a 6 gives 2). Any other code gives 0.
    ''' </summary>
    Public Function GetChestItemCount(ByVal ChancePercent As Short, ByVal X As SByte, ByVal Y As SByte) As Byte

        If Diablo.Mp.GetMapSquare(X, Y).HasObject = 2 Then 'sarc
            If ChancePercent <= 500 Then
                GetChestItemCount = 0
            Else
                GetChestItemCount = 1
            End If
        ElseIf Diablo.Mp.GetMapSquare(X, Y).HasObject = 4 Then 'Barrel
            If ChancePercent <= 333 Then
                GetChestItemCount = 0
            ElseIf ChancePercent <= 666 Then
                GetChestItemCount = 1
            Else
                GetChestItemCount = 2
            End If
        ElseIf Diablo.Mp.GetMapSquare(X, Y).HasObject = 6 Then 'Chest
            If ChancePercent <= 250 Then
                GetChestItemCount = 0
            ElseIf ChancePercent <= 500 Then
                GetChestItemCount = 1
            ElseIf ChancePercent <= 750 Then
                GetChestItemCount = 2
            Else
                GetChestItemCount = 3
            End If
        Else
            GetChestItemCount = 0
        End If

    End Function

    ''' <summary>
    ''' Draws an item from a shelf or stand and always makes one. Types are gated at twice dLvl. A
    ''' shelf always gives a class "O" type; a stand gives "O" on rolls 1..200 and class "C"
    ''' otherwise. Any other ContainerType leaves BooksChance at 0 and takes the "C" branch. Items
    ''' made here are never turned magic.
    ''' </summary>
    Public Function GenerateBookItem(ByVal dLvl As Byte, ByVal ContainerType As String, ByVal X As Byte, ByVal Y As Byte) As Short

        Dim MonChance, BooksChance As Short
        Dim iType As String
        Dim iTypes() As String
        Dim Cnt As Short
        Dim I1 As Short
        Dim Dlvladj As Byte
        Dim ItCnBegin As Short
        Dim MyItem As Random
        MyItem = New Random
        ' Doubling widens the pool: dLvl 3 admits types with qlvl up to 6.
        Dlvladj = dLvl * 2
        If ContainerType = "Shelf" Then
            BooksChance = 1000
            MonChance = 1000
        ElseIf ContainerType = "Stand" Then
            BooksChance = 200
            MonChance = 800
        End If
        ' The new item is appended one past the current end, as in the other generators.
        ItCnBegin = ItemList.Length

        I1 = MyItem.Next(1, 1001)
        If I1 <= BooksChance Then
            ReDim Preserve ItemList(ItCnBegin)
            ReDim iTypes(0)
            For Cnt = 0 To ItType.Length - 1
                ' Only class "O" rows qualify, the class that the monster and container pools
                ' leave out.
                If ItType(Cnt).qlvl <= Dlvladj And ItType(Cnt).ItemClass = "O" Then
                    If iTypes.Length = 1 And iTypes(0) = "" Then
                        iTypes(0) = ItType(Cnt).ItType 'first ItemType with qlvl below or equal
                    Else
                        ReDim Preserve iTypes(iTypes.Length)
                        iTypes(iTypes.Length - 1) = ItType(Cnt).ItType
                    End If
                End If
            Next Cnt
            Cnt = MyItem.Next(0, iTypes.Length)
            ItemList(ItCnBegin).ItType = iTypes(Cnt)
            LoadItemDefaults(ItCnBegin)
            ItemList(ItCnBegin).Count = 0
            GenerateBookItem = ItCnBegin
        Else
            ReDim Preserve ItemList(ItCnBegin)
            ReDim iTypes(0)
            For Cnt = 0 To ItType.Length - 1
                ' Same list building as above, limited to class "C"; if nothing qualifies, the
                ' item gets a Nothing type as in the other generators.
                If ItType(Cnt).qlvl <= Dlvladj And ItType(Cnt).ItemClass = "C" Then
                    If iTypes.Length = 1 And iTypes(0) = "" Then
                        iTypes(0) = ItType(Cnt).ItType 'first ItemType with qlvl below or equal
                    Else
                        ReDim Preserve iTypes(iTypes.Length)
                        iTypes(iTypes.Length - 1) = ItType(Cnt).ItType
                    End If
                End If
            Next Cnt
            Cnt = MyItem.Next(0, iTypes.Length)
            ItemList(ItCnBegin).ItType = iTypes(Cnt)
            LoadItemDefaults(ItCnBegin)
            ItemList(ItCnBegin).Count = 0
            GenerateBookItem = ItCnBegin
        End If
    End Function

    ''' <summary>
    ''' Makes ItemList(ItemNo) magic. Potions return at once and keep the zeroed ItemAff slot.
    ''' Otherwise a first roll of 1..20 out of 1000 (2%) turns the item into a unique through
    ''' GetItUnique. Failing that, a second roll chooses prefix only (1..208), suffix only
    ''' (209..833) or both (834..1000). The caller must already have set MagNo to a slot from
    ''' DefaultMagicItem.
    ''' </summary>
    Public Sub GetItMagic(ByVal ItemNo As Short, ByVal iLvl As Byte)
        Dim Ctr, Chance As Short
        Dim MyItem As Random
        Dim iStr() As String
        MyItem = New Random
        'If potion then return
        If ItemList(ItemNo).ItType = "Healing Potion" Or ItemList(ItemNo).ItType = "Mana Potion" Or ItemList(ItemNo).ItType = "Potion of Healing" _
            Or ItemList(ItemNo).ItType = "Potion of Mana" Or ItemList(ItemNo).ItType = "Potion of Full Healing" _
            Or ItemList(ItemNo).ItType = "Potion of Full Mana" Then Exit Sub
        ' Only this first roll decides the unique case, before the prefix and suffix roll.
        Chance = MyItem.Next(1, 1001)
        If Chance <= 20 Then
            Me.GetItUnique(ItemNo, iLvl)
        Else
            Chance = MyItem.Next(1, 1001)
            ' 0.104 × 2000 = 208, so the prefix-only band is 20.8% of the rolls that reach this
            ' point.
            If Chance <= (0.104 * 2000) Then
                'prefix
                ReDim iStr(0)
                For Ctr = 0 To Prefix.Length - 1
                    ' A prefix qualifies when its qLvl lies between iLvl / 2 (real division) and
                    ' iLvl, and the item's class letter occurs in Occurance at a position after
                    ' the first, since IndexOf > 0 rejects a match at position 0. iLvl 9 admits
                    ' qLvl 5..9.
                    If Prefix(Ctr).qLvl >= iLvl / 2 And Prefix(Ctr).qLvl <= iLvl And Prefix(Ctr).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                        If iStr.Length = 1 And iStr(0) = "" Then
                            iStr(0) = Prefix(Ctr).Title
                        Else
                            ReDim Preserve iStr(iStr.Length)
                            iStr(iStr.Length - 1) = Prefix(Ctr).Title
                        End If
                    End If
                Next Ctr
                ' If no prefix qualified, the single element is Nothing: the name then starts with
                ' a space and AddPrefixInfo is asked to look up an empty title.
                Ctr = MyItem.Next(0, iStr.Length)
                ItemList(ItemNo).ItName = iStr(Ctr) + " " + ItemList(ItemNo).ItType
                Me.AddPrefixInfo(ItemNo, iStr(Ctr))

            ElseIf Chance <= 833 Then 'suffix
                ReDim iStr(0)
                For Ctr = 0 To Suffix.Length - 1
                    ' Same level window and class test as the prefix branch, applied to Suffix
                    ' rows.
                    If Suffix(Ctr).qLvl >= iLvl / 2 And Suffix(Ctr).qLvl <= iLvl And Suffix(Ctr).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                        If iStr.Length = 1 And iStr(0) = "" Then
                            iStr(0) = Suffix(Ctr).Title
                        Else
                            ReDim Preserve iStr(iStr.Length)
                            iStr(iStr.Length - 1) = Suffix(Ctr).Title
                        End If
                    End If
                Next Ctr
                Ctr = MyItem.Next(0, iStr.Length)
                ' Suffix names read "type of title".
                ItemList(ItemNo).ItName = ItemList(ItemNo).ItType + " of " + iStr(Ctr)
                Me.AddSuffixInfo(ItemNo, iStr(Ctr))
            Else 'both
                ' Both: the prefix is applied first, then the suffix adds " of title" to the name
                ' the prefix built.
                ReDim iStr(0)
                For Ctr = 0 To Prefix.Length - 1
                    ' CInt rounds halves to even, so this bound can differ from the other
                    ' branches. At iLvl 9, CInt(4.5) = 4 and qLvl 4..9 qualifies, one wider than
                    ' prefix-only; at iLvl 11, CInt(5.5) = 6 gives 6..11, the same as prefix-only.
                    If Prefix(Ctr).qLvl >= CInt(iLvl / 2) And Prefix(Ctr).qLvl <= iLvl And Prefix(Ctr).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                        If iStr.Length = 1 And iStr(0) = "" Then
                            iStr(0) = Prefix(Ctr).Title
                        Else
                            ReDim Preserve iStr(iStr.Length)
                            iStr(iStr.Length - 1) = Prefix(Ctr).Title
                        End If
                    End If
                Next Ctr
                Ctr = MyItem.Next(0, iStr.Length)
                ItemList(ItemNo).ItName = iStr(Ctr) + " " + ItemList(ItemNo).ItType
                Me.AddPrefixInfo(ItemNo, iStr(Ctr))
                ' The list is rebuilt from scratch for the suffix pick.
                ReDim iStr(0)
                For Ctr = 0 To Suffix.Length - 1
                    If Suffix(Ctr).qLvl >= iLvl / 2 And Suffix(Ctr).qLvl <= iLvl And Suffix(Ctr).Occurance.IndexOf(FindItType(ItemNo).ItemClass) > 0 Then
                        If iStr.Length = 1 And iStr(0) = "" Then
                            iStr(0) = Suffix(Ctr).Title
                        Else
                            ReDim Preserve iStr(iStr.Length)
                            iStr(iStr.Length - 1) = Suffix(Ctr).Title
                        End If
                    End If
                Next Ctr
                Ctr = MyItem.Next(0, iStr.Length)
                ItemList(ItemNo).ItName += " of " + iStr(Ctr)
                ' A space, not a line break: Item.dia holds an item a line, and a suffix with no
                ' text (the fallback) would leave the break in Affects.
                ItemList(ItemNo).Affects += " "
                ' AddSuffixInfo assigns Affects rather than appending, so when the suffix title
                ' belongs to one of its groups, its text replaces what the prefix wrote. Both sets
                ' of ItemAff fields remain, and where they share a field the suffix's value wins.
                Me.AddSuffixInfo(ItemNo, iStr(Ctr))
            End If
        End If
    End Sub

    ''' <summary>
    ''' Returns the index of the first Prefix row with exactly this Title (case-sensitive). With no
    ''' match the result is never set and comes back as 0, the first row.
    ''' </summary>
    Public Function FindItPrefix(ByVal PrefixName As String) As Short
        Dim Ctr As Short
        For Ctr = 0 To Prefix.Length - 1
            If Prefix(Ctr).Title = PrefixName Then
                FindItPrefix = Ctr
                Exit For
            End If
        Next Ctr
    End Function

    ''' <summary>
    ''' Same lookup for Suffix rows, again falling back to row 0 when no title matches.
    ''' </summary>
    Public Function FindItSuffix(ByVal SuffixName As String) As Short
        Dim Ctr As Short
        For Ctr = 0 To Suffix.Length - 1
            If Suffix(Ctr).Title = SuffixName Then
                FindItSuffix = Ctr
                Exit For
            End If
        Next Ctr
    End Function

    ''' <summary>
    ''' Appends a zeroed ItemAff slot owned by ItemList(ItemNo) and returns its index, which callers
    ''' store in MagNo. After ItemAff has been reset to one slot, Length is 1, so the first call
    ''' returns 1 and slot 0 stays unused; each later call returns the next index.
    ''' </summary>
    Public Function DefaultMagicItem(ByVal ItemNo As Short) As Short
        Dim CurrSize As Short
        If ItemAff.Length = 0 And ItemAff(0).ItemListLocation = 0 Then
            CurrSize = 0
        Else
            ' The new index equals the old Length: with 3 slots the new one is index 3.
            CurrSize = ItemAff.Length
            ReDim Preserve ItemAff(CurrSize)
        End If
        ' The returned slot index is what callers store in the item's MagNo.
        ItemAff(CurrSize).ItemListLocation = ItemNo
        ItemAff(CurrSize).IncMana = 0
        ItemAff(CurrSize).IncLife = 0
        ItemAff(CurrSize).IncStr = 0
        ItemAff(CurrSize).IncMag = 0
        ItemAff(CurrSize).IncDex = 0
        ItemAff(CurrSize).IncVit = 0
        ItemAff(CurrSize).IncSpellLvl = 0
        ItemAff(CurrSize).IncDamage = 0
        ItemAff(CurrSize).LessDmgTaken = 0
        ItemAff(CurrSize).PercentAC = 0
        ItemAff(CurrSize).PercentToHit = 0
        ItemAff(CurrSize).PercentDamage = 0
        ItemAff(CurrSize).PercentStealLife = 0
        ItemAff(CurrSize).PercentStealMana = 0
        ItemAff(CurrSize).PercentDurability = 0
        ItemAff(CurrSize).FireDam = 0
        ItemAff(CurrSize).FireRes = 0
        ItemAff(CurrSize).LightningDam = 0
        ItemAff(CurrSize).LightningRes = 0
        ItemAff(CurrSize).MagicRes = 0
        ' Zeroing each field makes the fresh state explicit; GetItUnique's Case Else and the
        ' potion exit in GetItMagic both rely on the slot reading as no bonuses.
        DefaultMagicItem = CurrSize
    End Function
    ''' <summary>
    ''' Applies the prefix named PrefixName. It finds the row, rolls a value in MinValue..MaxValue
    ''' inclusive, writes the display text to Affects and the value to the matching field of
    ''' ItemAff(MagNo). Titles are grouped by the stat they change, and each group assigns Affects
    ''' outright. Positive values get a "+", while zero and negatives print as they are, for example
    ''' "-3% Armour Class". MagNo must already point to the item's slot.
    ''' </summary>
    Public Sub AddPrefixInfo(ByVal ItemNo As Short, ByVal PrefixName As String)
        Dim PrefixLocation, AddValue As Short
        Dim DamagePrefixLocation As Integer
        Dim ValueMagnitude As Random
        ValueMagnitude = New Random
        ' An unknown name resolves to row 0 through FindItPrefix's default.
        PrefixLocation = FindItPrefix(PrefixName)
        ' Mana group. With MinValue -20 and MaxValue 30, Next(-20, 31) returns any of -20..30; a
        ' 15 shows "+15 Mana" and is stored in IncMana.
        If Prefix(PrefixLocation).Title = "hyena" Or Prefix(PrefixLocation).Title = "frog" Or Prefix(PrefixLocation).Title = "spider" Or Prefix(PrefixLocation).Title = "raven" Or _
            Prefix(PrefixLocation).Title = "snake" Or Prefix(PrefixLocation).Title = "serpent" Or Prefix(PrefixLocation).Title = "drake" Or Prefix(PrefixLocation).Title = "dragon" Or _
            Prefix(PrefixLocation).Title = "wyrm" Or Prefix(PrefixLocation).Title = "hydra" Then
            '+/-mana
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Mana"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + " Mana"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncMana = AddValue
        End If
        ' Armour-class group; the roll goes into PercentAC.
        If Prefix(PrefixLocation).Title = "vulnerable" Or Prefix(PrefixLocation).Title = "rusted" Or Prefix(PrefixLocation).Title = "fine" Or Prefix(PrefixLocation).Title = "strong" Or _
            Prefix(PrefixLocation).Title = "grand" Or Prefix(PrefixLocation).Title = "valiant" Or Prefix(PrefixLocation).Title = "glorious" Or Prefix(PrefixLocation).Title = "blessed" Or _
            Prefix(PrefixLocation).Title = "saintly" Or Prefix(PrefixLocation).Title = "awesome" Or Prefix(PrefixLocation).Title = "holy" Or Prefix(PrefixLocation).Title = "godly" Then
            '% armour class
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% Armour Class"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + "% Armour Class"
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentAC = AddValue
        End If
        ' To-hit group; the roll goes into PercentToHit.
        If Prefix(PrefixLocation).Title = "tin" Or Prefix(PrefixLocation).Title = "brass" Or Prefix(PrefixLocation).Title = "bronze" Or Prefix(PrefixLocation).Title = "iron" Or _
            Prefix(PrefixLocation).Title = "steel" Or Prefix(PrefixLocation).Title = "silver" Or Prefix(PrefixLocation).Title = "gold" Or Prefix(PrefixLocation).Title = "platinum" Or _
            Prefix(PrefixLocation).Title = "mithril" Or Prefix(PrefixLocation).Title = "meteoric" Or Prefix(PrefixLocation).Title = "weird" Or Prefix(PrefixLocation).Title = "strange" Then
            '% to hit
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% To Hit"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + "% To Hit"
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentToHit = AddValue
        End If
        ' This group tests "fine." with a trailing period, which keeps it apart from the armour
        ' title "fine" above. It rolls to-hit from this row and then damage from a second row
        ' whose Title is the same name plus "d", for example "sharpd" for "sharp".
        If Prefix(PrefixLocation).Title = "clumsy" Or Prefix(PrefixLocation).Title = "dull" Or Prefix(PrefixLocation).Title = "sharp" Or Prefix(PrefixLocation).Title = "fine." Or _
            Prefix(PrefixLocation).Title = "Warrior's" Or Prefix(PrefixLocation).Title = "soldier's" Or Prefix(PrefixLocation).Title = "lord's" Or Prefix(PrefixLocation).Title = "knight's" _
            Or Prefix(PrefixLocation).Title = "master's" Or Prefix(PrefixLocation).Title = "champion's" Or Prefix(PrefixLocation).Title = "king's" Or _
            Prefix(PrefixLocation).Title = "doppelganger's" Then
            '+% to hit and +% damage
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% To Hit" + vbCrLf
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + "% To Hit" + vbCrLf
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentToHit = AddValue
            ' If no row has the name plus "d", FindItPrefix returns row 0 and that row's range is
            ' used for the damage roll.
            DamagePrefixLocation = FindItPrefix(PrefixName + "d")
            AddValue = ValueMagnitude.Next(Prefix(DamagePrefixLocation).MinValue, Prefix(DamagePrefixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% To Damage"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + "% To Damage"
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentDamage = AddValue
        End If
        ' Percent-damage group; the roll goes into PercentDamage.
        If Prefix(PrefixLocation).Title = "useless" Or Prefix(PrefixLocation).Title = "bent" Or Prefix(PrefixLocation).Title = "weak" Or Prefix(PrefixLocation).Title = "jagged" Or _
            Prefix(PrefixLocation).Title = "deadly" Or Prefix(PrefixLocation).Title = "heavy" Or Prefix(PrefixLocation).Title = "vicious" Or Prefix(PrefixLocation).Title = "brutal" Or _
            Prefix(PrefixLocation).Title = "massive" Or Prefix(PrefixLocation).Title = "savage" Or Prefix(PrefixLocation).Title = "ruthless" Or Prefix(PrefixLocation).Title = "merciless" Or _
            Prefix(PrefixLocation).Title = "decay" Or Prefix(PrefixLocation).Title = "crystalline" Then
            '%damage
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% To Damage"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + "% To Damage"
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentDamage = AddValue
        End If
        ' Fire and lightning damage prefixes always print "+", whatever the roll.
        If Prefix(PrefixLocation).Title = "flaming" Then '+Firedamage
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Fire Damage"
            ItemAff(ItemList(ItemNo).MagNo).FireDam = AddValue
        End If
        If Prefix(PrefixLocation).Title = "lightning" Then '+lightningdamage
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Lightning Damage"
            ItemAff(ItemList(ItemNo).MagNo).LightningDam = AddValue
        End If
        ' Magic-resistance group; the roll goes into MagicRes.
        If Prefix(PrefixLocation).Title = "white" Or Prefix(PrefixLocation).Title = "pearl" Or Prefix(PrefixLocation).Title = "ivory" Or Prefix(PrefixLocation).Title = "crystal" Or _
            Prefix(PrefixLocation).Title = "diamond" Then
            '% resist magic
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% Resist Magic"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + "% Resist Magic"
            End If
            ItemAff(ItemList(ItemNo).MagNo).MagicRes = AddValue
        End If
        ' Fire-resistance group; the roll goes into FireRes.
        If Prefix(PrefixLocation).Title = "red" Or Prefix(PrefixLocation).Title = "crimson" Or Prefix(PrefixLocation).Title = "crimson" Or Prefix(PrefixLocation).Title = "garnet" Or _
            Prefix(PrefixLocation).Title = "ruby" Then
            'resist fire
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% Resist Fire"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + "% Resist Fire"
            End If
            ItemAff(ItemList(ItemNo).MagNo).FireRes = AddValue
        End If
        ' Lightning-resistance group; the roll goes into LightningRes.
        If Prefix(PrefixLocation).Title = "blue" Or Prefix(PrefixLocation).Title = "azure" Or Prefix(PrefixLocation).Title = "lapis" Or Prefix(PrefixLocation).Title = "cobalt" Or _
            Prefix(PrefixLocation).Title = "sapphire" Then 'resist lightning
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% Resist Lightning"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + "% Resist Lightning"
            End If
            ItemAff(ItemList(ItemNo).MagNo).LightningRes = AddValue
        End If
        ' One roll is copied into all three resistance fields, so a 10 gives 10 each to fire,
        ' lightning and magic.
        If Prefix(PrefixLocation).Title = "topaz" Or Prefix(PrefixLocation).Title = "amber" Or Prefix(PrefixLocation).Title = "jade" Or Prefix(PrefixLocation).Title = "obsidian" Or _
            Prefix(PrefixLocation).Title = "emerald" Then 'resist all
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% Resist All"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + "% Resist All"
            End If
            ItemAff(ItemList(ItemNo).MagNo).FireRes = AddValue
            ItemAff(ItemList(ItemNo).MagNo).LightningRes = AddValue
            ItemAff(ItemList(ItemNo).MagNo).MagicRes = AddValue
        End If
        ' Spell-level group; the roll goes into IncSpellLvl.
        If Prefix(PrefixLocation).Title = "angel's" Or Prefix(PrefixLocation).Title = "arch-angel's" Then 'spell level
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Spell Levels"
            ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = AddValue
        End If
        ' Charges group: only the Affects text is set, and no ItemAff field is written.
        If Prefix(PrefixLocation).Title = "plentiful" Or Prefix(PrefixLocation).Title = "bountiful" Then 'charge
            AddValue = ValueMagnitude.Next(Prefix(PrefixLocation).MinValue, Prefix(PrefixLocation).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" + AddValue.ToString + " * Charges"
        End If
    End Sub
    ''' <summary>
    ''' Applies the suffix named SuffixName in the same way as AddPrefixInfo: look up the row, roll
    ''' MinValue..MaxValue inclusive, assign Affects, and write the value into ItemAff(MagNo). The
    ''' groups cover single attributes, all attributes, life, damage done, damage taken, fire and
    ''' lightning damage, life and mana steal, and durability. An unknown name falls back to row 0.
    ''' </summary>
    Public Sub AddSuffixInfo(ByVal ItemNo As Short, ByVal SuffixName As String)
        Dim SuffixVal As Random
        SuffixVal = New Random
        Dim SuffixLocation, AddValue As Short
        SuffixLocation = FindItSuffix(SuffixName)
        ' Strength group: the roll goes into IncStr.
        If Suffix(SuffixLocation).Title = "frailty" Or Suffix(SuffixLocation).Title = "weakness" Or Suffix(SuffixLocation).Title = "strength" Or Suffix(SuffixLocation).Title = "might" Or _
            Suffix(SuffixLocation).Title = "power" Or Suffix(SuffixLocation).Title = "giants" Or Suffix(SuffixLocation).Title = "titans" Then 'strength
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Strength"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + " Strength"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncStr = AddValue
        End If
        ' Magic attribute group: the roll goes into IncMag.
        If Suffix(SuffixLocation).Title = "the fool" Or Suffix(SuffixLocation).Title = "dyslexia" Or Suffix(SuffixLocation).Title = "magic" Or Suffix(SuffixLocation).Title = "the mind" Or _
            Suffix(SuffixLocation).Title = "brilliance" Or Suffix(SuffixLocation).Title = "sorcery" Or Suffix(SuffixLocation).Title = "wizardry" Then 'magic
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Magic"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + " Magic"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncMag = AddValue
        End If
        ' Dexterity group: the roll goes into IncDex.
        If Suffix(SuffixLocation).Title = "paralysis" Or Suffix(SuffixLocation).Title = "atrophy" Or Suffix(SuffixLocation).Title = "dexterity" Or Suffix(SuffixLocation).Title = "skill" Or _
            Suffix(SuffixLocation).Title = "accuracy" Or Suffix(SuffixLocation).Title = "precision" Or Suffix(SuffixLocation).Title = "perfection" Then 'dexterity
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Dexterity"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + " Dexterity"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncDex = AddValue
        End If
        ' Vitality group: the roll goes into IncVit.
        If Suffix(SuffixLocation).Title = "illness" Or Suffix(SuffixLocation).Title = "disease" Or Suffix(SuffixLocation).Title = "vitality" Or Suffix(SuffixLocation).Title = "zest" Or _
            Suffix(SuffixLocation).Title = "vim" Or Suffix(SuffixLocation).Title = "vigor" Or Suffix(SuffixLocation).Title = "life" Then 'vitality
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Vitality"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + " Vitality"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncVit = AddValue
        End If
        ' One roll is copied into all four attribute fields, so a 3 raises strength, magic,
        ' dexterity and vitality by 3 each.
        If Suffix(SuffixLocation).Title = "trouble" Or Suffix(SuffixLocation).Title = "the pit" Or Suffix(SuffixLocation).Title = "the sky" Or Suffix(SuffixLocation).Title = "the moon" Or _
            Suffix(SuffixLocation).Title = "the stars" Or Suffix(SuffixLocation).Title = "the heavens" Or Suffix(SuffixLocation).Title = "the zodiac" Then 'all attributes
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + " All Attributes"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + " All Attributes"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncStr = AddValue
            ItemAff(ItemList(ItemNo).MagNo).IncMag = AddValue
            ItemAff(ItemList(ItemNo).MagNo).IncDex = AddValue
            ItemAff(ItemList(ItemNo).MagNo).IncVit = AddValue
        End If

        ' Life group: the roll goes into IncLife.
        If Suffix(SuffixLocation).Title = "the vulture" Or Suffix(SuffixLocation).Title = "the jackal" Or Suffix(SuffixLocation).Title = "the fox" Or Suffix(SuffixLocation).Title = "the jaguar" Or _
            Suffix(SuffixLocation).Title = "the eagle" Or Suffix(SuffixLocation).Title = "the wolf" Or Suffix(SuffixLocation).Title = "the tiger" Or Suffix(SuffixLocation).Title = "the lion" Or _
            Suffix(SuffixLocation).Title = "the mammoth" Or Suffix(SuffixLocation).Title = "the whale" Then 'life
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Life"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + " Life"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncLife = AddValue
        End If
        ' Damage-done group: the roll goes into IncDamage as a flat amount.
        If Suffix(SuffixLocation).Title = "quality" Or Suffix(SuffixLocation).Title = "maiming" Or Suffix(SuffixLocation).Title = "slaying" Or Suffix(SuffixLocation).Title = "gore" Or _
            Suffix(SuffixLocation).Title = "carnage" Or Suffix(SuffixLocation).Title = "slaughter" Then 'damage done
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Damage Done"
            Else
                ItemList(ItemNo).Affects = AddValue.ToString + " Damage Done"
            End If
            ItemAff(ItemList(ItemNo).MagNo).IncDamage = AddValue
        End If
        ' The sign shown is reversed here: a roll of 3 reads "-3 Damage Taken" while LessDmgTaken
        ' stores 3.
        If Suffix(SuffixLocation).Title = "pain" Or Suffix(SuffixLocation).Title = "tears" Or Suffix(SuffixLocation).Title = "health" Or Suffix(SuffixLocation).Title = "protection" Or _
            Suffix(SuffixLocation).Title = "absorption" Or Suffix(SuffixLocation).Title = "deflection" Or Suffix(SuffixLocation).Title = "osmosis" Then 'Damagetaken
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "-" + AddValue.ToString + " Damage Taken"
            Else
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Damage Taken"
            End If
            ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = AddValue
        End If
        ' Only the text is written; the slot's IncMana is left as it was.
        If Suffix(SuffixLocation).Title = "corruption" Then 'no mana
            ItemList(ItemNo).Affects = "-999 Mana"
        End If
        ' Fire and lightning damage suffixes always print "+", as their prefix versions do.
        If Suffix(SuffixLocation).Title = "flame" Or Suffix(SuffixLocation).Title = "fire" Or Suffix(SuffixLocation).Title = "burning" Then 'Firedamage
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Fire Damage"
            ItemAff(ItemList(ItemNo).MagNo).FireDam = AddValue
        End If
        If Suffix(SuffixLocation).Title = "shock" Or Suffix(SuffixLocation).Title = "lightning" Or Suffix(SuffixLocation).Title = "thunder" Then 'lightning damage
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" + AddValue.ToString + " Lightning Damage"
            ItemAff(ItemList(ItemNo).MagNo).LightningDam = AddValue
        End If
        ' Life steal and mana steal print "+" and store the roll in the PercentSteal fields.
        If Suffix(SuffixLocation).Title = "the leech" Or Suffix(SuffixLocation).Title = "blood" Then 'StealLife
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% Steal Life"
            ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = AddValue
        End If
        If Suffix(SuffixLocation).Title = "the bat" Or Suffix(SuffixLocation).Title = "vampires" Then 'Stealmana
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% Steal Mana"
            ItemAff(ItemList(ItemNo).MagNo).PercentStealMana = AddValue
        End If

        ' As with damage taken, a positive roll is shown with a minus sign: 10 reads "-10%
        ' Durability" while PercentDurability holds 10.
        If Suffix(SuffixLocation).Title = "fragility" Or Suffix(SuffixLocation).Title = "brittleness" Or Suffix(SuffixLocation).Title = "sturdiness" Or Suffix(SuffixLocation).Title = "craftsmanship" Or _
            Suffix(SuffixLocation).Title = "structure" Or Suffix(SuffixLocation).Title = "many" Or Suffix(SuffixLocation).Title = "plenty" Or Suffix(SuffixLocation).Title = "the ages" Then 'durability
            AddValue = SuffixVal.Next(Suffix(SuffixLocation).MinValue, Suffix(SuffixLocation).MaxValue + 1)
            If AddValue > 0 Then
                ItemList(ItemNo).Affects = "-" + AddValue.ToString + "% Durability"
            Else
                ItemList(ItemNo).Affects = "+" + AddValue.ToString + "% Durability"
            End If
            ItemAff(ItemList(ItemNo).MagNo).PercentDurability = AddValue
        End If
    End Sub
    ''' <summary>
    ''' Replaces the item with a type drawn from every ItType row whose qlvl is at or below iLvl,
    ''' with no class filter. It reloads that type's defaults, then sets fixed bonuses in the item's
    ''' ItemAff slot according to the type name. Names without a Case, and entries marked as having
    ''' no magic, keep the zeroed slot. Random bonuses use Next with an exclusive upper bound, so
    ''' Next(4, 11) gives 4..10.
    ''' </summary>
    Public Sub GetItUnique(ByVal ItemNo As Short, ByVal iLvl As Byte)
        Dim Cnt As Short
        Dim MyItem As Random
        Dim iStr() As String
        MyItem = New Random

        ' The same Nothing-then-append list building as the generators use.
        ReDim iStr(0)
        For Cnt = 0 To ItType.Length - 1
            If ItType(Cnt).qlvl <= iLvl Then
                If iStr.Length = 1 And iStr(0) = "" Then
                    iStr(0) = ItType(Cnt).ItType
                Else
                    ReDim Preserve iStr(iStr.Length)
                    iStr(iStr.Length - 1) = ItType(Cnt).ItType
                End If
            End If
        Next Cnt
        Cnt = MyItem.Next(0, iStr.Length)
        ' The drawn type replaces the one the generator chose, so GetItMagic's potion check was
        ' applied to the earlier type.
        ItemList(ItemNo).ItType = iStr(Cnt)
        ' LoadItemDefaults resets MagNo to 0, so the item's own ItemAff slot, which the writes
        ' below go to, is kept across the call.
        Dim MagNo As Short = ItemList(ItemNo).MagNo
        LoadItemDefaults(ItemNo)
        ItemList(ItemNo).MagNo = MagNo
        ' Count is cleared here; a few entries below then set it to a fixed value.
        ItemList(ItemNo).Count = 0


        ' Names are matched exactly and case-sensitively against ItType, so a Case only fires when
        ' a type row carries that exact name.
        Select Case ItemList(ItemNo).ItType
            Case "Arkaine's Valor"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 10
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 3
            Case "Demonspike Coat"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 50
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 6
            Case "The Gladiator's Bane"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -3
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -3
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -3
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -3
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 2
            Case "Leather of Aut"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
            Case "Naj's Light Plate"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
            Case "Nightscape"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 3
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
            Case "The Rainbow Cloak"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 1
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 1
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 1
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 1
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 5
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
            Case "Scavenger Carapace"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 25
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 15
            Case "Sparking Mail"
                ' Lightning damage 4..10, rolled once when the item is made.
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = MyItem.Next(4, 11)
            Case "Torn Flesh of Souls"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 10
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
            Case "Wisdom's Wrap"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 25
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
            Case "Armor of Gloom"
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -100
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -100
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -100
            Case "Bone Chain Armor", "Demon Plate Armor"
                'no magic
            Case "Aguinara's Hatchet"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 75
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
            Case "Bloodslayer"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = -1
            Case "The Butcher's Cleaver"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
            Case "The Celestial Axe"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -15
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 15
            Case "Hellslayer"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 8
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 8
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 25
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -25
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
            Case "The Mangler"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
            Case "Messerschmidt's Reaver"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -50
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
                ' Fire damage 5..12 from Next(5, 13).
                ItemAff(ItemList(ItemNo).MagNo).FireDam = MyItem.Next(5, 13)
            Case "Sharp Beak"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -10
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 20
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -10
            Case "Stonecleaver"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 30
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 40
            Case "Wicked Axe"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 30
                ' LessDmgTaken 1..6 from Next(1, 7).
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = MyItem.Next(1, 7)
            Case "The Blackoak Bow"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 50
            Case "Bow of the Dead"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -3
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 4
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 10
            Case "The Celestial Bow"
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 2
            Case "Deadly Hunter"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
            Case "Eaglehorn"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
            Case "Flamedart"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 40
                ItemAff(ItemList(ItemNo).MagNo).FireDam = MyItem.Next(2, 7)
            Case "Fleshstinger"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 40
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 80
            Case "The Needler"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 50
            Case "The Rift Bow"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -3
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 2
            Case "Windforce"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
            Case "Blitzen"
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = MyItem.Next(10, 16)
            Case "Flambeau"
                ItemAff(ItemList(ItemNo).MagNo).FireDam = MyItem.Next(15, 21)
            Case "Gnat Sting"
                'no magic
            Case "Baranar's Star"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -4
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 4
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 12
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 80
            Case "The Celestial Star"
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 10
            Case "Civerb's Cudgel"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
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
            Case "The Cranium Basher"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 15
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -150
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 5
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 5
            Case "Dreamflange"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 30
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 50
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 50
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
            Case "Gnarled Root"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 300
            Case "Hammer of Jholm"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 3
                ' PercentDamage 4..10 from Next(4, 11).
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = MyItem.Next(4, 11)
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 15
            Case "Lightforge"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 8
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 8
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 8
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 8
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 150
                ItemAff(ItemList(ItemNo).MagNo).FireDam = MyItem.Next(10, 21)
            Case "Schaefer's Hammer"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 75
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 30
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = -100
                ' Lightning damage 15..50 from Next(15, 51).
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = MyItem.Next(15, 51)
            Case "Thunderclap"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 30
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = MyItem.Next(3, 7)
            Case "Fool's Crest"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -4
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -4
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -4
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -4
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 100
                ' LessDmgTaken 1..6 and IncDamage 1..3, each rolled separately.
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = MyItem.Next(1, 7)
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = MyItem.Next(1, 4)
            Case "Gotterdamerung"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 20
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 20
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -100
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -100
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -100
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 4
            Case "Harlequin Crest"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 7
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 7
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
            Case "Helm of Sprits"
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = 5
            Case "Overlord's Helm"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -20
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 15
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
            Case "Royal Circlet"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 40
            Case "Thinking Cap"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 30
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 2
            Case "The Undead Crown"
                ' Life steal 4..14 from Next(4, 15).
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = MyItem.Next(4, 15)
            Case "Veil of Steel"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 15
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 15
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -30
                ItemAff(ItemList(ItemNo).MagNo).PercentAC = 60
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 50
            Case "The Bleeder"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 30
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
            Case "Bramble"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -2
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 3
            Case "Constricting Ring"
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 75
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 75
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 75
            Case "Empyrean Band"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
            Case "Optic Amulet"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
            Case "Ring of Engagement"
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = MyItem.Next(1, 4)
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 13
            Case "Ring of Regha"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -3
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -3
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
            Case "Ring of Truth"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 10
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 1
            Case "Amulet of Warding"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -100
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 40
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 40
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 40
            Case "Acolytes Amulet"
                'no magic
            Case "Giant's Knuckle"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 60
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -30
            Case "Gladiators Ring"
                'no magic
            Case "Karik's Ring"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -30
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 60
            Case "Mercurial Ring"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -30
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 60
            Case "Ring of Magma"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -30
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 60
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -30
            Case "Ring of the Mystics"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 60
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -30
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = -30
            Case "Ring of Thunder"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = -30
                ItemAff(ItemList(ItemNo).MagNo).FireRes = -30
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 60
            Case "Xorine's Ring"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -30
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 60
            Case "Blackoak Shield"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -10
            Case "The Deflector"
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 10
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = -20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = -5
            Case "Dragon's Breach"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 25
            Case "Holy Defender"
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 2
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
            Case "Split Skull Shield"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 10
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
            Case "Stormshield"
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 4
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
            Case "Gleamsong"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 25
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -3
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -3
                ' Count is given a fixed number for this entry, replacing the 0 set above;
                ' Mindcry, Naj's Puzzler, The Protector, Rod of Onan and Thundercall do the same.
                ItemList(ItemNo).Count = 76
            Case "Immolator"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 10
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).FireDam = 4
            Case "Mindcry"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 15
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 15
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 15
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 15
                ItemAff(ItemList(ItemNo).MagNo).IncSpellLvl = 1
                ItemList(ItemNo).Count = 69
            Case "Naj's Puzzler"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 20
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 20
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -25
                ItemList(ItemNo).Count = 57
            Case "The Protector"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).LessDmgTaken = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = MyItem.Next(1, 4)
                ItemList(ItemNo).Count = 86
            Case "Rod of Onan"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
                ItemList(ItemNo).Count = 50
            Case "Staff of Shadows"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 60
            Case "Storm Spire"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -10
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = MyItem.Next(4, 9)
            Case "Thundercall"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 35
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = MyItem.Next(4, 11)
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 30
                ItemList(ItemNo).Count = 76
            Case "Black Razor"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 150
            Case "The Bonesaw"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 10
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 10
                ItemAff(ItemList(ItemNo).MagNo).IncMana = -10
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 10
            Case "The Defender"
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = -5
            Case "Doombringer"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = -5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -25
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 250
            Case "The Executioner's Blade"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -10
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 150
            Case "The Falcon's Talon"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 10
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = -33
            Case "Gibbous Moon"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 2
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 2
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 15
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 25
            Case "Gonnagal's Dirk"
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).IncDamage = 4
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 25
            Case "The Grandfather"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 5
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 5
                ItemAff(ItemList(ItemNo).MagNo).IncDex = 5
                ItemAff(ItemList(ItemNo).MagNo).IncVit = 5
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 70
            Case "Griswold's Edge"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = -20
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 20
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ItemAff(ItemList(ItemNo).MagNo).FireDam = MyItem.Next(4, 11)
            Case "The Grizzly"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = 20
                ItemAff(ItemList(ItemNo).MagNo).IncVit = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 200
            Case "Gryphons Claw"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = -2
                ItemAff(ItemList(ItemNo).MagNo).IncDex = -5
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
            Case "Ice Shank"
                ItemAff(ItemList(ItemNo).MagNo).IncStr = MyItem.Next(5, 11)
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 40
            Case "Inferno"
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 20
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 75
                ItemAff(ItemList(ItemNo).MagNo).FireDam = MyItem.Next(5, 13)
            Case "Lightsabre"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 20
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = MyItem.Next(4, 11)
            Case "Shadowhawk"
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 15
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 5
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 5
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = 5
            Case "Wizardspike"
                ItemAff(ItemList(ItemNo).MagNo).IncMag = 15
                ItemAff(ItemList(ItemNo).MagNo).IncMana = 35
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 25
                ItemAff(ItemList(ItemNo).MagNo).FireRes = 15
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 15
                ItemAff(ItemList(ItemNo).MagNo).MagicRes = 15
            Case "Diamondedge"
                ItemAff(ItemList(ItemNo).MagNo).LightningRes = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentDamage = 100
            Case "Eater of Souls"
                ItemAff(ItemList(ItemNo).MagNo).IncLife = 50
                ItemAff(ItemList(ItemNo).MagNo).PercentStealLife = 5
                ItemAff(ItemList(ItemNo).MagNo).PercentStealMana = 5
            Case "Shirotachi"
                ItemAff(ItemList(ItemNo).MagNo).LightningDam = 6
                ItemAff(ItemList(ItemNo).MagNo).PercentToHit = 13
            ' Any other type keeps whatever the slot holds, which is zeros for a slot fresh from
            ' DefaultMagicItem.
            Case Else
        End Select
    End Sub

    ''' <summary>
    ''' Plays a sound for the item at ItemNo, chosen by its class letter, with armour and weapons
    ''' split further by exact type name. Classes not listed here, and item 0 (whose FindItType has
    ''' no class), play nothing. It reads the lists through Diablo.It instead of Me.
    ''' </summary>
    Public Sub PlayItGrSound(ByVal ItemNo As Short)
        ' The local ItType hides the class's ItType array inside this method.
        Dim ItType, ItClass As String
        ItType = Diablo.It.ItemList(ItemNo).ItType
        ItClass = Diablo.It.FindItType(ItemNo).ItemClass
        If ItClass = "H" Then
            Diablo.Mn.SoundPlay("inv\flipcap.wav")
        ElseIf ItClass = "A" Then
            ' Both the mail names and the plate names play flipharm; any other armour name plays
            ' fliplarm.
            If ItType = "Ring Mail" Or ItType = "Chain Mail" Or ItType = "Scale Mail" Or ItType = "Splint Mail" Then
                Diablo.Mn.SoundPlay("inv\flipharm.wav")
            ElseIf ItType = "Breast Plate" Or ItType = "Plate Mail" Or ItType = "Field Plate" Or ItType = "Gothic Plate" Or ItType = "Full Plate Mail" Then
                Diablo.Mn.SoundPlay("inv\flipharm.wav")
            Else
                Diablo.Mn.SoundPlay("inv\fliplarm.wav")
            End If
        ElseIf ItClass = "W" Then
            If ItType = "Small Axe" Or ItType = "Axe" Or ItType = "Large Axe" Or ItType = "Broad Axe" Or ItType = "Battle Axe" Or ItType = "Great Axe" Then
                Diablo.Mn.SoundPlay("inv\flipaxe.wav")
            ElseIf ItType = "Club" Or ItType = "Spiked Club" Or ItType = "Mace" Or ItType = "Morning Star" Or ItType = "Flail" Or ItType = "War Hammer" Or ItType = "Maul" Then
                Diablo.Mn.SoundPlay("inv\flipstaf.wav")
            Else
                Diablo.Mn.SoundPlay("inv\flipswor.wav")
            End If
        ElseIf ItClass = "B" Then
            Diablo.Mn.SoundPlay("inv\flipbow.wav")
        ElseIf ItClass = "T" Then
            Diablo.Mn.SoundPlay("inv\flipstaf.wav")
        ElseIf ItClass = "S" Then
            Diablo.Mn.SoundPlay("inv\flipshld.wav")
        ElseIf ItClass = "J" Then
            Diablo.Mn.SoundPlay("inv\flipring.wav")
        ElseIf ItClass = "M" Then
            Diablo.Mn.SoundPlay("inv\flippot.wav")
        ElseIf ItClass = "G" Then
            Diablo.Mn.SoundPlay("inv\gold.wav")
        End If
    End Sub

    ''' <summary>
    ''' Reads BaseIt.dia into ItType and Unique.dia into Unique, one row for each line that does not
    ''' start with an apostrophe, with fifteen comma-separated fields per row. It returns at once
    ''' only when both tables already exist; if either is missing, both are read again from scratch.
    ''' </summary>
    Public Sub LoadItType()
        Dim ReadFile As StreamReader
        Dim TextLine As String
        Dim ItemCnt As Short
        Dim f1, f2 As Short
        Dim Arg As String
        ' "Not ItType Is Nothing" parses as Not (ItType Is Nothing).
        If Not ItType Is Nothing And Not Unique Is Nothing Then Exit Sub
        ReDim ItType(0)
        ItemCnt = 0
        ' The reader is created before Try, so a missing file throws before there is anything for
        ' Finally to close.
        ReadFile = New StreamReader(Diablo.MainLoc + "\Data\BaseIt.dia")
        Try
        Do Until ReadFile.EndOfStream
            TextLine = ReadFile.ReadLine
            ' Only an apostrophe in the first column marks a comment line.
            If Left(TextLine, 1) <> "'" Then
                ReDim Preserve ItType(ItemCnt)
                'New ItType: ",", MinDam, ",", MaxDam, ",", MinAC, ",", MaxAC, ",", Durability, ",", Requirements, ",", Value, ",", qlvl, ",", InvPicNo, ",", GrPicNo, ",", InvWid, ",", InvHei, ",", TwoHanded, ",", Class
                f1 = 0
                ' InStr counts from 1 and Substring from 0. f1 holds the 1-based position of the
                ' previous comma, which is the 0-based index of the field's first character, and
                ' f2 - f1 - 1 is the field's length. For "Club,1,6,..." the first comma is at 5,
                ' giving Substring(0, 4) = "Club"; InStr(6, ...) then finds 7 and Substring(5, 1)
                ' = "1".
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the first character
                ItType(ItemCnt).ItType = TextLine.Substring(f1, f2 - f1 - 1)  'ItType
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the second
                ' Numeric fields are assigned from strings by VB's implicit conversion, so text
                ' that is not a number, or a number too large for the field (over 255 for a Byte),
                ' throws.
                ItType(ItemCnt).MinDam = TextLine.Substring(f1, f2 - f1 - 1) 'MinDam
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the third
                ItType(ItemCnt).MaxDam = TextLine.Substring(f1, f2 - f1 - 1) 'MaxDam
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the forth
                ItType(ItemCnt).MinAC = TextLine.Substring(f1, f2 - f1 - 1) 'MinAC
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the fifth
                ItType(ItemCnt).MaxAC = TextLine.Substring(f1, f2 - f1 - 1) 'MaxAC
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the sixth
                ItType(ItemCnt).Durability = TextLine.Substring(f1, f2 - f1 - 1) 'Durability
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the seventh
                ItType(ItemCnt).Requirements = TextLine.Substring(f1, f2 - f1 - 1) 'Requirements
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the eighth
                ItType(ItemCnt).Value = TextLine.Substring(f1, f2 - f1 - 1) 'Value
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the ninth
                ItType(ItemCnt).qlvl = TextLine.Substring(f1, f2 - f1 - 1) 'qlvl
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the tenth
                ItType(ItemCnt).InvPicNo = TextLine.Substring(f1, f2 - f1 - 1) 'InvPicNo
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the eleventh
                ItType(ItemCnt).GrPicNo = TextLine.Substring(f1, f2 - f1 - 1) 'GrPicNo
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the twelfth
                ItType(ItemCnt).InvWid = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the thirteenth
                ItType(ItemCnt).InvHei = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the fourteenth
                ' Converted from text such as True or False.
                ItType(ItemCnt).TwoHanded = TextLine.Substring(f1, f2 - f1 - 1) 'TwoHanded
                f1 = f2
                ' The last field has no trailing comma and runs to the end of the line.
                f2 = Len(TextLine)
                ItType(ItemCnt).ItemClass = TextLine.Substring(f1, f2 - f1) 'ItemClass
                ' A blank line, or one with too few commas, makes InStr return 0 and the length
                ' negative, so Substring throws; Finally closes the reader as the exception
                ' leaves.
                ItemCnt += 1
            End If
        Loop
        Finally
            ReadFile.Close()
        End Try
        ' Unique.dia uses the same fifteen-field layout and is read into the same structure, with
        ' the unique's name held in ItType.
        ReDim Unique(0)
        ItemCnt = 0
        ReadFile = New StreamReader(Diablo.MainLoc + "\Data\Unique.dia")
        Try
        Do Until ReadFile.EndOfStream
            TextLine = ReadFile.ReadLine
            If Left(TextLine, 1) <> "'" Then
                ReDim Preserve Unique(ItemCnt)
                f1 = 0
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the first character
                Unique(ItemCnt).ItType = TextLine.Substring(f1, f2 - f1 - 1)  'ItemName
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the second
                Unique(ItemCnt).MinDam = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the third
                Unique(ItemCnt).MaxDam = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the forth
                Unique(ItemCnt).MinAC = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the fifth
                Unique(ItemCnt).MaxAC = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the sixth
                Unique(ItemCnt).Durability = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the seventh
                Unique(ItemCnt).Requirements = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the eighth
                Unique(ItemCnt).Value = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the ninth
                Unique(ItemCnt).qlvl = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the tenth
                Unique(ItemCnt).InvPicNo = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the eleventh
                Unique(ItemCnt).GrPicNo = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the twelfth
                Unique(ItemCnt).InvWid = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the thirteenth
                Unique(ItemCnt).InvHei = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the fourteenth
                Unique(ItemCnt).TwoHanded = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = Len(TextLine)
                Unique(ItemCnt).ItemClass = TextLine.Substring(f1, f2 - f1) 'class
                ItemCnt += 1
            End If
        Loop
        Finally
            ReadFile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads Prefix.dia into Prefix, ten fields for each line that does not start with an
    ''' apostrophe. Steps, Min, Max and Range may be left blank and become 0; MinValue, MaxValue,
    ''' qLvl and Multiplier must hold numbers. Occurance is kept as raw text for the class-letter
    ''' search in GetItMagic.
    ''' </summary>
    Public Sub LoadPrefix()
        Dim ReadFile As StreamReader
        Dim TextLine As String
        Dim PrefixCnt As Short
        Dim f1, f2 As Short
        Dim Arg As String
        ' Once the table exists, later calls return without reading the file again.
        If Not Prefix Is Nothing Then Exit Sub
        ReDim Prefix(0)
        PrefixCnt = 0

        ReadFile = New StreamReader(Diablo.MainLoc + "\Data\Prefix.dia")
        Try

        Do Until ReadFile.EndOfStream
            TextLine = ReadFile.ReadLine
            If Left(TextLine, 1) <> "'" Then
                ReDim Preserve Prefix(PrefixCnt)
                'New prefix: ",", MinValue, ",", MaxValue, ",", Occurance, ",", qLvl, ",", steps, ",", Min, ",", Max, ",", range, ",", multiplier
                f1 = 0
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the first character
                Prefix(PrefixCnt).Title = TextLine.Substring(f1, f2 - f1 - 1)  'PrefixName
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the second
                Prefix(PrefixCnt).MinValue = TextLine.Substring(f1, f2 - f1 - 1) 'MinValue
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the third
                Prefix(PrefixCnt).MaxValue = TextLine.Substring(f1, f2 - f1 - 1) 'MaxValue
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the forth
                Prefix(PrefixCnt).Occurance = TextLine.Substring(f1, f2 - f1 - 1) 'Occurance
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the fifth
                Prefix(PrefixCnt).qLvl = TextLine.Substring(f1, f2 - f1 - 1) 'qLvl
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the sixth
                ' Each optional field is checked for empty text before conversion, since
                ' converting "" to a number throws.
                If TextLine.Substring(f1, f2 - f1 - 1) = "" Then
                    Prefix(PrefixCnt).Steps = 0
                Else
                    Prefix(PrefixCnt).Steps = TextLine.Substring(f1, f2 - f1 - 1) 'steps
                End If
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the seventh
                If TextLine.Substring(f1, f2 - f1 - 1) = "" Then
                    Prefix(PrefixCnt).Min = 0
                Else
                    Prefix(PrefixCnt).Min = TextLine.Substring(f1, f2 - f1 - 1) 'min
                End If
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the eighth
                If TextLine.Substring(f1, f2 - f1 - 1) = "" Then
                    Prefix(PrefixCnt).Max = 0
                Else
                    Prefix(PrefixCnt).Max = TextLine.Substring(f1, f2 - f1 - 1) 'max
                End If
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the ninth
                If TextLine.Substring(f1, f2 - f1 - 1) = "" Then
                    Prefix(PrefixCnt).Range = 0
                Else
                    Prefix(PrefixCnt).Range = TextLine.Substring(f1, f2 - f1 - 1) 'range
                End If
                f1 = f2
                f2 = Len(TextLine)
                ' Multiplier is the last field, read to the end of the line, and has no empty-text
                ' check.
                Prefix(PrefixCnt).Multiplier = TextLine.Substring(f1, f2 - f1) 'multiplier
                PrefixCnt += 1
            End If
        Loop
        Finally
            ReadFile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Reads Suffix.dia into Suffix with the same layout and blank-field rules as LoadPrefix, and
    ''' also only once.
    ''' </summary>
    Public Sub LoadSuffix()
        Dim ReadFile As StreamReader
        Dim TextLine As String
        Dim SuffixCnt As Short
        Dim f1, f2 As Short
        Dim Arg As String
        If Not Suffix Is Nothing Then Exit Sub
        ReDim Suffix(0)
        SuffixCnt = 0

        ReadFile = New StreamReader(Diablo.MainLoc + "\Data\Suffix.dia")
        Try

        Do Until ReadFile.EndOfStream
            TextLine = ReadFile.ReadLine
            If Left(TextLine, 1) <> "'" Then
                ReDim Preserve Suffix(SuffixCnt)
                'New Suffix: ",", MinValue, ",", MaxValue, ",", Occurance, ",", qLvl, ",", steps, ",", Min, ",", Max, ",", range, ",", multiplier
                f1 = 0
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the first character
                Suffix(SuffixCnt).Title = TextLine.Substring(f1, f2 - f1 - 1)  'SuffixName
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the second
                Suffix(SuffixCnt).MinValue = TextLine.Substring(f1, f2 - f1 - 1) 'MinValue
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the third
                Suffix(SuffixCnt).MaxValue = TextLine.Substring(f1, f2 - f1 - 1) 'MaxValue
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the forth
                Suffix(SuffixCnt).Occurance = TextLine.Substring(f1, f2 - f1 - 1) 'Occurance
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the fifth
                Suffix(SuffixCnt).qLvl = TextLine.Substring(f1, f2 - f1 - 1) 'qLvl
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the sixth
                ' Blank Steps, Min, Max and Range fields become 0, as in LoadPrefix.
                If TextLine.Substring(f1, f2 - f1 - 1) = "" Then
                    Suffix(SuffixCnt).Steps = 0
                Else
                    Suffix(SuffixCnt).Steps = TextLine.Substring(f1, f2 - f1 - 1) 'steps
                End If
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the seventh
                If TextLine.Substring(f1, f2 - f1 - 1) = "" Then
                    Suffix(SuffixCnt).Min = 0
                Else
                    Suffix(SuffixCnt).Min = TextLine.Substring(f1, f2 - f1 - 1) 'min
                End If
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the eighth
                If TextLine.Substring(f1, f2 - f1 - 1) = "" Then
                    Suffix(SuffixCnt).Max = 0
                Else
                    Suffix(SuffixCnt).Max = TextLine.Substring(f1, f2 - f1 - 1) 'max
                End If
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",") 'Finds the next comma after the ninth
                If TextLine.Substring(f1, f2 - f1 - 1) = "" Then
                    Suffix(SuffixCnt).Range = 0
                Else
                    Suffix(SuffixCnt).Range = TextLine.Substring(f1, f2 - f1 - 1) 'range
                End If
                f1 = f2
                f2 = Len(TextLine)
                Suffix(SuffixCnt).Multiplier = TextLine.Substring(f1, f2 - f1) 'multiplier
                SuffixCnt += 1
            End If
        Loop
        Finally
            ReadFile.Close()
        End Try
    End Sub

    ''' <summary>
    ''' Writes every ItemList slot, slot 0 included, to Item.dia and every ItemAff slot to
    ''' MgAff.dia, one line each in index order, replacing both files. LoadItems rebuilds the arrays
    ''' in file order, so line n comes back as index n, which keeps MagNo and ItemListLocation
    ''' pointing at the right entries.
    ''' </summary>
    Public Sub SaveItems()
        Dim Cnt As Short
        Dim OutFile As StreamWriter
        Dim OutLine As String
        OutFile = New StreamWriter(Diablo.MainLoc + "Item.dia", False)
        For Cnt = 0 To ItemList.Length - 1
            ' Fields follow the order LoadItems reads them in; a Nothing string in an empty slot
            ' is written as an empty field.
            OutLine = ItemList(Cnt).ItType + ","
            OutLine += ItemList(Cnt).ItName + ","
            OutLine &= ItemList(Cnt).AC & ","
            OutLine &= ItemList(Cnt).MinDam & ","
            OutLine &= ItemList(Cnt).MaxDam & ","
            OutLine &= ItemList(Cnt).Count & ","
            OutLine &= ItemList(Cnt).CurrDurability & ","
            ' A Boolean concatenates as True or False, which the last Identified branch in
            ' LoadItems converts back.
            OutLine &= ItemList(Cnt).Identified & ","
            ' Affects is written as it is, so a comma inside it would shift every later field when
            ' the line is read back.
            OutLine += ItemList(Cnt).Affects + ","
            OutLine &= ItemList(Cnt).Value & ","
            OutLine &= ItemList(Cnt).MagNo
            OutFile.Write(OutLine + vbCrLf)
        Next Cnt
        OutFile.Close()
        'Affects.dia
        OutFile = New StreamWriter(Diablo.MainLoc + "MgAff.dia", False)
        ' Twenty-one fields per slot, in the order LoadItems reads them.
        For Cnt = 0 To ItemAff.Length - 1
            OutLine = ItemAff(Cnt).ItemListLocation & ","
            OutLine &= ItemAff(Cnt).IncMana & ","
            OutLine &= ItemAff(Cnt).IncLife & ","
            OutLine &= ItemAff(Cnt).IncStr & ","
            OutLine &= ItemAff(Cnt).IncMag & ","
            OutLine &= ItemAff(Cnt).IncDex & ","
            OutLine &= ItemAff(Cnt).IncVit & ","
            OutLine &= ItemAff(Cnt).IncSpellLvl & ","
            OutLine &= ItemAff(Cnt).IncDamage & ","
            OutLine &= ItemAff(Cnt).LessDmgTaken & ","
            OutLine &= ItemAff(Cnt).PercentAC & ","
            OutLine &= ItemAff(Cnt).PercentToHit & ","
            OutLine &= ItemAff(Cnt).PercentDamage & ","
            OutLine &= ItemAff(Cnt).PercentStealLife & ","
            OutLine &= ItemAff(Cnt).PercentStealMana & ","
            OutLine &= ItemAff(Cnt).PercentDurability & ","
            OutLine &= ItemAff(Cnt).FireDam & ","
            OutLine &= ItemAff(Cnt).FireRes & ","
            OutLine &= ItemAff(Cnt).LightningDam & ","
            OutLine &= ItemAff(Cnt).LightningRes & ","
            OutLine &= ItemAff(Cnt).MagicRes
            OutFile.Write(OutLine + vbCrLf)
        Next Cnt
        OutFile.Close()
    End Sub

    ''' <summary>
    ''' Rebuilds ItemList from Item.dia and ItemAff from MgAff.dia, replacing whatever they held
    ''' before, and reloads every time it is called. Lines are split on commas just as in
    ''' LoadItType, and each line's position becomes its index. Both files must exist, and lines
    ''' starting with an apostrophe are skipped.
    ''' </summary>
    Public Sub LoadItems()
        Dim ReadFile, ReadFile1 As StreamReader
        Dim TextLine As String
        Dim ItemsCnt As Short
        Dim f1, f2 As Short
        Dim Arg As String

        ' With an empty file, one default slot is left, so index 0 is always present.
        ReDim ItemList(0)
        ItemsCnt = 0
        ReadFile = New StreamReader(Diablo.MainLoc + "Item.dia")
        Try
        Do Until ReadFile.EndOfStream
            TextLine = ReadFile.ReadLine
            If Left(TextLine, 1) <> "'" Then
                ReDim Preserve ItemList(ItemsCnt)
                'New item.dia:ItType,ItName,AC,MinDam,MaxDam,Amount,Durability,Identified,Affects,Value,MagNo
                f1 = 0
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemList(ItemsCnt).ItType = TextLine.Substring(f1, f2 - f1 - 1) 'ItType
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemList(ItemsCnt).ItName = TextLine.Substring(f1, f2 - f1 - 1) 'ItName
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemList(ItemsCnt).AC = TextLine.Substring(f1, f2 - f1 - 1) 'AC
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemList(ItemsCnt).MinDam = TextLine.Substring(f1, f2 - f1 - 1) 'MinDam
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemList(ItemsCnt).MaxDam = TextLine.Substring(f1, f2 - f1 - 1) 'MaxDam
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemList(ItemsCnt).Count = TextLine.Substring(f1, f2 - f1 - 1) 'Amount
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemList(ItemsCnt).CurrDurability = TextLine.Substring(f1, f2 - f1 - 1) 'Durability
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ' Identified accepts "0" and "1" as well as anything VB converts to Boolean, such
                ' as the True or False that SaveItems writes.
                If TextLine.Substring(f1, f2 - f1 - 1) = "0" Then
                    ItemList(ItemsCnt).Identified = False
                ElseIf TextLine.Substring(f1, f2 - f1 - 1) = "1" Then
                    ItemList(ItemsCnt).Identified = True
                Else
                    ItemList(ItemsCnt).Identified = TextLine.Substring(f1, f2 - f1 - 1) 'Identified
                End If
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ' Affects is taken up to the next comma, which is why it cannot contain one.
                ItemList(ItemsCnt).Affects = TextLine.Substring(f1, f2 - f1 - 1) 'Affects
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemList(ItemsCnt).Value = TextLine.Substring(f1, f2 - f1 - 1) 'Value
                f1 = f2
                f2 = Len(TextLine)
                ' MagNo is the last field and is read to the end of the line.
                ItemList(ItemsCnt).MagNo = TextLine.Substring(f1, f2 - f1) 'MagNo
                ItemsCnt += 1
            End If
        Loop
        Finally
            ReadFile.Close()
        End Try
        'Affects.dia
        ReDim ItemAff(0)
        ' With an empty MgAff.dia, one zeroed slot is left, so the next DefaultMagicItem call
        ' appends at index 1.
        ItemsCnt = 0
        ReadFile = New StreamReader(Diablo.MainLoc + "MgAff.dia")
        Try
        Do Until ReadFile.EndOfStream
            TextLine = ReadFile.ReadLine
            If Left(TextLine, 1) <> "'" Then
                ReDim Preserve ItemAff(ItemsCnt)
                'New Affects.dia: "0", ItemListLocation , ",", IncMana, ",", IncLife, ",", IncStr(sbyte), ",", IncMag(sbyte), ",", IncDex(sbyte), ",", IncVit(sbyte),
                '",", IncSpellLvl(sbyte), ",", IncDamage, ",", LessDmgTaken(sbyte), ",", PercentAC, ",", PercentToHit, ",", PercentDamage, ",", PercentStealLife(sbyte)
                ',",", PercentStealMana(sbyte), ",", PercentDurability, ",", FireDam, ",", FireRes(sbyte), ",", LightningDam, ",", LightningRes(sbyte), ",", MagicRes(sbyte)
                f1 = 0
                f2 = InStr(f1 + 1, TextLine, ",")
                ' Fields come back in the order SaveItems writes them; the SByte fields must fit
                ' -128..127 or the conversion throws.
                ItemAff(ItemsCnt).ItemListLocation = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).IncMana = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).IncLife = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).IncStr = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).IncMag = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).IncDex = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).IncVit = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).IncSpellLvl = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).IncDamage = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).LessDmgTaken = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).PercentAC = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).PercentToHit = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).PercentDamage = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).PercentStealLife = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).PercentStealMana = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).PercentDurability = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).FireDam = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).FireRes = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).LightningDam = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = InStr(f1 + 1, TextLine, ",")
                ItemAff(ItemsCnt).LightningRes = TextLine.Substring(f1, f2 - f1 - 1)
                f1 = f2
                f2 = Len(TextLine)
                ' MagicRes is the last field and is read to the end of the line.
                ItemAff(ItemsCnt).MagicRes = TextLine.Substring(f1, f2 - f1)
                ItemsCnt += 1
            End If
        Loop
        Finally
            ReadFile.Close()
        End Try
    End Sub
End Class
