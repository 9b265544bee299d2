Namespace PackageProfiles.Meshes
    ''' <summary>
    ''' Holds one sub-profile for each static and skeletal mesh structure. All of them are built
    ''' from the same package profile id.
    ''' </summary>
    Public Class MeshProfile
        Inherits ProfileBase
        Implements IMeshProfile

        ''' <summary>
        ''' These fields are assigned only in the constructor, so each property returns the same
        ''' instance for the life of this object.
        ''' </summary>
        Private _StaticMesh As IStaticMeshProfile
        ''' <summary>
        ''' None of these fields is marked ReadOnly, so the compiler does not enforce the
        ''' constructor-only rule. An assignment added anywhere else would change what the matching
        ''' property returns, even for callers already holding this object.
        ''' </summary>
        Private _SkeletalMesh As ISkeletalMeshProfile
        Private _FkDOPNode As IFkDOPNodeProfile
        Private _FkDOPTriangle As IFkDOPTriangleProfile
        Private _FStaticMeshLODModel As IFStaticMeshLODModelProfile
        Private _FStaticMeshSection As IFStaticMeshSectionProfile
        Private _FStaticMeshVertexStream As IFStaticMeshVertexStreamProfile
        Private _FStaticMeshUVStream As IFStaticMeshUVStreamProfile
        Private _FStaticMeshUVItem As IFStaticMeshUVItemProfile
        Private _FStaticMeshColorStream As IFStaticMeshColorStreamProfile
        Private _FIndexBuffer As IFIndexBufferProfile
        Private _FEdge As IFEdgeProfile
        Private _FMeshBone As IFMeshBoneProfile
        Private _VJointPos As IVJointPosProfile
        Private _FStaticLODModel As IFStaticLODModelProfile
        Private _FSkelMeshSection As IFSkelMeshSectionProfile
        Private _FSkelIndexBuffer As IFSkelIndexBufferProfile
        Private _FSkelMeshChunk As IFSkelMeshChunkProfile
        Private _FRigidVertex As IFRigidVertexProfile
        Private _FSoftVertex As IFSoftVertexProfile
        Private _FSkeletalMeshVertexBuffer As IFSkeletalMeshVertexBufferProfile
        Private _FGPUVert As IFGPUVertProfile
        Private _FSkeletalMeshVertexInfluences As IFSkeletalMeshVertexInfluencesProfile
        ''' <summary>
        ''' That makes twenty-four fields in all. The constructor fills each one, and the property
        ''' of the same name returns it.
        ''' </summary>
        Private _FMaterialBone As IFMaterialBoneProfile


        ''' <summary>
        ''' Each sub-profile decides its own support and flags from the id. This aggregate does not
        ''' inspect any of them.
        ''' </summary>
        Public Sub New(ByVal profile As PackageProfileId)
            ' The base class gets the same id that every sub-profile receives below, plus the
            ' fixed label "Mesh". The base constructor runs before any field here is set.
            MyBase.New(profile, "Mesh")

            ' Each sub-profile constructor takes only the id and is handed no sibling, so none is
            ' given another sub-profile to read. If any of these constructors throws, New ends
            ' there and no MeshProfile is returned, so a caller never sees one with some fields
            ' still Nothing.
            _StaticMesh = New StaticMeshProfile(profile)
            _SkeletalMesh = New SkeletalMeshProfile(profile)
            _FkDOPNode = New FkDOPNodeProfile(profile)
            _FkDOPTriangle = New FkDOPTriangleProfile(profile)
            _FStaticMeshLODModel = New FStaticMeshLODModelProfile(profile)
            _FStaticMeshSection = New FStaticMeshSectionProfile(profile)
            _FStaticMeshVertexStream = New FStaticMeshVertexStreamProfile(profile)
            _FStaticMeshUVStream = New FStaticMeshUVStreamProfile(profile)
            _FStaticMeshUVItem = New FStaticMeshUVItemProfile(profile)
            _FStaticMeshColorStream = New FStaticMeshColorStreamProfile(profile)
            ' FIndexBuffer here and FSkelIndexBuffer below are separate objects, each built from
            ' the id on its own, so each reports its own support and flags.
            _FIndexBuffer = New FIndexBufferProfile(profile)
            _FEdge = New FEdgeProfile(profile)
            _FMeshBone = New FMeshBoneProfile(profile)
            _VJointPos = New VJointPosProfile(profile)
            ' FStaticLODModel and the FStaticMeshLODModel above are distinct sub-profiles of
            ' different types, so changing how one is built leaves the other unchanged.
            _FStaticLODModel = New FStaticLODModelProfile(profile)
            _FSkelMeshSection = New FSkelMeshSectionProfile(profile)
            _FSkelIndexBuffer = New FSkelIndexBufferProfile(profile)
            _FSkelMeshChunk = New FSkelMeshChunkProfile(profile)
            _FRigidVertex = New FRigidVertexProfile(profile)
            _FSoftVertex = New FSoftVertexProfile(profile)
            _FSkeletalMeshVertexBuffer = New FSkeletalMeshVertexBufferProfile(profile)
            _FGPUVert = New FGPUVertProfile(profile)
            _FSkeletalMeshVertexInfluences = New FSkeletalMeshVertexInfluencesProfile(profile)
            ' Once this line runs, all twenty-four fields hold objects created by New, so no
            ' property below returns Nothing unless a field is reassigned later.
            _FMaterialBone = New FMaterialBoneProfile(profile)

            ' This is set True whatever the sub-profiles report. For example, the UV stream
            ' sub-profile for a Thief4_V721_L148 id reports no support while this aggregate still
            ' does. Whether a structure is supported has to be read from its own sub-profile.
            IsSupported = True
        End Sub

        ''' <summary>
        ''' Each property returns the shared sub-profile reference held by this object, not a new
        ''' instance.
        ''' </summary>
        Public ReadOnly Property StaticMesh As IStaticMeshProfile Implements IMeshProfile.StaticMesh
            Get
                ' The getter only reads the field: there is no lazy creation and no check of
                ' IsSupported. A sub-profile whose structure is unsupported is still returned, and
                ' callers must query that object for its own support.
                Return _StaticMesh
            End Get
        End Property
        Public ReadOnly Property SkeletalMesh As ISkeletalMeshProfile Implements IMeshProfile.SkeletalMesh
            Get
                Return _SkeletalMesh
            End Get
        End Property
        Public ReadOnly Property FkDOPNode As IFkDOPNodeProfile Implements IMeshProfile.FkDOPNode
            Get
                Return _FkDOPNode
            End Get
        End Property
        Public ReadOnly Property FkDOPTriangle As IFkDOPTriangleProfile Implements IMeshProfile.FkDOPTriangle
            Get
                Return _FkDOPTriangle
            End Get
        End Property
        Public ReadOnly Property FStaticMeshLODModel As IFStaticMeshLODModelProfile Implements IMeshProfile.FStaticMeshLODModel
            Get
                Return _FStaticMeshLODModel
            End Get
        End Property
        Public ReadOnly Property FStaticMeshSection As IFStaticMeshSectionProfile Implements IMeshProfile.FStaticMeshSection
            Get
                Return _FStaticMeshSection
            End Get
        End Property
        Public ReadOnly Property FStaticMeshVertexStream As IFStaticMeshVertexStreamProfile Implements IMeshProfile.FStaticMeshVertexStream
            Get
                Return _FStaticMeshVertexStream
            End Get
        End Property
        ''' <summary>
        ''' This stream sub-profile takes no part in ArePropertiesEqual, while the UV item
        ''' sub-profile below does, so two aggregates can compare equal while holding UV stream
        ''' sub-profiles that disagree.
        ''' </summary>
        Public ReadOnly Property FStaticMeshUVStream As IFStaticMeshUVStreamProfile Implements IMeshProfile.FStaticMeshUVStream
            Get
                Return _FStaticMeshUVStream
            End Get
        End Property
        Public ReadOnly Property FStaticMeshUVItem As IFStaticMeshUVItemProfile Implements IMeshProfile.FStaticMeshUVItem
            Get
                Return _FStaticMeshUVItem
            End Get
        End Property
        Public ReadOnly Property FStaticMeshColorStream As IFStaticMeshColorStreamProfile Implements IMeshProfile.FStaticMeshColorStream
            Get
                Return _FStaticMeshColorStream
            End Get
        End Property
        Public ReadOnly Property FIndexBuffer As IFIndexBufferProfile Implements IMeshProfile.FIndexBuffer
            Get
                Return _FIndexBuffer
            End Get
        End Property
        Public ReadOnly Property FEdge As IFEdgeProfile Implements IMeshProfile.FEdge
            Get
                Return _FEdge
            End Get
        End Property
        Public ReadOnly Property FMeshBone As IFMeshBoneProfile Implements IMeshProfile.FMeshBone
            Get
                Return _FMeshBone
            End Get
        End Property
        Public ReadOnly Property VJointPos As IVJointPosProfile Implements IMeshProfile.VJointPos
            Get
                Return _VJointPos
            End Get
        End Property
        Public ReadOnly Property FStaticLODModel As IFStaticLODModelProfile Implements IMeshProfile.FStaticLODModel
            Get
                Return _FStaticLODModel
            End Get
        End Property
        Public ReadOnly Property FSkelMeshSection As IFSkelMeshSectionProfile Implements IMeshProfile.FSkelMeshSection
            Get
                Return _FSkelMeshSection
            End Get
        End Property
        Public ReadOnly Property FSkelIndexBuffer As IFSkelIndexBufferProfile Implements IMeshProfile.FSkelIndexBuffer
            Get
                Return _FSkelIndexBuffer
            End Get
        End Property
        Public ReadOnly Property FSkelMeshChunk As IFSkelMeshChunkProfile Implements IMeshProfile.FSkelMeshChunk
            Get
                Return _FSkelMeshChunk
            End Get
        End Property
        Public ReadOnly Property FRigidVertex As IFRigidVertexProfile Implements IMeshProfile.FRigidVertex
            Get
                Return _FRigidVertex
            End Get
        End Property
        Public ReadOnly Property FSoftVertex As IFSoftVertexProfile Implements IMeshProfile.FSoftVertex
            Get
                Return _FSoftVertex
            End Get
        End Property
        Public ReadOnly Property FSkeletalMeshVertexBuffer As IFSkeletalMeshVertexBufferProfile Implements IMeshProfile.FSkeletalMeshVertexBuffer
            Get
                Return _FSkeletalMeshVertexBuffer
            End Get
        End Property
        Public ReadOnly Property FGPUVert As IFGPUVertProfile Implements IMeshProfile.FGPUVert
            Get
                Return _FGPUVert
            End Get
        End Property
        Public ReadOnly Property FSkeletalMeshVertexInfluences As IFSkeletalMeshVertexInfluencesProfile Implements IMeshProfile.FSkeletalMeshVertexInfluences
            Get
                Return _FSkeletalMeshVertexInfluences
            End Get
        End Property
        Public ReadOnly Property FMaterialBone As IFMaterialBoneProfile Implements IMeshProfile.FMaterialBone
            Get
                Return _FMaterialBone
            End Get
        End Property

        ''' <summary>
        ''' Equality holds only if all nine sub-profile checks below pass, and the first mismatch
        ''' returns False. Sub-profiles not listed do not affect the result. These include
        ''' FStaticMeshLODModel, FStaticMeshSection, FStaticMeshVertexStream, FStaticMeshUVStream,
        ''' FEdge, FMeshBone, VJointPos, FStaticLODModel, FSkelMeshSection, FSkelIndexBuffer,
        ''' FSkelMeshChunk, FRigidVertex, FSoftVertex, FSkeletalMeshVertexBuffer and FGPUVert.
        ''' </summary>
        Public Overrides Function ArePropertiesEqual(ByVal other As IProfile) As Boolean
            ' Throws if other does not implement IMeshProfile. A Nothing argument fails at the
            ' first sub-profile access.
            Dim otherProfile = CType(other, IMeshProfile)

            ' Each sub-profile's own AreEqual decides its part of the result.
            If Not StaticMesh.AreEqual(otherProfile.StaticMesh) Then Return False
            ' Each call asks this object's sub-profile to compare itself with the other
            ' aggregate's. The result is symmetric only as far as each sub-profile's AreEqual is
            ' symmetric.
            If Not SkeletalMesh.AreEqual(otherProfile.SkeletalMesh) Then Return False
            If Not FkDOPNode.AreEqual(otherProfile.FkDOPNode) Then Return False
            If Not FkDOPTriangle.AreEqual(otherProfile.FkDOPTriangle) Then Return False
            If Not FStaticMeshUVItem.AreEqual(otherProfile.FStaticMeshUVItem) Then Return False
            If Not FStaticMeshColorStream.AreEqual(otherProfile.FStaticMeshColorStream) Then Return False
            ' Suppose the two aggregates differ only here. The six checks above return True, this
            ' seventh returns False, and the two comparisons below never run.
            If Not FIndexBuffer.AreEqual(otherProfile.FIndexBuffer) Then Return False
            If Not FSkeletalMeshVertexInfluences.AreEqual(otherProfile.FSkeletalMeshVertexInfluences) Then Return False
            ' Reordering these checks changes only which AreEqual calls run before a mismatch. It
            ' does not change the value returned, provided every call completes without throwing.
            If Not FMaterialBone.AreEqual(otherProfile.FMaterialBone) Then Return False

            ' When other is this same object, each line compares a sub-profile with itself.
            ' Reaching this line then depends only on each sub-profile's AreEqual treating an
            ' object as equal to itself.
            Return True
        End Function
    End Class
End Namespace
