
' Describes one material section of a static mesh: its material reference, triangle and vertex
' ranges, and optional fields whose presence the package profile decides. ReadData, WriteData and
' GetCalculatedLocalDataSize test the same profile flags in the same order. They must change
' together, or written bytes and computed sizes drift from what is read. Reading and writing both
' throw NotSupportedException for a profile that marks sections unsupported. Clone builds a new
' section object, and GetObjectReferences lists only the references that the profile says are
' serialized.
Namespace Core.Meshes.Statics

    Public Class FStaticMeshSection
        Inherits FileDataBase

        Public Property Material As UObjectReference
        Public Property F10 As Integer
        Public Property F14 As Integer 'FPointer
        Public Property EnableShadowCasting As Integer
        Public Property Index As Integer
        ''' <summary>
        ''' FirstTriangleFaceIndex, FaceCount and the two vertex bounds form the fixed 16-byte block
        ''' counted in GetCalculatedLocalDataSize.
        ''' </summary>
        Public Property FirstTriangleFaceIndex As Integer
        Public Property FaceCount As Integer

        Public Property FirstVertexIndex As Integer
        Public Property LastVertexIndex As Integer

        ''' <summary>
        ''' Set only when the profile's HasUnknownFGuidArrayAfterF28 flag is on; otherwise it stays
        ''' Nothing.
        ''' </summary>
        Public Property Unk28 As TArray(Of FGuid)
        Public Property Unk30 As Integer
        Public Property Unk34 As Integer
        Public Property Unk38 As Integer

        Public Property TriangleIndexRanges As TArray(Of Int32Pair)

        ''' <summary>
        ''' Holds the raw byte read from the stream; any nonzero value means PS3StaticMeshData
        ''' follows.
        ''' </summary>
        Public Property HasPS3StaticMeshData As Byte
        Public Property PS3StaticMeshData As FPS3StaticMeshData
        Public Property UnknownObjectRef As UObjectReference
        Public Property UnknownStringAfterPS3Data As FString
        Public Property UnknownStringBeforePS3Data As FString

        ''' <summary>
        ''' Material and UnknownObjectRef are rebuilt with UObjectReference.Create from their
        ''' indexes; Material must not be Nothing, or reading its Index throws.
        ''' </summary>
        Public Function Clone() As FStaticMeshSection
            Dim result As New FStaticMeshSection
            result.Material = UObjectReference.Create(Material.Index)

            result.F10 = F10
            result.F14 = F14
            result.EnableShadowCasting = EnableShadowCasting
            ' The clone gets a new GUID array only when the source has one, so WriteData's profile
            ' check finds an array on both or on neither.
            If Unk28 IsNot Nothing Then result.Unk28 = New TArray(Of FGuid)
            result.Unk30 = Unk30
            result.Unk34 = Unk34
            result.Unk38 = Unk38
            If TriangleIndexRanges IsNot Nothing Then
                result.TriangleIndexRanges = New TArray(Of Int32Pair)
                ' One new Int32Pair is added per source entry, so the clone's array count equals
                ' the source's.
                For i As Integer = 0 To TriangleIndexRanges.Count - 1
                    result.TriangleIndexRanges.AddItem(New Int32Pair)
                Next
            End If
            result.HasPS3StaticMeshData = HasPS3StaticMeshData
            result.PS3StaticMeshData = PS3StaticMeshData
            If UnknownObjectRef IsNot Nothing Then result.UnknownObjectRef = UObjectReference.Create(UnknownObjectRef.Index)
            result.UnknownStringAfterPS3Data = UnknownStringAfterPS3Data

            result.UnknownStringBeforePS3Data = UnknownStringBeforePS3Data
            Return result
        End Function

        ''' <summary>
        ''' Material is always listed; UnknownObjectRef is added under the same profile flag that
        ''' makes ReadData read it, so with that flag off it is left out even when set.
        ''' </summary>
        Public Overrides Function GetObjectReferences(profile As PackageProfiles.IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim result As New List(Of UObjectReference)
            result.Add(Material)
            If profile.Mesh.FStaticMeshSection.HasUnknownObjectRefAfterArrayOfInt32Pair Then
                result.Add(UnknownObjectRef)
            End If
            Return result
        End Function

        Protected Overrides Sub ReadData(reader As IO.Readers.IUBinaryReader, profile As PackageProfiles.IPackageProfile)

            ' The check throws before any bytes are consumed, so the reader position is unchanged
            ' for an unsupported profile.
            If Not profile.Mesh.FStaticMeshSection.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FStaticMeshSection.UnsupportedProfileMessage)
            End If

            Material = New UObjectReference()
            Material.Read(reader, profile)
            F10 = reader.ReadInt32
            F14 = reader.ReadInt32
            ' When the profile omits this field the property keeps its current value, which is 0
            ' on a freshly built section.
            If profile.Mesh.FStaticMeshSection.HasEnableShadowCasting Then EnableShadowCasting = reader.ReadInt32
            FirstTriangleFaceIndex = reader.ReadInt32
            FaceCount = reader.ReadInt32

            FirstVertexIndex = reader.ReadInt32
            LastVertexIndex = reader.ReadInt32
            If profile.Mesh.FStaticMeshSection.HasUnknownFGuidArrayAfterF28 Then
                Unk28 = New TArray(Of FGuid)
                Unk28.Read(reader, profile)
            End If

            ' Index sits after the GUID array in the stream, not where it is declared, so reading
            ' it earlier would shift every later field.
            If profile.Mesh.FStaticMeshSection.HasIndex Then Index = reader.ReadInt32
            If profile.Mesh.FStaticMeshSection.HasUnk30 Then Unk30 = reader.ReadInt32
            If profile.Mesh.FStaticMeshSection.HasUnk34 Then Unk34 = reader.ReadInt32

            ' The Int32Pair array lies between Unk34 and Unk38 in the stream.
            If profile.Mesh.FStaticMeshSection.HasArrayOfInt32Pair Then
                TriangleIndexRanges = New TArray(Of Int32Pair)
                TriangleIndexRanges.Read(reader, profile)
            End If

            If profile.Mesh.FStaticMeshSection.HasUnk38 Then Unk38 = reader.ReadInt32
            If profile.Mesh.FStaticMeshSection.HasUnknownObjectRefAfterArrayOfInt32Pair Then
                UnknownObjectRef = New UObjectReference
                UnknownObjectRef.Read(reader, profile)
            End If

            If profile.Mesh.FStaticMeshSection.HasUnknownStringBeforePS3Data Then
                UnknownStringBeforePS3Data = New FString
                UnknownStringBeforePS3Data.Read(reader, profile)
            End If

            If profile.Mesh.FStaticMeshSection.HasConditionalPS3StaticMeshData Then
                HasPS3StaticMeshData = reader.ReadByte
                ' Any nonzero byte counts as true here; this matches WriteData's > 0 test, since a
                ' Byte can't be negative.
                If HasPS3StaticMeshData Then
                    PS3StaticMeshData = New FPS3StaticMeshData
                    PS3StaticMeshData.Read(reader, profile)
                End If
            End If

            If profile.Mesh.FStaticMeshSection.HasUnknownStringAfterPS3Data Then
                UnknownStringAfterPS3Data = New FString
                UnknownStringAfterPS3Data.Read(reader, profile)
            End If

        End Sub

        Public Sub Print(i As Integer, profile As PackageProfiles.IPackageProfile)
            If profile.Mesh.FStaticMeshSection.HasArrayOfInt32Pair Then
                For i = 0 To TriangleIndexRanges.Count - 1
                Next
            End If
        End Sub

        Protected Overrides Sub WriteData(writer As IO.Writers.IUBinaryWriter, profile As PackageProfiles.IPackageProfile)

            ' The same check as in ReadData, so an unsupported profile throws before anything is
            ' written.
            If Not profile.Mesh.FStaticMeshSection.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FStaticMeshSection.UnsupportedProfileMessage)
            End If

            Material.Write(writer, profile)
            writer.WriteInt32(F10)
            writer.WriteInt32(F14)
            If profile.Mesh.FStaticMeshSection.HasEnableShadowCasting Then writer.WriteInt32(EnableShadowCasting)
            writer.WriteInt32(FirstTriangleFaceIndex)
            writer.WriteInt32(FaceCount)

            writer.WriteInt32(FirstVertexIndex)
            writer.WriteInt32(LastVertexIndex)
            ' Unk28 must be non-null whenever this flag is on, or the write throws; sections built
            ' without it need the array assigned first.
            If profile.Mesh.FStaticMeshSection.HasUnknownFGuidArrayAfterF28 Then Unk28.Write(writer, profile)

            If profile.Mesh.FStaticMeshSection.HasIndex Then writer.WriteInt32(Index)
            If profile.Mesh.FStaticMeshSection.HasUnk30 Then writer.WriteInt32(Unk30)
            If profile.Mesh.FStaticMeshSection.HasUnk34 Then writer.WriteInt32(Unk34)

            If profile.Mesh.FStaticMeshSection.HasArrayOfInt32Pair Then
                TriangleIndexRanges.Write(writer, profile)
            End If

            If profile.Mesh.FStaticMeshSection.HasUnk38 Then writer.WriteInt32(Unk38)

            If profile.Mesh.FStaticMeshSection.HasUnknownObjectRefAfterArrayOfInt32Pair Then
                UnknownObjectRef.Write(writer, profile)
            End If

            If profile.Mesh.FStaticMeshSection.HasUnknownStringBeforePS3Data Then
                UnknownStringBeforePS3Data.Write(writer, profile)
            End If

            If profile.Mesh.FStaticMeshSection.HasConditionalPS3StaticMeshData Then
                ' The flag byte is written exactly as stored, and the PS3 block follows only when
                ' it is nonzero, mirroring the read.
                writer.WriteByte(HasPS3StaticMeshData)

                If HasPS3StaticMeshData > 0 Then
                    PS3StaticMeshData.Write(writer, profile)
                End If
            End If

            If profile.Mesh.FStaticMeshSection.HasUnknownStringAfterPS3Data Then
                UnknownStringAfterPS3Data.Write(writer, profile)
            End If

        End Sub


        ''' <summary>
        ''' With every optional flag off, the size is the material reference's size plus 8 for F10
        ''' and F14 plus 16 for the four face and vertex Int32 values. Turning on
        ''' HasEnableShadowCasting, HasIndex, HasUnk30, HasUnk34 and HasUnk38 adds 4 each, 20 bytes
        ''' in all.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
            Dim result As Long = 0
            result += Material.GetCalculatedLocalDataSize(profile)
            result += 8

            If profile.Mesh.FStaticMeshSection.HasEnableShadowCasting Then
                result += 4
            End If

            result += 16

            If profile.Mesh.FStaticMeshSection.HasUnknownFGuidArrayAfterF28 Then
                ' This calls into Unk28, so it carries the same non-null precondition as the
                ' write.
                result += Unk28.GetCalculatedLocalDataSize(profile)
            End If

            If profile.Mesh.FStaticMeshSection.HasIndex Then result += 4
            If profile.Mesh.FStaticMeshSection.HasUnk30 Then result += 4
            If profile.Mesh.FStaticMeshSection.HasUnk34 Then result += 4

            If profile.Mesh.FStaticMeshSection.HasArrayOfInt32Pair Then
                result += TriangleIndexRanges.GetCalculatedLocalDataSize(profile)
            End If

            If profile.Mesh.FStaticMeshSection.HasUnk38 Then result += 4
            If profile.Mesh.FStaticMeshSection.HasUnknownObjectRefAfterArrayOfInt32Pair Then
                result += UnknownObjectRef.GetCalculatedLocalDataSize(profile)
            End If

            If profile.Mesh.FStaticMeshSection.HasUnknownStringBeforePS3Data Then
                result += UnknownStringBeforePS3Data.GetCalculatedLocalDataSize(profile)
            End If

            If profile.Mesh.FStaticMeshSection.HasConditionalPS3StaticMeshData Then
                ' 1 counts the flag byte itself, which is written whether or not PS3 data follows.
                result += 1
                ' The nonzero test matches both ReadData and WriteData, so the PS3 block is
                ' counted exactly when it is written.
                If HasPS3StaticMeshData Then
                    result += PS3StaticMeshData.GetCalculatedLocalDataSize(profile)
                End If
            End If

            If profile.Mesh.FStaticMeshSection.HasUnknownStringAfterPS3Data Then
                result += UnknownStringAfterPS3Data.GetCalculatedLocalDataSize(profile)
            End If

            Return result
        End Function
    End Class
End Namespace
