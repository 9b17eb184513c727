Imports System.Collections.Generic
Imports System.Data
Imports System.IO
Imports System.Linq
Imports System.Windows.Forms
Imports Crownwood.Magic.Menus
Imports WeldeVik.Espresso
Imports Xheo.Licensing
Imports Xunit

''' <summary>The menu bar's and the context menus' jobs, clicked in the window behind the licence.</summary>
Public Class MenuTests

    Private Shared Function Menu(ByVal f As EspressoForm, ByVal text As String) As MenuCommand
        Dim all As New List(Of MenuCommand)
        MainWindowTests.Collect(CType(MainWindowTests.Member(f, "MnuMain"), MenuControl).MenuCommands, all)
        Return all.First(Function(c) c.Text = text)
    End Function

    Private Shared Function Tabs(ByVal f As EspressoForm) As Crownwood.Magic.Controls.TabControl
        Return CType(MainWindowTests.Member(f, "TabMain"), Crownwood.Magic.Controls.TabControl)
    End Function

    ''' <summary>Answers each modal dialog the window raises with answer and closes its error forms, recording each.</summary>
    Private Shared Function Answering(ByVal seen As List(Of String), ByVal answer As Func(Of Form, DialogResult)) As Timer
        Dim t As New Timer With {.Interval = 100}
        Dim done As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
        AddHandler t.Tick, Sub()
                               For Each d As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) Not done.Contains(x) AndAlso (x.Modal OrElse x.GetType().Name = "ErrorForm")).ToList()
                                   done.Add(d) : seen.Add(d.GetType().Name & ":" & d.Text)
                                   If d.Modal Then d.DialogResult = answer(d) Else d.Close()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    ''' <summary>Runs job in the shown window; returns the dialogs it raised (closed by MainWindowTests.Watch).</summary>
    Private Shared Function Watched(ByVal job As Action(Of EspressoForm)) As List(Of String)
        Dim seen As New List(Of String)
        Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = MainWindowTests.OpenWindow()
            f.Show()
            job(f)
        End Using
        Return seen
    End Function

    <Fact>
    Public Sub Supplier_OpensAboutInSuppliesMode()
        Assert.EndsWith("about.title.eforms", Watched(Sub(f) Menu(f, "[1021]").OnClick(EventArgs.Empty)).Single())
    End Sub

    <Fact>
    Public Sub ReportBugAndSuggestFeature_OpenTheirFormWhoseSendingIsRefused()
        Dim seen As New List(Of String), log As String
        Using f As EspressoForm = MainWindowTests.OpenWindow(), t As Timer = Answering(seen, Function(d) DialogResult.OK)
            f.Show()
            log = DataFileTests.Logged(Sub() Menu(f, "[1092]").OnClick(EventArgs.Empty))
            Menu(f, "[1090]").OnClick(EventArgs.Empty)
        End Using
        Assert.Equal({"ReportBug:[BugReport]", "ReportBug:[FeatureSuggestion]"}, seen)
        Assert.Contains("refused", log)
    End Sub

    <Fact>
    Public Sub LicenceCommands_EndInTheServersRefusalOrTheRegistrationForm()
        Dim pack As String = Path.GetTempFileName()
        Using listener As New Net.HttpListener()
            ' The activation URL answers 200 to each reachability check.
            Dim url As String = "http://127.0.0.1:" & (20000 + New Random().Next(20000)) & "/"
            listener.Prefixes.Add(url)
            listener.Start()
            Dim reply As AsyncCallback = Nothing
            reply = Sub(ar)
                        Try
                            listener.EndGetContext(ar).Response.Close()
                            listener.BeginGetContext(reply, Nothing)
                        Catch ex As Exception
                        End Try
                    End Sub
            listener.BeginGetContext(reply, Nothing)
            Dim lic As New ExtendedLicense() With {.SerialNumber = "S-1"}
            lic.Limits.Add(New ActivationLimit() With {.IsActivated = True, .Url = url})
            lic.Limits.Add(New RegistrationLimit() With {.Recipient = "r@example.org"})
            Dim p As New ExtendedLicensePack()
            p.Add(lic)
            p.Save(pack)
            Dim seen As New List(Of String), log As String
            Using f As EspressoForm = MainWindowTests.OpenWindow(), t As Timer = Answering(seen, Function(d) DialogResult.OK)
                MainWindowTests.SetMember(f, "License", lic)
                f.Show()
                ' Three activations in one run each reach the server and show its refusal.
                log = DataFileTests.Logged(Sub()
                                               Menu(f, "[txtHelpUpdateLicense]").OnClick(EventArgs.Empty)
                                               Menu(f, "[txtHelpUpdateApp]").OnClick(EventArgs.Empty)
                                               Menu(f, "[txtHelpUpdateLicense]").OnClick(EventArgs.Empty)
                                           End Sub)
                ' Update App's licence validation leaves the menu bar and the data page's buttons usable.
                Assert.True(CType(MainWindowTests.Member(f, "MnuMain"), Control).Enabled AndAlso CType(MainWindowTests.Member(f, "PnlEditCenterBottom"), Control).Enabled)
                Menu(f, "[txtHelpUpdateRegInfo]").OnClick(EventArgs.Empty)
            End Using
            Assert.Equal(3, log.Split({"refused to activate"}, StringSplitOptions.None).Length - 1)
            ' Update App goes on to validate the licence, which refuses it: [1425] under the title [1426].
            Assert.Contains("MessageBoxForm:[1426]", seen)
            Assert.Equal("RegistrationForm:", seen.Last())
        End Using
        File.Delete(pack)
    End Sub

    <Fact>
    Public Sub Print_OnAnEmptyGridShowsItsMessage()
        Assert.Equal("MessageBoxForm:[1119]", Watched(Sub(f)
                                                          Tabs(f).SelectedIndex = 2
                                                          Menu(f, "[1079]").OnClick(EventArgs.Empty)
                                                      End Sub).Last())
    End Sub

    <Fact>
    Public Sub HelpAndOptions_StayEnabledAfterSwitchingTabs()
        Watched(Sub(f)
                    For Each i As Integer In {1, 2, 0}
                        Tabs(f).SelectedIndex = i
                    Next
                    Assert.True(Menu(f, "[1015]").Enabled, "Options")
                    Assert.True(Menu(f, "[1017]").Enabled, "Help")
                End Sub)
    End Sub

    <Fact>
    Public Sub ArchiveAndTheGridsDeleteItem_WorkWithRows()
        Dim seen As New List(Of String)
        Using f As EspressoForm = MainWindowTests.OpenWindow(), t As Timer = Answering(seen, Function(d) If(d.GetType().Name = "MessageBoxForm", DialogResult.Yes, DialogResult.Cancel))
            f.Show()
            Dim ds As DataSet = MainWindowTests.Records()
            ' The archive's record list reads each row's hidden key as its 21st cell (EspressoForm.CardHolderPicker).
            For i As Integer = 0 To 16
                ds.Tables("Records").Columns.Add("F" & i)
                For Each r As DataRow In ds.Tables("Records").Rows
                    r("F" & i) = "v"
                Next
            Next
            MainWindowTests.SetMember(f, "_dataSet", ds)
            CType(MainWindowTests.Member(f, "CboDataEntryTemplate"), ComboBox).Text = "[SELECTOR_ALL]"
            Tabs(f).SelectedIndex = 2
            f.LoadRecords(ds)
            Menu(f, "[1081]").OnClick(EventArgs.Empty)
            Assert.Equal("ArchiveRestore:[1359]", String.Join("|", seen))
            Dim grid As Object = MainWindowTests.Member(f, "GrdAllCardHolders")
            grid.SelectedRows.Add(grid.DataRows(1))
            Dim delete As MenuItem = CType(MainWindowTests.Member(f, "MiAllCardHoldersDelete"), MenuItem)
            Assert.True(delete.Enabled, "Delete")
            delete.PerformClick()
            Assert.Equal(1, CInt(grid.DataRows.Count))
            Assert.Equal("Ann", ds.Tables("Records").Rows.Cast(Of DataRow)().Single()("Name"))
        End Using
    End Sub

    <Fact>
    Public Sub ImageFormatCommands_CheckTheFormatAStateApplies()
        Watched(Sub(f)
                    Dim state As New Routines.EspressoState With {.DefaultImageFormat = "Png"}
                    GetType(EspressoForm).GetMethod("ApplyState", Reflection.BindingFlags.Instance Or Reflection.BindingFlags.NonPublic).Invoke(f, {state})
                    Assert.Equal({"[txtImageFormatPNG]"}, Menu(f, "[txtImageFormats]").MenuCommands.Cast(Of MenuCommand)().Where(Function(c) c.Checked).Select(Function(c) c.Text))
                End Sub)
    End Sub

    <Fact>
    Public Sub ViewModeItems_CheckTheItemClicked()
        Using f As EspressoForm = MainWindowTests.OpenWindow()
            For Each name As String In {"MnuCardViewModeDesignBack", "MnuCardViewModeDesignBoth", "MnuCardViewModePrintBack", "MnuCardViewModePrintBoth"}
                Dim item As MenuItem = CType(MainWindowTests.Member(f, name), MenuItem)
                item.PerformClick()
                Assert.Equal({"[" & name & "]"}, item.Parent.MenuItems.Cast(Of MenuItem)().Where(Function(m) m.Checked).Select(Function(m) m.Text))
            Next
            ' The print page's view buttons: on a card with no size only the data grid view applies, whichever is clicked.
            f.cardControl.FileName = "x"
            f.cardControl.Template.m_cardSize = System.Drawing.RectangleF.Empty
            f.RbPrintViewFront.Checked = True
            Assert.True(f.RbPrintViewBoth.Checked)
            Assert.Equal(WeldeVik.Controls.ViewMode.DataGridView, f.cardControl.ViewMode)
        End Using
    End Sub

End Class
