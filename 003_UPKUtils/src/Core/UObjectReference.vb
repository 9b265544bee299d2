' Wraps a single Int32 object index that is read and written as exactly four bytes under every
' profile. GetObjectReferences yields the instance itself, so a scan over a data tree can collect
' each reference and later change it in place through Update. Create and Clone build fresh
' instances with a given or copied index.
Imports System.Collections.Generic
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core

    Public Class UObjectReference : Inherits FileDataBase

        Private _index As Int32


        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            Return 4
        End Function

        Public Overrides Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
            Return {Me}
        End Function

        Public Shared Function Create(index As Integer) As UObjectReference
            Return New UObjectReference With {._index = index}
        End Function

        ''' <summary>
        ''' Changes this instance, so every holder of the same object writes the new index on its
        ''' next WriteData.
        ''' </summary>
        Public Sub Update(value As Integer)
            Me._index = value
        End Sub

        Public Function Clone() As UObjectReference
            Return New UObjectReference With {._index = Me._index}
        End Function


        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            _index = reader.ReadInt32()
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            writer.WriteInt32(_index)
        End Sub

    End Class

End Namespace
