' Stand-in for the AiSEXIFLib EXIF COM control, which cannot be had here. It does what EXIF.vb
' asks of it: ReadExifInfo keeps a JPEG's EXIF block (its APP1 "Exif" segment) and WriteExifInfo
' writes that block back into the named JPEG, in place of any EXIF block the file has. A TIFF
' holds its tags in its own header, so it gives no block and is left as it is.

Namespace AiSEXIFLib

    Public Class ExifControl

        Private exifSegment As Byte()

        Public Sub ReadExifInfo(ByVal path As String)
            Dim jpeg As Byte() = File.ReadAllBytes(path)
            exifSegment = Nothing
            If Not IsJpeg(jpeg) Then Return
            For Each segment As Byte() In Segments(jpeg)
                If IsExif(segment) Then
                    exifSegment = segment
                    Exit For
                End If
            Next
        End Sub

        ''' <summary>
        ''' Without a block read before, the file is left as it is.
        ''' </summary>
        Public Sub WriteExifInfo(ByVal path As String)
            If exifSegment Is Nothing Then Return
            Dim jpeg As Byte() = File.ReadAllBytes(path)
            Dim output As New MemoryStream()
            Dim headerLength As Integer = 2

            output.Write(jpeg, 0, 2)
            output.Write(exifSegment, 0, exifSegment.Length)
            For Each segment As Byte() In Segments(jpeg)
                If Not IsExif(segment) Then output.Write(segment, 0, segment.Length)
                headerLength += segment.Length
            Next
            ' The scan data after the last header segment is copied as it is.
            output.Write(jpeg, headerLength, jpeg.Length - headerLength)
            File.WriteAllBytes(path, output.ToArray())
        End Sub

        ''' <summary>
        ''' The header segments of a JPEG, each with its marker and length bytes, up to the start of
        ''' the scan. A file that is not a JPEG throws InvalidDataException.
        ''' </summary>
        Private Shared Function Segments(ByVal jpeg As Byte()) As List(Of Byte())
            Dim list As New List(Of Byte())
            Dim position As Integer = 2
            Dim length As Integer

            If Not IsJpeg(jpeg) Then
                Throw New InvalidDataException("Not a JPEG file.")
            End If
            Do While position + 4 <= jpeg.Length AndAlso jpeg(position) = &HFF AndAlso jpeg(position + 1) <> &HDA
                length = jpeg(position + 2) * 256 + jpeg(position + 3) + 2
                Dim segment(length - 1) As Byte
                Array.Copy(jpeg, position, segment, 0, length)
                list.Add(segment)
                position += length
            Loop
            Return list
        End Function

        Private Shared Function IsJpeg(ByVal bytes As Byte()) As Boolean
            Return bytes.Length >= 4 AndAlso bytes(0) = &HFF AndAlso bytes(1) = &HD8
        End Function

        Private Shared Function IsExif(ByVal segment As Byte()) As Boolean
            Return segment(1) = &HE1 AndAlso segment.Length >= 10 AndAlso _
                   System.Text.Encoding.ASCII.GetString(segment, 4, 4) = "Exif"
        End Function

    End Class

End Namespace
