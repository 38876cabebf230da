' Packs a LicenseFileType as a single integer and rebuilds it from that integer. On loading, the
' integer is checked against the LicenseType enumeration before the object is constructed. The
' shared constructor runs the license check before the type is first used.
Imports System.ComponentModel
Imports ZaltaLor.Common.files

Namespace Serialization
    <LicenseProvider(GetType(enc))>
    Public Class LicenseFileTypeDP

        Shared Sub New()
            LicenseManager.Validate(GetType(LicenseFileTypeDP))
        End Sub

        Public Property UserLicenseType As Integer


        Public Shared Function GetDataPackage(lft As LicenseFileType) As LicenseFileTypeDP
            Dim answer As LicenseFileTypeDP

            answer = New LicenseFileTypeDP
            With answer
                ' The license type is carried as a plain integer, so the package holds no enum
                ' type of its own.
                .UserLicenseType = lft.UserLicenseType
            End With

            Return answer
        End Function

        Public Shared Function LoadFromDataPackage(dataPackage As LicenseFileTypeDP) As LicenseFileType
            Dim answer As LicenseFileType

            If dataPackage Is Nothing Then Return Nothing

            Dim license As LicenseFileType.LicenseType
            ' Any integer that is not a defined LicenseType member becomes None, so no
            ' undefined enum value gets through.
            license = If([Enum].IsDefined(GetType(LicenseFileType.LicenseType), dataPackage.UserLicenseType),
                         dataPackage.UserLicenseType, LicenseFileType.LicenseType.None)

            ' The object is built through its constructor from the checked value, never from the
            ' raw package integer.
            answer = New LicenseFileType(license)


            Return answer
        End Function

        Public Shared Function GetAcceptableTypeNames() As String()
            Return New String() {
                ""
                }
        End Function
    End Class
End Namespace
