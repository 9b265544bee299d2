' Lists target platforms from PC at 0 to WiiU at 5, with Unknown as -1.
Namespace GameProfiles
    Public Enum Platforms
        Unknown = -1
        PC = 0
        PS3 = 1
        PS4 = 2
        XBox360 = 3
        [Switch] = 4
        WiiU = 5
    End Enum
End Namespace
