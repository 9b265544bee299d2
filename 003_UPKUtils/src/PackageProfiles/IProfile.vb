Imports UPK.Utils.PackageProfiles.Meshes

Namespace PackageProfiles

''' <summary>
''' Base for every profile section. AreEqual lets two sections be compared.
''' </summary>
Public Interface IProfile
    ''' <summary>
    ''' False when the parser cannot read this section for the package's version.
    ''' </summary>
    ReadOnly Property IsSupported As Boolean
    ''' <summary>
    ''' The message to throw with when IsSupported is False.
    ''' </summary>
    ReadOnly Property UnsupportedProfileMessage As String
    Function AreEqual(other As IProfile) As Boolean
End Interface

End Namespace
