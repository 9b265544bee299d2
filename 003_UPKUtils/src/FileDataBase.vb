' Base for binary package records that a package profile can read, write and size. Read notes
' where the reader started and lets the subclass parse through ReadData. EndRead then stores the
' measured byte range, marks the object loaded and checks the measured length against the
' calculated size. Write mirrors this: WriteData emits the bytes and their length is checked
' against GetCalculatedLocalDataSize, so a subclass's size calculation must match its layout
' exactly. Hooks for offsets, names, references and porting default to doing nothing or returning
' empty.
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

''' <summary>
''' File data base class.
''' </summary>
Public MustInherit Class FileDataBase
    Implements IFileData

    ''' <summary>
    ''' Set only by EndRead. ClearData leaves it untouched.
    ''' </summary>
    Private _byteRange As DataRange
    Private _isLoaded As Boolean

    Public MustOverride Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long Implements IFileData.GetCalculatedLocalDataSize
    Protected MustOverride Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)

    ''' <summary>
    ''' Measured byte range.
    ''' This value is set after reading/parsing the file data, not before.
    ''' </summary>
    Public ReadOnly Property MeasuredByteRange As DataRange Implements IFileData.MeasuredByteRange
        Get
            Return _byteRange
        End Get
    End Property

    Public ReadOnly Property IsLoaded As Boolean Implements IFileData.IsLoaded
        Get
            Return _isLoaded
        End Get
    End Property

    Public Overridable Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile) Implements IFileData.ShiftLocalOffsets

    End Sub

    Public Overridable Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord) Implements IFileData.GetLocalOffsetRecords
        ' Records without local offsets, names or object references can rely on these empty
        ' defaults.
        Return {}
    End Function

    Public Overridable Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex) Implements IFileData.GetNameIndices
        Return {}
    End Function

    Public Overridable Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference) Implements IFileData.GetObjectReferences
        Return {}
    End Function

    Public Overridable Sub Read(reader As IUBinaryReader, profile As IPackageProfile) Implements IFileData.Read
        Dim startOffset As Long = reader.Position
        ReadData(reader, profile)
        EndRead(startOffset, reader.Position, profile)
    End Sub

    Public Sub Write(writer As IUBinaryWriter, profile As IPackageProfile) Implements IFileData.Write
        Dim startOffset = writer.Position
        WriteData(writer, profile)

        Dim writeSize As Long = writer.Position - startOffset
        Dim calculatedSize As Long = GetCalculatedLocalDataSize(profile)
        Validation.ValidateWriteSize(Me.GetType(), writeSize, calculatedSize)
    End Sub

    Public Overridable Sub ClearData() Implements IFileData.ClearData
        _isLoaded = False
    End Sub

    Public Overridable Sub ClearPositions() Implements IFileData.ClearPositions

    End Sub

    Public Overridable Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String) Implements IFileData.Port
        Return {}
    End Function

    Protected Sub ThrowPortUnsupportedException(originalProfile As IPackageProfile, targetProfile As IPackageProfile, incompatibleOptionName As String)
        Throw New NotSupportedException($"Cannot convert {Me.GetType().Name} from v{originalProfile.Id} to v{targetProfile.Id} due to incompatible option '{incompatibleOptionName}'")
    End Sub

    ''' <summary>
    ''' Read validation goes through this hook, so a subclass whose read size differs from its
    ''' written size can override it.
    ''' </summary>
    Protected Overridable Function GetCalculatedReadSize(profile As IPackageProfile) As Long
        Return GetCalculatedLocalDataSize(profile)
    End Function

    Protected Sub EndRead(startOffset As Long, endOffset As Long, profile As IPackageProfile)
        _isLoaded = True
        ' The end offset is one past the last byte read. For example, a read starting at 100 that
        ' leaves the reader at 112 covers bytes 100 through 111.
        _byteRange = DataRange.FromOffsets(startOffset, endOffset - 1)
        Dim calculatedSize As Long = GetCalculatedReadSize(profile)
        Validation.ValidateReadSize(Me.GetType(), _byteRange.Size, calculatedSize)
    End Sub

    Protected Overridable Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
        ' A subclass that never overrides this throws from Write before any size check.
        Throw New NotImplementedException($"Write data not implemented for {Me.GetType().Name}")
    End Sub

End Class
