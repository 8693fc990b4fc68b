' Runs the setup program's WPF application lifetime. The constructor makes MeldeZo load from a
' resource embedded in this assembly. OnStartup sets TLS 1.2, starts theming and tracing, takes a
' machine-wide named mutex so only one setup runs at a time, reads command-line switches and opens
' MainWindow. OnExit releases the mutex only if startup acquired it, then disposes it, logs the
' exit code, stops theming and unhooks the resolver.
Imports System.IO
Imports System.Reflection
Imports System.Threading
Imports System.Windows
Imports DS8Setup.Services

Public Class Application
    Inherits System.Windows.Application

    ''' <summary>
    ''' The Global\ prefix makes the mutex visible across all sessions on the machine, so an
    ''' instance running in another session also blocks this one.
    ''' </summary>
    Private Const SetupMutexName As String = "Global\EvtaRex.DS8Setup"
    Private _setupMutex As Mutex
    ''' <summary>
    ''' Set in OnStartup and read in OnExit, where ReleaseMutex is called only when this is True.
    ''' </summary>
    Private _mutexAcquired As Boolean

    Public Sub New()
        ' Registered in the constructor so it is in place before any MeldeZo type is
        ' needed. Other assembly names return Nothing and fail to resolve as usual.
        AddHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEmbeddedAssembly
    End Sub

    Protected Overrides Sub OnStartup(e As StartupEventArgs)
        MyBase.OnStartup(e)

        Net.ServicePointManager.SecurityProtocol = Net.SecurityProtocolType.Tls12
        ThemeManager.Initialize()
        SetupTrace.Initialize()
        SetupTrace.Write("START", $"Démarrage de DS8Setup {GetType(Application).Assembly.GetName().Version}.")

        Try
            _setupMutex = New Mutex(False, SetupMutexName)

            Try
                ' A zero timeout tests ownership without blocking; False means another process
                ' holds the mutex.
                _mutexAcquired = _setupMutex.WaitOne(0)
            Catch ex As AbandonedMutexException
                ' An abandoned mutex still passes ownership to this thread, so it counts as
                ' acquired.
                _mutexAcquired = True
                SetupTrace.Write("MUTEX", "Un verrou abandonné a été récupéré.")
            End Try

            If Not _mutexAcquired Then
                MessageBox.Show("Le programme d'installation est déjà en cours.", "Installation de DS8", MessageBoxButton.OK, MessageBoxImage.Information)
                ' Exit code 1 is what OnExit later writes to the trace.
                Shutdown(1)
                Return
            End If

            Dim modeTrace = HasArgument(e.Args, "/modetrace", "-modetrace", "--modetrace")
            ' Each switch must match a whole argument, ignoring case; /diagnostic is another
            ' spelling of detection-only.
            Dim detectionOnly = HasArgument(e.Args, "/detectonly", "-detectonly", "--detectonly", "/diagnostic")
            Dim preversion = HasArgument(e.Args, "/preversion", "-preversion", "--preversion")
            ' For example, /VERSION:"8.1" yields 8.1: the prefix is matched ignoring case, then
            ' whitespace and surrounding quotes are trimmed. The first matching argument wins, and
            ' the value is empty when none matches.
            Dim version = GetArgumentValue(e.Args, "/version:")
            SetupTrace.Write("OPTIONS", $"ModeTrace={modeTrace}; DetectionOnly={detectionOnly}; Preversion={preversion}; Version={version}.")
            Dim window As New MainWindow(modeTrace, detectionOnly, preversion, version)
            Me.MainWindow = window
            window.Show()
        Catch ex As Exception
            SetupTrace.WriteException("FATAL", ex)
            MessageBox.Show($"Le programme d'installation ne peut pas démarrer : {ex.Message}", "Installation de DS8", MessageBoxButton.OK, MessageBoxImage.Error)
            Shutdown(1)
        End Try
    End Sub

    Protected Overrides Sub OnExit(e As ExitEventArgs)
        Try
            ' The Finally block still disposes the mutex and writes the trace if ReleaseMutex
            ' throws.
            If _mutexAcquired AndAlso _setupMutex IsNot Nothing Then
                _setupMutex.ReleaseMutex()
            End If
        Finally
            If _setupMutex IsNot Nothing Then
                _setupMutex.Dispose()
            End If
            SetupTrace.Write("RESULT", $"Code de sortie DS8Setup={e.ApplicationExitCode}.")
            SetupTrace.Write("STOP", "Fin de DS8Setup.")
            ThemeManager.Shutdown()
            RemoveHandler AppDomain.CurrentDomain.AssemblyResolve, AddressOf ResolveEmbeddedAssembly
            MyBase.OnExit(e)
        End Try
    End Sub

    Private Shared Function ResolveEmbeddedAssembly(sender As Object, args As ResolveEventArgs) As Assembly
        Dim requestedName As New AssemblyName(args.Name)

        If Not String.Equals(requestedName.Name, "MeldeZo", StringComparison.OrdinalIgnoreCase) Then
            Return Nothing
        End If

        Using stream = GetType(Application).Assembly.GetManifestResourceStream("MeldeZo.dll")
            If stream Is Nothing Then
                Return Nothing
            End If

            ' Read may return fewer bytes than requested, so the loop repeats until the buffer is
            ' full or Read returns 0. For example, a 300-byte resource read as 200 then 100 bytes
            ' ends with totalRead = 300.
            Dim buffer = New Byte(CInt(stream.Length) - 1) {}
            Dim totalRead = 0

            Do While totalRead < buffer.Length
                Dim read = stream.Read(buffer, totalRead, buffer.Length - totalRead)
                If read = 0 Then
                    Exit Do
                End If

                totalRead += read
            Loop

            ' A short resource raises an error instead of passing a truncated image to
            ' Assembly.Load.
            If totalRead <> buffer.Length Then
                Throw New EndOfStreamException("La ressource MeldeZo.dll est incomplète.")
            End If

            Return Assembly.Load(buffer)
        End Using
    End Function

    Private Shared Function HasArgument(arguments() As String, ParamArray acceptedValues() As String) As Boolean
        ' With no arguments, Any returns False for every switch.
        Return arguments.Any(Function(argument) acceptedValues.Any(Function(value) String.Equals(argument, value, StringComparison.OrdinalIgnoreCase)))
    End Function

    Private Shared Function GetArgumentValue(arguments() As String, prefix As String) As String
        For Each argument In arguments
            If argument.StartsWith(prefix, StringComparison.OrdinalIgnoreCase) Then
                Return argument.Substring(prefix.Length).Trim().Trim(""""c)
            End If
        Next

        Return String.Empty
    End Function
End Class
