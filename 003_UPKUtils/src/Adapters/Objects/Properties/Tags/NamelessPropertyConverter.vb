' Translates between property names and the 16-bit codes that nameless tags store, using the
' object descriptor's mapping for the package profile, and gives the fixed value sizes of nameless
' types.
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties.Tags
Public Class NamelessPropertyConverter

    ''' <summary>
    ''' Never fails. Without a descriptor, a mapping or a mapped name, it returns "0x" followed by
    ''' the code as eight uppercase hex digits; code 42, for example, gives 0x0000002A. Tag readers
    ''' treat that as an unknown name.
    ''' </summary>
    Public Shared Function GetName(ByVal code As UInt16, ByVal objectDescriptor As IObjectDescriptor, ByVal profile As IPackageProfile) As String
        If Not objectDescriptor Is Nothing Then
            Dim propertyMapping As INamelessPropertyMappingDescriptor = objectDescriptor.GetNamelessPropertyMapping(profile.Id)
            If propertyMapping IsNot Nothing Then
                Dim name As String = propertyMapping.GetPropertyName(code)
                If Not String.IsNullOrEmpty(name) Then Return name
            End If
        End If

        Return "0x" + String.Format("{0:x8}", code).ToUpper()
    End Function

    ''' <summary>
    ''' Unlike GetName there is no fallback, since a real code must be written. A missing
    ''' descriptor, a missing profile mapping or an unmapped name each throws NotSupportedException.
    ''' </summary>
    Public Shared Function GetCode(ByVal name As String, ByVal className As String, ByVal objectDescriptor As IObjectDescriptor, ByVal profile As IPackageProfile) As UInt16
        If objectDescriptor Is Nothing Then
            Throw New NotSupportedException($"objectDescriptor required to create {className}.{name} property. Object class {className} was not found.")
        End If

        Dim propertyMapping As INamelessPropertyMappingDescriptor = objectDescriptor.GetNamelessPropertyMapping(profile.Id)

        If propertyMapping Is Nothing Then
            Throw New NotSupportedException($"nameless properties mapping required to create {className}.{name} property for package V{profile.Id.FileVersion}.{profile.Id.LicenseeVersion}. The mapping for this package version was not found.")
        End If

        Dim nameCode As UInt16? = propertyMapping.GetPropertyCode(name)

        If nameCode.HasValue Then
            Return nameCode.Value
        Else
            Throw New NotSupportedException($"nameless property mapping required to create {className}.{name} property for package V{profile.Id.FileVersion}.{profile.Id.LicenseeVersion}. Name {name} was not found the mapping.")
        End If
    End Function

    ''' <summary>
    ''' Readers replace StrProperty's 0 with a size computed from the stream; types not listed
    ''' throw.
    ''' </summary>
    Public Shared Function GetDataSize(ByVal propType As PropertyType) As Integer
        Select Case propType
            Case PropertyType.IntProperty : Return 4
            Case PropertyType.FloatProperty : Return 4
            Case PropertyType.NameProperty : Return 8             ' Number + Index
            Case PropertyType.BoolProperty : Return 0
            Case PropertyType.StrProperty : Return 0
            Case PropertyType.VectorProperty : Return 12          ' 3 floats = 3 * 4 = 12
            Case PropertyType.RotatorProperty : Return 12         ' 3 floats = 3 * 4 = 12
            Case PropertyType.ObjectProperty : Return 4           ' Reference
            Case Else
                Throw New NotSupportedException($"Nameless property type {propType} not supported")
        End Select
    End Function
End Class
End Namespace
