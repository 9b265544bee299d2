' A loaded package object: it inherits the read, write and offset members of IFileData and adds
' its export entry, identity, group names, parsed properties and data ranges. It also covers
' patching: loading serialized bytes with their local offset records, finishing an import with
' restored properties and reference remappings, applying an ObjectUpdate, and producing a patch
' entry or a binary export. IScannedExtraData describes one value found at an offset in the extra
' data, read as several possible types.
Imports UPK.Utils.Adapters.Objects.Properties
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.GamePatches
Imports UPK.Utils.IO

Namespace Adapters.Objects
    Public Interface IObjectAdapter : Inherits IFileData
        ReadOnly Property ExportObject As IObjectExportAdapter
        ReadOnly Property Id As String
        ReadOnly Property ObjectId As IObjectIdentifier
        ReadOnly Property GroupName As String
        ReadOnly Property RootGroupName As String
        ReadOnly Property ObjectProperties As IEnumerable(Of FObjectPropertyAdapterBase)
        ReadOnly Property UnknownDataSizeBeforeProperties As Long
        ReadOnly Property SerializedDataRange As IDataRange
        ReadOnly Property ExtraDataSize As Long
        ''' <summary>
        ''' IsNew and MarkedAsUpdated are the only settable members, so callers flag new or changed
        ''' objects through them.
        ''' </summary>
        Property IsNew As Boolean
        Property MarkedAsUpdated As Boolean
        Sub LoadAllData()

        Function GetScannedExtraData() As IEnumerable(Of IScannedExtraData)
        Sub Print()
        Function GetPackagePatchEntry() As ObjectUpdate
        Sub UpdateAndSaveOffsets(increment As Long, minOffset As Long?)
        ''' <summary>
        ''' The name provider is passed in, so names are resolved through the provider supplied,
        ''' which can differ from the package's own table.
        ''' </summary>
        Function LoadBinaryData(serializedData As Byte(),
                               localOffsetRecords As IEnumerable(Of ILocalOffsetRecord),
                               profile As PackageProfiles.IPackageProfile,
                               nameProvider As INameProvider) As LoadObjectImportResult

        Function LoadBinaryDataExport(export As IObjectBinaryDataExport) As LoadObjectImportResult
        Sub RemoveProperties(propertyNames As IEnumerable(Of String))
        ''' <summary>
        ''' Finishing an import takes the properties restored from data, the size the original
        ''' properties occupied and a reference remapper, and returns pairs of key and value
        ''' strings, as LoadObjectUpdate also does.
        ''' </summary>
        Function FinalizeObjectImport(restoredProperties As IEnumerable(Of FObjectPropertyAdapterBase),
                                      originalPropertiesSize As Long,
                                      remappings As IReferenceRemapper,
                                      profile As PackageProfiles.IPackageProfile) As IEnumerable(Of KeyValuePair(Of String, String))

        Function LoadObjectUpdate(objectUpdate As ObjectUpdate,
                                  nameProvider As INameProvider,
                                  remappings As IReferenceRemapper) As IEnumerable(Of KeyValuePair(Of String, String))

        Function GetBinaryDataExport(filePath As String) As IObjectBinaryDataExport
    End Interface

    Public Interface IScannedExtraData
        ReadOnly Property Offset As Long
        ReadOnly Property IsIntOffset As Boolean
        ReadOnly Property ByteValue As Byte
        ''' <summary>
        ''' Every typed value apart from ByteValue is nullable or a string, so each of them may be
        ''' absent for a given offset.
        ''' </summary>
        ReadOnly Property CharValue As Char?
        ReadOnly Property Int16Value As Int16?
        ReadOnly Property Int32Value As Int32?
        ReadOnly Property NameValue As String
        ReadOnly Property ObjectReferenceValue As String
    End Interface
End Namespace
