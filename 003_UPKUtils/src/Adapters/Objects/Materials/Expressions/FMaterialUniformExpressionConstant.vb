' Stores a constant as a linear color followed by one type byte. Read and write use that order,
' and the size is the color's calculated size plus one byte.
Imports UPK.Utils.Core
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Adapters.Objects.Materials.Expressions
    Public Class FMaterialUniformExpressionConstant
        Inherits ExpressionBase

        Private ReadOnly _adapterFactory As IAdapterFactory

        Private _value As FLinearColor
        ''' <summary>
        ''' A raw byte that is written back exactly as read; nothing here interprets it.
        ''' </summary>
        Private _valueType As Byte

        Public Sub New(name As INameAdapter, adapterFactory As IAdapterFactory)
            MyBase.New(name)
            _adapterFactory = adapterFactory
        End Sub

        Protected Overrides Function GetCalculatedExpressionDataSize(profile As IPackageProfile) As Long
            Return _value.GetCalculatedLocalDataSize(profile) + 1L
        End Function

        Protected Overrides Sub ReadExpressionData(reader As IUBinaryReader, profile As IPackageProfile)
            _value = New FLinearColor
            _value.Read(reader, profile)
            _valueType = reader.ReadByte()
        End Sub

        Protected Overrides Sub WriteExpressionData(writer As IUBinaryWriter, profile As IPackageProfile)
            _value.Write(writer, profile)
            writer.WriteByte(_valueType)
        End Sub

    End Class
End Namespace
