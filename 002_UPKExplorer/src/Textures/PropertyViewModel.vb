' Wraps one object property adapter for display. Tag name, tag type, value text and support flag
' are read from the adapter on each access and are not cached.
Imports UPK.Utils.Adapters.Objects.Properties
Imports EVBENIA.Presentation

Namespace Textures
Public Class PropertyViewModel
   Inherits ViewModelBase


   Private _value As FObjectPropertyAdapterBase

   Public Sub New(value As FObjectPropertyAdapterBase)
      If value Is Nothing Then Throw New ArgumentNullException(NameOf(value))
      _value = value
   End Sub


   Public ReadOnly Property TagName As String
      Get
         Return _value.TagName
      End Get
   End Property

   Public ReadOnly Property TagType As String
      Get
         Return _value.TagType
      End Get
   End Property

   Public ReadOnly Property Value As String
      Get
         Return _value.ValueString
      End Get
   End Property

   Public ReadOnly Property IsSupported As Boolean
      Get
         Return _value.IsSupported
      End Get
   End Property


   Protected Overrides Sub OnDispose()
      ' After disposal the adapter reference is gone, so reading any property throws.
      _value = Nothing
      MyBase.OnDispose()
   End Sub

End Class
End Namespace
