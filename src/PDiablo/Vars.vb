''' <summary>
''' Named values of Diablo.Status, CharAction and PerTalk.
''' </summary>
Public Module Vars
    Public Enum GameStatus As Byte
        Game = 1
        MainMenu = 4
    End Enum
    Public Enum PlayerAction As Byte
        Standing = 1
        Casting = 4
    End Enum
    ''' <summary>
    ''' The TalkClick case that holds a quest's talk; 0 to 7 are the town people's own menus.
    ''' </summary>
    Public Enum Person As SByte
        Pepin = 8
        Pegboy = 9
        Skelking = 10
        OldHag = 11
        Cain = 13
        Izual = 14
        Wirt = 15
        Drognan = 16
        Akara = 17
    End Enum
End Module
