Imports System.Drawing.Imaging
Imports System.Linq
Imports System.Runtime.CompilerServices

''' <summary>TIFF saving with compression (EspressoForm.FieldListEvents's scan saving).</summary>
Friend Module BitmapExtensions

    ''' <summary>Saves the bitmap as an LZW TIFF at the given quality; False when no TIFF encoder is found or the save fails.</summary>
    <Extension()>
    Friend Function SaveCompressedTiff(ByVal bmp As Bitmap, ByVal path As String, ByVal quality As Integer) As Boolean
        Dim codec As ImageCodecInfo = ImageCodecInfo.GetImageEncoders().FirstOrDefault(Function(c) c.FormatID = ImageFormat.Tiff.Guid)
        If codec Is Nothing Then Return False
        Try
            Using args As New EncoderParameters(2)
                args.Param(0) = New EncoderParameter(Encoder.Compression, CLng(EncoderValue.CompressionLZW))
                args.Param(1) = New EncoderParameter(Encoder.Quality, CLng(quality))
                bmp.Save(path, codec, args)
            End Using
            Return True
        Catch ex As Exception
            Return False
        End Try
    End Function

End Module
