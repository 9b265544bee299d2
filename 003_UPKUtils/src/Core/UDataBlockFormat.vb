Namespace Core
    ''' <summary>
    ''' SizeOffset is the first member (0), so a field that was never set means the old layout.
    ''' </summary>
    Public Enum UDataBlockFormat

        ''' <summary>
        ''' Old Data layout. Size before Offset.
        ''' </summary>
        SizeOffset

        ''' <summary>
        ''' New Data Layout. Offset before Size.
        ''' </summary>
        OffsetSize
    End Enum
End Namespace
