''' <summary>
''' EXIF tags round-trip in memory on an image loaded from a JPEG that has EXIF. On Mono a saved
''' JPEG keeps no tags and a new bitmap takes none, so resizing, captions and logos are tested on
''' the photo's pixels, as the file overloads load them (Image.FromStream gives no tags).
''' </summary>
Public Class ExifTests

    ''' <summary>
    ''' Both files are read from a data folder beside the test binaries.
    ''' </summary>
    Private Shared ReadOnly Photo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "photo.jpg")
    Private Shared ReadOnly Logo As String = Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "data", "logo.png")

    ''' <summary>
    ''' Loading through a MemoryStream gives the pixels without the EXIF tags, as the class comment
    ''' explains.
    ''' </summary>
    Private Shared Function Pixels() As Bitmap
        Return CType(Image.FromStream(New MemoryStream(File.ReadAllBytes(Photo))), Bitmap)
    End Function

    Private Shared Function Location() As CalmerenLocation
        ' A southern latitude, an eastern longitude and a negative altitude test the signs of the
        ' GPS tags; the record's time, 14:05, is distinct from the photo's own date.
        Dim locations As CalmerenLocations = Parse(Frame(2, New Date(2026, 7, 4, 14, 5, 0), -33.5, 151.25, altitude:=-20, speed:=88, course:=271, signal:=9))
        Return locations.Item(0)
    End Function

    <Fact>
    Public Sub ReadsAndSetsTheDate()
        Using img As Image = Image.FromFile(Photo)
            ' The photo's original date is 10:15:30, which the later checks rely on as unchanged.
            Assert.Equal(New Date(2026, 7, 4, 10, 15, 30), EXIF.GetDateTime(img))
            EXIF.SetDateTime(img, New Date(2027, 1, 2, 3, 4, 5))
            Assert.Equal(New Date(2027, 1, 2, 3, 4, 5), EXIF.GetDateTime(img))
        End Using
        ' A missing file gives Date.MinValue instead of an exception.
        Assert.Equal(Date.MinValue, EXIF.GetDateTime(Photo & ".missing"))
    End Sub

    <Fact>
    Public Sub ReadsThePhotosGPSTags()
        Using img As Image = Image.FromFile(Photo)
            ' A geodetic value is degrees times 600000, i.e. ten-thousandths of a minute: 45.5
            ' becomes 27300000.
            Assert.Equal(45.5 * 600000, EXIF.GetGPSLatitude(img).geodeticValue)
            Assert.Equal(-73.25 * 600000, EXIF.GetGPSLongitude(img).geodeticValue)
            Assert.Equal(12.5, EXIF.GetGPSAltitude(img))
        End Using
    End Sub

    <Fact>
    Public Sub SetsEveryGPSTagOfALocation()
        Using img As Image = Image.FromFile(Photo)
            EXIF.SetGPSAttributes(img, Location(), True)

            Assert.Equal(-33.5 * 600000, EXIF.GetGPSLatitude(img).geodeticValue)
            Assert.Equal(151.25 * 600000, EXIF.GetGPSLongitude(img).geodeticValue)
            Assert.Equal(-20, EXIF.GetGPSAltitude(img))
            ' Only the time of day is checked; it comes from the location's 14:05.
            Assert.Equal(New TimeSpan(14, 5, 0), EXIF.GetGPSTimeStamp(img).TimeOfDay)
            Assert.Equal("9", EXIF.GetGPSSatellites(img))
            Assert.Equal("3", EXIF.GetGPSMeasureMode(img))
            ' "K" and "T" are the EXIF references for km/h and for true north, the units the
            ' logger records in.
            Assert.Equal("K", EXIF.GetGPSSpeedRef(img))
            Assert.Equal(88, EXIF.GetGPSSpeed(img))
            Assert.Equal("T", EXIF.GetGPSTrackRef(img))
            Assert.Equal(271, EXIF.GetGPSTrack(img))
            Assert.Equal("T", EXIF.GetGPSImgDirectionRef(img))
            Assert.Equal(271, EXIF.GetGPSImgDirection(img))
            Assert.Equal("WGS 84", EXIF.GetGPSMapDatum(img))
            Assert.Equal("2.2.0.0", EXIF.GetGPSVersionID(img))
            Assert.StartsWith("GaltaRel ", EXIF.GetSoftwareUsed(img))

            EXIF.RemoveGPSAttributes(img)
            ' Once the GPS tags are removed, reading the latitude throws, while the non-GPS date
            ' tag stays as it was.
            Assert.ThrowsAny(Of Exception)(Function() EXIF.GetGPSLatitude(img))
            Assert.Equal(New Date(2026, 7, 4, 10, 15, 30), EXIF.GetDateTime(img))
        End Using
    End Sub

    <Fact>
    Public Sub RejectsAnUnknownHemisphere()
        Using img As Image = Image.FromFile(Photo)
            Dim item As Imaging.PropertyItem = img.GetPropertyItem(EXIF.PropertyTagID.GPSLatitudeRef)
            ' A null-terminated "X" replaces the hemisphere reference; the value must be rejected
            ' rather than read as north or south.
            item.Value = New Byte() {Asc("X"), 0}
            img.SetPropertyItem(item)
            Assert.Throws(Of CalmerenException.InvalidSettingException)(Function() EXIF.GetGPSLatitude(img))
        End Using
    End Sub

    <Fact>
    Public Sub ResizesOnlyLargerImages()
        Using img As Image = Pixels()
            Using resized As Image = EXIF.ResizeImage(img, 80)
                ' The 160 x 120 photo keeps its 4:3 ratio: a width of 80 gives a height of 60.
                Assert.Equal(New Size(80, 60), resized.Size)
            End Using
            ' A target larger than the image gives Nothing, so images are never enlarged.
            Assert.Null(EXIF.ResizeImage(img, 400))
        End Using

        Dim destination As String = Path.GetTempFileName()
        Assert.True(EXIF.ResizeImage(Photo, destination, 60))
        ' The file overload follows the same ratio: a width of 60 gives 60 x 45.
        Assert.Equal(New Size(60, 45), EXIF.GetImageSize(destination))
        File.Delete(destination)
    End Sub

    <Fact>
    Public Sub WritesFilesInPlace()
        Dim copy As String = Path.GetTempFileName()
        File.Copy(Photo, copy, True)
        ' Resizing to 400, larger than the photo, still returns True, and the file stays byte for
        ' byte the same.
        Assert.True(EXIF.ResizeImage(copy, copy, 400))
        Assert.Equal(File.ReadAllBytes(Photo), File.ReadAllBytes(copy))

        EXIF.WatermarkImage(copy, copy, Location(), True, EXIF.LocationWatermarkPosition.Bottom)
        Using original As Bitmap = Pixels(), captioned As New Bitmap(copy)
            ' Pixel (0, 119) lies in the bottom row, where the caption band is drawn.
            Assert.NotEqual(original.GetPixel(0, 119), captioned.GetPixel(0, 119))
        End Using

        Using img As Image = Image.FromFile(Photo)
            img.Save(copy, Imaging.ImageFormat.Tiff)
        End Using
        ' Source and destination are the same file here as well, and the result must still be a
        ' TIFF.
        EXIF.SetGPSAttributesTIFF(copy, copy, Location())
        Using tiff As Image = Image.FromFile(copy)
            Assert.Equal(Imaging.ImageFormat.Tiff, tiff.RawFormat)
        End Using
        File.Delete(copy)
    End Sub

    <Fact>
    Public Sub CaptionsAndMarksWithALogo()
        Using img As Bitmap = Pixels(), logoImage As Image = Image.FromFile(Logo)
            Using captioned As Bitmap = CType(EXIF.WatermarkImage(img, Location(), True, EXIF.LocationWatermarkPosition.Bottom), Bitmap)
                ' The returned bitmap carries the caption band's height, as a Single, in its Tag.
                Assert.IsType(Of Single)(captioned.Tag)
                ' Rounding up gives the whole rows the band covers.
                Dim band As Integer = CInt(Math.Ceiling(CSng(captioned.Tag)))
                Assert.InRange(band, 1, 120)
                Assert.NotEqual(img.GetPixel(0, 119), captioned.GetPixel(0, 119))
                ' The top-left pixel is untouched, so the caption only changes the bottom band.
                Assert.Equal(img.GetPixel(0, 0), captioned.GetPixel(0, 0))

                ' A 40 x 20 logo on a 160 x 120 photo is drawn 19 x 10 px in the corner.
                Using marked As Bitmap = CType(EXIF.WatermarkImageLogo(captioned, logoImage, band, EXIF.LogoWatermarkPosition.BottomRight), Bitmap)
                    ' This point lies 5 px above the band, inside the logo's corner placement; the
                    ' logo is expected to show a strong red there.
                    Dim pixel As Color = marked.GetPixel(150, 119 - band - 5)
                    Assert.True(pixel.R > 200 And pixel.G < 60 And pixel.B < 60, pixel.ToString())
                    ' The bottom row, inside the caption band, is the same as before, so the logo
                    ' sits above the band and does not cover it.
                    Assert.Equal(captioned.GetPixel(150, 119), marked.GetPixel(150, 119))
                End Using
            End Using
        End Using
    End Sub

    <Fact>
    Public Sub ConvertsRationals()
        ' The sign is dropped and one decimal gives a denominator of 10: 12.34 is stored as
        ' 123/10, i.e. 12.3.
        Dim altitude As Byte() = EXIF.GetBytes(-12.34, 1)
        Assert.Equal("123/10", EXIF.GetString(altitude))
        Assert.Equal("12.3", EXIF.GetRealString(altitude))
        Assert.Equal(12.3, EXIF.GetRationalVal(altitude), 6)

        Dim angle As Byte() = EXIF.GetBytes(New GeodeticLatLong(-27302500, 6))
        ' 27302500 / 600000 = 45.504166°; 0.504166 × 60 = 30.25 minutes, i.e. 30' 15", and six
        ' decimals give a denominator of 1000000.
        Assert.Equal("45/1 30/1 15000000/1000000", EXIF.GetString(angle))
        ' Reading the value back gives it without its sign.
        Assert.Equal(27302500, EXIF.GetGeodetic(angle).geodeticValue)

        Dim time As Byte() = EXIF.GetBytes(12, 0).Concat(EXIF.GetBytes(30.5, 1)).Concat(EXIF.GetBytes(15.5, 2)).ToArray()
        ' 12 h, 30.5 min and 15.5 s make 12:30:45.5; the asserted 12:30:45 shows that the half
        ' second is dropped.
        Assert.Equal(New TimeSpan(12, 30, 45), EXIF.GetRationalTimeStamp(time).TimeOfDay)
    End Sub

End Class
