' Fetches a small JSON manifest over HTTPS, checks it, downloads the archive it describes into a
' new per-session cache folder, checks the archive's exact size and SHA-256, extracts it under
' path, count and size limits, and returns the path of the declared executable.
' PrepareInstallerAsync drives this sequence in a fixed order, and each step depends on the one
' before it having succeeded. One HttpClient is built in the constructor, shared by both downloads
' and released by Dispose. Shared cleanup helpers remove leftovers of earlier or interrupted runs,
' recording and swallowing deletion errors instead of throwing. If preparation fails, the session
' folder is deleted before the exception propagates.
Imports System.Globalization
Imports System.IO
Imports System.IO.Compression
Imports System.Net
Imports System.Net.Http
Imports System.Net.Http.Headers
Imports System.Reflection
Imports System.Runtime.Serialization.Json
Imports System.Security.Cryptography
Imports System.Text.RegularExpressions
Imports System.Threading
Imports DS8Setup.Models

Namespace Services
    ''' <summary>
    ''' Downloads, verifies, and prepares the ISUpdate bootstrap.
    ''' </summary>
    Public NotInheritable Class BootstrapDownloadService
        Implements IDisposable

        ''' <summary>
        ''' Manifest address for the default channel; the archive address is always derived from
        ''' whichever manifest address the instance was built with, not read from the manifest.
        ''' </summary>
        Public Const DefaultManifestUrl As String =
            "https://downloads.example/SETUP/DS8InstallerManifest.json"

        ''' <summary>
        ''' Alternate channel in its own folder, so the archive derived from it is looked for in
        ''' that same folder.
        ''' </summary>
        Public Const PreversionManifestUrl As String =
            "https://downloads.example/SETUP/PREVERSION/DS8InstallerManifest.json"

        ''' <summary>
        ''' 64 KiB (65,536 bytes) cap on the manifest body, enforced against Content-Length and
        ''' again while streaming.
        ''' </summary>
        Private Const MaximumManifestSize As Integer = 64 * 1024
        ''' <summary>
        ''' 512 MiB (536,870,912 bytes) is the largest SizeBytes a manifest may declare.
        ''' </summary>
        Private Const MaximumArchiveSize As Long = 512L * 1024L * 1024L
        ''' <summary>
        ''' 1 GiB limit on the sum of the declared uncompressed entry lengths during extraction.
        ''' </summary>
        Private Const MaximumExtractedSize As Long = 1024L * 1024L * 1024L
        ''' <summary>
        ''' Checked once, before any entry is written.
        ''' </summary>
        Private Const MaximumArchiveEntries As Integer = 1000

        ''' <summary>
        ''' Absolute HTTPS address used for manifest requests and as the base for the derived
        ''' archive address.
        ''' </summary>
        Private ReadOnly _manifestUri As Uri
        ''' <summary>
        ''' Owned by this instance and shared by the manifest and archive downloads.
        ''' </summary>
        Private ReadOnly _httpClient As HttpClient

        Public Sub New(Optional manifestUrl As String = DefaultManifestUrl)
            ' The Uri constructor throws for relative or malformed input, and a non-HTTPS scheme
            ' is refused before any HttpClient is created.
            _manifestUri = New Uri(manifestUrl, UriKind.Absolute)
            If Not String.Equals(_manifestUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                Throw New ArgumentException("L'adresse du manifeste doit utiliser HTTPS.", NameOf(manifestUrl))
            End If

            ' gzip or deflate bodies are decompressed before the read loops see them, and
            ' certificate revocation is checked during the TLS handshake.
            Dim handler As New HttpClientHandler() With {
                .AutomaticDecompression = DecompressionMethods.GZip Or DecompressionMethods.Deflate,
                .CheckCertificateRevocationList = True
            }

            ' The default 100-second HttpClient timeout would cut off long archive downloads, so
            ' only the caller's cancellation token ends a request.
            _httpClient = New HttpClient(handler) With {
                .Timeout = Threading.Timeout.InfiniteTimeSpan
            }

            ' Sends the four-part assembly version after the slash in the User-Agent header.
            Dim version = Assembly.GetExecutingAssembly().GetName().Version.ToString()
            _httpClient.DefaultRequestHeaders.UserAgent.ParseAdd("DS8Setup/" & version)
            ' Together with the query added by AddCacheBuster, no-cache and no-store ask caches
            ' along the way for a fresh copy, so a newly published manifest is seen at once.
            _httpClient.DefaultRequestHeaders.CacheControl = New CacheControlHeaderValue() With {
                .NoCache = True,
                .NoStore = True
            }
        End Sub

        ''' <summary>
        ''' Returns 3 when the buffer starts with the UTF-8 byte order mark (EF BB BF), otherwise 0.
        ''' A buffer shorter than 3 bytes returns 0 without moving Position; otherwise Position is
        ''' left after the third byte, so the caller must set Position from the result.
        ''' </summary>
        Private Shared Function GetJsonStartPosition(stream As MemoryStream) As Long
            If stream.Length < 3 Then
                Return 0
            End If

            stream.Position = 0
            Dim first = stream.ReadByte()
            Dim second = stream.ReadByte()
            Dim third = stream.ReadByte()

            If first = &HEF AndAlso second = &HBB AndAlso third = &HBF Then
                SetupTrace.Write("MANIFEST", "BOM UTF-8 détecté et ignoré.")
                Return 3
            End If

            Return 0
        End Function

        ''' <summary>
        ''' Throws InvalidDataException at the first failed rule, in this order: a manifest is
        ''' present, a version is present, the archive URL is absolute HTTPS, the size is in range,
        ''' the hash is well-formed, and the executable path is relative.
        ''' </summary>
        Private Shared Sub ValidateManifest(manifest As BootstrapManifest)
            If manifest Is Nothing Then
                Throw New InvalidDataException("Le manifeste du programme d'installation est vide.")
            End If

            If String.IsNullOrWhiteSpace(manifest.Version) Then
                Throw New InvalidDataException("La version du programme d'installation est absente.")
            End If

            Dim archiveUri As Uri = Nothing
            ' OrElse short-circuits, so TryCreate only runs on a non-blank string and
            ' archiveUri.Scheme is only read once TryCreate has succeeded.
            If String.IsNullOrWhiteSpace(manifest.ArchiveUrl) OrElse
               Not Uri.TryCreate(manifest.ArchiveUrl, UriKind.Absolute, archiveUri) OrElse
               Not String.Equals(archiveUri.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException("L'adresse HTTPS de l'archive est invalide.")
            End If

            ' The accepted range is 1 to 536,870,912 bytes, so 0 and 536,870,913 are both
            ' rejected. DownloadArchiveAsync divides by this value, which is why it must be
            ' positive.
            If manifest.SizeBytes <= 0 OrElse manifest.SizeBytes > MaximumArchiveSize Then
                Throw New InvalidDataException("La taille de l'archive est invalide.")
            End If

            ' \A and \z anchor the whole string, so exactly 64 hex digits (a 32-byte digest) pass
            ' and a trailing newline does not. Either letter case is accepted because the later
            ' comparison ignores case.
            If String.IsNullOrWhiteSpace(manifest.Sha256) OrElse
               Not Regex.IsMatch(manifest.Sha256, "\A[0-9a-fA-F]{64}\z", RegexOptions.CultureInvariant) Then
                Throw New InvalidDataException("Le SHA-256 déclaré est invalide.")
            End If

            ' Rooted values such as "C:\x.exe" or "\x.exe" are refused here. A relative value
            ' containing ".." passes here and is rejected later by GetSafePath.
            If String.IsNullOrWhiteSpace(manifest.Executable) OrElse Path.IsPathRooted(manifest.Executable) Then
                Throw New InvalidDataException("Le chemin de l'exécutable est invalide.")
            End If
        End Sub

        ''' <summary>
        ''' Always returns the manifest address with its last path segment replaced by
        ''' ISUpdateBootstrap.zip. The declared ArchiveUrl is only compared by scheme, host, port
        ''' and path, ignoring case and query; a mismatch is recorded, but the derived address is
        ''' still used.
        ''' </summary>
        Private Function ResolveArchiveUri(manifest As BootstrapManifest) As Uri
            Dim derivedArchive = New Uri(_manifestUri, "ISUpdateBootstrap.zip")
            ' This cannot throw because ValidateManifest has already shown that ArchiveUrl parses
            ' as an absolute URI; calling this method before validation could raise
            ' UriFormatException.
            Dim declaredArchive = New Uri(manifest.ArchiveUrl, UriKind.Absolute)
            If Uri.Compare(
                derivedArchive,
                declaredArchive,
                UriComponents.Scheme Or UriComponents.Host Or UriComponents.Port Or UriComponents.Path,
                UriFormat.SafeUnescaped,
                StringComparison.OrdinalIgnoreCase) <> 0 Then
                SetupTrace.Write(
                    "MANIFEST",
                    $"URL d'archive incohérente avec le canal ; utilisation de {derivedArchive.AbsoluteUri} " &
                    $"au lieu de {declaredArchive.AbsoluteUri}.")
            End If

            Return derivedArchive
        End Function

        ''' <summary>
        ''' Adds "_=&lt;current Unix milliseconds&gt;" and keeps any existing query. For example,
        ''' the query "?a=1" at 1700000000000 ms becomes "a=1&amp;_=1700000000000", so each request
        ''' has a unique address. UriBuilder.Query returns the leading "?", which is trimmed before
        ''' concatenation.
        ''' </summary>
        Private Shared Function AddCacheBuster(address As Uri) As Uri
            Dim builder As New UriBuilder(address)
            Dim separator = If(String.IsNullOrWhiteSpace(builder.Query), String.Empty, builder.Query.TrimStart("?"c) & "&")
            builder.Query = $"{separator}_={DateTimeOffset.UtcNow.ToUnixTimeMilliseconds().ToString(CultureInfo.InvariantCulture)}"
            Return builder.Uri
        End Function

        ''' <summary>
        ''' After redirects are followed, RequestMessage.RequestUri holds the final address, so a
        ''' redirect to plain HTTP is caught here. A missing request message is treated as a failure
        ''' too.
        ''' </summary>
        Private Shared Sub ValidateFinalHttpsAddress(response As HttpResponseMessage, resourceName As String)
            Dim finalAddress = If(response.RequestMessage Is Nothing, Nothing, response.RequestMessage.RequestUri)
            If finalAddress Is Nothing OrElse
               Not String.Equals(finalAddress.Scheme, Uri.UriSchemeHttps, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException($"L'adresse finale de {resourceName} n'utilise pas HTTPS.")
            End If
        End Sub

        Private Shared Function GetSafePath(rootDirectory As String, relativePath As String) As String
            ' The root is normalized to end with exactly one separator, so a root "...\Installer"
            ' does not match the sibling "...\Installer2\x".
            Dim normalizedRoot = Path.GetFullPath(rootDirectory).TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
            ' GetFullPath resolves "..", so "..\evil.exe" lands outside the root and throws.
            ' Path.Combine returns a rooted relativePath unchanged, and that path fails the prefix
            ' test as well.
            Dim combined = Path.GetFullPath(Path.Combine(normalizedRoot, relativePath))
            If Not combined.StartsWith(normalizedRoot, StringComparison.OrdinalIgnoreCase) Then
                Throw New InvalidDataException($"L'archive contient un chemin interdit : {relativePath}")
            End If

            Return combined
        End Function

        ''' <summary>
        ''' Returns 64 lowercase hex characters. BitConverter produces "AB-CD-...", so the dashes
        ''' are removed before lowercasing.
        ''' </summary>
        Private Shared Function ComputeSha256(filePath As String) As String
            Using hasher = SHA256.Create()
                Using stream = New FileStream(filePath, FileMode.Open, FileAccess.Read, FileShare.Read)
                    Return BitConverter.ToString(hasher.ComputeHash(stream)).Replace("-", String.Empty).ToLowerInvariant()
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Deletes every subdirectory of the cache root, meaning all earlier sessions, while loose
        ''' files are left in place. A failure on one directory, such as a locked file, is recorded
        ''' and the loop goes on to the next.
        ''' </summary>
        Private Shared Sub CleanupOldCacheDirectories(cacheRoot As String)
            Try
                For Each oldDirectory In Directory.GetDirectories(cacheRoot)
                    Try
                        Directory.Delete(oldDirectory, True)
                        SetupTrace.Write("CLEANUP", $"Ancienne session DS8Setup supprimée : {oldDirectory}")
                    Catch ex As Exception
                        SetupTrace.Write("CLEANUP", $"Nettoyage ignoré pour {oldDirectory} : {ex.Message}")
                    End Try
                Next
            Catch ex As Exception
                SetupTrace.Write("CLEANUP", $"Nettoyage du cache ignoré : {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Empties the cache except for the preserved session, then cleans the work area under the
        ''' root of the drive that holds the system folder: it empties Download, removes
        ''' InitialInstallationArchive, and deletes the two manifest files. Each step handles its
        ''' own errors, so one failure does not stop the later steps.
        ''' </summary>
        Public Shared Sub CleanupAfterTerminatedUpdater(Optional preservedCacheSession As String = Nothing)
            CleanupDirectoryContents(
                Path.Combine(
                    Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                    "ExampleVendor", "DS8Setup", "Cache"),
                "cache DS8Setup",
                preservedCacheSession)

            Dim workRoot = Path.Combine(
                Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)),
                "ExampleVendor", "installer", "Work")
            CleanupDirectoryContents(Path.Combine(workRoot, "Download"), "téléchargements interrompus")
            TryDeleteDirectory(Path.Combine(workRoot, "InitialInstallationArchive"))
            TryDeleteFile(Path.Combine(workRoot, "manifest_pending.json"))
            TryDeleteFile(Path.Combine(workRoot, "_manifest.json"))
        End Sub

        ''' <summary>
        ''' Empties rootDirectory but keeps the folder itself. A missing root returns silently, and
        ''' any error is recorded, never thrown.
        ''' </summary>
        Private Shared Sub CleanupDirectoryContents(rootDirectory As String, description As String,
                                                    Optional preservedDirectory As String = Nothing)
            Try
                If Not Directory.Exists(rootDirectory) Then
                    Return
                End If

                Dim normalizedRoot = Path.GetFullPath(rootDirectory).TrimEnd(Path.DirectorySeparatorChar,
                                                                            Path.AltDirectorySeparatorChar) & Path.DirectorySeparatorChar
                ' Stays Nothing when no directory is to be preserved.
                Dim normalizedPreserved As String = Nothing
                If Not String.IsNullOrWhiteSpace(preservedDirectory) Then
                    normalizedPreserved = Path.GetFullPath(preservedDirectory).TrimEnd(Path.DirectorySeparatorChar,
                                                                                       Path.AltDirectorySeparatorChar)
                End If

                ' Each child is fully normalized and must still lie under the root before it can
                ' be deleted.
                For Each subDirectory In Directory.GetDirectories(rootDirectory)
                    Dim fullDirectory = Path.GetFullPath(subDirectory)
                    If Not fullDirectory.StartsWith(normalizedRoot, StringComparison.OrdinalIgnoreCase) Then
                        SetupTrace.Write("CLEANUP", $"Chemin de nettoyage refusé : {fullDirectory}")
                        Continue For
                    End If

                    ' Both sides have trailing separators trimmed and are compared ignoring case,
                    ' so "...\Session\" and "...\Session" count as the same directory.
                    If Not String.IsNullOrWhiteSpace(normalizedPreserved) AndAlso
                       String.Equals(fullDirectory.TrimEnd(Path.DirectorySeparatorChar, Path.AltDirectorySeparatorChar),
                                     normalizedPreserved,
                                     StringComparison.OrdinalIgnoreCase) Then
                        SetupTrace.Write("CLEANUP", $"Session active conservée : {fullDirectory}")
                        Continue For
                    End If

                    TryDeleteDirectory(fullDirectory)
                Next

                ' Files are deleted only after the subdirectory pass, and only if they also pass
                ' the root prefix test.
                For Each filePath In Directory.GetFiles(rootDirectory)
                    Dim fullFile = Path.GetFullPath(filePath)
                    If fullFile.StartsWith(normalizedRoot, StringComparison.OrdinalIgnoreCase) Then
                        TryDeleteFile(fullFile)
                    End If
                Next

                SetupTrace.Write("CLEANUP", $"Nettoyage terminé : {description}.")
            Catch ex As Exception
                SetupTrace.Write("CLEANUP", $"Nettoyage ignoré pour {description} : {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Best-effort recursive delete: a missing directory does nothing, and any failure is
        ''' recorded instead of thrown.
        ''' </summary>
        Private Shared Sub TryDeleteDirectory(directoryPath As String)
            Try
                If Directory.Exists(directoryPath) Then
                    Directory.Delete(directoryPath, True)
                End If
            Catch ex As Exception
                SetupTrace.Write("CLEANUP", $"Suppression du dossier de session impossible : {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Best-effort file delete: a missing file does nothing, and any failure is recorded
        ''' instead of thrown.
        ''' </summary>
        Private Shared Sub TryDeleteFile(filePath As String)
            Try
                If File.Exists(filePath) Then
                    File.Delete(filePath)
                End If
            Catch ex As Exception
                SetupTrace.Write("CLEANUP", $"Suppression du fichier temporaire impossible : {ex.Message}")
            End Try
        End Sub

        ''' <summary>
        ''' Lets the caller remove a session returned by PrepareInstallerAsync. A Nothing result or
        ''' a blank SessionDirectory is ignored.
        ''' </summary>
        Public Shared Sub DeletePreparedSession(result As BootstrapResult)
            If result IsNot Nothing AndAlso Not String.IsNullOrWhiteSpace(result.SessionDirectory) Then
                TryDeleteDirectory(result.SessionDirectory)
            End If
        End Sub

        ''' <summary>
        ''' Disposing the HttpClient also releases its handler, so this instance cannot download
        ''' anything afterwards.
        ''' </summary>
        Public Sub Dispose() Implements IDisposable.Dispose
            _httpClient.Dispose()
        End Sub

        ''' <summary>
        ''' A Nothing progress sink is allowed. Phases with no measurable progress pass a Nothing
        ''' percentage together with isIndeterminate = True.
        ''' </summary>
        Private Shared Sub Report(
                                  progress As IProgress(Of BootstrapProgress),
                                  message As String,
                                  percentage As Integer?,
                                  isIndeterminate As Boolean)
            If progress Is Nothing Then
                Return
            End If

            progress.Report(New BootstrapProgress() With {
                .Message = message,
                .Percentage = percentage,
                .IsIndeterminate = isIndeterminate
            })
        End Sub

        ''' <summary>
        ''' Runs the same fetch and validation as the first step of PrepareInstallerAsync without
        ''' downloading the archive. ResolveArchiveUri is not applied, so the returned ArchiveUrl is
        ''' the declared one.
        ''' </summary>
        Public Async Function GetManifestAsync(cancellationToken As CancellationToken) As Task(Of BootstrapManifest)
            Dim manifest = Await DownloadManifestAsync(cancellationToken)
            ValidateManifest(manifest)
            Return manifest
        End Function
        Private Async Function DownloadManifestAsync(
                                                     cancellationToken As CancellationToken) As Task(Of BootstrapManifest)
            SetupTrace.Write("DOWNLOAD", $"Téléchargement du manifeste : {_manifestUri.AbsoluteUri}")

            ' ResponseHeadersRead returns as soon as the headers arrive, so the status, final
            ' address and length checks run before any body is read.
            Using response = Await _httpClient.GetAsync(
                AddCacheBuster(_manifestUri),
                HttpCompletionOption.ResponseHeadersRead,
                cancellationToken)
                response.EnsureSuccessStatusCode()
                ValidateFinalHttpsAddress(response, "manifeste")

                ' Content-Length is optional; when it is absent, only the limit inside the read
                ' loop applies.
                If response.Content.Headers.ContentLength.HasValue AndAlso
                   response.Content.Headers.ContentLength.Value > MaximumManifestSize Then
                    Throw New InvalidDataException("Le manifeste du programme d'installation est trop volumineux.")
                End If

                Using source = Await response.Content.ReadAsStreamAsync()
                    Using buffer = New MemoryStream()
                        Dim chunk = New Byte(8191) {}
                        Do
                            Dim read = Await source.ReadAsync(chunk, 0, chunk.Length, cancellationToken)
                            If read = 0 Then
                                Exit Do
                            End If

                            ' The check runs before writing, so the buffer never holds more than
                            ' 65,536 bytes. For example, 61,440 buffered bytes plus an 8,192-byte
                            ' read gives 69,632, which throws.
                            If buffer.Length + read > MaximumManifestSize Then
                                Throw New InvalidDataException("Le manifeste du programme d'installation est trop volumineux.")
                            End If

                            buffer.Write(chunk, 0, read)
                        Loop

                        ' Skips a UTF-8 BOM because the serializer starts reading at Position.
                        ' ValidateManifest runs in the callers, not here.
                        buffer.Position = GetJsonStartPosition(buffer)
                        Dim serializer = New DataContractJsonSerializer(GetType(BootstrapManifest))
                        Return DirectCast(serializer.ReadObject(buffer), BootstrapManifest)
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Streams the archive to a new file while enforcing the declared size in three places: the
        ''' Content-Length header, a running total inside the loop, and the final total after the
        ''' stream ends.
        ''' </summary>
        Private Async Function DownloadArchiveAsync(
                                                    archiveUri As Uri,
                                                    archivePath As String,
                                                    expectedSize As Long,
                                                    progress As IProgress(Of BootstrapProgress),
                                                    cancellationToken As CancellationToken) As Task
            SetupTrace.Write("DOWNLOAD", $"Téléchargement de l'archive : {archiveUri.AbsoluteUri}")

            Using response = Await _httpClient.GetAsync(
                AddCacheBuster(archiveUri),
                HttpCompletionOption.ResponseHeadersRead,
                cancellationToken)
                response.EnsureSuccessStatusCode()
                ValidateFinalHttpsAddress(response, "archive")

                ' When Content-Length is present it must equal the manifest size exactly, so a
                ' wrong file fails before any body is read.
                If response.Content.Headers.ContentLength.HasValue AndAlso
                   response.Content.Headers.ContentLength.Value <> expectedSize Then
                    Throw New InvalidDataException(
                        "La taille HTTP de l'archive ne correspond pas au manifeste.")
                End If

                Using source = Await response.Content.ReadAsStreamAsync()
                    ' CreateNew throws if the file already exists. The last argument requests
                    ' asynchronous I/O to match WriteAsync.
                    Using target = New FileStream(
                        archivePath,
                        FileMode.CreateNew,
                        FileAccess.Write,
                        FileShare.None,
                        81920,
                        True)
                        Dim buffer = New Byte(81919) {}
                        Dim total As Long = 0

                        Do
                            Dim read = Await source.ReadAsync(buffer, 0, buffer.Length, cancellationToken)
                            If read = 0 Then
                                Exit Do
                            End If

                            Await target.WriteAsync(buffer, 0, read, cancellationToken)
                            total += read

                            ' The check runs after the write, so the file can briefly hold up to
                            ' one buffer of extra bytes before the exception.
                            ' PrepareInstallerAsync then deletes the whole session folder.
                            If total > expectedSize Then
                                Throw New InvalidDataException(
                                    "L'archive téléchargée dépasse la taille déclarée.")
                            End If

                            ' Integer division rounds down: 40,960 of 163,840 bytes gives 25.
                            ' expectedSize is positive, so there is no division by zero.
                            Dim percentage = CInt(Math.Min(100L, total * 100L \ expectedSize))
                            Report(
                                progress,
                                $"Téléchargement du programme d'installation : {percentage} %",
                                percentage,
                                False)
                        Loop

                        ' A connection that closes early ends the loop with too few bytes, and
                        ' that case is caught here.
                        If total <> expectedSize Then
                            Throw New InvalidDataException(
                                $"La taille téléchargée est invalide : {total} octets reçus " &
                                $"au lieu de {expectedSize}.")
                        End If

                        SetupTrace.Write("DOWNLOAD", $"Archive téléchargée : {total.ToString(CultureInfo.InvariantCulture)} octet(s).")
                    End Using
                End Using
            End Using
        End Function

        ''' <summary>
        ''' Extracts every entry only after the entry-count limit has passed. Each entry's declared
        ''' size is added to a running total, and its path must resolve inside the destination
        ''' before anything is written.
        ''' </summary>
        Private Shared Async Function ExtractArchiveSafelyAsync(
                                                                archivePath As String,
                                                                destinationDirectory As String,
                                                                cancellationToken As CancellationToken) As Task
            Directory.CreateDirectory(destinationDirectory)

            Using archive = ZipFile.OpenRead(archivePath)
                If archive.Entries.Count > MaximumArchiveEntries Then
                    Throw New InvalidDataException("L'archive contient trop de fichiers.")
                End If

                Dim extractedSize As Long = 0

                For Each entry In archive.Entries
                    cancellationToken.ThrowIfCancellationRequested()

                    ' entry.Length is the uncompressed size declared in the zip. Writing the test
                    ' as a subtraction avoids Long overflow. For example, with 1,000,000,000 bytes
                    ' already counted and an entry of 100,000,000, the limit minus the entry is
                    ' 973,741,824, which is below the total, so it throws.
                    If entry.Length < 0 OrElse
                       extractedSize > MaximumExtractedSize - entry.Length Then
                        Throw New InvalidDataException(
                            "La taille décompressée de l'archive dépasse la limite autorisée.")
                    End If

                    extractedSize += entry.Length
                    ' Zip paths use "/", so they are converted before GetSafePath rejects any
                    ' entry that would land outside the destination.
                    Dim targetPath = GetSafePath(
                        destinationDirectory,
                        entry.FullName.Replace("/"c, Path.DirectorySeparatorChar))

                    ' An empty Name means a directory entry whose FullName ends with "/", so only
                    ' the folder is created.
                    If String.IsNullOrEmpty(entry.Name) Then
                        Directory.CreateDirectory(targetPath)
                        Continue For
                    End If

                    Dim parent = Path.GetDirectoryName(targetPath)
                    If Not String.IsNullOrWhiteSpace(parent) Then
                        Directory.CreateDirectory(parent)
                    End If

                    Using source = entry.Open()
                        ' CreateNew makes a duplicate entry name throw IOException instead of
                        ' overwriting the file written earlier.
                        Using target = New FileStream(
                            targetPath,
                            FileMode.CreateNew,
                            FileAccess.Write,
                            FileShare.None,
                            81920,
                            True)
                            Await source.CopyToAsync(target, 81920, cancellationToken)
                        End Using
                    End Using
                Next
            End Using
        End Function

        ''' <summary>
        ''' Order matters: validation must come before ResolveArchiveUri, cleanup must come before
        ''' the new session is created, and the hash must be verified before extraction.
        ''' </summary>
        Public Async Function PrepareInstallerAsync(
                                                    progress As IProgress(Of BootstrapProgress),
                                                    cancellationToken As CancellationToken) _
            As Task(Of BootstrapResult)
            Report(progress, "Recherche de la dernière version du programme d'installation...", Nothing, True)
            Dim manifest = Await DownloadManifestAsync(cancellationToken)
            ValidateManifest(manifest)
            Dim archiveUri = ResolveArchiveUri(manifest)

            SetupTrace.Write(
                "MANIFEST",
                $"Version={manifest.Version}; Archive={archiveUri.AbsoluteUri}; " &
                $"Taille={manifest.SizeBytes}; Exécutable={manifest.Executable}.")

            ' The cache root lives under the user's local application data folder.
            Dim cacheRoot = Path.Combine(
                Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                "ExampleVendor", "DS8Setup", "Cache")
            Directory.CreateDirectory(cacheRoot)
            ' Runs before the new session folder exists, so only earlier sessions are removed.
            CleanupOldCacheDirectories(cacheRoot)

            ' A 14-digit UTC timestamp plus a 32-digit hex GUID gives each run its own folder, and
            ' CreateNew on the archive path relies on that.
            Dim sessionDirectory = Path.Combine(
                cacheRoot,
                $"{DateTime.UtcNow:yyyyMMddHHmmss}-{Guid.NewGuid():N}")
            Directory.CreateDirectory(sessionDirectory)

            Dim archivePath = Path.Combine(sessionDirectory, "ISUpdateBootstrap.zip")

            Try
                Await DownloadArchiveAsync(
                    archiveUri,
                    archivePath,
                    manifest.SizeBytes,
                    progress,
                    cancellationToken)

                Report(progress, "Vérification de l'intégrité du programme d'installation...", Nothing, True)
                Dim hash = ComputeSha256(archivePath)
                ' The comparison ignores case because ComputeSha256 returns lowercase while the
                ' manifest may use uppercase.
                If Not String.Equals(hash, manifest.Sha256.Trim(), StringComparison.OrdinalIgnoreCase) Then
                    Throw New InvalidDataException("Le SHA-256 du programme d'installation est invalide.")
                End If

                SetupTrace.Write("VERIFY", "SHA-256 validé : " & hash & ".")

                Dim installerDirectory = Path.Combine(sessionDirectory, "Installer")
                Report(progress, "Préparation du programme d'installation...", Nothing, True)
                ' Extracts into an Installer subfolder so the archive file and the extracted tree
                ' stay apart.
                Await ExtractArchiveSafelyAsync(archivePath, installerDirectory, cancellationToken)

                ' Goes through GetSafePath, so a manifest Executable such as "..\x.exe" throws
                ' instead of pointing outside the extracted tree.
                Dim executablePath = GetSafePath(installerDirectory, manifest.Executable)
                If Not File.Exists(executablePath) Then
                    Throw New FileNotFoundException(
                        "L'archive ne contient pas l'exécutable déclaré : " & manifest.Executable,
                        executablePath)
                End If

                SetupTrace.Write("READY", "ISUpdate prêt dans " & executablePath & ".")
                Report(progress, "Programme d'installation prêt.", 100, False)

                ' The caller now owns the session folder and can remove it later with
                ' DeletePreparedSession.
                Return New BootstrapResult() With {
                    .InstallerPath = executablePath,
                    .SessionDirectory = sessionDirectory,
                    .Version = manifest.Version
                }
            Catch
                ' Any failure, cancellation included, removes the partial archive and extracted
                ' files. The bare Throw then rethrows the original exception with its stack trace
                ' intact.
                TryDeleteDirectory(sessionDirectory)
                Throw
            End Try
        End Function
    End Class
End Namespace
