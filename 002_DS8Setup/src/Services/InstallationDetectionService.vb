' Works out whether the product is installed, partly installed or absent by gathering evidence
' from disk and from Windows services into an InstallationDetectionResult. Detect first sets
' default paths under a folder at the system drive root. A JSON configuration, or failing that a
' legacy XML one, may then override those paths before the executable, the folders and two
' services are checked. Every reader and probe logs through SetupTrace, whose static file path
' Initialize must set first or the writes are silently lost. Reader and probe failures are caught
' and logged, so Detect carries on with whatever paths were filled in.
Imports System.IO
Imports System.Linq
Imports System.Runtime.Serialization
Imports System.Runtime.Serialization.Json
Imports System.ServiceProcess
Imports System.Text
Imports System.Xml.Linq
Imports DS8Setup.Models

Namespace Services
    Public NotInheritable Class InstallationDetectionService
        ''' <summary>
        ''' Used both under the system drive root and under the common application data folder, so
        ''' the two configuration locations stay in step.
        ''' </summary>
        Private Const CompanyName As String = "Contoso Labs"
        Private Const ProductDirectoryName As String = "Diagnostic Suite"

        ''' <summary>
        ''' Builds the result in a fixed order: defaults, then configuration overrides, then the
        ''' executable check, then service and folder probes, then the state. Only the executable
        ''' decides Installed, and the configuration file never counts toward any state by itself.
        ''' </summary>
        Public Function Detect() As InstallationDetectionResult
            Dim productRoot As String = GetProductRoot()
            Dim configurationPath As String = Path.Combine(productRoot, "installer", "installation.json")
            Dim legacyConfigurationPath As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData),
                                                                 CompanyName,
                                                                 ProductDirectoryName,
                                                                 "ApplicationInstall.xml")
            ' Defaults assume the standard layout: the application folder and the DSLive and
            ' DSArchive data folders all sit side by side under the root from GetProductRoot.
            Dim result As New InstallationDetectionResult With {
                .InstallationPath = Path.Combine(productRoot, ProductDirectoryName),
                .DsLivePath = Path.Combine(productRoot, "DSLive"),
                .DsArchivePath = Path.Combine(productRoot, "DSArchive")
            }
            result.ApplicationExecutable = Path.Combine(result.InstallationPath, "Contoso.exe")
            Dim evidenceItems As New List(Of String)()
            Dim configurationEvidence As String = Nothing

            ' The JSON file wins when both files exist; the legacy XML is read only when no JSON
            ' file is present.
            If File.Exists(configurationPath) Then
                result.ConfigurationPath = configurationPath
                ReadJsonConfiguration(configurationPath, result)
                configurationEvidence = $"configuration ISUpdate : {configurationPath}"
            ElseIf File.Exists(legacyConfigurationPath) Then
                result.ConfigurationPath = legacyConfigurationPath
                ReadLegacyConfiguration(legacyConfigurationPath, result)
                configurationEvidence = $"configuration historique : {legacyConfigurationPath}"
            End If

            ' ReadJsonConfiguration clears the executable when only ExePath is given, so the
            ' default executable name is rebuilt here under the new installation folder.
            If String.IsNullOrWhiteSpace(result.ApplicationExecutable) AndAlso Not String.IsNullOrWhiteSpace(result.InstallationPath) Then
                result.ApplicationExecutable = Path.Combine(result.InstallationPath, "Contoso.exe")
            End If

            Dim hasExecutable As Boolean = File.Exists(result.ApplicationExecutable)
            If hasExecutable Then
                evidenceItems.Add($"application : {result.ApplicationExecutable}")
                ' FileVersion can be Nothing for a file without version information; the trace
                ' line below substitutes an empty string for it.
                result.Version = FileVersionInfo.GetVersionInfo(result.ApplicationExecutable).FileVersion
            End If

            ' Each probe enumerates all services; a failed enumeration reads as not installed.
            result.DatabaseServiceInstalled = ServiceExists("ISDb") OrElse ServiceExists("ISDB")
            result.NetworkServiceInstalled = ServiceExists("ISNetworkSvc")
            If result.DatabaseServiceInstalled Then evidenceItems.Add("service Windows ISDB")
            If result.NetworkServiceInstalled Then evidenceItems.Add("service Windows ISNetworkSvc")

            Dim hasConfiguration As Boolean = Not String.IsNullOrWhiteSpace(result.ConfigurationPath)
            Dim hasInstallDirectory As Boolean = Directory.Exists(result.InstallationPath)
            Dim hasDsLiveDirectory As Boolean = Directory.Exists(result.DsLivePath)
            Dim hasDsArchiveDirectory As Boolean = Directory.Exists(result.DsArchivePath)
            If hasInstallDirectory Then evidenceItems.Add($"répertoire de l'application : {result.InstallationPath}")
            If hasDsLiveDirectory Then evidenceItems.Add($"données DSLive : {result.DsLivePath}")
            If hasDsArchiveDirectory Then evidenceItems.Add($"données DSArchive : {result.DsArchivePath}")

            ' Every piece except the configuration file counts here, so a leftover configuration
            ' with nothing else beside it yields NotInstalled.
            Dim hasPartialEvidence As Boolean = hasExecutable OrElse hasInstallDirectory OrElse hasDsLiveDirectory OrElse
                hasDsArchiveDirectory OrElse result.DatabaseServiceInstalled OrElse result.NetworkServiceInstalled
            ' La configuration historique ne doit pas suffire à conclure seule : elle peut survivre à une désinstallation.
            If hasConfiguration AndAlso hasPartialEvidence Then evidenceItems.Insert(0, configurationEvidence)

            ' Example: a missing executable with only the ISNetworkSvc service registered gives
            ' PartialInstallation; an existing executable gives Installed even with no services or
            ' data folders.
            If hasExecutable Then
                result.State = InstallationState.Installed
            ElseIf hasPartialEvidence Then
                result.State = InstallationState.PartialInstallation
            Else
                result.State = InstallationState.NotInstalled
                ' Cleared so that a NotInstalled result reports no configuration, even when a file
                ' was found and read.
                result.ConfigurationPath = Nothing
            End If

            ' Items are joined with " ; ", with the configuration evidence first when it was
            ' inserted, e.g. "application : … ; service Windows ISDB".
            result.Evidence = If(evidenceItems.Count = 0, "aucun composant détecté", String.Join(" ; ", evidenceItems))
            SetupTrace.Write("DETECTION", $"État={result.State.ToString()}; Version={If(result.Version, String.Empty)}; Application={result.ApplicationExecutable}; Indices={result.Evidence}.")
            Return result
        End Function

        ''' <summary>
        ''' Shape of the JSON file. Members absent from the file stay Nothing, and
        ''' ReadJsonConfiguration applies only the non-blank ones.
        ''' </summary>
        <DataContract>
        Private NotInheritable Class StoredConfiguration
            <DataMember(Name:="ApplicationExecutable")>
            Public Property ApplicationExecutable As String
            ''' <summary>
            ''' ExePath is applied to InstallationPath. Without ApplicationExecutable, the default
            ''' executable is then sought under ExePath.
            ''' </summary>
            <DataMember(Name:="ExePath")>
            Public Property ExePath As String
            <DataMember(Name:="DsLivePath")>
            Public Property DsLivePath As String
            <DataMember(Name:="DsArchivePath")>
            Public Property DsArchivePath As String
        End Class

        ''' <summary>
        ''' Overrides result fields from the JSON file, resolving each path with Path.GetFullPath,
        ''' so relative paths are taken against the process's current directory. Any read, parse or
        ''' path error is logged and ends the reading, and fields already assigned keep their new
        ''' values.
        ''' </summary>
        Private Shared Sub ReadJsonConfiguration(configurationPath As String, result As InstallationDetectionResult)
            Dim json As String

            Try
                json = File.ReadAllText(configurationPath, Encoding.UTF8)
                ' The text is turned back into UTF-8 bytes because the serializer reads from a
                ' stream, not from a string.
                Using stream As New MemoryStream(Encoding.UTF8.GetBytes(json))
                    Dim configuration As StoredConfiguration = DirectCast(
                        New DataContractJsonSerializer(GetType(StoredConfiguration)).ReadObject(stream),
                        StoredConfiguration
                    )
                    ' A JSON null literal deserialises to Nothing, and the result then keeps its
                    ' defaults.
                    If IsNothing(configuration) Then Return
                    If Not String.IsNullOrWhiteSpace(configuration.ApplicationExecutable) Then result.ApplicationExecutable = Path.GetFullPath(configuration.ApplicationExecutable)
                    If Not String.IsNullOrWhiteSpace(configuration.ExePath) Then
                        result.InstallationPath = Path.GetFullPath(configuration.ExePath)
                        ' Cleared so that Detect puts the default executable name under ExePath.
                        If String.IsNullOrWhiteSpace(configuration.ApplicationExecutable) Then result.ApplicationExecutable = Nothing
                    End If
                    If Not String.IsNullOrWhiteSpace(configuration.DsLivePath) Then result.DsLivePath = Path.GetFullPath(configuration.DsLivePath)
                    If Not String.IsNullOrWhiteSpace(configuration.DsArchivePath) Then result.DsArchivePath = Path.GetFullPath(configuration.DsArchivePath)
                End Using
            Catch ex As Exception
                SetupTrace.WriteException("DETECTION", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Reads the install_path, product and exe children of the root; missing elements read as
        ''' empty strings. Unlike the JSON reader, it always sets the executable, even when
        ''' install_path is blank, by combining it with the current InstallationPath.
        ''' </summary>
        Private Shared Sub ReadLegacyConfiguration(configurationPath As String, result As InstallationDetectionResult)
            Dim document As XDocument
            Dim installPath As String
            Dim productName As String
            Dim exeName As String

            Try
                document = XDocument.Load(configurationPath, LoadOptions.None)
                If IsNothing(document.Root) Then Return
                installPath = GetElementValue(document.Root, "install_path")
                productName = GetElementValue(document.Root, "product")
                exeName = GetElementValue(document.Root, "exe")
                If Not String.IsNullOrWhiteSpace(installPath) Then
                    ' L'ancienne configuration pointe tantôt vers la racine, tantôt vers Diagnostic Suite.
                    Dim productDirectory As String = Path.GetFullPath(Path.Combine(installPath, If(String.IsNullOrWhiteSpace(productName), ProductDirectoryName, productName)))
                    Dim productRoot As String = Path.GetFullPath(installPath)
                    result.InstallationPath = If(Directory.Exists(productDirectory), productDirectory, productRoot)
                    ' The data folders stay under install_path itself, not under the chosen
                    ' product folder, and they are not made absolute.
                    result.DsLivePath = Path.Combine(installPath, "DSLive")
                    result.DsArchivePath = Path.Combine(installPath, "DSArchive")
                End If
                If String.IsNullOrWhiteSpace(exeName) Then exeName = "Contoso.exe"
                result.ApplicationExecutable = Path.Combine(result.InstallationPath, exeName)
            Catch ex As Exception
                SetupTrace.WriteException("DETECTION", ex)
            End Try
        End Sub

        ''' <summary>
        ''' Returns the trimmed text of the first direct child with that name, or an empty string
        ''' when there is none, so callers only need to test for blank values.
        ''' </summary>
        Private Shared Function GetElementValue(root As XElement, elementName As String) As String
            Dim element As XElement = root.Element(elementName)
            If element IsNot Nothing Then Return element.Value.Trim()
            Return String.Empty
        End Function

        ''' <summary>
        ''' Matches the name case-insensitively against all installed services. The controllers are
        ''' disposed in Finally after Any has produced the return value. An enumeration failure is
        ''' logged and reported as absent.
        ''' </summary>
        Private Shared Function ServiceExists(serviceName As String) As Boolean
            Dim services() As ServiceController = Nothing

            Try
                services = ServiceController.GetServices()
                Return services.Any(Function(candidate As ServiceController) String.Equals(candidate.ServiceName, serviceName, StringComparison.OrdinalIgnoreCase))
            Catch ex As Exception
                SetupTrace.WriteException("DETECTION", ex)
                Return False
            Finally
                If services IsNot Nothing Then
                    For Each service As ServiceController In services
                        service.Dispose()
                    Next
                End If
            End Try
        End Function

        ''' <summary>
        ''' Example: with the system folder C:\Windows\System32, GetPathRoot gives C:\ and the
        ''' product root sits directly under C:\.
        ''' </summary>
        Private Shared Function GetProductRoot() As String
            Return Path.Combine(Path.GetPathRoot(Environment.GetFolderPath(Environment.SpecialFolder.System)), CompanyName)
        End Function
    End Class

    ''' <summary>
    ''' Process-wide append-only log. Initialize picks one file per run, named after the start time
    ''' to the second, and Write appends timestamped lines to it.
    ''' </summary>
    Friend NotInheritable Class SetupTrace
        Private Shared _tracePath As String
        Private Shared ReadOnly SyncRoot As New Object()

        Private Sub New()
        End Sub

        Public Shared ReadOnly Property TracePath As String
            Get
                Return _tracePath
            End Get
        End Property

        ''' <summary>
        ''' Creates the log folder under the user's local application data and fixes a
        ''' yyyyMMdd-HHmmss file name. A later call switches logging to a new file.
        ''' </summary>
        Public Shared Sub Initialize()
            Dim logDirectory As String = Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData),
                                                    "Contoso Labs",
                                                    "DS8Setup",
                                                    "Logs")
            Directory.CreateDirectory(logDirectory)
            _tracePath = Path.Combine(logDirectory, "DS8Setup-" & DateTime.Now.ToString("yyyyMMdd-HHmmss", System.Globalization.CultureInfo.InvariantCulture) & ".log")
        End Sub

        ''' <summary>
        ''' Formats one line in invariant culture with millisecond time, process id and category. It
        ''' appends the line under the lock so concurrent threads do not interleave. Any failure,
        ''' including a call made before Initialize has set the path, is swallowed so tracing never
        ''' disturbs the caller.
        ''' </summary>
        Public Shared Sub Write(category As String, message As String)
            Try
                Dim line As String = String.Format(
                    System.Globalization.CultureInfo.InvariantCulture,
                    "{0:yyyy-MM-dd HH:mm:ss.fff} [PID:{1}] [{2}] {3}{4}",
                    DateTime.Now,
                    Process.GetCurrentProcess().Id,
                    category,
                    message,
                    Environment.NewLine
                )
                SyncLock SyncRoot
                    File.AppendAllText(_tracePath, line, Encoding.UTF8)
                End SyncLock
            Catch
            End Try
        End Sub

        ''' <summary>
        ''' Logs the full exception text, including the stack trace and any inner exceptions.
        ''' </summary>
        Public Shared Sub WriteException(category As String, ex As Exception)
            Write(category, ex.ToString())
        End Sub
    End Class
End Namespace
