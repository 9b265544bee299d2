' Declares the serialized binary export of an object, with its package profile, raw bytes and
' local offset records, and Write to output it.
Imports UPK.Utils.PackageProfiles

Namespace BinaryExports
    Public Interface IObjectBinaryDataExport
        Inherits Adapters.INameProvider

#Region "Properties"
        ReadOnly Property Profile As IPackageProfile
        ReadOnly Property LocalOffsetRecords As IEnumerable(Of ILocalOffsetRecord)
        ReadOnly Property SerializedData As Byte()
#End Region

#Region "Methods"
        Sub Write()
#End Region

    End Interface
End Namespace
