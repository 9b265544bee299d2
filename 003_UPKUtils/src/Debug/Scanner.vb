' Debug helpers that walk a binary reader and build text about the bytes they pass.
' ScanforReferences reads every offset up to maxPos with overlapping reads: byte, letter, Int16,
' Int32, a name made of an id plus instance number, and an object reference. It prints
' fixed-width, zero-padded numbers and returns the reader to where it began. ScanForNames slides
' over consecutive Int32 values, treating each as a number for the previous value's name id.
Imports System.IO
Imports UPK.Utils.Adapters
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers

Namespace Debug

    Public Class Scanner

        Public Shared Sub ScanForUInt16(ByVal reader As BinaryReader, Optional ByVal count As Integer = 100)
            For counter = 0 To count
            Next
        End Sub

        Public Shared Sub ScanForUInt16(ByVal reader As IUBinaryReader, Optional ByVal count As Integer = 100)
            For counter = 0 To count
            Next
        End Sub

        Public Shared Sub ScanForInt32(ByVal reader As IUBinaryReader, Optional ByVal count As Integer = 100)
            For counter = 0 To count
            Next
        End Sub

        Public Shared Sub ScanForInt64(ByVal reader As IUBinaryReader, Optional ByVal count As Integer = 100)
            For counter = 0 To count
            Next
        End Sub

        Public Shared Sub ScanForChars(ByVal reader As IUBinaryReader)
            Dim counter As Integer = 0
            Do
                reader.ReadByte()
                counter += 1
            Loop Until counter > 1000
        End Sub

        ''' <summary>
        ''' Read every position between Reader position and maxPos
        ''' </summary>
        Public Shared Sub ScanforReferences(ByVal reader As IUBinaryReader, ByVal package As IPackageAdapter, ByVal maxPos As Long, ByVal useRelativeOffset As Boolean, ByVal showInt32Only As Boolean)
            ' Kept both to restore the reader at the end and as the origin for relative offsets.
            Dim OriginalPos As Long = reader.Position

            ' Width of the largest offset, used for padding. With maxPos 12345 in absolute mode,
            ' offset 42 prints as "00042".
            Dim maxOffsetLenght As Integer = 0
            If useRelativeOffset Then
                maxOffsetLenght = (maxPos - OriginalPos).ToString.Length
            Else
                maxOffsetLenght = maxPos.ToString.Length
            End If


            Dim counter As Integer = 0
            ' maxPos is inclusive: from position 100 with maxPos 103, four positions are scanned.
            Dim remainingSize As Long = maxPos + 1 - reader.Position
            ' Each pass advances exactly one byte through ReadByte. The wider reads are undone by
            ' seeks, so every offset is decoded at each width.
            Do While remainingSize > 0
                Dim scanPos As Long = reader.Position
                Dim name As String = Nothing
                Dim objectReference As String = Nothing

                Dim int32 As System.Nullable(Of Integer) = Nothing
                Dim int16 As System.Nullable(Of Short) = Nothing

                If remainingSize >= 8 AndAlso package IsNot Nothing Then
                    Dim nameId As Integer = reader.ReadInt32(IODataType.Any)
                    Dim instanceNumber As Integer = reader.ReadInt32(IODataType.Any)
                    ' Treated as a name only when the instance number is 0 and the id is positive
                    ' and known to the provider.
                    If instanceNumber = 0 AndAlso nameId > 0 AndAlso package.Names.NameProvider.HasIndex(nameId) Then
                        name = package.Names.NameProvider.GetName(nameId)
                    End If

                    reader.Seek(-8, SeekOrigin.Current)
                End If


                If remainingSize >= 4 Then
                    int32 = reader.ReadInt32(IODataType.Any)

                    ' Only non-zero values are looked up as object references.
                    Dim isNonZero As Boolean? = int32 <> 0
                    If Not isNonZero.HasValue OrElse isNonZero.Value Then

                        If package IsNot Nothing AndAlso isNonZero.HasValue Then
                            objectReference = package.GetObjectReferenceString(int32.Value)
                        End If
                    End If
                    reader.Seek(-4, SeekOrigin.Current)
                End If

                If remainingSize >= 2 Then
                    int16 = reader.ReadInt16()
                    reader.Seek(-2, SeekOrigin.Current)
                End If

                Dim int8 As Byte = reader.ReadByte

                Dim readPos As Long = scanPos
                ' In relative mode, offsets are printed from the scan start, so the first line
                ' shows zero.
                If useRelativeOffset Then readPos -= OriginalPos

                Dim txt As String = Nothing
                If Not showInt32Only Then
                    ' The "> " marker appears every fourth position, because the counter cycles
                    ' 0-3, flagging 4-byte steps from the start.
                    If counter = 0 Then
                        txt = "> "
                    Else
                        txt = "  "
                    End If
                End If
                txt &= $"{PadString(readPos.ToString, maxOffsetLenght)}:"

                If Not showInt32Only Then
                    txt &= $" Byte:{PadByte(int8)}"
                    ' Only ASCII letters A-Z and a-z are shown as characters. Anything else leaves
                    ' a blank.
                    If (int8 >= 65 AndAlso int8 <= 90) OrElse (int8 >= 97 AndAlso int8 <= 122) Then
                        txt &= $", Char:{Convert.ToChar(int8)}"
                    Else
                        txt &= ", Char: "
                    End If

                    If int16.HasValue Then
                        txt &= $", Int16:{PadInt16(int16.Value)}"
                    End If

                End If

                If int32.HasValue Then
                    If showInt32Only Then
                        txt &= $" {PadInt32(int32.Value)}"
                    Else
                        txt &= $", Int32:{PadInt32(int32.Value)}"
                    End If
                End If

                If Not String.IsNullOrEmpty(name) Then
                    txt &= $", Name:{name}"
                End If

                If Not String.IsNullOrEmpty(objectReference) Then
                    txt &= $", Ref:{objectReference}"
                End If

                If showInt32Only Then
                End If

                remainingSize -= 1
                counter += 1
                If counter = 4 Then counter = 0
            Loop

            ' Restores the starting position, so the scan does not disturb the caller's reading.
            reader.Seek(OriginalPos, SeekOrigin.Begin)
        End Sub

        ''' <summary>
        ''' Left-pads with zeros to the given length. Longer values are returned unchanged.
        ''' </summary>
        Private Shared Function PadString(ByVal value As String, lenght As Integer) As String
            Dim size As Integer = lenght - value.Length

            If size > 0 Then
                Return New String("0"c, size) & value
            End If

            Return value
        End Function

        ''' <summary>
        ''' Three digits, so 7 prints as "007".
        ''' </summary>
        Private Shared Function PadByte(ByVal value As Byte) As String
            Dim size As Integer = 3 - value.ToString.Length

            If size > 0 Then
                Return New String("0"c, size) & value.ToString
            End If

            Return value.ToString
        End Function

        ''' <summary>
        ''' A sign character plus five digits: -42 gives "-00042" and 300 gives " 00300". The
        ''' Integer holder lets -32768 negate to 32768.
        ''' </summary>
        Private Shared Function PadInt16(ByVal value As Short) As String
            Dim size As Integer
            Dim prefix As String

            prefix = " "

            Dim absValue As Integer = value
            If value < 0 Then
                prefix = "-"
                absValue = -1 * value
            End If

            size = 5 - absValue.ToString.Length

            If size > 0 Then
                Return $"{prefix}{New String("0"c, size)}{absValue}"
            End If

            Return $"{prefix}{absValue}"
        End Function

        ''' <summary>
        ''' A sign character plus ten digits: -5 gives "-0000000005". The Long holder lets
        ''' Integer.MinValue negate without overflow.
        ''' </summary>
        Private Shared Function PadInt32(ByVal value As Integer) As String
            Dim size As Integer
            Dim prefix As String

            prefix = " "

            Dim absValue As Long = value
            If value < 0 Then
                prefix = "-"
                absValue = -1L * absValue
            End If

            size = 10 - absValue.ToString.Length

            If size > 0 Then
                Return $"{prefix}{New String("0"c, size)}{absValue}"
            End If

            Return $"{prefix}{absValue}"
        End Function

        ''' <summary>
        ''' The first Int32 is taken as a name id. Each further Int32 is read as its number and then
        ''' becomes the next name id, so the scan moves 4 bytes per step for at most 10001 steps.
        ''' </summary>
        Public Shared Sub ScanForNames(ByVal reader As IUBinaryReader, ByVal names As INameArrayAdapter, Optional ByVal maxPos As Long? = Nothing)
            Dim OriginalPos As Long = reader.Position
            Dim currentName As Integer = reader.ReadInt32(IODataType.Any)

            Dim expectedNumber As Integer = 0
            For i = 0 To 10000
                Dim scanPos As Long = reader.Position

                ' Stops once the position passes maxPos, checked before each read.
                If maxPos.HasValue AndAlso scanPos > maxPos.Value Then Exit For
                expectedNumber = reader.ReadInt32(IODataType.Any)

                If expectedNumber >= 0 Then
                    If names.NameProvider.HasIndex(currentName) Then
                        Dim txt As String = names.NameProvider.GetName(currentName)
                        ' Numbers above 1 are shown minus one: name "Foo" with number 3 gives
                        ' "Foo_2".
                        If expectedNumber > 1 Then
                            txt = $"{txt}_{expectedNumber - 1}"
                        End If
                    End If
                End If
                currentName = expectedNumber
            Next
        End Sub


    End Class

End Namespace
