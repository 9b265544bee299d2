' Property tag types carry explicit values from 0 to 17, with Undefined at -1; because the values
' are explicit, each member's number stays fixed even if members are reordered.
Namespace Adapters.Objects.Properties.Tags
    Public Enum PropertyType
        Undefined = -1
        ByteProperty = 0
        IntProperty = 1
        BoolProperty = 2
        FloatProperty = 3
        ObjectProperty = 4
        NameProperty = 5
        StringProperty = 6
        ClassProperty = 7
        ArrayProperty = 8
        StructProperty = 9
        VectorProperty = 10
        RotatorProperty = 11
        StrProperty = 12
        MapProperty = 13
        FixedArrayProperty = 14
        DelegateProperty = 15
        InterfaceProperty = 16
        QWordProperty = 17
    End Enum
End Namespace
