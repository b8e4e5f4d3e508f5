' One test changes src/Web.config, which restarts the back end, so the tests run one at a time.
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

''' <summary>
''' Reaches the running back end over HTTP, as its clients do, with the token made from the
''' Secret.Key of src/Web.config.
''' </summary>
Public Module App
    Public ReadOnly Client As New HttpClient With {.BaseAddress = New Uri("http://127.0.0.1:8080/")}

    Public ReadOnly Root As String = FindRoot()

    Public Function Setting(key As String) As String
        Return XDocument.Load(Path.Combine(Root, "src", "Web.config")).Descendants("add").
            First(Function(x) x.@key = key).@value
    End Function

    Public ReadOnly Property Token As String
        Get
            Dim hash = SHA256.Create().ComputeHash(Encoding.UTF8.GetBytes(Setting("Secret.Key")))
            Return String.Concat(hash.Select(Function(b) b.ToString("x2")))
        End Get
    End Property

    Public Function GetReply(path As String) As HttpResponseMessage
        Return Client.GetAsync(path).Result
    End Function

    Public Function Body(reply As HttpResponseMessage) As String
        Return reply.Content.ReadAsStringAsync().Result
    End Function

    ''' <summary>The rows of a reply that must be 200; {token} in the path stands for the token.</summary>
    Public Function ReadRows(path As String) As JArray
        Dim reply = GetReply(path.Replace("{token}", Token))
        Assert.Equal(HttpStatusCode.OK, reply.StatusCode)
        Return JArray.Parse(Body(reply))
    End Function

    ''' <summary>Time-in-range rows as "ID Target Min-Max Avg HbA1c", joined by " | ".</summary>
    Public Function Summary(rows As JArray) As String
        Return String.Join(" | ", rows.Select(Function(r) String.Format("{0} {1} {2}-{3} {4} {5}", r("ID"), r("Target"), r("MinValue"), r("MaxValue"), r("AvgValue"), r("HbA1c"))))
    End Function

    Private Function FindRoot() As String
        Dim folder = AppDomain.CurrentDomain.BaseDirectory
        Do Until File.Exists(Path.Combine(folder, "src", "Web.config"))
            folder = Path.GetDirectoryName(folder.TrimEnd(Path.DirectorySeparatorChar))
        Loop
        Return folder
    End Function
End Module
