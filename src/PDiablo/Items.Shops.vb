Namespace PDiablo
Partial Public Module Items

#Region "Enums & Constants"


#End Region

#Region "Variables"
    '---Global Item Variables---

    '---Item Types---

    '---Tristram Town Variables---

    '---Griswold Items---

    '---Adria Items---

    '---Pepin Items---

    '---Shared random generator for the shops---
    Private ShopRnd As New Random


#End Region

#Region "Town-related code"

    Public Sub PlayItGrSound(ByVal ItemNo As Short)
        ' Inside this sub the name ItType is a local string holding the class letter. It hides the
        ' module-level ItType array.
        Dim ItName As String = ItemList(ItemNo).ItType
        Dim ItType As String = FindItType(ItemNo).ItemClass

        ' Any class letter not listed below, such as "O" or "C", plays no sound at all.
        Select Case ItType
            Case "H"
                ' Helmet
                DiaMain.SoundPlay("inv\flipcap.wav")
            ' Any armor name not in the two lists falls to the light armor sound. Both listed
            ' groups currently play the same file.
            Case "A"
                ' Armor
                If ItName = "Ring Mail" Or ItName = "Chain Mail" Or ItName = "Scale Mail" Or ItName = "Splint Mail" Then
                    ' heavy armor
                    DiaMain.SoundPlay("inv\flipharm.wav")
                ElseIf ItName = "Breast Plate" Or ItName = "Plate Mail" Or ItName = "Field Plate" Or _
                    ItName = "Gothic Plate" Or ItName = "Full Plate Mail" Then
                    ' very heavy armor
                    DiaMain.SoundPlay("inv\flipharm.wav")
                Else
                    DiaMain.SoundPlay("inv\fliplarm.wav")
                End If
            ' Any weapon name not in the axe or hammer lists falls to the sword sound, including
            ' newly added weapon types.
            Case "W"
                ' One Hand Weapon
                If ItName = "Small Axe" Or ItName = "Axe" Or ItName = "Large Axe" Or _
                    ItName = "Broad Axe" Or ItName = "Battle Axe" Or ItName = "Great Axe" Then
                    ' axes
                    DiaMain.SoundPlay("inv\flipaxe.wav")
                ElseIf ItName = "Club" Or ItName = "Spiked Club" Or ItName = _
                    "Mace" Or ItName = "Morning Star" Or ItName = "Flail" Or _
                    ItName = "War Hammer" Or ItName = "Maul" Then
                    ' hammers
                    DiaMain.SoundPlay("inv\flipstaf.wav")
                Else
                    ' swords
                    DiaMain.SoundPlay("inv\flipswor.wav")
                End If
            Case "B"
                DiaMain.SoundPlay("inv\flipbow.wav")
            Case "T"
                ' Class "T" shares the hammer sound used for clubs and maces.
                DiaMain.SoundPlay("inv\flipstaf.wav")
            Case "S"
                DiaMain.SoundPlay("inv\flipshld.wav")
            Case "J"
                DiaMain.SoundPlay("inv\flipring.wav")
            Case "M"
                DiaMain.SoundPlay("inv\flippot.wav")
            Case "G"
                DiaMain.SoundPlay("inv\gold.wav")
        End Select
    End Sub

    ''' <summary>
    ''' Rebuilds all town stock in a fixed order: Adria's fixed potions and scroll, her random
    ''' items, Griswold's basic items, six premium items, Pepin's fixed potions and random items,
    ''' then Wirt's single item.
    ''' </summary>
    Public Sub LoadShopLists()
        Dim i As Byte

        '---Set random number & Item var---
        Dim IVar As New ItemVar
        ' This generator only sets how many random items each shop gets. The items themselves draw
        ' from the shared ShopRnd.
        Dim rnd As New Random

        '---Reset tn Item Affects---
        ReDim TnItemAff(0)
        ' Restocking shrinks the town affects list to one entry pointing at location 0.
        TnItemAff(0).ItemListLocation = 0

        '****************************
        '---Setup Adria's Items ----|
        '--- will always have afew pots to sell---
        '---also have items based on item level---
        '---there will be 1 set of items available each generation---
        '*****************************
        '---Reset Adria's Items---
        AdriaIt.Clear()
        '---add pots to buy---

        '---Add a regular Mana pot---
        IVar.ItType = "Potion of Mana"
        ' IVar is reused for every fixed item. Only ItType is set before each load, and a matching
        ' name overwrites the stat fields and clears the enchantments.
        IVar = LoadShopItemDefaults(IVar)

        '---Always add the pot to AdriaIt list---
        AdriaIt.Add(IVar)

        '---Add a FullMana pot---
        IVar.ItType = "Potion of Full Mana"
        IVar = LoadShopItemDefaults(IVar)

        '---Always add the pot to AdriaIt list---
        AdriaIt.Add(IVar)

        '---Add a town scroll---
        IVar.ItType = "Scroll of Town Portal"
        IVar = LoadShopItemDefaults(IVar)
        AdriaIt.Add(IVar)

        '---Add more items to buy---
        'Will Always have items in a set 'order'-- 1-250 Rand (Scrolls) 250-500(Charms) 500-750(Potions & jewelery) 750-1000( Rings & Amulets)

        '---Pick how many items---
        Dim iBoost As Byte = rnd.Next(7, 15)

        ' Next(7, 15) gives 7 to 14, and the loop includes both ends, so Adria gets 8 to 15 random
        ' items on top of her three fixed ones.
        For i = 0 To iBoost
            '---Make a random Item---
            MakeAdriaIt()
        Next

        '*******************************
        '---Setup Griswold's items-------
        '---Make Griswold Basic Item List---
        '*******************************
        '---pick how many standard items---
        GriswIt.Clear()
        GriswPrIt.Clear()
        iBoost = rnd.Next(10, 20)

        '---Cycle through Each time---
        For i = 0 To iBoost
            ' Next(10, 20) gives 10 to 19, and the loop includes both ends, so this adds 11 to 20
            ' basic items.
            MakeGrisBasIt()
        Next

        '---Make Griswold's premium items---
        MakeGrisPremIt(-1)
        ' The six calls pass level offsets -1, -1, 0, 0, 1, 2. Premium enchantments therefore run
        ' from one below to two above the shop IL, and the lowest case is always 5.
        MakeGrisPremIt(-1)
        MakeGrisPremIt(0)
        MakeGrisPremIt(0)
        MakeGrisPremIt(1)
        MakeGrisPremIt(2)


        '********************************
        '---Setup Pepin's Items--
        '--has Pots for Regular healing, avail from the start--
        '--Equivlent to Griswold's Setup BUT WITHOUT ANY SPECIAL enchatments!---
        '********************************
        '---Reset Pepin's Items---
        PepinIt.Clear()

        '---Add a regular Healing pot---
        IVar.ItType = "Potion of Healing"
        IVar = LoadShopItemDefaults(IVar)

        '---Always add the pot to PepinIt list---
        PepinIt.Add(IVar)

        '---Add a FullHealing pot---
        IVar.ItType = "Potion of Full Healing"
        IVar = LoadShopItemDefaults(IVar)

        '---Always add the pot to PepinIt list---
        PepinIt.Add(IVar)


        '---Pick how many standard items---
        iBoost = rnd.Next(7, 15)

        ' As with Adria, this adds 8 to 15 random items after the two fixed potions.
        For i = 0 To iBoost
            MakePepinIt()
        Next


        '****************************
        '---Setup Wirt's Item----
        '--will be a random item that is always magic for sale.... wish it was for 1gold! grr!----
        '****************************

        MakeWirtIt()

    End Sub

    ''' <summary>
    ''' Fills an item's base stats from the first ItType entry with the same ItType name. AC is
    ''' rolled between MinAC and MaxAC inclusive. All other stats are copied as they stand.
    ''' </summary>
    Public Function LoadShopItemDefaults(ByVal IVar As ItemVar) As ItemVar
        Dim i As Short

        '---=Declare Local Variables---
        Dim MR As Random = ShopRnd


        '***********************************
        '---Load Item defaults from the item types---
        '---This should be sent an itemvar that has 
        '"Itype" As a minimum
        '***************************

        With MR
            '---Load the model item---
            For i = 0 To ItType.Length - 1

                '---Match the Itmtypes sent to 
                If IVar.ItType = ItType(i).ItType Then
                    '---Base Item name---
                    IVar.ItName = ItType(i).ItType
                    ' Random.Next excludes its upper bound, hence the +1 to make MaxAC reachable.
                    IVar.AC = MR.Next(ItType(i).MinAC, ItType(i).MaxAC + 1)
                    IVar.MinDam = ItType(i).MinDam
                    IVar.MaxDam = ItType(i).MaxDam
                    IVar.CurrDurability = ItType(i).Durability
                    IVar.Value = ItType(i).Value
                    ' Clearing Affects and MagNo stops a reused item var from keeping the
                    ' enchantments of the previous item.
                    IVar.Affects = ""
                    IVar.MagNo = 0
                    Exit For
                End If
            Next
        End With

        ' If no ItType name matches, IVar comes back unchanged. Only the first matching entry is
        ' used.
        LoadShopItemDefaults = IVar

    End Function

    ''' <summary>
    ''' Maps character level to the highest qlvl the shops may stock. Levels 1 to 4 give 6, levels 5
    ''' to 13 give level + 2 (for example, level 9 gives 11), and anything else gives 16.
    ''' </summary>
    Public Function GetShopIlvl() As Byte
        '---Used while trying to populate shops with items of a certain IL---
        '---This function is used to set up what the max IL of items available will be---
        '---Each level of charachter will have an max IL increase of 1----
        '---Start at char level 5 (IL7)---
        Select Case CharVar.Level
            Case 1
                GetShopIlvl = 6
            Case 2
                GetShopIlvl = 6
            Case 3
                GetShopIlvl = 6
            Case 4
                GetShopIlvl = 6
            Case 5
                GetShopIlvl = 7
            Case 6
                GetShopIlvl = 8
            Case 7
                GetShopIlvl = 9
            Case 8
                GetShopIlvl = 10
            Case 9
                GetShopIlvl = 11
            Case 10
                GetShopIlvl = 12
            Case 11
                GetShopIlvl = 13
            Case 12
                GetShopIlvl = 14
            Case 13
                GetShopIlvl = 15
            ' Case Else covers levels 14 and up, and also any level outside 1 to 13.
            Case Else
                GetShopIlvl = 16
        End Select

    End Function

    ''' <summary>
    ''' Rolls 1 to 1000 and picks a band of 250 each: class "O", then "C", then "T", then "M".
    ''' Within the band, one matching type is picked uniformly, whatever its qlvl.
    ''' </summary>
    Public Sub MakeAdriaIt()
        '--purpose: make a random item for adrias shop---
        '---Will add a random item to the AdriaIt List---

        '---Declare local variables---

        Dim class1s() As String
        Dim iRand As Short
        Dim i As Short
        Dim iLvl As Byte
        Dim magic As String = ""
        ' All shop picks draw from the one shared ShopRnd. Separate Random objects made in quick
        ' succession can get the same time-based seed and repeat the same picks.
        Dim myRandom As Random = ShopRnd
        Dim tmpvar As New ItemVar

        '---Get the IL of the shops--
        iLvl = GetShopIlvl()

        '---Get random number---
        iRand = myRandom.Next(1, 1001)

        '---Clear Local Ilists---
        ReDim class1s(0)

        '---Will always have items in a set 'order'--
        '---1-250 Rand (Scrolls) 250-500(Charms) 500-750(Potions & jewelery) 750-1000( Rings & Amulets)


        '---Look for scrolls---
        If iRand <= 250 Then
            ' class1s starts as one empty slot. The first match fills that slot, and each later
            ' match grows the array by one. If no type fits the band, the single empty entry is
            ' still picked, and the item goes on with an empty type name. The same pattern repeats
            ' in every maker below.
            For i = 0 To ItType.Length - 1
                '---Look for a Scroll item that is lower or = to shop IL---
                If ItType(i).qlvl <= iLvl And ItType(i).ItemClass = "O" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next

            '---Charms---
        ElseIf iRand <= 500 Then
            '---Look for a Charm item that is lower or = to shop IL---
            For i = 0 To ItType.Length - 1
                '---Look for a Charm item that is lower or = to shop IL---
                If ItType(i).qlvl <= iLvl And ItType(i).ItemClass = "C" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If
                End If
            Next

            '---Do Potions---
        ElseIf iRand <= 750 Then
            '---Look for Potion list (and jewlery)---
            For i = 0 To ItType.Length - 1
                '---Reactive---
                If ItType(i).qlvl <= 2 * iLvl And ItType(i).ItemClass = "T" Then
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            ' Only the "T" band is enchanted. It also admits qlvl up to twice the shop IL, for
            ' example up to 18 at IL 9.
            magic = "T"

            '---Do Jewelery---
        Else
            '---Do Jewelery---

            '---Look for Jewelery potion list---
            For i = 0 To ItType.Length - 1
                If ItType(i).qlvl <= iLvl And ItType(i).ItemClass = "M" Then
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
        End If

        '---Get random number---
        iRand = myRandom.Next(0, class1s.Length)

        '---===Save the new random item class===---
        tmpvar.ItType = class1s(iRand)

        '---Set up the new Item Var with defaults---
        tmpvar = LoadShopItemDefaults(tmpvar)

        '---Set total number of items available in this catagory---
        tmpvar.Count = 0

        '---Reactive items are magical---
        If magic = "T" Then
            tmpvar = TnDefaultMagicItem(tmpvar)
            ' The enchantment level is twice the shop IL, which is at most 32 since GetShopIlvl
            ' caps at 16.
            tmpvar = TnGetItMagic(tmpvar, 2 * iLvl, "T")
        End If

        '---Make sure 0 Value is avoided---
        If tmpvar.Value < 0 Then tmpvar.Value = 1

        '---Add the thing to Adria's list of items---
        AdriaIt.Add(tmpvar)

    End Sub

    ''' <summary>
    ''' Rolls 1 to 1000 into five bands of 200: "A", "S", "W", "B", "J". Only the "J" band is
    ''' enchanted, at half the shop IL.
    ''' </summary>
    Public Sub MakeGrisBasIt()
        '--purpose: make a random item for griswold Basic shop---
        '---Will randomly select an item class, then randomly 
        'find an item form that class with an ilevel <= shop IL

        '---Declare local variables---

        Dim class1s() As String
        Dim iRand As Short
        Dim i As Short
        Dim iLvl As Byte
        '---Local var used to store magic quality if need be---
        Dim magic As String = ""
        '-Random gen---
        Dim myRandom As Random = ShopRnd
        '------Temp Item Var----
        Dim tmpvar As New ItemVar

        '---Get the IL of the shops--
        iLvl = GetShopIlvl()

        '---Get random number---
        iRand = myRandom.Next(1, 1001)

        '---Clear Local Ilists---
        ReDim class1s(0)


        '---=Make random item based on propabilties, IL, and char level
        If iRand <= 200 Then
            '---Select an armor---
            For i = 0 To ItType.Length - 1
                '---Look for an armor item that is <= shop IL & >= 1/3 shop IL---
                If (ItType(i).qlvl >= iLvl / 3) And (ItType(i).qlvl <= iLvl) And ItType(i).ItemClass = "A" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        ' iLvl / 3 is floating-point division, so the lower bound is fractional.
                        ' For example, IL 11 gives 3.67, so a whole-number qlvl must be at least
                        ' 4. Weapons and bows use the same lower bound but allow up to 2 * iLvl.
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next

            '---Shields---
        ElseIf iRand <= 400 Then

            '---Cylce through grab all shields---
            For i = 0 To ItType.Length - 1
                '---Look for a shield item that is <= shop IL & >= 1/3 shop IL---
                If (ItType(i).qlvl >= iLvl / 3) And (ItType(i).qlvl <= iLvl) And ItType(i).ItemClass = "S" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next

            '---Do Wep---
        ElseIf iRand <= 600 Then

            '---Cylce through grab all Wep---
            For i = 0 To ItType.Length - 1
                '---Look for a weapon item that is <= 2x shop IL & >= 1/3 shop IL---
                If (ItType(i).qlvl >= iLvl / 3) And (ItType(i).qlvl <= 2 * iLvl) And ItType(i).ItemClass = "W" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next

            '---Do Bow---
        ElseIf iRand <= 800 Then


            '---Cylce through grab all Bows---
            For i = 0 To ItType.Length - 1
                '---Look for a bow item that is <= 2x shop IL & >= 1/3 shop IL---
                If (ItType(i).qlvl >= iLvl / 3) And (ItType(i).qlvl <= 2 * iLvl) And ItType(i).ItemClass = "B" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next

            '-------Do Jewelery----
        Else

            '---Look for Jewelery list---
            For i = 0 To ItType.Length - 1
                ' Jewelry has no lower qlvl bound, so the cheapest "J" types stay available at
                ' every IL.
                If ItType(i).qlvl <= iLvl And ItType(i).ItemClass = "J" Then
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "J"
        End If

        '---Get random number---
        iRand = myRandom.Next(0, class1s.Length)

        '---===Save the new random item class===---
        tmpvar.ItType = class1s(iRand)

        '---Set up the new Item Var with defaults---
        tmpvar = LoadShopItemDefaults(tmpvar)

        '---Set total number of items available in this catagory---
        tmpvar.Count = 0

        '---Jewelery is magical---
        If magic = "J" Then
            tmpvar = TnDefaultMagicItem(tmpvar)
            ' CByte rounds halves to the even number. IL 11 gives 5.5, which becomes 6. IL 9 gives
            ' 4.5, which becomes 4. IL 7 gives 3.5, which becomes 4.
            tmpvar = TnGetItMagic(tmpvar, CByte(iLvl / 2), "J")
        End If

        '---Make sure 0 Value is avoided---
        If tmpvar.Value < 0 Then tmpvar.Value = 1

        '---Add the thing to Griswold's list of items---
        GriswIt.Add(tmpvar)

    End Sub

    ''' <summary>
    ''' Same bands and qlvl filters as MakeGrisBasIt. Every item is enchanted, with the class letter
    ''' passed as the magic kind and the shop IL shifted by iLvlMod.
    ''' </summary>
    Public Sub MakeGrisPremIt(ByVal iLvlMod As SByte)
        '--purpose: make a random item for griswold prem  shop---
        '---Will randomly select an item class, then randomly 
        'find an item form that class with an ilevel <= shop IL

        '---Declare local variables---

        Dim class1s() As String
        Dim iRand As Short
        Dim i As Short
        Dim iLvl As Byte
        '---Local var used to store magic quality if need be---
        Dim magic As String = ""
        '---Random gen---
        Dim myRandom As Random = ShopRnd
        '------Temp Item Var----
        Dim tmpvar As New ItemVar

        '---Get the IL of the shops--
        iLvl = GetShopIlvl()

        '---Get random number---
        iRand = myRandom.Next(1, 1001)

        '---Clear Local Ilists---
        ReDim class1s(0)


        '---=Make random item based on propabilties, IL, and char level
        If iRand <= 200 Then
            '---Select an armor---
            For i = 0 To ItType.Length - 1
                '---Look for an armor item that is <= shop IL & >= 1/3 shop IL---
                If (ItType(i).qlvl >= iLvl / 3) And (ItType(i).qlvl <= iLvl) And ItType(i).ItemClass = "A" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "A"

            '---Shields---
        ElseIf iRand <= 400 Then

            '---Cylce through grab all shields---
            For i = 0 To ItType.Length - 1
                '---Look for a shield item that is <= shop IL & >= 1/3 shop IL---
                If (ItType(i).qlvl >= iLvl / 3) And (ItType(i).qlvl <= iLvl) And ItType(i).ItemClass = "S" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "S"

            '---Do Wep---
        ElseIf iRand <= 600 Then

            '---Cylce through grab all Wep---
            For i = 0 To ItType.Length - 1
                '---Look for a weapon item that is <= 2x shop IL & >= 1/3 shop IL---
                If (ItType(i).qlvl >= iLvl / 3) And (ItType(i).qlvl <= 2 * iLvl) And ItType(i).ItemClass = "W" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "W"

            '---Do Bow---
        ElseIf iRand <= 800 Then
            '---Cylce through grab all Bows---
            For i = 0 To ItType.Length - 1
                '---Look for a bow item that is <= 2x shop IL & >= 1/3 shop IL---
                If (ItType(i).qlvl >= iLvl / 3) And (ItType(i).qlvl <= 2 * iLvl) And ItType(i).ItemClass = "B" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "B"

            '-------Do Jewelery----
        Else

            '---Look for Jewelery list---
            For i = 0 To ItType.Length - 1
                If ItType(i).qlvl <= iLvl And ItType(i).ItemClass = "J" Then
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "J"
        End If

        '---Get random number---
        iRand = myRandom.Next(0, class1s.Length)

        '---===Save the new random item class===---
        tmpvar.ItType = class1s(iRand)

        '---Set up the new Item Var with defaults---
        tmpvar = LoadShopItemDefaults(tmpvar)

        '---Set total number of items available in this catagory---
        tmpvar.Count = 0

        '---All PremItems will be magic defenetly---
        tmpvar = TnDefaultMagicItem(tmpvar)
        ' iLvl + iLvlMod is computed in a type wider than Byte, so an offset of -1 does not wrap
        ' before CByte. GetShopIlvl never returns below 6, so the lowest level passed here is 5.
        tmpvar = TnGetItMagic(tmpvar, CByte(iLvl + iLvlMod), magic)

        '---Make sure 0 Value is avoided---
        If tmpvar.Value < 0 Then tmpvar.Value = 1

        '---Add the thing to Griswold's premium list of items---
        GriswPrIt.Add(tmpvar)

    End Sub


    ''' <summary>
    ''' Rolls 1 to 1000: 1 to 350 picks class "C", and the rest pick class "M". Pepin's items are
    ''' never enchanted, and only the upper qlvl bound applies.
    ''' </summary>
    Public Sub MakePepinIt()
        '--purpose: make a random item for Pepin's  shop---
        '---Will randomly select an Pepin class, then randomly 
        'find an item form that class with an ilevel <= shop IL

        '---Declare local variables---
        Dim class1s() As String
        Dim iRand, i As Short
        Dim iLvl As Byte
        Dim magic As String = ""
        '---Random gen---
        Dim myRandom As Random = ShopRnd
        '---Temp Item Var----
        Dim tmpvar As New ItemVar

        '---Get the IL of the shops--
        iLvl = GetShopIlvl()

        '---Get random number---
        iRand = myRandom.Next(1, 1001)


        '---Clear Local Ilists---
        ReDim class1s(0)


        '---=Make random item based on propabilties, IL, and char level
        If iRand <= 350 Then
            '---Select a charm---
            For i = 0 To ItType.Length - 1
                '---Look for a charm item that is <= shop IL---
                If (ItType(i).qlvl <= iLvl) And ItType(i).ItemClass = "C" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next

            '---Do Jewelery
        Else

            '---Look for Jewelery list---
            For i = 0 To ItType.Length - 1
                If ItType(i).qlvl <= iLvl And ItType(i).ItemClass = "M" Then
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
        End If

        '---Get random number---
        iRand = myRandom.Next(0, class1s.Length)

        '---===Save the new random item class===---
        tmpvar.ItType = class1s(iRand)

        '---Set up the new Item Var with defaults---
        tmpvar = LoadShopItemDefaults(tmpvar)

        '---Set total number of items available in this catagory---
        tmpvar.Count = 0

        '---Make sure 0 Value is avoided---
        If tmpvar.Value < 0 Then tmpvar.Value = 1

        '---Add the thing to Pepin's list of items---
        PepinIt.Add(tmpvar)

    End Sub

    ''' <summary>
    ''' Same five bands as Griswold, with a tighter lower bound. The item is always enchanted at
    ''' twice the shop IL. Each call replaces WirtIt, so Wirt holds one item.
    ''' </summary>
    Public Sub MakeWirtIt()
        '--purpose: make a random item Wirt's shop---
        '---Will randomly select an item class, then randomly 
        'find an item form that class with an ilevel <= shop IL

        '---Declare local variables---

        '---loacl vars--
        Dim class1s() As String
        Dim iRand As Short
        Dim i As Short
        Dim iLvl As Byte
        Dim magic As String = ""
        '---Random gen---
        Dim myRandom As Random = ShopRnd
        '-----Temp Item Var----
        Dim tmpvar As New ItemVar

        '---Get the IL of the shops--
        iLvl = GetShopIlvl()

        '---Get random number---
        iRand = myRandom.Next(1, 1001)


        '---Clear Local Ilists---
        ReDim class1s(0)


        '---=Make random item based on propabilties, IL, and char level
        If iRand <= 200 Then
            '---Select an armor---
            For i = 0 To ItType.Length - 1
                '---Look for an armor item that is <= shop IL & >= 1/2 shop IL---
                If (ItType(i).qlvl >= iLvl / 2) And (ItType(i).qlvl <= iLvl) And ItType(i).ItemClass = "A" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        ' The lower bound here is half the IL rather than a third, so Wirt skips
                        ' the cheapest types. For example, IL 7 gives 3.5, so a whole-number qlvl
                        ' must be at least 4.
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "A"

            '---Shields---
        ElseIf iRand <= 400 Then

            '---Cylce through grab all shields---
            For i = 0 To ItType.Length - 1
                '---Look for a shield item that is <= shop IL & >= 1/2 shop IL---
                If (ItType(i).qlvl >= iLvl / 2) And (ItType(i).qlvl <= iLvl) And ItType(i).ItemClass = "S" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "S"

            '---Do Wep---
        ElseIf iRand <= 600 Then

            '---Cylce through grab all Wep---
            For i = 0 To ItType.Length - 1
                '---Look for a weapon item that is <= 2x shop IL & >= 1/2 shop IL---
                If (ItType(i).qlvl >= iLvl / 2) And (ItType(i).qlvl <= 2 * iLvl) And ItType(i).ItemClass = "W" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "W"

            '---Do Bow---
        ElseIf iRand <= 800 Then
            '---Cylce through grab all Bows---
            For i = 0 To ItType.Length - 1
                '---Look for a bow item that is <= 2x shop IL & >= 1/2 shop IL---
                If (ItType(i).qlvl >= iLvl / 2) And (ItType(i).qlvl <= 2 * iLvl) And ItType(i).ItemClass = "B" Then
                    '---Match that it is the same class as the random generated class
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "B"

            '-------Do Jewelery----
        Else

            '---Look for Jewelery list---
            For i = 0 To ItType.Length - 1
                '---Must be a jewelery item that will have a Jlevel lower
                'or equal to the shop IL
                '---and be of Iclass = "J"
                If ItType(i).qlvl <= iLvl And ItType(i).ItemClass = "J" Then
                    If class1s.Length = 1 And class1s(0) = "" Then
                        class1s(0) = ItType(i).ItType
                    Else
                        ReDim Preserve class1s(class1s.Length)
                        class1s(class1s.Length - 1) = ItType(i).ItType
                    End If

                End If
            Next
            magic = "J"
        End If

        '---Get random number---
        iRand = myRandom.Next(0, class1s.Length)

        '---===Save the new random item class===---
        tmpvar.ItType = class1s(iRand)

        '---Set up the new Item Var with defaults---
        tmpvar = LoadShopItemDefaults(tmpvar)

        '---Set total number of items available in this catagory---
        tmpvar.Count = 0

        '---All Wirt's Its will be magic---
        tmpvar = TnDefaultMagicItem(tmpvar)
        ' Wirt's enchantment level is twice the shop IL, for example 20 at IL 10. This is the
        ' highest of any shop.
        tmpvar = TnGetItMagic(tmpvar, 2 * iLvl, magic)


        '---Make sure 0 Value is avoided---
        If tmpvar.Value < 0 Then tmpvar.Value = 1

        '---Add the thing to Wirt's itemvar---
        WirtIt = tmpvar


    End Sub

#End Region

End Module
End Namespace
