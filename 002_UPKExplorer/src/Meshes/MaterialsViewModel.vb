' Exposes a mesh's unique material references as strings for display, read once in the
' constructor. If reading them throws, Materials stays Nothing and the exception message is
' exposed through ErrorMessage and HasError.
Imports System.Collections.Generic
Imports System.Linq

Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace Meshes

  Public Class MaterialsViewModel
    Inherits ViewModelBase

#Region "Fields"
    Private ReadOnly _value As IMeshAdapter

    Private _Materials As IEnumerable(Of String)
    Private _ErrorMessage As String
#End Region

#Region "Constructors"
    Public Sub New(value As IMeshAdapter)
      If (value Is Nothing) Then
        Throw New ArgumentNullException(NameOf(value))
      End If

      _value = value

      Try
        ' ToArray runs the query inside the Try, so failures during enumeration are caught here
        ' rather than when the view reads Materials.
        _Materials = value.GetUniqueMaterialReferences.Select(Function(x) x.ToString()).ToArray()
      Catch ex As Exception
        _ErrorMessage = ex.Message
      End Try
    End Sub
#End Region

#Region "Properties"
    Public ReadOnly Property Materials As IEnumerable(Of String)
      Get
        Return _Materials
      End Get
    End Property

    Public ReadOnly Property ErrorMessage As String
      Get
        Return _ErrorMessage
      End Get
    End Property

    Public ReadOnly Property HasError As Boolean
      Get
        Return Not String.IsNullOrEmpty(Me.ErrorMessage)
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
