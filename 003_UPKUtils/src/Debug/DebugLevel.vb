Namespace Debug
    ''' <summary>
    ''' Values rise 0, 1, 2, and None is the value of a field that was never set.
    ''' </summary>
    Public Enum DebugLevel
        None = 0
        Minimal = 1
        Verbose = 2
        ''' <summary>
        ''' The level the explorer sets for a debug scan. Like None, it prints nothing.
        ''' </summary>
        NoCheck = None
    End Enum
End Namespace
