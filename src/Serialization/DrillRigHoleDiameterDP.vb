' Converts a drill rig hole diameter between its core object and a flat data package that holds
' its ID, hole diameter and time per length. GetDataPackage and LoadFromDataPackage copy the same
' three values in opposite directions, so a round trip gives back equal values.
Imports iRing.Library.Helper.Serialization
Imports clipper_library
Imports Newtonsoft.Json

Namespace Serialization
    Public Class DrillRigHoleDiameterDP
        ''' <summary>
        ''' 鑽鋼篩孔徑的編碼.
        ''' </summary>
        Public Property DrillRigHoleDiameterID As Integer
        Public Property HoleDiameter As Double
        Public Property TimePerLength As Double

        ''' <summary>
        ''' Expects a non-null source, because its fields are read directly without a check.
        ''' </summary>
        Public Shared Function GetDataPackage(ByVal data As ZaltaLor.Common.Core.DrillRigHoleDiameter) As DrillRigHoleDiameterDP
            Dim dp As New DrillRigHoleDiameterDP
            dp.DrillRigHoleDiameterID = data.DrillRigHoleDiameterID
            dp.HoleDiameter = data.HoleDiameter
            dp.TimePerLength = data.TimePerLength
            Return dp
        End Function

        Public Shared Function LoadFromDataPackage(ByVal dp As DrillRigHoleDiameterDP) As ZaltaLor.Common.Core.DrillRigHoleDiameter
            ' A missing package loads as Nothing rather than as an empty object.
            If dp Is Nothing Then Return Nothing

            Dim data As New ZaltaLor.Common.Core.DrillRigHoleDiameter
            data.DrillRigHoleDiameterID = dp.DrillRigHoleDiameterID
            data.HoleDiameter = dp.HoleDiameter
            data.TimePerLength = dp.TimePerLength
            Return data
        End Function

        ''' <summary>
        ''' 將可接受的型別傳出.
        ''' </summary>
        Public Shared Function GetAcceptableTypeNames() As String()
            Return {"UUMBase.DrillRigHoleDiameterDP", "ZaltaLor.DrillRigHoleDiameterDP"}
        End Function

    End Class
End Namespace
