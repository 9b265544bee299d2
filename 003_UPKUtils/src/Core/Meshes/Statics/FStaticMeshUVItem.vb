' Serializes one static-mesh vertex in this order: an optional leading integer; then, when
' HasPosAndNormals is set, position, color, tangent, binormal, normal and a second color, each
' gated by profile flags; and finally UVSetCount UV entries, stored as floats or halves.
' HasPosAndNormals, HasUVFloat and UVSetCount are never read from the stream, so the owner must
' set them before ReadData runs. ReadData, WriteData and GetCalculatedLocalDataSize walk the same
' conditions in the same order, so the computed size matches the bytes written. The second
' constructor builds an export item from geometry data, filling only the parts the template has.
Imports UPK.Utils.Meshes
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FStaticMeshUVItem
        Inherits FileDataBase

#Region "Constructors"

        ''' <summary>
        ''' ONLY FOR BINARY
        ''' </summary>
        Public Sub New()

        End Sub

        ''' <summary>
        ''' ONLY FOR EXPORT
        ''' </summary>
        Public Sub New(index As Integer, data As IExtendedGeometryData, tangentFactory As IUE3TangentSpaceFactory, template As FStaticMeshUVItem)
            ' The layout flags come from the template because they decide which parts WriteData
            ' emits and how many UVs it expects.
            Me.HasPosAndNormals = template.HasPosAndNormals
            Me.HasUVFloat = template.HasUVFloat
            Me.UVSetCount = template.UVSetCount

            ' Each optional part is filled only when the template has it. ElementAtOrDefault
            ' yields the type's default instead of throwing when index is past the end of the
            ' list.
            If template.Pos IsNot Nothing Then
                Me.Pos = data.Vertices.ElementAtOrDefault(index)
            End If

            If template.Color IsNot Nothing Then
                Me.Color = data.VertexColors.ElementAtOrDefault(index)
            End If

            ' Color2 takes the same vertex color as Color, because the geometry data has only one
            ' color per vertex.
            If template.Color2 IsNot Nothing Then
                Me.Color2 = data.VertexColors.ElementAtOrDefault(index)
            End If

            ' The second argument tells the factory whether a binormal is wanted. Tangent and
            ' normal are copied whenever the template has them.
            Dim space = tangentFactory.GetTangentSpace(index, template.Binormal IsNot Nothing)
            If template.Tangent IsNot Nothing Then Me.Tangent = space.Tangent
            If template.Binormal IsNot Nothing Then Me.Binormal = space.Binormal
            If template.Normal IsNot Nothing Then Me.Normal = space.Normal

            ' Both collections start empty, so the unused one is an empty array rather than
            ' Nothing. Set i is appended in order, so UVs(i) or UVHalves(i) lines up with the
            ' index WriteData uses.
            Me.UVHalves = New FMeshUVHalf() {}
            Me.UVs = New FMeshUVFloat() {}
            If Me.HasUVFloat Then
                For i = 0 To Me.UVSetCount - 1
                    Me.UVs = Me.UVs.Append(data.GetVertexUV(i, index)).ToArray()
                Next
            Else
                For i = 0 To Me.UVSetCount - 1
                    Me.UVHalves = Me.UVHalves.Append(data.GetVertexUV(i, index).ToFMeshUVHalf).ToArray()
                Next
            End If
        End Sub

#End Region

#Region "Properties"

        ''' <summary>
        ''' This value is read and written only when the profile flags its presence; otherwise it
        ''' stays zero.
        ''' </summary>
        Public Property UnknownIntBeforeNormals As Integer
        Public Property Pos As FVector
        Public Property Color As FColor
        Public Property Color2 As FColor
        Public Property Tangent As FPackedNormal
        Public Property Binormal As FPackedNormal
        Public Property Normal As FPackedNormal
        Public Property UVHalves As IEnumerable(Of FMeshUVHalf)
        Public Property UVs As IEnumerable(Of FMeshUVFloat)

        ''' <summary>
        ''' These three fields are not in the stream. They control how much ReadData consumes and
        ''' must match the data being parsed.
        ''' </summary>
        Public Property HasPosAndNormals As Boolean
        Public Property HasUVFloat As Boolean
        Public Property UVSetCount As Integer
#End Region

#Region "Methods"

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ' The check runs before any bytes are consumed, so the reader position is unchanged
            ' when the exception is thrown.
            If Not profile.Mesh.FStaticMeshUVItem.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FStaticMeshUVItem.UnsupportedProfileMessage)
            End If

            If profile.Mesh.FStaticMeshUVItem.HasUnknownIntBeforeNormals Then
                Me.UnknownIntBeforeNormals = reader.ReadInt32
            End If

            ' When this flag is false, no position, color or normal data precedes the UVs.
            If Me.HasPosAndNormals Then
                If profile.Mesh.FStaticMeshUVItem.HasPos Then
                    Me.Pos = New FVector
                    Me.Pos.Read(reader, profile)
                End If

                If profile.Mesh.FStaticMeshUVItem.HasColor Then
                    Me.Color = New FColor
                    Me.Color.Read(reader, profile)
                End If

                ' Within this block, tangent and normal are always present, whereas position,
                ' colors and binormal depend on the profile.
                Me.Tangent = New FPackedNormal
                Me.Tangent.Read(reader, profile)

                If profile.Mesh.FStaticMeshUVItem.HasBinormals Then
                    Me.Binormal = New FPackedNormal
                    Me.Binormal.Read(reader, profile)
                End If

                Me.Normal = New FPackedNormal
                Me.Normal.Read(reader, profile)

                If profile.Mesh.FStaticMeshUVItem.HasColor2 Then
                    Me.Color2 = New FColor
                    Me.Color2.Read(reader, profile)
                End If
            End If

            Me.UVHalves = New FMeshUVHalf() {}
            Me.UVs = New FMeshUVFloat() {}
            ' With UVSetCount 2 and HasUVFloat False, two half-precision UVs are read, UVHalves
            ' gets two entries, and UVs stays empty.
            For i = 0 To Me.UVSetCount - 1
                If Me.HasUVFloat Then
                    Dim uv = New FMeshUVFloat
                    uv.Read(reader, profile)
                    Me.UVs = Me.UVs.Append(uv).ToArray()
                Else
                    Dim uv = New FMeshUVHalf
                    uv.Read(reader, profile)
                    Me.UVHalves = Me.UVHalves.Append(uv).ToArray()
                End If
            Next
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.Mesh.FStaticMeshUVItem.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FStaticMeshUVItem.UnsupportedProfileMessage)
            End If

            If profile.Mesh.FStaticMeshUVItem.HasUnknownIntBeforeNormals Then
                writer.WriteInt32(Me.UnknownIntBeforeNormals)
            End If

            If Me.HasPosAndNormals Then
                If profile.Mesh.FStaticMeshUVItem.HasPos Then
                    ' Pos must be set whenever the profile has HasPos; the export constructor
                    ' fills it only if the template had a position.
                    Me.Pos.Write(writer, profile)
                End If

                If profile.Mesh.FStaticMeshUVItem.HasColor Then
                    Me.Color.Write(writer, profile)
                End If

                Me.Tangent.Write(writer, profile)

                If profile.Mesh.FStaticMeshUVItem.HasBinormals Then
                    Me.Binormal.Write(writer, profile)
                End If

                Me.Normal.Write(writer, profile)

                If profile.Mesh.FStaticMeshUVItem.HasColor2 Then
                    Me.Color2.Write(writer, profile)
                End If
            End If

            ' Indexing the IEnumerable needs at least UVSetCount entries in whichever collection
            ' HasUVFloat selects.
            For i = 0 To Me.UVSetCount - 1
                If Me.HasUVFloat Then
                    Me.UVs(i).Write(writer, profile)
                Else
                    Me.UVHalves(i).Write(writer, profile)
                End If
            Next
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' This method follows WriteData step by step. The leading integer counts as 4 bytes,
            ' and each other part reports its own size.
            Dim size = 0L

            If profile.Mesh.FStaticMeshUVItem.HasUnknownIntBeforeNormals Then
                size += 4
            End If

            If Me.HasPosAndNormals Then
                If profile.Mesh.FStaticMeshUVItem.HasPos Then
                    size += Me.Pos.GetCalculatedLocalDataSize(profile)
                End If

                If profile.Mesh.FStaticMeshUVItem.HasColor Then
                    size += Me.Color.GetCalculatedLocalDataSize(profile)
                End If

                size += Me.Tangent.GetCalculatedLocalDataSize(profile)

                If profile.Mesh.FStaticMeshUVItem.HasBinormals Then
                    size += Me.Binormal.GetCalculatedLocalDataSize(profile)
                End If

                size += Me.Normal.GetCalculatedLocalDataSize(profile)

                If profile.Mesh.FStaticMeshUVItem.HasColor2 Then
                    size += Me.Color2.GetCalculatedLocalDataSize(profile)
                End If
            End If

            ' As in WriteData, only the collection chosen by HasUVFloat is counted, once per UV
            ' set.
            For i = 0 To Me.UVSetCount - 1
                If Me.HasUVFloat Then
                    size += Me.UVs(i).GetCalculatedLocalDataSize(profile)
                Else
                    size += Me.UVHalves(i).GetCalculatedLocalDataSize(profile)
                End If
            Next

            Return size
        End Function

#End Region

    End Class
End Namespace
