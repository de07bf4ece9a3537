''' <summary>
''' Checks how one CalmerenLocation turns the values it recorded into text, into geodetic parts and
''' into a preferred time. Each test builds a fresh location from the same frame, then changes its
''' unit, offset or time-zone properties before reading the figures back, so the settings on one
''' location never affect another. The last test builds frames directly to see when a frame is
''' accepted as valid.
''' </summary>
Public Class LocationTests

    Private Shared Function Location() As CalmerenLocation
        ' 45 + 30.5 / 60 = 45.508333°, which gives 45° 30' 30" in degrees-minutes-seconds.
        Return New CalmerenLocation(Frame(2, New Date(2026, 7, 4, 10, 0, 0), 45 + 30.5 / 60, -73.25, altitude:=100, speed:=100, course:=90, temperature:=20), False, 0)
    End Function

    <Fact>
    Public Sub FormatsInTheLocationsUnits()
        Dim metric As CalmerenLocation = Location()
        Assert.Equal("45.508333° N", metric.GetLatitude())
        ' A negative longitude is printed without its sign, followed by the W hemisphere letter.
        Assert.Equal("73.250000° W", metric.GetLongitude())
        Assert.Equal("100 m", metric.GetAltitude(True))
        Assert.Equal("100 km/h", metric.GetSpeed(True))
        ' False drops the unit text and keeps only the number.
        Assert.Equal("100", metric.GetSpeed(False))
        Assert.Equal("90°", metric.GetCourse())
        Assert.Equal("20 °C", metric.GetTemperature(True))

        Dim imperial As CalmerenLocation = Location()
        imperial.LatLongUnit = UnitsOfMeasurement.LatLongUnit.DegreesMinutesSeconds
        imperial.AltitudeUnit = UnitsOfMeasurement.AltitudeUnit.Feet
        imperial.SpeedUnit = UnitsOfMeasurement.SpeedUnit.MilesPerHour
        imperial.CourseUnit = UnitsOfMeasurement.CourseUnit.CompassPoints
        imperial.TemperatureUnit = UnitsOfMeasurement.TemperatureUnit.Fahrenheit
        Assert.Equal("45° 30' 30.00"" N", imperial.GetLatitude())
        Assert.Equal("73° 15' 0.00"" W", imperial.GetLongitude())
        ' 100 m / 0.3048 = 328.08 ft, shown as 328.
        Assert.Equal("328 ft", imperial.GetAltitude(True))
        ' 100 km/h / 1.609344 = 62.14 mph, shown as 62.
        Assert.Equal("62 mph", imperial.GetSpeed(True))
        ' A course of 90° falls on the compass point E.
        Assert.Equal("E", imperial.GetCourse())
        ' 20 × 9 / 5 + 32 = 68 °F.
        Assert.Equal("68", imperial.GetTemperature(False))
    End Sub

    <Fact>
    Public Sub GivesTheGeodeticParts()
        Dim latitude As GeodeticLatLong = Location().GetGeodeticLatitude()
        Dim longitude As GeodeticLatLong = Location().GetGeodeticLongitude()

        ' 45.508333 × 600000 = 27305000.
        Assert.Equal(27305000, latitude.geodeticValue)
        Assert.Equal(New Double() {45, 30, 30}, {latitude.getWholeDegrees(), latitude.getWholeMinutes(), latitude.getDecimalSeconds()})
        ' For a western longitude every part carries the minus sign.
        Assert.Equal(New Double() {-73, -15, 0}, {longitude.getWholeDegrees(), longitude.getWholeMinutes(), longitude.getDecimalSeconds()})
    End Sub

    <Fact>
    Public Sub PrefersTheChosenTimeZone()
        Dim utc As CalmerenLocation = Location()
        utc.DateTimeEstimatedSeconds = 30
        ' The estimated seconds are added to the recorded minute.
        Assert.Equal(New Date(2026, 7, 4, 10, 0, 30), utc.PreferredDateTime)

        utc.UTCOffset = TimeSpan.FromHours(-4.5)
        ' An offset of -4.5 hours moves 10:00:30 to 05:30:30.
        Assert.Equal(New Date(2026, 7, 4, 5, 30, 30), utc.PreferredDateTime)

        utc.UseLocalTimeZone = True
        ' UseLocalTimeZone takes precedence over the -4.5 hour offset set just before and converts
        ' from UTC with the machine's own zone.
        Assert.Equal(New Date(2026, 7, 4, 10, 0, 30, DateTimeKind.Utc).ToLocalTime(), utc.PreferredDateTime)
    End Sub

    <Fact>
    Public Sub ReadsTheCurrentLocationFrame()
        Dim frame As Byte() = Records.Frame(9, New Date(2026, 7, 4, 10, 0, 0), 1, 2, command:=&H8C)

        Assert.True(New CalmerenLocation(frame, True, 0).IsValid)
        ' The same current-location frame is not valid when read as a downloaded record.
        Assert.False(New CalmerenLocation(frame, False, 0).IsValid)
        frame(11) = &H80
        ' The checksum is recomputed so that only the change to byte 11 can make the frame
        ' invalid.
        frame(33) = Calmeren.CheckSum(frame)
        Assert.False(New CalmerenLocation(frame, True, 0).IsValid)
        ' A 4-byte array is not checked for length; reading it throws IndexOutOfRangeException.
        Assert.Throws(Of IndexOutOfRangeException)(Function() New CalmerenLocation(New Byte() {&HFF, 2, &HA0, &HA2}, False, 0))
    End Sub

End Class
