Namespace Global.iRing.Aegis.Base
    ''' <summary>
    ''' The release a stream is written for. Later releases have larger values, so callers compare
    ''' versions with &lt; and &gt;=; several names stand for the same release.
    ''' </summary>
    Public Enum Version As Integer
        Unknown = 0
        NULL = Unknown
        Version1000 = 1000
        V1000 = Version1000
        v10_0_0_0 = Version1000
        UU_RELEASE_10_0 = Version1000
        iRing_2_5_22 = 1100
        Version_20 = 1200
        VersionControlV24 = 1300
        ReleaseNumber3 = 1400
        AtiSiriusExtend = 1500
        AtiSiriusProgressData = 1600
        AegisBaseVersion = 1700
        Final = 1800
        Latest = Final
        LatestVersion = Final
        Current = Final
        VERSION_MAX = Integer.MaxValue
    End Enum
End Namespace
