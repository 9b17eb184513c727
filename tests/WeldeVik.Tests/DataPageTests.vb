Imports System.Collections.Generic
Imports System.Data
Imports System.Drawing.Imaging
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Crownwood.Magic.Menus
Imports WeldeVik.Controls
Imports WeldeVik.Drawing.IsiDraw
Imports WeldeVik.Espresso

''' <summary>The data page's jobs from the window behind the licence, on a data set like MainWindowTests.Records().</summary>
Public Class DataPageTests
    Private Shared Function M(f As EspressoForm, name As String) As Object
        Return MainWindowTests.Member(f, name)
    End Function

    ''' <summary>Records() with what the data page reads of it: a self-numbering key, "" for unset texts
    ''' (the code reads them with CStr) and the settings table.</summary>
    Private Shared Function Data() As DataSet
        Dim ds As DataSet = MainWindowTests.Records()
        Dim r As DataTable = ds.Tables("Records")
        r.Columns("___cloid").AutoIncrement = True : r.Columns("___cloid").AutoIncrementSeed = 3
        For Each c As DataColumn In r.Columns
            If c.DataType Is GetType(String) Then c.DefaultValue = ""
        Next
        DataSetStorage.CreateSettingsTable(ds)
        Return ds
    End Function

    ''' <summary>The shown window with the data set, on the given page (the print page loads the records).</summary>
    Private Shared Function Open(ds As DataSet, page As Integer) As EspressoForm
        Dim f As EspressoForm = MainWindowTests.OpenWindow()
        f.Show()
        MainWindowTests.SetMember(f, "_dataSet", ds)
        CType(M(f, "CboDesignTemplate"), ComboBox).Items.Add("[t]")
        CType(M(f, "CboDataEntryTemplate"), ComboBox).Text = "[SELECTOR_ALL]"
        CType(M(f, "TabMain"), Crownwood.Magic.Controls.TabControl).SelectedIndex = page
        Application.DoEvents()
        Return f
    End Function

    Private Shared Function Btn(f As EspressoForm, name As String) As Button
        Return CType(M(f, name), Button)
    End Function

    ''' <summary>New record, a value typed into its Name cell (row 1 of the field grid).</summary>
    Private Shared Sub TypeNewRecord(f As EspressoForm, name As String)
        Btn(f, "BtnNewCardHolder").PerformClick()
        Dim edit As Object = M(f, "GrdDataEdit")
        Assert.Equal("Name", edit.DataRows(1).Cells("clocurloc").Value)
        edit.DataRows(1).Cells("clocurhd").Value = name
    End Sub

    <Fact> Public Sub NewRecord_FillsTheFieldGridAndTheTypedValueBecomesANewRow()
        Dim seen As New List(Of String), ds As DataSet = Data()
        ' As in a data file's own table, the new row's Name is unset.
        ds.Tables("Records").Columns("Name").DefaultValue = DBNull.Value
        Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = Open(ds, 2)
            TypeNewRecord(f, "Cleo")
            Btn(f, "BtnNewCardHolder").PerformClick()
            Assert.Equal("Cleo", ds.Tables("Records").Rows(2)("Name"))
            Assert.Equal("Cleo", M(f, "GrdAllCardHolders").DataRows(2).Cells("Name").Value)
            Assert.Equal("", M(f, "GrdDataEdit").DataRows(1).Cells("clocurhd").Value)
        End Using
    End Sub

    <Fact> Public Sub BindCardRecord_FindsTheRecordByItsKey()
        Dim ds As DataSet = Data()
        ' The card binding reads the field types by name.
        ds.Tables("Template_Composer_Fields").Rows(0)("FieldDataType") = "Text"
        Using f As EspressoForm = MainWindowTests.OpenWindow(), card As New CardCtl()
            MainWindowTests.SetMember(f, "_dataSet", ds)
            card.AddObject(New Point(10, 10), New RectangleF(0, 0, 1, 0.25F), "Name", SystemFonts.DefaultFont, False).FieldName = "Name"
            f.BindCardRecord(card, 2)
            Assert.Equal("Ben", CType(card.Fields(0), TextRect).Text)
        End Using
    End Sub

    <Fact> Public Sub Duplicate_CtrlDOnThePrintPageSavesTheTypedRecordFirst()
        Dim seen As New List(Of String), ds As DataSet = Data()
        Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = Open(ds, 2)
            TypeNewRecord(f, "Dora")
            DialogTests.Raise(f, "OnKeyDown", New KeyEventArgs(Keys.Control Or Keys.D))
            ' The copy itself then stops at the blank filter and column name (EspressoForm.NewCardHolder.vb:215-218).
            Assert.Equal("Dora", ds.Tables("Records").Rows(2)("Name"))
        End Using
    End Sub

    <Fact> Public Sub Find_IsEnabledAndEnterInTheBoxSearchesTheRecords()
        Dim seen As New List(Of String), ds As DataSet = Data()
        ' A null cell is passed over, by the box's search and by a letter typed in the grid.
        ds.Tables("Records").Rows(0)("Name") = DBNull.Value
        Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = Open(ds, 2)
            Assert.True(Btn(f, "BtnFindCardHolder").Enabled)
            Dim box = CType(M(f, "TxtFindCardHolder"), TextBox)
            box.Text = "Ann"
            DialogTests.Raise(box, "OnKeyDown", New KeyEventArgs(Keys.Return))
            Dim grid = M(f, "GrdAllCardHolders")
            ' The letter is looked for in the first column, here Name (dragged to the front).
            grid.Columns("Name").VisibleIndex = 0
            DialogTests.Raise(grid, "OnKeyDown", New KeyEventArgs(Keys.B))
            Assert.Equal("Ben", grid.SelectedRows(0).Cells("Name").Value)
        End Using
        ' Its wildcard is the hidden "[0]", so "Ann" is matched as "0ANN0": the not-found message. Selecting
        ' the record found by the letter then stops at its blank cell name (EspressoForm.CardHolderSelection.vb:313).
        Assert.Equal({"MessageBoxForm:[821]", "MessageBoxForm:[2060]"}, seen.Where(Function(s) s.StartsWith("MessageBoxForm")).ToArray())
    End Sub

    ''' <summary>Runs job with a device folder holding one image (the scanner and camera stand-ins deliver it).</summary>
    Private Shared Sub WithDevice(job As Action(Of String))
        Dim d = Path.Combine(Path.GetTempPath(), "dp_" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(d & "device")
        Using b As New Bitmap(4, 3)
            b.Save(Path.Combine(d, "device", "photo.png"), ImageFormat.Png)
        End Using
        Environment.SetEnvironmentVariable("ESPRESSO_DEVICE_FOLDER", d & "device")
        Try
            job(d)
        Finally
            Environment.SetEnvironmentVariable("ESPRESSO_DEVICE_FOLDER", Nothing)
            Directory.Delete(d, True)
        End Try
    End Sub

    ''' <summary>A dispatcher branch run as its menu command runs it.</summary>
    Private Shared Sub Command(f As EspressoForm, text As String)
        GetType(EspressoForm).GetMethod("OnMenuCommandClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(f, {New MenuCommand(text), EventArgs.Empty})
    End Sub

    <Fact> Public Sub CameraChoice_MakesTheAcquireButtonOpenTheCamera()
        Dim seen As New List(Of String)
        WithDevice(Sub(d)
                       Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = Open(Data(), 1)
                           ' The camera command of the File menu (branch 1033).
                           Dim all As New List(Of MenuCommand)
                           MainWindowTests.Collect(CType(M(f, "MnuMain"), MenuControl).MenuCommands, all)
                           all.Single(Function(c) c.Text = "[1033]").OnClick(EventArgs.Empty)
                           Assert.True(CType(M(f, "DirectShowMenuItem"), MenuCommand).Checked)
                           Btn(f, "BtnAcquire").PerformClick()
                       End Using
                   End Sub)
        Assert.Contains(seen, Function(s) s.StartsWith("DSCaptureForm:"))
    End Sub

    <Fact> Public Sub ScanNewRecord_StartsANewRecordForTheScannedImage()
        Dim seen As New List(Of String), ds As DataSet = Data()
        ds.Tables("Records").Columns.Add("Photo").DefaultValue = ""
        ds.Tables("Template_Composer_Fields").Rows.Add("Photo", "1", 0, 2, "Photo", "Back")
        WithDevice(Sub(d)
                       Dim folder As String = Routines.ImageFolder
                       Routines.ImageFolder = d
                       Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = Open(ds, 2)
                           MainWindowTests.SetMember(f, "ImageFormat", ImageFormat.Png)
                           ' Eve is typed and not saved: the branch saves her first.
                           TypeNewRecord(f, "Eve")
                           CType(M(f, "TabMain"), Crownwood.Magic.Controls.TabControl).SelectedIndex = 1
                           Application.DoEvents()
                           ' A click on the photo field's value cell makes it the field the image goes to.
                           Dim view As DataGridView = CType(M(f, "GrdDataEdit"), Control).Controls.OfType(Of DataGridView)().Single()
                           GetType(DataGridView).GetMethod("OnCellClick", BindingFlags.Instance Or BindingFlags.NonPublic).Invoke(view, {New DataGridViewCellEventArgs(1, 2)})
                           Command(f, "[1047]")
                           Dim photo As Object = M(f, "GrdDataEdit").DataRows(2).Cells("clocurrev")
                           For i = 1 To 50
                               If CStr(photo.Value) <> "" Then Exit For
                               Application.DoEvents()
                               Threading.Thread.Sleep(20)
                           Next
                           ' The cell holds the saved file's name and the field's bounds.
                           Assert.StartsWith(Path.GetFileName(Directory.GetFiles(d).Single()), CStr(photo.Value))
                           ' The branch started a new record for it: Eve is saved and keeps no photo.
                           Assert.Equal("", M(f, "GrdDataEdit").DataRows(1).Cells("clocurhd").Value)
                           Assert.Equal({"Eve", ""}, {ds.Tables("Records").Rows(2)("Name"), ds.Tables("Records").Rows(2)("Photo")})
                       End Using
                       Routines.ImageFolder = folder
                   End Sub)
    End Sub

    <Fact> Public Sub DataViewToggle_LeavesTheFourButtonsAsTheyWere()
        Dim seen As New List(Of String)
        Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = Open(Data(), 1)
            Btn(f, "BtnDataView").PerformClick()
            Btn(f, "BtnDataView").PerformClick()
            Assert.True(Btn(f, "BtnAcquire").Visible And Btn(f, "BtnBrowse").Visible)
            CType(M(f, "TabMain"), Crownwood.Magic.Controls.TabControl).SelectedIndex = 2
            Assert.True(Btn(f, "BtnPrint").Visible And Btn(f, "BtnDeleteCardHolder").Visible)
        End Using
        Assert.Empty(seen)
    End Sub

    <Fact> Public Sub PrintPageVisit_LeavesThePhotoButtonsShownAndEnabled()
        Using f As EspressoForm = Open(Data(), 2)
            CType(M(f, "TabMain"), Crownwood.Magic.Controls.TabControl).SelectedIndex = 1
            Assert.True(Btn(f, "BtnAcquire").Visible And Btn(f, "BtnBrowse").Enabled And Btn(f, "BtnDataView").Enabled)
        End Using
    End Sub

    <Fact> Public Sub NewRecordBranch_SavesTheRecordBeingTypedFirst()
        Dim seen As New List(Of String), ds As DataSet = Data()
        Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = Open(ds, 2)
            TypeNewRecord(f, "Eve")
            Command(f, "[1051]")
            Assert.Equal("Eve", ds.Tables("Records").Rows(2)("Name"))
            ' A value still in its editor is ended and saved too.
            Dim cell As Object = M(f, "GrdDataEdit").DataRows(1).Cells("clocurhd")
            cell.EnterEdit()
            cell.CellEditorControl.Text = "Hal"
            Command(f, "[1051]")
            Assert.Equal("Hal", ds.Tables("Records").Rows(3)("Name"))
        End Using
    End Sub

    <Fact> Public Sub SaveOnSelectingARecord_BindsTheRecordsCardWithoutAFieldError()
        Dim seen As New List(Of String), ds As DataSet = Data()
        Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = Open(ds, 2)
            TypeNewRecord(f, "Cleo")
            M(f, "GrdAllCardHolders").SelectedRows.Add(M(f, "GrdAllCardHolders").DataRows(0))
            Assert.Equal("Cleo", ds.Tables("Records").Rows(2)("Name"))
        End Using
        ' Only the error reports of selecting a record remain (its blank cell name, EspressoForm.CardHolderSelection.vb:313).
        Assert.All(seen, Sub(s) Assert.EndsWith("[2060]", s))
    End Sub

    <Fact> Public Sub Picker_ReturnsTheChosenItemsWithTheTagsTheirCallersSet()
        Using f As New ArchiveRestore()
            f.headers = {New ColumnHeader() With {.Text = "Code"}}
            f.itemsHi = {New ListViewItem("Ann") With {.Tag = "1"}}
            f.itemsLeft = {New ListViewItem("Ben") With {.Tag = "2"}}
            DialogTests.Click(f.AcceptButton)
            Dim sel() As ListViewItem = Nothing
            f.GetSelectedItems(sel)
            Assert.Equal({"Ben:2"}, sel.Select(Function(i) i.Text & ":" & CStr(i.Tag)).ToArray())
        End Using
    End Sub

    <Fact> Public Sub Delete_OfASortedGridRemovesThatRecordAndTheCountFollows()
        Dim ds As DataSet = Data()
        Using f As EspressoForm = Open(ds, 2), t As New Timer With {.Interval = 100}
            ' The delete question is answered Yes; the error report ([2060]) that selecting a row raises is closed.
            AddHandler t.Tick, Sub()
                                   For Each d As Form In Application.OpenForms.Cast(Of Form)().Where(Function(x) Not TypeOf x Is EspressoForm).ToList()
                                       If d.Text = "[2060]" Then d.Close() Else d.DialogResult = DialogResult.Yes
                                   Next
                               End Sub
            t.Start()
            Dim grid As Object = M(f, "GrdAllCardHolders")
            grid.Columns("Name").SortDirection = 2 ' descending
            Assert.Equal("Ann", grid.DataRows(1).Cells("Name").Value)
            grid.SelectedRows.Add(grid.DataRows(1))
            Btn(f, "BtnDeleteCardHolder").PerformClick()
            Assert.Equal({"Ben"}, ds.Tables("Records").Rows.Cast(Of DataRow).Select(Function(r) CStr(r("Name"))).ToArray())
            Assert.Equal("[RECORD_COUNT_FORMAT] 1 / 1", CType(M(f, "LblCardHolderCount"), Label).Text)
        End Using
    End Sub

End Class
