Namespace Common.Math
  ''' <summary>
  ''' Angle value conversion class that provides static methods for conversion between different angle units.
  ''' </summary>
  Public NotInheritable Class Angles

#Region "Constants"
    ''' <summary>
    ''' The value of PI.
    ''' </summary>
    Public Const PI As Double = 3.14159265359

    ''' <summary>
    ''' Conversion Factor for Degrees to Radians.
    ''' </summary>
    Public Const DEGREES_TO_RADIANS As Double = 0.01745329251

    ''' <summary>
    ''' Conversion Factor for Radians to Degrees.
    ''' </summary>
    Public Const RADIANS_TO_DEGREES As Double = 57.2957795131
#End Region

#Region "Construction"
    ''' <summary>
    ''' Hidden constructor.
    ''' </summary>
    Private Sub New()
    End Sub
#End Region

#Region "Methods"

    ''' <summary>
    ''' Converts from degrees to radians.
    ''' </summary>
    ''' <param name="degrees">The angle in degrees to convert.</param>
    ''' <returns>Returns the angle in radians.</returns>
    Public Shared Function Degrees2Radians(ByVal degrees As Double) As Double
      ' The factor is rounded, so 180 degrees gives 3.1415926518 rather than exactly PI.
      Return degrees * DEGREES_TO_RADIANS
    End Function

    ''' <summary>
    ''' Converts from radians to degrees.
    ''' </summary>
    ''' <param name="radians">The angle in radians to convert.</param>
    ''' <returns>Returns the angle in degrees.</returns>
    Public Shared Function Radians2Degrees(ByVal radians As Double) As Double
      ' A round trip through both methods drifts slightly, since the two rounded factors are not
      ' exact reciprocals.
      Return radians * RADIANS_TO_DEGREES
    End Function

#End Region

  End Class
End Namespace
