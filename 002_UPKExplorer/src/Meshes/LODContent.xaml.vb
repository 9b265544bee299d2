' Renders a level-of-detail mesh in a 3D viewport and turns mouse drags and wheel turns into
' RotateView and ZoomView calls on the ILODViewModel held in DataContext. LoadMesh rebuilds the
' model group from scratch: three axis models, two bone models and one model per mesh section.
' Each model is bound by property name to the data context or to a section view model, so later
' value changes flow through bindings. A rebuild runs when the viewport loads, when the data
' context changes, and when the current context reports a MeshSections change.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Media.Media3D


Namespace Meshes
    Partial Public Class LODContent
        Inherits UserControl

        ''' <summary>
        ''' Set only by a left-button press on the viewport. It is cleared on mouse-up or when the
        ''' pointer leaves the grid, so a button released outside the control can't leave a drag
        ''' running.
        ''' </summary>
        Private _mouseDown As Boolean
        ''' <summary>
        ''' Last pointer position in centred coordinates: the origin is the viewport's middle and Y
        ''' grows upward.
        ''' </summary>
        Private _mouseLastPos As Point
        ''' <summary>
        ''' The context whose PropertyChanged event currently has OnDataContextPropertyChanged
        ''' attached.
        ''' </summary>
        Private _dataContext As ILODViewModel

        Public Sub New()
            Me.InitializeComponent()
        End Sub

        Private Sub Grid_MouseLeave(sender As Object, e As MouseEventArgs)
            _mouseDown = False

        End Sub

        Private Sub viewport3D1_MouseUp(sender As Object, e As MouseButtonEventArgs)
            _mouseDown = False
        End Sub

        Private Sub viewport3D1_MouseDown(sender As Object, e As MouseButtonEventArgs)

            If e.LeftButton = MouseButtonState.Pressed Then
                _mouseDown = True
                Dim pos As Point = Mouse.GetPosition(_viewport)
                ' Converts the pointer to centred coordinates with Y flipped. In a 400x300
                ' viewport, a click at (250, 100) becomes (50, 50).
                _mouseLastPos = New Point(pos.X - _viewport.ActualWidth / 2, _viewport.ActualHeight / 2 - pos.Y)
            End If
        End Sub

        Private Sub viewport3D1_MouseMove(sender As Object, e As MouseEventArgs)
            If _mouseDown Then
                Dim pos As Point = Mouse.GetPosition(_viewport)

                Dim actualPos As New Point(pos.X - _viewport.ActualWidth / 2,
                                        _viewport.ActualHeight / 2 - pos.Y)
                ' The drag step since the previous event, in the same centred coordinates.
                Dim dx As Double = actualPos.X - _mouseLastPos.X,
                    dy As Double = actualPos.Y - _mouseLastPos.Y

                Dim mouseAngle As Double = 0

                ' Asin of |dy| over the drag length gives a base angle in [0, π/2]. The base angle
                ' is then mapped into its quadrant, so the result stays in [0, 2π). For
                ' example, dx=1 and dy=1 gives π/4.
                If dx <> 0 AndAlso dy <> 0 Then
                    mouseAngle = Math.Asin(Math.Abs(dy) /
                                        Math.Sqrt(Math.Pow(dx, 2) + Math.Pow(dy, 2)))
                    If dx < 0 AndAlso dy > 0 Then
                        mouseAngle = Math.PI - mouseAngle
                    ElseIf dx < 0 AndAlso dy < 0 Then
                        mouseAngle += Math.PI
                    ElseIf dx > 0 AndAlso dy < 0 Then
                        mouseAngle = Math.PI * 2 - mouseAngle
                    End If
                ElseIf dx = 0 AndAlso dy <> 0 Then
                    ' Vertical moves give π/2 upward and 3π/2 downward.
                    mouseAngle = If(Math.Sign(dy) > 0, Math.PI / 2, Math.PI * 1.5)
                ElseIf dx <> 0 AndAlso dy = 0 Then
                    ' Horizontal moves give 0 to the right and π to the left. If both dx and dy
                    ' are zero, the angle stays 0.
                    mouseAngle = If(Math.Sign(dx) > 0, 0.0, Math.PI)
                End If

                ' Adding π/2 gives the direction perpendicular to the drag. For example, a
                ' rightward drag (angle 0) becomes π/2.
                Dim resAngle As Double = mouseAngle + Math.PI / 2
                ' The drag length scaled by 0.02, so a 50-pixel step gives 1.0 and a zero step
                ' gives 0.
                Dim lateralLength As Double = 0.02 * Math.Sqrt(Math.Pow(dx, 2) +
                                                        Math.Pow(dy, 2))

                ' DataContext must be an ILODViewModel or Nothing, because DirectCast throws for
                ' any other type.
                If DataContext IsNot Nothing Then DirectCast(DataContext, ILODViewModel).RotateView(resAngle, lateralLength)

                ' Storing the new position makes each event rotate by the step since the previous
                ' event, not since the press.
                _mouseLastPos = actualPos
            End If
        End Sub

        Private Sub Grid_MouseWheel(sender As Object, e As MouseWheelEventArgs)
            ' The sign is inverted and the value scaled: one standard wheel notch away from the
            ' user (Delta 120) gives -0.6, and a notch toward the user gives +0.6.
            Dim d As Decimal = CDec(-1 * e.Delta) / 200D
            If DataContext IsNot Nothing Then DirectCast(DataContext, ILODViewModel).ZoomView(d)
        End Sub

        Private Sub viewport_Loaded(sender As Object, e As RoutedEventArgs)
            LoadMesh()

        End Sub

        Private Sub viewport_DataContextChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
            ' The rebuild runs before the handler swap below, and its bindings use the new
            ' DataContext as their source.
            LoadMesh()

            ' DirectCast of Nothing yields Nothing, so clearing the data context also detaches the
            ' handler from the old context.
            Dim newDataContext = DirectCast(DataContext, ILODViewModel)
            ' The reference check keeps the same instance from getting the handler twice.
            If Not ReferenceEquals(_dataContext, newDataContext) Then
                If _dataContext IsNot Nothing Then RemoveHandler _dataContext.PropertyChanged, AddressOf OnDataContextPropertyChanged
                If newDataContext IsNot Nothing Then AddHandler newDataContext.PropertyChanged, AddressOf OnDataContextPropertyChanged

                _dataContext = newDataContext
            End If
        End Sub

        Private Sub OnDataContextPropertyChanged(sender As Object, e As PropertyChangedEventArgs)
            ' Only a MeshSections change forces a full rebuild; other property changes reach the
            ' models through their bindings.
            If e.PropertyName = NameOf(ILODViewModel.MeshSections) Then LoadMesh()
        End Sub

        Private Sub LoadMesh()
            ' Clearing first keeps repeated calls from piling up duplicate models.
            _modelGroup.Children.Clear()

            _modelGroup.Children.Add(GetAxisGeometry(Colors.Red, Axis.X, "XAxisPositions"))
            _modelGroup.Children.Add(GetAxisGeometry(Colors.Green, Axis.Y, "YAxisPositions"))
            _modelGroup.Children.Add(GetAxisGeometry(Colors.Blue, Axis.Z, "ZAxisPositions"))

            _modelGroup.Children.Add(GetBoneGeometry(Colors.OrangeRed, "BoneLinkPositions", "BoneLinkTriangleIndices"))
            _modelGroup.Children.Add(GetBoneGeometry(Colors.Yellow, "BonePositions", "BoneTriangleIndices"))

            ' Sections are read from the _meshSections items control's source collection, and
            ' OfType skips items of any other type. Descending order on IsVisible puts visible
            ' sections first, because True sorts above False. IsVisible is read only at rebuild
            ' time.
            Dim dataArray() As Renders.IMeshSectionViewModel = _meshSections.Items.SourceCollection.OfType(Of Renders.IMeshSectionViewModel)().OrderByDescending(Function(x) x.IsVisible).ToArray()

            For i = 0 To dataArray.Count - 1
                Dim it As Renders.IMeshSectionViewModel = dataArray(i)

                Dim v As New GeometryModel3D
                ' Every section, axis and bone model binds Transform to the same context property,
                ' so they all move together when it changes.
                BindingOperations.SetBinding(v, Model3D.TransformProperty,
                             New Binding("Transform") With {.Source = DataContext})

                Dim meshGeometry As New MeshGeometry3D
                ' Geometry is bound by property name to the section, so updated positions,
                ' normals, indices or texture coordinates reach the mesh without a rebuild.
                BindingOperations.SetBinding(meshGeometry, MeshGeometry3D.PositionsProperty, New Binding("Positions") With {.Source = it})
                BindingOperations.SetBinding(meshGeometry, MeshGeometry3D.NormalsProperty, New Binding("Normals") With {.Source = it})
                BindingOperations.SetBinding(meshGeometry, MeshGeometry3D.TriangleIndicesProperty, New Binding("TriangleIndices") With {.Source = it})
                BindingOperations.SetBinding(meshGeometry, MeshGeometry3D.TextureCoordinatesProperty, New Binding("TextureCoordinates") With {.Source = it})

                v.Geometry = meshGeometry

                Dim imageBr As New ImageBrush
                imageBr.ViewportUnits = BrushMappingMode.Absolute
                imageBr.TileMode = TileMode.Tile

                BindingOperations.SetBinding(imageBr, ImageBrush.ImageSourceProperty, New Binding("Texture") With {.Source = it})
                Dim textureLayer As New DiffuseMaterial With {.Brush = imageBr}


                Dim scb As New SolidColorBrush
                BindingOperations.SetBinding(scb, SolidColorBrush.ColorProperty, New Binding("SolidBrush") With {.Source = it})
                Dim colorLayer As New DiffuseMaterial With {.Brush = scb}


                ' The texture layer is added before the SolidBrush colour layer, so the colour
                ' layer is drawn over the texture.
                Dim meshMaterial As New MaterialGroup
                meshMaterial.Children.Add(textureLayer)
                meshMaterial.Children.Add(colorLayer)

                v.Material = meshMaterial

                _modelGroup.Children.Add(v)
            Next

            ' UpdateAxes is called only after all models are in the group.
            If DataContext IsNot Nothing Then DirectCast(DataContext, ILODViewModel).UpdateAxes()
        End Sub


        ''' <summary>
        ''' Positions and triangle indices come from two context properties named by the arguments,
        ''' so one method builds both the bone-link model and the bone model.
        ''' </summary>
        Private Function GetBoneGeometry(color As Color, positionsName As String, indicesName As String) As GeometryModel3D

            Dim axis As New GeometryModel3D
            BindingOperations.SetBinding(axis, Model3D.TransformProperty,
                        New Binding("Transform") With {.Source = DataContext})

            Dim lines As New MeshGeometry3D
            axis.Geometry = lines

            BindingOperations.SetBinding(lines, MeshGeometry3D.PositionsProperty,
                         New Binding(positionsName) With {.Source = DataContext})
            BindingOperations.SetBinding(lines, MeshGeometry3D.TriangleIndicesProperty,
                       New Binding(indicesName) With {.Source = DataContext})

            axis.Material = CreateSolidEmmissiveMaterial(color)

            Return axis
        End Function

        ''' <summary>
        ''' Positions come from a context property named by positionsPropName. All three axes share
        ''' the AxisTriangleIndices property.
        ''' </summary>
        Private Function GetAxisGeometry(color As Color, axis As Axis, positionsPropName As String) As GeometryModel3D

            Dim result As New GeometryModel3D
            BindingOperations.SetBinding(result, Model3D.TransformProperty,
                        New Binding("Transform") With {.Source = DataContext})

            Dim lines As New MeshGeometry3D
            result.Geometry = lines

            BindingOperations.SetBinding(lines, MeshGeometry3D.PositionsProperty,
                         New Binding(positionsPropName) With {.Source = DataContext})
            BindingOperations.SetBinding(lines, MeshGeometry3D.TriangleIndicesProperty,
                       New Binding("AxisTriangleIndices") With {.Source = DataContext})

            result.Material = CreateSolidEmmissiveMaterial(color)

            Return result
        End Function

        ''' <summary>
        ''' The colour is applied as both a diffuse and an emissive layer, so axes and bones show
        ''' their colour even where no light falls. Each layer gets its own brush.
        ''' </summary>
        Private Function CreateSolidEmmissiveMaterial(color As Color) As MaterialGroup
            Dim output As New MaterialGroup
            Dim diffuseLayer As New DiffuseMaterial
            diffuseLayer.Brush = New SolidColorBrush With {.Color = color}

            output.Children.Add(diffuseLayer)

            Dim emissiveLayer As New EmissiveMaterial
            emissiveLayer.Brush = New SolidColorBrush With {.Color = color}

            output.Children.Add(emissiveLayer)

            Return output
        End Function

    End Class
End Namespace
