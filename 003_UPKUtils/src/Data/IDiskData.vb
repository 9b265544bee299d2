Imports UPK.Utils.IO
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Data
    Public Interface IDiskData
        Inherits IFileData

#Region "Properties"
        ReadOnly Property DiskDataRange As IDataRange
        ''' <summary>
        ''' Where the data is stored, for display (e.g. a chunk or PSF entry name).
        ''' </summary>
        ReadOnly Property StorageName As String
#End Region

#Region "Methods"
        Sub AssignNextBlock(nextBlock As IDiskData)
        Sub UnassignNextBlock()
        ''' <summary>
        ''' shiftOffset is a signed Long, so a block can be moved back as well as forward.
        ''' </summary>
        Sub ShiftDiskOffset(shiftOffset As Long)
        Sub WriteDiskData(writer As IUBinaryWriter, profile As IPackageProfile)
#End Region

    End Interface
End Namespace
