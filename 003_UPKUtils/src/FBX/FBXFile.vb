' Reads and writes binary FBX files made of a fixed header, a tree of node records and a fixed
' footer, turning geometry nodes into mesh import data and mesh data into a new node tree. Read
' parses the header and node collection into _nodeCollection, then GetGeometries links geometry,
' model, deformer and pose nodes through the Connections node and caches the result.
' GetGeometryData then pulls weights and bones for one of those cached geometries. The mesh Write
' overload builds a fresh node collection, wiring objects together with ids from NodeIdGenerator
' and connection entries, and hands off to the file Write overload, which needs _nodeCollection
' and _footerCode set by one of the two paths first.
Imports System.IO
Imports UPK.Utils.FBX.Definitions
Imports UPK.Utils.FBX.Headers
Imports UPK.Utils.FBX.Objects
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers
Imports UPK.Utils.Core
Imports UPK.Utils.Meshes
Imports UPK.Utils.Adapters
Imports System.Reflection

Namespace FBX
    Public Class FBXFile

        ''' <summary>
        ''' The file Write overload writes FBXConstants values rather than these three header
        ''' fields, so they only reflect the last file read.
        ''' </summary>
        Private _signature() As Byte
        Private _unknownBytes() As Byte
        Private _version As UInt32
        ''' <summary>
        ''' Node tree shared by every method: Read and the mesh Write overload each replace it, and
        ''' GetGeometries, the file Write overload and the print helpers read it, so each of those
        ''' needs one of the first two to have run.
        ''' </summary>
        Private _nodeCollection As NodeRecordCollection
        ''' <summary>
        ''' Sixteen bytes written straight after the node tree; Read keeps the ones it found, and
        ''' the mesh Write overload sets its own fixed sequence.
        ''' </summary>
        Private _footerCode() As Byte

        ''' <summary>
        ''' Filled by the first GetGeometries call and returned unchanged on later calls; Read does
        ''' not clear it.
        ''' </summary>
        Private _geometries As IEnumerable(Of GeometryNode)

#Region "Public methods"

        ''' <summary>
        ''' Reads in a fixed order: 21 signature bytes, 2 further bytes, a UInt32 version, the node
        ''' tree and 16 footer bytes, then links the geometries. Any stage can throw, and
        ''' GetGeometries throws NotSupportedException when there is no Objects node or no Geometry
        ''' under it.
        ''' </summary>
        Public Function Read(fileInfo As FileInfo) As IEnumerable(Of IGeometryNode)

            Dim result As IEnumerable(Of IGeometryNode) = New IGeometryNode() {}
            ' retrieve the nodes collection
            Using uncompressedBinaryReader As New UUncompressedBinaryReader(fileInfo, 0, Endianness.LittleEndian)
                ' read signature
                _signature = uncompressedBinaryReader.ReadBytes(21)
                _unknownBytes = uncompressedBinaryReader.ReadBytes(2)
                ' A version above FBXConstants.Version is rejected before any node is parsed.
                _version = uncompressedBinaryReader.ReadUInt32(IODataType.Any)

                If _version > FBXConstants.Version Then
                    ' The message divides the version by 1000 and swaps a decimal comma for a dot,
                    ' so 7500 prints as "7.5" even where the culture writes "7,5".
                    Throw New NotSupportedException($"FBX file v{(_version / 1000D).ToString.Replace(",", ".")} (64 bits) is not supported.{Environment.NewLine}Max supported version is v{(FBXConstants.Version / 1000D).ToString().Replace(",", ".")} (FBX 2014/2015, 32 bits)")
                End If

                ' read the node collections 
                _nodeCollection = New NodeRecordCollection()
                ' Parsing must leave the reader right after the node tree, because the footer
                ' bytes are read next from the same stream position.
                _nodeCollection.Read(uncompressedBinaryReader)

                ' debug: print the head of the stream
                Dim _globalSettings As New GlobalSettingsNode(_nodeCollection.GetNode("GlobalSettings"))
                ' Printing only; it does not change the returned data.
                _globalSettings.Print()

                ' read the last bytes of the stream; hard-coded unknow bytes value that are the footer starting bytes
                _footerCode = uncompressedBinaryReader.ReadBytes(16)

                ' ready to acces data
                result = Me.GetGeometries()

            End Using

            Return result
        End Function

        ''' <summary>
        ''' Builds import data for one geometry chosen from the cached list, so Read must have run
        ''' first. It gathers weighted vertices from the geometry's sub deformers, rebuilds a bone
        ''' list from its pose node, and passes both, possibly empty, to GeometryNode.GetGeometry.
        ''' </summary>
        Public Function GetGeometryData(geometryNodeData As IGeometryNode, rootBoneName As String) As FBXImportResult

            ' Matching is by Id only; MeshName is used just for the error message.
            Dim geometry = Me.GetGeometries().FirstOrDefault(Function(x) x.Id = geometryNodeData.Id)
            If geometry Is Nothing Then
                Throw New InvalidOperationException($"Mesh '{geometryNodeData.MeshName}' not found")
            End If

            ' retrieve bones and vertex weights
            Dim bones As New List(Of FBXBone)()
            Dim weighedVertices As New List(Of IWeighedVertex)()
            Dim hasWeighedVertices As Boolean = False

            If geometry.Deformer IsNot Nothing Then

                ' Only sub deformers with at least one weight contribute; children with
                ' WeightCount 0 are dropped.
                Dim deformers = geometry.Deformer.Children.Where(Function(x) x.WeightCount > 0).ToArray()

                For Each deformer In deformers
                    Dim modelName = deformer.Model.ModelName
                    Dim weighedVerticesGroup = deformer.GetWeighedVertices(modelName)
                    ' The flag turns True only when the deformer bound to the bone named
                    ' rootBoneName carries weights; weights of other bones are still collected but
                    ' do not set it.
                    If modelName = rootBoneName AndAlso weighedVerticesGroup.Any() Then
                        hasWeighedVertices = True
                    End If

                    weighedVertices.AddRange(weighedVerticesGroup)
                Next

            End If

            ' try to fix model pose nodes
            Dim bonePoseNode = geometry.GetPoseNode()
            ' Bones are built only when a pose node with bone entries exists; otherwise an empty
            ' bone list goes to GetGeometry.
            If bonePoseNode IsNot Nothing AndAlso bonePoseNode.BonePoseNodes.Any() Then

                ' get all deformers models
                Dim boneModels As New List(Of ModelNode)
                Dim parentBoneModels As New List(Of ModelNode)
                ' boneModels, parentBoneModels and bones grow in lockstep, one entry per pose
                ' entry, so index i names the same bone in all three lists; the hierarchy pass
                ' below relies on that.
                For Each poseNode As ModelPoseNode In bonePoseNode.BonePoseNodes

                    ' store the deformer model
                    boneModels.Add(poseNode.Model)

                    ' get the model parent
                    parentBoneModels.Add(poseNode.Model.Parent)

                    Dim poseNodeModelName As String = poseNode.Model.ModelName
                    '' if the poseNodeModel has a parent, but no parent pose node => rename the bone as root
                    If poseNode.Model.Parent Is Nothing OrElse Not bonePoseNode.BonePoseNodes.Any(Function(x) ReferenceEquals(poseNode.Model.Parent, x.Model)) Then
                        If poseNodeModelName <> rootBoneName Then
                            poseNodeModelName = rootBoneName
                        End If
                    End If

                    bones.Add(New FBXBone(poseNodeModelName, poseNode.Matrix))
                Next

                '' fix missing bones hierarchy
                For i As Integer = 0 To boneModels.Count - 1

                    ' find the parent index
                    Dim parentModel As ModelNode = parentBoneModels(i)

                    If parentModel IsNot Nothing Then
                        ' The parent's position in boneModels is also its position in bones; e.g.
                        ' with boneModels [A, B] and B's parent A, parentIndex is 0 and
                        ' bones(1).Parent becomes bones(0). A parent outside the pose gives -1 and
                        ' leaves the bone unparented.
                        Dim parentIndex As Integer = boneModels.IndexOf(parentModel)
                        If parentIndex <> -1 Then
                            Dim parentBone As FBXBone = bones(parentIndex)
                            bones(i).Parent = parentBone
                        End If
                    End If

                Next

                ' verify that all geometry base bones family in the scene
                Dim rootBone = bones.FirstOrDefault(Function(x) x.Parent Is Nothing)

            End If

            Return geometry.GetGeometry(weighedVertices, bones, hasWeighedVertices)
        End Function

        ''' <summary>
        ''' Builds a complete node tree for one mesh, writes each material's texture into the target
        ''' file's directory through textureWriter, and saves everything with the file Write
        ''' overload, replacing any tree loaded by Read.
        ''' </summary>
        Public Sub Write(fileInfo As FileInfo, objectName As String, meshData As IMeshData, textureWriter As ITextureWriter)

            '' create the vertices array
            Dim assemblyVersion As String = Assembly.GetExecutingAssembly().GetName().Version.ToString()


            Dim vertices As IExtendedGeometryData = meshData.GeometryData

            Dim indices As New List(Of Integer)()
            Dim realVertices As New List(Of FVector)()

            Dim weighedVertices As New List(Of IWeighedVertex)()

            ' A source vertex reuses an earlier output vertex only when the positions are equal
            ' and AreSameBoneWeights agrees; indices maps each source vertex, in order, to its
            ' output index. E.g. sources [P, Q, P] where both P have the same weights give
            ' realVertices [P, Q] and indices [0, 1, 0].
            Dim list_vertices As New List(Of FVector)(vertices.Vertices)
            For index = 0 To list_vertices.Count - 1
                Dim vertex = vertices.Vertices(index)
                Dim sameWeighVertices = realVertices.Where(Function(x) x.Equals(vertex)).ToArray()

                Dim match As FVector = Nothing
                For Each sameWeighVertex In sameWeighVertices
                    ' The candidate's source index comes from IndexOf on the source list, which
                    ' returns the first source vertex equal to it.
                    Dim testVertex = list_vertices.IndexOf(sameWeighVertex)

                    If vertices.AreSameBoneWeights(index, testVertex) Then
                        match = sameWeighVertex
                        Exit For
                    End If
                Next

                If match Is Nothing Then
                    Dim realVertexIndex = realVertices.Count
                    realVertices.Add(vertex)

                    indices.Add(realVertexIndex)

                    ' Weights are attached only to newly added vertices and keyed by the output
                    ' index, so a merged duplicate adds none, and a source vertex absent from
                    ' VertexBoneWeights gets no weights.
                    If vertices.VertexBoneWeights IsNot Nothing AndAlso vertices.VertexBoneWeights.ContainsKey(index) Then
                        weighedVertices.AddRange(vertices.VertexBoneWeights(index).Select(Function(x) New UE3WeighedVertex(realVertexIndex, x.BoneName, x.BoneWeightByte)).ToArray())
                    End If
                Else
                    Dim testVertexIndex = realVertices.IndexOf(match)
                    indices.Add(testVertexIndex)
                End If
            Next


            ' Decides whether the null root, bone models, pose, deformers and animation stack are
            ' emitted.
            Dim withBones As Boolean = vertices.Bones IsNot Nothing AndAlso vertices.Bones.Any()

            ' Every object below draws the next id from this generator, so ids are unique within
            ' the file and the creation order fixes their values.
            Dim nodeIds As New NodeIdGenerator()

            Dim definitions As New DefinitionsNode()
            Dim connections As New ConnectionsNode()

            ' Create the fbxFile's nodes collection
            _nodeCollection = New NodeRecordCollection()
            '' add the default 'beginning' nodes
            _nodeCollection.AddNode(New FBXHeaderExtensionNode(assemblyVersion))
            _nodeCollection.AddNode(New FileIdNode)
            _nodeCollection.AddNode(NodeRecord.Create("CreationTime").AddString("1970-01-01 10:00:00:000"))
            ' Creator carries the executing assembly version, the same string given to the header
            ' extension.
            _nodeCollection.AddNode(NodeRecord.Create("Creator").AddString($"UPK Explorer {assemblyVersion}"))
            _nodeCollection.AddNode(New GlobalSettingsNode)
            _nodeCollection.AddNode(New DocumentsNode)
            _nodeCollection.AddNode(NodeRecord.Create("References"))

            ' add definition nodes

            definitions.AddNode(New GlobalSettingsDefinitionNode(1))
            definitions.AddNode(New NodeAttributeDefinitionNode)

            ' add node for objects
            Dim objectsNode As New NodeRecord("Objects")

            ' geometryId and modelId are the first two ids drawn, so they equal NodeIdBase and
            ' NodeIdBase + 1.
            Dim geometryId As Int64 = nodeIds.Create()
            Dim geometryNodeData As New GeometryNode(objectName, geometryId)
            ' SetGeometry receives the deduplicated positions and the index list built above,
            ' along with the original geometry data.
            geometryNodeData.SetGeometry(vertices, realVertices, indices)

            objectsNode.AddNode(geometryNodeData)

            definitions.AddNode(New GeometryDefinitionNode)

            ' ... and matching model node

            Dim modelId As Int64 = nodeIds.Create()
            objectsNode.AddNode(ModelNode.CreateMeshModelNode(objectName, modelId))

            definitions.AddNode(New ModelDefinitionNode(1))

            ' Create bones
            If withBones Then

                ' add "RootNode"
                Dim rootNullId As Long = nodeIds.Create()
                ' A null model sits between the scene root (id 0) and both the mesh model and the
                ' root bones, giving the skeleton and mesh a common parent.
                objectsNode.AddNode(ModelNode.CreateNullModelNode(objectName, rootNullId))

                Dim boneIds As New Dictionary(Of String, Long)()
                For Each bone In vertices.Bones

                    Dim boneModelId = nodeIds.Create()
                    ' bone.Parent Is Nothing marks root bones on the model and, below, on its node
                    ' attribute.
                    objectsNode.AddNode(ModelNode.CreateBoneModelNode(boneModelId, bone.Name, bone.Parent Is Nothing, bone.UE3Translation, bone.UE3Rotation))
                    ' Bone names key the id map, so two bones with the same name make
                    ' Dictionary.Add throw ArgumentException.
                    boneIds.Add(bone.Name, boneModelId)

                    Dim attributeId = nodeIds.Create()
                    objectsNode.AddNode(New BoneNodeAttribute(attributeId, bone.Name, bone.Parent Is Nothing))

                    ' assign bone to node attributes
                    connections.AddObjectConnection(attributeId, boneModelId)
                Next

                ' NULL => MODEL => RootBone

                ' Root => null
                connections.AddObjectConnection(rootNullId, 0)

                ' model => null
                connections.AddObjectConnection(modelId, rootNullId)

                ' add bones hierarchy
                For Each bone In vertices.Bones
                    ' Root bones attach to the null model; every other bone attaches to its
                    ' parent's model id, which must belong to a bone in the same list or the
                    ' lookup throws KeyNotFoundException.
                    Dim boneModelId = boneIds(bone.Name)
                    Dim parentBoneModelId = rootNullId
                    If bone.Parent IsNot Nothing Then
                        parentBoneModelId = boneIds(bone.Parent.Name)
                    End If

                    connections.AddObjectConnection(boneModelId, parentBoneModelId)
                Next

                ' add pose node
                Dim poseId = nodeIds.Create()
                ' The pose lists every bone model id under the null root; it is counted later when
                ' the Pose definition is added.
                Dim bonesPoseNode As New PoseNode(poseId, objectName, rootNullId, vertices.Bones, boneIds.Values)
                objectsNode.AddNode(bonesPoseNode)


                ' add deformer node
                Dim deformerId = nodeIds.Create()
                Dim deformerNode As New DeformerNode(deformerId)
                objectsNode.AddNode(deformerNode)

                ' geometry => deformer
                connections.AddObjectConnection(deformerId, geometryId)

                ' deformer => bone model pose node ["Cluster node(s)"]

                ' group vertices by boneName
                Dim groupByBone = weighedVertices.GroupBy(Function(x) x.BoneName).ToDictionary(Function(x) x.Key, Function(x) x.ToArray())
                ' Weighted vertices are grouped by bone name, and a bone without weights gets a
                ' sub deformer with Nothing entries, so each bone has exactly one sub deformer and
                ' the deformer total is bones plus one, e.g. 3 bones give 4.
                For i As Integer = 0 To vertices.Bones.Count() - 1
                    Dim bone As IBone = vertices.Bones(i)


                    ' sub deformer
                    Dim deformerEntries As IEnumerable(Of IWeighedVertex) = Nothing
                    If groupByBone.ContainsKey(bone.Name) Then
                        deformerEntries = groupByBone(bone.Name)
                    End If
                    Dim subDeformerId = nodeIds.Create()
                    Dim subDeformerNode As New DeformerNode(subDeformerId, deformerEntries, bone.GetFBXTransformMatrix())
                    objectsNode.AddNode(subDeformerNode)

                    ' assign the subdeformer to the deformer
                    connections.AddObjectConnection(subDeformerId, deformerId)

                    ' add connection deformer => bone
                    Dim boneModelId = boneIds(bone.Name)
                    ' The bone model is the source and the sub deformer the target, the direction
                    ' GetGeometries uses when it looks up a deformer's model through
                    ' GetObjectConnectionSources.
                    connections.AddObjectConnection(boneModelId, subDeformerId)
                Next

            Else

                ' model => root
                connections.AddObjectConnection(modelId, 0)
            End If

            ' geometry => model
            connections.AddObjectConnection(geometryId, modelId)

            ' add materials
            Dim materialIds As New List(Of Long)()
            ' materialIds is filled in the same order as indexedMaterials, so the texture loop
            ' finds material i's id at materialIds(i).
            Dim indexedMaterials = meshData.IndexedMaterials

            For i As Integer = 0 To indexedMaterials.Count() - 1
                Dim indexedMaterial = indexedMaterials(i)

                Dim materialId = nodeIds.Create()
                materialIds.Add(materialId)

                ' Names carry the zero-padded material index as a prefix, e.g. index 3 with
                ' reference name Skin becomes "003.Skin", which keeps them distinct and ordered.
                objectsNode.AddNode(New MaterialNode($"{i:000}.{indexedMaterial.ReferenceName}", materialId))

                ' model => material
                connections.AddObjectConnection(materialId, modelId)
            Next

            definitions.AddNode(New MaterialDefinitionNode(indexedMaterials.Count()))

            Dim textureNodes As New List(Of TextureNode)
            Dim videoNodes As New List(Of VideoNode)

            Dim testTextureCount As Integer = 0

            ' A texture is linked only when WriteTexture returns a file; a Nothing result or any
            ' exception skips that material, leaving it without texture and video nodes and out of
            ' the count.
            For i As Integer = 0 To indexedMaterials.Count - 1
                Try

                    Dim indexedMaterial = indexedMaterials(i)
                    ' write diffuse texture            
                    Dim texture As FileInfo = textureWriter.WriteTexture(fileInfo.Directory, indexedMaterial)

                    If texture IsNot Nothing Then

                        ' FILE: TEXTURE
                        Dim textureId As Long = nodeIds.Create()
                        ' Texture and video nodes are gathered in lists and added to the objects
                        ' node after the loop, so they follow all materials.
                        textureNodes.Add(New TextureNode(textureId, texture))

                        ' FILE: VIDEO
                        Dim videoId As Long = nodeIds.Create()
                        videoNodes.Add(New VideoNode(videoId, texture))

                        ' TEXTURE -> MATERIAL

                        ' set the "DiffuseColor" object
                        Dim materialId As Long = materialIds(i)
                        ' The texture binds to the material's DiffuseColor property rather than to
                        ' the material object itself.
                        connections.AddPropertyConnection(textureId, materialId, "DiffuseColor")

                        ' VIDEO -> TEXTURE
                        connections.AddObjectConnection(videoId, textureId)

                        testTextureCount += 1
                    End If
                Catch ex As Exception

                End Try
            Next

            ' Both counts equal the number of successful writes, since each success adds one
            ' texture and one video node.
            definitions.AddNode(New TextureDefinitionNode(testTextureCount))
            definitions.AddNode(New VideoDefinitionNode(testTextureCount))

            objectsNode.AddNodes(textureNodes)
            objectsNode.AddNodes(videoNodes)

            If withBones Then

                ' Animation stack and layer exist only for skinned meshes.
                Dim animationStackId As Long = nodeIds.Create()
                objectsNode.AddNode(New AnimationStackNode(animationStackId))

                Dim animationLayerId As Long = nodeIds.Create()
                objectsNode.AddNode(New AnimationLayerNode(animationLayerId))

                ' layer => stackanimation connection
                connections.AddObjectConnection(animationLayerId, animationStackId)
            End If

            ' count pose node
            Dim poseNodesCount As Integer = objectsNode.GetNodes("Pose").Count
            ' Pose and deformer counts are taken from the objects node itself, so they match what
            ' was added above: none without bones, otherwise one pose and bones plus one
            ' deformers.
            definitions.AddNode(New PoseDefinitionNode(poseNodesCount))

            ' count deformers
            Dim deformerCount As Integer = objectsNode.GetNodes("Deformer").Count
            definitions.AddNode(New DefomerDefinitionNode(deformerCount))

            ' add the definition node
            _nodeCollection.AddNode(definitions)

            ' add the objects node
            _nodeCollection.AddNode(objectsNode)

            ' add the connections node
            _nodeCollection.AddNode(connections)

            ' The top-level order is header nodes, Definitions, Objects, Connections, Takes;
            ' RefreshSize then recomputes record sizes so the written offsets match the content.
            _nodeCollection.AddNode(New TakesNode)

            ' update sizes
            _nodeCollection.RefreshSize()

            'workaround: set footer code
            _footerCode = New Byte(15) {250, 188, 171, 9, 208, 200, 212, 102, 177, 118, 251, 131, 28, 247, 38, 126}

            ' write stuff
            Write(fileInfo)
        End Sub

        ''' <summary>
        ''' Writes _nodeCollection and _footerCode as a binary FBX file, overwriting any existing
        ''' file; both must be set by Read or the mesh overload first. Header bytes and version
        ''' always come from FBXConstants, so a re-saved file carries FBXConstants.Version whatever
        ''' version was read.
        ''' </summary>
        Public Sub Write(fileInfo As FileInfo)

            Using stream As New FileStream(fileInfo.FullName, FileMode.Create)
                Using uncompressedBinaryWriter As New UUncompressedBinaryWriter(stream, DataRange.FromSize(0, 0), Endianness.LittleEndian)

                    uncompressedBinaryWriter.WriteBytes(FBXConstants.Signature)
                    uncompressedBinaryWriter.WriteBytes(FBXConstants.UnknowHeaderBytes)
                    uncompressedBinaryWriter.WriteUInt32(FBXConstants.Version)

                    ' write nodes
                    _nodeCollection.Write(uncompressedBinaryWriter)

                    ' write footercode
                    uncompressedBinaryWriter.WriteBytes(_footerCode)

                    ' writeVersion (?)
                    uncompressedBinaryWriter.WriteNullBytes(10)
                    ' After the footer bytes come 10 zero bytes, the version again, 120 zero bytes
                    ' and FBXConstants.FooterExtension; these counts are fixed.
                    uncompressedBinaryWriter.WriteUInt32(FBXConstants.Version)

                    ' write padding
                    uncompressedBinaryWriter.WriteNullBytes(120)

                    ' write final bytes
                    uncompressedBinaryWriter.WriteBytes(FBXConstants.FooterExtension)
                End Using
            End Using

        End Sub

#End Region

#Region "Private methods"

        ''' <summary>
        ''' Builds the geometry list once and caches it in _geometries. Links are resolved in stages
        ''' from the Connections node: deformer parents and models, pose nodes, model parents, then
        ''' each geometry's model and skin deformer. Throws NotSupportedException when Objects is
        ''' missing or has no Geometry children.
        ''' </summary>
        Private Function GetGeometries() As IEnumerable(Of GeometryNode)

            If _geometries Is Nothing Then

                ' get the list of geometries
                Dim objectsNode As NodeRecord = _nodeCollection.GetNode("Objects")
                If objectsNode Is Nothing Then
                    Throw New NotSupportedException("FBX Objects node not found")
                End If

                ' get geometries
                Dim geometries As GeometryNode() = objectsNode.GetNodes("Geometry").Select(Function(x) New GeometryNode(x)).ToArray()
                If Not geometries.Any() Then
                    Throw New NotSupportedException("FBX does not contain any geometry")
                End If

                ' - read model pose nodes (only if a geometry has been found)
                Dim bones As New List(Of FBXBone)
                Dim weighedVertices As New List(Of IWeighedVertex)


                ' read bones hierarchy

                Dim connectionsNode As New ConnectionsNode(_nodeCollection.GetNode("Connections"))
                ' Models
                Dim modelNodes As ModelNode() = objectsNode.GetNodes("Model").Select(Function(x) New ModelNode(x)).ToArray()

                ' deformers
                Dim deformers = DeformerNode.GetDeformerNodes(objectsNode)

                ' read deformer hierarchy
                For Each deformer In deformers
                    ' A deformer's connection targets are its parents; the first deformer among
                    ' them becomes its parent, so a skin deformer gets its sub deformers as
                    ' Children, which GetGeometryData walks.
                    Dim connectionIds = connectionsNode.GetObjectConnectionTargets(deformer.Id)

                    '' get deformer parent
                    Dim parentDeformer = deformers.FirstOrDefault(Function(x) connectionIds.Contains(x.Id))
                    If parentDeformer IsNot Nothing Then
                        parentDeformer.Children.Add(deformer)
                        deformer.Parent = parentDeformer
                    End If

                    '' get the parent model
                    Dim childModelIds = connectionsNode.GetObjectConnectionSources(deformer.Id)
                    ' A deformer's sources are the objects connected into it; the first model
                    ' among them is bound in both directions, which is how a sub deformer learns
                    ' its bone.
                    Dim model = modelNodes.FirstOrDefault(Function(x) childModelIds.Contains(x.Id))
                    If model IsNot Nothing Then
                        deformer.Model = model
                        model.Deformer = deformer
                    End If

                Next


                Dim rootDeformers As DeformerNode() = deformers.Where(Function(x) x.Parent Is Nothing).ToArray()


                ' read pose nodes
                Dim poseNodes As PoseNode() = objectsNode.GetNodes("Pose").Select(Function(x) New PoseNode(x)).ToArray()

                ' - add pose nodes to geometries
                For Each poseNode In poseNodes
                    ' Each pose node gets the same modelNodes array that the loop below links into
                    ' a hierarchy.
                    poseNode.ResolvePoseNodes(modelNodes)
                Next

                ' create the real bones hierarchy
                ' read bones hierarchy
                ' Models
                For Each modelNode In modelNodes
                    ' A model's parent is the first model among its connection targets; a model
                    ' whose targets include no model stays without a parent.
                    Dim connectionIds = connectionsNode.GetObjectConnectionTargets(modelNode.Id)
                    Dim parentModel = modelNodes.FirstOrDefault(Function(x) connectionIds.Contains(x.Id))
                    If parentModel IsNot Nothing Then
                        parentModel.Children.Add(modelNode)
                        modelNode.Parent = parentModel
                    End If
                Next

                Dim rootModelNodes As ModelNode() = modelNodes.Where(Function(x) x.Parent Is Nothing).ToArray()
                For Each rootModelNode In rootModelNodes
                    connectionsNode.GetObjectConnectionTargets(rootModelNode.Id)
                Next

                ' bind geometries nodes with others nodes
                For Each geometry In geometries
                    ' A geometry's targets give its model and its sources give the skin deformer
                    ' connected into it; only the first match of each is kept.
                    Dim connectionIds = connectionsNode.GetObjectConnectionTargets(geometry.Id())
                    Dim model = modelNodes.FirstOrDefault(Function(x) connectionIds.Contains(x.Id))
                    If model IsNot Nothing Then
                        model.Geometry = geometry
                        geometry.Model = model
                    End If

                    ' retrieve bones from geometry
                    Dim deformerConnectionIds = connectionsNode.GetObjectConnectionSources(geometry.Id)
                    Dim deformerNode = deformers.FirstOrDefault(Function(x) deformerConnectionIds.Contains(x.Id))
                    If deformerNode IsNot Nothing Then
                        deformerNode.Geometry = geometry
                        geometry.Deformer = deformerNode
                    End If

                Next

                _geometries = geometries
            End If

            Return _geometries
        End Function

        ''' <summary>
        ''' Wraps geometries, poses, models, deformers and node attributes in NodeContainer objects,
        ''' links each to every container among its connection targets as a parent, and walks the
        ''' tree from the containers that have no parent.
        ''' </summary>
        Private Sub PrintConnections()

            ' get the list of geometries
            Dim objectsNode As NodeRecord = _nodeCollection.GetNode("Objects")
            If objectsNode Is Nothing Then
                Throw New NotSupportedException("FBX Objects node not found")
            End If

            ' get connections node
            Dim connectionsNode As New ConnectionsNode(_nodeCollection.GetNode("Connections"))
            If connectionsNode Is Nothing Then
                Throw New NotSupportedException("FBX Connections node not found")
            End If

            Dim fbxNodeContainers As New List(Of NodeContainer)


            ' get the fbxNodes
            '' geometries
            Dim geometries As GeometryNode() = objectsNode.GetNodes("Geometry").Select(Function(x) New GeometryNode(x)).ToArray()
            fbxNodeContainers.AddRange(geometries.Select(Function(x) New NodeContainer(x)).ToArray())

            '' pose
            Dim poses As PoseNode() = objectsNode.GetNodes("Pose").Select(Function(x) New PoseNode(x)).ToArray()
            fbxNodeContainers.AddRange(poses.Select(Function(x) New NodeContainer(x)).ToArray())

            '' models
            Dim models As ModelNode() = objectsNode.GetNodes("Model").Select(Function(x) New ModelNode(x)).ToArray()
            fbxNodeContainers.AddRange(models.Select(Function(x) New NodeContainer(x)).ToArray())

            '' deformers
            Dim deformers As DeformerNode() = objectsNode.GetNodes("Deformer").Select(Function(x) New DeformerNode(x)).ToArray()
            fbxNodeContainers.AddRange(deformers.Select(Function(x) New NodeContainer(x)).ToArray())

            '' node attibutes
            Dim nodeAttributes As NodeAttribute() = objectsNode.GetNodes("NodeAttribute").Select(Function(x) New NodeAttribute(x)).ToArray()
            fbxNodeContainers.AddRange(nodeAttributes.Select(Function(x) New NodeContainer(x)).ToArray())

            ' retrieve parents and childs
            For Each fbxNodeContainer In fbxNodeContainers
                Dim targetIds = connectionsNode.GetObjectConnectionTargets(fbxNodeContainer.Id)

                If targetIds.Any() Then

                    ' A container can gain several parents, one for each matching target id.
                    Dim parents As NodeContainer() = fbxNodeContainers.Where(Function(x) targetIds.Contains(x.Id)).ToArray()
                    For Each parent In parents
                        fbxNodeContainer.AddParent(parent)
                        parent.AddChild(fbxNodeContainer)
                    Next
                End If
            Next

            Dim rootNodes As NodeContainer() = fbxNodeContainers.Where(Function(x) x.IsRoot).ToArray()

            For Each rootNode In rootNodes
                Dim childIds = connectionsNode.GetObjectConnectionTargets(rootNode.Id)

                rootNode.Print("", True)
            Next

        End Sub

        ''' <summary>
        ''' Holds a node for the connection dump with its id, type name and, for deformers, weight
        ''' count, plus parent and child links filled by PrintConnections.
        ''' </summary>
        Private Class NodeContainer

            Private ReadOnly _node As NodeRecord
            Private ReadOnly _id As Int64
            Private ReadOnly _type As String
            ''' <summary>
            ''' Set only by the deformer constructor; other kinds keep 0.
            ''' </summary>
            Private ReadOnly _weightCount As Integer

            Private _parents As New List(Of NodeContainer)
            Private _children As New List(Of NodeContainer)

            Public Sub New(node As GeometryNode)
                _node = node
                _id = node.Id
                _type = node.Name
            End Sub

            Public Sub New(node As PoseNode)
                _node = node
                _id = node.Id
                _type = node.Name
            End Sub

            Public Sub New(node As ModelNode)
                _node = node
                _id = node.Id
                _type = node.Name
            End Sub

            Public Sub New(node As DeformerNode)
                _node = node
                _id = node.Id
                _type = node.Name
                _weightCount = node.WeightCount
            End Sub

            Public Sub New(node As NodeAttribute)
                _node = node
                _id = node.Id
                _type = node.Name
            End Sub

            Public ReadOnly Property Id() As Int64
                Get
                    Return _id
                End Get
            End Property

            ''' <summary>
            ''' A container is a root when none of its connection targets matched another container.
            ''' </summary>
            Public ReadOnly Property IsRoot As Boolean
                Get
                    Return Not _parents.Any()
                End Get
            End Property

            Public Sub AddParent(node As NodeContainer)
                _parents.Add(node)
            End Sub

            Public Sub AddChild(node As NodeContainer)
                _children.Add(node)
            End Sub

            Public Overrides Function ToString() As String

                If _type = "Deformer" Then
                    ' Deformers report how many deformer children carry weights out of all
                    ' deformer children, e.g. "(2/5 sub deformers with weights)".
                    Return $"{_node} ({_children.Where(Function(x) x._type = "Deformer" AndAlso x._weightCount > 0).Count}/{_children.Where(Function(x) x._type = "Deformer").Count} sub deformers with weights)"
                ElseIf _type = "Model" Then
                    ' A model counts as deformed when any parent is a deformer, matching how bone
                    ' models are connected into sub deformers.
                    Dim haveWeights = _parents.Any(Function(x) x._type = "Deformer")

                    If haveWeights Then
                        Return $"{_node} ({_children.Where(Function(x) x._type = "Model").Count} children, with deformer)"
                    Else
                        Return $"{_node} ({_children.Where(Function(x) x._type = "Model").Count} children, no deformer)"
                    End If
                End If

                Return _node.ToString()
            End Function

            Public Sub Print(padding As String, recursive As Boolean)

                ' A call with recursive False returns at once, so a deformer's Model children are
                ' not descended into.
                If Not recursive Then Return

                If _children.Any() Then
                    ' Padding grows by one tab per level.
                    Dim tabs As String = $"{vbTab}{padding}"

                    ' Children are visited in an order set by type: a deformer's non-Model
                    ' children are descended into, a model's NodeAttribute children come before
                    ' the rest, and any other node's children go in list order.
                    If _type = "Deformer" Then
                        For Each child In _children.Where(Function(x) x._type = "Model").ToArray()
                            child.Print(tabs, False)
                        Next

                        For Each child In _children.Where(Function(x) x._type <> "Model").ToArray()
                            child.Print(tabs, recursive)
                        Next

                    ElseIf _type = "Model" Then
                        For Each child In _children.Where(Function(x) x._type = "NodeAttribute").ToArray()
                            child.Print(tabs, recursive)
                        Next

                        For Each child In _children.Where(Function(x) x._type <> "NodeAttribute").ToArray()
                            child.Print(tabs, recursive)
                        Next
                    Else
                        For Each child In _children
                            child.Print(tabs, recursive)
                        Next

                    End If

                End If

            End Sub
        End Class

        Private Sub PrintAll()
            _nodeCollection.Print(0)
        End Sub

        Private Function GetNode(name As String) As NodeRecord
            Return _nodeCollection.GetNode(name)
        End Function

        ''' <summary>
        ''' Hands out consecutive ids; the constructor starts one below FBXConstants.NodeIdBase, so
        ''' the first Create returns NodeIdBase itself.
        ''' </summary>
        Private Class NodeIdGenerator

            Private _id As Int64

            Public Sub New()
                _id = FBXConstants.NodeIdBase - 1
            End Sub

            Public Function Create() As Int64
                _id += 1

                Return _id
            End Function

        End Class

#End Region

    End Class
End Namespace
