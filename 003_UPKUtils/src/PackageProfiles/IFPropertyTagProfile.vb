Imports UPK.Utils.Adapters.Objects.Properties.Tags

Namespace PackageProfiles
''' <summary>
''' Property tag layout: how byte and bool properties are stored, plus extra bytes around the type
''' code and array index.
''' </summary>
Public Interface IFPropertyTagProfile
	Inherits IProfile

    ReadOnly Property IsBytePropertyUsedForEnum As Boolean
    ReadOnly Property IsBoolPropertyStoredAsByte As Boolean
    ReadOnly Property IsBytePropertyNamedEnumProperty As Boolean
    ReadOnly Property HasTypeInt16 As Boolean 'Mass Effect Andromeda
    ReadOnly Property HasPropertyCode As Boolean 'BX DECL Male / FemalePlasticSurgery

    ''' <summary>
    ''' Mass Effect 1 : 3 = 2 (adde mais 1 byte antes do typeCode, adicionado a byte 0..01!!)
    ''' </summary>
    ReadOnly Property ByteCountBeforeTypeCode As Integer
    ''' <summary>
    ''' A byte count after the array index.
    ''' </summary>
    ReadOnly Property ByteCountAfterArrayIndex As Integer
    ''' <summary>
    ''' Property types that carry no name.
    ''' </summary>
    ReadOnly Property NamelessPropertyTypes As IEnumerable(Of PropertyType)

End Interface
End Namespace
