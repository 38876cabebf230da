' Describes a license check offering designer and analyzer availability tests, a system validity
' test, an error message and API initialisation.
Namespace Licensing.Interfaces
    Public Interface IVulcanLicense

        Function IsValidDesignerLicenseAvailable() As Boolean
        Function IsValidAnalyzerLicenseAvailable() As Boolean
        Function IsSystemValid() As Boolean
        ReadOnly Property ErrorMessage As String
        Sub InitializeAPI()

    End Interface
End Namespace
