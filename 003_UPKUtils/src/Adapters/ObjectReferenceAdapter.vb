' Wraps a raw object reference from a package and decodes its signed index against the package's
' export and import tables. Zero is the null reference, a positive value n points at export n-1,
' and a negative value -n points at import n-1. Resolve works out the type, table position, name
' and display text on first use and stores them in private fields until Update clears the cached
' flag. Validate and the texture checks throw InvalidOperationException for out-of-range indices,
' whereas Resolve stores a placeholder name for them.
Imports UPK.Utils.Core
Imports UPK.Utils.PackageProfiles

Namespace Adapters
Public Class ObjectReferenceAdapter
    Implements IObjectReferenceAdapter
    Private ReadOnly _package As IPackageHeaderAdapter
    Private _value As UObjectReference
    ''' <summary>
    ''' Tells whether the fields below still match _value; Update clears it and Resolve sets it.
    ''' </summary>
    Private _isResolved As Boolean

    Private _referenceType As ReferenceType
    Private _referenceIndex As Integer
    Private _referenceName As String
    Private _rootClass As IObjectReferenceAdapter

    ''' <summary>
    ''' Display text obtained from the package by Resolve and returned by ToString.
    ''' </summary>
    Private _description As String

    Public Sub New(package As IPackageHeaderAdapter, value As UObjectReference)
        If package Is Nothing Then
            Throw New ArgumentNullException("package")
        End If
        If value Is Nothing Then
            Throw New ArgumentNullException("value")
        End If

        _package = package
        _value = value
    End Sub

    Public ReadOnly Property ReferenceType As ReferenceType Implements IObjectReferenceAdapter.ReferenceType
        Get
            Resolve()
            Return _referenceType
        End Get
    End Property

    Public ReadOnly Property Index As Integer Implements IObjectReferenceAdapter.Index
        Get
            Resolve()
            Return _referenceIndex
        End Get
    End Property

    Public ReadOnly Property ReferenceName As String Implements IObjectReferenceAdapter.ReferenceName
        Get
            Resolve()
            Return _referenceName
        End Get
    End Property

    Public ReadOnly Property IsNull As Boolean Implements IObjectReferenceAdapter.IsNull
        Get
            ' Reads the raw index directly, so unlike the other properties it never triggers
            ' Resolve.
            Return (_value.Index = 0)
        End Get
    End Property

    Public ReadOnly Property Value As UObjectReference Implements IObjectReferenceAdapter.Value
        Get
            Return _value
        End Get
    End Property

    Public ReadOnly Property ReferenceGroupPath As String Implements IObjectReferenceAdapter.ReferenceGroupPath
        Get
            Resolve()
            ' Only exports yield a group path; imports and the null reference fall back to the
            ' resolved name, which is UConstants.Null for index zero.
            If _referenceType = ReferenceType.Export Then
                Return _package.ObjectExports(_referenceIndex).GroupPath
            End If

            Return _referenceName
        End Get
    End Property

    Public Sub Update(reference As Integer) Implements IObjectReferenceAdapter.Update
        ' Changes the wrapped reference object in place rather than replacing it, then clears the
        ' flag so the next read decodes the new index.
        _value.Update(reference)
        _isResolved = False
    End Sub

    Public Sub Update(value As Core.UObjectReference) Implements IObjectReferenceAdapter.Update
        _value = value
        _isResolved = False
    End Sub

    Public Sub Validate() Implements IObjectReferenceAdapter.Validate
        If _value.Index > 0 Then
            If _value.Index - 1 >= _package.ObjectExports.Count() Then
                Throw New InvalidOperationException($"Invalid object export reference {_value.Index - 1}")
            End If

        ElseIf _value.Index < 0 Then
            ' Widened to Long before negating so Integer.MinValue cannot overflow; for example
            ' index -3 gives import position 2.
            Dim importIndex As Long = -CLng(_value.Index) - 1
            If importIndex >= _package.ObjectImports.Count() Then
                Throw New InvalidOperationException($"Invalid object import reference {importIndex}")
            End If
        End If
    End Sub

    Public Sub ValidateIsTexture() Implements IObjectReferenceAdapter.ValidateIsTexture
        ValidateIsClassName(UConstants.MaterialTextureReferenceClassNames, "texture")
    End Sub

    Public Sub ValidateIsTextureSet() Implements IObjectReferenceAdapter.ValidateIsTextureSet
        ValidateIsClassName(UConstants.MaterialTextureSetReferenceClassNames, "texture set")
    End Sub

    Public Sub ValidateIsTextureCube() Implements IObjectReferenceAdapter.ValidateIsTextureCube
        ValidateIsClassName(UConstants.MaterialTextureCubeReferenceClassNames, "texture cube")
    End Sub

    Public Overrides Function ToString() As String
        Resolve()
        Return _description
    End Function

    Private Sub ValidateIsClassName(validClassnames As IEnumerable(Of String), expectedClassname As String)
        Validate()

        ' A null reference passes every class-name check, because only non-zero indices are looked
        ' up.
        If _value.Index <> 0 Then
            Dim classname As String = _package.GetClassname(_value)
            If Not validClassnames.Contains(classname) Then
                Throw New InvalidOperationException($"Invalid classname '{classname}' for {expectedClassname} reference")
            End If
        End If
    End Sub

    Private Sub Resolve()
        ' Clears the cached result whenever _referenceIndex differs from the raw index of _value,
        ' so the decoding below runs again.
        If _referenceIndex <> _value.Index Then
            _isResolved = False
        End If

        If _isResolved Then
            Exit Sub
        End If

        If _value.Index = 0 Then
            _referenceType = ReferenceType.None
            _referenceIndex = 0
            _referenceName = UConstants.Null
        ElseIf _value.Index > 0 Then
            _referenceType = ReferenceType.Export

            ' Exports are stored one-based in the raw value: index 3 gives export position 2.
            _referenceIndex = _value.Index - 1
            If _referenceIndex >= _package.ObjectExports.Count Then
                ' An out-of-range export does not throw here; it is recorded as a placeholder name
                ' instead.
                _referenceName = $"ObjectExports[{_referenceIndex}]: Out of range"
            Else
                Dim export As IObjectExportAdapter = _package.ObjectExports(_referenceIndex)
                _referenceName = export.ObjectName.ToString()
            End If
        Else
            _referenceType = ReferenceType.Import

            ' Imports are encoded as -(position+1): index -1 gives position 0, index -5 gives
            ' position 4.
            _referenceIndex = -(_value.Index + 1)
            If _referenceIndex >= _package.ObjectImports.Count Then
                _referenceName = $"ObjectImports[{_referenceIndex}]: Out of range"
            Else
                Dim import As IObjectImportAdapter = _package.ObjectImports(_referenceIndex)
                _referenceName = import.Name.ToString()
            End If
        End If

        ' The description is fetched from the package for every index, including zero and
        ' out-of-range ones.
        _description = _package.GetObjectReferenceString(_value.Index)

        _isResolved = True
    End Sub
End Class
End Namespace
