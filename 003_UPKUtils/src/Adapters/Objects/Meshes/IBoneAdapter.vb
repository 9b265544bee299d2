' Contract for a skeleton bone that exposes its name, local translation and rotation, and a
' transform matrix built from them.
Imports System.Numerics
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Meshes.Skeletals

Namespace Adapters.Objects.Meshes
Public Interface IBoneAdapter

    ReadOnly Property Name As String

    ReadOnly Property Translation As FVector
    ReadOnly Property Rotation As FQuat

    Function GetTransformMatrix() As Matrix4x4

End Interface
End Namespace
