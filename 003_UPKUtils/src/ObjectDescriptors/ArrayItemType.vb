' Lists what array items hold: objects, object references or names, or else Unknown.
Namespace ObjectDescriptors
    Public Enum ArrayItemType
        Unknown
        [Object]
        ObjectReference
        Name
    End Enum
End Namespace
