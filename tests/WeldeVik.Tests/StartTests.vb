Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Threading
Imports System.Windows.Forms
Imports WeldeVik.Espresso

' Windows Forms under Mono draws through libgdiplus, which crashes when two test classes draw at once
<Assembly: CollectionBehavior(DisableTestParallelization:=True)>

Public Class StartTests
    Private Shared Function NewArgs() As Object
        Return Activator.CreateInstance(GetType(Routines).GetNestedType("EspressoArgs", BindingFlags.NonPublic))
    End Function

    Private Shared Function F(a As Object, name As String) As Object
        Return a.GetType().GetField(name).GetValue(a)
    End Function

    <Fact>
    Public Sub CommandLineFillsEspressoArgs()
        Dim a = NewArgs(), called = False
        Assert.True(EspressoLib.Utilities.ArgumentParser.Parse({"x.exe", "/datapath", "/tmp/d/", "/jpegquality:150", "-trace", "/cameratype=WIA", "/noscale", "false"}, a, Sub() called = True))
        Assert.True(called)
        Assert.Equal("/tmp/d/", F(a, "datapath"))
        Assert.Equal(150, F(a, "jpegquality"))
        Assert.Equal(True, F(a, "trace"))
        Assert.Equal(False, F(a, "noscale"))
        Assert.Equal("WIA", F(a, "cameratype"))
        Assert.Equal(1920, F(a, "maxsize"))
    End Sub

    <Theory>
    <InlineData("/nosuchoption")>
    <InlineData("/maxsize", "big")>
    <InlineData("datapath")>
    <InlineData("/backupfile")>
    Public Sub BadCommandLineIsRefused(ParamArray args As String())
        Dim a = NewArgs(), called = False
        Assert.False(EspressoLib.Utilities.ArgumentParser.Parse({"x.exe"}.Concat(args).ToArray(), a, Sub() called = True))
        Assert.False(called)
        Assert.Equal(80, F(a, "jpegquality"))
    End Sub

    ''' <summary>Runs job on an STA thread; a timer records and closes each visible form but the splash.</summary>
    Private Shared Sub RunClosingForms(shown As List(Of String), job As Action)
        Dim err As Exception = Nothing
        Dim t As New Thread(Sub()
                                Using tm As New Windows.Forms.Timer() With {.Interval = 200}
                                    AddHandler tm.Tick, Sub()
                                                            For Each fm As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                                                If Not fm.InvokeRequired AndAlso Not TypeOf fm Is SplashScreen AndAlso fm.Visible Then shown.Add(fm.GetType().Name & If(Application.OpenForms.OfType(Of SplashScreen)().Any(Function(sp) sp.Visible), "+splash", "")) : fm.Close()
                                                            Next
                                                        End Sub
                                    tm.Start()
                                    Try
                                        job()
                                    Catch ex As Exception
                                        err = ex
                                    End Try
                                End Using
                            End Sub) With {.IsBackground = True}
        t.SetApartmentState(ApartmentState.STA)
        t.Start()
        Assert.True(t.Join(60000), "the job did not return")
        ' Under Mono the job's closing quit is posted to the toolkit's shared parent window, which is this thread's:
        ' a short modal loop here takes it, so the next dialog a test opens is not ended by it.
        Using d As New Form With {.ShowInTaskbar = False, .Opacity = 0}, tm As New Windows.Forms.Timer With {.Interval = 50}
            AddHandler tm.Tick, Sub() d.Close()
            tm.Start()
            d.ShowDialog()
        End Using
        If err IsNot Nothing Then Throw New Exception("in the job", err)
        Assert.DoesNotContain(shown, Function(n) n.StartsWith("ErrorForm"))
    End Sub

    ''' <summary>Runs Main (see RunClosingForms); returns its log.</summary>
    Private Shared Function RunMain(shown As List(Of String)) As String
        Dim log As String = Nothing
        RunClosingForms(shown, Sub()
                                   Routines.Main()
                                   log = Routines.TraceListener.ReadLog()
                                   Diagnostics.Trace.Listeners.Remove(Routines.TraceListener)
                                   Routines.TraceListener.Close()
                               End Sub)
        RemoveHandler AppDomain.CurrentDomain.UnhandledException, AddressOf Routines.OnUnhandledException
        Assert.Null(Routines.MainForm)
        Return log
    End Function

    ''' <summary>Main without a licence: its LicenseException path shows its messages and the About dialog (closed here), then returns.</summary>
    <Fact>
    Public Sub StartWithoutLicenceEndsInLicencePath()
        Xheo.Licensing.ExtendedLicenseProvider.SupplyLicense(Nothing)
        Dim shown As New List(Of String)
        Assert.Contains("LicenseException", RunMain(shown))
        Assert.StartsWith("About", shown.Last())
    End Sub

    ''' <summary>Main behind the licence: the main window opens (the splash closed), closing it ends Main.</summary>
    <Fact>
    Public Sub StartBehindLicenceOpensAndClosesTheWindow()
        Xheo.Licensing.ExtendedLicenseProvider.SupplyLicense(New Xheo.Licensing.ExtendedLicense())
        Dim shown As New List(Of String), log As String
        Try
            log = RunMain(shown)
        Finally
            Xheo.Licensing.ExtendedLicenseProvider.SupplyLicense(Nothing)
        End Try
        Assert.Contains("EspressoForm", shown)
        Assert.DoesNotContain("LicenseException", log)
    End Sub

    ''' <summary>
    ''' Restore mode's job as Main runs it behind the licence (Main reads the process's own command line, so
    ''' the test makes the same calls): a backup made the program's way opens into the data folder.
    ''' </summary>
    <Fact>
    Public Sub RestoreOpensTheBackupIntoTheDataFolder()
        Dim root As String = IO.Path.Combine(IO.Path.GetTempPath(), IO.Path.GetRandomFileName()) & "/", enc As New Text.UTF8Encoding()
        IO.Directory.CreateDirectory(root & "src/[735]")
        IO.File.WriteAllText(root & "src/[735]/[890]", "cards")
        Dim shown As New List(Of String), opened As Boolean
        Xheo.Licensing.ExtendedLicenseProvider.SupplyLicense(New Xheo.Licensing.ExtendedLicense())
        Try
            RunClosingForms(shown, Sub()
                                       Assert.True(Routines.CreateProtectedArchive(root & "src/", root & "b.zip", "", Nothing, Nothing))
                                       Dim key As String = Localization.GetString(1381), iv As String = Localization.GetString(1382)
                                       ISICrypto.LoadKeys(Localization.GetString(1383), key, iv)
                                       ISICrypto.EncryptFile(root & "b.zip", root & "backup", ISICrypto.GetKeyBytes(key, 8, enc), ISICrypto.GetKeyBytes(iv, 8, enc), ISICrypto.CryptoMode.Encrypt)
                                       Using f As New EspressoForm(New SplashScreen())
                                           opened = f.OpenProtectedDocument(root & "backup", root & "data/", False)
                                       End Using
                                   End Sub)
            Assert.True(opened)
            Assert.Equal("cards", IO.File.ReadAllText(root & "data/[890]"))
        Finally
            Xheo.Licensing.ExtendedLicenseProvider.SupplyLicense(Nothing)
            IO.Directory.Delete(root, True)
        End Try
    End Sub
End Class
