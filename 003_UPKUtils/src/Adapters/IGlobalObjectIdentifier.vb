' Extends the object identifier with the file path and lower-case name of the package that holds
' the object.
Imports UPK.Utils.Packages

Namespace Adapters
    Public Interface IGlobalObjectIdentifier : Inherits IObjectIdentifier
        ReadOnly Property PackageFilePath As String
        ReadOnly Property PackageLowerCaseName As String
    End Interface
End Namespace
