''' <summary>
''' STAND-IN for the remote licence service, which can't be reached here: every call is refused
''' with ServiceRejected. No key, setting or date makes a call succeed.
''' </summary>
Public NotInheritable Class RefusingCloudLicenceClient
    Implements ICloudLicenceClient

    Private Shared Function Refuse() As LicenceOperationResult
        Return LicenceOperationResult.Failed(LicenceErrorCode.ServiceRejected, "Le service de licence n'est pas joignable ici (remplaçant).")
    End Function

    Public Function ValidateLicence(licence As LicenceSnapshot, hardwareId As String, applicationVersion As String) As LicenceOperationResult Implements ICloudLicenceClient.ValidateLicence
        Return Refuse()
    End Function

    Public Function ActivateLicence(activationKey As String, hardwareId As String, applicationVersion As String, machineName As String) As LicenceOperationResult Implements ICloudLicenceClient.ActivateLicence
        Return Refuse()
    End Function

    Public Function ActivateDemoLicence(hardwareId As String, applicationVersion As String, machineName As String) As LicenceOperationResult Implements ICloudLicenceClient.ActivateDemoLicence
        Return Refuse()
    End Function

    Public Function ReleaseLicence(licence As LicenceSnapshot, hardwareId As String, preserve As Boolean) As LicenceOperationResult Implements ICloudLicenceClient.ReleaseLicence
        Return Refuse()
    End Function
End Class
