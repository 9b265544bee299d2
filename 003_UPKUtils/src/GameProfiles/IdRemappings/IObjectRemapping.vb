Namespace GameProfiles.IdRemappings
    ''' <summary>
    ''' Pairs a string Id with an Integer Suffix, both read-only.
    ''' </summary>
    Public Interface IObjectRemapping
#Region "Properties"
        ReadOnly Property Id As String
        ReadOnly Property Suffix As Integer
#End Region
    End Interface
End Namespace
