' Models the FBX Connections section, whose C children link object ids. The wrapping constructor
' mirrors every "OO" child into a list of ObjectConnection pairs, and AddObjectConnection keeps
' list and children in step, so queries and IsAncestor work on both read and built data. Property
' connections ("OP") are only written as child nodes and are not tracked in the list.
Imports UPK.Utils.FBX.Properties

Namespace FBX.Objects
    Public Class ObjectConnection
        Public Property Source As Long
        Public Property Target As Long

        Public Sub New(source As Long, target As Long)
            Me.Source = source
            Me.Target = target
        End Sub

    End Class

    Public Class ConnectionsNode
        Inherits NodeRecord
        Private _objectConnections As New List(Of ObjectConnection)
        Public Sub New()
            MyBase.New("Connections")
        End Sub

        Public Sub New(node As NodeRecord)
            MyBase.New(node)

            GetNodes("C")

            ' Only children whose first string property is "OO" are object-to-object links; others
            ' such as "OP" are skipped.
            Dim cNodes = GetNodes("C").Where(Function(x) x.Properties.OfType(Of StringProperty).FirstOrDefault?._value = "OO").ToArray
            For Each cNode In cNodes
                Dim values = cNode.Properties.OfType(Of Int64Property).ToArray

                ' The first Int64 is the source and the second the target; children with fewer
                ' than two are ignored.
                If values.Count > 1 Then
                    _objectConnections.Add(New ObjectConnection(values(0)._value, values(1)._value))
                End If
            Next

        End Sub

        ''' <summary>
        ''' Walks source links upward from target, e.g. with links 1→2 and 2→3, IsAncestor(1, 3)
        ''' finds 2 as the source of 3, then 1 as the source of 2, and returns True.
        ''' </summary>
        Public Function IsAncestor(sourceAncestor As Long, target As Long) As Boolean
            Dim ancestors = GetObjectConnectionSources(target)
            If ancestors.Any(Function(x) x = sourceAncestor) Then
                Return True
            Else
                For Each ancestor In ancestors
                    If IsAncestor(sourceAncestor, ancestor) Then
                        Return True
                    End If
                Next

                Return False
            End If
        End Function

        Public Sub AddObjectConnection(source As Long, target As Long)
            _objectConnections.Add(New ObjectConnection(source, target))
            AddNode(NodeRecord.Create("C").
                AddString("OO").
                AddInt64(source).
                AddInt64(target))
        End Sub

        Public Sub AddPropertyConnection(source As Long, target As Long, propertyName As String)
            AddNode(NodeRecord.Create("C").
                AddString("OP").
                AddInt64(source).
                AddInt64(target).
                AddString(propertyName))
        End Sub

        Public Function GetObjectConnectionTargets(source As Long) As IEnumerable(Of Long)
            Return _objectConnections.Where(Function(x) x.Source = source).Select(Function(x) x.Target).ToArray
        End Function

        Public Function GetObjectConnectionSources(target As Long) As IEnumerable(Of Long)
            Return _objectConnections.Where(Function(x) x.Target = target).Select(Function(x) x.Source).ToArray
        End Function

    End Class
End Namespace
