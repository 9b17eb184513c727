Imports System.Collections
Imports System.Collections.Generic
Imports System.ComponentModel
Imports System.Data
Imports System.Linq
Imports System.Reflection
Imports System.Threading.Tasks
Imports System.Windows.Forms
Imports WeldeVik.Controls
Imports WeldeVik.Espresso

Public Class DialogTests
    Friend Shared Sub Raise(c As Control, name As String, e As EventArgs)
        GetType(Control).GetMethod(name, BindingFlags.NonPublic Or BindingFlags.Instance).Invoke(c, {e})
    End Sub

    Friend Shared Sub Click(b As Control)
        Raise(b, "OnClick", EventArgs.Empty)
    End Sub

    ''' <summary>Closes message boxes the dialog raises while action runs.</summary>
    Private Shared Sub Dismissing(action As Action)
        Using t As New Timer() With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f As Form In Application.OpenForms.Cast(Of Form).ToArray()
                                       If f.GetType().Name.Contains("MessageBox") Then f.Close()
                                   Next
                               End Sub
            t.Start()
            action()
        End Using
    End Sub

    <Fact> Public Sub AddEditField_TakesGoodNamesAndRefusesBadOnes()
        Using f As New AddEditField()
            f.FieldIndex = 3
            f.FieldDataType = "Conditional"
            f.FieldNames = New ArrayList({"First", "Last"})
            f.FieldValueDefault = New ArrayList({"Last"})
            Assert.Equal(3, f.ibFieldIndex)
            Assert.Equal("Conditional", f.ibDataType)
            Assert.Equal(New Object() {"Last"}, f.ConditionalItems.ToArray())
            For Each bad In {"1st", "a-b", "x y"}
                f.FieldTextBox.Text = bad
                Raise(f.FieldTextBox, "OnKeyUp", New KeyEventArgs(Keys.A))
                Assert.NotEqual("", f.FieldErrorProvider.GetError(f.FieldTextBox))
            Next
            f.FieldTextBox.Text = ""
            Dismissing(Sub() Click(f.SaveButton))
            Assert.Equal(DialogResult.None, f.DialogResult)
            f.FieldName = "_Name2"
            Raise(f.FieldTextBox, "OnKeyUp", New KeyEventArgs(Keys.A))
            Assert.Equal("", f.FieldErrorProvider.GetError(f.FieldTextBox))
            Click(f.SaveButton)
            Assert.Equal(DialogResult.OK, f.DialogResult)
            Assert.Equal("_Name2", f.asTextField)
        End Using
    End Sub

    <Fact> Public Sub AddTemplate_ReadsNameTypeAndLayout()
        Using f As New AddTemplate()
            f.Show()
            f.CardType = CardType.CR80_PVC
            f.CardLayout = CardLayout.Portrait
            Assert.Equal(CardType.CR80_PVC, f.CardType)
            Assert.Equal(CardLayout.Portrait, f.CardLayout)
            f.TemplateName = "Card 2"
            Dismissing(Sub() Click(f.OkButton))
            Assert.NotEqual(DialogResult.OK, f.DialogResult)
            f.TemplateName = "Staff Badge"
            Click(f.OkButton)
            Assert.Equal(DialogResult.OK, f.DialogResult)
            Assert.Equal("Staff Badge", f.TemplateName)
            ' A name of many words ending in a refused character is answered at once.
            Dim check As Task(Of Boolean) = Task.Run(Function() f.NamePattern.IsMatch(String.Join(" ", Enumerable.Repeat("Ann", 40)) & "2"))
            Assert.True(check.Wait(5000))
            Assert.False(check.Result)
        End Using
    End Sub

    <Fact> Public Sub ErrorForm_OkClosesTheModelessErrorWindow()
        Dim before = Application.OpenForms.OfType(Of ErrorDialog.ErrorForm)().ToList()
        Routines.ShowError(New InvalidOperationException("disk full"), True, False, False)
        Dim shown As Form = Application.OpenForms.OfType(Of ErrorDialog.ErrorForm)().Except(before).Single()
        Click(shown.AcceptButton)
        Assert.True(shown.IsDisposed)
    End Sub

    <Fact> Public Sub ArchiveRestore_ChoiceReadsBack()
        Dim f As New ArchiveRestore()
        f.headers = {New ColumnHeader() With {.Text = "Code"}}
        f.itemsHi = {New ListViewItem("A"), New ListViewItem("B")}
        f.itemsLeft = {New ListViewItem("C")}
        f.Message = "pick"
        Click(f.AcceptButton)
        Assert.Equal(DialogResult.OK, f.DialogResult)
        Dim sel() As ListViewItem = Nothing
        f.GetSelectedItems(sel)
        Assert.Equal({"C"}, sel.Select(Function(i) i.Text).ToArray())

        Dim dt As New DataTable()
        dt.Columns.Add("N")
        dt.Rows.Add("x")
        dt.Rows.Add("y")
        Dim chosen = dt.Clone()
        chosen.ImportRow(dt.Rows(1))
        Using g As New ArchiveRestore()
            g.AddAvailable(dt)
            g.AddSelected(chosen)
            Dim result As DataTable = Nothing
            g.GetSelected(result)
            Assert.Equal("y", result.Rows.Cast(Of DataRow).Single()("N"))
        End Using
    End Sub

    <Fact> Public Sub Login_ModesAndChecks()
        Using f As New Login()
            f.Show()
            f.SetMode(Login.LoginMode.Password)
            Assert.False(f.UserIdPanel.Visible Or f.ConfirmPanel.Visible)
            f.target = "Administrator"
            Assert.Equal("Administrator", f.UserName)
            f.SetMode(Login.LoginMode.ChangeUserIDPassword)
            Assert.True(f.UserIdPanel.Visible And f.OldPasswordPanel.Visible And f.ConfirmPanel.Visible)
            f.SetMode(Login.LoginMode.SetPassword)
            Assert.Equal(Login.LoginMode.SetPassword, f.GetLoginMode())
            f.Password = "abc"
            Raise(f.PasswordBox, "OnValidating", New CancelEventArgs())
            Assert.NotEqual("", f.LoginErrorProvider.GetError(f.PasswordBox))
            Click(f.AcceptButton)
            Assert.NotEqual(DialogResult.OK, f.DialogResult)
            f.Password = "abcd"
            f.ConfirmBox.Text = "abce"
            Raise(f.PasswordBox, "OnValidating", New CancelEventArgs())
            Raise(f.ConfirmBox, "OnValidating", New CancelEventArgs())
            Assert.Equal("", f.LoginErrorProvider.GetError(f.PasswordBox))
            Assert.NotEqual("", f.LoginErrorProvider.GetError(f.ConfirmBox))
            f.ConfirmBox.Text = "abcd"
            Raise(f.ConfirmBox, "OnValidating", New CancelEventArgs())
            ' A password edited after its confirmation is refused on OK.
            f.Password = "abcx"
            Click(f.AcceptButton)
            Assert.NotEqual(DialogResult.OK, f.DialogResult)
            f.Password = "abcd"
            Click(f.AcceptButton)
            Assert.Equal(DialogResult.OK, f.DialogResult)
        End Using
    End Sub

    <Fact> Public Sub NUpWizard_CallerReadsChoices()
        Using w As New NUpWizard()
            w.Show()
            Dim fields As New SortedList()
            fields.Add(0, "Last")
            fields.Add(1, "First")
            w.Fields = fields
            w.PrintOrder = EspressoForm.PrintOrder.DownThenRight
            w.PrintSides = ViewMode.FrontSideOnly
            w.HeaderText = "H"
            Click(w.NextButton)
            Click(w.NextButton)
            w.AvailableList.Items(1).Selected = True
            Click(w.AddButton)
            Assert.Equal(EspressoForm.PrintOrder.DownThenRight, w.Layout)
            Assert.Equal(ViewMode.FrontSideOnly, w.ViewMode)
            Assert.Equal("H", w.BackgroundImagePath)
            Assert.True(w.PrintSelectedOnly)
            Assert.Equal("First", w.SortOrder(0))
            Assert.Equal(1, w.SortColumns.Count)
            Assert.Equal(w.CardType, NUpWizard.AppDesiredCardType(w))
            ' A Teslin card keeps its type: its six-up choice is the one checked.
            w.CardType = CardType.Teslin
            Assert.Equal(CardType.Teslin, w.CardType)
        End Using
    End Sub

    <Fact> Public Sub AcquireImage_ButtonsReachHandlers()
        Using f As New AcquireImage()
            Dim hits As New List(Of String)
            AddHandler f.OnAcquire, Sub() hits.Add("acquire")
            AddHandler f.OnBrowse, Sub() hits.Add("browse")
            AddHandler f.OnDelete, Sub() hits.Add("delete")
            AddHandler f.OnExit, Sub() hits.Add("exit")
            f.ImageCropDelegate = Sub() hits.Add("crop")
            For Each b In {f.AcquireButton, f.btnBrowse, f.btnCrop, f.btnDelete, f.CancelButton}
                Click(b)
            Next
            Assert.Equal({"acquire", "browse", "crop", "delete", "exit"}, hits.ToArray())
        End Using
    End Sub

    <Fact> Public Sub About_ShowsLicenceInEachMode()
        Dim lic As New Xheo.Licensing.ExtendedLicense() With {.SerialNumber = "S-1"}
        lic.Values("dealername") = "Dealer A"
        lic.Values("dealerlicensee") = "Supplier B"
        Using f As New About() With {.License = lic, .Mode = About.AboutModes.Support}
            f.Show()
            Assert.Equal("Dealer A", f.DealerNameLabel.Text)
            Assert.Contains("S-1", f.SerialNumberLabel.Text)
            Assert.True(f.UserReportButton.Enabled)
        End Using
        Using f As New About() With {.License = lic, .Mode = About.AboutModes.Supplies}
            f.Show()
            Assert.Equal("Supplier B", f.DealerNameLabel.Text)
            Assert.False(f.UserReportButton.Enabled)
        End Using
    End Sub

    <Fact> Public Sub SupportReminder_DaysLeftOrExpired()
        Using f As New SupportReminder() With {.SupportDaysLeft = -3, .SupportExpiredTitle = "over [SupportTimeLimit]"}
            f.Show()
            Assert.Equal("over 3", f.TitleLabel.Text)
        End Using
        Using f As New SupportReminder() With {.SupportDaysLeft = 5, .SupportReminderTitle = "left [SupportTimeLimit]"}
            f.Show()
            Assert.Equal("left 5", f.TitleLabel.Text)
        End Using
    End Sub

    <Fact> Public Sub TransferDBForm_FolderOrSerial()
        Using f As New TransferDBForm()
            Dim boxes = {f.SerialNumber1Box, f.SerialNumber2Box, f.SerialNumber3Box, f.SerialNumber4Box, f.SerialNumber5Box}
            For i = 0 To 4
                boxes(i).Text = New String(ChrW(65 + i), 5)
            Next
            Assert.Equal(String.Join("[sDash]", {"AAAAA", "CCCCC", "DDDDD", "BBBBB", "EEEEE"}), f.SelectedPath)
            Dim d = Path.Combine(Path.GetTempPath(), "beans_" & Guid.NewGuid().ToString("N"))
            Directory.CreateDirectory(Path.Combine(d, "[BEANS_1]"))
            f.BeanPathBox.Text = d
            Click(f.AcceptButton)
            Assert.Equal(DialogResult.OK, f.DialogResult)
            Assert.StartsWith(d, f.SelectedPath)
            Directory.Delete(d, True)
        End Using
    End Sub

    <Fact> Public Sub SavePrompt_ReturnsTheButtonsAnswer()
        Using t As New Timer() With {.Interval = 100}
            AddHandler t.Tick, Sub()
                                   For Each f In Application.OpenForms.OfType(Of SavePrompt).ToArray()
                                       Click(f.NoSaveButton)
                                   Next
                               End Sub
            t.Start()
            Assert.Equal(DialogResult.No, SavePrompt.ShowSavePrompt(Nothing, "p", "t"))
        End Using
    End Sub
    ''' <summary>Answers the program's own ShowDialog of a T with answer.</summary>
    Private Shared Sub Answering(Of T As Form)(answer As Action(Of T), action As Action)
        Using tm As New Timer() With {.Interval = 100}
            AddHandler tm.Tick, Sub()
                                    For Each f In Application.OpenForms.OfType(Of T).Where(Function(x) x.Modal).ToArray()
                                        answer(f)
                                    Next
                                End Sub
            tm.Start()
            action()
        End Using
    End Sub

    <Fact> Public Sub Login_AsPromptPasswordOpensIt()
        Dim ds As New DataSet()
        DataSetStorage.CreateUsersTable(ds)
        Dismissing(Sub() Routines.ChangePwd(ds, "Administrator", "secret", Routines.Role.Administrator))
        For Each typed In {"secret", "wrong1"}
            Dim ok As Boolean
            Answering(Of Login)(Sub(f)
                                    f.Password = typed
                                    Click(f.AcceptButton)
                                End Sub, Sub() ok = Routines.PromptPassword(ds, Routines.Role.Administrator))
            Assert.Equal(typed = "secret", ok)
        Next
    End Sub

    ' The print wizard's openers (EspressoForm.DocumentProduction, .LabelSheetPrinting, .PrintSelectedRecords): the field list for the wizard is filtered by the hidden
    ' string "[1008]0", a syntax error, so each ends in its own message before the wizard opens.
    <Theory, InlineData("PrintCards", "[ApplicationName]"), InlineData("PrintCards2", "[2442]"), InlineData("ShowPrintWizard", "[msg_report_ImportFailed_errtitle]")>
    Public Sub NUpWizard_OpenersStopAtTheFieldFilter(opener As String, title As String)
        Dim seen As New List(Of String)
        Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = MainWindowTests.OpenWindow()
            Routines.MainForm = f
            Dim ds As New DataSet, fi As DataTable = ds.Tables.Add("[194]")
            For Each c In {"[195]", "[196]", "[198]", "1007", "1008"}
                fi.Columns.Add(c)
            Next
            fi.Rows.Add("Name", "Name", "Text", "1", "0")
            GetType(EspressoForm).GetField("_dataSet", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, ds)
            GetType(EspressoForm).GetMethod(opener, BindingFlags.Instance Or BindingFlags.NonPublic, Nothing, Type.EmptyTypes, Nothing).Invoke(f, Nothing)
        End Using
        Routines.MainForm = Nothing
        Assert.Equal({"MessageBoxForm:" & title}, seen)
    End Sub

    ' RunImportWizard lists the cards and takes the CSV; its parser then stops at the blank literal of
    ' ostring.Replace("", "") (EspressoForm.TextImport): no row can land.
    <Fact> Public Sub ImportWizard_RunImportWizardTakesTheCsv()
        Dim csv As String = Path.GetTempFileName()
        File.WriteAllText(csv, "Name,Photo" & vbCrLf & "Ann,a.jpg" & vbCrLf)
        Dim listed As New List(Of String)
        Using f As EspressoForm = MainWindowTests.OpenWindow()
            f.LbDynamicFields.Items.Add(New Routines.FieldDescriptor("Photo", Routines.FieldDescriptor.FieldDataTypes.Image, False, False, 1))
            GetType(EspressoForm).GetField("_dataSet", BindingFlags.Instance Or BindingFlags.NonPublic).SetValue(f, New DataSet)
            Dim ex = Record.Exception(Sub() Answering(Of ImportWizard)(Sub(w)
                                                                            listed.AddRange(w.CardList.Items.Cast(Of String))
                                                                            w.FileBox.Text = csv
                                                                            Click(w.OkButton)
                                                                        End Sub, AddressOf f.RunImportWizard))
            Assert.Equal({"Photo (Image)"}, listed)
            Assert.IsType(Of ArgumentException)(ex)
        End Using
        File.Delete(csv)
    End Sub
End Class
