' Holds a cost amount together with its cost unit, and supports change notification, binary
' streaming, text parsing and numeric conversion. Setting Unit first converts the stored Value
' into the new unit through Units.Cost.Convert, so the amount keeps its meaning. Both setters
' raise PropertyChanged only when something actually changes. Read and Write share one layout: a
' version integer, then the unit as an integer, then the value as a double. The narrowing CType
' from String and ToString let the type round-trip through text, and most IConvertible members
' pass Value on to System.Convert.
Imports System.ComponentModel
Imports iRing.Aegis.Base
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Interfaces

Namespace Common.Math
    <LicenseProvider(GetType(ComponentLicenseProvider))>
    Public Class CostUnitValue
        Implements INotifyPropertyChanged
        Implements IStreamable
        Implements IConvertible
        Public Event PropertyChanged As PropertyChangedEventHandler Implements INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        ''' Runs once, before the type is first used; if license validation throws here, the type
        ''' cannot be initialised at all.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(CostUnitValue))
        End Sub

        Public Sub OnPropertyChanged(ByVal propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

        Public Const PI_UNIT As String = "Unit"
        Private themeCost As Units.Cost.unit
        Public Property Unit() As Units.Cost.unit
            Get
                Return Me.themeCost
            End Get
            Set(ByVal value As Units.Cost.unit)
                ' The conversion must run while themeCost still holds the old unit; switching the
                ' unit first would convert from the new unit to itself. The Value setter raises
                ' "Value" before this raises "Unit".
                If value <> Me.themeCost Then
                    Me.Value = Units.Cost.Convert(Me.Value, Me.themeCost, value)

                    Me.themeCost = value
                    Me.OnPropertyChanged("Unit")
                End If
            End Set
        End Property
        Public Const PI_VALUE As String = "Value"
        Private _value As Double
        Public Property Value() As Double
            Get
                Return _value
            End Get
            Set(ByVal value As Double)
                ' Changes of 0.0001 or less are ignored, e.g. assigning 10.00005 over 10.0 keeps
                ' 10.0 and raises nothing; NaN also fails this test and is never stored.
                If System.Math.Abs(value - Me._value) > VALUE_DELTA Then
                    Me._value = value
                    Me.OnPropertyChanged(PI_VALUE)
                End If
            End Set

        End Property
        Private Const VALUE_DELTA As Double = 0.0001
        Private Const VALUE_PRECISION As Integer = 1
        ''' <summary>
        ''' Two instances are equal when their run-time types match, their values differ by no more
        ''' than VALUE_DELTA and their units are the same, so equal amounts expressed in different
        ''' units compare unequal.
        ''' </summary>
        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If Me Is obj Then
                Return True
            End If

            'Check for null and compare run-time types.
            If obj Is Nothing OrElse Not Me.GetType() Is obj.GetType() Then
                Return False
            Else
                ' The cast cannot fail because the run-time types were just matched.
                Dim dval As CostUnitValue = CType(obj, CostUnitValue)
                If System.Math.Abs(Me.Value - dval.Value) > VALUE_DELTA Then
                    Return False
                End If

                If Not Equals(Me.Unit, dval.Unit) Then
                    Return False
                End If

                Return True
            End If
        End Function
        ''' <summary>
        ''' read instance from stream
        '''</summary>
        '''<param name="inputStream">stream from which the instance is read </param>
        '''<seealso cref="IStreamable"/>
        Public Sub Read(ByVal inputStream As IO.Stream) Implements IStreamable.Read
            Dim reader As IO.BinaryReader = Nothing
            ' Enum integer used in place of a stored unit that is not defined in Units.Cost.unit.
            Const DEFAULT_CostUnit As Integer = 3

            Dim nVersion As Integer
            Dim nThemeCost As Integer
            Dim bIsChecked As Boolean
            Const VERSION_UNIQUE As Integer = 1

            reader = New IO.BinaryReader(inputStream)
            '
            ' read version from stream and verify that it is supported
            '
            nVersion = reader.ReadInt32()
            VersionHelpers.CheckVersion(VERSION_UNIQUE, nVersion, Me.GetType().Name())
            ' For versions below 1 the method returns without reading members, leaving this
            ' instance unchanged.
            If nVersion < VERSION_UNIQUE Then
                Exit Sub
            End If

            '
            ' read members
            '
            nThemeCost = reader.ReadInt32()
            bIsChecked = [Enum].IsDefined(GetType(Units.Cost.unit), nThemeCost)

            ' Going through the Unit setter converts the current Value first, but the next line
            ' then overwrites Value with the stored amount, unconverted, in the read unit.
            Me.Unit = CType(If(bIsChecked, nThemeCost, DEFAULT_CostUnit), Units.Cost.unit)

            Me.Value = reader.ReadDouble()
        End Sub
        Public Sub Write(ByVal outputStream As IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
            Dim writer As IO.BinaryWriter

            writer = New IO.BinaryWriter(outputStream)
            ' Version 1 matches VERSION_UNIQUE in Read; the field order here must match the order
            ' Read expects.
            writer.Write(1)
            writer.Write(CType(Me.Unit, Integer))
            writer.Write(Me.Value)
        End Sub
        Public Overrides Function ToString() As String
            Dim rnd As Rounding

            ' Rounds to cents before formatting, e.g. 12.348 becomes 12.35.
            rnd = New Rounding(Rounding.RoundingOptions.RoundNearest, 0.01)
            Dim fmt As New iRing.Utilities.CurrencyFormatter()
            Dim rndValue As Double = rnd.Round(Me.Value)
            Return String.Format("{0} {1}", fmt.Format(rndValue), Units.Cost.getName(Me.Unit))
        End Function
        Public Shared Narrowing Operator CType(ByVal text As String) As CostUnitValue

            Dim cu As CostUnitValue
            Dim re As System.Text.RegularExpressions.Regex
            Dim match As System.Text.RegularExpressions.Match
            Dim theCost As Units.Cost.unit
            Dim d As Double

            ' first get the eku as last associated unit
            theCost = Units.Cost.unit.costPerUnit
            ' Units are tried in enum value order and the first one whose name occurs anywhere in
            ' the text wins; costPerUnit is kept when no name matches.
            For Each ekuEntry As Units.Cost.unit In [Enum].GetValues(GetType(Units.Cost.unit))
                Dim unitString As String = Units.Cost.getName(ekuEntry)
                ' A Nothing text throws NullReferenceException here.
                If text.Contains(unitString) Then
                    theCost = ekuEntry
                    Exit For
                End If
            Next

            re = New System.Text.RegularExpressions.Regex(My.Resources.ZaltaLor_CostUnitValue__RX_VALUE)
            match = re.Match(text)
            d = 0.0
            If match.Success Then
                ' If the match cannot be parsed, d stays 0.0; parsing uses the current culture.
                Double.TryParse(match.Value, d)
            End If
            ' The initializer sets Unit first, converting the default Value of 0, and then assigns
            ' d directly in the chosen unit.
            cu = New CostUnitValue() With {.Unit = theCost, .Value = d}

            Return cu
        End Operator

        Public Function GetTypeCode() As TypeCode Implements IConvertible.GetTypeCode
            Return TypeCode.Object
        End Function

        Public Function ToBoolean(provider As IFormatProvider) As Boolean Implements IConvertible.ToBoolean
            ' Only strictly positive amounts give True; zero and negative amounts give False.
            Return Me.Value > 0
        End Function

        Public Function ToByte(provider As IFormatProvider) As Byte Implements IConvertible.ToByte
            ' Convert rounds to the nearest integer, with halves to even, and throws
            ' OverflowException outside 0 to 255, e.g. for 300.0.
            Return Convert.ToByte(Me.Value)
        End Function

        Public Function ToChar(provider As IFormatProvider) As Char Implements IConvertible.ToChar
            Return Convert.ToChar(Me.ToString())
        End Function

        Public Function ToDateTime(provider As IFormatProvider) As DateTime Implements IConvertible.ToDateTime
            Return Nothing
        End Function

        Public Function ToDecimal(provider As IFormatProvider) As Decimal Implements IConvertible.ToDecimal
            Return Convert.ToDecimal(Me.Value)
        End Function

        Public Function ToDouble(provider As IFormatProvider) As Double Implements IConvertible.ToDouble
            Return Me.Value
        End Function

        Public Function ToInt16(provider As IFormatProvider) As Short Implements IConvertible.ToInt16
            Return Convert.ToInt16(Me.Value)
        End Function

        Public Function ToInt32(provider As IFormatProvider) As Integer Implements IConvertible.ToInt32
            ' Midpoints round to even, e.g. 2.5 gives 2 and 3.5 gives 4.
            Return Convert.ToInt32(Me.Value)
        End Function

        Public Function ToInt64(provider As IFormatProvider) As Long Implements IConvertible.ToInt64
            Return Convert.ToInt64(Me.Value)
        End Function

        Public Function ToSByte(provider As IFormatProvider) As SByte Implements IConvertible.ToSByte
            Return Convert.ToSByte(Me.Value)
        End Function

        Public Function ToSingle(provider As IFormatProvider) As Single Implements IConvertible.ToSingle
            Return Convert.ToSingle(Me.Value)
        End Function

        Public Overloads Function ToString(provider As IFormatProvider) As String Implements IConvertible.ToString
            Return Me.ToString()
        End Function

        ''' <summary>
        ''' A String request gets the formatted text with its unit; any other type receives only the
        ''' bare Value, so the unit is lost.
        ''' </summary>
        Public Function ToType(conversionType As Type, provider As IFormatProvider) As Object Implements IConvertible.ToType
            If conversionType Is GetType(String) Then
                Return Me.ToString()
            End If
            Return Convert.ChangeType(Me.Value, conversionType)
        End Function

        Public Function ToUInt16(provider As IFormatProvider) As UInt16 Implements IConvertible.ToUInt16
            Return Convert.ToUInt16(Me.Value)
        End Function

        Public Function ToUInt32(provider As IFormatProvider) As UInt32 Implements IConvertible.ToUInt32
            Return Convert.ToUInt32(Me.Value)
        End Function

        Public Function ToUInt64(provider As IFormatProvider) As UInt64 Implements IConvertible.ToUInt64
            Return Convert.ToUInt64(Me.Value)
        End Function

    End Class
End Namespace
