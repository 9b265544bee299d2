Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX.Properties

''' <summary>
''' Double array property.
''' </summary>
<DebuggerDisplay("{ToString()}")>
Public Class DoubleArrayProperty
    Inherits ArrayPropertyBase(Of Double)

    ''' <summary>
    ''' Leaves the empty array so that Read can fill it from a file; the type code passed up is the
    ''' byte Write emits first.
    ''' </summary>
    Public Sub New()
        MyBase.New(FBXConstants.Properties.DoubleArrayCode)
    End Sub

    ''' <summary>
    ''' The base constructor copies the sequence with ToArray, so later changes to the source do not
    ''' reach this property.
    ''' </summary>
    Public Sub New(ByVal value As IEnumerable(Of Double))
        MyBase.New(FBXConstants.Properties.DoubleArrayCode, value)
    End Sub

    ''' <summary>
    ''' This must stay 8 to match the double read and written for each item.
    ''' </summary>
    Protected Overrides ReadOnly Property ItemSize As UInt32
        Get
            Return 8
        End Get
    End Property

    Protected Overrides Function ReadItem(reader As IUBinaryReader) As Double
        ' Used directly on the stream for encoding 0, and on the decompressed buffer for encoding
        ' 1.
        Return reader.ReadDouble()
    End Function

    Protected Overrides Sub WriteItem(writer As IUBinaryWriter, value As Double)
        writer.WriteDouble(value)
    End Sub

    ''' <summary>
    ''' The 16 values in row order: items 12, 13 and 14 are the translation (M41, M42, M43).
    ''' </summary>
    Public Function ToMatrix4x4() As System.Numerics.Matrix4x4
        ' Each double is narrowed to Single, so precision is lost. Items past the sixteenth are
        ' ignored, and fewer than sixteen make the indexing throw.
        Dim m = _value.Select(Function(x) CSng(x)).ToArray()
        Return New System.Numerics.Matrix4x4(m(0), m(1), m(2), m(3),
                                             m(4), m(5), m(6), m(7),
                                             m(8), m(9), m(10), m(11),
                                             m(12), m(13), m(14), m(15))
    End Function

    Public Shared Function FromMatrix4x4(ByVal m As System.Numerics.Matrix4x4) As DoubleArrayProperty
        ' The inverse of ToMatrix4x4: row 4 fills items 12 to 15. Widening Single to Double is
        ' exact, so ToMatrix4x4 returns the same floats.
        Return New DoubleArrayProperty(New Double() {m.M11, m.M12, m.M13, m.M14,
                                                     m.M21, m.M22, m.M23, m.M24,
                                                     m.M31, m.M32, m.M33, m.M34,
                                                     m.M41, m.M42, m.M43, m.M44})
    End Function

End Class
End Namespace
