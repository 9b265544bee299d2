Namespace Debug

    ''' <summary>
    ''' Gets or sets the current debug level of the program
    ''' </summary>
    Public Class CurrentDebugLevel
        ''' <summary>
        ''' Shared by every caller in the process. It holds the enum's default value until it is
        ''' set.
        ''' </summary>
        Private Shared _Value As DebugLevel

        Public Shared Property Value As DebugLevel
            Get
                Return _Value
            End Get
            Set(ByVal value As DebugLevel)
                _Value = value
            End Set
        End Property
    End Class

End Namespace
