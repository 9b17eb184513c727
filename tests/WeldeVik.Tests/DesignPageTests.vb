Imports System.Collections.Generic
Imports System.Linq
Imports System.Reflection
Imports System.Windows.Forms
Imports Crownwood.Magic.Menus
Imports WeldeVik.Controls
Imports WeldeVik.Drawing.IsiDraw
Imports WeldeVik.Espresso
Imports FD = WeldeVik.Espresso.Routines.FieldDescriptor

''' <summary>The design page's jobs run from the window's own buttons, lists, menus and card, behind the licence.</summary>
Public Class DesignPageTests

    ''' <summary>Each dialog the window raises on top gets the next answer (records it); with no answer left it is closed. The progress popup (a plain Form) is left to close itself.</summary>
    Private Shared Function Reply(ByVal seen As List(Of String), ByVal ParamArray answers() As Action(Of Form)) As Timer
        Dim t As New Timer With {.Interval = 100}
        Dim before As List(Of Form) = Application.OpenForms.Cast(Of Form)().ToList()
        Dim n As Integer = 0
        Dim busy As Boolean = False
        AddHandler t.Tick, Sub()
                               Dim d As Form = Application.OpenForms.Cast(Of Form)().LastOrDefault(Function(x) Not TypeOf x Is EspressoForm AndAlso x.GetType() IsNot GetType(Form) AndAlso Not before.Contains(x))
                               If busy OrElse d Is Nothing OrElse d.DialogResult <> DialogResult.None Then Return
                               seen.Add(d.GetType().Name & ":" & d.Text)
                               n += 1
                               ' Answered after the tick, so a message box the answer raises gets its own turn.
                               Dim a As Action(Of Form) = If(n <= answers.Length, answers(n - 1), Dismiss)
                               busy = True
                               d.BeginInvoke(New Action(Sub()
                                                            busy = False
                                                            a(d)
                                                        End Sub))
                           End Sub
        t.Start()
        Return t
    End Function

    Private Shared Function Field(ByVal name As String, ByVal save As Boolean, Optional ByVal type As String = Nothing) As Action(Of Form)
        Return Sub(d)
                   Dim a As AddEditField = CType(d, AddEditField)
                   a.FieldTextBox.Text = name
                   If type IsNot Nothing Then a.FieldDataType = type
                   If save Then DialogTests.Click(a.SaveButton)
               End Sub
    End Function

    Private Shared Function Template(ByVal name As String) As Action(Of Form)
        Return Sub(d)
                   Dim a As AddTemplate = CType(d, AddTemplate)
                   a.TemplateName = name
                   a.CardType = CardType.CR80_PVC
                   a.CardLayout = CardLayout.Landscape
                   DialogTests.Click(a.OkButton)
               End Sub
    End Function

    Private Shared ReadOnly Yes As Action(Of Form) = Sub(d) d.DialogResult = DialogResult.Yes
    Private Shared ReadOnly Dismiss As Action(Of Form) = Sub(d) d.Close()

    Private Shared Function Items(ByVal lb As ListBox) As List(Of FD)
        Return lb.Items.Cast(Of FD)().ToList()
    End Function

    <Fact>
    Public Sub FieldButtonsAddAStaticAndAVariableFieldAndTheStaticValueIsKept()
        Dim seen As New List(Of String)
        Dim links As ArrayList = Nothing
        Dim badge As Action(Of Form) = Sub(d)
                                           links = CType(d, AddEditField).LinkedFieldsList.StaticItems
                                           Field("Badge", True)(d)
                                       End Sub
        Using f As EspressoForm = MainWindowTests.OpenWindow(), t As Timer = Reply(seen, Field("", True), Dismiss, Field("Motto", True), badge, Field("Solo", True))
            f.Show()
            Application.DoEvents()
            ' The variable list is filled through hidden literals (LoadFieldsFromDataSet); one field stands in for it.
            f.LbDynamicFields.Items.Add(New FD("Name", FD.FieldDataTypes.Text, False, False, 1))
            f.BtnAddFieldStatic.PerformClick()
            f.BtnAddFieldVariable.PerformClick()
            Assert.Equal({"Motto"}, Items(f.LbStaticFields).Select(Function(x) x.Name))
            Assert.True(Items(f.LbStaticFields)(0).IsStatic)
            Dim added As FD = Items(f.LbDynamicFields)(1)
            Assert.Equal({"Badge", "False", "2"}, {added.Name, added.IsStatic.ToString(), added.Order.ToString()})
            ' A new variable field may link (as a conditional) the static fields.
            Assert.Equal({"Motto"}, links.Cast(Of String)())
            Assert.StartsWith("AddEditField", seen(0))
            Assert.StartsWith("MessageBoxForm", seen(1))
            ' The static value editor shows the static field; a value typed there is kept when the editor is left.
            f.LbStaticFields.SelectedIndex = 0
            Assert.True(f.GbEditStaticData.Visible)
            Assert.True(f.BtnAddFieldStatic.Enabled, "a static field's selection leaves Add static enabled")
            f.TxtStaticText.Text = "Hello"
            DialogTests.Raise(f.GbEditStaticData, "OnLeave", EventArgs.Empty)
            Assert.Equal("Hello", Items(f.LbStaticFields)(0).Caption)
            ' Each static field shows its own value (an empty one too).
            f.LbStaticFields.Items.Add(New FD("Note", FD.FieldDataTypes.Text, True, False, 0))
            f.LbStaticFields.SelectedIndex = 1
            Assert.Equal("", f.TxtStaticText.Text)
            f.LbStaticFields.SelectedIndex = 0
            Assert.Equal("Hello", f.TxtStaticText.Text)
            ' The first variable field goes into an empty list too.
            f.LbDynamicFields.Items.Clear()
            f.BtnAddFieldVariable.PerformClick()
            Assert.Equal({"Solo"}, Items(f.LbDynamicFields).Select(Function(x) x.Name))
        End Using
        Assert.Equal(5, seen.Count)
    End Sub

    <Fact>
    Public Sub EachListEditsItsOwnFieldsAndDeletesAndMovesThem()
        Dim seen As New List(Of String)
        Dim conditional As New List(Of Boolean)
        Dim edit = Function(name As String, type As String) New Action(Of Form)(Sub(d)
                                                                                   conditional.Add(CType(d, AddEditField).ConditionalTypeRadio.Enabled)
                                                                                   Field(name, True, type)(d)
                                                                               End Sub)
        Using f As EspressoForm = MainWindowTests.OpenWindow(), t As Timer = Reply(seen, edit("Slogan", Nothing), edit("Ace", "BarCode"), Yes)
            f.Show()
            Application.DoEvents()
            f.LbStaticFields.Items.Add(New FD("Motto", FD.FieldDataTypes.Text, True, False, 0))
            For Each n As String In {"A", "B", "C"}
                f.LbDynamicFields.Items.Add(New FD(n, FD.FieldDataTypes.Text, False, False, f.LbDynamicFields.Items.Count + 1))
            Next
            f.LbStaticFields.SelectedIndex = 0
            DialogTests.Raise(f.LbStaticFields, "OnDoubleClick", EventArgs.Empty)
            f.LbDynamicFields.SelectedIndex = 0
            DialogTests.Raise(f.LbDynamicFields, "OnDoubleClick", EventArgs.Empty)
            Assert.Equal({False, True}, conditional)
            Assert.Equal("Slogan", Items(f.LbStaticFields)(0).Name)
            ' Renamed with no data file open: only the list entry changes.
            Assert.Equal({"Ace", "BarCode"}, {Items(f.LbDynamicFields)(0).Name, Items(f.LbDynamicFields)(0).DataType.ToString()})
            ' Move up, then down: the orders follow the places.
            f.LbDynamicFields.SelectedIndex = 2
            f.MiFieldDefinitionMoveUp.PerformClick()
            Assert.Equal({"C2", "B3"}, Items(f.LbDynamicFields).Skip(1).Select(Function(x) x.Name & x.Order))
            f.MiFieldDefinitionMoveDown.PerformClick()
            Assert.Equal({"B2", "C3"}, Items(f.LbDynamicFields).Skip(1).Select(Function(x) x.Name & x.Order))
            ' Delete from the list's menu, after a Yes.
            f.LbStaticFields.SelectedIndex = 0
            f.MiFieldDefinitionDelete.PerformClick()
            Assert.Empty(f.LbStaticFields.Items)
        End Using
        Assert.Equal(3, seen.Count)
    End Sub

    ''' <summary>Runs body with a new temporary folder as the data and template folders; both are put back after.</summary>
    Private Shared Sub InFolder(ByVal body As Action(Of String))
        Dim dir As String = Path.Combine(Path.GetTempPath(), "design_" & Guid.NewGuid().ToString("N"))
        Directory.CreateDirectory(dir)
        Dim data As String = Routines.DefaultFilePath, export As String = Routines.TemplateFolder
        Routines.DefaultFilePath = dir : Routines.TemplateFolder = dir
        Try
            body(dir)
        Finally
            Routines.DefaultFilePath = data : Routines.TemplateFolder = export
            Directory.Delete(dir, True)
        End Try
    End Sub

    <Fact>
    Public Sub TemplatesAreMadeEditedAndDeletedWithNoFileWrittenOver()
        Dim seen As New List(Of String)
        InFolder(Sub(dir)
                     Using f As EspressoForm = MainWindowTests.OpenWindow(), t As Timer = Reply(seen, Template("Card 2"), Dismiss, Template("Staff"), Template("Guest"), Dismiss, Dismiss, Yes)
                         f.Show()
                         Application.DoEvents()
                         f.BtnNewTemplate.PerformClick()
                         Assert.Equal("Staff", f.CcDesign.FileName)
                         Assert.True(f.CcDesign.Enabled, "the new template's card is designed")
                         Dim saved As New CardCtl
                         saved.SaveCard(dir, "Staff")
                         Dim bytes As Byte() = File.ReadAllBytes(Path.Combine(dir, "Staff"))
                         f.McTemplateSettings.OnClick(EventArgs.Empty)
                         Assert.Equal("Guest", f.CcDesign.FileName)
                         Assert.Equal(bytes, File.ReadAllBytes(Path.Combine(dir, "Staff")))
                         Assert.Equal({"Staff"}, Directory.GetFiles(dir).Select(Function(x) Path.GetFileName(x)))
                         ' The rename's card reload stops on the data set that no data file has filled
                         ' (EspressoForm.TemplateManagement.vb:360), and the error report says so.
                         Assert.Equal("MessageBoxForm:[2060]", seen(4))
                         Application.OpenForms.OfType(Of ErrorDialog.ErrorForm)().Last().Close()
                         ' The card's template properties open the same dialog (dismissed here).
                         f.CcDesign.mnuItemCardProperties_Click(f.CcDesign, EventArgs.Empty)
                         Assert.Equal("AddTemplate:[296]", seen(5))
                         f.McFileDeleteTemplate.OnClick(EventArgs.Empty)
                         Assert.Equal("", f.CcDesign.FileName)
                         Assert.False(f.CcDesign.Enabled)
                         Assert.True(f.GbDesignView.Enabled, "New, the template list and the view radios stay usable")
                     End Using
                 End Sub)
        Assert.Equal(7, seen.Count)
    End Sub

    <Fact>
    Public Sub ShapesLandUnderThePointerAndAStaticImageLoads()
        Dim seen As New List(Of String)
        InFolder(Sub(dir)
                     Using b As New Bitmap(20, 20)
                         b.Save(Path.Combine(dir, "logo.png"), Imaging.ImageFormat.Png)
                     End Using
                     Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = MainWindowTests.OpenWindow()
                         f.Show()
                         Application.DoEvents()
                         Dim drop = Sub(o As DataObject)
                                        Dim p As Point = f.CcDesign.PointToScreen(New Point(120, 90))
                                        DialogTests.Raise(f.CcDesign, "OnDragDrop", New DragEventArgs(o, 0, p.X, p.Y, DragDropEffects.Copy, DragDropEffects.Copy))
                                    End Sub
                         Dim shape As New DataObject()
                         shape.SetData(GetType(Routines.Shapes), Routines.Shapes.Rectangle)
                         drop(shape)
                         f.CcDesign.AddRectangle(New Point(120, 90), New RectangleF(0, 0, 1, 1), Color.Black, 1)
                         Dim rects = f.CcDesign.Fields.OfType(Of Rect)().Where(Function(r) r.GetType() Is GetType(Rect)).ToList()
                         Assert.Equal(2, rects.Count)
                         Assert.Equal(rects(0).Location, rects(1).Location)
                         ' A static image field dropped on the card loads its picture from the data folder.
                         Dim logo As New FD("Logo", FD.FieldDataTypes.Image, True, False, 0)
                         logo.Caption = "logo.png"
                         Dim image As New DataObject()
                         image.SetData(GetType(FD()), New FD() {logo})
                         drop(image)
                         Assert.NotNull(f.CcDesign.Fields.OfType(Of ImageRect)().Single().image)
                     End Using
                 End Sub)
        Assert.Empty(seen)
    End Sub

    <Fact>
    Public Sub APictureFileOfAnUnsupportedTypeLeavesTheShownPicture()
        Dim seen As New List(Of String)
        ' A folder of its own: the dialog's file view makes no thumbnails there (Mono's can hang on closing while it does).
        Dim picked As String = IO.Path.Combine(IO.Directory.CreateDirectory(IO.Path.Combine(IO.Path.GetTempPath(), "pick_" & Guid.NewGuid().ToString("N"))).FullName, "photo.tmp")
        IO.File.WriteAllText(picked, "")
        Using f As EspressoForm = MainWindowTests.OpenWindow(), t As Timer = Reply(seen, Sub(d) d.Controls.OfType(Of Button)().First(Function(b) b.Text = "Open").PerformClick())
            f.Show()
            Application.DoEvents()
            Dim shown As New System.Drawing.Bitmap(4, 4)
            f.PbStaticImage.Image = shown : f.PbStaticImage.Tag = "old.png"
            ' The file dialog opens on LastImageFolder; its Open button takes the file (of a type the list refuses).
            f.LastImageFolder = picked
            f.OpenFileClick(f.BtnBrowse, EventArgs.Empty)
            Assert.Same(shown, f.PbStaticImage.Image)
            Assert.Equal("old.png", f.PbStaticImage.Tag)
        End Using
        IO.Directory.Delete(IO.Path.GetDirectoryName(picked), True)
        Assert.Equal(2, seen.Count)
    End Sub

    <Fact>
    Public Sub AFieldListDragTakesTheEntryPressedEachTime()
        Using f As EspressoForm = MainWindowTests.OpenWindow()
            f.Show()
            For Each n As String In {"Name", "Photo"}
                f.LbStaticFields.Items.Add(New FD(n, FD.FieldDataTypes.Text, True, False, 0))
            Next
            Application.DoEvents()
            ' The button's release, queued for the drag's own loop (Mono's window system), ends each drag over no target.
            Dim post As MethodInfo = GetType(Control).Assembly.GetType("System.Windows.Forms.XplatUI").GetMethods(BindingFlags.Static Or BindingFlags.NonPublic).First(Function(m) m.Name = "PostMessage" AndAlso m.GetParameters().Length = 4)
            Dim p As Point = f.LbStaticFields.GetItemRectangle(1).Location + New Size(5, 2)
            For i As Integer = 1 To 2
                ' A press selects the entry under the pointer; a move of 20 pixels starts the drag.
                f.LbStaticFields.SelectedIndex = 1
                post.Invoke(Nothing, {f.LbStaticFields.Handle, [Enum].ToObject(post.GetParameters()(1).ParameterType, &H202), IntPtr.Zero, IntPtr.Zero})
                DialogTests.Raise(f.LbStaticFields, "OnMouseDown", New MouseEventArgs(MouseButtons.Left, 1, p.X, p.Y, 0))
                DialogTests.Raise(f.LbStaticFields, "OnMouseMove", New MouseEventArgs(MouseButtons.Left, 0, p.X + 20, p.Y, 0))
                Assert.Equal(1, f.LbStaticFields.SelectedIndex)
                Assert.Equal(-1, f.PreviewPage)
                Application.DoEvents()
            Next
        End Using
    End Sub

    <Fact>
    Public Sub ViewRadiosShowFrontBackOrBothAndSizeItemsScaleTheCard()
        Dim seen As New List(Of String)
        Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = MainWindowTests.OpenWindow()
            f.Show()
            ' A template is open (the name CreateNewTemplate gives the card).
            f.CcDesign.FileName = "Staff"
            Dim back As CardCtl = f.CcDesign.BackSide
            f.RbDesignViewBack.Checked = True
            Application.DoEvents()
            Assert.True(back.Visible AndAlso back.Parent Is f.PnlDesignCardCenter AndAlso back.Bounds = f.CcDesign.Bounds, "back over the front")
            f.RbDesignViewBoth.Checked = True
            Application.DoEvents()
            Assert.True(back.Visible AndAlso back.Top >= f.CcDesign.Bottom AndAlso f.CcDesign.Height > 0, "back below the front")
            f.RbDesignViewFront.Checked = True
            Assert.False(back.Visible)
            ' Large: twice the actual size.
            f.MnuCardViewModeDesignBoth.PerformClick()
            Assert.Equal(2, f.CcDesign.Zoom, 1)
        End Using
        Assert.Empty(seen)
    End Sub

    <Fact>
    Public Sub ALayoutLoadedWithoutDataShowsTheFront()
        Dim seen As New List(Of String)
        InFolder(Sub(dir)
                     Using f As EspressoForm = MainWindowTests.OpenWindow(), t As Timer = Reply(seen, Template("Staff"))
                         f.Show()
                         Application.DoEvents()
                         f.BtnNewTemplate.PerformClick()
                         f.CcDesign.AddRectangle(New Point(120, 90), New RectangleF(0, 0, 1, 1), Color.Black, 1)
                         ' The template list fills through hidden names (GetCardFiles); the new template's name stands in for it.
                         f.CboDesignTemplate.Items.Add("Staff")
                         Try
                             f.CboDesignTemplate.SelectedIndex = 0
                         Catch ex As NullReferenceException
                             ' After the layout load, RebuildColumns stops on the data set that no data file has filled (EspressoForm.TemplateManagement.vb:360).
                         End Try
                         Application.DoEvents()
                         Dim back As CardCtl = f.CcDesign.BackSide
                         Assert.False(back.Visible AndAlso back.Parent Is f.PnlDesignCardCenter, "the back covers the front")
                         Assert.Equal({True, True, False, False}, {f.RbDesignViewFront.Checked, f.RbDesignViewFront.Enabled, f.RbDesignViewBack.Enabled, f.RbDesignViewBoth.Enabled})
                     End Using
                 End Sub)
    End Sub

    <Fact>
    Public Sub TrackBarsViewRadiosAndSelectedFieldsWork()
        Dim seen As New List(Of String)
        Using t As Timer = MainWindowTests.Watch(seen), f As EspressoForm = MainWindowTests.OpenWindow()
            f.Show()
            Application.DoEvents()
            ' The front zoom bar sizes the card (200 = twice its actual size); the card keeps that size and scrolls in its panel.
            f.TbFrontBackground.Value = 200
            f.TbBackBackground.Value = 50
            Application.DoEvents()
            Assert.Equal(2, f.CcDesign.Zoom, 1)
            Assert.True(f.PnlDesignCardCenter.HorizontalScroll.Visible)
            Assert.True(f.RbDesignViewBoth.Right <= f.GbDesignView.ClientSize.Width, f.RbDesignViewBoth.Right.ToString())
            Dim item As New ListViewItem("Name") With {.Tag = New FD("Name", FD.FieldDataTypes.Text, False, False, 1)}
            f.LvSelectedFields.Items.Add(item)
            item.Selected = True
            Application.DoEvents()
            Assert.Equal({item}, f.SelectedItems.Cast(Of ListViewItem)())
            ' A row deselected from several leaves the tracked list.
            Dim rank As New ListViewItem("Rank") With {.Tag = New FD("Rank", FD.FieldDataTypes.Text, False, False, 2)}
            Dim team As New ListViewItem("Team") With {.Tag = New FD("Team", FD.FieldDataTypes.Text, False, False, 3)}
            f.LvSelectedFields.Items.AddRange({rank, team})
            rank.Selected = True : team.Selected = True
            rank.Selected = False
            Application.DoEvents()
            Assert.Equal({item, team}, f.SelectedItems.Cast(Of ListViewItem)())
        End Using
        Assert.Empty(seen)
    End Sub

End Class
