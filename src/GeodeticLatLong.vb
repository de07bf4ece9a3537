''' <summary>
''' A latitude or longitude held as a signed count of 1/600000 degree (1/10000 minute), the unit
''' the logger records and EXIF.GetGeodetic adds up. DecimalPlaces is how many decimals of the
''' seconds EXIF.GetBytes keeps.
''' </summary>
Public Class GeodeticLatLong

    Private lGeodeticValue As Long
    Private iDecimalPlaces As Integer

    Public Sub New(ByVal value As Long, ByVal decimalPlaces As Integer)
        lGeodeticValue = value
        iDecimalPlaces = decimalPlaces
    End Sub

    Public ReadOnly Property geodeticValue() As Long
        Get
            Return lGeodeticValue
        End Get
    End Property

    Public ReadOnly Property DecimalPlaces() As Integer
        Get
            Return iDecimalPlaces
        End Get
    End Property

    ''' <summary>
    ''' The parts keep the value's sign: -27302500 is -45 degrees, -30 minutes, -15 seconds.
    ''' </summary>
    Public Function getWholeDegrees() As Long
        Return lGeodeticValue \ 600000
    End Function

    Public Function getWholeMinutes() As Long
        Return (lGeodeticValue Mod 600000) \ 10000
    End Function

    Public Function getDecimalSeconds() As Double
        Return (lGeodeticValue Mod 10000) * 60 / 10000
    End Function

End Class
