' Holds one skeletal mesh section record: its material, its chunk and the triangle range it
' covers. ReadData, WriteData and GetCalculatedLocalDataSize go through the same fields in the
' same order, using the same profile flags, so a change to one must be made in the other two.
' LoadGeometry fills the range from geometry data instead of from a stream.
Imports System.Linq
Imports UPK.Utils.Meshes
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles
Imports UPK.Utils.IO
Imports UPK.Utils.Core

Namespace Core.Meshes.Skeletals
  Public Class FSkelMeshSection
    Inherits FileDataBase

    Public Property MaterialIndex() As Int16
    Public Property ChunkIndex() As Int16
    Public Property FirstTriangleIndex() As Integer
    Public Property NumTriangles() As Integer

    Public Property UnknownByte() As Byte
    Public Property UnknownByteFlag() As Byte
    Public Property UnknownIntFlag() As Integer

    ''' <summary>
    ''' The start is the sum of the triangle counts of all earlier sections, times three indices per
    ''' triangle. For counts {10, 20, 5} and index 2 this gives NumTriangles 5 and
    ''' FirstTriangleIndex (10 + 20) * 3 = 90.
    ''' </summary>
    Public Sub LoadGeometry(ByVal value As IGeometryData, ByVal index As Integer)
      Me.NumTriangles = value.SectionTriangleCounts(index)
      Me.FirstTriangleIndex = value.SectionTriangleCounts.Take(index).Sum() * 3
      Me.ChunkIndex = CShort(index)
    End Sub

    Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
      ' Unsupported profiles fail before any byte is read, so the reader position stays unchanged.
      If Not profile.Mesh.FSkelMeshSection.IsSupported Then Throw New NotSupportedException(profile.Mesh.FSkelMeshSection.UnsupportedProfileMessage)

      Me.MaterialIndex = reader.ReadInt16()
      Me.ChunkIndex = reader.ReadInt16()
      Me.FirstTriangleIndex = reader.ReadInt32()
      If profile.Mesh.FSkelMeshSection.HasNumTrianglesUInt16 Then
        Me.NumTriangles = reader.ReadUInt16()
      Else
        Me.NumTriangles = reader.ReadInt32()
      End If

      ' An optional field is read only when its profile flag is set; otherwise the property keeps
      ' its current value.
      If profile.Mesh.FSkelMeshSection.HasUnknownByte Then Me.UnknownByte = reader.ReadByte()
      If profile.Mesh.FSkelMeshSection.HasByteFlagAfterUnknownByte Then Me.UnknownByteFlag = reader.ReadByte()
      If profile.Mesh.FSkelMeshSection.HasUnknownIntFlag Then Me.UnknownIntFlag = reader.ReadInt32()
    End Sub

    Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
      If Not profile.Mesh.FSkelMeshSection.IsSupported Then Throw New NotSupportedException(profile.Mesh.FSkelMeshSection.UnsupportedProfileMessage)

      writer.WriteInt16(Me.MaterialIndex)
      writer.WriteInt16(Me.ChunkIndex)
      writer.WriteInt32(Me.FirstTriangleIndex)
      If profile.Mesh.FSkelMeshSection.HasNumTrianglesUInt16 Then
        ' CUShort throws an OverflowException for a negative count or one above 65535.
        writer.WriteUInt16(CUShort(Me.NumTriangles))
      Else
        writer.WriteInt32(Me.NumTriangles)
      End If

      If profile.Mesh.FSkelMeshSection.HasUnknownByte Then writer.WriteByte(Me.UnknownByte)
      If profile.Mesh.FSkelMeshSection.HasByteFlagAfterUnknownByte Then writer.WriteByte(Me.UnknownByteFlag)
      If profile.Mesh.FSkelMeshSection.HasUnknownIntFlag Then writer.WriteInt32(Me.UnknownIntFlag)
    End Sub

    ''' <summary>
    ''' Must match the bytes WriteData emits for the same profile: 8 fixed bytes, 2 or 4 for the
    ''' count, then the optional 1, 1 and 4, for 10 to 18 bytes in total.
    ''' </summary>
    Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
      Dim size As Long = 0

      size += 2 'MaterialIndex
      size += 2 'ChunkIndex
      size += 4 'FirstTriangleIndex

      If profile.Mesh.FSkelMeshSection.HasNumTrianglesUInt16 Then
        size += 2
      Else
        size += 4 'NumTriangles
      End If

      If profile.Mesh.FSkelMeshSection.HasUnknownByte Then size += 1 'UnknownByte
      If profile.Mesh.FSkelMeshSection.HasByteFlagAfterUnknownByte Then size += 1 'UnknownByteFlag
      If profile.Mesh.FSkelMeshSection.HasUnknownIntFlag Then size += 4 'UnknownIntFlag

      Return size
    End Function

    ''' <summary>
    ''' Copies only the material index and the optional fields, so ChunkIndex, FirstTriangleIndex
    ''' and NumTriangles start at zero until set, for example by LoadGeometry.
    ''' </summary>
    Public Function Clone() As Skeletals.FSkelMeshSection
      Return New Skeletals.FSkelMeshSection() With
             {.MaterialIndex = Me.MaterialIndex,
               .UnknownByte = Me.UnknownByte,
               .UnknownByteFlag = Me.UnknownByteFlag,
               .UnknownIntFlag = Me.UnknownIntFlag}
    End Function
  End Class
End Namespace
