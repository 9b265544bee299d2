' Holds one joint's orientation quaternion and position vector, plus an optional float and an
' optional size vector. The profile's HasLenght and HasSize flags decide whether those two are
' present. Reading, writing and sizing all consult the same flags, so a joint must be written with
' a profile that matches the one it was read with, or the byte layout shifts. Reading and writing
' throw NotSupportedException when the profile marks the structure unsupported.
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals
    <Diagnostics.DebuggerDisplay("{ToString()}")>
    Public Class VJointPos
        Inherits FileDataBase
        Public Property Orientation As FQuat
        Public Property Position As FVector
        Public Property Lenght As Single
        Public Property Size As FVector
        ''' <summary>
        ''' Built once during ReadData and returned by ToString for the debugger display. Update
        ''' changes Position and Orientation without rebuilding it.
        ''' </summary>
        Public Property StringValue As String

        ''' <summary>
        ''' Copies the components into the existing Position and Orientation objects instead of
        ''' replacing them. Each half is skipped when either its target or its argument is Nothing.
        ''' </summary>
        Public Sub Update(ByVal translation As FVector, ByVal rotation As FQuat)
            If Position IsNot Nothing AndAlso translation IsNot Nothing Then
                Position.X = translation.X
                Position.Y = translation.Y
                Position.Z = translation.Z
            End If
            If Orientation IsNot Nothing AndAlso rotation IsNot Nothing Then
                Orientation.X = rotation.X
                Orientation.Y = rotation.Y
                Orientation.Z = rotation.Z
                Orientation.W = rotation.W
            End If
        End Sub

        Public Overrides Function ToString() As String
            Return StringValue
        End Function

        Protected Overrides Sub ReadData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            If Not profile.Mesh.VJointPos.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.VJointPos.UnsupportedProfileMessage)
            End If

            Orientation = New FQuat()
            Orientation.Read(reader, profile)
            Position = New FVector()
            Position.Read(reader, profile)
            ' StringValue gets one clause per field actually read. For example, with HasLenght
            ' true and HasSize false it ends with the Lenght clause and has no Size clause.
            StringValue = $"Orientation='{Orientation}', Position='{Position}'"

            If profile.Mesh.VJointPos.HasLenght Then
                Lenght = reader.ReadSingle()
                StringValue += $", Lenght='{Lenght}'"
            End If

            If profile.Mesh.VJointPos.HasSize Then
                Size = New FVector()
                Size.Read(reader, profile)
                StringValue += $", Size='{Size}'"
            End If

        End Sub

        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            If Not profile.Mesh.VJointPos.IsSupported Then
                Throw New NotSupportedException(profile.Mesh.VJointPos.UnsupportedProfileMessage)
            End If

            Orientation.Write(writer, profile)
            Position.Write(writer, profile)
            If profile.Mesh.VJointPos.HasLenght Then
                writer.WriteSingle(Lenght)
            End If
            If profile.Mesh.VJointPos.HasSize Then
                Size.Write(writer, profile)
            End If
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            Dim size = 0L
            size = size + Orientation.GetCalculatedLocalDataSize(profile)
            size = size + Position.GetCalculatedLocalDataSize(profile)
            If profile.Mesh.VJointPos.HasLenght Then
                size = size + 4
            End If
            If profile.Mesh.VJointPos.HasSize Then
                ' The local size shadows the Size property because Visual Basic names are
                ' case-insensitive, so Me is needed to reach the vector.
                size = size + Me.Size.GetCalculatedLocalDataSize(profile)
            End If
            Return size
        End Function

    End Class
End Namespace
