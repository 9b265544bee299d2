' Edits a string together with its storage format, ASCII or Unicode, and tracks how its size
' changes from the original. The constructor measures the original size once with the supplied
' size function. Each later change to the text or to the format measures the size again and stores
' the difference in SizeDiff. If the text gains a character that ASCII cannot encode, the format
' switches to Unicode on its own. IsValid reports whether the text fits the current format. On
' save, the text and a flag saying whether the format is Unicode go to the update callback.
Imports UPK.Utils.Core

Namespace Packages.Objects.ValueEditors.SimpleTypes
    Public Class StringView

    End Class

    Public Class StringViewModel
        Inherits EditableObjectDataViewModelBase

        Private ReadOnly _originalSize As Integer
        Private ReadOnly _originalFormat As FStringFormat
        Private ReadOnly _updateAction As Action(Of String, Boolean)
        Private ReadOnly _getSize As Func(Of String, FStringFormat, Integer)

        Private _format As FStringFormat
        Private _stringValue As String
        Private _isStringValueUnicode As Boolean

        Public Sub New(value As String, updateAction As Action(Of String, Boolean), getSize As Func(Of String, FStringFormat, Integer), format As FStringFormat)
            _stringValue = value
            _isStringValueUnicode = GetIsUnicode(value)
            _format = format
            _originalFormat = format
            _updateAction = updateAction
            _getSize = getSize
            ' Every SizeDiff is relative to this starting value, so an edit that ends at the same
            ' size reports 0.
            _originalSize = getSize.Invoke(_stringValue, format)
        End Sub

        Public Property IsUnicode As Boolean
            Get
                Return _format = FStringFormat.Unicode
            End Get
            Set(value As Boolean)
                If value <> IsUnicode Then
                    If value Then
                        _format = FStringFormat.Unicode
                    Else
                        _format = FStringFormat.ASCII
                    End If

                    ' Only the format changed here, so the same text is measured again under the
                    ' new format.
                    SizeDiff = _getSize.Invoke(_stringValue, _format) - _originalSize

                    IsDirty = True
                    OnPropertyChanged()
                    OnPropertyChanged(NameOf(IsValid))
                End If
            End Set
        End Property

        Public ReadOnly Property IsValid As Boolean
            Get
                ' This is false only when the format is ASCII and the text holds a non-ASCII
                ' character. A user can reach that state by clearing IsUnicode after typing such a
                ' character.
                Return _format = FStringFormat.Unicode OrElse Not _isStringValueUnicode
            End Get
        End Property

        Public Overrides ReadOnly Property DataType As String
            Get
                Return "String"
            End Get
        End Property

        Public Property StringValue As String
            Get
                Return _stringValue
            End Get
            Set(value As String)
                If value <> _stringValue Then
                    _stringValue = value
                    _isStringValueUnicode = GetIsUnicode(value)

                    ' This goes through the IsUnicode setter, which updates the size and sends its
                    ' own notifications. The lines below then measure the size again with the new
                    ' text.
                    If _format = FStringFormat.ASCII AndAlso _isStringValueUnicode Then
                        IsUnicode = True
                    End If

                    Dim newSize = _getSize.Invoke(value, _format)
                    SizeDiff = newSize - _originalSize

                    IsDirty = True
                    OnPropertyChanged()
                    OnPropertyChanged(NameOf(IsValid))
                End If
            End Set
        End Property

        Public Overrides ReadOnly Property RowCount As Integer
            Get
                Return 1
            End Get
        End Property

        Public Function GetIsUnicode(value As String) As Boolean
            ' The string makes a round trip through ASCII. The ASCII encoder replaces characters
            ' it cannot encode with "?", so "é" comes back as "?" and the comparison shows a
            ' difference.
            Dim asciiBytes = Text.Encoding.ASCII.GetBytes(value).ToArray()
            Dim asciiString = Text.Encoding.ASCII.GetString(asciiBytes)
            Return asciiString <> value
        End Function

        Protected Overrides Sub OnSave()
            _updateAction.Invoke(_stringValue, _format = FStringFormat.Unicode)
        End Sub
    End Class
End Namespace
