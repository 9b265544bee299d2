Imports UPK.Utils.FBX.Properties
Imports UPK.Utils.IO.Readers

Namespace FBX
    ''' <summary>
    ''' Reads one node property: the type code byte, then the value of the matching property type.
    ''' </summary>
    Public Class FBXPropertyReader

        ''' <summary>
        ''' Throws NotSupportedException for a type code outside FBXConstants.Properties.
        ''' </summary>
        Public Shared Function Read(reader As IUBinaryReader) As PropertyBase
            ' The type code is a single byte. Convert.ToChar maps byte values 0 to 255 to the same
            ' code points, so the Case values below compare as characters.
            Dim code As Char = Convert.ToChar(reader.ReadByte())
            Dim result As PropertyBase

            ' Each known code creates an empty property of the matching type. The reader has
            ' already moved past the code byte, so the value bytes come next.
            Select Case code
                Case FBXConstants.Properties.BoolCode
                    result = New BoolProperty()
                Case FBXConstants.Properties.Int16Code
                    result = New Int16Property()
                Case FBXConstants.Properties.Int32Code
                    result = New Int32Property()
                Case FBXConstants.Properties.Int64Code
                    result = New Int64Property()
                Case FBXConstants.Properties.SingleCode
                    result = New SingleProperty()
                Case FBXConstants.Properties.DoubleCode
                    result = New DoubleProperty()
                Case FBXConstants.Properties.BoolArrayCode
                    result = New BoolArrayProperty()
                Case FBXConstants.Properties.Int32ArrayCode
                    result = New Int32ArrayProperty()
                Case FBXConstants.Properties.Int64ArrayCode
                    result = New Int64ArrayProperty()
                Case FBXConstants.Properties.SingleArrayCode
                    result = New SingleArrayProperty()
                Case FBXConstants.Properties.DoubleArrayCode
                    result = New DoubleArrayProperty()
                Case FBXConstants.Properties.StringCode
                    result = New StringProperty()
                Case FBXConstants.Properties.RawDataCode
                    result = New RawDataProperty()
                Case Else
                    ' Position - 1 points back at the code byte just read, which gives the offset
                    ' of the bad code. No value bytes are read for an unknown code, so the stream
                    ' is left just after the code.
                    Throw New NotSupportedException($"Unknown FBX property type '{code}' at position {reader.Position - 1}")
            End Select

            ' The concrete type's Read handles the value layout, such as the array or string
            ' format, and leaves the reader just past this property, ready for the next code byte.
            result.Read(reader)

            Return result
        End Function

    End Class
End Namespace
