Imports ZaltaLor.Common.Core.Interfaces


Namespace Common.Math.Units
    ''' <summary>
    ''' Interface to distinguish a visual control whether it is a displaying base, target or dual units
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IBaseOrTargetUnit

        ''' <summary>
        ''' Set or Get whether the displayed units is the base units or the target units. True if base units
        ''' </summary>
        ''' <value></value>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Property DisplayBaseUnits() As Boolean

    End Interface

    ''' <summary>
    ''' Interface for classes which need a value to be converted into a specific unit format defined within the UnitLibrary
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IUnitDisplay
        Inherits IBaseOrTargetUnit

        ''' <summary>
        ''' True selects base units, with the same meaning as the DisplayBaseUnits property.
        ''' </summary>
        Sub UpdateUnits(ByVal display_base_units As Boolean)

        ''' <summary>
        ''' Converter used between base and target units when showing Value.
        ''' </summary>
        Property Units() As UnitConverter
        Property Value() As Double

    End Interface

    ''' <summary>
    ''' Interface for classes which need a list of values to be converted into a specific unit format defined within the UnitLibrary
    ''' </summary>
    ''' <remarks></remarks>
    Public Interface IUnitDelimitedDisplay
        Inherits IBaseOrTargetUnit

        ''' <summary>
        ''' The same base-or-target choice as in IUnitDisplay, applied to every entry in Values.
        ''' </summary>
        Sub UpdateUnits(ByVal display_base_units As Boolean)

        Property Units() As UnitConverter
        ''' <summary>
        ''' Raw values, one per delimited entry, all converted with the one shared Units converter.
        ''' </summary>
        Property Values() As List(Of Double)

    End Interface

End Namespace
