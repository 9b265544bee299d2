' Holds one import-table entry: a package name, a type name, an owner reference, an object name,
' and an optional GUID that the profile switches on. ReadData and WriteData follow the same field
' order, which the profile chooses, and GetCalculatedLocalDataSize adds up the same fields. Create
' and Update store the given name and owner instances directly, so callers and this import share
' them.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Packages
    Public Class FObjectImport
        Inherits FileDataBase
        
        Public Sub New()
        End Sub
        
        ''' <summary>
        ''' Created up front so ReadData can fill them in place.
        ''' </summary>
        Private _packageName As New UNameIndex()
        Private _typeName As New UNameIndex()
        Private _ownerReference As New UObjectReference()
        Private _name As New UNameIndex()
        
        ''' <summary>
        ''' Used only for profiles with HasUnknownGuidAfterObjectName and Nothing otherwise.
        ''' </summary>
        Private _unknownGuidAfterObjectName As FGuid
        
        Public ReadOnly Property PackageName As UNameIndex
            Get
                Return _packageName
            End Get
        End Property
        
        Public ReadOnly Property TypeName As UNameIndex
            Get
                Return _typeName
            End Get
        End Property
        
        Public ReadOnly Property Name As UNameIndex
            Get
                Return _name
            End Get
        End Property
        
        Public ReadOnly Property Owner As UObjectReference
            Get
                Return _ownerReference
            End Get
        End Property

        ''' <summary>
        ''' Returns all three names for every profile, including layouts where the type and package
        ''' names are stored without a suffix.
        ''' </summary>
        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Return New List(Of UNameIndex)() From {
                _packageName,
                _typeName,
                _name
            }
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Return {_ownerReference}
        End Function
        
        ''' <summary>
        ''' Assigns the given instances directly, without cloning.
        ''' </summary>
        Public Sub Update(ByVal package As UNameIndex, ByVal type As UNameIndex, ByVal name As UNameIndex, ByVal owner As UObjectReference)
            _packageName = package
            _typeName = type
            _name = name
            _ownerReference = owner
        End Sub

        ''' <summary>
        ''' Creates a fresh GUID when the profile needs one, so the new import has a value to write.
        ''' </summary>
        Public Shared Function Create(ByVal profile As IPackageProfile, ByVal package As UNameIndex, ByVal type As UNameIndex, name As UNameIndex, ByVal owner As UObjectReference, ByVal template As FObjectImport) As FObjectImport
            Dim newImport As New FObjectImport()
            newImport._packageName = package
            newImport._typeName = type
            newImport._name = name
            newImport._ownerReference = owner

            If profile.FObjectImport.HasUnknownGuidAfterObjectName Then
                newImport._unknownGuidAfterObjectName = New FGuid()
            End If

            Return newImport
        End Function

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile as IPackageProfile) As Long
            Dim size As Long = 0

            size += _packageName.GetCalculatedLocalDataSize(profile)
            size += _typeName.GetCalculatedLocalDataSize(profile)
            size += _ownerReference.GetCalculatedLocalDataSize(profile)
            size += _name.GetCalculatedLocalDataSize(profile)

            ' The GUID is counted only when one exists.
            If profile.FObjectImport.HasUnknownGuidAfterObjectName AndAlso _unknownGuidAfterObjectName IsNot Nothing Then
                size += _unknownGuidAfterObjectName.GetCalculatedLocalDataSize(profile)
            End If

            Return size
        End Function
        
        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            If Not profile.FObjectImport.IsSupported Then
                Throw New NotSupportedException(profile.FObjectImport.UnsupportedProfileMessage)
            End If

            ' The standard layout stores the package and type names before the owner. The other
            ' layout moves them after the object name, with the type name first and then the
            ' package name.
            If Not profile.FObjectImport.HasTypeAndPackageShortNamesAfterName Then
                _packageName.Read(reader, profile)
                _typeName.Read(reader, profile)
            End If
            
            _ownerReference.Read(reader, profile)
            _name.Read(reader, profile)

            If profile.FObjectImport.HasTypeAndPackageShortNamesAfterName Then
                ' In the other layout both short names are read without a suffix. The flag stays
                ' cleared on these instances, so WriteData writes them back in the same short
                ' form.
                _typeName.HasSuffix = False
                _typeName.Read(reader, profile)

                _packageName.HasSuffix = False
                _packageName.Read(reader, profile)
            End If

            If profile.FObjectImport.HasUnknownGuidAfterObjectName Then
                _unknownGuidAfterObjectName = New FGuid()
                _unknownGuidAfterObjectName.Read(reader, profile)
            End If
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            If Not profile.FObjectImport.IsSupported Then
                Throw New NotSupportedException(profile.FObjectImport.UnsupportedProfileMessage)
            End If

            If Not profile.FObjectImport.HasTypeAndPackageShortNamesAfterName Then
                _packageName.Write(writer, profile)
                _typeName.Write(writer, profile)
            End If
            
            _ownerReference.Write(writer, profile)
            _name.Write(writer, profile)

            If profile.FObjectImport.HasTypeAndPackageShortNamesAfterName Then
                _typeName.Write(writer, profile)
                _packageName.Write(writer, profile)
            End If

            If profile.FObjectImport.HasUnknownGuidAfterObjectName Then
                ' A missing GUID is created here, so the layout the profile requires is still
                ' written in full.
                If _unknownGuidAfterObjectName Is Nothing Then
                    _unknownGuidAfterObjectName = new FGuid()
                End If

                _unknownGuidAfterObjectName.Write(writer, profile)
            End If
        End Sub
    End Class
End Namespace
