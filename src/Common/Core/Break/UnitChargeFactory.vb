Imports ZaltaLor.Extensions

Namespace Common.Core.Break
''' <summary>
''' Factory that returns Nothing instead of throwing whenever the inputs cannot make a usable unit
''' charge.
''' </summary>
Public Class UnitChargeFactory

    ''' <summary>
    ''' Constructs the unit charge.
    ''' </summary>
    '''
    Public Shared Function ConstructUnitCharge(pattern As BasicPattern,
                                               rock As Rock,
                                               explosive As LoadedExplosive) _
                                                      As UnitCharge

        ' Checked on its own first, because the next line reads HoleDiameter and would fail on a
        ' missing pattern.
        If pattern Is Nothing Then Return Nothing

        ' A hole diameter flagged by isNanOrZero counts as missing input, as does a missing rock
        ' or explosive.
        If pattern.HoleDiameter.isNanOrZero OrElse rock Is Nothing OrElse explosive Is Nothing _
            Then Return Nothing

        Return New UnitCharge(pattern, rock, explosive)
    End Function
End Class

End Namespace
