' Holds a property whose payload is an FString. Every change to the string, from reading or from
' either update overload, recomputes the tag's PropertyDataSize. That keeps the tag's recorded
' length in line with the bytes WritePropertyData will emit.
Imports System.Collections.Generic
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Properties
    Public Class FObjectStrPropertyAdapter
        Inherits FObjectPropertyAdapterBase(Of FString)

        Public Sub New(package As IPackageAdapter, tag As Tags.IFObjectPropertyTagAdapter)
            MyBase.New(package, tag)
            _value = New FString()
        End Sub

        Public Overrides Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
            Return Value.Port(originalProfile, targetProfile)
        End Function

        Public ReadOnly Property Format As FStringFormat
            Get
                Return _value.Format
            End Get
        End Property

        Public Function GetStringDataSize(value As String, format As FStringFormat) As Integer
            Return _value.GetStringDataSize(value, format)
        End Function

        ''' <summary>
        ''' The string's byte length depends on its content and on the Unicode choice, so the tag
        ''' size is refreshed right after the update.
        ''' </summary>
        Public Sub UpdateStringValue(value As String, isUnicode As Boolean)
            _value.Update(value, isUnicode)
            UpdatePropertyDataSize()
        End Sub

        Public Sub UpdateStringValue(value As String)
            _value.Update(value)
            UpdatePropertyDataSize()
        End Sub

        ''' <summary>
        ''' The tag size is recomputed from the parsed string so later size calculations reflect
        ''' this value.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _value.Read(reader, profile)
            UpdatePropertyDataSize()
        End Sub

        Protected Overrides Sub WritePropertyData(writer As IUBinaryWriter, profile As IPackageProfile)
            _value.Write(writer, profile)
        End Sub

        ''' <summary>
        ''' The FString's size is computed with no profile passed in. The result, narrowed by CInt,
        ''' becomes the tag's payload length.
        ''' </summary>
        Private Sub UpdatePropertyDataSize()
            _tag.UpdatePropertyDataSize(CInt(_value.GetCalculatedLocalDataSize(Nothing)))
        End Sub
    End Class
End Namespace
