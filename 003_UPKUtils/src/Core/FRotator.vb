Imports System.Math
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Core
''' <summary>
''' Stores each angle as an Int32 in which 65536 units make a full turn. Degrees exist only through
''' the property accessors, and the raw values are what gets read and written.
''' </summary>
Public Class FRotator
    Inherits FileDataBase

    Private _pitchInt32 As Int32
    Private _yawInt32 As Int32
    Private _rollInt32 As Int32

    Public Property Pitch As Double
        Get
            ' For example, a raw value of 16384 reads as 90 degrees.
            Return ToDegrees(_pitchInt32)
        End Get
        Set(value As Double)
            ' Degrees are converted to units with rounding, so fractions are lost. Setting 1 gives
            ' 182.04, which rounds to 182 and reads back as about 0.99975.
            _pitchInt32 = ToInt32(value)
            StringValue = $"Pitch:{Pitch}°, Yaw:{Yaw}°, Roll:{Roll}°"
        End Set
    End Property

    Public Property Yaw As Double
        Get
            Return ToDegrees(_yawInt32)
        End Get
        Set(value As Double)
            _yawInt32 = ToInt32(value)
            StringValue = $"Pitch:{Pitch}°, Yaw:{Yaw}°, Roll:{Roll}°"
        End Set
    End Property

    Public Property Roll As Double
        Get
            Return ToDegrees(_rollInt32)
        End Get
        Set(value As Double)
            _rollInt32 = ToInt32(value)
            StringValue = $"Pitch:{Pitch}°, Yaw:{Yaw}°, Roll:{Roll}°"
        End Set
    End Property

    Public Property StringValue As String

    ''' <summary>
    ''' Each setter rebuilds StringValue, so the text is complete only after the third assignment.
    ''' </summary>
    Public Sub Update(pitch As Double, yaw As Double, roll As Double)
        Me.Pitch = pitch
        Me.Yaw = yaw
        Me.Roll = roll
    End Sub

    ''' <summary>
    ''' Raw units are stored without conversion, so reading and writing reproduces the original
    ''' bits.
    ''' </summary>
    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
        _pitchInt32 = reader.ReadInt32(IODataType.Any)
        _yawInt32 = reader.ReadInt32(IODataType.Any)
        _rollInt32 = reader.ReadInt32(IODataType.Any)
        StringValue = $"Pitch:{Pitch}°, Yaw:{Yaw}°, Roll:{Roll}°"
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
        writer.WriteInt32(_pitchInt32)
        writer.WriteInt32(_yawInt32)
        writer.WriteInt32(_rollInt32)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
        Return 12
    End Function

    Public Overrides Function ToString() As String
        Return StringValue
    End Function

    Private Function ToDegrees(value As Int32) As Double
        Return (value / 65536.0) * 360.0
    End Function

    Private Function ToInt32(value As Double) As Int32
        ' CInt rounds half to even and throws OverflowException outside the Int32 range. That
        ' range corresponds to about ±11,796,480 degrees.
        Return CInt((value * 65536.0) / 360.0)
    End Function
End Class
End Namespace
