' Converts packed normal, binormal and tangent values into plain vectors. When no binormal is
' given, it is rebuilt as the cross product of normal and tangent, scaled by the negated W of the
' packed normal, so W = 1 gives -(N × T).
Imports UPK.Utils.Core

Namespace Meshes
Public Class FBXTangentSpace

    Public Sub New(normal As Core.Meshes.FPackedNormal, binormal As Core.Meshes.FPackedNormal, tangent As Core.Meshes.FPackedNormal)
        If binormal Is Nothing Then
            Dim normalFVector4 As FVector4 = normal.ToVector4()
            _Normal = normalFVector4.ToVector()
            _Tangent = tangent.ToVector()
            Dim vectArray As FVector = FVector.Cross(Me.Normal, Me.Tangent)
            _Binormal = vectArray * -normalFVector4.W
        Else
            _Normal = normal.ToVector()
            _Binormal = binormal.ToVector()
            _Tangent = tangent.ToVector()
        End If
    End Sub

    Public ReadOnly Property Normal As FVector

    Public ReadOnly Property Binormal As FVector

    Public ReadOnly Property Tangent As FVector

End Class
End Namespace
