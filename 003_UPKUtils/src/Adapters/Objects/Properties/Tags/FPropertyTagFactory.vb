' Chooses and builds the adapter for each serialized property tag, and ports tags and properties
' between package profiles. PropertyTagFactory.Create picks the tag class from the profile.
' ValidateDataSize can check a tag's declared size against its type. CreateProperty picks an
' adapter by type, struct name, data size and profile flags, then reads the value from the same
' reader. Both Port methods keep the existing instance and throw NotSupportedException when the
' two profiles disagree on a flag that decides the binary form; otherwise they delegate to the
' object's own Port.
Imports UPK.Utils.Adapters.Objects.Properties.Arrays
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties.Tags
    Public Class PropertyFactory
        ''' <summary>
        ''' Expected byte sizes of well-known struct types, keyed by tag.TypeName. StructProperty
        ''' tags whose name is not listed skip the size check.
        ''' </summary>
        Private Shared _structSizes As IReadOnlyDictionary(Of String, Integer)
        Private Shared ReadOnly Property StructSizes As IReadOnlyDictionary(Of String, Integer)
            Get
                ' The dictionary is built on first access and reused by later calls.
                If _structSizes Is Nothing Then
                    _structSizes = New Dictionary(Of String, Integer) From {
                        {"Color", 4},
                        {"Vector2D", 8},
                        {"IntPoint", 8},
                        {"Vector", 12},
                        {"Rotator", 12},
                        {"Quat", 16},
                        {"Plane", 16},
                        {"LinearColor", 16},
                        {"Box", 25},
                        {"Matrix", 64}
                    }
                End If

                Return _structSizes
            End Get
        End Property

        ''' <summary>
        ''' Returns whether tag.PropertyDataSize fits tag.Type, or throws instead of returning False
        ''' when throwError is set. For example, a ByteProperty of size 8 passes and one of size 4
        ''' fails. Unlisted types, struct names missing from StructSizes and tags that are not
        ''' properties only get the final non-negative check.
        ''' </summary>
        Public Shared Function ValidateDataSize(tag As IFObjectPropertyTagAdapter, throwError As Boolean) As Boolean
            Dim valid As Boolean = True
            If tag.IsProperty Then
                Select Case tag.Type
                    Case PropertyType.IntProperty
                        valid = tag.PropertyDataSize = 4
                    Case PropertyType.FloatProperty
                        valid = tag.PropertyDataSize = 4
                    Case PropertyType.ByteProperty
                        ' Size 1 is a single byte and size 8 a name, the same two forms
                        ' CreateProperty accepts.
                        valid = tag.PropertyDataSize = 1 OrElse tag.PropertyDataSize = 8
                    Case PropertyType.NameProperty
                        valid = tag.PropertyDataSize = 8
                    Case PropertyType.BoolProperty
                        ' Bool tags must declare zero data size, so any other size is rejected.
                        valid = tag.PropertyDataSize = 0
                    Case PropertyType.StrProperty
                        ' Only a lower bound is checked because string data varies in length.
                        valid = tag.PropertyDataSize >= 4
                    Case PropertyType.VectorProperty
                        valid = tag.PropertyDataSize = 12
                    Case PropertyType.RotatorProperty
                        valid = tag.PropertyDataSize = 12
                    Case PropertyType.ObjectProperty
                        valid = tag.PropertyDataSize = 4
                    Case PropertyType.StructProperty
                        ' An unknown struct name leaves valid as True.
                        If StructSizes.ContainsKey(tag.TypeName) Then
                            valid = tag.PropertyDataSize = StructSizes(tag.TypeName)
                        End If
                    Case PropertyType.ArrayProperty
                        ' Arrays begin with the 4-byte element count that CreateProperty reads
                        ' first, so anything shorter cannot hold it.
                        valid = tag.PropertyDataSize >= 4
                    Case PropertyType.QWordProperty
                        valid = tag.PropertyDataSize = 8
                    Case Else
                End Select
            End If

            ' This check runs after the type rules, so a negative size fails even for types that
            ' have no rule.
            If valid Then
                valid = tag.PropertyDataSize >= 0
            End If

            If throwError And Not valid Then
                Throw New InvalidOperationException($"Invalid size {tag.PropertyDataSize} for property type {tag.Type}")
            End If

            Return valid
        End Function

        ''' <summary>
        ''' Builds the adapter for tag and reads its value from reader, which must sit at the start
        ''' of the property data. Returns Nothing and reads nothing when tag.IsProperty is False.
        ''' Adapters that already consumed their data through TryReadData clear mustRead, so the
        ''' value is not read a second time below.
        ''' </summary>
        Public Shared Function CreateProperty(reader As IUBinaryReader, tag As IFObjectPropertyTagAdapter, package As IPackageAdapter, profile As IPackageProfile) As FObjectPropertyAdapterBase
            Dim prop As FObjectPropertyAdapterBase = Nothing
            Dim mustRead As Boolean = True
            If tag.IsProperty Then
                Select Case tag.Type
                    Case PropertyType.IntProperty
                        prop = New FObjectIntPropertyAdapter(package, tag)

                    Case PropertyType.QWordProperty
                        prop = New FObjectUInt64PropertyAdapter(package, tag)

                    Case PropertyType.FloatProperty
                        prop = New FObjectFloatPropertyAdapter(package, tag)

                    Case PropertyType.ByteProperty
                        ' Any size other than 1 or 8 throws. The profile flag chooses the enum
                        ' adapters over the plain byte or name adapter.
                        If tag.PropertyDataSize = 1 Then
                            'Byte As Byte
                            If profile.Object.FPropertyTag.IsBytePropertyUsedForEnum Then
                                prop = New FObjectByteAsEnumPropertyAdapter1(package, tag)
                            Else
                                prop = New FObjectBytePropertyAdapter(package, tag)
                            End If
                        ElseIf tag.PropertyDataSize = 8 Then
                            'Byte As Name
                            If profile.Object.FPropertyTag.IsBytePropertyUsedForEnum Then
                                prop = New FObjectByteAsEnumPropertyAdapter8(package, tag)
                            Else
                                prop = New FObjectByteAsNamePropertyAdapter(package, tag)
                            End If
                        Else
                            Throw New NotSupportedException($"Object size '{tag.PropertyDataSize}' for property of type '{tag.Type}' is not supported")
                        End If

                    Case PropertyType.NameProperty
                        prop = New FObjectNamePropertyAdapter(package, tag)

                    Case PropertyType.BoolProperty
                        ' The width of the stored bool comes from the profile flag, not from the
                        ' tag size, which must be zero.
                        If tag.PropertyDataSize <> 0 Then
                            Throw New NotSupportedException($"FObjectPropertyTag: BoolProperty with data size {tag.PropertyDataSize} not supported")
                        End If

                        If profile.Object.FPropertyTag.IsBoolPropertyStoredAsByte Then
                            prop = New FObjectBoolAsBytePropertyAdapter(package, tag)
                        Else
                            prop = New FObjectBoolAsInt32PropertyAdapter(package, tag)
                        End If

                    Case PropertyType.StrProperty
                        prop = New FObjectStrPropertyAdapter(package, tag)

                    Case PropertyType.VectorProperty
                        prop = New FObjectPropertyAdapter(Of FVector)(package, tag)

                    Case PropertyType.RotatorProperty
                        prop = New FObjectPropertyAdapter(Of FRotator)(package, tag)

                    Case PropertyType.ObjectProperty
                        prop = New FObjectReferencePropertyAdapter(package, tag)

                    Case PropertyType.StructProperty
                        ' Known struct names map to fixed-layout adapters. Quat and Plane both use
                        ' FQuat, matching their shared 16-byte entry in StructSizes.
                        If tag.TypeName = "Color" Then
                            prop = New FObjectPropertyAdapter(Of FColor)(package, tag)
                        ElseIf tag.TypeName = "LinearColor" Then
                            prop = New FObjectPropertyAdapter(Of FLinearColor)(package, tag)
                        ElseIf tag.TypeName = "IntPoint" Then
                            prop = New FObjectPropertyAdapter(Of FIntPoint)(package, tag)
                        ElseIf tag.TypeName = "Vector" Then
                            prop = New FObjectPropertyAdapter(Of FVector)(package, tag)
                        ElseIf tag.TypeName = "Vector2D" Then
                            prop = New FObjectPropertyAdapter(Of FVector2D)(package, tag)
                        ElseIf tag.TypeName = "Rotator" Then
                            prop = New FObjectPropertyAdapter(Of FRotator)(package, tag)
                        ElseIf tag.TypeName = "Box" Then
                            prop = New FObjectPropertyAdapter(Of FBox)(package, tag)
                        ElseIf tag.TypeName = "Quat" OrElse tag.TypeName = "Plane" Then
                            prop = New FObjectPropertyAdapter(Of FQuat)(package, tag)
                        ElseIf tag.TypeName = "Matrix" Then
                            prop = New FObjectPropertyAdapter(Of FMatrix)(package, tag)
                        Else
                            ' Unknown struct names first try an object-property reading. Only when
                            ' TryReadData fails is the generic struct adapter created, and it is
                            ' then read through the normal path at the end.
                            Dim objProp As New FObjectObjectPropertyAdapter(package, tag)
                            If objProp.TryReadData(reader, profile) Then
                                prop = objProp
                                mustRead = False
                            Else
                                'Struct
                                prop = New FObjectStructPropertyAdapter(package, tag)
                            End If
                        End If

                    Case PropertyType.ArrayProperty
                        ' The element count precedes the elements. It is consumed here and later
                        ' subtracted from the data size.
                        Dim elCount As Integer = reader.ReadInt32(IODataType.Any)
                        Dim objArrayProp As New FObjectObjectArrayPropertyAdapter(package, tag, elCount)
                        Dim restored As Boolean = objArrayProp.TryReadData(reader, profile)
                        Dim dataElSize As Integer = 0

                        If Not restored Then
                            ' Guesses the element layout when the object-array reading failed. For
                            ' example, size 28 with 3 elements leaves 24 bytes, or 8 per element,
                            ' which becomes a Name array if the tag's item type is Name. An
                            ' element size of 4 without the ObjectReference item type, or of 12,
                            ' becomes a ByteArray per element. An element size of 1, zero elements
                            ' or an uneven split fall back to FObjectArrayPropertyAdapter.
                            Dim dataLength As Integer = tag.PropertyDataSize - 4
                            'Checking if array just bytes

                            If elCount > 0 AndAlso dataLength Mod elCount = 0 Then
                                'Form array of bytes out of data
                                dataElSize = CInt(dataLength / elCount)
                                If (dataElSize = 4) AndAlso (tag.ArrayItemType = ArrayItemType.ObjectReference) Then
                                    Dim factory As Func(Of ObjectReference) = Function() New ObjectReference(package)
                                    prop = New FObjectFixedSizeArrayPropertyAdapter(Of ObjectReference)(package, tag, elCount, 4, "Object reference", factory)
                                ElseIf (dataElSize = 8) AndAlso (tag.ArrayItemType = ArrayItemType.Name) Then
                                    Dim factory As Func(Of NameReference) = Function() New NameReference(package.Names, tag.AdapterFactory)
                                    prop = New FObjectFixedSizeArrayPropertyAdapter(Of NameReference)(package, tag, elCount, 8, "Name", factory)
                                ElseIf dataElSize > 1 Then
                                    Dim factory As Func(Of ByteArray) = Function() New ByteArray(dataElSize)
                                    prop = New FObjectFixedSizeArrayPropertyAdapter(Of ByteArray)(package, tag, elCount, dataElSize, Nothing, factory)
                                Else
                                    prop = New FObjectArrayPropertyAdapter(package, tag, elCount)
                                End If
                            Else
                                prop = New FObjectArrayPropertyAdapter(package, tag, elCount)
                            End If
                        Else
                            prop = objArrayProp
                            mustRead = False
                        End If

                    Case Else
                        ' Types with no dedicated adapter get the generic one, which is still read
                        ' below.
                        prop = New FObjectPropertyAdapter(package, tag)
                End Select
            End If

            ' This read is skipped for non-property tags and for adapters that already read their
            ' own data above.
            If prop IsNot Nothing Then
                If mustRead Then prop.Read(reader, profile)
            End If

            Return prop
        End Function

        ''' <summary>
        ''' Moves prop to newTag for the target profile and returns the same instance. Byte and bool
        ''' properties whose stored form differs between the profiles throw NotSupportedException.
        ''' Otherwise, problems reported by the property's own Port are appended to errors, which
        ''' the caller must supply as an existing list.
        ''' </summary>
        Public Shared Function Port(prop As FObjectPropertyAdapterBase,
                                    newTag As IFObjectPropertyTagAdapter,
                                    originalProfile As IPackageProfile,
                                    targetProfile As IPackageProfile,
                                    ByRef errors As List(Of String)) As FObjectPropertyAdapterBase

            Dim result As FObjectPropertyAdapterBase = prop
            Dim oPT = originalProfile.Object.FPropertyTag
            Dim tPT = targetProfile.Object.FPropertyTag

            Select Case prop.Tag.Type
                Case PropertyType.ByteProperty
                    'Check if property uses enum instead of string
                    If oPT.IsBytePropertyUsedForEnum = tPT.IsBytePropertyUsedForEnum Then
                        ' Even when both profiles agree, the byte form, 1 or 8 bytes, cannot
                        ' change size.
                        If prop.Tag.PropertyDataSize <> newTag.PropertyDataSize Then
                            Throw New NotSupportedException($"Cannot convert byte as enum property from size {prop.Tag.PropertyDataSize} to size {newTag.PropertyDataSize}")
                        End If
                    Else
                        Throw New NotSupportedException($"Cannot convert byte property IsUsedAsEnum from {oPT.IsBytePropertyUsedForEnum} to {tPT.IsBytePropertyUsedForEnum}")
                    End If

                Case PropertyType.BoolProperty
                    If oPT.IsBoolPropertyStoredAsByte <> tPT.IsBoolPropertyStoredAsByte Then
                        Throw New NotSupportedException($"Cannot convert bool property IsStoredAsByte from {oPT.IsBoolPropertyStoredAsByte} to {tPT.IsBoolPropertyStoredAsByte}")
                    End If
            End Select

            ' This step is reached for every type, including those with no compatibility check
            ' above.
            result.UpdateTag(newTag)
            errors.AddRange(result.Port(originalProfile, targetProfile))

            Return prop
        End Function
    End Class

    Public Class PropertyTagFactory
        ''' <summary>
        ''' Picks the tag adapter class from the profile's HasTypeInt16 flag. No data is read here,
        ''' since no reader is passed.
        ''' </summary>
        Public Shared Function Create(package As IPackageAdapter, profile As IPackageProfile, adapterFactory As IAdapterFactory, className As String, objectDescriptor As IObjectDescriptor) As IFObjectPropertyTagAdapter
            Dim tag As IFObjectPropertyTagAdapter

            If profile.Object.FPropertyTag.HasTypeInt16 Then
                tag = New FObjectPropertyInt16TypeTagAdapter(package, adapterFactory, className, objectDescriptor)
            Else
                tag = New FObjectPropertyTagAdapter(package, adapterFactory, className, objectDescriptor)
            End If

            Return tag
        End Function

        ''' <summary>
        ''' Ports a tag in place and returns the same instance. Only the first error from the tag's
        ''' own Port is reported, as an InvalidOperationException. A HasTypeInt16 mismatch is
        ''' refused because Create ties the tag class to that flag.
        ''' </summary>
        Public Shared Function Port(value As IFObjectPropertyTagAdapter,
                                originalProfile As IPackageProfile,
                                targetProfile As IPackageProfile) As IFObjectPropertyTagAdapter

            Dim newTag As IFObjectPropertyTagAdapter
            Dim oPT = originalProfile.Object.FPropertyTag
            Dim tPT = targetProfile.Object.FPropertyTag

            If oPT.HasTypeInt16 = tPT.HasTypeInt16 Then
                Dim errors = value.Port(originalProfile, targetProfile)

                If errors.Any() Then
                    Throw New InvalidOperationException(errors.First())
                End If

                newTag = value
            Else
                Throw New NotSupportedException($"Cannot convert property tag HasTypeInt16 from {oPT.HasTypeInt16} to {tPT.HasTypeInt16}")
            End If
            Return newTag
        End Function
    End Class
End Namespace
