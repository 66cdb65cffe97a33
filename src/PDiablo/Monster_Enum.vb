Namespace PDiablo
    Public Module Monster_Enum
        ''' <summary>
        ''' MonType: 1 and 2 are the level's two kinds (Mon1, Mon2 frames), 3 and 4 the uniques drawn
        ''' from MonU.
        ''' </summary>
        Public Enum Mon_Type As Byte
            Mon = 1
            Unique = 2
            Skell = 3
            Skell2 = 4
        End Enum
        ''' <summary>
        ''' MonAction as HitMon sets it: 6 on a strong hit, 4 at death.
        ''' </summary>
        Public Enum Mon_Action As Byte
            Looking = 1
            Walking = 2
            Attacking = 3
            Dying = 4
            Hit = 6
        End Enum
    End Module

    Public Module MonsterData_Enum
    End Module

    Public Module Map_Enum
    End Module
End Namespace
