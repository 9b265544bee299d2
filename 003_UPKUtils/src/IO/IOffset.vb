Namespace IO
    ''' <summary>
    ''' A position in a package or file. Read-only here, so immutable ranges can implement it.
    ''' </summary>
    Public Interface IOffset

#Region "Properties"
        ReadOnly Property Offset As Long
#End Region

    End Interface
End Namespace
