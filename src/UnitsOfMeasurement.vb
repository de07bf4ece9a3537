''' <summary>
''' The units a location's figures are shown in. The logger records degrees, metres, km/h, degrees
''' true, minutes and degrees Celsius; the formatters of CalmerenLocation convert from those.
''' </summary>
Public Class UnitsOfMeasurement

    Public Enum LatLongUnit
        DecimalDegrees
        DegreesMinutesSeconds
    End Enum

    Public Enum SpeedUnit
        KilometersPerHour
        MilesPerHour
    End Enum

    Public Enum CourseUnit
        Degrees
        CompassPoints
    End Enum

    Public Enum AltitudeUnit
        Meters
        Feet
    End Enum

    Public Enum DurationUnit
        Minutes
        Hours
    End Enum

    Public Enum TemperatureUnit
        Celsius
        Fahrenheit
    End Enum

End Class

Partial Public Class CalmerenLocations

    ''' <summary>
    ''' The units the logger records in, with ISO dates and 24-hour times.
    ''' </summary>
    Private Sub DefaultUnits()
        sDateFormat = "yyyy-MM-dd"
        sTimeFormat = "HH:mm"
        eLatLongUnit = UnitsOfMeasurement.LatLongUnit.DecimalDegrees
        eSpeedUnit = UnitsOfMeasurement.SpeedUnit.KilometersPerHour
        eCourseUnit = UnitsOfMeasurement.CourseUnit.Degrees
        eAltitudeUnit = UnitsOfMeasurement.AltitudeUnit.Meters
        eDurationUnit = UnitsOfMeasurement.DurationUnit.Minutes
        eTempUnit = UnitsOfMeasurement.TemperatureUnit.Celsius
        mlMapLink = CalmerenLocation.InternetMapLink.None
    End Sub

End Class
