Public Enum CalmerenState
    UNOPEN
    OPEN
    CLOSED
End Enum

Public Enum CalmerenPowerMode
    FULL_POWER
    POWER_SAVE
    POWER_OFF
    POWER_OFF_LED
End Enum

''' <summary>
''' The logger's clock as GetCurrentDateTime reads it: the type byte of the reply and the date.
''' </summary>
Public Class CalmerenDateTime

    Private bDateType As Byte
    Private dtDateTime As Date

    Public Sub New(ByVal dateType As Byte, ByVal dateTime As Date)
        bDateType = dateType
        dtDateTime = dateTime
    End Sub

    Public ReadOnly Property DateType() As Byte
        Get
            Return bDateType
        End Get
    End Property

    Public ReadOnly Property DateTime() As Date
        Get
            Return dtDateTime
        End Get
    End Property

End Class
