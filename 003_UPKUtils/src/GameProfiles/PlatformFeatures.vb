' Maps between platforms and byte order, and parses platform names, using two fixed lists of
' little- and big-endian platforms.
Imports UPK.Utils.IO
Namespace GameProfiles
Public Class PlatformFeatures
    Private Shared ReadOnly _littleEndianPlatforms As IEnumerable(Of Platforms) = {Platforms.PC, Platforms.PS4, Platforms.Switch}
    Private Shared ReadOnly _bigEndianPlatforms As IEnumerable(Of Platforms) = {Platforms.PS3, Platforms.XBox360, Platforms.WiiU}
    Public Shared Function GetPlatforms(endianness As Endianness) As IEnumerable(Of Platforms)
        If endianness = Endianness.LittleEndian Then
            Return _littleEndianPlatforms
        Else
            Return _bigEndianPlatforms
        End If
    End Function
    ''' <summary>
    ''' Any platform outside the big-endian list, Unknown included, is treated as little-endian.
    ''' </summary>
    Public Shared Function GetEndianness(platform As Platforms) As Endianness
        If _bigEndianPlatforms.Contains(platform) Then
            Return Endianness.BigEndian
        Else
            Return Endianness.LittleEndian
        End If
    End Function
    ''' <summary>
    ''' Nothing or an empty string defaults to PC. Otherwise the value is matched against enum names
    ''' ignoring case, so ps3 gives PS3, and an unmatched name gives Unknown.
    ''' </summary>
    Public Shared Function GetPlatform(value As String) As Platforms
        If String.IsNullOrEmpty(value) Then
            Return Platforms.PC
        End If
        Dim allPlatforms As IEnumerable(Of Platforms) =
            [Enum].GetValues(GetType(Platforms)).OfType(Of Platforms).ToArray
        If allPlatforms.Any(Function(x) x.ToString.ToLower = value.ToLower) Then
            Return (From x In allPlatforms
                    Where x.ToString.ToLower = value.ToLower
                    Select x).First
        Else
            Return Platforms.Unknown
        End If
    End Function

    ''' <summary>
    ''' Returns True for every platform.
    ''' </summary>
    Public Shared Function IsTextureEncodingSupported(platform As Platforms) As Boolean
        Return True
    End Function

End Class
End Namespace
