Imports System.Math

Namespace PDiablo
Partial Public Module Items
    'This is a list of all items on the map.  Each item has an index value that refers to this list.
    'It is important to note that once an item is stored in another character's inventory it is no longer
    'removed from this list (as other characters could access this list for that item.
    Public ItemList() As ItemVar
    Public GriswIt As New List(Of ItemVar)
    Public GriswPrIt As New List(Of ItemVar)
    Public AdriaIt As New List(Of ItemVar)
    Public PepinIt As New List(Of ItemVar)
    Public WirtIt As ItemVar

    'Ground items for item graphics
    Public GrItems() As GroundItems

    'Item affects list.  This would be defualt item affects for default items and the
    'generated affects for default items.
    Public ItemAff() As ItemAffects
    Public TnItemAff As ItemAffects()

    'Items are loaded from a default files on a character-by-character basis (basically for
    'starting inventories).  Item types are then loaded from a more central item database
    Private ItType() As ItemType

    'Holds unique items to be foud in the game and generated randomly
    Private Unique() As ItemType

    'Pefix and suffix variables: Used when base items are loaded and magic is added
    Private Prefix() As MagicItems
    Private Suffix() As MagicItems
    Public InvPics() As Image
    Public DurIcons As New List(Of Image)
    Private ItemRand As New Random
    Sub LoadItemPics()
        Dim f() As String = IO.Directory.GetFiles((Diablo.ImgLoc & "GrItems").Replace("\", "/"))

        'Load inventory pictures
        If InvPics IsNot Nothing Then Return

        Dim n As String
        Dim j As Short
        Dim TPic As Image

        ' 168 slots hold picture numbers 11 to 178. Each is stored at its number minus 11, which
        ' FindItPicNo undoes.
        ReDim InvPics(167)

        'Load 1 x 3 pics
        TPic = DiabGetImage("Items\inv1.png")
        For j = 11 To 60
            ' Pictures are cut left to right from one strip. With ResType 2, j = 13 starts at x =
            ' 2 * 28 = 56.
            InvPics(j - 11) = GetPicSection(TPic, (j - 11) * (14 * Diablo.ResType), 0, 14 * Diablo.ResType, 14 * Diablo.ResType)
        Next
        TPic.Dispose()
        TPic = Nothing

        'Load 1 x 6 pics
        TPic = DiabGetImage("Items\inv2.png")
        For j = 61 To 66
            InvPics(j - 11) = GetPicSection(TPic, (j - 61) * (14 * Diablo.ResType), 0, 14 * Diablo.ResType, 28 * Diablo.ResType)
        Next
        TPic.Dispose()
        TPic = Nothing

        'Load 1 x 9 pics
        TPic = DiabGetImage("Items\inv3.png")
        For j = 67 To 85
            InvPics(j - 11) = GetPicSection(TPic, (j - 67) * (14 * Diablo.ResType), 0, 14 * Diablo.ResType, 42 * Diablo.ResType)
        Next
        TPic.Dispose()
        TPic = Nothing

        'Load 2 x 2 pics
        TPic = DiabGetImage("Items\inv4.png")
        For j = 86 To 110
            InvPics(j - 11) = GetPicSection(TPic, (j - 86) * (28 * Diablo.ResType), 0, 28 * Diablo.ResType, 28 * Diablo.ResType)
        Next
        TPic.Dispose()
        TPic = Nothing

        'Load 2 x 3 pics
        TPic = DiabGetImage("Items\inv5.png")
        For j = 111 To 178
            InvPics(j - 11) = GetPicSection(TPic, (j - 111) * (28 * Diablo.ResType), 0, 28 * Diablo.ResType, 42 * Diablo.ResType)
        Next
        TPic.Dispose()
        TPic = Nothing

        'Load ground item pics
        j = 0
        For Each n In f
            Dim NewPath As String = n
            If Microsoft.VisualBasic.Right(NewPath, 3) <> "gif" Then Continue For
            ' Grows by one per .gif. If the folder has none, GrItems stays Nothing.
            ReDim Preserve GrItems(j)
            ' Strips the folder prefix so GrItName is the bare file name that FindGrPic compares
            ' with GrPicNo.
            NewPath = Microsoft.VisualBasic.Right(NewPath, NewPath.Length - Len(Diablo.ImgLoc & "GrItems\"))
            GrItems(j).GrItName = NewPath
            GrItems(j).GrItPic = DiabGetImage("GrItems\" & NewPath)
            j += 1
        Next

        'Load durability pictures
        TPic = DiabGetImage("DurPics\DurPics.png")
        For j = 0 To 15
            ' Sixteen square icons, each 16 * ResType wide, cut left to right.
            DurIcons.Add(GetPicSection(TPic, j * (16 * Diablo.ResType), 0, 16 * Diablo.ResType, 16 * Diablo.ResType))
        Next
        TPic.Dispose()
        TPic = Nothing
    End Sub

    Sub DefaultCharItemList(ByVal CharType As String)
        If CharType = "w" Then
            ' Slot 0 is left empty because item number 0 means "no item" elsewhere in this module.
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
            ItemList(6).Count = 100

            CharVar.ItHand1 = 1
            CharVar.InvCells(0, 0) = 2
            CharVar.InvCells(1, 0) = 3
            CharVar.ItHand2 = 4
            CharVar.InvCells(2, 0) = 5
            ' Item 5 starts at (2, 0). The negative number marks the two cells below it that the
            ' same item also takes.
            CharVar.InvCells(2, 1) = -5
            CharVar.InvCells(2, 2) = -5
            CharVar.InvCells(0, 1) = 6

            ' Starting items carry no affects, since LoadItemDefaults clears Affects. ItemAff
            ' therefore holds one empty entry.
            ReDim ItemAff(0)

            CharVar.CAttFrames = 16
            CharVar.CStandFrames = 10
        ElseIf CharType = "r" Then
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

            CharVar.ItHand1 = 1
            CharVar.InvCells(0, 0) = 2
            CharVar.InvCells(1, 0) = 3
            CharVar.InvCells(2, 0) = 4

            ReDim ItemAff(0)

            CharVar.CAttFrames = 12
            CharVar.CStandFrames = 8
        ElseIf CharType = "s" Then
            ReDim ItemList(4)
            ItemList(1).ItType = "Short Staff"
            LoadItemDefaults(1)
            ' Set after LoadItemDefaults, which would otherwise overwrite Value with the type's
            ' default.
            ItemList(1).Value = 520
            ItemList(2).ItType = "Potion of Mana"
            LoadItemDefaults(2)
            ItemList(3).ItType = "Potion of Mana"
            LoadItemDefaults(3)
            ItemList(4).ItType = "Gold"
            LoadItemDefaults(4)
            ItemList(4).Count = 100

            CharVar.ItHand1 = 1
            CharVar.InvCells(0, 0) = 2
            CharVar.InvCells(1, 0) = 3
            CharVar.InvCells(2, 0) = 4

            ReDim ItemAff(0)

            CharVar.CAttFrames = 16
            CharVar.CStandFrames = 8
        End If
    End Sub
    Sub LoadItemDefaults(ByVal ItemNo As Short)
        Dim A As Short
        Dim r As Random = ItemRand

        With ItemList(ItemNo)
            For A = 0 To ItType.Length - 1
                If .ItType = ItType(A).ItType Then
                    .ItName = ItType(A).ItType
                    ' MaxAC + 1 because the upper bound of Random.Next is exclusive.
                    .AC = r.Next(ItType(A).MinAC, ItType(A).MaxAC + 1)
                    .MinDam = ItType(A).MinDam
                    .MaxDam = ItType(A).MaxDam
                    If ItType(A).Durability = 999 Then
                        .CurrDurability = ItType(A).Durability
                    Else
                        ' The Double arguments are rounded to Integer and the upper bound is
                        ' exclusive. Example: Durability 60 gives Next(16, 45), so 16 to 44.
                        .CurrDurability = r.Next(1 + (ItType(A).Durability / 4), (3 * (ItType(A).Durability / 4)))
                    End If
                    .Value = ItType(A).Value
                    .Affects = ""
                    Exit For
                End If
            Next
        End With
    End Sub
    Function FindItTInfo(ByVal ItemType As String) As Short
        Dim A As Short

        For A = 0 To ItType.Length - 1
            If ItType(A).ItType = ItemType Then
                ' If no type matches, the function returns 0, so an unknown name maps to the first
                ' entry of ItType.
                FindItTInfo = A
                Exit Function
            End If
        Next
    End Function
    Function FindItPicNo(ByVal ItemNo As Short) As Short
        FindItPicNo = ItType(FindItTInfo(ItemList(ItemNo).ItType)).InvPicNo - 11
    End Function
    Function FindItType(ByVal ItemNo As Short) As ItemType
        If ItemNo = 0 Then Return Nothing
        FindItType = ItType(FindItTInfo(ItemList(ItemNo).ItType))
    End Function
    Function TnFindItType(ByVal IVar As ItemVar) As ItemType
        Return ItType(FindItTInfo(IVar.ItType))
    End Function
    Function FindItAffects(ByVal ItemNo As Short) As ItemAffects
        Dim A As Short

        ' Item 0, or no matching entry, returns an empty ItemAffects.
        If ItemNo = 0 Then Exit Function
        For A = 0 To ItemAff.Length - 1
            If ItemAff(A).ItemListLocation = ItemNo Then
                FindItAffects = ItemAff(A)
                Exit For
            End If
        Next
    End Function
    Function FindGrPic(ByVal ItemNo As Short) As Image
        Dim A As Byte
        Dim GrPicNo As String

        GrPicNo = FindItType(ItemNo).GrPicNo
        ' A is a Byte, so at most 256 ground pictures can be searched. There is no Exit, so the
        ' last matching name wins. No match returns Nothing.
        For A = 0 To GrItems.Length - 1
            If GrItems(A).GrItName = GrPicNo Then
                FindGrPic = GrItems(A).GrItPic
            End If
        Next
    End Function
    'Genertes a random (when required) item based on itemLvl (1 off of Monster Level) carried by a
    'Non-unique (i.e. randomly generated) monster.  It returns the itemIndex
    Function GenerateMonItem(ByVal iLvl As Byte, Optional ByVal UniqueMon As Boolean = False) As Short
        Dim i, j, GenNo, UpperFill As Short
        Dim r As Random = ItemRand
        Dim TryItems() As String

        'Deterimine whether or not we need to create the item
        Dim LowerGen, UpperGen As Short
        Dim MagGenChance As Short

        ' The current length is the next free index. The ReDim below grows ItemList by one, and
        ' that index is returned as the new item's number.
        UpperFill = ItemList.Length
        ' GenNo runs from 1 to 1000. For ordinary monsters 1-353 gives gold, 354-510 an item, and
        ' the rest (49%) nothing.
        GenNo = r.Next(1, 1001)
        If UniqueMon = False Then
            LowerGen = 353 'Original 333
            UpperGen = 510
            ' The chance is out of 1000. Example: iLvl 9 gives (21 + 8.9) * 10 = 299, about 30%.
            MagGenChance = ((21 + (0.89 * (iLvl + 1))) * 10)
        Else
            LowerGen = 0
            UpperGen = 1000
            MagGenChance = 1000
            ' A unique monster always drops an item, because every roll passes LowerGen 0 and
            ' falls within UpperGen 1000. That item is always magic, and the monster's own item
            ' level replaces iLvl.
            iLvl = Monster.GetMonUItLvl
        End If
        If GenNo <= LowerGen Then
            'Generate gold on the ground
            ReDim Preserve ItemList(UpperFill)
            ItemList(UpperFill).ItType = "Gold"
            LoadItemDefaults(UpperFill)
            ' The upper bound is exclusive. On level 3 the pile holds 15 to 44 gold.
            ItemList(UpperFill).Count = r.Next(5 * DiaMain.GameVars.LevelNo, 15 * DiaMain.GameVars.LevelNo)
            GenerateMonItem = UpperFill
        ElseIf GenNo <= UpperGen Then
            'Generate an item on the ground
            ReDim Preserve ItemList(UpperFill)
            ' Candidates need a qlvl from iLvl / 3 up to iLvl, and class "M" has no lower bound.
            ' Example: iLvl 12 allows qlvl 4 to 12.
            ReDim TryItems(0)

            'Find all possible items that could be generated
            For i = 0 To ItType.Length - 1
                'Item must be generated in dungeons (not just sold), be of the right level range, and not of the other or junk class
                If ((ItType(i).qlvl >= iLvl / 3) Or (ItType(i).ItemClass = "M")) And _
                 ItType(i).qlvl <= iLvl And ItType(i).ItemClass <> "O" Then
                    ' TryItems starts as one empty string, which the first match fills in place.
                    ' If no type qualifies it stays {""} and the item gets an empty type.
                    If TryItems.Length = 1 And TryItems(0) = "" Then
                        TryItems(0) = ItType(i).ItType
                    Else
                        ReDim Preserve TryItems(TryItems.Length)
                        TryItems(TryItems.Length - 1) = ItType(i).ItType
                    End If
                End If
            Next

            'Randomly pull one of the possibilities and initialize it
            i = r.Next(0, TryItems.Length)
            ItemList(UpperFill).ItType = TryItems(i)
            LoadItemDefaults(UpperFill)
            ItemList(UpperFill).Count = 0
            GenerateMonItem = UpperFill

            'Evaluate magic possibility event
            If ItType(FindItTInfo(TryItems(i))).ItemClass = "J" Or r.Next(1, 1001) <= MagGenChance Then 'Remember that 'j' are always magic/unique
                ItemList(UpperFill).MagNo = DefaultMagicItem(UpperFill)
                GetItMagic(UpperFill, iLvl, False, UniqueMon)
                ItemList(UpperFill).Identified = False
            Else
                ItemList(UpperFill).ItName = ItemList(UpperFill).ItType
                ItemList(UpperFill).Identified = True
            End If
            ' Values below zero become 1. A value of exactly 0 is kept.
            If ItemList(UpperFill).Value < 0 Then ItemList(UpperFill).Value = 1
        Else
            ' 0 tells the caller that nothing dropped.
            GenerateMonItem = 0
        End If
    End Function
    Function GenerateContainerItem(ByVal dLvl As Byte, ByVal ContainerType As String, ByVal X As Byte, ByVal Y As Byte) As Short
        Dim i, j, GenNo, UpperFill As Short
        Dim NewLvl As Byte
        Dim r As Random = ItemRand
        Dim TryItems() As String

        'Deterimine whether or not we need to create the item
        Dim LowerGen, UpperGen, GoldUpper As Short
        Dim MagGenChance As Short
        Dim CodeCont As SByte

        NewLvl = dLvl
        If ContainerType = "Sarc" Then
            LowerGen = 225
            UpperGen = 300
            GoldUpper = 500
            CodeCont = -1
        ElseIf ContainerType = "Chest" Then
            LowerGen = 650
            UpperGen = 1000
            GoldUpper = 1000
            ' 87.5% of chests double the item level but become magic only for class "J". The other
            ' 12.5% skip gold and always yield a magic item.
            If r.Next(1, 1001) <= 875 Then
                CodeCont = 0 'Tinker with ItemLevel
                NewLvl *= 2 'Make them significantly better
            Else
                CodeCont = 1 'Guarantee (structurally) an item
            End If
        ElseIf ContainerType = "Body" Then
            LowerGen = 650
            UpperGen = 1000
            GoldUpper = 1000
            CodeCont = -1
        End If
        UpperFill = ItemList.Length
        GenNo = r.Next(1, 1001)
        ' CodeCont 1 skips gold, so the roll falls through to the item branch.
        If GenNo <= LowerGen And CodeCont < 1 Then
            'Generate gold on the ground
            ReDim Preserve ItemList(UpperFill)
            ItemList(UpperFill).ItType = "Gold"
            LoadItemDefaults(UpperFill)
            ItemList(UpperFill).Count = r.Next(5 * DiaMain.GameVars.LevelNo, 15 * DiaMain.GameVars.LevelNo)
            GenerateContainerItem = UpperFill
        ElseIf GenNo <= UpperGen Or CodeCont = 1 Then
            'Generate an item on the ground
            ReDim Preserve ItemList(UpperFill)
            ReDim TryItems(0)

            'Find all possible items that could be generated
            For i = 0 To ItType.Length - 1
                'Item must be generated in dungeons (not just sold), be of the right level range, and not of the other or junk class
                If (ItType(i).qlvl >= NewLvl / 3 Or ItType(i).ItemClass = "M") And _
                 ItType(i).qlvl <= NewLvl And ItType(i).ItemClass <> "O" Then
                    If TryItems.Length = 1 And TryItems(0) = "" Then
                        TryItems(0) = ItType(i).ItType
                    Else
                        ReDim Preserve TryItems(TryItems.Length)
                        TryItems(TryItems.Length - 1) = ItType(i).ItType
                    End If
                End If
            Next

            'Randomly pull one of the possibilities and initialize it
            i = r.Next(0, TryItems.Length)
            ItemList(UpperFill).ItType = TryItems(i)
            LoadItemDefaults(UpperFill)
            ItemList(UpperFill).Count = 0
            GenerateContainerItem = UpperFill

            'Evaluate magic possibility event
            If ItType(FindItTInfo(TryItems(i))).ItemClass = "J" Or CodeCont = 1 Or (CodeCont = -1 And r.Next(1, 1001) <= ((21 + (0.89 * (NewLvl + 1))) * 10)) Then 'Remember that 'j' are always magic/unique
                ItemList(UpperFill).MagNo = DefaultMagicItem(UpperFill)
                If ContainerType <> "Chest" Then
                    GetItMagic(UpperFill, NewLvl, True, False)
                Else
                    GetItMagic(UpperFill, NewLvl, False, False)
                End If
                ItemList(UpperFill).Identified = False
            Else
                ItemList(UpperFill).ItName = ItemList(UpperFill).ItType
                ItemList(UpperFill).Identified = True
            End If
            If ItemList(UpperFill).Value < 0 Then ItemList(UpperFill).Value = 1
        ElseIf GenNo <= GoldUpper Then
            ' Only a sarcophagus reaches this branch. Rolls 301 to 500 (20%) spawn monster type 2
            ' on the container square instead of dropping anything. For chests and bodies UpperGen
            ' and GoldUpper are both 1000, so every roll is caught above.
            Monster.CreateMonster(2, X, Y)
            GenerateContainerItem = 0
        Else
            GenerateContainerItem = 0
        End If
    End Function
    Function GetChestItemCount(ByVal ChancePercent As Short, ByVal X As SByte, ByVal Y As SByte) As Byte
        ' ChancePercent is on a 1 to 1000 scale. The result counts items beyond the first. Any
        ' other HasObject value gives 0.
        If Map.GetMapSquare(X, Y).HasObject = 2 Then '50% for 1 item (2 items total)
            If ChancePercent <= 500 Then
                GetChestItemCount = 0
            Else
                GetChestItemCount = 1
            End If
        ElseIf Map.GetMapSquare(X, Y).HasObject = 4 Then '33% for 1 item, 33% for 2 (3 total)
            If ChancePercent <= 333 Then
                GetChestItemCount = 0
            ElseIf ChancePercent <= 666 Then
                GetChestItemCount = 1
            Else
                GetChestItemCount = 2
            End If
        ElseIf Map.GetMapSquare(X, Y).HasObject = 6 Then '25% for 1, 25% for 2, 25% for 3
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
            Exit Function
        End If
    End Function
    Function GenerateBookItem(ByVal dLvl As Byte, ByVal ContainerType As String) As Short
        Dim j, GenNo, UpperFill As Short
        Dim i As Integer
        Dim NewLvl As Byte
        Dim r As Random = ItemRand
        Dim TryItems() As String

        'Deterimine whether or not we need to create the item
        Dim LowerGen, UpperGen As Short
        Dim CodeCont As SByte

        ' Candidates reach twice the dungeon level and have no lower qlvl bound, so low-level
        ' books can still appear deep down.
        NewLvl = dLvl * 2
        If ContainerType = "Shelf" Then
            LowerGen = 1000
            UpperGen = 1000
        ElseIf ContainerType = "Stand" Then
            LowerGen = 200
            UpperGen = 800
        End If
        UpperFill = ItemList.Length
        GenNo = r.Next(1, 1001)
        ' Shelves always roll a book (class "O"). Stands give a book on 1-200 and a class "C" item
        ' otherwise. An unknown container type always takes the class "C" branch.
        If GenNo <= LowerGen Then 'Only allow books
            'Generate a Book item in the library
            ReDim Preserve ItemList(UpperFill)
            ReDim TryItems(0)

            'Find all possible items that could be generated
            For i = 0 To ItType.Length - 1
                'Item must be generated in dungeons (not just sold), be of the right level range, and not of the other or junk class
                If ItType(i).qlvl <= NewLvl And ItType(i).ItemClass = "O" Then
                    If TryItems.Length = 1 And TryItems(0) = "" Then
                        TryItems(0) = ItType(i).ItType
                    Else
                        ReDim Preserve TryItems(TryItems.Length)
                        TryItems(TryItems.Length - 1) = ItType(i).ItType
                    End If
                End If
            Next

            'Randomly pull one of the possibilities and initialize it
            j = r.Next(0, TryItems.Length)
            ItemList(UpperFill).ItType = TryItems(j)
            LoadItemDefaults(UpperFill)
            ItemList(UpperFill).Count = 0
            GenerateBookItem = UpperFill
        Else
            'Allow any non-book and non-gold item and make sure it is not magic
            ReDim Preserve ItemList(UpperFill)
            ReDim TryItems(0)

            'Find all possible items that could be generated
            For i = 0 To ItType.Length - 1
                'Item must be generated in dungeons (not just sold), be of the right level range, and not of the other or junk class
                If ItType(i).qlvl <= NewLvl And ItType(i).ItemClass = "C" Then
                    If TryItems.Length = 1 And TryItems(0) = "" Then
                        TryItems(0) = ItType(i).ItType
                    Else
                        ReDim Preserve TryItems(TryItems.Length)
                        TryItems(TryItems.Length - 1) = ItType(i).ItType
                    End If
                End If
            Next

            'Randomly pull one of the possibilities and initialize it
            j = r.Next(0, TryItems.Length)
            ItemList(UpperFill).ItType = TryItems(j)
            LoadItemDefaults(UpperFill)
            ItemList(UpperFill).Count = 0
            GenerateBookItem = UpperFill
        End If
        If ItemList(UpperFill).Value < 0 Then ItemList(UpperFill).Value = 1
    End Function
End Module
End Namespace
