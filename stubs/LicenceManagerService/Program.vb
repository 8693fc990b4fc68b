''' <summary>
''' STAND-IN, not the real licensing service: it answers the SOAP action AppGetAvailableVersions
''' alone, on http://127.0.0.1:PORT/Controllers/ws/LicenceManagerService.asmx, from a releases file
''' read again on each request. Any other action gets a SOAP fault.
''' Usage: LicenceManagerService PORT RELEASES_FILE
''' </summary>
Module Program
    Private Const ServicePath As String = "/Controllers/ws/LicenceManagerService.asmx"
    Private ReadOnly Soap As XNamespace = "http://schemas.xmlsoap.org/soap/envelope/"

    Function Main(args As String()) As Integer
        Dim port As Integer
        If args.Length <> 2 OrElse Not Integer.TryParse(args(0), port) Then
            Console.Error.WriteLine("usage: LicenceManagerService PORT RELEASES_FILE")
            Return 2
        End If

        Dim listener As New HttpListener()
        listener.Prefixes.Add($"http://127.0.0.1:{port}/")
        listener.Start()
        Console.WriteLine($"Listening on http://127.0.0.1:{port}{ServicePath} with {Path.GetFullPath(args(1))}")
        Do
            Dim context = listener.GetContext()
            Try
                If context.Request.HttpMethod <> "POST" OrElse context.Request.Url.AbsolutePath <> ServicePath Then
                    context.Response.StatusCode = 404
                Else
                    Reply(context.Response, Answer(XDocument.Load(context.Request.InputStream), args(1)))
                End If
            Catch ex As Exception
                Reply(context.Response, Fault("soap:Server", ex.Message))
            End Try
            context.Response.Close()
        Loop
    End Function

    Private Function Answer(request As XDocument, releasesPath As String) As XElement
        Dim action = request.Root.Element(Soap + "Body").Elements().First()
        If action.Name.LocalName <> "AppGetAvailableVersions" Then
            Return Fault("soap:Client", "Action non prise en charge : " & action.Name.LocalName)
        End If

        ' For each channel, the highest version published and its date.
        Dim latest As New Dictionary(Of String, (Version As Version, DateUtc As DateTime))(StringComparer.OrdinalIgnoreCase)
        For Each line In File.ReadAllLines(releasesPath)
            Dim fields = line.Split(CType(Nothing, Char()), StringSplitOptions.RemoveEmptyEntries)
            If fields.Length = 0 OrElse fields(0).StartsWith("#") Then Continue For
            If fields.Length <> 3 OrElse Not {"official", "preversion"}.Contains(fields(0).ToLowerInvariant()) Then
                Throw New InvalidDataException("Ligne de version invalide : " & line)
            End If

            Dim release = (Version.Parse(fields(1)),
                           DateTime.Parse(fields(2), CultureInfo.InvariantCulture, DateTimeStyles.AdjustToUniversal Or DateTimeStyles.AssumeUniversal))
            Dim current As (Version As Version, DateUtc As DateTime) = Nothing
            If Not latest.TryGetValue(fields(0), current) OrElse release.Item1 > current.Version Then latest(fields(0)) = release
        Next

        Dim ns = action.Name.Namespace
        Dim result As New XElement(ns + "AppGetAvailableVersionsResult",
                                   New XElement(ns + "Success", True),
                                   New XElement(ns + "Message", String.Empty))
        For Each channel In {"Official", "Preversion"}
            Dim release As (Version As Version, DateUtc As DateTime) = Nothing
            Dim available = latest.TryGetValue(channel, release)
            result.Add(New XElement(ns + (channel & "Available"), available),
                       New XElement(ns + (channel & "Version"), If(available, release.Version.ToString(), String.Empty)),
                       New XElement(ns + (channel & "VersionDateUtc"), If(available, release.DateUtc.ToString("yyyy-MM-ddTHH:mm:ssZ"), String.Empty)))
        Next
        Return New XElement(ns + "AppGetAvailableVersionsResponse", result)
    End Function

    Private Function Fault(code As String, message As String) As XElement
        Return New XElement(Soap + "Fault", New XElement("faultcode", code), New XElement("faultstring", message))
    End Function

    Private Sub Reply(response As HttpListenerResponse, content As XElement)
        If content.Name = Soap + "Fault" Then response.StatusCode = 500
        Dim envelope As New XElement(Soap + "Envelope", New XAttribute(XNamespace.Xmlns + "soap", Soap.NamespaceName),
                                     New XElement(Soap + "Body", content))
        response.ContentType = "text/xml; charset=utf-8"
        Dim body = Text.Encoding.UTF8.GetBytes(envelope.ToString(SaveOptions.DisableFormatting))
        response.OutputStream.Write(body, 0, body.Length)
    End Sub
End Module
