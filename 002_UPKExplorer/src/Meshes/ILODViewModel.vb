' Declares a view-model contract that a 3D view can bind to: point and triangle-index collections
' for the X, Y and Z axes, for bones and for bone links, a Transform3DGroup, and the mesh sections
' to draw. It inherits INotifyPropertyChanged so bindings can follow changes, and it exposes
' ZoomView, RotateView and UpdateAxes as the operations the view calls.
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Media.Media3D
Imports UPK.Explorer.Meshes.Renders

Namespace Meshes
    Public Interface ILODViewModel
        Inherits INotifyPropertyChanged

        ReadOnly Property XAxisPositions As Point3DCollection
        ReadOnly Property YAxisPositions As Point3DCollection
        ReadOnly Property ZAxisPositions As Point3DCollection
        ''' <summary>
        ''' A single index collection is declared for all three axis position sets.
        ''' </summary>
        ReadOnly Property AxisTriangleIndices As Int32Collection
        ReadOnly Property Transform As Transform3DGroup
        ReadOnly Property MeshSections As IEnumerable(Of IMeshSectionViewModel)
        ReadOnly Property BonePositions As Point3DCollection
        ReadOnly Property BoneTriangleIndices As Int32Collection
        ReadOnly Property BoneLinkPositions As Point3DCollection
        ReadOnly Property BoneLinkTriangleIndices As Int32Collection
        Sub ZoomView(ByVal ratio As Decimal)
        Sub RotateView(ByVal axisAngle As Double, ByVal rotationAngle As Double)
        Sub UpdateAxes()

    End Interface
End Namespace
