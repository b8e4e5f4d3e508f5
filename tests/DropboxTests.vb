''' <summary>
''' DropboxController.Read against the Dropbox stand-in, which serves the CSV that each test writes
''' into .run/dropbox.
''' </summary>
Public Class DropboxTests
    ''' <summary>
    ''' Start is cut to whole seconds so it survives the CSV's seconds-only timestamps. For example,
    ''' 12:00:05.7 becomes 12:00:05, so Tagdate can be compared with Start.AddMinutes(-60) exactly.
    ''' </summary>
    Private ReadOnly Start As DateTime = New DateTime((DateTime.UtcNow.Ticks \ TimeSpan.TicksPerSecond) * TimeSpan.TicksPerSecond, DateTimeKind.Utc)
    Private ReadOnly CsvFile As String = Path.Combine(Root, ".run", "dropbox", Setting("Dropbox.File.Path").TrimStart("/"c))

    ''' <summary>A CSV row: the local time in Time.Zone, Rawbg and Sgv.</summary>
    Private Function Row(minutesAgo As Integer, rawbg As String, sgv As String) As String
        ' Times are written as the zone's local time, in the file's dd/MM/yyyy HH.mm.ss form with
        ' dots, and the fields are separated by semicolons.
        Dim local = TimeZoneInfo.ConvertTimeFromUtc(Start.AddMinutes(-minutesAgo), TimeZoneInfo.FindSystemTimeZoneById(Setting("Time.Zone")))
        Return String.Join(";", local.ToString("dd/MM/yyyy HH.mm.ss", Globalization.CultureInfo.InvariantCulture), rawbg, sgv)
    End Function

    ''' <summary>Writes the rows, newest first, as the UTF-16 file that Dropbox serves.</summary>
    Private Sub Write(ParamArray rows As String())
        ' Encoding.Unicode writes UTF-16 little-endian with a byte order mark, and each call
        ' replaces the whole file, so a test sees only its own rows.
        File.WriteAllLines(CsvFile, rows, Encoding.Unicode)
    End Sub

    Private Sub WriteReadings()
        ' With a 3-hour window, the expected rows leave out the reading at 10 minutes (Sgv "0"),
        ' the one at 30 minutes (empty Rawbg) and the one at 300 minutes (outside the window). Sgv
        ' "123.6" is expected to come back as 124.
        Write(Row(10, "5.0", "0"), Row(20, "123.0", "123.6"), Row(30, "", "140"), Row(42, "95.0", "95"),
              Row(48, "110.0", "110"), Row(54, "110.0", "110"), Row(60, "100.0", "100"), Row(300, "90.0", "90"))
    End Sub

    <Fact>
    Public Sub ReadAscendingGivesTheWindowsReadingsOldestFirstWithArrows()
        WriteReadings()
        Dim rows = ReadRows("api/dropbox/read/3/asc/{token}")
        Assert.Equal({"1 100 100", "2 110 110", "3 110 110", "4 95 95", "5 124 123"},
                     rows.Select(Function(r) String.Format("{0} {1} {2}", r("ID"), r("Sgv"), r("Rawbg"))))
        Assert.Equal(Start.AddMinutes(-60), rows(0)("Tagdate").Value(Of DateTime)().ToUniversalTime())
        ' Arrows: the slope against the newest reading at least 5 and at most 15 minutes older.
        Assert.Equal({"NOT COMPUTABLE", "FortyFiveUp", "Flat", "SingleDown", "NOT COMPUTABLE"},
                     rows.Select(Function(r) r("Direction").ToString()))
    End Sub

    <Fact>
    Public Sub ReadDescendingGivesNewestFirstWithTheSameIds()
        WriteReadings()
        ' The IDs stay tied to the readings in ascending time, so descending order only reverses
        ' the list.
        Assert.Equal({"5 124", "4 95", "3 110", "2 110", "1 100"},
                     ReadRows("api/dropbox/read/3/desc/{token}").Select(Function(r) String.Format("{0} {1}", r("ID"), r("Sgv"))))
    End Sub

    <Fact>
    Public Sub Target48GivesThreeRowsForEachNonEmptyWindowWithTheNormBoundsInTarget()
        ' The 50-hour reading is outside every window. In 48 h there are 69, 70, 180 and 181: one
        ' each above and below, with an average of 500/4 = 125. In 24 h and 12 h, 431/3 is shown
        ' as 143.
        Write(Row(4 * 60, "70.0", "70"), Row(5 * 60, "180.0", "180"), Row(10 * 60, "181.0", "181"), Row(30 * 60, "69.0", "69"), Row(50 * 60, "300.0", "300"))
        Assert.Equal(
            "48 25% above 69-181 125 6 | 48 50% in target 69-181 125 6 | 48 25% below 69-181 125 6 | " &
            "24 33% above 70-181 143 6.6 | 24 67% in target 70-181 143 6.6 | 24 0% below 70-181 143 6.6 | " &
            "12 33% above 70-181 143 6.6 | 12 67% in target 70-181 143 6.6 | 12 0% below 70-181 143 6.6 | " &
            "6 0% above 70-180 125 6 | 6 100% in target 70-180 125 6 | 6 0% below 70-180 125 6",
            Summary(ReadRows("api/dropbox/read/48/target48/{token}")))
    End Sub

    <Fact>
    Public Sub TargetGivesThreeRowsOverTheTimespan()
        Write(Row(60, "70.0", "70"), Row(2 * 60, "200.0", "200"), Row(3 * 60, "50.0", "50"), Row(7 * 60, "100.0", "100"))
        ' The 7-hour reading is outside the 6-hour span, so 70, 200 and 50 each give 33%, and
        ' 320/3 is shown as 106.
        Assert.Equal("1 33% above 50-200 106 5.3 | 1 33% in target 50-200 106 5.3 | 1 33% below 50-200 106 5.3",
                     Summary(ReadRows("api/dropbox/read/6/target/{token}")))
    End Sub

    <Fact>
    Public Sub FileErrorsAreReported()
        File.Delete(CsvFile)
        Dim missing = GetReply("api/dropbox/read/3/asc/" & Token)
        Assert.Equal(HttpStatusCode.Conflict, missing.StatusCode)
        Assert.Equal("(Dropbox) Requested file not found", JObject.Parse(Body(missing))("message").ToString())

        ' A date in yyyy-MM-dd form with dashes doesn't match the file's dd/MM/yyyy form.
        Write("2026-12-15 10:00:00;100.0;100")
        Dim badDate = GetReply("api/dropbox/read/3/asc/" & Token)
        Assert.Equal(HttpStatusCode.BadRequest, badDate.StatusCode)
        Assert.StartsWith("(Dropbox) Unknown error", JObject.Parse(Body(badDate))("message").ToString())

        WriteReadings()
        ' A sort word other than asc or desc is expected to give a JSON null body.
        Assert.Equal("null", Body(GetReply("api/dropbox/read/3/sideways/" & Token)))
    End Sub
End Class
