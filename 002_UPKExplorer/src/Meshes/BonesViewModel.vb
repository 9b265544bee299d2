' Exposes a mesh adapter's bone name and its skeleton's bone names as read-only values for a view.
' It reads them once, in the constructor. If any read throws, the exception's message is kept, so
' the view can show HasError and ErrorMessage instead of the data.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports EVBENIA.Presentation
Imports UPK.Utils.Adapters
Imports UPK.Utils.Adapters.Objects.Meshes

Namespace Meshes
    Public Class BonesViewModel
        Inherits ViewModelBase

        Private ReadOnly _value As IMeshAdapter

        Public Sub New(value As IMeshAdapter)
            If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))

            _value = value

            ' The three reads run in order inside one Try. If the skeleton names throw, BoneName
            ' and HasBoneName stay set but SkeletonBoneNames stays Nothing. If GetBoneName throws,
            ' all three keep their defaults.
            Try
                _BoneName = value.GetBoneName()?.ToString()
                _HasBoneName = Not String.IsNullOrEmpty(BoneName)
                ' ToArray enumerates the names now, inside the Try, so an adapter failure is
                ' caught here rather than when the view enumerates the list later.
                _SkeletonBoneNames = value.GetSkeletonBoneNames().Select(Function(x) x.ToString()).ToArray()
            Catch ex As Exception
                _ErrorMessage = ex.Message
            End Try

        End Sub

        Private _HasBoneName As Boolean

        Public ReadOnly Property HasBoneName As Boolean
            Get
                Return _HasBoneName
            End Get
        End Property

        Private _BoneName As String

        Public ReadOnly Property BoneName As String
            Get
                Return _BoneName
            End Get
        End Property

        Private _SkeletonBoneNames As IEnumerable(Of String)

        Public ReadOnly Property SkeletonBoneNames As IEnumerable(Of String)
            Get
                Return _SkeletonBoneNames
            End Get
        End Property

        Private _ErrorMessage As String

        Public ReadOnly Property ErrorMessage As String
            Get
                Return _ErrorMessage
            End Get
        End Property

        ''' <summary>
        ''' True whenever the constructor caught an exception whose message is not empty.
        ''' </summary>
        Public ReadOnly Property HasError As Boolean
            Get
                Return Not String.IsNullOrEmpty(ErrorMessage)
            End Get
        End Property

    End Class
End Namespace
