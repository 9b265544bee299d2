' Reads, writes and sizes the vertex influence data of a skeletal mesh, with each optional field
' turned on by the profile's FSkeletalMeshVertexInfluences settings. The influences array always
' comes first. Then come a current or legacy influence mapping with an optional byte between them,
' sections, chunks, a byte or Int32 required-bones array, and a trailing usage byte. WriteData and
' GetCalculatedLocalDataSize walk the same flags in the same order as ReadData, so the reported
' size equals the bytes written. An unsupported profile throws NotSupportedException before any
' byte is read or written.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals
    ''' <summary>
    ''' Backing data for <see cref="ClassTypes.Core.Meshes.SkeletalMeshVertexInfluences"/> class objects.
    ''' </summary>
    Public Class FSkeletalMeshVertexInfluences
        Inherits FileDataBase

        Public Property Influences As TArray(Of FVertexInfluence)

        Public Property VertexInfluenceMapping As TArray(Of FVertexInfluenceMap)

        Public Property UnknownByte As Byte

        Public Property Sections As TArray(Of FSkelMeshSection)

        Public Property Chunks As TArray(Of FSkelMeshChunk)

        Public Property RequiredBonesByte As TArray(Of ByteArrayItem)

        Public Property RequiredBonesInt32 As TArray(Of Int32ArrayItem)

        Public Property Usage As Byte

        Protected Overrides Sub ReadData(reader As IUBinaryReader,
                                         profile As IPackageProfile)
            ' This check comes before anything is read, so an unsupported layout fails without
            ' consuming the stream.
            If Not profile.Mesh.FSkeletalMeshVertexInfluences.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FSkeletalMeshVertexInfluences.UnsupportedProfileMessage)
            End If

            ' Read unconditionally; WriteData and the size calculation use this array without
            ' testing for its presence.
            Influences = New TArray(Of FVertexInfluence)
            Influences.Read(reader, profile)

            If profile.Mesh.FSkeletalMeshVertexInfluences.HasVertexInfluenceMapping Then
                VertexInfluenceMapping = New TArray(Of FVertexInfluenceMap)
                ' The per-item delegate sets IsInt16Array to False before each map item reads
                ' itself, so this mapping uses the non-legacy item layout.
                VertexInfluenceMapping.Read(reader, profile,
                                            Sub(item, r, p)
                                                item.IsInt16Array = False
                                                item.Read(r, p)
                                            End Sub,
                                            Nothing)
            End If

            If profile.Mesh.FSkeletalMeshVertexInfluences.HasUnknownByteBeforeLegacyMapping Then
                UnknownByte = reader.ReadByte()
            End If

            ' The legacy mapping loads into the same VertexInfluenceMapping property, with
            ' IsInt16Array set to True on each item. If both mapping flags are set, this read
            ' replaces the earlier one.
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasLegacyVertexInfluenceMapping Then
                VertexInfluenceMapping = New TArray(Of FVertexInfluenceMap)
                VertexInfluenceMapping.Read(reader, profile,
                                            Sub(item, r, p)
                                                item.IsInt16Array = True
                                                item.Read(r, p)
                                            End Sub,
                                            Nothing)
            End If

            If profile.Mesh.FSkeletalMeshVertexInfluences.HasSections Then
                Sections = New TArray(Of FSkelMeshSection)
                Sections.Read(reader, profile)
            End If

            If profile.Mesh.FSkeletalMeshVertexInfluences.HasChunks Then
                Chunks = New TArray(Of FSkelMeshChunk)
                Chunks.Read(reader, profile)
            End If

            ' The byte and Int32 required-bones arrays exclude each other. When both flags are set
            ' only the byte array is read, and WriteData and the sizing make the same choice.
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasRequiredBonesByteArray Then
                RequiredBonesByte = New TArray(Of ByteArrayItem)
                RequiredBonesByte.Read(reader, profile)
            ElseIf profile.Mesh.FSkeletalMeshVertexInfluences.HasRequiredBonesInt32Array Then
                RequiredBonesInt32 = New TArray(Of Int32ArrayItem)
                RequiredBonesInt32.Read(reader, profile)
            End If

            ' Usage is the last field; when the profile lacks it, the property stays at 0.
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasUsage Then
                Usage = reader.ReadByte()
            End If
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.Mesh.FSkeletalMeshVertexInfluences.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FSkeletalMeshVertexInfluences.UnsupportedProfileMessage)
            End If

            ' Fields are written in exactly the order ReadData consumed them, and changing one
            ' order without the other breaks round-tripping.
            Influences.Write(writer, profile)
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasVertexInfluenceMapping Then
                VertexInfluenceMapping.Write(writer, profile)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasUnknownByteBeforeLegacyMapping Then
                writer.WriteByte(UnknownByte)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasLegacyVertexInfluenceMapping Then
                VertexInfluenceMapping.Write(writer, profile)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasSections Then
                Sections.Write(writer, profile)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasChunks Then
                Chunks.Write(writer, profile)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasRequiredBonesByteArray Then
                RequiredBonesByte.Write(writer, profile)
            ElseIf profile.Mesh.FSkeletalMeshVertexInfluences.HasRequiredBonesInt32Array Then
                RequiredBonesInt32.Write(writer, profile)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasUsage Then
                writer.WriteByte(Usage)
            End If
        End Sub

        ''' <summary>
        ''' Sums each part that is present: child arrays report their own sizes, and UnknownByte and
        ''' Usage add 1 byte each. For example, with only HasUsage set besides the influences, the
        ''' result is the influences array size plus 1.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Long = 0

            result += Influences.GetCalculatedLocalDataSize(profile)
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasVertexInfluenceMapping Then
                result += VertexInfluenceMapping.GetCalculatedLocalDataSize(profile)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasUnknownByteBeforeLegacyMapping Then
                result += 1
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasLegacyVertexInfluenceMapping Then
                result += VertexInfluenceMapping.GetCalculatedLocalDataSize(profile)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasSections Then
                result += Sections.GetCalculatedLocalDataSize(profile)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasChunks Then
                result += Chunks.GetCalculatedLocalDataSize(profile)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasRequiredBonesByteArray Then
                result += RequiredBonesByte.GetCalculatedLocalDataSize(profile)
            ElseIf profile.Mesh.FSkeletalMeshVertexInfluences.HasRequiredBonesInt32Array Then
                result += RequiredBonesInt32.GetCalculatedLocalDataSize(profile)
            End If
            If profile.Mesh.FSkeletalMeshVertexInfluences.HasUsage Then
                result += 1
            End If

            Return result
        End Function

    End Class
End Namespace
