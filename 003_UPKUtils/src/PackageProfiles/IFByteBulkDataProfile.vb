Namespace PackageProfiles
    Public Interface IFByteBulkDataProfile
        Inherits IProfile

#Region "Properties"
        ''' <summary>
        ''' Does the 'BulkDataFlags' DataType inherits the 'Flags' dataType or has No SizeOnDisk and No SizeInMemory
        ''' </summary>
        ReadOnly Property HasFlags As Boolean

        ''' <summary>
        ''' 64 bit SizeInMemory values are written on 2 32bit values (low, high)
        ''' </summary>
        ReadOnly Property HasSizeOffsetOnDisk As Boolean

        ''' <summary>
        ''' JWE 2 has no separate data option and such values should be ignored. 
        ''' </summary>
        ReadOnly Property IgnoreSeparateDataFlag As Boolean

        ''' <summary>
        ''' Offset and size widths are set separately, so a profile can pair a 64-bit offset with a
        ''' 32-bit size.
        ''' </summary>
        ReadOnly Property HasDiskDataOffset64 As Boolean
        ReadOnly Property HasDiskDataSize64 As Boolean

        ReadOnly Property HasBulkDataKey As Boolean

        ''' <summary>
        ''' These are raw UInteger flag values, kept apart from the CompressionFlag members LZ4
        ''' (998) and Oodle (999).
        ''' </summary>
        ReadOnly Property OodleCompressionFlag As UInteger
        ReadOnly Property LZ4CompressionFlag As UInteger
#End Region

    End Interface
End Namespace
