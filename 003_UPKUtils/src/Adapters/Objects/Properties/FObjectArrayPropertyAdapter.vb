' Treats an array property as opaque bytes. The 4-byte element count is consumed before Read is
' called, and the rest of the payload is kept as raw bytes. ResizeBytes lets callers change the
' payload length while keeping the count and the tag's data size in step. Writing emits the count
' followed by the bytes.
Imports System
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectArrayPropertyAdapter
        Inherits FObjectPropertyAdapterBase

        Protected _count As Int32
        Private _value() As Byte

        Public Sub New(ByVal package As IPackageAdapter, ByVal tag As IFObjectPropertyTagAdapter, count As Int32)
            MyBase.New(package, tag)

            _count = count
        End Sub

        Public Overrides Sub Read(reader As IUBinaryReader, profile As IPackageProfile)
            ' The count already sits just before the current position, so the recorded start steps
            ' back 4 bytes to include it.
            Dim startOffset = reader.Position - 4I
            ReadData(reader, profile)
            EndRead(startOffset, reader.Position, profile)
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, ByVal profile As IPackageProfile)
            ' The tag size includes the count. For example, a PropertyDataSize of 20 leaves 16
            ' payload bytes.
            _value = reader.ReadBytes(_tag.PropertyDataSize - 4I)
        End Sub

        ''' <summary>
        ''' Returns the signed change in length. Growth pads with the last byte, or with 0 when the
        ''' array is empty, so growing [5,7] to 4 gives [5,7,7,7] and returns 2. The new length is
        ''' also stored as the count, and the tag size becomes count plus 4.
        ''' </summary>
        Public Function ResizeBytes(ByVal count As Int32) As Int32
            Dim delta = count - _value.Length
            If count > _value.Length Then
                Dim fillValue As Byte = 0
                If _value.Any Then
                    fillValue = _value.Last
                End If

                For i = 0 To delta - 1
                    _value = _value.Append(fillValue).ToArray
                Next
            ElseIf count < _value.Length Then
                _value = _value.Take(count).ToArray
            End If
            _count = count
            _tag.UpdatePropertyDataSize(count + 4I)
            Return delta
        End Function

        Public Overrides ReadOnly Property IsSupported As Boolean
            Get
                Return False
            End Get
        End Property

        Public ReadOnly Property Count As Int32
            Get
                Return _count
            End Get
        End Property

        Public ReadOnly Property ValueAsBytes As Byte()
            Get
                Return _value
            End Get
        End Property

        Public Overrides Function ToString() As String
            Return String.Format("{0} {1} (not implemented)", Me.GetType().Name, _tag)
        End Function

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            writer.WriteInt32(_count)
            writer.WriteBytes(_value)
        End Sub
    End Class
End Namespace
