' Serializes an FkDOPBounds, an Int32, and two further integers whose width the profile chooses:
' Int32 when UseLegacyInt32 is set, Int16 otherwise. Reading and writing throw
' NotSupportedException for unsupported profiles. All three methods must see the same flag, or the
' layout changes.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Statics
    Public Class FkDOPNodeLegacy
        Inherits FileDataBase
        Public Property Bounds As FkDOPBounds
        Public Property F18 As Integer
        Public Property F1C As Integer
        ''' <summary>
        ''' F1C and F1E are Integer in memory in both modes. In 16-bit mode the values are
        ''' sign-extended on read.
        ''' </summary>
        Public Property F1E As Integer

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            If Not profile.Mesh.FkDOPNode.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FkDOPNode.UnsupportedProfileMessage)
            End If

            Bounds = New FkDOPBounds()
            Bounds.Read(reader, profile)
            F18 = reader.ReadInt32(IODataType.Any)
            If profile.Mesh.FkDOPNode.UseLegacyInt32 Then
                F1C = reader.ReadInt32(IODataType.Any)
                F1E = reader.ReadInt32(IODataType.Any)
            Else
                F1C = reader.ReadInt16()
                F1E = reader.ReadInt16()
            End If
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            If Not profile.Mesh.FkDOPNode.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.FkDOPNode.UnsupportedProfileMessage)
            End If

            Bounds.Write(writer, profile)
            writer.WriteInt32(F18)
            If profile.Mesh.FkDOPNode.UseLegacyInt32 Then
                writer.WriteInt32(F1C)
                writer.WriteInt32(F1E)
            Else
                ' CShort raises an OverflowException for values outside -32768 to 32767, so values
                ' set by hand must fit when the profile uses 16-bit fields.
                writer.WriteInt16(CShort(F1C))
                writer.WriteInt16(CShort(F1E))
            End If
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            Dim size = 0L
            size = size + Bounds.GetCalculatedLocalDataSize(profile)
            size = size + 4 'F18
            ' After the bounds, legacy mode adds 4 + 2 × 4 = 12 bytes and the other mode adds 4 +
            ' 2 × 2 = 8.
            If profile.Mesh.FkDOPNode.UseLegacyInt32 Then
                size = size + 2 * 4
            Else
                size = size + 2 * 2
            End If
            Return size
        End Function
    End Class
End Namespace
