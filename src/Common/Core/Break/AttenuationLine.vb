' Models an attenuation line given by K and B values, with three inputs (borehole wall intercept,
' SD at the borehole wall, free face) each held in a SwappableValue that carries a custom value, a
' calculated value and a flag choosing between them. Every input setter skips unchanged values and
' then calls notifyChange, which recomputes KValue through AttenuationCalculations.getK and then
' FreeFaceStress through getStressAt; the KValue setter itself cascades into the stress update.
' Read and Write stream only the inputs and BValue, so K and free face stress are rebuilt by that
' cascade on load, and Clone relies on this round trip. Reflect derives a second line with the
' opposite sign of B that meets this line's stress at the free face.
#Region "Imports"

Imports System.IO
Imports System.Runtime.CompilerServices

Imports iRing.Aegis.Base
Imports iRing.Utilities.Serialization.Binary

Imports ZaltaLor.Common.Core.Interfaces
Imports ZaltaLor.Common.DataStructures
Imports ZaltaLor.Common.Math.Units
Imports ZaltaLor.Common.Core.Calculations
Imports System.ComponentModel

#End Region

Namespace Common.Core.Break
<LicenseProvider(GetType(j.gg))>
Partial Public Class AttenuationLine
    Implements INotifyPropertyChanged
    Implements IEquatable(Of AttenuationLine)
    Implements IStreamable
    Implements ICloneable

    ''' <summary>
    ''' Written as the first Int32 by Write and handed with the stored number to
    ''' VersionHelpers.CheckVersion by Read; the fields below it are read only when the stored
    ''' version is 1 or more.
    ''' </summary>
    Private Const CurrentStreamVersion As Integer = 1

    ''' <summary>
    ''' All three SwappableValue fields are created here, before any setter runs. K and B start at
    ''' 0, so evaluateK and evaluateFaceStress yield 0 until every input is positive.
    ''' </summary>
    Public Sub New()
        BWI = New SwappableValue(0)
        m_sd = New SwappableValue(0)
        m_freeFace = New SwappableValue(0)
    End Sub

    ''' <summary>
    ''' Me.New must run first so the SwappableValue fields exist before Read's setters reach them.
    ''' </summary>
    Public Sub New(inputStream As Stream)
        Me.New()
        Read(inputStream)
    End Sub

    ''' <summary>
    ''' Runs once per type, before first use. LicenseManager.Validate throws when no valid license
    ''' is granted, and that failure surfaces as a type initialization error.
    ''' </summary>
    Shared Sub New()
        LicenseManager.Validate(GetType(AttenuationLine))
    End Sub

#Region "Properties"

    Public Const PI_BOREHOLE_WALL_INTERCEPT As String = "BoreholeWallIntercept"
    Public Property BoreholeWallIntercept As Double
        Get
            Return BWI.Value
        End Get
        Set(value As Double)
            ' Exact Double comparison. Returning early on an equal value avoids a needless
            ' recompute and redundant PropertyChanged events.
            Dim eq As Boolean = (BWI.Value = value)
            If eq Then Exit Property
            BWI.Value = value
            ' notifyChange runs before this property's own event, so by then the recomputed KValue
            ' and FreeFaceStress have already raised their events.
            notifyChange(PI_BOREHOLE_WALL_INTERCEPT)
            OnPropertyChanged(PI_BOREHOLE_WALL_INTERCEPT)
        End Set
    End Property
    Private BWI As SwappableValue

    Public Const PI_BOREHOLE_WALL_INTERCEPT_CUSTOM As String = "BoreholeWallInterceptCustom"
    Public Property BoreholeWallInterceptCustom As Double
        Get
            Return BWI.DefaultValue
        End Get
        Set(ByVal value As Double)
            ' Falls back to True, skipping the update, when BWI is Nothing. The constructor always
            ' creates BWI.
            Dim eq As Boolean = If(BWI IsNot Nothing, (BWI.DefaultValue = value), True)
            If eq Then Exit Property
            BWI.DefaultValue = value
            ' Uses the combined key rather than the custom key, so K is recomputed whichever part
            ' of the intercept changes.
            notifyChange(PI_BOREHOLE_WALL_INTERCEPT)
            OnPropertyChanged(PI_BOREHOLE_WALL_INTERCEPT)
            OnPropertyChanged(PI_BOREHOLE_WALL_INTERCEPT_CUSTOM)
        End Set
    End Property

    Public Const PI_BOREHOLE_WALL_INTERCEPT_CALCULATED As String = "BoreholeWallInterceptCalculated"
    Public Property BoreholeWallInterceptCalculated As Double
        Get
            Return BWI.AlternateValue
        End Get
        Set(value As Double)
            ' Inverted test compared with the sibling setters, with the same effect: nothing
            ' happens when the value is unchanged.
            Dim neq As Boolean = (BWI.AlternateValue <> value)
            If neq Then
                BWI.AlternateValue = value
                notifyChange(PI_BOREHOLE_WALL_INTERCEPT)
                OnPropertyChanged(PI_BOREHOLE_WALL_INTERCEPT)
                OnPropertyChanged(PI_BOREHOLE_WALL_INTERCEPT_CALCULATED)
            End If
        End Set
    End Property

    Public Const PI_USE_CALCULATED_BOREHOLE_WALL_INTERCEPT = "UseCalculatedBoreholeWallIntercept"
    Public Property UseCalculatedBoreholeWallIntercept As Boolean
        Get
            Return BWI.UseAlternateValue
        End Get
        Set(value As Boolean)
            Dim eq As Boolean = If(BWI IsNot Nothing, (BWI.UseAlternateValue = value), True)
            If eq Then Exit Property
            BWI.UseAlternateValue = value
            notifyChange(PI_BOREHOLE_WALL_INTERCEPT)
            OnPropertyChanged(PI_BOREHOLE_WALL_INTERCEPT)
            OnPropertyChanged(PI_USE_CALCULATED_BOREHOLE_WALL_INTERCEPT)
        End Set
    End Property

    Public Const PI_SD_BOREHOLE_WALL As String = "SDBoreholeWall"
    Public Property SDBoreholeWall As Double
        Get
            Return m_sd.Value
        End Get
        Set(value As Double)
            Dim eq As Boolean = (m_sd.Value = value)
            If eq Then Exit Property
            m_sd.Value = value
            notifyChange(PI_SD_BOREHOLE_WALL)
            OnPropertyChanged(PI_SD_BOREHOLE_WALL)
        End Set
    End Property
    Private m_sd As SwappableValue

    Public Const PI_SD_BOREHOLE_WALL_CUSTOM As String = "SDBoreholeWallCustom"
    Public Property SDBoreholeWallCustom As Double
        Get
            Return m_sd.DefaultValue
        End Get
        Set(ByVal value As Double)
            Dim eq As Boolean = If(m_sd IsNot Nothing, (m_sd.DefaultValue = value), True)
            If eq Then Exit Property
            m_sd.DefaultValue = value
            notifyChange(PI_SD_BOREHOLE_WALL)
            OnPropertyChanged(PI_SD_BOREHOLE_WALL)
            OnPropertyChanged(PI_SD_BOREHOLE_WALL_CUSTOM)
        End Set
    End Property

    Public Const PI_SD_BOREHOLE_WALL_CALCULATED As String = "SDBoreholeWallCalculated"
    Public Property SDBoreholeWallCalculated As Double
        Get
            Return m_sd.AlternateValue
        End Get
        Set(value As Double)
            Dim neq As Boolean = (m_sd.AlternateValue <> value)
            If neq Then
                m_sd.AlternateValue = value
                notifyChange(PI_SD_BOREHOLE_WALL)
                OnPropertyChanged(PI_SD_BOREHOLE_WALL)
                OnPropertyChanged(PI_SD_BOREHOLE_WALL_CALCULATED)
            End If
        End Set
    End Property

    Public Const PI_USE_CALCULATED_SD_BOREHOLE_WALL = "UseCalculatedSDBoreholeWall"
    Public Property UseCalculatedSDBoreholeWall As Boolean
        Get
            Return m_sd.UseAlternateValue
        End Get
        Set(value As Boolean)
            Dim eq As Boolean = If(m_sd IsNot Nothing, (m_sd.UseAlternateValue = value), True)
            If eq Then Exit Property
            m_sd.UseAlternateValue = value
            notifyChange(PI_SD_BOREHOLE_WALL)
            OnPropertyChanged(PI_SD_BOREHOLE_WALL)
            OnPropertyChanged(PI_USE_CALCULATED_SD_BOREHOLE_WALL)
        End Set
    End Property

    Public Const PI_K_VALUE As String = "KValue"
    Public Property KValue As Double
        Get
            Return m_k
        End Get
        Set(value As Double)
            ' A value set here directly is overwritten by evaluateK the next time the intercept,
            ' SD or B changes. Any change here also triggers a fresh free face stress.
            Dim eq As Boolean = (value = m_k)
            If eq Then Exit Property
            m_k = value
            notifyChange(PI_K_VALUE)
            OnPropertyChanged(PI_K_VALUE)
        End Set
    End Property
    Private m_k As Double

    Public Const PI_B_VALUE As String = "BValue"
    Public Property BValue As Double
        Get
            Return m_b
        End Get
        Set(value As Double)
            ' B feeds both calculations. evaluateK may already update the stress through the
            ' KValue setter, and the following evaluateFaceStress recomputes it from the same
            ' inputs, so the end state is consistent.
            Dim eq As Boolean = (value = m_b)
            If eq Then Exit Property
            m_b = value
            notifyChange(PI_B_VALUE)
            OnPropertyChanged(PI_B_VALUE)
        End Set
    End Property
    Private m_b As Double

    Public Const PI_FREE_FACE As String = "FreeFace"
    Public Property FreeFace As Double
        Get
            Return m_freeFace.Value
        End Get
        Set(value As Double)
            Dim eq As Boolean = m_freeFace.Value = value
            If eq Then Exit Property
            m_freeFace.Value = value
            notifyChange(PI_FREE_FACE)
            OnPropertyChanged(PI_FREE_FACE)
        End Set
    End Property
    Private m_freeFace As SwappableValue

    Public Const PI_FREE_FACE_CUSTOM As String = "FreeFaceCustom"
    Public Property FreeFaceCustom As Double
        Get
            Return m_freeFace.DefaultValue
        End Get
        Set(value As Double)
            Dim eq As Boolean = If(m_freeFace IsNot Nothing, m_freeFace.DefaultValue = value, True)
            If eq Then Exit Property
            m_freeFace.DefaultValue = value
            notifyChange(PI_FREE_FACE)
            OnPropertyChanged(PI_FREE_FACE)
            OnPropertyChanged(PI_FREE_FACE_CUSTOM)
        End Set
    End Property

    Public Const PI_FREE_FACE_CALCULATED As String = "FreeFaceCalculated"
    Public Property FreeFaceCalculated As Double
        Get
            Return m_freeFace.AlternateValue
        End Get
        Set(value As Double)
            Dim neq As Boolean = m_freeFace.AlternateValue <> value
            If Not neq Then
                Exit Property
            End If
            m_freeFace.AlternateValue = value
            notifyChange(PI_FREE_FACE)
            OnPropertyChanged(PI_FREE_FACE)
            OnPropertyChanged(PI_FREE_FACE_CALCULATED)
        End Set
    End Property

    Public Const PI_USE_CALCULATED_FREE_FACE As String = "UseCalculatedFreeFace"
    Public Property UseCalculatedFreeFace As Boolean
        Get
            Return m_freeFace.UseAlternateValue
        End Get
        Set(value As Boolean)
            Dim eq As Boolean = If(m_freeFace IsNot Nothing, m_freeFace.UseAlternateValue = value, True)
            If eq Then Exit Property
            m_freeFace.UseAlternateValue = value
            notifyChange(PI_FREE_FACE)
            OnPropertyChanged(PI_FREE_FACE)
            OnPropertyChanged(PI_USE_CALCULATED_FREE_FACE)
        End Set
    End Property

    Public Const PI_FREE_FACE_STRESS As String = "FreeFaceStress"
    Public Property FreeFaceStress As Double
        Get
            Return m_freeFaceStress
        End Get
        Set(value As Double)
            ' Last step of the cascade: it raises its event but does not call notifyChange, so
            ' nothing further is recomputed.
            Dim eq As Boolean = (value = m_freeFaceStress)
            If eq Then Exit Property
            m_freeFaceStress = value
            OnPropertyChanged(PI_FREE_FACE_STRESS)
        End Set
    End Property
    Private m_freeFaceStress As Double

    ''' <summary>
    ''' Maps a changed property key to the recomputations that depend on it. Keys not listed here
    ''' trigger nothing.
    ''' </summary>
    Private Sub notifyChange(ByVal propName As String)
        Select Case propName
            Case PI_BOREHOLE_WALL_INTERCEPT
                evaluateK()
            Case PI_B_VALUE
                evaluateK()
                evaluateFaceStress()
            Case PI_SD_BOREHOLE_WALL
                evaluateK()
            Case PI_FREE_FACE
                evaluateFaceStress()
            Case PI_K_VALUE
                evaluateFaceStress()
        End Select

    End Sub

    ''' <summary>
    ''' Evaluates K-Value of line based on own BoreholeWallIntercept and SD.
    ''' </summary>
    Private Sub evaluateK()
        ' All three inputs must be positive; otherwise K becomes 0, and through the KValue setter
        ' the free face stress also becomes 0. Only the intercept is converted, from GPa to Pa; SD
        ' is passed unchanged.
        If BValue > 0 AndAlso BoreholeWallIntercept > 0 AndAlso SDBoreholeWall > 0 Then
            KValue = AttenuationCalculations.getK(BValue, Pressure.Convert(BoreholeWallIntercept, Pressure.unit.gigaPascal, Pressure.unit.Pascal), SDBoreholeWall)

        Else
            KValue = 0.0
        End If

    End Sub

    ''' <summary>
    ''' Evaluates free face stress if kValue, bValue, and freeface are all defined.
    ''' </summary>
    Private Sub evaluateFaceStress()
        ' With any of the three at zero or below, the stress is forced to 0 rather than computed.
        If FreeFace > 0 AndAlso BValue > 0 AndAlso KValue > 0 Then
            FreeFaceStress = AttenuationCalculations.getStressAt(FreeFace, KValue, BValue)
        Else
            FreeFaceStress = 0
        End If
    End Sub

#End Region

#Region "Calculation Methods"

    ''' <summary>
    ''' Uses the current KValue and BValue, so the result follows the latest cascade.
    ''' </summary>
    Public Function getStressAt(sd As Double) As Double
        Return AttenuationCalculations.getStressAt(sd, KValue, BValue)
    End Function

    Public Function getPaStressAt(sd As Double) As Double
        Return AttenuationCalculations.getPaStressAt(sd, KValue, BValue)
    End Function

    ''' <summary>
    ''' Unit: SD [mm]
    ''' Unit: Return [mm]
    ''' </summary>
    ''' <param name="stress">in MPa</param>
    ''' <returns>in mm</returns>
    Public Function getSDAt(stress As Double) As Double
        ' The stress argument is converted from MPa to Pa before the shared calculation with the
        ' current K and B.
        getSDAt = AttenuationCalculations.getSDAt(Pressure.Convert(stress, Pressure.unit.megaPascal, Pressure.unit.Pascal), KValue, BValue)
        Return AttenuationCalculations.getSDAt(Pressure.Convert(stress, Pressure.unit.megaPascal, Pressure.unit.Pascal), KValue, BValue)
    End Function

    Public Function Reflect() As AttenuationLine
        ' A reflection needs a complete line. Without positive K, B and free face it returns
        ' Nothing.
        If KValue <= 0 OrElse BValue <= 0 OrElse FreeFace <= 0 Then
            Return Nothing
        End If

        Dim p As AttenuationLine = New AttenuationLine
        With p
            ' B is negated first. On the new line this setter calls evaluateK, and because B is
            ' now negative, that sets K to 0.
            .BValue = -BValue

            ' K is solved so that at the free face distance the new line gives this line's free
            ' face stress, converted from MPa to Pa.
            .KValue = AttenuationCalculations.getK(.BValue, Pressure.Convert(FreeFaceStress, Pressure.unit.megaPascal, Pressure.unit.Pascal), FreeFace)

            ' Evaluates the new line at this line's SD and stores the result as the intercept in
            ' GPa. This setter, and the SD setter after it, run evaluateK, which resets K to 0
            ' because B is negative. The FreeFace setter then sets the stress to 0 for the same
            ' reason.
            .BoreholeWallIntercept = Pressure.Convert(.getStressAt(SDBoreholeWall), Pressure.unit.megaPascal, Pressure.unit.gigaPascal)
            .SDBoreholeWall = SDBoreholeWall
            .FreeFace = FreeFace

            ' K is recomputed because the three setters above have just reset it to 0.
            .KValue = AttenuationCalculations.getK(.BValue, Pressure.Convert(FreeFaceStress, Pressure.unit.megaPascal, Pressure.unit.Pascal), FreeFace)
            ' Set directly, because evaluateFaceStress would give 0 for a negative B.
            .FreeFaceStress = .getStressAt(.FreeFace)
        End With

        Return p

    End Function

#End Region


#Region "Printing Support"

#Region "INotifyPropertyChanged Implementation"

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged

    Protected Sub OnPropertyChanged(ByVal propertyName As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(propertyName))
    End Sub

#End Region

#End Region

#Region "IStreamable implementation"

    ''' <summary>
    ''' Fields are read in exactly the order Write emits them. K and FreeFaceStress are not stored:
    ''' each setter call here runs the cascade. K stays 0 until BValue arrives, and the stress stays
    ''' 0 until the free face parts are read.
    ''' </summary>
    Public Sub Read(ByVal inputStream As Stream) Implements IStreamable.Read

        Dim reader As BinaryReader = New BinaryReader(inputStream)

        Dim v As Integer = reader.ReadInt32()
        VersionHelpers.CheckVersion(CurrentStreamVersion, v, Me.GetType.Name)

        ' Only the version 1 layout is read. A stream written by another layout must match this
        ' field order to load correctly.
        If v >= 1 Then
            BoreholeWallInterceptCalculated = reader.ReadDouble
            BoreholeWallInterceptCustom = reader.ReadDouble
            UseCalculatedBoreholeWallIntercept = reader.ReadBoolean
            SDBoreholeWallCalculated = reader.ReadDouble
            SDBoreholeWallCustom = reader.ReadDouble
            UseCalculatedSDBoreholeWall = reader.ReadBoolean
            BValue = reader.ReadDouble
            FreeFaceCalculated = reader.ReadDouble
            FreeFaceCustom = reader.ReadDouble
            UseCalculatedFreeFace = reader.ReadBoolean
        End If

    End Sub

    ''' <summary>
    ''' Writes the version followed by, for each input, its calculated value, custom value and flag,
    ''' with BValue between SD and free face. Derived K and stress are left out.
    ''' </summary>
    Public Sub Write(ByVal outputStream As Stream, ByVal saveAsReleaseVersion As Version) Implements IStreamable.Write
        Dim writer As BinaryWriter = New BinaryWriter(outputStream)
        writer.Write(CurrentStreamVersion)
        writer.Write(BoreholeWallInterceptCalculated)
        writer.Write(BoreholeWallInterceptCustom)
        writer.Write(UseCalculatedBoreholeWallIntercept)

        writer.Write(SDBoreholeWallCalculated)
        writer.Write(SDBoreholeWallCustom)
        writer.Write(UseCalculatedSDBoreholeWall)
        writer.Write(BValue)
        writer.Write(FreeFaceCalculated)
        writer.Write(FreeFaceCustom)
        writer.Write(UseCalculatedFreeFace)

        ' The writer is flushed but not disposed, so the underlying stream stays open for the
        ' caller. Clone depends on this to read the stream back.
        writer.Flush()
    End Sub
#End Region

    Public Function CloneImplementation() As Object Implements ICloneable.Clone
        Return Me.Clone()
    End Function

    ''' <summary>
    ''' Copies by serialising into memory and reading back. The clone therefore receives K and free
    ''' face stress recomputed from the inputs rather than copied.
    ''' </summary>
    Public Function Clone() As AttenuationLine
        Dim ms As MemoryStream = New MemoryStream
        Write(ms, CType(1000, Version))
        ' Rewinds the stream so the new instance reads from the version number onward.
        ms.Seek(0, SeekOrigin.Begin)

        Dim clonedStratum As AttenuationLine = New AttenuationLine(ms)
        Return clonedStratum
    End Function

    Public Overloads Function Equals(ByVal other As AttenuationLine) As Boolean Implements IEquatable(Of AttenuationLine).Equals
        ' Compare the PrincipleValues against the other object
        If other Is Nothing Then
            Return False
        Else
            If Me Is other Then
                Return True
            Else
                ' Compares the values the public properties return, including the derived K and
                ' stress. The separate custom and calculated parts and the flags are not compared
                ' on their own, so lines that differ only in those parts count as equal.
                Dim equal As Boolean = Me.BoreholeWallIntercept = other.BoreholeWallIntercept AndAlso
                                       Me.SDBoreholeWall = other.SDBoreholeWall AndAlso
                                       Me.KValue = other.KValue AndAlso
                                       Me.BValue = other.BValue AndAlso
                                       Me.FreeFace = other.FreeFace AndAlso
                                       Me.FreeFaceStress = other.FreeFaceStress

                Select Case equal
                    Case False
                        Return False
                    Case Else
                        Return True
                End Select
            End If
        End If

    End Function

End Class
End Namespace
