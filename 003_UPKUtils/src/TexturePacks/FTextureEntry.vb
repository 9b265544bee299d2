' Represents one texture in a mapping file as two ordered groups of mip records: mips kept in a
' named, indexed TFC file, followed by mips that go into the package itself, which are also read
' from a TFC file. Read and Write move the id, the TFC group and the local group in that order,
' and Read, Write and Create each insist on at least one mip. GetMip, GetMips and
' GetMipmapDDSImageData number the TFC group first, then the local group. They resolve each
' group's file through GetTFC inside the texture pack directory.
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Compressions
Imports UPK.Utils.Core
Imports UPK.Utils.Images.Converters
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.TexturePacks.TFCs
Namespace TexturePacks
    'Texture2D
    Public Class FTextureEntry

        ''' <summary>
        ''' Passed to every FMipEntry this entry creates, so its mips share the mapping file's
        ''' record layout.
        ''' </summary>
        Private ReadOnly _version As Integer

        Public Sub New(version As Integer)
            Me._version = version
        End Sub

        Public ReadOnly Property TextureId As IObjectIdentifier
            Get
                Return Me._objectId
            End Get
        End Property

        ''' <summary>
        ''' Based on the stored count, so a texture with only local mips has no TFC and TFCFullName
        ''' returns Nothing.
        ''' </summary>
        Public ReadOnly Property HasTFC As Boolean
            Get
                Return Me._tfcMipCount > 0
            End Get
        End Property

        ''' <summary>
        ''' Returns TFC with index notation appended as "Millennium_3". Returns null if no TFC mip exists.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public ReadOnly Property TFCFullName As String
            Get
                If Me.HasTFC Then
                    Return String.Format("{0}_{1}", Me._tfcName.ToString, Me._tfcIndex)
                Else
                    Return Nothing
                End If
            End Get
        End Property

        Public ReadOnly Property TFCName As String
            Get
                Return Me._tfcName.ToString
            End Get
        End Property

        Public ReadOnly Property TFCIndex As Int32
            Get
                Return Me._tfcIndex
            End Get
        End Property

        ''' <summary>
        ''' Takes the largest width among TFC mips when there are any, otherwise among local mips.
        ''' With both lists empty, as after the bare constructor, Max throws
        ''' InvalidOperationException.
        ''' </summary>
        Public ReadOnly Property SizeX As UInt32
            Get
                If Me._tfcMips.Any Then
                    Return Me._tfcMips.Max(Function(x) x.SizeX)
                End If
                Return Me._localMips.Max(Function(x) x.SizeX)
            End Get
        End Property

        ''' <summary>
        ''' Same rule as SizeX, applied to heights.
        ''' </summary>
        Public ReadOnly Property SizeY As UInt32
            Get
                If Me._tfcMips.Any Then
                    Return Me._tfcMips.Max(Function(x) x.SizeY)
                End If
                Return Me._localMips.Max(Function(x) x.SizeY)
            End Get
        End Property

        Public ReadOnly Property MipCount As Int32
            Get
                Return Me._tfcMipCount + Me._localMipCount
            End Get
        End Property

        ''' <summary>
        ''' Moves only the TFC group's file index, not the local group's; for index 2 and offset 3
        ''' the TFC file name ends in _5 afterwards.
        ''' </summary>
        Public Sub ShiftTFCIndex(offset As Int32)
            Me._tfcIndex += offset
        End Sub

        Public Sub Read(reader As IO.Readers.IUBinaryReader)
            Me._id.Read(reader, True)
            Me._objectId = ObjectIdentifier.FromString(Me._id.ToString(), False)
            ' Counts come from the file. Each group's name and index are present only when its
            ' count is above zero, and a negative count reads as an empty group.
            Me._tfcMipCount = reader.ReadInt32
            If Me._tfcMipCount > 0 Then
                Me._tfcName.Read(reader, True)
                Me._tfcIndex = reader.ReadInt32
                For i As Integer = 0 To Me._tfcMipCount - 1
                    ' LZO here and None below are only defaults for legacy records, which store no
                    ' compression; newer records overwrite them in FMipEntry.Read.
                    Dim mip As New FMipEntry(Me._version, CompressionFlag.LZO)
                    mip.Read(reader)
                    Me._tfcMips.Add(mip)
                Next
            End If
            Me._localMipCount = reader.ReadInt32
            If Me._localMipCount > 0 Then
                Me._localTFCName.Read(reader, True)
                Me._localTFCIndex = reader.ReadInt32
                For i As Integer = 0 To Me._localMipCount - 1
                    Dim mip As New FMipEntry(Me._version, CompressionFlag.None)
                    mip.Read(reader)
                    Me._localMips.Add(mip)
                Next
            End If
            ' Checked after the whole record is consumed, so the reader has already moved past it
            ' when this throws.
            If Me.MipCount = 0 Then
                Throw New System.IO.InvalidDataException(String.Format("{0}: Mipcount = 0", Me._id))
            End If
        End Sub


        Public Sub Write(writer As IUBinaryWriter)
            Me._id.Write(writer)
            ' Writes the stored counts rather than list sizes; they agree for entries made by Read
            ' or Create, which fill the lists to those counts.
            writer.WriteInt32(Me._tfcMipCount)
            If Me._tfcMipCount > 0 Then
                Me._tfcName.Write(writer)
                writer.WriteInt32(Me._tfcIndex)
                For i As Integer = 0 To Me._tfcMipCount - 1
                    Me._tfcMips(i).Write(writer)
                Next
            End If
            writer.WriteInt32(Me._localMipCount)
            If Me._localMipCount > 0 Then
                Me._localTFCName.Write(writer)
                writer.WriteInt32(Me._localTFCIndex)
                For i As Integer = 0 To Me._localMipCount - 1
                    Me._localMips(i).Write(writer)
                Next
            End If
            ' The check runs after the bytes are written, so a zero-mip entry has already put its
            ' record into the output when this throws.
            If Me.MipCount = 0 Then
                Throw New System.IO.InvalidDataException(String.Format("{0}: Mipcount = 0", Me._id))
            End If
        End Sub

        ''' <summary>
        ''' Create an external or local Texture2DMipMap based on input mipIndex vs flagged mip threshold. 
        ''' </summary>
        ''' <param name="texturePackDir"></param>
        ''' <param name="mipIndex"></param>
        ''' <returns></returns>
        ''' <remarks></remarks>
        'nextMipOffset only applies to local mips
        Public Function GetMip(texturePackDir As System.IO.DirectoryInfo,
                               mipIndex As Int32,
                               nextMipOffset As Int64, profile As IPackageProfile,
                               compressionFlag As CompressionFlag) As FTexture2DMipMap
            ' Mip numbering: with 3 TFC mips and 2 local mips, indices 0 to 2 return external mips
            ' and index 4 reads local mip 4 - 3 = 1.
            If mipIndex < Me._tfcMipCount Then
                Return Me._tfcMips(mipIndex).GetExternalTexture2DMipMap(profile)
            End If

            ' The local group is read from its own file, named from the local TFC name and index,
            ' not from the TFC group's file.
            Dim expectedPath As String = GetTFC(texturePackDir, Me._localTFCName, Me._localTFCIndex).FullName

            Dim FMipEnryIndex As Int32 = mipIndex - Me._tfcMipCount
            Dim currentMip As FMipEntry = Me._localMips(FMipEnryIndex)
            Dim rawImageData() As Byte
            ' A new reader is opened for each call and closed before the mip is built, so the TFC
            ' file is not held open afterwards.
            Using reader As New IO.Readers.UUncompressedBinaryReader(New System.IO.FileInfo(expectedPath), 0,
                                                                     profile.Id.Endianness)
                ' compressionFlag is the caller's requested compression. GetDiskData recompresses
                ' through the profile when it differs from the stored one, and the same flag is
                ' recorded on the new mip.
                rawImageData = currentMip.GetDiskData(reader, profile, compressionFlag)
            End Using
            Return currentMip.GetLocalTexture2DMipMap(rawImageData, nextMipOffset, profile, compressionFlag)
        End Function

        Public Function GetMips(texturePackDir As System.IO.DirectoryInfo,
                                nextMipOffset As Int64,
                                profile As IPackageProfile) As IEnumerable(Of FTexture2DMipMap)
            Dim result As New List(Of FTexture2DMipMap)
            ' Running offset: each mip, external or local, adds its computed local size. Starting
            ' at 200 with sizes 16 and 1040, the second mip is built at 216 and the next one would
            ' start at 1256.
            For i As Integer = 0 To Me._tfcMipCount - 1
                Dim externalMipmap As FTexture2DMipMap = Me._tfcMips(i).GetExternalTexture2DMipMap(profile)
                result.Add(externalMipmap)
                'offset for next mip is only applicable to local mipmaps
                nextMipOffset += externalMipmap.GetCalculatedLocalDataSize(profile)
            Next
            Dim expectedPath As String = GetTFC(texturePackDir, Me._localTFCName, Me._localTFCIndex).FullName
            For i As Integer = 0 To Me._localMipCount - 1
                Dim currentMip As FMipEntry = Me._localMips(i)
                Dim rawImageData() As Byte
                Using reader As New IO.Readers.UUncompressedBinaryReader(New System.IO.FileInfo(expectedPath), 0,
                                                                         profile.Id.Endianness)
                    ' Local mips keep their own stored compression here, unlike GetMip, which
                    ' takes a compression from the caller.
                    rawImageData = currentMip.GetDiskData(reader, profile, currentMip.Compression)
                End Using
                Dim localMipmap As FTexture2DMipMap = currentMip.GetLocalTexture2DMipMap(rawImageData,
                                                                                         nextMipOffset, profile,
                                                                                         currentMip.Compression)
                result.Add(localMipmap)
                'offset for next mip is only applicable to local mipmaps
                nextMipOffset += localMipmap.GetCalculatedLocalDataSize(profile)
            Next
            Return result
        End Function

        Public Function GetMipmapDDSImageData(texturePackDir As System.IO.DirectoryInfo, profile As IPackageProfile,
                                            pixelFormat As UPixelFormat) As IEnumerable(Of Byte())
            Dim ddsImageData As New List(Of Byte())
            ' One converter, built from the pixel format and the profile's texture encoding,
            ' serves every mip of this texture.
            Dim conv As IPixelFormatConverter = PixelFormatInfo.Create(pixelFormat).CreateConverter(profile.TextureEncoding)
            ' Output order matches mip index: TFC mips first from the TFC group's file, then local
            ' mips from the local group's file.
            If Me._tfcMipCount > 0 Then
                Dim tfcFile As System.IO.FileInfo = GetTFC(texturePackDir, Me._tfcName, Me._tfcIndex)
                For Each _
                    mipEntry As FMipEntry In Me._tfcMips
                    ddsImageData.Add(mipEntry.GetDDSImageData(tfcFile, profile, conv))
                Next
            End If
            If Me._localMipCount > 0 Then
                Dim localTFC As System.IO.FileInfo = GetTFC(texturePackDir, Me._localTFCName, Me._localTFCIndex)
                For Each _
                    mipEntry As FMipEntry In Me._localMips
                    ddsImageData.Add(mipEntry.GetDDSImageData(localTFC, profile, conv))
                Next
            End If
            Return ddsImageData
        End Function

        Private Shared Function GetTFC(texturePackDir As System.IO.DirectoryInfo, tfcName As FString,
                                       index As Int32) As System.IO.FileInfo
            ' Both paths are normalised with GetFullPath, so segments such as .. are resolved
            ' before the containment test.
            Dim basePath As String = System.IO.Path.GetFullPath(texturePackDir.FullName)
            Dim fullPath As String = System.IO.Path.GetFullPath(
                System.IO.Path.Combine(basePath, String.Format("{0}_{1}{2}", tfcName, index, UConstants.TFCExtension)))
            Dim relativePath As String = System.IO.Path.GetRelativePath(basePath, fullPath)
            ' Rejects a file that lands outside the directory. A name like sub/../../other with
            ' index 1 resolves one level up, its relative path starts with .., and this throws. A
            ' rooted relative path, as when the result is on another drive, is rejected too.
            If relativePath = ".." OrElse
               relativePath.StartsWith(".." & System.IO.Path.DirectorySeparatorChar) OrElse
               relativePath.StartsWith(".." & System.IO.Path.AltDirectorySeparatorChar) OrElse
               System.IO.Path.IsPathRooted(relativePath) Then
                Throw New System.IO.InvalidDataException(String.Format("{0}: TFC name does not resolve inside the texture pack directory", tfcName))
            End If
            Return New System.IO.FileInfo(fullPath)
        End Function

        Public Shared Function Create(textureId As IObjectIdentifier, TFCRegistration As TFCRegisterResult,
                                       LocalMipRegsitration As TFCRegisterResult, version As Int32) As FTextureEntry
            Dim result As New FTextureEntry(version)
            result._id = FString.CreateASCIISTring(textureId.Id)
            result._objectId = textureId
            ' A missing registration counts as zero mips for its group. Name and index are set
            ' only when the group has mips, so the index stays -1 otherwise.
            If TFCRegistration IsNot Nothing Then
                result._tfcMipCount = TFCRegistration.Mips.Count
                If result._tfcMipCount > 0 Then
                    result._tfcName = FString.CreateASCIISTring(TFCRegistration.Name)
                    result._tfcIndex = TFCRegistration.Index
                    For i As Integer = 0 To TFCRegistration.Mips.Count - 1
                        Dim mip As FMipEntry = FMipEntry.Create(TFCRegistration.Mips(i), version)
                        result._tfcMips.Add(mip)
                    Next
                End If
            End If
            If LocalMipRegsitration IsNot Nothing Then
                result._localMipCount = LocalMipRegsitration.Mips.Count
                If result._localMipCount > 0 Then
                    result._localTFCName = FString.CreateASCIISTring(LocalMipRegsitration.Name)
                    result._localTFCIndex = LocalMipRegsitration.Index
                    For i As Integer = 0 To LocalMipRegsitration.Mips.Count - 1
                        Dim mip As FMipEntry = FMipEntry.Create(LocalMipRegsitration.Mips(i), version)
                        result._localMips.Add(mip)
                    Next
                End If
            End If
            ' Unlike Read, the error names the object identifier, since _id was built from it
            ' above.
            If result.MipCount = 0 Then
                Throw New System.IO.InvalidDataException(String.Format("{0}: Mipcount = 0", result.TextureId))
            End If
            Return result
        End Function

        ''' <summary>
        ''' Texture id as stored in the file; _objectId is parsed from it on Read and taken directly
        ''' from the caller on Create.
        ''' </summary>
        Private _id As New FString
        Private _objectId As IObjectIdentifier
        Private _tfcMipCount As Integer
        Private _tfcName As New FString
        ''' <summary>
        ''' Stays -1 until a group with mips sets a real index.
        ''' </summary>
        Private _tfcIndex As Int32 = -1
        Private _tfcMips As New List(Of FMipEntry)

        Private _localMipCount As Integer
        Private _localTFCName As New FString
        Private _localTFCIndex As Int32 = -1
        Private _localMips As New List(Of FMipEntry)
    End Class
End Namespace
