''' <summary>
''' PrepareInstallerAsync against an HTTPS server on localhost, whose self-signed certificate the
''' test host trusts through SSL_CERT_FILE (see README). The cache lives under a temporary
''' XDG_DATA_HOME, which is where LocalApplicationData points on Linux.
''' </summary>
Public Class BootstrapDownloadServiceTests
    Implements IDisposable

    ''' <summary>
    ''' Field initializers run before the constructor body, so this directory exists before
    ''' XDG_DATA_HOME points at it. xUnit builds a new instance for each test, so each test gets its
    ''' own empty data home.
    ''' </summary>
    Private ReadOnly _dataHome As String = Directory.CreateTempSubdirectory("ds8setup-tests-").FullName
    Private ReadOnly _app As WebApplication
    Private ReadOnly _manifestUrl As String
    Private _manifestJson As String
    Private _archive As Byte()

    Public Sub New()
        ' The variable is set for the whole process and before any BootstrapDownloadService is
        ' built, so its cache resolves under _dataHome.
        Environment.SetEnvironmentVariable("XDG_DATA_HOME", _dataHome)
        Dim certificate = X509Certificate2.CreateFromPemFile(
            Path.Combine(AppContext.BaseDirectory, "localhost.pem"),
            Path.Combine(AppContext.BaseDirectory, "localhost.key"))
        Dim builder = WebApplication.CreateSlimBuilder()
        builder.Logging.ClearProviders()
        ' Port 0 lets the OS pick a free loopback port; the port actually bound is read back from
        ' _app.Urls below.
        builder.WebHost.ConfigureKestrel(
            Sub(options) options.Listen(IPAddress.Loopback, 0, Sub(listen) listen.UseHttps(certificate)))
        _app = builder.Build()
        ' Run installs a terminal handler, so every request on any path reaches Serve.
        _app.Run(AddressOf Serve)
        _app.StartAsync().GetAwaiter().GetResult()
        ' Only the port is taken from the bound address; Serve never checks the rest of this path.
        _manifestUrl = $"https://localhost:{New Uri(_app.Urls.First()).Port}/SETUP/DS8InstallerManifest.json"
    End Sub

    Private Function Serve(context As HttpContext) As Task
        ' A path ending in .zip gets the archive and every other path gets the manifest. Publish
        ' must run before any request, or both fields are still Nothing.
        Dim body = If(context.Request.Path.Value.EndsWith(".zip"), _archive, Encoding.UTF8.GetBytes(_manifestJson))
        context.Response.ContentLength = body.Length
        Return context.Response.Body.WriteAsync(body, 0, body.Length)
    End Function

    ''' <summary>
    ''' Serves a zip of the given entries and a manifest that declares it; declaredSize and
    ''' declaredSha256 replace the true values when given, and a key left out of keys is dropped.
    ''' </summary>
    Private Sub Publish(entries As String(), Optional declaredSize As Long? = Nothing, Optional declaredSha256 As String = Nothing,
                        Optional keys As String = "version archiveUrl sha256 sizeBytes executable")
        ' leaveOpen True lets the ZipArchive be disposed first, which writes out the complete
        ' archive, while the buffer stays readable for ToArray.
        Using buffer As New MemoryStream()
            Using zip As New ZipArchive(buffer, ZipArchiveMode.Create, True)
                For Each entryName In entries
                    Using writer As New StreamWriter(zip.CreateEntry(entryName).Open())
                        ' Each entry holds "MZ " and its own name, so the test that extracts the
                        ' installer can tell which entry it got.
                        writer.Write("MZ " & entryName)
                    End Using
                Next
            End Using
            _archive = buffer.ToArray()
        End Using

        ' Values are already JSON literals: the strings carry their own quotes and sizeBytes is a
        ' bare number. For example, a 150-byte archive gives "sizeBytes":150.
        Dim values As New Dictionary(Of String, String) From {
            {"version", """8.9.1.2"""},
            {"archiveUrl", """https://localhost/SETUP/ISUpdateBootstrap.zip"""},
            {"sha256", """" & If(declaredSha256, Convert.ToHexString(SHA256.HashData(_archive))) & """"},
            {"sizeBytes", If(declaredSize, _archive.Length).ToString()},
            {"executable", """Bin/ISUpdate.exe"""}}
        _manifestJson = "{" & String.Join(",", keys.Split(" "c).Select(Function(key) $"""{key}"":{values(key)}")) & "}"
    End Sub

    Private Function Prepare() As BootstrapResult
        Using service As New BootstrapDownloadService(_manifestUrl)
            Return service.PrepareInstallerAsync(Nothing, CancellationToken.None).GetAwaiter().GetResult()
        End Using
    End Function

    Private ReadOnly Property CacheRoot As String
        Get
            ' This must match where the service puts its cache; the checks on
            ' result.SessionDirectory and on an empty or absent cache all rely on it.
            Return Path.Combine(_dataHome, "ExampleVendor", "DS8Setup", "Cache")
        End Get
    End Property

    <Fact>
    Public Sub PrepareInstallerAsync_ExtractsTheVerifiedInstaller()
        Publish({"Bin/ISUpdate.exe", "Bin/ISUpdate.dll"})

        Dim result = Prepare()

        Assert.Equal("8.9.1.2", result.Version)
        ' Combining with "" adds a trailing separator, so a sibling folder whose name only starts
        ' with "Cache" would not pass.
        Assert.StartsWith(Path.Combine(CacheRoot, ""), result.SessionDirectory)
        Assert.Equal(Path.Combine(result.SessionDirectory, "Installer", "Bin", "ISUpdate.exe"), result.InstallerPath)
        Assert.Equal("MZ Bin/ISUpdate.exe", File.ReadAllText(result.InstallerPath))
    End Sub

    <Fact>
    Public Sub WrongSha256_IsRefusedAndLeavesNoSessionDirectory()
        ' The declared hash has the length of a SHA-256 hex digest but differs from the archive's
        ' digest, so only the comparison can fail.
        Publish({"Bin/ISUpdate.exe"}, declaredSha256:=New String("0"c, 64))

        Assert.Throws(Of InvalidDataException)(Sub() Prepare())
        ' GetDirectories throws if CacheRoot is missing, so this requires the cache folder to
        ' exist after the refusal and the session folder inside it to be gone.
        Assert.Empty(Directory.GetDirectories(CacheRoot))
    End Sub

    <Fact>
    Public Sub EntryClimbingOutOfTheExtractionFolder_IsRefused()
        Publish({"Bin/ISUpdate.exe", "../../escaped.exe"})

        Assert.Throws(Of InvalidDataException)(Sub() Prepare())
        ' This check is stricter than the hash case: no file may be left either, including an
        ' escaped entry written inside the cache.
        Assert.Empty(Directory.GetFileSystemEntries(CacheRoot))
    End Sub

    <Fact>
    Public Sub ArchiveSizeDifferentFromTheManifest_IsRefused()
        ' The declared size of 1 byte cannot match the real archive, whose entries alone take
        ' more.
        Publish({"Bin/ISUpdate.exe"}, declaredSize:=1)

        Assert.Throws(Of InvalidDataException)(Sub() Prepare())
    End Sub

    <Fact>
    Public Sub ManifestWithoutARequiredKey_IsRefused()
        ' Dropping executable must fail while the manifest is read. The next check shows the cache
        ' root is not created by then.
        Publish({"Bin/ISUpdate.exe"}, keys:="version archiveUrl sha256 sizeBytes")

        Assert.Throws(Of SerializationException)(Sub() Prepare())
        Assert.False(Directory.Exists(CacheRoot))
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' The server is stopped before its data home is deleted. XDG_DATA_HOME stays set until the
        ' next instance overrides it.
        _app.DisposeAsync().AsTask().GetAwaiter().GetResult()
        Directory.Delete(_dataHome, True)
    End Sub
End Class
