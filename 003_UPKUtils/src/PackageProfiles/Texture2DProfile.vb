' Works out, from a PackageProfileId, the layout switches for Texture2D data: Has* flags for
' optional parts and UnknownByteCount_* byte counts at two positions. The constructor turns source
' art on by default and adds further flags by file version threshold. A GameId Select then
' overrides single fields and sets IsSupported. Callers read the results through the
' ITexture2DProfile getters. ArePropertiesEqual, reached through ProfileBase.AreEqual, compares
' all thirteen fields.
Namespace PackageProfiles
Public Class Texture2DProfile
    Inherits ProfileBase
    Implements ITexture2DProfile

#Region "Private Fields"
    ''' <summary>
    ''' Fields that no rule sets stay False or 0.
    ''' </summary>
    Private _HasTFCguid As Boolean
    Private _HasCachedPVRTCMips As Boolean
    Private _HasSourceArt As Boolean
    Private _HasSourceFilePath As Boolean
    ''' <summary>
    ''' These are byte counts at the positions their names give. The cases below use 0, 8, 16, 20 or
    ''' 68 after source art, and 0 or 16 after mipmaps.
    ''' </summary>
    Private _UnknownByteCount_AfterSourceArt As Integer
    Private _UnknownByteCount_AfterMipmaps As Integer
    Private _HasCachedFlashMips As Boolean
    Private _HasCachedETCMips As Boolean
    Private _HasUnknownIntArrayBeforeMipmaps As Boolean
    Private _HasSourceArt2 As Boolean
    Private _IsBC7StoredAsEnum22 As Boolean
    Private _HasTFCNameAsStringWithExtension As Boolean
    Private _HasSizeAndFormatAsProperties As Boolean
#End Region

#Region "Properties"

    ''' <summary>
    ''' This and the following getters only return values fixed by the constructor.
    ''' </summary>
    Public ReadOnly Property HasTFCguid As Boolean Implements ITexture2DProfile.HasTFCguid
        Get
            Return _HasTFCguid
        End Get
    End Property


    Public ReadOnly Property HasCachedPVRTCMips As Boolean Implements ITexture2DProfile.HasCachedPVRTCMips
        Get
            Return _HasCachedPVRTCMips
        End Get
    End Property

    Public ReadOnly Property HasSourceArt As Boolean Implements ITexture2DProfile.HasSourceArt
        Get
            Return _HasSourceArt
        End Get
    End Property

    Public ReadOnly Property HasSourceFilePath As Boolean Implements ITexture2DProfile.HasSourceFilePath
        Get
            Return _HasSourceFilePath
        End Get
    End Property

    Public ReadOnly Property UnknownByteCount_AfterSourceArt As Integer Implements ITexture2DProfile.UnknownByteCount_AfterSourceArt
        Get
            Return _UnknownByteCount_AfterSourceArt
        End Get
    End Property

    Public ReadOnly Property UnknownByteCount_AfterMipmaps As Integer Implements ITexture2DProfile.UnknownByteCount_AfterMipmaps
        Get
            Return _UnknownByteCount_AfterMipmaps
        End Get
    End Property

    Public ReadOnly Property HasCachedFlashMips As Boolean Implements ITexture2DProfile.HasCachedFlashMips
        Get
            Return _HasCachedFlashMips
        End Get
    End Property

    Public ReadOnly Property HasCachedETCMips As Boolean Implements ITexture2DProfile.HasCachedETCMips
        Get
            Return _HasCachedETCMips
        End Get
    End Property

    Public ReadOnly Property HasUnknownIntArrayBeforeMipmaps As Boolean Implements ITexture2DProfile.HasUnknownIntArrayBeforeMipmaps
        Get
            Return _HasUnknownIntArrayBeforeMipmaps
        End Get
    End Property

    Public ReadOnly Property HasSourceArt2 As Boolean Implements ITexture2DProfile.HasSourceArt2
        Get
            Return _HasSourceArt2
        End Get
    End Property

    Public ReadOnly Property IsBC7StoredAsEnum22 As Boolean Implements ITexture2DProfile.IsBC7StoredAsEnum22
        Get
            Return _IsBC7StoredAsEnum22
        End Get
    End Property

    Public ReadOnly Property HasTFCNameAsStringWithExtension As Boolean Implements ITexture2DProfile.HasTFCNameAsStringWithExtension
        Get
            Return _HasTFCNameAsStringWithExtension
        End Get
    End Property

    Public ReadOnly Property HasSizeAndFormatAsProperties As Boolean Implements ITexture2DProfile.HasSizeAndFormatAsProperties
        Get
            Return _HasSizeAndFormatAsProperties
        End Get
    End Property

#End Region

#Region "Constructoor"
    Public Sub New(profile As PackageProfileId)
        MyBase.New(profile, "Texture2D")

        ' Cleared first. Every case but one sets it back to True, and the exception keeps the base
        ' constructor's message naming the Texture2D parser.
        IsSupported = False

        ' On for every file version; only GameId cases clear it.
        _HasSourceArt = True

        ' The thresholds add up. For example, FileVersion 700 passes 297, 567 and 674 but not 857
        ' or 864. It therefore gets size and format as properties, the TFC guid and cached PVRTC
        ' mips, but no Flash or ETC mips.
        If profile.FileVersion >= 297 Then
            ' No case below overrides this flag, so it depends on the file version alone.
            _HasSizeAndFormatAsProperties = True
        End If
        If profile.FileVersion >= 567 Then
            _HasTFCguid = True
        End If

        If profile.FileVersion >= 674 Then
            _HasCachedPVRTCMips = True
        End If

        If profile.FileVersion >= 857 Then
            _HasCachedFlashMips = True
        End If
        If profile.FileVersion >= 864 Then
            _HasCachedETCMips = True
        End If

        ' Each case changes only the fields it lists, and unlisted fields keep their
        ' version-derived values.
        Select Case profile.GameId
            ' These ids drop the TFC guid and all cached mip flags but keep source art.
            Case GameId.Huxley_V402_L0,
                 GameId.Huxley_V402_L10,
                 GameId.Huxley_V491_L13_16,
                 GameId.Huxley_V496_L16,
                 GameId.Huxley_V496_L17_21,
                 GameId.Huxley_V496_L22_23
                _HasTFCguid = False
                _HasCachedPVRTCMips = False
                _HasCachedFlashMips = False
                _HasCachedETCMips = False
                IsSupported = True
            Case GameId.DCUniverse_V648_6405
                _HasTFCguid = False
                _HasCachedPVRTCMips = False
                _HasCachedFlashMips = False
                _HasCachedETCMips = False
                IsSupported = True
            ' Sets 0 bytes after source art and no int array explicitly. It leaves _HasTFCguid at
            ' the value the 567 threshold gave.
            Case GameId.MK_MortalKombatKompleteEdition_V472_L46
                _HasSourceArt2 = True
                _UnknownByteCount_AfterSourceArt = 0
                _HasUnknownIntArrayBeforeMipmaps = False
                _HasCachedPVRTCMips = False
                _HasCachedFlashMips = False
                _HasCachedETCMips = False
                IsSupported = True
            ' Adds 8 bytes after source art and the int array before mipmaps, and turns the TFC
            ' guid and all cached mips off.
            Case GameId.MK_Injustice_V573_L49
                _HasSourceArt2 = True
                _UnknownByteCount_AfterSourceArt = 8
                _HasUnknownIntArrayBeforeMipmaps = True
                _HasTFCguid = False
                _HasCachedPVRTCMips = False
                _HasCachedFlashMips = False
                _HasCachedETCMips = False
                IsSupported = True
            ' Same as the case above, but these two ids, together with the next case, are the only
            ' ones that set BC7 stored as enum 22 and the TFC name as a string with extension.
            Case GameId.MK_MortalKombatX_V677_L157,
                 GameId.Injustice2_V732_L157
                _HasSourceArt2 = True
                _HasTFCguid = False
                _UnknownByteCount_AfterSourceArt = 8
                _HasUnknownIntArrayBeforeMipmaps = True
                _HasCachedPVRTCMips = False
                _HasCachedFlashMips = False
                _HasCachedETCMips = False
                _IsBC7StoredAsEnum22 = True
                _HasTFCNameAsStringWithExtension = True
                IsSupported = True
            ' The only case that clears both source art flags. Instead, 68 bytes follow the source
            ' art position.
            Case GameId.MortalKombat11_v769L157
                _HasSourceArt = False
                _HasSourceArt2 = False
                _HasTFCguid = False
                _UnknownByteCount_AfterSourceArt = 68
                _HasUnknownIntArrayBeforeMipmaps = False
                _HasCachedPVRTCMips = False
                _HasCachedFlashMips = False
                _HasCachedETCMips = False
                _IsBC7StoredAsEnum22 = True
                _HasTFCNameAsStringWithExtension = True
                IsSupported = True
            Case GameId.MassEffect3_V684_L185, GameId.MassEffect3_V684_L194, GameId.MassEffectLE3_V685_L205
                _HasSourceArt = False
                IsSupported = True
            Case GameId.Bioshock3_V727_L75, GameId.Bioshock3_V727_L78
                _HasSourceArt = False
                _HasTFCguid = False
                _HasCachedPVRTCMips = False
                _HasCachedFlashMips = False
                _HasCachedETCMips = False
                IsSupported = True
            ' No source art, but 20 bytes after its position, the int array before mipmaps, and
            ' explicitly 0 bytes after mipmaps.
            Case GameId.Borderlands_V595_L58
                _HasSourceArt = False
                _UnknownByteCount_AfterSourceArt = 20
                _HasUnknownIntArrayBeforeMipmaps = True
                _UnknownByteCount_AfterMipmaps = 0
                IsSupported = True
            ' This case and the next are the only ones with bytes after mipmaps: 16 after source
            ' art and 16 after mipmaps. This case keeps source art, and the next one removes it.
            Case GameId.Borderlands_V584_L57, GameId.Borderlands_V584_L58, GameId.BorderlandsGOTY_V594_L58_OverrideV584
                _UnknownByteCount_AfterSourceArt = 16
                _UnknownByteCount_AfterMipmaps = 16
                IsSupported = True
            Case GameId.Borderlands2_V832_L46
                _HasSourceArt = False
                _UnknownByteCount_AfterSourceArt = 16
                _UnknownByteCount_AfterMipmaps = 16
                IsSupported = True
            Case GameId.Transformers_V511_L144, GameId.Transformers_V511_L145, GameId.Transformers_V537_L174
                _HasSourceArt = False
                IsSupported = True
            ' Removes source art, the TFC guid and all cached mips whatever the thresholds set.
            Case GameId.Transformers_V846_L181_OverrideV566
                _HasSourceArt = False
                _HasCachedPVRTCMips = False
                _HasCachedFlashMips = False
                _HasCachedETCMips = False
                _HasTFCguid = False
                IsSupported = True
            ' Left unsupported, with the base constructor's message.
            Case GameId.APB_V547_L31, GameId.APB_V547_L32
                IsSupported = False
            ' The only case that sets _HasSourceFilePath. All other fields stay version-derived.
            Case GameId.Tera_V574_L9_10, GameId.Tera_V610_L13_14

                _HasSourceFilePath = True
                IsSupported = True
            Case Else
                IsSupported = True
        End Select
    End Sub
#End Region

#Region "Base Methods"
    ''' <summary>
    ''' Compare the properties of the other profile
    ''' </summary>
    Public Overrides Function ArePropertiesEqual(other As IProfile) As Boolean

        ' The DirectCast throws InvalidCastException for anything that is not an
        ' ITexture2DProfile. AreEqual's type check prevents this on its path.
        Dim otherTextProfile As ITexture2DProfile = DirectCast(other, ITexture2DProfile)

        ' Returns False at the first field that differs. A new field has to be added to this chain
        ' as well, or profiles that differ only in it compare equal.
        If Me.HasTFCguid <> otherTextProfile.HasTFCguid Then
            Return False
        ElseIf Me.HasCachedPVRTCMips <> otherTextProfile.HasCachedPVRTCMips Then
            Return False
        ElseIf Me.HasSourceArt <> otherTextProfile.HasSourceArt Then
            Return False
        ElseIf Me.HasSourceFilePath <> otherTextProfile.HasSourceFilePath Then
            Return False
        ElseIf Me.UnknownByteCount_AfterSourceArt <> otherTextProfile.UnknownByteCount_AfterSourceArt Then
            Return False
        ElseIf Me.UnknownByteCount_AfterMipmaps <> otherTextProfile.UnknownByteCount_AfterMipmaps Then
            Return False
        ElseIf Me.HasCachedFlashMips <> otherTextProfile.HasCachedFlashMips Then
            Return False
        ElseIf Me.HasCachedETCMips <> otherTextProfile.HasCachedETCMips Then
            Return False
        ElseIf Me.HasUnknownIntArrayBeforeMipmaps <> otherTextProfile.HasUnknownIntArrayBeforeMipmaps Then
            Return False
        ElseIf Me.HasSourceArt2 <> otherTextProfile.HasSourceArt2 Then
            Return False
        ElseIf Me.IsBC7StoredAsEnum22 <> otherTextProfile.IsBC7StoredAsEnum22 Then
            Return False
        ElseIf HasTFCNameAsStringWithExtension <> otherTextProfile.HasTFCNameAsStringWithExtension Then
            Return False
        ElseIf HasSizeAndFormatAsProperties <> otherTextProfile.HasSizeAndFormatAsProperties Then
            Return False
        Else
            Return True
        End If
    End Function

#End Region

End Class
End Namespace
