' Base class for a game or DLC profile. It holds the XML-serialized display name, TFC mapping file
' name and package folders, plus runtime links to the owning game. Initialize records the owner
' and derives DLC status by comparing references. It then passes this component to each folder's
' Initialize, so folders can reach their component.
Imports YAXLib
Imports YAXLib.Attributes
Imports YAXLib.Enums

Namespace GameProfiles
    <YAXSerializableType(FieldsToSerialize:=YAXSerializationFields.AttributedFieldsOnly)>
    Public Class GameComponent
        Implements IGameComponent

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXSerializeAs("displayName")>
        <YAXDontSerializeIfNull>
        <YAXErrorIfMissed(YAXExceptionTypes.Ignore)>
        Protected _displayName As String

        <YAXSerializableField>
        <YAXAttributeForClass>
        <YAXSerializeAs("TFCMappingFileName")>
        Protected _tfcMappingFileName As String

        <YAXSerializableField>
        <YAXCollection(YAXCollectionSerializationTypes.Recursive, EachElementName:="PackageFolder")>
        <YAXSerializeAs("PackageFolders")>
        Protected _packageFolders As IEnumerable(Of PackageFolder)

        <YAXDontSerialize>
        Private _isDLC As Boolean

        <YAXDontSerialize>
        Private _game As IGame

        Public Property DisplayName As String Implements IGameComponent.DisplayName
            Get
                ' When no display name is set, the TFC mapping file name is shown instead.
                Return If(String.IsNullOrEmpty(_displayName), _tfcMappingFileName, _displayName)
            End Get
            Set(value As String)
                _displayName = value
            End Set
        End Property

        Public Property TFCMappingFileName As String Implements IGameComponent.TFCMappingFileName
            Get
                Return _tfcMappingFileName
            End Get
            Set(value As String)
                _tfcMappingFileName = value
            End Set
        End Property

        Public ReadOnly Property PackageFolders As IEnumerable(Of IPackageFolder) _
            Implements IGameComponent.PackageFolders
            Get
                ' Returns an empty array when no folders are set, so callers can enumerate freely
                ' even before Initialize.
                Return If(_packageFolders Is Nothing, New IPackageFolder() {}, CType(_packageFolders, IEnumerable(Of IPackageFolder)))
            End Get
        End Property

        Public ReadOnly Property Game As IGame Implements IGameComponent.Game
            Get
                Return _game
            End Get
        End Property

        Public ReadOnly Property IsDLC As Boolean Implements IGameComponent.IsDLC
            Get
                Return _isDLC
            End Get
        End Property

        Public Overridable ReadOnly Property HasDedicatedTFCFolder As Boolean Implements IGameComponent.HasDedicatedTFCFolder
            Get
                Return PackageFolders.Any(Function(x) x.HasDedicatedTFCFolder)
            End Get
        End Property

        Public Sub SetPackageFolders(packageFolders As IEnumerable(Of PackageFolder))
            _packageFolders = packageFolders
        End Sub

        Public Overridable Sub Initialize(game As IGame) Implements IGameComponent.Initialize
            _game = game
            ' A component is a DLC exactly when its owner is another object. A game initialized
            ' with itself is not a DLC.
            _isDLC = Not ReferenceEquals(game, Me)
            ' Folders are replaced with an empty array here, so ContainsRelativePath, which reads
            ' the field directly, does not fail after Initialize.
            If _packageFolders Is Nothing Then
                _packageFolders = New PackageFolder() {}
            End If
            _packageFolders.ToList().ForEach(Sub(x As PackageFolder) x.Initialize(Me))
        End Sub

        Public Function ContainsRelativePath(relativePath As String) As Boolean _
            Implements IGameComponent.ContainsRelativePath
            ' True when any folder reports the path. Before Initialize or SetPackageFolders, the
            ' field may be Nothing.
            Return _packageFolders.Any(Function(x As PackageFolder) x.ContainsRelativePath(relativePath))
        End Function
    End Class
End Namespace
