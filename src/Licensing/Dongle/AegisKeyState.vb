' Keeps a hardware key's license settings as 16-bit values in the RegisterBlocks dictionary
' inherited from KeyState, keyed by the OP_ register numbers, and exposes them as typed properties
' and setter methods. Every getter goes through readRegisterBlock, which yields 0 for a missing
' register. Every setter goes through rangeRegister and saveRegisterBlock, which clamp to 0..65535
' and then add or replace the entry. Feature switches share two registers as bit flags, so
' SetFeature reads a register before writing it back, which keeps the other bits. The shared
' constructor validates the class with LicenseManager before the type can be used, and BasicString
' reads the settings into a text summary.
Imports System.ComponentModel
Imports ZaltaLor.Common.Math

Namespace Licensing.Dongle

    ''' <summary>
    ''' LicenseManager.Validate in the shared constructor uses the provider named here to decide
    ''' whether this type may be used.
    ''' </summary>
    <LicenseProvider(GetType(SecureExLicenseProvider))>
    Public Class AegisKeyState
        Inherits KeyState

        ''' <summary>
        ''' Enumerates the license types supported by Aegis
        ''' </summary>
        Public Enum LicenseTypeOptions
            ''' <summary>
            ''' These values are not flags; LicenseType maps any stored number that is not listed
            ''' here, such as 3, to None.
            ''' </summary>
            None = 0
            DailyUsage = 1
            Subscription = 2
            FullOutOfMaintenance = 4
        End Enum


        ''' <summary>
        ''' Each member is one bit of register OP_DESIGNER_FEATURES, so a stored 5 means Basic plus
        ''' BlockModelEvaluation.
        ''' </summary>
        <Flags>
        Public Enum DesignerFeatures
            None = 0
            Basic = 1
            BlockModelViewing = 2
            BlockModelEvaluation = 4
        End Enum

        ''' <summary>
        ''' Each member is one bit of register OP_ANALYZER_FEATURES, so a stored 24 means
        ''' AdvancedCosting plus Break.
        ''' </summary>
        <Flags>
        Public Enum AnalyzerFeatures
            None = 0
            Comparisons = 1
            FieldFitting = 2
            AdvancedIsosurface = 4
            AdvancedCosting = 8
            [Break] = 16
        End Enum

#Region "Private Members"

        ''' <summary>
        ''' Register numbers used as keys into RegisterBlocks; this class reads and writes only
        ''' these keys.
        ''' </summary>
        Private Const OP_LICENSE_TYPE As Integer = 0
        Private Const OP_TRIAL_DAYS_LEFT As Integer = 3
        Private Const OP_TRIAL_CURRENT_DAY_COUNTER As Integer = 4
        Private Const OP_AEGIS_VERSION As Integer = 7
        Private Const OP_CUST_ID As Integer = 11
        Private Const OP_DIST_ID As Integer = 13
        Private Const OP_DESIGNER_FEATURES As Integer = 15
        Private Const OP_ANALYZER_FEATURES As Integer = 35
        Private Const OP_OTP As Integer = 48

#End Region

#Region "Constructor(s)"

        ''' <summary>
        ''' Runs once, before the type is first used; if LicenseManager.Validate throws because no
        ''' license is granted, the type initializer fails and the class cannot be used.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(AegisKeyState))
        End Sub

        Public Sub New()
            MyBase.New()

        End Sub

#End Region

#Region "AegisKeyState Primary Members"

        Public ReadOnly Property LicenseType() As LicenseTypeOptions
            Get
                Dim result As LicenseTypeOptions
                Dim bytes As UInt16
                Dim testValue As Integer

                ' A missing register reads as 0, which maps to None.
                bytes = readRegisterBlock(OP_LICENSE_TYPE)
                testValue = Convert.ToInt32(bytes)
                ' Stored values such as 3 or 8 are not members, so they become None rather than an
                ' unnamed enum value.
                If [Enum].IsDefined(GetType(LicenseTypeOptions), testValue) Then
                    result = CType(testValue, LicenseTypeOptions)
                Else
                    result = LicenseTypeOptions.None
                End If

                Return result
            End Get
        End Property

        ''' <summary>
        ''' Like the other plain getters, this widens the stored UInt16, so results range from 0 to
        ''' 65535 and a missing register gives 0.
        ''' </summary>
        Public ReadOnly Property TrialDaysLeft() As Integer
            Get
                Return readRegisterBlock(OP_TRIAL_DAYS_LEFT)
            End Get
        End Property

        Public ReadOnly Property TrialCurrentDayCounter() As Integer
            Get
                Return readRegisterBlock(OP_TRIAL_CURRENT_DAY_COUNTER)
            End Get
        End Property

        Public ReadOnly Property AegisVersion() As Integer
            Get
                Return readRegisterBlock(OP_AEGIS_VERSION)
            End Get
        End Property

        Public ReadOnly Property CustomerID() As Integer
            Get
                Return readRegisterBlock(OP_CUST_ID)
            End Get
        End Property

        Public ReadOnly Property DistributorID() As Integer
            Get
                Return readRegisterBlock(OP_DIST_ID)
            End Get
        End Property

        Public ReadOnly Property OneTimePIN() As Integer
            Get
                Return readRegisterBlock(OP_OTP)
            End Get
        End Property

        ''' <summary>
        ''' Setters take Integer and are clamped by rangeRegister before storage, so
        ''' SetTrialDaysLeft(-1) stores 0 and SetAegisVersion(100000) stores 65535.
        ''' </summary>
        Public Sub SetLicenseType(value As LicenseTypeOptions)
            saveRegisterBlock(OP_LICENSE_TYPE, CType(value, Integer))
        End Sub

        Public Sub SetTrialDaysLeft(days As Integer)
            saveRegisterBlock(OP_TRIAL_DAYS_LEFT, days)
        End Sub

        Public Sub SetAegisVersion(version As Integer)
            saveRegisterBlock(OP_AEGIS_VERSION, version)
        End Sub

        Public Sub SetOneTimePIN(value As Integer)
            saveRegisterBlock(OP_OTP, value)
        End Sub

#End Region

#Region "Read / Write Generic OP-Data Blocks"

        ''' <summary>
        ''' Integer overload: it clamps first, and overload resolution then sends the UInt16 result
        ''' to the other saveRegisterBlock overload, which stores it.
        ''' </summary>
        Private Sub saveRegisterBlock(opRegister As Integer, value As Integer)

            Dim motoralaVal As UInt16

            ' Assign it
            motoralaVal = rangeRegister(value)

            ' Save it
            saveRegisterBlock(opRegister, motoralaVal)

        End Sub

        Private Function rangeRegister(value As Integer) As UInt16

            Dim returnValue As UInt16

            ' The cases cannot overlap, and Convert.ToUInt16 is reached only for values already in
            ' range: 70000 gives 65535, -5 gives 0, and 1234 gives 1234.
            Select Case True

                Case value > UInt16.MaxValue
                    returnValue = UInt16.MaxValue

                Case value < 0
                    returnValue = 0

                Case Else
                    returnValue = Convert.ToUInt16(value)

            End Select

            Return returnValue

        End Function

#End Region

#Region "OP_DESIGNER_FEATURES"

        ''' <summary>
        ''' Each Has property reads the whole register again and passes it with a single flag to
        ''' BitMask.ContainsBitMask.
        ''' </summary>
        Public ReadOnly Property HasDesignerBasic() As Boolean
            Get
                Return BitMask.ContainsBitMask(CInt(readRegisterBlock(OP_DESIGNER_FEATURES)), DesignerFeatures.Basic)
            End Get
        End Property

        Public ReadOnly Property HasBlockModelViewing() As Boolean
            Get
                Return BitMask.ContainsBitMask(CInt(readRegisterBlock(OP_DESIGNER_FEATURES)), DesignerFeatures.BlockModelViewing)
            End Get
        End Property

        Public ReadOnly Property HasBlockModelEvaluation() As Boolean
            Get
                Return BitMask.ContainsBitMask(CInt(readRegisterBlock(OP_DESIGNER_FEATURES)), DesignerFeatures.BlockModelEvaluation)
            End Get
        End Property

        ''' <summary>
        ''' Goes through SetFeature so that other designer bits already in the register are kept.
        ''' </summary>
        Public Sub SetDesignerBasic(state As Boolean)
            SetFeature(OP_DESIGNER_FEATURES, state, CInt(DesignerFeatures.Basic))
        End Sub

        Public Sub SetBlockModelViewing(state As Boolean)
            SetFeature(OP_DESIGNER_FEATURES, state, CInt(DesignerFeatures.BlockModelViewing))
        End Sub

        Public Sub SetBlockModelEvaluation(state As Boolean)
            SetFeature(OP_DESIGNER_FEATURES, state, CInt(DesignerFeatures.BlockModelEvaluation))
        End Sub

#End Region

#Region "OP_ANALYZER_FEATURES"

        Public ReadOnly Property HasComparison() As Boolean
            Get
                Return BitMask.ContainsBitMask(CInt(readRegisterBlock(OP_ANALYZER_FEATURES)), AnalyzerFeatures.Comparisons)
            End Get
        End Property

        Public Sub SetComparison(state As Boolean)
            ' The enum argument widens to SetFeature's Integer parameter.
            SetFeature(OP_ANALYZER_FEATURES, state, AnalyzerFeatures.Comparisons)
        End Sub

        Public ReadOnly Property HasFitFields() As Boolean
            Get
                Return BitMask.ContainsBitMask(CInt(readRegisterBlock(OP_ANALYZER_FEATURES)), AnalyzerFeatures.FieldFitting)
            End Get
        End Property
        Public Sub SetFitField(state As Boolean)
            SetFeature(OP_ANALYZER_FEATURES, state, AnalyzerFeatures.FieldFitting)
        End Sub

        Public ReadOnly Property HasAdvancedIsosurface() As Boolean
            Get
                Return BitMask.ContainsBitMask(CInt(readRegisterBlock(OP_ANALYZER_FEATURES)), AnalyzerFeatures.AdvancedIsosurface)
            End Get
        End Property
        Public Sub SetAdvancedIsosurface(state As Boolean)
            SetFeature(OP_ANALYZER_FEATURES, state, AnalyzerFeatures.AdvancedIsosurface)
        End Sub

        Public ReadOnly Property HasAdvancedCosting() As Boolean
            Get
                Return BitMask.ContainsBitMask(CInt(readRegisterBlock(OP_ANALYZER_FEATURES)), AnalyzerFeatures.AdvancedCosting)
            End Get
        End Property
        Public Sub SetAdvancedCosting(state As Boolean)
            SetFeature(OP_ANALYZER_FEATURES, state, AnalyzerFeatures.AdvancedCosting)
        End Sub

        Public ReadOnly Property HasBreak() As Boolean
            Get
                Return BitMask.ContainsBitMask(CInt(readRegisterBlock(OP_ANALYZER_FEATURES)), AnalyzerFeatures.Break)
            End Get
        End Property
        Public Sub SetBreak(state As Boolean)
            SetFeature(OP_ANALYZER_FEATURES, state, AnalyzerFeatures.Break)
        End Sub

#End Region

#Region "OP_XXXX_FEATURES Helpers"

        ''' <summary>
        ''' Read-modify-write on one shared register: it reads the current bits, turns the given
        ''' flag on or off with BitMask, and stores the result. A register that has not been stored
        ''' yet starts from 0. Convert.ToUInt16 throws OverflowException if the result falls outside
        ''' 0..65535.
        ''' </summary>
        Private Sub SetFeature(register As Integer, state As Boolean, value As Integer)

            Dim currentFlag As UInt16
            Dim setFlag As Integer

            currentFlag = readRegisterBlock(register)
            If state Then
                setFlag = BitMask.TurnBitMaskOn(CType(currentFlag, Integer), value)
            Else
                setFlag = BitMask.TurnBitMaskOff(CInt(currentFlag), value)
            End If

            saveRegisterBlock(register, Convert.ToUInt16(setFlag))

        End Sub

        Private Function readRegisterBlock(opRegister As Integer) As UInt16

            Dim returnValue As UInt16

            ' OrElse short-circuits, so Count and ContainsKey are not touched when the dictionary
            ' is Nothing. Nothing, empty and missing key all yield 0, so an unread key reports no
            ' license type, no features and zero counters.
            If Me.RegisterBlocks Is Nothing _
               OrElse (Me.RegisterBlocks.Count = 0) OrElse Not (RegisterBlocks.ContainsKey(opRegister)) Then
                returnValue = 0

            Else
                returnValue = CType(Me.RegisterBlocks(opRegister), UInt16)

            End If

            Return returnValue

        End Function

        Private Sub saveRegisterBlock(opRegister As Integer, value As UInt16)

            ' Creates the dictionary on first save, so saving works on a fresh state whose
            ' RegisterBlocks was never set.
            If Me.RegisterBlocks Is Nothing Then
                Me.RegisterBlocks = New Dictionary(Of Integer, UInt16)
            End If

            ' Replaces an existing entry instead of calling Add, which would throw on a duplicate
            ' key.
            If Me.RegisterBlocks.ContainsKey(opRegister) Then
                Me.RegisterBlocks(opRegister) = value
            Else
                Me.RegisterBlocks.Add(opRegister, value)
            End If

        End Sub

#End Region

#Region "Trial Days Time Bomb"


        ''' <summary>
        ''' Counts whole days since a fixed start date. When that count differs from the stored
        ''' current-day counter, it passes the trial-days and day-counter register numbers, with the
        ''' clamped count, to DecrementMemoryAndUpdateCounter.
        ''' </summary>
        Public Sub DecrementTrialDays()

            Dim kickoffDate As Date
            Dim span As TimeSpan
            Dim diffDays As Integer

            kickoffDate = New Date(2016, 1, 1)
            ' TimeSpan.Days truncates, so 100 days and 20 hours gives 100. A clock set before the
            ' start date gives a negative count, which rangeRegister turns into 0.
            span = Now.Subtract(kickoffDate)
            diffDays = CInt(span.Days)

            ' When the stored counter already equals today's day count, nothing is sent.
            If Not (Me.TrialCurrentDayCounter = diffDays) Then

                Dim motorolaBlock As UInt16

                motorolaBlock = rangeRegister(diffDays)
                ' This method does not write RegisterBlocks itself; the call receives register
                ' numbers rather than register values.
                KeyLok.DecrementMemoryAndUpdateCounter(OP_TRIAL_DAYS_LEFT, OP_TRIAL_CURRENT_DAY_COUNTER, motorolaBlock)
                Exit Sub
            End If

        End Sub

#End Region

#Region "Show a Basic String in OP Enum Order"

        ''' <summary>
        ''' Returns a basic, readable version of each of the major data fields on this License Key.
        ''' </summary>
        ''' <returns>System.String</returns>
        Public Function BasicString() As String
            Dim expDate As Date?
            Dim result As String
            Dim sb As System.Text.StringBuilder

            sb = New Text.StringBuilder
            sb.AppendFormat("SerialNumber: {0}", Me.SerialNumber).AppendLine()
            sb.AppendFormat("CustomSerialNumber: {0}", Me.CustomSerialNumber).AppendLine()
            sb.AppendFormat("VersionID: {0}", Me.AegisVersion).AppendLine()

            ' ExpiryDate is nullable; when it has no value, the expiry line is left out entirely.
            expDate = Me.ExpiryDate
            If expDate.HasValue Then
                sb.AppendFormat("ExpiryDate: {0}", Me.ExpiryDate.Value.ToString("dd MMMM, yyyy")).AppendLine()
            End If

            ' None and any unmatched value print <Not Set>, and DailyUsage prints as Traditional
            ' License.
            Select Case Me.LicenseType
                Case LicenseTypeOptions.DailyUsage
                    sb.AppendFormat("Type: {0}", "Traditional License").AppendLine()

                Case LicenseTypeOptions.FullOutOfMaintenance
                    sb.AppendFormat("Type: {0}", "Full Out Of Maint.").AppendLine()

                Case LicenseTypeOptions.Subscription
                    sb.AppendFormat("Type: {0}", "Subscription").AppendLine()

                Case Else
                    sb.AppendFormat("Type: {0}", "<Not Set>").AppendLine()
            End Select

            sb.AppendFormat("TrialDaysLeft: {0}", Me.TrialDaysLeft).AppendLine()

            ' Each feature line triggers a fresh register read and prints the Boolean as True or
            ' False.
            sb.AppendFormat("HasDesignerBasic: {0}", Me.HasDesignerBasic).AppendLine()
            sb.AppendFormat("HasBlockModelViewing: {0}", Me.HasBlockModelViewing).AppendLine()
            sb.AppendFormat("HasBlockModelEvaluation: {0}", Me.HasBlockModelEvaluation).AppendLine()
            sb.AppendFormat("HasComparison: {0}", Me.HasComparison).AppendLine()

            sb.AppendFormat("HasFitFields: {0}", Me.HasFitFields).AppendLine()
            sb.AppendFormat("HasAdvancedIsosurface: {0}", Me.HasAdvancedIsosurface).AppendLine()
            sb.AppendFormat("HasAdvancedCosting: {0}", Me.HasAdvancedCosting).AppendLine()
            sb.AppendFormat("HasBreak: {0}", Me.HasBreak).AppendLine()

            result = sb.ToString

            Return result

        End Function

#End Region

    End Class

End Namespace
