Imports EVBENIA.Presentation.Dialogs
Imports UPK.Explorer.Packages.Objects.Properties
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Packages.Objects.ValueEditors.Structures
    ''' <summary>
    ''' Nested property list of a structure or array item: one row per stored property, built by
    ''' PropertyFactory with propInfo as their parent.
    ''' </summary>
    Public Class ObjectPropertyCollectionViewModel
        Inherits EditableObjectDataCollectionViewModelBase

        Private ReadOnly _propInfo As IPropertyInfo
        Private ReadOnly _onSizeChanged As Action

        Public Sub New(props As ObjectPropertyCollection, propInfo As IPropertyInfo, onSizeChanged As Action, dialogService As IPackageDialogService, propertyDisplayer As IDialogDisplayer)
            _propInfo = propInfo
            _onSizeChanged = onSizeChanged

            For Each value In props.Values
                _properties.Add(PropertyFactory.Create(value, propInfo, dialogService, propertyDisplayer))
            Next

            InitProperties()
        End Sub

        Public Overrides ReadOnly Property DataType As String
            Get
                Return _propInfo.DataType
            End Get
        End Property

        ''' <summary>
        ''' Saves the nested rows, then lets the owner recompute its size from the saved values. Array
        ''' items pass no callback; their array updates its size itself.
        ''' </summary>
        Protected Overrides Sub OnSave()
            MyBase.OnSave()
            _onSizeChanged?.Invoke()
        End Sub
    End Class
End Namespace
