Namespace Images
    ''' <summary>
    ''' The size of one mip level; the root of the mip interfaces (DDS, TFC and package mips).
    ''' </summary>
    Public Interface IMipmap

#Region "Properties"
        ReadOnly Property SizeX As UInteger
        ReadOnly Property SizeY As UInteger
#End Region

    End Interface
End Namespace
