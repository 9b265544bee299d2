Imports UPK.Utils.Compressions
Imports UPK.Utils.GameProfiles
Imports UPK.Utils.PackageProfiles

''' <summary>
''' The chunk codecs a package may use: the served ones round-trip, the native ones report that they
''' are not supported.
''' </summary>
Public Class CompressionTests

    Private Shared ReadOnly Profile As IPackageProfile = New PackageProfile(868, 0, Platforms.PC, CompressionFlag.None)

    Private Shared Function SampleData() As Byte()
        Dim data(70000) As Byte
        For i = 0 To data.Length - 1
            data(i) = CByte((i \ 7 + i Mod 13) And &HFF)
        Next
        Return data
    End Function

    <Theory>
    <InlineData(CompressionFlag.ZLIB)>
    <InlineData(CompressionFlag.LZO)>
    <InlineData(CompressionFlag.LZ4)>
    Public Sub ChunkDataRoundTrips(flag As CompressionFlag)
        Dim data = SampleData()
        Dim compressed = Compressor.Compress(flag, data, Profile)
        Assert.True(compressed.Length < data.Length)

        Dim restored = Compressor.Decompress(flag, compressed, data.Length, Profile)
        Assert.Equal(data, restored)
    End Sub

    <Theory>
    <InlineData(CompressionFlag.LZX)>
    <InlineData(CompressionFlag.Oodle)>
    Public Sub NativeCodecsAreNotSupported(flag As CompressionFlag)
        Dim data = SampleData()
        Dim ex = Assert.Throws(Of InvalidOperationException)(Function() Compressor.Decompress(flag, data, data.Length, Profile))
        Assert.StartsWith($"Error during {flag} decompression", ex.Message)
    End Sub

End Class
