' Declares the set of package file extensions as string values.
Namespace GameProfiles
    Public Interface IPackageExtensions
#Region "Properties"
        ReadOnly Property Values As IEnumerable(Of String)
#End Region
    End Interface
End Namespace
