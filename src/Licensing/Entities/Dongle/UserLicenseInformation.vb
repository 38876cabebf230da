Imports System.ComponentModel

Namespace Licensing.Entities.Dongle
    ''' <summary>
    ''' The attribute supplies the provider that LicenseManager.Validate checks in the shared
    ''' constructor.
    ''' </summary>
    <LicenseProvider(GetType(LicenseProviderEx))>
    Public Class UserLicenseInformation
        ''' <summary>
        ''' Runs once on first use of the type. A validation failure throws, so the type cannot be
        ''' used.
        ''' </summary>
        Shared Sub New()
            LicenseManager.Validate(GetType(UserLicenseInformation))
        End Sub

        ''' <summary>
        ''' Reads the user block that ToString writes: one field a line after its label, in the
        ''' order Name, Email, Company, PhoneNumber, Country, Distributor, DongleSerialNumber,
        ''' MachineID, CheckSum. Missing lines leave their fields empty.
        ''' </summary>
        Public Sub New(ByVal text As String)
            Dim labels As Integer() = {4900, 4904, 4908, 4912, 4916, 4920, 4924, 4892, 4928}
            ' Splits only on Environment.NewLine. Text with other line endings stays one line and
            ' fills only Name. A Nothing argument throws.
            Dim lines As String() = text.Split(New String() {Environment.NewLine}, StringSplitOptions.None)
            Dim values(labels.Length - 1) As String
            For i As Integer = 0 To labels.Length - 1
                ' Each value is found by skipping as many characters as its label is long, not by
                ' matching the label text. For example, a 12-character line under a 6-character
                ' label yields its last 6 characters, trimmed. Min returns an empty string for
                ' lines shorter than the label.
                values(i) = If(i < lines.Length, lines(i).Substring(System.Math.Min(q.fu.hby(labels(i)).Length, lines(i).Length)).Trim(), "")
            Next
            Name = values(0) : Email = values(1) : Company = values(2) : PhoneNumber = values(3) : Country = values(4)
            Distributor = values(5) : DongleSerialNumber = values(6) : MachineID = values(7) : CheckSum = values(8)
        End Sub

        Public Property Name As String
        Public Property Email As String
        Public Property Company As String
        Public Property PhoneNumber As String
        Public Property Country As String
        Public Property Distributor As String
        Public Property DongleSerialNumber As String
        Public Property CheckSum As String
        Public Property MachineID As String

        ''' <summary>
        ''' Recomputes the checksum from the current fields and compares it with CheckSum, ignoring
        ''' case. Editing any field except CheckSum and MachineID-free text changes the result.
        ''' </summary>
        Public Function IsChecksumValid() As Boolean
            Dim currentChekSum As String

            currentChekSum = CalculateChecksum()

            Return String.Compare(currentChekSum, Me.CheckSum, True) = 0
        End Function

        Private Function GetCRC32(data As String) As Integer
            Dim crc As New ZaltaLor.Encryption.CRC32()

            Return crc.Calculate(data)
        End Function

        ''' <summary>
        ''' The CRC is converted to Base32. b1 takes characters 0-2 and b2 starts at index 2 with
        ''' length minus 3 characters. For "ABCDEFG", b1 is "ABC" and b2 is "CDEF". Changing this
        ''' split changes every checksum produced. A string shorter than 3 characters throws.
        ''' </summary>
        Private Function GetChecksumFromCRC(crc As Integer) As String
            Dim formatString As String
            Dim cs As String
            Dim b1, b2 As String

            formatString = q.fu.hby(4532)

            cs = ZaltaLor.Common.[String].Convert.ToBase32String(crc, False)

            b1 = cs.Substring(0, 3)
            b2 = cs.Substring(2, cs.Length - 3)

            cs = String.Format(formatString, b1, b2)

            Return cs
        End Function

        ''' <summary>
        ''' Eight fields are formatted into one string, in this order and without CheckSum. That
        ''' string is hashed with CRC32 and then encoded. Reordering the fields changes every
        ''' checksum.
        ''' </summary>
        Public Function CalculateChecksum() As String
            Dim crc As Integer
            Dim data As String
            Dim formatString As String

            formatString = q.fu.hby(4896)
            data = String.Format(formatString, Me.Name, Me.Email, Me.Company, Me.PhoneNumber, Me.Country, Me.Distributor, Me.DongleSerialNumber, Me.MachineID)

            crc = GetCRC32(data)
            Return GetChecksumFromCRC(crc)
        End Function

        ''' <summary>
        ''' Writes nine labelled lines in the order the constructor reads them, with no line break
        ''' after the last. Calling Trim on a field that is Nothing throws. Instances built by the
        ''' constructor always have non-Nothing fields.
        ''' </summary>
        Public Overrides Function ToString() As String
            Dim sb As New Text.StringBuilder()

            sb.AppendLine(q.fu.hby(4900) + Me.Name.Trim())
            sb.AppendLine(q.fu.hby(4904) + Me.Email.Trim())
            sb.AppendLine(q.fu.hby(4908) + Me.Company.Trim())
            sb.AppendLine(q.fu.hby(4912) + Me.PhoneNumber.Trim())
            sb.AppendLine(q.fu.hby(4916) + Me.Country.Trim())
            sb.AppendLine(q.fu.hby(4920) + Me.Distributor.Trim())
            sb.AppendLine(q.fu.hby(4924) + Me.DongleSerialNumber.Trim())
            sb.AppendLine(q.fu.hby(4892) + Me.MachineID.Trim())
            sb.Append(q.fu.hby(4928) + Me.CheckSum.Trim())

            Return sb.ToString()
        End Function

        ''' <summary>
        ''' Leaves out the MachineID line, so the lines differ from ToString's layout. When
        ''' includeChecksum is False, the text ends with the line break after the serial line.
        ''' </summary>
        Public Overloads Function ToString(includeChecksum As Boolean) As String
            Dim sb As New Text.StringBuilder()

            sb.AppendLine(q.fu.hby(4900) + Me.Name.Trim())
            sb.AppendLine(q.fu.hby(4904) + Me.Email.Trim())
            sb.AppendLine(q.fu.hby(4908) + Me.Company.Trim())
            sb.AppendLine(q.fu.hby(4912) + Me.PhoneNumber.Trim())
            sb.AppendLine(q.fu.hby(4916) + Me.Country.Trim())
            sb.AppendLine(q.fu.hby(4920) + Me.Distributor.Trim())
            sb.AppendLine(q.fu.hby(4924) + Me.DongleSerialNumber.Trim())
            If includeChecksum Then sb.Append(q.fu.hby(4928) + Me.CheckSum.Trim())

            Return sb.ToString()
        End Function
    End Class
End Namespace
