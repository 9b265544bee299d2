''' <summary>
''' Directions in which a VirtualStackPanel stretches (attached VirtualStackPanel.Stretching).
''' </summary>
Public Enum Stretching
    None
    Horizontal
    Vertical
    Both
End Enum
