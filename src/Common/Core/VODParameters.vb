' Holds one named set of curve coefficients together with diameter, velocity and density values,
' and supports change notification, dirty tracking, cloning and binary streaming for it. The curve
' values (name, m, n and c terms, slope, intercept, velocity parameter) are copied and compared as
' one group. Diameters, velocities and density are the predefined values that can be cleared or
' derived. Clone writes the object to a memory stream and reads it back through the stream
' constructor, so Read and Write must keep the same field order. Reset, IsDirty and Revert all
' rely on that clone as a snapshot, and the shared preset properties build fresh instances that
' GetDefaults and GetFittingDefaults gather into lists.
Imports System.ComponentModel
Imports System.IO
Imports iRing.Utilities
Imports iRing.Utilities.Serialization.Binary
Imports ZaltaLor.Common.Core.Calculations
Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Extensions

Namespace Common.Core
    <LicenseProvider(GetType(Lic))>
    Partial Public Class VODParameters
        Implements INotifyPropertyChanged, IDirty, ICloneable, IEquatable(Of VODParameters), IStreamable

#Region "Variables"

        ''' <summary>
        ''' Backing fields are written directly by the Clear, Copy and Set methods and by most of
        ''' Read. That bypasses the equality checks and PropertyChanged notifications of the public
        ''' setters.
        ''' </summary>
        Private iName As String

        ''' <summary>
        ''' The PI_ constants hold property names as strings, and each one matches the name of one
        ''' public property of this class.
        ''' </summary>
        Public Const PI_NAME As String = "Name"
        Private iM_Term As Double

        Public Const PI_MTERM As String = "m_Term"
        Private iN_Term As Double

        Public Const PI_NTERM As String = "n_Term"
        Private iC_Term As Double

        Public Const PI_CTERM As String = "c_Term"
        Private iVi_Slope As Double

        Public Const PI_VISLOPE As String = "Vi_Slope"
        Private iVi_Intercept As Double

        Public Const PI_VIINTERCEPT As String = "Vi_Intercept"
        Private iVelocityParameter As Double

        Public Const PI_VELOCITY_PARAMETER As String = "VelocityParameter"
        Private iCriticalDiameter As Double

        Public Const PI_CRITICALDIAMETER As String = "CriticalDiameter"
        Private iIdealDiameter As Double

        Public Const PI_IDEALDIAMETER As String = "IdealDiameter"
        Private iCriticalVelocity As Double

        Public Const PI_CRITICALVELOCITY As String = "CriticalVelocity"
        Private iIdealVelocity As Double

        Public Const PI_IDEALVELOCITY As String = "IdealVelocity"
        ''' <summary>
        ''' Nothing marks an undefined density. The Density getter turns it into NaN, and
        ''' DensityDefined also treats a stored NaN as undefined.
        ''' </summary>
        Private iDensity? As Double

        Public Const PI_DENSITY As String = "Density"

        ''' <summary>
        ''' Write always emits this number first. Read loads the fields added in versions 2 and 3
        ''' only when the stream's version reaches them.
        ''' </summary>
        Private Const CURRENT_VERSION As Integer = 3

#End Region

#Region "Construction"

        ''' <summary>
        ''' Runs once before the type is first used. If LicenseManager.Validate throws, the type
        ''' fails to initialize and every later use of it fails too.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(VODParameters))
        End Sub

        Public Event PropertyChanged(sender As Object, e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

#End Region

#Region "Methods"

        ''' <summary>
        ''' The Clear methods write fields directly, so no PropertyChanged is raised. Read calls
        ''' them to drop values that the stream flags as absent.
        ''' </summary>
        Public Sub ClearVelocityParameter()
            iVelocityParameter = 0
        End Sub

        Public Sub ClearCriticalDiameter()
            iCriticalDiameter = 0
        End Sub

        Public Sub ClearIdealDiameter()
            iIdealDiameter = 0
        End Sub

        ''' <summary>
        ''' After this, Density reads back as NaN and DensityDefined returns False.
        ''' </summary>
        Public Sub ClearDensity()
            iDensity = Nothing
        End Sub

        ''' <summary>
        ''' Resets density, both diameters and both velocities but leaves the curve values
        ''' untouched, so IsMissingValues returns True afterwards. GetFittingDefaults calls this on
        ''' every preset it returns.
        ''' </summary>
        Public Sub ClearPredefinedValues()
            ClearDensity()
            ClearIdealDiameter()
            ClearCriticalDiameter()
            iIdealVelocity = 0
            iCriticalVelocity = 0
        End Sub

        ''' <summary>
        ''' Copies only the curve group, so the diameters, velocities and density of this instance
        ''' stay as they were. No change notification is raised, and other must not be Nothing.
        ''' </summary>
        Public Sub CopyCurveValues(other As VODParameters)
            iName = other.Name
            iM_Term = other.m_Term
            iN_Term = other.n_Term
            iC_Term = other.c_Term
            iVi_Intercept = other.Vi_Intercept
            iVi_Slope = other.Vi_Slope
            iVelocityParameter = other.VelocityParameter
        End Sub

        ''' <summary>
        ''' Checks exactly the group that CopyCurveValues copies, using plain comparisons with no
        ''' tolerance. Equals differs: it also checks the predefined values, allows a tolerance of
        ''' 0.00001 and ignores the case of the name.
        ''' </summary>
        Public Function CurveValuesEqual(other As VODParameters) As Boolean
            If iName <> other.Name Then Return False
            If iM_Term <> other.m_Term Then Return False
            If iN_Term <> other.n_Term Then Return False
            If iC_Term <> other.c_Term Then Return False
            If iVi_Intercept <> other.Vi_Intercept Then Return False
            If iVi_Slope <> other.Vi_Slope Then Return False
            If iVelocityParameter <> other.VelocityParameter Then Return False
            Return True
        End Function

        ''' <summary>
        ''' The parameter order differs from the field order: vis is the slope and vii is the
        ''' intercept.
        ''' </summary>
        Public Sub SetCurveValues(name As String,
                                  m As Double,
                                  n As Double,
                                  c As Double,
                                  vis As Double,
                                  vii As Double,
                                  vp As Double)
            iName = name
            iM_Term = m
            iN_Term = n
            iC_Term = c
            iVi_Intercept = vii
            iVi_Slope = vis
            iVelocityParameter = vp
        End Sub

        ''' <summary>
        ''' Critical velocity takes VelocityParameter as it is. Ideal velocity comes from
        ''' ExplosiveCalculations.CalculateIdealVOD with slope, intercept and density, so an
        ''' undefined density is passed as NaN. For ANFO_LD, critical velocity becomes 2133.6.
        ''' </summary>
        Public Sub AutoCalculateVelocities()
            iCriticalVelocity = AutoCalculatedCriticalVelocity()
            iIdealVelocity = AutoCalculatedIdealVelocity()
        End Sub

        ''' <summary>
        ''' Returns True when any of the four values is zero, negative or NaN, checking critical
        ''' velocity, critical diameter, ideal velocity and then ideal diameter. A fresh instance
        ''' and every entry from GetFittingDefaults return True because those values are 0.
        ''' </summary>
        Public Function IsMissingValues() As Boolean
            If CriticalVelocity <= 0 OrElse Double.IsNaN(CriticalVelocity) Then
                Return True
            ElseIf CriticalDiameter <= 0 OrElse Double.IsNaN(CriticalDiameter) Then
                Return True
            ElseIf IdealVelocity <= 0 OrElse Double.IsNaN(IdealVelocity) Then
                Return True
            ElseIf IdealDiameter <= 0 OrElse Double.IsNaN(IdealDiameter) Then
                Return True
            Else
                Return False
            End If
        End Function

        Private Function AutoCalculatedCriticalVelocity() As Double
            Return VelocityParameter
        End Function

        Private Function AutoCalculatedIdealVelocity() As Double
            Return ExplosiveCalculations.CalculateIdealVOD(Vi_Slope, Vi_Intercept, Density)
        End Function

#End Region

#Region "Properties"

        Public Property Name As String
            Get
                Return iName
            End Get
            Set(value As String)
                If iName = value Then Exit Property

                iName = value
            End Set
        End Property

        ''' <summary>
        ''' Each numeric setter returns early on an exactly equal value, so PropertyChanged fires
        ''' only on a real change. The same pattern repeats in the properties below.
        ''' </summary>
        Public Property m_Term As Double
            Get
                Return iM_Term
            End Get
            Set(value As Double)
                If iM_Term = value Then Exit Property

                iM_Term = value
                OnPropertyChanged(NameOf(m_Term))
            End Set
        End Property

        Public Property n_Term As Double
            Get
                Return iN_Term
            End Get
            Set(value As Double)
                If iN_Term = value Then Exit Property

                iN_Term = value
                OnPropertyChanged(NameOf(n_Term))
            End Set
        End Property

        Public Property c_Term As Double
            Get
                Return iC_Term
            End Get
            Set(value As Double)
                If iC_Term = value Then Exit Property

                iC_Term = value
                OnPropertyChanged(NameOf(c_Term))
            End Set
        End Property

        Public Property Vi_Slope As Double
            Get
                Return iVi_Slope
            End Get
            Set(value As Double)
                If iVi_Slope = value Then Exit Property

                iVi_Slope = value
                OnPropertyChanged(NameOf(Vi_Slope))
            End Set
        End Property

        Public Property Vi_Intercept As Double
            Get
                Return iVi_Intercept
            End Get
            Set(value As Double)
                If iVi_Intercept = value Then Exit Property

                iVi_Intercept = value
                OnPropertyChanged(NameOf(Vi_Intercept))
            End Set
        End Property

        Public Property VelocityParameter As Double
            Get
                Return iVelocityParameter
            End Get
            Set(value As Double)
                If iVelocityParameter = value Then Exit Property

                iVelocityParameter = value
                OnPropertyChanged(NameOf(VelocityParameter))
            End Set
        End Property

        Public Property CriticalDiameter As Double
            Get
                Return iCriticalDiameter
            End Get
            Set(value As Double)
                If iCriticalDiameter = value Then Exit Property

                iCriticalDiameter = value
                OnPropertyChanged(NameOf(CriticalDiameter))
            End Set
        End Property

        Public Property IdealDiameter As Double
            Get
                Return iIdealDiameter
            End Get
            Set(value As Double)
                If iIdealDiameter = value Then Exit Property

                iIdealDiameter = value
                OnPropertyChanged(NameOf(IdealDiameter))
            End Set
        End Property

        Public Property CriticalVelocity As Double
            Get
                Return iCriticalVelocity
            End Get
            Set(value As Double)
                If iCriticalVelocity = value Then Exit Property

                iCriticalVelocity = value
                OnPropertyChanged(NameOf(CriticalVelocity))
            End Set
        End Property

        Public Property IdealVelocity As Double
            Get
                Return iIdealVelocity
            End Get
            Set(value As Double)
                If iIdealVelocity = value Then Exit Property

                iIdealVelocity = value
                OnPropertyChanged(NameOf(IdealVelocity))
            End Set
        End Property

        ''' <summary>
        ''' Write stores this flag next to the density value so that Read can restore the undefined
        ''' state instead of keeping the NaN it reads.
        ''' </summary>
        Public ReadOnly Property DensityDefined As Boolean
            Get
                Return iDensity.HasValue AndAlso Not Double.IsNaN(iDensity.Value)
            End Get
        End Property

        ''' <summary>
        ''' Setting NaN stores NaN rather than Nothing, and DensityDefined still reports that as
        ''' undefined. While iDensity is Nothing, the equality test yields Nothing, which If treats
        ''' as False, so the first assignment always goes through and notifies.
        ''' </summary>
        Public Property Density As Double
            Get
                Return If(iDensity.HasValue, iDensity.Value, Double.NaN)
            End Get
            Set(value As Double)
                If iDensity = value Then Exit Property

                iDensity = value
                OnPropertyChanged(NameOf(Density))
            End Set
        End Property

        Protected Sub OnPropertyChanged(propertyName As String)
            RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
        End Sub

#End Region

#Region "Interfaces"

#Region "IDirty"

        ''' <summary>
        ''' Holds the snapshot taken by Reset and stays Nothing until Reset is first called.
        ''' </summary>
        Private curve As VODParameters

        ''' <summary>
        ''' Compares against the snapshot with the tolerant Equals. Before Reset has run, the
        ''' snapshot is Nothing, so Equals returns False and this returns True.
        ''' </summary>
        Public Function IsDirty() As Boolean Implements IDirty.IsDirty
            Return Not Equals(curve)
        End Function

        ''' <summary>
        ''' The snapshot is made by Clone, which goes through Write, so Name must not be Nothing
        ''' when this is called.
        ''' </summary>
        Public Sub Reset() Implements IDirty.Reset
            curve = Me.Clone()
        End Sub

        ''' <summary>
        ''' Copies the snapshot's properties back onto this instance through
        ''' Reflection.CopyProperties, so it depends on Reset having stored a snapshot first.
        ''' </summary>
        Public Sub Revert() Implements IDirty.Revert
            Reflection.CopyProperties(curve, Me)
        End Sub

#End Region

#Region "ICloneable"

        Public Function CloneImplementation() As Object Implements ICloneable.Clone
            Return Clone()
        End Function

        ''' <summary>
        ''' Write puts every field into the stream, the seek rewinds it, and the stream constructor
        ''' reads the fields back into a new instance. The writer is never disposed, so the stream
        ''' stays open for the seek. BinaryWriter rejects a Nothing string, so cloning an unnamed
        ''' instance throws.
        ''' </summary>
        Public Function Clone() As VODParameters
            Dim mStream = New MemoryStream()
            Write(mStream, iRing.Aegis.Base.Version.Current)
            mStream.Seek(0, SeekOrigin.Begin)
            Return New VODParameters(mStream)
        End Function

#End Region

#Region "IEquatable"

        ''' <summary>
        ''' Name is compared ignoring case under the current culture, and each number must lie
        ''' within 0.00001 by EffectivelyEquals. The checks stop at the first mismatch.
        ''' </summary>
        Public Overloads Function Equals(other As VODParameters) As Boolean Implements IEquatable(Of VODParameters).Equals
            If other Is Nothing Then Return False
            If Me Is other Then Return True
            If String.Compare(Name, other.Name, StringComparison.CurrentCultureIgnoreCase) <> 0 Then Return False
            If Not m_Term.EffectivelyEquals(other.m_Term, 0.00001) Then Return False
            If Not n_Term.EffectivelyEquals(other.n_Term, 0.00001) Then Return False
            If Not c_Term.EffectivelyEquals(other.c_Term, 0.00001) Then Return False
            If Not Vi_Slope.EffectivelyEquals(other.Vi_Slope, 0.00001) Then Return False
            If Not Vi_Intercept.EffectivelyEquals(other.Vi_Intercept, 0.00001) Then Return False
            If Not VelocityParameter.EffectivelyEquals(other.VelocityParameter, 0.00001) Then Return False
            If Not CriticalDiameter.EffectivelyEquals(other.CriticalDiameter, 0.00001) Then Return False
            If Not IdealDiameter.EffectivelyEquals(other.IdealDiameter, 0.00001) Then Return False
            If Not CriticalVelocity.EffectivelyEquals(other.CriticalVelocity, 0.00001) Then Return False
            If Not IdealVelocity.EffectivelyEquals(other.IdealVelocity, 0.00001) Then Return False
            If Not Density.EffectivelyEquals(other.Density, 0.00001) Then Return False
            Return True
        End Function

        ''' <summary>
        ''' Nothing and any object that is not a VODParameters count as unequal. Everything else
        ''' goes to the typed overload.
        ''' </summary>
        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            If Not TypeOf obj Is VODParameters Then Return False
            Return Equals(DirectCast(obj, VODParameters))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Return HashCodes.CreateHashCode()
        End Function

#End Region

#Region "IStreamable"

        ''' <summary>
        ''' Leaves every number at 0 and density undefined. The presets fill the values in through
        ''' property initializers.
        ''' </summary>
        Public Sub New()
        End Sub

        ''' <summary>
        ''' Reads the VODParameters from the stream as Read does.
        ''' </summary>
        Public Sub New(ByVal inputStream As IO.Stream)
            Me.New()
            Read(inputStream)
        End Sub

        ''' <summary>
        ''' Fields are read in the exact order Write emits them. A version 1 stream holds a string
        ''' and six doubles. Version 2 adds three doubles and four presence flags, and version 3
        ''' adds the two velocities. Fields that an older stream lacks keep whatever this instance
        ''' already held.
        ''' </summary>
        Public Sub Read(inputStream As Stream) Implements IStreamable.Read

            Dim reader = New BinaryReader(inputStream)
            Dim version = reader.ReadInt32()
            VersionHelpers.CheckVersion(CURRENT_VERSION, version, Me.GetType().Name)

            With reader
                iName = .ReadString()
                iM_Term = .ReadDouble()
                iN_Term = .ReadDouble()
                iC_Term = .ReadDouble()
                iVi_Slope = .ReadDouble()
                iVi_Intercept = .ReadDouble()
                iVelocityParameter = .ReadDouble()
                ' The four flags follow the three doubles. A False flag clears the value just
                ' read, so a density written as NaN with its flag False ends up as Nothing.
                If version >= 2 Then
                    iCriticalDiameter = .ReadDouble()
                    iIdealDiameter = .ReadDouble()
                    iDensity = .ReadDouble()
                    If Not .ReadBoolean() Then ClearVelocityParameter()
                    If Not .ReadBoolean() Then ClearCriticalDiameter()
                    If Not .ReadBoolean() Then ClearIdealDiameter()
                    If Not .ReadBoolean() Then ClearDensity()
                End If
                ' These go through the public setters, so unlike the fields above they raise
                ' PropertyChanged when the value changes.
                If version >= 3 Then
                    CriticalVelocity = .ReadDouble()
                    IdealVelocity = .ReadDouble()
                End If
            End With

        End Sub

        ''' <summary>
        ''' Always writes the version 3 layout: the version number, the name, eleven doubles and
        ''' four flags, with the two velocities last.
        ''' </summary>
        Public Sub Write(outputStream As Stream, saveAsReleaseVersion As iRing.Aegis.Base.Version) Implements IStreamable.Write

            Dim writer = New BinaryWriter(outputStream)
            writer.Write(CURRENT_VERSION)

            With writer
                .Write(Name)
                .Write(m_Term)
                .Write(n_Term)
                .Write(c_Term)
                .Write(Vi_Slope)
                .Write(Vi_Intercept)
                .Write(VelocityParameter)

                .Write(CriticalDiameter)
                .Write(IdealDiameter)
                .Write(Density)
                ' The flags for velocity parameter and both diameters are always True, so Read
                ' keeps those values as written. Only the density flag follows DensityDefined.
                .Write(True)
                .Write(True)
                .Write(True)
                .Write(DensityDefined)

                .Write(CriticalVelocity)
                .Write(IdealVelocity)
            End With

        End Sub

#End Region

#End Region

#Region "Statics"

        ''' <summary>
        ''' Returns the twelve standard presets. Each property get builds a new instance, so
        ''' changing a list entry never affects a later call.
        ''' </summary>
        Private Shared Function GetDefaultValuesList() As List(Of VODParameters)
            Dim retval = New List(Of VODParameters)
            retval.AddRange({ANFO_LD,
                             ANFO_PP,
                             ANFO_PL,
                             ANFO_HDP,
                             EmulsionPackaged,
                             EmulsionBulk,
                             EmulsionSD,
                             Emulsion6040,
                             WatergelSD,
                             WatergelPackaged,
                             WatergelBulk,
                             Watergel80_20})
            Return retval
        End Function

        ''' <summary>
        ''' Each preset's velocities are derived from its own curve values and density.
        ''' </summary>
        Public Shared Function GetDefaults() As List(Of VODParameters)
            Dim retval = GetDefaultValuesList()
            For Each p In retval
                p.AutoCalculateVelocities()
            Next

            Return retval
        End Function

        ''' <summary>
        ''' Returns thirteen entries with ANFO_SPECIAL first. ClearPredefinedValues leaves only the
        ''' curve values, so IsMissingValues returns True for every entry.
        ''' </summary>
        Public Shared Function GetFittingDefaults() As List(Of VODParameters)
            Dim retval = GetDefaultValuesList()
            retval.Insert(0, ANFO_SPECIAL)
            For Each p In retval
                p.ClearPredefinedValues()
            Next
            Return retval
        End Function

        ''' <summary>
        ''' The only preset with a nonzero c_Term (0.015), and it sets no diameter or density. It is
        ''' added only by GetFittingDefaults.
        ''' </summary>
        Public Shared ReadOnly Property ANFO_SPECIAL As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_SPECIAL,
                    .Vi_Slope = 3871, .Vi_Intercept = 4877,
                    .m_Term = 2, .n_Term = 3.8, .c_Term = 0.015,
                    .VelocityParameter = 3352.8
                }
            End Get
        End Property

        ''' <summary>
        ''' The remaining presets leave c_Term at 0. Their velocities stay 0 until
        ''' AutoCalculateVelocities runs, as GetDefaults does.
        ''' </summary>
        Public Shared ReadOnly Property ANFO_LD As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_ANFO_Low_Density,
                    .Vi_Slope = 3871, .Vi_Intercept = 4877,
                    .m_Term = 3, .n_Term = 3.86,
                    .VelocityParameter = 2133.6, .CriticalDiameter = 38.1, .IdealDiameter = 304.8,
                    .Density = 0.6
                }
            End Get
        End Property

        Public Shared ReadOnly Property ANFO_PP As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_ANFO_Porous_Prills,
                    .Vi_Slope = 3871, .Vi_Intercept = 4877,
                    .m_Term = 3, .n_Term = 3.78,
                    .VelocityParameter = 2133.6, .CriticalDiameter = 50.8, .IdealDiameter = 304.8,
                    .Density = 0.85
                }
            End Get
        End Property

        Public Shared ReadOnly Property ANFO_HDP As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_ANFO_High_Density_Prills,
                    .Vi_Slope = 3871, .Vi_Intercept = 4877,
                    .m_Term = 3, .n_Term = 3.94,
                    .VelocityParameter = 2819.4, .CriticalDiameter = 76.2, .IdealDiameter = 304.8,
                    .Density = 1.06
                }
            End Get
        End Property

        Public Shared ReadOnly Property ANFO_PL As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_ANFO_Pneumatic_Loaded,
                    .Vi_Slope = 3871, .Vi_Intercept = 4877,
                    .m_Term = 3, .n_Term = 3.91,
                    .VelocityParameter = 2621.3, .CriticalDiameter = 25.4, .IdealDiameter = 152.4,
                    .Density = 0.95
                }
            End Get
        End Property

        Public Shared ReadOnly Property EmulsionPackaged As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_Emulsion_Packaged,
                    .Vi_Slope = 3261, .Vi_Intercept = 4877,
                    .m_Term = 3, .n_Term = 3.66,
                    .VelocityParameter = 2133.6, .CriticalDiameter = 25.4, .IdealDiameter = 152.4,
                    .Density = 1.18
                }
            End Get
        End Property

        Public Shared ReadOnly Property EmulsionBulk As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_Emulsion_Bulk,
                    .Vi_Slope = 2347, .Vi_Intercept = 4877,
                    .m_Term = 3, .n_Term = 3.66,
                    .VelocityParameter = 2133.6, .CriticalDiameter = 38.1, .IdealDiameter = 152.4,
                    .Density = 1.25
                }
            End Get
        End Property

        Public Shared ReadOnly Property EmulsionSD As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_Emulsion_Small_Diameter,
                    .Vi_Slope = 3261, .Vi_Intercept = 4877,
                    .m_Term = 1.2, .n_Term = 3.705,
                    .VelocityParameter = 3657.6, .CriticalDiameter = 25.4, .IdealDiameter = 76.2,
                    .Density = 1.18
                }
            End Get
        End Property

        Public Shared ReadOnly Property Emulsion6040 As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_Emulsion_Blend,
                    .Vi_Slope = 1301, .Vi_Intercept = 5791,
                    .m_Term = 1, .n_Term = 3.605,
                    .VelocityParameter = 3657.6, .CriticalDiameter = 101.6, .IdealDiameter = 304.8,
                    .Density = 1.25
                }
            End Get
        End Property

        Public Shared ReadOnly Property WatergelSD As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_Watergel_Small_Diameter,
                    .Vi_Slope = 2652, .Vi_Intercept = 4572,
                    .m_Term = 1, .n_Term = 3.079,
                    .VelocityParameter = 1828.8, .CriticalDiameter = 19.05, .IdealDiameter = 76.2,
                    .Density = 1.15
                }
            End Get
        End Property

        Public Shared ReadOnly Property WatergelPackaged As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_Watergel_Packaged,
                    .Vi_Slope = 2652, .Vi_Intercept = 4572,
                    .m_Term = 0.5, .n_Term = 2.893,
                    .VelocityParameter = 2133.6, .CriticalDiameter = 63.5, .IdealDiameter = 254,
                    .Density = 1.28
                }
            End Get
        End Property

        Public Shared ReadOnly Property WatergelBulk As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_Watergel_Bulk,
                    .Vi_Slope = 2057, .Vi_Intercept = 4877,
                    .m_Term = 0.3, .n_Term = 2.874,
                    .VelocityParameter = 2743.2, .CriticalDiameter = 76.2, .IdealDiameter = 304.8,
                    .Density = 1.38
                }
            End Get
        End Property

        Public Shared ReadOnly Property Watergel80_20 As VODParameters
            Get
                Return New VODParameters() With {
                    .Name = Language.Strings.str_Watergel_Blend,
                    .Vi_Slope = 844, .Vi_Intercept = 4343,
                    .m_Term = 0.3, .n_Term = 2.862,
                    .VelocityParameter = 2438.4, .CriticalDiameter = 76.2, .IdealDiameter = 304.8,
                    .Density = 1.3
                }
            End Get
        End Property

#End Region

#Region "Overrides"

        Public Overrides Function ToString() As String
            Return $"VOD Curve: {Name}"
        End Function

#End Region

    End Class
End Namespace
