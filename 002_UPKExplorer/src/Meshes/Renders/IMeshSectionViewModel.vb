' Declares what a view binds to for drawing one mesh section: positions, triangle indices,
' normals, texture coordinates, a bitmap texture, a solid color and a visibility flag, all with
' change notification.
Imports System.ComponentModel
Imports System.Windows.Media
Imports System.Windows.Media.Imaging
Imports System.Windows.Media.Media3D

Namespace Meshes.Renders
    Public Interface IMeshSectionViewModel
        Inherits INotifyPropertyChanged

        ReadOnly Property IsVisible As Boolean
        ReadOnly Property Positions As Point3DCollection
        ReadOnly Property TriangleIndices As Int32Collection
        ReadOnly Property Normals As Vector3DCollection
        ReadOnly Property TextureCoordinates As PointCollection
        ReadOnly Property Texture As BitmapImage
        ReadOnly Property SolidBrush As Color

    End Interface
End Namespace
