' Reads and writes EXIF date, GPS and software tags on System.Drawing images, and draws a location
' caption and a logo onto photos. Most tags have two overloads: one takes an Image and does the
' tag work through GetPropertyItem and SetPropertyItem, and one takes file names, opens the source
' through a read-only FileStream, calls the Image overload and saves to the destination. When
' source and destination are the same path, the image is first saved to a temporary file, because
' the source stream is still open; that file is then copied or re-saved over the original. Numbers
' travel as EXIF rationals, 8-byte pairs of unsigned 32-bit numerator and denominator, built by
' GetBytes and read back by GetRationalVal, GetString, GetRealString and GetGeodetic, while signs
' live in separate reference tags. Setters that find a tag missing borrow and relabel the image's
' first property item, so the image must already carry at least one.
Imports System.Drawing
Imports Microsoft.VisualBasic.FileIO
Imports System.Drawing.Imaging
Imports System.IO

''' <summary>
''' All members are Shared and the class keeps no fields besides constants, so each call works only
''' on the image or files passed to it and calls do not affect one another.
''' </summary>
Public Class EXIF
    ''' <summary>
    ''' Size in bytes of one rational, a 4-byte numerator followed by a 4-byte denominator; loops
    ''' over rational arrays step by this, and a three-part value such as a latitude or a time stamp
    ''' takes 24 bytes.
    ''' </summary>
    Const BYTEJUMP_RATIONAL As Integer = 8
    ''' <summary>
    ''' Size of one unsigned 32-bit half of a rational; adding it to a rational's start offset gives
    ''' the offset of its denominator.
    ''' </summary>
    Const BYTEJUMP_LONG As Integer = 4

    ''' <summary>
    ''' Property Tag Type
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum PropertyTagType
        ''' <summary>
        ''' Values are the numeric type codes stored in PropertyItem.Type; the setters in this class
        ''' write only Byte (1), ASCII (2) and Rational (5).
        ''' </summary>
        PixelFormat4bppIndexed = 0
        [Byte] = 1
        ASCII = 2
        [Short] = 3
        [Long] = 4
        Rational = 5
        Undefined = 7
        SLONG = 9
        SRational = 10
    End Enum

    ''' <summary>
    ''' Property Tag ID
    ''' </summary>
    ''' <remarks></remarks>
    Public Enum PropertyTagID As Integer
        ''' <summary>
        ''' Values are the numeric tag IDs passed to GetPropertyItem, SetPropertyItem and
        ''' RemovePropertyItem. IDs 0 to 30 form the GPS group that RemoveGPSAttributes clears one
        ''' by one; Software, DateTime, GPSInfo_IFD_Pointer and the two original and digitized date
        ''' tags lie outside that range and are not removed by it.
        ''' </summary>
        GPSVersionID = 0
        GPSLatitudeRef = 1
        GPSLatitude = 2
        GPSLongitudeRef = 3
        GPSLongitude = 4
        GPSAltitudeRef = 5
        GPSAltitude = 6
        GPSTimeStamp = 7
        GPSSatellites = 8
        GPSStatus = 9
        GPSMeasureMode = 10
        GPSDop = 11
        GPSSpeedRef = 12
        GPSSpeed = 13
        GPSTrackRef = 14
        GPSTrack = 15
        GPSImgDirectionRef = 16
        GPSImgDirection = 17
        GPSMapDatum = 18
        GPSDestLatitudeRef = 19
        GPSDestLatitude = 20
        GPSDestLongitudeRef = 21
        GPSDestLongitude = 22
        GPSDestBearingRef = 23
        GPSDestBearing = 24
        GPSDestDistanceRef = 25
        GPSDestDistance = 26
        GPSProcessingMethod = 27
        GPSAreaInformation = 28
        GPSDateStamp = 29
        GPSDifferential = 30
        Software = 305
        DateTime = 306
        GPSInfo_IFD_Pointer = 34853
        DateTimeOriginal = 36867
        DateTimeDigitized = 36868
    End Enum

    ''' <summary>
    ''' The format specifier for a double number
    ''' </summary>
    ''' <remarks></remarks>
    Const DOUBLETYPE_FORMAT As String = "0.0####"

    ''' <summary>
    ''' Gets a file's EXIF picture taken date
    ''' Returns DateTime.MinValue if the EXIF information is not available
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDateTime(ByVal ImageFileName As String) As DateTime
        ' Opens the file read-only and passes the decoded image to the Image overload. Every
        ' failure, whether a missing file, an undecodable image or an absent tag, comes back as
        ' DateTime.MinValue and not as an exception, so callers have to test for that value.
        Dim fstream As FileStream
        Dim img As Image

        Try
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)
            ' The return value is computed inside the Try, before Finally runs, so the image is
            ' still open while its tag is read and is only released afterwards.
            Return GetDateTime(img)
        Catch alwaysIgnore As Exception
            Return DateTime.MinValue
        Finally
            ' The stream is closed only after the image is finished with, because an image created
            ' by FromStream may keep reading from its stream for as long as it lives.
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets an Image object's EXIF picture taken date
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetDateTime(ByVal img As System.Drawing.Image) As DateTime
        ' Decodes the DateTimeOriginal tag, ASCII text laid out as yyyy:MM:dd HH:mm:ss followed by
        ' a null byte, into a DateTime. A missing tag, a short text or an out-of-range field all
        ' land in the Catch and give DateTime.MinValue, which is the same value the file overload
        ' uses for its own failures.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim imgDateString As String
        Dim dateTemp() As String
        Try
            'Check for DateTakenOriginal
            propItem = img.GetPropertyItem(PropertyTagID.DateTimeOriginal)
            encoding = New System.Text.ASCIIEncoding()
            ' Len - 1 drops the trailing null terminator so it is not carried into the seconds
            ' field, where CInt would fail on it.
            imgDateString = encoding.GetString(propItem.Value, 0, propItem.Len - 1)

            ' Turning the single space into a colon makes all six fields colon-separated, so one
            ' Split yields year, month, day, hour, minute and second at indexes 0 to 5; a time
            ' part of 14:05:30 gives 14, 05 and 30 at indexes 3 to 5.
            imgDateString = imgDateString.Replace(" ", ":")
            dateTemp = imgDateString.Split(New Char() {":"c})
            ' CInt parses each field; fewer than six fields raises IndexOutOfRangeException, a
            ' non-numeric field InvalidCastException, and an impossible value such as month 13
            ' ArgumentOutOfRangeException, all caught below.
            Return New DateTime(CInt(dateTemp(0)), CInt(dateTemp(1)), CInt(dateTemp(2)), CInt(dateTemp(3)), CInt(dateTemp(4)), CInt(dateTemp(5)))
        Catch ex As Exception
            Return DateTime.MinValue
        End Try
    End Function

    ''' <summary>
    ''' Sets a file's EXIF picture taken date, if the EXIF DateTime attribute does not exist, it is created
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="DatePictureTaken"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetDateTime(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal DatePictureTaken As DateTime)
        ' Writes DateTimeOriginal through the Image overload and saves the result. Unlike most
        ' file overloads here, the in-place path copies the temporary file over the source byte
        ' for byte instead of reopening and re-saving it.
        Dim fstream As FileStream = Nothing
        Dim img As Bitmap = Nothing
        Dim tempFileName As String = ""

        Try
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            ' The stream stays open until the image has been saved, since GDI+ may still read
            ' image data from it while the image is in use.
            img = Bitmap.FromStream(fstream, False, False)
            SetDateTime(img, DatePictureTaken)

            If sourceImageFileName = destinationImageFileName Then
                ' The source file is still held open by fstream, so the edited image is first
                ' saved to a fresh temporary file; the stream and image are released only after
                ' that save, which may still read from them.
                tempFileName = My.Computer.FileSystem.GetTempFileName
                ' Save without a format argument keeps the image's own raw format where an encoder
                ' for it exists.
                img.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                img.Dispose()
                ' Overwrites the source with the temporary copy now that nothing in this method
                ' holds the source open.
                System.IO.File.Copy(tempFileName, destinationImageFileName, True)
            Else
                img.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            ' Any failure, including one from the Image overload, reaches the caller after Finally
            ' has released the stream, the image and the temporary file.
            Throw ex
        Finally
            ' The Finally block also covers paths that threw before the in-place branch released
            ' the stream and image.
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            ' The temporary file is deleted on every path that created it; a failed delete is
            ' swallowed so it cannot replace the original result or exception.
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets an Image object's EXIF picture taken date, if the EXIF DateTime attribute does not exist, it is created
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="DatePictureTaken"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetDateTime(ByVal img As System.Drawing.Image, ByVal DatePictureTaken As DateTime)
        ' Stores the date under DateTimeOriginal, the tag GetDateTime reads, so a value written
        ' here reads back to the second; milliseconds are not kept.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim imgDateString As String
        Dim imgDateByteArray As Byte()
        Dim dateTemp As DateTime = DatePictureTaken

        Try
            ' GetPropertyItem throws when the tag is absent, and that exception is what sends
            ' control to the fallback.
            propItem = img.GetPropertyItem(PropertyTagID.DateTimeOriginal)
        Catch ex As Exception
            ' PropertyItem has no public constructor, so an existing item of the image is taken
            ' and given the wanted ID; its length, type and value are all overwritten below. An
            ' image with no property items makes this index throw IndexOutOfRangeException, which
            ' is not caught here.
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.DateTimeOriginal
        End Try

        ' Produces 19 characters: four-digit year, month, day, a space, then 24-hour hours,
        ' minutes and seconds, with colons between the fields.
        imgDateString = Format(DatePictureTaken, "yyyy:MM:dd HH:mm:ss")

        encoding = New System.Text.ASCIIEncoding()
        ' ReDim takes an upper bound, so the array is one byte longer than the text; that last
        ' byte stays zero and serves as the null terminator, giving 20 bytes for the 19-character
        ' date.
        ReDim imgDateByteArray(imgDateString.Length)

        encoding.GetBytes(imgDateString, 0, imgDateString.Length, imgDateByteArray, 0)

        ' Len must equal the Value length and Type must be ASCII for the tag to be read back as
        ' text by GetDateTime.
        propItem.Len = imgDateByteArray.Length
        propItem.Type = PropertyTagType.ASCII
        propItem.Value = imgDateByteArray

        ' Changes only the in-memory image; nothing reaches a file until the caller saves it.
        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the file size in the appropriate units for an inputted bytes
    ''' </summary>
    ''' <param name="bytes"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetFileSizeString(ByVal bytes As Long) As String
        ' Picks the largest unit with a count of at least 1 and formats the size in it: GB and MB
        ' with two decimals cut down rather than rounded, KB and bytes as whole numbers. For
        ' 1,572,864 bytes the KB count is 1536, MB is 1 and GB is 0, so the MB branch returns 1.50
        ' MB.
        Dim fileSize As String
        Dim fileSizeKB As Long = bytes \ 1024
        ' bytes / 1024 yields a Double, and the \ operator rounds that Double to a Long before the
        ' integer division, so the MB and GB counts come from rounded intermediate values.
        Dim fileSizeMB As Long = bytes / 1024 \ 1024
        Dim fileSizeGB As Long = bytes / 1024 / 1024 \ 1024
        Dim temp As Double

        If fileSizeGB > 0 Then
            temp = bytes / 1024 / 1024 / 1024
            ' Multiplying by 100, flooring and dividing back keeps two decimals and discards the
            ' rest, so 1.999 GB is shown as 1.99 GB.
            temp *= 100
            temp = Math.Floor(temp)
            temp /= 100
            ' Format with 0.00 uses the current culture's decimal separator.
            fileSize = Format(temp, "0.00") & " GB"
        ElseIf fileSizeMB > 0 Then
            temp = bytes / 1024 / 1024
            temp *= 100
            temp = Math.Floor(temp)
            temp /= 100
            fileSize = Format(temp, "0.00") & " MB"
        ElseIf fileSizeKB > 0 Then
            ' Whole kilobytes only: 1,500 bytes gives 1 KB, and 1,048,575 bytes gives 1023 KB.
            fileSize = fileSizeKB & " KB"
        Else
            ' Reached for 0 to 1023 bytes and also for negative counts, since a negative count
            ' never yields a positive unit quotient.
            fileSize = bytes & " bytes"
        End If

        Return fileSize
    End Function

    ''' <summary>
    ''' Gets an Image's RawFormat file type
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetImageFileType(ByVal img As System.Drawing.Image) As String
        ' Compares RawFormat against each known ImageFormat and returns that format's name, such
        ' as Jpeg or Png; ImageFormat.Equals compares the format GUIDs, so the test does not
        ' depend on object identity. An unknown format or any exception gives an empty string,
        ' which GetImageToolTip takes to mean leaving out the Type line.
        Dim imgType As String = ""

        Try
            If img.RawFormat.Equals(Imaging.ImageFormat.Bmp) Then
                imgType = Imaging.ImageFormat.Bmp.ToString
            ElseIf img.RawFormat.Equals(Imaging.ImageFormat.Emf) Then
                imgType = Imaging.ImageFormat.Emf.ToString
            ElseIf img.RawFormat.Equals(Imaging.ImageFormat.Exif) Then
                imgType = Imaging.ImageFormat.Exif.ToString
            ElseIf img.RawFormat.Equals(Imaging.ImageFormat.Gif) Then
                imgType = Imaging.ImageFormat.Gif.ToString
            ElseIf img.RawFormat.Equals(Imaging.ImageFormat.Icon) Then
                imgType = Imaging.ImageFormat.Icon.ToString
            ElseIf img.RawFormat.Equals(Imaging.ImageFormat.Jpeg) Then
                imgType = Imaging.ImageFormat.Jpeg.ToString
            ElseIf img.RawFormat.Equals(Imaging.ImageFormat.MemoryBmp) Then
                imgType = Imaging.ImageFormat.MemoryBmp.ToString
            ElseIf img.RawFormat.Equals(Imaging.ImageFormat.Png) Then
                imgType = Imaging.ImageFormat.Png.ToString
            ElseIf img.RawFormat.Equals(Imaging.ImageFormat.Tiff) Then
                imgType = Imaging.ImageFormat.Tiff.ToString
            ElseIf img.RawFormat.Equals(Imaging.ImageFormat.Wmf) Then
                imgType = Imaging.ImageFormat.Wmf.ToString
            Else
                imgType = ""
            End If
        Catch ex As Exception
            imgType = ""
        End Try

        Return imgType
    End Function

    ''' <summary>
    ''' Gets an Image's attributes formatted as a String for use in a Tooltip
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <param name="DateTimeFormat">If given, this is the format that will be used to format the Date Picture Taken</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetImageToolTip(ByVal ImageFileName As String, Optional ByVal DateTimeFormat As String = "") As Object
        ' Builds a tooltip of dimensions, picture-taken date, format and file size, one item per
        ' line. The size is the open stream's length, so it is the size of the file on disk. Any
        ' failure returns an empty string; the declared type is Object, but the value returned is
        ' the String tip.
        Dim fstream As FileStream
        Dim img As Image
        Dim tip As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            ' Sample output: Dimensions: 4000 x 3000, then the date, then Type: JPEG Image, then
            ' Size: 2.34 MB. A missing date shows DateTime.MinValue; an empty DateTimeFormat makes
            ' Format use its general date form. IIf evaluates both branches, so the type text is
            ' built even when the condition is false.
            tip = "Dimensions: " & img.Width & " x " & img.Height & _
                    vbCrLf & "Date Picture Taken: " & Format(GetDateTime(img), DateTimeFormat) & vbCrLf & _
                    IIf(GetImageFileType(img) <> "", "Type: " & UCase(GetImageFileType(img)) & " Image" & vbCrLf, "") & _
                    "Size: " & GetFileSizeString(fstream.Length)
        Catch ex As Exception
            tip = ""
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try

        Return tip
    End Function

    ''' <summary>
    ''' Gets an Image's attributes formatted as a String for use in a Tooltip
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="DateTimeFormat">If given, this is the format that will be used to format the Date Picture Taken</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetImageToolTip(ByVal img As System.Drawing.Image, ByVal fileSizeBytes As Long, Optional ByVal DateTimeFormat As String = "") As Object
        ' Same text as the file overload, but the size comes from fileSizeBytes, so no file is
        ' touched and the image is neither closed nor disposed; the caller keeps ownership of img.
        Dim tip As String = ""

        Try
            tip = "Dimensions: " & img.Width & " x " & img.Height & _
                    vbCrLf & "Date Picture Taken: " & Format(GetDateTime(img), DateTimeFormat) & vbCrLf & _
                    IIf(GetImageFileType(img) <> "", "Type: " & UCase(GetImageFileType(img)) & " Image" & vbCrLf, "") & _
                    "Size: " & GetFileSizeString(fileSizeBytes)
        Catch ex As Exception
            tip = ""
        Finally

        End Try

        Return tip
    End Function

    ''' <summary>
    ''' Gets the size of an image
    ''' Returns (0,0) if the file could not be read or does not exist
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetImageSize(ByVal ImageFileName As String) As Size
        ' Returns the pixel dimensions, or Size(0, 0) when the file cannot be opened or decoded,
        ' so a zero width is the failure signal.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            ' Width and height are read before Finally disposes the image, so the returned Size is
            ' complete when the caller gets it.
            Return New Size(img.Width, img.Height)
        Catch ex As Exception
            Return New Size(0, 0)
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Gets a string representation of a byte arrayed rational
    ''' </summary>
    ''' <param name="rational"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetString(ByVal rational As Byte()) As String
        ' Renders every rational in the array as numerator/denominator, separated by spaces. A
        ' 24-byte array holding 12/1, 30/1 and 3612/100 becomes 12/1 30/1 3612/100. A zero
        ' denominator is shown as 1, so 5/0 appears as 5/1.
        Dim st As String = ""
        Dim num As UInt32
        Dim den As UInt32
        Dim i As Integer

        ' The array length should be a multiple of 8; a trailing partial rational makes
        ' BitConverter.ToUInt32 throw ArgumentException. An empty array skips the loop and gives
        ' an empty string.
        For i = 0 To rational.Length - 1 Step BYTEJUMP_RATIONAL
            num = BitConverter.ToUInt32(rational, i)
            den = BitConverter.ToUInt32(rational, i + BYTEJUMP_LONG)
            If den = 0 Then den = 1
            st &= num & "/" & den
            ' A space is added only when another rational follows, so the text never ends in a
            ' space.
            If i + BYTEJUMP_RATIONAL < rational.Length Then st &= " "
        Next

        Return st
    End Function

    ''' <summary>
    ''' Gets a string representation of a rational, double-type value
    ''' </summary>
    ''' <param name="rational"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRealString(ByVal rational As Byte()) As String
        ' Like GetString, but each rational is divided out and printed with DOUBLETYPE_FORMAT,
        ' which shows at least one and at most five decimals: 1235/10 gives 123.5, 5/1 gives 5.0,
        ' 1/3 gives 0.33333, and a zero denominator gives 0.0. The decimal separator follows the
        ' current culture.
        Dim st As String = ""
        Dim num As UInt32
        Dim den As UInt32
        Dim d As Double
        Dim i As Integer

        For i = 0 To rational.Length - 1 Step BYTEJUMP_RATIONAL
            num = BitConverter.ToUInt32(rational, i)
            den = BitConverter.ToUInt32(rational, i + BYTEJUMP_LONG)
            If den = 0 Then
                d = 0
            Else
                ' Dividing two UInt32 values with / gives a Double, so the fraction is kept.
                d = num / den
            End If
            st &= d.ToString(DOUBLETYPE_FORMAT)
            If i + BYTEJUMP_RATIONAL < rational.Length Then st &= " "
        Next

        Return st
    End Function

    ''' <summary>
    ''' Gets a byte array representation of a double-type value.
    ''' </summary>
    ''' <param name="Rational"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBytes(ByVal Rational As Double, ByVal digits As Integer) As Byte()
        ' Encodes the absolute value of a Double as one 8-byte rational with denominator
        ' 10^digits, rounded to that many decimals. With digits 1, -123.456 becomes 1235/10; with
        ' digits 0, 14 becomes 14/1. The sign is dropped, so callers record it in a separate
        ' reference tag.
        Dim rat(7) As Byte
        ' 10 ^ digits is a Double converted to UInt32; digits of 10 or more exceed UInt32 and
        ' throw OverflowException, as does a scaled value above UInt32.MaxValue.
        Dim den As UInt32 = (10 ^ digits)
        ' Rounding before scaling makes the product a whole number of 10^-digits units, so CUInt
        ' does not round a second time.
        Dim num As UInt32 = CUInt(Math.Round(Math.Abs(Rational), digits) * den)
        Dim numB As Byte() = BitConverter.GetBytes(num)
        Dim denB As Byte() = BitConverter.GetBytes(den)

        ' Numerator in bytes 0 to 3 and denominator in bytes 4 to 7, in BitConverter's byte order,
        ' which is the layout GetRationalVal and GetString read.
        numB.CopyTo(rat, 0)
        denB.CopyTo(rat, BYTEJUMP_LONG)

        Return rat
    End Function

    ''' <summary>
    ''' Gets a byte array representation of Geodetic Latitude or Longitude information
    ''' </summary>
    ''' <param name="Geodetic"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetBytes(ByVal Geodetic As GeodeticLatLong) As Byte()
        ' Encodes a latitude or longitude as three rationals, 24 bytes in all: whole degrees over
        ' 1, whole minutes over 1, and seconds over 10^DecimalPlaces. With DecimalPlaces 2 and
        ' seconds 36.1234 the third rational is 3612/100. Only magnitudes are stored, so the
        ' hemisphere has to go into the matching Ref tag.
        Dim rat(23) As Byte
        Dim den As UInt32 = 1
        Dim num As UInt32 = CUInt(Math.Abs(Geodetic.getWholeDegrees()))
        Dim numB As Byte() = BitConverter.GetBytes(num)
        Dim denB As Byte() = BitConverter.GetBytes(den)

        numB.CopyTo(rat, 0)
        denB.CopyTo(rat, BYTEJUMP_LONG)

        den = 1
        num = CUInt(Math.Abs(Geodetic.getWholeMinutes()))
        numB = BitConverter.GetBytes(num)
        denB = BitConverter.GetBytes(den)

        ' The second rational starts at byte 8 and the third at byte 16, each with its denominator
        ' 4 bytes further on.
        numB.CopyTo(rat, BYTEJUMP_RATIONAL)
        denB.CopyTo(rat, BYTEJUMP_RATIONAL + BYTEJUMP_LONG)

        den = (10 ^ Geodetic.DecimalPlaces)
        ' Seconds are rounded to DecimalPlaces, made positive, then scaled, so 36.1234 with 2
        ' places becomes 36.12 and then the numerator 3612; the same OverflowException limits as
        ' in the Double overload apply.
        num = CUInt(Math.Abs(Math.Round(Geodetic.getDecimalSeconds(), Geodetic.DecimalPlaces)) * den)
        numB = BitConverter.GetBytes(num)
        denB = BitConverter.GetBytes(den)

        numB.CopyTo(rat, 2 * BYTEJUMP_RATIONAL)
        denB.CopyTo(rat, 2 * BYTEJUMP_RATIONAL + BYTEJUMP_LONG)

        Return rat
    End Function

    ''' <summary>
    ''' Gets a double value equivalent of rational, byte-arrayed input
    ''' </summary>
    ''' <param name="Rational"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRationalVal(ByVal Rational As Byte()) As Double
        ' Reads only the first rational and returns numerator divided by denominator, or 0 when
        ' the denominator is 0. For a 24-byte latitude this would give only the degrees, which is
        ' why GetGeodetic and GetRationalTimeStamp copy each part into an 8-byte buffer first. The
        ' array needs at least 8 bytes.
        Dim num As UInt32 = BitConverter.ToUInt32(Rational, 0)
        Dim den As UInt32 = BitConverter.ToUInt32(Rational, BYTEJUMP_LONG)
        Dim result As Double
        If den = 0 Then
            result = 0
        Else
            result = num / den
        End If

        Return result
    End Function

    ''' <summary>
    ''' Gets a geodetic equivalent of rational latitude/longitude information
    ''' </summary>
    ''' <param name="Rational"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGeodetic(ByVal Rational As Byte()) As GeodeticLatLong
        ' Turns a degrees, minutes, seconds value of three rationals into a GeodeticLatLong by
        ' summing the parts on one integer scale: a degree is 600000 units, a minute 10000 and a
        ' second 1000/6, which keeps the 60 to 1 steps between them. For 12/1, 30/1, 36/1 the sum
        ' is 7,200,000 + 300,000 + 6,000 = 7,506,000, passed to GeodeticLatLong with 6. Needs at
        ' least 24 bytes.
        Dim sum As Long = 0
        ' One 8-byte buffer is reused for each part, since GetRationalVal always reads from offset
        ' 0.
        Dim bytes(7) As Byte

        'Get degrees
        Array.Copy(Rational, 0, bytes, 0, BYTEJUMP_RATIONAL)
        ' Each addition converts the Double result back into the Long sum, rounding to the nearest
        ' unit, so less than one unit of precision is kept per part.
        sum += GetRationalVal(bytes) * 600000

        'get minutes
        Array.Copy(Rational, BYTEJUMP_RATIONAL, bytes, 0, BYTEJUMP_RATIONAL)
        sum += GetRationalVal(bytes) * 10000

        'get seconds
        Array.Copy(Rational, 2 * BYTEJUMP_RATIONAL, bytes, 0, BYTEJUMP_RATIONAL)
        ' 36 seconds add 6000 units and 36.5 seconds add 6083, the fraction of a unit being
        ' rounded away.
        sum += GetRationalVal(bytes) * 1000 / 6

        Return New GeodeticLatLong(sum, 6)
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Latitude
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSLatitude(ByVal ImageFileName As String) As GeodeticLatLong
        ' Unlike GetDateTime, errors are not turned into a default value: a missing file, a
        ' missing tag or a bad reference letter all reach the caller as exceptions.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSLatitude(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Latitude
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSLatitude(ByVal img As System.Drawing.Image) As GeodeticLatLong
        ' Reads the GPSLatitudeRef letter, then the three-rational GPSLatitude, and signs the
        ' result: N keeps the magnitude, S negates it. A missing tag makes GetPropertyItem throw
        ' ArgumentException before any conversion.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim refVal As String
        Dim dval As GeodeticLatLong

        propItem = img.GetPropertyItem(PropertyTagID.GPSLatitudeRef)
        encoding = New System.Text.ASCIIEncoding()
        ' Len - 1 removes the null terminator, so a stored N plus null reads as N; anything other
        ' than exactly N or S, including lowercase letters or an extra space, is rejected below.
        refVal = encoding.GetString(propItem.Value, 0, propItem.Len - 1)

        Select Case refVal
            Case "S", "N"
                'good, continue
            Case Else
                Throw New CalmerenException.InvalidSettingException("North or south latitude not specified")
        End Select

        ' The reference is checked before the coordinate is read, so a bad reference stops the
        ' call even when GPSLatitude itself is present.
        propItem = img.GetPropertyItem(PropertyTagID.GPSLatitude)

        dval = GetGeodetic(propItem.Value)

        ' The magnitude from GetGeodetic is multiplied by 1 for N or -1 for S and wrapped in a new
        ' GeodeticLatLong with 6, as in GetGeodetic; IIf returns Object, so the multiplication is
        ' late-bound.
        Return New GeodeticLatLong(IIf(refVal = "N", 1, -1) * dval.geodeticValue, 6)
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS Latitude
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="geodetic"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSLatitude(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal geodetic As GeodeticLatLong)
        ' Applies the latitude through the Image overload and saves. On the in-place path the
        ' temporary file is reopened with Image.FromFile and saved again to the destination, so
        ' the output is encoded twice; img holds that reopened image, separate from imgOut.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSLatitude(imgOut, geodetic)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                ' Save without a format keeps the loaded image's raw format where an encoder
                ' exists, so a JPEG source stays JPEG.
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                ' Image.FromFile keeps the temporary file locked until img is disposed, which
                ' Finally does before it tries to delete that file.
                img = Image.FromFile(tempFileName)
                ' The source stream was closed just above, so saving over the source path no
                ' longer conflicts with an open handle in this method.
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            ' Release order matters: the stream and both images go first, so the temporary file is
            ' no longer held by img when the delete runs.
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS Latitude
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="geodetic"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSLatitude(ByVal img As System.Drawing.Image, ByVal geodetic As GeodeticLatLong)
        ' Writes two tags in order: GPSLatitudeRef as an ASCII N or S with a null byte, then
        ' GPSLatitude as the 24 rational bytes from GetBytes. Zero counts as north. Each tag is
        ' looked up, or borrowed from the first item, on its own.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim refVal As String
        Dim refValBytes As Byte()
        Dim imgValue As Byte()

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSLatitudeRef)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSLatitudeRef
        End Try

        encoding = New System.Text.ASCIIEncoding()
        ' Only the sign decides the letter; the magnitude written below is the absolute value.
        refVal = If(geodetic.geodeticValue < 0, "S", "N")
        ' Upper bound 1 gives two bytes, the letter followed by the zero terminator that
        ' GetGPSLatitude strips with Len - 1.
        ReDim refValBytes(refVal.Length)


        encoding.GetBytes(refVal, 0, refVal.Length, refValBytes, 0)

        propItem.Len = refValBytes.Length
        propItem.Type = PropertyTagType.ASCII
        propItem.Value = refValBytes

        ' The reference is stored before the coordinate; if building or storing the coordinate
        ' throws, the image keeps the new reference alongside whatever coordinate it had.
        img.SetPropertyItem(propItem)

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSLatitude)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSLatitude
        End Try

        ' Magnitude only, 24 bytes; the sign has already gone into the reference letter.
        imgValue = GetBytes(geodetic)

        propItem.Len = imgValue.Length
        ' Type Rational with Len 24 tells readers the value holds three rationals.
        propItem.Type = PropertyTagType.Rational
        propItem.Value = imgValue

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF GPS Longitude
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSLongitude(ByVal ImageFileName As String) As GeodeticLatLong
        ' Same open, delegate and release pattern as GetGPSLatitude, and errors likewise reach the
        ' caller.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSLongitude(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Longitude
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSLongitude(ByVal img As System.Drawing.Image) As GeodeticLatLong
        ' Same steps as GetGPSLatitude with GPSLongitudeRef and GPSLongitude: E keeps the
        ' magnitude, W negates it, and any other reference throws InvalidSettingException. A
        ' missing tag throws ArgumentException.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim refVal As String
        Dim dval As GeodeticLatLong

        propItem = img.GetPropertyItem(PropertyTagID.GPSLongitudeRef)
        encoding = New System.Text.ASCIIEncoding()
        ' Len - 1 strips the stored null, so the Select compares the bare letter.
        refVal = encoding.GetString(propItem.Value, 0, propItem.Len - 1)

        Select Case refVal
            Case "W", "E"
                'good, continue
            Case Else
                Throw New CalmerenException.InvalidSettingException("West or east longitude not specified")
        End Select

        propItem = img.GetPropertyItem(PropertyTagID.GPSLongitude)

        dval = GetGeodetic(propItem.Value)

        ' E multiplies the magnitude by 1 and W by -1 before it is wrapped with 6.
        Return New GeodeticLatLong(IIf(refVal = "E", 1, -1) * dval.geodeticValue, 6)
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS Longitude
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="geodetic"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSLongitude(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal geodetic As GeodeticLatLong)
        ' Same save pattern as SetGPSLatitude, with the in-place path saving to a temporary file,
        ' reopening it and saving to the destination.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSLongitude(imgOut, geodetic)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS Longitude
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="geodetic"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSLongitude(ByVal img As System.Drawing.Image, ByVal geodetic As GeodeticLatLong)
        ' Mirrors SetGPSLatitude: negative values store W, zero and positive store E, and
        ' GPSLongitude gets the 24-byte magnitude from GetBytes.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim refVal As String
        Dim refValBytes As Byte()
        Dim imgValue As Byte()

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSLongitudeRef)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSLongitudeRef
        End Try

        encoding = New System.Text.ASCIIEncoding()
        refVal = If(geodetic.geodeticValue < 0, "W", "E")
        ' Two bytes, the letter and a zero terminator.
        ReDim refValBytes(refVal.Length)


        encoding.GetBytes(refVal, 0, refVal.Length, refValBytes, 0)

        propItem.Len = refValBytes.Length
        propItem.Type = PropertyTagType.ASCII
        propItem.Value = refValBytes

        ' Stored before the coordinate, as in SetGPSLatitude, so the same partial-update rule
        ' applies on failure.
        img.SetPropertyItem(propItem)

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSLongitude)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSLongitude
        End Try

        imgValue = GetBytes(geodetic)

        propItem.Len = imgValue.Length
        propItem.Type = PropertyTagType.Rational
        propItem.Value = imgValue

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF GPS Altitude
    ''' This method throws an exception in the event of no GPS information
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSAltitude(ByVal ImageFileName As String) As Double
        ' Same open and delegate pattern; a file without GPS altitude tags surfaces as an
        ' exception to the caller.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSAltitude(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Altitude
    ''' This method throws an exception in the event of no GPS information
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSAltitude(ByVal img As System.Drawing.Image) As Double
        ' Reads GPSAltitudeRef, which must be one byte holding 0 for at or above sea level or 1
        ' for below, then the first rational of GPSAltitude, negated when the reference is 1.
        ' Reference 1 with 1235/10 gives -123.5.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim refVal As Byte
        Dim dval As Double

        propItem = img.GetPropertyItem(PropertyTagID.GPSAltitudeRef)
        ' A reference of any other length, or a byte other than 0 or 1, throws instead of guessing
        ' the sign.
        If propItem.Value.Length = 1 Then
            If (propItem.Value(0) = 0) Or (propItem.Value(0) = 1) Then
                refVal = propItem.Value(0)
            Else
                Throw New CalmerenException.InvalidSettingException("Above or below sea level altitude not specified")
            End If
        Else
            Throw New CalmerenException.InvalidSettingException("Above or below sea level altitude not specified")
        End If

        propItem = img.GetPropertyItem(PropertyTagID.GPSAltitude)

        ' Only the first rational is read; a zero denominator gives 0 rather than an error.
        dval = GetRationalVal(propItem.Value)

        ' IIf returns Object, so the multiplication is late-bound and the result converted back to
        ' Double.
        dval *= IIf(refVal = 1, -1, 1)

        Return dval
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS Altitude
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSAltitude(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal meters As Double)
        ' Same save pattern as the other GPS setters; meters below zero are stored as a
        ' below-sea-level reference plus a positive magnitude.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSAltitude(imgOut, meters)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS Altitude
    ''' </summary>
    ''' <param name="img"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSAltitude(ByVal img As System.Drawing.Image, ByVal meters As Double)
        ' Stores GPSAltitudeRef as a one-byte Byte tag, 0 for meters at or above zero and 1 below,
        ' and GPSAltitude as the absolute value rounded to one decimal. -12.34 meters gives
        ' reference 1 and 123/10, which GetGPSAltitude reads back as -12.3.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        ' A one-element array holds the reference byte, then the variable is replaced by the
        ' 8-byte rational.
        Dim imgValue(0) As Byte

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSAltitudeRef)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSAltitudeRef
        End Try

        encoding = New System.Text.ASCIIEncoding()
        ' Zero counts as at or above sea level, so reference 0 is written for 0 meters.
        imgValue(0) = If(meters >= 0, 0, 1)


        propItem.Len = imgValue.Length
        ' Type Byte, not ASCII, so no terminator is added and Len stays 1, the length
        ' GetGPSAltitude insists on.
        propItem.Type = PropertyTagType.Byte
        propItem.Value = imgValue

        img.SetPropertyItem(propItem)

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSAltitude)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSAltitude
        End Try

        ' One decimal place, so the stored denominator is 10.
        imgValue = GetBytes(meters, 1)

        propItem.Len = imgValue.Length
        propItem.Type = PropertyTagType.Rational
        propItem.Value = imgValue

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF GPS TimeStamp
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSTimeStamp(ByVal ImageFileName As String) As DateTime
        ' Same open and delegate pattern; the returned DateTime only carries a time of day.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSTimeStamp(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS TimeStamp
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSTimeStamp(ByVal img As System.Drawing.Image) As DateTime
        ' Returns GPSTimeStamp as a DateTime on DateTime.MinValue's date; only hours, minutes and
        ' seconds carry information. A missing tag throws ArgumentException.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim dval As DateTime

        propItem = img.GetPropertyItem(PropertyTagID.GPSTimeStamp)

        dval = GetRationalTimeStamp(propItem.Value)

        Return dval
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS TimeStamp
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSTimeStamp(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal GPSDateTime As DateTime)
        ' Same save pattern as the other GPS setters; only the time of day of GPSDateTime is
        ' written.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSTimeStamp(imgOut, GPSDateTime)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS TimeStamp
    ''' </summary>
    ''' <param name="img"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSTimeStamp(ByVal img As System.Drawing.Image, ByVal GPSDateTime As DateTime)
        ' Stores hour, minute and second as three whole rationals over 1, 24 bytes in all. The
        ' date and milliseconds of GPSDateTime are not stored: 14:05:30.7 is written as 14/1, 5/1,
        ' 30/1.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim imgValue(23) As Byte
        Dim val As Byte()

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSTimeStamp)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSTimeStamp
        End Try

        ' digits 0 makes each denominator 1, and each part fills one 8-byte slot at offsets 0, 8
        ' and 16.
        val = GetBytes(GPSDateTime.Hour, 0)
        val.CopyTo(imgValue, 0)
        val = GetBytes(GPSDateTime.Minute, 0)
        val.CopyTo(imgValue, 1 * BYTEJUMP_RATIONAL)
        val = GetBytes(GPSDateTime.Second, 0)
        val.CopyTo(imgValue, 2 * BYTEJUMP_RATIONAL)

        propItem.Len = imgValue.Length
        propItem.Type = PropertyTagType.Rational
        propItem.Value = imgValue

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets a DateTimeStamp representation of Geodetic TimeStamp information
    ''' </summary>
    ''' <param name="Rational"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetRationalTimeStamp(ByVal Rational As Byte()) As DateTime
        ' Splits a three-rational time into hours, minutes and seconds. Whole hours and minutes go
        ' into the DateTime fields, while any fraction of an hour or minute is converted to
        ' seconds and added to the floored seconds. 14/1, 5/1, 3050/100 gives 14:05:30; 14/1, 5/2,
        ' 0/1 gives 2 minutes plus a 30-second fraction, so 14:02:30.
        Dim sum As Integer
        Dim bytes(7) As Byte
        Dim hours, minutes As Integer

        'Get hours
        Array.Copy(Rational, 0, bytes, 0, BYTEJUMP_RATIONAL)
        ' Math.Floor returns a Double, converted to the Integer hours; the fraction is recovered
        ' on the next line by subtracting it.
        hours = Math.Floor(GetRationalVal(bytes))
        ' sum is an Integer, so each Double added to it is rounded to whole seconds at that
        ' moment.
        sum += (GetRationalVal(bytes) - hours) * 3600 'add hour fraction

        'get minutes
        Array.Copy(Rational, BYTEJUMP_RATIONAL, bytes, 0, BYTEJUMP_RATIONAL)
        minutes = Math.Floor(GetRationalVal(bytes))
        sum += (GetRationalVal(bytes) - minutes) * 60 'add minute fraction

        'get seconds
        Array.Copy(Rational, 2 * BYTEJUMP_RATIONAL, bytes, 0, BYTEJUMP_RATIONAL)
        ' Seconds are floored, so 30.9 seconds count as 30.
        sum += Math.Floor(GetRationalVal(bytes))

        ' DateTime rejects hours above 23, minutes above 59 and seconds above 59, so a fraction
        ' that pushes sum to 60 or more throws ArgumentOutOfRangeException here. The date fields
        ' come from DateTime.MinValue.
        Return New DateTime(Year(DateTime.MinValue), Month(DateTime.MinValue), Day(DateTime.MinValue), hours, minutes, sum)
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Map Datum
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSMapDatum(ByVal ImageFileName As String) As String
        ' Same open and delegate pattern, returning the datum text.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSMapDatum(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Map Datum
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSMapDatum(ByVal img As System.Drawing.Image) As String
        ' Returns GPSMapDatum without its terminating null; a missing tag throws
        ' ArgumentException.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding

        propItem = img.GetPropertyItem(PropertyTagID.GPSMapDatum)
        encoding = New System.Text.ASCIIEncoding()

        ' Len - 1 assumes a null terminator; a zero-length value gives a negative count and
        ' GetString throws.
        Return encoding.GetString(propItem.Value, 0, propItem.Len - 1)
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS Map Datum
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="GPSMapDatum"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSMapDatum(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal GPSMapDatum As String)
        ' Same save pattern as the other GPS setters.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSMapDatum(imgOut, GPSMapDatum)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS Map Datum
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="GPSMapDatum"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSMapDatum(ByVal img As System.Drawing.Image, ByVal GPSMapDatum As String)
        ' Stores the whole string as ASCII plus a null byte: WGS 84 becomes 7 bytes. ASCIIEncoding
        ' writes ? for characters outside ASCII.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim imgValue As Byte()

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSMapDatum)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSMapDatum
        End Try

        encoding = New System.Text.ASCIIEncoding()
        ' Upper bound equal to the string length gives one extra byte that stays zero, the
        ' terminator.
        ReDim imgValue(GPSMapDatum.Length)

        encoding.GetBytes(GPSMapDatum, 0, GPSMapDatum.Length, imgValue, 0)

        propItem.Len = imgValue.Length
        propItem.Type = PropertyTagType.ASCII
        propItem.Value = imgValue

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF Software Used value
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSoftwareUsed(ByVal ImageFileName As String) As String
        ' Same open and delegate pattern for the Software tag.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetSoftwareUsed(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF Software Used value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetSoftwareUsed(ByVal img As System.Drawing.Image) As String
        ' Returns the Software text without its null terminator; SetGPSAttributes fills this tag
        ' with the product name and version.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding

        propItem = img.GetPropertyItem(PropertyTagID.Software)
        encoding = New System.Text.ASCIIEncoding()

        ' A missing tag throws ArgumentException before this line; an empty value makes the count
        ' negative and GetString throws.
        Return encoding.GetString(propItem.Value, 0, propItem.Len - 1)
    End Function

    ''' <summary>
    ''' Sets the EXIF Software Used value
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="Software"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetSoftwareUsed(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal Software As String)
        ' Same save pattern as the other setters, applied to the Software tag.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetSoftwareUsed(imgOut, Software)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF Software Used value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="Software"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetSoftwareUsed(ByVal img As System.Drawing.Image, ByVal Software As String)
        ' Stores the full string as ASCII plus a null byte, the layout GetSoftwareUsed expects
        ' when it drops the last byte.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim imgVal As Byte()

        Try
            propItem = img.GetPropertyItem(PropertyTagID.Software)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.Software
        End Try

        encoding = New System.Text.ASCIIEncoding()
        ' One byte more than the text, left zero as the terminator.
        ReDim imgVal(Software.Length)

        encoding.GetBytes(Software, 0, Software.Length, imgVal, 0)

        propItem.Len = imgVal.Length
        propItem.Type = PropertyTagType.ASCII
        propItem.Value = imgVal

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF GPS Version ID
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSVersionID(ByVal ImageFileName As String) As String
        ' Same open and delegate pattern; the result is four numbers joined by dots.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSVersionID(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Version ID
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSVersionID(ByVal img As System.Drawing.Image) As String
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim v As String = ""

        ' Throws ArgumentException when the image has no GPSVersionID tag, before the length
        ' check.
        propItem = img.GetPropertyItem(PropertyTagID.GPSVersionID)

        ' Exactly four bytes are required. Byte 0 is printed first, as the EXIF standard stores
        ' major in byte 0. SetGPSVersionID(img, 2, 2, 0, 0) stores 2, 2, 0, 0, which reads back
        ' as 2.2.0.0.
        If propItem.Value.Length <> 4 Then Throw New CalmerenException.InvalidSettingException("Invalid GPSVersionID")

        ' CStr gives each byte in decimal, so a byte of 10 prints as 10, not A.
        v = CStr(propItem.Value(0)) & "." & CStr(propItem.Value(1)) & "." & CStr(propItem.Value(2)) & "." & CStr(propItem.Value(3))

        Return v
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS Version ID
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="major"></param>
    ''' <param name="minor"></param>
    ''' <param name="build"></param>
    ''' <param name="revision"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSVersionID(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal major As Byte, ByVal minor As Byte, ByVal build As Byte, ByVal revision As Byte)
        ' Same save pattern as the other setters, writing the four version bytes.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSVersionID(imgOut, major, minor, build, revision)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS Version ID
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="major"></param>
    ''' <param name="minor"></param>
    ''' <param name="build"></param>
    ''' <param name="revision"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSVersionID(ByVal img As System.Drawing.Image, ByVal major As Byte, ByVal minor As Byte, ByVal build As Byte, ByVal revision As Byte)
        ' Builds the four-byte Byte tag from the four parameters; byte values outside 0 to 255 are
        ' already excluded by the parameter types.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim v() As Byte

        ReDim v(3)

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSVersionID)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSVersionID
        End Try

        ' Stored as the EXIF standard has it, major in byte 0 and revision in byte 3.
        v(0) = major
        v(1) = minor
        v(2) = build
        v(3) = revision

        ' Type Byte, not ASCII, so no terminator is added and Len stays 4, which GetGPSVersionID
        ' requires.
        propItem.Len = v.Length
        propItem.Type = PropertyTagType.Byte
        propItem.Value = v

        img.SetPropertyItem(propItem)
    End Sub


    ''' <summary>
    ''' Gets the EXIF GPS Track Ref value
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSTrackRef(ByVal ImageFileName As String) As String
        ' Same open and delegate pattern for the track reference letter.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSTrackRef(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Track Ref value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSTrackRef(ByVal img As System.Drawing.Image) As String
        ' Returns GPSTrackRef without its null terminator; SetGPSTrackRef stores one letter, so
        ' the result is normally a single character.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim v As String
        propItem = img.GetPropertyItem(PropertyTagID.GPSTrackRef)
        encoding = New System.Text.ASCIIEncoding()

        v = encoding.GetString(propItem.Value, 0, propItem.Len - 1)

        Return v
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS GPSTrackRef value
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="GPSTrackRef"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSTrackRef(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal GPSTrackRef As String)
        ' Same save pattern as the other setters.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSTrackRef(imgOut, GPSTrackRef)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS GPSTrackRef values
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="GPSTrackRef"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSTrackRef(ByVal img As System.Drawing.Image, ByVal GPSTrackRef As String)
        ' Stores only the first character of GPSTrackRef plus a null, two bytes in all, so True
        ' would be stored as T. An empty string throws, since GetBytes is asked for one character.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim v() As Byte

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSTrackRef)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSTrackRef
        End Try

        encoding = New System.Text.ASCIIEncoding()
        ReDim v(1)

        ' Encodes exactly one character into byte 0; byte 1 stays zero.
        encoding.GetBytes(GPSTrackRef, 0, 1, v, 0)

        propItem.Len = v.Length
        propItem.Type = PropertyTagType.ASCII
        propItem.Value = v

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF GPS Track value, in degrees relative to the Reference value.
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSTrack(ByVal ImageFileName As String) As Double
        ' Same open and delegate pattern; the result is in degrees.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSTrack(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Track value, in degrees relative to the Reference value.
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSTrack(ByVal img As System.Drawing.Image) As Double
        ' Reads the first rational of GPSTrack as degrees; the reference tag is separate and not
        ' applied to the value.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim dval As Double

        propItem = img.GetPropertyItem(PropertyTagID.GPSTrack)

        dval = GetRationalVal(propItem.Value)

        Return dval
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS Track value, in degrees relative to the Reference value.
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSTrack(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal degrees As Double)
        ' Same save pattern as the other setters.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSTrack(imgOut, degrees)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS GPSTrack value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSTrack(ByVal img As System.Drawing.Image, ByVal degrees As Double)
        ' Stores degrees rounded to one decimal as one rational; a negative angle is stored as its
        ' absolute value, since GetBytes drops the sign, so -10 is written as 100/10.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim v() As Byte

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSTrack)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSTrack
        End Try

        v = GetBytes(degrees, 1)

        propItem.Len = v.Length
        propItem.Type = PropertyTagType.Rational
        propItem.Value = v

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF GPS ImgDirection Ref value
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSImgDirectionRef(ByVal ImageFileName As String) As String
        ' Same open and delegate pattern for the image direction reference.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSImgDirectionRef(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS ImgDirection Ref value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSImgDirectionRef(ByVal img As System.Drawing.Image) As String
        ' Returns GPSImgDirectionRef without its terminator, normally one letter.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim v As String

        propItem = img.GetPropertyItem(PropertyTagID.GPSImgDirectionRef)
        encoding = New System.Text.ASCIIEncoding()

        v = encoding.GetString(propItem.Value, 0, propItem.Len - 1)

        Return v
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS ImgDirectionRef value
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSImgDirectionRef(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal GPSImgDirectionRef As String)
        ' Same save pattern as the other setters.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSImgDirectionRef(imgOut, GPSImgDirectionRef)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS ImgDirectionRef value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSImgDirectionRef(ByVal img As System.Drawing.Image, ByVal GPSImgDirectionRef As String)
        ' Like SetGPSTrackRef: only the first character plus a null is stored, and an empty string
        ' throws.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim v() As Byte

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSImgDirectionRef)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSImgDirectionRef
        End Try

        encoding = New System.Text.ASCIIEncoding()
        ReDim v(1)

        encoding.GetBytes(GPSImgDirectionRef, 0, 1, v, 0)

        propItem.Len = v.Length
        propItem.Type = PropertyTagType.ASCII
        propItem.Value = v

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF GPS ImgDirection value
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSImgDirection(ByVal ImageFileName As String) As Double
        ' Same open and delegate pattern; the result is in degrees.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSImgDirection(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS ImgDirection value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSImgDirection(ByVal img As System.Drawing.Image) As Double
        ' First rational of GPSImgDirection as a Double; a zero denominator gives 0.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim dval As Double

        propItem = img.GetPropertyItem(PropertyTagID.GPSImgDirection)

        dval = GetRationalVal(propItem.Value)

        Return dval
    End Function


    ''' <summary>
    ''' Sets the EXIF GPS ImgDirection value
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSImgDirection(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal degrees As Double)
        ' Same save pattern as the other setters.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSImgDirection(imgOut, degrees)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS ImgDirection value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSImgDirection(ByVal img As System.Drawing.Image, ByVal degrees As Double)
        ' One decimal place and no sign, as in SetGPSTrack; SetGPSAttributes passes the course
        ' here when SetImgDirection is True.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim v() As Byte

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSImgDirection)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSImgDirection
        End Try

        v = GetBytes(degrees, 1)

        propItem.Len = v.Length
        propItem.Type = PropertyTagType.Rational
        propItem.Value = v

        img.SetPropertyItem(propItem)
    End Sub


    ''' <summary>
    ''' Same open and delegate pattern for the GPSSatellites text; errors reach the caller.
    ''' </summary>
    Public Shared Function GetGPSSatellites(ByVal ImageFileName As String) As String
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSSatellites(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Satellites
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSSatellites(ByVal img As System.Drawing.Image) As String
        ' Returns GPSSatellites without its null terminator; a missing tag throws
        ' ArgumentException.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim v As String

        propItem = img.GetPropertyItem(PropertyTagID.GPSSatellites)
        encoding = New System.Text.ASCIIEncoding()

        v = encoding.GetString(propItem.Value, 0, propItem.Len - 1)

        Return v
    End Function

    ''' <summary>
    ''' File-level writer for GPSSatellites, with the same temporary-file handling as the other GPS
    ''' setters when source and destination match.
    ''' </summary>
    Public Shared Sub SetGPSSatellites(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal satellites As String)
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSSatellites(imgOut, satellites)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Stores the satellites text in full, ASCII plus null; SetGPSAttributes passes location.Signal
    ''' here, so a number is written as its text.
    ''' </summary>
    Public Shared Sub SetGPSSatellites(ByVal img As System.Drawing.Image, ByVal satellites As String)
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim v As Byte()

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSSatellites)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSSatellites
        End Try

        encoding = New System.Text.ASCIIEncoding()
        ' One extra zero byte for the terminator.
        ReDim v(satellites.Length)

        encoding.GetBytes(satellites, 0, satellites.Length, v, 0)

        propItem.Len = v.Length
        propItem.Type = PropertyTagType.ASCII
        propItem.Value = v

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF GPS SpeedRef value
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSSpeedRef(ByVal ImageFileName As String) As String
        ' Same open and delegate pattern for the speed reference letter.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSSpeedRef(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS SpeedRef value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSSpeedRef(ByVal img As System.Drawing.Image) As String
        ' Returns GPSSpeedRef without its terminator.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim v As String

        propItem = img.GetPropertyItem(PropertyTagID.GPSSpeedRef)
        encoding = New System.Text.ASCIIEncoding()

        v = encoding.GetString(propItem.Value, 0, propItem.Len - 1)
        Return v
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS SpeedRef value
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="GPSSpeedRef"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSSpeedRef(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal GPSSpeedRef As String)
        ' Same save pattern as the other setters.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSSpeedRef(imgOut, GPSSpeedRef)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS SpeedRef values
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="GPSSpeedRef"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSSpeedRef(ByVal img As System.Drawing.Image, ByVal GPSSpeedRef As String)
        ' Only the first character plus a null is stored, two bytes, as in SetGPSTrackRef;
        ' SetGPSAttributes passes K.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim v() As Byte

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSSpeedRef)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSSpeedRef
        End Try

        encoding = New System.Text.ASCIIEncoding()
        ReDim v(1)

        encoding.GetBytes(GPSSpeedRef, 0, 1, v, 0)

        propItem.Len = v.Length
        propItem.Type = PropertyTagType.ASCII
        propItem.Value = v

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF GPS Speed value
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSSpeed(ByVal ImageFileName As String) As Double
        ' Same open and delegate pattern; the result is the stored speed as a Double.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSSpeed(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Speed value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSSpeed(ByVal img As System.Drawing.Image) As Double
        ' First rational of GPSSpeed; the unit is given by the separate GPSSpeedRef tag and is not
        ' applied here.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim dval As Double

        propItem = img.GetPropertyItem(PropertyTagID.GPSSpeed)

        dval = GetRationalVal(propItem.Value)

        Return dval
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS Speed value
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSSpeed(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal speed As Double)
        ' Same save pattern as the other setters.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSSpeed(imgOut, speed)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS Speed value
    ''' </summary>
    ''' <param name="img"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSSpeed(ByVal img As System.Drawing.Image, ByVal speed As Double)
        ' Speed rounded to one decimal with the sign dropped, so 12.34 is stored as 123/10.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim v() As Byte

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSSpeed)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSSpeed
        End Try

        v = GetBytes(speed, 1)

        propItem.Len = v.Length
        propItem.Type = PropertyTagType.Rational
        propItem.Value = v

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Gets the EXIF GPS Measure Mode (2 or 3)
    ''' </summary>
    ''' <param name="ImageFileName"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSMeasureMode(ByVal ImageFileName As String) As String
        ' Same open and delegate pattern for the measure mode text.
        Dim fstream As FileStream
        Dim img As Image

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(ImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            Return GetGPSMeasureMode(img)
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
        End Try
    End Function

    ''' <summary>
    ''' Gets the EXIF GPS Measure Mode (2 or 3)
    ''' </summary>
    ''' <param name="img"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function GetGPSMeasureMode(ByVal img As System.Drawing.Image) As String
        ' Returns GPSMeasureMode without its terminator, a single digit when written by
        ' SetGPSMeasureMode.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim v As String

        propItem = img.GetPropertyItem(PropertyTagID.GPSMeasureMode)
        encoding = New System.Text.ASCIIEncoding()

        v = encoding.GetString(propItem.Value, 0, propItem.Len - 1)
        Return v
    End Function

    ''' <summary>
    ''' Sets the EXIF GPS Measure Mode (2 or 3)
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="GPSMeasureMode"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSMeasureMode(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal GPSMeasureMode As String)
        ' Same save pattern as the other setters.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim imgOut As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            imgOut = System.Drawing.Image.FromStream(fstream, False, False)

            SetGPSMeasureMode(imgOut, GPSMeasureMode)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                imgOut.Dispose()
                img = Image.FromFile(tempFileName)
                img.Save(destinationImageFileName)
            Else
                imgOut.Save(destinationImageFileName)
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets the EXIF GPS Measure Mode (2 or 3)
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="GPSMeasureMode"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSMeasureMode(ByVal img As System.Drawing.Image, ByVal GPSMeasureMode As String)
        ' Only the first character is kept, so 3 and 30 both store 3; an empty string throws.
        Dim propItem As System.Drawing.Imaging.PropertyItem
        Dim encoding As System.Text.ASCIIEncoding
        Dim v() As Byte

        Try
            propItem = img.GetPropertyItem(PropertyTagID.GPSMeasureMode)
        Catch ex As Exception
            propItem = img.PropertyItems(0)
            propItem.Id = PropertyTagID.GPSMeasureMode
        End Try

        encoding = New System.Text.ASCIIEncoding()
        ReDim v(1)

        encoding.GetBytes(GPSMeasureMode, 0, 1, v, 0)

        propItem.Len = v.Length
        propItem.Type = PropertyTagType.ASCII
        propItem.Value = v

        img.SetPropertyItem(propItem)
    End Sub

    ''' <summary>
    ''' Removes ALL EXIF GPS tag information
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <remarks></remarks>
    Public Shared Sub RemoveGPSAttributes(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String)
        ' The in-place path copies the temporary file over the source, like SetDateTime, rather
        ' than reopening and re-saving it.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim tempFileName As String = ""

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            img = System.Drawing.Image.FromStream(fstream, False, False)

            RemoveGPSAttributes(img)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                img.Save(tempFileName)
                fstream.Close()
                fstream.Dispose()
                img.Dispose()
                ' The stream and image are released just above, so the copy can overwrite the
                ' source.
                System.IO.File.Copy(tempFileName, destinationImageFileName, True)
            Else
                img.Save(destinationImageFileName)
            End If

        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Removes ALL EXIF GPS tag information
    ''' </summary>
    ''' <param name="img"></param>
    ''' <remarks></remarks>
    Public Shared Sub RemoveGPSAttributes(ByVal img As System.Drawing.Image)
        ' The outer Try only rethrows; the inner Try blocks swallow every per-tag failure, so
        ' removing tags from an image with no GPS data at all completes without error. Only IDs 0
        ' through 30 are removed; the date, Software and GPSInfo_IFD_Pointer tags stay.
        Try
            ' Each removal has its own Try, so a tag the image lacks, which raises
            ' ArgumentException under Windows GDI+ and a GenericError Exception under libgdiplus,
            ' does not stop the remaining removals.
            Try : img.RemovePropertyItem(PropertyTagID.GPSVersionID) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSLatitudeRef) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSLatitude) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSLongitudeRef) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSLongitude) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSAltitudeRef) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSAltitude) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSTimeStamp) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSSatellites) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSStatus) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSMeasureMode) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDop) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSSpeedRef) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSSpeed) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSTrackRef) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSTrack) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSImgDirectionRef) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSImgDirection) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSMapDatum) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDestLatitudeRef) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDestLatitude) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDestLongitudeRef) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDestLongitude) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDestBearingRef) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDestBearing) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDestDistanceRef) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDestDistance) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSProcessingMethod) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSAreaInformation) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDateStamp) : Catch ex As Exception : End Try
            Try : img.RemovePropertyItem(PropertyTagID.GPSDifferential) : Catch ex As Exception : End Try
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    ''' <summary>
    ''' Edge where WatermarkImage draws the caption strip; SetGPSAttributes also uses it to decide
    ''' whether a logo on the same edge must be moved clear of the strip.
    ''' </summary>
    Public Enum LocationWatermarkPosition As Integer
        Top = 0
        Bottom = 1
    End Enum

    ''' <summary>
    ''' Corner used by WatermarkImageLogo; bottom corners are raised and top corners lowered by
    ''' pixelsFromPosition.
    ''' </summary>
    Public Enum LogoWatermarkPosition As Integer
        TopLeft = 0
        TopRight = 1
        BottomLeft = 2
        BottomRight = 3
    End Enum

    ''' <summary>
    ''' Sets all Calmeren GPS attributes
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="location"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSAttributes(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal location As CalmerenLocation, Optional ByVal SetImgDirection As Boolean = False, Optional ByVal AddWatermark As Boolean = False, Optional ByVal imgLogo As Image = Nothing, Optional ByVal WatermarkPosition As LocationWatermarkPosition = LocationWatermarkPosition.Bottom, Optional ByVal LogoPosition As LogoWatermarkPosition = LogoWatermarkPosition.BottomRight)
        ' One photo's full pass: load, optionally caption with the location, optionally add a
        ' logo, write the GPS tags, save as JPEG whatever the source format, then run the saved
        ' file through ExifControl's ReadExifInfo and WriteExifInfo. The tags are written after
        ' the drawing steps, onto the bitmap that is actually saved.
        Dim fstream As FileStream = Nothing
        Dim img As Bitmap = Nothing
        Dim imgSource As Bitmap = Nothing
        Dim tempFileName As String = ""

        Try
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            img = Bitmap.FromStream(fstream, False, False)
            imgSource = img
            ' When WatermarkImage draws a caption, the returned bitmap's Tag holds the caption's
            ' text height as a Single; when no font size fits it returns the same bitmap with Tag
            ' unset.
            If AddWatermark = True Then img = WatermarkImage(img, location, SetImgDirection, WatermarkPosition)
            If imgLogo IsNot Nothing Then
                ' A Single in Tag means a caption was drawn. A logo on the caption's edge is
                ' offset by that height rounded up, so a 37.4-pixel strip moves a bottom logo up
                ' 38 pixels. A logo on the opposite edge, or any logo when no caption was drawn,
                ' gets offset 0.
                If TypeOf img.Tag Is Single Then
                    Select Case WatermarkPosition
                        Case LocationWatermarkPosition.Bottom
                            Select Case LogoPosition
                                Case LogoWatermarkPosition.BottomLeft, LogoWatermarkPosition.BottomRight
                                    img = WatermarkImageLogo(img, imgLogo, Math.Ceiling(CSng(img.Tag)), LogoPosition)
                                Case Else
                                    img = WatermarkImageLogo(img, imgLogo, 0, LogoPosition)
                            End Select
                        Case LocationWatermarkPosition.Top
                            Select Case LogoPosition
                                Case LogoWatermarkPosition.TopLeft, LogoWatermarkPosition.TopRight
                                    img = WatermarkImageLogo(img, imgLogo, Math.Ceiling(CSng(img.Tag)), LogoPosition)
                                Case Else
                                    img = WatermarkImageLogo(img, imgLogo, 0, LogoPosition)
                            End Select
                    End Select
                Else
                    img = WatermarkImageLogo(img, imgLogo, 0, LogoPosition)
                End If
            End If

            ' Writes the GPS block onto the final bitmap after all drawing, so the saved file
            ' carries it.
            SetGPSAttributes(img, location, SetImgDirection)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                ' Saved explicitly as JPEG, so the output is JPEG even when the source was another
                ' format.
                img.Save(tempFileName, Imaging.ImageFormat.Jpeg)
                fstream.Close()
                fstream.Dispose()
                img.Dispose()
                ' The saved temporary file is run through ReadExifInfo then WriteExifInfo before
                ' it is copied over the destination; unlike in WatermarkImage, errors from this
                ' step are not caught and reach the caller.
                Dim exifControl As New AiSEXIFLib.ExifControl
                exifControl.ReadExifInfo(tempFileName)
                exifControl.WriteExifInfo(tempFileName)
                System.IO.File.Copy(tempFileName, destinationImageFileName, True)
            Else
                ' Different destination: save straight there as JPEG, then run ExifControl on that
                ' file.
                img.Save(destinationImageFileName, Imaging.ImageFormat.Jpeg)
                Dim exifControl As New AiSEXIFLib.ExifControl
                exifControl.ReadExifInfo(destinationImageFileName)
                exifControl.WriteExifInfo(destinationImageFileName)

            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            ' The caption and logo steps replace img; the bitmap loaded from the file goes here.
            If Not (imgSource Is Nothing) Then
                imgSource.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Sets all Calmeren GPS attributes
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <param name="location"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSAttributesTIFF(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal location As CalmerenLocation, Optional ByVal SetImgDirection As Boolean = False, Optional ByVal AddWatermark As Boolean = False, Optional ByVal imgLogo As Image = Nothing, Optional ByVal WatermarkPosition As LocationWatermarkPosition = LocationWatermarkPosition.Bottom, Optional ByVal LogoPosition As LogoWatermarkPosition = LogoWatermarkPosition.BottomRight)
        ' Same pipeline as SetGPSAttributes, with the same caption and logo rules, but both saves
        ' use the TIFF encoder, so the output file is TIFF.
        Dim fstream As FileStream = Nothing
        Dim img As Bitmap = Nothing
        Dim imgSource As Bitmap = Nothing
        Dim tempFileName As String = ""

        Try
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            img = Bitmap.FromStream(fstream, False, False)
            imgSource = img
            If AddWatermark = True Then img = WatermarkImage(img, location, SetImgDirection, WatermarkPosition)
            If imgLogo IsNot Nothing Then
                If TypeOf img.Tag Is Single Then
                    Select Case WatermarkPosition
                        Case LocationWatermarkPosition.Bottom
                            Select Case LogoPosition
                                Case LogoWatermarkPosition.BottomLeft, LogoWatermarkPosition.BottomRight
                                    img = WatermarkImageLogo(img, imgLogo, Math.Ceiling(CSng(img.Tag)), LogoPosition)
                                Case Else
                                    img = WatermarkImageLogo(img, imgLogo, 0, LogoPosition)
                            End Select
                        Case LocationWatermarkPosition.Top
                            Select Case LogoPosition
                                Case LogoWatermarkPosition.TopLeft, LogoWatermarkPosition.TopRight
                                    img = WatermarkImageLogo(img, imgLogo, Math.Ceiling(CSng(img.Tag)), LogoPosition)
                                Case Else
                                    img = WatermarkImageLogo(img, imgLogo, 0, LogoPosition)
                            End Select
                    End Select
                Else
                    img = WatermarkImageLogo(img, imgLogo, 0, LogoPosition)
                End If
            End If

            SetGPSAttributes(img, location, SetImgDirection)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                ' TIFF encoder named explicitly, as the temporary file name carries no image
                ' extension to go by.
                img.Save(tempFileName, Imaging.ImageFormat.Tiff)
                fstream.Close()
                fstream.Dispose()
                img.Dispose()
                Dim exifControl As New AiSEXIFLib.ExifControl
                exifControl.ReadExifInfo(tempFileName)
                exifControl.WriteExifInfo(tempFileName)
                System.IO.File.Copy(tempFileName, destinationImageFileName, True)
            Else
                img.Save(destinationImageFileName, Imaging.ImageFormat.Tiff)
                Dim exifControl As New AiSEXIFLib.ExifControl
                exifControl.ReadExifInfo(destinationImageFileName)
                exifControl.WriteExifInfo(destinationImageFileName)

            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            ' The caption and logo steps replace img; the bitmap loaded from the file goes here.
            If Not (imgSource Is Nothing) Then
                imgSource.Dispose()
            End If
            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub


    ''' <summary>
    ''' Sets all Calmeren GPS attributes
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="location"></param>
    ''' <remarks></remarks>
    Public Shared Sub SetGPSAttributes(ByVal img As System.Drawing.Image, ByVal location As CalmerenLocation, ByVal SetImgDirection As Boolean)
        Dim i As Integer
        Try
            ' Removing first means GPS tags that location does not supply, such as
            ' GPSDestLatitude, cannot survive from earlier data.
            RemoveGPSAttributes(img)

            ' Sets the first existing item back onto the image unchanged, with its error
            ' swallowed. On an image with no items at all, the later borrow-an-item fallbacks
            ' throw IndexOutOfRangeException, which the ArgumentException filters let through.
            Try : img.SetPropertyItem(img.PropertyItems(0)) : Catch ex As Exception : End Try

            ' Stored as the bytes 2, 2, 0, 0 and read back as 2.2.0.0.
            Try : SetGPSVersionID(img, 2, 2, 0, 0) : Catch ex As ArgumentException : End Try
            Try : SetGPSLatitude(img, location.GetGeodeticLatitude) : Catch ex As ArgumentException : End Try
            Try : SetGPSLongitude(img, location.GetGeodeticLongitude) : Catch ex As ArgumentException : End Try
            Try : SetGPSAltitude(img, location.Altitude) : Catch ex As ArgumentException : End Try
            Try : SetGPSTimeStamp(img, location.DateTime) : Catch ex As ArgumentException : End Try
            Try : SetGPSSatellites(img, location.Signal) : Catch ex As ArgumentException : End Try
            Try
                ' A Signal above 3 stores measure mode 3, otherwise 2; for example 4 gives 3 and 3
                ' gives 2.
                Select Case location.Signal
                    Case Is > 3
                        SetGPSMeasureMode(img, "3")
                    Case Else
                        SetGPSMeasureMode(img, "2")
                End Select
            Catch ex As ArgumentException : End Try
            Try : SetGPSSpeedRef(img, "K") : Catch ex As ArgumentException : End Try
            Try : SetGPSSpeed(img, location.Speed) : Catch ex As ArgumentException : End Try
            Try : SetGPSTrackRef(img, "T") : Catch ex As ArgumentException : End Try
            Try : SetGPSTrack(img, location.Course) : Catch ex As ArgumentException : End Try
            ' Image direction reuses location.Course, the same value written as the track, and is
            ' written only when SetImgDirection is True.
            If SetImgDirection = True Then
                Try : SetGPSImgDirectionRef(img, "T") : Catch ex As ArgumentException : End Try
                Try : SetGPSImgDirection(img, location.Course) : Catch ex As ArgumentException : End Try
            End If
            Try : SetGPSMapDatum(img, "WGS 84") : Catch ex As ArgumentException : End Try
            ' Reads every item currently on the image and sets it again one by one, so items
            ' borrowed and relabelled above are stored once more before Software is added.
            For i = 0 To img.PropertyItems.Length - 1
                img.SetPropertyItem(img.PropertyItems(i))
            Next
            Try
                SetSoftwareUsed(img, My.Application.Info.ProductName & " " & My.Application.Info.Version.Major & "." & My.Application.Info.Version.Minor & "." & My.Application.Info.Version.Revision)
            Catch ex As ArgumentException : End Try
        Catch ex As Exception
            Throw ex
        End Try
    End Sub

    Private Shared Function ThumbnailCallback() As Boolean
        Return False
    End Function

    ''' <summary>
    ''' Resizes the image if the width or height is bigger than an inputted value
    ''' The method reads and writes the EXIF info in the event a resize takes place
    ''' Returns true if the resize process is successful
    ''' </summary>
    ''' <param name="SourceImageFileName"></param>
    ''' <param name="maxPixels"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ResizeImage(ByVal SourceImageFileName As String, ByVal DestinationImageFileName As String, ByVal maxPixels As Integer) As Boolean
        ' Scales a file so its longer side is maxPixels. When the image already fits, the file is
        ' copied unchanged; otherwise the resized bitmap is saved as JPEG and run through
        ' ExifControl. success is set on both non-throwing paths, so the method returns True
        ' whenever it returns at all, and failures surface as exceptions.
        Dim fstream As FileStream = Nothing
        Dim img As Image = Nothing
        Dim newimage As Image = Nothing
        Dim success As Boolean = False
        Dim exifControl As New AiSEXIFLib.ExifControl

        Try
            'Create FileStream and Image from the image file
            fstream = New FileStream(SourceImageFileName, FileMode.Open, FileAccess.Read)
            ' useEmbeddedColorManagement is True here, unlike the other loaders in this class, so
            ' any embedded color profile is applied while decoding.
            img = System.Drawing.Image.FromStream(fstream, True, False)

            newimage = ResizeImage(img, maxPixels)

            If newimage Is Nothing Then
                ' No resize was needed, so the file is copied byte for byte and its encoding and
                ' tags stay as they were; a file resized in place is left as it is. This runs while
                ' the source stream is still open for shared reading.
                If SourceImageFileName <> DestinationImageFileName Then System.IO.File.Copy(SourceImageFileName, DestinationImageFileName, True)
                success = True
            Else

                ' The source stream and image are released before the save, which allows the
                ' destination to be the source path.
                fstream.Close()
                fstream.Dispose()
                img.Dispose()

                newimage.Save(DestinationImageFileName, Imaging.ImageFormat.Jpeg)
                exifControl.ReadExifInfo(DestinationImageFileName)
                exifControl.WriteExifInfo(DestinationImageFileName)
                success = True
            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If Not (newimage Is Nothing) Then
                newimage.Dispose()
            End If
        End Try

        Return success
    End Function

    ''' <summary>
    ''' Resizes the image if the width or height is bigger than an inputted value
    ''' The EXIF properties are copied onto the resized image
    ''' Returns Nothing if no resize is required
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="maxPixels"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function ResizeImage(ByVal img As System.Drawing.Image, ByVal maxPixels As Integer) As System.Drawing.Image
        ' Computes a size whose longer side equals maxPixels and whose other side keeps the aspect
        ' ratio, then redraws with high-quality bicubic scaling and copies every property item
        ' across. A 4000 x 3000 image with maxPixels 1024 becomes 1024 x 768; square images take
        ' the height branch.
        Dim graphic As Graphics
        Dim newImage As Bitmap
        Dim newWidth As Integer
        Dim newHeight As Integer
        Dim propItem As Imaging.PropertyItem

        'Find the new image dimensions
        If img.Width > img.Height Then
            newWidth = maxPixels
            newHeight = CInt((maxPixels / img.Width) * img.Height)
        Else
            newHeight = maxPixels
            newWidth = CInt((maxPixels / img.Height) * img.Width)
        End If

        'If the new image does not require a resize, just return nothing
        If (img.Width <= newWidth) And (img.Height <= newHeight) Then
            Return Nothing
        Else
            'Create the new, resized image and properties
            newImage = New Bitmap(newWidth, newHeight, img.PixelFormat)
            newImage.SetResolution(img.HorizontalResolution, img.VerticalResolution)
            graphic = Graphics.FromImage(newImage)

            'Draw the new image with the inputs
            graphic.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            graphic.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            graphic.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            ' Draws the whole source rectangle into the whole new bitmap, scaling both axes at
            ' once.
            graphic.DrawImage(img, New Rectangle(0, 0, newImage.Width, newImage.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel)
            graphic.Dispose()

            'Attach the exif properties onto the image
            For Each propItem In img.PropertyItems
                newImage.SetPropertyItem(propItem)
            Next

            'Return the resized image
            Return newImage
        End If
    End Function

    ''' <summary>
    ''' Watermarks the image file with the location information
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <remarks></remarks>
    Public Shared Sub WatermarkImage(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal location As CalmerenLocation, ByVal SetImgDirection As Boolean, ByVal Position As LocationWatermarkPosition)
        ' Captions a file with the location and saves it as JPEG. Unlike the GPS setters, the
        ' in-place path copies the temporary file over the source instead of reopening it.
        Dim fstream As FileStream = Nothing
        Dim img As Bitmap = Nothing
        Dim imgOut As Bitmap = Nothing
        Dim tempFileName As String = ""


        Try
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            img = Bitmap.FromStream(fstream, False, False)

            ' When no font size fits, imgOut is the very bitmap img refers to.
            imgOut = WatermarkImage(img, location, SetImgDirection, Position)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName, Imaging.ImageFormat.Jpeg)

                fstream.Close()
                fstream.Dispose()
                ' The source stream and bitmap are released before the copy so the source path can
                ' be overwritten.
                img.Dispose()
                'Attach the exif properties onto the image
                Try
                    ' ExifControl errors are shown in a message box and not rethrown. The
                    ' captioned copy still goes over the destination.
                    Dim exifControl As New AiSEXIFLib.ExifControl
                    exifControl.ReadExifInfo(tempFileName)
                    exifControl.WriteExifInfo(tempFileName)
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                End Try
                System.IO.File.Copy(tempFileName, destinationImageFileName, True)
            Else
                imgOut.Save(destinationImageFileName, Imaging.ImageFormat.Jpeg)
                Try
                    Dim exifControl As New AiSEXIFLib.ExifControl
                    exifControl.ReadExifInfo(destinationImageFileName)
                    exifControl.WriteExifInfo(destinationImageFileName)
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                End Try

            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If

            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Watermark the image with the date, location lat/long, altitude and course
    ''' </summary>
    ''' <param name="img"></param>
    ''' <param name="location"></param>
    ''' <param name="SetImgDirection"></param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function WatermarkImage(ByVal img As Image, ByVal location As CalmerenLocation, ByVal SetImgDirection As Boolean, ByVal Position As LocationWatermarkPosition) As System.Drawing.Image
        ' Draws the source onto a new bitmap of the same size and format and overlays a one-line
        ' caption with date, latitude, longitude, altitude and, when SetImgDirection is True,
        ' course. The font grows one size at a time until the text is wider than the image or
        ' taller than 6 percent of its height, then steps back one size. The new bitmap's Tag gets
        ' the text height for SetGPSAttributes; if even size 1 does not fit, the source is
        ' returned unchanged.
        Dim graphic As Graphics
        Dim newImage As Bitmap

        Dim FontSize As Integer = 0
        Dim SquareHeight As Integer
        Dim SquareWidth As Integer
        Dim fnt As Font
        Dim fntdims As Drawing.SizeF
        Dim PaddingX As Integer
        ' Both are zero, so the caption area spans the full width and sits flush with the edge;
        ' PaddingTop is derived from PaddingRight and is also zero.
        Dim PaddingLeft As Double = 0
        Dim PaddingRight As Double = 0
        Dim PaddingTop As Integer
        ' Share of the image height allowed for the caption text: 6 percent, so 180 pixels for a
        ' 3000-pixel-tall image.
        Dim PaddingBottom As Double = 0.06
        Dim text As String = ""
        Dim sf As New StringFormat
        Dim textCenterX As Double
        Dim topPos As Double

        ' Centre alignment makes DrawString centre each line on the x coordinate it is given.
        sf.Alignment = StringAlignment.Center

        Try
            PaddingX = CInt(PaddingLeft * img.Width)
            PaddingTop = CInt(PaddingRight * img.Height)
            SquareHeight = CInt(PaddingBottom * img.Height)
            SquareWidth = img.Width - PaddingX * 2
            newImage = New Bitmap(img.Width, img.Height, img.PixelFormat)
            newImage.SetResolution(img.HorizontalResolution, img.VerticalResolution)
            graphic = Graphics.FromImage(newImage)
            graphic.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            graphic.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            graphic.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            ' GetDateTime reads DateTimeOriginal from the source, showing DateTime.MinValue when
            ' it is missing; replacing :mm with :mm:ss adds seconds to a format such as HH:mm.
            text = text & "Date: " & Format(GetDateTime(img), location.DateTimeFormat.Replace(":mm", ":mm:ss"))
            text = text & "  Lat: " & location.GetLatitude
            text = text & "  Lon: " & location.GetLongitude
            text = text & "  Alt: " & location.GetAltitude(True)
            text = text & IIf(SetImgDirection = True, "  Course: " & location.GetCourse, "")

            ' Measured without a width limit so the text is never wrapped during the search; the
            ' loop stops at the first size that is too wide or too tall, and each trial font is
            ' disposed at once.
            Do
                FontSize = FontSize + 1
                fnt = New Font("Tahoma", FontSize, FontStyle.Bold)
                fntdims = graphic.MeasureString(text, fnt)
                fnt.Dispose()
            Loop Until fntdims.Width > SquareWidth Or fntdims.Height > SquareHeight
            ' Steps back to the last size that fit; 0 means no size fit and the caption is
            ' skipped.
            FontSize = FontSize - 1
            If FontSize > 0 Then
                fnt = New Font("Tahoma", FontSize, FontStyle.Bold)
                ' Measured again with SquareWidth as the layout width; this height sizes the strip
                ' and is stored in Tag.
                fntdims = graphic.MeasureString(text, fnt, SquareWidth)
                Dim background As SolidBrush = New SolidBrush(Color.FromArgb(255, 255, 255, 255))
                Dim backgroundShadow As SolidBrush = New SolidBrush(Color.FromArgb(255, 0, 0, 0))
                Dim brush As New SolidBrush(System.Drawing.Color.DarkSlateGray)
                ' Horizontal centre of the image, used with the centre alignment in sf.
                textCenterX = img.Width / 2
                ' PaddingTop is 0, so the text's top edge sits one text height above the bottom
                ' edge.
                topPos = img.Height - PaddingTop - fntdims.Height

                ' The source is copied first so the strip and text are drawn over it.
                graphic.DrawImage(img, New Rectangle(0, 0, img.Width, img.Height), 0, 0, img.Width, img.Height, GraphicsUnit.Pixel)
                If Position = LocationWatermarkPosition.Top Then
                    ' A strip one text height tall across the full width in DarkSlateGray at alpha
                    ' 110 of 255, so the photo shows through; only the colour of brush is used.
                    graphic.FillRectangle(New SolidBrush(Color.FromArgb(110, brush.Color.R, brush.Color.G, brush.Color.B)), CSng(0), CSng(0), CSng(img.Width), CSng(fntdims.Height))
                    ' Black text one pixel right and down, then white text on top, gives a drop
                    ' shadow.
                    graphic.DrawString(text, fnt, backgroundShadow, CSng(textCenterX + 1), CSng(1), sf)
                    graphic.DrawString(text, fnt, background, CSng(textCenterX), CSng(0), sf)
                Else
                    graphic.FillRectangle(New SolidBrush(Color.FromArgb(110, brush.Color.R, brush.Color.G, brush.Color.B)), CSng(0), CSng(img.Height - fntdims.Height), CSng(img.Width), CSng(fntdims.Height))
                    graphic.DrawString(text, fnt, backgroundShadow, CSng(textCenterX + 1), CSng(topPos + 1), sf)
                    graphic.DrawString(text, fnt, background, CSng(textCenterX), CSng(topPos), sf)
                End If
                graphic.Dispose()
                fnt.Dispose()
                Dim propItem As Imaging.PropertyItem
                For Each propItem In img.PropertyItems
                    newImage.SetPropertyItem(propItem)
                Next

                ' fntdims.Height is a Single, the type SetGPSAttributes tests for before it uses
                ' the value as the logo offset.
                newImage.Tag = fntdims.Height

                Return newImage
            End If
            ' The source itself is returned, without a caption and without a Tag.
            Return img
        Catch ex As Exception
            Throw ex
        End Try
    End Function


    ''' <summary>
    ''' Watermarks the image file with a logo image
    ''' </summary>
    ''' <param name="sourceImageFileName"></param>
    ''' <remarks></remarks>
    Public Shared Sub WatermarkImageLogo(ByVal sourceImageFileName As String, ByVal destinationImageFileName As String, ByVal sourceImage As Image, Optional ByVal pixelsFromPosition As Integer = 0, Optional ByVal Position As LogoWatermarkPosition = LogoWatermarkPosition.BottomRight)
        ' Same save pattern as the file overload of WatermarkImage, with the logo overlay as the
        ' drawing step; ExifControl errors are reported in a message box and the save still
        ' completes.
        Dim fstream As FileStream = Nothing
        Dim img As Bitmap = Nothing
        Dim imgOut As Bitmap = Nothing
        Dim tempFileName As String = ""

        Try
            fstream = New FileStream(sourceImageFileName, FileMode.Open, FileAccess.Read)
            img = Bitmap.FromStream(fstream, False, False)

            ' pixelsFromPosition defaults to 0 here, so a logo added through this overload sits
            ' flush in its corner unless the caller passes an offset.
            imgOut = WatermarkImageLogo(img, sourceImage, pixelsFromPosition, Position)

            If sourceImageFileName = destinationImageFileName Then
                tempFileName = My.Computer.FileSystem.GetTempFileName
                imgOut.Save(tempFileName, Imaging.ImageFormat.Jpeg)

                fstream.Close()
                fstream.Dispose()
                img.Dispose()
                'Attach the exif properties onto the image
                Try
                    Dim exifControl As New AiSEXIFLib.ExifControl
                    exifControl.ReadExifInfo(tempFileName)
                    exifControl.WriteExifInfo(tempFileName)
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                End Try
                System.IO.File.Copy(tempFileName, destinationImageFileName, True)
            Else
                imgOut.Save(destinationImageFileName, Imaging.ImageFormat.Jpeg)
                Try
                    Dim exifControl As New AiSEXIFLib.ExifControl
                    exifControl.ReadExifInfo(destinationImageFileName)
                    exifControl.WriteExifInfo(destinationImageFileName)
                Catch ex As Exception
                    MsgBox(ex.Message, MsgBoxStyle.Exclamation)
                End Try

            End If
        Catch ex As Exception
            Throw ex
        Finally
            If Not (fstream Is Nothing) Then
                fstream.Close()
                fstream.Dispose()
            End If
            If Not (img Is Nothing) Then
                img.Dispose()
            End If
            If Not (imgOut Is Nothing) Then
                imgOut.Dispose()
            End If

            If tempFileName <> "" Then
                Try
                    System.IO.File.Delete(tempFileName)
                Catch ex As Exception
                End Try
            End If
        End Try
    End Sub

    ''' <summary>
    ''' Draws the source and then a scaled logoImage into one corner of a new bitmap, and copies the
    ''' source's property items across. The logo is 12 percent of the source's longer side wide and
    ''' keeps its own aspect ratio: a 4000 x 3000 source with a 200 x 100 logo gives a 480 x 240
    ''' logo, at x 3520 in the right corners.
    ''' </summary>
    Public Shared Function WatermarkImageLogo(ByVal sourceImage As Image, ByVal logoImage As Image, Optional ByVal pixelsFromPosition As Integer = 0, Optional ByVal Position As LogoWatermarkPosition = LogoWatermarkPosition.BottomRight) As Image
        Try

            Dim graphic As Graphics
            Dim newImage As Bitmap
            Dim LogoWidth As Integer
            Dim LogoHeight As Integer, x As Integer, y As Integer

            'Create the new image and properties
            newImage = New Bitmap(sourceImage.Width, sourceImage.Height, sourceImage.PixelFormat)
            newImage.SetResolution(sourceImage.HorizontalResolution, sourceImage.VerticalResolution)
            graphic = Graphics.FromImage(newImage)

            'Draw the new image with the inputs
            graphic.SmoothingMode = Drawing2D.SmoothingMode.HighQuality
            graphic.InterpolationMode = Drawing2D.InterpolationMode.HighQualityBicubic
            graphic.PixelOffsetMode = Drawing2D.PixelOffsetMode.HighQuality
            ' Portrait images use the height, so the logo size depends on the longer side: a 3000
            ' x 4000 source also gives a 480-pixel-wide logo.
            If sourceImage.Width >= sourceImage.Height Then
                LogoWidth = CInt(sourceImage.Width * 0.12)
                LogoHeight = CInt((LogoWidth / logoImage.Width) * logoImage.Height)
            Else
                LogoWidth = CInt(sourceImage.Height * 0.12)
                LogoHeight = CInt((LogoWidth / logoImage.Width) * logoImage.Height)
            End If

            ' Any value outside the four members leaves x and y at 0, the top-left corner.
            Select Case Position
                Case LogoWatermarkPosition.BottomLeft
                    x = 0
                    ' Bottom corners move up by pixelsFromPosition, which SetGPSAttributes sets to
                    ' the caption height so the logo clears the strip.
                    y = sourceImage.Height - LogoHeight - pixelsFromPosition
                Case LogoWatermarkPosition.BottomRight
                    x = sourceImage.Width - LogoWidth
                    y = sourceImage.Height - LogoHeight - pixelsFromPosition
                Case LogoWatermarkPosition.TopLeft
                    x = 0
                    ' Top corners move down by the same offset.
                    y = pixelsFromPosition
                Case LogoWatermarkPosition.TopRight
                    x = sourceImage.Width - LogoWidth
                    y = pixelsFromPosition
            End Select

            graphic.DrawImage(sourceImage, New Rectangle(0, 0, sourceImage.Width, sourceImage.Height), 0, 0, sourceImage.Width, sourceImage.Height, GraphicsUnit.Pixel)
            ' Drawn after the source, so the logo covers the pixels beneath it, while transparent
            ' logo pixels let the photo show through.
            graphic.DrawImage(logoImage, New Rectangle(x, y, LogoWidth, LogoHeight), 0, 0, logoImage.Width, logoImage.Height, GraphicsUnit.Pixel)

            graphic.Dispose()
            Dim propItem As Imaging.PropertyItem
            ' Property items come from sourceImage, so tags already written before the logo step
            ' are kept on the returned bitmap.
            For Each propItem In sourceImage.PropertyItems
                newImage.SetPropertyItem(propItem)
            Next
            Return newImage
        Catch ex As Exception
            Throw ex
        End Try
    End Function

End Class
