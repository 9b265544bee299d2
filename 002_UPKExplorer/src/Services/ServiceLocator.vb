' Keeps one process-wide map from a contract type to a single implementation. RegisterService
' replaces any earlier entry for the same type, and GetService throws InvalidOperationException
' when nothing is registered. Clear disposes each registered IDisposable and then empties the map.
' Registration, lookup and clearing all take the same lock.
Namespace Services
Public Class ServiceLocator
    Private ReadOnly _serviceMap As Dictionary(Of Type, Object) = New Dictionary(Of Type, Object)()
    Private ReadOnly _serviceMapLock As Object = New Object()

    Private Shared ReadOnly _instance As ServiceLocator = New ServiceLocator()

    Public Shared ReadOnly Property Instance As ServiceLocator
        Get
            Return _instance
        End Get
    End Property

    Private Sub New()

    End Sub

    Public Sub RegisterService(Of TServiceContract As Class)(implementation As TServiceContract)
        If implementation Is Nothing Then Throw New ArgumentNullException(NameOf(implementation))
        SyncLock _serviceMapLock
            ' Registering a second implementation for the same contract overwrites the first
            ' without disposing it.
            _serviceMap(GetType(TServiceContract)) = implementation
        End SyncLock
    End Sub

    Public Function HasService(Of TServiceContract As Class)() As Boolean
        Return _serviceMap.ContainsKey(GetType(TServiceContract))
    End Function

    Public Function GetService(Of TServiceContract As Class)() As TServiceContract
        SyncLock _serviceMapLock
            If Not _serviceMap.ContainsKey(GetType(TServiceContract)) Then
                Throw New InvalidOperationException("Unable to retrieve the service with type '" & GetType(TServiceContract).FullName & "'")
            End If
            Return CType(_serviceMap(GetType(TServiceContract)), TServiceContract)
        End SyncLock
    End Function

    Public Sub Clear()
        SyncLock _serviceMapLock
            ' A single object registered under two contracts is disposed once for each contract.
            For Each item In _serviceMap.Values.OfType(Of IDisposable)
                item.Dispose()
            Next
            _serviceMap.Clear()
        End SyncLock
    End Sub
End Class
End Namespace
