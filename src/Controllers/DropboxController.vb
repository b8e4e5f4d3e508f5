' Checks a caller token against a hash of a configured secret, downloads a semicolon-separated
' reading log from Dropbox, and returns either timestamped readings with trend labels or in-range
' summaries. Read validates the token, resolves the Dropbox access token and file path from
' connection strings or app settings, sends the download request and maps failures to JSON error
' replies. GetDataFromHttpWebResponse parses the CSV, converts local timestamps to UTC, and passes
' the rows to one of four selectors chosen by the sort value. The asc and desc selectors number
' rows and call SetDirection with a per-minute slope. The target selectors count readings against
' NormMin and NormMax and derive an HbA1c figure from the average.
Imports System.Configuration
Imports System.Globalization
Imports System.IO
Imports System.Linq
Imports System.Net
Imports System.Net.Http
Imports System.Security.Cryptography
Imports System.Text
Imports System.Threading
Imports System.Web
Imports System.Web.Http
Imports CsvHelper
Imports Newtonsoft.Json.Linq
Imports openCgm_en.Models


Namespace Controllers
''' <summary>
''' Property initializers run whenever a controller instance is created. Web API creates one per
''' request, so each request reads these settings again from ConfigurationManager.
''' </summary>
Public Class DropboxController
    Inherits ApiController

    ''' <summary>
    ''' Used only when the Dropbox.Access.Token connection string is absent. In that case it must
    ''' also be 64 characters long to pass the check in Read.
    ''' </summary>
    Private Property DropboxAccessTokenLocal As String = ConfigurationManager.AppSettings("Dropbox.Access.Token")
    ''' <summary>
    ''' Fallback path, paired with the fallback token above. It is sent to Dropbox inside the
    ''' Dropbox-API-Arg header.
    ''' </summary>
    Private Property DropboxFilePathLocal As String = ConfigurationManager.AppSettings("Dropbox.File.Path")
    ''' <summary>
    ''' Plain secret from AppSettings. Read hashes it with Sha256 and compares the hex digest with
    ''' the token query parameter.
    ''' </summary>
    Private Property SecretKey As String = ConfigurationManager.AppSettings("Secret.Key")
    ''' <summary>
    ''' Captured from the request thread's culture. GetDataFromHttpWebResponse uses it to decide
    ''' whether the '.' in Sgv text must be swapped before CDbl parses it.
    ''' </summary>
    Private Property DecimalSeparator As String = Thread.CurrentThread.CurrentCulture.NumberFormat.NumberDecimalSeparator
    ''' <summary>
    ''' Windows time zone id passed to FindSystemTimeZoneById. CSV timestamps are read as wall-clock
    ''' times in this zone before conversion to UTC.
    ''' </summary>
    Private Property TimeZone As String = ConfigurationManager.AppSettings("Time.Zone")
    ''' <summary>
    ''' The AppSettings text is converted implicitly to Integer, so a non-numeric value makes
    ''' controller construction throw. Readings below this bound count as below target.
    ''' </summary>
    Private Property NormMin As Integer = ConfigurationManager.AppSettings("Norm.Min")
    ''' <summary>
    ''' Readings above this bound count as above target. A reading equal to NormMin or NormMax
    ''' counts as in target.
    ''' </summary>
    Private Property NormMax As Integer = ConfigurationManager.AppSettings("Norm.Max")

    '/api/dropbox/read?timespan={timespan}&sort={sort}&token={token} 
    <HttpGet>
    Public Function Read(timespan As Integer, sort As String, token As String)
        ' Every error branch returns an HttpResponseMessage whose body is parsed from
        ' single-quoted JSON text, which JObject.Parse accepts. The success branch instead returns
        ' the list built by GetDataFromHttpWebResponse. The Function has no declared type, so it
        ' returns Object.
        Dim s As JToken : s = Nothing
        Dim accessToken, filePath, json As String : json = Nothing : accessToken = Nothing : filePath = Nothing
        ' A Boolean assigned Nothing is False, so the token counts as invalid until a length check
        ' sets it.
        Dim accessTokenValid As Boolean = Nothing
        Dim _secretKey As String : _secretKey = Nothing
        ' The caller must send the SHA-256 hex of the configured secret, not the secret itself.
        ' That is 64 lowercase hex characters, compared case-sensitively. When Secret.Key is
        ' absent, _secretKey stays Nothing and every request gets the Invalid Secret Key reply.
        If Not (IsNothing(SecretKey)) Then
            _secretKey = Sha256(SecretKey) : Else
            _secretKey = Nothing
        End If
        ' AndAlso short-circuits, so a missing secret never reaches the string comparison.
        If _secretKey IsNot Nothing AndAlso _secretKey = token Then
            Try
                ' ConnectionStrings returns Nothing for an unknown name. Reading .ConnectionString
                ' then throws NullReferenceException, which sends control to the AppSettings
                ' fallback in the inner Catch.
                Try
                    'controllare connessione
                    accessToken = ConfigurationManager.ConnectionStrings("Dropbox.Access.Token").ConnectionString
                    filePath = ConfigurationManager.ConnectionStrings("Dropbox.File.Path").ConnectionString
                    ' Only the length is checked. Exactly 64 characters passes, and any other
                    ' length leads to the 409 "Invalid access token" reply without contacting
                    ' Dropbox.
                    accessTokenValid = accessToken.Length = 64
                Catch ex As NullReferenceException
                    'connessione non trovata, fallback su local file
                    accessToken = DropboxAccessTokenLocal
                    ' If the fallback path setting is missing, filePath stays Nothing. Nothing
                    ' here checks it before it is formatted into the request header.
                    filePath = DropboxFilePathLocal
                    ' If the AppSettings token is also missing, accessToken.Length throws inside this
                    ' Catch. The outer Catch then turns it into the 401 "Missing connection
                    ' parameter" response.
                    accessTokenValid = accessToken.Length = 64
                End Try
            Catch ex As Exception
                ' Reached by any exception in the first block other than NullReferenceException,
                ' or by any exception raised inside the fallback Catch.
                json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Dropbox) Missing connection parameter", "}")
                s = JObject.Parse(json)
                ' Missing credentials yield 401, while the later length and secret checks answer
                ' 409.
                Return New HttpResponseMessage() With {
                    .StatusCode = Net.HttpStatusCode.Unauthorized,
                    .ReasonPhrase = "Unauthorized",
                    .Content = New JsonContent(s)
                }
            End Try
            ' Only a token that passed the 64-character check leads to a network call.
            If accessTokenValid = True Then 'andiamo il download
                Try
                    ' A Dropbox.Content.Url setting overrides the default download endpoint. The
                    ' two-argument If uses the literal only when the setting is Nothing.
                    Dim url = If(ConfigurationManager.AppSettings("Dropbox.Content.Url"), "https://content.dropboxapi.com/2/files/download")
                    ' TryCast gives Nothing for a non-HTTP URL scheme, so the next line then
                    ' throws into the Catch and reaches the Unknown error branch.
                    Dim req = TryCast(WebRequest.Create(url), HttpWebRequest)
                    ' The Dropbox download endpoint takes POST with no body. The file to fetch
                    ' travels in the Dropbox-API-Arg header.
                    req.Method = "POST"
                    req.UserAgent = "api-explorer-client"
                    req.Headers.Add("Authorization", String.Format("Bearer {0}", accessToken))
                    ' The doubled braces are String.Format escapes. The header value is the JSON
                    ' {"path":"<filePath>"}.
                    req.Headers.Add("Dropbox-API-Arg", String.Format("{{""path"":""{0}""}}", filePath))
                    ' GetResponse throws WebException for any non-success status, so Dropbox
                    ' errors arrive in the Catch below. Parse errors from
                    ' GetDataFromHttpWebResponse land there too, such as a bad date format or an
                    ' unknown time zone id, and they fall through to the generic 400 branch.
                    ' Closing the response frees its connection for the next download.
                    Using response = req.GetResponse()
                        ' The Return inside Using still disposes the response, but only after
                        ' GetDataFromHttpWebResponse has read the stream fully into lists. Any
                        ' lazy reading left after this point would fail.
                        Return GetDataFromHttpWebResponse(response, timespan, sort)
                    End Using
                Catch ex As Exception
                    ' Each branch matches the HTTP status of Dropbox's error reply, whatever the
                    ' language of the framework's message. Any other error reaches the generic
                    ' "Unknown error" branch.
                    Dim status = If(TryCast(TryCast(ex, WebException)?.Response, HttpWebResponse)?.StatusCode, 0)
                    ' A 401 from Dropbox means the token was rejected, and it is passed on to the
                    ' caller as 401.
                    If status = HttpStatusCode.Unauthorized Then
                        json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Dropbox) Access Token invalidated", "}")
                        s = JObject.Parse(json)
                        Return New HttpResponseMessage() With {
                                .StatusCode = Net.HttpStatusCode.Unauthorized,
                                .ReasonPhrase = "Access token invalidated by Dropbox server.",
                                .Content = New JsonContent(s)
                            }
                    Else
                        ' Dropbox answers 409 for path errors, such as a file that does not exist.
                        ' It is passed on as 409.
                        If status = HttpStatusCode.Conflict Then
                            json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Dropbox) Requested file not found", "}")
                            s = JObject.Parse(json)
                            Return New HttpResponseMessage() With {
                                .StatusCode = Net.HttpStatusCode.Conflict,
                                .ReasonPhrase = "Requested file not found.",
                                .Content = New JsonContent(s)
                            }
                        Else
                            ' A 400 from Dropbox usually means a malformed request, such as a bad
                            ' Dropbox-API-Arg header value.
                            If status = HttpStatusCode.BadRequest Then
                                json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Dropbox) Bad request", "}")
                                s = JObject.Parse(json)
                                Return New HttpResponseMessage() With {
                                .StatusCode = Net.HttpStatusCode.BadRequest,
                                .ReasonPhrase = "Bad request",
                                .Content = New JsonContent(s)
                            }
                            Else
                                ' Single quotes are stripped from ex.Message so they cannot close
                                ' the quoted JSON value early and make JObject.Parse throw. The
                                ' prefix and message are joined with no separator.
                                json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Dropbox) Unknown error" + ex.Message.Replace("'", ""), "}")
                                s = JObject.Parse(json)
                                Return New HttpResponseMessage() With {
                                .StatusCode = Net.HttpStatusCode.BadRequest,
                                .ReasonPhrase = "Bad request",
                                .Content = New JsonContent(s)
                            }
                            End If

                        End If
                    End If
                End Try
            Else
                ' Token present but not 64 characters long. Answered with 409 rather than 401.
                json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "(Dropbox) Invalid access token", "}")
                s = JObject.Parse(json)
                Return New HttpResponseMessage() With {
                    .StatusCode = Net.HttpStatusCode.Conflict,
                    .ReasonPhrase = "Invalid access token.",
                    .Content = New JsonContent(s)
                }
            End If
        Else
            ' Covers both a missing Secret.Key and a token that differs from its hex digest.
            json = String.Format("{0}'success' : '{1}', 'message' : '{2}'{3}", "{", "false", "Invalid Secret Key", "}")
            s = JObject.Parse(json)
            Return New HttpResponseMessage() With {
                .StatusCode = Net.HttpStatusCode.Conflict,
                .ReasonPhrase = "Invalid Secret Key.",
                .Content = New JsonContent(s)
            }
        End If

    End Function

    ''' <summary>
    ''' Parses the downloaded CSV into a list, converts each usable row to UTC with an integer Sgv,
    ''' then dispatches on sortDirection. Any parse or time zone exception propagates to Read's
    ''' Catch, so one bad row fails the whole request.
    ''' </summary>
    Private Function GetDataFromHttpWebResponse(response As HttpWebResponse, timespan As Integer, sortDirection As String)
        ' Tagdate text must match exactly: day/month/four-digit year, then a 24-hour time with
        ' dots between hour, minute and second. Any other shape makes ParseExact throw.
        Dim dateformat As String = "dd/MM/yyyy HH.mm.ss"
        Dim provider As CultureInfo = CultureInfo.InvariantCulture
        Dim dataStream As Stream = response.GetResponseStream()
        ' Decoding is decided here, not by CsvHelper. The stream is read as UTF-16 little-endian
        ' (Encoding.Unicode) unless it starts with a byte order mark, which StreamReader detects
        ' by default.
        Dim reader As New StreamReader(dataStream, Encoding.Unicode)
        Dim csv = New CsvReader(reader)
        csv.Configuration.Delimiter = ";"
        csv.Configuration.Encoding = Encoding.UTF8
        ' With no header record, the first line of the file is read as data.
        csv.Configuration.HasHeaderRecord = False
        Dim glicemiaSource As New List(Of GlicemiaMisurazioniModel)
        Dim glicemiaFromCsv As New List(Of GlimpTagForNightScoutModel)

        ' Take stops parsing after that many rows from the top of the file, so recent readings are
        ' kept only if the file lists them first. A sort value outside these four leaves
        ' glicemiaSource empty.
        Select Case sortDirection
            Case "asc", "desc", "target48"
                glicemiaSource = csv.GetRecords(Of GlicemiaMisurazioniModel)().Take(3000).ToList() '3000 circa = 48 ore
            Case "target"
                glicemiaSource = csv.GetRecords(Of GlicemiaMisurazioniModel)().Take(130000).ToList() '130000 circa = 3 mesi
        End Select

        ' Rows with an empty Rawbg are skipped before any date parsing, so their Tagdate and Sgv
        ' are never validated.
        Dim query As IEnumerable(Of GlicemiaMisurazioniModel) = From t As GlicemiaMisurazioniModel In glicemiaSource
                                                                Where (t.Rawbg <> "")
                                                                Select t
        For Each g As GlicemiaMisurazioniModel In query
            Dim glimp As New GlimpTagForNightScoutModel
            Dim tagDateSource As DateTime = DateTime.ParseExact(g.Tagdate, dateformat, provider)
            ' ParseExact returns a DateTime of Kind Unspecified, so ConvertTimeToUtc treats it as
            ' time in the configured zone. The zone is looked up again for each row. A time that
            ' falls in a daylight-saving gap makes the conversion throw.
            Dim tagDateSourceUTC As DateTime = TimeZoneInfo.ConvertTimeToUtc(tagDateSource, TimeZoneInfo.FindSystemTimeZoneById(TimeZone))
            glimp.Tagdate = tagDateSourceUTC
            ' Every ".0" occurrence is removed, not only a trailing one. For example, "120.0"
            ' becomes "120".
            glimp.Rawbg = g.Rawbg.Replace(".0", "")
            ' CDbl parses with the current culture, so where the separator is ',' the '.' is
            ' swapped first: "145.0" becomes "145,0", then 145. CInt then rounds halves to even,
            ' so 144.5 gives 144 and 145.5 gives 146.
            If DecimalSeparator = "." Then
                glimp.Sgv = CInt(CDbl(g.Sgv))
            Else
                glimp.Sgv = CInt(CDbl(g.Sgv.Replace(".", DecimalSeparator)))
            End If
            glicemiaFromCsv.Add(glimp)
        Next

        ' The lower time bound is timespan hours before now in UTC. For example, timespan 48 keeps
        ' readings from the last two days, matching the UTC Tagdate values built above.
        Select Case sortDirection
            Case "asc"
                Return SelectUpToDateRowsAsc(glicemiaFromCsv, DateTime.UtcNow.AddHours(-timespan))
            Case "desc"
                Return SelectUpToDateRowsDesc(glicemiaFromCsv, DateTime.UtcNow.AddHours(-timespan))
            Case "target48"
                Return SelectTarget48h(glicemiaFromCsv, DateTime.UtcNow.AddHours(-timespan))
            Case "target"
                Return SelectTargetDays(glicemiaFromCsv, DateTime.UtcNow.AddHours(-timespan))
        End Select
        ' Unrecognized sort values end here, and Read returns Nothing as the action result.
        Return Nothing

    End Function

    ''' <summary>
    ''' Keeps readings from dateTo onward with Sgv above zero, oldest first. It numbers them from 1
    ''' and sets each Direction from the slope against an earlier reading. The objects in the list
    ''' are changed in place.
    ''' </summary>
    Private Function SelectUpToDateRowsAsc(list As List(Of GlimpTagForNightScoutModel), dateTo As DateTime) As List(Of GlimpTagForNightScoutModel)
        ' dateTo is formatted into #...# text and converted back with CDate, so the comparison
        ' depends on the current culture parsing that text. And evaluates both sides, unlike
        ' AndAlso.
        Dim query As List(Of GlimpTagForNightScoutModel) = (From t As GlimpTagForNightScoutModel In list Where (t.Tagdate >= CDate(String.Format("#{0}#", dateTo)) And t.Sgv > 0) Order By t.Tagdate Ascending Select t).ToList
        Dim idx As Integer = 1
        Dim timespanresults As Double = 0.0
        Dim timespanStatus As Boolean = False
        ' For each reading, the newest reading at least 5 minutes older is its baseline. For
        ' example, 150 now and 140 five minutes earlier gives (150-140)/5 = 2 per minute, which is
        ' FortyFiveUp. The inner query sorts the full list for each item, so cost grows with the
        ' square of the row count.
        For Each item As GlimpTagForNightScoutModel In query
            'firstOrDefault segnala expression valida sempre per via di SGV negativi silenziosi
            Try
                'attualmente la finestra dei controlli e' interna a 5 minuti esclusi episodi di sgv negativi
                Dim previous As GlimpTagForNightScoutModel = (From t As GlimpTagForNightScoutModel In query
                               Where (t.Tagdate <= CDate(String.Format("#{0}#", item.Tagdate.AddMinutes(-5))))
                               Order By t.Tagdate Descending
                               Select t).First
                ' The gap is in minutes. Baselines more than 15 minutes back yield NOT COMPUTABLE.
                ' Since the baseline is at least 5 minutes older, the usable gap is 5 to 15
                ' minutes.
                Dim valueTemp As Double = (item.Tagdate - previous.Tagdate).TotalMinutes
                If valueTemp <= 15 Then 'se esistono valori entro la finestra
                    timespanresults = (item.Sgv - previous.Sgv) / (item.Tagdate - previous.Tagdate).TotalMinutes
                    timespanStatus = True
                Else 'Invalida perche' il primo valore e' piu' vecchio di 15 minuti
                    timespanStatus = False
                End If
            Catch ex As Exception
                ' First throws when no reading is at least 5 minutes older, as for the oldest row.
                ' Such rows get NOT COMPUTABLE.
                timespanStatus = False
            End Try
            item.ID = idx
            ' When timespanStatus is False, timespanresults may still hold the previous item's
            ' slope. SetDirection ignores the value in that case.
            item.Direction = SetDirection(timespanresults, timespanStatus)
            idx += 1
        Next item
        Return query
    End Function

    ''' <summary>
    ''' Same filtering and slope logic as SelectUpToDateRowsAsc, but newest first. IDs are assigned
    ''' so that each reading gets the same ID as in ascending order.
    ''' </summary>
    Private Function SelectUpToDateRowsDesc(list As List(Of GlimpTagForNightScoutModel), dateTo As DateTime) As List(Of GlimpTagForNightScoutModel)
        Dim query As List(Of GlimpTagForNightScoutModel) = (From t As GlimpTagForNightScoutModel In list Where (t.Tagdate >= CDate(String.Format("#{0}#", dateTo)) And t.Sgv > 0) Order By t.Tagdate Descending Select t).ToList
        Dim idx As Integer = 1
        ' With 3 rows, _id is 4, so the newest gets 4-1 = 3 and the oldest gets 4-3 = 1.
        Dim _id As Integer = query.Count + 1
        Dim timespanresults As Double = 0.0
        Dim timespanStatus As Boolean = False
        For Each item As GlimpTagForNightScoutModel In query
            'firstOrDefault segnala expression valida sempre per via di SGV negativi silenziosi
            Try
                'attualmente la finestra dei controlli e' interna a 5 minuti esclusi episodi di sgv negativi
                Dim previous As GlimpTagForNightScoutModel = (From t As GlimpTagForNightScoutModel In query
                               Where (t.Tagdate <= CDate(String.Format("#{0}#", item.Tagdate.AddMinutes(-5))))
                               Order By t.Tagdate Descending
                               Select t).First
                ' The baseline query sorts on its own, independent of the outer descending order,
                ' so the slope and label for a reading match the ascending result.
                Dim valueTemp As Double = (item.Tagdate - previous.Tagdate).TotalMinutes
                If valueTemp <= 15 Then 'se esistono valori entro la finestra
                    timespanresults = (item.Sgv - previous.Sgv) / (item.Tagdate - previous.Tagdate).TotalMinutes
                    timespanStatus = True
                Else 'Invalida perche' il primo valore e' piu' vecchio di 15 minuti
                    timespanStatus = False
                End If
            Catch ex As Exception
                timespanStatus = False
            End Try
            item.ID = _id - idx
            item.Direction = SetDirection(timespanresults, timespanStatus)
            idx += 1
        Next item
        Return query
    End Function

    ''' <summary>
    ''' Builds up to five groups of three TargetModel rows (above, in target, below), each group
    ''' over a window ending now. Window starts are dateTo plus 0, 24, 36, 42 and 45 hours. With
    ''' timespan 48 these are the last 48, 24, 12, 6 and 3 hours, matching the ID values. A window
    ''' with no reading above zero adds no rows.
    ''' </summary>
    Private Function SelectTarget48h(list As List(Of GlimpTagForNightScoutModel), dateTo As DateTime) As List(Of TargetModel)
        Dim targetRows As New List(Of TargetModel)

        ' These accumulators are shared by all five windows and reset to zero between them.
        Dim countAbove As Integer = 0
        Dim countOk As Integer = 0
        Dim countBelow As Integer = 0
        Dim countAll As Integer = 0
        Dim minValue As Double = 0
        Dim maxValue As Double = 0
        Dim avgValue As Double = 0
        Dim hba1c As Double = 0

        'ultime 48h
        Dim query48 As List(Of GlimpTagForNightScoutModel) = (From t In list Where (t.Tagdate >= CDate(String.Format("#{0}#", dateTo)) And t.Sgv > 0) Order By t.Tagdate Descending Select t).ToList
        ' The guard is required because Min, Max and Average throw on an empty sequence, and
        ' countAll would be zero in the divisions.
        If query48.Count > 0 Then
            For Each glimpse In query48
                ' Classification is exclusive. Above NormMax is checked first, then below NormMin,
                ' and the rest, bounds included, count as in target.
                If glimpse.Sgv > NormMax Then
                    countAbove += 1
                Else
                    If glimpse.Sgv < NormMin Then
                        countBelow += 1
                    Else
                        countOk += 1
                    End If
                End If
                countAll += 1
            Next
            minValue = query48.Min(Function(x) x.Sgv)
            maxValue = query48.Max(Function(x) x.Sgv)
            ' The average is floored before the HbA1c estimate, so 154.9 becomes 154.
            avgValue = Math.Floor(query48.Average(Function(x) x.Sgv))
            ' Linear estimate from the floored average. For example, an average of 154 gives
            ' (154+46.7)/28.7 ≈ 6.99, which rounds to 7.0.
            hba1c = Math.Round((avgValue + 46.7) / 28.7, 1) 'https://www.nature.com/articles/labinvest20158
            Dim targ1 As New TargetModel
            ' The fraction is rounded to two places before scaling. For example, 15 of 60 gives
            ' 0.25, then 25, shown as "25% above". The three shares need not add to exactly 100.
            Dim tempvalue1 = Math.Round(countAbove / countAll, 2) * 100
            ' ID carries the window length in hours, and the three rows of a group share it.
            targ1.ID = 48
            targ1.Target = String.Format("{0}% above", tempvalue1)
            targ1.Value = tempvalue1
            targ1.MinValue = minValue
            targ1.MaxValue = maxValue
            targ1.AvgValue = avgValue
            targ1.HbA1c = hba1c
            targetRows.Add(targ1)
            Dim targ2 As New TargetModel
            Dim tempvalue2 = Math.Round(countOk / countAll, 2) * 100
            targ2.ID = 48
            targ2.Target = String.Format("{0}% in target", tempvalue2)
            targ2.Value = Math.Round(countOk / countAll, 2) * 100
            targ2.MinValue = minValue
            targ2.MaxValue = maxValue
            targ2.AvgValue = avgValue
            targ2.HbA1c = hba1c
            targetRows.Add(targ2)
            Dim targ3 As New TargetModel
            Dim tempvalue3 = Math.Round(countBelow / countAll, 2) * 100
            targ3.ID = 48
            targ3.Target = String.Format("{0}% below", tempvalue3)
            targ3.Value = Math.Round(countBelow / countAll, 2) * 100
            targ3.MinValue = minValue
            targ3.MaxValue = maxValue
            targ3.AvgValue = avgValue
            targ3.HbA1c = hba1c
            targetRows.Add(targ3)
        End If

        ' Reset so counts and statistics from the 48-hour window do not leak into the next one.
        countAbove = 0
        countOk = 0
        countBelow = 0
        countAll = 0
        minValue = 0
        maxValue = 0
        avgValue = 0
        hba1c = 0

        'ultime 24h
        Dim query24 As List(Of GlimpTagForNightScoutModel) = (From t In list Where (t.Tagdate >= CDate(String.Format("#{0}#", dateTo.AddHours(24))) And t.Sgv > 0) Order By t.Tagdate Descending Select t).ToList
        ' The window starts 24 hours after dateTo. With timespan 48 it covers the last 24 hours.
        If query24.Count > 0 Then
            For Each glimpse In query24
                If glimpse.Sgv > NormMax Then
                    countAbove += 1
                Else
                    If glimpse.Sgv < NormMin Then
                        countBelow += 1
                    Else
                        countOk += 1
                    End If
                End If
                countAll += 1
            Next
            minValue = query24.Min(Function(x) x.Sgv)
            maxValue = query24.Max(Function(x) x.Sgv)
            avgValue = Math.Floor(query24.Average(Function(x) x.Sgv))
            hba1c = Math.Round((avgValue + 46.7) / 28.7, 1)
            Dim targ1 As New TargetModel
            Dim tempvalue1 = Math.Round(countAbove / countAll, 2) * 100
            targ1.ID = 24
            targ1.Target = String.Format("{0}% above", tempvalue1)
            targ1.Value = tempvalue1
            targ1.MinValue = minValue
            targ1.MaxValue = maxValue
            targ1.AvgValue = avgValue
            targ1.HbA1c = hba1c
            targetRows.Add(targ1)
            Dim targ2 As New TargetModel
            Dim tempvalue2 = Math.Round(countOk / countAll, 2) * 100
            targ2.ID = 24
            targ2.Target = String.Format("{0}% in target", tempvalue2)
            targ2.Value = Math.Round(countOk / countAll, 2) * 100
            targ2.MinValue = minValue
            targ2.MaxValue = maxValue
            targ2.AvgValue = avgValue
            targ2.HbA1c = hba1c
            targetRows.Add(targ2)
            Dim targ3 As New TargetModel
            Dim tempvalue3 = Math.Round(countBelow / countAll, 2) * 100
            targ3.ID = 24
            targ3.Target = String.Format("{0}% below", tempvalue3)
            targ3.Value = Math.Round(countBelow / countAll, 2) * 100
            targ3.MinValue = minValue
            targ3.MaxValue = maxValue
            targ3.AvgValue = avgValue
            targ3.HbA1c = hba1c
            targetRows.Add(targ3)
        End If

        ' Reset before the third window.
        countAbove = 0
        countOk = 0
        countBelow = 0
        countAll = 0
        minValue = 0
        maxValue = 0
        avgValue = 0
        hba1c = 0

        'ultime 12h
        Dim query12 As List(Of GlimpTagForNightScoutModel) = (From t In list Where (t.Tagdate >= CDate(String.Format("#{0}#", dateTo.AddHours(36))) And t.Sgv > 0) Order By t.Tagdate Descending Select t).ToList
        ' The window starts 36 hours after dateTo. With timespan 48 it covers the last 12 hours.
        If query12.Count > 0 Then
            For Each glimpse In query12
                If glimpse.Sgv > NormMax Then
                    countAbove += 1
                Else
                    If glimpse.Sgv < NormMin Then
                        countBelow += 1
                    Else
                        countOk += 1
                    End If
                End If
                countAll += 1
            Next
            minValue = query12.Min(Function(x) x.Sgv)
            maxValue = query12.Max(Function(x) x.Sgv)
            avgValue = Math.Floor(query12.Average(Function(x) x.Sgv))
            hba1c = Math.Round((avgValue + 46.7) / 28.7, 1)
            Dim targ1 As New TargetModel
            Dim tempvalue1 = Math.Round(countAbove / countAll, 2) * 100
            targ1.ID = 12
            targ1.Target = String.Format("{0}% above", tempvalue1)
            targ1.Value = tempvalue1
            targ1.MinValue = minValue
            targ1.MaxValue = maxValue
            targ1.AvgValue = avgValue
            targ1.HbA1c = hba1c
            targetRows.Add(targ1)
            Dim targ2 As New TargetModel
            Dim tempvalue2 = Math.Round(countOk / countAll, 2) * 100
            targ2.ID = 12
            targ2.Target = String.Format("{0}% in target", tempvalue2)
            targ2.Value = Math.Round(countOk / countAll, 2) * 100
            targ2.MinValue = minValue
            targ2.MaxValue = maxValue
            targ2.AvgValue = avgValue
            targ2.HbA1c = hba1c
            targetRows.Add(targ2)
            Dim targ3 As New TargetModel
            Dim tempvalue3 = Math.Round(countBelow / countAll, 2) * 100
            targ3.ID = 12
            targ3.Target = String.Format("{0}% below", tempvalue3)
            targ3.Value = Math.Round(countBelow / countAll, 2) * 100
            targ3.MinValue = minValue
            targ3.MaxValue = maxValue
            targ3.AvgValue = avgValue
            targ3.HbA1c = hba1c
            targetRows.Add(targ3)
        End If

        ' Reset before the fourth window.
        countAbove = 0
        countOk = 0
        countBelow = 0
        countAll = 0
        minValue = 0
        maxValue = 0
        avgValue = 0
        hba1c = 0

        'ultime 6h
        Dim query6 As List(Of GlimpTagForNightScoutModel) = (From t In list Where (t.Tagdate >= CDate(String.Format("#{0}#", dateTo.AddHours(42))) And t.Sgv > 0) Order By t.Tagdate Descending Select t).ToList
        ' The window starts 42 hours after dateTo. With timespan 48 it covers the last 6 hours.
        If query6.Count > 0 Then
            For Each glimpse In query6
                If glimpse.Sgv > NormMax Then
                    countAbove += 1
                Else
                    If glimpse.Sgv < NormMin Then
                        countBelow += 1
                    Else
                        countOk += 1
                    End If
                End If
                countAll += 1
            Next
            minValue = query6.Min(Function(x) x.Sgv)
            maxValue = query6.Max(Function(x) x.Sgv)
            avgValue = Math.Floor(query6.Average(Function(x) x.Sgv))
            hba1c = Math.Round((avgValue + 46.7) / 28.7, 1)
            Dim targ1 As New TargetModel
            Dim tempvalue1 = Math.Round(countAbove / countAll, 2) * 100
            targ1.ID = 6
            targ1.Target = String.Format("{0}% above", tempvalue1)
            targ1.Value = tempvalue1
            targ1.MinValue = minValue
            targ1.MaxValue = maxValue
            targ1.AvgValue = avgValue
            targ1.HbA1c = hba1c
            targetRows.Add(targ1)
            Dim targ2 As New TargetModel
            Dim tempvalue2 = Math.Round(countOk / countAll, 2) * 100
            targ2.ID = 6
            targ2.Target = String.Format("{0}% in target", tempvalue2)
            targ2.Value = Math.Round(countOk / countAll, 2) * 100
            targ2.MinValue = minValue
            targ2.MaxValue = maxValue
            targ2.AvgValue = avgValue
            targ2.HbA1c = hba1c
            targetRows.Add(targ2)
            Dim targ3 As New TargetModel
            Dim tempvalue3 = Math.Round(countBelow / countAll, 2) * 100
            targ3.ID = 6
            targ3.Target = String.Format("{0}% below", tempvalue3)
            targ3.Value = Math.Round(countBelow / countAll, 2) * 100
            targ3.MinValue = minValue
            targ3.MaxValue = maxValue
            targ3.AvgValue = avgValue
            targ3.HbA1c = hba1c
            targetRows.Add(targ3)
        End If

        ' Reset before the last window.
        countAbove = 0
        countOk = 0
        countBelow = 0
        countAll = 0
        minValue = 0
        maxValue = 0
        avgValue = 0
        hba1c = 0

        'ultime 3h
        Dim query3 As List(Of GlimpTagForNightScoutModel) = (From t In list Where (t.Tagdate >= CDate(String.Format("#{0}#", dateTo.AddHours(45))) And t.Sgv > 0) Order By t.Tagdate Descending Select t).ToList
        ' The window starts 45 hours after dateTo. With timespan 48 it covers the last 3 hours.
        If query3.Count > 0 Then
            For Each glimpse In query3
                If glimpse.Sgv > NormMax Then
                    countAbove += 1
                Else
                    If glimpse.Sgv < NormMin Then
                        countBelow += 1
                    Else
                        countOk += 1
                    End If
                End If
                countAll += 1
            Next
            minValue = query3.Min(Function(x) x.Sgv)
            maxValue = query3.Max(Function(x) x.Sgv)
            avgValue = Math.Floor(query3.Average(Function(x) x.Sgv))
            hba1c = Math.Round((avgValue + 46.7) / 28.7, 1)
            Dim targ1 As New TargetModel
            Dim tempvalue1 = Math.Round(countAbove / countAll, 2) * 100
            targ1.ID = 3
            targ1.Target = String.Format("{0}% above", tempvalue1)
            targ1.Value = tempvalue1
            targ1.MinValue = minValue
            targ1.MaxValue = maxValue
            targ1.AvgValue = avgValue
            targ1.HbA1c = hba1c
            targetRows.Add(targ1)
            Dim targ2 As New TargetModel
            Dim tempvalue2 = Math.Round(countOk / countAll, 2) * 100
            targ2.ID = 3
            targ2.Target = String.Format("{0}% in target", tempvalue2)
            targ2.Value = Math.Round(countOk / countAll, 2) * 100
            targ2.MinValue = minValue
            targ2.MaxValue = maxValue
            targ2.AvgValue = avgValue
            targ2.HbA1c = hba1c
            targetRows.Add(targ2)
            Dim targ3 As New TargetModel
            Dim tempvalue3 = Math.Round(countBelow / countAll, 2) * 100
            targ3.ID = 3
            targ3.Target = String.Format("{0}% below", tempvalue3)
            targ3.Value = Math.Round(countBelow / countAll, 2) * 100
            targ3.MinValue = minValue
            targ3.MaxValue = maxValue
            targ3.AvgValue = avgValue
            targ3.HbA1c = hba1c
            targetRows.Add(targ3)
        End If

        ' Empty when no reading in the full window has Sgv above zero, and holds three, six, nine,
        ' twelve or fifteen rows otherwise.
        Return targetRows

    End Function

    ''' <summary>
    ''' Same above/in-target/below summary as SelectTarget48h, but for one window from dateTo to
    ''' now, tagged with ID 1. With sort "target", up to 130000 rows are parsed, so the span can be
    ''' long.
    ''' </summary>
    Private Function SelectTargetDays(list As List(Of GlimpTagForNightScoutModel), dateTo As DateTime) As List(Of TargetModel)
        Dim targetRows As New List(Of TargetModel)

        Dim countAbove As Integer = 0
        Dim countOk As Integer = 0
        Dim countBelow As Integer = 0
        Dim countAll As Integer = 0
        Dim minValue As Double = 0
        Dim maxValue As Double = 0
        Dim avgValue As Double = 0
        Dim hba1c As Double = 0

        'oggi in giu'
        Dim query As List(Of GlimpTagForNightScoutModel) = (From t In list Where (t.Tagdate >= CDate(String.Format("#{0}#", dateTo)) And t.Sgv > 0) Order By t.Tagdate Descending Select t).ToList
        ' Without this guard, Min and Average would throw on an empty list.
        If query.Count > 0 Then
            For Each glimpse In query
                If glimpse.Sgv > NormMax Then
                    countAbove += 1
                Else
                    If glimpse.Sgv < NormMin Then
                        countBelow += 1
                    Else
                        countOk += 1
                    End If
                End If
                countAll += 1
            Next
            minValue = query.Min(Function(x) x.Sgv)
            maxValue = query.Max(Function(x) x.Sgv)
            avgValue = Math.Floor(query.Average(Function(x) x.Sgv))
            ' Same estimate as in SelectTarget48h, applied to the floored average over the whole
            ' window.
            hba1c = Math.Round((avgValue + 46.7) / 28.7, 1) 'https://www.nature.com/articles/labinvest20158
            Dim targ1 As New TargetModel
            Dim tempvalue1 = Math.Round(countAbove / countAll, 2) * 100
            targ1.ID = 1
            targ1.Target = String.Format("{0}% above", tempvalue1)
            targ1.Value = tempvalue1
            targ1.MinValue = minValue
            targ1.MaxValue = maxValue
            targ1.AvgValue = avgValue
            targ1.HbA1c = hba1c
            targetRows.Add(targ1)
            Dim targ2 As New TargetModel
            Dim tempvalue2 = Math.Round(countOk / countAll, 2) * 100
            targ2.ID = 1
            targ2.Target = String.Format("{0}% in target", tempvalue2)
            targ2.Value = Math.Round(countOk / countAll, 2) * 100
            targ2.MinValue = minValue
            targ2.MaxValue = maxValue
            targ2.AvgValue = avgValue
            targ2.HbA1c = hba1c
            targetRows.Add(targ2)
            Dim targ3 As New TargetModel
            Dim tempvalue3 = Math.Round(countBelow / countAll, 2) * 100
            targ3.ID = 1
            targ3.Target = String.Format("{0}% below", tempvalue3)
            targ3.Value = Math.Round(countBelow / countAll, 2) * 100
            targ3.MinValue = minValue
            targ3.MaxValue = maxValue
            targ3.AvgValue = avgValue
            targ3.HbA1c = hba1c
            targetRows.Add(targ3)
        End If
        ' Either empty or exactly three rows.
        Return targetRows

    End Function

    ''' <summary>
    ''' milliseconds counts from the Unix epoch. The result is in the server's local zone and
    ''' converted implicitly to String.
    ''' </summary>
    Private Function UnixToLocal(ByVal milliseconds As Long) As String
        ' The epoch is built with Kind Utc so ToLocalTime converts it. The result uses the
        ' server's zone, not the TimeZone setting.
        Dim dtDateTime As New DateTime(1970, 1, 1, 0, 0, 0, 0, DateTimeKind.Utc)
        ' Dividing by 1000 gives fractional seconds as a Double. For example, 1500 milliseconds
        ' adds 1.5 seconds.
        dtDateTime = dtDateTime.AddSeconds(milliseconds / 1000).ToLocalTime()
        Return dtDateTime
    End Function

    ''' <summary>
    ''' Returns the SHA-256 digest of the UTF-8 bytes as lowercase hex, two characters per byte and
    ''' 64 in all. This is the only form of the secret that Read accepts as a token.
    ''' </summary>
    Private Function Sha256(ByVal password As String) As String
        Dim sha As SHA256Managed = New SHA256Managed()
        Dim hash() As Byte
        Dim stringBuilder As StringBuilder = New StringBuilder()

        ' GetByteCount equals the length of the encoded array, so the whole string is hashed.
        hash = sha.ComputeHash(Encoding.UTF8.GetBytes(password), 0,
        Encoding.UTF8.GetByteCount(password))

        For Each b As Byte In hash
            ' "x2" pads to two lowercase digits, so byte 10 becomes "0a". That keeps the length
            ' fixed for the equality check in Read.
            stringBuilder.Append(b.ToString("x2"))
        Next

        Return stringBuilder.ToString()
    End Function

    ''' <summary>
    ''' Maps a slope in Sgv units per minute to a trend label. Tests run from steepest rise to
    ''' steepest fall, so a boundary value takes the first range that includes it. The ByRef
    ''' arguments are only read.
    ''' </summary>
    Private Function SetDirection(ByRef value As Double, ByRef timespanStatus As Boolean) As String
        ' Kept whenever timespanStatus is False, that is, when no baseline between 5 and 15
        ' minutes back was found.
        Dim direction As String = "NOT COMPUTABLE"
        If timespanStatus = True Then
            If value > 3 Then
                direction = "DoubleUp"
            Else
                ' Exactly 3 lands here and gives SingleUp, because the DoubleUp test above
                ' requires more than 3.
                If value > 2 And value <= 3 Then
                    direction = "SingleUp"
                Else
                    If value > 1 And value <= 2 Then
                        direction = "FortyFiveUp"
                    Else
                        ' Both 1 and -1 give Flat. The FortyFiveDown test below also includes -1
                        ' but is never reached for it.
                        If value >= -1 And value <= 1 Then
                            direction = "Flat"
                        Else
                            ' Values just below -1, down to -2, give FortyFiveDown. Exactly -2
                            ' stops here before the SingleDown test.
                            If value >= -2 And value <= -1 Then
                                direction = "FortyFiveDown"
                            Else
                                If value >= -3 And value <= -2 Then
                                    direction = "SingleDown"
                                Else
                                    ' Only slopes steeper than -3 per minute reach DoubleDown.
                                    ' Exactly -3 was caught as SingleDown.
                                    If value < -3 Then
                                        direction = "DoubleDown"
                                    End If

                                End If

                            End If

                        End If

                    End If

                End If

            End If

        End If
        Return direction
    End Function

End Class
End Namespace
