' Keeps the WPF theme resources and the native window title bars in step with the Windows app
' light/dark setting. Initialize applies the setting once, then reacts both to preference changes
' and to each window's Loaded event. Both paths rely on the cached _isDark flag, which
' ApplyWindowsTheme sets before it touches any title bar.
Imports System.Windows
Imports System.Windows.Interop
Imports Microsoft.Win32

Public NotInheritable Class ThemeManager
    Private Const PersonalizeRegistryPath As String = "Software\Microsoft\Windows\CurrentVersion\Themes\Personalize"
    Private Const AppsUseLightThemeValue As String = "AppsUseLightTheme"
    Private Const DwmwaUseImmersiveDarkMode As Integer = 20
    Private Const DwmwaUseImmersiveDarkModeLegacy As Integer = 19

    ''' <summary>
    ''' Makes Initialize run only once until Shutdown resets it.
    ''' </summary>
    Private Shared _initialized As Boolean
    Private Shared _isDark As Boolean

    Private Sub New()
    End Sub

    Public Shared Sub Initialize()
        If _initialized Then Return

        _initialized = True
        EventManager.RegisterClassHandler(GetType(Window), FrameworkElement.LoadedEvent, New RoutedEventHandler(AddressOf Window_Loaded))
        AddHandler SystemEvents.UserPreferenceChanged, AddressOf UserPreferenceChanged
        ApplyWindowsTheme()
    End Sub

    Public Shared Sub Shutdown()
        If Not _initialized Then Return

        RemoveHandler SystemEvents.UserPreferenceChanged, AddressOf UserPreferenceChanged
        _initialized = False
    End Sub

    ''' <summary>
    ''' Preference changes may arrive off the UI thread, so the reapply is queued on the dispatcher
    ''' and skipped once shutdown has begun.
    ''' </summary>
    Private Shared Sub UserPreferenceChanged(sender As Object, e As UserPreferenceChangedEventArgs)
        Dim app As Application = Application.Current
        If app Is Nothing OrElse app.Dispatcher.HasShutdownStarted Then Return

        app.Dispatcher.BeginInvoke(New Action(AddressOf ApplyWindowsTheme))
    End Sub

    Private Shared Sub ApplyWindowsTheme()
        Dim app As Application = Application.Current
        If app Is Nothing Then Return

        _isDark = IsWindowsDarkTheme()

        ' The theme dictionary is recognised by its DS8WindowBrush key and replaced in place, so
        ' the other merged dictionaries keep their order. If none is found, it goes first, where
        ' later dictionaries can still override its keys.
        Dim dictionaries As System.Collections.ObjectModel.Collection(Of ResourceDictionary) = app.Resources.MergedDictionaries
        Dim themeIndex As Integer = -1
        For index As Integer = 0 To dictionaries.Count - 1
            If dictionaries(index).Contains("DS8WindowBrush") Then
                themeIndex = index
                Exit For
            End If
        Next

        Dim theme As New ResourceDictionary() With {
            .Source = New Uri(If(_isDark, "Themes/DS8.Dark.xaml", "Themes/DS8.Light.xaml"), UriKind.Relative)
        }
        If themeIndex >= 0 Then
            dictionaries(themeIndex) = theme
        Else
            dictionaries.Insert(0, theme)
        End If

        For Each openWindow As Window In app.Windows
            ApplyNativeTitleBar(openWindow)
        Next
    End Sub

    Private Shared Function IsWindowsDarkTheme() As Boolean
        Try
            Using key As RegistryKey = Registry.CurrentUser.OpenSubKey(PersonalizeRegistryPath)
                If key Is Nothing Then Return False
                ' AppsUseLightTheme equal to 0 means dark. A missing value defaults to 1 (light),
                ' and a missing key or a read error also falls back to light.
                Return Convert.ToInt32(key.GetValue(AppsUseLightThemeValue, 1)) = 0
            End Using
        Catch
            Return False
        End Try
    End Function

    Private Shared Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        Dim loadedWindow As Window = TryCast(sender, Window)
        If loadedWindow IsNot Nothing Then ApplyNativeTitleBar(loadedWindow)
    End Sub

    Private Shared Sub ApplyNativeTitleBar(targetWindow As Window)
        If targetWindow Is Nothing Then Return

        Try
            Dim handle As IntPtr = New WindowInteropHelper(targetWindow).Handle
            ' The handle stays zero until the window has a native source, which is why
            ' Window_Loaded applies the title bar again later.
            If handle = IntPtr.Zero Then Return

            Dim darkMode As Integer = If(_isDark, 1, 0)
            ' Attribute 20 is tried first; if it returns a failure HRESULT, the legacy attribute
            ' 19 is set instead.
            If DwmSetWindowAttribute(handle, DwmwaUseImmersiveDarkMode, darkMode, Runtime.InteropServices.Marshal.SizeOf(darkMode)) <> 0 Then
                DwmSetWindowAttribute(handle, DwmwaUseImmersiveDarkModeLegacy, darkMode, Runtime.InteropServices.Marshal.SizeOf(darkMode))
            End If
        Catch
        End Try
    End Sub

    <Runtime.InteropServices.DllImport("dwmapi.dll", EntryPoint:="DwmSetWindowAttribute")>
    Private Shared Function DwmSetWindowAttribute(windowHandle As IntPtr, attribute As Integer, ByRef value As Integer, valueSize As Integer) As Integer
    End Function
End Class
