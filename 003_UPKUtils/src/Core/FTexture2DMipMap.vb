Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Compressions
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
    ''' <summary>
    ''' One mip record of a Texture2D: the bulk data block that holds (or points to) the image
    ''' bytes, then SizeX and SizeY as UInt32. The bulk header comes first, so a mip created at an
    ''' offset has its bulk header at that offset. Profile switches add fields after the sizes, in
    ''' this order: an X360 gamma data block, an unknown zero-size storage block (both bulk data
    ''' blocks), an unknown Int64 and the mip's separate-data index (Int32).
    ''' </summary>
    Public Class FTexture2DMipMap
        Inherits FileDataBase

        Private _byteBulkData As FByteBulkData
        Private _sizeX As UInt32
        Private _sizeY As UInt32
        Private _x360GammaData As FByteBulkData
        Private _unknownZeroSizeStorage As FByteBulkData
        Private _unknownInt64 As Int64
        Private _index As Int32

        Public Sub New()
            _byteBulkData = New FByteBulkData()
        End Sub

        ''' <summary>
        ''' The optional bulk blocks of the profile are created empty and external, so they hold no
        ''' local bytes and no offsets to update. The Int64 and the index start at 0.
        ''' </summary>
        Public Sub New(bulkData As FByteBulkData, sizeX As UInteger, sizeY As UInteger, profile As IPackageProfile)
            _byteBulkData = bulkData
            _sizeX = sizeX
            _sizeY = sizeY
            If profile.FTexture2DMipMap.HasX360GammaData Then _x360GammaData = FByteBulkData.Create(CompressionFlag.None, 0, New Byte() {}, 0, True, True, profile)
            If profile.FTexture2DMipMap.HasUnknownZeroSizeStorage Then _unknownZeroSizeStorage = FByteBulkData.Create(CompressionFlag.None, 0, New Byte() {}, 0, True, True, profile)
        End Sub

#Region "Properties"
        Public ReadOnly Property ByteBulkData As FByteBulkData
            Get
                Return _byteBulkData
            End Get
        End Property

        Public ReadOnly Property SizeX As UInt32
            Get
                Return _sizeX
            End Get
        End Property

        Public ReadOnly Property SizeY As UInt32
            Get
                Return _sizeY
            End Get
        End Property

        ''' <summary>
        ''' Index of the mip's entry in the package's bulk data or PSF table. Only profiles with
        ''' HasIndex store it; elsewhere it is 0.
        ''' </summary>
        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        ''' <summary>
        ''' A mip without elements has no image of its own, e.g. an Xbox 360 submip or an unused
        ''' mip. Separate data and external mips keep their element count and are not empty.
        ''' </summary>
        Public ReadOnly Property IsEmpty As Boolean
            Get
                Return _byteBulkData.ElementCount <= 0
            End Get
        End Property

        Public ReadOnly Property UsesTFC As Boolean
            Get
                Return _byteBulkData.UsesTFC
            End Get
        End Property

        Public ReadOnly Property StorageType As BulkDataStorageType
            Get
                Return _byteBulkData.StorageType
            End Get
        End Property

        Public ReadOnly Property CompressionFlag As CompressionFlag
            Get
                Return _byteBulkData.CompressionFlag
            End Get
        End Property

        ''' <summary>
        ''' Payload bytes stored inside the package, 0 for external data.
        ''' </summary>
        Public ReadOnly Property LocalDataSizeOnDisk As Long
            Get
                Return GetBulkDataBlocks().Sum(Function(x) x.LocalDataOnDiskSize)
            End Get
        End Property
#End Region

#Region "Methods"
        Public Sub UpdateLocalDataOffsets(increment As Long, minOffset As Long?, package As Adapters.IPackageAdapter)
            For Each bulk In GetBulkDataBlocks()
                bulk.UpdateLocalDataOffsets(increment, minOffset, package)
            Next
        End Sub

        Public Sub Print(Optional prefix As String = "")
            _byteBulkData.Print(prefix)
        End Sub

        Public Overrides Sub Read(reader As IUBinaryReader, profile As IPackageProfile)
            Read(reader, profile, FByteBulkDataLoadMode.HeaderWithLocalData)
        End Sub

        ''' <summary>
        ''' The load mode goes to every bulk block; a block already loaded that far skips its bytes.
        ''' </summary>
        Public Overloads Sub Read(reader As IUBinaryReader, profile As IPackageProfile, loadMode As FByteBulkDataLoadMode)
            Dim start = reader.Position
            ReadDataWithLoadMode(reader, profile, loadMode)
            EndRead(start, reader.Position, profile)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim size As Long = _byteBulkData.GetCalculatedLocalDataSize(profile) + 8
            If profile.FTexture2DMipMap.HasX360GammaData Then size += _x360GammaData.GetCalculatedLocalDataSize(profile)
            If profile.FTexture2DMipMap.HasUnknownZeroSizeStorage Then size += _unknownZeroSizeStorage.GetCalculatedLocalDataSize(profile)
            If profile.FTexture2DMipMap.HasUnknownInt64 Then size += 8
            If profile.FTexture2DMipMap.HasIndex Then size += 4
            Return size
        End Function

        Public Overrides Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
            MyBase.ShiftLocalOffsets(increment, profile)
            For Each bulk In GetBulkDataBlocks()
                bulk.ShiftLocalOffsets(increment, profile)
            Next
        End Sub

        Public Overrides Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
            Return GetBulkDataBlocks().SelectMany(Function(x) x.GetLocalOffsetRecords(profile)).ToArray()
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            ReadDataWithLoadMode(reader, profile, FByteBulkDataLoadMode.HeaderWithLocalData)
        End Sub

        Private Sub ReadDataWithLoadMode(reader As IUBinaryReader, profile As IPackageProfile, loadMode As FByteBulkDataLoadMode)
            If Not profile.FTexture2DMipMap.IsSupported Then Throw New NotSupportedException(profile.FTexture2DMipMap.UnsupportedProfileMessage)
            _byteBulkData.Read(reader, profile, loadMode)
            _sizeX = reader.ReadUInt32()
            _sizeY = reader.ReadUInt32()
            If profile.FTexture2DMipMap.HasX360GammaData Then
                If _x360GammaData Is Nothing Then _x360GammaData = New FByteBulkData()
                _x360GammaData.Read(reader, profile, loadMode)
            End If
            If profile.FTexture2DMipMap.HasUnknownZeroSizeStorage Then
                If _unknownZeroSizeStorage Is Nothing Then _unknownZeroSizeStorage = New FByteBulkData()
                _unknownZeroSizeStorage.Read(reader, profile, loadMode)
            End If
            If profile.FTexture2DMipMap.HasUnknownInt64 Then _unknownInt64 = reader.ReadInt64()
            If profile.FTexture2DMipMap.HasIndex Then _index = reader.ReadInt32()
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.FTexture2DMipMap.IsSupported Then Throw New NotSupportedException(profile.FTexture2DMipMap.UnsupportedProfileMessage)
            _byteBulkData.Write(writer, profile)
            writer.WriteUInt32(_sizeX)
            writer.WriteUInt32(_sizeY)
            If profile.FTexture2DMipMap.HasX360GammaData Then _x360GammaData.Write(writer, profile)
            If profile.FTexture2DMipMap.HasUnknownZeroSizeStorage Then _unknownZeroSizeStorage.Write(writer, profile)
            If profile.FTexture2DMipMap.HasUnknownInt64 Then writer.WriteInt64(_unknownInt64)
            If profile.FTexture2DMipMap.HasIndex Then writer.WriteInt32(_index)
        End Sub

        Private Function GetBulkDataBlocks() As IEnumerable(Of FByteBulkData)
            Return {_byteBulkData, _x360GammaData, _unknownZeroSizeStorage}.Where(Function(x) x IsNot Nothing)
        End Function
#End Region

    End Class
End Namespace
