''' <summary>
''' The base every action rests on: routing, the page, the token check, JSON replies and Base64.
''' </summary>
Public Class HostTests

    <Fact>
    Public Sub UnixGivesTheServersLocalTimeOfEpochMilliseconds()
        Dim reply = GetReply("api/mongo/unix/1700000000000")
        Assert.Equal(HttpStatusCode.OK, reply.StatusCode)
        Dim expected = New DateTime(1970, 1, 1, 0, 0, 0, DateTimeKind.Utc).AddMilliseconds(1700000000000).ToLocalTime()
        Assert.Equal(expected, DateTime.Parse(JToken.Parse(Body(reply)).ToString()))
    End Sub

    <Fact>
    Public Sub AlertPageRendersItsForm()
        Dim reply = GetReply("AlertController.aspx")
        Assert.Equal(HttpStatusCode.OK, reply.StatusCode)
        Assert.Contains("id=""form1""", Body(reply))
    End Sub

    <Theory>
    <InlineData("api/mongo/read/3/asc/")>
    <InlineData("api/dropbox/read?timespan=3&sort=asc&token=")>
    Public Sub ReadWithWrongTokenIsRefused(path As String)
        Dim reply = GetReply(path & Token.ToUpperInvariant())
        Assert.Equal(HttpStatusCode.Conflict, reply.StatusCode)
        Assert.Equal("{""success"":""false"",""message"":""Invalid Secret Key""}", Body(reply))
    End Sub

    <Fact>
    Public Sub WithoutSecretKeyARequestWithNoTokenIsRefused()
        Dim config = Path.Combine(Root, "src", "Web.config")
        Dim original = File.ReadAllText(config)
        Dim probe = "api/mongo/read/3/asc/" & Token
        Try
            ' Mono restarts the application when Web.config changes; the probe tells when it has.
            File.WriteAllText(config, original.Replace("""Secret.Key""", """No.Secret.Key"""))
            WaitUntilRefused(probe, True)
            Dim reply = GetReply("api/dropbox/read?timespan=3&sort=asc&token=")
            Assert.Equal("{""success"":""false"",""message"":""Invalid Secret Key""}", Body(reply))
        Finally
            File.WriteAllText(config, original)
            WaitUntilRefused(probe, False)
        End Try
    End Sub

    ''' <summary>
    ''' Asks until the probe does or doesn't get the Invalid Secret Key reply. Mono never answers a
    ''' request that comes while the application unloads, so each try waits 5 s at most.
    ''' </summary>
    Private Sub WaitUntilRefused(probe As String, refused As Boolean)
        Dim client As New HttpClient With {.BaseAddress = App.Client.BaseAddress, .Timeout = TimeSpan.FromSeconds(5)}
        For i = 1 To 60
            Try
                If Body(client.GetAsync(probe).Result).Contains("Invalid Secret Key") = refused Then Return
            Catch ex As AggregateException
            End Try
            Threading.Thread.Sleep(500)
        Next
        Throw New TimeoutException()
    End Sub

    <Fact>
    Public Sub RepliesAreJsonWhenXmlIsAsked()
        Dim request As New HttpRequestMessage(HttpMethod.Get, "api/mongo/unix/0")
        request.Headers.Accept.ParseAdd("application/xml")
        Dim reply = Client.SendAsync(request).Result
        Assert.Equal("application/json", reply.Content.Headers.ContentType.MediaType)
    End Sub

    <Fact>
    Public Sub Base64RoundTripsTextAndRefusesWhatIsNotBase64()
        Dim text = "glicemia 120 mg/dL → ↗ ß"
        Assert.Equal(text, openCgm_en.Common.Base64.Base64Decode(openCgm_en.Common.Base64.Base64Encode(text)))
        Assert.Throws(Of FormatException)(Function() openCgm_en.Common.Base64.Base64Decode("not base64!"))
    End Sub
End Class
