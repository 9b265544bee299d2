Imports UPK.Utils.BinaryExports
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace GamePatches
''' <summary>
''' Object update.
''' </summary>
''' <seealso cref="FileDataBase" />
Public Class ObjectUpdate
    Inherits FileDataBase

    Private _objectExportIndex As Integer
    Private _localOffsetRecords As IEnumerable(Of ILocalOffsetRecord) = {}
    Private _serializeData As Byte()

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ObjectUpdate" /> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="ObjectUpdate" /> class.
    ''' </summary>
    ''' <param name="objectExportIndex">The object export index.</param>
    ''' <param name="localOffsetRecords">The local offset records.</param>
    ''' <param name="serializeData">The serialized data.</param>
    Public Sub New(objectExportIndex As Integer, localOffsetRecords As IEnumerable(Of ILocalOffsetRecord), serializeData As Byte())
        ' The arguments are stored as given, with no null checks. Write and the size calculation
        ' need a non-null data array and non-null records.
        _objectExportIndex = objectExportIndex
        _localOffsetRecords = localOffsetRecords
        _serializeData = serializeData
    End Sub

    ''' <summary>
    ''' Gets the object export index.
    ''' </summary>
    Public ReadOnly Property ObjectExportIndex As Integer
        Get
            Return _objectExportIndex
        End Get
    End Property

    ''' <summary>
    ''' Gets the local offset records.
    ''' </summary>
    Public ReadOnly Property LocalOffsetRecords As IEnumerable(Of ILocalOffsetRecord)
        Get
            Return _localOffsetRecords
        End Get
    End Property

    ''' <summary>
    ''' Gets the serialized data.
    ''' </summary>
    Public ReadOnly Property SerializedData As Byte()
        Get
            Return _serializeData
        End Get
    End Property

    ''' <summary>
    ''' The layout is: an Int32 export index, an Int32 record count, the records, then an Int32 data
    ''' length and the data bytes.
    ''' </summary>
    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        _objectExportIndex = reader.ReadInt32()

        Dim locRecCount As Integer = reader.ReadInt32()
        ' A record count of zero or less reads no records.
        For i As Integer = 0 To locRecCount - 1
            Dim locRec As New LocalOffsetRecord()
            locRec.Read(reader, profile)
            _localOffsetRecords = _localOffsetRecords.Append(locRec).ToArray()
        Next

        Dim dataLength As Integer = reader.ReadInt32()
        ' Exactly dataLength bytes are read, so the stream ends up at the start of the next
        ' update.
        _serializeData = reader.ReadBytes(dataLength)
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        writer.WriteInt32(_objectExportIndex)

        writer.WriteInt32(_localOffsetRecords.Count)
        For i As Integer = 0 To _localOffsetRecords.Count - 1
            _localOffsetRecords.ElementAt(i).Write(writer, profile)
        Next

        ' After the default constructor, _serializeData stays Nothing until ReadData runs, so
        ' writing before a read fails here.
        writer.WriteInt32(_serializeData.Length)
        writer.WriteBytes(_serializeData)
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        ' The 8 covers the export index and the record count, and the 4 covers the data-length
        ' prefix. For example, no records and 10 data bytes give 8 + 0 + 4 + 10 = 22.
        Return 0 +
            8 +
            _localOffsetRecords.Sum(Function(x) x.GetCalculatedLocalDataSize(profile)) +
            4 +
            _serializeData.Length
    End Function
End Class
End Namespace
