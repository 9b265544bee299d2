' Shared integer helpers for rounding a value up to an alignment or multiple, and for unpacking
' three bit fields of a 32-bit value into an FVector, optionally as two's-complement signed
' fields. Fields are packed from the lowest bit upward: X, then Y, then Z.
Imports UPK.Utils.Core

Public Class Integers

#Region "Methods"

    ''' <summary>
    ''' The mask trick needs alignment to be a power of two, e.g. Align(13, 8) = (13 + 7) And Not 7
    ''' = 16.
    ''' </summary>
    Public Shared Function Align(value As Integer, alignment As Integer) As Integer
        Return ((value) + alignment - 1) And Not (alignment - 1)
    End Function

    ''' <summary>
    ''' Works for any nonzero multiple, e.g. RoundMultipleUp(13, 6) = Ceiling(2.17) × 6 = 18.
    ''' </summary>
    Public Shared Function RoundMultipleUp(value As Integer, multiple As Integer) As Integer
        Return CInt(Math.Ceiling(value / multiple) * multiple)
    End Function

    Public Shared Function UnpackUnsignedVector(value As UInteger, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer) As FVector
        Return UnpackVector(value, xBitCount, yBitCount, zBitCount, False)
    End Function

    Public Shared Function UnpackSignedVector(value As UInteger, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer) As FVector
        Return UnpackVector(value, xBitCount, yBitCount, zBitCount, True)
    End Function

    Private Shared Function UnpackVector(value As UInteger, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer, isSigned As Boolean) As FVector
        Dim result As New FVector()
        Dim xMask As UInteger = GetBitMask(xBitCount)
        Dim yMask As UInteger = GetBitMask(yBitCount)
        Dim zMask As UInteger = GetBitMask(zBitCount)
        Dim xVal As UInteger = (value And xMask)
        ' Y is shifted past X's bits and Z past both, so with 10/10/10 bits Z comes from bits 20
        ' to 29.
        Dim yVal As UInteger = ((value >> xBitCount) And yMask)
        Dim zVal As UInteger = ((value >> (xBitCount + yBitCount)) And zMask)
        If isSigned Then
            result.X = GetSignedValue(xVal, xBitCount - 1)
            result.Y = GetSignedValue(yVal, yBitCount - 1)
            result.Z = GetSignedValue(zVal, zBitCount - 1)
        Else
            result.X = xVal
            result.Y = yVal
            result.Z = zVal
        End If
        Return result
    End Function

    Private Shared Function GetBitMask(bitCount As Integer) As UInteger
        Return CUInt(Math.Pow(2, bitCount) - 1)
    End Function

    Private Shared Function GetSignedValue(value As UInteger, bitCount As Integer) As Single
        ' The field's top bit is the sign; when it is set, 2^bitCount is subtracted from the low
        ' bits, e.g. a 10-bit field of 1023 gives low bits 511 and 511 - 512 = -1.
        Dim sign As UInteger = (value >> bitCount)
        Dim mask As UInteger = GetBitMask(bitCount)
        Dim result As Single
        Dim unsignedVal As UInteger = value And mask
        If sign = 0 Then
            result = unsignedVal
        Else
            result = unsignedVal - CInt(Math.Pow(2, bitCount))
        End If
        Return result
    End Function

#End Region
End Class
