Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace BinaryExports
    ''' <summary>
    ''' Remembers where in a stream an offset value is stored and whether that value is 4 or 8 bytes
    ''' wide, so the value can later be read back or patched in place. GetShiftedRecord rebases the
    ''' position for use against a sub-range. The record itself serializes as an 8-byte position
    ''' followed by a 1-byte width flag, and the size calculation, ReadData and WriteData all follow
    ''' that layout.
    ''' </summary>
    Public Class LocalOffsetRecord
        Inherits FileDataBase
        Implements ILocalOffsetRecord

        Private _position As Long
        Private _is64Bits As Boolean

        Public Sub New()

        End Sub

        Public Sub New(position As Long, is64Bits As Boolean)

            _position = position
            _is64Bits = is64Bits

        End Sub

        ''' <summary>
        ''' Seeks to the absolute position from the stream start, so the reader's current position
        ''' changes and is not restored; a 32-bit value is widened to Long.
        ''' </summary>
        Public Function ReadOffset(reader As IUBinaryReader) As Long Implements ILocalOffsetRecord.ReadOffset

            Dim offset = 0L

            reader.Seek(_position, System.IO.SeekOrigin.Begin)

            If _is64Bits Then

                offset = reader.ReadInt64(IODataType.Any)

            Else

                offset = reader.ReadInt32(IODataType.Any)

            End If

            Return offset

        End Function

        ''' <summary>
        ''' Moves the writer to the stored position before writing, overwriting the 4 or 8 bytes
        ''' already there; afterwards the writer sits just past the written value.
        ''' </summary>
        Public Sub WriteOffset(writer As IUBinaryWriter, value As Long) Implements ILocalOffsetRecord.WriteOffset

            writer.Seek(_position, System.IO.SeekOrigin.Begin)

            If _is64Bits Then

                writer.WriteInt64(value)

            Else

                writer.WriteInt32(value)

            End If

        End Sub

        ''' <summary>
        ''' Rebases the position onto a range starting at startPos and keeps the width flag; e.g. a
        ''' record at 1000 shifted by 800 yields one at 200.
        ''' </summary>
        Public Function GetShiftedRecord(startPos As Long) As ILocalOffsetRecord Implements ILocalOffsetRecord.GetShiftedRecord
            Return New LocalOffsetRecord(_position - startPos, _is64Bits)
        End Function

        Public Overrides Function ToString() As String
            Return $"LocalOffsetRecord: {_position}"
        End Function

        ''' <summary>
        ''' 9 is the 8-byte position plus the 1-byte width flag that WriteData emits.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long

            Return 9

        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

            _position = reader.ReadInt64(IODataType.Any)

            ' Any nonzero flag byte counts as 64-bit, while WriteData only ever emits 1 or 0.
            _is64Bits = reader.ReadByte() > 0

        End Sub


        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            writer.WriteInt64(_position)

            If _is64Bits Then

                writer.WriteByte(1)

            Else

                writer.WriteByte(0)

            End If

        End Sub
    End Class
End Namespace
