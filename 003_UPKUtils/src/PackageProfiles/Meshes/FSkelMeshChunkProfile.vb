' Works out, from one PackageProfileId, which optional fields a skeletal mesh chunk record carries
' and whether that layout can be read at all. The constructor first sets flags from FileVersion
' thresholds. It then lets the GameId switch add game-specific flags and decide support. Finally
' it forces non-support below version 297, whatever the game. Callers read the result through the
' read-only Has properties, and ArePropertiesEqual compares two profiles by those flags alone.
Imports UPK.Utils.PackageProfiles

Namespace PackageProfiles.Meshes
    ''' <summary>
    ''' Properties that would otherwise require version checks
    ''' </summary>
    Public Class FSkelMeshChunkProfile
        Inherits ProfileBase
        Implements IFSkelMeshChunkProfile

        ''' <summary>
        ''' Each flag is written only in the constructor and backs the read-only property of the
        ''' same name. A flag stays False unless a version threshold or a GameId case turns it on.
        ''' </summary>
        Private _HasNumRigidVerts As Boolean
        Private _HasNumSoftVerts As Boolean
        Private _HasMaxInfluences As Boolean
        Private _HasNumTexCoords As Boolean
        Private _HasFMesh3Unk4_MKArrayAfterSoftVerts As Boolean

        Public Sub New(profile As PackageProfileId)
            MyBase.New(profile, "FSkelMeshChunk")

            'FSkelMeshChunk
            If profile.FileVersion >= 333 Then
                _HasNumRigidVerts = True
                _HasNumSoftVerts = True
            End If
            If profile.FileVersion >= 362 Then
                _HasMaxInfluences = True
            End If

            IsSupported = False 'default

            Select Case profile.GameId
                ' Game cases here only add flags and never clear the version-derived ones, so
                ' these ids keep whatever the thresholds set and gain the extra array flag.
                Case GameId.MK_MortalKombatKompleteEdition_V472_L46,
                     GameId.MK_Injustice_V573_L49,
                     GameId.MK_MortalKombatX_V677_L157,
                     GameId.Injustice2_V732_L157,
                     GameId.MortalKombat11_v769L157
                    'FSkelMeshChunk
                    _HasFMesh3Unk4_MKArrayAfterSoftVerts = True

                    IsSupported = True

                Case GameId.GoWU_V835_L56
                    'FSkelMeshChunk
                    IsSupported = False


                Case GameId.ArmyOf2_V445_L79,
                     GameId.ArmyOf2_V482_L22,
                     GameId.ArmyOf2_V483_L4317
                    'Export compression and other changes
                    IsSupported = False


                Case GameId.Transformers_V511_L144,
                    GameId.Transformers_V511_L145,
                    GameId.Transformers_V537_L174,
                    GameId.Transformers_V846_L181_OverrideV566
                    _HasNumTexCoords = True
                    IsSupported = True


                Case Else
                    IsSupported = True

            End Select


            'Unsupported versions
            'Export compression and other changes
            If profile.FileVersion < 297 Then
                IsSupported = False
                SetUnsupportedProfileMessageVersionRange(0, 296)
            End If

        End Sub

        Public ReadOnly Property HasNumRigidVerts As Boolean Implements IFSkelMeshChunkProfile.HasNumRigidVerts
            Get
                Return _HasNumRigidVerts
            End Get
        End Property

        Public ReadOnly Property HasNumSoftVerts As Boolean Implements IFSkelMeshChunkProfile.HasNumSoftVerts
            Get
                Return _HasNumSoftVerts
            End Get
        End Property

        Public ReadOnly Property HasMaxInfluences As Boolean Implements IFSkelMeshChunkProfile.HasMaxInfluences
            Get
                Return _HasMaxInfluences
            End Get
        End Property

        Public ReadOnly Property HasNumTexCoords As Boolean Implements IFSkelMeshChunkProfile.HasNumTexCoords
            Get
                Return _HasNumTexCoords
            End Get
        End Property

        Public ReadOnly Property HasFMesh3Unk4_MKArrayAfterSoftVerts As Boolean Implements IFSkelMeshChunkProfile.HasFMesh3Unk4_MKArrayAfterSoftVerts
            Get
                Return _HasFMesh3Unk4_MKArrayAfterSoftVerts
            End Get
        End Property

        ''' <summary>
        ''' Only the layout flags are compared, not IsSupported, and False is returned at the first
        ''' mismatch. DirectCast throws InvalidCastException when other does not implement
        ''' IFSkelMeshChunkProfile, and a Nothing argument fails at the first property read.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean
            Dim p = DirectCast(other, IFSkelMeshChunkProfile)

            If p.HasNumRigidVerts <> HasNumRigidVerts Then
                Return False
            ElseIf p.HasNumSoftVerts <> HasNumSoftVerts Then
                Return False
            ElseIf p.HasMaxInfluences <> HasMaxInfluences Then
                Return False
            ElseIf p.HasNumTexCoords <> HasNumTexCoords Then
                Return False
            ElseIf p.HasFMesh3Unk4_MKArrayAfterSoftVerts <> HasFMesh3Unk4_MKArrayAfterSoftVerts Then
                Return False
            End If

            Return True
        End Function

    End Class

End Namespace
