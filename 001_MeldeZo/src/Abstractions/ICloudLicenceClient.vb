' Declares the remote licence operations that LicenceService delegates to; each reports its
' outcome as a LicenceOperationResult, whose licence, on success, the service then saves locally.
Imports MeldeZo.Models

Namespace Abstractions
''' <summary>
''' Abstraction du service distant de licence.
''' </summary>
Public Interface ICloudLicenceClient
    Function ValidateLicence(licence As LicenceSnapshot, hardwareId As String, applicationVersion As String) As LicenceOperationResult
    Function ActivateLicence(activationKey As String, hardwareId As String, applicationVersion As String, machineName As String) As LicenceOperationResult
    Function ActivateDemoLicence(hardwareId As String, applicationVersion As String, machineName As String) As LicenceOperationResult
    ''' <summary>
    ''' LicenceService passes the same preserve flag on to the store's Delete once this call
    ''' succeeds.
    ''' </summary>
    Function ReleaseLicence(licence As LicenceSnapshot, hardwareId As String, preserve As Boolean) As LicenceOperationResult
End Interface
End Namespace
