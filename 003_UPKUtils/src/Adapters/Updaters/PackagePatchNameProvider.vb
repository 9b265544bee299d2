' Wraps a package name provider so that every name index from a patch is first translated through
' the reference remapper, then looked up in the package's own name table.
Imports UPK.Utils.BinaryExports

Namespace Adapters.Updaters

  Public Class PackagePatchNameProvider
    Implements INameProvider

    Private ReadOnly _provider As INameProvider
    Private ReadOnly _remapper As IReferenceRemapper

    Public Sub New(packageNameProvider As INameProvider, remapper As IReferenceRemapper)
      _provider = packageNameProvider
      _remapper = remapper
    End Sub

    Public Function HasIndex(nameIndex As Integer) As Boolean Implements INameProvider.HasIndex
      ' Only the incoming index is remapped; the wrapped provider answers for the remapped
      ' position.
      Return _provider.HasIndex(_remapper.GetRemappedNameIndex(nameIndex))
    End Function

    Public Function GetName(nameIndex As Integer) As String Implements INameProvider.GetName
      Return _provider.GetName(_remapper.GetRemappedNameIndex(nameIndex))
    End Function

  End Class

End Namespace
