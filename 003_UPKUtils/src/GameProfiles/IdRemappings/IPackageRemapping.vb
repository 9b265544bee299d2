' Declares the IObjectRemapping entries grouped under one package path.
Namespace GameProfiles.IdRemappings
    Public Interface IPackageRemapping
#Region "Properties"
        ReadOnly Property Path As String
        ReadOnly Property Objects As IEnumerable(Of IObjectRemapping)
#End Region
    End Interface
End Namespace
