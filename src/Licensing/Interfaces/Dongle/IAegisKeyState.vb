Imports ZaltaLor.Licensing.Entities.Dongle

Namespace Licensing.Interfaces.Dongle
    ''' <summary>
    ''' Extends the raw key state with feature flags, a licence type and trial counters, each
    ''' changed through a setter method rather than a settable property.
    ''' </summary>
    Public Interface IAegisKeyState
        Inherits IKeyState

#Region "METHODS"

        ''' <summary>
        ''' Turns the state of the key into a basic string representation.
        ''' </summary>
        ''' <returns>A string key that can still function on the same machine and only that machine.</returns>
        ''' <remarks>This should be saved and returned when debugging for the UG team to see.</remarks>
        Function BasicString() As String

        ''' <summary>
        ''' Called when the current key has to decrement the trial days left as the program finishes execution
        ''' </summary>
        ''' <remarks></remarks>
        Sub DecrementTrialDays()

        ''' <summary>
        ''' Each setter pairs with a Has property below, for example SetBreak with HasBreak,
        ''' SetFieldFit with HasFitFields and SetComparisons with HasComparison.
        ''' </summary>
        Sub SetBreak(ByVal state As Boolean)
        Sub SetAdvancedCosting(ByVal state As Boolean)
        Sub SetAdvancedIsosurface(ByVal state As Boolean)
        Sub SetFieldFit(ByVal state As Boolean)
        Sub SetComparisons(ByVal state As Boolean)
        Sub SetBlockModelEvaluation(ByVal state As Boolean)
        Sub SetBlockModelViewing(ByVal state As Boolean)
        Sub SetBasicDesigner(ByVal state As Boolean)

        REM / License Setters
        Sub SetLicenseType(ByVal value As AegisKeyState.LicenseTypeOptions)
        ''' <summary>
        ''' TrialDaysLeft is set here, but TrialCurrentDayCounter has no setter on this interface.
        ''' </summary>
        Sub SetTrialDaysLeft(ByVal days As Integer)
        Sub SetAegisVersion(ByVal version As Integer)
        Sub SetOneTimePIN(ByVal value As Integer)

#End Region

#Region "PROPERTIES"

        ReadOnly Property HasBlockModelEvaluation As Boolean

        ReadOnly Property HasBlockModelViewing As Boolean

        ReadOnly Property HasBasicDesigner As Boolean

        ReadOnly Property HasComparison As Boolean

        ReadOnly Property HasFitFields As Boolean

        ReadOnly Property HasAdvancedIsosurface As Boolean

        ReadOnly Property HasAdvancedCosting As Boolean

        ReadOnly Property HasBreak As Boolean

        ReadOnly Property LicenseType As AegisKeyState.LicenseTypeOptions

        ''' <summary>
        ''' Number of days allowed on this license
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property TrialDaysLeft As Integer

        ''' <summary>
        ''' Number representing the number of days this software has been used. If an error occurs, it is not incremented.
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        ReadOnly Property TrialCurrentDayCounter As Integer

        ''' <summary>
        ''' Set through SetAegisVersion as an Integer, not as a Version.
        ''' </summary>
        ReadOnly Property AegisVersion As Integer

        ''' <summary>
        ''' CustomerID and DistributorID have no setters here, unlike OneTimePIN.
        ''' </summary>
        ReadOnly Property CustomerID As Integer

        ReadOnly Property DistributorID As Integer

        ReadOnly Property OneTimePIN As Integer

#End Region

    End Interface
End Namespace
