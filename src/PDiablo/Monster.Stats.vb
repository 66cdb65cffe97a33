Option Explicit On 
Imports PDiablo.PDiablo.DiaMain
Imports PDiablo.PDiablo.Items
Imports System.Math
Namespace PDiablo
Partial Public Module Monster
#Region "Monster Loading & Limits"
    ''' <summary>
    ''' Fills the three monster slots for the map in GameVars.LevelNo. Mon1 and Mon2 are the two
    ''' regular kinds and MonU is the unique. Cases 1 to 16 are dungeon levels and 30 to 38 are
    ''' quest maps. Any other LevelNo matches no case, so all three slots keep whatever an earlier
    ''' call left in them. Every value is a literal, so nothing is worked out from another entry.
    ''' </summary>
    Public Sub LoadMonStats()
        'Mon 1 Stats
        Select Case GameVars.LevelNo
            ' Select Case reads GameVars.LevelNo once and runs at most one case, so a call writes
            ' one map's stats and leaves the others untouched. On levels 1 to 15 the case writes
            ' Mon1, Mon2 and MonU in full, and on the later cases it writes Mon1 and Mon2.
            Case 1
                ' Each With block in this method, apart from the MonU block on map 33, assigns the
                ' same thirteen fields from MonName to XP. A block that left one out would keep
                ' that field's value from whichever map was loaded before. A field added to the
                ' monster record therefore needs a line in every block.
                With Mon1
                    ' MonName and MonFolder are set independently. Here both are "Zombie", but
                    ' they often differ, as on level 4 where "Dark One" draws from the "Fallen One
                    ' Sw" folder.
                    .MonName = "Zombie" : .MonFolder = "Zombie"
                    ' The four frame counts go with the sprite set in MonFolder, not with the
                    ' monster. Every entry in this method that shares a folder repeats the same
                    ' four numbers. For example, all "Goat Man" entries use 64, 96, 20 and 12, and
                    ' all "Fallen One Sw" entries use 96, 104, 14 and 22. Changing a count for one
                    ' entry means changing it everywhere that folder appears.
                    .MWalkFrames = 192 : .MAttFrames = 96 : .MDeathFrames = 16 : .MHitFrames = 12
                    ' RangedType also follows the folder. It is 1 only with "SArcher" and "Goat
                    ' Archer", 3 only with "Acid Beast", 4 only with "Succubus" and 5 only with
                    ' "Mage". Every other folder has 0.
                    .MonLevel = 1 : .RangedType = 0 : .AC = 5
                    ' MinDam never exceeds MaxDam in any entry here, even in wide ranges such as 1
                    ' to 60. Keep that order when editing a range.
                    .ToHit = 10 : .MinDam = 3 : .MaxDam = 10 : .XP = 54
                End With
                ' Mon2 is filled after Mon1 but reads nothing from it, so either block can be
                ' edited or reordered alone. Skeleton's XP of 64 is above the Zombie's 54 even
                ' though its damage of 1 to 4 is below the Zombie's 3 to 10, which shows that XP
                ' does not track damage.
                With Mon2
                    .MonName = "Skeleton" : .MonFolder = "Saxe"
                    .MWalkFrames = 64 : .MAttFrames = 104 : .MDeathFrames = 17 : .MHitFrames = 12
                    .MonLevel = 1 : .RangedType = 0 : .AC = 0
                    .ToHit = 20 : .MinDam = 1 : .MaxDam = 4 : .XP = 64
                End With
                ' MonUType = 3 picks a unique built on Mon1's kind. It reuses Mon1's MonFolder,
                ' the four frame counts and RangedType, but gets its own level, damage and XP.
                ' Levels 1 to 14 all follow this split, so a new level should pair its two uniques
                ' the same way.
                If MonUType = 3 Then
                    ' MonUType is compared with 3 only on levels 1 to 14. It must therefore hold
                    ' its final value before this method runs, because changing it afterwards
                    ' leaves MonU as already written until the next call.
                    With MonU
                        .MonName = "Rotfeast the Hungry" : .MonFolder = "Zombie"
                        .MWalkFrames = 192 : .MAttFrames = 96 : .MDeathFrames = 16 : .MHitFrames = 12
                        ' Rotfeast keeps the Zombie's AC of 5 and ToHit of 10, and only MonLevel,
                        ' MinDam, MaxDam and XP move. Most uniques on levels 1 to 14 keep their
                        ' base kind's AC and ToHit the same way, with exceptions on levels 5, 8,
                        ' 13 and 14.
                        .MonLevel = 4 : .RangedType = 0 : .AC = 5
                        ' Rotfeast's XP of 108 is twice the Zombie's 54, and most uniques here
                        ' carry exactly twice their base kind's XP. Not all of them do, and each
                        ' number is typed in separately. Changing a base kind's XP therefore
                        ' leaves its unique's XP as it was.
                        .ToHit = 10 : .MinDam = 4 : .MaxDam = 12 : .XP = 108
                    End With
                Else
                    ' Every MonUType other than 3 lands here, so this unique is built on Mon2's
                    ' kind. It reuses Mon2's folder, frame counts and RangedType.
                    With MonU
                        ' Boneripper raises the Skeleton's level from 1 to 4 and its damage from 1
                        ' to 4 up to 6 to 15, while keeping AC 0 and ToHit 20.
                        .MonName = "Boneripper" : .MonFolder = "Saxe"
                        .MWalkFrames = 64 : .MAttFrames = 104 : .MDeathFrames = 17 : .MHitFrames = 12
                        .MonLevel = 4 : .RangedType = 0 : .AC = 0
                        .ToHit = 20 : .MinDam = 6 : .MaxDam = 15 : .XP = 128
                    End With
                End If
            ' Here Mon1 (Fiend, level 3) sits above Mon2 (Scavenger, level 2), while on level 4
            ' Mon2 is the higher kind. The two slots are not sorted by level.
            Case 2
                With Mon1
                    .MonName = "Fiend" : .MonFolder = "Fiend"
                    .MWalkFrames = 104 : .MAttFrames = 80 : .MDeathFrames = 13 : .MHitFrames = 18
                    .MonLevel = 3 : .RangedType = 0 : .AC = 0
                    .ToHit = 35 : .MinDam = 1 : .MaxDam = 6 : .XP = 102
                End With
                With Mon2
                    .MonName = "Scavenger" : .MonFolder = "Scavenger"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 16
                    .MonLevel = 2 : .RangedType = 0 : .AC = 10
                    .ToHit = 20 : .MinDam = 1 : .MaxDam = 5 : .XP = 80
                End With
                If MonUType = 3 Then
                    With MonU
                        ' Wrathraven jumps from the Fiend's level 3 to level 10, a gap of seven
                        ' and the widest of any unique on levels 1 to 4. Shadowbite in the other
                        ' branch reaches only level 4.
                        .MonName = "Wrathraven" : .MonFolder = "Fiend"
                        .MWalkFrames = 104 : .MAttFrames = 80 : .MDeathFrames = 13 : .MHitFrames = 18
                        .MonLevel = 10 : .RangedType = 0 : .AC = 0
                        .ToHit = 35 : .MinDam = 9 : .MaxDam = 22 : .XP = 204
                    End With
                Else
                    With MonU
                        ' Shadowbite's range is stretched at the top. Its MinDam of 3 is only 2
                        ' above the Scavenger's 1, while its MaxDam of 20 is four times the
                        ' Scavenger's 5.
                        .MonName = "Shadowbite" : .MonFolder = "Scavenger"
                        .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 16
                        .MonLevel = 4 : .RangedType = 0 : .AC = 10
                        .ToHit = 20 : .MinDam = 3 : .MaxDam = 20 : .XP = 160
                    End With
                End If
            ' Level 3 is the first map with a ranged regular kind, since Corpse Bow in Mon2 has
            ' RangedType 1 and levels 1 and 2 have none.
            Case 3
                With Mon1
                    .MonName = "Devil Kin" : .MonFolder = "Fallen One Sw"
                    .MWalkFrames = 96 : .MAttFrames = 104 : .MDeathFrames = 14 : .MHitFrames = 22
                    .MonLevel = 5 : .RangedType = 0 : .AC = 20
                    .ToHit = 25 : .MinDam = 4 : .MaxDam = 10 : .XP = 180
                End With
                With Mon2
                    ' Corpse Bow's XP of 210 is above Devil Kin's 180 even though both its damage
                    ' of 1 to 4 and its AC of 0 are lower, so a ranged kind's XP here is a typed
                    ' value and not a result of its melee numbers.
                    .MonName = "Corpse Bow" : .MonFolder = "SArcher"
                    .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 16 : .MHitFrames = 10
                    .MonLevel = 5 : .RangedType = 1 : .AC = 0
                    .ToHit = 25 : .MinDam = 1 : .MaxDam = 4 : .XP = 210
                End With
                ' The branch decides whether the unique is ranged. The Else side gives Skullfire
                ' with RangedType 1, and MonUType = 3 gives Gutshank with RangedType 0.
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Gutshank the Quick" : .MonFolder = "Fallen One Sw"
                        .MWalkFrames = 96 : .MAttFrames = 104 : .MDeathFrames = 14 : .MHitFrames = 22
                        .MonLevel = 6 : .RangedType = 0 : .AC = 20
                        .ToHit = 25 : .MinDam = 6 : .MaxDam = 16 : .XP = 360
                    End With
                Else
                    With MonU
                        ' Skullfire's damage of 6 to 10 is narrower than Gutshank's 6 to 16, yet
                        ' its XP of 420 is higher than Gutshank's 360. Each unique doubles its own
                        ' base kind's XP, which is 210 for Corpse Bow and 180 for Devil Kin.
                        .MonName = "Skullfire" : .MonFolder = "SArcher"
                        .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 16 : .MHitFrames = 10
                        .MonLevel = 6 : .RangedType = 1 : .AC = 0
                        .ToHit = 25 : .MinDam = 6 : .MaxDam = 10 : .XP = 420
                    End With
                End If
            ' On level 4 the Mon1 kind is the weaker one. Corpse Captain is MonLevel 4, lower than
            ' Dark One's 7 in Mon2 and even lower than level 3's Devil Kin at 5.
            Case 4
                With Mon1
                    .MonName = "Corpse Captain" : .MonFolder = "CCaptain"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 15 : .MHitFrames = 14
                    .MonLevel = 4 : .RangedType = 0 : .AC = 5
                    .ToHit = 30 : .MinDam = 3 : .MaxDam = 9 : .XP = 200
                End With
                With Mon2
                    ' Dark One reuses Devil Kin's folder with level 7 instead of 5, AC 15 instead
                    ' of 20, ToHit 30 instead of 25 and damage 4 to 8 instead of 4 to 10.
                    .MonName = "Dark One" : .MonFolder = "Fallen One Sw"
                    .MWalkFrames = 96 : .MAttFrames = 104 : .MDeathFrames = 14 : .MHitFrames = 22
                    .MonLevel = 7 : .RangedType = 0 : .AC = 15
                    .ToHit = 30 : .MinDam = 4 : .MaxDam = 8 : .XP = 255
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Shadowdrinker" : .MonFolder = "CCaptain"
                        .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 15 : .MHitFrames = 14
                        .MonLevel = 10 : .RangedType = 0 : .AC = 5
                        ' Shadowdrinker's damage of 18 to 26 does not overlap the Corpse Captain's
                        ' 3 to 9 at all, while its AC and ToHit stay at 5 and 30.
                        .ToHit = 30 : .MinDam = 18 : .MaxDam = 26 : .XP = 400
                    End With
                Else
                    With MonU
                        .MonName = "Shadowcrow" : .MonFolder = "Fallen One Sw"
                        .MWalkFrames = 96 : .MAttFrames = 104 : .MDeathFrames = 14 : .MHitFrames = 22
                        .MonLevel = 10 : .RangedType = 0 : .AC = 15
                        .ToHit = 30 : .MinDam = 12 : .MaxDam = 25 : .XP = 510
                    End With
                End If
            ' The "Goat Man" folder first appears here, and later entries on levels 7 and 8 and on
            ' maps 32, 33 and 34 reuse it under other names.
            Case 5
                With Mon1
                    .MonName = "Flesh Clan" : .MonFolder = "Goat Man"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 12
                    .MonLevel = 8 : .RangedType = 0 : .AC = 40
                    .ToHit = 50 : .MinDam = 4 : .MaxDam = 10 : .XP = 460
                End With
                With Mon2
                    .MonName = "Stone Clan Archer" : .MonFolder = "Goat Archer"
                    .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 20 : .MHitFrames = 12
                    .MonLevel = 10 : .RangedType = 1 : .AC = 35
                    ' Stone Clan Archer is MonLevel 10 while Flesh Clan in Mon1 is 8, so on this
                    ' map the ranged kind outranks the melee one.
                    .ToHit = 40 : .MinDam = 2 : .MaxDam = 9 : .XP = 645
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Deathshade Fleshmaul" : .MonFolder = "Goat Man"
                        .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 12
                        ' Deathshade is an exception to the usual unique pattern. It raises AC
                        ' from Flesh Clan's 40 to 46 and ToHit from 50 to 55 instead of keeping
                        ' them.
                        .MonLevel = 12 : .RangedType = 0 : .AC = 46
                        .ToHit = 55 : .MinDam = 12 : .MaxDam = 24 : .XP = 920
                    End With
                Else
                    With MonU
                        .MonName = "Bloodskin Darkbow" : .MonFolder = "Goat Archer"
                        .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 20 : .MHitFrames = 12
                        ' Bloodskin stays at the archer's MonLevel 10 and ToHit 40 but raises AC
                        ' from 35 to 55, so on this branch armour, not level, separates the unique
                        ' from its base kind.
                        .MonLevel = 10 : .RangedType = 1 : .AC = 55
                        .ToHit = 40 : .MinDam = 3 : .MaxDam = 16 : .XP = 1290
                    End With
                End If
            ' Overlord in Mon1 is level 10 and Winged-Demon in Mon2 is level 9, yet the
            ' Winged-Demon carries more XP, 662 against 635.
            Case 6
                With Mon1
                    .MonName = "Overlord" : .MonFolder = "Overlord"
                    .MWalkFrames = 80 : .MAttFrames = 120 : .MDeathFrames = 16 : .MHitFrames = 12
                    .MonLevel = 10 : .RangedType = 0 : .AC = 55
                    .ToHit = 55 : .MinDam = 6 : .MaxDam = 12 : .XP = 635
                End With
                With Mon2
                    .MonName = "Winged-Demon" : .MonFolder = "Gargoyle"
                    .MWalkFrames = 112 : .MAttFrames = 112 : .MDeathFrames = 18 : .MHitFrames = 20
                    .MonLevel = 9 : .RangedType = 0 : .AC = 45
                    .ToHit = 50 : .MinDam = 10 : .MaxDam = 16 : .XP = 662
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Bilefroth the Pit Master" : .MonFolder = "Overlord"
                        .MWalkFrames = 80 : .MAttFrames = 120 : .MDeathFrames = 16 : .MHitFrames = 12
                        .MonLevel = 12 : .RangedType = 0 : .AC = 55
                        .ToHit = 55 : .MinDam = 16 : .MaxDam = 23 : .XP = 1270
                    End With
                Else
                    With MonU
                        ' Nightwing jumps from the Winged-Demon's level 9 to 14, while Bilefroth
                        ' in the other branch goes only from 10 to 12. The unique met on this map
                        ' therefore differs by two levels depending on MonUType.
                        .MonName = "Nightwing the Cold" : .MonFolder = "Gargoyle"
                        .MWalkFrames = 112 : .MAttFrames = 112 : .MDeathFrames = 18 : .MHitFrames = 20
                        .MonLevel = 14 : .RangedType = 0 : .AC = 45
                        .ToHit = 50 : .MinDam = 18 : .MaxDam = 26 : .XP = 1324
                    End With
                End If
            ' The two kinds trade strengths here. Fire Clan has ToHit 70 against Unseen's 45,
            ' while Unseen hits harder at 12 to 20 against Fire Clan's 8 to 16.
            Case 7
                With Mon1
                    .MonName = "Unseen" : .MonFolder = "Unseen"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 24 : .MHitFrames = 16
                    .MonLevel = 11 : .RangedType = 0 : .AC = 30
                    .ToHit = 45 : .MinDam = 12 : .MaxDam = 20 : .XP = 935
                End With
                With Mon2
                    .MonName = "Fire Clan" : .MonFolder = "Goat Man"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 12
                    .MonLevel = 12 : .RangedType = 0 : .AC = 45
                    .ToHit = 70 : .MinDam = 8 : .MaxDam = 16 : .XP = 906
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Warpskull" : .MonFolder = "Unseen"
                        .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 24 : .MHitFrames = 16
                        .MonLevel = 12 : .RangedType = 0 : .AC = 30
                        ' Warpskull's MinDam of 28 is more than double the Unseen's 12, and its
                        ' MaxDam of 38 is just under double the Unseen's 20.
                        .ToHit = 45 : .MinDam = 28 : .MaxDam = 38 : .XP = 1870
                    End With
                Else
                    With MonU
                        .MonName = "Bloodgutter" : .MonFolder = "Goat Man"
                        .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 12
                        .MonLevel = 12 : .RangedType = 0 : .AC = 45
                        .ToHit = 70 : .MinDam = 24 : .MaxDam = 34 : .XP = 1812
                    End With
                End If
            ' Mud Man reuses the "Overlord" folder from level 6 at level 14, with AC 60 and ToHit
            ' 60 against the Overlord's 55 and 55.
            Case 8
                With Mon1
                    .MonName = "Mud Man" : .MonFolder = "Overlord"
                    .MWalkFrames = 80 : .MAttFrames = 120 : .MDeathFrames = 16 : .MHitFrames = 12
                    .MonLevel = 14 : .RangedType = 0 : .AC = 60
                    .ToHit = 60 : .MinDam = 8 : .MaxDam = 16 : .XP = 1165
                End With
                With Mon2
                    .MonName = "Night Clan" : .MonFolder = "Goat Man"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 12
                    .MonLevel = 14 : .RangedType = 0 : .AC = 50
                    .ToHit = 80 : .MinDam = 10 : .MaxDam = 20 : .XP = 1190
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Baron Sludge" : .MonFolder = "Overlord"
                        .MWalkFrames = 80 : .MAttFrames = 120 : .MDeathFrames = 16 : .MHitFrames = 12
                        ' Baron Sludge raises AC from Mud Man's 60 to 75 but keeps ToHit at 60,
                        ' which makes it another unique whose armour departs from its base kind's.
                        .MonLevel = 16 : .RangedType = 0 : .AC = 75
                        .ToHit = 60 : .MinDam = 24 : .MaxDam = 35 : .XP = 2330
                    End With
                Else
                    With MonU
                        .MonName = "Blighthorn Steelmace" : .MonFolder = "Goat Man"
                        .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 12
                        .MonLevel = 14 : .RangedType = 0 : .AC = 50
                        .ToHit = 80 : .MinDam = 20 : .MaxDam = 28 : .XP = 2380
                    End With
                End If
            ' Magma Demon's damage of 2 to 12 is below both of level 8's kinds (8 to 16 and 10 to
            ' 20) even though its MonLevel of 14 equals theirs. Damage does not rise steadily from
            ' map to map.
            Case 9
                With Mon1
                    .MonName = "Magma Demon" : .MonFolder = "Magma Demon"
                    .MWalkFrames = 112 : .MAttFrames = 112 : .MDeathFrames = 18 : .MHitFrames = 14
                    .MonLevel = 14 : .RangedType = 0 : .AC = 45
                    .ToHit = 50 : .MinDam = 2 : .MaxDam = 12 : .XP = 1309
                End With
                With Mon2
                    ' Mud Runner draws from the "Horned Demon" folder, the same one map 35's
                    ' Horned Demon uses, so the two share the frame counts 64, 112, 16 and 12.
                    .MonName = "Mud Runner" : .MonFolder = "Horned Demon"
                    .MWalkFrames = 64 : .MAttFrames = 112 : .MDeathFrames = 16 : .MHitFrames = 12
                    .MonLevel = 15 : .RangedType = 0 : .AC = 45
                    .ToHit = 70 : .MinDam = 6 : .MaxDam = 18 : .XP = 1404
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Firewound the Grim" : .MonFolder = "Magma Demon"
                        .MWalkFrames = 112 : .MAttFrames = 112 : .MDeathFrames = 18 : .MHitFrames = 14
                        .MonLevel = 16 : .RangedType = 0 : .AC = 45
                        .ToHit = 50 : .MinDam = 18 : .MaxDam = 22 : .XP = 2618
                    End With
                Else
                    With MonU
                        .MonName = "Breakspine" : .MonFolder = "Horned Demon"
                        .MWalkFrames = 64 : .MAttFrames = 112 : .MDeathFrames = 16 : .MHitFrames = 12
                        ' Breakspine moves three levels above Mud Runner, from 15 to 18, and its
                        ' damage of 25 to 34 sits entirely above Mud Runner's 6 to 18.
                        .MonLevel = 18 : .RangedType = 0 : .AC = 45
                        .ToHit = 70 : .MinDam = 25 : .MaxDam = 34 : .XP = 2808
                    End With
                End If
            ' Level 10 is the first map with RangedType 3, carried by Pit Beast in Mon2 and by
            ' Plaguewrath on the Else branch.
            Case 10
                With Mon1
                    .MonName = "Red Storm" : .MonFolder = "Red Storm"
                    ' Red Storm's 144 attack frames are exceeded here only by the "Mage" folder's
                    ' 160, and its 8 hit frames are among the lowest.
                    .MWalkFrames = 64 : .MAttFrames = 144 : .MDeathFrames = 17 : .MHitFrames = 8
                    .MonLevel = 18 : .RangedType = 0 : .AC = 30
                    .ToHit = 80 : .MinDam = 8 : .MaxDam = 18 : .XP = 2160
                End With
                With Mon2
                    ' Pit Beast is set again as Mon2 on level 11 with identical values. The two
                    ' blocks are separate copies, so an edit to one does not reach the other.
                    .MonName = "Pit Beast" : .MonFolder = "Acid Beast"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 24 : .MHitFrames = 16
                    .MonLevel = 21 : .RangedType = 3 : .AC = 35
                    .ToHit = 55 : .MinDam = 8 : .MaxDam = 18 : .XP = 2060
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "The Flayer" : .MonFolder = "Red Storm"
                        .MWalkFrames = 64 : .MAttFrames = 144 : .MDeathFrames = 17 : .MHitFrames = 8
                        .MonLevel = 20 : .RangedType = 0 : .AC = 30
                        .ToHit = 80 : .MinDam = 20 : .MaxDam = 35 : .XP = 4320
                    End With
                Else
                    With MonU
                        ' Plaguewrath and level 11's Chaoshowler carry the same values in every
                        ' field except MonName, so on these two maps the Else branch gives the
                        ' same fighting stats under two names.
                        .MonName = "Plaguewrath" : .MonFolder = "Acid Beast"
                        .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 24 : .MHitFrames = 16
                        .MonLevel = 21 : .RangedType = 3 : .AC = 35
                        .ToHit = 55 : .MinDam = 20 : .MaxDam = 30 : .XP = 4120
                    End With
                End If
            ' Level 11 keeps level 10's Mon2, so moving between these two maps changes only Mon1
            ' and the unique.
            Case 11
                With Mon1
                    .MonName = "Slayer" : .MonFolder = "Balrog"
                    ' A hit count of 2 is what the "Balrog" folder uses everywhere it appears.
                    ' Slayer, Windspawn, Guardian and Gorefeast all carry it.
                    .MWalkFrames = 56 : .MAttFrames = 112 : .MDeathFrames = 24 : .MHitFrames = 2
                    .MonLevel = 20 : .RangedType = 0 : .AC = 60
                    ' Slayer's ToHit of 100 is the first three-digit value among the regular
                    ' kinds, up from Red Storm's 80 on level 10.
                    .ToHit = 100 : .MinDam = 12 : .MaxDam = 20 : .XP = 2300
                End With
                With Mon2
                    .MonName = "Pit Beast" : .MonFolder = "Acid Beast"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 24 : .MHitFrames = 16
                    .MonLevel = 21 : .RangedType = 3 : .AC = 35
                    .ToHit = 55 : .MinDam = 8 : .MaxDam = 18 : .XP = 2060
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Windspawn" : .MonFolder = "Balrog"
                        .MWalkFrames = 56 : .MAttFrames = 112 : .MDeathFrames = 24 : .MHitFrames = 2
                        .MonLevel = 24 : .RangedType = 0 : .AC = 60
                        ' Windspawn's range of 35 to 40 is only five points wide, against its base
                        ' Slayer's eight-point spread of 12 to 20.
                        .ToHit = 100 : .MinDam = 35 : .MaxDam = 40 : .XP = 4600
                    End With
                Else
                    With MonU
                        .MonName = "Chaoshowler" : .MonFolder = "Acid Beast"
                        .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 24 : .MHitFrames = 16
                        .MonLevel = 21 : .RangedType = 3 : .AC = 35
                        .ToHit = 55 : .MinDam = 20 : .MaxDam = 30 : .XP = 4120
                    End With
                End If
            ' Storm Lord in Mon2 reuses the "Red Storm" folder from level 10 at level 22 instead
            ' of 18, with damage of 12 to 24 instead of 8 to 18.
            Case 12
                With Mon1
                    .MonName = "Guardian" : .MonFolder = "Balrog"
                    .MWalkFrames = 56 : .MAttFrames = 112 : .MDeathFrames = 24 : .MHitFrames = 2
                    .MonLevel = 22 : .RangedType = 0 : .AC = 65
                    .ToHit = 110 : .MinDam = 14 : .MaxDam = 22 : .XP = 2714
                End With
                With Mon2
                    .MonName = "Storm Lord" : .MonFolder = "Red Storm"
                    .MWalkFrames = 64 : .MAttFrames = 144 : .MDeathFrames = 17 : .MHitFrames = 8
                    .MonLevel = 22 : .RangedType = 0 : .AC = 35
                    .ToHit = 85 : .MinDam = 12 : .MaxDam = 24 : .XP = 2775
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Gorefeast" : .MonFolder = "Balrog"
                        .MWalkFrames = 56 : .MAttFrames = 112 : .MDeathFrames = 24 : .MHitFrames = 2
                        .MonLevel = 26 : .RangedType = 0 : .AC = 65
                        ' Gorefeast keeps Guardian's AC of 65 and ToHit of 110 while pushing
                        ' MaxDam from 22 to 55.
                        .ToHit = 110 : .MinDam = 20 : .MaxDam = 55 : .XP = 5428
                    End With
                Else
                    With MonU
                        .MonName = "Doomcloud" : .MonFolder = "Red Storm"
                        .MWalkFrames = 64 : .MAttFrames = 144 : .MDeathFrames = 17 : .MHitFrames = 8
                        .MonLevel = 26 : .RangedType = 0 : .AC = 35
                        ' Doomcloud's range of 1 to 60 ties with Rustweaver's as the widest in
                        ' this method. Its MinDam of 1 falls below Storm Lord's 12 even though
                        ' MaxDam rises from 24.
                        .ToHit = 85 : .MinDam = 1 : .MaxDam = 60 : .XP = 5550
                    End With
                End If
            ' The "Viper" folder appears only on this level, for Fire Drake in Mon1 and for
            ' Fangskin.
            Case 13
                With Mon1
                    .MonName = "Fire Drake" : .MonFolder = "Viper"
                    .MWalkFrames = 88 : .MAttFrames = 104 : .MDeathFrames = 18 : .MHitFrames = 12
                    .MonLevel = 23 : .RangedType = 0 : .AC = 65
                    .ToHit = 105 : .MinDam = 12 : .MaxDam = 24 : .XP = 3139
                End With
                With Mon2
                    .MonName = "Black Knight" : .MonFolder = "Black Knight"
                    .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 24 : .MHitFrames = 8
                    .MonLevel = 24 : .RangedType = 0 : .AC = 75
                    .ToHit = 110 : .MinDam = 15 : .MaxDam = 20 : .XP = 3360
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Fangskin" : .MonFolder = "Viper"
                        .MWalkFrames = 88 : .MAttFrames = 104 : .MDeathFrames = 18 : .MHitFrames = 12
                        .MonLevel = 28 : .RangedType = 0 : .AC = 65
                        .ToHit = 105 : .MinDam = 15 : .MaxDam = 50 : .XP = 6278
                    End With
                Else
                    With MonU
                        .MonName = "Rustweaver" : .MonFolder = "Black Knight"
                        .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 24 : .MHitFrames = 8
                        .MonLevel = 26 : .RangedType = 0 : .AC = 75
                        ' Rustweaver breaks both usual patterns. Its ToHit is 130 against the
                        ' Black Knight's 110, and its XP is 7300 rather than 2 × 3360 = 6720.
                        .ToHit = 130 : .MinDam = 1 : .MaxDam = 60 : .XP = 7300
                    End With
                End If
            Case 14
                With Mon1
                    .MonName = "Snow Witch" : .MonFolder = "Succubus"
                    .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 24 : .MHitFrames = 14
                    ' Snow Witch's damage starts at 1, while Stareye, the unique built on it,
                    ' starts at 30.
                    .MonLevel = 26 : .RangedType = 4 : .AC = 65
                    .ToHit = 110 : .MinDam = 1 : .MaxDam = 24 : .XP = 4084
                End With
                With Mon2
                    ' Doom Guard matches level 13's Rustweaver in MonLevel 26, AC 75 and ToHit 130
                    ' but differs in damage, 18 to 25 against 1 to 60, and in XP, 3650 against
                    ' 7300.
                    .MonName = "Doom Guard" : .MonFolder = "Black Knight"
                    .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 24 : .MHitFrames = 8
                    .MonLevel = 26 : .RangedType = 0 : .AC = 75
                    .ToHit = 130 : .MinDam = 18 : .MaxDam = 25 : .XP = 3650
                End With
                If MonUType = 3 Then
                    With MonU
                        .MonName = "Stareye the Witch" : .MonFolder = "Succubus"
                        .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 24 : .MHitFrames = 14
                        .MonLevel = 28 : .RangedType = 4 : .AC = 65
                        .ToHit = 110 : .MinDam = 30 : .MaxDam = 50 : .XP = 8168
                    End With
                Else
                    With MonU
                        .MonName = "Steelskull the Hunter" : .MonFolder = "Black Knight"
                        .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 24 : .MHitFrames = 8
                        .MonLevel = 28 : .RangedType = 0 : .AC = 85
                        ' Steelskull also breaks both patterns. Its AC is 85 and ToHit 150 against
                        ' Doom Guard's 75 and 130, and its XP is 8300 rather than 2 × 3650 = 7300.
                        .ToHit = 150 : .MinDam = 40 : .MaxDam = 50 : .XP = 8300
                    End With
                End If
            ' Level 15 is the only map from 1 to 16 where neither regular kind is melee: Soul
            ' Burner has RangedType 4 and Cabalist has 5.
            Case 15
                With Mon1
                    .MonName = "Soul Burner" : .MonFolder = "Succubus"
                    .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 24 : .MHitFrames = 14
                    .MonLevel = 30 : .RangedType = 4 : .AC = 85
                    .ToHit = 120 : .MinDam = 1 : .MaxDam = 35 : .XP = 4644
                End With
                With Mon2
                    .MonName = "Cabalist" : .MonFolder = "Mage"
                    ' The 8 walk frames belong to the "Mage" folder and recur in every Mage entry.
                    ' Cabalist, Advocate and Zhar the Mad all use 8, 160, 28 and 16.
                    .MWalkFrames = 8 : .MAttFrames = 160 : .MDeathFrames = 28 : .MHitFrames = 16
                    ' Cabalist's AC of 0 is shared by Advocate and Zhar the Mad, even though the
                    ' three Mage entries span MonLevel 16 to 30.
                    .MonLevel = 29 : .RangedType = 5 : .AC = 0
                    .ToHit = 110 : .MinDam = 14 : .MaxDam = 30 : .XP = 4929
                End With
                ' Level 15 sets MonU without testing MonUType, so Blackjade is the unique whatever
                ' MonUType holds.
                With MonU
                    .MonName = "Blackjade" : .MonFolder = "Succubus"
                    .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 24 : .MHitFrames = 14
                    ' Blackjade's MonLevel of 33 is the highest in this method, above Diablo's and
                    ' Advocate's 30 on level 16.
                    .MonLevel = 33 : .RangedType = 4 : .AC = 85
                    .ToHit = 120 : .MinDam = 30 : .MaxDam = 50 : .XP = 9288
                End With
            ' Level 16 and every quest map from 30 on never assign MonU, so it keeps the stats
            ' from the last map that did. Case 33 is the one exception, and it overwrites only
            ' MonLevel.
            Case 16
                With Mon1
                    .MonName = "Diablo" : .MonFolder = "Diablo"
                    .MWalkFrames = 48 : .MAttFrames = 128 : .MDeathFrames = 16 : .MHitFrames = 12
                    .MonLevel = 30 : .RangedType = 0 : .AC = 70
                    ' Diablo's ToHit of 220 and XP of 31666 are the largest values here. The next
                    ' highest XP is Blackjade's 9288.
                    .ToHit = 220 : .MinDam = 30 : .MaxDam = 60 : .XP = 31666
                End With
                With Mon2
                    ' Advocate steps up from Cabalist: level 30 instead of 29, ToHit 120 instead
                    ' of 110, damage 15 to 35 instead of 14 to 30, and XP 4968 instead of 4929.
                    .MonName = "Advocate" : .MonFolder = "Mage"
                    .MWalkFrames = 8 : .MAttFrames = 160 : .MDeathFrames = 28 : .MHitFrames = 16
                    .MonLevel = 30 : .RangedType = 5 : .AC = 0
                    .ToHit = 120 : .MinDam = 15 : .MaxDam = 35 : .XP = 4968
                End With
            ' From here on each case is a quest map. On this map, and on 33, 35, 36 and 38, Mon1
            ' and Mon2 receive identical values, so both regular slots describe a single kind.
            ' When editing one of these maps, change both blocks together.
            Case 30
                ' Butcher's two blocks match field for field, including XP 710, so either slot
                ' yields the same monster.
                With Mon1
                    ' Butcher is only MonLevel 6, but its AC of 50 is well above any regular
                    ' kind's AC on levels 1 to 4, where the highest is Devil Kin's 20.
                    .MonName = "Butcher" : .MonFolder = "Butcher"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 16 : .MHitFrames = 12
                    .MonLevel = 6 : .RangedType = 0 : .AC = 50
                    .ToHit = 50 : .MinDam = 6 : .MaxDam = 12 : .XP = 710
                End With
                With Mon2
                    .MonName = "Butcher" : .MonFolder = "Butcher"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 16 : .MHitFrames = 12
                    .MonLevel = 6 : .RangedType = 0 : .AC = 50
                    .ToHit = 50 : .MinDam = 6 : .MaxDam = 12 : .XP = 710
                End With
            ' Map 31 pairs a level-4 Corpse Captain with Leoric at level 14. That ten-level gap is
            ' the widest between the two regular slots on any map here.
            Case 31
                With Mon1
                    ' These values repeat level 4's Corpse Captain exactly, as a separate copy
                    ' that must be edited on its own.
                    .MonName = "Corpse Captain" : .MonFolder = "CCaptain"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 15 : .MHitFrames = 14
                    .MonLevel = 4 : .RangedType = 0 : .AC = 5
                    .ToHit = 30 : .MinDam = 3 : .MaxDam = 9 : .XP = 200
                End With
                With Mon2
                    ' Leoric's XP of 570 is less than half the 1165 given to level 8's Mud Man at
                    ' the same MonLevel of 14, so MonLevel alone does not set XP.
                    .MonName = "Leoric" : .MonFolder = "Leoric"
                    .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 16 : .MHitFrames = 12
                    .MonLevel = 14 : .RangedType = 0 : .AC = 70
                    .ToHit = 60 : .MinDam = 6 : .MaxDam = 16 : .XP = 570
                End With
            ' Both regular kinds on map 32 are MonLevel 8, one melee and one ranged with
            ' RangedType 1.
            Case 32
                With Mon1
                    ' Flesh Clan repeats level 5's Mon1 values and appears again as Mon2 on map
                    ' 34. Each of the three copies is edited separately.
                    .MonName = "Flesh Clan" : .MonFolder = "Goat Man"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 12
                    .MonLevel = 8 : .RangedType = 0 : .AC = 40
                    .ToHit = 50 : .MinDam = 4 : .MaxDam = 10 : .XP = 460
                End With
                With Mon2
                    ' Shares the "Goat Archer" folder, frame counts and RangedType with Stone Clan
                    ' Archer. Only its level, armour, accuracy, damage and XP differ.
                    .MonName = "Flesh Clan Archer" : .MonFolder = "Goat Archer"
                    .MWalkFrames = 64 : .MAttFrames = 128 : .MDeathFrames = 20 : .MHitFrames = 12
                    .MonLevel = 8 : .RangedType = 1 : .AC = 35
                    .ToHit = 35 : .MinDam = 1 : .MaxDam = 7 : .XP = 448
                End With
            ' Gharbad keeps Flesh Clan's level 8, AC 40 and ToHit 50, replaces its damage of 4 to
            ' 10 with 6 to 16, and doubles its XP from 460 to 920.
            Case 33
                With Mon1
                    ' Gharbad the Weak fills both regular slots with the same values.
                    .MonName = "Gharbad the Weak" : .MonFolder = "Goat Man"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 12
                    .MonLevel = 8 : .RangedType = 0 : .AC = 40
                    .ToHit = 50 : .MinDam = 6 : .MaxDam = 16 : .XP = 920
                End With
                With Mon2
                    .MonName = "Gharbad the Weak" : .MonFolder = "Goat Man"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 12
                    .MonLevel = 8 : .RangedType = 0 : .AC = 40
                    .ToHit = 50 : .MinDam = 6 : .MaxDam = 16 : .XP = 920
                End With
                ' Only MonLevel changes on MonU here. Its name, folder, frame counts and combat
                ' values stay as the previous map left them.
                With MonU
                    ' As an example of the carry-over, suppose level 2 was the last map loaded
                    ' with MonUType = 3. Entering map 33 then leaves MonU as Wrathraven with all
                    ' of its level 2 values except MonLevel, which drops from 10 to 7.
                    .MonLevel = 7
                End With
            ' Snotspill keeps Dark One's "Fallen One Sw" folder, AC of 15 and ToHit of 30, but at
            ' level 8 with damage of 10 to 18 and XP 510.
            Case 34
                With Mon1
                    .MonName = "Snotspill" : .MonFolder = "Fallen One Sw"
                    .MWalkFrames = 96 : .MAttFrames = 104 : .MDeathFrames = 14 : .MHitFrames = 22
                    .MonLevel = 8 : .RangedType = 0 : .AC = 15
                    .ToHit = 30 : .MinDam = 10 : .MaxDam = 18 : .XP = 510
                End With
                With Mon2
                    .MonName = "Flesh Clan" : .MonFolder = "Goat Man"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 20 : .MHitFrames = 12
                    .MonLevel = 8 : .RangedType = 0 : .AC = 40
                    .ToHit = 50 : .MinDam = 4 : .MaxDam = 10 : .XP = 460
                End With
            ' Map 35's Horned Demon is MonLevel 13, below Mud Runner's 15 on level 9, even though
            ' both draw from the "Horned Demon" folder.
            Case 35
                With Mon1
                    .MonName = "Horned Demon" : .MonFolder = "Horned Demon"
                    .MWalkFrames = 64 : .MAttFrames = 112 : .MDeathFrames = 16 : .MHitFrames = 12
                    .MonLevel = 13 : .RangedType = 0 : .AC = 40
                    .ToHit = 60 : .MinDam = 2 : .MaxDam = 16 : .XP = 1172
                End With
                With Mon2
                    .MonName = "Horned Demon" : .MonFolder = "Horned Demon"
                    .MWalkFrames = 64 : .MAttFrames = 112 : .MDeathFrames = 16 : .MHitFrames = 12
                    .MonLevel = 13 : .RangedType = 0 : .AC = 40
                    .ToHit = 60 : .MinDam = 2 : .MaxDam = 16 : .XP = 1172
                End With
            Case 36
                With Mon1
                    ' Illusion Weaver uses the Unseen folder and keeps its AC of 30, but raises
                    ' level from 11 to 13, ToHit from 45 to 60, damage from 12 to 20 up to 16 to
                    ' 24, and XP from 935 to 1500.
                    .MonName = "Illusion Weaver" : .MonFolder = "Unseen"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 24 : .MHitFrames = 16
                    .MonLevel = 13 : .RangedType = 0 : .AC = 30
                    .ToHit = 60 : .MinDam = 16 : .MaxDam = 24 : .XP = 1500
                End With
                With Mon2
                    .MonName = "Illusion Weaver" : .MonFolder = "Unseen"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 24 : .MHitFrames = 16
                    .MonLevel = 13 : .RangedType = 0 : .AC = 30
                    .ToHit = 60 : .MinDam = 16 : .MaxDam = 24 : .XP = 1500
                End With
            Case 37
                With Mon1
                    ' Horror Captain is a stronger variant on the "CCaptain" folder. Against
                    ' Corpse Captain it has level 8 for 4, AC 30 for 5, ToHit 40 for 30, damage 5
                    ' to 14 for 3 to 9, and XP 604 for 200.
                    .MonName = "Horror Captain" : .MonFolder = "CCaptain"
                    .MWalkFrames = 64 : .MAttFrames = 96 : .MDeathFrames = 15 : .MHitFrames = 14
                    .MonLevel = 8 : .RangedType = 0 : .AC = 30
                    .ToHit = 40 : .MinDam = 5 : .MaxDam = 14 : .XP = 604
                End With
                With Mon2
                    ' These values repeat map 35's Horned Demon block, which is itself a copy of
                    ' Mon1 there. All three copies must match if that kind is meant to stay the
                    ' same.
                    .MonName = "Horned Demon" : .MonFolder = "Horned Demon"
                    .MWalkFrames = 64 : .MAttFrames = 112 : .MDeathFrames = 16 : .MHitFrames = 12
                    .MonLevel = 13 : .RangedType = 0 : .AC = 40
                    .ToHit = 60 : .MinDam = 2 : .MaxDam = 16 : .XP = 1172
                End With
            ' Map 38 is the only quest map on which both regular slots are ranged, as each gets
            ' RangedType 5.
            Case 38
                With Mon1
                    ' Zhar the Mad fills both regular slots. He uses the "Mage" folder and
                    ' RangedType 5, the same as Cabalist and Advocate.
                    .MonName = "Zhar the Mad" : .MonFolder = "Mage"
                    .MWalkFrames = 8 : .MAttFrames = 160 : .MDeathFrames = 28 : .MHitFrames = 16
                    .MonLevel = 16 : .RangedType = 5 : .AC = 0
                    ' Zhar's XP of 4968 equals Advocate's on level 16, even though Zhar is
                    ' MonLevel 16 against Advocate's 30.
                    .ToHit = 120 : .MinDam = 16 : .MaxDam = 40 : .XP = 4968
                End With
                With Mon2
                    .MonName = "Zhar the Mad" : .MonFolder = "Mage"
                    .MWalkFrames = 8 : .MAttFrames = 160 : .MDeathFrames = 28 : .MHitFrames = 16
                    .MonLevel = 16 : .RangedType = 5 : .AC = 0
                    .ToHit = 120 : .MinDam = 16 : .MaxDam = 40 : .XP = 4968
                End With
        End Select

    End Sub


#End Region

End Module
End Namespace
