Imports System.Numerics
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace Core
''' <summary>
''' The debugger shows the cached text, which stays Nothing for an instance built with the empty
''' constructor until Update or ReadData runs.
''' </summary>
<System.Diagnostics.DebuggerDisplay("{StringValue}")>
Public Class FQuat
    Inherits FileDataBase

    Public Property X As Single
    Public Property Y As Single
    Public Property Z As Single
    Public Property W As Single

    Public Property StringValue As String

    Public Sub New()

    End Sub

    Public Sub New(x As Single, y As Single, z As Single, w As Single)
        Update(x, y, z, w)
    End Sub

    Public Sub Update(x As Single, y As Single, z As Single, w As Single)
        Me.X = x
        Me.Y = y
        Me.Z = z
        Me.W = w
        ' Components are formatted through GT, while FIntPoint-style direct property assignment
        ' does not refresh this text.
        StringValue = $"X:{GT(x)}, Y:{GT(y)}, Z:{GT(z)}, W:{GT(w)}"
    End Sub

    ''' <summary>
    ''' Negates all four components into a new instance and leaves this one unchanged.
    ''' </summary>
    Public Function Reverse() As FQuat
        Return New FQuat(-X, -Y, -Z, -W)
    End Function

    ''' <summary>
    ''' Compares component by component with Numerics.AreEqual at the given number of decimals. It
    ''' returns False for Nothing or at the first mismatch.
    ''' </summary>
    Public Overloads Function Equals(other As FQuat, decimals As Int32) As Boolean
        If (other Is Nothing) Then Return False
        If (Not Numerics.AreEqual(X, other.X, decimals)) Then Return False
        If (Not Numerics.AreEqual(Y, other.Y, decimals)) Then Return False
        If (Not Numerics.AreEqual(Z, other.Z, decimals)) Then Return False
        If (Not Numerics.AreEqual(W, other.W, decimals)) Then Return False
        Return True
    End Function

    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As PackageProfiles.IPackageProfile)
        X = reader.ReadSingle()
        Y = reader.ReadSingle()
        Z = reader.ReadSingle()
        W = reader.ReadSingle()
        StringValue = $"X:{GT(X)}, Y:{GT(Y)}, Z:{GT(Z)}, W:{GT(W)}"
    End Sub

    Private Function GT(value As Single) As String
        Return Numerics.GetString(value, 4)
    End Function

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As PackageProfiles.IPackageProfile)
        writer.WriteSingle(X)
        writer.WriteSingle(Y)
        writer.WriteSingle(Z)
        writer.WriteSingle(W)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As PackageProfiles.IPackageProfile) As Long
        Return 16
    End Function

    Public Overrides Function ToString() As String
        Return StringValue
    End Function

    ''' <summary>
    ''' Converts to Euler angles in degrees. When test is beyond SingularityThreshold, pitch is
    ''' pinned to ±90 and yaw is derived from roll and Atan2(X, W). Example: X=0, Y=0, Z=0.7071,
    ''' W=0.7071 gives test=0, xCalc=1, yCalc=0, so roll=90 and yaw=0.
    ''' </summary>
    Public Function ToRollPitchYaw() As Vector3
        Dim pitch = 0.0
        Dim roll = 0.0
        Dim yaw = 0.0

        Dim test As Single = (Z * X) - (W * Y)
        Dim xCalc As Single = 2.0F * ((W * Z) + (X * Y))
        Dim yCalc As Single = 1.0F - (2.0F * ((Y * Y) + (Z * Z)))

        If test < -UConstants.SingularityThreshold Then
            pitch = -90.0
            roll = Math.Atan2(xCalc, yCalc) * UConstants.RadToDegree
            yaw = (-1.0 * roll) - (2.0 * Math.Atan2(X, W) * UConstants.RadToDegree)
            yaw = NormalizeAxis(yaw)
        ElseIf test > UConstants.SingularityThreshold Then
            pitch = 90.0
            roll = Math.Atan2(xCalc, yCalc) * UConstants.RadToDegree
            yaw = roll - (2.0 * Math.Atan2(X, W) * UConstants.RadToDegree)
            yaw = NormalizeAxis(yaw)
        Else
            pitch = Math.Asin(2.0F * test) * UConstants.RadToDegree
            roll = Math.Atan2(xCalc, yCalc) * UConstants.RadToDegree
            yaw = Math.Atan2(-2.0F * ((W * X) + (Y * Z)), (1.0F - (2.0F * ((X * X) + (Y * Y))))) * UConstants.RadToDegree
        End If

        ' The Vector3 holds yaw, the negated pitch and the negated roll. The earlier example
        ' returns (0, 0, -90). Vector3 stores singles, so the double results are narrowed here.
        Return New Vector3(yaw, -1.0 * pitch, -1.0 * roll)
    End Function

    ''' <summary>
    ''' Wraps an angle into (-180, 180]. VB Mod keeps the sign of the dividend, so 450 becomes 90,
    ''' 270 becomes -90, and -190 stays -190 before +360 makes it 170.
    ''' </summary>
    Private Shared Function NormalizeAxis(ByVal angle As Double) As Double
        Dim result As Double = angle Mod 360.0

        If (result > 180.0) Then
            result = result - 360.0
        ElseIf (result <= -180.0) Then
            result = result + 360.0
        End If

        Return result
    End Function
End Class
End Namespace
