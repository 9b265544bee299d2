' Declares a two-way map between property codes and names, where a name may yield no code, and a
' match test for a package id.
Imports UPK.Utils.PackageProfiles

Namespace ObjectDescriptors
    Public Interface INamelessPropertyMappingDescriptor

#Region "Methods"
        Function GetPropertyName(code As UInt16) As String
        Function GetPropertyCode(name As String) As UInt16?
        Function IsMatch(packageId As PackageProfileId) As Boolean
#End Region

    End Interface
End Namespace
