' Holds a one-dimensional range from Min to Max; Center and Size are computed on each read, and
' Rescale multiplies both ends in place. Example: Min -1 and Max 3 give Center 1 and Size 4;
' Rescale(0.5) makes them 0.5 and 2.
Namespace Meshes.Renders

  Public Class Boundaries

#Region "Fields"
    Private _Min As Single
    Private _Max As Single
#End Region

#Region "Constructors"
    Public Sub New(min As Single, max As Single)
      _Min = min
      _Max = max
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Min As Single
      Get
        Return _Min
      End Get
    End Property

    Public ReadOnly Property Max As Single
      Get
        Return _Max
      End Get
    End Property
#End Region

#Region "Public Methods"
    Public Sub Rescale(ratio As Single)
      _Min *= ratio
      _Max *= ratio
    End Sub
#End Region

#Region "Private Methods"
#End Region

#Region "Overrides"
#End Region

    Public ReadOnly Property Center As Single
      Get
        Return (Me.Min + Me.Max) / 2
      End Get
    End Property

    Public ReadOnly Property Size As Single
      Get
        Return (Me.Max - Me.Min)
      End Get
    End Property

  End Class

End Namespace
