Namespace Models
    ''' <summary>
    ''' Installed requires the executable. PartialInstallation means other traces exist without it.
    ''' </summary>
    Public Enum InstallationState
        NotInstalled
        Installed
        PartialInstallation
    End Enum
End Namespace
