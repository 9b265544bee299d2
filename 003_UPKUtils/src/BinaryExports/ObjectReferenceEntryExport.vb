Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace BinaryExports
    ''' <summary>
    ''' Describes one object reference used by exported object data: an integer index plus the
    ''' referenced object's name and class name. It is stored as a 4-byte index followed by two
    ''' FStrings, name first. The size calculation, ReadData and WriteData all follow this same
    ''' field order, so changing one of them means changing all three. ToString shows only the two
    ''' strings.
    ''' </summary>
    <DebuggerDisplay("{ToString()}")>
    Public Class ObjectReferenceEntryExport
        Inherits FileDataBase

        Private _index As Integer
        Private _objectName As FString
        Private _objectClassName As FString

        Public Sub New()

        End Sub

        Public Sub New(index As Integer, objectName As FString, objectClassName As FString)

            _index = index
            _objectName = objectName
            _objectClassName = objectClassName

        End Sub

        Public ReadOnly Property Index As Integer
            Get
                Return _index
            End Get
        End Property

        Public ReadOnly Property ObjectName As String
            Get
                Return _objectName.ToString()
            End Get
        End Property

        Public ReadOnly Property ClassName As String
            Get
                Return _objectClassName.ToString()
            End Get
        End Property

        ''' <summary>
        ''' The size is the 4-byte index plus both strings' reported sizes; e.g. strings reporting
        ''' 10 and 14 bytes give 4 + 10 + 14 = 28.
        ''' </summary>
        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long

            Return 4 + _objectName.GetCalculatedLocalDataSize(profile) + _objectClassName.GetCalculatedLocalDataSize(profile)

        End Function

        ''' <summary>
        ''' Both strings are freshly allocated before reading, so a reused instance never keeps
        ''' values from an earlier read.
        ''' </summary>
        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

            _index = reader.ReadInt32(IODataType.Any)
            _objectName = New FString()
            _objectName.Read(reader, profile)

            _objectClassName = New FString()
            _objectClassName.Read(reader, profile)

        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)

            writer.WriteInt32(_index)
            _objectName.Write(writer, profile)
            _objectClassName.Write(writer, profile)

        End Sub

        ''' <summary>
        ''' Shows the name and class only, leaving out the index, unlike NameEntryExport.ToString.
        ''' </summary>
        Public Overrides Function ToString() As String
            Return $"{_objectName} ({_objectClassName})"
        End Function

    End Class
End Namespace
