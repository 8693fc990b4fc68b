' Holds the licensing settings that LicenceService checks once, in its constructor, before using
' them. Validate throws on the first invalid value it meets.
Imports System

Public NotInheritable Class LicenceCoreOptions
    Public Property LicenceFilePath As String
    Public Property LegacyLicenceFilePath As String

    Public Property ServiceUrl As String = "https://licensing.example/Controllers/ws/LicenceManagerService.asmx"
    ''' <summary>
    ''' Validate does not check this value, so it may be Nothing and is passed as is to the remote
    ''' client.
    ''' </summary>
    Public Property ApplicationVersion As String
    ''' <summary>
    ''' The default of 15000 ms gives a 15-second request timeout.
    ''' </summary>
    Public Property RequestTimeoutMilliseconds As Integer = 15000
    Public Property OfflineValidationIntervalMonths As Integer = 1
    Public Property OfflineGraceHours As Integer = 72

    Public Sub Validate()
        If String.IsNullOrWhiteSpace(LicenceFilePath) Then
            Throw New ArgumentException("Le chemin de licence.dat est obligatoire.", NameOf(LicenceFilePath))
        End If

        If String.IsNullOrWhiteSpace(ServiceUrl) Then
            Throw New ArgumentException("L'URL du service SolreRa est obligatoire.", NameOf(ServiceUrl))
        End If

        Dim parsedUri As Uri = Nothing
        ' UriKind.Absolute rejects relative values such as "ws/Service.asmx", but any scheme is
        ' accepted.
        If Not Uri.TryCreate(ServiceUrl, UriKind.Absolute, parsedUri) Then
            Throw New ArgumentException("L'URL du service SolreRa est invalide.", NameOf(ServiceUrl))
        End If

        If RequestTimeoutMilliseconds <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(RequestTimeoutMilliseconds))
        End If

        If OfflineValidationIntervalMonths <= 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(OfflineValidationIntervalMonths))
        End If

        ' Zero hours is allowed; only negative values are rejected.
        If OfflineGraceHours < 0 Then
            Throw New ArgumentOutOfRangeException(NameOf(OfflineGraceHours))
        End If
    End Sub
End Class
