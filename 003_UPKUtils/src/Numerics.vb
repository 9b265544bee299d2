' Provides integer alignment helpers, float rounding and formatting helpers, and packing of three
' or four vector components into one UInt32 and back. All pack and unpack methods share PackVector
' and UnpackVector, which place X in the lowest bits, then Y, then Z, then W when W has bits, each
' masked to its bit count. Signed components are stored as two's complement within their field by
' GetUnsignedValue and read back by GetSignedValue. Unsigned components are rounded to whole
' numbers. Unpacking needs the same bit counts and signedness that were used for packing.
Imports UPK.Utils.Core

Public Class Numerics

  ''' <summary>
  ''' Rounds up to the next multiple of alignment by adding alignment - 1 and clearing the low bits,
  ''' which only works when alignment is a power of two. Example: Align(13, 8) = 20 And Not 7 = 16.
  ''' </summary>
  Public Shared Function Align(value As Integer, alignment As Integer) As Integer
    Return (value + alignment - 1) And Not (alignment - 1)
  End Function

  Public Shared Function RoundMultipleUp(value As Integer, multiple As Integer) As Integer
    ' Works for any positive multiple: RoundMultipleUp(13, 6) = Ceiling(2.17) * 6 = 18.
    Return Math.Ceiling(value / multiple) * multiple
  End Function

  Public Shared Function PackUnsignedVector3(value As FVector, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer) As UInt32
    ' W is given no bits, so the 1 passed for it is never packed.
    Return PackVector(value.X, value.Y, value.Z, 1, xBitCount, yBitCount, zBitCount, 0, False)
  End Function

  Public Shared Function PackUnsignedVector4(value As FVector, wValue As Single, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer, wBitCount As Integer) As UInt32
    Return PackVector(value.X, value.Y, value.Z, wValue, xBitCount, yBitCount, zBitCount, wBitCount, False)
  End Function

  Public Shared Function PackSignedVector3(value As FVector, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer) As UInt32
    Return PackVector(value.X, value.Y, value.Z, 1, xBitCount, yBitCount, zBitCount, 0, True)
  End Function

  Public Shared Function UnpackUnsignedVector3(value As UInt32, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer) As FVector
    Return UnpackVector(value, xBitCount, yBitCount, zBitCount, 0, False).ToVector
  End Function

  Public Shared Function UnpackUnsignedVector4(value As UInt32, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer, wBitCount As Integer) As FVector4
    Return UnpackVector(value, xBitCount, yBitCount, zBitCount, wBitCount, False)
  End Function

  Public Shared Function UnpackSignedVector3(value As UInt32, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer) As FVector
    Return UnpackVector(value, xBitCount, yBitCount, zBitCount, 0, True).ToVector
  End Function

  Private Shared Function PackVector(xValue As Single, yValue As Single, zValue As Single, wValue As Single, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer, wBitCount As Integer, isSigned As Boolean) As UInt32
    Dim lPackedVector As UInt32

    Dim lXBitMask = GetBitMask(xBitCount)
    Dim lYBitMask = GetBitMask(yBitCount)
    Dim lZBitMask = GetBitMask(zBitCount)
    Dim lPackedX As UInt32 = ConvertToUInt32(xValue, xBitCount, isSigned)
    Dim lPackedY As UInt32 = ConvertToUInt32(yValue, yBitCount, isSigned)
    Dim lPackedZ As UInt32 = ConvertToUInt32(zValue, zBitCount, isSigned)

    lPackedX = lPackedX And lXBitMask
    lPackedY = (lPackedY And lYBitMask) << xBitCount
    ' Shift binds looser than +, so Z is shifted by xBitCount + yBitCount. Example with 11, 11 and
    ' 10 bits: X takes bits 0-10, Y takes bits 11-21 and Z takes bits 22-31.
    lPackedZ = (lPackedZ And lZBitMask) << xBitCount + yBitCount

    If wBitCount > 0 Then
      Dim lWBitMask = GetBitMask(wBitCount)
      Dim lPackedW As UInt32 = ConvertToUInt32(wValue, wBitCount, isSigned)
      lPackedW = (lPackedW And lWBitMask) << xBitCount + yBitCount + zBitCount
      lPackedVector = lPackedX Or lPackedY Or lPackedZ Or lPackedW
    Else
      lPackedVector = lPackedX Or lPackedY Or lPackedZ
    End If
    Return lPackedVector
  End Function

  Private Shared Function ConvertToUInt32(value As Single, bitCount As Integer, isSigned As Boolean) As UInt32
    If isSigned Then
      ' One bit of the field holds the sign, so the magnitude part gets bitCount - 1 bits.
      Return GetUnsignedValue(value, bitCount - 1)
    Else
      ' Unsigned components are rounded to the nearest integer, and Math.Round sends halves to the
      ' even neighbour.
      Return CUInt(Math.Round(value))
    End If
  End Function

  Public Shared Function AreEqual(value1 As Single, value2 As Single, decimals As Integer) As Boolean
    ' Values count as equal when they match after rounding to the given number of decimals, so
    ' 1.004 and 1.0049 agree at 2 decimals, but 1.004 and 1.006 do not.
    Return Math.Round(value1, decimals) = Math.Round(value2, decimals)
  End Function

  Public Shared Function GetString(value As Single, decimals As Integer) As String
    ' Replacing commas makes the decimal separator a period, whatever culture ToString formats
    ' with.
    Return Math.Round(value, decimals).ToString.Replace(",", ".")
  End Function

  Public Shared Function GetString(value As Double, decimals As Integer) As String
    Return Math.Round(value, decimals).ToString.Replace(",", ".")
  End Function

  Private Shared Function UnpackVector(value As UInt32, xBitCount As Integer, yBitCount As Integer, zBitCount As Integer, wBitCount As Integer, isSigned As Boolean) As FVector4
    Dim lVector As New FVector4

    Dim lXBitMask As UInt32 = GetBitMask(xBitCount)
    Dim lYBitMask As UInt32 = GetBitMask(yBitCount)
    Dim lZBitMask As UInt32 = GetBitMask(zBitCount)
    Dim lPackedX As UInt32 = value And lXBitMask
    ' Shift binds tighter than And, so the value is shifted first and masked afterwards.
    Dim lPackedY As UInt32 = value >> xBitCount And lYBitMask
    Dim lPackedZ As UInt32 = value >> xBitCount + yBitCount And lZBitMask

    lVector.X = ConvertToSingle(lPackedX, xBitCount, isSigned)
    lVector.Y = ConvertToSingle(lPackedY, yBitCount, isSigned)
    lVector.Z = ConvertToSingle(lPackedZ, zBitCount, isSigned)

    If wBitCount > 0 Then
      Dim lWBitMask As UInt32 = GetBitMask(wBitCount)
      Dim lPackedW As UInt32 = value >> xBitCount + yBitCount + zBitCount And lWBitMask
      lVector.W = ConvertToSingle(lPackedW, wBitCount, isSigned)
    Else
      ' With no W bits, W is set to 1, matching the 1 that the three-component packers pass in.
      lVector.W = 1
    End If

    Return lVector
  End Function

  Private Shared Function ConvertToSingle(value As UInt32, bitCount As Integer, isSigned As Boolean) As Single
    If isSigned Then
      Return GetSignedValue(value, bitCount - 1)
    Else
      Return value
    End If
  End Function

  Public Shared Function GetBitMask(bitCount As Integer) As UInt32
    ' Example: GetBitMask(10) = 1024 - 1 = 1023, which has the ten low bits set.
    Return (1 << bitCount) - 1
  End Function

  Private Shared Function GetSignBit(bitCount As Integer) As Integer
    Return (1 << bitCount)
  End Function

  Private Shared Function GetUnsignedValue(value As Single, bitCount As Integer) As UInt32
    If value >= 0 Then
      Return value
    Else
      Dim lSignBit = GetSignBit(bitCount)
      ' A negative value wraps to 2^(bitCount+1) + value, its two's complement over the whole
      ' field. In a 10-bit field, -3 gives 1024 - 3 = 1021.
      Return 2 * lSignBit + value
    End If
  End Function

  Private Shared Function GetSignedValue(value As UInt32, bitCount As Integer) As Single
    ' The bit above the magnitude bits is the sign. In a 10-bit field, 1021 has sign 1 and
    ' magnitude 509, so the result is 509 - 512 = -3.
    Dim lSign = (value >> bitCount)
    Dim lValue = value And GetBitMask(bitCount)
    If lSign = 0 Then
      Return lValue
    Else
      Dim lSignBit = GetSignBit(bitCount)
      Return lValue - lSignBit
    End If
  End Function
End Class
