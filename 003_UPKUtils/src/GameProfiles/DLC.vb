Imports YAXLib
Imports YAXLib.Attributes
Imports YAXLib.Enums

Namespace GameProfiles
''' <summary>
''' DLC
''' </summary>
''' <seealso cref="GameComponent" />
''' <seealso cref="IDLC" />
<YAXSerializableType(FieldsToSerialize:=YAXSerializationFields.AttributedFieldsOnly)>
Public Class DLC
    Inherits GameComponent
    Implements IDLC
End Class
End Namespace
