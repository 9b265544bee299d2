' Holds what every profile shares: the PackageProfileId and parser name given at construction, a
' public IsSupported flag that derived constructors set, and an UnsupportedProfileMessage that the
' protected Set* helpers can replace. AreEqual rejects Nothing, a different concrete type or a
' different IsSupported before it hands over to the derived ArePropertiesEqual.
Namespace PackageProfiles
''' <summary>
''' Generic Profile information.
''' </summary>
''' <remarks>
''' Use this as an abstract base class.
''' </remarks>
Public MustInherit Class ProfileBase
    Implements IProfile

#Region "Private Fields"

    Private ReadOnly _parserName As String
    Private ReadOnly _profile As PackageProfileId
#End Region

#Region "Constructor"
    ''' <summary>
    ''' Class constructor for any game.
    ''' </summary>
    ''' <param name="profile">Target game</param>
    ''' <param name="parserName">Parser class identification.</param>
    Public Sub New(ByVal profile As PackageProfileId, parserName As String)

        If (profile Is Nothing) Then
            Throw New ArgumentNullException(NameOf(profile))
        End If

        ' An empty parser name is rejected as well, and it also throws ArgumentNullException
        ' rather than ArgumentException.
        If (String.IsNullOrEmpty(parserName)) Then
            Throw New ArgumentNullException(NameOf(parserName))
        End If

        _profile = profile
        _parserName = parserName
        If profile IsNot Nothing Then
            ' This is the default message until a derived constructor replaces it. For example,
            ' parser name Texture2D with file version 600 and licensee version 10 gives "Texture2D
            ' parser does not support this specific package version: 600.10".
            UnsupportedProfileMessage = $"{parserName} parser does not support this specific package version: {profile.FileVersion}.{profile.LicenseeVersion}"
        End If
    End Sub
#End Region

#Region "Properties"
    ''' <summary>
    ''' The information that profile is supported by present code.
    ''' </summary>
    Public Property IsSupported As Boolean Implements IProfile.IsSupported

    ''' <summary>
    ''' The message returned when profile is not supported.
    ''' </summary>
    Public Property UnsupportedProfileMessage As String Implements IProfile.UnsupportedProfileMessage

#End Region

#Region "Methods"

    ''' <summary>
    ''' When AreEqual calls this, other is never Nothing and is the same concrete type as Me.
    ''' </summary>
    Public MustOverride Function ArePropertiesEqual(ByVal other As IProfile) As Boolean

    ''' <summary>
    ''' Replaces the default message with one that carries only the version pair and not the parser
    ''' name.
    ''' </summary>
    Protected Sub SetGameNotSupportedMessage()
        UnsupportedProfileMessage = $"This specific package version: {Me._profile.FileVersion}.{Me._profile.LicenseeVersion} is not supported"
    End Sub

    Protected Sub SetUnsupportedProfileMessageVersionRange(unsupportedMinVersion As Integer, unsupportedMaxVersion As Integer)
        UnsupportedProfileMessage = $"{Me._parserName} parser does not support package versions between {unsupportedMinVersion} and {unsupportedMaxVersion}. Package is {Me._profile.FileVersion}.{Me._profile.LicenseeVersion}"
    End Sub

    Protected Sub SetUnsupportedProfileMessageVersionAbove(supportedMaxVersion As Integer)
        UnsupportedProfileMessage = $"{Me._parserName} parser does not support package versions above {supportedMaxVersion}. Package is {Me._profile.FileVersion}.{Me._profile.LicenseeVersion}"
    End Sub

    Public Function AreEqual(other As IProfile) As Boolean Implements IProfile.AreEqual
        If (other Is Nothing) Then
            Return False
        ElseIf Me.GetType <> other.GetType Then
            Return False
        ElseIf Me.IsSupported <> DirectCast(other, ProfileBase).IsSupported Then
            Return False
        Else
            Return ArePropertiesEqual(other)
        End If
    End Function
#End Region
End Class

End Namespace
