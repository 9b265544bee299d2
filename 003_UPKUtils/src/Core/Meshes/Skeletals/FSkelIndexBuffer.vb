' Reads, writes and sizes a skeletal mesh triangle index buffer whose layout is set field by field
' by the package profile's FSkelIndexBuffer settings. ReadData, WriteData and
' GetCalculatedLocalDataSize test the same conditions in the same order, so the bytes written and
' the size reported follow the layout that was read. Each of these ends by checking that ItemSize
' is 0, 2 or 4. Indices sit in a 16-bit or a 32-bit bulk array, and GetGeometryData and
' LoadGeometry move them to and from an IGeometryData as Int32 triangle indices.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Meshes
Imports UPK.Utils.PackageProfiles

Namespace Core.Meshes.Skeletals
    ''' <summary>
    ''' Backing data for <see cref="ClassTypes.Core.Meshes.SkeletalMeshTriangle"/> class objects.
    ''' </summary>
    Public Class FSkelIndexBuffer
        Inherits FileDataBase

        Public Property Indices16 As TBulkArray(Of UInt16ArrayItem)

        Public Property Indices32 As TBulkArray(Of UInt32ArrayItem)

        Public Property UnknownInt32 As Int32

        ''' <summary>
        ''' Byte width of one index. It is read from the stream only when the profile has the size
        ''' byte; otherwise ReadData sets it to 2. Its value decides which index arrays are read,
        ''' written and counted.
        ''' </summary>
        Public Property ItemSize As Byte

        Public Property Unknown4Int32 As IEnumerable(Of Int32)

        ''' <summary>
        ''' Looks at the 16-bit array first, then the 32-bit one, and gives -1 when neither was
        ''' read, so callers can tell a missing buffer from an empty one.
        ''' </summary>
        Public ReadOnly Property IndicesCount As Int32
            Get
                If Indices16 IsNot Nothing Then
                    Return Indices16.Count
                ElseIf Indices32 IsNot Nothing Then
                    Return Indices32.Count
                Else
                    Return -1
                End If
            End Get
        End Property

        ''' <summary>
        ''' Largest value the loaded index width can hold: 65535 for the 16-bit array, 4294967295
        ''' for the 32-bit array, and 0 when neither array exists.
        ''' </summary>
        Public ReadOnly Property MaxTriangleIndex As UInt32
            Get
                If Indices16 IsNot Nothing Then
                    Return UInt16.MaxValue
                ElseIf Indices32 IsNot Nothing Then
                    Return UInt32.MaxValue
                Else
                    Return 0
                End If
            End Get
        End Property

        ''' <summary>
        ''' Empties whichever arrays exist but keeps the objects, so the layout chosen at read time
        ''' still drives WriteData.
        ''' </summary>
        Public Sub ClearIndices()
            If Indices16 IsNot Nothing Then Indices16.Clear()
            If Indices32 IsNot Nothing Then Indices32.Clear()
        End Sub

        ''' <summary>
        ''' When both arrays hold items, the 32-bit values are assigned last and replace the 16-bit
        ''' ones. An empty buffer gives a GeometryData whose TriangleIndices are left unset.
        ''' </summary>
        Public Function GetGeometryData() As IGeometryData
            Dim result As New GeometryData
            If Indices16 IsNot Nothing AndAlso Indices16.Count > 0 Then
                result.TriangleIndices = Indices16.Items.Select(Function(x) CInt(x.Value)).ToArray()
            End If
            If Indices32 IsNot Nothing AndAlso Indices32.Count > 0 Then
                result.TriangleIndices = Indices32.Items.Select(Function(x) CInt(x.Value)).ToArray()
            End If

            Return result
        End Function

        ''' <summary>
        ''' Replaces only arrays that already hold items, so the new indices keep the width read
        ''' from the file; an empty or missing array is left untouched.
        ''' </summary>
        Public Sub LoadGeometry(value As IGeometryData,
                                profile As IPackageProfile)
            If Indices16 IsNot Nothing AndAlso Indices16.Count > 0 Then
                Indices16.ReplaceItems(value.TriangleIndices.Select(Function(x) New UInt16ArrayItem(x)), profile)
            End If
            If Indices32 IsNot Nothing AndAlso Indices32.Count > 0 Then
                Indices32.ReplaceItems(value.TriangleIndices.Select(Function(x) New UInt32ArrayItem(x)), profile)
            End If
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader,
                                         profile As IPackageProfile)
            If Not profile.Mesh.FSkelIndexBuffer.IsSupported Then Throw New NotSupportedException(profile.Mesh.FSkelIndexBuffer.UnsupportedProfileMessage)
            ' The profile flags are tested in stream order, because reading a field out of order
            ' would shift every later field.
            If profile.Mesh.FSkelIndexBuffer.HasUnknownInt32 Then UnknownInt32 = reader.ReadInt32(IODataType.Any)
            If profile.Mesh.FSkelIndexBuffer.HasItemSizeByte Then
                ItemSize = reader.ReadByte
            Else
                'Little hack here for ItemSize without adding flags everywhere
                'We know indices16 = 2 bytes and indices32 = 4 bytes
                'So we implicitly define these values here
                ItemSize = 2
            End If

            ' With no size byte, ItemSize is 2 at this point, so in that case the 16-bit array is
            ' always read.
            If ItemSize = 2 OrElse profile.Mesh.FSkelIndexBuffer.HasIndices16 Then
                Indices16 = New TBulkArray(Of UInt16ArrayItem)()
                Indices16.Read(reader, profile)
            End If
            ' ForceEnableIndices32 reads the 32-bit array even when ItemSize is not 4, and this
            ' read comes after any 16-bit array.
            If GetHasIndices32(profile) Then
                Indices32 = New TBulkArray(Of UInt32ArrayItem)()
                Indices32.Read(reader, profile)
            End If

            ''This thing is used when ItemSize = 0 and no Indices16/Indices32 is present
            ''This haven't been found yet anywhere else in any vanilla game files, probably some very old content from PC releases
            If ItemSize = 0 AndAlso profile.Mesh.FSkelIndexBuffer.Has4UnknownInt32IfItemSizeEqualsZero Then
                ' Each of the four reads appends one Int32, giving a four-element array in stream
                ' order that WriteData writes back unchanged.
                Unknown4Int32 = {}
                For i As Int32 = 0 To 3
                    Unknown4Int32 = Unknown4Int32.Append(reader.ReadInt32(IODataType.Any)).ToArray()
                Next
            End If

            ' Runs after every field is read, so a bad ItemSize is reported only after the stream
            ' has moved past this buffer.
            ValidateItemSize()
        End Sub

        Private Function GetHasIndices32(profile As IPackageProfile) As Boolean
            If profile.Mesh.FSkelIndexBuffer.ForceEnableIndices32 Then
                Return True
            Else
                Return ItemSize = 4
            End If
        End Function

        Protected Overrides Sub WriteData(writer As IUBinaryWriter,
                                          profile As IPackageProfile)
            If Not profile.Mesh.FSkelIndexBuffer.IsSupported Then Throw New NotSupportedException(profile.Mesh.FSkelIndexBuffer.UnsupportedProfileMessage)
            If profile.Mesh.FSkelIndexBuffer.HasUnknownInt32 Then writer.WriteInt32(UnknownInt32)
            If profile.Mesh.FSkelIndexBuffer.HasItemSizeByte Then writer.WriteByte(ItemSize)
            ' Must test the same condition as ReadData so the written layout matches the layout
            ' that was read.
            If ItemSize = 2 OrElse profile.Mesh.FSkelIndexBuffer.HasIndices16 Then
                Indices16.Write(writer, profile)
            End If
            If GetHasIndices32(profile) Then
                Indices32.Write(writer, profile)
            End If

            If ItemSize = 0 AndAlso profile.Mesh.FSkelIndexBuffer.Has4UnknownInt32IfItemSizeEqualsZero Then
                Unknown4Int32.ToList.ForEach(Sub(x) writer.WriteInt32(x))
            End If

            ValidateItemSize()
        End Sub

        ''' <summary>
        ''' Adds 4 for the leading Int32, 1 for the size byte, the array sizes, and 16 for the four
        ''' trailing Int32 values, in step with WriteData. For example, with the leading Int32, the
        ''' size byte, ItemSize 0 and no forced 32-bit array, the result is 4 + 1 + 16 = 21.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Dim result As Long = 0
            If profile.Mesh.FSkelIndexBuffer.HasUnknownInt32 Then result += 4
            If profile.Mesh.FSkelIndexBuffer.HasItemSizeByte Then result += 1
            If ItemSize = 2 OrElse profile.Mesh.FSkelIndexBuffer.HasIndices16 Then
                result += Indices16.GetCalculatedLocalDataSize(profile)
            End If
            If GetHasIndices32(profile) Then
                result += Indices32.GetCalculatedLocalDataSize(profile)
            End If

            ValidateItemSize()
            If ItemSize = 0 AndAlso profile.Mesh.FSkelIndexBuffer.Has4UnknownInt32IfItemSizeEqualsZero Then
                result += 16
            End If

            Return result
        End Function

        ''' <summary>
        ''' Accepts only 0, 2 and 4. Any other width throws InvalidOperationException from read,
        ''' write or sizing.
        ''' </summary>
        Private Sub ValidateItemSize()
            If ItemSize <> 0 AndAlso
               ItemSize <> 2 AndAlso
               ItemSize <> 4 Then
                Throw New InvalidOperationException($"FSkelIndexBuffer: Invalid ItemSize {ItemSize}")
            End If
        End Sub

    End Class
End Namespace
