Namespace Abstractions
''' <summary>
''' Fournit l'identifiant matériel.
''' </summary>
Public Interface IHardwareIdProvider
    ''' <summary>
    ''' LicenceService rejects a null or blank value only in ValidateLicence.
    ''' </summary>
    Function GetHardwareId() As String
End Interface
End Namespace
