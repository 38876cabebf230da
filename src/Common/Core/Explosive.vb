' Holds one explosive product's descriptive, physical and detonation data, raises PropertyChanged
' whenever a setter really changes a value, and stores itself in a versioned binary layout. Write
' and Read must emit and consume the same fields in the same order, with later format versions
' appended at the end and read only when the stored version number reaches them. Clone round-trips
' the object through a MemoryStream using that layout, and the dirty tracking keeps such a clone
' as the saved baseline and compares against it with the tolerant Equals. Read finishes by running
' UpdateCalculations, which derives thermochemical energy and the two relative strengths from
' whichever values the Calculate flags leave as user-entered. The VOD helpers combine the
' VODParameters terms with LoadedDensity to give detonation velocity, pressure and energy figures.
Imports System.IO
Imports System.Drawing
Imports iRing.Aegis.Base
Imports iRing.Utilities
Imports iRing.Utilities.Helpers
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.Core.Calculations
Imports ZaltaLor.Common.Core.Constants
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core
Imports ZaltaLor.Extensions
Imports iRing.Utilities.Serialization
Imports iRing.GlobalResources

Namespace Common.Core

    Partial Public Class Explosive
        Implements System.ComponentModel.INotifyPropertyChanged, IDirty, ICloneable, IEquatable(Of Explosive), IStreamable, ICoreEntity, IUnique, IModifyUnique

        ''' <summary>
        ''' Gets a fresh value in the default constructor, is replaced by the stored string when
        ''' Read meets format version 3 or later, and is exposed read-only through GUID; Equals
        ''' never looks at it, so two explosives with different GUIDs can still compare equal.
        ''' </summary>
        Private _guid As String

#Region "Properties"

        ''' <summary>
        ''' Each PI_ constant holds the property name passed to OnPropertyChanged, so bindings can
        ''' refer to a property without a literal string.
        ''' </summary>
        Public Const PI_MANUFACTURER_NAME = "ManufacturerName"
        Private m_ManufacturerName As String
        Public Property ManufacturerName As String
            Get
                Return m_ManufacturerName
            End Get
            Set(value As String)
                ' Setters return early on an unchanged value so PropertyChanged fires only for
                ' real changes; String.Equals here is ordinal and case-sensitive, unlike the
                ' case-insensitive comparison in Equals, so "abc" to "ABC" raises an event yet
                ' leaves the object equal to its baseline.
                If String.Equals(m_ManufacturerName, value) Then Return
                m_ManufacturerName = value
                OnPropertyChanged("ManufacturerName")
            End Set
        End Property

        Public Const PI_EXPLOSIVEID = "ExplosiveID"
        Private m_intExplosiveID As Integer
        ''' <summary>
        '''  assigned by the database
        ''' </summary>
        Public Property ExplosiveID() As Integer
            Get
                Return m_intExplosiveID
            End Get
            Private Set(ByVal value As Integer)
                ' The setter is private, so the database identifier changes only through
                ' SetUniqueID, the field-wise constructor or Read.
                If m_intExplosiveID = value Then Return
                m_intExplosiveID = value
                OnPropertyChanged("ExplosiveID")
            End Set
        End Property

        Public Const PI_NAME = "Name"
        Private m_strName As String
        Public Property Name() As String
            Get
                Return m_strName
            End Get
            Set(ByVal value As String)
                If (String.Equals(m_strName, value)) Then Return
                m_strName = value
                OnPropertyChanged("Name")
            End Set
        End Property

        Public Const PI_MININGMETHOD = "MiningMethod"
        Private m_strMiningMethod As String
        Public Property MiningMethod() As String
            Get
                Return m_strMiningMethod
            End Get
            Set(ByVal value As String)
                If String.Equals(m_strMiningMethod, value) Then Return
                m_strMiningMethod = value
                OnPropertyChanged("MiningMethod")
            End Set
        End Property

        Public Const PI_DATASOURCE = "DataSource"
        Private m_strDataSource As String
        Public Property DataSource() As String
            Get
                Return m_strDataSource
            End Get
            Set(ByVal value As String)
                If String.Equals(m_strDataSource, value) Then Return
                m_strDataSource = value
                OnPropertyChanged("DataSource")
            End Set
        End Property

        Public Const PI_COMMENTS = "Comments"
        Private m_strComments As String
        Public Property Comments() As String
            Get
                Return m_strComments
            End Get
            Set(ByVal value As String)
                If String.Equals(m_strComments, value) Then Return
                m_strComments = value
                OnPropertyChanged("Comments")
            End Set
        End Property

        Public Const PI_COLOR = "Color"
        Private m_clrColor As Color
        Public Property Color() As Color
            Get
                Return m_clrColor
            End Get
            Set(ByVal value As Color)
                ' System.Drawing.Color equality also compares how the color was named, so
                ' replacing a named color with the same ARGB value still raises the event even
                ' though Equals compares ARGB values only.
                If m_clrColor = value Then Return
                m_clrColor = value
                OnPropertyChanged("Color")
            End Set
        End Property

        Public Const PI_LOADEDDENSITY = "LoadedDensity"
        Public Const PI_SPECIFICDENSITY = "SpecificDensity"
        Private m_sngLoadedDensity As Double
        Public Property LoadedDensity() As Double
            Get
                Return m_sngLoadedDensity
            End Get
            Set(ByVal value As Double)
                ' Doubles are compared exactly; assigning NaN never matches the stored NaN, so
                ' each such assignment raises the events again.
                If m_sngLoadedDensity = value Then Return
                m_sngLoadedDensity = value
                OnPropertyChanged("LoadedDensity")
                ' The density feeds SpecificDensity and the energy figure, so bindings to those
                ' names are told to refresh as well; the third name is the string held in
                ' PI_BULK_INTERNAL_ENERGY_AT_IDEAL_VELOCITY.
                OnPropertyChanged("SpecificDensity")
                OnPropertyChanged("BulkInternalEnergyAtMaxVelocity")
            End Set
        End Property

        Public Property SpecificDensity() As Double
            Get
                ' SpecificDensity is not stored; it is the reciprocal of the loaded density, e.g.
                ' a LoadedDensity of 1.25 reads back as 0.8, and a density of 0 gives positive
                ' infinity rather than an exception.
                Return 1 / m_sngLoadedDensity
            End Get
            Set(ByVal value As Double)
                ' Setting the reciprocal writes the loaded density instead, so assigning 0.8
                ' stores 1.25; assigning 0 stores positive infinity.
                If m_sngLoadedDensity = 1 / value Then Return
                m_sngLoadedDensity = 1 / value
                OnPropertyChanged("LoadedDensity")
                OnPropertyChanged("SpecificDensity")
            End Set
        End Property

        Public Const PI_CHARGEDIAMETERS = "ChargeDiameters"
        Private _chargeDiameters As List(Of ExplosiveChargeDiameter)
        Public Property ChargeDiameters As List(Of ExplosiveChargeDiameter)
            Get
                Return _chargeDiameters
            End Get
            Set(value As List(Of ExplosiveChargeDiameter))
                ' Only a different list instance counts as a change; adding or removing items in
                ' the existing list raises no PropertyChanged.
                If _chargeDiameters Is value Then Return
                _chargeDiameters = value
                Me.OnPropertyChanged("ChargeDiameters")
            End Set
        End Property

        Public Const PI_EXPLOSIVETYPE = "VODParameters"
        Private m_VODParameters As VODParameters
        Public Property VODParameters As VODParameters
            Get
                Return m_VODParameters
            End Get
            Set(value As VODParameters)
                ' Compared by reference, so editing the current VODParameters object in place
                ' raises no event on the explosive.
                If value Is m_VODParameters Then Return
                m_VODParameters = value
                OnPropertyChanged("VODParameters")
            End Set
        End Property

        Public Const PI_THERMOCHEMICALENERGY = "ThermoChemicalEnergy"
        Public Const PI_BULK_INTERNAL_ENERGY_AT_IDEAL_VELOCITY = "BulkInternalEnergyAtMaxVelocity"
        Private m_sngThermoChemicalEnergy As Double
        ''' <summary>
        '''  the thermo-chemical energy
        ''' </summary>
        ''' <value>The energy.</value>
        Public Property ThermoChemicalEnergy() As Double
            Get
                Return m_sngThermoChemicalEnergy
            End Get
            Set(ByVal value As Double)
                If m_sngThermoChemicalEnergy = value Then Return
                m_sngThermoChemicalEnergy = value
                OnPropertyChanged("ThermoChemicalEnergy")
                OnPropertyChanged("BulkInternalEnergyAtMaxVelocity")
            End Set
        End Property

        Public Const PI_WEIGHTSTRENGTH = "WeightStrength"
        Private m_sngWeightStrength As Double
        ''' <summary>
        '''  The weight strength relative to TNT
        ''' </summary>
        ''' <value>The weight strength</value>
        Public Property WeightStrength() As Double
            Get
                Return m_sngWeightStrength
            End Get
            Set(ByVal value As Double)
                If m_sngWeightStrength = value Then Return
                m_sngWeightStrength = value
                OnPropertyChanged("WeightStrength")
            End Set
        End Property

        Public Const PI_BULKSTRENGTH = "BulkStrength"
        Private m_sngBulkStrength As Double
        ''' <summary>
        '''  The bulk strength relative to TNT
        ''' </summary>
        ''' <value>The bulk strength</value>
        Public Property BulkStrength() As Double
            Get
                Return m_sngBulkStrength
            End Get
            Set(ByVal value As Double)
                If m_sngBulkStrength = value Then Return
                m_sngBulkStrength = value
                OnPropertyChanged("BulkStrength")
            End Set
        End Property

        Public Const PI_CALCULATEWEIGHTSTRENGTH = "CalculateWeightStrength"
        Private m_blnCalculateWeightStrength As Boolean
        Public Property CalculateWeightStrength() As Boolean
            Get
                Return m_blnCalculateWeightStrength
            End Get
            Set(ByVal value As Boolean)
                If m_blnCalculateWeightStrength = value Then Return
                m_blnCalculateWeightStrength = value
                OnPropertyChanged("CalculateWeightStrength")
            End Set
        End Property

        Public Const PI_CALCULATEBULKSTRENGTH = "CalculateBulkStrength"
        Private m_blnCalculateBulkStrength As Boolean
        Public Property CalculateBulkStrength() As Boolean
            Get
                Return m_blnCalculateBulkStrength
            End Get
            Set(ByVal value As Boolean)
                If m_blnCalculateBulkStrength = value Then Return
                m_blnCalculateBulkStrength = value
                OnPropertyChanged("CalculateBulkStrength")
            End Set
        End Property

        Public Const PI_FUMECLASS = "FumeClass"
        Private m_FumeClass As String
        Public Property FumeClass() As String
            Get
                Return m_FumeClass
            End Get
            Set(ByVal value As String)
                If String.Equals(m_FumeClass, value) Then Return
                m_FumeClass = value
                OnPropertyChanged("FumeClass")
            End Set
        End Property

        Public Const PI_ISWATERRESISTANT = "IsWaterResistant"
        Private m_IsWaterResistant As Boolean
        Public Property IsWaterResistant As Boolean
            Get
                Return m_IsWaterResistant
            End Get
            Set(ByVal value As Boolean)
                If m_IsWaterResistant = value Then Return
                m_IsWaterResistant = value
                OnPropertyChanged("IsWaterResistant")
            End Set
        End Property

        Public Const PI_USEABLELOWTEMPERATURE = "UseableLowTemperature"
        Private _UseableLowTemperature As Double
        Public Property UseableLowTemperature() As Double
            Get
                Return _UseableLowTemperature
            End Get
            Set(ByVal value As Double)
                If _UseableLowTemperature = value Then Return
                _UseableLowTemperature = value
                OnPropertyChanged("UseableLowTemperature")
            End Set
        End Property

        Public Const PI_USEABLEHIGHTEMPERATURE = "UseableHighTemperature"
        Private _UseableHighTemperature As Double
        Public Property UseableHighTemperature() As Double
            Get
                Return _UseableHighTemperature
            End Get
            Set(ByVal value As Double)
                If _UseableHighTemperature = value Then Return
                _UseableHighTemperature = value
                OnPropertyChanged("UseableHighTemperature")
            End Set
        End Property

        Public Const PI_ISBULKPRODUCT = "IsBulkProduct"
        Private m_IsBulkProduct As Boolean
        Public Property IsBulkProduct As Boolean
            Get
                Return m_IsBulkProduct
            End Get
            Set(ByVal value As Boolean)
                If m_IsBulkProduct = value Then Return
                m_IsBulkProduct = value
                OnPropertyChanged("IsBulkProduct")
            End Set
        End Property

        'notes in the SDS on the compatibility of this explosive with booster
        Public Const PI_PRIMERNOTES = "PrimerNotes"
        Private m_PrimerNotes As String
        Public Property PrimerNotes As String
            Get
                Return m_PrimerNotes
            End Get
            Set(ByVal value As String)
                If Not String.Equals(m_PrimerNotes, value) Then
                    m_PrimerNotes = value
                    OnPropertyChanged("PrimerNotes")
                End If
            End Set
        End Property

        ''' <summary>
        ''' Does this require a primer to detonate
        ''' </summary>
        Public Const PI_ISPRIMERREQUIRED = "IsPrimerRequired"
        Private m_isPrimerRequired As Boolean
        Public Property IsPrimerRequired As Boolean
            Get
                Return m_isPrimerRequired
            End Get
            Set(ByVal value As Boolean)
                If m_isPrimerRequired = value Then Return
                m_isPrimerRequired = value
                OnPropertyChanged("IsPrimerRequired")
            End Set
        End Property

        Public Const PI_REQUIREDPRIMERWEIGHT = "RequiredPrimerWeight"
        Private m_requiredPrimerWeight As Double
        Public Property RequiredPrimerWeight As Double
            Get
                Return m_requiredPrimerWeight
            End Get
            Set(value As Double)
                If m_requiredPrimerWeight = value Then Return
                m_requiredPrimerWeight = value
                OnPropertyChanged("RequiredPrimerWeight")
            End Set
        End Property

        Public Const PI_DETONATORSENSITIVITY = "DetonatorSensitivity"
        Private m_detonatorSensitivity As Double

        ''' <summary>
        ''' This lets the user decide what kind of detonator
        ''' </summary>
        ''' <returns></returns>
        Public Property DetonatorSensitivity As Double
            Get
                Return m_detonatorSensitivity
            End Get
            Set(value As Double)
                If m_detonatorSensitivity = value Then Return
                m_detonatorSensitivity = value
                OnPropertyChanged("DetonatorSensitivity")
            End Set
        End Property

        Public Const PI_CORDSENSITIVITY = "CordSensitivity"
        Private m_CordSensitivity As Double

        ''' <summary>
        ''' The length of detonating cord with an explosive charge in grains that can propagate through it
        ''' </summary>
        ''' <returns></returns>
        Public Property CordSensitivity As Double
            Get
                Return m_CordSensitivity
            End Get
            Set(value As Double)
                If m_CordSensitivity = value Then Return
                m_CordSensitivity = value
                OnPropertyChanged("CordSensitivity")
            End Set
        End Property

#Region "from VOD params clone for convenience"

        Public Const PI_CRITICALDIAMETER = "CriticalDiameter"

        ''' <summary>
        '''  smallest diameter that can sustain detonation
        '''  //from the VOD parameters
        ''' </summary>
        Public ReadOnly Property CriticalDiameter() As Double
            Get
                ' This and the next three read-only properties pass values through from
                ' VODParameters and return NaN when none is attached, so NaN flows into GetVOD,
                ' the pressure and the energy calculations in that case.
                If m_VODParameters Is Nothing Then Return Double.NaN
                Return m_VODParameters.CriticalDiameter
            End Get
        End Property

        Public Const PI_IDEALDIAMETER = "IdealDiameter"

        ''' <summary>
        '''  diameter for which drop in detonation velocity (compared to smaller 
        '''  diameters) due to lateral expansion cannot be recovered
        '''  //from the VOD parameters
        ''' </summary>
        Public ReadOnly Property IdealDiameter() As Double
            Get
                If m_VODParameters Is Nothing Then Return Double.NaN
                Return m_VODParameters.IdealDiameter
            End Get
        End Property

        Public Const PI_CRITICALVELOCITY = "CriticalVelocity"
        ''' <summary>
        '''  //from the VOD parameters
        ''' </summary>
        Public ReadOnly Property CriticalVelocity() As Double
            Get
                If m_VODParameters Is Nothing Then Return Double.NaN
                Return m_VODParameters.CriticalVelocity
            End Get
        End Property

        Public Const PI_IDEALVELOCITY = "IdealVelocity"
        ''' <summary>
        ''' The velocity of the explosive at the ideal diameter
        ''' //from the VOD parameters
        ''' </summary>
        Public ReadOnly Property IdealVelocity() As Double
            Get
                If m_VODParameters Is Nothing Then Return Double.NaN
                Return m_VODParameters.IdealVelocity
            End Get
        End Property

        ' end from VOD

#Region "Charge diameter related"

        Public Const PI_MINIMUMMANUFACTUREDDIAMETER = "MinimumManufacturedDiameter"
        ''' <summary>
        ''' A calculated property.
        ''' </summary>
        Public ReadOnly Property MinimumManufacturedDiameter As Double
            Get
                ' An empty list yields 0 instead of letting Min throw; ChargeDiameters is assumed
                ' not to be Nothing, as the constructors and Read leave it.
                If ChargeDiameters.Count = 0 Then
                    Return 0
                End If
                ' The diameters are copied to a plain list of doubles so Min can be taken over the
                ' numbers alone.
                Dim listOfChargeDiameters As New List(Of Double)
                For Each charge_diameter In ChargeDiameters
                    listOfChargeDiameters.Add(charge_diameter.ChargeDiameter)
                Next
                Return listOfChargeDiameters.Min
            End Get
        End Property

        Public Const PI_MINIMUMMANUFACTUREDDIAMETERVELOCITY = "MinimumManufacturedDiameterVelocity"

        ''' <summary>
        ''' A calculated property.
        ''' </summary>
        Public ReadOnly Property MinimumManufacturedDiameterVelocity As Double
            Get
                ' Finds the velocity of the first entry whose diameter equals the minimum; e.g.
                ' entries (89, 4200), (102, 4500), (89, 4300) give 89 and then 4200, since list
                ' order decides among duplicates.
                Dim minimumDiameter As Double = MinimumManufacturedDiameter
                For Each charge_diameter In ChargeDiameters
                    ' Exact equality is reliable here because the minimum was taken from these
                    ' same stored values, not recomputed.
                    If charge_diameter.ChargeDiameter = minimumDiameter Then
                        Return charge_diameter.DetonationVelocity
                    End If
                Next
                Return 0
            End Get
        End Property

        Public Const PI_MAXIMUMMANUFACTUREDDIAMETER = "MaximumManufacturedDiameter"

        ''' <summary>
        ''' A calculated property.
        ''' </summary>
        Public ReadOnly Property MaximumManufacturedDiameter As Double
            Get
                ' Mirrors MinimumManufacturedDiameter: 0 for an empty list, otherwise the largest
                ' stored diameter.
                If ChargeDiameters.Count = 0 Then
                    Return 0
                End If
                Dim listOfChargeDiameters As New List(Of Double)
                For Each charge_diameter In ChargeDiameters
                    listOfChargeDiameters.Add(charge_diameter.ChargeDiameter)
                Next
                Return listOfChargeDiameters.Max
            End Get
        End Property

        Public Const PI_MAXIMUMMANUFACTUREDDIAMETERVELOCITY = "MaximumManufacturedDiameterVelocity"

        ''' <summary>
        ''' A calculated property.
        ''' </summary>
        Public ReadOnly Property MaximumManufacturedDiameterVelocity As Double
            Get
                ' Returns the velocity of the first entry at the largest diameter, or 0 when the
                ' list is empty; with the entries above this gives 102 and 4500.
                Dim maximumDiameter As Double = MaximumManufacturedDiameter
                For Each charge_diameter In ChargeDiameters
                    If charge_diameter.ChargeDiameter = maximumDiameter Then
                        Return charge_diameter.DetonationVelocity
                    End If
                Next
                Return 0
            End Get
        End Property

#End Region

        ''' <summary>
        '''   pressure on detonation front at ideal diameter
        ''' </summary>
        Public Const PI_IDEAL_DIAMETER_DETONATION_PRESSURE = "IdealDiameterDetonationPressure"
        Public ReadOnly Property IdealDiameterDetonationPressure As Double
            Get
                ' Combines the loaded density with the ideal velocity from VODParameters; when no
                ' VODParameters is attached the velocity argument is NaN.
                Return BoreHoleCalculations.IntrinsicDetonationPressureCalculation(Me.LoadedDensity, Me.IdealVelocity)
            End Get
        End Property

#End Region

        ''' <summary>
        '''  given the density and the ideal velocity of detonation
        '''  how much energy is being released.
        ''' </summary>
        Public ReadOnly Property BulkInternalEnergyAtIdealVelocity() As Double
            Get
                ' Passing the ideal velocity makes the squared velocity ratio in
                ' CalculateBulkInternalEnergy equal to 1, so this is LoadedDensity times
                ' ThermoChemicalEnergy times 4.184, e.g. 1.2 and 900 give 4518.72.
                Return CalculateBulkInternalEnergy(Me.IdealVelocity)
            End Get
        End Property

#End Region

#Region "Identity"

        ''' <summary>
        ''' The entity ID is the name itself, so setting ID renames the explosive and raises
        ''' PropertyChanged for Name.
        ''' </summary>
        Public Property ID As String Implements ICoreEntity.ID
            Get
                Return Name
            End Get
            Set(value As String)
                Name = value
            End Set
        End Property

        Public ReadOnly Property UniqueID As Integer Implements IUnique.UniqueID
            Get
                ' UniqueID is the database identifier, and SetUniqueID below is the outside route
                ' for assigning it.
                Return ExplosiveID
            End Get
        End Property

        Public Sub SetUniqueID(value As Integer) Implements IModifyUnique.SetUniqueID
            ' Goes through the private ExplosiveID setter, so an actual change raises
            ' PropertyChanged for ExplosiveID.
            ExplosiveID = value
        End Sub

        Public ReadOnly Property GUID As String Implements IUnique.GUID
            Get
                ' Returns the string created in the constructor or read from the stream.
                Return _guid
            End Get
        End Property

#End Region

#Region "ICloneable Members"

        ''' <summary>
        ''' Use of CloneImplementation must be avoided when possible because of poor performance.
        ''' </summary>
        ''' <returns></returns>
        Public Function CloneImplementation() As Object Implements System.ICloneable.Clone
            ' Returns the same deep copy as the typed Clone, boxed as Object for ICloneable
            ' callers.
            Return Me.Clone()
        End Function

        ''' <summary>
        ''' IMPORTANT:  Relies on Read(ByVal inputStream As System.IO.Stream) to fully and correctly copy the object, KEEP THIS METHOD UP TO DATE!!!
        ''' </summary>
        ''' <returns></returns>
        Public Function Clone() As Explosive
            Dim newObject As Explosive
            Dim streamObject As MemoryStream

            ' The copy is made by serializing into memory and reading back, so every field Write
            ' stores and Read restores is copied, and nothing else.
            streamObject = New MemoryStream
            ' Release version 1000 is the only key in m_versions, mapping to object format 8, so
            ' the copy uses the newest layout.
            Write(streamObject, CType(1000, iRing.Aegis.Base.Version))
            streamObject.Seek(0, SeekOrigin.Begin)
            ' The stream must be rewound first, otherwise Read would start at the end of the
            ' written data; Read also reruns UpdateCalculations, so the copy's strengths and
            ' thermochemical energy are recomputed from its Calculate flags.
            newObject = New Explosive(streamObject, True)

            Return newObject
        End Function

#End Region

        ''' <summary>
        ''' This is the object last saved to the database
        ''' </summary>
        Private m_databaseState As Explosive

#Region "IDirty Members"

        Public Function IsDirty() As Boolean Implements IDirty.IsDirty
            ' Compares with the copy taken by Reset; before any Reset the baseline is Nothing,
            ' Equals returns False and the object reports dirty. Fields Equals ignores
            ' (ExplosiveID, GUID and the Calculate flags) never make it dirty.
            Return Not Equals(m_databaseState)
        End Function

        Public Sub Reset() Implements IDirty.Reset
            ' Takes a full serialized copy as the new baseline, so later edits to this object do
            ' not alter it.
            m_databaseState = Me.Clone()
        End Sub

#End Region

#Region "IRevertable Members"

        Public Sub Revert() Implements IDirty.Revert
            ' The restore itself is done by ExplosiveExtensions.Revert using the baseline copy
            ' stored by Reset.
            ExplosiveExtensions.Revert(Me, m_databaseState)
        End Sub

#End Region

#Region "INotifyPropertyChanged Members"

        ''' <summary>
        '''   Property changed event (When any property changes)
        ''' </summary>
        ''' <remarks>Maps to the .NET INotifyPropertyChanged interface</remarks>
        Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler _
        Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

        ''' <summary>
        '''   Triggers the 'PropertyChanged' event.
        ''' </summary>
        ''' <param name = "propertyName">The name of the property that has changed.</param>
        Protected Sub OnPropertyChanged(ByVal propertyName As String)
            ' Raised after the field is assigned, so handlers reading the property see the new
            ' value.
            RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

#Region "IEquatable Members"

        Public Overloads Function Equals(ByVal other As Explosive) As Boolean Implements System.IEquatable(Of Explosive).Equals
            If other Is Nothing Then
                Return False
            End If

            ' The same instance is always equal, which skips the field comparisons below.
            Dim isReferenceEqual As Boolean = Me Is other

            'as long as it is the same object, that is sufficient for determining equality
            If isReferenceEqual Then Return True

            ' All string fields below are compared ignoring case under the current culture, so
            ' "Emulsion" and "EMULSION" match, and two Nothing values also match.
            Dim stringComparison As StringComparison = StringComparison.CurrentCultureIgnoreCase

            If Not String.Equals(Name, other.Name, stringComparison) Then
                Return False
            End If

            ' Holds True when the mining methods differ, so the branch returns False on a
            ' mismatch.
            Dim isMiningMethodEqual As Boolean = Not String.Equals(MiningMethod, other.MiningMethod, stringComparison)
            If isMiningMethodEqual Then
                Return False
            End If

            If Not String.Equals(DataSource, other.DataSource, stringComparison) Then
                Return False
            End If

            If Not String.Equals(Comments, other.Comments, stringComparison) Then
                Return False
            End If

            If Not String.Equals(PrimerNotes, other.PrimerNotes, stringComparison) Then
                Return False
            End If

            If Not String.Equals(FumeClass, other.FumeClass, stringComparison) Then
                Return False
            End If

            If Not String.Equals(ManufacturerName, other.ManufacturerName, stringComparison) Then
                Return False
            End If

            ' Each double is compared with EffectivelyEquals and a tolerance argument of 0.00001
            ' rather than exact equality, so tiny differences from the stream round trip or the
            ' recalculations do not count as changes.
            If Not UseableLowTemperature.EffectivelyEquals(other.UseableLowTemperature, 0.00001) Then
                Return False
            End If

            If Not UseableHighTemperature.EffectivelyEquals(other.UseableHighTemperature, 0.00001) Then
                Return False
            End If

            If Not LoadedDensity.EffectivelyEquals(other.LoadedDensity, 0.00001) Then
                Return False
            End If

            If Not WeightStrength.EffectivelyEquals(other.WeightStrength, 0.00001) Then
                Return False
            End If

            If Not BulkStrength.EffectivelyEquals(other.BulkStrength, 0.00001) Then
                Return False
            End If

            If Not ThermoChemicalEnergy.EffectivelyEquals(other.ThermoChemicalEnergy, 0.00001) Then
                Return False
            End If

            If Not RequiredPrimerWeight.EffectivelyEquals(other.RequiredPrimerWeight, 0.00001) Then
                Return False
            End If

            If Not DetonatorSensitivity.EffectivelyEquals(other.DetonatorSensitivity, 0.00001) Then
                Return False
            End If

            ' ExplosiveID, the GUID and both Calculate flags are not compared anywhere in this
            ' method, so objects differing only in those are equal.
            If Not CordSensitivity.EffectivelyEquals(other.CordSensitivity, 0.00001) Then Return False

            If Not IsWaterResistant = other.IsWaterResistant Then
                Return False
            End If

            If Not IsPrimerRequired = other.IsPrimerRequired Then
                Return False
            End If

            If IsBulkProduct <> other.IsBulkProduct Then
                Return False
            End If

            ' Colors are compared by ARGB value only, so a named color and an unnamed color with
            ' the same components are equal.
            Dim isColorDifferent As Boolean = Color.ToArgb() <> other.Color.ToArgb()
            If isColorDifferent Then
                Return False
            End If

            '' from VOD params
            If (VODParameters Is Nothing Xor other.VODParameters Is Nothing) Then
                Return False
            End If

            ' Reached with both sides set or both Nothing; only the set case is compared, using
            ' VODParameters' own Equals.
            If (VODParameters IsNot Nothing) AndAlso (Not VODParameters.Equals(other.VODParameters)) Then
                Return False
            End If

            If Not SequenceUtils.AreEnumerablesEqual(ChargeDiameters, other.ChargeDiameters) Then
                ' lists are compared item by item, in sequence
                Return False
            End If

            Return True
        End Function

        Public Overrides Function Equals(ByVal obj As Object) As Boolean
            If obj Is Nothing Then
                Return False
            End If

            ' Holds True when obj is not an Explosive, so the branch rejects other types before
            ' the cast below.
            Dim isTypeCastToObjectOfSameType As Boolean = Not TypeOf obj Is Explosive
            If isTypeCastToObjectOfSameType Then
                Return False
            End If

            Return Equals(DirectCast(obj, Explosive))
        End Function

        Public Overrides Function GetHashCode() As Integer
            ' Takes no field values, so the hash does not change with the fields that Equals
            ' compares.
            Return HashCodes.CreateHashCode()
        End Function

#End Region

#Region "Constructors"
        Public Sub New()
            ' Every new instance gets its own GUID; Read overwrites it only for format version 3
            ' or later.
            _guid = System.Guid.NewGuid().ToString()
            ' Starting with an empty list keeps the manufactured-diameter properties and Write
            ' usable without a null check.
            _chargeDiameters = New List(Of ExplosiveChargeDiameter)
            ' Maps release version 1000 to object format 8; Write looks up the format for a
            ' release here and Read checks stored data against the entry for 1000.
            m_versions = New Dictionary(Of Integer, Integer) From {{1000, 8}}
        End Sub

        ''' <summary>
        ''' Reads the explosive from the stream as Read does. isClone is True for the copy made by Clone.
        ''' </summary>
        Public Sub New(ByVal inputStream As System.IO.Stream, Optional ByVal isClone As Boolean = False)
            ' Running the default constructor first gives fields that older formats lack, such as
            ' the GUID, color and Calculate flags, their default values before Read overwrites
            ' what the stream holds.
            Me.New()
            Read(inputStream)
        End Sub

        ''' <summary>
        ''' Fields in the order Write stores them; reserved stands at the place of the unused placeholder.
        ''' </summary>
        Public Sub New(ByVal manufacturerName As String, ByVal explosiveID As Integer, ByVal name As String, ByVal miningMethod As String,
                       ByVal dataSource As String, ByVal comments As String, ByVal fumeClass As String, ByVal isWaterResistant As Boolean,
                       ByVal useableLowTemperature As Double, ByVal useableHighTemperature As Double, ByVal reserved As Double,
                       ByVal loadedDensity As Double, ByVal weightStrength As Double, ByVal bulkStrength As Double,
                       ByVal thermoChemicalEnergy As Double, ByVal isPrimerRequired As Boolean, ByVal requiredPrimerWeight As Double,
                       ByVal detonatorSensitivity As Double, ByVal cordSensitivity As Double, ByVal isBulkProduct As Boolean,
                       ByVal primerNotes As String, ByVal color As Color, ByVal vodParameters As VODParameters)
            ' Assigns backing fields directly, so no PropertyChanged events fire and
            ' UpdateCalculations is not run; the reserved argument is not stored, ChargeDiameters
            ' stays empty and both Calculate flags stay False.
            Me.New()
            m_ManufacturerName = manufacturerName
            m_intExplosiveID = explosiveID
            m_strName = name
            m_strMiningMethod = miningMethod
            m_strDataSource = dataSource
            m_strComments = comments
            m_FumeClass = fumeClass
            m_IsWaterResistant = isWaterResistant
            _UseableLowTemperature = useableLowTemperature
            _UseableHighTemperature = useableHighTemperature
            m_sngLoadedDensity = loadedDensity
            m_sngWeightStrength = weightStrength
            m_sngBulkStrength = bulkStrength
            m_sngThermoChemicalEnergy = thermoChemicalEnergy
            m_isPrimerRequired = isPrimerRequired
            m_requiredPrimerWeight = requiredPrimerWeight
            m_detonatorSensitivity = detonatorSensitivity
            m_CordSensitivity = cordSensitivity
            m_IsBulkProduct = isBulkProduct
            m_PrimerNotes = primerNotes
            m_clrColor = color
            m_VODParameters = vodParameters
        End Sub
#End Region
#Region "IStreamable Members"

        Public Sub Read(ByVal inputStream As System.IO.Stream) Implements IStreamable.Read
            Dim binary_reader As BinaryReader
            Dim objectVersion As Integer
            Dim readerVersion As Integer
            Dim TemporaryWriteSingle As Double
            Dim dblReserved As Double
            Dim strReserved As String
            Dim chargeDiameterCount As Integer

            ' Goes through the property, so listeners get a ChargeDiameters change; this empty
            ' list remains when the stream holds no diameters.
            ChargeDiameters = New List(Of ExplosiveChargeDiameter)

            ' 1.0 Create Binary reader
            binary_reader = New BinaryReader(inputStream)

            ' 2.0 Read version
            objectVersion = binary_reader.ReadInt32()
            ' The version this class can read is the format mapped to release 1000, currently 8;
            ' the stored objectVersion selects which optional blocks follow.
            readerVersion = DictionaryHelpers.RetrieveValueFromSparseDictionary(m_versions, 1000)

            ' 2.1 Check against supported versions (Throws error if version used to write object is not supported
            VersionHelpers.CheckVersion(readerVersion, objectVersion, Me.GetType().Name)

            With binary_reader
                If objectVersion >= 1 Then
                    ' A leading flag tells whether a full Supplier record follows in the same
                    ' stream, whose upper-cased name then becomes the manufacturer; Write always
                    ' stores False here and saves the manufacturer later as a plain string.
                    If binary_reader.ReadBoolean() Then
                        m_ManufacturerName = New Supplier(inputStream).Name.ToUpper()
                    End If

                    m_intExplosiveID = .ReadInt32()
                    m_strName = .ReadString()
                    m_strMiningMethod = .ReadString()
                    m_strDataSource = .ReadString()
                    m_strComments = .ReadString()
                    m_FumeClass = .ReadString()
                    m_IsWaterResistant = .ReadBoolean()
                    _UseableLowTemperature = .ReadDouble()
                    _UseableHighTemperature = .ReadDouble()
                    ' The three doubles after the temperatures, and each dblReserved and
                    ' strReserved read below, are placeholders read only to keep position; Write
                    ' stores zeros and an empty string in exactly these slots.
                    TemporaryWriteSingle = .ReadDouble()
                    dblReserved = .ReadDouble()
                    dblReserved = .ReadDouble()
                    ' Field order from here on must match Write one for one; any shift misreads
                    ' every later value.
                    m_sngLoadedDensity = .ReadDouble()
                    dblReserved = .ReadDouble()
                    dblReserved = .ReadDouble()
                    m_sngWeightStrength = .ReadDouble()
                    m_sngBulkStrength = .ReadDouble()
                    dblReserved = .ReadDouble()
                    dblReserved = .ReadDouble()
                    m_sngThermoChemicalEnergy = .ReadDouble()
                    m_isPrimerRequired = .ReadBoolean()
                    m_requiredPrimerWeight = .ReadDouble()
                    m_detonatorSensitivity = .ReadDouble()
                    m_CordSensitivity = .ReadDouble()
                    m_IsBulkProduct = .ReadBoolean()
                    strReserved = .ReadString()
                    dblReserved = .ReadDouble()
                    dblReserved = .ReadDouble()
                    dblReserved = .ReadDouble()

                    ' Color exists only from format version 2, so older streams keep the default
                    ' color.
                    If objectVersion >= 2 Then
                        m_clrColor = binary_reader.ReadColor()
                    End If

                    ' The first Int32 is a placeholder that Write stores as 0; the second, read
                    ' next, is the real number of charge diameters.
                    chargeDiameterCount = binary_reader.ReadInt32()
                    chargeDiameterCount = binary_reader.ReadInt32()
                    ' With a count of 0 or less no diameters are read and the empty list created
                    ' above is kept.
                    If chargeDiameterCount > 0 Then
                        _chargeDiameters = New List(Of ExplosiveChargeDiameter)
                        For index As Integer = 0 To chargeDiameterCount - 1
                            ' Each diameter reads its own data straight from inputStream, which
                            ' relies on the reader having consumed exactly the bytes before it.
                            Dim charge_diameter As ExplosiveChargeDiameter = New ExplosiveChargeDiameter(inputStream)
                            If charge_diameter IsNot Nothing Then
                                ' Reset is called on each loaded diameter before it is added,
                                ' which the diameter's own baseline handling uses.
                                charge_diameter.Reset()
                                _chargeDiameters.Add(charge_diameter)
                            End If
                        Next
                    End If
                End If

                If objectVersion >= 3 Then
                    ' From version 3 the stored GUID replaces the one created by the constructor,
                    ' so copies and reloads keep their identity.
                    _guid = .ReadString()
                End If

                ' versioning VOD addition
                If objectVersion >= 4 Then
                    ' A presence flag, matching the one Write stores, tells whether a
                    ' VODParameters record follows; when it is False the property stays Nothing.
                    If binary_reader.ReadBoolean() Then
                        Me.VODParameters = New VODParameters(inputStream)
                    End If
                End If

                If objectVersion >= 5 Then
                    ' From version 5 the manufacturer is a plain string, upper-cased on load and
                    ' assigned through the property, and it replaces any supplier name read
                    ' earlier.
                    ManufacturerName = .ReadString().ToUpper()
                End If

                ' A version 6 block is an optional Int32 and Double that are read and discarded;
                ' Write always stores False, so nothing follows it.
                If objectVersion >= 6 Then
                    If binary_reader.ReadBoolean() Then
                        binary_reader.ReadInt32()
                        binary_reader.ReadDouble()
                    End If
                End If

                If objectVersion >= 7 Then
                    ' Version 7 and 8 fields are assigned through the properties, so they raise
                    ' PropertyChanged during the load.
                    PrimerNotes = .ReadString()
                End If

                If objectVersion >= 8 Then
                    CalculateWeightStrength = .ReadBoolean()
                    CalculateBulkStrength = .ReadBoolean()
                End If
            End With

            ' Runs after every field is loaded so derived strengths use the stored density, energy
            ' and flags; MakeVODParametersValid then adjusts the VOD parameters.
            UpdateCalculations(Me)
            ExplosiveExtensions.MakeVODParametersValid(Me)
        End Sub

        Public Sub Write(ByVal outputStream As System.IO.Stream, ByVal saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write
            Dim binaryWriter As System.IO.BinaryWriter
            Dim objectVersion As Integer

            ' 0.0 Create Binary writer
            binaryWriter = New System.IO.BinaryWriter(outputStream)

            ' 1.0 Write version 
            Try
                ' Any failure to find a format for the requested release is reported as
                ' VersionToWriteNotSupportedException; only release 1000 is mapped.
                objectVersion = DictionaryHelpers.RetrieveValueFromSparseDictionary(m_versions, CInt(saveAsReleaseVersion))
            Catch ex As Exception
                Throw New VersionToWriteNotSupportedException(Me)
            End Try

            ' The format number comes first so Read can check it before anything else.
            binaryWriter.Write(objectVersion)

            With binaryWriter
                ' False means no Supplier record follows, matching the first flag Read checks.
                .Write(False)
                .Write(m_intExplosiveID)
                .Write(m_strName)
                .Write(m_strMiningMethod)
                .Write(m_strDataSource)
                .Write(m_strComments)
                .Write(m_FumeClass)
                .Write(m_IsWaterResistant)
                .Write(_UseableLowTemperature)
                .Write(_UseableHighTemperature)
                ' These three zeros fill the slots Read consumes as TemporaryWriteSingle and two
                ' reserved doubles; every other zero and the empty string below play the same
                ' role.
                .Write(CType(0, Double))
                .Write(CType(0, Double))
                .Write(CType(0, Double))
                .Write(m_sngLoadedDensity)
                .Write(CType(0, Double))
                .Write(CType(0, Double))
                .Write(m_sngWeightStrength)
                .Write(m_sngBulkStrength)
                .Write(CType(0, Double))
                .Write(CType(0, Double))
                .Write(m_sngThermoChemicalEnergy)
                .Write(m_isPrimerRequired)
                .Write(m_requiredPrimerWeight)
                .Write(m_detonatorSensitivity)
                .Write(m_CordSensitivity)
                .Write(m_IsBulkProduct)
                .Write("")
                .Write(CType(0, Double))
                .Write(CType(0, Double))
                .Write(CType(0, Double))
                ' Color is written at the spot Read expects it for format version 2 and later.
                .Write(m_clrColor)
                ' Placeholder Int32 that Read discards before reading the real diameter count.
                binaryWriter.Write(0)

                ' writes for specific classes used by this class, if the class exists
                If _chargeDiameters Is Nothing OrElse _chargeDiameters.Count = 0 Then
                    ' A Nothing or empty list is stored as count 0, so Read restores an empty list
                    ' for both.
                    binaryWriter.Write(0)
                Else
                    binaryWriter.Write(_chargeDiameters.Count)
                    For Each charge_diam As ExplosiveChargeDiameter In _chargeDiameters
                        ' Each diameter writes itself directly to outputStream, in list order,
                        ' after the count.
                        charge_diam.Write(outputStream, saveAsReleaseVersion)
                    Next
                End If

                ' The GUID follows the diameters, as Read expects for format version 3.
                binaryWriter.Write(_guid)

                ' The presence flag lets Read know whether a VODParameters record follows.
                .Write(m_VODParameters IsNot Nothing)
                If m_VODParameters IsNot Nothing Then
                    m_VODParameters.Write(outputStream, saveAsReleaseVersion)
                End If
                ' The manufacturer name read by the version 5 block; Read upper-cases it, so mixed
                ' case is not kept across a save and load.
                .Write(m_ManufacturerName)
                ' False marks the version 6 optional block as absent, so Read skips its Int32 and
                ' Double.
                .Write(False)
                .Write(m_PrimerNotes)
                ' The two Calculate flags close the record, matching the version 8 block in Read;
                ' any new field must be appended after them together with a higher format number.
                .Write(m_blnCalculateWeightStrength)
                .Write(CalculateBulkStrength)
            End With
        End Sub

#End Region

#Region "calculations"

        ''' <summary>
        ''' 
        ''' </summary>
        ''' <param name="diameter">A specific charge diameter</param>
        ''' <returns>Velocity of detonation</returns>
        ''' <remarks></remarks>
        Public Overridable Function GetVOD(ByVal diameter As Double) As Double
            ' A NaN diameter or missing VOD parameters short-circuits to NaN before any term is
            ' read.
            If Double.IsNaN(diameter) OrElse Me.VODParameters Is Nothing Then Return Double.NaN
            ' A density stored with the VOD parameters takes precedence; otherwise the explosive's
            ' loaded density is used.
            Dim density As Double = If(VODParameters.DensityDefined, VODParameters.Density, LoadedDensity)
            Dim critical_Diameter As Double = VODParameters.CriticalDiameter
            Dim ideal_Diameter As Double = VODParameters.IdealDiameter

            ' Critical and ideal velocities come through this class's pass-through properties,
            ' while the fitted terms come straight from VODParameters.
            Return ExplosiveCalculations.CalculateVOD(diameter, critical_Diameter, CriticalVelocity, ideal_Diameter, IdealVelocity, density, _
                VODParameters.m_Term, VODParameters.n_Term, VODParameters.c_Term, VODParameters.Vi_Slope, VODParameters.Vi_Intercept, VODParameters.VelocityParameter)
        End Function

        Public Function GetUnclampedVOD(ByVal diameter As Double) As Double
            ' Unlike GetVOD, a NaN diameter is not checked here and is passed on to the
            ' calculation.
            If Me.VODParameters Is Nothing Then Return Double.NaN
            Dim density As Double = If(VODParameters.DensityDefined, VODParameters.Density, LoadedDensity)
            Dim max_Diameter As Double = VODParameters.CriticalDiameter

            ' Only the critical diameter is supplied as the diameter limit; the ideal diameter and
            ' both velocities are not used by this variant.
            Return ExplosiveCalculations.CalculateVODUnclamped(diameter, max_Diameter, density, _
                VODParameters.m_Term, VODParameters.n_Term, VODParameters.c_Term, VODParameters.Vi_Slope, VODParameters.Vi_Intercept, VODParameters.VelocityParameter)
        End Function

        '''<summary>
        ''' Calculates the bulk energy given the density and the current velocity of this explosive
        ''' </summary>
        ''' <param name="detonation_velocity">The velocity of the detonation</param>
        Public Overridable Function CalculateBulkInternalEnergy(detonation_velocity As Double) As Double
            ' The squared ratio scales the energy to the given velocity; e.g. density 1.2, energy
            ' 900, velocity 3600 against an ideal 4800 gives 1.2 × 900 × 0.5625 × 4.184 = 2541.78.
            ' An ideal velocity of NaN, as without VOD parameters, makes the result NaN.
            Return LoadedDensity * ThermoChemicalEnergy * (detonation_velocity / IdealVelocity) ^ 2 * 4.184
        End Function

        ''' <summary>
        ''' Calculates the extent to which the detonation of this explosive is at its ideal diameter given the velocity at which this explosive is detonating
        ''' </summary>
        ''' <param name="detonation_velocity">The velocity of the detonation</param>
        ''' <returns>A fraction of the ideal state</returns>
        Public Function CalculateReactionExtent(detonation_velocity As Double) As Double
            ' For 3600 against an ideal 4800 this gives 0.75 squared, 0.5625; NaN results when no
            ' VOD parameters are attached.
            CalculateReactionExtent = (detonation_velocity / IdealVelocity) ^ 2
        End Function

        ''' <summary>
        ''' When the user enters the thermochemical energy, calculate for all other properties.
        ''' </summary>
        Public Sub UserEnteredThermochemicalEnergy()
            ' Both strengths become derived values, so UpdateCalculations recomputes both from the
            ' entered thermochemical energy. Fields are set directly, so no PropertyChanged fires
            ' for the flags.
            m_blnCalculateBulkStrength = True
            m_blnCalculateWeightStrength = True
        End Sub

        ''' <summary>
        ''' User entered terms stay the same when the density is changed
        ''' </summary>
        Public Sub UserEnteredWeightStrength()
            ' Weight strength stays as entered; UpdateCalculations derives thermochemical energy
            ' from it and then bulk strength from that energy and density.
            m_blnCalculateBulkStrength = True
            m_blnCalculateWeightStrength = False
        End Sub

        ''' <summary>
        ''' User entered terms stay the same when the density is changed
        ''' </summary>
        Public Sub UserEnteredBulkStrength()
            ' Bulk strength stays as entered; UpdateCalculations derives thermochemical energy
            ' from it and the density, then weight strength from that energy.
            m_blnCalculateBulkStrength = False
            m_blnCalculateWeightStrength = True
        End Sub

        ''' <summary>
        ''' sets the critical and ideal diameter from the minimum manufactured diameter velocity and the maximum manufactured
        ''' diameter and velocity.
        ''' </summary>
        Public Sub SetCriticalAndIdealDiameterFromChargeDiameters()
            ' VODParameters must be set when the list is non-empty; an empty list leaves the
            ' parameters untouched.
            If ChargeDiameters.Count > 0 Then
                ' Smallest entry becomes critical, largest becomes ideal; entries (89, 4200) and
                ' (102, 4500) give critical 89 at 4200 and ideal 102 at 4500.
                VODParameters.CriticalDiameter = MinimumManufacturedDiameter
                VODParameters.CriticalVelocity = MinimumManufacturedDiameterVelocity
                VODParameters.IdealDiameter = MaximumManufacturedDiameter
                VODParameters.IdealVelocity = MaximumManufacturedDiameterVelocity
            End If
        End Sub

        ''' <summary>
        ''' removes any charge diameters with an invalid diameter or velocity
        ''' inputing these values leads to an incorrect critical and ideal velocities.
        ''' </summary>
        ''' <param name="Explosive"></param>
        ''' <remarks></remarks>
        Public Shared Sub RemoveInvalidChargeDiameters(Explosive As Explosive)
            ' Items are gathered first and removed in a second loop because removing from a List
            ' while For Each enumerates it throws InvalidOperationException.
            Dim charge_diameters_to_be_removed As New List(Of ExplosiveChargeDiameter)
            For Each charge_diameter In Explosive.ChargeDiameters
                ' Anything below 0.0001, including zero and negative values, counts as invalid for
                ' either diameter or velocity.
                If charge_diameter.ChargeDiameter < 0.0001 OrElse charge_diameter.DetonationVelocity < 0.0001 Then
                    charge_diameters_to_be_removed.Add(charge_diameter)
                End If
            Next

            For Each remove_item In charge_diameters_to_be_removed
                Explosive.ChargeDiameters.Remove(remove_item)
            Next
        End Sub

        Public Shared Sub UpdateCalculations(ByVal explosive As Explosive)
            ' The flag pair chooses the source: Weight True and Bulk False means bulk strength was
            ' entered, so energy comes from it and the density; Bulk True and Weight False means
            ' weight strength was entered, so energy comes from it alone; both True keeps the
            ' current energy; both False, as in a new object, changes nothing.
            If explosive.CalculateWeightStrength And Not explosive.CalculateBulkStrength Then
                explosive.ThermoChemicalEnergy = ExplosiveCalculations.ThermoChemicalEnergyCalculation(explosive.BulkStrength, explosive.LoadedDensity)
            ElseIf explosive.CalculateBulkStrength And Not explosive.CalculateWeightStrength Then
                explosive.ThermoChemicalEnergy = ExplosiveCalculations.ThermoChemicalEnergyCalculation(explosive.WeightStrength)
            End If

            ' Runs after the energy step, so a freshly derived energy is used; with both flags
            ' True both strengths come from the entered energy.
            If (explosive.CalculateWeightStrength) Then
                explosive.WeightStrength = ExplosiveCalculations.RelativeWeightStrengthCalculation(explosive.ThermoChemicalEnergy)
            End If

            ' Bulk strength also depends on LoadedDensity, so a density change shows up here when
            ' this is called again; setters raise PropertyChanged for each value that changes.
            If (explosive.CalculateBulkStrength) Then
                explosive.BulkStrength = ExplosiveCalculations.RelativeBulkStrengthCalculation(explosive.ThermoChemicalEnergy, explosive.LoadedDensity)
            End If
        End Sub

#End Region

#Region "Version Dictionary"
        ''' <summary>
        ''' Release-to-format map filled only in the default constructor and read by both Read and
        ''' Write.
        ''' </summary>
        Private ReadOnly m_versions As Dictionary(Of Integer, Integer)
#End Region

#Region " To String Information for Dynamic Tables  "
        ''' <summary>
        ''' Explosive.ToString
        ''' </summary>
        ''' <returns></returns>
        ''' <remarks></remarks>
        Public Overrides Function ToString() As String
            ' The localized message format receives the name and the database identifier as its
            ' two arguments.
            Return String.Format(Language.Messages.ExplosiveName, Name, ExplosiveID)
        End Function
#End Region

#Region "toolbox helpers"
        Public ReadOnly Property isEmpty() As Boolean
            Get
                ' Builds a new default explosive on each call; its new GUID does not matter
                ' because Equals ignores GUID, so only the compared fields decide.
                Return Equals(EmptyExplosive())
            End Get
        End Property

        Public Shared Function EmptyExplosive() As Explosive
            ' A default explosive has Nothing strings, zero numbers, an empty diameter list, no
            ' VOD parameters and both Calculate flags False.
            Dim e As New Explosive
            ' With both flags False this leaves every value unchanged, so the result is the same
            ' as the default constructor's.
            UpdateCalculations(e)
            Return e
        End Function

#End Region

#Region "MissingVODException"
        ''' <summary>
        ''' Thrown to indicate that an explosive has no VOD parameters
        ''' </summary>
        Public Class MissingVODException : Inherits Exception

            ' ---------
            ' 1.0 CONSTRUCTORS
            ' ---------

            Public Sub New()
                ' The three constructors pass their arguments straight to Exception, giving the
                ' usual no-argument, message and message-with-inner-exception forms.
                MyBase.New()

            End Sub

            Public Sub New(ByVal message As String)
                MyBase.New(message)

            End Sub

            Public Sub New(ByVal message As String, ByVal inner As Exception)
                MyBase.New(message, inner)

            End Sub

        End Class
#End Region

    End Class
End Namespace
