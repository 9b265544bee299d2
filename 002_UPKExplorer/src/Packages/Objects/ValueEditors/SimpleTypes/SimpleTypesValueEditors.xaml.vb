Imports System.Windows.Controls

Namespace Packages.Objects.ValueEditors.SimpleTypes

#Region " Bool as Byte "
Partial Public Class BoolAsByteView
    Inherits UserControl
End Class
#End Region

#Region " Bool as Int32 "
Partial Public Class BoolAsInt32View
    Inherits UserControl
End Class
#End Region

#Region " Byte "
Partial Public Class ByteView
    Inherits UserControl
End Class
#End Region

#Region " Enum with Byte "
Partial Public Class EnumWithByteView
    Inherits UserControl
End Class
#End Region

#Region " Enum with Name "
Partial Public Class EnumWithNameView
    Inherits UserControl
End Class
#End Region

End Namespace
