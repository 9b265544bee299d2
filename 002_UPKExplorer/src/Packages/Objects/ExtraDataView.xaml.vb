' Pairs a user-control code-behind with a view model exposing the extra data scanned from an
' object adapter, fetched once at construction.
Imports System.Windows.Controls
Imports UPK.Utils.Adapters.Objects

Namespace Packages.Objects
Public Class ExtraDataView
    Inherits UserControl
End Class

Public Class ExtraDataViewModel
    Inherits Presentation.ViewModelBase

    Private _Items As IEnumerable(Of IScannedExtraData)
    Public Sub New(obj As IObjectAdapter)
        _Items = obj.GetScannedExtraData()
    End Sub

    Public ReadOnly Property Items As IEnumerable(Of IScannedExtraData)
        Get
            Return _Items
        End Get
    End Property
End Class
End Namespace
