Namespace Images.Converters
''' <summary>
''' A 2-D integer size or position (pixels or blocks). The operations work per component.
''' </summary>
Public Class Coords
    Private ReadOnly _x As Integer
    Private ReadOnly _y As Integer

    Public Sub New(x As Integer, y As Integer)
        _x = x
        _y = y
    End Sub

    Public ReadOnly Property X As Integer
        Get
            Return _x
        End Get
    End Property

    Public ReadOnly Property Y As Integer
        Get
            Return _y
        End Get
    End Property

    ''' <summary>
    ''' Each component aligned up to the other's component, which must be a power of two
    ''' (Numerics.Align).
    ''' </summary>
    Public Function Align(alignment As Coords) As Coords
        Return New Coords(Numerics.Align(_x, alignment.X), Numerics.Align(_y, alignment.Y))
    End Function

    ''' <summary>
    ''' Each component rounded up to a multiple of the other's component (Numerics.RoundMultipleUp).
    ''' </summary>
    Public Function RoundMultipleUp(multiple As Coords) As Coords
        Return New Coords(Numerics.RoundMultipleUp(_x, multiple.X), Numerics.RoundMultipleUp(_y, multiple.Y))
    End Function

    ''' <summary>
    ''' X and Y exchanged.
    ''' </summary>
    Public Function Swap() As Coords
        Return New Coords(_y, _x)
    End Function

    ''' <summary>
    ''' Integer division per component, e.g. a size in pixels divided by the block size gives the
    ''' block count.
    ''' </summary>
    Public Shared Operator \(left As Coords, right As Coords) As Coords
        Return New Coords(left.X \ right.X, left.Y \ right.Y)
    End Operator
End Class
End Namespace
