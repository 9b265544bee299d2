' Object-level profile that nests the property-tag profile and adds a byte count and net-index
' switch.
Imports UPK.Utils.Adapters.Objects.Properties.Tags

Namespace PackageProfiles
Public Interface IObjectProfile
    Inherits IProfile

    ReadOnly Property FPropertyTag As IFPropertyTagProfile
    ReadOnly Property UnknownByteCount_BeforeNextIndex As Integer
    ReadOnly Property HasNetIndex As Boolean
End Interface
End Namespace
