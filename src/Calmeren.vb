' Drives one serial-attached data logger over a byte-framed command protocol. Open finds the unit
' by serial number, opens it by serial number and configures the link, then sets State to OPEN;
' Close releases the handle. Every query or setting builds a frame of 0xFF, a count byte, an
' opcode, data and a trailing XOR checksum. It sends the frame through SendCommand, checks the
' reply with ValidateCommand and decodes fixed byte positions. Many decoders first call
' GetFirmwareVersion because capacity, battery and power-mode meanings depend on the firmware
' major or minor number.
Imports System.Threading

Public Class Calmeren

    ''' <summary>
    ''' Shared by every instance and created signalled, so the first WaitOne passes at once and the
    ''' event then resets until Set is called.
    ''' </summary>
    Public Shared DeviceAccess As New AutoResetEvent(True)

    Private tsState As CalmerenState
    Private Const MAX_DEVICE_NAME_LENGTH As Integer = 20
    Private Const SHORT_WAIT_MS As Integer = 10
    Private Const MEDIUM_WAIT_MS As Integer = 1000
    Private Const LONG_WAIT_MS As Integer = 3000
    ''' <summary>
    ''' Four-byte acknowledge frame: count 2, opcode 0xA0 and checksum 0xA2, which is 0x02 XOR 0xA0.
    ''' Acknowledge sends it, and GetLocations expects it at the end of a download.
    ''' </summary>
    Private ACK As Byte() = New Byte() {&HFF, 2, &HA0, &HA2}
    Private NAK As Byte() = New Byte() {&HFF, 2, &HA1, &HA3}
    Private sSerialNumber As String

    'for identifying which device
    Private iDeviceHandle As Integer
    ''' <summary>
    ''' Overwritten with a new event handle on every WaitForReceive call.
    ''' </summary>
    Private hEvent As Integer

    'track progress of downloading
    Public readCount As Integer = 0

    ''' <summary>
    ''' Expressed in the caller's units. SetRecordMode maps 110 to the device value (110 - 75) / 5 =
    ''' 7.
    ''' </summary>
    Public Shared ReadOnly Property DEFAULT_GPS_WOBBLE() As Integer
        Get
            Return 110
        End Get
    End Property

    ''' <summary>
    ''' Sent unchanged as the sensitivity byte, inside the 0 to 127 range that SetRecordMode
    ''' accepts.
    ''' </summary>
    Public Shared ReadOnly Property DEFAULT_SENSITIVITY() As Integer
        Get
            Return 20
        End Get
    End Property


#Region "Device Communication"

    ''' <summary>
    ''' A new instance holds no handle until Open succeeds.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        State = CalmerenState.UNOPEN
    End Sub

    ''' <summary>
    ''' Scans the attached devices in index order and stops at the first whose serial number equals
    ''' the fixed string. It opens that device by serial number and applies the link settings, and
    ''' sets State to OPEN only after every step succeeds. A failed open or setup throws, and State
    ''' keeps its previous value.
    ''' </summary>
    Public Sub Open()

        Dim ftStatus As Integer
        Dim iDeviceIndex As Integer
        Dim ftHandle As Integer
        Dim deviceFound As Boolean = False

        'get the number of devices
        ftStatus = GetFTDeviceCount()

        ' When the count call returns zero the method returns quietly, leaving State unchanged and
        ' no handle stored.
        If ftStatus = 0 Then
            Exit Sub
        End If

        'search for the devices
        For iDeviceIndex = 0 To FT_Device_Count - 1
            ' A non-zero status at any index goes through CheckStatus, which throws for the codes
            ' it knows and ends the search.
            ftStatus = GetFTDeviceSerialNumber(iDeviceIndex)

            If ftStatus <> 0 Then
                CheckStatus(ftStatus)
            End If

            If FT_Serial_Number = "TS755401" Then
                deviceFound = True
                Exit For
            End If
        Next iDeviceIndex

        ' Reached when no index matched, including when the loop ran zero times.
        If deviceFound = False Then
            Throw New CalmerenException.DeviceNotFoundException("No Calmerens are currently connected.")
        End If

        sSerialNumber = FT_Serial_Number

        ' Opens by the serial number just copied into sSerialNumber, so Handle and SerialNumber
        ' describe the same device.
        ftStatus = FT_OpenBySerialNumber(SerialNumber, FT_OPEN_BY_SERIAL_NUMBER, ftHandle)
        CheckStatus(ftStatus)

        iDeviceHandle = ftHandle

        ' A failed setup step closes the handle again before the failure is thrown.
        Try
            InitializeDevice()
        Catch ex As Exception
            FT_Close(iDeviceHandle)
            Throw ex
        End Try

        ' Set only after InitializeDevice returns, so an OPEN state implies the baud rate,
        ' framing, flow control and timeouts were all applied.
        State = CalmerenState.OPEN

    End Sub

    ''' <summary>
    ''' Raw handle passed to every FT_ call. It keeps its last value after Close.
    ''' </summary>
    Public ReadOnly Property Handle() As Integer
        Get
            Return iDeviceHandle
        End Get
    End Property

    Public ReadOnly Property SerialNumber() As String
        Get
            Return sSerialNumber
        End Get
    End Property

    ''' <summary>
    ''' Closes the handle only when State is OPEN. From any other state it just marks the object
    ''' CLOSED.
    ''' </summary>
    Public Sub Close()

        If State = CalmerenState.OPEN Then
            Dim ftStatus As Integer = FT_Close(iDeviceHandle)
            ' After the message box, CheckStatus throws for any known failure code, which skips
            ' the assignment below and leaves State at OPEN.
            If ftStatus <> 0 Then
                MsgBox("Failed to close device.")
            End If
            CheckStatus(ftStatus)
        End If

        'close the handle
        State = CalmerenState.CLOSED

    End Sub

#End Region

#Region "Informational"

    ''' <summary>
    ''' Reads the number of stored locations with opcode 0x80. The reply must be exactly 6 bytes (FF
    ''' 04 80 MSB LSB SUM), and the two data bytes are combined as 7-bit digits by toUSHORT.
    ''' </summary>
    Public Function GetLocationCount() As Integer

        Dim commandBuffer As Byte()
        Dim commandHeader As Byte() = New Byte() {&HFF, 2, &H80, &H82}
        Dim response As Byte()

        commandBuffer = commandHeader
        response = SendCommand(commandBuffer, SHORT_WAIT_MS)
        ValidateCommand(response)

        'FF 04 80 MSB LSB SUM


        If response.Length = 6 Then
            If response(0) = &HFF And response(1) = 4 And response(2) = &H80 Then
                ' Example: MSB 0x01 and LSB 0x05 give 1 * 128 + 5 = 133.
                Return toUSHORT(response(3), response(4))
            Else
                Throw New CalmerenException.InvalidCommandStructureException
            End If
        Else
            Throw New CalmerenException.InvalidCommandStructureException
        End If

    End Function

    ''' <summary>
    ''' Capacity comes from the firmware major number only, which costs one round trip. Major 2
    ''' gives 4000, majors 3, 4 and 6 give 16000, and any other major gives 1.
    ''' </summary>
    Public Function GetMemoryCapacity() As Integer

        Select Case Math.Floor(GetFirmwareVersion())
            Case 2
                Return 4000
            Case 3, 4, 6
                Return 16000
            Case Else
                Return 1
        End Select

    End Function

    ''' <summary>
    ''' Returns the raw battery byte from a 5-byte reply (FF 03 84 level SUM). Scaling it to a
    ''' display range is left to the shared overload below.
    ''' </summary>
    Public Function GetBatteryLevel() As Integer

        Dim commandBuffer As Byte()
        Dim commandHeader As Byte() = New Byte() {&HFF, 2, &H84, &H86}
        Dim response As Byte()
        Dim firmwareVer As Decimal = GetFirmwareVersion()

        ' For firmware major 3 the battery command is never sent. Only the firmware query goes to
        ' the device, and -1 is returned.
        If Math.Floor(firmwareVer) = 3 Then
            'battery info for firmware 3 not yet functional
            Return -1
        End If

        commandBuffer = commandHeader
        response = SendCommand(commandBuffer, SHORT_WAIT_MS)
        ValidateCommand(response)

        ' The reply is validated before the length test, so a bad checksum throws
        ' InvalidCommandStructureCheckSumException rather than the plain structure exception.
        If response.Length = 5 Then
            If response(0) = &HFF And response(1) = 3 And response(2) = &H84 Then
                Return response(3)
            Else
                Throw New CalmerenException.InvalidCommandStructureException
            End If
        Else
            Throw New CalmerenException.InvalidCommandStructureException()
        End If

    End Function

    ''' <summary>
    ''' Scales a raw battery byte to 0..MaxValue. The step is the usable raw span divided by
    ''' MaxValue, and the "/" result is rounded when stored in the Integer step. A MaxValue of zero,
    ''' or a span that rounds to a zero step, leads to an infinite quotient that cannot convert to
    ''' Integer.
    ''' </summary>
    Public Shared Function GetBatteryLevel(ByVal dFirmwareVersion As Double, ByVal MaxValue As Integer, ByVal iBatteryLevel As Integer) As Integer

        Dim maxBatteryValue As Integer = 0
        Dim minBatteryValue As Integer = 0

        If Math.Floor(dFirmwareVersion) = 6 Then

            ' Throws on conversion when iBatteryLevel is outside 0 to 255, so -1 from the
            ' firmware-3 path of the instance method must not be passed here.
            Dim tmpBatValue As Byte = CType(iBatteryLevel, Byte)

            'Firmware version 6 (Calmeren Mini)
            tmpBatValue = (tmpBatValue << 2) >> 2

            ' The two shifts on a Byte drop bits 7 and 6, so only the low six bits, 0 to 63, are
            ' scaled. Example: raw 0x5F becomes 31.
            maxBatteryValue = 31
            minBatteryValue = 7

            ' With span 31 - 7 = 24 and MaxValue 5, the step is 24 / 5 = 4.8, stored as 5. Raw 31
            ' then yields (31 - 7) / 5 = 4.8, rounded to 5.
            Dim valueStep As Integer = ((maxBatteryValue - minBatteryValue) / MaxValue)

            Return Math.Round((tmpBatValue - minBatteryValue) / valueStep)

        ElseIf Math.Floor(dFirmwareVersion) = 3 Then
            'battery info for firmware 3 not yet functional
            Return -1
        Else
            'older trackwick firmware versions
            maxBatteryValue = 85
            minBatteryValue = 40

            ' For the older range the span is 85 - 40 = 45. MaxValue 5 gives a step of 9, so a raw
            ' 76 yields (76 - 40) / 9 = 4. A raw value below 40 yields a negative result.
            Dim valueStep As Integer = (maxBatteryValue - minBatteryValue) / MaxValue

            Return Math.Round((iBatteryLevel - minBatteryValue) / valueStep)
        End If

    End Function

    ''' <summary>
    ''' Reads the charge flag from bit 6 of the raw battery byte, which the scaling overload
    ''' discards. Any firmware major other than 6 returns False. On major 6 the firmware is queried
    ''' twice, once here and once inside GetBatteryLevel.
    ''' </summary>
    Public Function BatteryCharged() As Boolean

        Dim batteryStatus As Byte = 0

        If Math.Floor(GetFirmwareVersion()) = 6 Then
            batteryStatus = CType(GetBatteryLevel(), Byte)
            ' Shifting left 1 then right 7 within a Byte isolates bit 6. Example: 0x5F (0101 1111)
            ' becomes 1011 1110 and then 1, so the result is True.
            Return ((batteryStatus << 1) >> 7) = 1
        Else
            Return False
        End If

    End Function

#End Region

#Region "Changing State"

    Delegate Sub UpdateProgressMethod(ByVal value As Integer)

    ''' <summary>
    ''' Downloads all stored locations with opcode 0x81 using the progress overload of SendCommand
    ''' and a 50 ms quiet period. The whole reply is treated as raw data followed by a trailing ACK
    ''' frame; it gets no count or checksum validation. The ACK is stripped, and the data bytes are
    ''' returned.
    ''' </summary>
    Public Function GetLocations(ByVal UpdateProgress As UpdateProgressMethod) As Byte()

        Dim commandBuffer As Byte()
        Dim j As Long
        Dim commandHeader As Byte() = New Byte() {&HFF, 2, &H81, &H83}
        Dim response As Byte()
        ' Holds the last ACK.Length bytes of the reply so they can be compared with ACK.
        Dim ackBuffer(0 To ACK.Length - 1) As Byte

        commandBuffer = commandHeader
        response = SendCommand(commandBuffer, 50, UpdateProgress)

        If response.Length >= ACK.Length Then
            For j = 0 To ACK.Length - 1
                ' Copies the tail of the reply. With a 100-byte reply, j = 0 reads index 96 and j
                ' = 3 reads index 99.
                ackBuffer(j) = response(response.Length + (j - ACK.Length))
            Next

            If IsEqual(ACK, ackBuffer) = False Then
                Throw New CalmerenException.InvalidCommandStructureException
            End If

            ' Drops the trailing ACK. A reply that is only the ACK becomes an empty array.
            ReDim Preserve response(0 To response.Length - ACK.Length - 1)

            Return response
        Else
            Throw New CalmerenException.InvalidCommandStructureException
        End If

    End Function

    ''' <summary>
    ''' Writes a 1 to 20 character name with opcode 0x90 in a fixed 24-byte frame: FF, count 22,
    ''' opcode, 20 name bytes space-padded, checksum. It returns True only when the device replies
    ''' with the exact four-byte frame FF 02 90 92.
    ''' </summary>
    Public Function SetDeviceName(ByVal name As String) As Boolean

        Dim commandHeader As Byte() = New Byte() {&HFF, &H0, &H90, &H0}
        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H90, &H92}
        Dim response As Byte()
        Dim i As Integer

        'add room for the name to the command
        ReDim Preserve commandHeader(0 To commandHeader.Length - 1 + MAX_DEVICE_NAME_LENGTH)

        'throw an error if the name is smaller than 1 character or bigger than MAX_DEVICE_NAME_LENGTH characters
        If name.Length < 1 Or name.Length > MAX_DEVICE_NAME_LENGTH Then
            Throw New CalmerenException.InvalidParameterException("You must enter a name of length 1 to " & MAX_DEVICE_NAME_LENGTH & "characters")
        End If

        'set the number of data characters(count bytes plus null)
        commandHeader(1) = 22

        'get the ascii value for the characters inside the name
        For i = 1 To RTrim(name).Length
            ' Character i of the right-trimmed name lands at index i + 2, so "ABC" fills indices
            ' 3, 4 and 5.
            commandHeader(i + 2) = (Asc(Mid(RTrim(name), i, 1)) << 1 >> 1)
        Next

        ' Pads from the first unused name position through index 22, the byte before the checksum.
        ' For "ABC" that is indices 6 to 22. A name of only spaces trims to nothing and is sent as
        ' 20 spaces.
        For i = 3 + Left(RTrim(name), MAX_DEVICE_NAME_LENGTH).Length To commandHeader.Length - 2
            commandHeader(i) = 32
        Next

        ' The checksum goes in the last slot, index 23. It covers indices 1 to 22, so it must be
        ' computed after the name and padding are in place.
        commandHeader(commandHeader.Length - 1) = CheckSum(commandHeader)

        ' Uses a 200 ms quiet period for the reply.
        response = SendCommand(commandHeader, 200)
        ValidateCommand(response)
        Return IsEqual(commandBuffer, response)

    End Function

    ''' <summary>
    ''' Reads the name written by SetDeviceName. The reply must be 24 bytes with count 22 and opcode
    ''' 0x91, and the trailing spaces added by the padding are trimmed.
    ''' </summary>
    Public Function GetDeviceName(Optional ByVal ReplaceInvalidChars As Boolean = False) As String

        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H91, &H93}
        Dim retrievedName As String = ""
        Dim response As Byte()
        Dim i As Integer

        response = SendCommand(commandBuffer, SHORT_WAIT_MS)
        ValidateCommand(response)

        If response.Length = 24 Then
            If response(0) = &HFF And response(1) = 22 And response(2) = &H91 Then
                For i = 1 To MAX_DEVICE_NAME_LENGTH
                    ' Takes exactly the 20 name bytes at indices 3 to 22. The checksum at index 23
                    ' is not included.
                    retrievedName &= Chr(response(i + 2))
                Next i
                ' When requested, codes 0 to 31 and 127 to 255 are replaced with "~" after
                ' trimming.
                If ReplaceInvalidChars Then
                    Return GetValidXML(RTrim(retrievedName))
                Else
                    Return RTrim(retrievedName)
                End If

            Else
                Throw New CalmerenException.InvalidCommandStructureException
            End If
        Else
            Throw New CalmerenException.InvalidCommandStructureException
        End If

    End Function

    ''' <summary>
    ''' Sends the ACK frame and returns True only when the device answers with the identical four
    ''' bytes.
    ''' </summary>
    Public Function Acknowledge() As Boolean

        Dim response As Byte() = SendCommand(ACK, SHORT_WAIT_MS)
        ValidateCommand(response)

        Return IsEqual(response, ACK)

    End Function

    ''' <summary>
    ''' Erases stored locations with opcode 0x82, which uses the checksum slot 0x80 (0x02 XOR 0x82).
    ''' Success means the device echoes the same four bytes.
    ''' </summary>
    Public Function ClearLocations() As Boolean

        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H82, &H80}
        Dim commandHeader As Byte() = New Byte() {&HFF, 2, &H82, &H80}
        Dim response As Byte()

        ' The 3000 ms quiet period gives the device time to answer. A reply that starts later than
        ' that is seen as an empty buffer, and ValidateCommand reports it as no power.
        response = SendCommand(commandBuffer, LONG_WAIT_MS)
        ValidateCommand(response)

        Return IsEqual(commandHeader, response)

    End Function

    ''' <summary>
    ''' Encodes a time-zone offset in one byte. The absolute hours are taken, and a negative value
    ''' becomes the two's complement within six bits. Then 64 is added, the byte is shifted left,
    ''' and bit 0 carries the half hour. Example: 5 positive gives (5 + 64) &lt;&lt; 1 = 138. For
    ''' -5.5, 63 XOR 5 = 58 and 58 + 1 = 59; 59 + 64 = 123, and 123 &lt;&lt; 1 = 246, plus 1 gives
    ''' 247. GetTimeDifference reverses both cases.
    ''' </summary>
    Public Function SetTimeDifference(ByVal hours As Integer, ByVal AddHalfHour As Boolean, ByVal IsNegative As Boolean) As Boolean

        Dim commandBuffer As Byte() = New Byte() {&HFF, 3, &H85, &H0, &H0}
        Dim commandHeader As Byte() = New Byte() {&HFF, 2, &H85, &H87}
        Dim response As Byte()
        Dim charval As Byte

        'check for invalid input
        If hours > 13 Or (hours = 13 And AddHalfHour = True) Then
            ' Only the upper bound is tested here. A negative hours value passes and is made
            ' positive by Math.Abs below, with the sign taken from IsNegative alone.
            Throw New CalmerenException.InvalidParameterException
        End If

        'get the absolute value of the hours
        charval = CByte(Math.Abs(hours))

        'determine if we should convert to negative
        If IsNegative = True Then
            'get the 1s complement (this is the same as doing (charval XOR 0x3F)
            'as bit 7 will always be 0 when going between Char and ASCII values)
            charval = CByte(63 Xor charval)
            'add the numerical 1
            charval = charval + 1
        End If

        'add 64 to the value
        charval = charval + 64

        'shift it to the left 1 bit (the highest value of a byte is 127 because bit 7 is always a fixed value of 0)
        charval = charval << 1

        'set the fraction of an hour bit
        If AddHalfHour Then
            'add .5 hours if applicable (set bit 0 to 1)
            charval += 1
        End If

        'add this information to the command
        commandBuffer(3) = charval
        ' The checksum covers count, opcode and the offset byte. The unused data slot at index 4
        ' is overwritten by it.
        commandBuffer(commandBuffer.Length - 1) = CheckSum(commandBuffer)

        ' Waits 4000 ms between receive polls, so this call takes at least four seconds.
        response = SendCommand(commandBuffer, 4000)
        ValidateCommand(response)

        Return IsEqual(response, commandHeader)

    End Function

    ''' <summary>
    ''' Sends a single power byte with opcode 0x87. The four enum values collapse to 0 or 1 because
    ''' the device stores one bit, and GetPowerMode maps that bit back according to the firmware
    ''' version.
    ''' </summary>
    Public Function SetPowerMode(ByVal powerMode As CalmerenPowerMode) As Boolean

        Dim commandBuffer As Byte() = New Byte() {&HFF, 3, &H87, &H0, &H0}
        Dim commandHeader As Byte() = New Byte() {&HFF, 2, &H87, &H85}
        Dim response As Byte()

        'add the command information to the command buffer
        Select Case powerMode
            ' FULL_POWER and POWER_OFF_LED share 0, and POWER_SAVE and POWER_OFF share 1. Any
            ' other value leaves the byte at 0.
            Case CalmerenPowerMode.FULL_POWER, CalmerenPowerMode.POWER_OFF_LED
                commandBuffer(3) = 0
            Case CalmerenPowerMode.POWER_SAVE, CalmerenPowerMode.POWER_OFF
                commandBuffer(3) = 1
        End Select

        'calculate and set the checksum
        commandBuffer(commandBuffer.Length - 1) = CheckSum(commandBuffer)

        'send the command
        response = SendCommand(commandBuffer, SHORT_WAIT_MS)
        ValidateCommand(response)

        Return IsEqual(commandHeader, response)

    End Function


#End Region

#Region "Recording"

    ''' <summary>
    ''' Reads the device clock with opcode 0x8D. Byte 3 is the date type, and bytes 4 to 9 are year
    ''' (offset from 2000), month, day, hour, minute and second. Only the frame structure and
    ''' checksum are validated before decoding.
    ''' </summary>
    Public Function GetCurrentDateTime() As CalmerenDateTime

        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H8D, &H8F}
        Dim response As Byte()
        Dim dtTyp As Byte
        Dim dtdtTime As Date
        Dim dt As CalmerenDateTime

        'send the command
        response = SendCommand(commandBuffer, 1500)
        ValidateCommand(response)

        'define the date type
        dtTyp = response(3)
        ' The DateTime constructor throws if any field is out of range, for example month 0.
        dtdtTime = New DateTime(2000 + response(4), response(5), response(6), response(7), response(8), response(9))

        'create the datetime object
        dt = New CalmerenDateTime(dtTyp, dtdtTime)

        Return dt

    End Function

    ''' <summary>
    ''' Sends interval, GPS wobble and sensitivity in one 7-byte frame (FF 05 8E interval wobble
    ''' sensitivity SUM). Each value is range-checked first, and the call returns True only when the
    ''' reply is exactly FF 02 8E 8C.
    ''' </summary>
    Public Function SetRecordMode(ByVal RecordInterval As Integer, ByVal GPSWobble As Integer, ByVal Sensitivity As Integer) As Boolean

        Dim commandBuffer As Byte() = New Byte() {&HFF, 5, &H8E, &H0, &H0, &H0, &H0}
        Dim commandHeader As Byte() = New Byte() {&HFF, 2, &H8E, &H8C}
        Dim response As Byte()
        Dim iWobble As Integer

        'convert the wobble to the device value
        iWobble = (GPSWobble - 75) / 5

        'check for invalid input
        If RecordInterval > 15 Or RecordInterval < 0 Then
            ' Interval must fit the device range 0 to 15.
            Throw New CalmerenException.InvalidParameterException
        End If

        ' The wobble is checked after conversion. Because "/" gives a Double that is rounded into
        ' the Integer, inputs from about 78 to 710 pass, with 80 giving 1 and 710 giving 127.
        If iWobble > 127 Or iWobble < 1 Then
            Throw New CalmerenException.InvalidParameterException
        End If

        If Sensitivity > 127 Or Sensitivity < 0 Then
            Throw New CalmerenException.InvalidParameterException
        End If

        'set the record interval
        commandBuffer(3) = CType(RecordInterval, Byte)

        'set the wobble
        commandBuffer(4) = iWobble

        'set the sensitivity
        commandBuffer(5) = Sensitivity

        'calculate and set the checksum
        commandBuffer(commandBuffer.Length - 1) = CheckSum(commandBuffer)

        'send the command
        response = SendCommand(commandBuffer, 30)
        ' Uses a 30 ms quiet period for the reply.
        ValidateCommand(response)
        Return IsEqual(response, commandHeader)

    End Function

    ''' <summary>
    ''' GetRecordInterval, GetGPSWobble and GetSensitivity each send the same 0x8F query and read
    ''' one byte of the 7-byte reply. Reading all three settings therefore costs three round trips.
    ''' </summary>
    Public Function GetRecordInterval() As Integer

        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H8F, &H8D}
        Dim response As Byte()

        'send the command
        response = SendCommand(commandBuffer, SHORT_WAIT_MS)
        ValidateCommand(response)

        ' The reply layout matches the frame sent by SetRecordMode: byte 3 interval, byte 4
        ' wobble, byte 5 sensitivity.
        If response.Length = 7 Then
            If response(0) = &HFF And response(1) = 5 And response(2) = &H8F Then
                If response(3) > 15 Or response(3) < 0 Then
                    Throw New CalmerenException.InvalidSettingException()
                Else
                    Return response(3)
                End If
            Else
                Throw New CalmerenException.InvalidCommandStructureException()
            End If
        Else
            Throw New CalmerenException.InvalidCommandStructureException()
        End If

    End Function


    ''' <summary>
    ''' Reverses the wobble conversion in SetRecordMode. A stored value outside 1 to 127 throws
    ''' InvalidSettingException.
    ''' </summary>
    Public Function GetGPSWobble() As Integer

        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H8F, &H8D}
        Dim response As Byte()

        'send the command
        response = SendCommand(commandBuffer, SHORT_WAIT_MS)
        ValidateCommand(response)

        If response.Length = 7 Then
            If response(0) = &HFF And response(1) = 5 And response(2) = &H8F Then
                If response(4) > 127 Or response(4) < 1 Then
                    Throw New CalmerenException.InvalidSettingException()
                Else
                    ' Example: a stored 7 gives 7 * 5 + 75 = 110, the default wobble.
                    Return (response(4) * 5) + 75
                End If
            Else
                Throw New CalmerenException.InvalidCommandStructureException()
            End If
        Else
            Throw New CalmerenException.InvalidCommandStructureException()
        End If

    End Function

    ''' <summary>
    ''' Returns byte 5 of the shared settings reply unchanged. A value above 127 throws
    ''' InvalidSettingException.
    ''' </summary>
    Public Function GetSensitivity() As Integer

        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H8F, &H8D}
        Dim response As Byte()

        'send the command
        response = SendCommand(commandBuffer, SHORT_WAIT_MS)
        ValidateCommand(response)

        If response.Length = 7 Then
            If response(0) = &HFF And response(1) = 5 And response(2) = &H8F Then
                If response(5) > 127 Or response(5) < 0 Then
                    Throw New CalmerenException.InvalidSettingException()
                Else
                    Return response(5)
                End If
            Else
                Throw New CalmerenException.InvalidCommandStructureException()
            End If
        Else
            Throw New CalmerenException.InvalidCommandStructureException()
        End If

    End Function

    ''' <summary>
    ''' Maps the stored power bit to an enum value whose meaning depends on the firmware. For 2.04
    ''' to 2.09 the bit means LED-off versus off, and for the later listed ranges it means full
    ''' power versus power save.
    ''' </summary>
    Public Function GetPowerMode() As CalmerenPowerMode

        ' Queried first because the same reply byte decodes differently per firmware range.
        Dim firmwareVersion As Double = GetFirmwareVersion()
        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H88, &H8A}
        Dim response As Byte()

        'send the command
        response = SendCommand(commandBuffer, SHORT_WAIT_MS)

        ' Here the length is tested before ValidateCommand, so a wrong length throws the
        ' message-bearing exception even when the checksum is also wrong.
        If response.Length = 5 Then
            ValidateCommand(response)

            If response(0) = &HFF And response(1) = 3 And response(2) = &H88 Then

                ' A firmware version outside these ranges, or a byte other than 0 or 1, reaches
                ' the end of the function and returns the default CalmerenPowerMode value.
                If firmwareVersion > 2.03 And firmwareVersion < 2.1 Then
                    Select Case response(3)
                        Case 0
                            Return CalmerenPowerMode.POWER_OFF_LED
                        Case 1
                            Return CalmerenPowerMode.POWER_OFF
                    End Select

                ElseIf firmwareVersion >= 2.11 And firmwareVersion < 3 Then
                    Select Case response(3)
                        Case 0
                            Return CalmerenPowerMode.FULL_POWER
                        Case 1
                            Return CalmerenPowerMode.POWER_SAVE
                    End Select

                ElseIf firmwareVersion >= 3.04 And firmwareVersion < 4 Then
                    Select Case response(3)
                        Case 0
                            Return CalmerenPowerMode.FULL_POWER
                        Case 1
                            Return CalmerenPowerMode.POWER_SAVE
                    End Select

                ElseIf firmwareVersion >= 4.05 And firmwareVersion < 5 Then
                    Select Case response(3)
                        Case 0
                            Return CalmerenPowerMode.FULL_POWER
                        Case 1
                            Return CalmerenPowerMode.POWER_SAVE
                    End Select
                End If

            Else
                Throw New CalmerenException.InvalidCommandStructureException("Failed to get power off mode.")
            End If
        Else
            Throw New CalmerenException.InvalidCommandStructureException("Failed to get power off mode.")
        End If

    End Function

    ''' <summary>
    ''' Returns the major byte plus the minor byte divided by 100. Other methods compare against
    ''' this value, so the two-digit minor encoding matters.
    ''' </summary>
    Public Function GetFirmwareVersion() As Double

        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H92, &H90}
        Dim response As Byte()

        'send the command
        response = SendCommand(commandBuffer, SHORT_WAIT_MS)

        If response.Length = 6 Then
            ValidateCommand(response)

            If response(0) = &HFF And response(1) = 4 And response(2) = &H92 Then
                ' Example: bytes 3 and 4 give 3.04, and bytes 2 and 10 give 2.1, which equals
                ' 2.10.
                Return (response(3) + (CType(response(4), Double)) / 100)
            Else
                Throw New CalmerenException.InvalidCommandStructureException()
            End If
        Else
            Throw New CalmerenException.InvalidCommandStructureException("Failed to retrieve the current firmware version.")
        End If

    End Function

    ''' <summary>
    ''' Decodes the offset byte written by SetTimeDifference. Bit 0 gives the half hour, bit 7 and
    ''' bit 6 are dropped, and a set bit 5 marks a two's-complement negative. The result is signed
    ''' hours, such as -5.5, and any magnitude above 13 throws InvalidSettingException.
    ''' </summary>
    Public Function GetTimeDifference() As Double

        Dim tmpHalfHourByte As Byte
        Dim decimalNumVal As Double
        Dim addHalfHour As Double
        Dim isNegative As Boolean
        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H86, &H84}
        Dim response As Byte()

        'send the command
        response = SendCommand(commandBuffer, SHORT_WAIT_MS)

        If response.Length = 5 Then
            ValidateCommand(response)

            If response(0) = &HFF And response(1) = 3 And response(2) = &H86 Then

                'check to see if we have to add half an hour
                tmpHalfHourByte = response(3)
                ' An odd byte carries the half-hour flag. Example: 247 gives 0.5.
                addHalfHour = IIf((tmpHalfHourByte Mod 2) = 0, 0, 0.5)
                'shed bit 7 and the half hour bit
                tmpHalfHourByte = (tmpHalfHourByte << 1) >> 2

                ' A zero value skips the sign test, so isNegative keeps its default False and the
                ' result is 0 or 0.5.
                If tmpHalfHourByte <> 0 Then
                    ' Undoes the two's complement: subtract 1, then XOR with 63. Example: 247
                    ' shifts to 59; 59 - 1 = 58, and 63 XOR 58 = 5, giving -5.5.
                    If ((tmpHalfHourByte >> 5) = 1) Then
                        'determine if the value is negative (bit 4 of the integer hours section)
                        tmpHalfHourByte -= 1
                        tmpHalfHourByte = CByte(63 Xor tmpHalfHourByte)
                        isNegative = True
                    Else
                        isNegative = False
                    End If
                End If

                ' The half hour is added to the magnitude before the sign, so a negative value
                ' with the flag set decodes as -(hours + 0.5).
                decimalNumVal = CDbl(IIf(isNegative = True, -1, 1)) * (tmpHalfHourByte + addHalfHour)
                If Math.Abs(decimalNumVal) > 13 Then
                    Throw New CalmerenException.InvalidSettingException
                End If

                Return decimalNumVal
            Else
                Throw New CalmerenException.InvalidCommandStructureException("Failed to get time difference.")
            End If
        Else
            Throw New CalmerenException.InvalidCommandStructureException("Failed to get time difference.")
        End If

    End Function

    ''' <summary>
    ''' Requests a live position fix with opcode 0x8C and a 1250 ms quiet period. It returns the
    ''' whole validated frame, including header and checksum, without decoding it.
    ''' </summary>
    Public Function GetCurrentLocation() As Byte()

        Dim commandBuffer As Byte() = New Byte() {&HFF, 2, &H8C, &H8E}
        Dim response As Byte()

        'send the command
        response = SendCommand(commandBuffer, 1250)
        ValidateCommand(response)

        Return response

    End Function

#End Region

#Region "Support"

    ''' <summary>
    ''' Returns False for firmware in the listed open ranges, such as 2.04 to 2.09 or 3.06 to 3.99,
    ''' and True for everything else, including exact boundary values like 2.03 and 2.1.
    ''' </summary>
    Public Function FirmwareSupported() As Boolean

        Dim firmwareVersion As Decimal = GetFirmwareVersion()
        Dim blResult As Boolean = True

        If firmwareVersion > 2.03 And firmwareVersion < 2.1 Then
            blResult = False
        ElseIf firmwareVersion > 2.11 And firmwareVersion < 3 Then
            blResult = False
        ElseIf firmwareVersion > 3.05 And firmwareVersion < 4 Then
            blResult = False
        ElseIf firmwareVersion > 4.05 And firmwareVersion < 5 Then
            blResult = False
        End If

        Return blResult

    End Function

    ''' <summary>
    ''' Plain backing field. Open, Close and the constructor are the only shown writers.
    ''' </summary>
    Public Property State() As CalmerenState
        Get
            Return tsState
        End Get

        Set(ByVal value As CalmerenState)
            tsState = value
        End Set
    End Property

    ''' <summary>
    ''' Names the product by firmware range. Majors 3, 4 and 6 are matched by Math.Floor, and any
    ''' other value returns "unknown". The return type is Object holding a String.
    ''' </summary>
    Public Shared Function GetProductName(ByVal firmwareVersion As Double)

        If firmwareVersion >= 2 And firmwareVersion < 2.1 Then
            Return "Calmeren"
        ElseIf firmwareVersion >= 2.1 And firmwareVersion < 2.8 Then
            Return "Calmeren II"
        ElseIf firmwareVersion >= 2.8 And firmwareVersion < 3 Then
            Return "Google Earth Calmeren"
        ElseIf Math.Floor(firmwareVersion) = 3 Then
            Return "Calmeren Pro"
        ElseIf Math.Floor(firmwareVersion) = 4 Then
            Return "Super Calmeren"
        ElseIf Math.Floor(firmwareVersion) = 6 Then
            Return "Calmeren Mini"
        Else
            Return "unknown"
        End If

    End Function

    ''' <summary>
    ''' Replaces each of the nine characters \ / : * ? " &lt; &gt; | with "~" and leaves everything
    ''' else unchanged, including control characters and an empty string.
    ''' </summary>
    Public Shared Function GetValidFileName(ByVal FileName As String)

        Dim validName As String = FileName

        'replace the characters that are not allowed in file names
        validName = validName.Replace("\", "~")
        validName = validName.Replace("/", "~")
        validName = validName.Replace(":", "~")
        validName = validName.Replace("*", "~")
        validName = validName.Replace("?", "~")
        validName = validName.Replace("""", "~")
        validName = validName.Replace("<", "~")
        validName = validName.Replace(">", "~")
        validName = validName.Replace("|", "~")

        Return validName

    End Function

#End Region

#Region "Internal Functions"

    ''' <summary>
    ''' Builds a new string character by character, replacing control codes and the 127 to 255 range
    ''' with "~" so device bytes can be placed in XML text.
    ''' </summary>
    Private Shared Function GetValidXML(ByVal value As String) As String

        Dim tmpChar As Char
        Dim retVal As String = ""
        Dim replaceChar As Char = Chr(126)

        'remove any custom characters
        For i = 0 To value.Length - 1
            ' Asc uses the system code page, so the tests are against code-page values rather than
            ' Unicode code points.
            If Asc(value.Chars(i)) >= 0 And Asc(value.Chars(i)) <= 31 Then
                tmpChar = replaceChar
            ElseIf Asc(value.Chars(i)) >= 127 And Asc(value.Chars(i)) <= 255 Then
                tmpChar = replaceChar
            Else
                tmpChar = value.Chars(i)
            End If

            retVal &= CStr(tmpChar)
        Next i

        Return retVal

    End Function

    ''' <summary>
    ''' Turns an FT_ status code into a typed exception. 0 passes, -1 and 1 to 17 each throw their
    ''' own exception, and any other code passes silently through Case Else.
    ''' </summary>
    Public Sub CheckStatus(ByVal Status As Integer)

        Select Case Status
            Case -1
                'FT_OTHER_ERROR
                Throw New CalmerenException.OtherErrorException
            Case 0
                'FT_OK
            Case 1
                'return FT_INVALID_HANDLE
                Throw New CalmerenException.InvalidHandleException
            Case 2
                'FT_DEVICE_NOT_FOUND
                Throw New CalmerenException.DeviceNotFoundException
            Case 3
                'FT_DEVICE_NOT_OPENED
                Throw New CalmerenException.DeviceNotOpenedException
            Case 4
                'FT_IO_ERROR
                Throw New CalmerenException.IOErrorException
            Case 5
                'FT_INSUFFICIENT_RESOURCES
                Throw New CalmerenException.InsufficientResourcesException
            Case 6
                'FT_INVALID_PARAMETER
                Throw New CalmerenException.InvalidParameterException
            Case 7
                'FT_INVALID_BAUD_RATE
                Throw New CalmerenException.InvalidBaudRateException
            Case 8
                'FT_DEVICE_NOT_OPENED_FOR_ERASE
                Throw New CalmerenException.DeviceNotOpenedForEraseException
            Case 9
                'FT_DEVICE_NOT_OPENED_FOR_WRITE
                Throw New CalmerenException.DeviceNotOpenedForWriteException
            Case 10
                'FT_FAILED_TO_WRITE_DEVICE
                Throw New CalmerenException.FailedToWriteDeviceException
            Case 11
                'FT_EEPROM_READ_FAILED
                Throw New CalmerenException.EEPROMReadFailedException
            Case 12
                'FT_EEPROM_WRITE_FAILED
                Throw New CalmerenException.EEPROMWriteFailedException
            Case 13
                'FT_EEPROM_ERASE_FAILED
                Throw New CalmerenException.EEPROMEraseFailedException
            Case 14
                'FT_EEPROM_NOT_PRESENT
                Throw New CalmerenException.EEPROMNotPresentException
            Case 15
                'FT_EEPROM_NOT_PROGRAMMED
                Throw New CalmerenException.EEPROMNotProgrammedException
            Case 16
                'FT_INVALID_ARGS
                Throw New CalmerenException.InvalidArgsException
            Case 17
                'FT_NOT_SUPPORTED
                Throw New CalmerenException.NotSupportedException
            Case Else

        End Select

    End Sub

    ''' <summary>
    ''' Clears both queues and sets 28800 baud, 8 data bits with no stop or parity setting, no flow
    ''' control, and read and write timeouts. Each step's status goes through CheckStatus, so the
    ''' first failure throws and Open closes the handle.
    ''' </summary>
    Private Sub InitializeDevice()

        Dim ftStatus As Integer

        'Purge the device
        ftStatus = FT_Purge(iDeviceHandle, 3)
        CheckStatus(ftStatus)

        'Set the baud rate to 28800
        ftStatus = FT_SetBaudRate(iDeviceHandle, 28800)
        CheckStatus(ftStatus)

        'set bit type to 8, sbit to 0 and the parity bit to 0
        ftStatus = FT_SetDataCharacteristics(iDeviceHandle, 8, 0, 0)
        CheckStatus(ftStatus)

        'Reset the controls
        ftStatus = FT_SetFlowControl(iDeviceHandle, 0, 0, 0)
        CheckStatus(ftStatus)

        'Set the read and write timeouts
        ftStatus = FT_SetTimeouts(iDeviceHandle, 2000, MEDIUM_WAIT_MS)
        ' Sets a 2000 ms read timeout and a MEDIUM_WAIT_MS (1000 ms) write timeout, in that order.
        CheckStatus(ftStatus)

    End Sub

    ''' <summary>
    ''' Creates a fresh unnamed event, asks the driver to signal it with notification mask 1, and
    ''' blocks on it. It returns the WaitForSingleObject result, which tells a signalled event from
    ''' a timeout after Milliseconds.
    ''' </summary>
    Private Function WaitForReceive(ByVal Milliseconds As Integer) As Integer

        Dim ftStatus As Integer

        hEvent = CreateEvent(0, 0, 0, "")
        ' A failure shows a message box and then goes to CheckStatus, which throws for known codes
        ' before the wait starts.
        ftStatus = FT_SetEventNotification(iDeviceHandle, 1, hEvent)

        If ftStatus <> 0 Then
            MsgBox("failed to set event notification on device.")
        End If

        CheckStatus(ftStatus)

        Return WaitForSingleObject(hEvent, Milliseconds)

    End Function

    ''' <summary>
    ''' Checks a received frame in this order: non-empty, at least 4 bytes, 0xFF lead byte, count
    ''' byte, checksum. The first failing check picks the exception, so an empty reply is reported
    ''' as a power problem rather than a structure error.
    ''' </summary>
    Private Sub ValidateCommand(ByVal Command As Byte())

        'perform a checksum and check if it matches the checksum in the recieved package
        'to verify if the data matches

        If Command.Length = 0 Then
            Throw New CalmerenException.DeviceNotRespondingException("There is no power to the device. " & vbCrLf & vbCrLf & "Check if the device is on or replace the batteries and try again.")
        End If

        If Command.Length < 4 Then
            Throw New CalmerenException.InvalidCommandStructureException
        End If

        If Command(0) <> &HFF Then
            Throw New CalmerenException.InvalidCommandStructureException
        End If

        ' The count is the frame length minus the lead and count bytes. Example: a 6-byte reply
        ' must carry 4.
        If Command(1) <> Command.Length - 2 Then
            Throw New CalmerenException.InvalidCommandStructureException
        End If

        ' Uses the same XOR as outgoing frames. Example: FF 02 80 82 passes because 0x02 XOR 0x80
        ' = 0x82.
        If CheckSum(Command) <> Command(Command.Length - 1) Then
            Throw New CalmerenException.InvalidCommandStructureCheckSumException
        End If

    End Sub

    ''' <summary>
    ''' Writes the frame one byte at a time, then repeatedly sleeps Milliseconds and drains the
    ''' receive queue. It stops at the first poll that finds the queue empty. The end of a reply is
    ''' therefore detected by silence lasting Milliseconds, and a device slower than that yields an
    ''' empty array.
    ''' </summary>
    Private Function SendCommand(ByVal CommandBuffer As Byte(), ByVal Milliseconds As Integer) As Byte()

        Dim i As Long
        Dim byteWrite As Integer = 0
        Dim byteRead As Integer = 0
        Dim ftStatus As Integer
        Dim bytBuffer As Byte() = New Byte() {}
        Dim resultBuffer As Byte() = New Byte() {}
        Dim rxStatus As Integer = 0
        Dim txStatus As Integer = 0
        Dim eventStatus As Integer

        ' readCount is reset per command and counts receive chunks, not bytes.
        readCount = 0

        'Purge the transmit buffer
        ftStatus = FT_Purge(iDeviceHandle, 2)
        CheckStatus(ftStatus)

        'send the commands
        For i = 0 To CommandBuffer.Length - 1
            'send the output bytes
            ftStatus = FT_Write_Bytes(iDeviceHandle, CommandBuffer(i), 1, byteWrite)
            CheckStatus(ftStatus)
            ' The 20 ms pause after each byte means a 4-byte command spends at least 80 ms writing
            ' before any polling.
            Thread.Sleep(20)
        Next i

        'check if any new data is received
        Do
            'wait before checking for new data
            Thread.Sleep(Milliseconds)

            'check the receive queue for new packages
            ftStatus = FT_GetStatus(iDeviceHandle, rxStatus, txStatus, eventStatus)
            CheckStatus(ftStatus)

            ' Exiting on an empty queue also ends the call when nothing arrived at all, returning
            ' the empty resultBuffer.
            If rxStatus = 0 Then
                Exit Do
            Else
                'receive data when found

                bytBuffer = Nothing
                ' Sized to the bytes the driver reports as waiting. The read below may deliver
                ' fewer, and byteRead records how many arrived.
                ReDim bytBuffer(0 To rxStatus - 1)

                'Read the data
                ftStatus = FT_Read_Bytes(iDeviceHandle, bytBuffer(0), rxStatus, byteRead)
                CheckStatus(ftStatus)

                'copy the data from the buffer to the returned array
                ReDim Preserve bytBuffer(0 To byteRead - 1)
                ' Grows the result by the bytes actually read, keeping earlier chunks. A zero
                ' byteRead leaves its size unchanged.
                ReDim Preserve resultBuffer(0 To resultBuffer.Length - 1 + byteRead)
                ' Appends the chunk at the old end, which is the new length minus byteRead.
                System.Array.Copy(bytBuffer, 0, resultBuffer, resultBuffer.Length - byteRead, byteRead)

                'increment the read count
                readCount += 1

            End If
        Loop

        'purge the receive buffer
        ftStatus = FT_Purge(iDeviceHandle, 1)
        CheckStatus(ftStatus)

        'sleep to keep the device happy
        Thread.Sleep(20)

        ' May contain several concatenated chunks. Callers validate it as one frame, except
        ' GetLocations, which checks only the trailing ACK.
        Return resultBuffer

    End Function

    ''' <summary>
    ''' Behaves like the other overload but calls UpdateProgress after each chunk. UpdateProgress
    ''' must not be Nothing when any data arrives, and the delegate is invoked on the calling
    ''' thread.
    ''' </summary>
    Private Function SendCommand(ByVal CommandBuffer As Byte(), ByVal Milliseconds As Integer, ByVal UpdateProgress As UpdateProgressMethod) As Byte()

        Dim i As Long
        Dim byteWrite As Integer = 0
        Dim byteRead As Integer = 0
        Dim ftStatus As Integer
        Dim bytBuffer As Byte() = New Byte() {}
        Dim resultBuffer As Byte() = New Byte() {}
        Dim rxStatus As Integer = 0
        Dim txStatus As Integer = 0
        Dim eventStatus As Integer

        readCount = 0

        'Purge the transmit buffer
        ftStatus = FT_Purge(iDeviceHandle, 2)
        CheckStatus(ftStatus)

        'send the commands
        For i = 0 To CommandBuffer.Length - 1
            'send the output bytes
            ftStatus = FT_Write_Bytes(iDeviceHandle, CommandBuffer(i), 1, byteWrite)
            CheckStatus(ftStatus)
            Thread.Sleep(20)
        Next i

        'check if any new data is received
        Do
            'wait before checking for new data
            Thread.Sleep(Milliseconds)

            'check the receive queue for new packages
            ftStatus = FT_GetStatus(iDeviceHandle, rxStatus, txStatus, eventStatus)
            CheckStatus(ftStatus)

            If rxStatus = 0 Then
                Exit Do
            Else
                'receive dat when found

                bytBuffer = Nothing
                ReDim bytBuffer(0 To rxStatus - 1)

                'Read the data
                ftStatus = FT_Read_Bytes(iDeviceHandle, bytBuffer(0), rxStatus, byteRead)
                CheckStatus(ftStatus)

                'copy the data from the buffer to the returned array
                ReDim Preserve bytBuffer(0 To byteRead - 1)
                ReDim Preserve resultBuffer(0 To resultBuffer.Length - 1 + byteRead)
                System.Array.Copy(bytBuffer, 0, resultBuffer, resultBuffer.Length - byteRead, byteRead)

                'update the progressbar
                ' The callback receives the size of this chunk only, not a running total.
                UpdateProgress.DynamicInvoke(byteRead)

                'increment the read count
                readCount += 1

            End If
        Loop

        'purge the receive buffer
        ftStatus = FT_Purge(iDeviceHandle, 1)
        CheckStatus(ftStatus)

        'sleep to keep the device happy
        Thread.Sleep(20)

        Return resultBuffer

    End Function


#Region "Byte operations"

    ''' <summary>
    ''' XORs every byte from index 1 through the second-to-last, skipping the 0xFF lead and the
    ''' checksum slot. The same function fills outgoing frames and verifies incoming ones. Arrays
    ''' shorter than 4 bytes give 0.
    ''' </summary>
    Public Shared Function CheckSum(ByVal ByteArray As Byte()) As Byte

        If ByteArray.Length < 4 Then
            Return 0
        End If

        Dim returnVal As Integer
        Dim i As Long

        ' Example: for FF 05 8E 0F 07 14 SUM, the XOR of 05, 8E, 0F, 07 and 14 goes into SUM.
        For i = 1 To ByteArray.Length - 2
            returnVal = returnVal Xor ByteArray(i)
        Next

        Return CByte(returnVal)

    End Function

    ''' <summary>
    ''' True only when both arrays have the same length and every position matches. All positions
    ''' are compared even after a mismatch.
    ''' </summary>
    Private Function IsEqual(ByVal array1 As Byte(), ByVal array2 As Byte()) As Boolean

        Dim i As Integer
        Dim bl As Boolean = True

        If array1.Length = array2.Length Then
            For i = 0 To array1.Length - 1
                bl = bl And (array1(i) = array2(i))
            Next i
        Else
            bl = False
        End If

        Return bl

    End Function

    ''' <summary>
    ''' Treats each byte as a 7-bit digit. Shifting a Byte left then right clears bit 7, and the
    ''' high digit is weighted by 128, so the largest result is 127 * 128 + 127 = 16383.
    ''' </summary>
    Private Function toUSHORT(ByVal msb As Byte, ByVal lsb As Byte) As Integer

        Return ((msb << 1) >> 1) * 128.0 + ((lsb << 1) >> 1)

    End Function

    ''' <summary>
    ''' Encodes -64 to 63 as a 7-bit complemented value, with bit 7 optionally set afterwards.
    ''' Example: 5 gives 127 XOR 5 = 122, then 123, and the shift pair keeps 123. -5 gives 5 + 64 =
    ''' 69, then 127 XOR 69 = 58, then 59.
    ''' </summary>
    Private Function toCHAR(ByVal num As Integer, ByVal setBit7 As Boolean) As Byte

        Dim returnVal As Byte

        ' Inputs outside -64 to 63 throw before any arithmetic.
        If num > 63 Or num < -64 Then
            Throw New CalmerenException.InvalidParameterException
        End If

        'just use the absolute value
        returnVal = Math.Abs(num)

        'determine if the number is negative
        If num < 0 Then
            'yes, add 64 to the number
            returnVal = returnVal + 64
        End If
        'finally perform a 1s complement (same as xor with 127)
        returnVal = 127 Xor returnVal

        'get the 2s complement by adding 1
        returnVal = returnVal + 1

        'shift it to the left
        returnVal = returnVal << 1
        ' The left shift discarded bit 7 within the Byte, and this shift restores the position, so
        ' the value stays at or below 127. Example: 128 becomes 0.
        returnVal = returnVal >> 1
        'then right 1 bit (highest value is 127!!! not 255!!!)

        'finally, see if bit 7 should be set
        If setBit7 Then
            ' Adds bit 7 only after it was cleared above, so the result is the 7-bit value plus
            ' 128.
            returnVal = returnVal + 128
        End If

        Return returnVal

    End Function

#End Region

#End Region

End Class
