Imports System.ComponentModel

Namespace Licensing.Dongle
    <LicenseProvider(GetType(LicenseProviderEx))>
    Public Class UserLicenseInformation
        Shared Sub New()
            LicenseManager.Validate(GetType(UserLicenseInformation))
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

        Public Function IsChecksumValid() As Boolean
            Dim currentChekSum As String

            currentChekSum = CalculateChecksum()

            Return String.Compare(currentChekSum, Me.CheckSum, True) = 0
        End Function

        Private Function GetCRC32(data As String) As Integer
            Dim crc As New ZaltaLor.Encryption.CRC32()

            Return crc.Calculate(data)
        End Function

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

        Public Function CalculateChecksum() As String
            Dim crc As Integer
            Dim data As String
            Dim formatString As String

            formatString = q.fu.hby(4896)
            data = String.Format(formatString, Me.Name, Me.Email, Me.Company, Me.PhoneNumber, Me.Country, Me.Distributor, Me.DongleSerialNumber, Me.MachineID)

            crc = GetCRC32(data)
            Return GetChecksumFromCRC(crc)
        End Function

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
