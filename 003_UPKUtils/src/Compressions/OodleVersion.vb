Namespace Compressions
    ''' <summary>
    ''' The named values of a profile's OodleVersion number (ICompressionProfile.OodleVersion),
    ''' which the Oodle codec takes as its version argument. They share the profile's 4..7 space:
    ''' 6 is Selkie (the Switch builds of Borderlands) and 7 is Kraken (the default of every other
    ''' profile, and what data without a profile is decoded with). 4 and 5 have no name here and
    ''' are passed on as they are.
    ''' </summary>
    Public Enum OodleVersion
        Selkie = 6
        Kraken = 7
    End Enum
End Namespace
