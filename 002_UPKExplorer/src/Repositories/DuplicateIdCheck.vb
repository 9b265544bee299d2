' DuplicateIdCheck holds the result of a duplicate texture id check, and DuplicateIdCheckMode
' selects what that check compares.
Namespace Repositories
    Public Enum DuplicateIdCheck
        None
        [Error]
        Checksum
    End Enum


    Public Enum DuplicateIdCheckMode
        None
        ObjectProperties
        MipmapProperties
        ImageDataCheckSum
    End Enum
End Namespace
