' Models one vertex record of a skeletal mesh's GPU vertex buffer and moves it between a package
' stream and memory. FGPUVertBase handles the part every variant shares: the tangent basis
' (tangent, optional binormal, normal) plus four bone-index bytes and four bone-weight bytes. Each
' subclass adds a position and a list of UV sets; they differ in whether the position is raw or
' packed against the mesh origin and extension, and whether UVs are stored as half or float.
' ReadData, WriteData and GetCalculatedLocalDataSize follow the same field order, which the
' profile controls, so a read followed by a write reproduces the layout. UVSetCount must be set
' before ReadData runs, because it alone decides how many UV records are read.
Imports System.Runtime.CompilerServices
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals

    ''' <summary>
    ''' Represents the base of a vertexes for a skeletal mesh
    ''' </summary>
    Public MustInherit Class FGPUVertBase
        Inherits FileDataBase
        Implements IVertex

        ''' <summary>
        ''' Gets the position encoded in this vertex
        ''' </summary>
        ''' <param name="meshOrigin">The origin of the mesh that has this vertex, used if some information in this vertex is set intervalled</param>
        ''' <param name="meshExtension">The extension of the mesh that has this vertex, used if some information in this vertex is set intervalled</param>
        ''' <returns></returns>
        Public MustOverride Function GetPos(meshOrigin As FVector, meshExtension As FVector) As FVector Implements IVertex.GetPos
        ''' <summary>
        ''' gets the UV of the given UV set
        ''' </summary>
        ''' <param name="index">the index of the UV set</param>
        ''' <returns></returns>
        Public MustOverride Function GetUV(index As Integer) As FMeshUVFloat Implements IVertex.GetUV

        ''' <summary>
        ''' Tangent-basis and skinning fields shared by all variants; Binormal stays Nothing after
        ''' ReadData when the profile has no binormals, and only then is it skipped on write and in
        ''' the size count.
        ''' </summary>
        Public Property Tangent As FPackedNormal Implements IVertex.Tangent
        Public Property Binormal As FPackedNormal Implements IVertex.Binormal
        Public Property Normal As FPackedNormal Implements IVertex.Normal
        ''' <summary>
        ''' ReadData always fills these with exactly four bytes each, and GetCalculatedLocalDataSize
        ''' assumes that length.
        ''' </summary>
        Public Property BoneIndices As Byte() Implements IVertex.BoneIndices
        Public Property BoneWeights As Byte() Implements IVertex.BoneWeights

        ''' <summary>
        ''' Not part of the serialized record; it is the number of UV entries each subclass's
        ''' ReadData reads, so a vertex made with the parameterless constructor must have it
        ''' assigned before reading.
        ''' </summary>
        Public Property UVSetCount As Integer

        ''' <summary>
        ''' Initializes an instance of <see cref="FGPUVertBase"/>
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Initializes an instance of <see cref="FGPUVertBase"/>
        ''' </summary>
        ''' <param name="index">The index of the current vertex</param>
        ''' <param name="tangentFactory">A IUE3TangentSpaceFactory used to build the tangents</param>
        ''' <param name="uvSetCount">The count of UV sets</param>
        ''' <param name="profile">The active profile</param>
        Public Sub New(index As Integer,
                       tangentFactory As IUE3TangentSpaceFactory,
                       uvSetCount As Integer,
                       profile As IPackageProfile)

            ' The profile's binormal flag is passed on, so the factory knows whether the basis it
            ' builds includes a binormal for this vertex index.
            Dim tang = tangentFactory.GetTangentSpace(index, profile.Mesh.FGPUVert.HasBinormals)
            _Tangent = tang.Tangent
            _Binormal = tang.Binormal
            _Normal = tang.Normal

            ' Kept so the vertex reports the same UV set count that the subclass constructor uses
            ' to fill its UV list.
            _UVSetCount = uvSetCount

        End Sub

        ''' <summary>
        ''' Reads the shared block in stream order: tangent, optional binormal, normal, four index
        ''' bytes, four weight bytes. Subclasses call this either before or after their position,
        ''' depending on the profile.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

            ' Profiles that cannot describe this vertex layout fail fast with their own message
            ' rather than misreading the stream.
            If Not profile.Mesh.FGPUVert.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FGPUVert.UnsupportedProfileMessage)
            End If

            Tangent = New FPackedNormal
            Tangent.Read(reader, profile)

            ' The binormal is present in the stream only for profiles that declare it; otherwise
            ' the normal directly follows the tangent.
            If profile.Mesh.FGPUVert.HasBinormals Then
                Binormal = New FPackedNormal
                Binormal.Read(reader, profile)
            End If

            Normal = New FPackedNormal
            Normal.Read(reader, profile)

            ' Bone indices and weights are fixed four-entry byte arrays, read raw with no count
            ' prefix.
            BoneIndices = reader.ReadBytes(4)
            BoneWeights = reader.ReadBytes(4)

        End Sub

        ''' <summary>
        ''' Writes the shared block in the same order ReadData reads it, so the two stay
        ''' byte-compatible for one profile.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            If Not profile.Mesh.FGPUVert.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FGPUVert.UnsupportedProfileMessage)
            End If

            Tangent.Write(writer, profile)

            ' Mirrors the read: the binormal is written only when the profile has it, even if the
            ' property holds a value from the tangent factory.
            If profile.Mesh.FGPUVert.HasBinormals Then
                Binormal.Write(writer, profile)
            End If

            Normal.Write(writer, profile)

            ' The arrays are written as they are, with no length prefix, so they should hold four
            ' entries each to match ReadData and the size count.
            writer.WriteBytes(BoneIndices)
            writer.WriteBytes(BoneWeights)

        End Sub

        ''' <summary>
        ''' Returns the byte size of the shared block alone; subclasses add their position and UV
        ''' sizes on top.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long

            Dim cnt As Long = 0

            cnt += Tangent.GetCalculatedLocalDataSize(profile)

            ' With HasBinormals false the size is tangent plus normal plus 8; with it true the
            ' binormal's size is added as well.
            If profile.Mesh.FGPUVert.HasBinormals Then
                cnt += Binormal.GetCalculatedLocalDataSize(profile)
            End If

            cnt += Normal.GetCalculatedLocalDataSize(profile)

            ' Four bone-index bytes plus four bone-weight bytes, matching the two ReadBytes(4)
            ' calls.
            cnt += 8 '4 + 4

            Return cnt

        End Function

        ''' <summary>
        ''' These records store no vertex color, so the interface call returns Nothing.
        ''' </summary>
        Public Function GetColor() As FColor Implements IVertex.GetColor
            Return Nothing
        End Function

        ''' <summary>
        ''' Sets the bones used for this vertex
        ''' </summary>
        ''' <param name="boneIndices">The bones used indices</param>
        ''' <param name="boneWeights">The bones weights</param>
        Public Sub SetBoneWeights(boneIndices As Byte(), boneWeights As Byte()) Implements IVertex.SetBoneWeights
            ' The arrays are stored by reference, not copied; WriteData emits them as they are.
            Me.BoneIndices = boneIndices
            Me.BoneWeights = boneWeights
        End Sub

    End Class

    ''' <summary>
    ''' Vertex with an unpacked FVector position and half-precision UVs.
    ''' </summary>
    Public Class FGPUVertHalf
        Inherits FGPUVertBase

        Public Property Pos As FVector
        ''' <summary>
        ''' Holds one entry per UV set in set order, so GetUV(index) picks set index directly.
        ''' </summary>
        Public Property UV As IEnumerable(Of FMeshUVHalf)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Builds a vertex from source geometry: the tangent basis comes from the factory, the
        ''' position is copied, and each float UV is converted to half precision.
        ''' </summary>
        Public Sub New(index As Integer,
                       data As IExtendedGeometryData,
                       tangentFactory As IUE3TangentSpaceFactory,
                       uvSetCount As Integer,
                       profile As IPackageProfile)

            MyBase.New(index, tangentFactory, uvSetCount, profile)

            Me.Pos = data.Vertices(index)

            ' Starts empty and grows one entry per UV set, so with uvSetCount 2 the result is {set
            ' 0, set 1}, and with 0 it stays empty.
            Me.UV = {}
            For i As Integer = 0 To uvSetCount - 1
                Me.UV = UV.Append(data.GetVertexUV(i, index).ToFMeshUVHalf).ToArray
            Next

        End Sub

        ''' <summary>
        ''' Layout when IsPosFirst is true: Pos, shared block, UVs. When false: shared block, Pos,
        ''' UVs. Pos is created up front so either branch can fill it.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

            Me.Pos = New FVector
            If profile.Mesh.FGPUVert.IsPosFirst Then
                Me.Pos.Read(reader, profile)
            End If

            ' The shared block sits between the two possible position slots, so the base read must
            ' run at exactly this point.
            MyBase.ReadData(reader, profile)

            If Not profile.Mesh.FGPUVert.IsPosFirst Then
                Me.Pos.Read(reader, profile)
            End If

            ' Reads UVSetCount half-precision UV entries; a count of 0 leaves UV empty.
            Me.UV = {}
            For i As Integer = 0 To UVSetCount - 1
                Dim vUV As New FMeshUVHalf
                vUV.Read(reader, profile)
                UV = UV.Append(vUV).ToArray
            Next

        End Sub

        ''' <summary>
        ''' Writes fields in the same profile-chosen order as ReadData.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            If profile.Mesh.FGPUVert.IsPosFirst Then
                Me.Pos.Write(writer, profile)
            End If

            MyBase.WriteData(writer, profile)

            If Not profile.Mesh.FGPUVert.IsPosFirst Then
                Me.Pos.Write(writer, profile)
            End If

            ' Writes as many UV entries as the list holds, which equals UVSetCount when the list
            ' came from the constructor or ReadData.
            For i As Integer = 0 To UV.Count - 1
                Me.UV(i).Write(writer, profile)
            Next

        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' Total is the shared block plus the position plus every UV entry, so adding a UV set
            ' raises the size by one UV entry's size.
            Return MyBase.GetCalculatedLocalDataSize(profile) + Me.Pos.GetCalculatedLocalDataSize(profile) + UV.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
        End Function

        ''' <summary>
        ''' The position is stored unpacked, so the mesh origin and extension are not needed and are
        ''' ignored.
        ''' </summary>
        Public Overrides Function GetPos(meshOrigin As FVector, meshExtension As FVector) As FVector
            Return Me.Pos
        End Function

        Public Overrides Function GetUV(index As Integer) As FMeshUVFloat
            ' Half-precision UVs are widened to float for the interface.
            Return UV(index).ToFMeshUVFloat()
        End Function

    End Class

    ''' <summary>
    ''' Vertex with an unpacked FVector position and full float UVs.
    ''' </summary>
    Public Class FGPUVertFloat
        Inherits FGPUVertBase

        Public Property Pos As FVector
        Public Property UV As IEnumerable(Of FMeshUVFloat)


        Public Sub New()
        End Sub

        Public Sub New(index As Integer,
                       data As IExtendedGeometryData,
                       tangentFactory As IUE3TangentSpaceFactory,
                       uvSetCount As Integer,
                       profile As IPackageProfile)

            MyBase.New(index, tangentFactory, uvSetCount, profile)

            ' The position is copied directly, and source UVs are kept as float with no
            ' conversion.
            Me.Pos = data.Vertices(index)

            Me.UV = {}
            For i As Integer = 0 To uvSetCount - 1
                Me.UV = UV.Append(data.GetVertexUV(i, index)).ToArray
            Next

        End Sub

        ''' <summary>
        ''' Uses the same IsPosFirst ordering as the half variant; only the UV element type differs.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

            Me.Pos = New FVector
            If profile.Mesh.FGPUVert.IsPosFirst Then
                Me.Pos.Read(reader, profile)
            End If

            MyBase.ReadData(reader, profile)

            If Not profile.Mesh.FGPUVert.IsPosFirst Then
                Me.Pos.Read(reader, profile)
            End If

            ' Reads UVSetCount float UV entries in set order.
            Me.UV = {}
            For i As Integer = 0 To UVSetCount - 1
                Dim vUV As New FMeshUVFloat
                vUV.Read(reader, profile)
                UV = UV.Append(vUV).ToArray
            Next

        End Sub

        ''' <summary>
        ''' Field order matches ReadData for the same profile.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            If profile.Mesh.FGPUVert.IsPosFirst Then
                Me.Pos.Write(writer, profile)
            End If

            MyBase.WriteData(writer, profile)

            If Not profile.Mesh.FGPUVert.IsPosFirst Then
                Me.Pos.Write(writer, profile)
            End If

            For i As Integer = 0 To UV.Count - 1
                Me.UV(i).Write(writer, profile)
            Next

        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return MyBase.GetCalculatedLocalDataSize(profile) + Me.Pos.GetCalculatedLocalDataSize(profile) + UV.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
        End Function

        ''' <summary>
        ''' The unpacked position is returned unchanged, whatever the mesh bounds.
        ''' </summary>
        Public Overrides Function GetPos(meshOrigin As FVector, meshExtension As FVector) As FVector
            Return Me.Pos
        End Function

        Public Overrides Function GetUV(index As Integer) As FMeshUVFloat
            Return UV(index)
        End Function

    End Class

    ''' <summary>
    ''' Vertex whose position is packed relative to the mesh origin and extension, with
    ''' half-precision UVs.
    ''' </summary>
    Public Class FGPUVertPackedHalf
        Inherits FGPUVertBase

        Public Property Pos As FVectorIntervalFixed32GPU
        Public Property UV As IEnumerable(Of FMeshUVHalf)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Needs the mesh origin and extension so the position can be encoded relative to them.
        ''' GetPos must later receive the same pair to decode it.
        ''' </summary>
        Public Sub New(index As Integer,
                       data As IExtendedGeometryData,
                       tangentFactory As IUE3TangentSpaceFactory,
                       uvSetCount As Integer,
                       profile As IPackageProfile,
                       meshOrigin As FVector,
                       meshExtension As FVector)

            MyBase.New(index, tangentFactory, uvSetCount, profile)

            ' Encodes the source position into the packed form against the supplied mesh bounds.
            Me.Pos = New FVectorIntervalFixed32GPU(data.Vertices(index), meshOrigin, meshExtension)

            Me.UV = {}
            For i As Integer = 0 To uvSetCount - 1
                Me.UV = UV.Append(data.GetVertexUV(i, index).ToFMeshUVHalf).ToArray
            Next

        End Sub

        ''' <summary>
        ''' Packed layouts ignore IsPosFirst: the shared block always comes first, then the packed
        ''' position, then the UVs.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

            MyBase.ReadData(reader, profile)

            Me.Pos = New FVectorIntervalFixed32GPU
            Me.Pos.Read(reader, profile)

            Me.UV = {}
            For i As Integer = 0 To UVSetCount - 1
                Dim vUV As New FMeshUVHalf
                vUV.Read(reader, profile)
                UV = UV.Append(vUV).ToArray
            Next

        End Sub

        ''' <summary>
        ''' Same fixed order as ReadData: shared block, packed position, UVs.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            MyBase.WriteData(writer, profile)

            Me.Pos.Write(writer, profile)

            For i As Integer = 0 To UV.Count - 1
                Me.UV(i).Write(writer, profile)
            Next

        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return MyBase.GetCalculatedLocalDataSize(profile) + Me.Pos.GetCalculatedLocalDataSize(profile) + UV.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
        End Function

        ''' <summary>
        ''' Decodes the packed position back to a vector using the mesh bounds the caller passes in.
        ''' </summary>
        Public Overrides Function GetPos(meshOrigin As FVector, meshExtension As FVector) As FVector
            Return Me.Pos.ToVector(meshOrigin, meshExtension)
        End Function

        Public Overrides Function GetUV(index As Integer) As FMeshUVFloat
            Return UV(index).ToFMeshUVFloat()
        End Function

    End Class

    ''' <summary>
    ''' Vertex with a packed position and float UVs. Only a parameterless constructor is declared,
    ''' so instances get their fields from ReadData or from setting the properties.
    ''' </summary>
    Public Class FGPUVertPackedFloat
        Inherits FGPUVertBase

        Public Property Pos As FVectorIntervalFixed32GPU
        Public Property UV As IEnumerable(Of FMeshUVFloat)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads the shared block, then the packed position, then UVSetCount float UV entries.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

            MyBase.ReadData(reader, profile)

            Me.Pos = New FVectorIntervalFixed32GPU
            Me.Pos.Read(reader, profile)

            Me.UV = {}
            For i As Integer = 0 To UVSetCount - 1
                Dim vUV As New FMeshUVFloat
                vUV.Read(reader, profile)
                UV = UV.Append(vUV).ToArray
            Next

        End Sub

        ''' <summary>
        ''' Writes in the same order ReadData reads.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            MyBase.WriteData(writer, profile)

            Me.Pos.Write(writer, profile)

            For i As Integer = 0 To UV.Count - 1
                Me.UV(i).Write(writer, profile)
            Next

        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return MyBase.GetCalculatedLocalDataSize(profile) + Me.Pos.GetCalculatedLocalDataSize(profile) + UV.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
        End Function

        ''' <summary>
        ''' Decoding relies on the mesh origin and extension that the packed value was made against.
        ''' </summary>
        Public Overrides Function GetPos(meshOrigin As FVector, meshExtension As FVector) As FVector
            Return Me.Pos.ToVector(meshOrigin, meshExtension)
        End Function

        Public Overrides Function GetUV(index As Integer) As FMeshUVFloat
            Return UV(index)
        End Function

    End Class

    ''' <summary>
    ''' Variant that stores its position as FVectorIntervalFixed32Bat4, with half-precision UVs. Its
    ''' layout order matches the other packed variants.
    ''' </summary>
    Public Class FGPUVertBat4_HalfUV_Pos32
        Inherits FGPUVertBase

        Public Property Pos As FVectorIntervalFixed32Bat4
        Public Property UV As IEnumerable(Of FMeshUVHalf)

        Public Sub New()
        End Sub

        Public Sub New(index As Integer,
                       data As IExtendedGeometryData,
                       tangentFactory As IUE3TangentSpaceFactory,
                       uvSetCount As Integer,
                       profile As IPackageProfile,
                       meshOrigin As FVector,
                       meshExtension As FVector)

            MyBase.New(index, tangentFactory, uvSetCount, profile)

            ' Encodes the source position relative to the given mesh origin and extension.
            Me.Pos = New FVectorIntervalFixed32Bat4(data.Vertices(index), meshOrigin, meshExtension)

            Me.UV = {}
            For i As Integer = 0 To uvSetCount - 1
                Me.UV = UV.Append(data.GetVertexUV(i, index).ToFMeshUVHalf).ToArray
            Next

        End Sub

        ''' <summary>
        ''' The shared block always comes first here, then the position, then the UVs; the profile's
        ''' IsPosFirst flag is not consulted.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

            MyBase.ReadData(reader, profile)

            Me.Pos = New FVectorIntervalFixed32Bat4
            Me.Pos.Read(reader, profile)

            Me.UV = {}
            For i As Integer = 0 To UVSetCount - 1
                Dim vUV As New FMeshUVHalf
                vUV.Read(reader, profile)
                UV = UV.Append(vUV).ToArray
            Next

        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            MyBase.WriteData(writer, profile)

            Me.Pos.Write(writer, profile)

            For i As Integer = 0 To UV.Count - 1
                Me.UV(i).Write(writer, profile)
            Next

        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return MyBase.GetCalculatedLocalDataSize(profile) + Me.Pos.GetCalculatedLocalDataSize(profile) + UV.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
        End Function

        ''' <summary>
        ''' Converts the stored position back to a vector through the mesh origin and extension.
        ''' </summary>
        Public Overrides Function GetPos(meshOrigin As FVector, meshExtension As FVector) As FVector
            Return Me.Pos.ToVector(meshOrigin, meshExtension)
        End Function

        Public Overrides Function GetUV(index As Integer) As FMeshUVFloat
            Return UV(index).ToFMeshUVFloat()
        End Function

    End Class

    ''' <summary>
    ''' Variant whose position is an FVectorIntervalFixed64, with half-precision UVs.
    ''' </summary>
    Public Class FGPUVertBat4_HalfUV_Pos48
        Inherits FGPUVertBase

        Public Property Pos As FVectorIntervalFixed64
        Public Property UV As IEnumerable(Of FMeshUVHalf)

        Public Sub New()
        End Sub

        ''' <summary>
        ''' Takes an existing vertex of the same type as template; its position's W value is carried
        ''' into the new position.
        ''' </summary>
        Public Sub New(index As Integer,
                       data As IExtendedGeometryData,
                       tangentFactory As IUE3TangentSpaceFactory,
                       uvSetCount As Integer,
                       profile As IPackageProfile,
                       meshOrigin As FVector,
                       meshExtension As FVector,
                       template As FGPUVertBat4_HalfUV_Pos48)

            MyBase.New(index, tangentFactory, uvSetCount, profile)

            ' The template's Pos must already be set, for example by ReadData, because its W is
            ' read here during encoding.
            Me.Pos = New FVectorIntervalFixed64(data.Vertices(index), meshOrigin, meshExtension, template.Pos.W)

            Me.UV = {}
            For i As Integer = 0 To uvSetCount - 1
                Me.UV = UV.Append(data.GetVertexUV(i, index).ToFMeshUVHalf).ToArray
            Next

        End Sub

        ''' <summary>
        ''' Reads the shared block, then the 64-bit interval position, then UVSetCount half UVs.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

            MyBase.ReadData(reader, profile)

            Me.Pos = New FVectorIntervalFixed64
            Me.Pos.Read(reader, profile)

            Me.UV = {}
            For i As Integer = 0 To UVSetCount - 1
                Dim vUV As New FMeshUVHalf
                vUV.Read(reader, profile)
                UV = UV.Append(vUV).ToArray
            Next

        End Sub

        ''' <summary>
        ''' Writes in the same order ReadData reads.
        ''' </summary>
        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            MyBase.WriteData(writer, profile)

            Me.Pos.Write(writer, profile)

            For i As Integer = 0 To UV.Count - 1
                Me.UV(i).Write(writer, profile)
            Next

        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' The position term uses FVectorIntervalFixed64's own reported size, so the total
            ' follows that type and not the 32-bit packed types.
            Return MyBase.GetCalculatedLocalDataSize(profile) + Me.Pos.GetCalculatedLocalDataSize(profile) + UV.Sum(Function(x) x.GetCalculatedLocalDataSize(profile))
        End Function

        Public Overrides Function GetPos(meshOrigin As FVector, meshExtension As FVector) As FVector
            ' Decodes the position against the supplied mesh origin and extension.
            Return Me.Pos.ToVector(meshOrigin, meshExtension)
        End Function

        Public Overrides Function GetUV(index As Integer) As FMeshUVFloat
            Return UV(index).ToFMeshUVFloat()
        End Function

    End Class

End Namespace
