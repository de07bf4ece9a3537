Option Explicit On

Partial Public Class CalmerenLocations
  Inherits CollectionBase

  Private lFirstLocation As CalmerenLocation
  Private lLastLocation As CalmerenLocation
  Private sDateFormat As String
  Private sTimeFormat As String
  Private eLatLongUnit As UnitsOfMeasurement.LatLongUnit
  Private eSpeedUnit As UnitsOfMeasurement.SpeedUnit
  Private eCourseUnit As UnitsOfMeasurement.CourseUnit
  Private eAltitudeUnit As UnitsOfMeasurement.AltitudeUnit
  Private eDurationUnit As UnitsOfMeasurement.DurationUnit
  Private eTempUnit As UnitsOfMeasurement.TemperatureUnit
  Private mlMapLink As CalmerenLocation.InternetMapLink
  Private bUseLocalTimeZone As Boolean
  Private tsUTCOffset As TimeSpan
  Private bAutoAdjustForDaylightSavings As Boolean

  Public Shared ReadOnly Property LAT_LONG_NONE() As Double
    Get
      Return 360
    End Get
  End Property

  Public Delegate Sub UpdateProgressMethod(ByVal value As Integer)

  Protected bSecondsVisible As Boolean

#Region "Calmeren Info"
  Private sDeviceName As String
  Private vSoftwareVersion As Version
  Private sSoftwareName As String
  Private dtDownloadDate As Date
  Private dFirmwareVersion As Double
  Private sProductName As String

  Public Property DeviceName() As String
    Get
      Return sDeviceName
    End Get
    Set(ByVal Value As String)
      sDeviceName = Value
    End Set
  End Property
  Public Property SoftwareVersion() As Version
    Get
      Return vSoftwareVersion
    End Get
    Set(ByVal Value As Version)
      vSoftwareVersion = Value
    End Set
  End Property

  Public Property SoftwareName() As String
    Get
      Return sSoftwareName
    End Get
    Set(ByVal Value As String)
      sSoftwareName = Value
    End Set
  End Property
  
  Public Property DownloadDate() As Date
    Get
      Return dtDownloadDate
    End Get
    Set(ByVal Value As Date)
      dtDownloadDate = Value
    End Set
  End Property

  Public Property FirmwareVersion() As Double
    Get
      Return dFirmwareVersion
    End Get
    Set(ByVal Value As Double)
      dFirmwareVersion = Value
    End Set
  End Property

  Public Property ProductName() As String
    Get
      Return sProductName
    End Get
    Set(ByVal Value As String)
      sProductName = Value
    End Set
  End Property

#End Region

  Public Sub New()
      DefaultUnits()
      sSoftwareName = ""
      sDeviceName = ""
      sProductName = ""
      bPowerInterrupted = False
      iPowerOnRecordCount = 0
      bHasTemperature = False

      'set lat long boundaries to values that won't exist as a true value
      dLatitudeBoundNorth = LAT_LONG_NONE
      dLatitudeBoundSouth = LAT_LONG_NONE
      dLongitudeBoundEast = LAT_LONG_NONE
      dLongitudeBoundWest = LAT_LONG_NONE
  End Sub

  Public Function Add(ByVal CalmerenRawBytes() As Byte, _
                      ByVal IsFromTSF As Boolean, _
                      Optional ByVal UpdateProgressMethod As UpdateProgressMethod = Nothing) As Boolean
    If IsFromTSF Then
      ' A TSF source is parsed with a length correction of 1, and other sources with 0.
      Return Me.Add(CalmerenRawBytes, 1, UpdateProgressMethod)
    Else
      Return Me.Add(CalmerenRawBytes, 0, UpdateProgressMethod)
    End If
  End Function

  Public Function Add(ByVal location As CalmerenLocation, Optional ByVal RecalcEstimatedSeconds As Boolean = True) As CalmerenLocation
    ' The location is stored as given and then takes this list's formats, units, time zone and map
    ' link. Adding one location object to a second list overwrites these settings on that object.
    InnerList.Add(location)
    location.DateFormat = Me.DateFormat
    location.TimeFormat = Me.TimeFormat
    location.LatLongUnit = Me.LatLongUnit
    location.SpeedUnit = Me.SpeedUnit
    location.CourseUnit = Me.CourseUnit
    location.AltitudeUnit = Me.AltitudeUnit
    location.DurationUnit = Me.DurationUnit
    location.TemperatureUnit = Me.TemperatureUnit
    location.UseLocalTimeZone = Me.UseLocalTimeZone
    location.UTCOffset = Me.UTCOffset
    location.AutoAdjustForDaylightSavings = Me.AutoAdjustForDaylightSavings
    location.MapLink = Me.MapLink
    location.DateTimeSecondsVisible = Me.DateTimeSecondsVisible

    'make sure to record the "power-on" record
    If lFirstLocation Is Nothing And (bPowerOnAsFirst Or (Not bPowerOnAsFirst And Not location.IsPowerOn)) Then lFirstLocation = location

    lLastLocation = location

    ' Only firmware with major version 3 is checked. The second power-on record marks the log as
    ' interrupted, and the count stops at 2.
    If location.PowerChange = CalmerenLocation.PowerState.On And iPowerOnRecordCount < 2 And (Math.Floor(FirmwareVersion) = 3) Then
      iPowerOnRecordCount += 1
      If iPowerOnRecordCount = 2 Then
        bPowerInterrupted = True
      End If
    End If

    'store data for bound box
    If location.PowerChange = CalmerenLocation.PowerState.None Then
      If location.Latitude < LatitudeBoundSouth Or LatitudeBoundSouth = LAT_LONG_NONE Then dLatitudeBoundSouth = location.Latitude
      If location.Latitude > LatitudeBoundNorth Or LatitudeBoundNorth = LAT_LONG_NONE Then dLatitudeBoundNorth = location.Latitude
      If location.Longitude < LongitudeBoundWest Or LongitudeBoundWest = LAT_LONG_NONE Then dLongitudeBoundWest = location.Longitude
      If location.Longitude > LongitudeBoundEast Or LongitudeBoundEast = LAT_LONG_NONE Then dLongitudeBoundEast = location.Longitude
    End If

    If location.Temperature >= CalmerenLocation.MIN_TEMP And location.Temperature <= CalmerenLocation.MAX_TEMP Then
      bHasTemperature = True
    End If

    'store data for additional info common values
    If tlMaxSpeed Is Nothing OrElse location.Speed > tlMaxSpeed.Speed Then tlMaxSpeed = location
    If tlMaxDuration Is Nothing OrElse location.Duration > tlMaxDuration.Duration Then tlMaxDuration = location
    ' The first location always seeds the min and max temperature, even when out of range. After
    ' that, only readings within MIN_TEMP..MAX_TEMP can replace them.
    If tlMaxTemp Is Nothing OrElse (location.Temperature > tlMaxTemp.Temperature And location.Temperature <= CalmerenLocation.MAX_TEMP) Then tlMaxTemp = location
    If tlMinTemp Is Nothing OrElse (location.Temperature < tlMinTemp.Temperature And location.Temperature >= CalmerenLocation.MIN_TEMP) Then tlMinTemp = location
    If tlMinRecordNumber Is Nothing OrElse location.RecordNumber < tlMinRecordNumber.RecordNumber Then tlMinRecordNumber = location
    If tlMaxRecordNumber Is Nothing OrElse location.RecordNumber > tlMaxRecordNumber.RecordNumber Then tlMaxRecordNumber = location

    'load any date/time estimates
    Dim count As Integer = 1
    Dim j As Integer
    Dim i As Integer
    Dim prevNum As Integer
    Dim stepSeconds As Integer
    If RecalcEstimatedSeconds And location.PowerChange = CalmerenLocation.PowerState.None Then
      prevNum = 0
      'determine how many locations have the same date/time
      For k As Integer = Me.InnerList.Count - 2 To 0 Step -1
        If location.DateTime = Item(k).DateTime And Item(k).PowerChange = CalmerenLocation.PowerState.None Then
          count += 1
        Else
          Exit For
        End If
      Next

      If count > 1 Then
        j = 0
        stepSeconds = CInt(Math.Floor(60 / count))
        ' Spreads the readings that share one logged minute across that minute. If the leftover
        ' after equal steps is larger than one step, it is shared out among the gaps. If the last
        ' reading would then land on second 60, the step shrinks by one. Examples: 4 readings give
        ' seconds 0, 15, 30, 45. With 7 readings the step starts at 8, and the leftover of 12 is
        ' shared out to give 10; but 6 gaps of 10 reach 60, so the step becomes 9, giving 0, 9,
        ' ..., 54.
        If (60 - (count - 1) * stepSeconds) > stepSeconds Then stepSeconds = CInt(stepSeconds + Math.Floor((60 - (count - 1) * stepSeconds) / (count - 1)))
        If stepSeconds * (count - 1) = 60 Then stepSeconds -= 1
        For i = Me.Count - count To Me.Count - 1
          ' A reading with the same record number as the one before it gets the same estimated
          ' second, so repeats of a record do not use up a step.
          If Me.Item(i).RecordNumber = prevNum And prevNum > 0 Then
            j -= stepSeconds
          End If
          Me.Item(i).DateTimeEstimatedSeconds = j
          prevNum = Me.Item(i).RecordNumber
          j += stepSeconds
        Next
      End If
    End If

    'See if this is the min/max EstimateDate
    If tlMinDate Is Nothing OrElse location.DateTimeEstimate < tlMinDate.DateTimeEstimate Then tlMinDate = location
    If tlMaxDate Is Nothing OrElse location.DateTimeEstimate > tlMaxDate.DateTimeEstimate Then tlMaxDate = location

    Return location
  End Function

  ''' <summary>
  ''' Populates this list with Calmeren file
  ''' </summary>
  ''' <param name="CalmerenBytes">Calmeren data bytes</param>
  Public Function Add(ByVal CalmerenBytes() As Byte, _
                      ByVal LengthCorrection As Integer, _
                      Optional ByVal UpdateProgressMethod As UpdateProgressMethod = Nothing, _
                      Optional ByVal ProgressMaximum As Integer = 2000) As Boolean
    Dim newrecord() As Byte = {}
    Dim inside_record As Boolean = True
    Dim expected_databytes As Integer = 0
    Dim expectingbytes As Boolean = False
    Dim expectingchecksum As Boolean = False
    Dim databytes As Byte = 0
    Dim counter As Integer = 0
    Dim i As Integer = 0
    Dim progress_step As Integer = ProgressMaximum \ 5
    Dim progress_counter As Integer = 0
    ' Always 34 bytes. A shorter input leaves the tail zero, so the header check fails and no
    ' properties record is assumed.
    Dim vendor() As Byte = New Byte(33) {}
    Dim successful As Boolean = True
    Dim prevLocation As CalmerenLocation
    Dim location As CalmerenLocation

    Try
      If CalmerenBytes.Length >= 34 Then
        Array.Copy(CalmerenBytes, vendor, 34)
      Else
        Array.Copy(CalmerenBytes, vendor, CalmerenBytes.Length)
      End If
      expected_databytes = GetFilePropertiesLength(vendor)

      'check to see if there is a properties record, increase # of bytes you have to scan
      If expected_databytes > 0 Then
        inside_record = True
      Else
        inside_record = False
      End If

      For i = 0 To CalmerenBytes.Length - 1
        Dim newbyte As Byte = CalmerenBytes(i)
        progress_counter = i + 1
        If inside_record Then
          If expected_databytes > 0 Then
            If counter = ((34 * (expected_databytes + 1)) - 1) Then inside_record = False
          Else
            inside_record = False
          End If
        Else
          If Not expectingbytes And Not expectingchecksum And Not inside_record Then
            'if inside_record is False
            'if we aren't expecting any bytes, and we aren't expecting a checksum 
            'and we get a 0, then could be a header
            'and if we aren't expecting anything then clean out counter
            counter = 0
            'reset byte array
            newrecord = New Byte(1) {}

            'if this is a new start to a record the next byte is the size of the record
            'If firmware version 1.2.0.7 only, then there MAY be 255 delimiters.  If the device had power-cable 
            'plugged in and it was reset few times while it was logging, the delimiter of the first record got 
            'messed up, it shows "0.255" instead of "255.[size]", because only power cable resets the firmware.
            expectingbytes = (SoftwareVersion Is Nothing OrElse (SoftwareVersion.ToString = "2.0.1.0" And CalmerenBytes(CInt(IIf(i = 0, 0, i - 1))) = 255 And newbyte = 0)) OrElse _
                             (SoftwareVersion.ToString = "2.0.0.0" And CalmerenBytes(CInt(IIf(i = 0, 0, i - 1))) = 255 And newbyte = 0) OrElse _
                             (SoftwareVersion.ToString <> "2.0.1.0" And SoftwareVersion.ToString <> "2.0.0.0" And newbyte = 255) OrElse _
                             (SoftwareVersion.ToString = "1.2.0.7" And ((CalmerenBytes(CInt(IIf(i = 0, 0, i - 1))) = 255 And newbyte = 0) Or newbyte = 255))
            newrecord(counter) = newbyte
          ElseIf expectingbytes Then
            ' A 255 where a length is expected sends the parser back to looking for a delimiter on
            ' the next byte.
            If newbyte = 255 Then
              'ok, we can expect another record if the next byte is 255
              expectingbytes = False
            Else
              'you are expecting bytes, the next byte is the number of bytes in the record that you are 
              'transmitting
              databytes = CType(newbyte + LengthCorrection, Byte)
              newrecord(counter) = newbyte
              expectingbytes = False
              expectingchecksum = True
              ReDim Preserve newrecord(databytes + 1)
            End If
          ElseIf expectingchecksum Then
            newrecord(counter) = newbyte
            ' The record is complete once it holds the delimiter, the length byte and databytes
            ' more bytes.
            If counter = (databytes + 1) Then 'see if you've filled up all the bytes from the record, and if that is 
              'the last byte, then create a new record
              Try
                'create a copy but ignore FF and FE bytes if not FF 00 type of portion of file
                ReDim Preserve newrecord(newrecord.Length - 1 - LengthCorrection)
                location = New CalmerenLocation(newrecord, False, 0)
                ' Skips record number 1 when it is dated on or before a fixed cutoff, and skips
                ' any record that is not valid.
                If Not (location.RecordNumber = 1 And location.DateTime <= DateValue("01/01/2006")) And location.IsValid Then
                  If Not prevLocation Is Nothing Then
                    ' The empty branches discard the record. A record is dropped if it has a lower
                    ' record number than the last accepted one and an earlier time, or if it is
                    ' more than a month earlier. For the listed firmware versions, any earlier
                    ' time drops it. Only accepted records become prevLocation, so each check
                    ' compares against the last record that was kept.
                    If (location.RecordNumber < prevLocation.RecordNumber) And DateDiff(DateInterval.Second, location.DateTimeUTC, prevLocation.DateTimeUTC) > 0 Then
                    ElseIf (DateDiff(DateInterval.Month, location.DateTimeUTC, prevLocation.DateTimeUTC) > 1) Then
                    ElseIf (((Math.Floor(FirmwareVersion) = 6) Or _
                            (Math.Floor(FirmwareVersion) = 4 And FirmwareVersion >= 4.11) Or _
                            (Math.Floor(FirmwareVersion) = 2 And FirmwareVersion >= 2.13) Or _
                            (Math.Floor(FirmwareVersion) = 3 And FirmwareVersion >= 3.2)) And _
                           DateDiff(DateInterval.Second, location.DateTimeUTC, prevLocation.DateTimeUTC) > 0) Then
                    Else
                      Add(location, True)
                      prevLocation = location
                    End If
                  Else
                    Add(location, True)
                    prevLocation = location
                  End If
                End If
              Catch ex As IndexOutOfRangeException
              End Try
              ' A record too short for the parser raises IndexOutOfRangeException and is dropped.
              ' Clearing this flag lets the scan carry on at the next delimiter.
              expectingchecksum = False
            End If
          End If
        End If

        ' Reports every progress_step bytes (400 with the default maximum of 2000) and on the last
        ' byte. The value passed is the 1-based byte count. A maximum below 5 gives a step of 0,
        ' which reports on every byte.
        If Not UpdateProgressMethod Is Nothing Then
          'update the progress bar but only on every 20% interval of the entire length of the byte(),
          'and also on the last byte of the array
          If (progress_step = 0 OrElse i Mod progress_step = 0 OrElse _
              (i = (CalmerenBytes.Length - 1))) Then
            UpdateProgressMethod.DynamicInvoke(progress_counter)
            System.Threading.Thread.Sleep(0)
          End If
        End If

        counter += 1
      Next
    Catch ex As Exception
      ' Any other error shows a message box and returns False. Locations already added stay in the
      ' list.
      MsgBox(ex.Message)
      successful = False
    End Try

    Return successful

  End Function

  Public Function Add(ByVal CalmerenBytes() As Byte) As Object
    Return Add(CalmerenBytes, 0)
  End Function

  Public Function Item(ByVal Index As Integer) As CalmerenLocation
    Return CType(InnerList.Item(Index), CalmerenLocation)
  End Function

  Public Function Item(ByVal location As CalmerenLocation) As CalmerenLocation
    ' A location not in the list gives an index of -1, and the lookup then throws
    ' ArgumentOutOfRangeException.
    Dim i As Integer = InnerList.IndexOf(location)
    Return CType(InnerList(i), CalmerenLocation)
  End Function

  Public Sub Remove(ByVal location As CalmerenLocation)
    InnerList.Remove(location)
  End Sub

  Public Sub Remove(ByVal Index As Integer)
    InnerList.RemoveAt(Index)
  End Sub

#Region "Stops"
  ''' <summary>
  ''' Returns a CalmerenLocations with only 
  ''' stops > 1 minute 
  ''' </summary>
  Public Function GetStops() As CalmerenLocations
    Return GetStops(1) 'default to just 1 or more minutes of being stopped
  End Function

  ''' <summary>
  ''' Returns a CalmerenLocations with only 
  ''' locations where the device hasn't moved for at least 'minutes' minutes
  ''' </summary>
  Public Function GetStops(ByVal minutes As Integer) As CalmerenLocations
    ' The result holds clones whose estimated seconds are not recalculated. Its First, Last,
    ' bounds and summary figures cover only the copied locations.
    Dim stops As New CalmerenLocations
    stops.CopyMetaData(Me)

    For Each location As CalmerenLocation In Me.InnerList
      If location.Stopped(minutes) Then
        stops.Add(location.Clone, False)
      End If
    Next

    Return stops
  End Function
#End Region

  ''' <summary>
  ''' Only returns only fast track locations
  ''' </summary>
  Public Function GetFastTrackLocations() As CalmerenLocations
    Dim fastTrackLocations As New CalmerenLocations
    fastTrackLocations.CopyMetaData(Me)

    For Each location As CalmerenLocation In Me.InnerList
      If location.FastTrack Then
        fastTrackLocations.Add(location.Clone, False)
      End If
    Next

    Return fastTrackLocations
  End Function

  ''' <summary>
  ''' Only returns the regular locations, no first or last locations where the time between readings within a track
  ''' is less than 15 minutes.  On 15 minutes or more reading, or if PowerON record occured or if we reach the last record to be read
  ''' start a new track.  When returning the tracks do not include the "Last" record that ended the track, we only return valid track
  ''' points
  ''' </summary>
  Public Function GetTracks(Optional ByVal ExcludePowerOn As Boolean = False) As CalmerenTracks
    Dim track As New CalmerenTrack
    Dim tracks As New CalmerenTracks
    Dim i As Integer = 0
    Dim endOfTrack As Boolean
    Dim firstTrack As Boolean
    Dim lastTime As Integer
    Dim prevLocation As CalmerenLocation

    Try
      track.CopyMetaData(Me)
      tracks.CopyMetaData(Me)

      For i = 0 To Me.Count - 1
        ' Tracks hold clones, so changes made to track locations by callers do not reach this
        ' list.
        Dim location As CalmerenLocation = CType(Me.Item(i).Clone, CalmerenLocation)
        If prevLocation Is Nothing Then
          prevLocation = location
        Else
          'difference between this record and last
          lastTime = CInt(DateDiff(DateInterval.Minute, prevLocation.DateTime, location.DateTime))
        End If
        firstTrack = (tracks.Count = 0 And track.Count = 0)
        ' A track ends when the gap in minutes is negative or exceeds the previous reading's
        ' Duration plus 15, or plus 1 after a fast-track reading. It also ends when the location
        ' is flagged EndOfTrack. For example, a previous Duration of 5 allows a gap of up to 20
        ' minutes. The first location has a gap of 0.
        endOfTrack = Not (lastTime <= prevLocation.Duration + IIf(prevLocation.FastTrack, 1, 15) And lastTime >= 0) _
                     Or location.EndOfTrack
        ' A power-on record always starts a new track and, unless excluded, is that track's first
        ' item.
        If Not firstTrack And (endOfTrack Or location.IsPowerOn) Then
          'this is a Calmeren start or restart or if over 15 mins since last point
          tracks.Add(track)
          track = New CalmerenTrack
          track.CopyMetaData(Me)
        End If
        If Not ExcludePowerOn Or _
           (ExcludePowerOn And location.PowerChange = CalmerenLocation.PowerState.None) Then
          track.Add(location, False)
        End If
        prevLocation = location
      Next
      If track.Count > 0 Then
        tracks.Add(track)
      End If
    Catch ex As Exception
      ' After an error, only tracks already closed are returned; the track being built is lost.
      MsgBox(ex.Message)
    End Try

    Return tracks
  End Function

  Public Function GetRoutes(ByVal StopThreshold As Integer) As CalmerenRoutes
    Dim tracks As CalmerenTracks = GetTracks()
    Dim routes As New CalmerenRoutes
    Dim counter As Integer = 0 'count of routes
    Dim prevLocation As CalmerenLocation
    Dim prevStop As Boolean
    Dim location As CalmerenLocation
    Dim route As CalmerenRoute
    Dim track As CalmerenTrack

    routes.CopyMetaData(Me)
    For i As Integer = 0 To tracks.Count - 1
      track = tracks.Item(i)
      ' Each track starts its own routes, so a route never spans two tracks.
      prevLocation = track.Item(0)
      prevStop = True
      route = New CalmerenRoute(StopThreshold)
      route.CopyMetaData(Me)
      For j As Integer = 0 To track.Count - 1
        location = track.Item(j)
        If (Not location.Stopped(StopThreshold) And Not prevLocation.Stopped(StopThreshold)) Or _
           (location.Stopped(StopThreshold) And Not prevLocation.Stopped(StopThreshold)) Or _
           (route.Count < 3) Then
          route.Add(location, False)
          prevStop = False
        Else
          routes.Add(route)
          route = New CalmerenRoute(StopThreshold)
          route.CopyMetaData(Me)
          ' Together with Next, this moves back one place. The new route then starts with the
          ' location before the one that closed the old route.
          j -= 2
          prevStop = True
        End If
        prevLocation = location
      Next
      If route.Count > 0 Then
        routes.Add(route)
      End If
    Next

    Return routes
  End Function

  Public ReadOnly Property First() As CalmerenLocation
    Get
      Return lFirstLocation
    End Get
  End Property

  Public ReadOnly Property Last() As CalmerenLocation
    Get
      Return lLastLocation
    End Get
  End Property

  ''' <summary>
  ''' Reads the whole file into memory and parses it with a length correction of 1. On error it
  ''' shows a message and returns whatever was parsed.
  ''' </summary>
  Public Shared Function OpenCalmerenFile(ByVal FileName As String) As CalmerenLocations
    Dim reader As System.IO.BinaryReader
    Dim infile As System.IO.FileStream
    Dim stickLocations As New CalmerenLocations()

    Try
      infile = New System.IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
      reader = New System.IO.BinaryReader(infile)
      stickLocations = New CalmerenLocations()
      'set the correct byte correction factor for the first value
      'error caught here for the case that when there is no option located in
      'the first byte the value is set to 0
      stickLocations.Add(reader.ReadBytes(CType(infile.Length, Integer)), 1)
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation)
    Finally
      If Not infile Is Nothing Then infile.Close()
      If Not reader Is Nothing Then reader.Close()
    End Try
    Return stickLocations
  End Function

  Public Shared Function OpenCalmerenFile(ByVal FileName As String, _
                                            ByVal DateFormat As String, _
                                            ByVal TimeFormat As String, _
                                            ByVal LatLongUnit As UnitsOfMeasurement.LatLongUnit, _
                                            ByVal SpeedUnit As UnitsOfMeasurement.SpeedUnit, _
                                            ByVal CourseUnit As UnitsOfMeasurement.CourseUnit, _
                                            ByVal AltitudeUnit As UnitsOfMeasurement.AltitudeUnit, _
                                            ByVal DurationUnit As UnitsOfMeasurement.DurationUnit) As CalmerenLocations
    Dim reader As System.IO.BinaryReader
    Dim infile As System.IO.FileStream
    Dim stickLocations As New CalmerenLocations()
    ' Units are set before parsing, so every added location receives them.
    stickLocations.DateFormat = DateFormat
    stickLocations.TimeFormat = TimeFormat
    stickLocations.LatLongUnit = LatLongUnit
    stickLocations.SpeedUnit = SpeedUnit
    stickLocations.CourseUnit = CourseUnit
    stickLocations.AltitudeUnit = AltitudeUnit
    stickLocations.DurationUnit = DurationUnit

    Try
      infile = New System.IO.FileStream(FileName, IO.FileMode.Open, IO.FileAccess.Read)
      reader = New System.IO.BinaryReader(infile)
      'set the correct byte correction factor for the first value
      'error caught here for the case that when there is no option located in
      'the first byte the value is set to 0
      stickLocations.Add(reader.ReadBytes(CType(infile.Length, Integer)), 1)
    Catch ex As Exception
      MsgBox(ex.Message, MsgBoxStyle.Exclamation)
    Finally
      If Not infile Is Nothing Then infile.Close()
      If Not reader Is Nothing Then reader.Close()
    End Try
    Return stickLocations
  End Function

  Public Property AltitudeUnit() As UnitsOfMeasurement.AltitudeUnit
    Get
      Return eAltitudeUnit
    End Get
    Set(ByVal Value As UnitsOfMeasurement.AltitudeUnit)
      eAltitudeUnit = Value
    End Set
  End Property

  Public Property CourseUnit() As UnitsOfMeasurement.CourseUnit
    Get
      Return eCourseUnit
    End Get
    Set(ByVal Value As UnitsOfMeasurement.CourseUnit)
      eCourseUnit = Value
    End Set
  End Property

  Public Property DateFormat() As String
    Get
      Return sDateFormat
    End Get
    Set(ByVal Value As String)
      sDateFormat = Value
    End Set
  End Property

  Public Property TimeFormat() As String
    Get
      Return sTimeFormat
    End Get
    Set(ByVal Value As String)
      sTimeFormat = Value
    End Set
  End Property

  Public ReadOnly Property DateTimeFormat() As String
    Get
      Return sDateFormat & " " & sTimeFormat
    End Get
  End Property

  Public Property DurationUnit() As UnitsOfMeasurement.DurationUnit
    Get
      Return eDurationUnit
    End Get
    Set(ByVal Value As UnitsOfMeasurement.DurationUnit)
      eDurationUnit = Value
    End Set
  End Property

  Public Property LatLongUnit() As UnitsOfMeasurement.LatLongUnit
    Get
      Return eLatLongUnit
    End Get
    Set(ByVal Value As UnitsOfMeasurement.LatLongUnit)
      eLatLongUnit = Value
    End Set
  End Property

  Public Property SpeedUnit() As UnitsOfMeasurement.SpeedUnit
    Get
      Return eSpeedUnit
    End Get
    Set(ByVal Value As UnitsOfMeasurement.SpeedUnit)
      eSpeedUnit = Value
    End Set
  End Property

  Public Property TemperatureUnit() As UnitsOfMeasurement.TemperatureUnit
    Get
      Return eTempUnit
    End Get
    Set(ByVal Value As UnitsOfMeasurement.TemperatureUnit)
      eTempUnit = Value
    End Set
  End Property

  Public Property MapLink() As CalmerenLocation.InternetMapLink
    Get
      Return mlMapLink
    End Get
    Set(ByVal Value As CalmerenLocation.InternetMapLink)
      mlMapLink = Value
    End Set
  End Property

  ''' <summary>
  ''' This routine group together stops that are within LatThreshold and LongThreshold
  ''' </summary>
  ''' <param name="LatThreshold">When the distance between
  ''' stops is less than LatThreshold then group it since as you move away from the equator (0 latitude) the delta in latitude
  ''' is further apart than if you are at the equator.  We saw e.g. a deltalatitude of 4 at the equator equates to a deltaLongitude of about 8 further north)</param>
  ''' <param name="LongThreshold">When the distance between
  ''' stops is less than LongThreshold then group it</param>
  Public Function GroupStops(ByVal LatThreshold As Double, ByVal LongThreshold As Double) As CalmerenLocations
    ' Works on clones from GetTracks, so stop durations changed here do not alter this list.
    Dim tracks As CalmerenTracks = GetTracks()
    Dim stops As New CalmerenLocations
    Dim firstStop As CalmerenLocation
    Dim prevStop As CalmerenLocation
    Dim inStop As Boolean = False
    Dim duration As Integer
    stops.CopyMetaData(Me)

    ' inStop, firstStop and prevStop carry over from one track to the next.
    For Each track As CalmerenTrack In tracks
      For Each location As CalmerenLocation In track
        location = CType(location.Clone, CalmerenLocation)
        'if the current location is a powerON then add it
        If location.IsPowerOn Then
          'add this location
          stops.Add(location, True)
        ElseIf location.Stopped And inStop Then
          'If the distance between
          'stops is less than LatThreshold then group it since as you move away from the equator (0 latitude) the delta in latitude
          'is further apart than if you are at the equator.  We saw e.g. a deltalatitude of 4 at the equator equates to a deltaLongitude
          'of about 8 further north)
          'or if the distance between
          'stops is less than LongThreshold then group it
          'or if the time between consequtive stops is at most a minute then group it
          If (System.Math.Abs(location.Latitude - firstStop.Latitude) <= LatThreshold _
               And System.Math.Abs(location.Longitude - firstStop.Longitude) <= LongThreshold _
               ) Or _
             DateDiff(DateInterval.Minute, prevStop.DateTime.AddMinutes(prevStop.Duration), location.DateTime) <= 1 Then
            'get the duration between the first stop and the end of the last stop (which may be the
            'same as the current stop)
            If location.DateTime >= firstStop.DateTime.AddMinutes(firstStop.Duration) Then
              'This stop is outside the first stops range
              duration = CInt(DateDiff(DateInterval.Minute, firstStop.DateTime, location.DateTime.AddMinutes(location.Duration)))
              ' A merged stop is compared with firstStop for distance in degrees, and with the end
              ' of prevStop for time. For example, a prevStop at 10:00 lasting 5 minutes ends at
              ' 10:05, so a stop at 10:06 merges however far away it is.
              prevStop = location
            Else
              'This stop is within the first stops range
              'set dates so location isn't added again
              location.setDate(New Date(1900, 1, 1))
              duration = firstStop.Duration
            End If
            'set extra durations for all the stops to firstStop duration
            firstStop.setDuration(duration, False)
          Else
            ' A stop that neither merges nor is a power-on closes the current group and starts a
            ' new one.
            stops.Add(firstStop, True)
            firstStop = location
            prevStop = location
          End If
        ElseIf location.Stopped And Not inStop Then
          inStop = True
          firstStop = location
          prevStop = location
        ElseIf inStop Then
          ' A moving location ends the group: the grouped stop is added first, then the moving
          ' location.
          stops.Add(firstStop, True)
          inStop = False
          'Note: This line below is important for importing data files
          stops.Add(location, True)
        Else
          stops.Add(location, True)
        End If
      Next
    Next
    If inStop Then
      stops.Add(firstStop, True)
    End If
    Return stops
  End Function

  ''' <summary>
  ''' If some stops need to be grouped but may be too far apart in movement is too much for grouping.  We return location which
  ''' are stopped and include breadcrumbs that are moving only a very small amount
  ''' </summary>
  Public Function ExtendStops(ByVal LatThreshold As Double, ByVal LongThreshold As Double, Optional ByVal SkipPowerOn As Boolean = True) As CalmerenLocations
    ' Works on clones from GetTracks, so durations extended here do not alter this list.
    Dim tracks As CalmerenTracks = GetTracks()
    Dim t1, t2 As CalmerenTrack
    Dim prevLocation As CalmerenLocation
    Dim extlatitude As Double
    Dim extlongitude As Double
    Dim locations As New CalmerenLocations
    locations.CopyMetaData(Me)

    Dim index As Integer = 0
    While index <= tracks.Count - 2
      'skip the tracks that only have a PowerOn record
      While index <> tracks.Count - 2 AndAlso _
            (tracks.Item(index).Count = 1 And tracks.Item(index).Item(0).IsPowerOn)
        index += 1
      End While
      If Not (tracks.Item(index).Count = 1 And tracks.Item(index).Item(0).IsPowerOn) Then
        t1 = tracks.Item(index)
      End If
      index += 1

      While index <> tracks.Count AndAlso _
            Not ((SkipPowerOn And Not (tracks.Item(index).Count = 1 And tracks.Item(index).Item(0).IsPowerOn)) Or _
                 (Not SkipPowerOn And (tracks.Item(index).Count AndAlso _
                                       tracks.Item(index).Item(0).IsValid))) 'include all locations
        index += 1
      End While
      If index < tracks.Count AndAlso _
         Not ((SkipPowerOn And Not (tracks.Item(index).Count = 1 And tracks.Item(index).Item(0).IsPowerOn)) And _
              (Not SkipPowerOn And (tracks.Item(index).Count AndAlso _
                                    tracks.Item(index).Item(0).IsValid))) Then 'include all locations
        t2 = tracks.Item(index)
      End If
      If Not t1 Is Nothing AndAlso Not t2 Is Nothing AndAlso Not t1.Last Is Nothing AndAlso Not t2.First Is Nothing AndAlso _
         (t1.Last.IsValid And Not t1.Last.IsPowerOn) Then
        extlatitude = t1.Last.Latitude
        extlongitude = t1.Last.Longitude
        'If the distance between
        'stops is less than LatThreshold then group it since as you move away from the equator (0 latitude) the delta in latitude
        'is further apart than if you are at the equator.  We saw e.g. a deltalatitude of 4 at the equator equates to a deltaLongitude of about
        'of about 8 further north)
        'or if the distance between
        'stops is less than LongThreshold then group it
        If System.Math.Abs(t2.First.Latitude - extlatitude) <= LatThreshold And _
           System.Math.Abs(t2.First.Longitude - extlongitude) <= LongThreshold Then
          t1.Last.setDuration(CType(DateDiff(DateInterval.Minute, t1.Last.DateTime, t2.First.DateTime), Integer), True)
        End If
      End If
    End While

    ' A stopped, valid location has its duration extended to reach the next valid location within
    ' the thresholds. Invalid locations never become prevLocation, and the chain runs on across
    ' track boundaries.
    For Each track As CalmerenTrack In tracks
      For Each location As CalmerenLocation In track
        If Not prevLocation Is Nothing AndAlso (prevLocation.IsValid And location.IsValid And prevLocation.Stopped) Then
          extlatitude = prevLocation.Latitude
          extlongitude = prevLocation.Longitude
          'If the distance between
          'stops is less than LatThreshold then group it
          'or if the distance between
          'stops is less than LongThreshold then group it
          If System.Math.Abs(location.Latitude - extlatitude) <= LatThreshold And _
             System.Math.Abs(location.Longitude - extlongitude) <= LongThreshold Then
            prevLocation.setDuration(CType(DateDiff(DateInterval.Minute, prevLocation.DateTime, location.DateTime), Integer), True)
          End If
        End If
        locations.Add(location, True)
        If location.IsValid Then
          prevLocation = location
        End If
      Next
    Next

    Return locations
  End Function

  Public Sub CopyMetaData(ByVal locations As CalmerenLocations)
    DateFormat = locations.DateFormat
    TimeFormat = locations.TimeFormat
    LatLongUnit = locations.LatLongUnit
    SpeedUnit = locations.SpeedUnit
    CourseUnit = locations.CourseUnit
    AltitudeUnit = locations.AltitudeUnit
    DurationUnit = locations.DurationUnit
    TemperatureUnit = locations.TemperatureUnit
    UseLocalTimeZone = locations.UseLocalTimeZone
    UTCOffset = locations.UTCOffset
    AutoAdjustForDaylightSavings = locations.AutoAdjustForDaylightSavings
    DateTimeSecondsVisible = locations.DateTimeSecondsVisible
    MapLink = locations.MapLink
    DeviceName = locations.DeviceName
    SoftwareVersion = locations.SoftwareVersion
    SoftwareName = locations.SoftwareName
    DownloadDate = locations.DownloadDate
    FirmwareVersion = locations.FirmwareVersion
    ProductName = locations.ProductName
  End Sub

  ''' <summary>
  ''' Copies display settings only; device and software details are left unchanged.
  ''' </summary>
  Public Sub CopyMetaData(ByVal location As CalmerenLocation)
    DateFormat = location.DateFormat
    TimeFormat = location.TimeFormat
    LatLongUnit = location.LatLongUnit
    SpeedUnit = location.SpeedUnit
    CourseUnit = location.CourseUnit
    AltitudeUnit = location.AltitudeUnit
    DurationUnit = location.DurationUnit
    TemperatureUnit = location.TemperatureUnit
    UseLocalTimeZone = location.UseLocalTimeZone
    UTCOffset = location.UTCOffset
    AutoAdjustForDaylightSavings = location.AutoAdjustForDaylightSavings
    MapLink = location.MapLink
    DateTimeSecondsVisible = location.DateTimeSecondsVisible
  End Sub

  Public Property UseLocalTimeZone() As Boolean
    Get
      Return bUseLocalTimeZone
    End Get
    Set(ByVal Value As Boolean)
      bUseLocalTimeZone = Value
    End Set
  End Property

  Public Property AutoAdjustForDaylightSavings() As Boolean
    Get
      Return bAutoAdjustForDaylightSavings
    End Get
    Set(ByVal Value As Boolean)
      bAutoAdjustForDaylightSavings = Value
    End Set
  End Property

  Public Property UTCOffset() As TimeSpan
    Get
      Return tsUTCOffset
    End Get
    Set(ByVal Value As TimeSpan)
      tsUTCOffset = Value
    End Set
  End Property

  Private Function GetFilePropertiesLength(ByVal bytes() As Byte) As Integer
    Dim tmpBytes() As Byte
    Dim num_of_bytes As Integer = 0
    Try

      ' property record example: ff 20 00 02 7c 00 00 00 
      '                      or  ff 20 00 02 a0 ff a0 ff

      'return -1 in that the bytes had a properties record but was invalid
      'return 0 if the bytes didn't have a properties record
      'if it has a properties record then
      '1. the first three bytes have to be: 255, 32, 0
      '2. the next four bytes are the number of records in the data, this should be the number of records
      '    that you expect to have in the file
      '3. return the number of expected records
      If bytes(0) = 255 And bytes(1) = 32 And bytes(2) = 0 And _
         bytes(bytes(1) + 1) = Calmeren.CheckSum(bytes) Then
        'return the number of 34 byte records we expect
        tmpBytes = New Byte(3) {}
        ' Bytes 3 to 6 hold the expected record count, read most significant byte first.
        Array.Copy(bytes, 3, tmpBytes, 0, 4)
        num_of_bytes = Me.BytesToInt(tmpBytes)
      Else
        'return 0 if there wasn't a properties record
        num_of_bytes = 0
      End If

    Catch ex As Exception
      'return -1 if the properties record could not be read
      num_of_bytes = -1
    End Try

    Return num_of_bytes
  End Function

  ''' <summary>
  ''' Big-endian: {0, 0, 1, 2} gives 258.
  ''' </summary>
  Private Function BytesToInt(ByVal bytes() As Byte) As Integer
    Dim value As Integer = 0

    For i As Integer = 0 To System.Math.Min(3, bytes.Length)
      value <<= 8
      value += bytes(i)
    Next
    Return value
  End Function

#Region "Calmeren Summary Info"

  Private tlMinDate As CalmerenLocation
  Private tlMaxDate As CalmerenLocation
  Private tlMaxSpeed As CalmerenLocation
  Private tlMaxDuration As CalmerenLocation
  Private tlMaxTemp As CalmerenLocation
  Private tlMinTemp As CalmerenLocation
  Private tlMaxRecordNumber As CalmerenLocation
  Private tlMinRecordNumber As CalmerenLocation

  Public ReadOnly Property PowerInterrupted() As Boolean
    Get
      Return bPowerInterrupted
    End Get
  End Property

  Public ReadOnly Property HasTemperature() As Boolean
    Get
      Return bHasTemperature
    End Get
  End Property

  ''' <summary>
  ''' These summary figures read references set by Add. On an empty list they throw
  ''' NullReferenceException.
  ''' </summary>
  Public ReadOnly Property MaxSpeed() As Integer
    Get
      Return CInt(tlMaxSpeed.GetSpeed(False))
    End Get
  End Property

  Public ReadOnly Property MaxDuration() As Integer
    Get
      Return tlMaxDuration.Duration
    End Get
  End Property

  Public ReadOnly Property MaxTemp() As Double
    Get
      Return CDbl(tlMaxTemp.GetTemperature(False))
    End Get
  End Property

  Public ReadOnly Property MinTemp() As Double
    Get
      Return CDbl(tlMinTemp.GetTemperature(False))
    End Get
  End Property

  Public ReadOnly Property MinDate() As Date
    Get
      Return tlMinDate.PreferredDateTime
    End Get
  End Property

  Public ReadOnly Property MaxDate() As Date
    Get
      Return tlMaxDate.PreferredDateTime
    End Get
  End Property

  Public ReadOnly Property MinRecordNumber() As Integer
    Get
      Return tlMinRecordNumber.RecordNumber
    End Get
  End Property

  Public ReadOnly Property MaxRecordNumber() As Integer
    Get
      Return tlMaxRecordNumber.RecordNumber
    End Get
  End Property

  Private bPowerInterrupted As Boolean
  Private iPowerOnRecordCount As Integer
  Protected bPowerOnAsFirst As Boolean
  Private bHasTemperature As Boolean

  Public ReadOnly Property PowerOnAsFirst() As Boolean
    Get
      Return bPowerOnAsFirst
    End Get
  End Property

#Region "Photos"
  ''' <summary>
  ''' Returns locations that have photos taken at them
  ''' </summary>
  Public Function GetPhotoLocations() As CalmerenLocations
    Dim photoLocations As New CalmerenLocations
    photoLocations.CopyMetaData(Me)

    For Each location As CalmerenLocation In Me.InnerList
      If location.PhotoPaths.Count > 0 Then
        photoLocations.Add(location.Clone, False)
      End If
    Next

    Return photoLocations
  End Function

  Public Function GetPhotoNames() As List(Of String)
    Dim photoNames As New List(Of String)

    For Each location As CalmerenLocation In Me.InnerList
      For i As Integer = 0 To location.PhotoPaths.Count - 1
        ' Duplicates are found by exact string match, and only paths to existing files are kept.
        If Not photoNames.Contains(location.PhotoPaths(i)) AndAlso _
           System.IO.File.Exists(location.PhotoPaths(i)) Then
          If Not (location.PhotoPaths(i) = "") Then
            photoNames.Add(location.PhotoPaths(i))
          End If
        End If
      Next
    Next

    Return photoNames
  End Function

  Public Function GetPhotosSizeBytes() As Long
    Dim size As Long = 0
    Dim photoNames As List(Of String) = GetPhotoNames()

    ' A file removed after GetPhotoNames checked it throws FileNotFoundException here.
    For i As Integer = 0 To photoNames.Count - 1
      Dim info As New IO.FileInfo(photoNames(i))
      size += info.Length
    Next

    Return size
  End Function

  Public Shared Function GetPhotoNames(ByVal locations As CalmerenLocations()) As List(Of String)
    Dim photoNames As New List(Of String)

    For i As Integer = 0 To locations.Length - 1
      For j As Integer = 0 To locations(i).Count - 1
        For k As Integer = 0 To locations(i).Item(j).PhotoPaths.Count - 1
          If Not photoNames.Contains(locations(i).Item(j).PhotoPaths(k)) AndAlso _
             System.IO.File.Exists(locations(i).Item(j).PhotoPaths(k)) Then
            If Not (locations(i).Item(j).PhotoPaths(k) = "") Then
              photoNames.Add(locations(i).Item(j).PhotoPaths(k))
            End If
          End If
        Next
      Next
    Next

    Return photoNames
  End Function
#End Region

  Private dLatitudeBoundNorth As Double
  Private dLatitudeBoundSouth As Double
  Private dLongitudeBoundEast As Double
  Private dLongitudeBoundWest As Double

  Public ReadOnly Property LatitudeBoundNorth() As Double
    Get
      Return dLatitudeBoundNorth
    End Get
  End Property

  Public ReadOnly Property LatitudeBoundSouth() As Double
    Get
      Return dLatitudeBoundSouth
    End Get
  End Property

  Public ReadOnly Property LongitudeBoundEast() As Double
    Get
      Return dLongitudeBoundEast
    End Get
  End Property

  Public ReadOnly Property LongitudeBoundWest() As Double
    Get
      Return dLongitudeBoundWest
    End Get
  End Property

  Public Sub SortAscending()
    ' The list is rebuilt through Add, so First, Last, the power-interruption flag and the
    ' estimated seconds are worked out again in the new order. The bounds and min/max figures are
    ' not reset, but re-adding the same locations gives the same values.
    Dim tmpList As ArrayList = CType(InnerList.Clone(), ArrayList)
    tmpList.Sort(New CalmerenLocation.CalmerenLocationComparer())

    InnerList.Clear()
    bPowerInterrupted = False
    iPowerOnRecordCount = 0
    lFirstLocation = Nothing
    lLastLocation = Nothing
    For i As Integer = 0 To tmpList.Count - 1
      Add(CType(tmpList.Item(i), CalmerenLocation), True)
    Next
  End Sub

  Public Property DateTimeSecondsVisible() As Boolean
    Get
      Return bSecondsVisible
    End Get
    Set(ByVal Value As Boolean)
      bSecondsVisible = Value
    End Set
  End Property
#End Region

End Class
