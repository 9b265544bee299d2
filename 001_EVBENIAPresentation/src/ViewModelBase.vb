' Base for view models: raises PropertyChanged with the caller's member name, checks that name
' against real properties in debug builds, and routes disposal through a one-time call to the
' overridable OnDispose hook.
Imports System.ComponentModel
Imports System.Runtime.CompilerServices

Public MustInherit Class ViewModelBase
    Implements INotifyPropertyChanged, IDisposable

    Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

    Public ReadOnly Property Disposed As Boolean
        Get
            Return _disposed
        End Get
    End Property

    ''' <summary>
    ''' Override to return True so a misspelt name throws instead of triggering a debug assertion.
    ''' </summary>
    Protected Overridable ReadOnly Property ThrowOnInvalidPropertyName As Boolean
        Get
            Return False
        End Get
    End Property

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code. Put clean-up code in 'Dispose(disposing As Boolean)' method.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    Protected Overridable Sub OnPropertyChanged(<CallerMemberName>
                                       Optional ByVal propertyName As String = "")
        ' With no listeners nothing is raised, and the name is not checked either.
        If PropertyChangedEvent Is Nothing Then Return

        Me.VerifyPropertyName(propertyName)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    Protected Overridable Sub OnDispose()
    End Sub


    ''' <summary>
    ''' Conditional on DEBUG, so calls are removed from release builds; an empty name passes because
    ''' it conventionally means all properties changed.
    ''' </summary>
    <Conditional("DEBUG")>
    <DebuggerStepThrough()>
    Private Sub VerifyPropertyName(ByVal propertyName As String)
        ' Verify that the property name matches a real, public, instance property on this object.
        If String.IsNullOrEmpty(propertyName) OrElse TypeDescriptor.GetProperties(Me)(propertyName) IsNot Nothing Then Return

        Dim msg = "Invalid property name: " & propertyName

        If Me.ThrowOnInvalidPropertyName Then
            Throw New ArgumentException(msg)
        Else
            Debug.Fail(msg)
        End If
    End Sub


#Region " IDisposable Support "

    Private _disposed As Boolean ' To detect redundant calls

    Private Sub Dispose(ByVal disposing As Boolean)
        ' OnDispose runs at most once; later Dispose calls only set the flag again.
        If Not _disposed Then
            If disposing Then
                OnDispose()
            End If
        End If
        _disposed = True
    End Sub
#End Region

End Class
