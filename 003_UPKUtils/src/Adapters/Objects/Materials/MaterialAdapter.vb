' Parses, holds and writes back the material-specific payload that follows an export's base object
' data. The profile's Material settings decide which sections exist, their order and their element
' sizes. Loading is lazy: a plain Read consumes only the base data, and EnsureDataLoaded later
' opens a reader at the export's serialized data offset and parses everything, setting
' _isDataLoaded. The reference, texture and validation methods call EnsureDataLoaded, then gather
' results across the parsed sections, and two of them cache their results. ReadWithLoadMode,
' WriteData and GetCalculatedDataSize walk the same sections in the same order, so a change to one
' must be made to all three.
Imports System.IO
Imports System.Runtime.CompilerServices
Imports UPK.Utils.Adapters.Objects.Materials.Expressions
Imports UPK.Utils.Core
Imports UPK.Utils.Core.Materials
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.ObjectDescriptors
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials
    ''' <summary>
    ''' Each section field stays Nothing unless the profile, and for the optional parts the bytes
    ''' left before _endOffset, caused it to be read.
    ''' </summary>
    Public Class MaterialAdapter
        Inherits ObjectAdapter
        Implements IMaterialAdapter

        ''' <summary>
        ''' Set only at the very end of a successful ReadWithLoadMode and cleared by ClearData; it
        ''' gates lazy parsing, seeking and size calculation.
        ''' </summary>
        Private _isDataLoaded As Boolean
        Private _unknownMaskInt32 As Integer
        ''' <summary>
        ''' The first array belongs to the main material resource section and the second, with the
        ''' suffix 2, to the optional resource section; the same pairing holds for the texture,
        ''' string and reference-map fields below.
        ''' </summary>
        Private _materialExpressionWithStrings As TArray(Of FMaterialExpressionWithString)
        Private _materialExpressionWithStrings2 As TArray(Of FMaterialExpressionWithString)
        ''' <summary>
        ''' Read only when the profile has no legacy material expressions but does have referenced
        ''' textures, because the ElseIf in ReadWithLoadMode makes the two mutually exclusive.
        ''' </summary>
        Private _referencedTextures As TArray(Of UObjectReference)
        Private _referencedTextures2 As TArray(Of UObjectReference)
        Private _stringArray As TArray(Of FString)
        Private _stringArray2 As TArray(Of FString)
        Private _referenceMap As TArray(Of FObjectReferenceInt32Pair)
        Private _referenceMap2 As TArray(Of FObjectReferenceInt32Pair)
        ''' <summary>
        ''' The four numbered collections are always read together when HasLegacyMaterialExpressions
        ''' is set, while Extra1 to Extra3 depend on ExtraExpressionCollectionCount.
        ''' </summary>
        Private _expressionCollection1 As ExpressionCollection
        Private _expressionCollection2 As ExpressionCollection
        Private _expressionCollection3 As ExpressionCollection
        Private _expressionCollection4 As ExpressionCollection
        ''' <summary>
        ''' Raw bytes sitting between the Extra2 and Extra3 collections, with a length taken from
        ''' the profile; they are kept opaque and written back unchanged.
        ''' </summary>
        Private _afterExpressionCollectionExtra2Bytes As Byte()
        Private _expressionCollectionExtra1 As ExpressionCollection
        Private _expressionCollectionExtra2 As ExpressionCollection
        Private _expressionCollectionExtra3 As ExpressionCollection
        ''' <summary>
        ''' Read only inside the optional resource section, when its legacy expression flag is set.
        ''' </summary>
        Private _expressionCollectionOptional1 As ExpressionCollection
        Private _expressionCollectionOptional2 As ExpressionCollection
        Private _expressionCollectionOptional3 As ExpressionCollection
        Private _expressionCollectionOptional4 As ExpressionCollection
        ''' <summary>
        ''' The 12 raw bytes that follow the four optional collections, kept so they can be written
        ''' back verbatim.
        ''' </summary>
        Private _expressionCollectionExtraBytes As Byte()
        Private _f58 As Integer
        Private _f60 As FGuid
        Private _f80 As Integer
        Private _param1_24 As FMaterialParameter6Int32
        ''' <summary>
        ''' At most one of the three param2 arrays is populated, chosen by
        ''' MaterialResourceParam2_ArraySize; _param6 arrays follow the same rule with
        ''' OptionalMaterialResourceParam6_ArraySize.
        ''' </summary>
        Private _param2_Array12 As TArray(Of FMaterialParameter3Int32)
        Private _param2_Array16 As TArray(Of FMaterialParameter4Int32)
        Private _param2_Array20 As TArray(Of FMaterialParameter5Int32)
        Private _unkInt32 As Integer
        Private _param4_24 As FMaterialParameter6Int32
        Private _param3_bytes As Byte()
        Private _param5_bytes As Byte()
        Private _param5_24 As FMaterialParameter6Int32
        Private _param6_Array12 As TArray(Of FMaterialParameter3Int32)
        Private _param6_Array16 As TArray(Of FMaterialParameter4Int32)
        Private _materialParametersInt32 As Integer
        Private _afterMaterialResourceParam1_Bytes As Byte()
        ''' <summary>
        ''' Captured during the read so that WriteData and GetCalculatedDataSize reproduce the
        ''' optional section for this particular object, since its presence depends on bytes left
        ''' over and not on the profile alone.
        ''' </summary>
        Private _hasOptionalMaterialResourceStructure As Boolean
        Private _hasOptionalMaterialParameters As Boolean
        ''' <summary>
        ''' Bytes left between the parsed sections and _endOffset; an empty array means that parsing
        ''' ran and found nothing left, while Nothing means that no parse has happened.
        ''' </summary>
        Private _extraData As Byte()
        ''' <summary>
        ''' Lazily built, deduplicated results of GetObjectReferenceMap and
        ''' GetUniqueTextureReferences, reset by ClearData.
        ''' </summary>
        Private _objectReferences As IEnumerable(Of IObjectReferenceAdapter)
        Private _textureReferences As IEnumerable(Of IObjectReferenceAdapter)

        Public Sub New(ByVal package As IPackageAdapter, ByVal adapterFactory As IAdapterFactory, ByVal objectDescriptor As IObjectDescriptor, ByVal value As IObjectExportAdapter)
            MyBase.New(package, adapterFactory, objectDescriptor, value)
        End Sub

        ''' <summary>
        ''' Falls back to the base value until a parse has stored _extraData; after a parse it
        ''' reports the number of trailing bytes actually kept.
        ''' </summary>
        Public Overrides ReadOnly Property ExtraDataSize As Long
            Get
                If _extraData Is Nothing Then
                    Return MyBase.ExtraDataSize
                End If

                Return _extraData.Length
            End Get
        End Property

        ''' <summary>
        ''' Collects the references from both reference maps and both expression-with-string arrays,
        ''' then returns one adapter per distinct Index.
        ''' </summary>
        Public Function GetObjectReferenceMap() As IEnumerable(Of IObjectReferenceAdapter) Implements IMaterialAdapter.GetObjectReferenceMap

            If _objectReferences IsNot Nothing Then
                Return _objectReferences
            End If

            EnsureDataLoaded()
            ' The empty array is assigned before scanning, so a material with no references caches
            ' an empty result and later calls return it without scanning again.
            _objectReferences = {}
            Dim refs As New List(Of UObjectReference)

            If _referenceMap IsNot Nothing AndAlso _referenceMap.Count > 0 Then
                refs.AddRange(_referenceMap.Items.Select(Function(x) x.ObjectReference))
            End If

            If _referenceMap2 IsNot Nothing AndAlso _referenceMap2.Count > 0 Then
                refs.AddRange(_referenceMap2.Items.Select(Function(x) x.ObjectReference))
            End If

            If _materialExpressionWithStrings IsNot Nothing AndAlso _materialExpressionWithStrings.Count > 0 Then
                refs.AddRange(_materialExpressionWithStrings.Items.Select(Function(x) x.ExpressionRef))
            End If

            If _materialExpressionWithStrings2 IsNot Nothing AndAlso _materialExpressionWithStrings2.Count > 0 Then
                refs.AddRange(_materialExpressionWithStrings2.Items.Select(Function(x) x.ExpressionRef))
            End If

            If refs.Any() Then
                ' Dedup keeps first-appearance order and the first reference seen for each index;
                ' for example, indices 5, 7, 5 yield two adapters, built from the first 5 and from
                ' 7.
                Dim indices = refs.Select(Function(x) x.Index).Distinct().ToArray()
                _objectReferences = indices.Select(Function(x) _adapterFactory.CreateObjectReferenceAdapter(refs.First(Function(y) y.Index = x))).ToArray()
            End If

            Return _objectReferences
        End Function

        ''' <summary>
        ''' Gathers texture references from both plain texture arrays and from every expression
        ''' collection that was read, then deduplicates by Index exactly as GetObjectReferenceMap
        ''' does.
        ''' </summary>
        Public Function GetUniqueTextureReferences() As IEnumerable(Of IObjectReferenceAdapter) Implements IMaterialAdapter.GetUniqueTextureReferences
            If _textureReferences IsNot Nothing Then
                Return _textureReferences
            End If

            EnsureDataLoaded()
            _textureReferences = {}
            Dim refs As New List(Of UObjectReference)

            If _referencedTextures IsNot Nothing AndAlso _referencedTextures.Count > 0 Then
                refs.AddRange(_referencedTextures.Items.Select(Function(x) x))
            End If

            If _referencedTextures2 IsNot Nothing AndAlso _referencedTextures2.Count > 0 Then
                refs.AddRange(_referencedTextures2.Items.Select(Function(x) x))
            End If

            ' Each call tolerates a collection that was never read, so the list of calls can name
            ' every collection whatever the profile.
            AddExpressionCollectionTextures(_expressionCollection1, refs)
            AddExpressionCollectionTextures(_expressionCollection2, refs)
            AddExpressionCollectionTextures(_expressionCollection3, refs)
            AddExpressionCollectionTextures(_expressionCollection4, refs)
            AddExpressionCollectionTextures(_expressionCollectionExtra1, refs)
            AddExpressionCollectionTextures(_expressionCollectionExtra2, refs)
            AddExpressionCollectionTextures(_expressionCollectionExtra3, refs)
            AddExpressionCollectionTextures(_expressionCollectionOptional1, refs)
            AddExpressionCollectionTextures(_expressionCollectionOptional2, refs)
            AddExpressionCollectionTextures(_expressionCollectionOptional3, refs)
            AddExpressionCollectionTextures(_expressionCollectionOptional4, refs)

            If refs.Any() Then
                Dim indices = refs.Select(Function(x) x.Index).Distinct().ToArray()
                _textureReferences = indices.Select(Function(x) _adapterFactory.CreateObjectReferenceAdapter(refs.First(Function(y) y.Index = x))).ToArray()
            End If

            Return _textureReferences
        End Function

        ''' <summary>
        ''' Appends the collection's texture references to the shared result list; a Nothing
        ''' collection or an empty result adds nothing.
        ''' </summary>
        Private Sub AddExpressionCollectionTextures(ByVal collection As ExpressionCollection, ByVal result As List(Of UObjectReference))
            If collection Is Nothing Then
                Return
            End If

            Dim refs = collection.GetTextureReferences()
            If refs.Count > 0 Then
                result.AddRange(refs)
            End If
        End Sub

        ''' <summary>
        ''' Unlike the two cached methods, this one does not call EnsureDataLoaded and does not
        ''' deduplicate, so it reports only what is already parsed and keeps duplicates, with the
        ''' base references first.
        ''' </summary>
        Public Overrides Function GetObjectReferences(ByVal profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Dim result As New List(Of UObjectReference)
            result.AddRange(MyBase.GetObjectReferences(profile))

            If _referencedTextures IsNot Nothing Then
                result.AddRange(_referencedTextures.Items)
            End If

            If _referencedTextures2 IsNot Nothing Then
                result.AddRange(_referencedTextures2.Items)
            End If

            If _referenceMap IsNot Nothing Then
                result.AddRange(_referenceMap.Items.Select(Function(x) x.ObjectReference))
            End If

            If _referenceMap2 IsNot Nothing Then
                result.AddRange(_referenceMap2.Items.Select(Function(x) x.ObjectReference))
            End If

            ' Expression collections and the expression-with-string arrays supply their own
            ' references for the profile, instead of exposing them through a simple projection as
            ' the reference maps do.
            If _expressionCollection1 IsNot Nothing Then
                result.AddRange(_expressionCollection1.GetObjectReferences(profile))
            End If

            If _expressionCollection2 IsNot Nothing Then
                result.AddRange(_expressionCollection2.GetObjectReferences(profile))
            End If

            If _expressionCollection3 IsNot Nothing Then
                result.AddRange(_expressionCollection3.GetObjectReferences(profile))
            End If

            If _expressionCollection4 IsNot Nothing Then
                result.AddRange(_expressionCollection4.GetObjectReferences(profile))
            End If

            If _expressionCollectionExtra1 IsNot Nothing Then
                result.AddRange(_expressionCollectionExtra1.GetObjectReferences(profile))
            End If

            If _expressionCollectionExtra2 IsNot Nothing Then
                result.AddRange(_expressionCollectionExtra2.GetObjectReferences(profile))
            End If

            If _expressionCollectionExtra3 IsNot Nothing Then
                result.AddRange(_expressionCollectionExtra3.GetObjectReferences(profile))
            End If

            If _expressionCollectionOptional1 IsNot Nothing Then
                result.AddRange(_expressionCollectionOptional1.GetObjectReferences(profile))
            End If

            If _expressionCollectionOptional2 IsNot Nothing Then
                result.AddRange(_expressionCollectionOptional2.GetObjectReferences(profile))
            End If

            If _expressionCollectionOptional3 IsNot Nothing Then
                result.AddRange(_expressionCollectionOptional3.GetObjectReferences(profile))
            End If

            If _expressionCollectionOptional4 IsNot Nothing Then
                result.AddRange(_expressionCollectionOptional4.GetObjectReferences(profile))
            End If

            If _materialExpressionWithStrings IsNot Nothing Then
                result.AddRange(_materialExpressionWithStrings.GetObjectReferences(profile))
            End If

            If _materialExpressionWithStrings2 IsNot Nothing Then
                result.AddRange(_materialExpressionWithStrings2.GetObjectReferences(profile))
            End If

            Return result
        End Function

        ''' <summary>
        ''' Beyond the base names, only the expression collections contribute name indices; the
        ''' arrays and parameter blocks add none.
        ''' </summary>
        Public Overrides Function GetNameIndices(ByVal profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Dim nameTable As New List(Of UNameIndex)
            nameTable.AddRange(MyBase.GetNameIndices(profile))

            If _expressionCollection1 IsNot Nothing Then
                nameTable.AddRange(_expressionCollection1.GetNameIndices(profile))
            End If

            If _expressionCollection2 IsNot Nothing Then
                nameTable.AddRange(_expressionCollection2.GetNameIndices(profile))
            End If

            If _expressionCollection3 IsNot Nothing Then
                nameTable.AddRange(_expressionCollection3.GetNameIndices(profile))
            End If

            If _expressionCollection4 IsNot Nothing Then
                nameTable.AddRange(_expressionCollection4.GetNameIndices(profile))
            End If

            If _expressionCollectionExtra1 IsNot Nothing Then
                nameTable.AddRange(_expressionCollectionExtra1.GetNameIndices(profile))
            End If

            If _expressionCollectionExtra2 IsNot Nothing Then
                nameTable.AddRange(_expressionCollectionExtra2.GetNameIndices(profile))
            End If

            If _expressionCollectionExtra3 IsNot Nothing Then
                nameTable.AddRange(_expressionCollectionExtra3.GetNameIndices(profile))
            End If

            If _expressionCollectionOptional1 IsNot Nothing Then
                nameTable.AddRange(_expressionCollectionOptional1.GetNameIndices(profile))
            End If

            If _expressionCollectionOptional2 IsNot Nothing Then
                nameTable.AddRange(_expressionCollectionOptional2.GetNameIndices(profile))
            End If

            If _expressionCollectionOptional3 IsNot Nothing Then
                nameTable.AddRange(_expressionCollectionOptional3.GetNameIndices(profile))
            End If

            If _expressionCollectionOptional4 IsNot Nothing Then
                nameTable.AddRange(_expressionCollectionOptional4.GetNameIndices(profile))
            End If

            Return nameTable
        End Function

        ''' <summary>
        ''' Reference-map entries and expression refs are checked with Validate, the plain texture
        ''' arrays with ValidateIsTexture, and each collection through its own
        ''' ValidateTextureReferences; sections that were never read are skipped.
        ''' </summary>
        Public Sub ValidateReferences() Implements IMaterialAdapter.ValidateReferences
            EnsureDataLoaded()

            ValidateRefMap(_referenceMap)
            ValidateTextures(_referencedTextures)
            ValidateRefMap(_referenceMap2)
            ValidateTextures(_referencedTextures2)
            ValidateMaterialExpressionWithString(_materialExpressionWithStrings)
            ValidateMaterialExpressionWithString(_materialExpressionWithStrings2)

            _expressionCollection1?.ValidateTextureReferences()
            _expressionCollection2?.ValidateTextureReferences()
            _expressionCollection3?.ValidateTextureReferences()
            _expressionCollection4?.ValidateTextureReferences()
            _expressionCollectionExtra1?.ValidateTextureReferences()
            _expressionCollectionExtra2?.ValidateTextureReferences()
            _expressionCollectionExtra3?.ValidateTextureReferences()
            _expressionCollectionOptional1?.ValidateTextureReferences()
            _expressionCollectionOptional2?.ValidateTextureReferences()
            _expressionCollectionOptional3?.ValidateTextureReferences()
            _expressionCollectionOptional4?.ValidateTextureReferences()
        End Sub

        ''' <summary>
        ''' A Nothing array is skipped; otherwise a new reference adapter is built for each entry so
        ''' that it can be validated.
        ''' </summary>
        Private Sub ValidateRefMap(ByVal array As TArray(Of FObjectReferenceInt32Pair))
            If array Is Nothing Then
                Return
            End If

            For Each item In array.Items
                _adapterFactory.CreateObjectReferenceAdapter(item.ObjectReference).Validate()
            Next
        End Sub

        Private Sub ValidateTextures(ByVal array As TArray(Of UObjectReference))
            If array Is Nothing Then
                Return
            End If

            For Each item In array.Items
                _adapterFactory.CreateObjectReferenceAdapter(item).ValidateIsTexture()
            Next
        End Sub

        Private Sub ValidateMaterialExpressionWithString(ByVal array As TArray(Of FMaterialExpressionWithString))
            If array Is Nothing Then
                Return
            End If

            For Each item In array.Items
                _adapterFactory.CreateObjectReferenceAdapter(item.ExpressionRef).Validate()
            Next
        End Sub

        ''' <summary>
        ''' The single-argument override passes False, so a normal package read consumes only the
        ''' base data and the material payload is parsed later on demand.
        ''' </summary>
        Public Overrides Sub Read(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            Read(reader, profile, False)
        End Sub

        ''' <summary>
        ''' The start position is captured before parsing so that EndRead receives both the start
        ''' offset and the final reader position.
        ''' </summary>
        Public Overloads Sub Read(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile, ByVal loadData As Boolean)
            Dim startOffset = reader.Position
            ReadWithLoadMode(reader, profile, loadData)
            EndRead(startOffset, reader.Position, profile)
        End Sub

        ''' <summary>
        ''' Dropping the parsed sections and both caches, and clearing _isDataLoaded, makes the next
        ''' EnsureDataLoaded parse the payload again from the package.
        ''' </summary>
        Public Overrides Sub ClearData()
            MyBase.ClearData()
            _materialExpressionWithStrings = Nothing
            _materialExpressionWithStrings2 = Nothing
            _extraData = Nothing

            _expressionCollection1 = Nothing
            _expressionCollection2 = Nothing
            _expressionCollection3 = Nothing
            _expressionCollection4 = Nothing

            _expressionCollectionExtra1 = Nothing
            _expressionCollectionExtra2 = Nothing
            _expressionCollectionExtra3 = Nothing

            _expressionCollectionOptional1 = Nothing
            _expressionCollectionOptional2 = Nothing
            _expressionCollectionOptional3 = Nothing
            _expressionCollectionOptional4 = Nothing

            _expressionCollectionExtraBytes = Nothing

            _objectReferences = Nothing
            _textureReferences = Nothing
            _referencedTextures = Nothing
            _referencedTextures2 = Nothing
            _referenceMap = Nothing
            _referenceMap2 = Nothing
            _stringArray = Nothing
            _stringArray2 = Nothing

            _param1_24 = Nothing
            _param2_Array12 = Nothing
            _param2_Array16 = Nothing
            _param2_Array20 = Nothing

            _param3_bytes = Nothing
            _param4_24 = Nothing

            _param5_24 = Nothing
            _param5_bytes = Nothing
            _param6_Array12 = Nothing
            _param6_Array16 = Nothing

            _isDataLoaded = False
        End Sub

        ''' <summary>
        ''' GetCalculatedDataSize returns 0 when nothing is parsed, so an unloaded adapter reports
        ''' the base size alone.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(ByVal profile As IPackageProfile) As Long
            Return MyBase.GetCalculatedLocalDataSize(profile) + GetCalculatedDataSize(profile)
        End Function

        ''' <summary>
        ''' The trailing unparsed bytes are what this adapter exposes as unsupported data.
        ''' </summary>
        Protected Overrides ReadOnly Property UnsupportedData As Byte()
            Get
                Return _extraData
            End Get
        End Property

        ''' <summary>
        ''' The base class asks for a full read, so loading is forced here.
        ''' </summary>
        Protected Overrides Sub ReadAllData(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile)
            ReadWithLoadMode(reader, profile, True)
        End Sub

        ''' <summary>
        ''' The check repeats the guard inside GetCalculatedDataSize; either way an unloaded adapter
        ''' counts the base data only.
        ''' </summary>
        Protected Overrides Function GetCalculatedReadSize(ByVal profile As IPackageProfile) As Long
            Dim size As Long = MyBase.GetCalculatedLocalDataSize(profile)

            If _isDataLoaded Then
                size += GetCalculatedDataSize(profile)
            End If

            Return size
        End Function

        ''' <summary>
        ''' Reads the base data first, then parses the material sections strictly in the order that
        ''' WriteData and GetCalculatedDataSize follow, bounding every array read by _endOffset.
        ''' </summary>
        Protected Sub ReadWithLoadMode(ByVal reader As IUBinaryReader, ByVal profile As IPackageProfile, ByVal loadData As Boolean)
            ' Imports carry no serialized body, so nothing at all is read for them.
            If _isImported Then
                Return
            End If

            MyBase.ReadData(reader, profile)

            ' If the adapter is already parsed, it skips the payload by its calculated size
            ' instead of parsing again, which keeps the existing fields and relies on that size
            ' matching the bytes first consumed.
            If _isDataLoaded Then
                reader.Seek(GetCalculatedDataSize(profile), SeekOrigin.Current)
                Return
            End If

            ' Leaves the reader just after the base data, with the material payload unread, until
            ' a later load.
            If Not loadData Then
                Return
            End If

            ' The profile is checked only when parsing actually begins, so unsupported profiles
            ' can still be read lazily without error.
            If Not profile.Material.IsSupported Then
                Throw New NotSupportedException(profile.Material.UnsupportedProfileMessage)
            End If

            If profile.Material.HasUnknownMaskInt32 Then
                _unknownMaskInt32 = reader.ReadInt32(IODataType.Any)
            End If

            Dim range As DataRange

            ' When HasMaterialResource is False, the whole main section is skipped and parsing
            ' goes straight to the optional-section range check.
            If profile.Material.HasMaterialResource Then
                If profile.Material.HasMaterialExpressionWithStrings Then
                    _materialExpressionWithStrings = New TArray(Of FMaterialExpressionWithString)()
                    ' The number passed is the element size handed to SafeRead, together with
                    ' _endOffset and a label built from the runtime type name and the field name,
                    ' for example MaterialAdapter._materialExpressionWithStrings.
                    _materialExpressionWithStrings.SafeRead(reader, profile, 8, _endOffset, $"{Me.GetType().Name}.{NameOf(_materialExpressionWithStrings)}")
                End If
                If profile.Material.HasMaterialResourceStringArray Then
                    _stringArray = New TArray(Of FString)()
                    _stringArray.SafeRead(reader, profile, 4, _endOffset, $"{Me.GetType().Name}.{NameOf(_stringArray)}")
                End If
                '
                'This is a cached array of uobject pointers that are used
                'by the expressions, the ints in the other array being serialized
                'index into this array using (-1) as the invalid value.
                'Thus this array needs to be serialized any time any of the above
                'arrays are, since these will be the outer's on the other end
                '
                If profile.Material.HasMaterialResourceReferenceMap Then
                    _referenceMap = New TArray(Of FObjectReferenceInt32Pair)()
                    _referenceMap.SafeRead(reader, profile, 8, _endOffset, $"{Me.GetType().Name}.{NameOf(_referenceMap)}")
                End If
                ' These three values are read unconditionally inside the resource section and kept
                ' only for writing back; GetCalculatedDataSize counts them as 4 bytes, the FGuid
                ' size and 4 bytes.
                _f58 = reader.ReadInt32(IODataType.Any) ' 0 

                _f60 = New FGuid()
                _f60.Read(reader, profile) ' 78 08 00 00 CC 08 00 00 78

                _f80 = reader.ReadInt32(IODataType.Any) ' 0 

                ' Legacy expressions and referenced textures are alternatives: with both flags
                ' set, only the four collections are read.
                If profile.Material.HasLegacyMaterialExpressions Then
                    _expressionCollection1 = New ExpressionCollection(_adapterFactory)
                    _expressionCollection1.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollection1)}")

                    _expressionCollection2 = New ExpressionCollection(_adapterFactory)
                    _expressionCollection2.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollection2)}")

                    _expressionCollection3 = New ExpressionCollection(_adapterFactory)
                    _expressionCollection3.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollection3)}")

                    _expressionCollection4 = New ExpressionCollection(_adapterFactory)
                    _expressionCollection4.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollection4)}")


                    ' The count works as a threshold, so a count of 2 reads Extra1 and Extra2 but
                    ' not Extra3; with a count of 3 and an after-extra2 byte count of 8, the order
                    ' is Extra1, Extra2, 8 raw bytes, then Extra3.
                    If profile.Material.ExtraExpressionCollectionCount > 0 Then
                        _expressionCollectionExtra1 = New ExpressionCollection(_adapterFactory)
                        _expressionCollectionExtra1.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollectionExtra1)}")
                    End If

                    If profile.Material.ExtraExpressionCollectionCount > 1 Then
                        _expressionCollectionExtra2 = New ExpressionCollection(_adapterFactory)
                        _expressionCollectionExtra2.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollectionExtra2)}")
                    End If

                    If profile.Material.AfterExpressionCollectionExtra2ByteCount > 0 Then
                        _afterExpressionCollectionExtra2Bytes = reader.ReadBytes(profile.Material.AfterExpressionCollectionExtra2ByteCount)
                    End If

                    If profile.Material.ExtraExpressionCollectionCount > 2 Then
                        _expressionCollectionExtra3 = New ExpressionCollection(_adapterFactory)
                        _expressionCollectionExtra3.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollectionExtra3)}")
                    End If
                ElseIf profile.Material.HasReferencedTextures Then
                    '/** References to objects maintained by the material, used in conjunction with reflection. */
                    _referencedTextures = New TArray(Of UObjectReference)()
                    _referencedTextures.SafeRead(reader, profile, 4, _endOffset, $"{Me.GetType().Name}.{NameOf(_referencedTextures)}")
                End If
                ' The optional fixed-size parameter block is read directly, without the _endOffset
                ' bound that SafeRead is given.
                If profile.Material.HasMaterialResourceParam1_24 Then
                    _param1_24 = New FMaterialParameter6Int32()
                    _param1_24.Read(reader, profile)
                End If
                ' The raw byte count comes from the profile, so WriteData writes this stored array
                ' back and GetCalculatedDataSize adds the same profile count.
                If profile.Material.AfterMaterialResourceParam1_ByteCount > 0 Then
                    _afterMaterialResourceParam1_Bytes = reader.ReadBytes(profile.Material.AfterMaterialResourceParam1_ByteCount)
                End If
                ' The size picks the element type, 12, 16 or 20 bytes; any other value, such as 0,
                ' reads no array here.
                Select Case profile.Material.MaterialResourceParam2_ArraySize
                    Case 12
                        _param2_Array12 = New TArray(Of FMaterialParameter3Int32)
                        _param2_Array12.SafeRead(reader, profile, 12, _endOffset, $"{Me.GetType().Name}.{NameOf(_param2_Array12)}")
                    Case 16
                        _param2_Array16 = New TArray(Of FMaterialParameter4Int32)
                        _param2_Array16.SafeRead(reader, profile, 16, _endOffset, $"{Me.GetType().Name}.{NameOf(_param2_Array16)}")
                    Case 20
                        _param2_Array20 = New TArray(Of FMaterialParameter5Int32)
                        _param2_Array20.SafeRead(reader, profile, 20, _endOffset, $"{Me.GetType().Name}.{NameOf(_param2_Array20)}")
                End Select

                ' This Int32 closes the main resource section.
                If profile.Material.HasMaterialResourceStructureUnkInt32 Then
                    _unkInt32 = reader.ReadInt32(IODataType.Any)
                End If
            End If

            ' The range's Size is the number of bytes still left between the reader and
            ' _endOffset.
            range = DataRange.FromOffsets(reader.Position, _endOffset)

            ' Optional sections are attempted only when more bytes remain than the profile's fixed
            ' trailing size; with an ExtraDataSize of 4, 60 bytes left triggers optional parsing,
            ' while exactly 4 left skips it and those 4 bytes become _extraData.
            If range.Size > profile.Material.ExtraDataSize Then
                ' The resource structure and the parameters below are decided separately, but both
                ' sit behind this one remaining-size check.
                If profile.Material.HasOptionalMaterialResource Then
                    _hasOptionalMaterialResourceStructure = True
                    If profile.Material.OptionalMaterialResourceByteCount > 0 Then
                        _param3_bytes = reader.ReadBytes(profile.Material.OptionalMaterialResourceByteCount)
                    End If

                    If profile.Material.HasMaterialExpressionWithStrings Then
                        _materialExpressionWithStrings2 = New TArray(Of FMaterialExpressionWithString)()
                        _materialExpressionWithStrings2.SafeRead(reader, profile, 8, _endOffset, $"{Me.GetType().Name}.{NameOf(_materialExpressionWithStrings2)}")
                    End If

                    If profile.Material.HasOptionalMaterialResourceStringArray2 Then
                        _stringArray2 = New TArray(Of FString)()
                        _stringArray2.SafeRead(reader, profile, 4, _endOffset, $"{Me.GetType().Name}.{NameOf(_stringArray2)}")
                    End If

                    If profile.Material.HasOptionalMaterialResourceReferenceMap Then
                        _referenceMap2 = New TArray(Of FObjectReferenceInt32Pair)()
                        _referenceMap2.SafeRead(reader, profile, 8, _endOffset, $"{Me.GetType().Name}.{NameOf(_referenceMap2)}")
                    End If

                    If profile.Material.HasOptionalMaterialResourceParam4_24 Then
                        _param4_24 = New FMaterialParameter6Int32()
                        _param4_24.Read(reader, profile)
                    End If
                    '/** 
                    '  * Legacy material properties that were moved to the Base Material 
                    '  */
                    If profile.Material.HasOptionalLegacyMaterialExpressions Then
                        _expressionCollectionOptional1 = New ExpressionCollection(_adapterFactory)
                        _expressionCollectionOptional1.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollectionOptional1)}")

                        _expressionCollectionOptional2 = New ExpressionCollection(_adapterFactory)
                        _expressionCollectionOptional2.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollectionOptional2)}")

                        _expressionCollectionOptional3 = New ExpressionCollection(_adapterFactory)
                        _expressionCollectionOptional3.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollectionOptional3)}")

                        _expressionCollectionOptional4 = New ExpressionCollection(_adapterFactory)
                        _expressionCollectionOptional4.SafeRead(reader, profile, _endOffset, $"{Me.GetType().Name}.{NameOf(_expressionCollectionOptional4)}")
                        ' The fixed 12 bytes after the fourth optional collection are kept raw;
                        ' GetCalculatedDataSize counts them by the stored array's length.
                        _expressionCollectionExtraBytes = reader.ReadBytes(12)
                    ElseIf profile.Material.HasOptionalReferencedTextures Then
                        '    /** References to objects maintained by the material, used in conjunction with reflection. */
                        _referencedTextures2 = New TArray(Of UObjectReference)
                        _referencedTextures2.SafeRead(reader, profile, 4, _endOffset, $"{Me.GetType().Name}.{NameOf(_referencedTextures2)}")
                    End If
                End If

                ' The parameters block needs only its own profile flag once the size check has
                ' passed, whether or not the optional resource structure was read.
                If profile.Material.HasOptionalMaterialParameters Then
                    _hasOptionalMaterialParameters = True
                    If profile.Material.OptionalMaterialParametersByteCount > 0 Then
                        _param5_bytes = reader.ReadBytes(profile.Material.OptionalMaterialParametersByteCount)

                    End If

                    If profile.Material.HasOptionalMaterialParametersParam5_24 Then
                        _param5_24 = New FMaterialParameter6Int32()
                        _param5_24.Read(reader, profile)
                    End If

                    ' Only 12 and 16 are handled for this array; any other size reads nothing.
                    Select Case profile.Material.OptionalMaterialResourceParam6_ArraySize
                        Case 12
                            _param6_Array12 = New TArray(Of FMaterialParameter3Int32)()
                            _param6_Array12.SafeRead(reader, profile, 12, _endOffset, $"{Me.GetType().Name}.{NameOf(_param6_Array12)}")
                        Case 16
                            _param6_Array16 = New TArray(Of FMaterialParameter4Int32)()
                            _param6_Array16.SafeRead(reader, profile, 16, _endOffset, $"{Me.GetType().Name}.{NameOf(_param6_Array16)}")
                    End Select

                    If profile.Material.HasOptionalMaterialParametersInt32 Then
                        _materialParametersInt32 = reader.ReadInt32(IODataType.Any)
                    End If

                End If
            End If

            ' The remaining byte count is recomputed after all optional parsing, to decide how
            ' many bytes end up in _extraData.
            range = DataRange.FromOffsets(reader.Position, _endOffset)

            ' What is left may be smaller than the profile's extra size but never larger; for
            ' example, 10 bytes left with an expected 4 throws "Invalid extra data size 10.
            ' Expected 4", while 2 bytes left are kept as extra data.
            If (range.Size > profile.Material.ExtraDataSize) Then
                Throw New InvalidOperationException($"Invalid extra data size {range.Size}. Expected {profile.Material.ExtraDataSize}")
            End If

            ' Zero remaining bytes store an empty array rather than Nothing, so ExtraDataSize
            ' reports 0 instead of the base value.
            If range.Size > 0 Then
                _extraData = reader.ReadBytes(range.Size)
            Else
                _extraData = {}
            End If

            ' Set last, so an exception anywhere above leaves the adapter unloaded and the next
            ' EnsureDataLoaded tries the parse again.
            _isDataLoaded = True
        End Sub

        ''' <summary>
        ''' Emits the payload in read order; the main section is gated by the profile's flags and
        ''' the optional sections by the flags captured when reading, so every field those flags
        ''' select must already be populated by a load.
        ''' </summary>
        Protected Overrides Sub WriteData(ByVal writer As IUBinaryWriter, ByVal profile As IPackageProfile)
            If Not profile.Material.IsSupported Then
                Throw New NotSupportedException(profile.Material.UnsupportedProfileMessage)
            End If

            ' Properties go first, matching ReadWithLoadMode, where MyBase.ReadData runs before
            ' any material section.
            WriteProperties(writer, profile)

            If profile.Material.HasUnknownMaskInt32 Then
                writer.WriteInt32(_unknownMaskInt32)
            End If

            ' Each profile flag here must match the one used when reading, or the fields it
            ' selects will not be populated.
            If profile.Material.HasMaterialResource Then
                If profile.Material.HasMaterialExpressionWithStrings Then
                    _materialExpressionWithStrings.Write(writer, profile)
                End If

                If profile.Material.HasMaterialResourceStringArray Then
                    _stringArray.Write(writer, profile)
                End If

                If profile.Material.HasMaterialResourceReferenceMap Then
                    _referenceMap.Write(writer, profile)
                End If

                ' Written unconditionally within the resource section, just as they are read.
                writer.WriteInt32(_f58)
                _f60.Write(writer, profile)
                writer.WriteInt32(_f80)

                ' The same legacy-versus-textures choice and the same count thresholds as in
                ' reading keep the collections in their original order.
                If profile.Material.HasLegacyMaterialExpressions Then
                    _expressionCollection1.Write(writer, profile)
                    _expressionCollection2.Write(writer, profile)
                    _expressionCollection3.Write(writer, profile)
                    _expressionCollection4.Write(writer, profile)

                    If profile.Material.ExtraExpressionCollectionCount > 0 Then
                        _expressionCollectionExtra1.Write(writer, profile)
                    End If

                    If profile.Material.ExtraExpressionCollectionCount > 1 Then
                        _expressionCollectionExtra2.Write(writer, profile)
                    End If

                    ' The profile count only decides whether to write; the stored array is what
                    ' gets written, and after a read its length equals that count.
                    If profile.Material.AfterExpressionCollectionExtra2ByteCount > 0 Then
                        writer.WriteBytes(_afterExpressionCollectionExtra2Bytes)
                    End If

                    If profile.Material.ExtraExpressionCollectionCount > 2 Then
                        _expressionCollectionExtra3.Write(writer, profile)
                    End If
                ElseIf profile.Material.HasReferencedTextures Then
                    _referencedTextures.Write(writer, profile)
                End If

                If profile.Material.HasMaterialResourceParam1_24 Then
                    _param1_24.Write(writer, profile)
                End If

                If profile.Material.AfterMaterialResourceParam1_ByteCount > 0 Then
                    writer.WriteBytes(_afterMaterialResourceParam1_Bytes)
                End If

                ' The same size that selected the array when reading selects the one to write.
                Select Case profile.Material.MaterialResourceParam2_ArraySize
                    Case 12
                        _param2_Array12.Write(writer, profile)
                    Case 16
                        _param2_Array16.Write(writer, profile)
                    Case 20
                        _param2_Array20.Write(writer, profile)
                End Select

                If profile.Material.HasMaterialResourceStructureUnkInt32 Then
                    writer.WriteInt32(_unkInt32)
                End If
            End If

            ' Uses the flag captured at read time, not a new remaining-size check, since no end
            ' offset applies while writing.
            If _hasOptionalMaterialResourceStructure Then
                If profile.Material.OptionalMaterialResourceByteCount > 0 Then
                    writer.WriteBytes(_param3_bytes)
                End If

                If profile.Material.HasMaterialExpressionWithStrings Then
                    _materialExpressionWithStrings2.Write(writer, profile)
                End If

                If profile.Material.HasOptionalMaterialResourceStringArray2 Then
                    _stringArray2.Write(writer, profile)
                End If

                If profile.Material.HasOptionalMaterialResourceReferenceMap Then
                    _referenceMap2.Write(writer, profile)
                End If

                If profile.Material.HasOptionalMaterialResourceParam4_24 Then
                    _param4_24.Write(writer, profile)
                End If

                ' The 12 stored bytes follow the fourth optional collection, in the same position
                ' they were read from.
                If profile.Material.HasOptionalLegacyMaterialExpressions Then
                    _expressionCollectionOptional1.Write(writer, profile)
                    _expressionCollectionOptional2.Write(writer, profile)
                    _expressionCollectionOptional3.Write(writer, profile)
                    _expressionCollectionOptional4.Write(writer, profile)
                    writer.WriteBytes(_expressionCollectionExtraBytes)
                ElseIf profile.Material.HasOptionalReferencedTextures Then
                    _referencedTextures2.Write(writer, profile)
                End If
            End If

            ' The parameters block is written only if it was found when reading.
            If _hasOptionalMaterialParameters Then
                If profile.Material.OptionalMaterialParametersByteCount > 0 Then
                    writer.WriteBytes(_param5_bytes)
                End If

                If profile.Material.HasOptionalMaterialParametersParam5_24 Then
                    _param5_24.Write(writer, profile)
                End If

                ' As when reading, only sizes 12 and 16 write an array.
                Select Case profile.Material.OptionalMaterialResourceParam6_ArraySize
                    Case 12 : _param6_Array12.Write(writer, profile)
                    Case 16 : _param6_Array16.Write(writer, profile)
                End Select

                If profile.Material.HasOptionalMaterialParametersInt32 Then
                    writer.WriteInt32(_materialParametersInt32)
                End If
            End If

            ' The trailing bytes go last, so a loaded and unchanged material writes back the same
            ' trailing bytes that it read.
            If _extraData IsNot Nothing Then
                writer.WriteBytes(_extraData)
            End If
        End Sub

        ''' <summary>
        ''' Does nothing once loaded; otherwise it parses the full payload from the export's
        ''' serialized data and disposes the reader afterwards.
        ''' </summary>
        Private Sub EnsureDataLoaded()
            If _isDataLoaded Then
                Return
            End If

            ' Serialized data is added to the end of everything.
            ' Therefore, we can read it directly here and parse it.
            Using reader = _package.CreateReader(_value.SerializedData.Offset)
                ' Passing True forces the full parse, and going through Read also gives EndRead
                ' the start and end positions of this read.
                Read(reader, _package.Profile, True)
            End Using
        End Sub

        ''' <summary>
        ''' Mirrors WriteData section by section, counting bytes in the same order with the same
        ''' flags; a section added to reading and writing must be added here as well.
        ''' </summary>
        Private Function GetCalculatedDataSize(ByVal profile As IPackageProfile) As Long
            Dim dataSize As Long = 0

            ' Returns 0 before any parse, which is what lets callers add this size
            ' unconditionally.
            If Not _isDataLoaded Then
                Return dataSize
            End If

            ' The mask is a plain Int32 and so counts as 4 bytes.
            If profile.Material.HasUnknownMaskInt32 Then
                dataSize += 4
            End If

            If profile.Material.HasMaterialResource Then
                If (profile.Material.HasMaterialExpressionWithStrings) Then
                    dataSize += _materialExpressionWithStrings.GetCalculatedLocalDataSize(profile)
                End If

                If (profile.Material.HasMaterialResourceStringArray) Then
                    dataSize += _stringArray.GetCalculatedLocalDataSize(profile)
                End If

                If (profile.Material.HasMaterialResourceReferenceMap) Then
                    dataSize += _referenceMap.GetCalculatedLocalDataSize(profile)
                End If

                ' The two plain Int32 values read around the FGuid, each counted as 4 bytes.
                dataSize += 4 ' Int32
                dataSize += _f60.GetCalculatedLocalDataSize(profile)
                dataSize += 4 ' Int32

                If profile.Material.HasLegacyMaterialExpressions Then
                    dataSize += _expressionCollection1.GetCalculatedLocalDataSize(profile)
                    dataSize += _expressionCollection2.GetCalculatedLocalDataSize(profile)
                    dataSize += _expressionCollection3.GetCalculatedLocalDataSize(profile)
                    dataSize += _expressionCollection4.GetCalculatedLocalDataSize(profile)

                    If profile.Material.ExtraExpressionCollectionCount > 0 Then
                        dataSize += _expressionCollectionExtra1.GetCalculatedLocalDataSize(profile)
                    End If

                    If profile.Material.ExtraExpressionCollectionCount > 1 Then
                        dataSize += _expressionCollectionExtra2.GetCalculatedLocalDataSize(profile)
                    End If

                    ' Added even when the count is 0, which adds nothing; this matches WriteData,
                    ' which writes those bytes only when the count is positive.
                    dataSize += profile.Material.AfterExpressionCollectionExtra2ByteCount

                    If profile.Material.ExtraExpressionCollectionCount > 2 Then
                        dataSize += _expressionCollectionExtra3.GetCalculatedLocalDataSize(profile)
                    End If
                ElseIf profile.Material.HasReferencedTextures Then
                    dataSize += _referencedTextures.GetCalculatedLocalDataSize(profile)
                End If

                If profile.Material.HasMaterialResourceParam1_24 Then
                    dataSize += _param1_24.GetCalculatedLocalDataSize(profile)
                End If

                ' The same rule applies to the raw bytes after the param1 block: the profile count
                ' is added whatever its value.
                dataSize += profile.Material.AfterMaterialResourceParam1_ByteCount

                Select Case profile.Material.MaterialResourceParam2_ArraySize
                    Case 12 : dataSize += _param2_Array12.GetCalculatedLocalDataSize(profile)
                    Case 16 : dataSize += _param2_Array16.GetCalculatedLocalDataSize(profile)
                    Case 20 : dataSize += _param2_Array20.GetCalculatedLocalDataSize(profile)
                End Select

                If profile.Material.HasMaterialResourceStructureUnkInt32 Then
                    dataSize += 4
                End If
            End If

            ' The optional raw byte block is counted from the profile's byte count, not from the
            ' stored array's length.
            If (_hasOptionalMaterialResourceStructure) Then
                dataSize += profile.Material.OptionalMaterialResourceByteCount

                If (profile.Material.HasMaterialExpressionWithStrings) Then
                    dataSize += _materialExpressionWithStrings2.GetCalculatedLocalDataSize(profile)
                End If

                If (profile.Material.HasOptionalMaterialResourceStringArray2) Then
                    dataSize += _stringArray2.GetCalculatedLocalDataSize(profile)
                End If

                If (profile.Material.HasOptionalMaterialResourceReferenceMap) Then
                    dataSize += _referenceMap2.GetCalculatedLocalDataSize(profile)
                End If

                If (profile.Material.HasOptionalMaterialResourceParam4_24) Then
                    dataSize += _param4_24.GetCalculatedLocalDataSize(profile)
                End If
                If (profile.Material.HasOptionalLegacyMaterialExpressions) Then
                    dataSize += _expressionCollectionOptional1.GetCalculatedLocalDataSize(profile)
                    dataSize += _expressionCollectionOptional2.GetCalculatedLocalDataSize(profile)
                    dataSize += _expressionCollectionOptional3.GetCalculatedLocalDataSize(profile)
                    dataSize += _expressionCollectionOptional4.GetCalculatedLocalDataSize(profile)
                    ' The trailing 12-byte block is counted by the stored array's length.
                    dataSize += _expressionCollectionExtraBytes.Count() ' Bytes
                ElseIf profile.Material.HasOptionalReferencedTextures Then
                    dataSize += _referencedTextures2.GetCalculatedLocalDataSize(profile)
                End If
            End If

            ' Counted only when the parameters block was actually read for this object.
            If (_hasOptionalMaterialParameters) Then
                dataSize += profile.Material.OptionalMaterialParametersByteCount

                If (profile.Material.HasOptionalMaterialParametersParam5_24) Then
                    dataSize += _param5_24.GetCalculatedLocalDataSize(profile)
                End If

                Select Case profile.Material.OptionalMaterialResourceParam6_ArraySize
                    Case 12
                        dataSize += _param6_Array12.GetCalculatedLocalDataSize(profile)
                    Case 16
                        dataSize += _param6_Array16.GetCalculatedLocalDataSize(profile)
                End Select

                If (profile.Material.HasOptionalMaterialParametersInt32) Then
                    dataSize += 4
                End If
            End If
            ' Nothing is added for Nothing, while an empty array adds 0.
            If _extraData IsNot Nothing Then
                dataSize += _extraData.Length
            End If

            ' For example, a profile with only HasUnknownMaskInt32 set, no resource section, no
            ' optional sections and 4 extra bytes gives 4 + 4 = 8.
            Return dataSize
        End Function
    End Class
End Namespace
