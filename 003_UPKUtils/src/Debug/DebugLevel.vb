' Lists debug output levels, rising from None at 0 to Verbose at 2.
Namespace Debug
    Public Enum DebugLevel
        None = 0
        Minimal = 1
        Verbose = 2
    End Enum
End Namespace
