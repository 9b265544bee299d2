Imports UPK.Utils.PackageProfiles.Meshes

Namespace PackageProfiles

''' <summary>
''' Base for every profile section. AreEqual lets two sections be compared.
''' </summary>
Public Interface IProfile
    Function AreEqual(other As IProfile) As Boolean
End Interface

End Namespace
