' Declares a tree node with depth, an optional parent group index, visibility, filtering and a
' parent link. BuildIndex takes its counter ByRef, so changes carry back to the caller.
Namespace Packages.Objects
    Public Interface IObject

        ReadOnly Property Depth As Integer
        ReadOnly Property ParentGroupIndex As Integer?
        Property IsVisible As Boolean
        Sub SetFilter(ByVal value As Boolean)
        Function GetFirstVisibleParent() As IObject
        Sub AutoExpand(ByVal mustExpandChildren As Boolean)
        Sub SetParent(ByVal parent As IObject)
        Sub BuildIndex(ByRef currentIndex As Integer)

    End Interface
End Namespace
