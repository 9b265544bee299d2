' Declares name creation: CreateName returns an integer, and GetOrCreateName returns a UNameIndex.
Imports UPK.Utils.Core

Namespace Packages
    Public Interface INameManager

        Function CreateName(ByVal name As String) As Integer
        Function GetOrCreateName(ByVal value As String) As UNameIndex

    End Interface
End Namespace
