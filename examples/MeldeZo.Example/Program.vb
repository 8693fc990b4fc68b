''' <summary>
''' A caller of MeldeZo: lists the published versions, then runs each LicenceService job with its
''' own in-memory store, a hardware id from the machine name and the refusing remote stand-in.
''' Usage: MeldeZo.Example SERVICE_URL ACTIVATION_KEY
''' </summary>
Module Program
    Function Main(args As String()) As Integer
        ' Exactly two arguments are required; exit code 2 marks a usage error, and 0 is returned
        ' once every call has printed its result.
        If args.Length <> 2 Then
            Console.Error.WriteLine("usage: MeldeZo.Example SERVICE_URL ACTIVATION_KEY")
            Return 2
        End If

        ' Main is synchronous, so the async query is awaited by blocking on it; an exception from
        ' it is not caught and ends the program before any licence call runs.
        Dim versions = New AvailableVersionService(args(0)).GetAvailableVersionsAsync(CancellationToken.None).GetAwaiter().GetResult()
        PrintChannel("Official", versions.OfficialAvailable, versions.OfficialVersion, versions.OfficialVersionDateUtc)
        PrintChannel("Preview", versions.PreversionAvailable, versions.PreversionVersion, versions.PreversionVersionDateUtc)

        ' ApplicationVersion is this assembly's version. LicenceServiceTests shows LicenceService
        ' passing it to the remote client together with the hardware id.
        Dim options As New LicenceCoreOptions With {
            .LicenceFilePath = Path.Combine(Path.GetTempPath(), "MeldeZo.Example", "licence.dat"),
            .ServiceUrl = args(0),
            .ApplicationVersion = GetType(Program).Assembly.GetName().Version.ToString()}
        ' All the calls below share one service and one store, and the store starts empty.
        ' RefusingCloudLicenceClient fails every remote call, and LicenceServiceTests shows that
        ' LicenceService saves only after a remote success. So nothing is ever stored: the read
        ' gives LicenceNotFound, validation and release return that read failure without a remote
        ' call, and the key and demo activations give ServiceRejected.
        Dim service As New LicenceService(options, New MemoryLicenceStore(), New MachineNameHardwareIdProvider(), New RefusingCloudLicenceClient())
        PrintResult("ReadLocalLicence", service.ReadLocalLicence())
        PrintResult("ValidateLicence", service.ValidateLicence())
        ' LicenceServiceTests shows a key of only spaces being refused with InvalidLocalData
        ' before any store or remote call; this line shows what a key with no characters at all
        ' gives.
        PrintResult("ActivateLicence(empty key)", service.ActivateLicence(String.Empty))
        PrintResult("ActivateLicence(key)", service.ActivateLicence(args(1)))
        PrintResult("ActivateDemoLicence", service.ActivateDemoLicence())
        PrintResult("ReleaseLicence(False)", service.ReleaseLicence(False))
        Return 0
    End Function

    Private Sub PrintChannel(name As String, available As Boolean, version As Version, dateUtc As DateTime?)
        ' version and dateUtc are formatted only when available is True; the date prints as
        ' year-month-day with a 24-hour time.
        Console.WriteLine(If(available, $"{name}: {version} published {dateUtc:yyyy-MM-dd HH:mm} UTC", $"{name}: not available"))
    End Sub

    Private Sub PrintResult(name As String, result As LicenceOperationResult)
        Console.WriteLine($"{name}: Success={result.Success} ErrorCode={result.ErrorCode} Message={result.Message}")
    End Sub

    Private NotInheritable Class MemoryLicenceStore
        Implements ILicenceStore

        ''' <summary>
        ''' This field is the store's only state: Nothing means no licence is kept, which is also
        ''' how a new store starts.
        ''' </summary>
        Private _licence As LicenceSnapshot

        Public Function Read() As LicenceOperationResult Implements ILicenceStore.Read
            Return Found(_licence)
        End Function

        Public Function Save(licence As LicenceSnapshot) As LicenceOperationResult Implements ILicenceStore.Save
            _licence = licence
            Return LicenceOperationResult.Succeeded(licence)
        End Function

        ''' <summary>
        ''' preserve is ignored here. The slot is always emptied, and the result carries the removed
        ''' licence, or LicenceNotFound when nothing was kept.
        ''' </summary>
        Public Function Delete(preserve As Boolean) As LicenceOperationResult Implements ILicenceStore.Delete
            Dim removed = _licence
            _licence = Nothing
            Return Found(removed)
        End Function

        ''' <summary>
        ''' Succeeded throws on Nothing, as LicenceServiceTests shows, so an empty slot has to be
        ''' turned into a LicenceNotFound failure first.
        ''' </summary>
        Private Shared Function Found(licence As LicenceSnapshot) As LicenceOperationResult
            If licence Is Nothing Then Return LicenceOperationResult.Failed(LicenceErrorCode.LicenceNotFound, "Aucune licence enregistrée.")
            Return LicenceOperationResult.Succeeded(licence)
        End Function
    End Class

    Private NotInheritable Class MachineNameHardwareIdProvider
        Implements IHardwareIdProvider

        ''' <summary>
        ''' The machine name is used as the hardware id. The service also sends
        ''' Environment.MachineName as a separate argument on activation, so both arguments carry
        ''' the same text here.
        ''' </summary>
        Public Function GetHardwareId() As String Implements IHardwareIdProvider.GetHardwareId
            Return Environment.MachineName
        End Function
    End Class
End Module
