''' <summary>
''' Runs Calmeren against the D2XX stand-in (stubs/ftd2xx), whose settings are environment
''' variables read at each call. One logger, so these tests stay in one class and run in turn.
''' </summary>
Public Class DeviceTests
    Implements IDisposable

    Private ReadOnly records As String = IO.Path.GetTempFileName()
    ''' <summary>
    ''' xUnit makes a new instance of the class for each test, so the constructor and Dispose run
    ''' around every test and each test gets its own Calmeren.
    ''' </summary>
    Private ReadOnly logger As New Calmeren

    Public Sub New()
        ' Five records: a power-on record, positions with speeds 40 and 60, and a last one with a
        ' duration of 6. DownloadsTheLogWithProgress expects 60 as MaxSpeed, and
        ' ReadsTheCurrentLocation expects record 5 from these.
        IO.File.WriteAllBytes(records, Join(Frame(1, At(0), flags:=POWER_ON),
                                            Frame(2, At(1), 45.5, -73.25),
                                            Frame(3, At(2), 45.6, -73.2, speed:=40),
                                            Frame(4, At(3), 45.7, -73.1, speed:=60),
                                            Frame(5, At(4), 45.8, -73.0, duration:=6)))
        ' Environment variables are shared by the whole process, so a setting left by an earlier
        ' test is removed before this one starts.
        For Each name As String In {"DEVICES", "SERIAL", "FIRMWARE", "BATTERY"}
            Environment.SetEnvironmentVariable("D2XX_STUB_" & name, Nothing)
        Next
        Environment.SetEnvironmentVariable("D2XX_STUB_RECORDS", records)
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        logger.Close()
        IO.File.Delete(records)
    End Sub

    Private Function Opened(Optional ByVal firmware As String = Nothing) As Calmeren
        ' Passing Nothing clears the variable, so every call replaces the firmware that an earlier
        ' call set.
        Environment.SetEnvironmentVariable("D2XX_STUB_FIRMWARE", firmware)
        logger.Open()
        Return logger
    End Function

    <Fact>
    Public Sub OpensAndClosesTheLogger()
        ' Even with two devices listed, Open is expected to reach OPEN and to report serial
        ' TS755401.
        Environment.SetEnvironmentVariable("D2XX_STUB_DEVICES", "2")
        Assert.Equal(CalmerenState.UNOPEN, logger.State)

        Opened()
        Assert.Equal(CalmerenState.OPEN, logger.State)
        Assert.Equal("TS755401", logger.SerialNumber)

        logger.Close()
        Assert.Equal(CalmerenState.CLOSED, logger.State)
    End Sub

    <Fact>
    Public Sub FindsNoOtherLogger()
        Environment.SetEnvironmentVariable("D2XX_STUB_SERIAL", "TS000001")
        ' A serial that does not match makes Open throw DeviceNotFoundException with this exact
        ' message.
        Dim e As CalmerenException = Assert.Throws(Of CalmerenException.DeviceNotFoundException)(Sub() logger.Open())
        Assert.Equal("No Calmerens are currently connected.", e.Message)

        Environment.SetEnvironmentVariable("D2XX_STUB_DEVICES", "0")
        ' With no devices at all, Open returns without throwing and the state stays UNOPEN, unlike
        ' the case of a serial that does not match.
        logger.Open()
        Assert.Equal(CalmerenState.UNOPEN, logger.State)
    End Sub

    <Theory>
    <InlineData("6.01", "Calmeren Mini", 16000, True)>
    <InlineData("2.05", "Calmeren", 4000, False)>
    Public Sub TellsTheFirmware(ByVal firmware As String, ByVal product As String, ByVal capacity As Integer, ByVal supported As Boolean)
        Dim version As Double = Opened(firmware).GetFirmwareVersion()

        ' The version comes back as a Double, so it is compared to six decimal places.
        Assert.Equal(CDbl(firmware), version, 6)
        ' The two rows tie firmware 6.01 to "Calmeren Mini", 16000 and a supported firmware, and
        ' firmware 2.05 to "Calmeren", 4000 and an unsupported one.
        Assert.Equal(product, Calmeren.GetProductName(version))
        Assert.Equal(capacity, logger.GetMemoryCapacity())
        Assert.Equal(supported, logger.FirmwareSupported())
        ' The count is 5 for both firmwares, matching the five records written in the constructor.
        Assert.Equal(5, logger.GetLocationCount())
    End Sub

    <Fact>
    Public Sub ReadsTheBattery()
        Environment.SetEnvironmentVariable("D2XX_STUB_BATTERY", "90")

        Assert.Equal(90, Opened().GetBatteryLevel())
        Assert.True(logger.BatteryCharged())
        ' The shared overload takes its inputs as arguments and does not need an open logger; two
        ' quite different sets of inputs both give level 3.
        Assert.Equal(3, Calmeren.GetBatteryLevel(6.01, 4, 90))
        Assert.Equal(3, Calmeren.GetBatteryLevel(2.2, 5, 67))
        ' The logger is closed first so that Open runs again and picks up the new firmware.
        logger.Close()
        ' With firmware 3.05 the same BATTERY setting of 90 gives -1, and BatteryCharged follows
        ' it to False.
        Assert.Equal(-1, Opened("3.05").GetBatteryLevel())
        Assert.False(logger.BatteryCharged())
    End Sub

    <Fact>
    Public Sub DownloadsTheLogWithProgress()
        Dim chunks As New List(Of Integer)

        Dim bytes As Byte() = Opened().GetLocations(Sub(v) chunks.Add(v))

        Assert.True(chunks.Count > 1)
        ' The chunks add up to the full stream, five 34-byte records plus 4 bytes, so each
        ' callback reports the bytes of its own chunk and not a running total.
        Assert.Equal(5 * 34 + 4, chunks.Sum())
        Dim locations As New CalmerenLocations
        Assert.True(locations.Add(bytes, False))
        Assert.Equal(5, locations.Count)
        Assert.Equal(60, locations.MaxSpeed)
    End Sub

    <Fact>
    Public Sub NamesTheLogger()
        Assert.True(Opened().SetDeviceName("Trip Logger"))
        Assert.Equal("Trip Logger", logger.GetDeviceName())
        ' An empty name is refused with an exception rather than a False result.
        Assert.Throws(Of CalmerenException.InvalidParameterException)(Function() logger.SetDeviceName(""))
    End Sub

    <Fact>
    Public Sub ClearsTheLog()
        ' Acknowledge is called before ClearLocations; afterwards the logger reports no locations.
        Assert.True(Opened().Acknowledge())
        Assert.True(logger.ClearLocations())
        Assert.Equal(0, logger.GetLocationCount())
    End Sub

    <Theory>
    <InlineData(3, False, False, 3.0)>
    <InlineData(5, True, True, -5.5)>
    <InlineData(0, True, False, 0.5)>
    Public Sub SetsTheTimeDifference(ByVal hours As Integer, ByVal halfHour As Boolean, ByVal negative As Boolean, ByVal expected As Double)
        ' The rows show the half hour adding 0.5 to the magnitude and the sign applying to the
        ' whole: 5, half, negative gives -5.5, and 0, half gives 0.5.
        Assert.True(Opened().SetTimeDifference(hours, halfHour, negative))
        Assert.Equal(expected, logger.GetTimeDifference())
    End Sub

    <Fact>
    Public Sub RefusesATimeDifferenceOverThirteenHours()
        ' At 14 hours the call throws instead of returning False.
        Assert.Throws(Of CalmerenException.InvalidParameterException)(Function() Opened().SetTimeDifference(14, False, False))
    End Sub

    <Fact>
    Public Sub SetsThePowerMode()
        ' These power-mode calls run with firmware 4.05.
        Assert.True(Opened("4.05").SetPowerMode(CalmerenPowerMode.POWER_SAVE))
        Assert.Equal(CalmerenPowerMode.POWER_SAVE, logger.GetPowerMode())
        Assert.True(logger.SetPowerMode(CalmerenPowerMode.FULL_POWER))
        Assert.Equal(CalmerenPowerMode.FULL_POWER, logger.GetPowerMode())
    End Sub

    <Fact>
    Public Sub SetsTheRecordMode()
        Assert.True(Opened().SetRecordMode(5, 110, 30))
        Assert.Equal(5, logger.GetRecordInterval())
        Assert.Equal(110, logger.GetGPSWobble())
        Assert.Equal(30, logger.GetSensitivity())
        ' An interval of 16 is refused while the other two values stay the same.
        Assert.Throws(Of CalmerenException.InvalidParameterException)(Function() logger.SetRecordMode(16, 110, 30))
    End Sub

    <Fact>
    Public Sub ReadsTheClock()
        Dim clock As CalmerenDateTime = Opened().GetCurrentDateTime()

        ' The logger's clock is compared with Date.UtcNow, allowing one minute either way.
        Assert.InRange(clock.DateTime, Date.UtcNow.AddMinutes(-1), Date.UtcNow.AddMinutes(1))
    End Sub

    <Fact>
    Public Sub ReadsTheCurrentLocation()
        ' True as the second argument reads the frame as a current-location reply; it is expected
        ' to be the last record, number 5.
        Dim location As New CalmerenLocation(Opened().GetCurrentLocation(), True, 0)

        Assert.True(location.IsValid)
        Assert.Equal(5, location.RecordNumber)
        Assert.Equal(45.8, location.Latitude, 6)
    End Sub

End Class
