''' <summary>
''' AvailableVersionService against a SOAP responder that each test runs on 127.0.0.1.
''' </summary>
Public Class AvailableVersionServiceTests
    ''' <summary>
    ''' The response element sets a default namespace, so the result element and every field inside
    ''' it share that namespace.
    ''' </summary>
    Private Shared Function Envelope(resultXml As String) As String
        Return "<?xml version=""1.0"" encoding=""utf-8""?>" &
            "<soap:Envelope xmlns:soap=""http://schemas.xmlsoap.org/soap/envelope/""><soap:Body>" &
            "<AppGetAvailableVersionsResponse xmlns=""https://vendor.example/licence"">" & resultXml &
            "</AppGetAvailableVersionsResponse></soap:Body></soap:Envelope>"
    End Function

    Private Shared Function Result(fields As String) As String
        Return Envelope("<AppGetAvailableVersionsResult>" & fields & "</AppGetAvailableVersionsResult>")
    End Function

    ''' <summary>
    ''' Each call builds a new service and blocks on it; exceptions from the task come out of
    ''' GetResult as they are.
    ''' </summary>
    Private Shared Function Fetch(responder As SoapResponder) As AvailableVersionsSnapshot
        Return New AvailableVersionService(responder.Url).GetAvailableVersionsAsync(CancellationToken.None).GetAwaiter().GetResult()
    End Function

    <Fact>
    Public Sub GetAvailableVersionsAsync_ReadsBothChannels()
        Using responder As New SoapResponder(Result(
            "<Success>true</Success><Message /><OfficialAvailable>true</OfficialAvailable>" &
            "<OfficialVersion>8.9.1.2</OfficialVersion><OfficialVersionDateUtc>2026-10-01T08:30:00Z</OfficialVersionDateUtc>" &
            "<PreversionAvailable>true</PreversionAvailable><PreversionVersion>8.10.0.1</PreversionVersion>" &
            "<PreversionVersionDateUtc>2026-11-20T16:00:00+01:00</PreversionVersionDateUtc>"))
            Dim versions = Fetch(responder)

            ' The action name must appear in the SOAPAction header, and the body must hold an
            ' AppGetAvailableVersions element with at least one attribute, hence the space after
            ' the name.
            Assert.Contains("AppGetAvailableVersions", responder.LastSoapAction)
            Assert.Contains("<AppGetAvailableVersions ", responder.LastRequest)
            Assert.True(versions.OfficialAvailable)
            Assert.Equal(New Version(8, 9, 1, 2), versions.OfficialVersion)
            ' A "Z" suffix must give the same instant with Kind Utc; the next line checks Kind
            ' apart, since DateTime equality ignores it.
            Assert.Equal(New DateTime(2026, 10, 1, 8, 30, 0, DateTimeKind.Utc), versions.OfficialVersionDateUtc.Value)
            Assert.Equal(DateTimeKind.Utc, versions.OfficialVersionDateUtc.Value.Kind)
            Assert.True(versions.PreversionAvailable)
            Assert.Equal(New Version(8, 10, 0, 1), versions.PreversionVersion)
            ' The offset is converted to UTC: 16:00 at +01:00 becomes 15:00 UTC.
            Assert.Equal(New DateTime(2026, 11, 20, 15, 0, 0, DateTimeKind.Utc), versions.PreversionVersionDateUtc.Value)
        End Using
    End Sub

    <Fact>
    Public Sub TrueFlagWithEmptyVersion_IsUnavailableWithoutVersionOrDate()
        Using responder As New SoapResponder(Result(
            "<Success>true</Success><OfficialAvailable>true</OfficialAvailable><OfficialVersion></OfficialVersion>" &
            "<OfficialVersionDateUtc>2026-10-01T08:30:00Z</OfficialVersionDateUtc>"))
            Dim versions = Fetch(responder)

            ' A True flag with an empty version still counts as unavailable, and its date is
            ' dropped too.
            Assert.False(versions.OfficialAvailable)
            Assert.Null(versions.OfficialVersion)
            Assert.Null(versions.OfficialVersionDateUtc)
            ' The reply has no Preversion elements at all, and that reads as unavailable rather
            ' than as an error.
            Assert.False(versions.PreversionAvailable)
        End Using
    End Sub

    <Fact>
    Public Sub FailedOrIncompleteReply_Throws()
        Using responder As New SoapResponder(Result("<Success>false</Success><Message>Service en maintenance</Message>"))
            ' Success false throws InvalidOperationException, and the Message element becomes the
            ' exception's message.
            Dim failure = Assert.Throws(Of InvalidOperationException)(Sub() Fetch(responder))
            Assert.Equal("Service en maintenance", failure.Message)

            ' ResponseXml is read again on each request, so the same responder now sends an
            ' envelope with no result element, which must give InvalidDataException.
            responder.ResponseXml = Envelope("<Other />")
            Assert.Throws(Of InvalidDataException)(Sub() Fetch(responder))
        End Using
    End Sub

    <Fact>
    Public Sub CancelledToken_GivesCancelledTask()
        Using responder As New SoapResponder(Result("<Success>true</Success>"))
            ' The token is already cancelled when the call starts.
            Dim task = New AvailableVersionService(responder.Url).GetAvailableVersionsAsync(New CancellationToken(True))

            Assert.Throws(Of TaskCanceledException)(Sub() task.GetAwaiter().GetResult())
            Assert.True(task.IsCanceled)
            ' LastRequest is still Nothing, so the cancelled call never reached the responder.
            Assert.Null(responder.LastRequest)
        End Using
    End Sub
End Class

''' <summary>
''' Answers every POST on a free 127.0.0.1 port with ResponseXml and keeps the last request.
''' </summary>
Friend NotInheritable Class SoapResponder
    Implements IDisposable

    Private ReadOnly _listener As New HttpListener()
    Public Property ResponseXml As String
    Public Property LastRequest As String
    Public Property LastSoapAction As String
    Public ReadOnly Property Url As String

    Public Sub New(responseXml As String)
        Me.ResponseXml = responseXml
        ' Binding a TcpListener to port 0 and stopping it finds a free port for HttpListener.
        ' Another process could take the port in between.
        Dim probe As New TcpListener(IPAddress.Loopback, 0)
        probe.Start()
        Dim port = DirectCast(probe.LocalEndpoint, IPEndPoint).Port
        probe.Stop()
        Url = $"http://127.0.0.1:{port}/Controllers/ws/LicenceManagerService.asmx"
        ' The prefix covers the whole port, so a request on any path is answered, not only the
        ' asmx path in Url.
        _listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        _listener.Start()
        ' The serve loop runs in the background and handles one request at a time.
        Task.Run(AddressOf Serve)
    End Sub

    Private Async Function Serve() As Task
        Do
            Dim context As HttpListenerContext
            Try
                ' Dispose closes the listener, which makes GetContextAsync throw; that is the only
                ' way the loop ends.
                context = Await _listener.GetContextAsync()
            Catch ex As Exception
                Return
            End Try

            ' The header is Nothing when the request does not send it.
            LastSoapAction = context.Request.Headers("SOAPAction")
            Using reader As New StreamReader(context.Request.InputStream)
                LastRequest = reader.ReadToEnd()
            End Using
            ' ResponseXml is read at reply time, so a change between requests takes effect on the
            ' next one.
            Dim body = Encoding.UTF8.GetBytes(ResponseXml)
            context.Response.ContentType = "text/xml; charset=utf-8"
            context.Response.OutputStream.Write(body, 0, body.Length)
            context.Response.Close()
        Loop
    End Function

    Public Sub Dispose() Implements IDisposable.Dispose
        _listener.Close()
    End Sub
End Class
