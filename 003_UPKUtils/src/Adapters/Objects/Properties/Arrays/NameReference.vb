' Wraps a single name index read from the stream as one array element and pairs it with a name
' adapter that the factory builds right after reading. Name-index and port queries return, or
' delegate to, that one index. ValueString resolves the text lazily through the name provider, so
' ReadData must have run before it is used.
Imports System.Collections.Generic
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties.Arrays
    Public Class NameReference
        Inherits FileDataBase

        Private ReadOnly _names As INameArrayAdapter
        Private ReadOnly _adapterFactory As IAdapterFactory
        ''' <summary>
        ''' Cache for ValueString. An empty string counts as unset, so the text is resolved again on
        ''' each access until a non-empty value has been stored.
        ''' </summary>
        Private _stringValue As String
        Private _value As Core.UNameIndex

        Private _adapter As INameAdapter

        Public Sub New(names As INameArrayAdapter, adapterFactory As IAdapterFactory)
            _names = names
            _adapterFactory = adapterFactory
        End Sub

        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of Core.UNameIndex)
            Return {_value}
        End Function

        Public Overrides Function Port(ByVal originalProfile As IPackageProfile, ByVal targetProfile As IPackageProfile) As IEnumerable(Of String)
            Return _value.Port(originalProfile, targetProfile)
        End Function

        Public ReadOnly Property Adapter As INameAdapter
            Get
                Return _adapter
            End Get
        End Property

        Public ReadOnly Property ValueString As String
            Get
                ' The text is resolved once. A known index takes the adapter's text, and an
                ' unknown one yields a fallback message such as "Invalid name index 42" for index
                ' 42.
                If String.IsNullOrEmpty(_stringValue) Then
                    If _names.NameProvider.HasIndex(_value.NameIndex) Then
                        _stringValue = _adapter.ToString()
                    Else
                        _stringValue = String.Format("Invalid name index " & _value.NameIndex)
                    End If
                End If

                Return _stringValue

            End Get
        End Property

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _value = New Core.UNameIndex
            _value.Read(reader, profile)

            ' The adapter is rebuilt on each read, so it reflects the index that was just parsed.
            _adapter = _adapterFactory.CreateNameAdapter(_value)
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            _value.Write(writer, profile)
        End Sub

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return _value.GetCalculatedLocalDataSize(profile)
        End Function
    End Class
End Namespace
