Namespace FBX
Public Class FBXConstants
    ''' <summary>
    ''' Held in Private Shared fields with getter-only properties, so only code inside this class
    ''' can reassign them.
    ''' </summary>
    Private Shared _Signature As Byte() = {&H4B, &H61, &H79, &H64, &H61, &H72, &H61, &H20, &H46, &H42, &H58, &H20, &H42, &H69, &H6E, &H61, &H72, &H79, &H20, &H20, &H0}
    Private Shared _UnknowHeaderBytes As Byte() = {&H1A, &H0}
    Private Shared _Version As UInt32 = &H1CE8
    Private Shared _FileId As Byte() = {&H28, &HB3, &H2A, &HEB, &HB6, &H24, &HCC, &HC2, &HBF, &HC8, &HB0, &H2A, &HA9, &H2B, &HFC, &HF1}
    Private Shared _FooterExtension As Byte() = {&HF8, &H5A, &H8C, &H6A, &HDE, &HF5, &HD9, &H7E, &HEC, &HE9, &HC, &HE3, &H75, &H8F, &H29, &HB}
    Private Shared _NodeIdBase As Long = 900000000
    ''' <summary>
    ''' The getter returns the stored array itself, not a copy, so every caller shares one instance
    ''' and a write into it changes the bytes all later callers see; the same holds for the other
    ''' Byte() properties.
    ''' </summary>
    Public Shared ReadOnly Property Signature As Byte()
        Get
            Return _Signature
        End Get
    End Property
    Public Shared ReadOnly Property UnknowHeaderBytes As Byte()
        Get
            Return _UnknowHeaderBytes
        End Get
    End Property
    Public Shared ReadOnly Property Version As UInt32
        Get
            Return _Version
        End Get
    End Property
    Public Shared ReadOnly Property FileId As Byte()
        Get
            Return _FileId
        End Get
    End Property
    Public Shared ReadOnly Property FooterExtension As Byte()
        Get
            Return _FooterExtension
        End Get
    End Property
    Public Shared ReadOnly Property NodeIdBase As Long
        Get
            Return _NodeIdBase
        End Get
    End Property
    ''' <summary>
    ''' Single-character type codes for property records in the binary FBX format: uppercase letters
    ''' mark scalar values, lowercase letters mark arrays of the matching scalar type, S a string
    ''' and R raw bytes.
    ''' </summary>
    Public Class Properties
        ''' <summary>
        ''' As Const Char values, these can serve directly as Select Case labels when matching a
        ''' type code.
        ''' </summary>
        Public Const BoolCode As Char = "C"c
        Public Const Int16Code As Char = "Y"c
        Public Const Int32Code As Char = "I"c
        Public Const Int64Code As Char = "L"c
        Public Const SingleCode As Char = "F"c
        Public Const DoubleCode As Char = "D"c
        Public Const BoolArrayCode As Char = "b"c
        Public Const Int32ArrayCode As Char = "i"c
        Public Const Int64ArrayCode As Char = "l"c
        Public Const SingleArrayCode As Char = "f"c
        Public Const DoubleArrayCode As Char = "d"c
        Public Const StringCode As Char = "S"c
        Public Const RawDataCode As Char = "R"c
    End Class
End Class
End Namespace
