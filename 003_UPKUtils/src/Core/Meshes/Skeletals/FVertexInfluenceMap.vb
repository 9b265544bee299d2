' Serializes two leading Int32 values followed by one TArray whose element width, 16 or 32 bits,
' is chosen by IsInt16Array rather than by anything in the stream. ReadData, WriteData and the
' size calculation all branch on that flag, so they stay consistent only if it is not changed
' between them.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals
    Public Class FVertexInfluenceMap
        Inherits FileDataBase
        Public Property F0 As Integer
        Public Property F4 As Integer
        Public Property F8Int16 As TArray(Of Int16ArrayItem)
        Public Property F8Int32 As TArray(Of Int32ArrayItem)
        ''' <summary>
        ''' The caller must set this before Read. Only the matching array is created and filled, and
        ''' the other stays Nothing.
        ''' </summary>
        Public Property IsInt16Array As Boolean

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            F0 = reader.ReadInt32(IODataType.Any)
            F4 = reader.ReadInt32(IODataType.Any)
            If IsInt16Array Then
                F8Int16 = New TArray(Of Int16ArrayItem)()
                F8Int16.Read(reader, profile)
            Else
                F8Int32 = New TArray(Of Int32ArrayItem)()
                F8Int32.Read(reader, profile)
            End If
        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            writer.WriteInt32(F0)
            writer.WriteInt32(F4)
            If IsInt16Array Then
                F8Int16.Write(writer, profile)
            Else
                F8Int32.Write(writer, profile)
            End If
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            Dim size = 4L * 2 'F0, F4
            If IsInt16Array Then
                size = size + F8Int16.GetCalculatedLocalDataSize(profile)
            Else
                size = size + F8Int32.GetCalculatedLocalDataSize(profile)
            End If

            Return size
        End Function
    End Class
End Namespace
