' Names the three coordinate axes X, Y and Z as an enumeration.
Namespace Meshes
    Public Enum Axis
        X
        Y
        Z
    End Enum
End Namespace
