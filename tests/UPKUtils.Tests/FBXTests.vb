Imports UPK.Utils.FBX
Imports UPK.Utils.Meshes

''' <summary>
''' The FBX files FBXFile.Read refuses (MainViewModel.OpenFBXCommand shows its message); the round trips
''' of written files are in MeshJobTests.
''' </summary>
Public Class FBXTests
    Implements IDisposable

    Private ReadOnly _folder As DirectoryInfo = Directory.CreateTempSubdirectory("fbx")

    Public Sub Dispose() Implements IDisposable.Dispose
        _folder.Delete(True)
    End Sub

    Private Function FilePath(name As String) As FileInfo
        Return New FileInfo(Path.Combine(_folder.FullName, name))
    End Function

    Friend Shared Function WriteFBX(file As FileInfo, data As IExtendedGeometryData) As FileInfo
        Dim fbx As New FBXFile()
        fbx.Write(file, Path.GetFileNameWithoutExtension(file.Name), New MeshData() With {.GeometryData = data, .IndexedMaterials = {}}, Nothing)
        Return file
    End Function

    ''' <summary>
    ''' A file newer than the supported version is refused before any node is read; a file whose
    ''' Objects hold no geometry is refused after parsing.
    ''' </summary>
    <Fact>
    Public Sub ReadRefusesUnsupportedFiles()
        Dim file = WriteFBX(FilePath("Newer.fbx"), TestMeshes.Geometry())
        Dim bytes = System.IO.File.ReadAllBytes(file.FullName)
        BitConverter.GetBytes(7500UI).CopyTo(bytes, 23)
        System.IO.File.WriteAllBytes(file.FullName, bytes)
        Dim thrown = Assert.Throws(Of NotSupportedException)(Function() New FBXFile().Read(file))
        Assert.StartsWith("FBX file v7.5 (64 bits) is not supported.", thrown.Message)

        file = WriteFBX(FilePath("NoGeometry.fbx"), TestMeshes.Geometry())
        Dim content = System.Text.Encoding.Latin1.GetString(System.IO.File.ReadAllBytes(file.FullName))
        System.IO.File.WriteAllBytes(file.FullName, System.Text.Encoding.Latin1.GetBytes(content.Replace(ChrW(8) & "Geometry", ChrW(8) & "Geometrx")))
        thrown = Assert.Throws(Of NotSupportedException)(Function() New FBXFile().Read(file))
        Assert.Equal("FBX does not contain any geometry", thrown.Message)
    End Sub

End Class
