Namespace GameProfiles
''' <summary>
''' DLC interface.
''' </summary>
Public Interface IDLC
    Inherits IGameComponent

End Interface
End Namespace
