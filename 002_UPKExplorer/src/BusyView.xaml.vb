''' <summary>
''' Code-behind for the busy display, with no logic of its own.
''' </summary>
Public Class BusyView


End Class
