' Reports a licence operation's outcome without an exception. The private constructor is reached
' only through Succeeded, which requires a licence, and Failed, which requires a real error code.
' As a result, a success always pairs ErrorCode None with a non-null Licence, and a failure always
' has a null Licence.
Imports System

Namespace Models
''' <summary>
''' Résultat non-exceptionnel des opérations métier de la licence.
''' </summary>
Public NotInheritable Class LicenceOperationResult
    Public ReadOnly Property Success As Boolean
    Public ReadOnly Property ErrorCode As LicenceErrorCode
    Public ReadOnly Property Message As String
    Public ReadOnly Property Licence As LicenceSnapshot

    Private Sub New(isSuccess As Boolean, code As LicenceErrorCode, text As String, licenceValue As LicenceSnapshot)
        Me.Success = isSuccess
        Me.ErrorCode = code
        ' Message is never Nothing: a missing text becomes an empty string, so callers can display
        ' it without a null check.
        Me.Message = If(text, String.Empty)
        Me.Licence = licenceValue
    End Sub

    Public Shared Function Succeeded(licence As LicenceSnapshot, Optional message As String = Nothing) As LicenceOperationResult
        If licence Is Nothing Then Throw New ArgumentNullException(NameOf(licence))
        Return New LicenceOperationResult(True, LicenceErrorCode.None, message, licence)
    End Function

    Public Shared Function Failed(errorCode As LicenceErrorCode, message As String) As LicenceOperationResult
        If errorCode = LicenceErrorCode.None Then
            Throw New ArgumentException("Un résultat en échec doit contenir un code d'erreur.", NameOf(errorCode))
        End If
        Return New LicenceOperationResult(False, errorCode, message, Nothing)
    End Function
End Class
End Namespace
