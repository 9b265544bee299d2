' Holds a property whose payload is a nested ObjectPropertyCollection. The payload is read
' speculatively through TryReadData, bounded by the tag's PropertyDataSize. Porting, name
' gathering, object references and offset records are all delegated to the nested collection, and
' UpdateSize pushes the collection's new length back into the tag.
Imports System.IO
Imports System.Collections.Generic
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectObjectPropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of ObjectPropertyCollection)

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        ''' <summary>
        ''' Tries to read the payload as a nested property list. It returns False and rewinds the
        ''' reader when that reading does not fit, so the caller can read the same bytes another
        ''' way.
        ''' </summary>
        Public Function TryReadData(reader As IUBinaryReader, profile As IPackageProfile) As Boolean
            Dim startOffset As Long = reader.Position
            _value = New ObjectPropertyCollection(_package, _tag.AdapterFactory, _tag.ClassName, _tag.ArrayItemObjectDescriptor)

            ' Two conditions must hold. The nested read must succeed without throwing while
            ' stopping at startOffset + PropertyDataSize, and the parsed collection's computed
            ' size must equal PropertyDataSize exactly. For example, a 40-byte payload that parses
            ' as 32 bytes of properties is rejected.
            If _value.TryRead(reader, profile, startOffset + _tag.PropertyDataSize, False) AndAlso Value.GetCalculatedLocalDataSize(profile) = _tag.PropertyDataSize Then
                EndRead(startOffset, reader.Position, profile)
                Return True
            End If
            ' Rewinding to the payload start leaves the stream exactly where it was before the
            ' attempt.
            reader.Seek(startOffset, SeekOrigin.Begin)
            Return False
        End Function

        ''' <summary>
        ''' Porting the nested properties can change their byte lengths, so the tag's
        ''' PropertyDataSize is recomputed for the target profile after the collection is ported.
        ''' </summary>
        Public Overrides Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
            Dim result As IEnumerable(Of String) = Value.Port(originalProfile, targetProfile)
            UpdateSize(targetProfile)
            Return result
        End Function


        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Return _value.GetObjectReferences(profile)
        End Function

        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of BinaryExports.ILocalOffsetRecord)
            Return _value.GetLocalOffsetRecords(profile)
        End Function

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim indices As List(Of UNameIndex) = New List(Of UNameIndex)()
            indices.AddRange(MyBase.GetNameIndices(profile))
            indices.AddRange(_value.GetNameIndices(profile))
            Return indices
        End Function


        ''' <summary>
        ''' Copies the collection's computed length into the tag. CInt raises OverflowException if
        ''' that length exceeds Int32.MaxValue.
        ''' </summary>
        Public Sub UpdateSize(profile As IPackageProfile)
            _tag.UpdatePropertyDataSize(CInt(_value.GetCalculatedLocalDataSize(profile)))
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, profile As IPackageProfile)
            _value.Write(writer, profile)
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            Throw New NotImplementedException()
        End Sub
    End Class
End Namespace
