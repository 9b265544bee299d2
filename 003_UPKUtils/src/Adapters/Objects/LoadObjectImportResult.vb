' Holds the outcome of loading properties to import into an object: the object's original
' properties, the properties to import and their total size, plus the default exclusion names and
' the mandatory import names. Each value is set once in the constructor and only read afterwards.
' No argument is checked for Nothing, and each sequence is kept as the same reference that was
' passed in, so a lazy query is evaluated again on every enumeration.
Imports UPK.Utils.Adapters.Objects.Properties

Namespace Adapters.Objects
Public Class LoadObjectImportResult
    Public Sub New(originalProperties As IEnumerable(Of FObjectPropertyAdapterBase), importedPropertiesSize As Long, importProperties As IEnumerable(Of FObjectPropertyAdapterBase), defaultExclusions As IEnumerable(Of String), mandatoryImports As IEnumerable(Of String))
        _OriginalProperties = originalProperties
        _ImportProperties = importProperties
        _DefaultExclusions = defaultExclusions
        ' The size is taken as supplied and is not recomputed from ImportProperties.
        _ImportedPropertiesSize = importedPropertiesSize
        _MandatoryImports = mandatoryImports
    End Sub

    Public ReadOnly Property OriginalProperties As IEnumerable(Of FObjectPropertyAdapterBase)
        Get
            Return _OriginalProperties
        End Get
    End Property
    Private _OriginalProperties As IEnumerable(Of FObjectPropertyAdapterBase)

    Public ReadOnly Property ImportedPropertiesSize As Long
        Get
            Return _ImportedPropertiesSize
        End Get
    End Property
    Private _ImportedPropertiesSize As Long

    Public ReadOnly Property ImportProperties As IEnumerable(Of FObjectPropertyAdapterBase)
        Get
            Return _ImportProperties
        End Get
    End Property
    Private _ImportProperties As IEnumerable(Of FObjectPropertyAdapterBase)

    Public ReadOnly Property DefaultExclusions As IEnumerable(Of String)
        Get
            Return _DefaultExclusions
        End Get
    End Property
    Private _DefaultExclusions As IEnumerable(Of String)

    Public ReadOnly Property MandatoryImports As IEnumerable(Of String)
        Get
            Return _MandatoryImports
        End Get
    End Property
    Private _MandatoryImports As IEnumerable(Of String)
End Class
End Namespace
