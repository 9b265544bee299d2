Namespace PackageProfiles
''' <summary>
''' Name entry layout: flag width, a trailing zero and a byte-sized length.
''' </summary>
Public Interface IFNameEntryProfile
    Inherits IProfile

    'AN1Ps3 = &H40_11_40_F8_BF_91_68_13 = 4399750547760998400?, Hijack consoles?
    'XmenDestiny(&H40_11_40_F8_BF_91_68_13 = 4399750547760998400) and XmenDestiny2 (0 = &H40_11_40_F8_BF_91_68_13 = 4399750547760998400) = &H40_10_00_40_F8_BF_91_68_13 = 4396978843682380  and ME1 (&H40_11_00_40_F8_BF_91_68_13 = 4397254554219620) has ffff for no reason in some packages
    ReadOnly Property HasFlags As Boolean

    ''' <summary>
    ''' X_MEN_Destiny (PS3)
    ''' </summary>
    ReadOnly Property Has64BitFlags As Boolean


    'MassEffect1 (Last char always zero even when not indicated in hex but the size is), BX Decl XBoX360, Bioshock1/2 xbox360
    ReadOnly Property IsNameEndedWithZero As Boolean

    'bioshock1/2 PS3, Mafia2
    ReadOnly Property IsLenghtAsByte As Boolean

End Interface
End Namespace
