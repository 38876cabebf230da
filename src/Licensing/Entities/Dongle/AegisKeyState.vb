' Exposes a dongle's state as typed properties over a dictionary of 16-bit registers keyed by
' register number, with each constant below naming one slot. Reads go through GetValue, which
' yields 0 for any slot that is not present, so a freshly constructed instance reports no license
' type, zero counters and no features. Integer writes go through a SetValue overload that clamps
' to the UInt16 range, and each feature toggle does a read-modify-write on the one register its
' feature group shares. The shared constructor validates the type with the .NET LicenseManager
' before the type is first used, and BasicString assembles a readable summary from the other
' properties.
Imports System.ComponentModel
Imports ZaltaLor.Common.Math
Imports ZaltaLor.Licensing.Interfaces.Dongle

Namespace Licensing.Entities.Dongle

    ''' <summary>
    ''' LicenseManager.Validate in the shared constructor reads this attribute to find the provider
    ''' that decides whether the type may be used.
    ''' </summary>
    <LicenseProvider(GetType(AegisLicenseProvider))>
    Public Class AegisKeyState
        Inherits KeyState
        Implements IAegisKeyState


        ''' <summary>
        ''' Register numbers are keys into RegisterBlocks, not offsets into a packed array; the gaps
        ''' between them are slots this class never reads or writes.
        ''' </summary>
        Private Const LicenseTypeRegister As Integer = 0
        Private Const TrialDaysLeftRegister As Integer = 3
        Private Const TrialCurrentDayRegister As Integer = 4
        Private Const AegisVersionRegister As Integer = 7
        Private Const CustomerIDRegister As Integer = 11
        Private Const DistributorIDRegister As Integer = 13
        ''' <summary>
        ''' Designer features share one register and analyzer features share another, one bit per
        ''' feature, as laid out by the DesignerFeatures and AnalyzerFeatures enums.
        ''' </summary>
        Private Const DesignerFeaturesRegister As Integer = 15

        Private Const AnalyzerFeaturesRegister As Integer = 35
        Private Const OneTimePINRegister As Integer = 48

        Public Sub New()
            MyBase.New()
        End Sub

        ''' <summary>
        ''' Only values that are exact members of LicenseTypeOptions are accepted; the enum has no
        ''' Flags attribute, so a register holding 3 or 5 is not read as a combination and comes
        ''' back as None, as does a missing register.
        ''' </summary>
        Public ReadOnly Property LicenseType As AegisKeyState.LicenseTypeOptions Implements IAegisKeyState.LicenseType
            Get
                Dim opt As AegisKeyState.LicenseTypeOptions
                Dim register As UInt16 = GetValue(LicenseTypeRegister)
                Dim value As Integer = Convert.ToInt32(register)
                If System.Enum.IsDefined(GetType(LicenseTypeOptions), value) Then
                    opt = CType(value, AegisKeyState.LicenseTypeOptions)
                Else
                    opt = LicenseTypeOptions.None
                End If
                Return opt
            End Get
        End Property

        ''' <summary>
        ''' These getters widen the stored UInt16, so they range from 0 to 65535 and return 0 when
        ''' the register was never set.
        ''' </summary>
        Public ReadOnly Property TrialDaysLeft As Integer Implements IAegisKeyState.TrialDaysLeft
            Get
                Return GetValue(TrialDaysLeftRegister)
            End Get
        End Property

        Public ReadOnly Property TrialCurrentDayCounter As Integer Implements IAegisKeyState.TrialCurrentDayCounter
            Get
                Return GetValue(TrialCurrentDayRegister)
            End Get
        End Property

        Public ReadOnly Property AegisVersion As Integer Implements IAegisKeyState.AegisVersion
            Get
                Return GetValue(AegisVersionRegister)
            End Get
        End Property

        Public ReadOnly Property CustomerID As Integer Implements IAegisKeyState.CustomerID
            Get
                Return GetValue(CustomerIDRegister)
            End Get
        End Property

        Public ReadOnly Property DistributorID As Integer Implements IAegisKeyState.DistributorID
            Get
                Return GetValue(DistributorIDRegister)
            End Get
        End Property

        Public ReadOnly Property OneTimePIN() As Integer Implements IAegisKeyState.OneTimePIN
            Get
                Return GetValue(OneTimePINRegister)
            End Get
        End Property

        ''' <summary>
        ''' Passing an Integer selects the clamping SetValue overload rather than the raw UInt16
        ''' one.
        ''' </summary>
        Public Sub SetLicenseType(ByVal value As AegisKeyState.LicenseTypeOptions) Implements IAegisKeyState.SetLicenseType
            SetValue(LicenseTypeRegister, CInt(value))
        End Sub

        Public Sub SetTrialDaysLeft(ByVal days As Integer) Implements IAegisKeyState.SetTrialDaysLeft
            SetValue(TrialDaysLeftRegister, days)
        End Sub

        Public Sub SetAegisVersion(ByVal version As Integer) Implements IAegisKeyState.SetAegisVersion
            SetValue(AegisVersionRegister, version)
        End Sub

        Public Sub SetOneTimePIN(ByVal value As Integer) Implements IAegisKeyState.SetOneTimePIN
            SetValue(OneTimePINRegister, value)
        End Sub

        ''' <summary>
        ''' Clamps first, then hands the UInt16 to the other SetValue overload, which VB picks
        ''' because the argument type now matches it exactly.
        ''' </summary>
        Private Sub SetValue(ByVal register As Integer, ByVal value As Integer)
            Dim v2 As UInt16 = GetUInt16(value)
            SetValue(register, v2)
        End Sub

        ''' <summary>
        ''' Saturates instead of throwing: 70000 becomes 65535, -5 becomes 0 and 300 stays 300, so
        ''' Convert.ToUInt16 only ever sees values already in range.
        ''' </summary>
        Private Function GetUInt16(ByVal value As Integer) As UInt16
            If value > UInt16.MaxValue Then
                Return UInt16.MaxValue
            ElseIf value < 0 Then
                Return 0
            Else
                Return Convert.ToUInt16(value)
            End If
        End Function

        ''' <summary>
        ''' Each feature getter reads its group register and tests that feature's bit; for example,
        ''' a designer register of 5 holds the bits for Basic (1) and BlockModelEvaluation (4) but
        ''' not BlockModelViewing (2).
        ''' </summary>
        Public ReadOnly Property HasBasicDesigner As Boolean Implements IAegisKeyState.HasBasicDesigner
            Get
                Dim target As UInt16 = GetValue(DesignerFeaturesRegister)
                Return BitMask.ContainsBitMask(CInt(target), CInt(DesignerFeatures.Basic))
            End Get
        End Property

        Public ReadOnly Property HasBlockModelViewing As Boolean Implements IAegisKeyState.HasBlockModelViewing
            Get
                Dim target As UInt16 = GetValue(DesignerFeaturesRegister)
                Return BitMask.ContainsBitMask(CInt(target), CInt(DesignerFeatures.BlockModelViewing))
            End Get
        End Property

        Public ReadOnly Property HasBlockModelEvaluation As Boolean Implements IAegisKeyState.HasBlockModelEvaluation
            Get
                Dim target As UInt16 = GetValue(DesignerFeaturesRegister)
                Return BitMask.ContainsBitMask(CInt(target), CInt(DesignerFeatures.BlockModelEvaluation))
            End Get
        End Property

        ''' <summary>
        ''' Each feature setter changes one mask through SetBitMaskValue, working on the same
        ''' register that the other features of its group also live in.
        ''' </summary>
        Public Sub SetBasicDesigner(ByVal state As Boolean) Implements IAegisKeyState.SetBasicDesigner
            SetBitMaskValue(DesignerFeaturesRegister, state, CInt(DesignerFeatures.Basic))
        End Sub

        Public Sub SetBlockModelViewing(ByVal state As Boolean) Implements IAegisKeyState.SetBlockModelViewing
            SetBitMaskValue(DesignerFeaturesRegister, state, CInt(DesignerFeatures.BlockModelViewing))
        End Sub

        Public Sub SetBlockModelEvaluation(ByVal state As Boolean) Implements IAegisKeyState.SetBlockModelEvaluation
            SetBitMaskValue(DesignerFeaturesRegister, state, CInt(DesignerFeatures.BlockModelEvaluation))
        End Sub

        Public ReadOnly Property HasComparison As Boolean Implements IAegisKeyState.HasComparison
            Get
                Dim target As UInt16 = GetValue(AnalyzerFeaturesRegister)
                Return BitMask.ContainsBitMask(CInt(target), CInt(AnalyzerFeatures.Comparisons))
            End Get
        End Property

        Public Sub SetComparisons(ByVal state As Boolean) Implements IAegisKeyState.SetComparisons
            SetBitMaskValue(AnalyzerFeaturesRegister, state, CInt(AnalyzerFeatures.Comparisons))
        End Sub

        Public ReadOnly Property HasFitFields As Boolean Implements IAegisKeyState.HasFitFields
            Get
                Dim target As UInt16 = GetValue(AnalyzerFeaturesRegister)
                Return BitMask.ContainsBitMask(CInt(target), CInt(AnalyzerFeatures.FieldFitting))
            End Get
        End Property

        Public Sub SetFieldFit(ByVal state As Boolean) Implements IAegisKeyState.SetFieldFit
            SetBitMaskValue(AnalyzerFeaturesRegister, state, CInt(AnalyzerFeatures.FieldFitting))
        End Sub

        Public ReadOnly Property HasAdvancedIsosurface As Boolean Implements IAegisKeyState.HasAdvancedIsosurface
            Get
                Dim target As UInt16 = GetValue(AnalyzerFeaturesRegister)
                Return BitMask.ContainsBitMask(CInt(target), CInt(AnalyzerFeatures.AdvancedIsosurface))
            End Get
        End Property

        Public Sub SetAdvancedIsosurface(ByVal state As Boolean) Implements IAegisKeyState.SetAdvancedIsosurface
            SetBitMaskValue(AnalyzerFeaturesRegister, state, CInt(AnalyzerFeatures.AdvancedIsosurface))
        End Sub

        Public ReadOnly Property HasAdvancedCosting As Boolean Implements IAegisKeyState.HasAdvancedCosting
            Get
                Dim target As UInt16 = GetValue(AnalyzerFeaturesRegister)
                Return BitMask.ContainsBitMask(CInt(target), CInt(AnalyzerFeatures.AdvancedCosting))
            End Get
        End Property

        Public Sub SetAdvancedCosting(ByVal state As Boolean) Implements IAegisKeyState.SetAdvancedCosting
            SetBitMaskValue(AnalyzerFeaturesRegister, state, CInt(AnalyzerFeatures.AdvancedCosting))
        End Sub

        Public ReadOnly Property HasBreak As Boolean Implements IAegisKeyState.HasBreak
            Get
                Dim target As UInt16 = GetValue(AnalyzerFeaturesRegister)
                Return BitMask.ContainsBitMask(CInt(target), CInt(AnalyzerFeatures.Break))
            End Get
        End Property

        Public Sub SetBreak(ByVal state As Boolean) Implements IAegisKeyState.SetBreak
            SetBitMaskValue(AnalyzerFeaturesRegister, state, CInt(AnalyzerFeatures.Break))
        End Sub

        ''' <summary>
        ''' Reads the current register before changing it, so the new word is computed from the
        ''' existing bits instead of replacing the whole register with this mask alone.
        ''' </summary>
        Private Sub SetBitMaskValue(ByVal register As Integer, ByVal state As Boolean, ByVal mask As Integer)
            Dim currentRegisterValue As UInt16 = GetValue(register)
            Dim value As Integer
            If state Then
                value = BitMask.TurnBitMaskOn(CInt(currentRegisterValue), mask)
            Else
                value = BitMask.TurnBitMaskOff(CInt(currentRegisterValue), mask)
            End If
            ' Convert.ToUInt16 throws OverflowException if the computed value falls outside 0 to
            ' 65535, unlike the clamping path the plain setters use.
            SetValue(register, Convert.ToUInt16(value))
        End Sub

        ''' <summary>
        ''' A missing dictionary and a missing key both read as 0, so every getter and the read in
        ''' SetBitMaskValue work on an instance whose registers were never loaded.
        ''' </summary>
        Private Function GetValue(ByVal value As Integer) As UInt16
            If RegisterBlocks Is Nothing Then
                Return 0 'Register not defined, treat as zero
            End If
            If RegisterBlocks.Count = 0 OrElse Not RegisterBlocks.ContainsKey(value) Then
                Return 0 'Register not defined, treat as zero
            End If
            Return RegisterBlocks(value)
        End Function

        ''' <summary>
        ''' Creates the dictionary on first write, so RegisterBlocks may be Nothing until a setter
        ''' runs; an existing key is overwritten rather than added again, which avoids the
        ''' duplicate-key exception from Add.
        ''' </summary>
        Private Sub SetValue(ByVal name As Integer, ByVal value As UInt16)
            If RegisterBlocks Is Nothing Then
                RegisterBlocks = New Dictionary(Of Integer, UInt16)
            End If
            If RegisterBlocks.ContainsKey(name) Then
                RegisterBlocks(name) = value
            Else
                RegisterBlocks.Add(name, value)
            End If
        End Sub

        ''' <summary>
        ''' Uses the whole days elapsed since a fixed start date as a day stamp and requests the
        ''' register-side decrement only when that stamp differs from the stored current-day
        ''' counter; for example, a counter of 3650 against a span of 3651 makes the call with 3651,
        ''' while equal values do nothing.
        ''' </summary>
        Public Sub DecrementTrialDays() Implements IAegisKeyState.DecrementTrialDays
            Dim trialStart As DateTime = New DateTime(2016, 1, 1)
            Dim current As DateTime = Now
            Dim days As TimeSpan = current.Subtract(trialStart)
            ' TimeSpan.Days truncates to whole days, and Now is local time, so the span steps up
            ' once per full local day since the start date.
            Dim span As Integer = days.Days
            If Not TrialCurrentDayCounter = span Then
                ' Clamped so that a span beyond 65535, or a negative span from a clock set before
                ' the start date, still fits a register.
                Dim value As UInt16 = GetUInt16(span)
                KeyLok.DecrementMemoryAndUpdateCounter(TrialDaysLeftRegister, TrialCurrentDayRegister, value)
            End If
        End Sub

#Region "Registration"

        ''' <summary>
        ''' Runs once before the type is first used; if LicenseManager.Validate cannot obtain a
        ''' valid license it throws LicenseException, which reaches callers as a
        ''' TypeInitializationException and leaves the type unusable.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(AegisKeyState))
        End Sub

#End Region

        ''' <summary>
        ''' Each member is a distinct power of two, so several designer features can be set in the
        ''' register at once.
        ''' </summary>
        <Flags()>
        Public Enum DesignerFeatures
            None = 0
            Basic = 1
            BlockModelViewing = 2
            BlockModelEvaluation = 4
        End Enum

        ''' <summary>
        ''' Bit values for the analyzer features register, each a distinct power of two so the
        ''' features combine freely.
        ''' </summary>
        <Flags()>
        Public Enum AnalyzerFeatures
            None = 0
            Comparisons = 1
            FieldFitting = 2
            AdvancedIsosurface = 4
            AdvancedCosting = 8
            [Break] = 16
        End Enum

        ''' <summary>
        ''' Stored as a plain number in the license type register; only these four values are
        ''' recognised by LicenseType.
        ''' </summary>
        Public Enum LicenseTypeOptions
            None = 0
            DailyUsage = 1
            Subscription = 2
            FullOutOfMaintenance = 4
        End Enum

        ''' <summary>
        ''' Builds a multi-line summary, each entry formatted from a resource template and ended
        ''' with AppendLine.
        ''' </summary>
        Public Function BasicString() As String Implements IAegisKeyState.BasicString
            Dim sb As New System.Text.StringBuilder
            sb.AppendFormat(My.Resources.Aegis_SerialNumberFormat, SerialNumber).AppendLine()
            sb.AppendFormat(My.Resources.Aegis_SerialNumberFormat, CustomSerialNumber).AppendLine()
            sb.AppendFormat(My.Resources.Aegis_StringResultElsewhere, AegisVersion).AppendLine()
            Dim expiry As DateTime? = ExpiryDate
            ' The expiry line appears only when ExpiryDate has a value.
            If expiry.HasValue Then
                sb.AppendFormat(My.Resources.Aegis_ExpiryFormat, expiry.Value.ToString(My.Resources.ExpiryDateFormat)).AppendLine()
            End If
            ' None falls to Case Else and is reported with the FullLicensed text, and so does any
            ' unrecognised register value, because LicenseType turns those into None.
            Select Case LicenseType
                Case LicenseTypeOptions.DailyUsage
                    sb.AppendFormat(My.Resources.Aegis_StringResult, My.Resources.Daily).AppendLine()
                Case LicenseTypeOptions.FullOutOfMaintenance
                    sb.AppendFormat(My.Resources.Aegis_StringResult, My.Resources.FullTrial).AppendLine()
                Case LicenseTypeOptions.Subscription
                    sb.AppendFormat(My.Resources.Aegis_StringResult, My.Resources.Subscription).AppendLine()
                Case Else
                    sb.AppendFormat(My.Resources.Aegis_StringResult, My.Resources.FullLicensed).AppendLine()
            End Select
            sb.AppendFormat(My.Resources.Aegis_StringResult_TrialDaysLeft, TrialDaysLeft).AppendLine()
            ' Feature entries pass Booleans into the templates, so they are rendered as Boolean
            ' text.
            sb.AppendFormat(My.Resources.Aegis_StringResult_Has_BasicDesigner, HasBasicDesigner).AppendLine()
            sb.AppendFormat(My.Resources.Aegis_StringResult_Has_BlockModelViewing, HasBlockModelViewing).AppendLine()
            sb.AppendFormat(My.Resources.Aegis_StringResult_Has_BlockModelEvaluation, HasBlockModelEvaluation).AppendLine()
            sb.AppendFormat(My.Resources.Aegis_StringResult_Has_Comparisons, HasComparison).AppendLine()
            sb.AppendFormat(My.Resources.Aegis_StringResult_Has_FieldFit, HasFitFields).AppendLine()
            sb.AppendFormat(My.Resources.Aegis_StringResult_Has_AdvancedIsosurface, HasAdvancedIsosurface).AppendLine()
            sb.AppendFormat(My.Resources.Aegis_StringResult_Has_AdvancedCosting, HasAdvancedCosting).AppendLine()
            sb.AppendFormat(My.Resources.Aegis_StringResult_Has_Break, HasBreak).AppendLine()
            Return sb.ToString()
        End Function

    End Class

End Namespace
