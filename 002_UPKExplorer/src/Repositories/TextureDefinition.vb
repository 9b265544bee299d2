Imports UPK.Utils
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Textures
Imports UPK.Utils.Core
Imports UPK.Utils.ExternalStorages

Namespace Repositories
''' <summary>
''' A set of instances treated as one texture. Data is loaded only through the reference instance,
''' which AddInstance keeps as the widest one.
''' </summary>
Public Class TextureDefinition
    Implements ITextureDefinition

    Private ReadOnly _instances As New List(Of ITextureInstance)
    Private ReadOnly _proxyInstances As New List(Of IReadOnlyTextureInstance)
    Private ReadOnly _proxyBulkDataOffset As Long
    Private _id As String
    Private _reference As ITextureInstance
    Private _duplicateIdCheck As DuplicateIdCheck
    ''' <summary>
    ''' The duplicate result is written to the reference instance as well as to the definition.
    ''' </summary>
    Public Sub New(instance As ITextureInstance, Optional duplicateIdCheck As DuplicateIdCheck = DuplicateIdCheck.None)
        _id = instance.Id
        _reference = instance
        _reference.DuplicateIdCheck = duplicateIdCheck
        _instances.Add(instance)
        _duplicateIdCheck = duplicateIdCheck
    End Sub
    ''' <summary>
    ''' Proxy definitions start with DuplicateIdCheck None and do not write it to the instance.
    ''' </summary>
    Public Sub New(proxyId As String, bulkDataOffset As Long, instance As ITextureInstance)
        _id = proxyId
        _reference = instance
        _instances.Add(instance)
        _proxyBulkDataOffset = bulkDataOffset
    End Sub
    Public ReadOnly Property Id As String Implements ITextureDefinition.Id
        Get
            Return _id
        End Get
    End Property
    Public ReadOnly Property Reference As IReadOnlyTextureInstance Implements ITextureDefinition.Reference
        Get
            Return _reference
        End Get
    End Property
    Public ReadOnly Property Instances As IEnumerable(Of IReadOnlyTextureInstance) Implements ITextureDefinition.Instances
        Get
            Return _instances
        End Get
    End Property
    Public ReadOnly Property Proxies As IEnumerable(Of IReadOnlyTextureInstance) Implements ITextureDefinition.Proxies
        Get
            Return _proxyInstances
        End Get
    End Property
    Public ReadOnly Property IsLoaded As Boolean
        Get
            Return _reference.Data IsNot Nothing
        End Get
    End Property
    Public ReadOnly Property DuplicateIdCheck As DuplicateIdCheck
        Get
            Return _duplicateIdCheck
        End Get
    End Property
    Public ReadOnly Property ProxyBulkDataOffset As Long Implements ITextureDefinition.ProxyBulkDataOffset
        Get
            Return _proxyBulkDataOffset
        End Get
    End Property
    ''' <summary>
    ''' Every instance is remapped first, then the definition id follows the reference's new id.
    ''' </summary>
    Public Sub RemapId(suffix As Integer) Implements ITextureDefinition.RemapId
        For Each instance In _instances
            instance.RemapId(suffix)
        Next

        _id = _reference.Id
    End Sub
    ''' <summary>
    ''' Needs the reference data to be loaded, since Data is read without a null check.
    ''' </summary>
    Public Function GetStorageName() As String Implements ITextureDefinition.GetStorageName
        'Why is this needed?
        'Some game (MGS V & Death Stranfing) stores mipmap in local package (if unique) or TFC (if present in multiple packages)
        'However, it may be tagged as Multi-Texture or even EMT (if shared amongst packages with same namespace)
        'In this case the patched package contains its own copy of the texture = defined as proxy
        'However, mipmap data are stored within the TFC
        'So we want advanced tools to reflect the storage as TFC = local package
        'So that when using compare, we are able to find the data if (for example) the TFC is modified/replaced.
        Dim storageName As String = _reference.Data.TFC
        If Proxies.Any AndAlso storageName = UConstants.LocalStorageName Then storageName = UConstants.LocalStorageAsExternalPackageName

        Return storageName
    End Function
    Public Function IsSourceTextureMatch(proxyTextureId As IObjectIdentifier, bulkDataOffset As Long) As Boolean Implements ITextureDefinition.IsSourceTextureMatch
        Return _instances.Any(Function(x) x.IsSourceTextureMatch(proxyTextureId, bulkDataOffset))
    End Function
    ''' <summary>
    ''' Tests run cheapest first, and each runs only while the result is still None. Modes are
    ''' compared by their numeric order.
    ''' </summary>
    Public Function CheckDuplicateId(instance As ITextureInstance, resolver As IExternalStorageResolver, duplicateIdCheckMode As DuplicateIdCheckMode) As DuplicateIdCheck Implements ITextureDefinition.CheckDuplicateId
        Dim check As DuplicateIdCheck = DuplicateIdCheck.None

        'Analyze the mode
        If duplicateIdCheckMode > DuplicateIdCheckMode.None Then
            'Simple checks: Aspect ratio & PixelFormat
            'Check from lowest to highest cost operations

            'Check aspect ratio coherency
            If check = DuplicateIdCheck.None Then
                If instance.AspectRatio <> _reference.AspectRatio Then check = DuplicateIdCheck.Error
            End If

            'Check Pixel format coherency
            If check = DuplicateIdCheck.None Then
                If instance.Texture.PixelFormatName <> _reference.Texture.PixelFormatName Then check = DuplicateIdCheck.Error
            End If
        End If

        If check = DuplicateIdCheck.None AndAlso duplicateIdCheckMode >= DuplicateIdCheckMode.MipmapProperties Then
            'Storage type
            If check = DuplicateIdCheck.None Then
                If instance.GetStorageType <> _reference.GetStorageType Then check = DuplicateIdCheck.Error
            End If

            'Check mipmap count coherency
            If check = DuplicateIdCheck.None Then
                Dim instanceMips As IEnumerable(Of IMipmapAdapter) = instance.GetMips
                Dim referenceMips As IEnumerable(Of IMipmapAdapter) = _reference.GetMips
                ' Compares whether each side has mips at all, not the counts.
                If instanceMips.Any <> referenceMips.Any Then
                    'One has mips, the other not
                    check = DuplicateIdCheck.Error
                ElseIf instanceMips.Count = 1 <> (referenceMips.Count = 1) Then
                    'One is a multi texture, not the other
                    check = DuplicateIdCheck.Error
                ElseIf instanceMips.Count = 1 AndAlso referenceMips.Count = 1 Then
                    'Check resolution in case of single mipmap
                    If _reference.GetActualSizeX <> instance.GetActualSizeX Then
                        check = DuplicateIdCheck.Error
                    End If
                End If
            End If
        End If

        ' Checksums run only in ImageDataCheckSum mode, on a same-size mip pair; with no such pair
        ' the result stays None. A mismatch gives Checksum rather than Error.
        If check = DuplicateIdCheck.None AndAlso duplicateIdCheckMode = DuplicateIdCheckMode.ImageDataCheckSum Then
            Dim mm As MipMatch = GetMatchingMips(_reference, instance, Function(x) x.UncompressedSize <= 2048)
            If mm IsNot Nothing Then
                Dim refChecksum As String = mm.RefMip.GetImageDataChecksum(resolver, True, 2048)
                Dim instChecksum As String = mm.InstMip.GetImageDataChecksum(resolver, True, 2048)
                If String.Compare(refChecksum, instChecksum) <> 0 Then check = DuplicateIdCheck.Checksum
            End If
        End If

        Return check
    End Function
    ''' <summary>
    ''' The severity only ever rises; lower values are ignored.
    ''' </summary>
    Public Sub SetDuplicateCheck(value As DuplicateIdCheck) Implements ITextureDefinition.SetDuplicateCheck
        If value > _duplicateIdCheck Then _duplicateIdCheck = value
    End Sub
    ''' <summary>
    ''' Equal widths keep the current reference, since the test is strictly greater.
    ''' </summary>
    Public Sub AddInstance(instance As ITextureInstance) Implements ITextureDefinition.AddInstance
        'We put the greatest one in reference
        If instance.GetActualSizeX > _reference.GetActualSizeX Then
            _reference = instance
            _reference.ClearMipData() 'Avoid using instance data for the one stored in reference
        Else
            instance.ClearMipData()
        End If

        instance.IsMultiInstance = True
        ' The new instance gets the definition's current result; instances added earlier keep the
        ' value they got then.
        instance.DuplicateIdCheck = _duplicateIdCheck
        _reference.IsMultiInstance = True

        _instances.Add(instance)
    End Sub
    ''' <summary>
    ''' Copies the other definition's instances in as proxies; that definition itself is not
    ''' changed.
    ''' </summary>
    Public Sub AddProxy(proxy As ITextureDefinition) Implements ITextureDefinition.AddProxy
        For Each proxyInst In proxy.Instances
            _proxyInstances.Add(proxyInst)
        Next
    End Sub
    ''' <summary>
    ''' The reference is also in _instances, so its mip data is cleared too once Reference.LoadData
    ''' returns.
    ''' </summary>
    Public Sub LoadData(resolver As IExternalStorageResolver, flagDuplicateIds As Boolean) Implements ITextureDefinition.LoadData
        'The data is always loaded from the reference instance
        If flagDuplicateIds Then
            Reference.LoadData(resolver, _duplicateIdCheck)
        Else
            ' Without flagging, the reference loads as if no duplicate had been found.
            Reference.LoadData(resolver, DuplicateIdCheck.None)
        End If


        'All other instances must clear their data because they are no longer useful
        _instances.ForEach(Sub(x) x.ClearMipData())
    End Sub
    ''' <summary>
    ''' Returns the match that ended the loop. That is the first same-size pair when there is no
    ''' filter, the first pair whose reference mip passes the filter, or else the last same-size
    ''' pair found. Returns Nothing if either side has no mips or no sizes match.
    ''' </summary>
    Private Function GetMatchingMips(ByVal reference As ITextureInstance, ByVal instance As ITextureInstance, Optional filter As Func(Of IMipmapAdapter, Boolean) = Nothing) As MipMatch
        Dim result As MipMatch = Nothing
        Dim refMips As IEnumerable(Of IMipmapAdapter) = _reference.GetMips
        Dim instMips As IEnumerable(Of IMipmapAdapter) = instance.GetMips
        If refMips.Any AndAlso instMips.Any Then
            'We take the first matching mipmap having same size
            Dim matches As New List(Of MipMatch)
            For Each refMip In refMips
                ' Sizes must match on both axes.
                Dim instMip As IMipmapAdapter = instMips.FirstOrDefault(Function(x) x.SizeX = refMip.SizeX AndAlso x.SizeY = refMip.SizeY)
                If instMip IsNot Nothing Then
                    matches.Add(New MipMatch(refMip, instMip))
                    If filter Is Nothing Then
                        Exit For
                    Else
                        If filter.Invoke(refMip) Then Exit For
                    End If
                End If
            Next

            result = matches.LastOrDefault
        End If

        Return result
    End Function
    Private Class MipMatch
        Public Sub New(refMip As IMipmapAdapter, instMip As IMipmapAdapter)
            Me.RefMip = refMip
            Me.InstMip = instMip
        End Sub
        Public Property RefMip As IMipmapAdapter
        Public Property InstMip As IMipmapAdapter
    End Class
End Class
End Namespace
