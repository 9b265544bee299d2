' Holds a reference into the package name table as an index plus an optional numeric suffix, and
' reads and writes it in the layout the package profile selects. The profile chooses between a
' plain Int32 index and one UInt32 that packs a 13-bit suffix over a 19-bit index, and separately
' says whether an Int32 suffix follows. The instance's HasSuffix flag can turn off that trailing
' suffix even when the profile has one. GetCalculatedLocalDataSize, ReadData and WriteData all
' test the same pair of conditions and must stay in step. GetNameIndices yields the instance
' itself, so scans for name indices over a data tree reach it.
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.PackageProfiles

Namespace Core

    Public Class UNameIndex : Inherits FileDataBase

        Private _NameIndex As Int32
        Private _Suffix As Int32
        Private _HasSuffix As Boolean


        Public Sub New()
            ' Defaults to reading and writing the trailing Int32 suffix whenever the profile has
            ' one; setting it False before ReadData drops the suffix for that instance.
            HasSuffix = True
        End Sub

        Public Property NameIndex As Integer
            Get
                Return _NameIndex
            End Get
            Set(value As Integer)
                _NameIndex = value
            End Set
        End Property

        Public Property Suffix As Integer
            Get
                Return _Suffix
            End Get
            Set(value As Integer)
                _Suffix = value
            End Set
        End Property


        Public Property HasSuffix As Boolean
            Get
                Return _HasSuffix
            End Get
            Set(value As Boolean)
                _HasSuffix = value
            End Set
        End Property


        Public Overrides Function GetCalculatedLocalDataSize(profile As IPackageProfile) As Long
            ' Both the profile and the instance must allow the suffix: a profile with
            ' HasSuffixInt32 and an instance with HasSuffix False gives 4.
            If profile.UNameIndex.HasSuffixInt32 AndAlso HasSuffix Then
                Return 8
            Else
                Return 4
            End If
        End Function

        ''' <summary>
        ''' Unlike the instance size, this ignores HasSuffix, so it gives the size a
        ''' default-constructed instance would have.
        ''' </summary>
        Public Shared Function GetTheoreticalDataSize(profile As IPackageProfile) As Long
            If profile.UNameIndex.HasSuffixInt32 Then
                Return 8
            Else
                Return 4
            End If
        End Function


        Public Overrides Function ToString() As String
            ' Suffix is stored one above the displayed number, with 0 meaning none: NameIndex 12
            ' with Suffix 3 prints "@12_2", and with Suffix 0 prints "@12".
            If (_Suffix = 0) Then
                Return String.Format("@{0}", _NameIndex)
            Else
                Return String.Format("@{0}_{1}", _NameIndex, _Suffix - 1)
            End If
        End Function

        ''' <summary>
        ''' Return a List of itself.
        ''' Note that we're not returning the corresponding name in the name table, 
        ''' hence not all UNameIndex items in the list has a corresponding name in the name table.
        ''' </summary>
        Public Overrides Function GetNameIndices(profile As IPackageProfile) As IEnumerable(Of UNameIndex)
            Return {Me}
        End Function

        Public Function Clone() As UNameIndex
            Return New UNameIndex With {
                .NameIndex = NameIndex,
                .Suffix = Suffix,
                .HasSuffix = HasSuffix
            }
        End Function

        Protected Overrides Sub ReadData(reader As IUBinaryReader, profile As IPackageProfile)
            If Not profile.UNameIndex.IsSupported Then Throw New NotSupportedException(profile.UNameIndex.UnsupportedProfileMessage)

            ' The low 19 bits hold the index and the upper 13 bits the suffix: a packed value of
            ' (3 << 19) Or 42 gives Suffix 3 and NameIndex 42.
            If (profile.UNameIndex.Has13BitSuffix19BitOffset) Then
                Dim packedData As UInt32 = reader.ReadUInt32()
                _Suffix = packedData >> 19
                _NameIndex = packedData And &H7FFFF
            Else
                _NameIndex = reader.ReadInt32()
            End If

            ' Read after the index, so if a profile sets both flags, this Int32 overwrites any
            ' suffix unpacked above.
            If (profile.UNameIndex.HasSuffixInt32 AndAlso HasSuffix) Then
                _Suffix = reader.ReadInt32()
            End If
        End Sub

        Protected Overrides Sub WriteData(writer As IUBinaryWriter, profile As IPackageProfile)
            If Not profile.UNameIndex.IsSupported Then Throw New NotSupportedException(profile.UNameIndex.UnsupportedProfileMessage)

            If (profile.UNameIndex.Has13BitSuffix19BitOffset) Then
                ' The UInt32 conversions need non-negative values, and the index is not masked, so
                ' the index must stay below 2^19 (524288) and the suffix below 2^13 (8192) to read
                ' back the same.
                Dim nameValue As UInt32 = _NameIndex
                Dim suffixValue As UInt32 = _Suffix
                Dim packedValue As UInt32 = nameValue Or (suffixValue << 19)
                writer.WriteUInt32(packedValue)
            Else
                writer.WriteInt32(_NameIndex)
            End If

            ' Same order and conditions as ReadData, so a written value reads back unchanged.
            If (profile.UNameIndex.HasSuffixInt32 AndAlso HasSuffix) Then
                writer.WriteInt32(_Suffix)
            End If
        End Sub

    End Class

End Namespace
