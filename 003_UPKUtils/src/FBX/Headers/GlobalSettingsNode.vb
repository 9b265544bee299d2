' Builds the fixed header sections of an FBX document as NodeRecord trees: the Documents list, the
' header extension with creation time and scene info, the file id and the global axis settings.
' Each class assembles its whole subtree in its constructor by chaining NodeRecord.Create with Add
' calls and attaching the results with AddNode, so a caller only instantiates the class and
' attaches it. GlobalSettingsNode can also wrap a NodeRecord that has already been read,
' recovering its axis settings through Properties70 lookups. SignedAxis pairs an FBXAxes value
' with a sign for both uses.
Imports UPK.Utils.FBX.Properties

Namespace FBX.Headers

    Public Class DocumentsNode
        Inherits NodeRecord

        Public Sub New()
            MyBase.New("Documents")

            ' Count is 1, matching the single Document child added at the end of this constructor.
            AddNode(NodeRecord.Create("Count").AddInt32(1))

            Dim document = New NodeRecord("Document")
            document.AddInt64(529932572)
            document.AddString("Scene")
            document.AddString("Scene")
            ' Each "P" child lists its property name first, then its type and further string
            ' fields. SourceObject gets four strings and no value, while ActiveAnimStackName gets
            ' a fifth, empty string as its value.
            Dim documentProperties70 = New NodeRecord("Properties70")
            'Children (MapNode)
            documentProperties70.AddNode(NodeRecord.Create("P").AddStrings("SourceObject", "object", "", ""))
            documentProperties70.AddNode(NodeRecord.Create("P").AddStrings("ActiveAnimStackName", "KString", "", "", ""))
            document.AddNode(documentProperties70)
            ' The document's RootNode is given id 0.
            document.AddNode(NodeRecord.Create("RootNode").AddInt64(0))

            AddNode(document)
        End Sub
    End Class

    Public Class FBXHeaderExtensionNode
        Inherits NodeRecord

        Public Sub New(assemblyVersion As String)
            MyBase.New("FBXHeaderExtension")

            AddNode(NodeRecord.Create("FBXHeaderVersion").AddInt32(1003))
            ' The version comes from FBXConstants.Version, cast to Int32, so it matches the value
            ' used elsewhere through that constant.
            AddNode(NodeRecord.Create("FBXVersion").AddInt32(CInt(FBXConstants.Version)))
            AddNode(NodeRecord.Create("EncryptionType").AddInt32(0))

            Dim creationTimeNode = New NodeRecord("CreationTimeStamp")
            creationTimeNode.AddNode(NodeRecord.Create("Version").AddInt32(1000))
            ' Date.Now is read only once, so every timestamp field comes from the same instant.
            ' Separate reads could straddle a second or minute boundary and give an inconsistent
            ' time. The value is local time, not UTC.
            Dim dateTime As Date = Date.Now
            creationTimeNode.AddNode(NodeRecord.Create("Year").AddInt32(dateTime.Year))
            creationTimeNode.AddNode(NodeRecord.Create("Month").AddInt32(dateTime.Month))
            creationTimeNode.AddNode(NodeRecord.Create("Day").AddInt32(dateTime.Day))
            creationTimeNode.AddNode(NodeRecord.Create("Hour").AddInt32(dateTime.Hour))
            creationTimeNode.AddNode(NodeRecord.Create("Minute").AddInt32(dateTime.Minute))
            creationTimeNode.AddNode(NodeRecord.Create("Second").AddInt32(dateTime.Second))
            creationTimeNode.AddNode(NodeRecord.Create("Millisecond").AddInt32(dateTime.Millisecond))

            AddNode(creationTimeNode)

            ' The Creator text is a fixed application name followed by the passed assemblyVersion,
            ' so "1.2" gives a creator ending in " 1.2".
            AddNode(NodeRecord.Create("Creator").AddString($"UPK Explorer {assemblyVersion}"))

            'example exported scene comment
            'Exporter_Version=0801.2011.0214
            'Exporter_OS=Win32

            'Original_Application_Name=OpenMCDF
            'Original_Application_Version=1.0.0.0
            'Original_File_Name=E:/test2.fbx
            'Original_logo_For_OLE_files_((*.dnb))=1
            'Original_AppName_For_OLE_files_((*.dnb))=

            'Last_Application_Name=UPK Explorer
            'Last_Application_Version=
            'Last_File_Name=E:/test2.fbx
            'Last_logo_For_OLE_files_((*.dnb))=1
            'Last_AppName_For_OLE_files_((*.dnb))=

            Dim sceneInfoNode = New NodeRecord("SceneInfo")
            ' These two string properties belong to the SceneInfo record itself, apart from the
            ' child nodes added below.
            sceneInfoNode.AddProperty(New StringProperty("GlobalInfo", "SceneInfo"))
            sceneInfoNode.AddProperty(New StringProperty("UserData"))

            sceneInfoNode.AddNode(NodeRecord.Create("Type").AddString("UserData"))
            sceneInfoNode.AddNode(NodeRecord.Create("Version").AddInt32(100))

            ' Every MetaData field except Version is written as an empty string.
            Dim metadataNode = New NodeRecord("MetaData")
            metadataNode.AddNode(NodeRecord.Create("Version").AddInt32(100))
            metadataNode.AddNode(NodeRecord.Create("Title").AddString(""))
            metadataNode.AddNode(NodeRecord.Create("Subject").AddString(""))
            metadataNode.AddNode(NodeRecord.Create("Author").AddString(""))
            metadataNode.AddNode(NodeRecord.Create("Keywords").AddString(""))
            metadataNode.AddNode(NodeRecord.Create("Revision").AddString(""))
            metadataNode.AddNode(NodeRecord.Create("Comment").AddString(""))
            sceneInfoNode.AddNode(metadataNode)

            ' "Original" and "LastSaved" are Compound entries, and their members are named with a
            ' pipe path such as "Original|ApplicationName". Their DateTime values are fixed text,
            ' unlike the real clock time in CreationTimeStamp, and the URLs and file names are all
            ' fixed as "/ue3.fbx".
            Dim p70Node = New NodeRecord("Properties70")
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("DocumentUrl", "KString", "Url", "", "/ue3.fbx"))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("SrcDocumentUrl", "KString", "Url", "", "/ue3.fbx"))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("Original", "Compound", "", ""))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("Original|ApplicationVendor", "KString", "", "", "RENNONIX"))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("Original|ApplicationName", "KString", "", "", "UPK Explorer"))
            ' Both version entries use the same assemblyVersion passed to the constructor, so
            ' Original and LastSaved always agree.
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("Original|ApplicationVersion", "KString", "", "", $"{assemblyVersion}"))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("Original|DateTime_GMT", "DateTime", "", "", "01/01/1970 00:00:00.000"))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("Original|FileName", "KString", "", "", "/ue3.fbx"))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("LastSaved", "Compound", "", ""))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("LastSaved|ApplicationVendor", "KString", "", "", "RENNONIX"))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("LastSaved|ApplicationName", "KString", "", "", "UPK Explorer"))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("LastSaved|ApplicationVersion", "KString", "", "", $"{assemblyVersion}"))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("LastSaved|DateTime_GMT", "DateTime", "", "", "01/01/1970 00:00:00.000"))
            p70Node.AddNode(NodeRecord.Create("P").AddStrings("Original|ApplicationNativeFile", "KString", "", "", ""))
            sceneInfoNode.AddNode(p70Node)

            AddNode(sceneInfoNode)
        End Sub

    End Class

    Public Class FileIdNode
        Inherits NodeRecord

        Public Sub New()
            MyBase.New("FileId")

            Dim uuid As Guid = Nothing
            Dim bytes() As Byte = uuid.ToByteArray
            Dim p = New RawDataProperty(bytes)

            ' Assigning _value directly replaces the bytes passed to the RawDataProperty
            ' constructor, so the identifier written is FBXConstants.FileId and not the Guid
            ' bytes.
            p._value = FBXConstants.FileId

            AddProperty(p)
        End Sub
    End Class

    ''' <summary>
    ''' Pairs an axis with a sign. Any negative Sign means the negative direction, and zero or
    ''' positive means the positive direction.
    ''' </summary>
    Public Class SignedAxis
        Public Sub New(axis As FBXAxes, sign As Integer)
            Me.Axis = axis
            Me.Sign = sign
        End Sub
        ''' <summary>
        ''' The integer is cast to FBXAxes without a range check, so values outside the enum are
        ''' kept unchanged and print as plain numbers.
        ''' </summary>
        Public Sub New(axisValue As Integer, sign As Integer)
            Me.Axis = CType(axisValue, FBXAxes)
            Me.Sign = sign
        End Sub

        Public Property Axis As FBXAxes
        Public Property Sign As Integer
        ''' <summary>
        ''' For example, Axis Y with Sign -1 gives "-Y", and Axis Z with Sign 1 gives "Z". Only the
        ''' sign's direction is shown, not its magnitude.
        ''' </summary>
        Public Overrides Function ToString() As String
            If Sign < 0 Then
                Return $"-{Axis}"
            Else
                Return $"{Axis}"
            End If
        End Function
    End Class

    Public Class GlobalSettingsNode
        Inherits NodeRecord

        ''' <summary>
        ''' Builds settings for writing a new file, with fixed axes, unit scale and time values.
        ''' </summary>
        Public Sub New()
            MyBase.New("GlobalSettings")
            AddNode(NodeRecord.Create("Version").AddInt32(1000))

            Dim node = New NodeRecord("Properties70")
            ' The defaults are +Z up, -Y front and +X coord, with the original up axis also +Z.
            ' These objects are kept on the properties and are also used to fill the P entries
            ' below.
            UpAxis = New SignedAxis(FBXAxes.Z, 1)
            FrontAxis = New SignedAxis(FBXAxes.Y, -1)
            CoordAxis = New SignedAxis(FBXAxes.X, 1)
            OriginalUpAxis = New SignedAxis(FBXAxes.Z, 1)

            ' Each axis becomes two int P entries: the enum value, and its sign as a separate
            ' "Sign" entry. A reader needs both of them to rebuild a SignedAxis.
            node.AddNode(NodeRecord.Create("P").AddStrings("UpAxis", "int", "Integer", "").AddInt32(CInt(UpAxis.Axis)))
            node.AddNode(NodeRecord.Create("P").AddStrings("UpAxisSign", "int", "Integer", "").AddInt32((UpAxis.Sign)))
            node.AddNode(NodeRecord.Create("P").AddStrings("FrontAxis", "int", "Integer", "").AddInt32(CInt(FrontAxis.Axis)))
            node.AddNode(NodeRecord.Create("P").AddStrings("FrontAxisSign", "int", "Integer", "").AddInt32((FrontAxis.Sign)))
            node.AddNode(NodeRecord.Create("P").AddStrings("CoordAxis", "int", "Integer", "").AddInt32(CInt(CoordAxis.Axis)))
            node.AddNode(NodeRecord.Create("P").AddStrings("CoordAxisSign", "int", "Integer", "").AddInt32((CoordAxis.Sign)))
            node.AddNode(NodeRecord.Create("P").AddStrings("OriginalUpAxis", "int", "Integer", "").AddInt32(CInt(OriginalUpAxis.Axis)))
            node.AddNode(NodeRecord.Create("P").AddStrings("OriginalUpAxisSign", "int", "Integer", "").AddInt32((OriginalUpAxis.Sign)))
            node.AddNode(NodeRecord.Create("P").AddStrings("UnitScaleFactor", "double", "Number", "").AddDouble(1))
            node.AddNode(NodeRecord.Create("P").AddStrings("OriginalUnitScaleFactor", "double", "Number", "").AddDouble(1))
            ' New Double(2) {} creates three elements, because 2 is the upper bound, and all three
            ' default to 0.
            node.AddNode(NodeRecord.Create("P").AddStrings("AmbientColor", "ColorRGB", "Color", "").AddDoubles(New Double(2) {}))
            node.AddNode(NodeRecord.Create("P").AddStrings("DefaultCamera", "KString", "", "", "Producer Perspective"))
            node.AddNode(NodeRecord.Create("P").AddStrings("TimeMode", "enum", "", "").AddInt32(0))
            node.AddNode(NodeRecord.Create("P").AddStrings("TimeSpanStart", "KTime", "Time", "").AddInt64(0))
            ' Both time span bounds are written as Int64 KTime values.
            node.AddNode(NodeRecord.Create("P").AddStrings("TimeSpanStop", "KTime", "Time", "").AddInt64(46186158000))
            ' CustomFrameRate is written as -1.
            node.AddNode(NodeRecord.Create("P").AddStrings("CustomFrameRate", "double", "Number", "").AddDouble(-1))
            AddNode(node)
        End Sub

        ''' <summary>
        ''' Used when wrapping a record that has already been read. Each axis is set only when both
        ''' its value entry and its sign entry are found; otherwise that property stays Nothing.
        ''' Callers must therefore check for Nothing before using UpAxis, FrontAxis, CoordAxis or
        ''' OriginalUpAxis.
        ''' </summary>
        Public Sub New(nodeRecord As NodeRecord)
            MyBase.New(nodeRecord)

            Dim upAxisValue = GetProperty70Int32("UpAxis")
            Dim upAxisSign = GetProperty70Int32("UpAxisSign")
            If (upAxisValue.HasValue AndAlso upAxisSign.HasValue) Then
                UpAxis = New SignedAxis(upAxisValue.Value, upAxisSign.Value)
            End If

            Dim frontAxisValue = GetProperty70Int32("FrontAxis")
            Dim frontAxisSign = GetProperty70Int32("FrontAxisSign")
            If (frontAxisValue.HasValue AndAlso frontAxisSign.HasValue) Then
                FrontAxis = New SignedAxis(frontAxisValue.Value, frontAxisSign.Value)
            End If

            Dim coordAxisValue = GetProperty70Int32("CoordAxis")
            Dim coordAxisSign = GetProperty70Int32("CoordAxisSign")
            If (coordAxisValue.HasValue AndAlso coordAxisSign.HasValue) Then
                CoordAxis = New SignedAxis(coordAxisValue.Value, coordAxisSign.Value)
            End If

            Dim originalUpAxisValue = GetProperty70Int32("OriginalUpAxis")
            Dim originalUpAxisSign = GetProperty70Int32("OriginalUpAxisSign")
            If (originalUpAxisValue.HasValue AndAlso originalUpAxisSign.HasValue) Then
                OriginalUpAxis = New SignedAxis(originalUpAxisValue.Value, originalUpAxisSign.Value)
            End If
        End Sub

        Public Property UpAxis As SignedAxis

        Public Property FrontAxis As SignedAxis

        Public Property OriginalUpAxis As SignedAxis

        Public Property CoordAxis As SignedAxis

        Public Sub Print()
            Dim originalUp = OriginalUpAxis
            Dim up = UpAxis
            Dim front = FrontAxis
            Dim coord = CoordAxis
        End Sub
    End Class

End Namespace
