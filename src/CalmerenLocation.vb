''' <summary>
''' One logged record, decoded from its whole frame. Every byte inside a frame keeps bit 7 clear,
''' so FF only ever starts one. The frame is 34 bytes:
''' byte  0      FF
''' byte  1      32, the frame's length less 2
''' byte  2      the command the frame answers: 81 (download) or 8C (current location)
''' bytes 3-4    record number, two 7-bit bytes, most significant first (as Calmeren.toUSHORT)
''' bytes 5-9    year after 2000, month, day, hour and minute, in UTC
''' byte  10     flags: bit 0 power on, bit 1 power off, bit 2 fast track, bit 3 end of track,
'''              bit 4 south latitude, bit 5 west longitude, bit 6 below sea level
''' bytes 11-14  latitude and bytes 15-18 longitude, whole counts of 1/10000 minute, four 7-bit
'''              bytes each, most significant first
''' bytes 19-20  altitude (m), 21-22 speed (km/h), 23-24 course (degrees true): two 7-bit bytes each
''' byte  25     signal, the satellites in use
''' bytes 26-27  duration, the minutes spent at the location, two 7-bit bytes
''' byte  28     temperature (degrees C) as Calmeren.toCHAR encodes it; 64 means no reading
''' bytes 29-32  unused, 0
''' byte  33     checksum, the XOR of bytes 1 to 32 (Calmeren.CheckSum)
''' </summary>
Public Class CalmerenLocation
    Implements ICloneable

    Public Const MIN_TEMP As Integer = -40
    Public Const MAX_TEMP As Integer = 60

    Public Enum PowerState
        None
        [On]
        Off
    End Enum

    Public Enum InternetMapLink
        None
        GoogleMaps
        OpenStreetMap
    End Enum

    Private iRecordNumber As Integer
    Private dtDateTime As Date
    Private iEstimatedSeconds As Integer
    Private iLatitude As Integer
    Private iLongitude As Integer
    Private iAltitude As Integer
    Private iSpeed As Integer
    Private iCourse As Integer
    Private iSignal As Integer
    Private iDuration As Integer
    Private iTemperature As Integer
    Private ePowerChange As PowerState
    Private bFastTrack As Boolean
    Private bEndOfTrack As Boolean
    Private bValid As Boolean
    Private lPhotoPaths As New List(Of String)

    Private sDateFormat As String
    Private sTimeFormat As String
    Private eLatLongUnit As UnitsOfMeasurement.LatLongUnit
    Private eSpeedUnit As UnitsOfMeasurement.SpeedUnit
    Private eCourseUnit As UnitsOfMeasurement.CourseUnit
    Private eAltitudeUnit As UnitsOfMeasurement.AltitudeUnit
    Private eDurationUnit As UnitsOfMeasurement.DurationUnit
    Private eTempUnit As UnitsOfMeasurement.TemperatureUnit
    Private bUseLocalTimeZone As Boolean
    Private tsUTCOffset As TimeSpan
    Private bAutoAdjustForDaylightSavings As Boolean
    Private mlMapLink As InternetMapLink
    Private bSecondsVisible As Boolean

    ''' <summary>
    ''' Decodes the frame that starts at StartIndex. A frame shorter than 34 bytes raises
    ''' IndexOutOfRangeException; any other fault leaves IsValid False.
    ''' </summary>
    Public Sub New(ByVal record As Byte(), ByVal IsCurrentLocation As Boolean, ByVal StartIndex As Integer)
        Dim frame(33) As Byte
        Dim flags As Byte
        Dim i As Integer

        For i = 0 To 33
            frame(i) = record(StartIndex + i)
        Next
        bValid = frame(0) = &HFF And frame(1) = 32 And frame(2) = IIf(IsCurrentLocation, &H8C, &H81) And _
                 frame(33) = Calmeren.CheckSum(frame)
        For i = 3 To 32
            bValid = bValid And (frame(i) < 128)
        Next

        iRecordNumber = From7Bit(frame, 3, 2)
        flags = frame(10)
        If frame(6) >= 1 And frame(6) <= 12 And frame(8) < 24 And frame(9) < 60 AndAlso _
           (frame(7) >= 1 And frame(7) <= Date.DaysInMonth(2000 + frame(5), frame(6))) Then
            dtDateTime = New Date(2000 + frame(5), frame(6), frame(7), frame(8), frame(9), 0)
        Else
            dtDateTime = Date.MinValue
            bValid = False
        End If
        iLatitude = From7Bit(frame, 11, 4) * IIf((flags And 16) = 0, 1, -1)
        iLongitude = From7Bit(frame, 15, 4) * IIf((flags And 32) = 0, 1, -1)
        iAltitude = From7Bit(frame, 19, 2) * IIf((flags And 64) = 0, 1, -1)
        iSpeed = From7Bit(frame, 21, 2)
        iCourse = From7Bit(frame, 23, 2)
        iSignal = frame(25)
        iDuration = From7Bit(frame, 26, 2)
        ' The reverse of toCHAR: 1 to 63 are negative, 65 to 127 positive.
        If frame(28) = 0 Then
            iTemperature = 0
        ElseIf frame(28) < 64 Then
            iTemperature = frame(28) - 64
        Else
            iTemperature = 128 - frame(28)
        End If

        If (flags And 1) <> 0 Then
            ePowerChange = PowerState.On
        ElseIf (flags And 2) <> 0 Then
            ePowerChange = PowerState.Off
        Else
            ePowerChange = PowerState.None
        End If
        bFastTrack = (flags And 4) <> 0
        bEndOfTrack = (flags And 8) <> 0

        bValid = bValid And Math.Abs(iLatitude) <= 90 * 600000 And Math.Abs(iLongitude) <= 180 * 600000 And iCourse < 360
    End Sub

    Private Shared Function From7Bit(ByVal frame As Byte(), ByVal index As Integer, ByVal count As Integer) As Integer
        Dim value As Integer = 0
        For i As Integer = index To index + count - 1
            value = value * 128 + (frame(i) And 127)
        Next
        Return value
    End Function

#Region "Logged values"

    Public ReadOnly Property RecordNumber() As Integer
        Get
            Return iRecordNumber
        End Get
    End Property

    ''' <summary>
    ''' The logged time, to the minute, in UTC.
    ''' </summary>
    Public ReadOnly Property DateTime() As Date
        Get
            Return dtDateTime
        End Get
    End Property

    Public ReadOnly Property DateTimeUTC() As Date
        Get
            Return Date.SpecifyKind(dtDateTime, DateTimeKind.Utc)
        End Get
    End Property

    ''' <summary>
    ''' The seconds CalmerenLocations.Add estimates for readings that share one logged minute.
    ''' </summary>
    Public Property DateTimeEstimatedSeconds() As Integer
        Get
            Return iEstimatedSeconds
        End Get
        Set(ByVal Value As Integer)
            iEstimatedSeconds = Value
        End Set
    End Property

    Public ReadOnly Property DateTimeEstimate() As Date
        Get
            Return DateTimeUTC.AddSeconds(iEstimatedSeconds)
        End Get
    End Property

    ''' <summary>
    ''' The estimated time in the machine's time zone when UseLocalTimeZone is set; otherwise moved
    ''' by UTCOffset, plus an hour where AutoAdjustForDaylightSavings is set and that time falls in
    ''' daylight saving time.
    ''' </summary>
    Public ReadOnly Property PreferredDateTime() As Date
        Get
            If bUseLocalTimeZone Then
                Return DateTimeEstimate.ToLocalTime()
            End If
            Dim preferred As Date = Date.SpecifyKind(DateTimeEstimate.Add(tsUTCOffset), DateTimeKind.Unspecified)
            If bAutoAdjustForDaylightSavings AndAlso TimeZoneInfo.Local.IsDaylightSavingTime(preferred) Then
                preferred = preferred.AddHours(1)
            End If
            Return preferred
        End Get
    End Property

    ''' <summary>
    ''' Degrees, north and east positive.
    ''' </summary>
    Public ReadOnly Property Latitude() As Double
        Get
            Return iLatitude / 600000
        End Get
    End Property

    Public ReadOnly Property Longitude() As Double
        Get
            Return iLongitude / 600000
        End Get
    End Property

    ''' <summary>
    ''' Metres above sea level.
    ''' </summary>
    Public ReadOnly Property Altitude() As Integer
        Get
            Return iAltitude
        End Get
    End Property

    ''' <summary>
    ''' km/h.
    ''' </summary>
    Public ReadOnly Property Speed() As Integer
        Get
            Return iSpeed
        End Get
    End Property

    ''' <summary>
    ''' Degrees true.
    ''' </summary>
    Public ReadOnly Property Course() As Integer
        Get
            Return iCourse
        End Get
    End Property

    Public ReadOnly Property Signal() As Integer
        Get
            Return iSignal
        End Get
    End Property

    ''' <summary>
    ''' Minutes spent at the location.
    ''' </summary>
    Public ReadOnly Property Duration() As Integer
        Get
            Return iDuration
        End Get
    End Property

    ''' <summary>
    ''' Degrees C; outside MIN_TEMP to MAX_TEMP when the logger has no reading.
    ''' </summary>
    Public ReadOnly Property Temperature() As Integer
        Get
            Return iTemperature
        End Get
    End Property

    Public ReadOnly Property PowerChange() As PowerState
        Get
            Return ePowerChange
        End Get
    End Property

    Public ReadOnly Property IsPowerOn() As Boolean
        Get
            Return ePowerChange = PowerState.On
        End Get
    End Property

    Public ReadOnly Property FastTrack() As Boolean
        Get
            Return bFastTrack
        End Get
    End Property

    Public ReadOnly Property EndOfTrack() As Boolean
        Get
            Return bEndOfTrack
        End Get
    End Property

    ''' <summary>
    ''' The frame, its checksum and its fields make sense.
    ''' </summary>
    Public ReadOnly Property IsValid() As Boolean
        Get
            Return bValid
        End Get
    End Property

    Public ReadOnly Property PhotoPaths() As List(Of String)
        Get
            Return lPhotoPaths
        End Get
    End Property

    Public Function Stopped(Optional ByVal minutes As Integer = 1) As Boolean
        Return iDuration >= minutes
    End Function

    Public Sub setDate(ByVal value As Date)
        dtDateTime = value
    End Sub

    ''' <summary>
    ''' Sets the minutes spent at the location. Unless AllowShorter is set, a shorter duration than
    ''' the present one is ignored.
    ''' </summary>
    Public Sub setDuration(ByVal minutes As Integer, ByVal AllowShorter As Boolean)
        If AllowShorter Or minutes > iDuration Then
            iDuration = minutes
        End If
    End Sub

    Public Function Clone() As Object Implements ICloneable.Clone
        Dim location As CalmerenLocation = CType(MemberwiseClone(), CalmerenLocation)
        location.lPhotoPaths = New List(Of String)(lPhotoPaths)
        Return location
    End Function

#End Region

#Region "Formatting"

    Public Function GetLatitude() As String
        Return GetLatLong(iLatitude, "N", "S")
    End Function

    Public Function GetLongitude() As String
        Return GetLatLong(iLongitude, "E", "W")
    End Function

    Private Function GetLatLong(ByVal value As Integer, ByVal positive As String, ByVal negative As String) As String
        Dim hemisphere As String = IIf(value < 0, negative, positive)
        Dim geodetic As New GeodeticLatLong(Math.Abs(value), 2)

        If eLatLongUnit = UnitsOfMeasurement.LatLongUnit.DegreesMinutesSeconds Then
            Return geodetic.getWholeDegrees & "° " & geodetic.getWholeMinutes & "' " & _
                   Format(geodetic.getDecimalSeconds, "0.00") & """ " & hemisphere
        End If
        Return Format(Math.Abs(value) / 600000, "0.000000") & "° " & hemisphere
    End Function

    Public Function GetGeodeticLatitude() As GeodeticLatLong
        Return New GeodeticLatLong(iLatitude, 6)
    End Function

    Public Function GetGeodeticLongitude() As GeodeticLatLong
        Return New GeodeticLatLong(iLongitude, 6)
    End Function

    Public Function GetAltitude(ByVal ShowUnit As Boolean) As String
        If eAltitudeUnit = UnitsOfMeasurement.AltitudeUnit.Feet Then
            Return Format(iAltitude / 0.3048, "0") & IIf(ShowUnit, " ft", "")
        End If
        Return iAltitude & IIf(ShowUnit, " m", "")
    End Function

    Public Function GetSpeed(ByVal ShowUnit As Boolean) As String
        If eSpeedUnit = UnitsOfMeasurement.SpeedUnit.MilesPerHour Then
            Return Format(iSpeed / 1.609344, "0") & IIf(ShowUnit, " mph", "")
        End If
        Return iSpeed & IIf(ShowUnit, " km/h", "")
    End Function

    Public Function GetTemperature(ByVal ShowUnit As Boolean) As String
        If eTempUnit = UnitsOfMeasurement.TemperatureUnit.Fahrenheit Then
            Return Format(iTemperature * 9 / 5 + 32, "0.#") & IIf(ShowUnit, " °F", "")
        End If
        Return iTemperature & IIf(ShowUnit, " °C", "")
    End Function

    Public Function GetCourse() As String
        If eCourseUnit = UnitsOfMeasurement.CourseUnit.CompassPoints Then
            Return New String() {"N", "NE", "E", "SE", "S", "SW", "W", "NW"}(CInt(Math.Floor((iCourse + 22.5) / 45)) Mod 8)
        End If
        Return iCourse & "°"
    End Function

#End Region

#Region "Display settings"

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

    Public Property CourseUnit() As UnitsOfMeasurement.CourseUnit
        Get
            Return eCourseUnit
        End Get
        Set(ByVal Value As UnitsOfMeasurement.CourseUnit)
            eCourseUnit = Value
        End Set
    End Property

    Public Property AltitudeUnit() As UnitsOfMeasurement.AltitudeUnit
        Get
            Return eAltitudeUnit
        End Get
        Set(ByVal Value As UnitsOfMeasurement.AltitudeUnit)
            eAltitudeUnit = Value
        End Set
    End Property

    Public Property DurationUnit() As UnitsOfMeasurement.DurationUnit
        Get
            Return eDurationUnit
        End Get
        Set(ByVal Value As UnitsOfMeasurement.DurationUnit)
            eDurationUnit = Value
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

    Public Property UseLocalTimeZone() As Boolean
        Get
            Return bUseLocalTimeZone
        End Get
        Set(ByVal Value As Boolean)
            bUseLocalTimeZone = Value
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

    Public Property AutoAdjustForDaylightSavings() As Boolean
        Get
            Return bAutoAdjustForDaylightSavings
        End Get
        Set(ByVal Value As Boolean)
            bAutoAdjustForDaylightSavings = Value
        End Set
    End Property

    Public Property MapLink() As InternetMapLink
        Get
            Return mlMapLink
        End Get
        Set(ByVal Value As InternetMapLink)
            mlMapLink = Value
        End Set
    End Property

    Public Property DateTimeSecondsVisible() As Boolean
        Get
            Return bSecondsVisible
        End Get
        Set(ByVal Value As Boolean)
            bSecondsVisible = Value
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Orders locations by logged time, then by record number.
    ''' </summary>
    Public Class CalmerenLocationComparer
        Implements IComparer

        Public Function Compare(ByVal x As Object, ByVal y As Object) As Integer Implements IComparer.Compare
            Dim result As Integer = Date.Compare(CType(x, CalmerenLocation).DateTime, CType(y, CalmerenLocation).DateTime)
            If result = 0 Then
                result = CType(x, CalmerenLocation).RecordNumber.CompareTo(CType(y, CalmerenLocation).RecordNumber)
            End If
            Return result
        End Function
    End Class

End Class
