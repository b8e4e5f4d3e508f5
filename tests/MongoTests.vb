''' <summary>
''' MongoController's data actions against the MongoDB stand-in, with entries inserted through
''' MongoDB.Driver into the collection that Web.config names.
''' </summary>
Public Class MongoTests
    ''' <summary>
    ''' Whole seconds keep the dateString, which has no fraction, in step with Start, so Tagdate
    ''' compares exactly.
    ''' </summary>
    Private ReadOnly Start As DateTime = New DateTime((DateTime.UtcNow.Ticks \ TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond, DateTimeKind.Utc)

    Private Sub Reset(ParamArray entries As BsonDocument())
        Dim collection = New MongoClient(Setting("Mongo.Connection.String")).GetDatabase(Setting("Mongo.Database")).
            GetCollection(Of BsonDocument)(Setting("Mongo.Collection"))
        collection.DeleteMany(FilterDefinition(Of BsonDocument).Empty)
        ' An empty call to Reset only clears the collection and inserts nothing.
        If entries.Length > 0 Then collection.InsertMany(entries)
    End Sub

    Private Function Entry(minutesAgo As Integer, sgv As BsonValue, Optional rawbg As BsonValue = Nothing) As BsonDocument
        Dim time = Start.AddMinutes(-minutesAgo)
        ' date is epoch milliseconds and dateString is the same instant in UTC. Each direction is
        ' "Flat" plus its minutes, so a row shows which entry it came from.
        Dim document As New BsonDocument From {
            {"date", CLng((time - New DateTime(1970, 1, 1)).TotalMilliseconds)},
            {"dateString", time.ToString("yyyy-MM-dd'T'HH:mm:ss'Z'")},
            {"sgv", sgv}, {"direction", "Flat" & minutesAgo}}
        ' rawbg is stored only when given, so an entry can lack the field entirely.
        If rawbg IsNot Nothing Then document("rawbg") = rawbg
        Return document
    End Function

    <Fact>
    Public Sub ReadGivesTheWindowsEntriesOldestFirst()
        ' The 4-hour entry is outside the window and the "HIGH" one has no numeric sgv, so three
        ' rows remain, oldest first, with Rawbg 0 where absent.
        Reset(Entry(10, 120), Entry(40, 100), Entry(25, 110), Entry(4 * 60, 90), Entry(20, "HIGH"))
        Dim rows = ReadRows("api/mongo/read/3/asc/{token}")
        Assert.Equal({"1 100 Flat40 0", "2 110 Flat25 0", "3 120 Flat10 0"},
                     rows.Select(Function(r) String.Format("{0} {1} {2} {3}", r("ID"), r("Sgv"), r("Direction"), r("Rawbg"))))
        Assert.Equal(Start.AddMinutes(-40), rows(0)("Tagdate").Value(Of DateTime)().ToUniversalTime())
    End Sub

    <Fact>
    Public Sub ReadDescendingGivesNewestFirstWithTheSameIds()
        Reset(Entry(10, 120), Entry(40, 100), Entry(25, 110))
        Assert.Equal({"3 120", "2 110", "1 100"},
                     ReadRows("api/mongo/read/3/desc/{token}").Select(Function(r) String.Format("{0} {1}", r("ID"), r("Sgv"))))
    End Sub

    <Fact>
    Public Sub ReadInRawbgModeKeepsOnlyEntriesWithANumericRawbg()
        ' The 15-minute entry has no rawbg and is expected to be dropped, so IDs 1 and 2 go to the
        ' 20- and 10-minute entries.
        Reset(Entry(10, 120, 118), Entry(15, 115), Entry(20, 110, 105))
        Assert.Equal({"1 110 105", "2 120 118"},
                     ReadRows("api/mongo/read/3/asc/{token}").Select(Function(r) String.Format("{0} {1} {2}", r("ID"), r("Sgv"), r("Rawbg"))))
    End Sub

    <Fact>
    Public Sub EmptyWindowIsAConflictForReadAndTarget()
        ' The only entry is 5 hours old, so the 3-hour window is empty.
        Reset(Entry(5 * 60, 120))
        Dim read = GetReply("api/mongo/read/3/asc/" & Token)
        Assert.Equal(HttpStatusCode.Conflict, read.StatusCode)
        Assert.Equal("(Azure) No data to be displayed", JObject.Parse(Body(read))("message").ToString())
        Assert.Equal(HttpStatusCode.Conflict, GetReply("api/mongo/target/3/asc/" & Token).StatusCode)
    End Sub

    <Fact>
    Public Sub Target48GivesThreeRowsForEachWindowWithTheNormBoundsInTarget()
        ' These are the same readings as the Dropbox test. Here the empty 3-hour window still gets
        ' three rows of zeros, where the Dropbox reply leaves it out.
        Reset(Entry(4 * 60, 70), Entry(5 * 60, 180), Entry(10 * 60, 181), Entry(30 * 60, 69), Entry(50 * 60, 300))
        Assert.Equal(
            "48 25% above 69-181 125 6 | 48 50% in target 69-181 125 6 | 48 25% below 69-181 125 6 | " &
            "24 33% above 70-181 143 6.6 | 24 67% in target 70-181 143 6.6 | 24 0% below 70-181 143 6.6 | " &
            "12 33% above 70-181 143 6.6 | 12 67% in target 70-181 143 6.6 | 12 0% below 70-181 143 6.6 | " &
            "6 0% above 70-180 125 6 | 6 100% in target 70-180 125 6 | 6 0% below 70-180 125 6 | " &
            "3 0% above 0-0 0 0 | 3 0% in target 0-0 0 0 | 3 0% below 0-0 0 0",
            Summary(ReadRows("api/mongo/target48/48/asc/{token}")))
    End Sub

    <Fact>
    Public Sub TargetGivesThreeRowsOverTheTimespan()
        Reset(Entry(60, 70), Entry(2 * 60, 200), Entry(3 * 60, 50), Entry(7 * 60, 100))
        ' The row ID here is the timespan, 6, where the Dropbox reply gives 1.
        Assert.Equal("6 33% above 50-200 106 5.3 | 6 33% in target 50-200 106 5.3 | 6 33% below 50-200 106 5.3",
                     Summary(ReadRows("api/mongo/target/6/asc/{token}")))
    End Sub
End Class
