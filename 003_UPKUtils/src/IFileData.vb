' Interface shared by readable and writable pieces of package data: load state, measured byte
' range, size calculation, reading and writing under a package profile, and offset shifting. It
' also covers clearing data and positions, listing local offset records, name indices and object
' references, and porting between an original profile and a target profile.
Imports UPK.Utils.BinaryExports
Imports UPK.Utils.Core
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Public Interface IFileData
    ReadOnly Property IsLoaded As Boolean
    ReadOnly Property MeasuredByteRange As DataRange
    Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
    Sub Read(reader As IUBinaryReader, profile As IPackageProfile)
    Sub Write(writer As IUBinaryWriter, profile As IPackageProfile)
    Sub ShiftLocalOffsets(increment As Long, profile As IPackageProfile)
    Sub ClearData()
    Sub ClearPositions()
    Function GetLocalOffsetRecords(profile As IPackageProfile) As IEnumerable(Of ILocalOffsetRecord)
    Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
    Function GetObjectReferences(profile As IPackageProfile) As IEnumerable(Of UObjectReference)
    Function Port(originalProfile As IPackageProfile, targetProfile As IPackageProfile) As IEnumerable(Of String)
End Interface
