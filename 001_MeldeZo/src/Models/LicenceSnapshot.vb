Imports System
Imports System.Collections.Generic

Namespace Models
''' <summary>
''' État de la licence partagé entre stockage et validation.
''' </summary>
Public NotInheritable Class LicenceSnapshot
    ''' <summary>
    ''' After each successful validation or activation, LicenceService saves the copy returned by
    ''' the service over the stored one.
    ''' </summary>
    Public Property Number As String
    Public Property ActivationKey As String
    Public Property HardwareId As String

    Public Property CompanyName As String
    Public Property Email As String
    Public Property Options As IReadOnlyList(Of String)

    Public Property ActivationUtc As DateTime?
    Public Property ExpirationUtc As DateTime?
    Public Property MaintenanceExpirationUtc As DateTime?
    Public Property LastSuccessfulValidationUtc As DateTime?

    ''' <summary>
    ''' Conserve l'instant où SolreRa n'a plus pu confirmer la licence.
    ''' </summary>
    Public Property ValidationGraceStartedUtc As DateTime?

    Public Property IsDemo As Boolean
End Class
End Namespace
