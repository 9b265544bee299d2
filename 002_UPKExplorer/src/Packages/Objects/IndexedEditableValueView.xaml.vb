' Pairs a user-control code-behind with a view model that wraps a named editable value with its
' position in a list, so a view can treat the first and last items differently.
Imports System.Windows.Controls

Namespace Packages.Objects
Public Class IndexedEditableValueView
    Inherits UserControl
End Class

Public Class IndexedEditableValueViewModel
    Inherits NamedEditableValueViewModel

    Private _IsFirst As Boolean
    Private _IsLast As Boolean

    Public Sub New(name As String, index As Integer, count As Integer,
                   content As EditableObjectDataViewModelBase, Optional showName As Boolean = True)
        MyBase.New(name, content, showName)
        ' Index 0 of 3 gives IsFirst true and IsLast false; a single item (count 1) is both first
        ' and last.
        _IsFirst = index = 0
        _IsLast = index = count - 1
    End Sub

    Public ReadOnly Property IsFirst As Boolean
        Get
            Return _IsFirst
        End Get
    End Property

    Public ReadOnly Property IsLast As Boolean
        Get
            Return _IsLast
        End Get
    End Property
End Class
End Namespace
