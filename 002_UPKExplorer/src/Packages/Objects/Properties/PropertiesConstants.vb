' Thresholds for showing array and byte properties inline or collapsed.
Namespace Packages.Objects.Properties
Public Class PropertiesConstants

    Public Const MaxDisplaySimpleArrayCount As Integer = 10
    Public Const MaxFlatListStructureArrayCount As Integer = 100

    Public Const MaxDisplayByteCount As Integer = 32

    Public Const BytesPerRow As Integer = 32

End Class
End Namespace
