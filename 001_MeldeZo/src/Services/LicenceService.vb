' Coordinates licence operations across the local store, the hardware id provider and the remote
' client, returning the first failing result unchanged. Validation and release start from the
' stored licence. Activation, demo activation and validation save the licence returned by the
' remote call, and release deletes local data only after the remote release succeeds.
Imports System
Imports MeldeZo.Abstractions
Imports MeldeZo.Models

Namespace Services
Public NotInheritable Class LicenceService
    Implements ILicenceService

    Private ReadOnly _options As LicenceCoreOptions
    Private ReadOnly _store As ILicenceStore
    Private ReadOnly _hardwareIdProvider As IHardwareIdProvider
    Private ReadOnly _cloudClient As ICloudLicenceClient

    Public Sub New(
        options As LicenceCoreOptions,
        store As ILicenceStore,
        hardwareIdProvider As IHardwareIdProvider,
        cloudClient As ICloudLicenceClient)

        If options Is Nothing Then Throw New ArgumentNullException(NameOf(options))
        If store Is Nothing Then Throw New ArgumentNullException(NameOf(store))
        If hardwareIdProvider Is Nothing Then Throw New ArgumentNullException(NameOf(hardwareIdProvider))
        If cloudClient Is Nothing Then Throw New ArgumentNullException(NameOf(cloudClient))

        ' Validate throws before any field is assigned, so invalid options prevent the service
        ' from being built at all.
        options.Validate()
        _options = options
        _store = store
        _hardwareIdProvider = hardwareIdProvider
        _cloudClient = cloudClient
    End Sub

    Public Function ReadLocalLicence() As LicenceOperationResult Implements ILicenceService.ReadLocalLicence
        Return _store.Read()
    End Function

    ''' <summary>
    ''' Valide la licence.
    ''' </summary>
    Public Function ValidateLicence() As LicenceOperationResult Implements ILicenceService.ValidateLicence
        Dim readResult = _store.Read()
        If Not readResult.Success Then
            ' A store failure, such as an unreadable file, is returned as is and the remote
            ' service is never contacted.
            Return readResult
        End If

        Dim hardwareId = _hardwareIdProvider.GetHardwareId()
        ' Only validation checks the hardware id for blankness; activation and release pass
        ' whatever the provider returns.
        If String.IsNullOrWhiteSpace(hardwareId) Then
            Return LicenceOperationResult.Failed(LicenceErrorCode.HardwareMismatch, "L'identifiant matériel est indisponible.")
        End If

        Dim cloudResult = _cloudClient.ValidateLicence(
            readResult.Licence,
            hardwareId,
            _options.ApplicationVersion)
        If Not cloudResult.Success Then
            Return cloudResult
        End If

        ' The save result is what gets returned, so a failed save is reported as failure even
        ' after a successful remote validation.
        Return _store.Save(cloudResult.Licence)
    End Function

    ''' <summary>
    ''' Active une licence à partir d'une clé d'activation.
    ''' </summary>
    Public Function ActivateLicence(activationKey As String) As LicenceOperationResult Implements ILicenceService.ActivateLicence
        If String.IsNullOrWhiteSpace(activationKey) Then
            ' A blank key is rejected locally as InvalidLocalData, without any remote call.
            Return LicenceOperationResult.Failed(LicenceErrorCode.InvalidLocalData, "La clé d'activation est obligatoire.")
        End If

        ' The key is trimmed first, so " ABC " is sent as "ABC".
        Dim cloudResult = _cloudClient.ActivateLicence(activationKey.Trim(), _hardwareIdProvider.GetHardwareId(), _options.ApplicationVersion, Environment.MachineName)
        If Not cloudResult.Success Then
            Return cloudResult
        End If

        Return _store.Save(cloudResult.Licence)
    End Function

    Public Function ActivateDemoLicence() As LicenceOperationResult Implements ILicenceService.ActivateDemoLicence
        Dim cloudResult = _cloudClient.ActivateDemoLicence(_hardwareIdProvider.GetHardwareId(), _options.ApplicationVersion, Environment.MachineName)
        If Not cloudResult.Success Then
            Return cloudResult
        End If

        Return _store.Save(cloudResult.Licence)
    End Function

    Public Function ReleaseLicence(preserve As Boolean) As LicenceOperationResult Implements ILicenceService.ReleaseLicence
        Dim readResult = _store.Read()
        If Not readResult.Success Then
            Return readResult
        End If

        Dim cloudResult = _cloudClient.ReleaseLicence(readResult.Licence, _hardwareIdProvider.GetHardwareId(), preserve)
        If Not cloudResult.Success Then
            Return cloudResult
        End If

        ' Local data is deleted only after the remote release succeeds. If that call fails, the
        ' stored licence is kept.
        Return _store.Delete(preserve)
    End Function
End Class
End Namespace
