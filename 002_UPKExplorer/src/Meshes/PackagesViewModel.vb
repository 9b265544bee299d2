' Holds the relative path file names of the given packages, sorted and copied into an array once
' at construction.
Imports System.Collections.Generic
Imports System.Linq

Imports EVBENIA.Presentation
Imports UPK.Utils
Imports UPK.Utils.Adapters

Namespace Meshes

  Public Class PackagesViewModel
    Inherits ViewModelBase

#Region "Fields"
    Private _Packages As IEnumerable(Of String)
#End Region

#Region "Constructors"
    Public Sub New(packages As IEnumerable(Of IPackageAdapter))
      ' OrderBy uses the default string comparer for the current culture; a null packages argument
      ' makes Select throw here.
      _Packages = packages.Select(Function(x) x.RelativePathFileName).OrderBy(Function(x) x).ToArray()
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Packages As IEnumerable(Of String)
      Get
        Return _Packages
      End Get
    End Property
#End Region

#Region "Public Methods"
#End Region

#Region "Private Methods"
#End Region

#Region "Overrides"
#End Region

  End Class

End Namespace
