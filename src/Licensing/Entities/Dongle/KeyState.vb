Namespace Licensing.Entities.Dongle
    ''' <summary>
    ''' The LicenseProvider attribute names the provider that LicenseManager.Validate consults in
    ''' the shared constructor below.
    ''' </summary>
    <System.ComponentModel.LicenseProvider(GetType(LicenseProviderEx))>
    Public Class KeyState
        Implements IEquatable(Of KeyState), Interfaces.Dongle.IKeyState

        ''' <summary>
        ''' Undefined is 0, so it is the type a new instance starts with until CurrentDongleType is
        ''' set.
        ''' </summary>
        Public Enum DongleType
            Undefined = 0
            Fortress = 1
            Keylok3 = 2
            Keylok2 = 3
        End Enum

        ''' <summary>
        ''' Runs once, before the type is first used. If LicenseManager.Validate throws a
        ''' LicenseException, type initialization fails and no KeyState can be created in this
        ''' process.
        ''' </summary>
        Shared Sub New()
            System.ComponentModel.LicenseManager.Validate(GetType(KeyState))
        End Sub

        ''' <summary>
        ''' Set when the instance is constructed and read-only afterwards. Equals, GetHashCode and
        ''' ToString do not use it.
        ''' </summary>
        Public ReadOnly Property DateCreated As Date = Date.Now Implements Interfaces.Dongle.IKeyState.DateCreated

        Public Property SerialNumber As UShort Implements Interfaces.Dongle.IKeyState.SerialNumber
        Public Property IsDonglePresent As Boolean Implements Interfaces.Dongle.IKeyState.IsDonglePresent
        Public Property SystemDate As Date? Implements Interfaces.Dongle.IKeyState.SystemDate
        Public Property ExpiryDate As Date? Implements Interfaces.Dongle.IKeyState.ExpiryDate
        Public Property IsExpired As Boolean Implements Interfaces.Dongle.IKeyState.IsExpired
        Public Property CustomSerialNumber As ULong Implements Interfaces.Dongle.IKeyState.CustomSerialNumber
        ''' <summary>
        ''' Keys are register indexes and values are 16-bit contents. It may be Nothing, and Equals
        ''' and ToString handle that case.
        ''' </summary>
        Public Property RegisterBlocks As Dictionary(Of Integer, UInt16) Implements Interfaces.Dongle.IKeyState.RegisterBlocks
        Public Property CurrentDongleType As DongleType Implements Interfaces.Dongle.IKeyState.CurrentDongleType
        Public Property DongleExceptions As List(Of Exception) Implements Interfaces.Dongle.IKeyState.DongleExceptions

        ''' <summary>
        ''' Equality uses only ExpiryDate, CustomSerialNumber, CurrentDongleType and RegisterBlocks.
        ''' Two states that differ only in SerialNumber, presence, SystemDate, IsExpired, exceptions
        ''' or DateCreated compare equal.
        ''' </summary>
        Public Overloads Function Equals(other As KeyState) As Boolean Implements IEquatable(Of KeyState).Equals
            If other Is Nothing Then Return False
            If Me Is other Then Return True

            ' Nullable Equals treats two missing expiry dates as equal, and a missing date as
            ' unequal to any present one.
            If Not ExpiryDate.Equals(other.ExpiryDate) Then Return False
            If CustomSerialNumber <> other.CustomSerialNumber Then Return False
            If CurrentDongleType <> other.CurrentDongleType Then Return False

            ' Xor is True when exactly one dictionary is Nothing. If both are Nothing, the states
            ' are equal, because every other compared field already matched.
            If Me.RegisterBlocks Is Nothing Xor other.RegisterBlocks Is Nothing Then Return False
            If Me.RegisterBlocks Is Nothing Then Return True

            ' Equal counts, plus every key of this dictionary found in the other with the same
            ' value, means the contents match in any order. For example, {1:5, 2:7} equals {2:7,
            ' 1:5}.
            If Me.RegisterBlocks.Count <> other.RegisterBlocks.Count Then Return False
            Dim key As Integer
            Dim keyValuePair As KeyValuePair(Of Integer, UInt16)
            For Each keyValuePair In Me.RegisterBlocks
                key = keyValuePair.Key
                If Not other.RegisterBlocks.ContainsKey(key) OrElse other.RegisterBlocks(key) <> keyValuePair.Value Then Return False
            Next

            Return True
        End Function

        Public Overrides Function Equals(obj As Object) As Boolean
            If obj Is Nothing Then Return False
            If Not (TypeOf obj Is KeyState) Then Return False
            Return Equals(CType(obj, KeyState))
        End Function

        Public Overrides Function GetHashCode() As Integer
            Dim ret As Integer

            ' A missing ExpiryDate contributes 0 to the XOR.
            ret = If(ExpiryDate?.GetHashCode(), 0) Xor CustomSerialNumber.GetHashCode() Xor CurrentDongleType.GetHashCode()
            If RegisterBlocks IsNot Nothing Then ret = ret Xor RegisterBlocks.GetHashCode()

            Return ret
        End Function

        ''' <summary>
        ''' Builds one line per field from format strings. IsExpired, DateCreated and
        ''' DongleExceptions are not written.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As Text.StringBuilder
            Dim systemDateString As String
            Dim expiryDateString As String
            Dim dongleTypeName As String

            sb = New Text.StringBuilder

            sb.AppendFormat(q.fu.hby(4820), SerialNumber).AppendLine()
            sb.AppendFormat(q.fu.hby(4824), IsDonglePresent).AppendLine()
            ' A missing date becomes placeholder text. A present date uses the same format string
            ' as ExpiryDate below.
            systemDateString = If(Not SystemDate.HasValue, q.fu.hby(4048), SystemDate.Value.ToString(q.fu.hby(4612)))
            sb.AppendFormat(q.fu.hby(4828), systemDateString).AppendLine()

            expiryDateString = If(Not ExpiryDate.HasValue, q.fu.hby(4048), ExpiryDate.Value.ToString(q.fu.hby(4612)))
            sb.AppendFormat(q.fu.hby(4608), expiryDateString).AppendLine()

            sb.AppendFormat(q.fu.hby(4832), CustomSerialNumber).AppendLine()

            ' Starts with a fallback label, which stays for Undefined or any value not matched by
            ' the Select Case.
            dongleTypeName = q.fu.hby(4836)
            Select Case CurrentDongleType
                Case DongleType.Keylok3
                    dongleTypeName = q.fu.hby(4744)
                Case DongleType.Keylok2
                    dongleTypeName = q.fu.hby(4748)
                Case DongleType.Fortress
                    dongleTypeName = q.fu.hby(4840)
            End Select

            sb.AppendFormat(q.fu.hby(4844), dongleTypeName).AppendLine()

            ' A dictionary that is Nothing or empty still writes the count line, but with
            ' placeholder text instead of a number.
            If RegisterBlocks IsNot Nothing AndAlso RegisterBlocks.Count > 0 Then
                sb.AppendFormat(q.fu.hby(4848), RegisterBlocks.Count).AppendLine()
                For Each keyValuePair In RegisterBlocks
                    sb.AppendFormat(q.fu.hby(4852), keyValuePair.Key, keyValuePair.Value).AppendLine()
                Next
            Else
                sb.AppendFormat(q.fu.hby(4848), q.fu.hby(4856)).AppendLine()
            End If

            Return sb.ToString()
        End Function
    End Class
End Namespace
