' Holds the choice for a skeleton import dialog: three mutually exclusive options plus two
' read-only counts supplied by the caller. Direct import starts selected. Turning an option on
' clears the other two, and each setter raises change notifications for all three. Turning an
' option off leaves the others untouched, so all three can end up False. Open is always allowed,
' whichever option is chosen.
Imports EVBENIA.Presentation.Dialogs

Namespace Packages.Dialogs
    Public Class SelectSkeletonImportViewModel
        Inherits CancellableDialogViewModelBase

        ''' <summary>
        ''' The counts are stored as given; nothing checks that mismatchCount stays within
        ''' totalCount.
        ''' </summary>
        Public Sub New(mismatchCount As Integer, totalCount As Integer)
            _mismatchCount = mismatchCount
            _totalCount = totalCount

            _isDirectImport = True
        End Sub

        Private ReadOnly _totalCount As Integer
        Public ReadOnly Property TotalCount As Integer
            Get
                Return _totalCount
            End Get
        End Property

        Private ReadOnly _mismatchCount As Integer
        Public ReadOnly Property MismatchCount As Integer
            Get
                Return _mismatchCount
            End Get
        End Property

        Private _isDirectImport As Boolean
        Public Property IsDirectImport As Boolean
            Get
                Return _isDirectImport
            End Get
            Set(value As Boolean)
                If value <> _isDirectImport Then
                    _isDirectImport = value
                    ' "flag AndAlso Not value" keeps a flag only when this option is being turned
                    ' off, so turning IsDirectImport on forces the other two to False.
                    _isUpdateSkeleton = _isUpdateSkeleton AndAlso Not value
                    _isMorphGeometry = _isMorphGeometry AndAlso Not value
                    OnPropertyChanged(NameOf(IsDirectImport))
                    OnPropertyChanged(NameOf(IsUpdateSkeleton))
                    OnPropertyChanged(NameOf(IsMorphGeometry))
                End If
            End Set
        End Property

        Private _isUpdateSkeleton As Boolean
        Public Property IsUpdateSkeleton As Boolean
            Get
                Return _isUpdateSkeleton
            End Get
            Set(value As Boolean)
                If value <> _isUpdateSkeleton Then
                    _isUpdateSkeleton = value
                    ' The same exclusion rule applies: turning IsUpdateSkeleton on clears direct
                    ' import and morph geometry.
                    _isDirectImport = _isDirectImport AndAlso Not value
                    _isMorphGeometry = _isMorphGeometry AndAlso Not value
                    OnPropertyChanged(NameOf(IsUpdateSkeleton))
                    OnPropertyChanged(NameOf(IsDirectImport))
                    OnPropertyChanged(NameOf(IsMorphGeometry))
                End If
            End Set
        End Property

        Private _isMorphGeometry As Boolean
        Public Property IsMorphGeometry As Boolean
            Get
                Return _isMorphGeometry
            End Get
            Set(value As Boolean)
                If value <> _isMorphGeometry Then
                    _isMorphGeometry = value
                    _isDirectImport = _isDirectImport AndAlso Not value
                    _isUpdateSkeleton = _isUpdateSkeleton AndAlso Not value
                    OnPropertyChanged(NameOf(IsMorphGeometry))
                    OnPropertyChanged(NameOf(IsDirectImport))
                    OnPropertyChanged(NameOf(IsUpdateSkeleton))
                End If
            End Set
        End Property

        ''' <summary>
        ''' Enabled even when all three options are False.
        ''' </summary>
        Protected Overrides Function OpenCommandCanExecute() As Boolean
            Return True
        End Function
    End Class
End Namespace
