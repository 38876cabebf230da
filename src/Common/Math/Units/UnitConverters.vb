Namespace Common.Math.Units

    ''' <summary>
    ''' Converter over a table of factors: factors(i) is the amount of the first (SI) unit in one unit i,
    ''' and names(i) its symbol. Indexes outside the table are ignored for the target and named empty,
    ''' as the other converters do.
    ''' </summary>
    Public MustInherit Class FactorUnitConverter
        Inherits UnitConverter

        ''' <summary>
        ''' Factor i is the amount of the first unit in one unit i. getName indexes _names under the
        ''' range check of _factors, so names must be at least as long as factors.
        ''' </summary>
        Private ReadOnly _factors As Double()
        Private ReadOnly _names As String()
        ''' <summary>
        ''' The base unit is fixed at construction, while the target can change later through
        ''' TargetIndex.
        ''' </summary>
        Private ReadOnly _baseIndex As Integer
        Private _targetIndex As Integer

        Protected Sub New(ByVal factors As Double(), ByVal names As String(), ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' _factors must be assigned before the next two lines, because IsDefined reads its
            ' length.
            _factors = factors
            _names = names
            ' An undefined base falls back to unit 0, and an undefined target falls back to the
            ' base, which makes both conversions return their input. For example, new
            ' ForceConverter(0, 7) has target 0, so ConvertFromBase(5) gives 5.
            _baseIndex = If(IsDefined(baseUnitIndex), baseUnitIndex, 0)
            _targetIndex = If(IsDefined(targetUnitIndex), targetUnitIndex, _baseIndex)
        End Sub

        Private Function IsDefined(ByVal unitIndex As Integer) As Boolean
            Return unitIndex >= 0 AndAlso unitIndex < _factors.Length
        End Function

        Public Overrides ReadOnly Property BaseIndex As Integer
            Get
                Return _baseIndex
            End Get
        End Property

        Public Overrides Property TargetIndex As Integer
            Get
                Return _targetIndex
            End Get
            Set(ByVal value As Integer)
                ' An index outside the table is ignored, and the previous target stays.
                If IsDefined(value) Then _targetIndex = value
            End Set
        End Property

        Public Overrides Function getName(ByVal unitIndex As Integer) As String
            Return If(IsDefined(unitIndex), _names(unitIndex), String.Empty)
        End Function

        Public Overrides Function ConvertFromBase(ByVal value As Double) As Double
            ' Multiplying by the base factor gives first-unit amounts, and dividing by the target
            ' factor expresses them in the target unit. ForceConverter with base 1 (kN) and target
            ' 0 (N) turns 2 into 2 * 1000 / 1 = 2000.
            Return value * _factors(_baseIndex) / _factors(_targetIndex)
        End Function

        Public Overrides Function ConvertToBase(ByVal value As Double) As Double
            ' This is the inverse of ConvertFromBase, so a round trip returns the value up to
            ' rounding.
            Return value * _factors(_targetIndex) / _factors(_baseIndex)
        End Function
    End Class

    Public Class LengthGradiantConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            MetersPerMeter
            MillimetersPerMeter
            Percent
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' With base 0 and target 2, 0.05 m/m becomes 0.05 * 1 / 0.01 = 5 %.
            MyBase.New({1, 0.001, 0.01}, {"m/m", "mm/m", "%"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class AngleConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            Radians
            Degrees
            Gradians
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' A full circle is 2π rad, 360° or 400 gon, hence π/180 and π/200. From rad to
            ' degrees, π becomes π / (π/180) = 180.
            MyBase.New({1, System.Math.PI / 180, System.Math.PI / 200}, {"rad", "°", "gon"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class StiffnessConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            NewtonsPerMeter
            KilonewtonsPerMeter
            PoundsForcePerInch
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' Unit 0 is N/m, so the lbf/in factor is the number of N/m in one lbf/in.
            MyBase.New({1, 1000, 175.126835}, {"N/m", "kN/m", "lbf/in"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class ForceConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            Newtons
            Kilonewtons
            PoundsForce
            KilogramsForce
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' The kgf factor is standard gravity in newtons, 9.80665.
            MyBase.New({1, 1000, 4.4482216152605, 9.80665}, {"N", "kN", "lbf", "kgf"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class ForcePerMeterConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            NewtonsPerMeter
            KilonewtonsPerMeter
            PoundsForcePerFoot
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            MyBase.New({1, 1000, 14.5939029}, {"N/m", "kN/m", "lbf/ft"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class WeightLineDensityConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            KilogramsPerMeter
            PoundsPerFoot
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' The lb/ft factor is the number of kg/m in one lb/ft.
            MyBase.New({1, 1.48816394}, {"kg/m", "lb/ft"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class WeightPerVolumeConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            KilogramsPerCubicMeter
            GramsPerCubicCentimeter
            PoundsPerCubicFoot
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' One g/cm³ equals 1000 kg/m³.
            MyBase.New({1, 1000, 16.01846337}, {"kg/m³", "g/cm³", "lb/ft³"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class FrequencyConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            Hertz
            Kilohertz
            PerMinute
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' With base 2 (per minute) and target 0, 120 becomes 120 * (1/60) / 1 = 2 Hz.
            MyBase.New({1, 1000, 1 / 60}, {"Hz", "kHz", "1/min"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class AngularVelocityConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            RadiansPerSecond
            DegreesPerSecond
            RevolutionsPerMinute
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' One revolution is 2π rad, spread over 60 seconds, which gives π/30 rad/s per rpm.
            MyBase.New({1, System.Math.PI / 180, System.Math.PI / 30}, {"rad/s", "°/s", "rpm"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class AccelerationConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            MetersPerSecondSquared
            FeetPerSecondSquared
            StandardGravity
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' A value of 2 g converts to 2 * 9.80665 = 19.6133 m/s² when the target is unit 0.
            MyBase.New({1, 0.3048, 9.80665}, {"m/s²", "ft/s²", "g"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class PowerConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            Watts
            Kilowatts
            Horsepower
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' Converting 1 kW to W gives 1 * 1000 / 1 = 1000.
            MyBase.New({1, 1000, 745.69987158}, {"W", "kW", "hp"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class ViscosityConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            PascalSeconds
            Poise
            Centipoise
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' One poise is 0.1 Pa·s and one centipoise is 0.001 Pa·s.
            MyBase.New({1, 0.1, 0.001}, {"Pa·s", "P", "cP"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class VolumeFlowConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            CubicMetersPerSecond
            LitersPerSecond
            CubicMetersPerHour
            GallonsPerMinute
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' One m³/h is 1/3600 m³/s, so 3600 m³/h converts to 1 m³/s.
            MyBase.New({1, 0.001, 1 / 3600, 0.0000630901964}, {"m³/s", "l/s", "m³/h", "gpm"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class AmountConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            Units
            Hundreds
            Thousands
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' The plain-count unit has an empty symbol, so its values print with no suffix.
            MyBase.New({1, 100, 1000}, {"", "x100", "x1000"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

    Public Class AmountGradiantConverter
        Inherits FactorUnitConverter
        Public Enum Unit
            PerMeter
            PerFoot
        End Enum
        Public Sub New(ByVal baseUnitIndex As Integer, ByVal targetUnitIndex As Integer)
            ' A count per foot is 1/0.3048 per meter, so 1 per foot is about 3.28 per meter.
            MyBase.New({1, 1 / 0.3048}, {"1/m", "1/ft"}, baseUnitIndex, targetUnitIndex)
        End Sub
    End Class

End Namespace
