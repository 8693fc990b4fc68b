' Declares persistence for licence data: reading, saving a LicenceSnapshot and deleting, each
' outcome returned as a LicenceOperationResult.
Imports MeldeZo.Models

Namespace Abstractions
    Public Interface ILicenceStore
        Function Read() As LicenceOperationResult
        Function Save(ByVal licence As LicenceSnapshot) As LicenceOperationResult
        Function Delete(ByVal preserve As Boolean) As LicenceOperationResult
    End Interface
End Namespace
