' Runs a setup window that detects the current installation and offers initial install, update to
' an official, preview or typed version, reinstall and uninstall. Window_ContentRendered fills
' _detection, may force the preview channel and loads the published versions; click handlers set
' the _operation* fields, rebuild the download service and call StartAction. StartAction downloads
' the installer, opens a named pipe and starts the installer elevated, then reads progress and
' prompt lines from that pipe while cancellation and prompt answers go back over it.
' HandleInstallerResult or ShowTerminalState turns _exitCode into the final screen or the process
' exit code.
Imports DS8Setup.Models
Imports DS8Setup.Services
Imports MeldeZo.Models
Imports MeldeZo.Services
Imports System.ComponentModel
Imports System.IO
Imports System.IO.Pipes
Imports System.Text
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Public Class MainWindow
    ''' <summary>
    ''' Dossier des journaux d'ISUpdate.
    ''' </summary>
    Private Const IsUpdateLogsPath As String = "C:\Impartial Software\installer\Work\Logs"

    ''' <summary>
    ''' Rebuilt by ConfigureBootstrapService at every channel change, so it always points at the
    ''' manifest of the channel in _operationPreversion; the previous instance is disposed first and
    ''' the last one is disposed in OnClosed.
    ''' </summary>
    Private _service As BootstrapDownloadService
    ''' <summary>
    ''' When set, BuildInstallerArguments appends /modetrace to every installer command line.
    ''' </summary>
    Private ReadOnly _modeTrace As Boolean
    ''' <summary>
    ''' Read-only diagnostic mode: every action handler and StartAction return early, and
    ''' ConfigureDetectedInstallation disables the buttons and reports Success as the exit code.
    ''' </summary>
    Private ReadOnly _detectionOnly As Boolean
    ''' <summary>Canal de préversion choisi par l'utilisateur ou imposé par la ligne de commande.</summary>
    Private ReadOnly _preversion As Boolean
    ''' <summary>Version explicitement demandée depuis la fenêtre ; vide pour la version disponible du canal.</summary>
    Private ReadOnly _requestedVersion As String
    ''' <summary>Canal effectivement utilisé pour la prochaine opération ; peut être imposé par une version plus récente que l'officielle.</summary>
    Private _operationPreversion As Boolean
    ''' <summary>Version effectivement demandée pour la prochaine opération.</summary>
    Private _operationRequestedVersion As String
    ''' <summary>
    ''' Nothing when the official channel has no published version or the version lookup failed;
    ''' SetActionButtonsEnabled and LoadAvailableVersionsAsync keep the official button disabled in
    ''' that case.
    ''' </summary>
    Private _officialAvailableVersion As Version
    ''' <summary>
    ''' Same rule as the official version, for the preview button.
    ''' </summary>
    Private _preversionAvailableVersion As Version
    ''' <summary>
    ''' Set in Window_ContentRendered and replaced after an install or an incomplete uninstall; most
    ''' display and argument-building code dereferences it without a check, so it must be set before
    ''' any action button can be used.
    ''' </summary>
    Private _detection As InstallationDetectionResult
    ''' <summary>
    ''' One source per StartAction run, created just before the download and disposed and set to
    ''' Nothing in its Finally; Nothing therefore means no operation can be cancelled.
    ''' </summary>
    Private _cancellation As CancellationTokenSource
    ''' <summary>
    ''' True from the start of StartAction until its Finally; blocks a second action, and decides
    ''' whether Cancel and the window close button shut down or ask to cancel.
    ''' </summary>
    Private _running As Boolean
    ''' <summary>
    ''' True only while the elevated installer process is alive, which selects the pipe-based
    ''' cancellation path over the download token.
    ''' </summary>
    Private _installerRunning As Boolean
    ''' <summary>
    ''' Set to the started installer process and reset to Nothing in the Finally of StartAction.
    ''' </summary>
    Private _installerProcess As Process
    ''' <summary>
    ''' The single pipe shared by ReadHostedProgressAsync, which reads from it, and by
    ''' SendHostedCancellation and SendHostedCommandAsync, which write to it; Nothing outside a
    ''' running operation.
    ''' </summary>
    Private _hostedProgressPipe As NamedPipeServerStream
    ''' <summary>
    ''' Makes sure the CANCEL line is written at most once per run; reset when a new pipe is created
    ''' and in the Finally of StartAction.
    ''' </summary>
    Private _hostedCancellationSent As Boolean
    ''' <summary>
    ''' True when the cancellation popup came from closing the window, so ShowTerminalState shuts
    ''' the application down once the operation ends as Cancelled.
    ''' </summary>
    Private _closeAfterCancellation As Boolean
    ''' <summary>
    ''' Current page (1 to 3) of the uninstall confirmation; only page 3 shows the phrase box.
    ''' </summary>
    Private _uninstallStep As Integer
    ''' <summary>
    ''' Code carried by a Result line from the pipe; after an uninstall it replaces the process exit
    ''' code, because the uninstall work can continue after the started process exits.
    ''' </summary>
    Private _hostedResultCode As Integer?
    ''' <summary>
    ''' Message from the same Result line, shown instead of the generic text when the operation
    ''' fails or leaves residue.
    ''' </summary>
    Private _hostedResultMessage As String
    ''' <summary>
    ''' Identifier of the prompt waiting for an answer; SendHostedPromptResponseAsync echoes it and
    ''' then clears it, so a second answer to the same prompt is ignored.
    ''' </summary>
    Private _hostedPromptRequestId As String
    Private _hostedPromptType As String
    ''' <summary>
    ''' Lets Window_Closing pass without interception; set just before each Shutdown call.
    ''' </summary>
    Private _allowClose As Boolean
    ''' <summary>
    ''' Starts as Cancelled so that closing the window before any operation returns Cancelled;
    ''' StartAction switches it to ErrorOccurred before running.
    ''' </summary>
    Private _exitCode As SetupExitCode = SetupExitCode.Cancelled
    ''' <summary>Action actuellement soumise à ISUpdate ; conserve le type pendant les résultats asynchrones.</summary>
    Private _selectedAction As SetupAction

    Public Sub New(modeTrace As Boolean,
                   detectionOnly As Boolean,
                   preversion As Boolean,
                   requestedVersion As String)
        InitializeComponent()
        _modeTrace = modeTrace
        _detectionOnly = detectionOnly
        _preversion = preversion
        _requestedVersion = If(requestedVersion, String.Empty).Trim()
        ' The per-operation channel and version start from the command-line values; later clicks
        ' overwrite them without touching the read-only originals.
        _operationPreversion = _preversion
        _operationRequestedVersion = _requestedVersion
        ' Appends the setup assembly version to the title from the XAML, so the running setup
        ' build is always visible.
        Title = $"{Title} — Setup {GetType(MainWindow).Assembly.GetName().Version}"
        ' The service must exist before Window_ContentRendered, because
        ' SelectInitialBootstrapChannelAsync reads the manifest through it.
        ConfigureBootstrapService(_operationPreversion)

        If _preversion Then
            Title &= " — Préversion"
        End If

        ' A version given on the command line pre-fills the typed-version box and its preview
        ' checkbox, so the user only has to confirm it.
        If Not String.IsNullOrWhiteSpace(_requestedVersion) Then
            SpecificVersionTextBox.Text = _requestedVersion
            SpecificPreversionCheckBox.IsChecked = _preversion
        End If
    End Sub

    Private Sub ConfigureDetectedInstallation()
        ' Every panel and button is hidden first, then only those for the detected state are shown
        ' again; this lets the method be called repeatedly to restore the main screen after a
        ' confirmation page or after an operation.
        ReinstallButton.Visibility = Visibility.Collapsed
        UninstallButton.Visibility = Visibility.Collapsed
        DownloadProgress.Visibility = Visibility.Collapsed
        TargetVersionPanel.Visibility = Visibility.Collapsed
        ResidualEvidencePanel.Visibility = Visibility.Collapsed
        AvailableVersionsPanel.Visibility = Visibility.Collapsed
        InitialInstallationPanel.Visibility = Visibility.Collapsed
        MaintenancePanel.Visibility = Visibility.Collapsed
        ActionPanel.Visibility = Visibility.Visible
        SpecificVersionPanel.Visibility = Visibility.Visible

        ' A state not listed here leaves only the action panel and the typed-version panel
        ' visible.
        Select Case _detection.State
            Case InstallationState.NotInstalled
                VersionText.Text = "Aucune installation détectée"
                StatusText.Text = "Installation initiale de Diagnostic Suite 8"
                StatusDescriptionText.Text = "Commencez par activer la licence et installer la version de base. Les mises à jour seront proposées ensuite."
                InitialInstallationPanel.Visibility = Visibility.Visible
                ' A first installation installs only the base version, so the typed-version option
                ' is hidden until something is installed.
                SpecificVersionPanel.Visibility = Visibility.Collapsed

            Case InstallationState.Installed
                VersionText.Text = $"Version installée {If(String.IsNullOrWhiteSpace(_detection.Version), "inconnue", _detection.Version)}"
                StatusText.Text = "Choisissez la version de Diagnostic Suite à installer."
                StatusDescriptionText.Text = "Vous pouvez mettre à jour l'application ou revenir à une version antérieure."
                ReinstallButton.Visibility = Visibility.Visible
                UninstallButton.Visibility = Visibility.Visible
                AvailableVersionsPanel.Visibility = Visibility.Visible
                MaintenancePanel.Visibility = Visibility.Visible

            Case InstallationState.PartialInstallation
                VersionText.Text = "Installation incomplète détectée"
                StatusText.Text = "Des composants de Diagnostic Suite sont présents."
                StatusDescriptionText.Text = "Une réparation/réinstallation est recommandée. Vous pouvez également relancer le nettoyage de l'installation existante."
                ' The detection evidence uses " ; " as a separator; "a ; b" becomes two bullet
                ' lines "• a" and "• b".
                ResidualEvidenceText.Text = "• " & _detection.Evidence.Replace(" ; ",
                                                                                Environment.NewLine & "• ")
                ResidualEvidencePanel.Visibility = Visibility.Visible
                ReinstallButton.Content = "Réparer / Réinstaller"
                ReinstallButton.Width = 175
                ReinstallButton.Visibility = Visibility.Visible
                UninstallButton.Visibility = Visibility.Visible
                MaintenancePanel.Visibility = Visibility.Visible
        End Select

        ' Detail text for the installed and not-installed states; the partial state replaces it
        ' just below because its evidence is already listed above.
        DetailText.Text = $"{_detection.ApplicationExecutable} — {_detection.Evidence}"

        If _detection.State = InstallationState.PartialInstallation Then
            DetailText.Text = "Les éléments listés ci-dessus empêchent de considérer la désinstallation comme complète."
        End If

        If _operationPreversion Then
            VersionText.Text &= " — canal préversion"
            StatusDescriptionText.Text &= Environment.NewLine & "Le canal de préversion CloudIS sera utilisé pour la recherche de mise à jour."
        End If

        ' Diagnostic mode reports Success, since detection alone is the requested result, and
        ' turns the cancel button into a close button.
        If _detectionOnly Then
            _exitCode = SetupExitCode.Success
            StatusDescriptionText.Text &= Environment.NewLine &
                "Mode diagnostic : toutes les actions sont désactivées."
            SetActionButtonsEnabled(False)
            CancelButton.Content = "Fermer"
        Else
            SetActionButtonsEnabled(True)
            CancelButton.Content = "Annuler"
        End If
    End Sub

    ''' <summary>
    ''' Présente une version publiée dans l'option de mise à jour.
    ''' </summary>
    ''' <param name="available">Présence de la version dans le snapshot vérifié.</param>
    ''' <param name="version">Version publiée.</param>
    ''' <param name="versionDateUtc">Date de publication UTC optionnelle.</param>
    ''' <returns>Libellé utilisateur de la version, sans expiration.</returns>
    Private Shared Function FormatAvailableVersion(available As Boolean,
                                                   version As Version,
                                                   versionDateUtc As Date?) As String
        ' Returns the placeholder when the channel has no entry, even if a version object exists.
        If Not available OrElse version Is Nothing Then Return "Aucune version publiée"

        Dim value = version.ToString()

        If versionDateUtc.HasValue Then
            value &= " — " & versionDateUtc.Value.ToLocalTime().ToString("dd/MM/yyyy")
        End If

        Return value
    End Function

    Private Sub SetActionButtonsEnabled(enabled As Boolean)
        ' Each version button also needs a known version and the typed-version button needs a
        ' parsable entry, so enabling all buttons can still leave some of them disabled.
        OfficialVersionButton.IsEnabled = enabled AndAlso _officialAvailableVersion IsNot Nothing
        PreversionVersionButton.IsEnabled = enabled AndAlso _preversionAvailableVersion IsNot Nothing
        InitialInstallationButton.IsEnabled = enabled
        SpecificVersionButton.IsEnabled = enabled AndAlso IsSpecificVersionValid()
        SpecificVersionTextBox.IsEnabled = enabled
        SpecificPreversionCheckBox.IsEnabled = enabled
        ReinstallButton.IsEnabled = enabled
        UninstallButton.IsEnabled = enabled
    End Sub

    Private Sub InitialInstallation_Click(sender As Object, e As RoutedEventArgs)
        ' Validation rewrites the three path boxes with full paths, and BuildInstallerArguments
        ' later reads those boxes, so it has to run before StartAction.
        If _running OrElse _detectionOnly OrElse Not ValidateInitialInstallationPaths() Then Return
        'Aucune version explicite n'est transmise pour l'installation initiale de la version de base.
        _operationRequestedVersion = String.Empty
        ' The channel is not reset here: a preview channel forced by
        ' SelectInitialBootstrapChannelAsync stays in effect for the initial installation.
        ConfigureBootstrapService(_operationPreversion)
        StartAction(SetupAction.Install)
    End Sub

    Private Sub ToggleInitialPaths_Click(sender As Object, e As RoutedEventArgs)
        ' Flips the card between shown and hidden and sets the button label to the opposite
        ' action.
        Dim visible = InitialPathsCard.Visibility = Visibility.Visible
        InitialPathsCard.Visibility = If(visible,
                                         Visibility.Collapsed,
                                         Visibility.Visible)
        ToggleInitialPathsButton.Content = If(visible,
                                              "Afficher les chemins d'installation  ▾",
                                              "Masquer les chemins d'installation  ▴")
    End Sub

    Private Function ValidateInitialInstallationPaths() As Boolean
        ' Stops at the first invalid box: it shows the card, reports the error and focuses that
        ' box, and the remaining boxes are not checked.
        For Each pathTextBox In {InitialApplicationPathTextBox,
                                 InitialDsLivePathTextBox,
                                 InitialDsArchivePathTextBox}
            Try
                If String.IsNullOrWhiteSpace(pathTextBox.Text) Then
                    ' An empty or blank box is turned into an exception so it follows the same
                    ' error display as an invalid path.
                    Throw New ArgumentException("Le chemin est obligatoire.")
                End If

                ' Path.GetFullPath throws for invalid paths and resolves relative ones against the
                ' current directory; a relative entry such as "Data" is stored as an absolute path
                ' under that directory.
                pathTextBox.Text = Path.GetFullPath(pathTextBox.Text.Trim())
            Catch ex As Exception
                StatusDescriptionText.Text = "Un dossier d'installation est invalide : " & ex.Message
                InitialPathsCard.Visibility = Visibility.Visible
                ToggleInitialPathsButton.Content = "Masquer les chemins d'installation  ▴"
                pathTextBox.Focus()
                Return False
            End Try
        Next

        Return True
    End Function

    Private Sub OfficialVersion_Click(sender As Object, e As RoutedEventArgs)
        If _officialAvailableVersion IsNot Nothing Then
            ' The button sends the exact version found by LoadAvailableVersionsAsync on the
            ' official channel, so the update targets that version and not whatever the channel
            ' offers later.
            StartVersionAction(False, _officialAvailableVersion.ToString())
        End If
    End Sub

    Private Sub PreversionVersion_Click(sender As Object, e As RoutedEventArgs)
        If _preversionAvailableVersion IsNot Nothing Then
            StartVersionAction(True, _preversionAvailableVersion.ToString())
        End If
    End Sub

    Private Sub SpecificVersion_Click(sender As Object, e As RoutedEventArgs)
        Dim parsedVersion As Version = Nothing

        If Not Version.TryParse(SpecificVersionTextBox.Text.Trim(), parsedVersion) Then
            SpecificVersionValidationText.Text = "Le numéro de version est invalide. Exemple attendu : 8.9.1.2."
            SpecificVersionTextBox.Focus()
            Return
        End If

        StartVersionAction(SpecificPreversionCheckBox.IsChecked.GetValueOrDefault(False),
                       parsedVersion.ToString())
    End Sub

    Private Sub SpecificVersionTextChanged(sender As Object, e As TextChangedEventArgs)
        ' The handler can run while the button field is still Nothing; returning early avoids
        ' touching it then.
        If SpecificVersionButton Is Nothing Then Return
        ' Recomputes the button state from the same three conditions SetActionButtonsEnabled uses,
        ' so typing never enables it during an operation or in diagnostic mode.
        SpecificVersionButton.IsEnabled = Not _detectionOnly AndAlso
                                      Not _running AndAlso
                                      IsSpecificVersionValid()
        SpecificVersionValidationText.Text =
        If(IsSpecificVersionValid(),
           "Cette version sera téléchargée et installée, même si elle est antérieure.",
           "Saisissez une version publiée, par exemple 8.9.1.2.")
    End Sub

    Private Function IsSpecificVersionValid() As Boolean
        ' Returns False while the box does not exist yet, which keeps SetActionButtonsEnabled
        ' usable at any time.
        If SpecificVersionTextBox Is Nothing Then Return False
        Dim parsedVersion As Version = Nothing
        Return Version.TryParse(SpecificVersionTextBox.Text.Trim(), parsedVersion)
    End Function

    ''' <summary>
    ''' Shared by the three version buttons: it stores the channel and trimmed version, rebuilds the
    ''' service for that channel, and chooses Install when nothing is installed and Update
    ''' otherwise; for Install, BuildInstallerArguments does not pass the requested version.
    ''' </summary>
    Private Sub StartVersionAction(preversion As Boolean, targetVersion As String)
        _operationPreversion = preversion
        _operationRequestedVersion = If(targetVersion, String.Empty).Trim()
        ConfigureBootstrapService(_operationPreversion)
        StartAction(If(_detection.State = InstallationState.NotInstalled,
               SetupAction.Install,
               SetupAction.Update))
    End Sub

    Private Sub ConfigureBootstrapService(preversion As Boolean)
        ' Disposing the old service before replacing it keeps only one instance alive; the preview
        ' flag only selects which manifest location the new instance reads.
        If _service IsNot Nothing Then _service.Dispose()
        _service = New BootstrapDownloadService(
        If(preversion,
            "https://updates.example/SETUP/PREVERSION/DS8InstallerManifest.json",
            "https://updates.example/SETUP/DS8InstallerManifest.json")
    )
    End Sub

    Private Sub Reinstall_Click(sender As Object, e As RoutedEventArgs)
        ' The channel goes back to the window's own choice, so a reinstall never inherits a
        ' channel or version picked for an earlier update.
        If _running OrElse _detectionOnly Then Return
        'La réinstallation parcourt tous les fichiers avec ISUpdate : elle ne doit donc pas conserver une version demandée lors d'une mise à jour précédente.
        _operationPreversion = _preversion
        _operationRequestedVersion = String.Empty
        ConfigureBootstrapService(_operationPreversion)

        ' Only shows the confirmation page; the operation starts in ConfirmReinstall_Click, and
        ' CancelReinstall_Click restores the main screen through ConfigureDetectedInstallation.
        DefaultContentPanel.Visibility = Visibility.Collapsed
        ReinstallConfirmationPanel.Visibility = Visibility.Visible
        CancelButton.Visibility = Visibility.Collapsed
        MaintenancePanel.Visibility = Visibility.Collapsed
        DetailText.Text = "La réinstallation conserve les données DSLive et DSArchive."
    End Sub


    Private Sub ConfirmReinstall_Click(sender As Object, e As RoutedEventArgs)
        ReinstallConfirmationPanel.Visibility = Visibility.Collapsed
        DefaultContentPanel.Visibility = Visibility.Visible
        CancelButton.Visibility = Visibility.Visible
        MaintenancePanel.Visibility = Visibility.Collapsed
        ' The confirmation page hid the main buttons, so they are restored before StartAction
        ' takes over the screen.
        StartAction(SetupAction.Reinstall)
    End Sub

    Private Sub CancelReinstall_Click(sender As Object, e As RoutedEventArgs)
        ReinstallConfirmationPanel.Visibility = Visibility.Collapsed
        DefaultContentPanel.Visibility = Visibility.Visible
        CancelButton.Visibility = Visibility.Visible
        ' ConfigureDetectedInstallation rebuilds the panels hidden by Reinstall_Click, including
        ' the maintenance panel.
        ConfigureDetectedInstallation()
    End Sub

    Private Sub Uninstall_Click(sender As Object, e As RoutedEventArgs)
        If _running OrElse _detectionOnly Then Return
        ' Each uninstall request restarts at page 1 with an empty phrase box, so an earlier
        ' partial confirmation is never reused.
        _uninstallStep = 1
        UninstallConfirmationTextBox.Text = String.Empty
        DefaultContentPanel.Visibility = Visibility.Collapsed
        ReinstallConfirmationPanel.Visibility = Visibility.Collapsed
        UninstallConfirmationPanel.Visibility = Visibility.Visible
        MaintenancePanel.Visibility = Visibility.Collapsed
        CancelButton.Visibility = Visibility.Collapsed
        DisplayUninstallConfirmationStep()
    End Sub

    Private Sub DisplayUninstallConfirmationStep()
        ' Shows the page number as "CONFIRMATION 2 / 3" for page 2.
        UninstallStepText.Text = "CONFIRMATION " &
                                 _uninstallStep.ToString() &
                                 " / 3"
        UninstallPhrasePanel.Visibility =
            If(_uninstallStep = 3,
               Visibility.Visible,
               Visibility.Collapsed)
        UninstallBackButton.Content =
            If(_uninstallStep = 1,
               "Annuler",
               "Retour")

        Select Case _uninstallStep
            Case 1
                UninstallMessageText.Text =
                    "Vous avez demandé la suppression de l'application Diagnostic Suite et toutes ses données."
                UninstallContinueButton.Content = "Continuer"
                UninstallContinueButton.IsEnabled = True
            Case 2
                UninstallMessageText.Text =
                    "Avez-vous sauvegardé toutes les données ?"
                UninstallContinueButton.Content = "Oui, j'ai sauvegardé"
                UninstallContinueButton.IsEnabled = True
            ' Page 3 and any higher value show the phrase box; its continue button starts disabled
            ' until UpdateUninstallConfirmationValidation accepts the phrase.
            Case Else
                UninstallMessageText.Text =
                    "Toutes les données de Diagnostic Suite sur votre ordinateur vont être supprimées."
                UninstallContinueButton.Content = "Tout supprimer"
                UpdateUninstallConfirmationValidation()
                UninstallConfirmationTextBox.Focus()
        End Select

        ' The three folders that will be deleted are listed on every page, taken from the current
        ' detection result.
        UninstallPathsText.Text =
            "Application : " & _detection.InstallationPath &
            Environment.NewLine &
            "Données actives : " & _detection.DsLivePath &
            Environment.NewLine &
            "Archives : " & _detection.DsArchivePath
    End Sub

    Private Sub UninstallBack_Click(sender As Object, e As RoutedEventArgs)
        ' Back moves one page down; from page 1 it leaves the confirmation and restores the main
        ' screen.
        If _uninstallStep > 1 Then
            _uninstallStep -= 1
            DisplayUninstallConfirmationStep()
            Return
        End If

        UninstallConfirmationPanel.Visibility = Visibility.Collapsed
        DefaultContentPanel.Visibility = Visibility.Visible
        CancelButton.Visibility = Visibility.Visible
        ConfigureDetectedInstallation()
    End Sub

    Private Sub UninstallContinue_Click(sender As Object, e As RoutedEventArgs)
        ' Pages 1 and 2 only advance; the operation can start only from page 3 and only with the
        ' exact phrase.
        If _uninstallStep < 3 Then
            _uninstallStep += 1
            DisplayUninstallConfirmationStep()
            Return
        End If

        If Not IsUninstallConfirmationValid() Then Return
        UninstallConfirmationPanel.Visibility = Visibility.Collapsed
        DefaultContentPanel.Visibility = Visibility.Visible
        CancelButton.Visibility = Visibility.Visible
        ' Uninstall takes no target version, so any version left from an earlier update choice is
        ' cleared.
        _operationRequestedVersion = String.Empty
        StartAction(SetupAction.Uninstall)
    End Sub

    Private Sub UninstallConfirmationTextChanged(sender As Object, e As TextChangedEventArgs)
        ' Typing is checked only on page 3; the null check covers calls made before the button
        ' field is set.
        If UninstallContinueButton Is Nothing OrElse _uninstallStep <> 3 Then Return
        UpdateUninstallConfirmationValidation()
    End Sub

    Private Sub UpdateUninstallConfirmationValidation()
        Dim valid = IsUninstallConfirmationValid()
        UninstallContinueButton.IsEnabled = valid
        UninstallValidationText.Text = If(valid,
                                          "Confirmation reconnue.",
                                          "La saisie doit respecter exactement les majuscules.")
    End Sub

    Private Function IsUninstallConfirmationValid() As Boolean
        ' Ordinal comparison: "tout supprimer" or a trailing space is rejected, only the exact
        ' upper-case phrase is accepted.
        Return String.Equals(UninstallConfirmationTextBox.Text,
                             "TOUT SUPPRIMER",
                             StringComparison.Ordinal)
    End Function

    Private Sub DisplayHostedPrompt(line As String)
        ' Expected line: "Prompt|id|type|title|description", with type, title and description
        ' encoded as Base64 of UTF-8 text; at most five parts are produced, so any further
        ' separator stays inside the description.
        Dim parts = line.Split({"|"c}, 5)

        If parts.Length <> 5 Then
            SetupTrace.Write("HOST", "Demande interactive ISUpdate invalide.")
            Return
        End If

        Try
            ' The request id is kept as plain text because the answer must send it back unchanged.
            _hostedPromptRequestId = parts(1)
            _hostedPromptType = DecodeHostedValue(parts(2))
            HostedPromptTitle.Text = DecodeHostedValue(parts(3))
            HostedPromptDescription.Text = DecodeHostedValue(parts(4))
        Catch ex As FormatException
            SetupTrace.Write("HOST", "Texte de demande interactive ISUpdate invalide.")
            Return
        End Try

        ' The type picks which input panel is shown, ignoring case; any other type opens the popup
        ' with neither panel.
        LicenceChoicePromptPanel.Visibility =
            If(String.Equals(_hostedPromptType,
                             "LicenceChoice",
                             StringComparison.OrdinalIgnoreCase),
               Visibility.Visible,
               Visibility.Collapsed)
        VerificationCodePromptPanel.Visibility =
            If(String.Equals(_hostedPromptType,
                             "VerificationCode",
                             StringComparison.OrdinalIgnoreCase),
               Visibility.Visible,
               Visibility.Collapsed)
        HostedPromptPopup.Visibility = Visibility.Visible

        ' A verification code prompt clears any earlier code before taking focus; otherwise focus
        ' goes to the activation key box.
        If VerificationCodePromptPanel.Visibility = Visibility.Visible Then
            VerificationCodeTextBox.Clear()
            VerificationCodeTextBox.Focus()
        Else
            ActivationKeyTextBox.Focus()
        End If
    End Sub

    Private Shared Function DecodeHostedValue(value As String) As String
        ' Throws FormatException on invalid Base64, which both callers catch and trace.
        Return Encoding.UTF8.GetString(Convert.FromBase64String(value))
    End Function

    Private Sub DisplayHostedProgress(line As String)
        If String.IsNullOrWhiteSpace(line) Then Return

        ' Expected line: "stage|percent|indeterminate|message", with the message as Base64 of
        ' UTF-8 text; a line without exactly four parts is ignored.
        Dim parts = line.Split({"|"c}, 4)
        If parts.Length <> 4 Then Return

        Dim stage = parts(0)
        Dim message = String.Empty
        Dim percentage As Integer
        Dim percentageIsValid As Boolean

        ' An undecodable message is traced and left empty, so the stage label is displayed
        ' instead.
        Try
            message = Encoding.UTF8.GetString(Convert.FromBase64String(parts(3)))
        Catch ex As FormatException
            SetupTrace.Write("PROGRESS",
                             "Titre de progression invalide reçu d'ISUpdate.")
        End Try

        ' A non-numeric percent or a third field of "1" makes the bar indeterminate.
        percentageIsValid = Integer.TryParse(parts(1), percentage)
        Dim indeterminate =
            parts(2) = "1" OrElse Not percentageIsValid

        ' For the Result stage the percent field carries the result code, which StartAction reads
        ' after an uninstall; the screen is not changed for it.
        If String.Equals(stage, "Result", StringComparison.OrdinalIgnoreCase) Then
            If percentageIsValid Then _hostedResultCode = percentage
            _hostedResultMessage = message
            SetupTrace.Write(
            "RESULT",
            "Résultat du worker hébergé reçu : " & If(percentageIsValid, percentage.ToString(), "invalide") & "."
            )
            Return
        End If

        StatusText.Text = If(String.IsNullOrWhiteSpace(message),
                             GetStageLabel(stage),
                             message)
        StatusDescriptionText.Text = GetStageDescription(stage)
        DownloadProgress.IsIndeterminate = indeterminate

        ' The value is clamped to 0–100: "Downloading|42|0|…" shows 42 and the detail
        ' "Téléchargement des fichiers — 42 %", while 150 is shown as 100.
        If Not indeterminate Then
            DownloadProgress.Value =
                Math.Max(0, Math.Min(100, percentage))
            DetailText.Text =
                GetStageLabel(stage) & " — " &
                DownloadProgress.Value.ToString("0") & " %"
        Else
            DetailText.Text = GetStageLabel(stage)
        End If

        SetupTrace.Write("PROGRESS",
                         stage & "; " &
                         If(percentageIsValid,
                            percentage.ToString() & " %",
                            "indéterminé") & "; " &
                         message)
    End Sub

    Private Shared Function GetStageLabel(stage As String) As String
        ' Stage names are matched with case, unlike the Result check; any unknown or differently
        ' cased name gets the generic label.
        Select Case stage
            Case "Preparing" : Return "Préparation de la mise à jour"
            Case "CheckingFiles" : Return "Comparaison des fichiers"
            Case "Downloading" : Return "Téléchargement des fichiers"
            Case "StoppingServices" : Return "Arrêt des services DS8"
            Case "WaitingForApplication" : Return "Fermeture de Diagnostic Suite"
            Case "Installing" : Return "Installation des fichiers"
            Case "RollingBack" : Return "Restauration de la version précédente"
            Case "Uninstalling" : Return "Désinstallation de Diagnostic Suite"
            Case "StartingServices" : Return "Redémarrage des services DS8"
            Case "Completed" : Return "Finalisation de la mise à jour"
            Case Else : Return "Mise à jour de Diagnostic Suite"
        End Select
    End Function

    Private Shared Function GetStageDescription(stage As String) As String
        ' Same stage names as GetStageLabel, with a generic description for any other value.
        Select Case stage
            Case "Preparing"
                Return "ISUpdate prépare les répertoires de travail et le manifeste."
            Case "CheckingFiles"
                Return "Les versions, tailles et empreintes SHA-256 des fichiers sont contrôlées."
            Case "Downloading"
                Return "Seuls les fichiers absents ou différents sont téléchargés depuis CloudIS."
            Case "StoppingServices"
                Return "Les services nécessaires sont arrêtés avant le remplacement des fichiers."
            Case "WaitingForApplication"
                Return "Diagnostic Suite doit être complètement arrêté avant de poursuivre."
            Case "Installing"
                Return "Les fichiers existants sont sauvegardés puis remplacés."
            Case "RollingBack"
                Return "Une erreur a déclenché la restauration automatique des fichiers sauvegardés."
            Case "Uninstalling"
                Return "Les services, l'application, les données actives et les archives sont supprimés."
            Case "StartingServices"
                Return "Les services arrêtés par l'installation sont redémarrés."
            Case "Completed"
                Return "Les derniers contrôles sont en cours."
            Case Else
                Return "Le moteur ISUpdate poursuit l'opération en arrière-plan."
        End Select
    End Function

    ''' <summary>
    ''' Arrête les processus bloquants avant d'affecter les chemins bootstrap, par exemple un ISUpdate parent encore vivant mais sans worker hébergé.
    ''' </summary>
    ''' <param name="preservedCacheSession">Session en cache utilisée par cette opération.</param>
    ''' <returns>Toujours vide : les arrêts impossibles sont repris par le moteur élevé.</returns>
    Private Function StopBlockingProcesses(Optional preservedCacheSession As String = Nothing) As String
        ' Failures are collected only for the trace; the method returns Nothing in every case, so
        ' a process that does not stop is left to the elevated installer, which receives
        ' /killothers.
        Dim failures As New List(Of String)()
        Dim updaterStopped = False

        ' The application is stopped before the updater; the flag is only raised by the updater
        ' pass.
        StopProcessesByName("Impartial",
                     "Diagnostic Suite",
                     failures,
                     updaterStopped)
        StopProcessesByName("ISUpdate",
                     "ISUpdate",
                     failures,
                     updaterStopped)

        ' Only a confirmed updater stop triggers the cleanup, and the session of the current
        ' operation, when given, is passed so it is kept.
        If updaterStopped Then
            BootstrapDownloadService.CleanupAfterTerminatedUpdater(preservedCacheSession)
        End If
        If failures.Count > 0 Then
            SetupTrace.Write("PROCESS", "L'arrêt sera repris par le moteur élevé : " & String.Join(" ; ", failures) & ".")
        End If
        Return Nothing
    End Function

    Private Shared Sub StopProcessesByName(processName As String,
                                           displayName As String,
                                           failures As List(Of String),
                                           ByRef updaterStopped As Boolean)
        ' Every returned process object is disposed in the Finally, including the skipped and
        ' failed ones.
        For Each runningProcess As Process In Process.GetProcessesByName(processName)
            Try
                ' A process that has already ended needs no stop and is not reported.
                If runningProcess.HasExited Then Continue For

                Dim pid = runningProcess.Id
                SetupTrace.Write("PROCESS",
                         "Arrêt automatique de " & displayName &
                         " (PID " & pid.ToString() & ").")
                runningProcess.Kill()

                ' Waits at most 10 seconds for the killed process; a longer exit is recorded as a
                ' failure, not as an error stopping the setup.
                If Not runningProcess.WaitForExit(10000) Then
                    failures.Add(displayName & " (PID " & pid.ToString() &
                             ")")
                    SetupTrace.Write("PROCESS",
                             "Le processus " & displayName &
                             " n'est pas terminé après 10 secondes.")
                ElseIf String.Equals(processName,
                             "ISUpdate",
                             StringComparison.OrdinalIgnoreCase) Then
                    updaterStopped = True
                    SetupTrace.Write("PROCESS",
                             displayName &
                             " arrêté automatiquement (PID " &
                             pid.ToString() & ").")
                Else
                    SetupTrace.Write("PROCESS",
                             displayName &
                             " arrêté automatiquement (PID " &
                             pid.ToString() & ").")
                End If
            Catch ex As InvalidOperationException
                ' An InvalidOperationException means the process could not be queried, typically
                ' because it already ended, and is skipped without being recorded.
                Continue For
            Catch ex As Exception
                failures.Add(displayName & " : " & ex.Message)
                SetupTrace.Write("PROCESS",
                         "Arrêt automatique impossible pour " &
                         displayName & " : " & ex.ToString())
            Finally
                runningProcess.Dispose()
            End Try
        Next
    End Sub

    Private Sub ShowBlockedProcessState(message As String)
        ' Nothing was changed, so the result is Cancelled and the user stays on a usable screen.
        _exitCode = SetupExitCode.Cancelled
        StatusText.Text = "Un processus n'a pas pu être arrêté."
        StatusDescriptionText.Text = message
        DetailText.Text = "Aucune modification n'a été effectuée."

        ' Restores the panel matching the detected state, guarding against a missing detection
        ' result.
        InitialInstallationPanel.Visibility =
            If(_detection IsNot Nothing AndAlso _detection.State =
           InstallationState.NotInstalled,
           Visibility.Visible,
           Visibility.Collapsed)
        AvailableVersionsPanel.Visibility =
            If(_detection IsNot Nothing AndAlso _detection.State =
           InstallationState.Installed,
           Visibility.Visible,
           Visibility.Collapsed)
        ActionPanel.Visibility = Visibility.Visible
        DownloadProgress.Visibility = Visibility.Collapsed
        CancelButton.Visibility = Visibility.Visible
        CancelButton.IsEnabled = True
        CancelButton.Content = "Annuler"

        ' Re-enables the actions so the user can retry after closing the blocking process.
        SetActionButtonsEnabled(True)

        SetupTrace.Write("PROCESS",
                     "Opération bloquée avant lancement : " &
                     message.Replace(Environment.NewLine, " "))
    End Sub

    Private Function BuildInstallerArguments(action As SetupAction,
                                             Optional progressPipeName As String = Nothing) As String
        Dim arguments As String

        ' Install uses the three path boxes normalized by ValidateInitialInstallationPaths;
        ' Reinstall and Uninstall reuse the detected paths; Update passes the detected executable
        ' and is the only action that forwards a requested version.
        Select Case action
            Case SetupAction.Install
                arguments = "/install /baseonly /hosted " &
                    "/exepath:" & QuoteArgument(InitialApplicationPathTextBox.Text.Trim()) & " " &
                    "/dslive:" & QuoteArgument(InitialDsLivePathTextBox.Text.Trim()) & " " &
                    "/dsarchive:" & QuoteArgument(InitialDsArchivePathTextBox.Text.Trim())
                ' The pipe switch is added only when StartAction created a pipe name.
                If Not String.IsNullOrWhiteSpace(progressPipeName) Then
                    arguments &= " /progresspipe:" & progressPipeName
                End If
                If _operationPreversion Then
                    arguments &= " /preversion"
                End If
            Case SetupAction.Reinstall
                arguments = "/reinstall /hosted " &
                    "/exepath:" & QuoteArgument(_detection.InstallationPath) & " " &
                    "/dslive:" & QuoteArgument(_detection.DsLivePath) & " " &
                    "/dsarchive:" & QuoteArgument(_detection.DsArchivePath)
                If _operationPreversion Then
                    arguments &= " /preversion"
                End If

                If Not String.IsNullOrWhiteSpace(progressPipeName) Then
                    arguments &= " /progresspipe:" & progressPipeName
                End If

            Case SetupAction.Update
                arguments = "/mode:full /hosted /app:" &
                    QuoteArgument(_detection.ApplicationExecutable)
                If _operationPreversion Then
                    arguments &= " /preversion"
                End If
                If Not String.IsNullOrWhiteSpace(_operationRequestedVersion) Then
                    arguments &= " /version:" & _operationRequestedVersion
                End If

                If Not String.IsNullOrWhiteSpace(progressPipeName) Then
                    arguments &= " /progresspipe:" & progressPipeName
                End If
            Case SetupAction.Uninstall
                ' /uninstallconfirmed is always sent, because the three confirmation pages have
                ' already been passed before StartAction is reached.
                arguments = "/uninstall /hosted /uninstallconfirmed " &
                    "/exepath:" & QuoteArgument(_detection.InstallationPath) & " " &
                    "/dslive:" & QuoteArgument(_detection.DsLivePath) & " " &
                    "/dsarchive:" & QuoteArgument(_detection.DsArchivePath)
                If Not String.IsNullOrWhiteSpace(progressPipeName) Then
                    arguments &= " /progresspipe:" & progressPipeName
                End If
            Case Else
                ' An unknown action throws before anything is launched; StartAction catches it and
                ' shows the error state.
                Throw New InvalidOperationException("Action d'installation inconnue.")
        End Select

        ' /killothers is added for every action; /modetrace only in trace mode.
        arguments &= " /killothers"
        If _modeTrace Then arguments &= " /modetrace"
        Return arguments
    End Function

    ''' <summary>
    ''' Entoure un chemin des guillemets imposés par le programme d'installation.
    ''' </summary>
    ''' <param name="value">Chemin à transmettre au programme d'installation.</param>
    ''' <returns>Chemin protégé par des guillemets.</returns>
    ''' <exception cref="ArgumentException">Le chemin contient un guillemet non autorisé par la ligne de commande.</exception>
    Private Shared Function QuoteArgument(value As String) As String
        ' Nothing becomes an empty quoted value "".
        Dim safeValue = If(value, String.Empty)
        'Le programme d'installation découpe les arguments sur les guillemets ; un guillemet interne rendrait donc le chemin ambigu.
        If safeValue.Contains(Chr(34)) Then
            Throw New ArgumentException("Un chemin contient un guillemet non autorisé.", NameOf(value))
        End If

        ' Example: C:\Program Files\App becomes "C:\Program Files\App", so spaces stay inside one
        ' argument.
        Return Chr(34) & safeValue & Chr(34)
    End Function

    Private Shared Function GetRunningMessage(action As SetupAction) As String
        Select Case action
            Case SetupAction.Update : Return "Mise à jour de Diagnostic Suite en cours..."
            Case SetupAction.Reinstall : Return "Réinstallation de Diagnostic Suite en cours..."
            Case SetupAction.Uninstall : Return "Désinstallation de Diagnostic Suite en cours..."
            Case Else : Return "Installation de Diagnostic Suite en cours..."
        End Select
    End Function

    Private Function GetTargetVersionDisplay(action As SetupAction) As String
        ' The channel text comes from the operation fields, so it reflects a channel forced by
        ' SelectInitialBootstrapChannelAsync or chosen by a button.
        Dim channel = If(_operationPreversion, "canal préversion", "canal officiel")

        If action = SetupAction.Reinstall Then
            Dim installedVersion = If(_detection Is Nothing, String.Empty, _detection.Version)
            If String.IsNullOrWhiteSpace(installedVersion) Then
                installedVersion = "inconnue"
            End If
            Return "Version " & installedVersion & " — réinstallation — " & channel
        ElseIf action = SetupAction.Uninstall Then
            Return "Désinstallation de la version actuellement installée"
        ElseIf action = SetupAction.Install Then
            Return "Installation initiale — activation de la licence puis installation de la version de base"
        Else
            ' An update without an explicit version shows a placeholder, because the installer
            ' picks the version itself.
            Dim targetVersion = _operationRequestedVersion
            If String.IsNullOrWhiteSpace(targetVersion) Then
                targetVersion = "en cours de détermination"
            End If
            Return "Version " & targetVersion & " — " & channel
        End If
    End Function

    Private Sub HandleInstallerResult(action As SetupAction)
        ' After an uninstall the machine is checked again whatever the exit code; any remaining
        ' item turns the result into an error and shows what is left, with the Uninstall button
        ' available to retry.
        If action = SetupAction.Uninstall Then
            Dim remainingAfterUninstall = New InstallationDetectionService().Detect()
            If remainingAfterUninstall.State <> InstallationState.NotInstalled Then
                _detection = remainingAfterUninstall
                ConfigureDetectedInstallation()
                VersionText.Text = "Désinstallation incomplète détectée"
                StatusText.Text =
                    "La désinstallation n'a pas supprimé tous les éléments."
                StatusDescriptionText.Text =
                    If(String.IsNullOrWhiteSpace(_hostedResultMessage),
                       "Vous pouvez relancer le nettoyage avec le bouton Désinstaller.",
                       _hostedResultMessage)
                DetailText.Text =
                    "Les éléments encore présents sont affichés ci-dessus."
                _exitCode = SetupExitCode.ErrorOccurred
                SetupTrace.Write(
                    "UNINSTALL",
                    "Résidus détectés après la désinstallation : " &
                    remainingAfterUninstall.Evidence
                )
                Return
            End If
        End If

        Select Case _exitCode
            ' InstallationCompleted is the only code treated as a finished change.
            Case SetupExitCode.InstallationCompleted
                ' An initial install keeps the window open: the machine is checked again and, if
                ' the installation is found, the version choices are shown so an update can
                ' follow, with Success as the exit code.
                If action = SetupAction.Install Then
                    Dim installed = New InstallationDetectionService().Detect()
                    _detection = installed
                    ConfigureDetectedInstallation()

                    If installed.State = InstallationState.Installed Then
                        StatusText.Text =
                            "Installation initiale terminée."
                        StatusDescriptionText.Text =
                            "La licence est activée et la version de base est installée. " &
                            "Choisissez maintenant la version officielle ou la préversion à installer."
                        DetailText.Text =
                            installed.ApplicationExecutable &
                            " — version " &
                            If(String.IsNullOrWhiteSpace(installed.Version),
                               "inconnue",
                               installed.Version)
                        _exitCode = SetupExitCode.Success
                        SetupTrace.Write(
                            "INSTALL",
                            "Installation initiale terminée ; " &
                            "affichage des mises à jour disponibles."
                        )
                    Else
                        ShowTerminalState(
                            "L'installation initiale est terminée, mais " &
                            "l'installation n'a pas pu être détectée correctement.",
                            SetupExitCode.ErrorOccurred
                        )
                    End If

                    Return
                End If

                Dim operationText As String
                Select Case action
                    Case SetupAction.Update
                        operationText = "Diagnostic Suite 8 a été mis à jour."
                    Case SetupAction.Reinstall
                        operationText = "Diagnostic Suite 8 a été réinstallé."
                    Case SetupAction.Uninstall
                        operationText = "Diagnostic Suite 8 a été désinstallé."
                    Case Else
                        operationText = "Diagnostic Suite 8 a été installé avec succès."
                End Select
                StatusText.Text = operationText
                DetailText.Text =
                    "Opération terminée"
                DownloadProgress.IsIndeterminate = False
                DownloadProgress.Value = 100
                _allowClose = True
                ' Any other completed action closes the application at once with
                ' InstallationCompleted as the process exit code.
                Application.Current.Shutdown(CInt(_exitCode))
            ' Success without a completed change means nothing needed updating.
            Case SetupExitCode.Success
                ShowTerminalState("Diagnostic Suite 8 est déjà à jour.",
                                  SetupExitCode.Success)
            Case SetupExitCode.Cancelled
                ShowTerminalState("L'opération a été annulée.",
                                  SetupExitCode.Cancelled)
            ' Any other code, including values outside the enum, is a failure; the installer's own
            ' message is preferred over the numeric code.
            Case Else
                ShowTerminalState(
                    If(String.IsNullOrWhiteSpace(_hostedResultMessage),
                       "L'opération ne s'est pas terminée correctement. " &
                       "Code retourné : " & CInt(_exitCode).ToString() & ".",
                       _hostedResultMessage),
                    SetupExitCode.ErrorOccurred)
        End Select
    End Sub

    Private Sub DisplayProgress(value As BootstrapProgress)
        If value Is Nothing Then Return
        StatusText.Text = value.Message
        ' A missing percentage is treated as indeterminate; otherwise the value is clamped to
        ' 0–100 while the detail shows the raw number.
        If value.IsIndeterminate OrElse Not value.Percentage.HasValue Then
            DownloadProgress.IsIndeterminate = True
            DetailText.Text = "Connexion sécurisée à CloudIS"
        Else
            DownloadProgress.IsIndeterminate = False
            DownloadProgress.Value = Math.Max(0, Math.Min(100, value.Percentage.Value))
            DetailText.Text = value.Percentage.Value.ToString() & " %"
        End If
    End Sub

    Private Sub ShowTerminalState(message As String,
                                  exitCode As SetupExitCode)
        ' Closes both popups so a pending prompt or cancellation question cannot stay over the
        ' final screen.
        _exitCode = exitCode
        CancellationPopup.Visibility = Visibility.Collapsed
        HostedPromptPopup.Visibility = Visibility.Collapsed
        StatusText.Text = message

        ' A failure hides the description and shows links to the setup trace file and the
        ' installer log folder instead.
        If exitCode = SetupExitCode.ErrorOccurred Then
            StatusDescriptionText.Visibility = Visibility.Collapsed
            SetupTracePathRun.Text = SetupTrace.TracePath
            IsUpdateLogsPathRun.Text = IsUpdateLogsPath
            TraceLinksPanel.Visibility = Visibility.Visible
        Else
            TraceLinksPanel.Visibility = Visibility.Collapsed
            StatusDescriptionText.Visibility = Visibility.Visible
            StatusDescriptionText.Text =
                "Consultez les traces DS8Setup pour le détail " &
                "de l'opération."
        End If

        DetailText.Text =
            If(exitCode = SetupExitCode.Cancelled,
               "Opération annulée",
               If(exitCode = SetupExitCode.Success,
                  "Aucune modification nécessaire",
                  "Échec de l'opération"))
        ActionPanel.Visibility = Visibility.Collapsed
        TargetVersionPanel.Visibility = Visibility.Collapsed
        ResidualEvidencePanel.Visibility = Visibility.Collapsed
        DownloadProgress.Visibility = Visibility.Collapsed
        CancelButton.Visibility = Visibility.Visible
        CancelButton.IsEnabled = True
        CancelButton.Content = "Fermer"

        ' Only a cancellation that started from closing the window ends the application;
        ' BeginInvoke queues the shutdown so the current handler and StartAction's Finally can
        ' finish first.
        If exitCode = SetupExitCode.Cancelled AndAlso
       _closeAfterCancellation Then
            _allowClose = True
            Dispatcher.BeginInvoke(
            New Action(Sub()
                           Application.Current.Shutdown(CInt(_exitCode))
                       End Sub))
        End If
    End Sub

    Private Sub OpenSetupTrace_Click(sender As Object, e As RoutedEventArgs)
        OpenLogTarget(SetupTrace.TracePath, False)
    End Sub

    Private Sub OpenIsUpdateLogs_Click(sender As Object, e As RoutedEventArgs)
        OpenLogTarget(IsUpdateLogsPath, True)
    End Sub
    Private Sub OpenLogTarget(targetPath As String,
                              isDirectory As Boolean)
        Try
            ' A missing target only reports the fact; with UseShellExecute the shell opens the
            ' file or folder with its default program.
            Dim exists =
                If(isDirectory,
                   Directory.Exists(targetPath),
                   File.Exists(targetPath))

            If Not exists Then
                DetailText.Text =
                    "Le journal demandé n'existe pas encore."
                SetupTrace.Write(
                    "LOGS",
                    "Chemin de traces introuvable : " & targetPath
                )
                Return
            End If

            Process.Start(New ProcessStartInfo With {
                .FileName = targetPath,
                .UseShellExecute = True
            })
        Catch ex As Exception
            DetailText.Text =
                "Impossible d'ouvrir les traces : " & ex.Message
            SetupTrace.WriteException("LOGS", ex)
        End Try
    End Sub

    Private Sub Cancel_Click(sender As Object, e As RoutedEventArgs)
        ' Without a running operation the button closes the application with the current exit
        ' code; during an operation it only asks for confirmation.
        If Not _running Then
            _allowClose = True
            Application.Current.Shutdown(CInt(_exitCode))
            Return
        End If
        ShowCancellationPopup(False)
    End Sub

    Private Sub ContinueOperation_Click(sender As Object, e As RoutedEventArgs)
        CancellationPopup.Visibility = Visibility.Collapsed
        ' Continuing clears the close request, so a later cancellation no longer closes the
        ' window.
        _closeAfterCancellation = False
    End Sub

    Private Sub ConfirmCancellation_Click(sender As Object, e As RoutedEventArgs)
        CancellationPopup.Visibility = Visibility.Collapsed
        RequestCancellation()
    End Sub

    Private Sub ShowCancellationPopup(closeAfterCancellation As Boolean)
        ' Ignored when nothing runs or a cancellation is already under way, so the question is
        ' asked once.
        If Not _running OrElse
       (_cancellation IsNot Nothing AndAlso _cancellation.IsCancellationRequested) Then
            Return
        End If

        ' An uninstall is never interrupted; only a message is shown.
        If _selectedAction = SetupAction.Uninstall Then
            StatusDescriptionText.Text =
                "La désinstallation définitive ne peut plus être " &
                "interrompue après sa confirmation."
            Return
        End If

        ' While the installer runs, cancelling needs the pipe; without a connection this window
        ' cannot reach the installer, so the user is sent to the installer's own window.
        If _installerRunning AndAlso
           (_hostedProgressPipe Is Nothing OrElse
            Not _hostedProgressPipe.IsConnected) Then
            StatusText.Text =
                "Utilisez le bouton Annuler de l'assistant " &
                "d'installation ouvert par Windows."
            Return
        End If

        _closeAfterCancellation = closeAfterCancellation
        CancellationPopup.Visibility = Visibility.Visible
    End Sub

    Private Sub RequestCancellation()
        If _cancellation Is Nothing OrElse
            _cancellation.IsCancellationRequested Then
            Return
        End If
        CancelButton.IsEnabled = False
        StatusText.Text = "Annulation en cours..."
        StatusDescriptionText.Text =
            If(_installerRunning,
               "Le moteur termine l'étape en cours et restaure " &
               "les fichiers si nécessaire.",
               "Le téléchargement va être interrompu proprement.")

        ' The token does not stop the wait for the installer process, so during installation the
        ' CANCEL line is what reaches the installer; the token then also stops the download or the
        ' pipe reader.
        If _installerRunning Then
            SendHostedCancellation()
        End If
        _cancellation.Cancel()
    End Sub

    ''' <summary>
    ''' Demande au programme d'installation de transmettre l'annulation à ISUpdate.
    ''' </summary>
    Private Sub SendHostedCancellation()
        ' Only one CANCEL line per run; a missing or unconnected pipe makes this a no-op.
        If _hostedCancellationSent Then Return
        Dim pipe = _hostedProgressPipe
        If pipe Is Nothing OrElse Not pipe.IsConnected Then
            Return
        End If
        Try
            ' No byte order mark, so the peer reads "CANCEL" exactly; AutoFlush sends the line at
            ' once, and leaveOpen keeps the shared pipe open for the reader.
            Dim writer = New StreamWriter(
                pipe, New UTF8Encoding(False), 1024, True) With {
                .AutoFlush = True
            }
            writer.WriteLine("CANCEL")
            _hostedCancellationSent = True
            SetupTrace.Write("CANCEL",
                 "Demande d'annulation transmise à ISUpdate.")
        Catch ex As IOException
            SetupTrace.Write("CANCEL",
                 "Le canal d'annulation est déjà fermé : " &
                 ex.Message)
        Catch ex As ObjectDisposedException
            SetupTrace.Write("CANCEL", "Le canal d'annulation est déjà libéré.")
        End Try
    End Sub

    Private Sub Window_Closing(sender As Object,
                               e As CancelEventArgs)
        If _allowClose Then Return
        ' Without an operation the close is turned into an application shutdown with the current
        ' exit code, queued after this event.
        If Not _running Then
            e.Cancel = True
            _allowClose = True
            Dispatcher.BeginInvoke(
                New Action(Sub()
                               Application.Current.Shutdown(CInt(_exitCode))
                           End Sub))
            Return
        End If
        ' During an operation the window stays open and the cancellation question is shown with
        ' close-after-cancel set.
        e.Cancel = True
        ShowCancellationPopup(True)
    End Sub

    Protected Overrides Sub OnClosed(e As EventArgs)
        If _service IsNot Nothing Then _service.Dispose()
        MyBase.OnClosed(e)
    End Sub

    ''' <summary>
    ''' Détecte l'installation et prépare les versions sans bloquer la création graphique de la fenêtre.
    ''' </summary>
    ''' <param name="sender">Objet source de l'événement WPF.</param>
    ''' <param name="e">Arguments de l'événement.</param>
    Private Async Sub Window_ContentRendered(sender As Object,
                                             e As EventArgs)
        Try
            ' Order matters: detection first, then the channel check that needs it, then the
            ' screen built from the final channel, then the version lookup.
            _detection = New InstallationDetectionService().Detect()
            'Avant le premier téléchargement, le canal préversion peut être imposé même sans /preversion sur la ligne de commande.
            Await SelectInitialBootstrapChannelAsync()
            ConfigureDetectedInstallation()
            Await LoadAvailableVersionsAsync()
        Catch ex As Exception
            SetupTrace.WriteException("DETECTION", ex)
            ShowTerminalState(
                "L'état de l'installation ne peut pas être " &
                "déterminé : " & ex.Message,
                SetupExitCode.ErrorOccurred)
        End Try
    End Sub

    ''' <summary>
    ''' Bascule le bootstrap sur le canal préversion lorsque ce setup est plus récent que le setup officiel annoncé par le manifeste, ce qui rend l'installation préversion obligatoire tant que cette situation persiste.
    ''' </summary>
    Private Async Function SelectInitialBootstrapChannelAsync() As Task
        ' Seules les installations initiales vérifient le canal ; la préversion est imposée si ce setup est plus récent que le setup officiel publié.
        If _preversion OrElse _detectionOnly OrElse
            _detection Is Nothing OrElse
            _detection.State <> InstallationState.NotInstalled Then
            ' Only a first installation in normal mode on the official channel is checked; every
            ' other case keeps the current channel.
            Return
        End If

        Try
            Dim manifest = Await _service.GetManifestAsync(
                CancellationToken.None)
            Dim officialSetup As Version = Nothing
            Dim currentSetup = GetType(MainWindow).Assembly.GetName().Version

            If Version.TryParse(
                If(manifest.SetupVersion, String.Empty),
                officialSetup) AndAlso currentSetup > officialSetup Then
                'Le manifeste de préversion contient à la fois le bootstrap et le moteur préversion. Changer ces deux chemins évite ensuite tout appel au canal officiel.
                _operationPreversion = True
                ConfigureBootstrapService(True)
                ' Avoids a second suffix when the title already names the preview channel.
                If Not Title.EndsWith(" — Préversion",
                                      StringComparison.Ordinal) Then
                    Title &= " — Préversion"
                End If
                SetupTrace.Write(
                    "CHANNEL",
                    "DS8Setup " & currentSetup.ToString() &
                    " est plus récent que le setup officiel " &
                    officialSetup.ToString() &
                    " ; utilisation automatique de SETUP/PREVERSION.")
            End If
        Catch ex As Exception
            SetupTrace.WriteException("CHANNEL", ex)
        End Try
    End Function

    Private Async Function LoadAvailableVersionsAsync() As Task
        OfficialVersionText.Text = "Recherche en cours..."
        PreversionVersionText.Text = "Recherche en cours..."

        Try
            ' Both channels are read in one call, whatever channel is selected for the operation.
            Dim versions = Await New AvailableVersionService(Nothing).GetAvailableVersionsAsync(CancellationToken.None)
            _officialAvailableVersion = If(versions.OfficialAvailable,
                                           versions.OfficialVersion,
                                           Nothing)
            _preversionAvailableVersion = If(versions.PreversionAvailable,
                                             versions.PreversionVersion,
                                             Nothing)

            OfficialVersionText.Text = FormatAvailableVersion(versions.OfficialAvailable,
                                                          versions.OfficialVersion,
                                                          versions.OfficialVersionDateUtc)
            PreversionVersionText.Text = FormatAvailableVersion(versions.PreversionAvailable, versions.PreversionVersion, versions.PreversionVersionDateUtc)
            ' Buttons are enabled here directly, outside SetActionButtonsEnabled, but still only
            ' outside diagnostic mode and for a known version.
            OfficialVersionButton.IsEnabled = Not _detectionOnly AndAlso _officialAvailableVersion IsNot Nothing
            PreversionVersionButton.IsEnabled = Not _detectionOnly AndAlso _preversionAvailableVersion IsNot Nothing
        Catch ex As Exception
            SetupTrace.WriteException("VERSIONS", ex)
            OfficialVersionText.Text = "Indisponible"
            PreversionVersionText.Text = "Indisponible"
            OfficialVersionButton.IsEnabled = False
            PreversionVersionButton.IsEnabled = False
        End Try
    End Function

    Private Async Sub StartAction(action As SetupAction)
        Dim bootstrap As BootstrapResult = Nothing
        ' Les opérations sélectionnées avant le lancement ne doivent pas trouver ISUpdate encore vivant de l'état précédent.
        Dim stopFailure As String = Nothing

        ' Repeated clicks or diagnostic mode never start a second operation.
        If _running OrElse _detectionOnly Then Return
        stopFailure = StopBlockingProcesses()
        If Not String.IsNullOrWhiteSpace(stopFailure) Then
            ShowBlockedProcessState(stopFailure)
            Return
        End If
        ' Stored before any await so the cancellation popup and result handling know which action
        ' is running.
        _selectedAction = action

        _running = True
        ' Every path that does not set a code ends as an error.
        _exitCode = SetupExitCode.ErrorOccurred
        SetActionButtonsEnabled(False)
        MaintenancePanel.Visibility = Visibility.Collapsed
        AvailableVersionsPanel.Visibility = Visibility.Collapsed
        InitialInstallationPanel.Visibility = Visibility.Collapsed
        DownloadProgress.Visibility = Visibility.Visible
        DownloadProgress.IsIndeterminate = True
        ' The target line is built from the operation fields set by the click handler that led
        ' here.
        TargetVersionText.Text = GetTargetVersionDisplay(action)
        TargetVersionPanel.Visibility = Visibility.Visible
        CancelButton.Content = "Annuler"
        CancelButton.Visibility = Visibility.Visible
        CancelButton.IsEnabled = True
        If action = SetupAction.Uninstall Then
            'La désinstallation supprime physiquement les fichiers ; un retour arrière automatique serait incohérent et elle ne doit donc plus être interrompue une fois lancée.
            CancelButton.Visibility = Visibility.Collapsed
        End If
        ' A fresh source per run; the previous one was disposed in the last Finally.
        _cancellation = New CancellationTokenSource()
        ' The Progress object is created on the UI thread, so DisplayProgress runs there and can
        ' update controls.
        Dim progressReporter = New Progress(Of BootstrapProgress)(
            AddressOf DisplayProgress)

        Dim progressPipeName As String = Nothing
        Dim hostedPipe As NamedPipeServerStream = Nothing
        Dim linkedCancellation As CancellationTokenSource = Nothing
        Dim hostedReaderTask As Task = Nothing

        Try
            ' Cancelling during the download ends here with OperationCanceledException.
            bootstrap = Await _service.PrepareInstallerAsync(
                progressReporter, _cancellation.Token)

            'Ce dernier arrêt traite un ISUpdate parent encore vivant mais sans worker hébergé, situation impossible à corriger avant le téléchargement et qui resterait bloquante si elle était annoncée trop tôt.
            stopFailure =
                StopBlockingProcesses(bootstrap.SessionDirectory)
            If Not String.IsNullOrWhiteSpace(stopFailure) Then
                ShowBlockedProcessState(stopFailure)
                Return
            End If

            VersionText.Text =
                "Programme d'installation version " &
                bootstrap.Version
            StatusText.Text =
                "Autorisez maintenant le démarrage dans la " &
                "fenêtre Windows."
            StatusDescriptionText.Text =
                "Après l'autorisation, le téléchargement, la " &
                "vérification et l'installation resteront " &
                "visibles ici."
            DetailText.Text =
                "Demande d'autorisation administrateur"

            ' All four actions get a progress pipe, so every launch can report progress and
            ' receive commands.
            If action = SetupAction.Install OrElse
               action = SetupAction.Update OrElse
               action = SetupAction.Reinstall OrElse
               action = SetupAction.Uninstall Then
                ' A new GUID in "N" form (32 hex digits) gives each run its own pipe name.
                progressPipeName = "DS8Setup-" & Guid.NewGuid().ToString("N")
                ' One instance, two-way: the same connection carries progress and prompt lines in
                ' and cancel and answer lines out.
                hostedPipe =
                    New NamedPipeServerStream(
                        progressPipeName,
                        PipeDirection.InOut,
                        1,
                        PipeTransmissionMode.Byte,
                        PipeOptions.Asynchronous)
                ' Published in the field so the cancel and prompt handlers can write while the
                ' reader is active; the cancel flag and the previous result are reset for this
                ' run.
                _hostedProgressPipe = hostedPipe
                _hostedCancellationSent = False
                _hostedResultCode = Nothing
                _hostedResultMessage = Nothing
                ' The linked source lets this method stop the reader on its own while a user
                ' cancellation still reaches it.
                linkedCancellation =
                    CancellationTokenSource.CreateLinkedTokenSource(
                        _cancellation.Token)
                ' Started before the launch and not awaited yet, so the server is already waiting
                ' when the installer connects.
                hostedReaderTask =
                    ReadHostedProgressAsync(
                        hostedPipe,
                        linkedCancellation.Token)
            End If

            Dim arguments = BuildInstallerArguments(
                action,
                progressPipeName)
            SetupTrace.Write(
                "LAUNCH",
                "Action=" & action.ToString() & "; exécutable=" & bootstrap.InstallerPath & "; arguments=" & arguments & ".")
            ' The "runas" verb needs UseShellExecute and asks Windows for administrator rights;
            ' refusing that request raises the Win32Exception handled below.
            Dim startInfo = New ProcessStartInfo With {
                .FileName = bootstrap.InstallerPath,
                .Arguments = arguments,
                .WorkingDirectory = Path.GetDirectoryName(bootstrap.InstallerPath),
                .UseShellExecute = True,
                .Verb = "runas",
                .WindowStyle = ProcessWindowStyle.Hidden
            }
            'L'attente du processus d'installation se fait sur un thread d'arrière-plan pour ne pas figer les indicateurs WPF.
            Using updaterProcess = Process.Start(startInfo)
                ' With shell execution Process.Start can return Nothing, which is treated as a
                ' launch failure.
                If updaterProcess Is Nothing Then
                    Throw New InvalidOperationException(
                        "Windows n'a pas créé le processus " &
                        "d'installation.")
                End If

                _installerProcess = updaterProcess
                _installerRunning = True
                StatusText.Text = GetRunningMessage(action)
                StatusDescriptionText.Text =
                    "Initialisation du moteur de mise à " &
                    "jour..."
                DetailText.Text =
                    "Le moteur ISUpdate s'exécute en arrière-plan."
                DownloadProgress.IsIndeterminate = True
                CancelButton.Visibility = Visibility.Visible
                CancelButton.IsEnabled = True
                SetupTrace.Write(
                    "LAUNCH",
                    "Processus ISUpdate démarré avec le PID " &
                    updaterProcess.Id.ToString() & ".")
                ' WaitForExit runs on a pool thread; the await resumes on the UI thread, so the
                ' code below can update controls.
                Await Task.Run(
                    Sub()
                        updaterProcess.WaitForExit()
                    End Sub)
                _installerRunning = False
                ' The raw exit code is cast to the enum; an unknown value falls to the failure
                ' branch of HandleInstallerResult.
                _exitCode = CType(updaterProcess.ExitCode,
                                  SetupExitCode)
                SetupTrace.Write(
                    "RESULT",
                    "ISUpdate terminé avec le code " &
                    updaterProcess.ExitCode.ToString() & ".")
            End Using

            ' For Uninstall, the reader is left running until the worker closes the pipe, because
            ' the status text set here has the uninstall worker carry on after the launched
            ' process has exited. A pipe that is not connected when the process exits has no
            ' worker to wait for, so the linked token ends the reader's wait for a connection.
            If action = SetupAction.Uninstall AndAlso
               hostedReaderTask IsNot Nothing Then
                StatusText.Text =
                    "Désinstallation de Diagnostic Suite " &
                    "en cours..."
                StatusDescriptionText.Text =
                    "Le worker de désinstallation poursuit " &
                    "l'opération dans cette fenêtre."
                If Not hostedPipe.IsConnected Then
                    linkedCancellation.Cancel()
                End If
                Await hostedReaderTask

                If _hostedResultCode.HasValue Then
                    _exitCode = CType(_hostedResultCode.Value,
                                      SetupExitCode)
                End If
            Else
                ' For the other actions the reader is stopped once the process has exited, and
                ' only the process exit code decides the result.
                If linkedCancellation IsNot Nothing Then
                    linkedCancellation.Cancel()
                End If

                If hostedReaderTask IsNot Nothing Then
                    Await hostedReaderTask
                End If
            End If
            ' Reached only when the process ran to its end; cancellation and launch errors go to
            ' the handlers below.
            HandleInstallerResult(action)
        Catch ex As OperationCanceledException
            SetupTrace.Write("CANCEL",
                     "Téléchargement annulé par l'utilisateur.")
            ShowTerminalState(
                "Le téléchargement a été annulé.",
                SetupExitCode.Cancelled)
        Catch ex As Win32Exception When ex.NativeErrorCode = 1223
            SetupTrace.Write(
                "CANCEL",
                "Élévation administrateur refusée.")
            ShowTerminalState(
                "L'autorisation administrateur a été refusée. " &
                "Aucune opération n'a été lancée.",
                SetupExitCode.Cancelled)
        Catch ex As Exception
            SetupTrace.WriteException("ERROR", ex)
            ShowTerminalState(
                "Le programme d'installation ne peut pas être " &
                "préparé : " & ex.Message,
                SetupExitCode.ErrorOccurred)
        Finally
            ' Read before the source is disposed below; it tells whether the user asked to cancel
            ' during this run.
            Dim requestImplicitCancellation =
                _cancellation IsNot Nothing AndAlso
                    _cancellation.IsCancellationRequested
            ' The reader is stopped before the pipe is disposed.
            If linkedCancellation IsNot Nothing Then
                linkedCancellation.Cancel()
            End If
            If hostedPipe IsNot Nothing Then
                hostedPipe.Dispose()
            End If
            If linkedCancellation IsNot Nothing Then
                linkedCancellation.Dispose()
            End If
            ' Resets the shared state so later clicks see no operation and no pipe.
            _hostedProgressPipe = Nothing
            _installerProcess = Nothing
            _hostedCancellationSent = False
            _installerRunning = False
            _running = False
            CancelButton.IsEnabled = True

            ' After a user cancellation the files left by a stopped updater are removed, using
            ' this run's session when the download had finished.
            If requestImplicitCancellation Then
                BootstrapDownloadService.CleanupAfterTerminatedUpdater(
                    If(bootstrap Is Nothing,
                       Nothing,
                       bootstrap.SessionDirectory))
            End If

            ' The prepared session is deleted at the end of every run, whatever the result.
            BootstrapDownloadService.DeletePreparedSession(
                bootstrap)

            If _cancellation IsNot Nothing Then
                _cancellation.Dispose()
            End If
            _cancellation = Nothing
        End Try
    End Sub

    ''' <summary>
    ''' Lit la progression retransmise par le worker élevé du programme d'installation sans bloquer le thread d'interface WPF.
    ''' </summary>
    ''' <param name="pipe">Serveur nommé connecté au pipe de progression.</param>
    ''' <param name="cancellationToken">Jeton d'arrêt de la lecture.</param>
    Private Async Function ReadHostedProgressAsync(
        pipe As NamedPipeServerStream,
        cancellationToken As CancellationToken) As Task
        Try
            ' Waits for the installer to connect, but reacts after 10 seconds.
            Dim waitTask = pipe.WaitForConnectionAsync(cancellationToken)
            Dim timeoutTask = Task.Delay(TimeSpan.FromSeconds(10), cancellationToken)
            Dim readyTask = Await Task.WhenAny(waitTask, timeoutTask)

            ' Task.WhenAny does not throw; when the token is cancelled the delay completes first,
            ' and this check turns it into the OperationCanceledException caught below.
            If readyTask Is timeoutTask Then
                cancellationToken.ThrowIfCancellationRequested()
                ' Les bootstraps CloudIS hébergés publiés avant cette version ne disposent pas de canal de progression. L'installation doit rester exécutable, même sans indicateur détaillé.
                StatusDescriptionText.Text =
                    "Le moteur téléchargé ne transmet pas la progression " &
                    "détaillée. L'opération continue en arrière-plan."
                DetailText.Text =
                    "Bootstrap CloudIS ancien ou incompatible avec " &
                    "le canal de progression."
                SetupTrace.Write(
                    "PROGRESS",
                    "Aucune connexion au canal après 10 secondes ; exécution poursuivie en mode compatible.")
            End If

            ' After the timeout message the wait continues, so an installer that connects late
            ' still gets its progress shown; only the token ends this wait.
            Await waitTask
            ' No byte order mark is expected, and leaveOpen keeps the pipe usable for the writers
            ' while the reader is disposed.
            Using reader =
                New StreamReader(
                    pipe, New UTF8Encoding(False), False, 1024, True)
                ' The awaits resume on the UI thread captured by StartAction, so each line can
                ' update controls directly; the token is checked between lines.
                Do
                    cancellationToken.ThrowIfCancellationRequested()
                    Dim line = Await reader.ReadLineAsync()
                    ' A null line means the installer closed its end, which ends the reading
                    ' normally.
                    If line Is Nothing Then Exit Do

                    ' Lines starting with "Prompt|" open an input request; all others are progress
                    ' or result lines.
                    If line.StartsWith(
                        "Prompt|",
                        StringComparison.OrdinalIgnoreCase) Then
                        DisplayHostedPrompt(line)
                        Continue Do
                    End If

                    DisplayHostedProgress(line)
                Loop
            End Using
        Catch ex As OperationCanceledException
            ' Une annulation utilisateur arrête aussi la lecture de progression.
        Catch ex As IOException
            SetupTrace.Write("PROGRESS",
                             "Canal de progression fermé : " & ex.Message)
        Catch ex As ObjectDisposedException
            ' La fermeture du pipe arrive après la fin de la lecture et ne mérite pas un arrêt de l'installation.
        End Try
    End Function

    Private Async Sub ActivateExistingLicence_Click(
        sender As Object,
        e As RoutedEventArgs)
        ' A blank key keeps the prompt open with an instruction and sends nothing.
        Dim key = ActivationKeyTextBox.Text.Trim()

        If String.IsNullOrWhiteSpace(key) Then
            HostedPromptDescription.Text =
                "Saisissez votre clé d'activation existante."
            ActivationKeyTextBox.Focus()
            Return
        End If

        Await SendHostedPromptResponseAsync("KEY:" & key)
    End Sub

    Private Async Sub RequestTemporaryLicence_Click(
        sender As Object,
        e As RoutedEventArgs)
        Dim email = TemporaryLicenceEmailTextBox.Text.Trim()

        ' Only a non-blank text containing "@" is accepted; it is sent with the "EMAIL:" prefix,
        ' as the key is sent with "KEY:".
        If String.IsNullOrWhiteSpace(email) OrElse
           Not email.Contains("@") Then
            HostedPromptDescription.Text =
                "Saisissez une adresse mail valide."
            TemporaryLicenceEmailTextBox.Focus()
            Return
        End If

        Await SendHostedPromptResponseAsync("EMAIL:" & email)
    End Sub

    Private Async Sub ConfirmVerificationCode_Click(
        sender As Object,
        e As RoutedEventArgs)
        Dim code = VerificationCodeTextBox.Text.Trim()

        ' Exactly five digits: "01234" is accepted, "1234" or "1234a" is rejected and not sent.
        If code.Length <> 5 OrElse
           Not code.All(Function(character) Char.IsDigit(character)) Then
            HostedPromptDescription.Text =
                "Le code doit contenir exactement 5 chiffres."
            VerificationCodeTextBox.Focus()
            Return
        End If

        Await SendHostedPromptResponseAsync(code)
    End Sub

    Private Async Sub CancelHostedPrompt_Click(
        sender As Object,
        e As RoutedEventArgs)
        ' The popup is closed first, then the same CANCEL line used for cancellation is sent.
        HostedPromptPopup.Visibility = Visibility.Collapsed
        Await SendHostedCommandAsync("CANCEL")
    End Sub

    Private Async Function SendHostedPromptResponseAsync(
        value As String) As Task
        ' Without a pending request id there is nothing to answer, so the value is dropped.
        If String.IsNullOrWhiteSpace(_hostedPromptRequestId) Then Return

        ' The value is sent as Base64 of UTF-8 text, so any separator typed by the user cannot
        ' break the "Response|id|value" line.
        Dim encodedValue =
            Convert.ToBase64String(
                Encoding.UTF8.GetBytes(If(value, String.Empty)))
        Await SendHostedCommandAsync(
            "Response|" & _hostedPromptRequestId &
            "|" & encodedValue)
        ' The request id is cleared only after sending, which makes a repeated click a no-op.
        _hostedPromptRequestId = Nothing
        _hostedPromptType = Nothing
        HostedPromptPopup.Visibility = Visibility.Collapsed
    End Function

    Private Async Function SendHostedCommandAsync(
        command As String) As Task
        Dim pipe = _hostedProgressPipe
        ' Nothing is written when the pipe is missing or not connected.
        If pipe Is Nothing OrElse Not pipe.IsConnected Then Return

        Try
            ' Same writer settings as SendHostedCancellation: no byte order mark, immediate flush,
            ' pipe kept open; only an I/O error is traced.
            Dim writer =
                New StreamWriter(
                    pipe, New UTF8Encoding(False), 1024, True) With {
                    .AutoFlush = True
                }
            Await writer.WriteLineAsync(command)
        Catch ex As IOException
            SetupTrace.Write("HOST",
                             "Commande non transmise à ISUpdate : " &
                             ex.Message)
        End Try
    End Function
End Class
