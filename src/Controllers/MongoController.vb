' Serves blood glucose readings from a MongoDB collection over HTTP GET, either as a time-ordered
' list of readings or as summary statistics about how often readings fell above, inside or below a
' configured range. Every endpoint except Unix follows the same order of steps: check the caller's
' token against a SHA-256 hash of the configured secret, resolve the connection string, database
' and collection names, query documents whose date is at or after a cutoff, then shape the result.
' Failures come back as an HttpResponseMessage whose body is a small JSON object with success set
' to false and a message. Successful calls return model lists that the framework serializes.
#Region "Imports..."
Imports System.Net
Imports System.Net.Http
Imports System.Text
Imports openCgm_en.Models
Imports System.Web.Http
Imports MongoDB.Bson
Imports MongoDB.Driver
Imports System.Configuration
Imports System.Security.Cryptography
Imports Newtonsoft.Json.Linq
#End Region


Namespace Controllers
    #Region "MongoController..."
    ''' <summary>
    ''' Reads settings through auto-implemented properties whose initializers run each time the
    ''' controller is constructed. Those values are shared by all the endpoints of one instance. The
    ''' token check and the connection fallback are repeated inline in each data endpoint rather
    ''' than factored out, so a change to one must be copied to the others.
    ''' </summary>
    Public Class MongoController
        Inherits ApiController
        #Region "Properties..."
        ''' <summary>
        ''' Fallback connection string, used only when the ConnectionStrings section has no entry of
        ''' the same name and reading it throws NullReferenceException.
        ''' </summary>
        Private Property MongoUriLocal As String = System.Configuration.ConfigurationManager.AppSettings("Mongo.Connection.String")
        ''' <summary>
        ''' Fallback database name, taken together with the other two fallbacks whenever any one of
        ''' the three ConnectionStrings lookups is missing.
        ''' </summary>
        Private Property MongoDbLocal As String = System.Configuration.ConfigurationManager.AppSettings("Mongo.Database")
        ''' <summary>
        ''' Fallback collection name, paired with the database name above.
        ''' </summary>
        Private Property MongoCollectionLocal As String = System.Configuration.ConfigurationManager.AppSettings("Mongo.Collection")
        ''' <summary>
        ''' Only when this is True, and the collection holds at least one document with a rawbg
        ''' field, does Read filter on and return rawbg values.
        ''' </summary>
        Private Property DataModelAuto As Boolean = CBool(System.Configuration.ConfigurationManager.AppSettings("Data.Model.Auto"))
        ''' <summary>
        ''' Plain secret from which the expected token is derived. Callers must send its lowercase
        ''' hex SHA-256, not the secret itself.
        ''' </summary>
        Private Property SecretKey As String = System.Configuration.ConfigurationManager.AppSettings("Secret.Key")
        ''' <summary>
        ''' Lower bound of the in-target range, inclusive. A reading below it counts as below target
        ''' in Target and Target48.
        ''' </summary>
        Private Property NormMin As Integer = CInt(System.Configuration.ConfigurationManager.AppSettings("Norm.Min"))
        ''' <summary>
        ''' Upper bound of the in-target range, inclusive. Only readings strictly greater than it
        ''' count as above target.
        ''' </summary>
        Private Property NormMax As Integer = CInt(System.Configuration.ConfigurationManager.AppSettings("Norm.Max"))

        #End Region


        #Region "nightscout"


        ''' <summary>
        ''' Returns the readings from the last timespan hours as GlimpTagForNightScoutModel items
        ''' sorted by date, or an error response. The return type is Object so one method can hand
        ''' back either a list or an HttpResponseMessage.
        ''' </summary>
        <HttpGet>
        Public Function Read(timespan As Integer, sort As String, token As String) As Object

            Dim connstr As String = Nothing
            Dim json As String = Nothing
            Dim obj As JToken = Nothing
            Dim response As HttpResponseMessage

            Dim MongoDbName As String = Nothing
            Dim MongoCollection As String = Nothing
            Dim hash As String = Nothing

            'rawbg
            Dim CheckRawbg As Boolean = True

            ' With no secret configured, hash stays Nothing and the check below rejects every
            ' token.
            If Not IsNothing(SecretKey) Then
                hash = Sha256(SecretKey)
            Else
                hash = Nothing
            End If


            ' The token must match the 64-character lowercase hex digest exactly. The comparison
            ' is ordinal, so an uppercase hex token is rejected.
            If hash IsNot Nothing AndAlso String.Equals(hash, token, StringComparison.Ordinal) Then

                Try

                    ' ConfigurationManager.ConnectionStrings returns Nothing for an unknown name,
                    ' so calling ConnectionString on it throws NullReferenceException, which
                    ' selects the fallback branch below.
                    connstr = ConfigurationManager.ConnectionStrings("Mongo.Connection.String").ConnectionString()
                    MongoDbName = ConfigurationManager.ConnectionStrings("Mongo.Database").ConnectionString()
                    MongoCollection = ConfigurationManager.ConnectionStrings("Mongo.Collection").ConnectionString()

                Catch exp As NullReferenceException

                    ' All three values are replaced together, even if some of the connection
                    ' strings above were found before the missing one threw.
                    connstr = MongoUriLocal
                    MongoDbName = MongoDbLocal
                    MongoCollection = MongoCollectionLocal

                Catch exp As Exception

                    'error
                    json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Missing connection parameter", "}")
                    ' The message is built with single-quoted JSON, which JObject.Parse accepts.
                    ' The braces are passed as format arguments because literal braces in a format
                    ' string would have to be doubled.
                    obj = JObject.Parse(json)

                    response = New HttpResponseMessage
                    ' Any configuration failure other than a missing entry is reported as 401
                    ' Unauthorized.
                    response.StatusCode = HttpStatusCode.Unauthorized
                    response.ReasonPhrase = "Unauthorized"
                    response.Content = New JsonContent(obj)
                    Return response
                End Try


                ' Everything that touches the database runs inside this Try, so driver errors,
                ' missing fields and type mismatches in documents all end in the 400 response
                ' below.
                Try

                    'connect to mongoDB
                    Dim client As New MongoDB.Driver.MongoClient(connstr)
                    'define db
                    Dim db As IMongoDatabase = client.GetDatabase(MongoDbName)
                    'define collection
                    Dim collection = db.GetCollection(Of BsonDocument)(MongoCollection)

                    ' Subtracting timespan hours from local now gives the start of the window. For
                    ' example, timespan 3 at 12:00 local gives 09:00 local.
                    Dim quotedate = Now().AddHours(-timespan)
                    ' The cutoff is converted to milliseconds since the Unix epoch in UTC,
                    ' matching the numeric date field stored in the documents. At UTC+2 the 09:00
                    ' local cutoff becomes 07:00 UTC. The fractional milliseconds of
                    ' TotalMilliseconds are rounded away when stored in the Long.
                    Dim dat As Long = (quotedate.ToUniversalTime() - New DateTime(1970, 1, 1)).TotalMilliseconds()
                    'chack sgv because data , direction are required
                    'data military date timezone +0

                    Dim filter = Builders(Of BsonDocument).Filter
                    ' Matches every document that has a rawbg field, regardless of date. The check
                    ' therefore looks at the whole collection, not just the requested window.
                    Dim filterRawbg = filter.Exists(Function(x) x("rawbg"))

                    ' If no document in the collection has rawbg, the field is neither filtered on
                    ' nor read. Otherwise DataModelAuto decides.
                    If collection.Find(filterRawbg).Count() = 0 Then
                        CheckRawbg = False
                    Else
                        If Not DataModelAuto Then
                            CheckRawbg = False
                        End If
                    End If


                    Dim query As FilterDefinition(Of BsonDocument)
                    If CheckRawbg Then
                        ' Comparison operators in MongoDB only match fields of a comparable type.
                        ' With rawbg included, documents missing a numeric rawbg are dropped from
                        ' the result along with those missing sgv.
                        query = filter.Gte(Function(x) x("date"), dat) And filter.Gte(Function(x) x("sgv"), 0) And filter.Gte(Function(x) x("rawbg"), 0)
                    Else
                        ' The sgv >= 0 clause excludes documents with no numeric sgv or a negative
                        ' one, so every document read below has sgv.
                        query = filter.Gte(Function(x) x("date"), dat) And filter.Gte(Function(x) x("sgv"), 0)
                    End If

                    Dim sortDefinition = Nothing
                    ' The comparison is exact and case sensitive. Only "desc" sorts newest first;
                    ' any other value, including Nothing, sorts oldest first.
                    If sort = "desc" Then
                        sortDefinition = Builders(Of BsonDocument).Sort().Descending("date")
                    Else
                        sortDefinition = Builders(Of BsonDocument).Sort().Ascending("date")
                    End If

                    ' Pulls the whole filtered and sorted result into memory before mapping it.
                    Dim documents = collection.Find(query).Sort(sortDefinition).ToList()
                    Dim i As Integer


                    If documents.Count() > 0 Then
                        Dim m As IList(Of GlimpTagForNightScoutModel) = New List(Of GlimpTagForNightScoutModel)()
                        Dim v As GlimpTagForNightScoutModel

                        i = 1
                        ' One more than the document count, so that in descending order the IDs
                        ' count down to 1.
                        Dim calCount As Integer = documents.Count() + 1

                        For Each document As BsonDocument In documents
                            v = New GlimpTagForNightScoutModel()

                            ' IDs always increase with time. With 4 documents sorted desc, i runs
                            ' 1 to 4 and the IDs are 5−1=4, 3, 2, 1, so the newest reading gets 4.
                            ' Sorted asc, the oldest gets 1 and the newest 4.
                            v.ID = If(sort = "desc", calCount - i, i)
                            ' dateString is parsed with the current culture's rules. A string
                            ' carrying a UTC offset is converted to local time by the parse, then
                            ' back to UTC on the next line.
                            Dim quote1 As DateTime = Convert.ToDateTime(document("dateString").AsString)
                            v.Tagdate = quote1.ToUniversalTime
                            ' direction must exist and be a string, or AsString throws and the
                            ' request ends in a 400 response.
                            v.Direction = document("direction").AsString 'trend
                            If CheckRawbg Then
                                ' AsInt32 throws if rawbg is stored as a double or another
                                ' non-Int32 type, so such documents fail the whole request rather
                                ' than being skipped.
                                v.Rawbg = document("rawbg").AsInt32
                            Else
                                ' Without rawbg checking, the field is reported as 0 even if some
                                ' documents hold a value.
                                v.Rawbg = 0
                            End If

                            ' The filter only guarantees sgv is numeric and non-negative. A value
                            ' stored as a double still makes AsInt32 throw.
                            v.Sgv = document("sgv").AsInt32

                            v.Search = Nothing

                            m.Add(v)

                            i += 1

                        Next

                        ' Returns the list directly; the framework serializes it as the successful
                        ' response body.
                        Return m

                    Else

                        'error
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) No data to be displayed", "}")
                        obj = JObject.Parse(json)

                        response = New HttpResponseMessage
                        ' An empty window is reported as 409 Conflict with a JSON body, not as an
                        ' empty list.
                        response.StatusCode = HttpStatusCode.Conflict
                        response.ReasonPhrase = "No data found."
                        response.Content = New JsonContent(obj)
                        Return response

                    End If
                Catch exp As Exception
                        'A timeout occurred after
                        'Host 'x' not found
                        'Command find failed: not authorized on
                        'Parameter name

                        If exp.Message.Contains("A timeout occurred after") Then
                            ' Driver errors are classified by substrings of the exception message,
                            ' checked in this order. The first match wins.
                            json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Connection to database failed", "}")
                        ElseIf exp.Message.Contains("Host") Then
                            ' Any message containing "Host" lands here, including ones that would
                            ' also match the later checks, so reordering these branches changes
                            ' which message the caller sees.
                            json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Unknown server name", "}")
                        ElseIf exp.Message.Contains("Command find failed: not authorized on") Then
                            json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Unknown collection name", "}")
                        ElseIf exp.Message.Contains("Parameter name") Then
                            ' Messages naming a parameter are reported as a missing connection
                            ' setting, for example when a name above was left empty.
                            json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Missing connection parameter", "}")
                        Else
                            ' Apostrophes are removed from the raw message because it is embedded
                            ' in a single-quoted JSON string and would otherwise end that string
                            ' early.
                            json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", exp.Message.Replace("'", ""), "}")
                        End If

                        ' The string is re-parsed into a JToken only so it can be wrapped in
                        ' JsonContent.
                        obj = JObject.Parse(json)

                        response = New HttpResponseMessage
                        ' Every failure inside the database block, whatever its cause, maps to 400
                        ' Bad Request.
                        response.StatusCode = HttpStatusCode.BadRequest
                        response.ReasonPhrase = "Bad Request"
                        response.Content = New JsonContent(obj)
                        Return response

                    End Try

            Else

                'error
                json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "Invalid Secret Key", "}")
                ' A wrong or missing token gets the same 409 Conflict status as an empty result,
                ' told apart only by the reason phrase and message.
                obj = JObject.Parse(json)

                response = New HttpResponseMessage
                ' This branch is also taken when no secret is configured, because hash is then
                ' Nothing.
                response.StatusCode = HttpStatusCode.Conflict
                response.ReasonPhrase = "Invalid Secret Key."
                response.Content = New JsonContent(obj)
                Return response


            End If


        End Function


        ''' <summary>
        ''' Computes above, in-target and below percentages, plus minimum, maximum, floored average
        ''' and estimated HbA1c, for five fixed windows of 48, 24, 12, 6 and 3 hours. It returns
        ''' fifteen TargetModel items, three per window, in that order. The window lengths are fixed
        ''' in code rather than taken from the arguments.
        ''' </summary>
        <HttpGet>
        Public Function Target48(timespan As Integer, sort As String, token As String) As Object

            Dim connstr As String = Nothing
            Dim json As String = Nothing
            Dim obj As JToken = Nothing
            Dim response As HttpResponseMessage

            Dim MongoDbName As String = Nothing
            Dim MongoCollection As String = Nothing
            Dim hash As String = Nothing


            ' Same token derivation as Read: no configured secret means every call is rejected.
            If Not IsNothing(SecretKey) Then
                hash = Sha256(SecretKey)
            Else
                hash = Nothing
            End If


            ' The token must be the exact lowercase hex SHA-256 of the secret.
            If hash IsNot Nothing AndAlso String.Equals(hash, token, StringComparison.Ordinal) Then

                Try

                    ' Missing ConnectionStrings entries throw NullReferenceException here and
                    ' switch all three values to the app settings fallbacks.
                    connstr = ConfigurationManager.ConnectionStrings("Mongo.Connection.String").ConnectionString()
                    MongoDbName = ConfigurationManager.ConnectionStrings("Mongo.Database").ConnectionString()
                    MongoCollection = ConfigurationManager.ConnectionStrings("Mongo.Collection").ConnectionString()

                Catch exp As NullReferenceException

                    ' Fallback values are read when the controller is constructed, not at this
                    ' point.
                    connstr = MongoUriLocal
                    MongoDbName = MongoDbLocal
                    MongoCollection = MongoCollectionLocal

                Catch exp As Exception

                    'error
                    json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Missing connection parameter", "}")
                    obj = JObject.Parse(json)

                    response = New HttpResponseMessage
                    response.StatusCode = HttpStatusCode.Unauthorized
                    response.ReasonPhrase = "Unauthorized"
                    response.Content = New JsonContent(obj)
                    Return response
                End Try


                ' All five queries and all the statistics run inside this Try, so one bad document
                ' in any window fails the whole response with 400.
                Try

                    'connect to mongoDB
                    Dim client As New MongoDB.Driver.MongoClient(connstr)
                    'define db
                    Dim db As IMongoDatabase = client.GetDatabase(MongoDbName)
                    'define collection
                    Dim collection = db.GetCollection(Of BsonDocument)(MongoCollection)

                    ' Each window calls Now() separately, so the five windows are anchored at
                    ' slightly different instants.
                    Dim dat48 As Long = (Now().AddHours(-48).ToUniversalTime() - New DateTime(1970, 1, 1)).TotalMilliseconds()
                    'chack sgv because data , direction are required
                    'data military date timezone +0
                    Dim filter = Builders(Of BsonDocument).Filter
                    ' Each window query keeps documents at or after its cutoff that have a
                    ' numeric, non-negative sgv. Unlike Read, rawbg is never considered here.
                    Dim filter48 = filter.Gte(Function(x) x("date"), dat48) And filter.Gte(Function(x) x("sgv"), 0)

                    ' No sort is applied, since only counts and aggregates are taken from the
                    ' results.
                    Dim documents = collection.Find(filter48).ToList()

                    '------------------- end read minutes from last 48h

                    '-----------------  24h

                    Dim dat24 As Long = (Now().AddHours(-24).ToUniversalTime() - New DateTime(1970, 1, 1)).TotalMilliseconds()
                    ' The 24-hour result is a subset of the 48-hour one, but it is fetched by a
                    ' separate query rather than filtered in memory.
                    Dim filter24 = filter.Gte(Function(x) x("date"), dat24) And filter.Gte(Function(x) x("sgv"), 0)

                    Dim documents24 = collection.Find(filter24).ToList()

                    '------------------- end read minutes from last 24h

                    '-----------------  12h

                    Dim dat12 As Long = (Now().AddHours(-12).ToUniversalTime() - New DateTime(1970, 1, 1)).TotalMilliseconds()
                    ' Same filter shape with a 12-hour cutoff.
                    Dim filter12 = filter.Gte(Function(x) x("date"), dat12) And filter.Gte(Function(x) x("sgv"), 0)

                    Dim documents12 = collection.Find(filter12).ToList()

                    '------------------- end read minutes from last 12h

                    '-----------------  6h

                    Dim dat6 As Long = (Now().AddHours(-6).ToUniversalTime() - New DateTime(1970, 1, 1)).TotalMilliseconds()
                    ' Same filter shape with a 6-hour cutoff.
                    Dim filter6 = filter.Gte(Function(x) x("date"), dat6) And filter.Gte(Function(x) x("sgv"), 0)

                    Dim documents6 = collection.Find(filter6).ToList()

                    '------------------- end read minutes from last 6h

                    '-----------------  3h

                    Dim dat3 As Long = (Now().AddHours(-3).ToUniversalTime() - New DateTime(1970, 1, 1)).TotalMilliseconds()
                    ' Same filter shape with a 3-hour cutoff.
                    Dim filter3 = filter.Gte(Function(x) x("date"), dat3) And filter.Gte(Function(x) x("sgv"), 0)

                    ' Five round trips to the database are made per call, one per window.
                    Dim documents3 = collection.Find(filter3).ToList()

                    '------------------- end read minutes from last 3h

                    Dim m As IList(Of TargetModel) = New List(Of TargetModel)()

                    '------------------- begin process the targets -----------------


                    Dim above48 As Integer = 0
                    ' Counters for the 48-hour window. count48 ends equal to documents.Count,
                    ' since each document falls into exactly one of the three buckets.
                    Dim intarget48 As Integer = 0
                    Dim below48 As Integer = 0
                    Dim count48 As Integer = 0
                    Dim min48 As Double = 0
                    Dim max48 As Double = 0
                    Dim avg48 As Double = 0
                    Dim hba1c48 As Double = 0
                    ' An empty window skips the division and aggregates entirely and emits three
                    ' zero rows instead, so division by zero and Min or Max on an empty sequence
                    ' never occur.
                    If documents.Count > 0 Then
                        For Each document As BsonDocument In documents
                            ' Both bounds are inclusive for in-target. With NormMin 70 and NormMax
                            ' 180, a reading of 180 is in target, 181 is above and 69 is below.
                            If document("sgv").AsInt32 > NormMax Then
                                above48 = above48 + 1
                            ElseIf document("sgv").AsInt32 < NormMin Then
                                below48 = below48 + 1
                            Else
                                intarget48 = intarget48 + 1
                            End If
                            count48 = count48 + 1
                        Next
                        ' Each aggregate re-enumerates the list and calls AsInt32 again. The
                        ' integer results are widened to Double for the model.
                        min48 = (From x In documents Select x("sgv").AsInt32).Min()
                        max48 = (From x In documents Select x("sgv").AsInt32).Max()
                        ' The average is floored before use. Readings 100 and 101 average 100.5,
                        ' which becomes 100.
                        avg48 = Math.Floor((From x In documents Select x("sgv").AsInt32).Average())
                        ' Estimates HbA1c by inverting avg = 28.7 × A1c − 46.7 and rounding to one
                        ' decimal. An average of 154 gives (154 + 46.7) / 28.7 ≈ 6.993, which
                        ' rounds to 7.0.
                        hba1c48 = Math.Round((avg48 + 46.7) / 28.7, 1)
                        Dim t1a As TargetModel = New TargetModel
                        ' The ratio is rounded to two decimals before scaling, so percentages are
                        ' whole numbers, and Math.Round uses banker's rounding at midpoints. With
                        ' 3 readings split 1, 1, 1, each share is 0.33, giving 33% three times, so
                        ' the three rows can sum to 99 rather than 100.
                        Dim a1 As Double = Math.Round(above48 / count48, 2) * 100
                        ' The ID holds the window length in hours, so the three rows of one window
                        ' share an ID and are told apart only by the position and text of Target.
                        t1a.ID = 48
                        t1a.Target = String.Format("{0}% above", a1)
                        t1a.Value = a1
                        t1a.MinValue = min48
                        t1a.MaxValue = max48
                        t1a.AvgValue = avg48
                        t1a.HbA1c = hba1c48
                        ' Rows are always added in the order above, in target, below. Clients that
                        ' read the list by position depend on this.
                        m.Add(t1a)

                        Dim t2i As TargetModel = New TargetModel
                        Dim i1 As Double = Math.Round(intarget48 / count48, 2) * 100
                        t2i.ID = 48
                        t2i.Target = String.Format("{0}% in target", i1)
                        ' The value is recomputed with the same expression as i1, so it always
                        ' equals the number shown in the Target text.
                        t2i.Value = Math.Round(intarget48 / count48, 2) * 100
                        t2i.MinValue = min48
                        t2i.MaxValue = max48
                        t2i.AvgValue = avg48
                        t2i.HbA1c = hba1c48
                        m.Add(t2i)

                        Dim t1b As TargetModel = New TargetModel
                        Dim b1 As Double = Math.Round(below48 / count48, 2) * 100
                        t1b.ID = 48
                        t1b.Target = String.Format("{0}% below", b1)
                        t1b.Value = Math.Round(below48 / count48, 2) * 100
                        t1b.MinValue = min48
                        t1b.MaxValue = max48
                        t1b.AvgValue = avg48
                        t1b.HbA1c = hba1c48
                        m.Add(t1b)
                    Else
                        ' The empty-window rows keep the same IDs, order and text pattern as the
                        ' filled ones, with every number set to 0, so the list always has three
                        ' rows for this window.
                        Dim t1a As TargetModel = New TargetModel
                        Dim a1 As Double = 0
                        t1a.ID = 48
                        t1a.Target = String.Format("{0}% above", a1)
                        t1a.Value = a1
                        t1a.MinValue = 0
                        t1a.MaxValue = 0
                        t1a.AvgValue = 0
                        t1a.HbA1c = 0
                        m.Add(t1a)

                        Dim t2i As TargetModel = New TargetModel
                        Dim i1 As Double = 0
                        t2i.ID = 48
                        t2i.Target = String.Format("{0}% in target", i1)
                        t2i.Value = 0
                        t2i.MinValue = 0
                        t2i.MaxValue = 0
                        t2i.AvgValue = 0
                        t2i.HbA1c = 0
                        m.Add(t2i)

                        Dim t1b As TargetModel = New TargetModel
                        Dim b1 As Double = 0
                        t1b.ID = 48
                        t1b.Target = String.Format("{0}% below", b1)
                        t1b.Value = 0
                        t1b.MinValue = 0
                        t1b.MaxValue = 0
                        t1b.AvgValue = 0
                        t1b.HbA1c = 0
                        m.Add(t1b)
                    End If

                    ' The 24-hour block repeats the 48-hour logic exactly. Only the source list
                    ' and the ID differ, so any change to one block must be mirrored in all five.
                    Dim above24 As Integer = 0
                    Dim intarget24 As Integer = 0
                    Dim below24 As Integer = 0
                    Dim count24 As Integer = 0
                    Dim min24 As Double = 0
                    Dim max24 As Double = 0
                    Dim avg24 As Double = 0
                    Dim hba1c24 As Double = 0
                    ' Empty-window rows again keep the list at a fixed fifteen entries.
                    If documents24.Count > 0 Then
                        For Each document As BsonDocument In documents24
                            If document("sgv").AsInt32 > NormMax Then
                                above24 = above24 + 1
                            ElseIf document("sgv").AsInt32 < NormMin Then
                                below24 = below24 + 1
                            Else
                                intarget24 = intarget24 + 1
                            End If
                            count24 = count24 + 1
                        Next
                        min24 = (From x In documents24 Select x("sgv").AsInt32).Min()
                        max24 = (From x In documents24 Select x("sgv").AsInt32).Max()
                        avg24 = Math.Floor((From x In documents24 Select x("sgv").AsInt32).Average())
                        hba1c24 = Math.Round((avg24 + 46.7) / 28.7, 1)
                        Dim t2a As TargetModel = New TargetModel
                        ' Same whole-percent rounding as the 48-hour block.
                        Dim aa As Double = Math.Round(above24 / count24, 2) * 100
                        t2a.ID = 24
                        t2a.Target = String.Format("{0}% above", aa)
                        t2a.Value = aa
                        t2a.MinValue = min24
                        t2a.MaxValue = max24
                        t2a.AvgValue = avg24
                        t2a.HbA1c = hba1c24
                        m.Add(t2a)

                        Dim t2i As TargetModel = New TargetModel
                        Dim ii As Double = Math.Round(intarget24 / count24, 2) * 100
                        t2i.ID = 24
                        t2i.Target = String.Format("{0}% in target", ii)
                        t2i.Value = Math.Round(intarget24 / count24, 2) * 100
                        t2i.MinValue = min24
                        t2i.MaxValue = max24
                        t2i.AvgValue = avg24
                        t2i.HbA1c = hba1c24
                        m.Add(t2i)

                        Dim t2b As TargetModel = New TargetModel
                        Dim bb As Double = Math.Round(below24 / count24, 2) * 100
                        t2b.ID = 24
                        t2b.Target = String.Format("{0}% below", bb)
                        t2b.Value = Math.Round(below24 / count24, 2) * 100
                        t2b.MinValue = min24
                        t2b.MaxValue = max24
                        t2b.AvgValue = avg24
                        t2b.HbA1c = hba1c24
                        m.Add(t2b)
                    Else
                        Dim t1a As TargetModel = New TargetModel
                        Dim a1 As Double = 0
                        t1a.ID = 24
                        t1a.Target = String.Format("{0}% above", a1)
                        t1a.Value = 0
                        t1a.MinValue = 0
                        t1a.MaxValue = 0
                        t1a.AvgValue = 0
                        t1a.HbA1c = 0
                        m.Add(t1a)

                        Dim t2i As TargetModel = New TargetModel
                        Dim i1 As Double = 0
                        t2i.ID = 24
                        t2i.Target = String.Format("{0}% in target", i1)
                        t2i.Value = 0
                        t2i.MinValue = 0
                        t2i.MaxValue = 0
                        t2i.AvgValue = 0
                        t2i.HbA1c = 0
                        m.Add(t2i)

                        Dim t2b As TargetModel = New TargetModel
                        Dim b1 As Double = 0
                        t2b.ID = 24
                        t2b.Target = String.Format("{0}% below", b1)
                        t2b.Value = 0
                        t2b.MinValue = 0
                        t2b.MaxValue = 0
                        t2b.AvgValue = 0
                        t2b.HbA1c = 0
                        m.Add(t2b)
                    End If


                    ' The 12-hour block follows the same classification and rounding rules and
                    ' emits rows with ID 12.
                    Dim above12 As Integer = 0
                    Dim intarget12 As Integer = 0
                    Dim below12 As Integer = 0
                    Dim count12 As Integer = 0
                    Dim min12 As Double = 0
                    Dim max12 As Double = 0
                    Dim avg12 As Double = 0
                    Dim hba1c12 As Double = 0
                    ' When the last 12 hours are empty, the zero rows below are used.
                    If documents12.Count > 0 Then
                        For Each document As BsonDocument In documents12
                            If document("sgv").AsInt32 > NormMax Then
                                above12 = above12 + 1
                            ElseIf document("sgv").AsInt32 < NormMin Then
                                below12 = below12 + 1
                            Else
                                intarget12 = intarget12 + 1
                            End If
                            count12 = count12 + 1
                        Next
                        min12 = (From x In documents12 Select x("sgv").AsInt32).Min()
                        max12 = (From x In documents12 Select x("sgv").AsInt32).Max()
                        avg12 = Math.Floor((From x In documents12 Select x("sgv").AsInt32).Average())
                        hba1c12 = Math.Round((avg12 + 46.7) / 28.7, 1)
                        Dim t3a As TargetModel = New TargetModel
                        ' Percentage of 12-hour readings above NormMax, rounded to whole percent.
                        Dim aa As Double = Math.Round(above12 / count12, 2) * 100
                        t3a.ID = 12
                        t3a.Target = String.Format("{0}% above", aa)
                        t3a.Value = aa
                        t3a.MinValue = min12
                        t3a.MaxValue = max12
                        t3a.AvgValue = avg12
                        t3a.HbA1c = hba1c12
                        m.Add(t3a)

                        Dim t3i As TargetModel = New TargetModel
                        Dim ii As Double = Math.Round(intarget12 / count12, 2) * 100
                        t3i.ID = 12
                        t3i.Target = String.Format("{0}% in target", ii)
                        t3i.Value = Math.Round(intarget12 / count12, 2) * 100
                        t3i.MinValue = min12
                        t3i.MaxValue = max12
                        t3i.AvgValue = avg12
                        t3i.HbA1c = hba1c12
                        m.Add(t3i)

                        Dim t3b As TargetModel = New TargetModel
                        Dim bb As Double = Math.Round(below12 / count12, 2) * 100
                        t3b.ID = 12
                        t3b.Target = String.Format("{0}% below", bb)
                        t3b.Value = Math.Round(below12 / count12, 2) * 100
                        t3b.MinValue = min12
                        t3b.MaxValue = max12
                        t3b.AvgValue = avg12
                        t3b.HbA1c = hba1c12
                        m.Add(t3b)
                    Else
                        Dim t1a As TargetModel = New TargetModel
                        Dim a1 As Double = 0
                        t1a.ID = 12
                        t1a.Target = String.Format("{0}% above", a1)
                        t1a.Value = 0
                        t1a.MinValue = 0
                        t1a.MaxValue = 0
                        t1a.AvgValue = 0
                        t1a.HbA1c = 0
                        m.Add(t1a)

                        Dim t2i As TargetModel = New TargetModel
                        Dim i1 As Double = 0
                        t2i.ID = 12
                        t2i.Target = String.Format("{0}% in target", i1)
                        t2i.Value = 0
                        t2i.MinValue = 0
                        t2i.MaxValue = 0
                        t2i.AvgValue = 0
                        t2i.HbA1c = 0
                        m.Add(t2i)

                        Dim t2b As TargetModel = New TargetModel
                        Dim b1 As Double = 0
                        t2b.ID = 12
                        t2b.Target = String.Format("{0}% below", b1)
                        t2b.Value = 0
                        t2b.MinValue = 0
                        t2b.MaxValue = 0
                        t2b.AvgValue = 0
                        t2b.HbA1c = 0
                        m.Add(t2b)
                    End If

                    ' The 6-hour block follows the same rules and emits rows with ID 6.
                    Dim above6 As Integer = 0
                    Dim intarget6 As Integer = 0
                    Dim below6 As Integer = 0
                    Dim count6 As Integer = 0
                    Dim min6 As Double = 0
                    Dim max6 As Double = 0
                    Dim avg6 As Double = 0
                    Dim hba1c6 As Double = 0
                    ' When the last 6 hours are empty, the zero rows below are used.
                    If documents6.Count > 0 Then
                        For Each document As BsonDocument In documents6
                            If document("sgv").AsInt32 > NormMax Then
                                above6 = above6 + 1
                            ElseIf document("sgv").AsInt32 < NormMin Then
                                below6 = below6 + 1
                            Else
                                intarget6 = intarget6 + 1
                            End If
                            count6 = count6 + 1
                        Next
                        min6 = (From x In documents6 Select x("sgv").AsInt32).Min()
                        max6 = (From x In documents6 Select x("sgv").AsInt32).Max()
                        avg6 = Math.Floor((From x In documents6 Select x("sgv").AsInt32).Average())
                        hba1c6 = Math.Round((avg6 + 46.7) / 28.7, 1)
                        Dim t4a As TargetModel = New TargetModel
                        Dim aa As Double = Math.Round(above6 / count6, 2) * 100
                        t4a.ID = 6
                        t4a.Target = String.Format("{0}% above", aa)
                        t4a.Value = aa
                        t4a.MinValue = min6
                        t4a.MaxValue = max6
                        t4a.AvgValue = avg6
                        t4a.HbA1c = hba1c6
                        m.Add(t4a)

                        Dim t4i As TargetModel = New TargetModel
                        Dim ii As Double = Math.Round(intarget6 / count6, 2) * 100
                        t4i.ID = 6
                        t4i.Target = String.Format("{0}% in target", ii)
                        t4i.Value = Math.Round(intarget6 / count6, 2) * 100
                        t4i.MinValue = min6
                        t4i.MaxValue = max6
                        t4i.AvgValue = avg6
                        t4i.HbA1c = hba1c6
                        m.Add(t4i)

                        Dim t4b As TargetModel = New TargetModel
                        Dim bb As Double = Math.Round(below6 / count6, 2) * 100
                        t4b.ID = 6
                        t4b.Target = String.Format("{0}% below", bb)
                        t4b.Value = Math.Round(below6 / count6, 2) * 100
                        t4b.MinValue = min6
                        t4b.MaxValue = max6
                        t4b.AvgValue = avg6
                        t4b.HbA1c = hba1c6
                        m.Add(t4b)
                    Else
                        Dim t1a As TargetModel = New TargetModel
                        Dim a1 As Double = 0
                        t1a.ID = 6
                        t1a.Target = String.Format("{0}% above", a1)
                        t1a.Value = 0
                        t1a.MinValue = 0
                        t1a.MaxValue = 0
                        t1a.AvgValue = 0
                        t1a.HbA1c = 0
                        m.Add(t1a)

                        Dim t2i As TargetModel = New TargetModel
                        Dim i1 As Double = 0
                        t2i.ID = 6
                        t2i.Target = String.Format("{0}% in target", i1)
                        t2i.Value = 0
                        t2i.MinValue = 0
                        t2i.MaxValue = 0
                        t2i.AvgValue = 0
                        t2i.HbA1c = 0
                        m.Add(t2i)

                        Dim t2b As TargetModel = New TargetModel
                        Dim b1 As Double = 0
                        t2b.ID = 6
                        t2b.Target = String.Format("{0}% below", b1)
                        t2b.Value = 0
                        t2b.MinValue = 0
                        t2b.MaxValue = 0
                        t2b.AvgValue = 0
                        t2b.HbA1c = 0
                        m.Add(t2b)
                    End If

                    ' The 3-hour block follows the same rules and emits the last three rows, with
                    ' ID 3.
                    Dim above3 As Integer = 0
                    Dim intarget3 As Integer = 0
                    Dim below3 As Integer = 0
                    Dim count3 As Integer = 0
                    Dim min3 As Double = 0
                    Dim max3 As Double = 0
                    Dim avg3 As Double = 0
                    Dim hba1c3 As Double = 0
                    ' When the last 3 hours are empty, the zero rows below are used.
                    If documents3.Count > 0 Then
                        For Each document As BsonDocument In documents3
                            If document("sgv").AsInt32 > NormMax Then
                                above3 = above3 + 1
                            ElseIf document("sgv").AsInt32 < NormMin Then
                                below3 = below3 + 1
                            Else
                                intarget3 = intarget3 + 1
                            End If
                            count3 = count3 + 1
                        Next
                        min3 = (From x In documents3 Select x("sgv").AsInt32).Min()
                        max3 = (From x In documents3 Select x("sgv").AsInt32).Max()
                        avg3 = Math.Floor((From x In documents3 Select x("sgv").AsInt32).Average())
                        ' Because avg3 was floored first, HbA1c is computed from the integer
                        ' average, not the exact mean.
                        hba1c3 = Math.Round((avg3 + 46.7) / 28.7, 1)
                        Dim t5a As TargetModel = New TargetModel
                        Dim aa As Double = Math.Round(above3 / count3, 2) * 100
                        t5a.ID = 3
                        t5a.Target = String.Format("{0}% above", aa)
                        t5a.Value = aa
                        t5a.MinValue = min3
                        t5a.MaxValue = max3
                        t5a.AvgValue = avg3
                        t5a.HbA1c = hba1c3
                        m.Add(t5a)

                        Dim t5i As TargetModel = New TargetModel
                        Dim ii As Double = Math.Round(intarget3 / count3, 2) * 100
                        t5i.ID = 3
                        t5i.Target = String.Format("{0}% in target", ii)
                        t5i.Value = Math.Round(intarget3 / count3, 2) * 100
                        t5i.MinValue = min3
                        t5i.MaxValue = max3
                        t5i.AvgValue = avg3
                        t5i.HbA1c = hba1c3
                        m.Add(t5i)

                        Dim t5b As TargetModel = New TargetModel
                        Dim bb As Double = Math.Round(below3 / count3, 2) * 100
                        t5b.ID = 3
                        t5b.Target = String.Format("{0}% below", bb)
                        t5b.Value = Math.Round(below3 / count3, 2) * 100
                        t5b.MinValue = min3
                        t5b.MaxValue = max3
                        t5b.AvgValue = avg3
                        t5b.HbA1c = hba1c3
                        m.Add(t5b)
                    Else
                        Dim t1a As TargetModel = New TargetModel
                        Dim a1 As Double = 0
                        t1a.ID = 3
                        t1a.Target = String.Format("{0}% above", a1)
                        t1a.Value = 0
                        t1a.MinValue = 0
                        t1a.MaxValue = 0
                        t1a.AvgValue = 0
                        t1a.HbA1c = 0
                        m.Add(t1a)

                        Dim t2i As TargetModel = New TargetModel
                        Dim i1 As Double = 0
                        t2i.ID = 3
                        t2i.Target = String.Format("{0}% in target", i1)
                        t2i.Value = 0
                        t2i.MinValue = 0
                        t2i.MaxValue = 0
                        t2i.AvgValue = 0
                        t2i.HbA1c = 0
                        m.Add(t2i)

                        Dim t2b As TargetModel = New TargetModel
                        Dim b1 As Double = 0
                        t2b.ID = 3
                        t2b.Target = String.Format("{0}% below", b1)
                        t2b.Value = 0
                        t2b.MinValue = 0
                        t2b.MaxValue = 0
                        t2b.AvgValue = 0
                        t2b.HbA1c = 0
                        m.Add(t2b)
                    End If

                    ' The list always has fifteen items: five windows of three rows, from 48 hours
                    ' down to 3.
                    Return m

                Catch exp As Exception
                    'A timeout occurred after
                    'Host 'x' not found
                    'Command find failed: not authorized on
                    'Parameter name

                    If exp.Message.Contains("A timeout occurred after") Then
                        ' Same substring-based classification as in Read. The first matching
                        ' branch wins.
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Connection to database failed", "}")
                    ElseIf exp.Message.Contains("Host") Then
                        ' The broad "Host" match takes priority over the collection and parameter
                        ' checks below.
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Unknown server name", "}")
                    ElseIf exp.Message.Contains("Command find failed: not authorized on") Then
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Unknown collection name", "}")
                    ElseIf exp.Message.Contains("Parameter name") Then
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Missing connection parameter", "}")
                    Else
                        ' Apostrophes are stripped so the message fits inside the single-quoted
                        ' JSON string.
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", exp.Message.Replace("'", ""), "}")
                    End If

                    ' Re-parsed into a JToken for wrapping in JsonContent.
                    obj = JObject.Parse(json)

                    response = New HttpResponseMessage
                    ' Any database or document error gives 400 Bad Request.
                    response.StatusCode = HttpStatusCode.BadRequest
                    response.ReasonPhrase = "Bad Request"
                    response.Content = New JsonContent(obj)
                    Return response
                End Try

            Else

                'error
                json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "Invalid Secret Key", "}")
                ' A rejected token gives 409 Conflict, the same status Read uses.
                obj = JObject.Parse(json)

                response = New HttpResponseMessage
                ' This branch also covers the case where no secret is configured.
                response.StatusCode = HttpStatusCode.Conflict
                response.ReasonPhrase = "Invalid Secret Key."
                response.Content = New JsonContent(obj)
                Return response


            End If
        End Function

        ''' <summary>
        ''' Computes the same three-row summary as Target48 for a single window of timespan hours.
        ''' Unlike Target48, an empty window returns a 409 error rather than zero rows. The sort
        ''' argument has no effect on the result.
        ''' </summary>
        <HttpGet>
        Public Function Target(timespan As Integer, sort As String, token As String) As Object

            Dim connstr As String = Nothing
            Dim json As String = Nothing
            Dim obj As JToken = Nothing
            Dim response As HttpResponseMessage

            Dim MongoDbName As String = Nothing
            Dim MongoCollection As String = Nothing
            Dim hash As String = Nothing


            ' An unset secret leaves hash as Nothing, which the check below treats as a rejection.
            If Not IsNothing(SecretKey) Then
                hash = Sha256(SecretKey)
            Else
                hash = Nothing
            End If


            ' The token must equal the lowercase hex digest exactly, compared ordinally.
            If hash IsNot Nothing AndAlso String.Equals(hash, token, StringComparison.Ordinal) Then

                Try

                    ' A missing entry throws NullReferenceException and switches to the app
                    ' settings fallbacks.
                    connstr = ConfigurationManager.ConnectionStrings("Mongo.Connection.String").ConnectionString()
                    MongoDbName = ConfigurationManager.ConnectionStrings("Mongo.Database").ConnectionString()
                    MongoCollection = ConfigurationManager.ConnectionStrings("Mongo.Collection").ConnectionString()

                Catch exp As NullReferenceException

                    ' All three fallbacks replace the values together.
                    connstr = MongoUriLocal
                    MongoDbName = MongoDbLocal
                    MongoCollection = MongoCollectionLocal

                Catch exp As Exception

                    'error
                    json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Missing connection parameter", "}")
                    ' Other configuration errors are reported as 401 Unauthorized.
                    obj = JObject.Parse(json)

                    response = New HttpResponseMessage
                    response.StatusCode = HttpStatusCode.Unauthorized
                    response.ReasonPhrase = "Unauthorized"
                    response.Content = New JsonContent(obj)
                    Return response
                End Try


                ' Database access and statistics share one Try, so a malformed document ends in
                ' 400 below.
                Try

                    'connect to mongoDB
                    Dim client As New MongoDB.Driver.MongoClient(connstr)
                    'define db
                    Dim db As IMongoDatabase = client.GetDatabase(MongoDbName)
                    'define collection
                    Dim collection = db.GetCollection(Of BsonDocument)(MongoCollection)

                    ' Window start in local time. Timespan 6 at 14:00 local gives 08:00 local.
                    Dim quotedate = Now().AddHours(-timespan)
                    ' Converted to UTC milliseconds since the Unix epoch to match the stored date
                    ' field.
                    Dim dat As Long = (quotedate.ToUniversalTime() - New DateTime(1970, 1, 1)).TotalMilliseconds()
                    'chack sgv because data , direction are required
                    'data military date timezone +0
                    Dim filter = Builders(Of BsonDocument).Filter.Gte(Function(x) x("date"), dat) And Builders(Of BsonDocument).Filter.Gte(Function(x) x("sgv"), 0)
                    ' Reads every matching document without sorting, since only counts and
                    ' aggregates are used.
                    Dim documents = collection.Find(filter).ToList()

                    Dim m As IList(Of TargetModel) = New List(Of TargetModel)

                    ' An empty window goes to the 409 branch, so the divisions below never see a
                    ' zero count.
                    If documents.Count() > 0 Then
                        Dim above As Integer = 0
                        Dim intarget As Integer = 0
                        Dim below As Integer = 0
                        Dim count As Integer = 0

                        For Each document As BsonDocument In documents
                            ' Readings equal to NormMax or NormMin count as in target; only values
                            ' strictly outside the range go above or below.
                            If document("sgv").AsInt32 > NormMax Then
                                above = above + 1
                            ElseIf document("sgv").AsInt32 < NormMin Then
                                below = below + 1
                            Else
                                intarget = intarget + 1
                            End If
                            count = count + 1
                        Next
                        ' Min and max are taken over sgv as Int32 and widened to Double.
                        Dim min As Double = (From x In documents Select x("sgv").AsInt32).Min()
                        Dim max As Double = (From x In documents Select x("sgv").AsInt32).Max()
                        ' The average is floored. Readings 120, 121 and 125 average about 122.67,
                        ' which becomes 122.
                        Dim avg As Double = Math.Floor((From x In documents Select x("sgv").AsInt32).Average())
                        ' An average of 122 gives (122 + 46.7) / 28.7 ≈ 5.878, which rounds to
                        ' 5.9.
                        Dim hba1c As Double = Math.Round((avg + 46.7) / 28.7, 1)
                        Dim t1a As TargetModel = New TargetModel
                        ' Two-decimal rounding of the ratio makes each percentage a whole number.
                        ' With 7 readings and 2 above, 2/7 ≈ 0.2857 becomes 0.29, shown as 29%.
                        Dim a1 As Double = Math.Round(above / count, 2) * 100
                        ' The ID echoes the requested window, so a call with timespan 24 yields
                        ' rows shaped like Target48's 24-hour rows.
                        t1a.ID = timespan
                        t1a.Target = String.Format("{0}% above", a1)
                        t1a.Value = a1
                        t1a.MinValue = min
                        t1a.MaxValue = max
                        t1a.AvgValue = avg
                        t1a.HbA1c = hba1c
                        m.Add(t1a)

                        Dim t2i As TargetModel = New TargetModel
                        Dim i1 As Double = Math.Round(intarget / count, 2) * 100
                        t2i.ID = timespan
                        t2i.Target = String.Format("{0}% in target", i1)
                        t2i.Value = Math.Round(intarget / count, 2) * 100
                        t2i.MinValue = min
                        t2i.MaxValue = max
                        t2i.AvgValue = avg
                        t2i.HbA1c = hba1c
                        m.Add(t2i)

                        Dim t1b As TargetModel = New TargetModel
                        Dim b1 As Double = Math.Round(below / count, 2) * 100
                        t1b.ID = timespan
                        t1b.Target = String.Format("{0}% below", b1)
                        t1b.Value = Math.Round(below / count, 2) * 100
                        t1b.MinValue = min
                        t1b.MaxValue = max
                        t1b.AvgValue = avg
                        t1b.HbA1c = hba1c
                        m.Add(t1b)

                        ' Three rows, in the order above, in target, below.
                        Return m


                    Else

                        'error
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) " + "No data to be displayed w kolekcji", "}")
                        ' This message differs in wording from Read's empty-window message.
                        obj = JObject.Parse(json)

                        response = New HttpResponseMessage
                        ' An empty window is reported as 409 Conflict, the same status as a bad
                        ' token.
                        response.StatusCode = HttpStatusCode.Conflict
                        response.ReasonPhrase = "No data found."
                        response.Content = New JsonContent(obj)
                        Return response

                    End If

                Catch exp As Exception
                    'A timeout occurred after
                    'Host 'x' not found
                    'Command find failed: not authorized on
                    'Parameter name

                    If exp.Message.Contains("A timeout occurred after") Then
                        ' The substring classification of driver errors matches the other
                        ' endpoints.
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Connection to database failed", "}")
                    ElseIf exp.Message.Contains("Host") Then
                        ' Any message containing "Host" is reported as an unknown server, ahead of
                        ' the later checks.
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Unknown server name", "}")
                    ElseIf exp.Message.Contains("Command find failed: not authorized on") Then
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Unknown collection name", "}")
                    ElseIf exp.Message.Contains("Parameter name") Then
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Azure) Missing connection parameter", "}")
                    Else
                        ' Apostrophes are removed so the raw message does not break the
                        ' single-quoted JSON.
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", exp.Message.Replace("'", ""), "}")
                    End If

                    obj = JObject.Parse(json)

                    response = New HttpResponseMessage
                    ' Every error in the database block maps to 400.
                    response.StatusCode = HttpStatusCode.BadRequest
                    response.ReasonPhrase = "Bad Request"
                    response.Content = New JsonContent(obj)
                    Return response

                End Try

            Else

                'error
                json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "Invalid Secret Key", "}")
                ' A rejected token gives 409 Conflict.
                obj = JObject.Parse(json)

                response = New HttpResponseMessage
                response.StatusCode = HttpStatusCode.Conflict
                response.ReasonPhrase = "Invalid Secret Key."
                response.Content = New JsonContent(obj)
                Return response


            End If

        End Function

        ''' <summary>
        ''' Converts a Unix time in milliseconds to a local time string for the caller. It needs no
        ''' token and no database.
        ''' </summary>
        <HttpGet>
        Public Function Unix(timespan As Long) As String

            ' The epoch is marked as UTC so that ToLocalTime below applies the server's offset.
            Dim date1 As DateTime = New DateTime(1970, 1, 1, 0, 0, 0, 0, System.DateTimeKind.Utc)

            ' The / operator yields a Double, so sub-second parts are kept. For example, 1500
            ' becomes 1.5 seconds after the epoch. The result is then shifted into the server's
            ' local time zone.
            date1 = date1.AddSeconds(timespan / 1000).ToLocalTime()
            ' The DateTime is converted to String implicitly, so the text follows the server's
            ' current culture format.
            Return date1

        End Function


        ''' <summary>
        ''' Produces the lowercase hexadecimal SHA-256 of a string's UTF-8 bytes. The endpoints
        ''' compare this against the caller's token.
        ''' </summary>
        Private Function Sha256(password As String) As String
            Dim hash As SHA256Managed = New SHA256Managed()
            Dim result As Byte()
            Dim sb As StringBuilder = New StringBuilder()
            ' The byte count equals the length of the encoded array, so the whole UTF-8 encoding
            ' is hashed.
            result = hash.ComputeHash(Encoding.UTF8.GetBytes(password), 0, Encoding.UTF8.GetByteCount(password))

            For Each b As Byte In result
                ' Each byte becomes exactly two lowercase hex digits, so the 32-byte digest yields
                ' a 64-character string.
                sb.Append(b.ToString("x2"))
            Next

            ' Callers compare this ordinally, so the lowercase form is what a valid token must
            ' use.
            Return sb.ToString()
        End Function

#End Region

    End Class
    #End Region
End Namespace
