' Lists the three axes X, Y and Z, numbered 0 to 2.
Namespace FBX.Headers
    Public Enum FBXAxes
        X
        Y
        Z
    End Enum
End Namespace
