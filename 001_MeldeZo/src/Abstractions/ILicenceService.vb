' Declares the licence lifecycle operations (reading, validating, activating by key or as a demo,
' and releasing), each reporting its outcome through a LicenceOperationResult.
Imports MeldeZo.Models

Namespace Abstractions
    Public Interface ILicenceService
        Function ReadLocalLicence() As LicenceOperationResult
        Function ValidateLicence() As LicenceOperationResult
        Function ActivateLicence(ByVal activationKey As String) As LicenceOperationResult
        Function ActivateDemoLicence() As LicenceOperationResult
        Function ReleaseLicence(ByVal preserve As Boolean) As LicenceOperationResult
    End Interface
End Namespace
