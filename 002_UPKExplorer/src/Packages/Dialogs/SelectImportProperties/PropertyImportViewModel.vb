' One property row with two mutually exclusive checkboxes, keep original or take import. Checking
' one box clears the other, and IsChecked is true when either box is checked. The constructor
' picks the initial choice from the mandatory and default-exclusion flags.
Imports EVBENIA.Presentation

Namespace Packages.Dialogs.SelectImportProperties
    Public Class PropertyImportViewModel
        Inherits ViewModelBase

        Private _isOriginalChecked As Boolean
        Private _isImportChecked As Boolean

        Public Sub New(sourceObjectName As String, targetObjectName As String, propertyName As String, isOriginal As Boolean, isImport As Boolean, isDefaultExcluded As Boolean, isMandatoryImport As Boolean)
            Me.PropertyName = propertyName
            Me.SourceObjectName = sourceObjectName
            Me.TargetObjectName = targetObjectName
            Me.IsOriginal = isOriginal
            Me.IsImport = isImport
            Me.CanUpdate = True
            ' A mandatory import locks the row and checks import only if the property exists on
            ' the import side. Otherwise a default exclusion keeps the original, and any other row
            ' prefers the import. For example, with isOriginal True, isImport False and neither
            ' flag set, nothing is checked.
            If isMandatoryImport Then
                Me.IsOriginalChecked = False
                Me.IsImportChecked = isImport
                Me.CanUpdate = False
            Else
                If isDefaultExcluded Then
                    Me.IsOriginalChecked = isOriginal
                Else
                    Me.IsImportChecked = isImport
                End If
            End If
        End Sub

        Public ReadOnly Property PropertyName As String

        Public ReadOnly Property CanUpdate As Boolean

        Public ReadOnly Property SourceObjectName As String

        Public ReadOnly Property TargetObjectName As String


        Public Property IsOriginal As Boolean

        Public Property IsOriginalChecked As Boolean
            Get
                Return _isOriginalChecked
            End Get
            Set(value As Boolean)
                If value <> _isOriginalChecked Then
                    _isOriginalChecked = value
                    OnPropertyChanged(NameOf(IsOriginalChecked))
                    ' Clearing the other box re-enters its setter, which raises its own
                    ' notifications. The recursion stops because that setter receives False and
                    ' never sets this box back.
                    If value = True Then
                        IsImportChecked = False
                    End If

                    OnPropertyChanged(NameOf(IsChecked))
                End If
            End Set
        End Property


        Public Property IsImport As Boolean
        Public Property IsImportChecked As Boolean
            Get
                Return _isImportChecked
            End Get
            Set(value As Boolean)
                If value <> _isImportChecked Then
                    _isImportChecked = value
                    OnPropertyChanged(NameOf(IsImportChecked))
                    If value = True Then
                        IsOriginalChecked = False
                    End If

                    OnPropertyChanged(NameOf(IsChecked))
                End If
            End Set
        End Property

        ''' <summary>
        ''' This value is computed, so it relies on both setters raising its notification.
        ''' </summary>
        Public ReadOnly Property IsChecked As Boolean
            Get
                Return IsOriginalChecked OrElse IsImportChecked
            End Get
        End Property
    End Class
End Namespace
