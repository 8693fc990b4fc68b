' Defines the setup data shapes: a bootstrap manifest mapped for data-contract serialization, and
' plain property holders for progress reports, bootstrap results and installation detection
' results.
Imports System.Runtime.Serialization

Namespace Models
    ''' <summary>
    ''' Each member maps to the camelCase key given by Name; with IsRequired True, deserialization
    ''' fails if that key is absent, so only setupVersion may be left out.
    ''' </summary>
    <DataContract()>
    Public NotInheritable Class BootstrapManifest
        <DataMember(Name:="version", IsRequired:=True)>
        Public Property Version As String

        <DataMember(Name:="archiveUrl", IsRequired:=True)>
        Public Property ArchiveUrl As String

        <DataMember(Name:="sha256", IsRequired:=True)>
        Public Property Sha256 As String

        <DataMember(Name:="sizeBytes", IsRequired:=True)>
        Public Property SizeBytes As Long

        <DataMember(Name:="executable", IsRequired:=True)>
        Public Property Executable As String

        <DataMember(Name:="setupVersion", IsRequired:=False)>
        Public Property SetupVersion As String
    End Class

    Public NotInheritable Class BootstrapProgress
        Public Property Message As String
        ''' <summary>
        ''' Nullable, so a progress report can carry no percentage at all rather than a misleading
        ''' zero.
        ''' </summary>
        Public Property Percentage As Integer?
        Public Property IsIndeterminate As Boolean
    End Class

    Public NotInheritable Class BootstrapResult
        Public Property InstallerPath As String
        Public Property SessionDirectory As String
        Public Property Version As String
    End Class

    ''' <summary>
    ''' Unlike the manifest, these classes carry no data-contract attributes.
    ''' </summary>
    Public NotInheritable Class InstallationDetectionResult
        Public Property State As InstallationState
        Public Property ApplicationExecutable As String
        Public Property InstallationPath As String
        Public Property DsLivePath As String
        Public Property DsArchivePath As String
        Public Property Version As String
        Public Property ConfigurationPath As String
        Public Property DatabaseServiceInstalled As Boolean
        Public Property NetworkServiceInstalled As Boolean
        Public Property Evidence As String
    End Class
End Namespace
