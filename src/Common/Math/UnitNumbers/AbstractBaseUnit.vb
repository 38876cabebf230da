Imports System.ComponentModel
Imports ZaltaLor.Common.Math

Namespace Common.Math.UnitNumbers
''' <summary>
''' Equality uses UnitsType, Exponent, Prefix and BaseUnitIndex; subclasses supply the conversion
''' and string logic.
''' </summary>
Public MustInherit Class AbstractBaseUnit
    Implements INotifyPropertyChanged
    Implements IEquatable(Of AbstractBaseUnit)
    Implements ICloneable



    'used to Store the conversionValues to the base from  -> to, with BaseUnits
    ' quasi the fact of 1 Unit[] * ConversionValue = unit[to] * 1
    Public ConversionTable As Dictionary(Of Tuple(Of Int32, Int32), Double)

    ''' <summary>
    ''' A unit of the given kind with exponent 1 and no prefix; the subclass fills the conversion table.
    ''' </summary>
    Protected Sub New(ByVal unitsType As UnitNumberConstants.UnitType)
        Brandnew_UnitsType = unitsType
        Brandnew_Exponent = 1
        ConversionTable = New Dictionary(Of Tuple(Of Int32, Int32), Double)
        SetupConversionTable()
    End Sub

    Protected Sub New(ByVal other As AbstractBaseUnit)
        Me.New(other.UnitsType)
        _Prefix = other.Prefix
        Brandnew_Exponent = other.Exponent
        Brandnew_BaseUnitIndex = other.BaseUnitIndex
    End Sub

#Region "Properties"
    ''' <summary>
    ''' Bindingname for PropertyChange
    ''' </summary>
    Public Const PI_PREFIX As String = "Prefix"
    ''' <summary>
    ''' Bindingname for PropertyChange
    ''' </summary>
    Public PI_EXPONENT As String = "Exponent"
    ''' <summary>
    '''  Bindingname for PropertyChange
    ''' </summary>
    Public Const PI_BASE_UNIT_INDEX As String = "BaseUnitIndex"

    ''' <summary>
    ''' UnitsType has no setter, so only this class can assign it.
    ''' </summary>
    Private Brandnew_UnitsType As UnitNumberConstants.UnitType 'UnitsType
    Public ReadOnly Property UnitsType As UnitNumberConstants.UnitType
        Get
            Return Brandnew_UnitsType
        End Get

    End Property

    Protected _Prefix As UnitNumberConstants.UnitPrefix
    Public Property Prefix As UnitNumberConstants.UnitPrefix
        Get
            Return _Prefix
        End Get
        Set(value As UnitNumberConstants.UnitPrefix)
            ' The setters return early on an equal value, so PropertyChanged fires only on an
            ' actual change.
            Dim isEqual As Boolean = (_Prefix = value)
            If (isEqual) Then Return
            _Prefix = value
            OnPropertyChanged("Prefix")
        End Set

    End Property

    Private Brandnew_Exponent As Double
    Public Property Exponent() As Double
        Get
            Return Brandnew_Exponent
        End Get
        Set(value As Double)
            ' Exact Double comparison, so values that differ only by rounding still raise a
            ' change.
            Dim isEqual As Boolean = (Brandnew_Exponent = value)
            If (isEqual) Then Return
            Brandnew_Exponent = value
            OnPropertyChanged(PI_EXPONENT)
        End Set
    End Property

    Private Brandnew_BaseUnitIndex As Int32
    Public Property BaseUnitIndex As Int32
        Get
            Return Brandnew_BaseUnitIndex
        End Get
        Set(value As Int32)

            Dim isEqual As Boolean = value = Brandnew_BaseUnitIndex
            If (isEqual) Then Return
            Brandnew_BaseUnitIndex = value
            OnPropertyChanged("BaseUnitIndex")
        End Set
    End Property

#End Region


    ''' <summary>
    ''' Subclasses fill ConversionTable here.
    ''' </summary>
    Protected MustOverride Sub SetupConversionTable()
    Public MustOverride Function GetUnitString() As String
    Public MustOverride Function GetAbsUnitString() As String
    Public MustOverride Function GetUnitConversionFactorTo(ByVal unitOfLegnth As Integer, ByVal newPrefix As UnitNumberConstants.UnitPrefix) As Double
    ''' <summary>
    ''' liefert den Factor, um newunit* factor = self unit
    ''' </summary>
    ''' <param name="newUnit"></param>
    ''' <returns></returns>
    Public MustOverride Function ConvertTo(newUnit As Integer, newPrefix As UnitNumberConstants.UnitPrefix) As Double
    ''' <summary>
    ''' returns the factor of this unit to the BaseUnit
    ''' </summary>
    ''' <returns></returns>
    Public MustOverride Function ConvertToBase() As Double
    Public MustOverride Function CanBeConvertedTo(other As AbstractBaseUnit) As Boolean

    Public MustOverride Function IsBaseUnit() As Boolean

    ''' <summary>
    ''' Sets a new prefix and returns the factor that the value has to be multiplied with.
    ''' </summary>
    ''' <param name="newPrefix"></param>
    ''' <returns>The conversion factor from the old to the new prefix.</returns>
    Public Function UpdatePrefix(ByVal newPrefix As UnitNumberConstants.UnitPrefix) As Double
        'to keep Exponent cause on Prefix differ the value each time the uomPrefix only Unit  is set.

        Dim oldValue As Int32 = CType(newPrefix - Prefix, Int32)

        ' The difference of the prefix values is used as a power of ten, raised to Exponent.
        ' Example: difference 3, Exponent 2 gives 10^6.
        Dim factor = System.Math.Pow(System.Math.Pow(10, oldValue), Exponent)

        ' Writes the field directly, bypassing the Prefix setter, so no PropertyChanged is raised
        ' for this change.
        _Prefix = newPrefix

        Return factor

    End Function


    Public Function ConvertToAbst(newUnit As AbstractBaseUnit) As Double
        ' Conversion requires the same UnitsType and an exactly equal Exponent, otherwise it
        ' throws. A Nothing newUnit throws NullReferenceException.
        If UnitsType <> newUnit.UnitsType OrElse Exponent <> newUnit.Exponent Then
            Throw UnitNumberConstants.GetBaseUnitCastorConversionException(Me, newUnit, "no exact ConversionType.")
        End If
        Return ConvertTo(newUnit.BaseUnitIndex, newUnit.Prefix)
    End Function

    Public Overloads Function Equals(other As AbstractBaseUnit) As Boolean Implements IEquatable(Of AbstractBaseUnit).Equals

        If (Me Is other) Then Return True
        If other Is Nothing Then Return False
        ' Exponent is compared exactly, so units differing only by rounding are unequal.
        If UnitsType = other.UnitsType AndAlso Exponent = other.Exponent Then
            Return Prefix = other.Prefix AndAlso BaseUnitIndex = other.BaseUnitIndex

        End If
        Return False
    End Function

    Public Overrides Function Equals(obj As Object) As Boolean

        If (obj Is Nothing) Then Return False
        ' Objects that are not units are never equal; the rest go to the typed overload.
        If (Not TypeOf (obj) Is AbstractBaseUnit) Then Return False

        Return Equals(CType(obj, AbstractBaseUnit))

    End Function


    Public Event PropertyChanged(sender As Object, e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    Protected Sub OnPropertyChanged(propertyName As String)
        ' Handlers run synchronously, before the setter returns.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

    ''' <summary>
    ''' Creates a new <see cref="AbstractBaseUnit"/> ,a copy of this instance.
    ''' </summary>
    ''' <remarks>
    ''' extra copy function used too prevent naming conventions and disambiguities (https://msdn.microsoft.com/en-us/library/ms228024(v=vs.120).aspx)
    ''' </remarks>
    Public Function CloneObj() As Object Implements ICloneable.Clone
        ' Routes ICloneable to the typed Clone, so subclasses implement copying only once.
        Return Clone()
    End Function

    ''' <summary>
    ''' Creates a new <see cref="AbstractBaseUnit"/> ,a copy of this instance.
    ''' </summary>
    Public MustOverride Function Clone() As AbstractBaseUnit


End Class
End Namespace
