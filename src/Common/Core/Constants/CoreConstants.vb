Imports ZaltaLor.Common.Core.Break

Namespace Common.Core.Constants
    ''' <summary>
    ''' Names of the rock strength intersects an attenuation reflection line computes, as
    ''' AttenuationReflectionLine.SetIntersect expects them.
    ''' </summary>
    Public Module CoreConstants
        Public Const CPA_StaticTensileStrength As String = AttenuationReflectionLine.PI_STS_INTERSECT
        Public Const CPA_StaticCompressiveStrength As String = AttenuationReflectionLine.PI_SCS_INTERSECT
        Public Const CPA_DynamicTensileStrength As String = AttenuationReflectionLine.PI_DTS_INTERSECT
        Public Const CPA_DynamicCompressiveStrength As String = AttenuationReflectionLine.PI_DCS_INTERSECT
    End Module
End Namespace
