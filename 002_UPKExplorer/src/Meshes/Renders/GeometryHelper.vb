' Builds WPF 3D geometry for a box and converts mesh vectors into scene coordinates.
' CreateCubePoints makes eight corners from every sign combination of x, y and z through a
' caller-supplied function, and CreateCubeTriangleIndices gives twelve triangles over those
' corners by their order. CreateAxisPositions passes the cube through GetAxisPoint to get a thin
' box along one axis. CreatePos and CreateNormal mirror Y through the shared multiplier.
Imports System.Collections.Generic
Imports System.Windows.Media
Imports System.Windows.Media.Media3D

Imports UPK.Utils.Core

Namespace Meshes.Renders

  Public Class GeometryHelper

#Region "Fields"
    ''' <summary>
    ''' Applied to both positions and normals, so mirroring Y stays consistent between them.
    ''' </summary>
    Private Shared ReadOnly _yMultiplier As Integer = -1
#End Region

#Region "Public Methods"
    Public Shared Function CreateCubeTriangleIndices() As Int32Collection
      ' Two triangles per face over the corner order of CreateCubePoints; each triple's winding
      ' decides which side of its face is the front.
      Return New Int32Collection(New Integer() {2, 3, 1,
                                                2, 1, 0,
                                                7, 1, 3,
                                                7, 5, 1,
                                                6, 5, 7,
                                                6, 4, 5,
                                                6, 2, 0,
                                                4, 6, 0,
                                                2, 7, 3,
                                                2, 6, 7,
                                                0, 1, 5,
                                                0, 5, 4})
    End Function

    Public Shared Function CreateCubePositions(createPoint As Func(Of Integer, Integer, Integer, Point3D)) As Point3DCollection
      Return New Point3DCollection(CreateCubePoints(createPoint))
    End Function

    Public Shared Function CreateCubePoints(createPoint As Func(Of Integer, Integer, Integer, Point3D)) As IEnumerable(Of Point3D)
      ' Corner i has x positive when bit 0 of i is set, y when bit 1, z when bit 2; e.g. corner 5
      ' is (1, -1, 1).
      Return New Point3D() {createPoint.Invoke(-1, -1, -1),
                            createPoint.Invoke(1, -1, -1),
                            createPoint.Invoke(-1, 1, -1),
                            createPoint.Invoke(1, 1, -1),
                            createPoint.Invoke(-1, -1, 1),
                            createPoint.Invoke(1, -1, 1),
                            createPoint.Invoke(-1, 1, 1),
                            createPoint.Invoke(1, 1, 1)}
    End Function

    Public Shared Function CreateAxisPositions(axis As Axis) As Point3DCollection
      Return CreateCubePositions(Function(x, y, z) Global.UPK.Explorer.Meshes.Renders.GeometryHelper.GetAxisPoint(x, y, z, axis))
    End Function

    Public Shared Function CreateNormal(value As FVector) As Vector3D
      Return New Vector3D(value.X, _yMultiplier * value.Y, value.Z)
    End Function

    Public Shared Function CreatePos(px As Double, py As Double, pz As Double, center As Point3D, scale As Single) As Point3D
      ' Scale comes before subtracting center, so center is given in scaled, Y-mirrored space.
      ' Example: py 2, scale 0.5, center.Y 3 gives y = -1 - 3 = -4.
      Dim x As Double = (px * scale) - center.X
      Dim y As Double = (_yMultiplier * py * scale) - center.Y
      Dim z As Double = (pz * scale) - center.Z
      Return New Point3D(x, y, z)
    End Function

    Public Shared Function CreatePos(pos As FVector, center As Point3D, scale As Single) As Point3D
      Return CreatePos(pos.X, pos.Y, pos.Z, center, scale)
    End Function
#End Region

#Region "Private Methods"
    ''' <summary>
    ''' Shrinks the ±1 corner values to ±0.001, then sets the chosen axis coordinate to 0 or 1,
    ''' giving a box from 0 to 1 along that axis and 0.002 thick across it. Example for Axis.X:
    ''' corner (-1, 1, -1) becomes (0, 0.001, -0.001).
    ''' </summary>
    Private Shared Function GetAxisPoint(x As Single, y As Single, z As Single, axis As Axis) As Point3D
      x /= 1000
      y /= 1000
      z /= 1000
      Select Case axis
        Case Axis.X
          x = If(x < 0, 0, 1)
        Case Axis.Y
          y = If(y < 0, 0, 1)
        Case Axis.Z
          z = If(z < 0, 0, 1)
      End Select
      Return New Point3D(x, y, z)
    End Function
#End Region

  End Class

End Namespace
