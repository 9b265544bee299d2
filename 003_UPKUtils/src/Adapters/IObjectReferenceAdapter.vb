' An object reference that reports whether it points at an export, an import or nothing, resolves
' its name and group path, and can be repointed or checked against texture kinds.
Imports UPK.Utils.Core

Namespace Adapters
    Public Interface IObjectReferenceAdapter
        ReadOnly Property ReferenceType As ReferenceType
        ReadOnly Property Index As Integer
        ReadOnly Property ReferenceName As String
        ReadOnly Property ReferenceGroupPath As String
        ReadOnly Property IsNull As Boolean
        ReadOnly Property Value As UObjectReference
        ''' <summary>
        ''' Update accepts either the raw integer reference or a full UObjectReference.
        ''' </summary>
        Sub Update(reference As Integer)
        Sub Update(value As UObjectReference)
        Sub Validate()
        Sub ValidateIsTexture()
        Sub ValidateIsTextureSet()
        Sub ValidateIsTextureCube()
    End Interface
End Namespace
