Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace GamePatches
''' <summary>
''' Table entry update.
''' </summary>
Public Class TableEntryUpdate(Of TEntry As {New, IFileData})
    Inherits FileDataBase

    Private _index As Integer
    Private _value As TEntry
    Private _isNew As Boolean

    ''' <summary>
    ''' Initializes a new instance of the <see cref="TableEntryUpdate(Of TEntry)"/> class.
    ''' </summary>
    Public Sub New()
    End Sub

    ''' <summary>
    ''' Initializes a new instance of the <see cref="TableEntryUpdate(Of TEntry)"/> class.
    ''' </summary>
    ''' <param name="index">The index.</param>
    ''' <param name="value">The value.</param>
    ''' <param name="isNew">if set to <c>true</c> [is new].</param>
    Public Sub New(ByVal index As Integer, ByVal value As TEntry, ByVal isNew As Boolean)
        _index = index
        _value = value
        _isNew = isNew
    End Sub

    ''' <summary>
    ''' Gets the index.
    ''' </summary>
    Public ReadOnly Property Index As Integer
        Get
            Return _index
        End Get
    End Property

    ''' <summary>
    ''' Gets the value.
    ''' </summary>
    Public ReadOnly Property Value As TEntry
        Get
            Return _value
        End Get
    End Property

    ''' <summary>
    ''' Gets a value indicating whether this <see cref="TableEntryUpdate(Of TEntry)"/> is new.
    ''' </summary>
    Public ReadOnly Property IsNew As Boolean
        Get
            Return _isNew
        End Get
    End Property

    ''' <summary>
    ''' The layout is: an Int32 index, the entry's own data, then a single flag byte last.
    ''' </summary>
    Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
        _index = reader.ReadInt32()
        ' The New constraint on TEntry lets an empty entry be built here before it reads itself.
        _value = New TEntry()
        _value.Read(reader, profile)
        ' Any non-zero byte counts as True. WriteData always emits 1 or 0.
        _isNew = reader.ReadByte() <> 0
    End Sub

    Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        writer.WriteInt32(_index)
        _value.Write(writer, profile)

        Dim isNewValue As Byte = 0
        If _isNew Then isNewValue = 1
        writer.WriteByte(isNewValue)
    End Sub

    ''' <summary>
    ''' The update holds no positions of its own, so clearing is forwarded to the entry.
    ''' </summary>
    Public Overrides Sub ClearPositions()
        _value.ClearPositions()
    End Sub

    Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
        ' The 5 covers the 4-byte index and the 1-byte flag. For example, an entry of 16 bytes
        ' gives 21.
        Return 0 +
            5 +
            _value.GetCalculatedLocalDataSize(profile)
    End Function
End Class
End Namespace
