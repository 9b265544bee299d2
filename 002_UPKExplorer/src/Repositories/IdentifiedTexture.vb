' Groups texture definitions that share one lower-cased object name, starting from the definition
' given to the constructor. AddInstance tries each existing definition in order and attaches the
' instance to the first one whose duplicate-id check reports no conflict. Otherwise it adds a new
' definition carrying the most severe check seen. AddProxyInstance instead groups instances by
' proxy bulk data offset, starting a new definition when no existing one has that offset.
Imports UPK.Utils.Adapters
Imports UPK.Utils.ExternalStorages

Namespace Repositories
Public Class IdentifiedTexture
    Private ReadOnly _definitions As New List(Of ITextureDefinition)
    Private ReadOnly _objectNameLowerCase As String

    Public Sub New(definition As ITextureDefinition)
        If definition Is Nothing Then Throw New ArgumentNullException("definition")
        _objectNameLowerCase = definition.Reference.Texture.ObjectId.ObjectLowerCaseName
        _definitions.Add(definition)
    End Sub
    Public ReadOnly Property ObjectNameLowerCase As String
        Get
            Return _objectNameLowerCase
        End Get
    End Property
    Public ReadOnly Property Definitions As IEnumerable(Of ITextureDefinition)
        Get
            Return _definitions
        End Get
    End Property
    Public Sub RemoveDefinition(definition As ITextureDefinition)
        _definitions.Remove(definition)
    End Sub
    Public Sub AddInstance(instance As ITextureInstance, resolver As IExternalStorageResolver, duplicateIdCheckMode As DuplicateIdCheckMode)
        Dim instanceAdded As Boolean = False

        'Analyze the mode
        Dim duplicateCheck As DuplicateIdCheck = DuplicateIdCheck.None

        'Check existing definitions: we want to find the best match for the texture instance
        For Each existingTextureDefinition In _definitions
            'Check instance id coherency
            Dim check As DuplicateIdCheck = existingTextureDefinition.CheckDuplicateId(instance, resolver, duplicateIdCheckMode)

            'Ovewrite the current mode as it gets more severe
            If check > duplicateCheck Then duplicateCheck = check

            'Overwrite the definition duplicate check
            existingTextureDefinition.SetDuplicateCheck(duplicateCheck)

            ' Every definition visited, including the matching one, has already received the
            ' running severity through SetDuplicateCheck. The first clean match ends the search.
            If check = DuplicateIdCheck.None Then
                existingTextureDefinition.AddInstance(instance)
                instanceAdded = True
                Exit For
            End If
        Next

        ' When every definition conflicts, or the list is empty after removals, the instance
        ' starts a new definition tagged with the most severe check found.
        If Not instanceAdded Then
            Dim definition As New TextureDefinition(instance, duplicateCheck)
            _definitions.Add(definition)
        End If
    End Sub
    Public Sub AddProxyInstance(proxyId As String, bulkDataOffset As Long, instance As ITextureInstance)
        Dim added As Boolean = False

        ' Matching uses the offset alone. proxyId is used only when a new definition is created.
        Dim dataInstance As ITextureDefinition = _definitions.FirstOrDefault(Function(x) x.ProxyBulkDataOffset = bulkDataOffset)
        If dataInstance IsNot Nothing Then
            dataInstance.AddInstance(instance)
            added = True
        End If

        'We have multiple instances with same id
        If Not added Then
            Dim definition As New TextureDefinition(proxyId, bulkDataOffset, instance)
            _definitions.Add(definition)
        End If
    End Sub
End Class
End Namespace
