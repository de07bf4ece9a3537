''' <summary>
''' Reads the logger's log and prints its summary; given a photo, writes a captioned copy of it
''' for the first location into the current folder.
''' </summary>
Module Program

    Function Main(ByVal args As String()) As Integer
        Dim logger As New Calmeren
        Try
            ' Open reports driver and device failures as CalmerenException or one of its nested
            ' types, so this one handler catches them all and turns them into exit code 1.
            logger.Open()
        Catch ex As CalmerenException
            Console.WriteLine(ex.Message)
            Return 1
        End Try
        ' Open can also return without raising and leave the state other than OPEN, and that case
        ' is reported as no attached device.
        If logger.State <> CalmerenState.OPEN Then
            Console.WriteLine("No USB device is attached.")
            Return 1
        End If

        ' The version is read once and used twice: for the product name here, and as the
        ' FirmwareVersion given to the decoded locations below.
        Dim firmware As Double = logger.GetFirmwareVersion()
        Console.WriteLine("Logger:    " & Calmeren.GetProductName(firmware) & ", firmware " & firmware & ", named """ & logger.GetDeviceName() & """")
        Console.WriteLine("Locations: " & logger.GetLocationCount())
        Dim received As Integer = 0
        ' The callback gets the size of each downloaded chunk, and received keeps the running
        ' total. The leading carriage return redraws the same console line, which the WriteLine
        ' after the call ends.
        Dim bytes As Byte() = logger.GetLocations(Sub(chunk)
                                                      received += chunk
                                                      Console.Write(vbCr & "Download:  " & received & " bytes")
                                                  End Sub)
        Console.WriteLine()
        ' Everything after this works on the downloaded bytes in memory, so the device is closed
        ' here.
        logger.Close()

        Dim locations As New CalmerenLocations
        locations.FirmwareVersion = firmware
        locations.Add(bytes, False)
        Console.WriteLine("From " & Format(locations.MinDate, locations.DateTimeFormat) & " to " & Format(locations.MaxDate, locations.DateTimeFormat) & " UTC")
        Console.WriteLine("Bounds:    N " & locations.LatitudeBoundNorth & ", S " & locations.LatitudeBoundSouth & ", E " & locations.LongitudeBoundEast & ", W " & locations.LongitudeBoundWest)
        Console.WriteLine("Max speed: " & locations.MaxSpeed & " km/h")
        Console.WriteLine("Tracks:    " & locations.GetTracks().Count & ", routes: " & locations.GetRoutes(5).Count)
        Dim stops As CalmerenLocations = locations.GetStops()
        Console.WriteLine("Stops:     " & stops.Count)
        For i As Integer = 0 To stops.Count - 1
            Dim stopped As CalmerenLocation = stops.Item(i)
            Console.WriteLine("  " & Format(stopped.PreferredDateTime, stopped.DateTimeFormat) & "  " & stopped.GetLatitude() & " " & stopped.GetLongitude() & "  " & stopped.Duration & " min")
        Next

        If args.Length > 0 Then
            ' GetFileNameWithoutExtension drops both folder and extension, so pics\trip.jpg gives
            ' trip-captioned.jpg in the current folder.
            Dim output As String = Path.GetFileNameWithoutExtension(args(0)) & "-captioned.jpg"
            EXIF.WatermarkImage(args(0), output, locations.First, True, EXIF.LocationWatermarkPosition.Bottom)
            Console.WriteLine("Captioned: " & output)
        End If
        Return 0
    End Function

End Module
