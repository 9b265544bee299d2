' Declares adding one or many IObjectAdapter objects and removing a single one.
Imports UPK.Utils.Adapters.Objects

Namespace Packages
    Public Interface IObjectManager

        Sub AddObject(ByVal value As IObjectAdapter)
        Sub AddObjects(ByVal values As IEnumerable(Of IObjectAdapter))
        Sub RemoveObject(ByVal value As IObjectAdapter)

    End Interface
End Namespace
