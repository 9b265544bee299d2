' Wraps a single object reference read from the stream as one array element and creates an
' ObjectReferenceAdapter over the package and that reference right after reading. Object-reference
' and port queries return, or delegate to, that one reference. ValueString resolves its text
' lazily through the package.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties.Arrays
    Public Class ObjectReference
        Inherits FileDataBase

        Private ReadOnly _package As IPackageAdapter
        ''' <summary>
        ''' Cache for ValueString; an empty string counts as unset.
        ''' </summary>
        Private _stringValue As String
        Private _value As UObjectReference

        Private _adapter As IObjectReferenceAdapter

        Public Sub New(package As IPackageAdapter)
            _package = package
        End Sub

        Public Overrides Function Port(ByVal originalProfile As IPackageProfile, ByVal targetProfile As IPackageProfile) As IEnumerable(Of String)
            Return _value.Port(originalProfile, targetProfile)
        End Function

        ''' <summary>
        ''' Exposes only the raw index of the reference, not the wrapper object.
        ''' </summary>
        Public ReadOnly Property Value As Int32
            Get
                Return _value.Index
            End Get
        End Property

        Public ReadOnly Property Adapter As IObjectReferenceAdapter
            Get
                Return _adapter
            End Get
        End Property

        Public ReadOnly Property ValueString As String
            Get
                If String.IsNullOrEmpty(_stringValue) Then
                    ' The package lookup is tried first. When it returns null or empty, the text
                    ' falls back to a message such as "Invalid object reference -3" for index -3.
                    _stringValue = _package.GetObjectReferenceString(_value.Index)
                    If String.IsNullOrEmpty(_stringValue) Then
                        _stringValue = String.Format("Invalid object reference " & _value.Index)
                    End If
                End If

                Return _stringValue
            End Get
        End Property

        Public ReadOnly Property Package As IPackageAdapter
            Get
                Return _package
            End Get
        End Property

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Return {_value}
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _value = New UObjectReference
            _value.Read(reader, profile)

            ' Built after the reference is read, so the adapter sees the parsed value.
            _adapter = New ObjectReferenceAdapter(_package, _value)


        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            _value.Write(writer, profile)
        End Sub

        ''' <summary>
        ''' The size comes from the reference itself, so it follows whatever the reference reports
        ''' for the given profile.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return _value.GetCalculatedLocalDataSize(profile)
        End Function
    End Class
End Namespace
