' Reads, builds and writes the binary FBX node tree, where each NodeRecord holds a 12-byte header
' (absolute end offset, property count, properties byte length), a name, typed properties and
' optionally a NodeRecordCollection of children. Reading recurses from a record into its
' collection and back. Each collection ends at an all-zero null record, which it keeps so it can
' be written again. Before writing, RefreshSize updates property sizes so that GetDataSize, which
' sums header, name, properties and children, yields correct end offsets. The fluent Add methods
' and the lookups by name or Int64 id let other code build and query records.
Imports System.Numerics
Imports UPK.Utils.FBX.Properties
Imports UPK.Utils.IO
Imports UPK.Utils.IO.Readers
Imports UPK.Utils.IO.Writers

Namespace FBX
    <DebuggerDisplay("{ToString()}")>
    Public Class NodeRecord
        ''' <summary>
        ''' Absolute stream position where this record, children included, ends; recomputed on write
        ''' for non-null records.
        ''' </summary>
        Private _endOffset As UInt32
        Private _propertyCount As UInt32
        ''' <summary>
        ''' Byte total of all property payloads as stored in the header; Read checks it against the
        ''' summed DataSize.
        ''' </summary>
        Private _propertiesLenght As UInt32
        Private _name As New Name
        Private _properties As New List(Of PropertyBase)
        ''' <summary>
        ''' Tracks whether children exist to read or write; the collection object itself can exist
        ''' without children, since the default constructor creates one.
        ''' </summary>
        Private _hasNodeCollection As Boolean = False
        Private _nodeCollection As NodeRecordCollection

        ''' <summary>
        ''' Used when reading: the collection must already exist because Read fills it in place.
        ''' </summary>
        Public Sub New()
            _nodeCollection = New NodeRecordCollection
        End Sub

        ''' <summary>
        ''' Shares the other record's property list and child collection rather than copying them,
        ''' so a derived type such as ConnectionsNode can wrap a record that was read and see its
        ''' content.
        ''' </summary>
        Public Sub New(node As NodeRecord)
            _endOffset = node._endOffset
            _propertyCount = node._propertyCount
            _propertiesLenght = node._propertiesLenght
            _name = node._name
            _properties = node._properties
            _hasNodeCollection = node._hasNodeCollection
            _nodeCollection = node._nodeCollection
        End Sub

        ''' <summary>
        ''' Leaves the child collection unset; AddNode creates it on first use.
        ''' </summary>
        Public Sub New(name As String)
            _name = New Name(name)
        End Sub

        Public Shared Function Create(nodeName As String) As NodeRecord
            Return New NodeRecord(nodeName)
        End Function

        Public ReadOnly Property Name As String
            Get
                Return _name.ToString
            End Get
        End Property

        Public ReadOnly Property Properties As IEnumerable(Of PropertyBase)
            Get
                Return _properties
            End Get
        End Property

        Public ReadOnly Property Nodes As IEnumerable(Of NodeRecord)
            Get
                Return _nodeCollection?.Nodes
            End Get
        End Property

        ''' <summary>
        ''' Header fields come first, then the name and exactly _propertyCount properties; any bytes
        ''' left before _endOffset are taken as a child list ending in a null record.
        ''' </summary>
        Public Sub Read(reader As IUBinaryReader)
            _endOffset = reader.ReadUInt32(IODataType.Any)
            _propertyCount = reader.ReadUInt32(IODataType.Any)
            _propertiesLenght = reader.ReadUInt32(IODataType.Any)

            _name.Read(reader)


            ' The bound is computed as a signed Long, so a count of zero reads nothing.
            For i = 0 To _propertyCount - 1
                Dim prop = FBXPropertyReader.Read(reader)
                _properties.Add(prop)
            Next

            ' Checks the header length against what the property readers consumed, e.g. a header
            ' of 20 with properties summing to 24 throws with Diff=4B.
            Dim propSize = _properties.Sum(Function(x) x.DataSize)
            If propSize <> _propertiesLenght Then
                Throw New InvalidOperationException($"Invalid prop lenght {propSize}. Expected {_propertiesLenght}. Diff={propSize - _propertiesLenght}B")
            End If

            ' A null record has end offset 0, so it never reads children.
            If reader.Position < _endOffset Then
                _hasNodeCollection = True
                _nodeCollection.Read(reader)
            End If

            ' Null records are exempt because their end offset is zero rather than a real
            ' position.
            If Not IsNull AndAlso reader.Position <> _endOffset Then
                Throw New InvalidOperationException($"Invalid read end offset {reader.Position}. Expected {_endOffset}. Diff={reader.Position - _endOffset}B")
            End If
        End Sub

        ''' <summary>
        ''' Looks in the Properties70 child for the first P node whose first string property equals
        ''' name and returns that node's first Int32 property, or Nothing if there is no such P node
        ''' or it has no Int32.
        ''' </summary>
        Public Function GetProperty70Int32(name As String) As Int32?
            Dim result As Int32? = Nothing

            Dim prop70 = GetNode("Properties70").GetNodes("P").FirstOrDefault(Function(x) x.Properties.OfType(Of StringProperty).Any AndAlso
                                                                               x.Properties.OfType(Of StringProperty).First._value = name)

            If prop70 IsNot Nothing Then
                result = prop70.Properties.OfType(Of Int32Property).FirstOrDefault?._value
            End If

            Return result

        End Function

        ''' <summary>
        ''' Every Add helper goes through here, which keeps _propertyCount equal to the list length;
        ''' returns Me for chaining.
        ''' </summary>
        Public Function AddProperty(prop As PropertyBase) As NodeRecord
            _properties.Add(prop)
            _propertyCount += 1

            Return Me
        End Function

        Public Function AddString(value As String) As NodeRecord
            AddProperty(New StringProperty(value))
            Return Me
        End Function

        ''' <summary>
        ''' Both strings go into a single StringProperty, not two properties.
        ''' </summary>
        Public Function AddString(value1 As String, value2 As String) As NodeRecord
            AddProperty(New StringProperty(value1, value2))
            Return Me
        End Function

        Public Function AddStrings(values As IEnumerable(Of String)) As NodeRecord
            For Each value In values
                AddProperty(New StringProperty(value))
            Next

            Return Me
        End Function

        Public Function AddStrings(ParamArray values() As String) As NodeRecord
            Return AddStrings(values.AsEnumerable())
        End Function

        Public Function AddDoubles(values As IEnumerable(Of Double)) As NodeRecord
            For Each value In values
                AddProperty(New DoubleProperty(value))
            Next

            Return Me
        End Function

        Public Function AddInt32(value As Int32) As NodeRecord
            AddProperty(New Int32Property(value))

            Return Me
        End Function

        Public Function AddBool(value As Byte) As NodeRecord
            AddProperty(New BoolProperty(value))

            Return Me
        End Function

        Public Function AddInt64(value As Int64) As NodeRecord
            AddProperty(New Int64Property(value))

            Return Me
        End Function

        Public Function AddDouble(value As Double) As NodeRecord
            AddProperty(New DoubleProperty(value))

            Return Me
        End Function

        Public Function AddDoubleArray(value As IEnumerable(Of Double)) As NodeRecord
            AddProperty(New DoubleArrayProperty(value))

            Return Me
        End Function

        Public Function AddDoubleArray(value As Matrix4x4) As NodeRecord
            AddProperty(DoubleArrayProperty.FromMatrix4x4(value))
            Return Me
        End Function

        Public Function AddInt32Array(value As IEnumerable(Of Int32)) As NodeRecord
            AddProperty(New Int32ArrayProperty(value))

            Return Me
        End Function


        ''' <summary>
        ''' Creates the child collection lazily, so a record built by name gains a child list, and
        ''' with it a null terminator, only once a child is added.
        ''' </summary>
        Public Sub AddNode(node As NodeRecord)
            If Not _hasNodeCollection Then
                _nodeCollection = New NodeRecordCollection()
                _hasNodeCollection = True
            End If

            _nodeCollection.AddNode(node)
        End Sub

        Public Sub AddNodes(nodes As IEnumerable(Of NodeRecord))
            For Each node In nodes
                AddNode(node)
            Next
        End Sub

        ''' <summary>
        ''' Depth-first search by id: matches this record when its first Int64 property equals id,
        ''' otherwise searches children in order; id 0 always yields Nothing.
        ''' </summary>
        Public Function GetNode(id As Int64) As NodeRecord
            If id = 0 Then Return Nothing
            Dim prop64 = _properties.OfType(Of Int64Property).FirstOrDefault()
            If prop64 IsNot Nothing AndAlso prop64._value = id Then Return Me

            If _hasNodeCollection Then Return _nodeCollection.GetNode(id)
            Return Nothing
        End Function

        ''' <summary>
        ''' Formats as "Name id: text" from the first Int64 and first string properties; with no
        ''' Int64 it is just ": text", and with neither it is empty.
        ''' </summary>
        Public ReadOnly Property IdString As String
            Get
                Dim result As String = ""
                Dim prop64 = _properties.OfType(Of Int64Property).FirstOrDefault()
                If prop64 IsNot Nothing Then result = $"{Name} {prop64._value}"

                Dim propString = _properties.OfType(Of StringProperty).FirstOrDefault()
                If propString IsNot Nothing Then
                    result += $": {propString._value}"
                End If

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Updates cached property sizes through the whole subtree; call before write so
        ''' GetDataSize and the written end offsets agree.
        ''' </summary>
        Public Sub RefreshSize()
            _properties.ForEach(Sub(x) x.RefreshSize())

            If _hasNodeCollection Then
                _nodeCollection.RefreshSize()
            End If
        End Sub

        ''' <summary>
        ''' For non-null records the end offset becomes current position plus GetDataSize, e.g.
        ''' position 100 and size 58 give 158, and the properties length is resummed; null records
        ''' write their stored zero fields unchanged.
        ''' </summary>
        Public Sub write(writer As IUBinaryWriter)
            If Not IsNull Then
                _endOffset = writer.Position + GetDataSize()
            End If

            writer.WriteUInt32(_endOffset)
            writer.WriteUInt32(_propertyCount)

            If Not IsNull Then
                _propertiesLenght = _properties.Sum(Function(x) x.DataSize)
            End If

            writer.WriteUInt32(_propertiesLenght)
            _name.Write(writer)

            For Each prop In _properties
                prop.Write(writer)
            Next

            ' Children and their null terminator follow the properties directly, so the end offset
            ' covers them.
            If _hasNodeCollection Then
                _nodeCollection.Write(writer)
            End If

            ' Catches any mismatch between GetDataSize and the bytes actually written.
            If Not IsNull AndAlso writer.Position <> _endOffset Then
                Throw New InvalidOperationException($"Invalid write end offset {writer.Position}. Expected {_endOffset}. Diff={writer.Position - _endOffset}B")
            End If

            If IsNull Then
                GetDataSize()
            End If
        End Sub

        ''' <summary>
        ''' Header 12 bytes plus name, summed property DataSize and, if present, the child
        ''' collection with its null record; e.g. a childless record whose name takes 5 bytes and
        ''' properties 13 bytes gives 30.
        ''' </summary>
        Public Function GetDataSize() As UInt32
            Dim result As UInt32 = 0

            result += 4 'End Offset
            result += 4 'PropertyCount
            result += 4 'Properties lenght

            result += _name.GetDataSize
            result += CUInt(_properties.Sum(Function(x) x.DataSize))

            If _hasNodeCollection Then
                result += _nodeCollection.GetDataSize
            End If

            Return result
        End Function

        ''' <summary>
        ''' True for the terminator record that ends every child list: all header fields zero and an
        ''' empty name.
        ''' </summary>
        Public Overloads ReadOnly Property IsNull As Boolean
            Get
                Return _endOffset = 0 AndAlso
                    _propertyCount = 0 AndAlso
                    _propertiesLenght = 0 AndAlso
                    _name.IsNull
            End Get
        End Property

        ''' <summary>
        ''' Returns the first direct child with that name; deeper levels are not searched.
        ''' </summary>
        Public Function GetNode(name As String) As NodeRecord
            Return _nodeCollection.GetNode(name)
        End Function

        Public Function GetNodes(name As String) As IEnumerable(Of NodeRecord)
            Return _nodeCollection.GetNodes(name)
        End Function

        Public Sub Print(level As Int32)
            Dim tabString = New String(vbTab, level)

            ' Records with exactly one property and no children print nothing; others hand their
            ' children to the collection one level deeper.
            If _properties.Count <> 1 OrElse If(_nodeCollection?.Count, 0) <> 0 Then
                Dim propTabString = New String(vbTab, level + 1)



                For Each prop In _properties
                Next

                _nodeCollection?.Print(level)

            End If

        End Sub

        ''' <summary>
        ''' A record with exactly one property and no children shows that value inline, otherwise
        ''' the property and child counts; an Int64 id is appended when present.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim result As String = Nothing

            If _properties.Count = 1 AndAlso If(_nodeCollection?.Count, 0) = 0 Then
                result = $"Node: {_name}, Value: {_properties.First()}"
            Else
                result = $"Node: {_name}, Properties: {_properties.Count}, Nodes: {If(_nodeCollection?.Count, 0)}"
            End If

            Dim idProp = _properties.OfType(Of Int64Property).FirstOrDefault()
            If idProp IsNot Nothing Then
                result += $", Id:{idProp}"
            End If

            Return result
        End Function
    End Class

    ''' <summary>
    ''' Ordered child list of a record, plus the null record that terminates it in the file.
    ''' </summary>
    Public Class NodeRecordCollection
        Protected _nodes As New List(Of NodeRecord)
        ''' <summary>
        ''' The terminator, set from the stream on Read or created empty on the first insert or add,
        ''' and written after the children.
        ''' </summary>
        Protected _nullNode As NodeRecord

        Public Sub New()
        End Sub

        Public ReadOnly Property Count As Int32
            Get
                Return _nodes.Count
            End Get
        End Property

        Public ReadOnly Property Nodes As IEnumerable(Of NodeRecord)
            Get
                Return _nodes
            End Get
        End Property

        Public Sub InsertNode(index As Int32, node As NodeRecord)
            _nodes.Insert(index, node)

            If _nullNode Is Nothing Then
                _nullNode = New NodeRecord
            End If
        End Sub

        Public Sub AddNode(node As NodeRecord)
            _nodes.Add(node)

            If _nullNode Is Nothing Then
                _nullNode = New NodeRecord
            End If
        End Sub

        ''' <summary>
        ''' Removes only the first child with that name; the list is left unchanged if none matches.
        ''' </summary>
        Public Sub RemoveNode(name As String)
            Dim node = GetNode(name)
            _nodes.Remove(node)
        End Sub

        Public Sub AddNodes(nodes As IEnumerable(Of NodeRecord))
            For Each node In nodes
                AddNode(node)
            Next

        End Sub

        ''' <summary>
        ''' Searches children in order, each recursively, and returns the first match.
        ''' </summary>
        Public Function GetNode(id As Int64) As NodeRecord
            For Each node In _nodes
                Dim result = node.GetNode(id)

                If result IsNot Nothing Then
                    Return result
                End If
            Next

            Return Nothing
        End Function

        ''' <summary>
        ''' Reads records until one is null; that record becomes _nullNode and is not added to the
        ''' list.
        ''' </summary>
        Public Sub Read(reader As IUBinaryReader)
            Dim isNullNode As Boolean = False

            While Not isNullNode
                Dim node = New NodeRecord()
                node.Read(reader)
                If node.IsNull Then
                    isNullNode = True
                    _nullNode = node
                Else
                    _nodes.Add(node)
                End If
            End While
        End Sub


        Public Sub RefreshSize()
            _nodes.ForEach(Sub(x) x.RefreshSize())
            _nullNode.RefreshSize()
        End Sub

        ''' <summary>
        ''' The null record is written last so a reader knows where the list ends.
        ''' </summary>
        Public Sub Write(writer As IUBinaryWriter)
            For Each node In _nodes
                node.write(writer)
            Next
            _nullNode.write(writer)
        End Sub

        ''' <summary>
        ''' Includes the null record, matching what Write emits.
        ''' </summary>
        Public Function GetDataSize() As UInt32
            Dim result As Int32 = 0
            Return CUInt(result) + CUInt(_nodes.Sum(Function(x) x.GetDataSize)) + _nullNode.GetDataSize
        End Function

        Public Function GetNode(name As String) As NodeRecord
            Return _nodes.FirstOrDefault(Function(x) x.Name = name)
        End Function

        ''' <summary>
        ''' Returns an array snapshot of all direct children with that name, in order.
        ''' </summary>
        Public Function GetNodes(name As String) As IEnumerable(Of NodeRecord)
            Return _nodes.Where(Function(x) x.Name = name).ToArray
        End Function

        Public Sub Print(level As Int32)
            For Each node In _nodes
                node.Print(level + 1)
            Next
        End Sub

    End Class
End Namespace
