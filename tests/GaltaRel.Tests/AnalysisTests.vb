''' <summary>
''' Builds small logs of location records and checks what the analysis methods of CalmerenLocations
''' return for them. Each test parses frames into a CalmerenLocations, calls one method and compares
''' the record numbers of the result, in order, with an expected list, so a wrong order fails just
''' as a wrong member does. Several tests also read the source list afterwards to show that the call
''' left its records' durations as they were.
''' </summary>
Public Class AnalysisTests

    ''' <summary>
    ''' Joins the record numbers with single spaces, e.g. "2 3", so one Assert.Equal checks both
    ''' which records came back and their order.
    ''' </summary>
    Private Shared Function Numbers(ByVal locations As CalmerenLocations) As String
        Return String.Join(" ", locations.InnerListNumbers())
    End Function

    <Fact>
    Public Sub FindsStops()
        Dim locations As CalmerenLocations = Parse(Frame(1, At(0)), Frame(2, At(1), duration:=3), Frame(3, At(5), duration:=10))

        ' With no argument both records with a duration count as stops.
        Assert.Equal("2 3", Numbers(locations.GetStops()))
        ' The argument works as a lower bound on duration: record 2's 3 falls below 5, and only
        ' record 3 with 10 remains.
        Assert.Equal("3", Numbers(locations.GetStops(5)))
    End Sub

    <Fact>
    Public Sub GroupsNearbyStops()
        ' Stop 3 lies within the thresholds of stop 2 and is merged into it; stop 6 falls within
        ' stop 5's time and is merged, keeping stop 5's own duration; stops 5 and 7 are far apart
        ' and more than a minute apart, so each stays.
        Dim locations As CalmerenLocations = Parse(Frame(1, At(0), 45, 7),
                                                   Frame(2, At(1), 45.5, 7, duration:=5),
                                                   Frame(3, At(7), 45.5001, 7.0001, duration:=3),
                                                   Frame(4, At(11), 45.6, 7),
                                                   Frame(5, At(12), 46, 8, duration:=2),
                                                   Frame(6, At(13), 46, 8, duration:=1),
                                                   Frame(7, At(20), 47, 9, duration:=2))

        Dim stops As CalmerenLocations = locations.GroupStops(0.001, 0.001)

        Assert.Equal("1 2 4 5 7", Numbers(stops))
        ' Stop 2 starts at minute 1 and stop 3 ends at minute 7 + 3 = 10, so the merged stop spans
        ' 10 - 1 = 9 minutes rather than the sum 5 + 3 = 8.
        Assert.Equal(9, stops.Item(1).Duration)
        ' Stop 5 ends at 12 + 2 = 14 and stop 6 also ends at 13 + 1 = 14, so the merge adds no
        ' time.
        Assert.Equal(2, stops.Item(3).Duration)
        ' The source list still shows 5, so GroupStops must leave the records it was given
        ' unchanged.
        Assert.Equal(5, locations.Item(1).Duration)
    End Sub

    <Fact>
    Public Sub ExtendsStopsToTheNextNearbyLocation()
        ' Stop 2 ends its track and reaches the next track's first location; stop 4 reaches the
        ' location after it in the same track.
        Dim locations As CalmerenLocations = Parse(Frame(1, At(0), 45, 7),
                                                   Frame(2, At(5), 45.5, 7, duration:=5),
                                                   Frame(3, At(60), 45.5001, 7),
                                                   Frame(4, At(62), 46, 8, duration:=2),
                                                   Frame(5, At(70), 46, 8.0001),
                                                   Frame(6, At(71), 47, 9))

        Dim extended As CalmerenLocations = locations.ExtendStops(0.001, 0.001)

        ' Extending drops no record; only the durations of the two stops change.
        Assert.Equal("1 2 3 4 5 6", Numbers(extended))
        ' Stop 2 at minute 5 now reaches record 3 at minute 60: 60 - 5 = 55.
        Assert.Equal(55, extended.Item(1).Duration)
        ' Stop 4 at minute 62 reaches record 5 at minute 70: 70 - 62 = 8.
        Assert.Equal(8, extended.Item(3).Duration)
        Assert.Equal(5, locations.Item(1).Duration)
    End Sub

    <Fact>
    Public Sub CutsTracks()
        ' A track ends at a gap over the last duration plus 15 minutes (plus 1 after a fast-track
        ' reading), at an end-of-track record, and before a power-on record.
        Dim locations As CalmerenLocations = Parse(Frame(1, At(0), flags:=POWER_ON),
                                                   Frame(2, At(1)),
                                                   Frame(3, At(2), duration:=10),
                                                   Frame(4, At(27)),
                                                   Frame(5, At(50)),
                                                   Frame(6, At(51), flags:=END_OF_TRACK),
                                                   Frame(7, At(52), flags:=POWER_ON),
                                                   Frame(8, At(53), flags:=FAST_TRACK),
                                                   Frame(9, At(55)))

        Dim tracks As CalmerenTracks = locations.GetTracks()
        Dim cut As IEnumerable(Of String) = tracks.Cast(Of CalmerenTrack)().Select(Function(t) Numbers(t))
        ' Record 4 comes 27 - 2 = 25 minutes after record 3, exactly its 10 plus 15, and stays in
        ' the track, so only a gap over the limit cuts. The 1-minute gap before record 6 cannot
        ' cut, so that break comes from its end-of-track flag. Record 9 starts a new track only 2
        ' minutes after fast-track record 8.
        Assert.Equal(New String() {"1 2 3 4", "5", "6", "7 8", "9"}, cut)
        ' The fourth track is "7 8", so its Last is record 8.
        Assert.Equal(8, tracks.Item(3).Last.RecordNumber)

        ' Passing True leaves the power-on records out: record 1 goes from the first track and
        ' record 7 from the fourth, while the tracks keep their places.
        Dim withoutPowerOn As CalmerenTracks = locations.GetTracks(True)
        Assert.Equal("2 3 4", Numbers(withoutPowerOn.Item(0)))
        Assert.Equal("8", Numbers(withoutPowerOn.Item(3)))
    End Sub

    <Fact>
    Public Sub CutsRoutesAtStops()
        Dim locations As CalmerenLocations = Parse(Frame(1, At(0)), Frame(2, At(1)), Frame(3, At(2)),
                                                   Frame(4, At(3), duration:=10),
                                                   Frame(5, At(14)), Frame(6, At(15)), Frame(7, At(16)))

        ' Record 4, with 10 minutes against a bound of 5, is the only stop.
        Dim routes As CalmerenRoutes = locations.GetRoutes(5)

        Assert.Equal(2, routes.Count)
        Assert.Equal("1 2 3 4", Numbers(routes.Item(0)))
        ' The stop closes the first route and opens the second, so record 4 belongs to both.
        Assert.Equal("4 5 6 7", Numbers(routes.Item(1)))
    End Sub

    <Fact>
    Public Sub KeepsTheFastTrackLocations()
        Dim locations As CalmerenLocations = Parse(Frame(1, At(0)), Frame(2, At(1), flags:=FAST_TRACK), Frame(3, At(2)))

        Assert.Equal("2", Numbers(locations.GetFastTrackLocations()))
    End Sub

    <Fact>
    Public Sub ListsThePhotos()
        Dim photo As String = IO.Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "photo.jpg")
        Dim locations As CalmerenLocations = Parse(Frame(1, At(0)), Frame(2, At(1)), Frame(3, At(2)))
        locations.Item(0).PhotoPaths.Add(photo)
        locations.Item(0).PhotoPaths.Add(photo & ".missing")
        locations.Item(2).PhotoPaths.Add(photo)

        ' Record 1 counts as a photo location even though one of its two paths does not exist.
        Assert.Equal("1 3", Numbers(locations.GetPhotoLocations()))
        ' The same path added to two records comes back once, and the missing path not at all.
        Assert.Equal(New String() {photo}, locations.GetPhotoNames())
        ' The shared overload over several lists also yields each name once, here from the same
        ' list passed twice.
        Assert.Equal(New String() {photo}, CalmerenLocations.GetPhotoNames(New CalmerenLocations() {locations, locations}))
        ' The total is one file's length: the repeated path is counted once and the missing one
        ' adds nothing.
        Assert.Equal(New IO.FileInfo(photo).Length, locations.GetPhotosSizeBytes())
    End Sub

    <Fact>
    Public Sub SortsAndRemoves()
        Dim locations As New CalmerenLocations
        Dim late As New CalmerenLocation(Frame(3, At(2)), False, 0)
        Dim early As New CalmerenLocation(Frame(1, At(0)), False, 0)
        Dim middle As New CalmerenLocation(Frame(2, At(1)), False, 0)
        locations.Add(late)
        locations.Add(early)
        locations.Add(middle)

        ' The records were added as 3, 1, 2; their numbers and times rise together, so either
        ' order gives 1 2 3.
        locations.SortAscending()

        Assert.Equal("1 2 3", Numbers(locations))
        ' Assert.Same shows that sorting moves the very instances that were added.
        Assert.Same(early, locations.First)
        Assert.Same(late, locations.Last)
        locations.Remove(middle)
        Assert.Equal("1 3", Numbers(locations))
        ' This overload takes an index, so 0 removes the first record, number 1.
        locations.Remove(0)
        Assert.Equal("3", Numbers(locations))
    End Sub

End Class
