' Converts a priming rule between its core object and a data package in which enum-valued settings
' are stored as plain integers. The detonator and primer are handed to DetonatorDP and PrimerDP in
' both directions. Loading checks each stored integer against its enum before assigning it. It
' reads the unit against either a length enum or a percent enum, depending on the measurement
' type, so MeasurementType has to be settled before Unit.
Imports iRing.Library.Helper
Imports iRing.Library.Helper.Serialization
Imports ZaltaLor.Common.Math

Namespace Serialization
    Public Class PrimingRuleDP
        Public Property Enabled As Boolean
        Public Property MeasurementType As Integer
        Public Property ReferencePoint As Integer
        Public Property Distance As Double
        Public Property Unit As Integer
        Public Property MinChargeLength As Double
        Public Property MaxChargeLength As Double
        Public Property Primer As PrimerDP
        Public Property Detonator As DetonatorDP


        Public Shared Function GetDataPackage(p As Common.Core.PrimingRule) As PrimingRuleDP
            Dim dp As PrimingRuleDP = Nothing

#If 1 Then
            dp = New PrimingRuleDP
            dp.Enabled = p.Enabled
            dp.Distance = p.Distance
            dp.MaxChargeLength = p.MaxChargeLength
            dp.MinChargeLength = p.MinChargeLength
            dp.MeasurementType = p.MeasurementType
            dp.ReferencePoint = p.ReferencePoint
            ' Unit is stored as its integer value, and on load the measurement type decides which
            ' enum that value belongs to.
            dp.Unit = Convert.ToInt32(p.Unit)
            dp.Detonator = DetonatorDP.GetDataPackage(p.Detonator)
            dp.Primer = PrimerDP.GetDataPackage(p.Primer)
#End If

            Return dp

        End Function

        Public Shared Function LoadFromDataPackage(dp As PrimingRuleDP) As Common.Core.PrimingRule
            Dim aRule As Common.Core.PrimingRule

#If 1 Then
            If dp IsNot Nothing Then
                aRule = New Common.Core.PrimingRule With {
                    .Enabled = dp.Enabled,
                    .MaxChargeLength = dp.MaxChargeLength,
                    .MinChargeLength = dp.MinChargeLength,
                    .Detonator = DetonatorDP.LoadFromDataPackage(dp.Detonator),
                    .Primer = PrimerDP.LoadFromDataPackage(dp.Primer)}

                ' A stored integer outside ReferencePoints or MeasurementTypes is ignored, and the
                ' new PrimingRule keeps whatever value it already holds.
                If System.Enum.IsDefined(GetType(Common.Core.PrimingRule.ReferencePoints), dp.ReferencePoint) Then
                    aRule.ReferencePoint = CType(dp.ReferencePoint, Common.Core.PrimingRule.ReferencePoints)
                End If
                If System.Enum.IsDefined(GetType(Common.Core.PrimingRule.MeasurementTypes), dp.MeasurementType) Then
                    aRule.MeasurementType = CType(dp.MeasurementType, Common.Core.PrimingRule.MeasurementTypes)
                End If

                ' Reads the rule's measurement type after the checks above, so an undefined stored
                ' value falls back to the rule's existing type when the unit enum is chosen.
                Dim isAbsoluteMeasure As Boolean = aRule.MeasurementType = ZaltaLor.Common.Core.PrimingRule.MeasurementTypes.Absolute

                If (isAbsoluteMeasure) Then
                    If System.Enum.IsDefined(GetType(Common.Math.Units.Length.Unit), dp.Unit) Then
                        aRule.Unit = CType(dp.Unit, Common.Math.Units.Length.Unit)
                    End If
                Else
                    ' For example, if a rule's measurement type is not Absolute and its stored
                    ' unit is defined only in Length.Unit, the rule keeps its existing unit here.
                    Dim isPercentLengthUnit As Boolean = System.Enum.IsDefined(GetType(Units.Percent.Unit), dp.Unit)
                    If isPercentLengthUnit Then
                        aRule.Unit = CType(dp.Unit, Common.Math.Units.Percent.Unit)
                    End If
                End If
                ' Distance is copied as a raw number after Unit, with no conversion between units.
                aRule.Distance = dp.Distance

            Else
                aRule = Nothing
            End If
#End If

            Return aRule
        End Function

        ''' <summary>
        ''' 將可接受的型別傳出.
        ''' </summary>
        Public Shared Function GetAcceptableTypeNames() As String()
            Return {"UUMBase.PrimingRuleDP"}
        End Function

    End Class
End Namespace
