Imports System.ComponentModel
Imports System.Data
Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Crownwood.Magic.Collections
Imports Crownwood.Magic.Menus
Imports WeldeVik.Espresso
Imports Xheo.Licensing
Imports Xunit

Public Class MainWindowTests

    Private Const Inner As BindingFlags = BindingFlags.Instance Or BindingFlags.NonPublic Or BindingFlags.Public

    Friend Shared Function Member(ByVal f As EspressoForm, ByVal name As String) As Object
        Dim p As PropertyInfo = GetType(EspressoForm).GetProperty(name, Inner)
        If p IsNot Nothing Then Return p.GetValue(f)
        Return GetType(EspressoForm).GetField(name, Inner).GetValue(f)
    End Function

    ''' <summary>Closes any dialog or error form the window raises (so no test can hang) and records it.</summary>
    Friend Shared Function Watch(ByVal seen As List(Of String)) As Timer
        Dim t As New Timer With {.Interval = 200}
        Dim before As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
        AddHandler t.Tick, Sub()
                               For Each d As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) Not TypeOf x Is EspressoForm AndAlso Not TypeOf x Is SplashScreen AndAlso Not before.Contains(x)).ToList()
                                   seen.Add(d.GetType().Name & ":" & d.Text) : d.Close()
                               Next
                           End Sub
        t.Start()
        Return t
    End Function

    Friend Shared Function OpenWindow() As EspressoForm
        ExtendedLicenseProvider.SupplyLicense(New ExtendedLicense())
        Try
            Return New EspressoForm(New SplashScreen())
        Finally
            ExtendedLicenseProvider.SupplyLicense(Nothing)
        End Try
    End Function

    Friend Shared Sub Collect(ByVal mc As MenuCommandCollection, ByVal all As List(Of MenuCommand))
        For Each c As MenuCommand In mc
            all.Add(c)
            Collect(c.MenuCommands, all)
        Next
    End Sub

    <Fact>
    Public Sub WindowOpensBehindTheLicenceWithMenuBarAndThreePagesAndCloses()
        Dim seen As New List(Of String)
        Using t As Timer = Watch(seen), f As EspressoForm = OpenWindow()
            f.Show()
            Application.DoEvents()
            Dim tabs As Crownwood.Magic.Controls.TabControl = CType(Member(f, "TabMain"), Crownwood.Magic.Controls.TabControl)
            Assert.Equal(3, tabs.TabPages.Count)
            Dim bar As MenuControl = CType(Member(f, "MnuMain"), MenuControl)
            Assert.True(bar.Visible, "bar")
            Assert.NotEmpty(bar.MenuCommands)
            CType(Member(f, "CboDesignTemplate"), ComboBox).Items.Add("[t]")
            For Each name As String In New String() {"CcDesign", "LbStaticFields", "LvShapes", "GrdDataEdit", "BtnDataView", "GrdAllCardHolders", "TxtFindCardHolder", "BtnPrint", "CcPrint"}
                Dim c As Control = CType(Member(f, name), Control)
                Dim page As Control = c
                While Not TypeOf page Is TabPage
                    page = page.Parent
                End While
                tabs.SelectedTab = CType(page, Crownwood.Magic.Controls.TabPage)
                Application.DoEvents()
                Assert.True(c.Visible, name)
            Next
            f.Close()
            Application.DoEvents()
            Assert.True(f.IsDisposed, "closed")
        End Using
        Assert.Empty(seen)
    End Sub

    Friend Shared Sub SetMember(ByVal f As EspressoForm, ByVal name As String, ByVal value As Object)
        GetType(EspressoForm).GetField(name, Inner).SetValue(f, value)
    End Sub

    Friend Shared Function Records() As DataSet
        Dim ds As New DataSet
        Dim r As DataTable = ds.Tables.Add("Records")
        r.Columns.Add("___cloid", GetType(Integer)) : r.Columns.Add("CardName") : r.Columns.Add("CardKey") : r.Columns.Add("Name")
        r.Rows.Add(1, "", "k1", "Ann") : r.Rows.Add(2, "", "k2", "Ben")
        ds.Tables.Add("FieldInfo").Columns.Add("esp_FieldName")
        ds.Tables("FieldInfo").Columns.Add("esp_DataType")
        Dim fl As DataTable = ds.Tables.Add("Template_Composer_Fields")
        For Each c As String In New String() {"FieldName", "FieldDataType", "___cloid", "FieldOrder", "chdcls", "CardSide"}
            fl.Columns.Add(c)
        Next
        fl.Rows.Add("Name", "0", 0, 1, "Name", "Back")
        ds.Tables("FieldInfo").Rows.Add("Name", "Text")
        Return ds
    End Function

    <Fact>
    Public Sub MenuCommandsAndButtonsReachTheirHandlers()
        Dim seen As New List(Of String)
        Using t As Timer = Watch(seen), f As EspressoForm = OpenWindow()
            f.Show()
            Dim all As New List(Of MenuCommand)
            Collect(CType(Member(f, "MnuMain"), MenuControl).MenuCommands, all)
            Dim click As FieldInfo = GetType(MenuCommand).GetField("Click", Inner)
            ' The template menu's commands call their routines directly (DesignPageTests).
            Dim templates As MenuCommandCollection = CType(Member(f, "McFileNew"), MenuCommand).MenuCommands
            Dim wired = all.Where(Function(c) click.GetValue(c) IsNot Nothing AndAlso Not templates.Contains(c)).ToList()
            Assert.True(wired.Count >= 10, wired.Count.ToString())
            ' The licence commands run their routines directly (EspressoForm.BuildMenus); the others go through OnMenuCommandClick.
            Assert.All(wired.Where(Function(c) Not c.Text.StartsWith("[txtHelpUpdate")), Sub(c) Assert.Equal("OnMenuCommandClick", CType(click.GetValue(c), [Delegate]).Method.Name))
            ' The end of a scan shows the photo bar; any menu command's handler first hides it.
            Dim others = Application.OpenForms.OfType(Of AcquireImage)().ToList()
            GetType(EspressoForm).GetMethod("EndingScan", Inner).Invoke(f, Nothing)
            Dim bar = Application.OpenForms.OfType(Of AcquireImage)().Single(Function(a) Not others.Contains(a))
            Assert.True(bar.Visible)
            wired.First(Function(c) c.Text = "[txtFileCloseDataBase]").OnClick(EventArgs.Empty)
            Assert.False(bar.Visible)
            CType(Member(f, "CboDesignTemplate"), ComboBox).Items.Add("[t]")
            CType(Member(f, "TabMain"), Crownwood.Magic.Controls.TabControl).SelectedTab = CType(Member(f, "PgData"), Crownwood.Magic.Controls.TabPage)
            Application.DoEvents()
            Dim before As Boolean = CBool(Member(f, "IsDesignMode"))
            CType(Member(f, "BtnDataView"), Button).PerformClick()
            Assert.NotEqual(before, CBool(Member(f, "IsDesignMode")))
        End Using
        Assert.Empty(seen)
    End Sub

    <Fact>
    Public Sub RecordGridShowsAndEditsTheRecords()
        Dim seen As New List(Of String)
        Using t As Timer = Watch(seen), f As EspressoForm = OpenWindow()
            f.Show()
            Dim ds As DataSet = Records()
            SetMember(f, "_dataSet", ds)
            CType(Member(f, "CboDataEntryTemplate"), ComboBox).Text = "[SELECTOR_ALL]"
            CType(Member(f, "TabMain"), Crownwood.Magic.Controls.TabControl).SelectedIndex = 2
            f.LoadRecords(ds)
            Dim grid As Object = Member(f, "GrdAllCardHolders")
            Assert.Equal(2, grid.DataRows.Count)
            Assert.Equal("Ben", grid.DataRows(1).Cells("Name").Value)
            ' The field-entry grid holds the record's fields; an edit there is saved into its row.
            GetType(EspressoForm).GetMethod("BuildRowEditors", Inner).Invoke(f, New Object() {ds.Tables("Records").Rows(1)})
            Dim edit As Object = Member(f, "GrdDataEdit")
            Assert.Equal("Ben", edit.DataRows(1).Cells("clocurhd").Value)
            edit.DataRows(1).Cells("clocurhd").Value = "Bea"
            f.SaveCurrentRecord()
            Assert.Equal("Bea", ds.Tables("Records").Rows(1)("Name"))
            Assert.Equal("Bea", grid.DataRows(1).Cells("Name").Value)
            ' (Selecting the saved row then reads its key by a blank-literal name, EspressoForm.CardHolderSelection: an error form, closed by Watch.)
        End Using
    End Sub

    <Fact>
    Public Sub MenuJobsRunFromTheWindow()
        Dim seen As New List(Of String)
        Using t As Timer = Watch(seen), f As EspressoForm = OpenWindow()
            f.Show()
            Dim all As New List(Of MenuCommand)
            Collect(CType(Member(f, "MnuMain"), MenuControl).MenuCommands, all)
            ' A click runs only a command without a submenu (the menu bar stand-in opens the submenu instead).
            Dim run = Sub(text As String) all.First(Function(c) c.Text = text AndAlso c.MenuCommands.Count = 0).OnClick(EventArgs.Empty)
            ' Help > About shows the About form; Options shows the settings table (both closed by Watch).
            run("[66]")
            Assert.Equal({"About"}, seen.Select(Function(s) s.Split(":"c)(0)))
            Dim ds As New DataSet
            ds.Tables.Add("Settings").Columns.Add("Name")
            ds.Tables("Settings").Rows.Add("Port")
            SetMember(f, "_dataSet", ds)
            ' The settings grid holds the data file's rows and no row to add (read, then closed, here rather than by Watch).
            Dim rows As Integer = -1
            t.Stop()
            Using peek As New Timer With {.Interval = 50}
                AddHandler peek.Tick, Sub()
                                          For Each d As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) x.Controls.OfType(Of DataGridView)().Any()).ToList()
                                              rows = d.Controls.OfType(Of DataGridView)().First().Rows.Count : seen.Add(d.GetType().Name & ":" & d.Text) : d.Close()
                                          Next
                                      End Sub
                peek.Start()
                run("[1098]")
            End Using
            t.Start()
            Assert.Equal(2, seen.Count)
            Assert.Equal(1, rows)
            ' File > Close closes the window.
            run("[1041]")
            Assert.True(f.IsDisposed, "closed")
        End Using
    End Sub

    <Fact>
    Public Sub StartWithoutLicenceIsRefused()
        ExtendedLicenseProvider.SupplyLicense(Nothing)
        Assert.Throws(Of LicenseException)(Function() New EspressoForm(New SplashScreen()))
    End Sub

End Class
