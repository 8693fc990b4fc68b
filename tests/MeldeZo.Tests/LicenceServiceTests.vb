''' <summary>
''' LicenceService joined to the test's own store, hardware id and remote client, which write every
''' call to one shared log.
''' </summary>
Public Class LicenceServiceTests
    ''' <summary>
    ''' The store and the remote client write to this one list, so it records the order of calls
    ''' across both. The hardware fake does not log, so its id shows only inside other entries.
    ''' </summary>
    Private ReadOnly _log As New List(Of String)()
    ''' <summary>
    ''' Distinct numbers let the log and Assert.Same tell the stored snapshot from the one the
    ''' remote client returns.
    ''' </summary>
    Private ReadOnly _local As New LicenceSnapshot With {.Number = "LOCAL"}
    Private ReadOnly _remote As New LicenceSnapshot With {.Number = "REMOTE"}
    Private ReadOnly _store As New FakeStore(_log)
    Private ReadOnly _hardware As New FakeHardware()
    Private ReadOnly _cloud As New FakeCloud(_log)

    ''' <summary>
    ''' Both results are reset to success here, so a test that wants a failure must set it after
    ''' calling CreateService.
    ''' </summary>
    Private Function CreateService() As LicenceService
        _store.ReadResult = LicenceOperationResult.Succeeded(_local)
        _cloud.Result = LicenceOperationResult.Succeeded(_remote)
        Return New LicenceService(ValidOptions(), _store, _hardware, _cloud)
    End Function

    ''' <summary>
    ''' Each call returns a new options object, so a test can change one copy without touching the
    ''' others.
    ''' </summary>
    Private Shared Function ValidOptions() As LicenceCoreOptions
        Return New LicenceCoreOptions With {
            .LicenceFilePath = Path.Combine(Path.GetTempPath(), "licence.dat"),
            .ServiceUrl = "http://127.0.0.1:1/Controllers/ws/LicenceManagerService.asmx",
            .ApplicationVersion = "8.9.1.2"}
    End Function

    <Fact>
    Public Sub ReadLocalLicence_ReturnsTheStoredLicence()
        Dim result = CreateService().ReadLocalLicence()

        Assert.True(result.Success)
        Assert.Same(_local, result.Licence)
        ' A local read touches only the store and makes no remote call.
        Assert.Equal({"Read"}, _log)
    End Sub

    <Fact>
    Public Sub ValidateLicence_SavesTheRemoteLicence()
        Dim result = CreateService().ValidateLicence()

        Assert.True(result.Success)
        ' Validation reads first, sends the local licence with the hardware id and version, then
        ' saves and returns the remote licence rather than the local one.
        Assert.Equal({"Read", "Validate LOCAL HW-1 8.9.1.2", "Save REMOTE"}, _log)
        Assert.Same(_remote, result.Licence)
    End Sub

    <Fact>
    Public Sub ActivateLicence_SendsTheTrimmedKeyAndSaves()
        Dim result = CreateService().ActivateLicence("  KEY-42  ")

        Assert.True(result.Success)
        ' The key "  KEY-42  " is sent as "KEY-42". There is no Read entry, so activation never
        ' consults the store before saving.
        Assert.Equal({$"Activate KEY-42 HW-1 8.9.1.2 {Environment.MachineName}", "Save REMOTE"}, _log)
    End Sub

    <Fact>
    Public Sub ActivateLicence_BlankKeyIsRefusedLocally()
        Dim result = CreateService().ActivateLicence("   ")

        Assert.Equal(LicenceErrorCode.InvalidLocalData, result.ErrorCode)
        ' Neither the store nor the remote client was called. Whether the hardware id was read
        ' cannot be seen here, since that fake does not log.
        Assert.Empty(_log)
    End Sub

    <Fact>
    Public Sub ActivateDemoLicence_SavesTheRemoteLicence()
        Dim result = CreateService().ActivateDemoLicence()

        Assert.True(result.Success)
        ' Demo activation follows the same path as key activation: no read, one remote call, then
        ' a save of the remote licence.
        Assert.Equal({$"Demo HW-1 8.9.1.2 {Environment.MachineName}", "Save REMOTE"}, _log)
    End Sub

    <Fact>
    Public Sub ReleaseLicence_DeletesAfterRemoteSuccessWithTheSameFlag()
        Dim service = CreateService()

        Assert.True(service.ReleaseLicence(True).Success)
        ' The same preserve flag goes to the remote release and to the local delete, and the
        ' delete comes only after the release.
        Assert.Equal({"Read", "Release LOCAL HW-1 True", "Delete True"}, _log)
        _log.Clear()
        Assert.True(service.ReleaseLicence(False).Success)
        Assert.Equal({"Read", "Release LOCAL HW-1 False", "Delete False"}, _log)
    End Sub

    <Fact>
    Public Sub FailedRead_IsReturnedWithoutRemoteCall()
        Dim service = CreateService()
        Dim missing = LicenceOperationResult.Failed(LicenceErrorCode.LicenceNotFound, "absent")
        _store.ReadResult = missing

        ' Assert.Same requires the store's failure to be returned as the very same object; the log
        ' then shows reads only.
        Assert.Same(missing, service.ValidateLicence())
        Assert.Same(missing, service.ReleaseLicence(False))
        Assert.Equal({"Read", "Read"}, _log)
    End Sub

    <Fact>
    Public Sub BlankHardwareId_GivesHardwareMismatchBeforeRemoteCall()
        Dim service = CreateService()
        ' A hardware id of only spaces counts as blank. The Read entry shows that the store is
        ' read before the hardware id is checked.
        _hardware.Id = " "

        Assert.Equal(LicenceErrorCode.HardwareMismatch, service.ValidateLicence().ErrorCode)
        Assert.Equal({"Read"}, _log)
    End Sub

    <Fact>
    Public Sub RemoteFailure_IsReturnedAndNothingIsSavedOrDeleted()
        Dim service = CreateService()
        Dim refused = LicenceOperationResult.Failed(LicenceErrorCode.ServiceRejected, "refusé")
        _cloud.Result = refused

        Assert.Same(refused, service.ValidateLicence())
        Assert.Same(refused, service.ActivateLicence("KEY-42"))
        Assert.Same(refused, service.ActivateDemoLicence())
        Assert.Same(refused, service.ReleaseLicence(True))
        ' Each remote failure is returned as the same object, and no operation saves or deletes
        ' after it.
        Assert.DoesNotContain(_log, Function(entry) entry.StartsWith("Save") OrElse entry.StartsWith("Delete"))
    End Sub

    <Fact>
    Public Sub Constructor_ValidatesTheOptions()
        Dim blankPath = ValidOptions()
        blankPath.LicenceFilePath = " "
        Dim relativeUrl = ValidOptions()
        relativeUrl.ServiceUrl = "ws/LicenceManagerService.asmx"
        Dim zeroTimeout = ValidOptions()
        zeroTimeout.RequestTimeoutMilliseconds = 0
        Dim zeroGrace = ValidOptions()
        zeroGrace.OfflineGraceHours = 0

        ' A zero timeout is refused, but a zero grace period is accepted. ThrowsAny also accepts
        ' derived types such as ArgumentNullException or ArgumentOutOfRangeException.
        For Each invalid In {blankPath, relativeUrl, zeroTimeout}
            Assert.ThrowsAny(Of ArgumentException)(Function() New LicenceService(invalid, _store, _hardware, _cloud))
        Next
        Assert.NotNull(New LicenceService(zeroGrace, _store, _hardware, _cloud))
    End Sub

    <Fact>
    Public Sub OperationResult_RefusesSuccessWithoutLicenceAndFailureWithoutCode()
        ' The two factories guard the result invariants: a success always carries a licence, and a
        ' failure always carries a code other than None.
        Assert.Throws(Of ArgumentNullException)(Function() LicenceOperationResult.Succeeded(Nothing))
        Assert.Throws(Of ArgumentException)(Function() LicenceOperationResult.Failed(LicenceErrorCode.None, "aucun"))
    End Sub

    Private NotInheritable Class FakeStore
        Implements ILicenceStore

        Private ReadOnly _log As List(Of String)
        Public Property ReadResult As LicenceOperationResult

        Public Sub New(log As List(Of String))
            _log = log
        End Sub

        Public Function Read() As LicenceOperationResult Implements ILicenceStore.Read
            _log.Add("Read")
            Return ReadResult
        End Function

        Public Function Save(licence As LicenceSnapshot) As LicenceOperationResult Implements ILicenceStore.Save
            _log.Add("Save " & licence.Number)
            Return LicenceOperationResult.Succeeded(licence)
        End Function

        Public Function Delete(preserve As Boolean) As LicenceOperationResult Implements ILicenceStore.Delete
            _log.Add("Delete " & preserve.ToString())
            ' Delete always succeeds with a new empty snapshot; the tests check only Success.
            Return LicenceOperationResult.Succeeded(New LicenceSnapshot())
        End Function
    End Class

    Private NotInheritable Class FakeHardware
        Implements IHardwareIdProvider

        ''' <summary>
        ''' The default "HW-1" is the hardware id that the expected log lines contain.
        ''' </summary>
        Public Property Id As String = "HW-1"

        Public Function GetHardwareId() As String Implements IHardwareIdProvider.GetHardwareId
            Return Id
        End Function
    End Class

    Private NotInheritable Class FakeCloud
        Implements ICloudLicenceClient

        Private ReadOnly _log As List(Of String)
        ''' <summary>
        ''' One result is shared by all four remote operations, so a single failure set in a test
        ''' covers them all.
        ''' </summary>
        Public Property Result As LicenceOperationResult

        Public Sub New(log As List(Of String))
            _log = log
        End Sub

        Public Function ValidateLicence(licence As LicenceSnapshot, hardwareId As String, applicationVersion As String) As LicenceOperationResult Implements ICloudLicenceClient.ValidateLicence
            _log.Add($"Validate {licence.Number} {hardwareId} {applicationVersion}")
            Return Result
        End Function

        Public Function ActivateLicence(activationKey As String, hardwareId As String, applicationVersion As String, machineName As String) As LicenceOperationResult Implements ICloudLicenceClient.ActivateLicence
            _log.Add($"Activate {activationKey} {hardwareId} {applicationVersion} {machineName}")
            Return Result
        End Function

        Public Function ActivateDemoLicence(hardwareId As String, applicationVersion As String, machineName As String) As LicenceOperationResult Implements ICloudLicenceClient.ActivateDemoLicence
            _log.Add($"Demo {hardwareId} {applicationVersion} {machineName}")
            Return Result
        End Function

        Public Function ReleaseLicence(licence As LicenceSnapshot, hardwareId As String, preserve As Boolean) As LicenceOperationResult Implements ICloudLicenceClient.ReleaseLicence
            _log.Add($"Release {licence.Number} {hardwareId} {preserve}")
            Return Result
        End Function
    End Class
End Class
