' Defines the four-byte package signature and the exception raised when it does not match. Reading
' validates the value against the little-endian and big-endian constants and sets Endianness from
' whichever one matched. Any other value throws InvalidPackageSignatureException. The value is
' written back unchanged, and its text form is eight uppercase hex digits.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Packages
Public Class InvalidPackageSignatureException
    Inherits Exception

    Public Sub New(message As String)
        MyBase.New(message)
    End Sub

End Class

Public Class Signature
    Inherits FileDataBase

    Private _value As UInt32
    Private _Endianness As Endianness

    Public ReadOnly Property Value As UInt32
        Get
            Return _value
        End Get
    End Property
    Public Property Endianness As Endianness
        Get
            Return _Endianness
        End Get
        Set(newValue As Endianness)
            _Endianness = newValue
        End Set
    End Property

    Public Overrides Function ToString() As String
        Return ToHexText(_value)
    End Function

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        _value = reader.ReadUInt32(IODataType.PackageSignature)
        Validate(_value)
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        writer.WriteUInt32(_value)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        Return 4
    End Function

    ''' <summary>
    ''' Builds a signature for compressed chunks that always carries the little-endian constant but
    ''' takes its byte order from the caller, without going through Validate.
    ''' </summary>
    Public Shared Function CreateCompressedChunkSignature(byteOrder As Endianness) As Signature
        Return New Signature() With {
            ._value = UConstants.LittleEndianPackageSignature,
            ._Endianness = byteOrder
        }
    End Function

    ''' <summary>
    ''' The matched constant decides the byte order, so the caller can rely on Endianness only after
    ''' a successful read.
    ''' </summary>
    Private Sub Validate(signatureValue As UInt32)
        If signatureValue = UConstants.LittleEndianPackageSignature Then
            Endianness = Endianness.LittleEndian
        ElseIf signatureValue = UConstants.BigEndianPackageSignature Then
            Endianness = Endianness.BigEndian
        Else
            Throw New InvalidPackageSignatureException($"Invalid package signature '{ToHexText(signatureValue)}'. Expected '{ToHexText(UConstants.LittleEndianPackageSignature)}'")
        End If
    End Sub

    Private Function ToHexText(number As UInt32) As String
        ' Pads to eight digits and uppercases them, so 0x1A2B becomes 00001A2B.
        Return String.Format("{0:x8}", number).ToUpper()
    End Function

End Class
End Namespace
