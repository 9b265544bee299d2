' Reads and writes a plain byte property: one byte is read and the same single byte is written
' back, and UpdateByteValue replaces it in place.
Imports System
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectBytePropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of Byte)

        Public Sub New(ByVal package As IPackageAdapter, ByVal tag As IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        ''' <summary>
        ''' Replaces the stored byte; nothing else is updated.
        ''' </summary>
        Public Sub UpdateByteValue(ByVal value As Byte)
            _value = value
        End Sub

        Protected Overrides Sub ReadData(reader As IUBinaryReader, ByVal profile As IPackageProfile)
            _value = reader.ReadByte
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            writer.WriteByte(_value)
        End Sub
    End Class
End Namespace
