Namespace PackageProfiles
''' <summary>
''' The MaterialInstanceConstant section. It has no layout settings of its own, only IsSupported.
''' </summary>
Public Interface IMaterialInstanceConstantProfile
    Inherits IProfile

End Interface
End Namespace
