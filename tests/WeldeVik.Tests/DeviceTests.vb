Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing.Imaging
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports WeldeVik.Espresso
Imports WeldeVik.Espresso.EspressoLib
Imports Xheo.Licensing

Public Class DeviceTests
    Private ReadOnly seen As New List(Of String)

    ''' <summary>The window behind the licence, built but not shown; message boxes on the way are noted and closed.</summary>
    Private Function OpenForm() As EspressoForm
        ExtendedLicenseProvider.SupplyLicense(New ExtendedLicense())
        Try
            Return Answering(Function() New EspressoForm())
        Finally
            ExtendedLicenseProvider.SupplyLicense(Nothing)
        End Try
    End Function

    ''' <summary>Runs action while modal dialogs are answered: the camera with OK, others closed.</summary>
    Private Function Answering(Of T)(action As Func(Of T)) As T
        Using tm As New Timer() With {.Interval = 200}
            AddHandler tm.Tick, Sub()
                                    For Each f As Form In Application.OpenForms.Cast(Of Form).Where(Function(x) x.Modal).ToArray()
                                        seen.Add(f.GetType().Name & ":" & f.Text)
                                        If TypeOf f Is DSCaptureForm Then f.DialogResult = DialogResult.OK Else f.Close()
                                    Next
                                End Sub
            tm.Start()
            Return action()
        End Using
    End Function

    ''' <summary>The window's own AcquireImage: the data set's AcquisitionMode picks camera or scanner.</summary>
    Private Sub Acquire(f As EspressoForm, mode As EspressoForm.ImageAcquisition, got As List(Of Bitmap), cancels As List(Of String))
        f._dataSet = New DataSet()
        DataSetStorage.CreateSettingsTable(f._dataSet)
        Routines.SetDataSetValue(f._dataSet, Routines.DataSetField.AcquisitionMode, mode.ToString())
        Dim done As EspressoForm.ImageAcquiredDelegate = Sub(images) got.AddRange(images.Select(Function(b) New Bitmap(b)))
        Dim cancel As EspressoForm.AcquireCancelDelegate = Sub() cancels.Add("cancel")
        Answering(Function() GetType(EspressoForm).GetMethod("AcquireImage", BindingFlags.Instance Or BindingFlags.NonPublic, Nothing,
            {GetType(EspressoForm.ImageAcquiredDelegate), GetType(EspressoForm.AcquireCancelDelegate)}, Nothing).Invoke(f, {done, cancel}))
        For i = 1 To 50
            If got.Count > 0 Then Exit For
            Application.DoEvents()
            Threading.Thread.Sleep(20)
        Next
    End Sub

    Private Shared Function DeviceFolder() As String
        Dim d = Path.Combine(Path.GetTempPath(), "device_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(d)
        Using b As New Bitmap(4, 3)
            b.SetPixel(2, 1, Color.Red)
            b.Save(Path.Combine(d, "photo.png"), ImageFormat.Png)
        End Using
        File.WriteAllText(Path.Combine(d, "notes.txt"), "not an image")
        Environment.SetEnvironmentVariable("ESPRESSO_DEVICE_FOLDER", d)
        Return d
    End Function

    Private Sub WithDevice(mode As EspressoForm.ImageAcquisition)
        Dim d = DeviceFolder()
        Try
            Using f = OpenForm()
                Dim got As New List(Of Bitmap), cancels As New List(Of String)
                Acquire(f, mode, got, cancels)
                Assert.Equal(New Size(4, 3), got.Single().Size)
                Assert.Equal(Color.Red.ToArgb(), got(0).GetPixel(2, 1).ToArgb())
                Assert.Empty(cancels)
            End Using
        Finally
            Environment.SetEnvironmentVariable("ESPRESSO_DEVICE_FOLDER", Nothing)
            Directory.Delete(d, True)
        End Try
    End Sub

    <Fact> Public Sub Scanner_DeliversTheFolderImageThroughTheWindowsTwainPath()
        WithDevice(EspressoForm.ImageAcquisition.TWAIN)
    End Sub

    <Fact> Public Sub Camera_DialogDeliversTheChosenFolderImage()
        WithDevice(EspressoForm.ImageAcquisition.DirectShow)
        Assert.Contains(seen, Function(s) s.StartsWith("DSCaptureForm:"))
    End Sub

    <Fact> Public Sub NoFolderMeansNoDevice()
        Environment.SetEnvironmentVariable("ESPRESSO_DEVICE_FOLDER", Nothing)
        Using f = OpenForm()
            Dim got As New List(Of Bitmap), cancels As New List(Of String)
            seen.Clear()
            Acquire(f, EspressoForm.ImageAcquisition.TWAIN, got, cancels)
            Assert.Equal({"MessageBoxForm:[118]"}, seen.ToArray())
            Acquire(f, EspressoForm.ImageAcquisition.DirectShow, got, cancels)
            Assert.Empty(got)
            Assert.Equal({"cancel"}, cancels.ToArray())
        End Using
    End Sub
End Class
