' Converts images between GDI+ Bitmap, WPF BitmapImage, byte arrays, Base64 strings, files and
' URIs by encoding into a stream in one format and decoding it in the other. WPF sources are
' encoded as BMP, and GDI+ bitmaps pass to WPF as PNG. The Base64 helpers delegate to the
' byte-array converters. Several methods swallow exceptions and return Nothing or an empty string
' instead of throwing.
Imports System.Drawing
Imports System.Drawing.Imaging
Imports System.IO
Imports System.Windows.Media.Imaging

Public Class ImageConverter

    Public Shared Function BitmapImageToBitmap(BitmapImage As BitmapImage) As Bitmap

        Using outStream = New MemoryStream()

            Dim enc = New BmpBitmapEncoder()

            enc.Frames.Add(BitmapFrame.Create(BitmapImage))

            enc.Save(outStream)

            Using loadedBitmap = New Bitmap(outStream)


                ' Copying into a new Bitmap detaches the result from outStream, because a GDI+
                ' Bitmap needs its source stream open for its whole lifetime and the Using
                ' disposes it.
                Return New Bitmap(loadedBitmap)
            End Using
        End Using

    End Function


    Public Shared Function ByteArrayToBitmap(array As Byte()) As Bitmap

        If array Is Nothing Then Return Nothing

        Using memoryStream = New System.IO.MemoryStream()

            memoryStream.Write(array, 0, array.Length)
            ' Rewind after writing, otherwise Bitmap would start reading at the end of the stream.
            memoryStream.Position = 0

            Using loadedBitmap = New Bitmap(memoryStream)

                Return New Bitmap(loadedBitmap)
            End Using

        End Using

    End Function

    Public Shared Function BitmapToBitmapImage(Bitmap As Bitmap) As BitmapImage

        Dim bitmapimage_ = New BitmapImage()

        Using stream = New MemoryStream()
            Bitmap.Save(stream, System.Drawing.Imaging.ImageFormat.Png)
            stream.Position = 0
            bitmapimage_.BeginInit()
            bitmapimage_.StreamSource = stream
            ' OnLoad makes EndInit decode all pixels now, so the image stays usable after the
            ' Using closes the stream.
            bitmapimage_.CacheOption = BitmapCacheOption.OnLoad
            bitmapimage_.EndInit()
        End Using

        Return bitmapimage_

    End Function
    Public Shared Sub SaveBitmapImageIntoFile(BitmapImage As BitmapImage, FilePath As String)

        Try

            Dim encoder As New BmpBitmapEncoder

            encoder.Frames.Add(BitmapFrame.Create(BitmapImage))

            Using fileStream_ = New FileStream(FilePath, FileMode.Create)

                encoder.Save(fileStream_)

            End Using

        Catch ex As Exception

        End Try


    End Sub

    Public Shared Function ByteArrayToBitmapImage(array As Byte()) As BitmapImage

        Try

            Using memoryStream = New System.IO.MemoryStream(array)

                Dim BitmapImage = New BitmapImage()

                BitmapImage.BeginInit()
                BitmapImage.CacheOption = BitmapCacheOption.OnLoad
                BitmapImage.StreamSource = memoryStream
                BitmapImage.EndInit()
                ' Freezing makes the image immutable and usable from other threads.
                BitmapImage.Freeze()

                Return BitmapImage

            End Using
        Catch ex As Exception
            ' A Nothing array or undecodable bytes both end here.
            Return Nothing
        End Try


    End Function

    Public Shared Function UriToBitmapImage(Uri As String, Optional IgnoreCache As Boolean = False) As BitmapImage

        Dim BitmapImage = New BitmapImage()

        BitmapImage.BeginInit()

        If IgnoreCache = True Then
            ' Forces a fresh load even if WPF already cached an image for this URI.
            BitmapImage.CreateOptions = BitmapCreateOptions.IgnoreImageCache
        End If

        BitmapImage.CacheOption = BitmapCacheOption.OnLoad
        ' An invalid or relative URI string throws here, and this method does not catch it.
        BitmapImage.UriSource = New Uri(Uri)
        BitmapImage.EndInit()
        Return BitmapImage

    End Function

    Public Shared Function Base64ToBitmap(Str As String) As Bitmap
        Try
            ' In VB, Nothing <> "" is False, so both Nothing and "" skip decoding. Invalid Base64
            ' throws a FormatException, which is caught and also yields Nothing.
            If Str <> "" Then
                Return ByteArrayToBitmap(Convert.FromBase64String(Str))
            End If
        Catch ex As Exception

        End Try
        Base64ToBitmap = Nothing
    End Function
    Public Shared Function Base64ToBitmapImage(Str As String) As BitmapImage
        Try
            If Str <> "" Then
                Return ByteArrayToBitmapImage(Convert.FromBase64String(Str))
            End If
        Catch ex As Exception

        End Try
        Base64ToBitmapImage = Nothing
    End Function
    Public Shared Function BitmapImageToBase64(BitmapImage As BitmapImage) As String
        Try

            Dim encoder As New BmpBitmapEncoder
            encoder.Frames.Add(BitmapFrame.Create(BitmapImage))

            Using stream = New MemoryStream()

                encoder.Save(stream)

                ' VB array bounds give the upper index, so Length - 1 allocates exactly Length
                ' bytes; a 54-byte stream gives indices 0 to 53.
                Dim bytes = New Byte(CInt(stream.Length - 1)) {}

                stream.Position = 0
                stream.Read(bytes, 0, CInt(stream.Length))

                Return Convert.ToBase64String(bytes)

            End Using

        Catch ex As Exception

        End Try

        ' Reached only when encoding or reading failed.
        Return ""

    End Function

End Class
