' Immutable record of one scan result. It holds an offset with an IsIntOffset flag, a byte, and
' optional char, 16-bit, 32-bit, name and object-reference values. The constructor sets each value
' once, and read-only IScannedExtraData properties expose them.
Namespace Adapters.Objects
    Public Class ScannedExtraData
        Implements IScannedExtraData
        Private _Offset As Long
        Private _IsIntOffset As Boolean
        Private _ByteValue As Byte
        ''' <summary>
        ''' Nullable fields let a value be absent. The byte is the only value that can never be
        ''' Nothing.
        ''' </summary>
        Private _CharValue As Char?
        Private _Int16Value As Short?
        Private _Int32Value As Integer?
        Private _NameValue As String
        Private _ObjectReferenceValue As String

        ''' <summary>
        ''' Arguments are stored exactly as given, with no checks. Any argument passed as Nothing
        ''' stays Nothing in the matching property.
        ''' </summary>
        Public Sub New(offset As Long, isIntOffset As Boolean, byteValue As Byte, CharValue As Char?, int16Value As Short?, int32Value As Integer?, nameValue As String, objRefValue As String)
            _Offset = offset
            _IsIntOffset = isIntOffset
            _ByteValue = byteValue
            _CharValue = CharValue
            _Int16Value = int16Value
            _Int32Value = int32Value
            _NameValue = nameValue
            _ObjectReferenceValue = objRefValue
        End Sub

        Public ReadOnly Property Offset As Long Implements IScannedExtraData.Offset
            Get
                Return _Offset
            End Get
        End Property

        Public ReadOnly Property IsIntOffset As Boolean Implements IScannedExtraData.IsIntOffset
            Get
                Return _IsIntOffset
            End Get
        End Property

        Public ReadOnly Property ByteValue As Byte Implements IScannedExtraData.ByteValue
            Get
                Return _ByteValue
            End Get
        End Property

        Public ReadOnly Property CharValue As Char? Implements IScannedExtraData.CharValue
            Get
                Return _CharValue
            End Get
        End Property

        Public ReadOnly Property Int16Value As Short? Implements IScannedExtraData.Int16Value
            Get
                Return _Int16Value
            End Get
        End Property

        Public ReadOnly Property Int32Value As Integer? Implements IScannedExtraData.Int32Value
            Get
                Return _Int32Value
            End Get
        End Property

        Public ReadOnly Property NameValue As String Implements IScannedExtraData.NameValue
            Get
                Return _NameValue
            End Get
        End Property

        Public ReadOnly Property ObjectReferenceValue As String Implements IScannedExtraData.ObjectReferenceValue
            Get
                Return _ObjectReferenceValue
            End Get
        End Property
    End Class
End Namespace
