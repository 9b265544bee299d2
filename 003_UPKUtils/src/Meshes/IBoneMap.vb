Namespace Meshes
    ''' <summary>
    ''' Bone name to skeleton index and back.
    ''' </summary>
    Public Interface IBoneMap

#Region "Properties"
        Property BoneNameToIndex As IDictionary(Of String, Integer)
        Property IndexToBoneName As IDictionary(Of Integer, String)
#End Region

    End Interface
End Namespace
