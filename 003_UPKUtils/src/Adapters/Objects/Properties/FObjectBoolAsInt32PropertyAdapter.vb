' Reads a boolean stored as a 32-bit integer. The raw value is kept for writing alongside a
' derived flag, and only positive values count as true.
Imports System
Imports UPK.Utils.Adapters.Objects.Properties.Tags
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectBoolAsInt32PropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of Int32)

        ''' <summary>
        ''' Derived from the stored integer whenever that integer is read or updated.
        ''' </summary>
        Private _boolValue As Boolean

        Public Sub New(ByVal package As IPackageAdapter, ByVal tag As IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
        End Sub

        ''' <summary>
        ''' Example: -1 is stored as it is but reports false, because the test is greater than zero.
        ''' </summary>
        Public Sub UpdateValue(ByVal value As Int32)
            _value = value
            _boolValue = value > 0
        End Sub

        Public ReadOnly Property BoolValue As Boolean
            Get
                Return _boolValue
            End Get
        End Property

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _value = reader.ReadInt32(IODataType.Any)
            _boolValue = Value > 0
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteInt32(_value)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' Adds the four value bytes to the base size.
            Return MyBase.GetCalculatedLocalDataSize(profile) + 4I
        End Function
    End Class
End Namespace
