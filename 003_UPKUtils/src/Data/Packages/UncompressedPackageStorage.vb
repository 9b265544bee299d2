' Storage for a package whose data is not compressed. At construction, the summary data range is
' wrapped in a single disk-backed block registered with CompressionFlag.None, so ReadData and
' WriteData have nothing to do. Appending creates a block holding the new bytes in memory. That
' block is placed after the highest existing disk and uncompressed end offsets, and then the block
' set is reloaded.
Imports System.IO
Imports UPK.Utils.Compressions
Imports UPK.Utils.Data.Blocks
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Packages.Info
Imports UPK.Utils.PackageProfiles

Namespace Data.Packages

    Public Class UncompressedPackageStorage
        Inherits PackageStorageBase

        Public Sub New(ByVal fileInfo As FileInfo, ByVal endianness As Endianness, ByVal summaryPackageData As IPackageDataInfo, ByVal profile As IPackageProfile)
            MyBase.New(fileInfo, endianness)

            ' The null check runs after the base constructor, so the base is initialised even when
            ' this throws.
            If summaryPackageData Is Nothing Then Throw New ArgumentNullException(NameOf(summaryPackageData))

            Dim uncompressedDataBlock As DiskUncompressedDataBlock = DataBlockFactory.CreateUncompressedDataBlock(fileInfo, summaryPackageData, profile)
            Initialize(New IUncompressedData() {uncompressedDataBlock}, profile, CompressionFlag.None)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' Always zero: no local data is counted beyond the blocks.
            Return 0L
        End Function

        Public Overrides Sub AppendData(ByVal uncompressedData() As Byte, ByVal profile As IPackageProfile, ByVal enableNewChunk As Boolean)
            ' End offsets are inclusive, so +1 gives the first free byte. Blocks ending at disk
            ' 4095 put the new block at 4096.
            Dim DiskOffset = UncompressedDataBlocks.Max(Function(x) x.DiskDataRange.EndOffset) + 1
            Dim UncOffset = UncompressedDataBlocks.Max(Function(x) x.UncompressedDataRange.EndOffset) + 1

            ' The block carries its bytes from uncompressedData, with a size equal to the array
            ' length.
            Dim UncompBlock As New DiskUncompressedDataBlock(_fileInfo, DiskOffset, uncompressedData.Count, UncOffset, profile, "New Uncompressed data chunk", uncompressedData)
            AppendBlocks(UncompBlock)

            ' Reload after appending, so the base class works with the enlarged block set.
            ReloadBlocks()
        End Sub

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            ' its already read at creation
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            ' Data not handled here (single block handling). Both disko and uncomp blocks already handles data in this case
        End Sub

    End Class

End Namespace
