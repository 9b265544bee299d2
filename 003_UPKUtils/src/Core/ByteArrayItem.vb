' Wraps one byte as a FileDataBase item that reads and writes exactly that byte whatever the
' profile, so its size is always 1.
Imports System.Diagnostics
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core
<DebuggerDisplay("{Value}")>
Public Class ByteArrayItem
    Inherits FileDataBase

#Region " Fields "
    Private _value As Byte
#End Region

#Region " Properties "
    Public ReadOnly Property Value As Byte
        Get
            Return _value
        End Get
    End Property
#End Region

    ''' <summary>
    ''' Value stays 0 until ReadData runs.
    ''' </summary>
    Public Sub New()

    End Sub

    ''' <summary>
    ''' CByte raises OverflowException for values outside 0 to 255.
    ''' </summary>
    Public Sub New(value As Integer)
        _value = CByte(value)
    End Sub

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        _value = reader.ReadByte
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        writer.WriteByte(_value)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Return 1
    End Function
End Class
End Namespace
