Namespace Dialogs
''' <summary>
''' Error list shown as a dialog: one row per key/value pair, with KeyName and ValueName as the
''' column headers. Closed through CloseCommand.
''' </summary>
Public Class ErrorsViewModel
    Inherits DialogViewModelBase

    Private ReadOnly _title As String
    Private ReadOnly _keyName As String
    Private ReadOnly _valueName As String
    Private ReadOnly _items As IEnumerable(Of KeyValuePair(Of String, String))

    Public Sub New(ByVal title As String, ByVal keyName As String, ByVal valueName As String, ByVal errors As IEnumerable(Of KeyValuePair(Of String, String)))
        MyBase.New(False)
        _title = title
        _keyName = keyName
        _valueName = valueName
        _items = errors
    End Sub

    ''' <summary>
    ''' missingFolders pairs each add-on's display name with the folder path that was not found.
    ''' </summary>
    Public Shared Function CreateMissingDLCFolderErrorDialog(ByVal gameName As String, ByVal missingFolders As IEnumerable(Of KeyValuePair(Of String, String))) As ErrorsViewModel
        Return New ErrorsViewModel($"{gameName}: {missingFolders.Count()} DLC folder(s) not found", "DLC", "Missing folder", missingFolders)
    End Function

    Public ReadOnly Property Title As String
        Get
            Return _title
        End Get
    End Property

    Public ReadOnly Property KeyName As String
        Get
            Return _keyName
        End Get
    End Property

    Public ReadOnly Property ValueName As String
        Get
            Return _valueName
        End Get
    End Property

    Public ReadOnly Property Items As IEnumerable(Of KeyValuePair(Of String, String))
        Get
            Return _items
        End Get
    End Property
End Class
End Namespace
