' Models one rock as a change-notifying entity that holds identifying text, rock-mass ratings,
' elastic moduli, strengths and wave velocities, and saves it to a versioned binary stream. Plain
' properties keep a backing field and raise PropertyChanged only when the value changes. Density
' and both wave velocities instead come from attached AnnotatedDataSet objects, whose change
' events are forwarded. Write emits every field in one fixed order, and Read consumes that order
' in blocks gated by the stream version; Clone, Reset and Revert all reuse this round trip. When
' an older stream is read, UpdateCalculations recomputes the derived moduli and strengths from
' density and velocities.
Imports System.ComponentModel
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Calculations
Imports ZaltaLor.Common.Core.Exceptions
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Common.Math.Units
Imports iRing.Aegis.Base
Imports ZaltaLor.Extensions
Imports System.IO

Namespace Common.Core


<LicenseProvider(GetType(CoreLicenseProvider))>
Partial Public Class Rock
    Implements INotifyPropertyChanged
    Implements IDirty
    Implements IEquatable(Of Rock)
    Implements IStreamable
    Implements ICloneable
    Implements ICoreEntity
    Implements IUnique
    Implements IModifyUnique

#Region "Private Backing Members"

    ''' <summary>
    ''' Assigned a new GUID string by the parameterless constructor, then replaced by the value
    ''' stored in any stream of version 4 or later, so a copy made through the stream keeps the
    ''' original GUID. There is no setter, and Equals does not compare it.
    ''' </summary>
    Private _GUID As String
    ''' <summary>
    ''' Holds a MineLocation object rather than a number. Write stores it behind a presence flag so
    ''' Read can restore Nothing. Its setter compares by reference, and Equals does not look at it.
    ''' </summary>
    Private _MineLocationID As MineLocation

    ''' <summary>
    ''' Each PI_ constant is the name sent in PropertyChanged for the matching property. A few
    ''' values differ from the constant's own name: PI_DCS carries "DynamicCompressiveStrength" and
    ''' PI_ITS carries "InsituTensileStrength". Listeners must therefore match on the value.
    ''' </summary>
    Public Const PI_MINELOCATIONID As String = "MineLocationID"

    Private _OreID As Integer

    Public Const PI_OREID As String = "OreID"

    Private _Name As String

    Public Const PI_NAME As String = "Name"

    Private _RockType As String

    Public Const PI_ROCKTYPE As String = "RockType"

    Private _DataSource As String

    Public Const PI_DATASOURCE As String = "DataSource"

    Private _Comments As String

    Public Const PI_COMMENTS As String = "Comments"

    Private _RMStopeWidth As Double

    Public Const PI_RMSTOPEWIDTH As String = "RMStopeWidth"

    Private _RMStopeHeight As Double

    Public Const PI_RMSTOPEHEIGHT As String = "RMStopeHeight"

    Private _RMSubLevelHeight As Double

    Public Const PI_RMSUBLEVELHEIGHT As String = "RMSubLevelHeight"

    Private _InsituBlockSize As Double

    Public Const PI_INSITUBLOCKSIZE As String = "InsituBlockSize"

    Private _InsituBlockSizeVariance As Double

    Public Const PI_INSITUBLOCKSIZEVARIANCE As String = "InsituBlockSizeVariance"

    Private _RMR As Double

    Public Const PI_RMR As String = "RMR"

    Private _RQD As Double

    Public Const PI_RQD As String = "RQD"

    Private _JRC As Double

    Public Const PI_JRC As String = "JRC"

    Private _AttenuationSlope As Double

    Public Const PI_ATTENUATION_SLOPE As String = "AttenuationSlope"

    Private _AttenuationYIntercept As Double

    Public Const PI_ATTENUATION_Y_INTERCEPT As String = "AttenuationYIntercept"

    Private _AttenuationIsPointBlastType As Boolean

    Public Const PI_ATTENUATION_IS_POINT_BLAST_TYPE As String = "AttenuationIsPointBlastType"

    Private _Density As Double

    Public Const PI_DENSITY As String = "Density"

    ''' <summary>
    ''' Source of Density. Its RepresentativeValue is what the Density getter returns and what Write
    ''' stores as the single density number. It is only assigned through the DensityDataSet setter,
    ''' which also manages its event subscription.
    ''' </summary>
    Private WithEvents _DensityDataSet As AnnotatedDataSet
    ''' <summary>
    ''' The target subs take no parameters, so each AddressOf builds a relaxed-delegate wrapper.
    ''' Keeping one stored instance per set lets RemoveHandler in the data set setters detach
    ''' exactly the delegate that AddHandler attached.
    ''' </summary>
    Private ReadOnly _DensityHandler As PropertyChangedEventHandler = AddressOf _DensityDataSet_PropertyChanged
    Private ReadOnly _PWaveVelocityHandler As PropertyChangedEventHandler = AddressOf _PWaveVelocityDataSet_PropertyChanged
    Private ReadOnly _SWaveVelocityHandler As PropertyChangedEventHandler = AddressOf _SWaveVelocityDataSet_PropertyChanged

    Public Const PI_DENSITYDATASET As String = "DensityDataSet"
    ''' <summary>
    ''' SpecificDensity has no backing field. This name is raised when the density data set is
    ''' replaced or reports a change, and by the SpecificDensity setter.
    ''' </summary>
    Public Const PI_SPECIFICDENSITY As String = "SpecificDensity"


    Private _PoissonsRatio As Double

    Public Const PI_POISSONSRATIO As String = "PoissonsRatio"

    Private _YoungsModulus As Double

    Public Const PI_YOUNGSMODULUS As String = "YoungsModulus"

    Private _BulkModulus As Double

    Public Const PI_BULKMODULUS As String = "BulkModulus"

    Private _ShearModulus As Double

    Public Const PI_SHEAR_MODULUS As String = "ShearModulus"

    Private _StaticTensileStrength As Double

    Public Const PI_STATICTENSILESTRENGTH As String = "StaticTensileStrength"

    Private _StaticCompressiveStrength As Double

    Public Const PI_STATICCOMPRESSIVESTRENGTH As String = "StaticCompressiveStrength"

    Private _PWaveVelocity As Double

    Public Const PI_PWAVEVELOCITY As String = "PWaveVelocity"

    ''' <summary>
    ''' Supplies PWaveVelocity through RepresentativeValue. Only the PWaveVelocityDataSet setter
    ''' assigns it, keeping the change handler attached to whichever set is current.
    ''' </summary>
    Private _PWaveVelocityDataSet As AnnotatedDataSet
    Public Const PI_PWAVEVELOCITYDATASET As String = "PWaveVelocityDataSet"

    Private _SWaveVelocity As Double

    Public Const PI_SWAVEVELOCITY As String = "SWaveVelocity"

    ''' <summary>
    ''' Supplies SWaveVelocity through its Mean. The SWaveVelocityDataSet setter assigns it and
    ''' moves the change handler.
    ''' </summary>
    Private _SWaveVelocityDataSet As AnnotatedDataSet
    Public Const PI_SWAVEVELOCITYDATASET As String = "SWaveVelocityDataSet"

    Private _FractureIndex As Double

    Public Const PI_FRACTURE_INDEX As String = "FractureIndex"

    Private _CrackVelocity As Double

    Public Const PI_CRACK_VELOCITY As String = "CrackVelocity"

    Private _DCS As Double

    Public Const PI_DCS As String = "DynamicCompressiveStrength"

    Private _DTS As Double

    Public Const PI_DTS As String = "DynamicTensileStrength"

    Private _ITS As Double

    Public Const PI_ITS As String = "InsituTensileStrength"

    Private _ICS As Double

    Public Const PI_ICS As String = "InsituCompressiveStrength"

    Private _CompressibilityFactor As Double

    Public Const PI_COMPRESSIBILITY_FACTOR As String = "CompressibilityFactor"

    Private _StiffnessFactor As Double

    Public Const PI_STIFFNESS_FACTOR As String = "StiffnessFactor"

    Private _DecayFactor As Double

    Public Const PI_DECAY_FACTOR As String = "DecayFactor"

    Private _BreakRate As Double

    Public Const PI_BREAK_RATE As String = "BreakRate"
    Public Const PI_MR As String = "MR"
    ''' <summary>
    ''' Input to BreakRateCalculation in both UpdateCalculations and UpdateAdditionalRockProperties.
    ''' It is first stored in streams of version 11.
    ''' </summary>
    Private _MR As Double

    Private _DecayPoissonsRatio As Double

    Public Const PI_DECAY_POISSON_RATIO As String = "DecayPoissonsRatio"

    Private _DecayFactorFractureIndex As Double

    Public Const PI_DECAY_FACTOR_FRACTURE_INDEX As String = "DecayFactorFractureIndex"

    Private _DecayFactorComponent As Double

    Public Const PI_DECAY_FACTOR_COMPONENT As String = "DecayFactorComponent"

    Private _RockAlias As String

    Public Const PI_ROCKALIAS As String = "RockAlias"

    Private _MineLocation As String

    Public Const PI_MINELOCATION As String = "MineLocation"
    Private _OreBody As String

    Public Const PI_OREBODY As String = "OreBody"

    Private _Level As String

    Public Const PI_LEVEL As String = "Level"

#End Region

    ''' <summary>
    ''' Snapshot made by Reset through Clone and compared by IsDirty. It is Nothing until Reset
    ''' first runs, so before that IsDirty returns True and Revert does nothing.
    ''' </summary>
    Private _RevertBackup As Rock
    ''' <summary>
    ''' Written as the first Int32 of every stream, whatever release version Write is given. Read
    ''' gates each group of fields on it. A new field must therefore be appended at the end of
    ''' Write, read in a new If streamVersion &gt;= block, and this number raised. Reading any
    ''' stream with a lower version also triggers UpdateCalculations.
    ''' </summary>
    Private Const CurrentVersion As Integer = 12

    Shared Sub New()
        ' Runs once, before the first Rock is created or any shared member is used.
        ' LicenseManager.Validate throws LicenseException when the provider grants no license. An
        ' exception from a shared constructor leaves the type unusable, as a
        ' TypeInitializationException, for the rest of the application domain.
        LicenseManager.Validate(GetType(Rock))
    End Sub

    Public Property MineLocationID As MineLocation
        Get
            Return _MineLocationID
        End Get
        Set(value As MineLocation)
            ' Compared by reference, so assigning a different MineLocation object with equal
            ' contents still raises PropertyChanged.
            If _MineLocationID Is value Then Exit Property
            _MineLocationID = value
            OnPropertyChanged(Rock.PI_MINELOCATIONID)
        End Set
    End Property

    Public Property OreID As Integer
        Get
            Return _OreID
        End Get
        Set(value As Integer)
            If _OreID = value Then Exit Property
            _OreID = value
            OnPropertyChanged(Rock.PI_OREID)
        End Set
    End Property

    Public Property Name As String
        Get
            Return _Name
        End Get
        Set(value As String)
            ' String.Compare here is culture-sensitive and case-sensitive, so renaming "granite"
            ' to "Granite" raises PropertyChanged. Changing Nothing to an empty string also counts
            ' as a change, because Nothing sorts before every string. Equals, by contrast, ignores
            ' case.
            If String.Compare(_Name, value) <> 0 Then
                _Name = value
                OnPropertyChanged(PI_NAME)
            End If
        End Set
    End Property


    Public Property RockType As String
        Get
            Return _RockType
        End Get
        Set(value As String)
            If String.Compare(_RockType, value) = 0 Then Exit Property
            _RockType = value
            OnPropertyChanged(Rock.PI_ROCKTYPE)
        End Set
    End Property

    Public Property DataSource As String
        Get
            Return _DataSource
        End Get
        Set(value As String)
            If String.Compare(_DataSource, value) = 0 Then Exit Property
            _DataSource = value
            OnPropertyChanged(PI_DATASOURCE)
        End Set
    End Property


    Public Property Comments As String
        Get
            Return _Comments
        End Get
        Set(value As String)
            If String.Compare(_Comments, value) = 0 Then Exit Property
            _Comments = value
            OnPropertyChanged(PI_COMMENTS)
        End Set
    End Property

    Public Property RMStopeWidth As Double
        Get
            Return _RMStopeWidth
        End Get
        Set(value As Double)
            ' Every Double setter follows this pattern. NaN never equals anything, including NaN,
            ' so assigning NaN to a property that already holds NaN still raises PropertyChanged.
            If _RMStopeWidth = value Then Exit Property
            _RMStopeWidth = value
            OnPropertyChanged(PI_RMSTOPEWIDTH)
        End Set
    End Property

    Public Property RMStopeHeight As Double
        Get
            Return _RMStopeHeight
        End Get
        Set(value As Double)
            If _RMStopeHeight = value Then Exit Property
            _RMStopeHeight = value
            OnPropertyChanged(PI_RMSTOPEHEIGHT)
        End Set
    End Property

    Public Property RMSubLevelHeight As Double
        Get
            Return _RMSubLevelHeight
        End Get
        Set(value As Double)
            If _RMSubLevelHeight = value Then Exit Property
            _RMSubLevelHeight = value
            OnPropertyChanged(PI_RMSUBLEVELHEIGHT)
        End Set
    End Property

    Public Property InsituBlockSize As Double
        Get
            Return _InsituBlockSize
        End Get
        Set(value As Double)
            If _InsituBlockSize = value Then Exit Property
            _InsituBlockSize = value
            OnPropertyChanged(PI_INSITUBLOCKSIZE)
        End Set
    End Property

    Public Property InsituBlockSizeVariance As Double
        Get
            Return _InsituBlockSizeVariance
        End Get
        Set(value As Double)
            If _InsituBlockSizeVariance = value Then Exit Property
            _InsituBlockSizeVariance = value
            OnPropertyChanged(PI_INSITUBLOCKSIZEVARIANCE)
        End Set
    End Property

    ''' <summary>
    ''' RMR - The rock mass rating
    ''' </summary>
    ''' <value>The RMR value</value>
    ''' <returns>The RMR value</returns>
    Public Property RMR As Double
        Get
            Return _RMR
        End Get
        Set(value As Double)
            If _RMR = value Then Exit Property
            _RMR = value
            OnPropertyChanged(PI_RMR)
        End Set
    End Property

    ''' <summary>
    ''' RQD - Rock Quality Designation
    ''' </summary>
    ''' <value>The RQD value</value>
    ''' <returns>The RQD value</returns>
    Public Property RQD As Double
        Get
            Return _RQD
        End Get
        Set(value As Double)
            If _RQD = value Then Exit Property
            _RQD = value
            OnPropertyChanged(PI_RQD)
        End Set
    End Property

    ''' <summary>
    ''' JRC - The joint roughness coefficient
    ''' </summary>
    ''' <value>The JRC value</value>
    ''' <returns>The JRC value</returns>
    Public Property JRC As Double
        Get
            Return _JRC
        End Get
        Set(value As Double)
            If _JRC = value Then Exit Property
            _JRC = value
            OnPropertyChanged(PI_JRC)
        End Set
    End Property

    ''' <summary>
    ''' Although marked obsolete, the three attenuation values are still written by Write. Read
    ''' restores them from version 6 (slope and intercept) and version 7 (point-blast flag). Equals
    ''' does not compare them.
    ''' </summary>
    <Obsolete("The attenuation should not be in the rock. It will soon be removed.")> _
    Public Property AttenuationSlope As Double
        Get
            Return _AttenuationSlope
        End Get
        Set(value As Double)
            If _AttenuationSlope = value Then Exit Property
            _AttenuationSlope = value
            OnPropertyChanged(PI_ATTENUATION_SLOPE)
        End Set
    End Property

    <Obsolete("The attenuation should not be in the rock. It will soon be removed.")> _
    Public Property AttenuationYIntercept As Double
        Get
            Return _AttenuationYIntercept
        End Get
        Set(value As Double)
            If _AttenuationYIntercept = value Then Exit Property
            _AttenuationYIntercept = value
            OnPropertyChanged(PI_ATTENUATION_Y_INTERCEPT)
        End Set
    End Property

    <Obsolete("The attenuation should not be in the rock. It will soon be removed.")> _
    Public Property AttenuationIsPointBlastType As Boolean
        Get
            Return _AttenuationIsPointBlastType
        End Get
        Set(value As Boolean)
            If _AttenuationIsPointBlastType = value Then Exit Property
            _AttenuationIsPointBlastType = value
            OnPropertyChanged(PI_ATTENUATION_IS_POINT_BLAST_TYPE)
        End Set
    End Property

    Public ReadOnly Property Density As Double
        Get
            ' Density is read-only. It is the data set's RepresentativeValue, or NaN when no set
            ' is attached, and that NaN is also what a data-less rock writes into the version 1
            ' slot. Change it through DensityDataSet or SpecificDensity.
            If _DensityDataSet IsNot Nothing Then
                Return _DensityDataSet.RepresentativeValue
            End If
            Return Double.NaN
        End Get
    End Property

    Public Property DensityDataSet As AnnotatedDataSet
        Get
            Return _DensityDataSet
        End Get
        Set(value As AnnotatedDataSet)
            If _DensityDataSet Is value Then Exit Property
            ' Detach from the old set before replacing it, so the old set no longer raises
            ' notifications on this rock, then attach to the new one. Skipping the removal would
            ' leave this rock reacting to a set it no longer uses.
            If _DensityDataSet IsNot Nothing Then RemoveHandler _DensityDataSet.PropertyChanged, _DensityHandler
            _DensityDataSet = value
            If _DensityDataSet IsNot Nothing Then
                AddHandler _DensityDataSet.PropertyChanged, _DensityHandler
            End If
            ' Density and SpecificDensity both derive from the data set, so all three names are
            ' raised, even when the new set happens to hold the same values.
            OnPropertyChanged(PI_DENSITYDATASET)
            OnPropertyChanged(PI_SPECIFICDENSITY)
            OnPropertyChanged(PI_DENSITY)
        End Set
    End Property

    Public Property SpecificDensity As Double
        Get
            ' Specific density is the reciprocal of density: a density of 2.5 gives 0.4. A zero
            ' density returns NaN instead of dividing. With no data set, Density is NaN, and 1 /
            ' NaN also gives NaN.
            If Density = 0.0R Then Return Double.NaN
            Return 1 / Density
        End Get
        Set(value As Double)
            ' The setter converts back to density and hands it to the data set, so DensityDataSet
            ' must not be Nothing. Setting 0.4 passes 2.5, and setting 0 passes 1 / 0, which is
            ' positive infinity in Double arithmetic. When the density already equals the
            ' reciprocal, nothing is raised.
            If Density = 1 / value Then Exit Property
            DensityDataSet.TrySetValue(1 / value)
            OnPropertyChanged(PI_SPECIFICDENSITY)
            OnPropertyChanged(PI_DENSITY)
        End Set
    End Property


    ''' <summary>
    ''' 0 &lt; poissons ratio &lt; &#189;
    ''' </summary>
    ''' <value>The value for Poisson's ratio</value>
    ''' <returns>The poissonsratio</returns>
    Public Property PoissonsRatio As Double
        Get
            Return _PoissonsRatio
        End Get
        Set(value As Double)
            If _PoissonsRatio = value Then Exit Property
            _PoissonsRatio = value
            OnPropertyChanged(PI_POISSONSRATIO)
        End Set
    End Property


    Public Property YoungsModulus As Double
        Get
            Return _YoungsModulus
        End Get
        Set(value As Double)
            If _YoungsModulus = value Then Exit Property
            _YoungsModulus = value
            OnPropertyChanged(PI_YOUNGSMODULUS)
        End Set
    End Property


    Public Property BulkModulus As Double
        Get
            Return _BulkModulus
        End Get
        Set(value As Double)
            If _BulkModulus = value Then Exit Property
            _BulkModulus = value
            OnPropertyChanged(PI_BULKMODULUS)
        End Set
    End Property

    Public Property ShearModulus As Double
        Get
            Return _ShearModulus
        End Get
        Set(value As Double)
            If _ShearModulus = value Then Exit Property
            _ShearModulus = value
            OnPropertyChanged(PI_SHEAR_MODULUS)
        End Set
    End Property

    ''' <summary>
    ''' Ts - Unconfined Tensile Strength in MPA
    ''' </summary>
    ''' <value>The static tensile strength value</value>
    ''' <returns>The static tensile strength value</returns>
    Public Property StaticTensileStrength As Double
        Get
            Return _StaticTensileStrength
        End Get
        Set(value As Double)
            If _StaticTensileStrength = value Then Exit Property
            _StaticTensileStrength = value
            OnPropertyChanged(PI_STATICTENSILESTRENGTH)
        End Set
    End Property


    ''' <summary>
    ''' Static Compressive Strength
    ''' </summary>
    ''' <value>The static compressive strength value</value>
    ''' <returns>The static compressive strength value</returns>
    Public Property StaticCompressiveStrength As Double
        Get
            Return _StaticCompressiveStrength
        End Get
        Set(value As Double)
            If _StaticCompressiveStrength = value Then Exit Property
            _StaticCompressiveStrength = value
            OnPropertyChanged(PI_STATICCOMPRESSIVESTRENGTH)
        End Set
    End Property

    Public ReadOnly Property PWaveVelocity As Double
        Get
            ' Uses the data set's RepresentativeValue, or NaN when there is no set. The S-wave
            ' velocity uses the Mean instead, so for a set with several samples the two velocities
            ' are summarized by different statistics.
            If PWaveVelocityDataSet Is Nothing Then
                Return Double.NaN
            Else
                Return _PWaveVelocityDataSet.RepresentativeValue
            End If
        End Get
    End Property

    Public Property PWaveVelocityDataSet As AnnotatedDataSet
        Get
            Return _PWaveVelocityDataSet
        End Get
        Set(value As AnnotatedDataSet)
            If _PWaveVelocityDataSet Is value Then Exit Property
            If _PWaveVelocityDataSet IsNot Nothing Then RemoveHandler _PWaveVelocityDataSet.PropertyChanged, _PWaveVelocityHandler
            _PWaveVelocityDataSet = value
            If _PWaveVelocityDataSet IsNot Nothing Then
                AddHandler _PWaveVelocityDataSet.PropertyChanged, _PWaveVelocityHandler
            End If
            OnPropertyChanged(PI_PWAVEVELOCITYDATASET)
            OnPropertyChanged(PI_PWAVEVELOCITY)
        End Set
    End Property


    Public ReadOnly Property SWaveVelocity As Double
        Get
            If SWaveVelocityDataSet IsNot Nothing Then
                ' Uses the data set's Mean, not RepresentativeValue, or NaN when no set is
                ' attached. UpdateCalculations and Write both take the S-wave velocity from here.
                Return _SWaveVelocityDataSet.Mean
            End If
            Return Double.NaN
        End Get
    End Property

    Public Property SWaveVelocityDataSet As AnnotatedDataSet
        Get
            Return _SWaveVelocityDataSet
        End Get
        Set(value As AnnotatedDataSet)
            If _SWaveVelocityDataSet Is value Then Exit Property

            ' Same handler hand-over as the density setter: remove from the old set, store, attach
            ' to the new set, then raise both the data set name and the velocity name.
            If _SWaveVelocityDataSet IsNot Nothing Then RemoveHandler _SWaveVelocityDataSet.PropertyChanged, _SWaveVelocityHandler
            _SWaveVelocityDataSet = value
            If _SWaveVelocityDataSet IsNot Nothing Then
                AddHandler _SWaveVelocityDataSet.PropertyChanged, _SWaveVelocityHandler
            End If
            OnPropertyChanged(PI_SWAVEVELOCITYDATASET)
            OnPropertyChanged(PI_SWAVEVELOCITY)
        End Set
    End Property

    ''' <summary>
    ''' FI - The Fracture Index
    ''' </summary>
    ''' <value>The fracture index</value>
    ''' <returns>The fracture index value</returns>
    Public Property FractureIndex As Double
        Get
            Return _FractureIndex
        End Get
        Set(value As Double)
            If _FractureIndex = value Then Exit Property
            _FractureIndex = value
            OnPropertyChanged(PI_FRACTURE_INDEX)
        End Set
    End Property

    ''' <summary>
    ''' VC - The crack velocity
    ''' </summary>
    ''' <value>The crack velocity measured in meters per second (m/s)</value>
    ''' <returns>The crack velocity</returns>
    Public Property CrackVelocity As Double
        Get
            Return _CrackVelocity
        End Get
        Set(value As Double)
            If _CrackVelocity = value Then Exit Property
            _CrackVelocity = value
            OnPropertyChanged(PI_CRACK_VELOCITY)
        End Set
    End Property

    ''' <summary>
    ''' Dc - The Dynamic Compressive Strength (DCS) is the maximum stress that a rock will sustain prior to failure under confinement from axial forces in dynamic loading.
    ''' </summary>
    ''' <value>The dynamic compressive strength value</value>
    ''' <returns>The dynamic compressive strength value</returns>
    Public Property DynamicCompressiveStrength As Double
        Get
            Return _DCS
        End Get
        Set(value As Double)
            If _DCS = value Then Exit Property
            _DCS = value
            OnPropertyChanged(PI_DCS)
        End Set
    End Property

    ''' <summary>
    ''' Dt - Dynamic Tensile Strength (DTS) is the maximum stress that a rock will sustain prior to failure under confinement from axial forces in dynamic loading.
    ''' </summary>
    ''' <value>The dynamic tensile strength value</value>
    ''' <returns>The dynamic tensile strength value</returns>
    Public Property DynamicTensileStrength As Double
        Get
            Return _DTS
        End Get
        Set(value As Double)
            If _DTS = value Then Exit Property
            _DTS = value
            OnPropertyChanged(PI_DTS)
        End Set
    End Property

    Public Property InsituTensileStrength As Double
        Get
            Return _ITS
        End Get
        Set(value As Double)
            If _ITS = value Then Exit Property
            _ITS = value
            OnPropertyChanged(PI_ITS)
        End Set
    End Property

    Public Property InsituCompressiveStrength As Double
        Get
            Return _ICS
        End Get
        Set(value As Double)
            If _ICS = value Then Exit Property
            _ICS = value
            OnPropertyChanged(PI_ICS)
        End Set
    End Property

    Public Property CompressibilityFactor As Double
        Get
            Return _CompressibilityFactor
        End Get
        Set(value As Double)
            If _CompressibilityFactor = value Then Exit Property
            _CompressibilityFactor = value
            OnPropertyChanged(PI_COMPRESSIBILITY_FACTOR)
        End Set
    End Property

    Public Property StiffnessFactor As Double
        Get
            Return _StiffnessFactor
        End Get
        Set(value As Double)
            If _StiffnessFactor = value Then Exit Property
            _StiffnessFactor = value
            OnPropertyChanged(PI_STIFFNESS_FACTOR)
        End Set
    End Property

    Public Property DecayFactor As Double
        Get
            Return _DecayFactor
        End Get
        Set(value As Double)
            If _DecayFactor = value Then Exit Property
            _DecayFactor = value
            OnPropertyChanged(PI_DECAY_FACTOR)
        End Set
    End Property

    Public Property BreakRate As Double
        Get
            Return _BreakRate
        End Get
        Set(value As Double)
            If _BreakRate = value Then Exit Property
            _BreakRate = value
            OnPropertyChanged(PI_BREAK_RATE)
        End Set
    End Property

    Public Property MR As Double
        Get
            Return _MR
        End Get
        Set(value As Double)
            If value = _MR Then Exit Property
            _MR = value
            OnPropertyChanged(PI_MR)
        End Set
    End Property

    Public Property DecayPoissonsRatio As Double
        Get
            Return _DecayPoissonsRatio
        End Get
        Set(value As Double)
            If _DecayPoissonsRatio = value Then Exit Property
            _DecayPoissonsRatio = value
            OnPropertyChanged(PI_DECAY_POISSON_RATIO)
        End Set
    End Property

    Public Property DecayFactorFractureIndex As Double
        Get
            Return _DecayFactorFractureIndex
        End Get
        Set(ByVal Value As Double)
            If _DecayFactorFractureIndex = Value Then Exit Property
            _DecayFactorFractureIndex = Value
            OnPropertyChanged(PI_DECAY_FACTOR_FRACTURE_INDEX)
        End Set
    End Property

    Public Property DecayFactorComponent As Double
        Get
            Return _DecayFactorComponent
        End Get
        Set(ByVal Value As Double)
            If _DecayFactorComponent = Value Then Exit Property
            _DecayFactorComponent = Value
            OnPropertyChanged(PI_DECAY_FACTOR_COMPONENT)
        End Set
    End Property

    Public Property RockAlias As String
        Get
            Return _RockAlias
        End Get
        Set(value As String)
            If String.Compare(_RockAlias, value) = 0 Then Exit Property
            _RockAlias = value
            OnPropertyChanged(PI_ROCKALIAS)
        End Set
    End Property

    Public Property MineLocation As String
        Get
            Return _MineLocation
        End Get
        Set(value As String)
            If String.Compare(_MineLocation, value) = 0 Then Exit Property
            _MineLocation = value
            OnPropertyChanged(PI_MINELOCATION)
        End Set
    End Property

    Public Property OreBody As String
        Get
            Return _OreBody
        End Get
        Set(value As String)
            If String.Compare(_OreBody, value) = 0 Then Exit Property
            _OreBody = value
            OnPropertyChanged(PI_OREBODY)
        End Set
    End Property

    Public Property Level As String
        Get
            Return _Level
        End Get
        Set(value As String)
            If String.Compare(_Level, value) = 0 Then Exit Property
            _Level = value
            OnPropertyChanged(PI_LEVEL)
        End Set
    End Property

    Public Overrides Function ToString() As String
        ' Shows the name and OreID, for example "Granite (7)"; a Nothing name gives " (7)".
        Return (String.Format("{0} ({1})", Name, OreID))
    End Function

#Region "IModifyUnique Implementation"

    ''' <summary>
    ''' The ICoreEntity ID is the rock's Name. Setting ID therefore raises PropertyChanged for Name,
    ''' and two rocks with the same name share an ID.
    ''' </summary>
    Public Property ID As String Implements ICoreEntity.ID
        Get
            Return Name
        End Get
        Set(value As String)
            Name = value
        End Set
    End Property
#End Region


#Region "IUnique Implementation"

    Public ReadOnly Property UniqueID As Integer Implements IUnique.UniqueID
        Get
            ' UniqueID is OreID. SetUniqueID below writes it through the OreID setter, which
            ' raises PropertyChanged for OreID.
            Return OreID
        End Get
    End Property

    Public Sub SetUniqueID(value As Integer) Implements IModifyUnique.SetUniqueID
        OreID = value
    End Sub

    Public ReadOnly Property GUID As String Implements IUnique.GUID
        Get
            Return _GUID
        End Get
    End Property


#End Region

#Region "IDirty implementation"

    Public Function IsDirty() As Boolean Implements IDirty.IsDirty
        ' Compares the current state with the snapshot from Reset using Equals(Rock), so only what
        ' Equals checks counts. Changing OreID, MineLocationID, the stope dimensions or the
        ' attenuation values leaves IsDirty False. With no snapshot yet, Equals(Nothing) returns
        ' False, so IsDirty returns True.
        Return Equals(_RevertBackup) = False
    End Function

    Public Sub Reset() Implements IDirty.Reset
        ' Takes the snapshot as a copy made by the stream round trip in Clone, including new data
        ' set objects, so later edits to this rock or its sets do not reach it.
        _RevertBackup = Clone()
    End Sub

    Public Sub Revert() Implements IDirty.Revert
        If _RevertBackup Is Nothing Then Exit Sub
        ' Restores by writing the snapshot to a memory stream and reading it back into this same
        ' object. Write always records the current version, so Read finds every block present and
        ' skips UpdateCalculations. The data set setters Read calls re-raise notifications and
        ' rewire handlers, and the GUID is also taken from the snapshot.
        Dim revertStream As MemoryStream = New MemoryStream
        _RevertBackup.Write(revertStream, iRing.Aegis.Base.Version.UU_RELEASE_10_0)
        ' Rewind before reading, because writing leaves the position at the end of the data. The
        ' snapshot itself is untouched, so Revert can run again later.
        revertStream.Seek(0, SeekOrigin.Begin)
        Me.Read(revertStream)
    End Sub

#End Region

    Public Event PropertyChanged As PropertyChangedEventHandler _
        Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(propertyName As String)
        ' Raised synchronously on the calling thread; when nobody has subscribed, RaiseEvent does
        ' nothing. Read and UpdateCalculations also raise it wherever they assign through property
        ' setters.
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#Region "IEquatable Implementation"

    Public Overloads Function Equals(other As Rock) As Boolean _
        Implements IEquatable(Of Rock).Equals

        ' A Nothing argument is never equal, which is also what makes IsDirty True before any
        ' snapshot exists.
        If other Is Nothing Then Return False

        ' Get them to check references first
        If ReferenceEquals(Me, other) Then Return True

        ' Checking of name, rocktype, source, comments and the rock properties
        Dim sc = StringComparison.CurrentCultureIgnoreCase
        ' Text fields use the current culture and ignore case, so "Granite" equals "GRANITE".
        ' Numbers go through EffectivelyEquals with a tolerance of 0.00001. Density and both
        ' velocities are compared here as derived values, and again below through the data sets
        ' themselves. Not compared: OreID, GUID, the mine location fields, the stope dimensions,
        ' and the decay, stiffness, compressibility, break-rate and crack-velocity values.
        If String.Compare(Name, other.Name, sc) = 0 AndAlso String.Compare(RockType, other.RockType, sc) = 0 AndAlso _
            String.Compare(DataSource, other.DataSource, sc) = 0 AndAlso _
            String.Compare(Comments, other.Comments, sc) = 0 AndAlso _
            StaticTensileStrength.EffectivelyEquals(other.StaticTensileStrength, 0.00001) AndAlso _
            StaticCompressiveStrength.EffectivelyEquals(other.StaticCompressiveStrength, 0.00001) AndAlso _
            PWaveVelocity.EffectivelyEquals(other.PWaveVelocity, 0.00001) AndAlso _
            String.Compare(RockAlias, other.RockAlias, sc) = 0 AndAlso _
            Me.Density.EffectivelyEquals(other.Density, 0.00001) AndAlso _
            SWaveVelocity.EffectivelyEquals(other.SWaveVelocity, 0.00001) AndAlso _
            FractureIndex.EffectivelyEquals(other.FractureIndex, 0.00001) AndAlso _
            DynamicCompressiveStrength.EffectivelyEquals(other.DynamicCompressiveStrength, 0.00001) AndAlso _
            DynamicTensileStrength.EffectivelyEquals(other.DynamicTensileStrength, 0.00001) AndAlso _
            InsituTensileStrength.EffectivelyEquals(other.InsituTensileStrength, 0.00001) AndAlso _
            InsituCompressiveStrength.EffectivelyEquals(other.InsituCompressiveStrength, 0.00001) AndAlso _
            InsituBlockSize.EffectivelyEquals(other.InsituBlockSize, 0.00001) AndAlso _
            (RMR.EffectivelyEquals(other.RMR, 0.00001) AndAlso
             RQD.EffectivelyEquals(other.RQD, 0.00001) AndAlso
             JRC.EffectivelyEquals(other.JRC, 0.00001) AndAlso
             InsituBlockSizeVariance.EffectivelyEquals(other.InsituBlockSizeVariance, 0.00001)) AndAlso _
             PoissonsRatio.EffectivelyEquals(other.PoissonsRatio, 0.00001) AndAlso _
             YoungsModulus.EffectivelyEquals(other.YoungsModulus, 0.00001) AndAlso _
             BulkModulus.EffectivelyEquals(other.BulkModulus, 0.00001) AndAlso _
             ShearModulus.EffectivelyEquals(other.ShearModulus, 0.00001) Then

            ' The Xor is True when exactly one side has a data set, which makes the rocks unequal.
            ' When both have one, the sets' own Equals decides; when both are Nothing, the check
            ' passes. The same three-way test repeats for each velocity set.
            If (Me.DensityDataSet Is Nothing Xor other.DensityDataSet Is Nothing) Then
                Return False
            ElseIf Me.DensityDataSet IsNot Nothing AndAlso
                Not Me.DensityDataSet.Equals(other.DensityDataSet) Then
                Return False
            End If

            If (Me.PWaveVelocityDataSet Is Nothing Xor other.PWaveVelocityDataSet Is Nothing) Then
                Return False
            ElseIf Me.PWaveVelocityDataSet IsNot Nothing AndAlso
                Not Me.PWaveVelocityDataSet.Equals(other.PWaveVelocityDataSet) Then
                Return False
            End If

            If (Me.SWaveVelocityDataSet Is Nothing Xor other.SWaveVelocityDataSet Is Nothing) Then
                Return False
            ElseIf Me.SWaveVelocityDataSet IsNot Nothing AndAlso
                Not Me.SWaveVelocityDataSet.Equals(other.SWaveVelocityDataSet) Then
                Return False
            End If


            Return True
        End If
        Return False
    End Function

#Region "Object Overrides"

    Public Overrides Function Equals(obj As Object) As Boolean
        If obj Is Nothing Then Return False
        ' Any non-Rock object, including Nothing, is unequal; a Rock is handed to the typed
        ' overload.
        If TypeOf obj Is Rock Then
            Return Me.Equals(CType(obj, Rock))
        End If
        Return False
    End Function

    Public Overrides Function GetHashCode() As Integer
        Return HashCodes.CreateHashCode()
    End Function
#End Region

#End Region

#Region "Clone"

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        ' ICloneable requires an Object result; this forwards to the strongly typed Clone.
        Return Clone()
    End Function


    Public Function Clone() As Rock
        ' Copies by writing this rock to a memory stream and constructing a new one from it, so
        ' the MineLocation and all three data sets become new objects. The copy keeps this rock's
        ' GUID, because Read replaces the fresh one from the constructor. It starts with no
        ' PropertyChanged subscribers and no revert snapshot.
        Dim s As MemoryStream = New MemoryStream
        Me.Write(s, iRing.Aegis.Base.Version.UU_RELEASE_10_0)
        ' Rewind so the new rock reads from the version number written first.
        s.Seek(0, SeekOrigin.Begin)
        Return New Rock(s, True)
    End Function

#End Region

#Region "IO"

    Public Sub New()
        ' Each rock built this way gets a new random GUID. All other fields keep their type
        ' defaults and the data sets are Nothing, so Density and both velocities read as NaN.
        _GUID = System.Guid.NewGuid().ToString()
    End Sub

    ''' <summary>
    ''' Reads the Rock from the stream as Read does. isClone is True for the copy made by Clone.
    ''' </summary>
    Public Sub New(ByVal inputStream As IO.Stream, Optional ByVal isClone As Boolean = False)
        ' Me.New() assigns a fresh GUID first; a stream of version 4 or later then overwrites it
        ' with the stored one.
        Me.New()
        Read(inputStream)
    End Sub

    Public Sub Read(inputStream As Stream) Implements IStreamable.Read
        Dim br As BinaryReader
        Dim streamVersion As Integer
        br = New BinaryReader(inputStream)
        ' The first Int32 is the version the stream was written with. It is passed with
        ' CurrentVersion to VersionHelpers.CheckVersion before any field is read, and each block
        ' below is read only when the stream is at least that version.
        streamVersion = br.ReadInt32()

        'Check that this version can be read by this function (Change this code for more advanced version control)
        VersionHelpers.CheckVersion(CurrentVersion, streamVersion, Me.GetType.Name)

        ' Fields absent from an older stream are not cleared. They keep whatever the object
        ' already held, which for a newly constructed rock is the type default.
        With br
            If streamVersion >= 1 Then
                ' A Boolean flag tells whether a MineLocation follows. When it does, MineLocation
                ' reads itself from the same stream, so its bytes sit between the flag and OreID.
                If br.ReadBoolean() Then _MineLocationID = New MineLocation(inputStream) Else _MineLocationID = Nothing

                _OreID = .ReadInt32()
                _Name = .ReadString()
                _RockType = .ReadString()
                _DataSource = .ReadString()
                _Comments = .ReadString()
                _RMStopeWidth = .ReadDouble()
                _RMStopeHeight = .ReadDouble()
                _RMSubLevelHeight = .ReadDouble()

                ' Version 1 stored density and the two velocities as single numbers. Each is
                ' wrapped in a one-element data set and assigned through its property, which
                ' attaches the change handler and raises notifications. A stream of version 8 or
                ' later replaces these sets below, and a stored NaN becomes a set holding NaN.
                DensityDataSet = New AnnotatedDataSet(New List(Of Double) From {.ReadDouble()})

                _PoissonsRatio = .ReadDouble()
                _YoungsModulus = .ReadDouble()
                _BulkModulus = .ReadDouble()
                _ShearModulus = .ReadDouble()
                _StaticTensileStrength = .ReadDouble()
                _StaticCompressiveStrength = .ReadDouble()

                PWaveVelocityDataSet = New AnnotatedDataSet(New List(Of Double) From {.ReadDouble()})
                SWaveVelocityDataSet = New AnnotatedDataSet(New List(Of Double) From {.ReadDouble()})

                _FractureIndex = .ReadDouble()
                _CrackVelocity = .ReadDouble()
                _DCS = .ReadDouble()
                _DTS = .ReadDouble()
                _ITS = .ReadDouble()
                _ICS = .ReadDouble()
                _InsituBlockSize = .ReadDouble()
                _RMR = .ReadDouble()
                _RQD = .ReadDouble()
                _JRC = .ReadDouble()
            End If

            ' Each later block appends fields in exactly the order Write emits them; reading in
            ' any other order would misalign every value after it.
            If streamVersion >= 2 Then
                _InsituBlockSizeVariance = .ReadDouble()
            End If

            If streamVersion >= 3 Then
                _MineLocation = .ReadString()
                _OreBody = .ReadString()
                _Level = .ReadString()
            End If

            If streamVersion >= 4 Then
                ' From version 4, the stored GUID replaces the one made by the constructor, so
                ' clones and reverted rocks keep their identity.
                _GUID = .ReadString()
            End If

            If streamVersion >= 6 Then
                _AttenuationYIntercept = .ReadDouble()
                _AttenuationSlope = .ReadDouble()
                _RockAlias = .ReadString()
            End If

            If streamVersion >= 7 Then
                _AttenuationIsPointBlastType = .ReadBoolean()
            End If

            ' Version 8 added full data sets. When a flag is True, the set read here replaces the
            ' one-element set built above. When it is False, the data set is cleared.
            If streamVersion >= 8 Then
                ' When the flag is True, the data set reads itself from the stream. The flag order
                ' density, P-wave, S-wave must match Write.
                If br.ReadBoolean() Then
                    DensityDataSet = New AnnotatedDataSet(inputStream)
                Else
                    DensityDataSet = Nothing
                End If

                If br.ReadBoolean() Then
                    PWaveVelocityDataSet = New AnnotatedDataSet(inputStream)
                Else
                    PWaveVelocityDataSet = Nothing
                End If

                Dim hasSWaveDataSet = br.ReadBoolean()
                If hasSWaveDataSet Then
                    SWaveVelocityDataSet = New AnnotatedDataSet(inputStream)
                Else
                    SWaveVelocityDataSet = Nothing
                End If
            End If

            If streamVersion >= 9 Then
                ' Version 9 added the compressibility, stiffness, break-rate and decay values. For
                ' streams before version 12, UpdateCalculations recomputes them at the end anyway.
                _CompressibilityFactor = .ReadDouble()
                _StiffnessFactor = .ReadDouble()
                _BreakRate = .ReadDouble()
                _DecayPoissonsRatio = .ReadDouble()
                _DecayFactorFractureIndex = .ReadDouble()
                _DecayFactorComponent = .ReadDouble()
            End If

            If streamVersion >= 10 Then
                'Reserved for future use
                Dim reserved As Boolean
                ' Version 10 reserved sixteen Boolean slots. They are read and discarded only to
                ' advance the stream, so the count must stay equal to the sixteen False values
                ' Write emits.
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
                reserved = .ReadBoolean()
            End If

            If streamVersion >= 11 Then
                ' Unlike the fields around it, MR is assigned through its property, so reading it
                ' raises PropertyChanged when the value differs.
                MR = .ReadDouble()
            End If

            If streamVersion >= 12 Then
                ' Version 12 repeats the derived moduli, strengths and factors after everything
                ' else. Write takes both copies from the same fields, so these reads overwrite the
                ' earlier ones with equal values. Reaching this block is what lets a version 12
                ' stream skip recalculation.
                _PoissonsRatio = .ReadDouble()
                _YoungsModulus = .ReadDouble()
                _BulkModulus = .ReadDouble()
                _ShearModulus = .ReadDouble()
                _FractureIndex = .ReadDouble()
                _CrackVelocity = .ReadDouble()
                _DCS = .ReadDouble()
                _DTS = .ReadDouble()
                _ITS = .ReadDouble()
                _ICS = .ReadDouble()
                _CompressibilityFactor = .ReadDouble()
                _StiffnessFactor = .ReadDouble()
                _BreakRate = .ReadDouble()
                _DecayPoissonsRatio = .ReadDouble()
                _DecayFactorFractureIndex = .ReadDouble()
                _DecayFactorComponent = .ReadDouble()
            End If
        End With

        ' Handle old versions.
        If streamVersion < 12 Then
            ' Streams before version 12 are recalculated from density, velocities, tensile
            ' strength, the rock-mass ratings and MR, overwriting the stored derived values. This
            ' goes through the property setters, so PropertyChanged fires for each value that
            ' changes.
            UpdateCalculations(Me)
        End If
    End Sub

    Public Sub Write(outputStream As Stream, saveAsReleaseVersion As Version) Implements IStreamable.Write
        Dim bw As BinaryWriter

        bw = New BinaryWriter(outputStream)
        ' Always writes CurrentVersion, whatever saveAsReleaseVersion says. That argument is only
        ' passed on to the nested MineLocation and data set writers.
        bw.Write(CurrentVersion)
        With bw
            .Write(_MineLocationID IsNot Nothing)
            If _MineLocationID IsNot Nothing Then _MineLocationID.Write(outputStream, saveAsReleaseVersion)
            .Write(_OreID)
            ' Nothing strings are written as empty strings, so after a round trip through Clone or
            ' Revert a Nothing text field reads back as an empty string.
            .Write(If(_Name, String.Empty))
            .Write(If(_RockType, String.Empty))
            .Write(If(_DataSource, String.Empty))
            .Write(If(_Comments, String.Empty))
            .Write(_RMStopeWidth)
            .Write(_RMStopeHeight)
            .Write(_RMSubLevelHeight)
            ' The version 1 slots hold Density, PWaveVelocity and SWaveVelocity as single values,
            ' NaN when no set exists, so every reader gets one number each. The full sets follow
            ' after the attenuation values.
            .Write(Density)
            .Write(_PoissonsRatio)
            .Write(_YoungsModulus)
            .Write(_BulkModulus)
            .Write(_ShearModulus)
            .Write(_StaticTensileStrength)
            .Write(_StaticCompressiveStrength)
            .Write(PWaveVelocity)
            .Write(SWaveVelocity)
            .Write(_FractureIndex)
            .Write(_CrackVelocity)
            .Write(_DCS)
            .Write(_DTS)
            .Write(_ITS)
            .Write(_ICS)
            .Write(_InsituBlockSize)
            .Write(_RMR)
            .Write(_RQD)
            .Write(_JRC)
            .Write(_InsituBlockSizeVariance)
            .Write(If(_MineLocation, String.Empty))
            .Write(If(_OreBody, String.Empty))
            .Write(If(_Level, String.Empty))
            .Write(If(_GUID, String.Empty))
            .Write(_AttenuationYIntercept)
            .Write(_AttenuationSlope)
            .Write(If(_RockAlias, String.Empty))
            .Write(_AttenuationIsPointBlastType)

            ' Each data set is preceded by a presence flag, so Read can restore Nothing instead of
            ' keeping the one-element placeholder.
            .Write(_DensityDataSet IsNot Nothing)
            If _DensityDataSet IsNot Nothing Then _DensityDataSet.Write(outputStream, saveAsReleaseVersion)

            .Write(_PWaveVelocityDataSet IsNot Nothing)
            If _PWaveVelocityDataSet IsNot Nothing Then _PWaveVelocityDataSet.Write(outputStream, saveAsReleaseVersion)

            .Write(_SWaveVelocityDataSet IsNot Nothing)
            If _SWaveVelocityDataSet IsNot Nothing Then _SWaveVelocityDataSet.Write(outputStream, saveAsReleaseVersion)

            ' Version 9 factors come next, then the sixteen reserved False flags that Read skips,
            ' then MR from version 11.
            .Write(_CompressibilityFactor)
            .Write(_StiffnessFactor)
            .Write(_BreakRate)
            .Write(_DecayPoissonsRatio)
            .Write(_DecayFactorFractureIndex)
            .Write(_DecayFactorComponent)

            'Reserved for future use
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)
            .Write(False)

            .Write(_MR)

            ' The version 12 block repeats derived values already written above; Read overwrites
            ' its first copy with this one.
            .Write(_PoissonsRatio)
            .Write(_YoungsModulus)
            .Write(_BulkModulus)
            .Write(_ShearModulus)
            .Write(_FractureIndex)
            .Write(_CrackVelocity)
            .Write(_DCS)
            .Write(_DTS)
            .Write(_ITS)
            .Write(_ICS)
            .Write(_CompressibilityFactor)
            .Write(_StiffnessFactor)
            .Write(_BreakRate)
            .Write(_DecayPoissonsRatio)
            .Write(_DecayFactorFractureIndex)
            .Write(_DecayFactorComponent)
        End With
    End Sub
#End Region

    ''' <summary>
    ''' Recomputes every derived property from density, the two velocities, static tensile strength,
    ''' JRC, RMR, RQD and MR, in an order where each step uses results stored by earlier steps.
    ''' Moving a line earlier would feed it a stale input. A Nothing rock is ignored. Each
    ''' assignment goes through a setter and raises PropertyChanged when the value changes.
    ''' </summary>
    Public Shared Sub UpdateCalculations(rock As Rock)
        If rock Is Nothing Then Exit Sub
        ' Density is multiplied by 1000, the same grams-per-cubic-centimetre to
        ' kilograms-per-cubic-metre factor that the next line applies through Density.Convert, so
        ' 2.7 becomes 2700. With no density set, NaN is passed on.
        rock.ShearModulus = RockCalculations.ShearModulusCalculationVelocity(rock.Density * 1000, rock.SWaveVelocity)
        rock.YoungsModulus = RockCalculations.YoungsModulusCalculation(ZaltaLor.Common.Math.Units.Density.Convert(rock.Density, ZaltaLor.Common.Math.Units.Density.unit.GramsPerCC, ZaltaLor.Common.Math.Units.Density.unit.KgPerCubicMeter), rock.PWaveVelocity, rock.SWaveVelocity)
        rock.BulkModulus = RockCalculations.BulkModulusCalculation(rock.Density * 1000, rock.PWaveVelocity, rock.SWaveVelocity)
        ' Poisson's ratio must be set before the decay factor, fracture index and strengths below,
        ' because all of them take it as input.
        rock.PoissonsRatio = RockCalculations.PoissonsRatioCalculation(rock.PWaveVelocity, rock.SWaveVelocity)
        rock.DecayPoissonsRatio = RockCalculations.PoissonratioDecayFactorCalculation(rock.PoissonsRatio)
        rock.StiffnessFactor = RockCalculations.StiffnessFactorCalculation(rock.YoungsModulus, rock.ShearModulus)
        rock.CompressibilityFactor = RockCalculations.CompressibilityFactorCalculation(rock.YoungsModulus, rock.BulkModulus)
        rock.FractureIndex = RockCalculations.FractureIndexCalculation(rock.YoungsModulus, rock.BulkModulus, rock.PoissonsRatio)
        rock.DecayFactorFractureIndex = RockCalculations.DecayFactorFractureIndex(rock.FractureIndex)
        ' The stored static compressive strength is replaced by a value computed from tensile
        ' strength, Poisson's ratio and stiffness. It must come before the dynamic and in-situ
        ' strengths that use it.
        rock.StaticCompressiveStrength = RockCalculations.StaticCompressiveStrengthCalculation(rock.StaticTensileStrength, rock.PoissonsRatio, rock.StiffnessFactor)
        rock.DynamicCompressiveStrength = RockCalculations.DynamicCompressiveStrengthCalculation(rock.StaticCompressiveStrength, rock.PoissonsRatio, rock.FractureIndex, rock.DecayPoissonsRatio)
        rock.DynamicTensileStrength = RockCalculations.DynamicTensileStrengthCalculation(rock.StaticTensileStrength, rock.PoissonsRatio, rock.FractureIndex, rock.DecayPoissonsRatio)
        rock.InsituCompressiveStrength = RockCalculations.InsituCompressiveStrengthCalculation(rock.StaticCompressiveStrength, rock.PoissonsRatio, rock.JRC, rock.RMR, rock.RQD, rock.CompressibilityFactor, rock.StiffnessFactor, rock.FractureIndex)
        rock.InsituTensileStrength = RockCalculations.InsituTensileStrengthCalculation(rock.StaticTensileStrength, rock.PoissonsRatio, rock.JRC, rock.RMR, rock.RQD, rock.CompressibilityFactor, rock.StiffnessFactor, rock.FractureIndex)
        rock.DecayFactorComponent = RockCalculations.DecayFactorComponent(rock.DecayFactorFractureIndex, rock.DecayPoissonsRatio)
        ' Crack velocity takes the dynamic strengths computed just above, so it must follow them.
        rock.CrackVelocity = RockCalculations.CrackVelocityCalculation(rock.SWaveVelocity, rock.FractureIndex, rock.PoissonsRatio, rock.DynamicTensileStrength, rock.DynamicCompressiveStrength)
        rock.DecayFactor = RockCalculations.DecayFactorCalculation(rock.FractureIndex, rock.PoissonsRatio)
        rock.BreakRate = RockCalculations.BreakRateCalculation(rock.FractureIndex, rock.PoissonsRatio, rock.MR)
    End Sub

    ''' <summary>
    ''' Updates the parameters of the given rock that depend on the wave velocities
    ''' </summary>
    Private Shared Sub UpdateVelocityCalculations(target As Rock)
        ' Starts a cascade: each Update helper stores its value and then calls the helpers for the
        ' properties that depend on it, so several values are recomputed more than once. Order
        ' matters. UpdateShearModulus refreshes StiffnessFactor with the old YoungsModulus, and
        ' UpdateYoungsModulus then refreshes it with the new one, so the last call in each chain
        ' decides.
        UpdateShearModulus(target)
        UpdateYoungsModulus(target)
        UpdateBulkModulus(target)
        UpdatePoissonsRatio(target)
        UpdateCrackVelocity(target)
    End Sub

    Private Shared Sub UpdateStaticCompressiveStrengthCalculation(target As Rock)
        ' Multiplies tensile strength by e raised to each factor, which equals Ts times e^(CF +
        ' SF). With Ts 10, CF 0.5 and SF 0.2, the result is about 10 × 2.014 = 20.14.
        target.StaticCompressiveStrength = target.StaticTensileStrength * System.Math.Pow(System.Math.E, target.CompressibilityFactor) * System.Math.Pow(System.Math.E, target.StiffnessFactor)
    End Sub

    Private Shared Sub UpdateShearModulus(target As Rock)
        ' Same density-times-1000 conversion as UpdateCalculations. Stiffness depends on the shear
        ' modulus, so it is refreshed right after.
        target.ShearModulus = RockCalculations.ShearModulusCalculationVelocity(target.Density * 1000, target.SWaveVelocity)
        UpdateStiffnessFactor(target)
    End Sub

    Private Shared Sub UpdatePoissonsRatio(target As Rock)
        ' Poisson's ratio feeds the decay factor, the dynamic strengths and the fracture index, so
        ' all are refreshed after it. UpdatePoissonsDecayFactor already refreshes the dynamic
        ' strengths once, and the next two calls repeat them.
        target.PoissonsRatio = RockCalculations.PoissonsRatioCalculation(target.PWaveVelocity, target.SWaveVelocity)
        UpdatePoissonsDecayFactor(target)
        UpdateDynamicCompressiveStrength(target)
        UpdateDynamicTensileStrength(target)
        UpdateFractureIndex(target)
    End Sub

    Private Shared Sub UpdateYoungsModulus(target As Rock)
        ' The density conversion here goes through Density.Convert instead of multiplying by 1000.
        ' Young's modulus then feeds compressibility, stiffness and fracture index.
        target.YoungsModulus = RockCalculations.YoungsModulusCalculation(ZaltaLor.Common.Math.Units.Density.Convert(target.Density, ZaltaLor.Common.Math.Units.Density.unit.GramsPerCC, ZaltaLor.Common.Math.Units.Density.unit.KgPerCubicMeter), target.PWaveVelocity, target.SWaveVelocity)
        UpdateCompressibilityFactor(target)
        UpdateStiffnessFactor(target)
        UpdateFractureIndex(target)
    End Sub

    Private Shared Sub UpdateBulkModulus(target As Rock)
        target.BulkModulus = RockCalculations.BulkModulusCalculation(target.Density * 1000, target.PWaveVelocity, target.SWaveVelocity)
        UpdateCompressibilityFactor(target)
        UpdateFractureIndex(target)
    End Sub

    Private Shared Sub UpdateFractureIndex(target As Rock)
        ' Fracture index drives decay factor and break rate, and the fracture-index decay factor,
        ' which in turn refreshes DecayFactorComponent.
        target.FractureIndex = RockCalculations.FractureIndexCalculation(target.YoungsModulus, target.BulkModulus, target.PoissonsRatio)
        UpdateAdditionalRockProperties(target)
        UpdateDecayFactorFractureIndex(target)
    End Sub

    Private Shared Sub UpdateInsituTensileStrength(target As Rock)
        target.InsituTensileStrength = RockCalculations.InsituTensileStrengthCalculation(target.StaticTensileStrength, target.PoissonsRatio, target.JRC, target.RMR, target.RQD, target.CompressibilityFactor, target.StiffnessFactor, target.FractureIndex)
    End Sub

    Private Shared Sub UpdateInsituCompressiveStrength(target As Rock)
        target.InsituCompressiveStrength = RockCalculations.InsituCompressiveStrengthCalculation(target.StaticCompressiveStrength, target.PoissonsRatio, target.JRC, target.RMR, target.RQD, target.CompressibilityFactor, target.StiffnessFactor, target.FractureIndex)
    End Sub

    Private Shared Sub UpdateCrackVelocity(target As Rock)
        ' Called both at the end of UpdateVelocityCalculations and after every dynamic compressive
        ' strength update, so it runs several times per cascade.
        target.CrackVelocity = RockCalculations.CrackVelocityCalculation(target.SWaveVelocity, target.FractureIndex, target.PoissonsRatio, target.StaticTensileStrength, target.StaticCompressiveStrength)
    End Sub

    Private Shared Sub UpdateDynamicTensileStrength(target As Rock)
        target.DynamicTensileStrength = RockCalculations.DynamicTensileStrengthCalculation(target.StaticTensileStrength, target.PoissonsRatio, target.FractureIndex, target.DecayPoissonsRatio)
        UpdateInsituTensileStrength(target)
    End Sub

    Private Shared Sub UpdateDynamicCompressiveStrength(target As Rock)
        ' Dynamic compressive strength feeds the in-situ compressive strength and crack velocity,
        ' so both are refreshed after it.
        target.DynamicCompressiveStrength = RockCalculations.DynamicCompressiveStrengthCalculation(target.StaticCompressiveStrength, target.PoissonsRatio, target.FractureIndex, target.DecayPoissonsRatio)
        UpdateInsituCompressiveStrength(target)
        UpdateCrackVelocity(target)
    End Sub

    Private Shared Sub UpdateCompressibilityFactor(target As Rock)
        target.CompressibilityFactor = RockCalculations.CompressibilityFactorCalculation(target.YoungsModulus, target.BulkModulus)
        ' A new compressibility factor changes the static compressive strength and both in-situ
        ' strengths, so those are refreshed next. UpdateStiffnessFactor does the same for the
        ' other factor.
        UpdateStaticCompressiveStrengthCalculation(target)

        UpdateInsituCompressiveStrength(target)
        UpdateInsituTensileStrength(target)
    End Sub

    Private Shared Sub UpdateStiffnessFactor(target As Rock)
        target.StiffnessFactor = RockCalculations.StiffnessFactorCalculation(target.YoungsModulus, target.ShearModulus)
        UpdateStaticCompressiveStrengthCalculation(target)

        UpdateInsituCompressiveStrength(target)
        UpdateInsituTensileStrength(target)
    End Sub

    Private Shared Sub UpdateAdditionalRockProperties(target As Rock)
        ' Decay factor and break rate depend only on fracture index, Poisson's ratio and MR, so
        ' they are refreshed whenever the fracture index changes.
        target.DecayFactor = RockCalculations.DecayFactorCalculation(target.FractureIndex, target.PoissonsRatio)
        target.BreakRate = RockCalculations.BreakRateCalculation(target.FractureIndex, target.PoissonsRatio, target.MR)
    End Sub

    Private Shared Sub UpdatePoissonsDecayFactor(target As Rock)
        ' The Poisson decay factor feeds both dynamic strengths and DecayFactorComponent, so all
        ' three follow it.
        target.DecayPoissonsRatio = RockCalculations.PoissonratioDecayFactorCalculation(target.PoissonsRatio)
        UpdateDynamicCompressiveStrength(target)
        UpdateDynamicTensileStrength(target)
        UpdateDecayFactorComponent(target)
    End Sub

    Private Shared Sub UpdateDecayFactorComponent(target As Rock)
        target.DecayFactorComponent = RockCalculations.DecayFactorComponent(target.DecayFactorFractureIndex, target.DecayPoissonsRatio)
    End Sub

    Private Shared Sub UpdateDecayFactorFractureIndex(target As Rock)
        ' DecayFactorComponent depends on both decay factors, so it is refreshed from here and
        ' from UpdatePoissonsDecayFactor.
        target.DecayFactorFractureIndex = RockCalculations.DecayFactorFractureIndex(target.FractureIndex)
        UpdateDecayFactorComponent(target)
    End Sub

    ''' <summary>
    ''' This simple function is used to check whether a Rock object holds no data or not
    ''' </summary>
    ''' <returns>Boolean indicating whether a rock holds data or not</returns>
    Public ReadOnly Property isEmptyRock() As Boolean
        Get
            ' Compares against a newly constructed rock using Equals. That rock's strings are
            ' Nothing, its numbers are zero and its data sets are Nothing. Fields Equals ignores,
            ' such as OreID or MineLocation, do not affect the answer.
            Return Equals(New Rock())
        End Get
    End Property

#Region "Annotated Dataset Notifications"

    ''' <summary>
    ''' Forwarded from the density set's own PropertyChanged; only the SpecificDensity name is
    ''' raised here.
    ''' </summary>
    Private Sub _DensityDataSet_PropertyChanged()
        OnPropertyChanged(PI_SPECIFICDENSITY)
    End Sub

    ''' <summary>
    ''' Forwarded from the P-wave set; raises the PWaveVelocity name so bindings re-read the
    ''' representative value.
    ''' </summary>
    Private Sub _PWaveVelocityDataSet_PropertyChanged()
        OnPropertyChanged(PI_PWAVEVELOCITY)
    End Sub


    ''' <summary>
    ''' Forwarded from the S-wave set; raises the data set's name, not the SWaveVelocity name.
    ''' </summary>
    Private Sub _SWaveVelocityDataSet_PropertyChanged()
        OnPropertyChanged(PI_SWAVEVELOCITYDATASET)
    End Sub


#End Region

End Class


End Namespace
