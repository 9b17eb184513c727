' The program's own call layer, classes A to H: each member a shared delegate bound to the operation its callers need.
Imports System.IO
Imports System.Linq
Imports System.Management
Imports System.Reflection
Imports System.Security.Cryptography
Imports System.Text
Imports WeldeVik.Controls
Imports WeldeVik.Drawing.IsiDraw

Namespace Host

    Friend NotInheritable Class AboutModeSetter
        Public Shared ReadOnly SetMode As Action(Of About, About.AboutModes) = Sub(a, m) a.Mode = m
    End Class

    Friend NotInheritable Class AccessPaths
        Public Shared ReadOnly GetAccessControl As Func(Of String, System.Security.AccessControl.FileSystemSecurity) = Function(p) If(Directory.Exists(p), CType(Directory.GetAccessControl(p), System.Security.AccessControl.FileSystemSecurity), File.GetAccessControl(p))
    End Class

    Friend NotInheritable Class ApiHandleSet
        Public Shared ReadOnly GetLength As Func(Of String, Integer) = Function(s) Len(s)
        Public Shared ReadOnly ehk As Func(Of String, Integer) = Function(s) Len(s)
        Public Shared ReadOnly GetItemCount As Func(Of ICollection, Integer) = Function(c) c.Count
        Public Shared ReadOnly GetRowCount As Func(Of ICollection, Integer) = Function(r) r.Count
        Public Shared ReadOnly GetRowIndex As Func(Of Xceed.Grid.DataRow, Integer) = Function(r) r.Index
        Public Shared ReadOnly GetWidth As Func(Of Xceed.Grid.Column, Integer) = Function(c) c.Width
        Public Shared ReadOnly GetFittedWidth As Func(Of Xceed.Grid.Column, Integer) = Function(c) c.GetFittedWidth()
        Public Shared ReadOnly GetColumnPosition As Func(Of Xceed.Grid.Column, Integer) = Function(c) c.VisibleIndex
        Public Shared ReadOnly GetHeight As Func(Of Control, Integer) = Function(c) c.Height
        Public Shared ReadOnly GetControlWidth As Func(Of Control, Integer) = Function(c) c.Width
        Public Shared ReadOnly GetTop As Func(Of Control, Integer) = Function(c) c.Top
        Public Shared ReadOnly GetSelectedTabIndex As Func(Of Crownwood.Magic.Controls.TabControl, Integer) = Function(t) t.SelectedIndex
        Public Shared ReadOnly GetSplitPosition As Func(Of Splitter, Integer) = Function(s) s.SplitPosition
        Public Shared ReadOnly GetMinSize As Func(Of Splitter, Integer) = Function(s) s.MinSize
        Public Shared ReadOnly GetMinExtra As Func(Of Splitter, Integer) = Function(s) s.MinExtra
        Public Shared ReadOnly GetTabCount As Func(Of Crownwood.Magic.Controls.TabControl, Integer) = Function(t) If(t.SelectedTab Is DirectCast(t.FindForm(), EspressoForm).PgPrint, 2, 1)
        Public Shared ReadOnly GetSelectedIndex As Func(Of ListBox, Integer) = Function(l) l.SelectedIndex
        Public Shared ReadOnly GetPhotoCount As Func(Of IsiObjectCollection, Integer) = Function(c) c.Count
    End Class

    Friend NotInheritable Class AppEnvironment
        Public Shared ReadOnly GetProductName As Func(Of String) = Function() Application.ProductName
        Public Shared ReadOnly ekc As Func(Of String) = Function() Application.ProductName
        Public Shared ReadOnly GetProductVersion As Func(Of String) = Function() Application.ProductVersion
        Public Shared ReadOnly eke As Func(Of String) = Function() Path.GetTempPath()
        Public Shared ReadOnly ekg As Func(Of String) = Function() Environment.NewLine
        Public Shared ReadOnly GetVersionLine As Func(Of String) = Function() Environment.NewLine & Application.ProductName & " " & Application.ProductVersion
        Public Shared ReadOnly GetUser As Func(Of ApplicationServices.User) = Function() New ApplicationServices.User()
        Public Shared ReadOnly GetDownloadFolder As Func(Of String) = Function() Routines.DefaultReplacement
        Public Shared ReadOnly GetDataFolder As Func(Of String) = Function() Routines.DefaultFilePath
        Public Shared ReadOnly GetProfilePath As Func(Of String) = Function() AppDomain.CurrentDomain.SetupInformation.ConfigurationFile
        Public Shared ReadOnly GetCommonFolder As Func(Of String) = Function() Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.CommonApplicationData), Application.ProductName)
        Public Shared ReadOnly GetSerialFolder As Func(Of String) = Function() Path.Combine(Environment.GetFolderPath(Environment.SpecialFolder.LocalApplicationData), Application.ProductName)
        Public Shared ReadOnly GetNewLine As Func(Of String) = Function() Environment.NewLine
    End Class

    Friend NotInheritable Class ArrayConverter
        Public Shared ReadOnly bhx As Func(Of String(), String) = Function(a) String.Concat(a)
    End Class

    Friend NotInheritable Class Base64Converter
        Public Shared ReadOnly dib As Func(Of Byte(), String) = AddressOf Convert.ToBase64String
    End Class

    Friend NotInheritable Class BoundsReader
        Friend Delegate Sub Parser(ByVal text As String, ByRef title As String, ByRef bounds As RectangleF)
        Public Shared ReadOnly bek As Parser = AddressOf Routines.ParseBounds
    End Class

    Friend NotInheritable Class BuilderAppender
        Public Shared ReadOnly bll As Action(Of StringBuilder, String) = Sub(b, s) b.Append(s)
    End Class

    Friend NotInheritable Class ByteConverter
        Public Shared ReadOnly dil As Func(Of Encoding, String, Byte()) = Function(e, s) e.GetBytes(s)
    End Class

    Friend NotInheritable Class CardBuilder
        Public Shared ReadOnly LoadCardFields As Action(Of EspressoForm, CardCtl, Boolean, Boolean) = Sub(f, c, a, b) f.LoadCardValues(c)
    End Class

    Friend NotInheritable Class CardGrids
        Public Shared ReadOnly GetFirstGrid As Func(Of CardCtl, Object) = Function(c) c.FrontSide
        Public Shared ReadOnly GetSecondGrid As Func(Of CardCtl, Object) = Function(c) c.BackSide
    End Class

    Friend NotInheritable Class CardLayoutSetters
        Public Shared ReadOnly SetLayout As Action(Of AddTemplate, CardLayout) = Sub(d, l) d.CardLayout = l
        Public Shared ReadOnly SetCardLayout As Action(Of CardCtl, CardLayout) = Sub(c, l) c.CardLayout = l
    End Class

    Friend NotInheritable Class CardLoader
        Public Shared ReadOnly LoadCard As Action(Of EspressoForm, String, CardCtl) = Sub(f, n, c) f.LoadCard(n, c)
    End Class

    Friend NotInheritable Class CardLocator
        Public Shared ReadOnly GetPrimaryCard As Func(Of EspressoForm, CardCtl) = Function(f) f.CcDesign
        Public Shared ReadOnly GetSecondaryCard As Func(Of EspressoForm, CardCtl) = Function(f) f.CcPrint
        Public Shared ReadOnly GetFrontCard As Func(Of EspressoForm, CardCtl) = Function(f) f.CcDesign
        Public Shared ReadOnly GetBackCard As Func(Of EspressoForm, CardCtl) = Function(f) f.CcPrint
    End Class

    Friend NotInheritable Class CellLookups
        Public Shared ReadOnly GetCell As Func(Of Object, String, Xceed.Grid.Cell) = Function(cells, n) cells(n)
    End Class

    Friend NotInheritable Class CellValueReader
        Public Shared ReadOnly ReadValue As Func(Of System.Data.DataRow, String, Object) = Function(r, n) r(n)
        Public Shared ReadOnly ReadProperty As Func(Of ManagementBaseObject, String, Object) = Function(o, n) o(n)
    End Class

    Friend NotInheritable Class CharAccessor
        Public Shared ReadOnly dtq As Func(Of String, Integer, Char) = Function(s, i) s.Chars(i)
    End Class

    Friend NotInheritable Class CharFormatter
        Public Shared ReadOnly dtk As Func(Of Char, String) = Function(c) c.ToString()
    End Class

    Friend NotInheritable Class CharLocator
        Public Shared ReadOnly cxh As Func(Of String, Char, Integer) = Function(s, c) s.IndexOf(c)
        Public Shared ReadOnly cxi As Func(Of String, Char, Integer) = Function(s, c) s.IndexOf(c)
    End Class

    Friend NotInheritable Class CharSanitizer
        Public Shared ReadOnly dzm As Func(Of String, Char, Char, String) = Function(s, a, b) s.Replace(a, b)
    End Class

    Friend NotInheritable Class ClientAreaGetter
        Public Shared ReadOnly GetDesignCardPanel As Func(Of EspressoForm, Control) = Function(f) f.PnlDesignCard
        Public Shared ReadOnly GetAddDataPanel As Func(Of EspressoForm, Control) = Function(f) f.PnlAddData
        Public Shared ReadOnly GetDesignCenterPanel As Func(Of EspressoForm, Control) = Function(f) f.PnlDesignCardCenter
        Public Shared ReadOnly GetFieldsPanel As Func(Of EspressoForm, Control) = Function(f) f.PnlFieldsAndShapes
        Public Shared ReadOnly GetFrontBackgroundPanel As Func(Of EspressoForm, Control) = Function(f) f.PnlFrontBackground
        Public Shared ReadOnly GetBackBackgroundPanel As Func(Of EspressoForm, Control) = Function(f) f.PnlBackBackground
    End Class

    Friend NotInheritable Class Clock
        Public Shared ReadOnly dqm As Func(Of DateTime) = Function() DateTime.Now
    End Class

    Friend NotInheritable Class ColumnAdder
        Public Shared ReadOnly Add As Action(Of IList, Xceed.Grid.Column) = Sub(l, c) l.Add(c)
    End Class

    Friend NotInheritable Class ColumnEvents
        Public Shared ReadOnly AddPositionChanged As Action(Of Xceed.Grid.Column, EventHandler) = Sub(c, h) AddHandler c.VisibleIndexChanged, h
        Public Shared ReadOnly RemovePositionChanged As Action(Of Xceed.Grid.Column, EventHandler) = Sub(c, h) RemoveHandler c.VisibleIndexChanged, h
    End Class

    Friend NotInheritable Class ColumnFinder
        Public Shared ReadOnly GetColumn As Func(Of IList, String, Xceed.Grid.Column) = Function(l, n) l.Cast(Of Xceed.Grid.Column)().FirstOrDefault(Function(c) c.FieldName = n)
    End Class

    Friend NotInheritable Class ComboBoxFactory
        Public Shared ReadOnly BindCard As Action(Of EspressoForm, CardCtl) = Sub(f, c) f.BindCardRecord(c, -1)
    End Class

    Friend NotInheritable Class ComparisonHelper
        Public Shared ReadOnly bel As Func(Of String, String, Boolean, Integer) = AddressOf CompilerServices.Operators.CompareString
    End Class

    Friend NotInheritable Class ComponentServices
        Public Shared ReadOnly AcceptChanges As Action(Of System.Data.DataRow) = Sub(r) r.AcceptChanges()
        Public Shared ReadOnly AcceptTableChanges As Action(Of DataTable) = Sub(t) t.AcceptChanges()
        Public Shared ReadOnly BeginInit As Action(Of Xceed.Grid.GridControl) = Sub(g) g.BeginInit()
        Public Shared ReadOnly EndInit As Action(Of Xceed.Grid.GridControl) = Sub(g) g.EndInit()
        Public Shared ReadOnly ClearCard As Action(Of CardCtl) = Sub(c)
                                                                                 c.Fields.Clear()
                                                                                 c.Invalidate()
                                                                             End Sub
        Public Shared ReadOnly ClearColumns As Action(Of IList) = Sub(l) l.Clear()
        Public Shared ReadOnly ClearItems As Action(Of IList) = Sub(l) l.Clear()
        Public Shared ReadOnly ClearSelection As Action(Of IList) = Sub(l) l.Clear()
        Public Shared ReadOnly DisposeObject As Action(Of IDisposable) = Sub(o) o.Dispose()
        Public Shared ReadOnly DisposeTable As Action(Of DataTable) = Sub(t) t.Dispose()
        Public Shared ReadOnly SaveLicenseFile As Action(Of Xheo.Licensing.ExtendedLicensePack) = Sub(p) p.Save()
        Public Shared ReadOnly MarkFormChanged As Action(Of EspressoForm) = Sub(f) f.HasUnsavedChanges = True
        Public Shared ReadOnly ResetForm As Action(Of EspressoForm) = Sub(f) f.ClearEditors()
        Public Shared ReadOnly SuspendLayout As Action(Of Control) = Sub(c) c.SuspendLayout()
        Public Shared ReadOnly CloseForm As Action(Of Form) = Sub(f) f.Close()
        Public Shared ReadOnly aqd As Action(Of IDisposable) = Sub(o) o.Dispose()
        Public Shared ReadOnly aqk As Action(Of Stream) = Sub(s) s.Close()
        Public Shared ReadOnly ShowForm As Action(Of Form) = Sub(f) f.Show()
        Public Shared ReadOnly InvalidateControl As Action(Of Control) = Sub(c) c.Invalidate()
        Public Shared ReadOnly RefreshPaneLayout As Action(Of EspressoForm) = Sub(f) f.RefreshPaneLayout()
        Public Shared ReadOnly ResumeLayout As Action(Of Control) = Sub(c) c.ResumeLayout()
        Public Shared ReadOnly InvalidateWithChildren As Action(Of Control) = Sub(c) c.Invalidate(True)
        Public Shared ReadOnly DisposeGraphics As Action(Of Graphics) = Sub(g) g.Dispose()
        Public Shared ReadOnly ClickButton As Action(Of Button) = Sub(b) b.PerformClick()
        Public Shared ReadOnly SelectAllRecords As Action(Of EspressoForm) = Sub(f) f.GrdAllCardHolders.DataRows.Cast(Of Object)().ToList().ForEach(Sub(r) f.GrdAllCardHolders.SelectedRows.Add(r))
        Public Shared ReadOnly ClickPrint As Action(Of EspressoForm) = Sub(f) f.BtnPrint.PerformClick()
        Public Shared ReadOnly ClickNewCardHolder As Action(Of EspressoForm) = Sub(f) f.BtnNewCardHolder.PerformClick()
        Public Shared ReadOnly RunImportWizard As Action(Of EspressoForm) = Sub(f) f.RunImportWizard()
        Public Shared ReadOnly SortListView As Action(Of ListView) = Sub(l) l.Sort()
        Public Shared ReadOnly avj As Action(Of Stream) = Sub(s) s.Flush()
        Public Shared ReadOnly avv As Action(Of Threading.Thread) = Sub(t) t.Abort()
        Public Shared ReadOnly avw As Action(Of DataSet) = Sub(d) d.AcceptChanges()
        Public Shared ReadOnly avx As Action(Of Stream) = Sub(s) s.Seek(0, SeekOrigin.Begin)
        Public Shared ReadOnly BeginArchiveUpdate As Action(Of Xceed.Zip.ZipArchive) = Sub(a) a.BeginUpdate()
        Public Shared ReadOnly EndArchiveUpdate As Action(Of Xceed.Zip.ZipArchive) = Sub(a) a.EndUpdate()
        Public Shared ReadOnly CreateFolder As Action(Of Xceed.FileSystem.DiskFolder) = Sub(d) d.Create()
        Public Shared ReadOnly LoadManagementObject As Action(Of ManagementObject) = Sub(m) m.Get()
        Public Shared ReadOnly DisposeManagementObject As Action(Of ManagementObject) = Sub(m) m.Dispose()
        Public Shared ReadOnly StartStopwatch As Action(Of Stopwatch) = Sub(w) w.Start()
        Public Shared ReadOnly StopStopwatch As Action(Of Stopwatch) = Sub(w) w.Stop()
        Public Shared ReadOnly SortArrayList As Action(Of ArrayList) = Sub(l) l.Sort()
        Public Shared ReadOnly PrepareNewRecord As Action(Of EspressoForm) = Sub(f)
                                                                                     ' The value being typed is ended first, and the picked field outlives the save's row selection.
                                                                                     Dim field As Integer = f.FieldIndex
                                                                                     f.GrdDataEdit.EndEdit()
                                                                                     If f.HasUnsavedChanges Then f.SaveRecord()
                                                                                     f.FieldIndex = field
                                                                                     f.BuildRowEditors(f._dataSet.Tables(EspressoForm.DataNames.Records).NewRow())
                                                                                 End Sub
        Public Shared ReadOnly CreateRecordFromTemplate As Action(Of EspressoForm) = Sub(f) f.LoadDesignTemplate()
        Public Shared ReadOnly CreateRecordFromCopy As Action(Of EspressoForm) = Sub(f) f.BtnDuplicate.PerformClick()
        Public Shared ReadOnly CreateRecordFromArchive As Action(Of EspressoForm) = Sub(f) f.ImportArchive()
        Public Shared ReadOnly ShowNextView As Action(Of EspressoForm) = Sub(f) f.ShowNextRecord()
        Public Shared ReadOnly ShowPreviousView As Action(Of EspressoForm) = Sub(f) f.ShowPreviousRecord()
        Public Shared ReadOnly ImportFromFile As Action(Of EspressoForm) = Sub(f) f.OpenFileClick(f, EventArgs.Empty)
        Public Shared ReadOnly CaptureScreen As Action(Of EspressoForm) = Sub(f) f.HandleStartAcquire(f, EventArgs.Empty)
        Public Shared ReadOnly ExportRecords As Action(Of EspressoForm) = Sub(f) f.ExportTextFile()
        Public Shared ReadOnly PrintRecords As Action(Of EspressoForm) = Sub(f) f.PrintRecords()
        Public Shared ReadOnly ArchiveRecords As Action(Of EspressoForm) = Sub(f) f.SaveDatabase()
        Public Shared ReadOnly ShowSupportItems As Action(Of EspressoForm) = Sub(f)
                                                                                         Using a As New About
                                                                                             a.License = f.License
                                                                                             a.Mode = About.AboutModes.Support
                                                                                             a.ShowDialog(f)
                                                                                         End Using
                                                                                     End Sub
        Public Shared ReadOnly ShowOptions As Action(Of EspressoForm) = Sub(f) Routines.EditOptions(f._dataSet)
        Public Shared ReadOnly CloseMain As Action(Of EspressoForm) = Sub(f) f.Close()
        Public Shared ReadOnly RefreshToolbar As Action(Of EspressoForm) = Sub(f) f.UpdateMenuStatus()
        Public Shared ReadOnly AssignPhotos As Action(Of CardCtl) = Sub(c)
                                                                                    Using d As OpenFileDialog = Routines.CreateOpenFileDialog(c.FindForm())
                                                                                        If d.ShowDialog(c) = DialogResult.OK Then DirectCast(c.FindForm(), EspressoForm).ImportImage(c, d.FileName)
                                                                                    End Using
                                                                                End Sub
        Public Shared ReadOnly ProcessCardImages As Action(Of EspressoForm) = Sub(f) If f.GetCurrentCard().Image1 IsNot Nothing Then f.GetCurrentCard().ShowCropImageForm(f.GetCurrentCard().Image1, False)
        Public Shared ReadOnly ClearCardImages As Action(Of EspressoForm) = Sub(f) f.ImportImage(f.GetCurrentCard(), Nothing)
    End Class

    Friend NotInheritable Class ContentAccessor
        Public Shared ReadOnly GetControls As Func(Of Control, Control.ControlCollection) = Function(c) c.Controls
    End Class

    Friend NotInheritable Class ContextAccessor
        Public Shared ReadOnly GetFieldsGrid As Func(Of EspressoForm, Xceed.Grid.GridControl) = Function(f) f.GrdDataEdit
        Public Shared ReadOnly GetRecordsGrid As Func(Of EspressoForm, Xceed.Grid.GridControl) = Function(f) f.GrdAllCardHolders
        Public Shared ReadOnly GetGrid As Func(Of EspressoForm, Xceed.Grid.GridControl) = Function(f) f.GrdAllCardHolders
    End Class

    Friend NotInheritable Class ContextProviders
        Public Shared ReadOnly GetDefaultCursor As Func(Of Cursor) = Function() Cursors.Default
        Public Shared ReadOnly GetWaitCursor As Func(Of Cursor) = Function() Cursors.WaitCursor
    End Class

    Friend NotInheritable Class ContextRestorers
        Public Shared ReadOnly SetCurrentCursor As Action(Of Cursor) = Sub(c) Cursor.Current = c
    End Class

    Friend NotInheritable Class ControlRegistry
        Public Shared ReadOnly GetDeleteButton As Func(Of EspressoForm, Control) = Function(f) f.BtnDeleteCardHolder
        Public Shared ReadOnly GetAcquireButton As Func(Of EspressoForm, Control) = Function(f) f.BtnAcquire
        Public Shared ReadOnly GetBrowseButton As Func(Of EspressoForm, Control) = Function(f) f.BtnBrowse
        Public Shared ReadOnly GetDirectShowCommand As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.DirectShowMenuItem
        Public Shared ReadOnly GetTwainCommand As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.TwainMenuItem
        Public Shared ReadOnly GetToggleCommand As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.PrintPreviewMenuItem
        Public Shared ReadOnly GetFormatCommand1 As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.JpegFormatItem
        Public Shared ReadOnly GetFormatCommand2 As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.GifFormatItem
        Public Shared ReadOnly GetFormatCommand3 As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.BmpFormatItem
        Public Shared ReadOnly GetFormatCommand4 As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.PngFormatItem
        Public Shared ReadOnly GetFormatCommand5 As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.TiffFormatItem
        Public Shared ReadOnly GetModeButton As Func(Of EspressoForm, Control) = Function(f) f.CcPrint
    End Class

    Friend NotInheritable Class CountAccessor
        Public Shared ReadOnly GetRows As Func(Of DataTable, DataRowCollection) = Function(t) t.Rows
    End Class

    Friend NotInheritable Class DataAccessor
        Public Shared ReadOnly GetFields As Func(Of CardCtl, IsiObjectCollection) = Function(c) c.Fields
    End Class

    Friend NotInheritable Class DataFieldReader
        Public Shared ReadOnly GetFieldValue As Func(Of DataSet, Routines.DataSetField, Object) = Function(d, k) Routines.GetDataSetField(d, k)
    End Class

    Friend NotInheritable Class DataRowSelector
        Public Shared ReadOnly SelectRows As Func(Of DataTable, String, String, System.Data.DataRow()) = Function(t, f, s) If(t Is Nothing, New System.Data.DataRow() {}, t.Select(f, s))
    End Class

    Friend NotInheritable Class DataSetAccessor
        Public Shared ReadOnly GetTable As Func(Of DataTableCollection, String, DataTable) = Function(t, n) t(n)
    End Class

    Friend NotInheritable Class DataSetAccessor2
        Public Shared ReadOnly GetTables As Func(Of DataSet, DataTableCollection) = Function(d) d.Tables
    End Class

    Friend NotInheritable Class DataSetClearer
        Public Shared ReadOnly Save As Func(Of DataSet, Boolean) = Function(d) Routines.SaveDataSet(d)
    End Class

    Friend NotInheritable Class DataSetFieldReader
        Public Shared ReadOnly bsc As Func(Of DataSet, Routines.DataSetField, Object) = Function(d, k) Routines.GetDataSetField(d, k)
    End Class

    Friend NotInheritable Class DataSetFieldWriter
        Public Shared ReadOnly djf As Action(Of DataSet, Routines.DataSetField, Object) = Sub(d, k, v) Routines.SetDataSetField(d, k, v)
    End Class

    Friend NotInheritable Class DataSetVersionReader
        Public Shared ReadOnly cko As Func(Of DataSet, Object) = Function(d) Routines.GetDataSetVersion(d)
    End Class

    Friend NotInheritable Class DateChecks
        Public Shared ReadOnly IsNumber As Func(Of Object, Boolean) = Function(o) IsNumeric(o)
        Public Shared ReadOnly ToBoolean As Func(Of Object, Boolean) = Function(o) CBool(o)
    End Class

    Friend NotInheritable Class DateConverter
        Public Shared ReadOnly cyu As Func(Of Object, DateTime) = Function(o) If(o Is Nothing OrElse IsDBNull(o), DateTime.MinValue, CDate(o))
    End Class

    Friend NotInheritable Class DialogRunner
        Public Shared ReadOnly bts As Func(Of Form, DialogResult) = Function(f) f.ShowDialog()
    End Class

    Friend NotInheritable Class DialogShowers
        Public Shared ReadOnly ShowDialog As Func(Of Form, IWin32Window, DialogResult) = Function(f, o) f.ShowDialog(o)
        Public Shared ReadOnly ShowModal As Action(Of Form, IWin32Window) = Sub(f, o) f.ShowDialog(o)
    End Class

    Friend NotInheritable Class DictionaryAccessor
        Public Shared ReadOnly GetItem As Func(Of Hashtable, Object, Object) = Function(h, k) h(k)
    End Class

    Friend NotInheritable Class DictionaryWriter
        Public Shared ReadOnly Add As Action(Of Hashtable, Object, Object) = Sub(h, k, v) h.Add(k, v)
        Public Shared ReadOnly SetValue As Action(Of Hashtable, Object, Object) = Sub(h, k, v) h(k) = v
    End Class

    Friend NotInheritable Class DirectoryQuery
        Public Shared ReadOnly GetDirectories As Func(Of String, String()) = AddressOf Directory.GetDirectories
    End Class

    Friend NotInheritable Class DocumentAccessor
        Public Shared ReadOnly GetMainCard As Func(Of EspressoForm, CardCtl) = Function(f) f.CcDesign
        Public Shared ReadOnly GetPreviewCard As Func(Of EspressoForm, CardCtl) = Function(f) f.CcPrint
    End Class

    Friend NotInheritable Class EncodingProvider
        Public Shared ReadOnly cgb As Func(Of Encoding) = Function() Encoding.UTF8
    End Class

    Friend NotInheritable Class EnumConverter
        Public Shared ReadOnly ToInteger As Func(Of Object, Integer) = Function(o) CInt(o)
    End Class

    Friend NotInheritable Class Enumerables
        Public Shared ReadOnly GetEnumerator As Func(Of IEnumerable, IEnumerator) = Function(e) e.GetEnumerator()
    End Class

    Friend NotInheritable Class EnumeratorCurrent
        Public Shared ReadOnly GetCellValue As Func(Of Xceed.Grid.Cell, Object) = Function(c) c.Value
        Public Shared ReadOnly GetTag As Func(Of Control, Object) = Function(c) c.Tag
        Public Shared ReadOnly GetCurrentControl As Func(Of IEnumerator, Control) = Function(e) CType(e.Current, Control)
        Public Shared ReadOnly GetUserData As Func(Of Xceed.FileSystem.FileSystemEventArgs, Object) = Function(e) e.UserData
        Public Shared ReadOnly GetEntryKey As Func(Of IDictionaryEnumerator, Object) = Function(e) e.Key
        Public Shared ReadOnly GetEntryValue As Func(Of IDictionaryEnumerator, Object) = Function(e) e.Value
        Public Shared ReadOnly GetSelectedItem As Func(Of ListBox, Object) = Function(l) l.SelectedItem
        Public Shared ReadOnly GetMenuText As Func(Of Crownwood.Magic.Menus.MenuCommand, String) = Function(m) m.Text
    End Class

    Friend NotInheritable Class ErrorLogger
        Public Shared ReadOnly bdj As Action(Of Exception) = Sub(ex) Trace.WriteLine(ex.ToString())
    End Class

    Friend NotInheritable Class ErrorReporter
        Public Shared ReadOnly axq As Action(Of String) = Sub(s) Trace.WriteLine(s)
        Public Shared ReadOnly axr As Action(Of String) = Sub(s) Trace.TraceWarning(s)
        Public Shared ReadOnly axv As Action(Of String) = AddressOf File.Delete
        Public Shared ReadOnly DebugWriteLine As Action(Of String) = Sub(s) Debug.WriteLine(s)
        Public Shared ReadOnly ayc As Action(Of String) = Sub(s) Trace.TraceInformation(s)
        Public Shared ReadOnly TraceWrite As Action(Of String) = Sub(s) Trace.Write(s)
    End Class

    Friend NotInheritable Class ErrorReporter2
        Public Shared ReadOnly TraceErrorFormat As Action(Of String, Object()) = Sub(f, a) Trace.TraceError(f, a)
        Public Shared ReadOnly bro As Action(Of String, Object()) = Sub(f, a) Trace.TraceInformation(f, a)
    End Class

    Friend NotInheritable Class ExceptionArgs
        Public Shared ReadOnly GetInnerException As Func(Of Exception, Exception) = Function(ex) ex.InnerException
        Public Shared ReadOnly GetItemException As Func(Of Xceed.FileSystem.ItemExceptionEventArgs, Exception) = Function(e) e.Exception
    End Class

    Friend NotInheritable Class ExitCodeSet
        Public Shared ReadOnly Sleep As Action(Of Integer) = AddressOf Threading.Thread.Sleep
    End Class

    Friend NotInheritable Class ExpandableTokenProvider
        Public Shared ReadOnly GetToken As Func(Of PopupProgress.ExpandableToken, String) = AddressOf PopupProgress.GetTokenText
    End Class

    Friend NotInheritable Class ExpressionBuilder
        Public Shared ReadOnly Format As Func(Of String, Object, Object, String) = Function(f, a, b) String.Format(f, a, b)
        Public Shared ReadOnly efl As Func(Of String, Object, Object, String) = Function(f, a, b) String.Format(f, a, b)
    End Class

    Friend NotInheritable Class FieldMapper
        Public Shared ReadOnly ReportServerError As Action(Of ActivationService.EspressoIDLicensingActivationServer, Xheo.Licensing.ExtendedLicense, String) = Sub(s, l, x) s.ReportError(If(l Is Nothing, Nothing, l.SerialNumber), x)
    End Class

    Friend NotInheritable Class FieldRemover
        Public Shared ReadOnly RemoveField As Action(Of IsiObjectCollection, String) = Sub(l, n) l.Cast(Of IsiObject)().Where(Function(o) o IsNot Nothing AndAlso o.FieldName = n).ToList().ForEach(Sub(o) l.RemoveObject(o))
    End Class

    Friend NotInheritable Class FileAgeChecker
        Public Shared ReadOnly ckp As Func(Of String, TimeSpan, Boolean) = Function(p, t) DateTime.Now.Subtract(File.GetLastWriteTime(p)) > t
    End Class

    Friend NotInheritable Class FileCipherPipeline
        Public Shared ReadOnly cjz As Action(Of Stream, Stream, Byte(), Byte(), ISICrypto.CryptoMode) = Sub(i, o, k, v, m) ISICrypto.ProcessStreams(i, o, k, v, m)
    End Class

    Friend NotInheritable Class FileCopier
        Public Shared ReadOnly CopyFile As Action(Of String, String, Boolean) = AddressOf File.Copy
    End Class

    Friend NotInheritable Class FileOps
        Public Shared ReadOnly ccr As Action(Of String, String) = AddressOf File.Move
        Public Shared ReadOnly WriteLog As Action(Of String, String) = Sub(t, l) Trace.WriteLine(t, l)
    End Class

    Friend NotInheritable Class FileReader
        Public Shared ReadOnly dtv As Func(Of Xheo.Licensing.LicenseValuesCollection, String, String) = Function(v, k) v(k)
        Public Shared ReadOnly GetValue As Func(Of Xheo.Licensing.LicenseValuesCollection, String, String) = Function(v, k) v(k)
    End Class

    Friend NotInheritable Class FilterBuilder
        Public Shared ReadOnly Concat As Func(Of String, String, String, String) = AddressOf String.Concat
    End Class

    Friend NotInheritable Class FolderOps
        Public Shared ReadOnly GetParentDirectory As Func(Of String, DirectoryInfo) = Function(p) New DirectoryInfo(p).Parent
    End Class

    Friend NotInheritable Class FontFactory
        Public Shared ReadOnly GetFontFamily As Func(Of Font, FontFamily) = Function(f) f.FontFamily
    End Class

    Friend NotInheritable Class FontSizeGetter
        Public Shared ReadOnly GetFontSize As Func(Of Font, Single) = Function(f) f.Size
    End Class

    Friend NotInheritable Class FormControls
        Public Shared ReadOnly GetEditTemplateItem As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.McTemplateSettings
        Public Shared ReadOnly GetDeleteTemplateItem As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.McFileDeleteTemplate
        Public Shared ReadOnly GetNewTemplateItem As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.McNewTemplate
        Public Shared ReadOnly GetRecordsItem As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.ViewBeanMenu
        Public Shared ReadOnly GetFindItem As Func(Of EspressoForm, Crownwood.Magic.Menus.MenuCommand) = Function(f) f.EditMenuCommand
    End Class

    Friend NotInheritable Class FormRefresher
        Public Shared ReadOnly RefreshCard As Action(Of EspressoForm, CardCtl) = Sub(f, c) f.RebuildColumns(c)
    End Class

    Friend NotInheritable Class GraphicsGetter
        Public Shared ReadOnly CreateGraphics As Func(Of Control, Graphics) = Function(c) c.CreateGraphics()
    End Class

    Friend NotInheritable Class GridEventRaiser
        Public Shared ReadOnly RaiseFirstListChanged As Action(Of EspressoForm, Object, EventArgs) = Sub(f, s, e) f.OnTargetSelectionChanged(s, e)
        Public Shared ReadOnly RaiseSecondListChanged As Action(Of EspressoForm, Object, EventArgs) = Sub(f, s, e) f.OnSourceSelectionChanged(s, e)
    End Class

    Friend NotInheritable Class GridColumnsAccessor
        Public Shared ReadOnly GetColumns As Func(Of Xceed.Grid.GridControl, IList) = Function(g) g.Columns
    End Class

    Friend NotInheritable Class GridColumnsSetter
        Public Shared ReadOnly SetDataMember As Action(Of Xceed.Grid.GridControl, String) = Sub(g, m) g.DataMember = m
        Public Shared ReadOnly SetTag As Action(Of Control, Object) = Sub(c, v) c.Tag = v
    End Class

    Friend NotInheritable Class GridRowCells
        Public Shared ReadOnly GetCells As Func(Of Xceed.Grid.DataRow, Object) = Function(r) r.Cells
    End Class

    Friend NotInheritable Class GridRowContainsCheck
        Public Shared ReadOnly Contains As Func(Of IList, Xceed.Grid.DataRow, Boolean) = Function(l, r) l.Contains(r)
    End Class

    Friend NotInheritable Class GridRowInserter
        Public Shared ReadOnly Add As Action(Of IList, Xceed.Grid.DataRow) = Sub(l, r) l.Add(r)
    End Class

    Friend NotInheritable Class GridRowLocator
        Public Shared ReadOnly GetRow As Func(Of IList, Integer, Xceed.Grid.DataRow) = Function(l, i) CType(l(i), Xceed.Grid.DataRow)
    End Class

    Friend NotInheritable Class GridRowRemover
        Public Shared ReadOnly SetWidth As Action(Of Xceed.Grid.Column, Integer) = Sub(c, w) c.Width = w
        Public Shared ReadOnly SetTop As Action(Of Control, Integer) = Sub(c, v) c.Top = v
        Public Shared ReadOnly SetHeight As Action(Of Control, Integer) = Sub(c, v) c.Height = v
        Public Shared ReadOnly SetMinExtra As Action(Of Splitter, Integer) = Sub(s, v) s.MinExtra = v
        Public Shared ReadOnly SetMinSize As Action(Of Splitter, Integer) = Sub(s, v) s.MinSize = v
        Public Shared ReadOnly SetSplitPosition As Action(Of Splitter, Integer) = Sub(s, v) s.SplitPosition = v
        Public Shared ReadOnly dyz As Action(Of SupportReminder, Integer) = Sub(r, d) r._supportDaysLeft = d
        Public Shared ReadOnly RemoveAt As Action(Of ListBox.ObjectCollection, Integer) = Sub(l, i) l.RemoveAt(i)
        Public Shared ReadOnly SetSelectedIndex As Action(Of ListBox, Integer) = Sub(l, i) l.SelectedIndex = i
    End Class

    Friend NotInheritable Class GridRowsAccessor
        Public Shared ReadOnly GetDataRows As Func(Of Xceed.Grid.GridControl, IList) = Function(g) g.DataRows
        Public Shared ReadOnly GetRows As Func(Of Xceed.Grid.GridControl, IList) = Function(g) g.DataRows
    End Class

    Friend NotInheritable Class GridRowsAccessor2
        Public Shared ReadOnly GetSelectedRows As Func(Of Xceed.Grid.GridControl, IList) = Function(g) g.SelectedRows
    End Class

    Friend NotInheritable Class GridStyleApplier
        Public Shared ReadOnly ApplyStyleSheet As Action(Of Xceed.Grid.GridControl, Xceed.Grid.StyleSheet) = Sub(g, s) g.ApplyStyleSheet(s)
    End Class

    Friend NotInheritable Class GroupBoxProvider
        Public Shared ReadOnly GetAttributesGroupBox As Func(Of EspressoForm, GroupBox) = Function(f) f.GbEditStaticData
        Public Shared ReadOnly GetFieldsGroupBox As Func(Of EspressoForm, GroupBox) = Function(f) f.GbEditStaticData
        Public Shared ReadOnly GetFrontBackgroundBox As Func(Of EspressoForm, GroupBox) = Function(f) f.GbFrontBackground
        Public Shared ReadOnly GetBackBackgroundBox As Func(Of EspressoForm, GroupBox) = Function(f) f.GbBackBackground
        Public Shared ReadOnly GetPrintViewBox As Func(Of EspressoForm, GroupBox) = Function(f) f.GbPrintView
        Public Shared ReadOnly GetFirstGroupBox As Func(Of Form, GroupBox) = Function(f) f.Controls.OfType(Of GroupBox)().FirstOrDefault()
    End Class

    Friend NotInheritable Class HashComputer
        Public Shared ReadOnly dgl As Func(Of HashAlgorithm, Byte(), Byte()) = Function(h, b) h.ComputeHash(b)
    End Class

    Friend NotInheritable Class HashtableAccessor
        Public Shared ReadOnly ContainsKey As Func(Of Hashtable, Object, Boolean) = Function(h, k) h.ContainsKey(k)
        Public Shared ReadOnly ListContains As Func(Of ArrayList, Object, Boolean) = Function(l, o) l.Contains(o)
    End Class

    Friend NotInheritable Class abm
        Public Shared ReadOnly dtq As Func(Of String, Integer, Char) = Function(s, i) s.Chars(i)
    End Class

    Friend NotInheritable Class aby
        Public Shared ReadOnly HasFreeSpace As Func(Of String, Long, Boolean) = Function(p, n) Routines.GetVolumeFreeSpace(p) > n
    End Class

    Friend NotInheritable Class abz
        Public Shared ReadOnly GetDirectorySize As Func(Of String, Boolean, Long) = AddressOf Routines.GetDirectorySize
    End Class

    Friend NotInheritable Class acm
        Public Shared ReadOnly FormatDouble As Func(Of Double, String, String) = Function(v, f) Strings.Format(v, f)
    End Class

    Friend NotInheritable Class acq
        Public Shared ReadOnly GetFindCardHolderBox As Func(Of EspressoForm, TextBox) = Function(f) f.TxtFindCardHolder
    End Class

    Friend NotInheritable Class adr
        Public Shared ReadOnly GetAssembly As Func(Of Type, [Assembly]) = Function(t) t.Assembly
    End Class

    Friend NotInheritable Class aej
        Public Shared ReadOnly GetSelectedFieldsList As Func(Of EspressoForm, Control) = Function(f) f.LvSelectedFields
        Public Shared ReadOnly GetSelectedStaticFieldsList As Func(Of EspressoForm, Control) = Function(f) f.LvSelectedStaticFields
    End Class

    Friend NotInheritable Class afe
        Public Shared ReadOnly Format As Func(Of String, Object, String) = AddressOf String.Format
    End Class

    Friend NotInheritable Class afu
        Public Shared ReadOnly GetRowCount As Func(Of CardTemplate, Integer) = Function(t) t.m_rowCount
        Public Shared ReadOnly GetColumnCount As Func(Of CardTemplate, Integer) = Function(t) t.m_columnCount
    End Class

    Friend NotInheritable Class ahc
        Friend Delegate Sub Loader(ByVal card As CardCtl, ByVal folder As String, ByVal name As String, ByRef kind As CardType, ByRef template As CardTemplate, ByRef pageCount As Integer)
        Public Shared ReadOnly ReadTemplateInfo As Loader = AddressOf DataCardTemplates.ReadTemplateInfo
    End Class

    Friend NotInheritable Class cw
        Public Shared ReadOnly GetAssemblyName As Func(Of [Assembly], AssemblyName) = Function(a) a.GetName()
    End Class

    Friend NotInheritable Class fq
        Public Shared ReadOnly GetRoot As Func(Of DirectoryInfo, DirectoryInfo) = Function(d) d.Root
    End Class

    Friend NotInheritable Class gb
        Public Shared ReadOnly GetPlatform As Func(Of OperatingSystem, PlatformID) = Function(o) o.Platform
    End Class

    Friend NotInheritable Class gp
        Public Shared ReadOnly bll As Action(Of StringBuilder, String) = Sub(b, s) b.Append(s)
    End Class

    Friend NotInheritable Class he
        Public Shared ReadOnly OpenRead As Func(Of Xceed.Zip.ZippedFile, Stream) = Function(e) e.OpenRead()
    End Class

End Namespace
