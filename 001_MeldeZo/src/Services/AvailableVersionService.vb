' Asks the licence web service over SOAP which official and preview versions are available, and
' turns the answer into an AvailableVersionsSnapshot. The async method runs the blocking HTTP
' exchange on a pool task. Cancellation aborts the request through a token registration and
' surfaces as OperationCanceledException. Parsing throws when the result element is missing or
' Success is not true; otherwise it reads each flag, version and date leniently, falling back to
' False or Nothing.
Imports System
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Text
Imports System.Threading
Imports System.Threading.Tasks
Imports System.Xml.Linq
Imports MeldeZo.Models

Namespace Services
Public NotInheritable Class AvailableVersionService
    ''' <summary>
    ''' Used whenever the constructor receives Nothing or a whitespace-only URL.
    ''' </summary>
    Private Const DefaultServiceUrl As String = "https://licensing.example/Controllers/ws/LicenceManagerService.asmx"
    ''' <summary>
    ''' The same namespace forms both the SOAPAction header and the body element's xmlns, so the two
    ''' stay in step.
    ''' </summary>
    Private Const ServiceNamespace As String = "https://vendor.example/licence"
    Private ReadOnly _serviceUrl As String

    Public Sub New(Optional serviceUrl As String = Nothing)
        _serviceUrl = If(String.IsNullOrWhiteSpace(serviceUrl), DefaultServiceUrl, serviceUrl)
    End Sub

    Public Function GetAvailableVersionsAsync(cancellationToken As CancellationToken) As Task(Of AvailableVersionsSnapshot)
        ' Because the token is passed to Task.Run, a token that is already cancelled yields a
        ' cancelled task without starting the request.
        Return Task.Run(
            Function() GetAvailableVersions(cancellationToken),
            cancellationToken)
    End Function

    Private Function GetAvailableVersions(cancellationToken As CancellationToken) As AvailableVersionsSnapshot
        cancellationToken.ThrowIfCancellationRequested()
        Dim request = DirectCast(WebRequest.Create(_serviceUrl), HttpWebRequest)
        request.Method = "POST"
        request.ContentType = "text/xml; charset=utf-8"
        request.Headers("SOAPAction") = """" & ServiceNamespace & "/AppGetAvailableVersions"""
        ' These fixed 15000 ms limits are independent of
        ' LicenceCoreOptions.RequestTimeoutMilliseconds.
        request.Timeout = 15000
        request.ReadWriteTimeout = 15000

        Dim requestXml = "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<soap:Envelope xmlns:xsi=""http://www.w3.org/2001/XMLSchema-instance"" " &
            "xmlns:xsd=""http://www.w3.org/2001/XMLSchema"" " &
            "xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/"">" &
            "<soap:Body>" &
            "<AppGetAvailableVersions xmlns=""" & ServiceNamespace & """ />" &
            "</soap:Body>" &
            "</soap:Envelope>"
        Dim requestBytes = Encoding.UTF8.GetBytes(requestXml)
        ' ContentLength must be the encoded byte count, not the string length, because the two
        ' differ for multi-byte UTF-8 characters.
        request.ContentLength = requestBytes.Length

        Try
            ' Disposing the registration at the end of this block prevents a late cancellation
            ' from aborting a request that has already finished.
            Using registration = cancellationToken.Register(Sub() request.Abort())
                Using requestStream = request.GetRequestStream()
                    requestStream.Write(requestBytes, 0, requestBytes.Length)
                End Using
                Using response = request.GetResponse()
                    Using responseStream = response.GetResponseStream()
                        ' This catches a cancellation that arrived after the response but before
                        ' parsing.
                        cancellationToken.ThrowIfCancellationRequested()
                        Return ParseResponse(XDocument.Load(responseStream))
                    End Using
                End Using
            End Using
        Catch ex As WebException When cancellationToken.IsCancellationRequested
            ' An aborted request surfaces as a WebException. The filter maps it to a cancellation
            ' only when the token fired; any other WebException propagates unchanged.
            Throw New OperationCanceledException("La recherche des versions a été annulée.", ex, cancellationToken)
        End Try
    End Function

    Private Shared Function ParseResponse(document As XDocument) As AvailableVersionsSnapshot
        ' Matching on local name finds the result element anywhere in the envelope, whatever its
        ' namespace prefix.
        Dim result = document.Descendants().
            FirstOrDefault(Function(element) element.Name.LocalName = "AppGetAvailableVersionsResult")
        If result Is Nothing Then
            Throw New InvalidDataException("La réponse SolreRa ne contient pas les versions disponibles.")
        End If

        Dim success As Boolean
        ' A missing or unparsable Success counts as failure. The service's own message is used
        ' when it is not blank.
        If Not Boolean.TryParse(GetValue(result, "Success"), success) OrElse Not success Then
            Dim message = GetValue(result, "Message")
            Throw New InvalidOperationException(If(String.IsNullOrWhiteSpace(message), "SolreRa n'a pas pu déterminer les versions disponibles.", message))
        End If

        Dim officialVersion As Version = Nothing
        Dim preversionVersion As Version = Nothing
        ' AndAlso ties availability to a parsable version. For example, OfficialAvailable "true"
        ' with OfficialVersion "abc" yields False, a Nothing version and a Nothing date.
        Dim officialAvailable = ParseBoolean(result, "OfficialAvailable") AndAlso
            Version.TryParse(GetValue(result, "OfficialVersion"), officialVersion)
        Dim preversionAvailable = ParseBoolean(result, "PreversionAvailable") AndAlso
            Version.TryParse(GetValue(result, "PreversionVersion"), preversionVersion)

        Return New AvailableVersionsSnapshot With {
            .OfficialAvailable = officialAvailable,
            .OfficialVersion = If(officialAvailable, officialVersion, Nothing),
            .OfficialVersionDateUtc = ParseDate(result, "OfficialVersionDateUtc", officialAvailable),
            .PreversionAvailable = preversionAvailable,
            .PreversionVersion = If(preversionAvailable, preversionVersion, Nothing),
            .PreversionVersionDateUtc = ParseDate(result, "PreversionVersionDateUtc", preversionAvailable)}
    End Function

    Private Shared Function GetValue(parent As XElement, localName As String) As String
        Dim element = parent.Elements().FirstOrDefault(
            Function(candidate) candidate.Name.LocalName = localName)
        ' Only direct children are searched. A missing element gives an empty string, which every
        ' TryParse caller treats as a failed parse.
        Return If(element Is Nothing, String.Empty, element.Value.Trim())
    End Function

    Private Shared Function ParseBoolean(parent As XElement, localName As String) As Boolean
        Dim value As Boolean
        ' Boolean.TryParse accepts "true" or "True" but not "1", so "1" reads as False.
        Return Boolean.TryParse(GetValue(parent, localName), value) AndAlso value
    End Function

    Private Shared Function ParseDate(parent As XElement, localName As String, available As Boolean) As DateTime?
        If Not available Then
            Return Nothing
        End If

        Dim value As DateTime
        ' With RoundtripKind, a trailing Z keeps the value as UTC. A value with no offset stays
        ' Unspecified, and ToUniversalTime then treats it as local time.
        If Not DateTime.TryParse(GetValue(parent, localName), CultureInfo.InvariantCulture, DateTimeStyles.RoundtripKind, value) Then
            Return Nothing
        End If

        Return value.ToUniversalTime()
    End Function
End Class
End Namespace
