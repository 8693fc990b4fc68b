Namespace Models
    Public Enum SetupAction
        Install
        Update
        Reinstall
        Uninstall
    End Enum

    ''' <summary>
    ''' The values are explicit, so reordering the members never changes the numeric codes.
    ''' </summary>
    Public Enum SetupExitCode
        Success = 0
        ErrorOccurred = 1
        InstallationCompleted = 2
        Cancelled = 3
    End Enum
End Namespace
