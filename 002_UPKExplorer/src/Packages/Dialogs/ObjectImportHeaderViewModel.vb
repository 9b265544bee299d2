' Holds the naming header of an import: a fixed source name and target path, and an editable
' target name that is appended to the path to form TargetObjectName. Changing TargetName also
' notifies IsValid and TargetObjectName, which are both derived from it.
Imports EVBENIA.Presentation

Namespace Packages.Dialogs
    Public Class ObjectImportHeaderViewModel
        Inherits ViewModelBase

        Private ReadOnly _targetPath As String
        Private _targetName As String

        Public Sub New(sourceObjectName As String, targetPath As String, targetName As String, canRename As Boolean)
            Me.SourceObjectName = sourceObjectName
            _targetPath = targetPath
            _targetName = targetName
            Me.CanRename = canRename
        End Sub

        Public ReadOnly Property SourceObjectName As String

        Public ReadOnly Property TargetPath As String
            Get
                Return _targetPath
            End Get
        End Property

        Public Property TargetName As String
            Get
                Return _targetName
            End Get
            Set(value As String)
                ' VB string <> treats Nothing and "" as equal, so switching between them raises no
                ' notification.
                If value <> _targetName Then
                    _targetName = value
                    OnPropertyChanged(NameOf(TargetName))
                    OnPropertyChanged(NameOf(IsValid))
                    OnPropertyChanged(NameOf(TargetObjectName))
                End If
            End Set
        End Property

        Public ReadOnly Property TargetObjectName As String
            Get
                ' No separator is inserted: path "Pkg." and name "Mesh" give "Pkg.Mesh".
                Return _targetPath & _targetName
            End Get
        End Property


        Public ReadOnly Property CanRename As Boolean

        Public ReadOnly Property IsValid As Boolean
            Get
                ' Only an empty or Nothing name is invalid; whitespace counts as valid.
                Return Not String.IsNullOrEmpty(_targetName)
            End Get
        End Property
    End Class
End Namespace
