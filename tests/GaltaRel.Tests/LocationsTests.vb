''' <summary>
''' Feeds raw record bytes to CalmerenLocations, both as a downloaded stream and as a saved file,
''' and checks which records it keeps and the values it derives from them. The tests cover the
''' parsing of each field, the skipping of a properties record, the dropping of bad or out-of-order
''' records, the spreading of seconds across readings in one minute, and the log-wide bounds and
''' extremes. An extension method at the end gives the record numbers of a list in order, for
''' comparisons here and in AnalysisTests.
''' </summary>
Public Class LocationsTests

    <Fact>
    Public Sub ParsesADownloadedStream()
        Dim progress As New List(Of Integer)
        Dim locations As New CalmerenLocations
        Dim bytes As Byte() = Join(Frame(1, At(0), flags:=POWER_ON),
                                   Frame(2, At(1), 45.5, -73.25, altitude:=-12, speed:=50, course:=90, temperature:=-5),
                                   Frame(3, At(2), 45.51, -73.24, duration:=4, flags:=FAST_TRACK Or END_OF_TRACK, temperature:=21))

        ' The callback is given the progress as the bytes are parsed; the last value must equal
        ' the stream's length.
        Assert.True(locations.Add(bytes, False, Sub(v) progress.Add(v)))

        Assert.Equal(3, locations.Count)
        Dim location As CalmerenLocation = locations.Item(1)
        Assert.True(location.IsValid)
        Assert.Equal(2, location.RecordNumber)
        Assert.Equal(At(1), location.DateTime)
        Assert.Equal(45.5, location.Latitude, 6)
        Assert.Equal(-73.25, location.Longitude, 6)
        Assert.Equal(-12, location.Altitude)
        Assert.Equal(50, location.Speed)
        Assert.Equal(90, location.Course)
        Assert.Equal(7, location.Signal)
        Assert.Equal(-5, location.Temperature)
        Assert.Equal(CalmerenLocation.PowerState.None, location.PowerChange)
        Assert.Equal(CalmerenLocation.PowerState.On, locations.Item(0).PowerChange)
        ' Stopped(4) is True for a record whose duration is exactly 4, so the bound is inclusive.
        Assert.True(locations.Item(2).FastTrack And locations.Item(2).EndOfTrack And locations.Item(2).Stopped(4))
        Assert.Equal(21, locations.Item(2).Temperature)
        ' The power-on record is not the first location; the progress ends on the last byte.
        Assert.Same(location, locations.First)
        Assert.Same(locations.Item(2), locations.Last)
        Assert.Equal(bytes.Length, progress.Last())
    End Sub

    <Fact>
    Public Sub OpensASavedFileWithAPropertiesRecord()
        ' The properties record announces one 34-byte record after it; both are skipped, and each
        ' location record in a saved file carries one byte more.
        Dim properties(33) As Byte
        properties(0) = &HFF
        properties(1) = 32
        properties(6) = 1
        ' The checksum is set last, since it must cover the bytes set before it.
        properties(33) = Calmeren.CheckSum(properties)
        Dim file As String = Path.GetTempFileName()
        Dim content As New List(Of Byte)(properties)
        ' This announced record, at latitude 10, must not appear; the check on latitude 45 below
        ' confirms it was skipped.
        content.AddRange(Frame(9, At(0), 10, 10))
        For i As Integer = 1 To 2
            content.AddRange(Frame(i + 1, At(i), 45, 7))
            ' The extra &HFE byte after each location record is the one byte more that a saved
            ' file carries.
            content.Add(&HFE)
        Next
        IO.File.WriteAllBytes(file, content.ToArray())

        Dim locations As CalmerenLocations = CalmerenLocations.OpenCalmerenFile(file)

        Assert.Equal(2, locations.Count)
        Assert.Equal(New Integer() {2, 3}, locations.InnerListNumbers())
        Assert.Equal(45, locations.Item(0).Latitude, 6)
        IO.File.Delete(file)
    End Sub

    <Fact>
    Public Sub DropsInvalidAndOutOfOrderRecords()
        Dim badChecksum As Byte() = Frame(3, At(2))
        badChecksum(33) = badChecksum(33) Xor 1
        Dim badDate As Byte() = Frame(4, At(3))
        badDate(6) = 13
        ' The checksum is recomputed so that only the date byte makes this record invalid.
        badDate(33) = Calmeren.CheckSum(badDate)

        Dim locations As CalmerenLocations = Parse(Frame(1, New Date(2005, 12, 31, 0, 0, 0)),
                                                   Frame(2, At(1)),
                                                   badChecksum,
                                                   badDate,
                                                   Frame(1, At(-5)),
                                                   Frame(5, New Date(2026, 3, 1, 0, 0, 0)),
                                                   Frame(6, At(0)),
                                                   Frame(7, At(4)))

        ' Record 1 of 2005 and the records that are invalid, of a lower number and earlier, or
        ' months earlier are dropped; a higher number a minute earlier is kept on this firmware.
        Assert.Equal(New Integer() {2, 6, 7}, locations.InnerListNumbers())

        Dim newer As New CalmerenLocations
        newer.FirmwareVersion = 6.01
        newer.Add(Join(Frame(2, At(1)), Frame(6, At(0)), Frame(7, At(4))), False)
        ' With firmware 6.01, record 6, a minute earlier than record 2, is dropped although its
        ' number is higher.
        Assert.Equal(New Integer() {2, 7}, newer.InnerListNumbers())
    End Sub

    <Theory>
    <InlineData(4, "0 15 30 45")>
    <InlineData(7, "0 9 18 27 36 45 54")>
    Public Sub EstimatesTheSecondsOfReadingsInOneMinute(ByVal readings As Integer, ByVal seconds As String)
        Dim frames As New List(Of Byte())
        For i As Integer = 1 To readings
            ' Every reading is stamped with the same minute, so only the estimated seconds tell
            ' them apart.
            frames.Add(Frame(i, At(1)))
        Next

        Dim locations As CalmerenLocations = Parse(frames.ToArray())

        ' The seconds are spread evenly over the minute: 60 / 4 = 15, and 60 / 7 = 8.57, rounded
        ' to steps of 9.
        Assert.Equal(seconds, String.Join(" ", Enumerable.Range(0, readings).Select(Function(i) locations.Item(i).DateTimeEstimatedSeconds)))
        ' MaxDate includes the estimated seconds of the last reading, e.g. 45 seconds for four
        ' readings.
        Assert.Equal(At(1).AddSeconds(CInt(seconds.Split(" "c).Last())), locations.MaxDate)
    End Sub

    <Fact>
    Public Sub SummarisesTheLog()
        Dim locations As New CalmerenLocations
        ' The firmware and the UTC offset are set before Add, so the parse and the summary already
        ' use them.
        locations.FirmwareVersion = 3.2
        locations.UTCOffset = TimeSpan.FromHours(-5)
        locations.Add(Join(Frame(1, At(0), flags:=POWER_ON),
                           Frame(2, At(1), 45.5, -73.25, speed:=40, temperature:=10),
                           Frame(3, At(2), 45.6, -73.5, speed:=90, duration:=12, temperature:=25),
                           Frame(4, At(20), flags:=POWER_ON),
                           Frame(5, At(21), 45.4, -73.1, speed:=30, temperature:=NO_TEMPERATURE),
                           Frame(6, At(22), 45.45, -73.2, temperature:=-5)), False)

        Assert.Equal(90, locations.MaxSpeed)
        Assert.Equal(12, locations.MaxDuration)
        Assert.Equal(25, locations.MaxTemp)
        ' NO_TEMPERATURE on record 5 is not taken as a minimum, so -5 from record 6 is the lowest.
        Assert.Equal(-5, locations.MinTemp)
        Assert.True(locations.HasTemperature)
        Assert.Equal(1, locations.MinRecordNumber)
        Assert.Equal(6, locations.MaxRecordNumber)
        ' MinDate comes from power-on record 1 at minute 0, shifted by the -5 hour offset,
        ' although power-on records are left out of the coordinate bounds.
        Assert.Equal(At(0).AddHours(-5), locations.MinDate)
        Assert.Equal(At(22).AddHours(-5), locations.MaxDate)
        ' The power-on records at 0, 0 are left out of the bounds.
        Assert.Equal(45.6, locations.LatitudeBoundNorth, 6)
        Assert.Equal(45.4, locations.LatitudeBoundSouth, 6)
        Assert.Equal(-73.1, locations.LongitudeBoundEast, 6)
        Assert.Equal(-73.5, locations.LongitudeBoundWest, 6)
        ' The second power-on record, in the middle of the log, marks the power as interrupted.
        Assert.True(locations.PowerInterrupted)

        Dim noSensor As CalmerenLocations = Parse(Frame(1, At(1), temperature:=NO_TEMPERATURE))
        Assert.False(noSensor.HasTemperature)
        ' A single power-on record at the start of the log does not count as an interruption.
        Assert.False(Parse(Frame(1, At(0), flags:=POWER_ON), Frame(2, At(1))).PowerInterrupted)
    End Sub

End Class

''' <summary>
''' Friend keeps the extension inside the test assembly, where both AnalysisTests and LocationsTests
''' use it.
''' </summary>
Friend Module LocationsExtensions
    <System.Runtime.CompilerServices.Extension>
    Public Function InnerListNumbers(ByVal locations As CalmerenLocations) As Integer()
        ' Reads RecordNumber for each index from 0 to Count - 1, so the array follows the list's
        ' own order.
        Return Enumerable.Range(0, locations.Count).Select(Function(i) locations.Item(i).RecordNumber).ToArray()
    End Function
End Module
