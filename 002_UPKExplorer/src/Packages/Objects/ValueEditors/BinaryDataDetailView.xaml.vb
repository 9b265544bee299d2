' Dialog model for the binary detail view: it holds the property info, the space-separated hex
' text and the byte count, all fixed at construction.
Imports System.Windows.Controls
Imports UPK.Explorer.Packages.Objects.Properties
Imports EVBENIA.Presentation.Dialogs

Namespace Packages.Objects.ValueEditors

Partial Public Class BinaryDataDetailView
    Inherits UserControl
End Class

Public Class BinaryDataDetailViewModel
    Inherits DialogViewModelBase

    Public Sub New(propInfo As IPropertyInfo, valueHex As String, byteCount As Integer)
        MyBase.New(True)

        _PropInfo = propInfo
        _ValueHex = valueHex
        _ByteCount = byteCount
    End Sub

    Public ReadOnly Property PropInfo As IPropertyInfo
    Public ReadOnly Property ValueHex As String
    Public ReadOnly Property ByteCount As Integer
End Class

End Namespace
