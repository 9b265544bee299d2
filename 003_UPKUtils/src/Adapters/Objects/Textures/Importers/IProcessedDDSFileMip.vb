' Declares a DDS file mip that sits in a tree of mips, exposing its parent and children and
' attaching a child through AddChild.
Imports UPK.Utils.Images

Namespace Adapters.Objects.Textures.Importers
    Public Interface IProcessedDDSFileMip
        Inherits IDDSFileMip

#Region "Properties"
        ReadOnly Property ParentMip As IProcessedDDSFileMip
        ReadOnly Property ChildMips As IEnumerable(Of IProcessedDDSFileMip)
#End Region

#Region "Methods"
        Sub AddChild(mip As IProcessedDDSFileMip)
#End Region

    End Interface
End Namespace
