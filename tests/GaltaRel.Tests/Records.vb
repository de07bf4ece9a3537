''' <summary>
''' Makes record frames in the layout written at the top of CalmerenLocation.
''' </summary>
Public Module Records

    ''' <summary>
    ''' Flag bits for byte 10; Frame adds the sign bits 16, 32 and 64 on top of these.
    ''' </summary>
    Public Const POWER_ON As Byte = 1
    Public Const POWER_OFF As Byte = 2
    Public Const FAST_TRACK As Byte = 4
    Public Const END_OF_TRACK As Byte = 8
    ''' <summary>
    ''' Frame writes this value to byte 28 as 64, which no real temperature maps to.
    ''' </summary>
    Public Const NO_TEMPERATURE As Integer = 64
    Public ReadOnly T0 As New Date(2026, 7, 4, 10, 0, 0)

    ''' <summary>
    ''' Returns the time the given number of minutes after T0.
    ''' </summary>
    Public Function At(ByVal minutes As Integer) As Date
        Return T0.AddMinutes(minutes)
    End Function

    ''' <summary>
    ''' latitude and longitude in degrees, time in UTC to the minute.
    ''' </summary>
    Public Function Frame(ByVal number As Integer, ByVal time As Date, Optional ByVal latitude As Double = 0, Optional ByVal longitude As Double = 0,
                          Optional ByVal duration As Integer = 0, Optional ByVal flags As Byte = 0, Optional ByVal speed As Integer = 0,
                          Optional ByVal altitude As Integer = 0, Optional ByVal course As Integer = 0, Optional ByVal temperature As Integer = 20,
                          Optional ByVal signal As Byte = 7, Optional ByVal command As Byte = &H81) As Byte()
        ' Holds 34 bytes; bytes 29 to 32 are left at zero.
        Dim f(33) As Byte
        f(0) = &HFF
        f(1) = 32
        f(2) = command
        Put(f, 3, 2, number)
        f(5) = time.Year - 2000
        f(6) = time.Month
        f(7) = time.Day
        f(8) = time.Hour
        f(9) = time.Minute
        f(10) = flags Or If(latitude < 0, 16, 0) Or If(longitude < 0, 32, 0) Or If(altitude < 0, 64, 0)
        ' The value is in units of 1/600000 degree, so 52.5 degrees is written as 31500000.
        Put(f, 11, 4, CInt(Math.Abs(latitude) * 600000))
        Put(f, 15, 4, CInt(Math.Abs(longitude) * 600000))
        Put(f, 19, 2, Math.Abs(altitude))
        Put(f, 21, 2, speed)
        Put(f, 23, 2, course)
        f(25) = signal
        Put(f, 26, 2, duration)
        ' Zero maps to 0, negative values to 64 plus the value (-5 gives 59), and other values to
        ' 128 minus the value (20 gives 108).
        f(28) = If(temperature = 0, 0, If(temperature < 0, 64 + temperature, If(temperature = NO_TEMPERATURE, 64, 128 - temperature)))
        ' This is set after every other byte so that it is computed over the finished frame.
        f(33) = GaltaRel.Calmeren.CheckSum(f)
        Return f
    End Function

    ''' <summary>
    ''' Writes the value big-endian, seven bits per byte, so the top bit stays clear; 300 in two
    ''' bytes gives 2 and then 44.
    ''' </summary>
    Private Sub Put(ByVal f As Byte(), ByVal index As Integer, ByVal count As Integer, ByVal value As Integer)
        For i As Integer = index + count - 1 To index Step -1
            f(i) = CByte(value And 127)
            value >>= 7
        Next
    End Sub

    ''' <summary>
    ''' Concatenates the frames in the order they are given.
    ''' </summary>
    Public Function Join(ByVal ParamArray frames As Byte()()) As Byte()
        Return frames.SelectMany(Function(f) f).ToArray()
    End Function

    Public Function Parse(ByVal ParamArray frames As Byte()()) As GaltaRel.CalmerenLocations
        Dim locations As New GaltaRel.CalmerenLocations
        locations.Add(Join(frames), False)
        Return locations
    End Function

End Module
