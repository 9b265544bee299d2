' Describes a named region of uncompressed package data by its start and end offsets. FromOffsets
' fills the private fields through an object initializer, because the public properties are
' read-only.
Imports UPK.Utils.IO

Namespace Packages.Info
Public Class PackageDataInfo
    Implements IPackageDataInfo

    Private _UncompressedDataRange As IDataRange
    Private _Name As String

    Public ReadOnly Property UncompressedDataRange As IDataRange Implements IPackageDataInfo.UncompressedDataRange
        Get
            Return _UncompressedDataRange
        End Get
    End Property
    Public ReadOnly Property Name As String Implements IPackageDataInfo.Name
        Get
            Return _Name
        End Get
    End Property

    Public Shared Function FromOffsets(startOffset As Long, endOffset As Long, name As String) As PackageDataInfo
        Return New PackageDataInfo() With {
            ._UncompressedDataRange = DataRange.FromOffsets(startOffset, endOffset),
            ._Name = name
        }
    End Function

End Class
End Namespace
