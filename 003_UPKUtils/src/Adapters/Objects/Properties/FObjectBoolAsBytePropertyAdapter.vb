' Reads a boolean stored as one byte. The raw byte is kept for writing and a derived flag for
' reading, and any nonzero byte counts as true.
Imports System
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectBoolAsBytePropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of Byte)

        Private _boolValue As Boolean

        Public Sub New(ByVal package As IPackageAdapter, ByVal tag As IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        ''' <summary>
        ''' Keeps the flag in step with the byte. For example, 2 is stored as 2 and reports true, so
        ''' the written byte is the one given rather than being normalized to 1.
        ''' </summary>
        Public Sub UpdateValue(ByVal value As Byte)
            _value = value
            _boolValue = _value > 0
        End Sub

        Public ReadOnly Property BoolValue As Boolean
            Get
                Return _boolValue
            End Get
        End Property

        Protected Overrides Sub ReadData(reader As IUBinaryReader, ByVal profile As IPackageProfile)
            _value = reader.ReadByte
            _boolValue = _value > 0
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            writer.WriteByte(_value)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            ' Adds the one value byte to the base size.
            Return MyBase.GetCalculatedLocalDataSize(profile) + 1I
        End Function
    End Class
End Namespace
