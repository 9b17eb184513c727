Imports System.Drawing.Imaging
Imports WeldeVik.Drawing

''' <summary>Writes the photo of an image shape to a file (EspressoForm.JpegPhotoExport).</summary>
Friend NotInheritable Class ImageIO

    Friend Shared Sub SaveShapeImage(ByVal shape As IsiDraw.ImageRect, ByVal path As String, ByVal format As ImageFormat, ByVal dpi As Single)
        If shape.image Is Nothing Then Return
        Using bmp As New Bitmap(shape.image)
            If dpi > 0 Then bmp.SetResolution(dpi, dpi)
            bmp.Save(path, format)
        End Using
    End Sub

    Friend Shared Sub SaveShapeImage(ByVal shape As IsiDraw.ImageRect, ByVal path As String, ByVal format As ImageFormat, ByVal width As Integer, ByVal height As Integer)
        If shape.image Is Nothing Then Return
        Using bmp As New Bitmap(shape.image, width, height)
            bmp.Save(path, format)
        End Using
    End Sub

End Class
