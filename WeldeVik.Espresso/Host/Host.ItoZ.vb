' Host call layer, classes I..Z: each member a shared delegate bound to the operation its callers need.
Imports System.IO
Imports System.Drawing.Imaging
Imports System.Reflection
Imports Crownwood.Magic.Menus
Imports WeldeVik.Controls
Imports Xceed.FileSystem
Imports Xceed.Zip
Imports Xheo.Licensing

Namespace Host

    Friend NotInheritable Class ImageFormats
        Public Shared ReadOnly FirstFormat As Func(Of ImageFormat) = Function() ImageFormat.Jpeg
        Public Shared ReadOnly SecondFormat As Func(Of ImageFormat) = Function() ImageFormat.Gif
        Public Shared ReadOnly ThirdFormat As Func(Of ImageFormat) = Function() ImageFormat.Bmp
        Public Shared ReadOnly FourthFormat As Func(Of ImageFormat) = Function() ImageFormat.Png
        Public Shared ReadOnly FifthFormat As Func(Of ImageFormat) = Function() ImageFormat.Tiff
    End Class

    Friend NotInheritable Class ItemHandleSet
        Public Shared ReadOnly OpenTemplate As Action(Of EspressoForm, String) = Sub(f, n) f.TemplateName = n
        Public Shared ReadOnly RemoveTemplate As Action(Of CardCtl, String) = Sub(c, p) Array.ForEach(Directory.GetFiles(Path.GetDirectoryName(p), Path.GetFileName(p) & "*"), AddressOf File.Delete)
        Public Shared ReadOnly SetArguments As Action(Of ProcessStartInfo, String) = Sub(i, s) i.Arguments = s
        Public Shared ReadOnly SetFileName As Action(Of ProcessStartInfo, String) = Sub(i, s) i.FileName = s
        Public Shared ReadOnly SetCaption As Action(Of Form, String) = Sub(f, s) f.Text = s
        Public Shared ReadOnly SetCardTemplate As Action(Of CardCtl, String) = Sub(c, s) c.FileName = s
        Public Shared ReadOnly SetControlTemplate As Action(Of CardCtl, String) = Sub(c, s) c.FileName = s
        Public Shared ReadOnly SetNameText As Action(Of AddTemplate, String) = Sub(d, s) d.TemplateName = s
        Public Shared ReadOnly SetFileNameText As Action(Of AddTemplate, String) = Sub(d, s) d.TemplateNameBox.Text = s
        Public Shared ReadOnly SetMenuText As Action(Of MenuItem, String) = Sub(m, s) m.Text = s
        Public Shared ReadOnly SetStatusText As Action(Of Control, String) = Sub(c, s) c.Text = s
        Public Shared ReadOnly SetText As Action(Of Control, String) = Sub(c, s) c.Text = s
        Public Shared ReadOnly SetToolTip As Action(Of Control, String) = Sub(c, s) DirectCast(c.FindForm(), EspressoForm).TtMain.SetToolTip(c, s)
        Public Shared ReadOnly SetValue As Action(Of CardCtl, Object) = Sub(c, v) c.DataSource = v
        Public Shared ReadOnly SetCardName As Action(Of CardCtl, String) = Sub(c, s) c.CardName = s
        Public Shared ReadOnly epl As Action(Of LicenseValuesCollection, String) = Sub(v, s) v.AddRange(s)
        Public Shared ReadOnly epz As Action(Of SupportReminder, String) = Sub(r, s) r.Text = s
        Public Shared ReadOnly eqa As Action(Of SupportReminder, String) = Sub(r, s) r.SupportReminderTitle = s
        Public Shared ReadOnly eqb As Action(Of SupportReminder, String) = Sub(r, s) r.SupportReminderBody = s
        Public Shared ReadOnly eqc As Action(Of SupportReminder, String) = Sub(r, s) r.SupportExpiredTitle = s
        Public Shared ReadOnly eqd As Action(Of SupportReminder, String) = Sub(r, s) r.SupportExpiredBody = s
        Public Shared ReadOnly SetDecryptionPassword As Action(Of ZipArchive, String) = Sub(a, s) a.DefaultDecryptionPassword = s
    End Class

    Friend NotInheritable Class KeyDeriver
        Public Shared ReadOnly ckg As Func(Of String, Integer, Text.Encoding, Byte()) = AddressOf Routines.DeriveKeyBytes
    End Class

    Friend NotInheritable Class KeyMatcher
        Public Shared ReadOnly dtj As Func(Of String, String, Boolean) = Function(k, t) Routines.ValidateLicenseKey(k, t)
    End Class

    Friend NotInheritable Class LayoutAccessor
        Public Shared ReadOnly ControlTextBrush As Func(Of Brush) = Function() SystemBrushes.ControlText
    End Class

    Friend NotInheritable Class LayoutInfoAccessor
        Public Shared ReadOnly GetLayoutInfo As Func(Of CardCtl, Object) = Function(c) c.CardTemplate
    End Class

    Friend NotInheritable Class LayoutModeProvider
        Public Shared ReadOnly GetCardLayout As Func(Of CardCtl, CardLayout) = Function(c) c.CardLayout
        Public Shared ReadOnly GetLayout As Func(Of AddTemplate, CardLayout) = Function(d) d.CardLayout
    End Class

    Friend NotInheritable Class LicenseKeys
        Public Shared ReadOnly GetFields As Func(Of ExtendedLicense, LicenseValuesCollection) = Function(l) l.Licensee
        Public Shared ReadOnly GetValues As Func(Of ExtendedLicense, LicenseValuesCollection) = Function(l) l.Values
        Public Shared ReadOnly eby As Func(Of ExtendedLicense, LicenseValuesCollection) = Function(l) l.Values
    End Class

    Friend NotInheritable Class LicenseFiles
        Public Shared ReadOnly GetLicenseFile As Func(Of ExtendedLicense, ExtendedLicensePack) = Function(l) l.LicensePack
    End Class

    Friend NotInheritable Class LicenseSetter
        Public Shared ReadOnly SetLicense As Action(Of About, ExtendedLicense) = Sub(a, l) a.License = l
    End Class

    Friend NotInheritable Class ListBoxProvider
        Public Shared ReadOnly GetFirstList As Func(Of EspressoForm, ListBox) = Function(f) f.LbDynamicFields
        Public Shared ReadOnly GetSecondList As Func(Of EspressoForm, ListBox) = Function(f) f.LbStaticFields
    End Class

    Friend NotInheritable Class ListItems
        Public Shared ReadOnly GetItem As Func(Of Object, Integer, Object) = Function(l, i) l(i)
    End Class

    Friend NotInheritable Class ListItemsAccessor
        Public Shared ReadOnly GetItems As Func(Of ListBox, ListBox.ObjectCollection) = Function(l) l.Items
    End Class

    Friend NotInheritable Class ListItemInserter
        Public Shared ReadOnly Insert As Action(Of IList, Integer, Object) = Sub(l, i, o) l.Insert(i, o)
    End Class

    Friend NotInheritable Class LogFormatter
        Public Shared ReadOnly FormatValue As Func(Of String, Object, String) = Function(f, v) String.Format(f, v)
    End Class

    Friend NotInheritable Class MachineInfo
        Public Shared ReadOnly GetComputer As Func(Of Microsoft.VisualBasic.Devices.Computer) = Function() New Microsoft.VisualBasic.Devices.Computer()
        Public Shared ReadOnly GetRuntimeVersion As Func(Of Version) = Function() Environment.Version
    End Class

    Friend NotInheritable Class MathFunctions
        Public Shared ReadOnly dgh As Func(Of Double, Double) = AddressOf Math.Round
        Public Shared ReadOnly Ceiling As Func(Of Double, Double) = AddressOf Math.Ceiling
    End Class

    Friend NotInheritable Class MathOps
        Public Shared ReadOnly com As Func(Of Integer, Integer, Integer) = AddressOf Math.Min
    End Class

    Friend NotInheritable Class MenuItemProvider
        Public Shared ReadOnly GetFieldItem As Func(Of EspressoForm, MenuItem) = Function(f) f.MiFieldDefinitionDelete
        Public Shared ReadOnly GetFieldDetailsItem As Func(Of EspressoForm, MenuItem) = Function(f) f.MiFieldDefinitionProperties
        Public Shared ReadOnly GetMoveUpItem As Func(Of EspressoForm, MenuItem) = Function(f) f.MiFieldDefinitionMoveUp
        Public Shared ReadOnly GetMoveDownItem As Func(Of EspressoForm, MenuItem) = Function(f) f.MiFieldDefinitionMoveDown
        Public Shared ReadOnly GetViewModeOneItem As Func(Of EspressoForm, MenuItem) = Function(f) f.MnuCardViewModeDesignFront
        Public Shared ReadOnly GetViewModeTwoItem As Func(Of EspressoForm, MenuItem) = Function(f) f.MnuCardViewModeDesignBack
        Public Shared ReadOnly GetViewModeThreeItem As Func(Of EspressoForm, MenuItem) = Function(f) f.MnuCardViewModeDesignBoth
        Public Shared ReadOnly GetSecondaryViewModeOneItem As Func(Of EspressoForm, MenuItem) = Function(f) f.MnuCardViewModePrintFront
        Public Shared ReadOnly GetSecondaryViewModeTwoItem As Func(Of EspressoForm, MenuItem) = Function(f) f.MnuCardViewModePrintBack
        Public Shared ReadOnly GetSecondaryViewModeThreeItem As Func(Of EspressoForm, MenuItem) = Function(f) f.MnuCardViewModePrintBoth
    End Class

    Friend NotInheritable Class MenuProvider
        Public Shared ReadOnly GetFieldsMenu As Func(Of EspressoForm, ContextMenu) = Function(f) f.CtxFieldDefinition
    End Class

    Friend NotInheritable Class MenuSourceAccessor
        Public Shared ReadOnly GetSourceControl As Func(Of ContextMenu, Control) = Function(m) m.SourceControl
    End Class

    Friend NotInheritable Class MessageBoxes
        Public Shared ReadOnly MsgBoxDefault As Func(Of Object, MsgBoxStyle, Object, MsgBoxResult) = AddressOf MsgBox
    End Class

    Friend NotInheritable Class ModuleHandleSet
        Public Shared ReadOnly CreateRecordFromImport As Action(Of EspressoForm) = Sub(f) f.RunImportWizard()
        Public Shared ReadOnly GetCardTemplateName As Func(Of CardCtl, String) = Function(c) c.FileName
        Public Shared ReadOnly GetControlTemplateName As Func(Of CardCtl, String) = Function(c) c.FileName
        Public Shared ReadOnly GetTemplateName As Func(Of AddTemplate, String) = Function(d) d.TemplateName
        Public Shared ReadOnly GetColumnName As Func(Of Xceed.Grid.Column, String) = Function(c) c.FieldName
        Public Shared ReadOnly GetComputerName As Func(Of Microsoft.VisualBasic.Devices.Computer, String) = Function(c) c.Name
        Public Shared ReadOnly GetUserName As Func(Of ApplicationServices.User, String) = Function(u) u.Name
        Public Shared ReadOnly GetProductName As Func(Of ApplicationServices.AssemblyInfo, String) = Function(i) i.ProductName
        Public Shared ReadOnly GetLicenseText As Func(Of ExtendedLicense, String) = Function(l) l.ToXmlString()
        Public Shared ReadOnly GetMessage As Func(Of Exception, String) = Function(e) e.Message
        Public Shared ReadOnly GetPhotoList As Func(Of CardCtl, WeldeVik.Drawing.IsiDraw.IsiObjectCollection) = Function(c) c.Fields
        Public Shared ReadOnly NormalizeText As Func(Of String, String) = Function(s) s.Replace("&", "").Trim()
        Public Shared ReadOnly ToText As Func(Of Object, String) = AddressOf Convert.ToString
        Public Shared ReadOnly bme As Func(Of Object, String) = AddressOf Convert.ToString
        Public Shared ReadOnly bmb As Func(Of String, String) = Function(s) s.ToLower()
        Public Shared ReadOnly bno As Func(Of String, String) = Function(s) s.ToUpper()
        Public Shared ReadOnly bmn As Func(Of String, String) = Function(s) s.Trim()
        Public Shared ReadOnly bmd As Func(Of Exception, String) = Function(e) e.Message
        Public Shared ReadOnly GetExceptionSource As Func(Of Exception, String) = Function(e) e.Source
        Public Shared ReadOnly GetStackTrace As Func(Of Exception, String) = Function(e) e.StackTrace
        Public Shared ReadOnly FormatVersion As Func(Of Version, String) = Function(v) v.ToString()
        Public Shared ReadOnly GetFileName As Func(Of FileInfo, String) = Function(i) i.Name
        Public Shared ReadOnly GetFolderName As Func(Of DirectoryInfo, String) = Function(d) d.Name
        Public Shared ReadOnly GetFullPath As Func(Of FileSystemInfo, String) = Function(d) d.FullName
        Public Shared ReadOnly CardTypeToString As Func(Of CardType, String) = Function(t) t.ToString()
        Public Shared ReadOnly GetControlText As Func(Of Control, String) = Function(c) c.Text
        Public Shared ReadOnly GetMemberName As Func(Of MemberInfo, String) = Function(m) m.Name
        Public Shared ReadOnly GetCardBackground As Func(Of CardCtl, String) = Function(c) c.CardBackground
        Public Shared ReadOnly GetControlName As Func(Of Control, String) = Function(c) c.Name
        Public Shared ReadOnly bnp As Func(Of Text.StringBuilder, String) = Function(b) b.ToString()
        Public Shared ReadOnly GetLicense As Func(Of EspressoForm, ExtendedLicense) = Function(f) f.License
        Public Shared ReadOnly bor As Func(Of Guid, String) = Function(g) g.ToString()
        Public Shared ReadOnly GetOSVersionText As Func(Of OperatingSystem, String) = Function(o) o.VersionString
        Public Shared ReadOnly bpm As Func(Of EspressoForm, String) = Function(f) If(f Is Nothing, Nothing, f.DataPassword)
        Public Shared ReadOnly bpq As Func(Of ZipArchive, String) = Function(a) a.Comment
        Public Shared ReadOnly GetItemFullName As Func(Of FileSystemItem, String) = Function(i) i.FullName
        Public Shared ReadOnly GetMimeType As Func(Of ImageCodecInfo, String) = Function(c) c.MimeType
        Public Shared ReadOnly ReadTraceLog As Func(Of ISITraceListeners.ISITraceListener, String) = Function(l) If(l Is Nothing, "", l.ReadLog())
        Public Shared ReadOnly GetSenderName As Func(Of ReportBug, String) = Function(r) r.SenderName
        Public Shared ReadOnly GetSenderEmail As Func(Of ReportBug, String) = Function(r) r.SenderEmail
        Public Shared ReadOnly GetSenderCompany As Func(Of ReportBug, String) = Function(r) r.SenderCompany
        Public Shared ReadOnly GetSenderPhone As Func(Of ReportBug, String) = Function(r) r.SenderPhone
        Public Shared ReadOnly GetSubject As Func(Of ReportBug, String) = Function(r) r.Subject
        Public Shared ReadOnly GetReportMessage As Func(Of ReportBug, String) = Function(r) r.Message
    End Class

    Friend NotInheritable Class NativeIntFactory
        Public Shared ReadOnly GetString As Func(Of Integer, String) = Function(n) "[" & n & "]"
        Public Shared ReadOnly bch As Func(Of Integer, String) = Function(n) "[" & n & "]"
        Public Shared ReadOnly bci As Func(Of Integer, String) = Function(n) n.ToString()
    End Class

    Friend NotInheritable Class NodeHandleSet
        Public Shared ReadOnly DoEvents As Action = AddressOf Application.DoEvents
        Public Shared ReadOnly OpenSupportOptions As Action = Sub() Routines.ShowReportForm(ReportBug.ReportTypes.BugReport, Nothing, False, Nothing)
        Public Shared ReadOnly ClearError As Action = Sub() Err.Clear()
    End Class

    Friend NotInheritable Class NumberConverter
        Public Shared ReadOnly cbb As Func(Of String, Integer) = Function(s) s.GetHashCode()
        Public Shared ReadOnly cbc As Func(Of String, Integer) = AddressOf Integer.Parse
        Public Shared ReadOnly ToAsciiByte As Func(Of String, Byte) = Function(s) CByte(Asc(s))
    End Class

    Friend NotInheritable Class PathHelpers
        Public Shared ReadOnly aoo As Func(Of String, String) = Function(s) Text.Encoding.UTF8.GetString(Convert.FromBase64String(s))
    End Class

    Friend NotInheritable Class PermissionChecks
        Public Shared ReadOnly IsGranted As Func(Of Security.IPermission, Boolean) = AddressOf Security.SecurityManager.IsGranted
    End Class

    Friend NotInheritable Class ProcessHandleSet
        Public Shared ReadOnly FocusControl As Func(Of Control, Boolean) = Function(c) c.Focus()
        Public Shared ReadOnly IsChecked As Func(Of MenuCommand, Boolean) = Function(m) m.Checked
        Public Shared ReadOnly IsEnabled As Func(Of Control, Boolean) = Function(c) c.Enabled
        Public Shared ReadOnly IsTemplateLoaded As Func(Of CardCtl, Boolean) = Function(c) Not String.IsNullOrEmpty(c.FileName)
        Public Shared ReadOnly IsValid As Func(Of Object, Boolean) = Function(o) o IsNot Nothing
        Public Shared ReadOnly StartProcess As Func(Of Process, Boolean) = Function(p) p.Start()
        Public Shared ReadOnly MoveNext As Func(Of IEnumerator, Boolean) = Function(e) e.MoveNext()
        Public Shared ReadOnly IsVisible As Func(Of Control, Boolean) = Function(c) c.Visible
        ' A control's own Visible setting, as the layout reads it (Visible reads False for a control on a hidden page).
        Private Shared ReadOnly OwnVisible As Type = GetType(Control).Assembly.GetType("System.Windows.Forms.Layout.IArrangedElement")
        Public Shared ReadOnly IsOwnVisible As Func(Of Control, Boolean) = Function(c) CBool(If(OwnVisible.GetProperty("Visible"), OwnVisible.GetProperty("ParticipatesInLayout")).GetValue(c))
        Public Shared ReadOnly IsLayoutSuspended As Func(Of CardCtl, Boolean) = Function(c) c.LayoutSuspend
        Public Shared ReadOnly bla As Func(Of Stream, Boolean) = Function(s) s.CanWrite
        Public Shared ReadOnly ItemExists As Func(Of FileSystemItem, Boolean) = Function(i) i.Exists
    End Class

    Friend NotInheritable Class ProcessInfoAccessor
        Public Shared ReadOnly GetStartInfo As Func(Of Process, ProcessStartInfo) = Function(p) p.StartInfo
    End Class

    Friend NotInheritable Class ProductInfo
        Public Shared ReadOnly GetProduct As Func(Of ApplicationServices.AssemblyInfo) = Function() New ApplicationServices.AssemblyInfo(GetType(Routines).Assembly)
        Public Shared ReadOnly GetOSVersion As Func(Of OperatingSystem) = Function() Environment.OSVersion
    End Class

    Friend NotInheritable Class ProgressCanceller
        Public Shared ReadOnly UpdateProgress As Func(Of Integer, String, Boolean) = Function(n, s) PopupProgress.UpdateProgress(n, s)
    End Class

    Friend NotInheritable Class ProgressDialog
        Public Shared ReadOnly ShowProgress As Func(Of String, String, Integer, PopupProgress.ProgressMode, Boolean, Form, Boolean) = AddressOf PopupProgress.ShowProgress
    End Class

    Friend NotInheritable Class PromptFactory
        Public Shared ReadOnly ChooseValue As Func(Of Boolean, Object, Object, Object) = Function(c, a, b) If(c, a, b)
    End Class

    Friend NotInheritable Class ReorderServices
        Public Shared ReadOnly ShowReorder As Action(Of EspressoForm, ExtendedLicense, Boolean) = Sub(f, l, m)
                                                                                                     Using a As New About
                                                                                                         a.License = l
                                                                                                         a.Mode = About.AboutModes.Supplies
                                                                                                         a.ShowDialog(f)
                                                                                                     End Using
                                                                                                 End Sub
    End Class

    Friend NotInheritable Class ResourceLocator
        Public Shared ReadOnly eca As Func(Of RuntimeTypeHandle, Type) = AddressOf Type.GetTypeFromHandle
    End Class

    Friend NotInheritable Class RowItems
        Public Shared ReadOnly GetRow As Func(Of DataRowCollection, Integer, DataRow) = Function(r, i) r(i)
    End Class

    Friend NotInheritable Class RowMerger
        Public Shared ReadOnly AddRow As Func(Of EspressoForm, DataRow, DataRow(), Integer) = Function(f, r, d) f.MergeRowIntoGrid(r, d)
    End Class

    Friend NotInheritable Class RowStates
        Public Shared ReadOnly GetRowState As Func(Of DataRow, DataRowState) = Function(r) r.RowState
    End Class

    Friend NotInheritable Class ScanDataLoader
        Public Shared ReadOnly LoadScanData As Action(Of EspressoForm, DataSet) = Sub(f, d) f.LoadState(d)
    End Class

    Friend NotInheritable Class ScanServices
        Public Shared ReadOnly SetFieldValue As Func(Of DataSet, Routines.DataSetField, Object, Boolean) = Function(d, k, v) Routines.SetDataSetField(d, k, v)
    End Class

    Friend NotInheritable Class SerializerRunner
        Public Shared ReadOnly ckj As Action(Of Xml.Serialization.XmlSerializer, Stream, Object) = Sub(x, s, o) x.Serialize(s, o)
    End Class

    Friend NotInheritable Class SingleFormatter
        Public Shared ReadOnly cld As Func(Of Single, String) = Function(v) v.ToString()
    End Class

    Friend NotInheritable Class SpecialFolders
        Public Shared ReadOnly GetFolderPath As Func(Of Environment.SpecialFolder, String) = AddressOf Environment.GetFolderPath
    End Class

    Friend NotInheritable Class Splitter2
        Public Shared ReadOnly bck As Func(Of String, String, String()) = AddressOf Directory.GetFiles
    End Class

    Friend NotInheritable Class StatusBarAccessor
        Public Shared ReadOnly GetStatusPanel As Func(Of EspressoForm, Control) = Function(f) f.LblCardHolderCount
    End Class

    Friend NotInheritable Class StreamInfo
        Public Shared ReadOnly GetFileLength As Func(Of FileInfo, Long) = Function(i) i.Length
        Public Shared ReadOnly GetFileSize As Func(Of AbstractFile, Long) = Function(f) f.Size
        Public Shared ReadOnly GetProgressTotal As Func(Of FileSystemEventProgression, Long) = Function(p) p.Total
        Public Shared ReadOnly GetProgressCurrent As Func(Of FileSystemEventProgression, Long) = Function(p) p.Current
        Public Shared ReadOnly GetElapsedMilliseconds As Func(Of Stopwatch, Long) = Function(w) w.ElapsedMilliseconds
    End Class

    Friend NotInheritable Class StreamReader2
        Public Shared ReadOnly Read As Func(Of Stream, Byte(), Integer, Integer, Integer) = Function(s, b, o, n) s.Read(b, o, n)
    End Class

    Friend NotInheritable Class StringChecks
        Public Shared ReadOnly CloseProgress As Action(Of String) = AddressOf PopupProgress.CloseProgress
        Public Shared ReadOnly IsLicenseFile As Func(Of String, Boolean) = AddressOf File.Exists
        Public Shared ReadOnly PathExists As Func(Of String, Boolean) = AddressOf File.Exists
        Public Shared ReadOnly bvf As Func(Of String, Boolean) = AddressOf File.Exists
        Public Shared ReadOnly DirectoryExists As Func(Of String, Boolean) = AddressOf Directory.Exists
        Public Shared ReadOnly bvj As Func(Of String, Boolean) = Function(p) Directory.Exists(Path.GetDirectoryName(Path.GetFullPath(p)))
        Public Shared ReadOnly IsNullOrEmpty As Func(Of String, Boolean) = AddressOf String.IsNullOrEmpty
    End Class

    Friend NotInheritable Class StringComparer
        Public Shared ReadOnly SetProgressText As Func(Of String, String, Boolean) = Function(m, d) PopupProgress.UpdateProgress(PopupProgress.Value, m, d)
    End Class

    Friend NotInheritable Class StringCutter
        Public Shared ReadOnly aww As Func(Of String, Integer, Integer, String) = Function(s, i, n) s.Substring(i, n)
        Public Shared ReadOnly awx As Func(Of String, Integer, Integer, String) = Function(s, i, n) s.Remove(i, n)
    End Class

    Friend NotInheritable Class StringFormatter
        Public Shared ReadOnly egy As Func(Of String, Object, String) = Function(f, a) String.Format(f, a)
    End Class

    Friend NotInheritable Class StringFormatter2
        Public Shared ReadOnly Concat As Func(Of String, String, String, String, String) = AddressOf String.Concat
    End Class

    Friend NotInheritable Class StringMatches
        Public Shared ReadOnly EndsWith As Func(Of String, String, Boolean) = Function(s, t) s.EndsWith(t)
        Public Shared ReadOnly StartsWith As Func(Of String, String, Boolean) = Function(s, t) s.StartsWith(t)
        Public Shared ReadOnly Contains As Func(Of String, String, Boolean) = Function(s, t) s.Contains(t)
    End Class

    Friend NotInheritable Class StringOps
        Public Shared ReadOnly CombinePath As Func(Of String, String, String) = AddressOf Path.Combine
        Public Shared ReadOnly bhu As Func(Of String, String, String) = AddressOf String.Concat
    End Class

    Friend NotInheritable Class StringReplacer
        Public Shared ReadOnly Replace As Func(Of String, String, String, String) = Function(s, a, b) s.Replace(a, b)
    End Class

    Friend NotInheritable Class StringSplitter
        Public Shared ReadOnly eld As Func(Of String, Char(), String()) = Function(s, c) s.Split(c)
    End Class

    Friend NotInheritable Class StringTail
        Public Shared ReadOnly ekt As Func(Of String, Integer, String) = Function(s, i) s.Substring(i)
    End Class

    Friend NotInheritable Class TabControlProvider
        Public Shared ReadOnly GetCardTabs As Func(Of EspressoForm, Crownwood.Magic.Controls.TabControl) = Function(f) f.TabMain
    End Class

    Friend NotInheritable Class TemplateDialogControls
        Public Shared ReadOnly GetNameTextBox As Func(Of AddTemplate, TextBox) = Function(d) d.TemplateNameBox
    End Class

    Friend NotInheritable Class TextDrawer
        Public Shared ReadOnly DrawString As Action(Of Graphics, String, Font, Brush, Single, Single, StringFormat) = Sub(g, s, f, b, x, y, sf) g.DrawString(s, f, b, x, y, sf)
    End Class

    Friend NotInheritable Class TextGetters
        Public Shared ReadOnly GetDescription As Func(Of CardCtl, CardType) = Function(c) c.CardType
        Public Shared ReadOnly GetName As Func(Of AddTemplate, String) = Function(d) d.TemplateName
    End Class

    Friend NotInheritable Class TextMeasurer
        Public Shared ReadOnly MeasureString As Func(Of Graphics, String, Font, PointF, StringFormat, SizeF) = Function(g, s, f, p, sf) g.MeasureString(s, f, p, sf)
    End Class

    Friend NotInheritable Class TextSearch
        Public Shared ReadOnly MatchesPattern As Func(Of String, String, CompareMethod, Boolean) = AddressOf CompilerServices.LikeOperator.LikeString
    End Class

    Friend NotInheritable Class TextSetters
        Public Shared ReadOnly SetCardName As Action(Of CardCtl, String) = Sub(c, s) c.CardName = s
        Public Shared ReadOnly SetTemplateDescription As Action(Of AddTemplate, CardType) = Sub(d, t) d.CardType = t
    End Class

    Friend NotInheritable Class ThreadJoiner
        Public Shared ReadOnly ckz As Func(Of Threading.Thread, TimeSpan, Boolean) = Function(t, s) t.Join(s)
    End Class

    Friend NotInheritable Class ThreadStateReader
        Public Shared ReadOnly cla As Func(Of Threading.Thread, Threading.ThreadState) = Function(t) t.ThreadState
    End Class

    Friend NotInheritable Class TransferLoader
        Friend Delegate Sub KeyLoader(ByVal password As String, ByRef key As String, ByRef iv As String)
        Public Shared ReadOnly ckv As KeyLoader = AddressOf Routines.GetEncryptionKeys
    End Class

    Friend NotInheritable Class TypeNameProvider
        Public Shared ReadOnly GetExceptionType As Func(Of Exception, Type) = Function(e) e.GetType()
        Public Shared ReadOnly GetDeclaringType As Func(Of MethodBase, Type) = Function(m) m.DeclaringType
    End Class

    Friend NotInheritable Class UpdateServices
        Public Shared ReadOnly CheckData As Action(Of DataSet) = Sub(d)
                                                                  Routines.AlwaysOnTop = Not Routines.AlwaysOnTop
                                                                  Routines.SetDataSetField(d, Routines.DataSetField.AutoUpdate, Routines.AlwaysOnTop)
                                                              End Sub
    End Class

    Friend NotInheritable Class ValueHandleSet
        Public Shared ReadOnly GetModeLabel As Func(Of EspressoForm, Control) = Function(f) f.GbPrintView
        Public Shared ReadOnly PrintButton As Func(Of EspressoForm, Control) = Function(f) f.BtnPrint
        Public Shared ReadOnly NewCardHolderButton As Func(Of EspressoForm, Control) = Function(f) f.BtnNewCardHolder
        Public Shared ReadOnly DataViewButton As Func(Of EspressoForm, Control) = Function(f) f.BtnDataView
        Public Shared ReadOnly FindCardHolderButton As Func(Of EspressoForm, Button) = Function(f) f.BtnFindCardHolder
        Public Shared ReadOnly DeleteCardHolderButton As Func(Of EspressoForm, Control) = Function(f) f.BtnDeleteCardHolder
    End Class

    Friend NotInheritable Class VersionComparer
        Public Shared ReadOnly cpm As Func(Of Version, Version, Integer) = Function(a, b) a.CompareTo(b)
    End Class

    Friend NotInheritable Class VersionMatcher
        Public Shared ReadOnly ckm As Func(Of Version, Version, Boolean) = Function(a, b) a.Equals(b)
    End Class

    Friend NotInheritable Class VersionParser
        Public Shared ReadOnly cov As Func(Of String, Version, String) = AddressOf Routines.FormatLicenseKey
    End Class

    Friend NotInheritable Class ViewModeReader
        Public Shared ReadOnly GetViewMode As Func(Of CardCtl, ViewMode) = Function(c) c.ViewMode
    End Class

    Friend NotInheritable Class ViewModeSetter
        Public Shared ReadOnly SetViewMode As Action(Of CardCtl, ViewMode) = Sub(c, m) c.ViewMode = m
    End Class

    Friend NotInheritable Class ViewModelAccessor
        Public Shared ReadOnly DesignCardSplitter As Func(Of EspressoForm, Splitter) = Function(f) f.SplDesignCard1
        Public Shared ReadOnly StaticVariableSplitter As Func(Of EspressoForm, Splitter) = Function(f) f.SplStaticVariableFields
        Public Shared ReadOnly VariableShapesSplitter As Func(Of EspressoForm, Splitter) = Function(f) f.SplVariableFieldsShapes
        Public Shared ReadOnly AddData2Splitter As Func(Of EspressoForm, Splitter) = Function(f) f.SplAddData2
        Public Shared ReadOnly AddData1Splitter As Func(Of EspressoForm, Splitter) = Function(f) f.SplAddData1
    End Class

    Friend NotInheritable Class WindowHandleSet
        Public Shared ReadOnly AcquireNewRecord As Action(Of EspressoForm, Boolean) = Sub(f, b) f.AcquireImages()
        Public Shared ReadOnly ScanNewRecord As Action(Of EspressoForm, Boolean) = Sub(f, b) f.AcquireTwainImage(AddressOf f.SaveBitmapsToFile, AddressOf f.ResumeRedraw)
        Public Shared ReadOnly EnableImageEditing As Action(Of EspressoForm, Boolean) = Sub(f, b) f.AcceptImages = b
        Public Shared ReadOnly EnableSelection As Action(Of EspressoForm, Boolean) = Sub(f, b) f.GrdAllCardHolders.Enabled = b
        Public Shared ReadOnly SetAutoUpdate As Action(Of EspressoForm, Boolean) = Sub(f, b) f.TopMost = b
        Public Shared ReadOnly SetCanBeGrouped As Action(Of Xceed.Grid.Column, Boolean) = Sub(c, b) c.CanBeGrouped = b
        Public Shared ReadOnly SetColumnVisible As Action(Of Xceed.Grid.Column, Boolean) = Sub(c, b) c.Visible = b
        Public Shared ReadOnly SetChecked As Action(Of MenuCommand, Boolean) = Sub(m, b) m.Checked = b
        Public Shared ReadOnly SetCommandChecked As Action(Of MenuCommand, Boolean) = Sub(m, b) m.Checked = b
        Public Shared ReadOnly SetVisible As Action(Of MenuCommand, Boolean) = Sub(m, b) m.Visible = b
        Public Shared ReadOnly SetEnabled As Action(Of Control, Boolean) = Sub(c, b) c.Enabled = b
        Public Shared ReadOnly SetItemChecked As Action(Of MenuItem, Boolean) = Sub(m, b) m.Checked = b
        Public Shared ReadOnly SetItemEnabled As Action(Of MenuItem, Boolean) = Sub(m, b) m.Enabled = b
        Public Shared ReadOnly SetUseShellExecute As Action(Of ProcessStartInfo, Boolean) = Sub(i, b) i.UseShellExecute = b
        Public Shared ReadOnly ResumeLayout As Action(Of Control, Boolean) = Sub(c, b) c.ResumeLayout(b)
        Public Shared ReadOnly SetControlVisible As Action(Of Control, Boolean) = Sub(c, b) c.Visible = b
        Public Shared ReadOnly SetObjectVisible As Action(Of Object, Boolean) = Sub(o, b) o.Visible = b
        Public Shared ReadOnly SetLayoutSuspended As Action(Of CardCtl, Boolean) = Sub(c, b) c.LayoutSuspend = b
        Public Shared ReadOnly SetUseWaitCursor As Action(Of Control, Boolean) = Sub(c, b) c.UseWaitCursor = b
        Public Shared ReadOnly SetHandled As Action(Of KeyEventArgs, Boolean) = Sub(e, b) e.Handled = b
    End Class

    Friend NotInheritable Class WindowStateGetter
        Public Shared ReadOnly WindowState As Func(Of Form, FormWindowState) = Function(f) f.WindowState
    End Class

    Friend NotInheritable Class ma
        Public Shared ReadOnly ccb As Func(Of Char, Integer) = AddressOf AscW
    End Class

    Friend NotInheritable Class mf
        Public Shared ReadOnly SendReport As Action(Of ReportBug.ReportTypes, String, String, String, String, String, String, String) = AddressOf Routines.SendReport
    End Class

    Friend NotInheritable Class mh
        Public Shared ReadOnly SetReportType As Action(Of ReportBug, ReportBug.ReportTypes) = Sub(r, t) r.ReportType = t
    End Class

    Friend NotInheritable Class mj
        Public Shared ReadOnly GetPropertyValue As Func(Of PropertyInfo, Object, Object(), Object) = Function(p, o, i) p.GetValue(o, i)
    End Class

    Friend NotInheritable Class mo
        Public Shared ReadOnly GetProperty As Func(Of Type, String, PropertyInfo) = Function(t, n) t.GetProperty(n)
    End Class

    Friend NotInheritable Class mp
        Public Shared ReadOnly GetProperties As Func(Of Type, PropertyInfo()) = Function(t) t.GetProperties()
    End Class

    Friend NotInheritable Class [me]
        ' Sends a bug report or feature suggestion to the report service, with the licence's serial number.
        Public Shared ReadOnly cce As Action(Of ActivationService.EspressoIDLicensingActivationServer, ExtendedLicense, Boolean, String, String, String, String, String, String) =
            Sub(s, l, feature, name, email, company, phone, subject, message) s.ReportBug(If(l Is Nothing, "", l.SerialNumber), feature, name, email, subject, message, company, phone)
    End Class

    Friend NotInheritable Class mr
        Public Shared ReadOnly GetEnumerator As Func(Of Hashtable, IDictionaryEnumerator) = Function(h) h.GetEnumerator()
    End Class

    Friend NotInheritable Class ms
        Public Shared ReadOnly GetExceptionProperties As Func(Of Exception, Hashtable) = Function(e)
                                                                          Dim h As New Hashtable
                                                                          For Each p As PropertyInfo In e.GetType().GetProperties()
                                                                              If GetType(Exception).GetProperty(p.Name) Is Nothing Then h(p.Name) = p.GetValue(e, Nothing)
                                                                          Next
                                                                          Return h
                                                                      End Function
    End Class

    Friend NotInheritable Class mv
        Public Shared ReadOnly GetTargetSiteName As Func(Of Exception, String) = Function(e) If(e.TargetSite Is Nothing, Nothing, e.TargetSite.DeclaringType.FullName & "." & e.TargetSite.Name)
    End Class

    Friend NotInheritable Class mw
        Public Shared ReadOnly FindControlByName As Func(Of Control, String, Control) = AddressOf Routines.FindControlByName
    End Class

    Friend NotInheritable Class my
        Public Shared ReadOnly GetVolumeFreeSpace As Func(Of String, Long) = AddressOf Routines.GetVolumeFreeSpace
    End Class

    Friend NotInheritable Class mz
        Public Shared ReadOnly SaveImage As Action(Of Image, String, ImageCodecInfo, EncoderParameters) = Sub(i, p, c, e) i.Save(p, c, e)
    End Class

    Friend NotInheritable Class nd
        Public Shared ReadOnly FindImageEncoder As Func(Of String, ImageCodecInfo) = Function(m) Array.Find(ImageCodecInfo.GetImageEncoders(), Function(c) c.MimeType = m)
    End Class

    Friend NotInheritable Class ne
        Public Shared ReadOnly GetParams As Func(Of EncoderParameters, EncoderParameter()) = Function(p) p.Param
    End Class

    Friend NotInheritable Class ng
        Public Shared ReadOnly GetImageEncoders As Func(Of ImageCodecInfo()) = AddressOf ImageCodecInfo.GetImageEncoders
    End Class

    Friend NotInheritable Class nh
        Public Shared ReadOnly GetCurrentItem As Func(Of ItemExceptionEventArgs, FileSystemItem) = Function(e) e.CurrentItem
    End Class

    Friend NotInheritable Class nk
        Public Shared ReadOnly SetAction As Action(Of ItemExceptionEventArgs, ItemExceptionAction) = Sub(e, a) e.Action = a
    End Class

    Friend NotInheritable Class nl
        Public Shared ReadOnly GetAllItems As Func(Of ItemProgressionEventArgs, FileSystemEventProgression) = Function(e) e.AllItems
    End Class

    Friend NotInheritable Class nn
        Public Shared ReadOnly cgh As Func(Of String, LicenseValuesCollection) = AddressOf Routines.LoadArchiveLicense
    End Class

    Friend NotInheritable Class no
        Public Shared ReadOnly cgi As Func(Of Integer, Char) = AddressOf ChrW
    End Class

    Friend NotInheritable Class nv
        Public Shared ReadOnly GetFrameMethod As Func(Of StackFrame, MethodBase) = Function(f) f.GetMethod()
        Public Shared ReadOnly GetTargetSite As Func(Of Exception, MethodBase) = Function(e) e.TargetSite
    End Class

    Friend NotInheritable Class nx
        Public Shared ReadOnly GetFiles As Func(Of AbstractFolder, Boolean, Object(), AbstractFile()) = Function(f, r, m) f.GetFiles(r, m)
    End Class

    Friend NotInheritable Class ny
        Public Shared ReadOnly GetZipFile As Func(Of ZipArchive, AbstractFile) = Function(a) a.ZipFile
    End Class

    Friend NotInheritable Class oa
        Public Shared ReadOnly NewFileSystemEvents As Func(Of FileSystemEvents) = Function() New FileSystemEvents()
    End Class

    Friend NotInheritable Class ob
        Public Shared ReadOnly CopyFilesTo As Action(Of ZipArchive, FileSystemEvents, Object, AbstractFolder, Boolean, Boolean, Object()) = Sub(a, e, u, f, r, o, m) a.CopyFilesTo(e, u, f, r, o, m)
    End Class

    Friend NotInheritable Class oh
        Public Shared ReadOnly SetTempFolder As Action(Of ZipArchive, AbstractFolder) = Sub(a, f) a.TempFolder = f
    End Class

    Friend NotInheritable Class ou
        Public Shared ReadOnly GetKeyCode As Func(Of KeyEventArgs, Keys) = Function(e) e.KeyCode
        Public Shared ReadOnly GetModifiers As Func(Of KeyEventArgs, Keys) = Function(e) e.Modifiers
    End Class

    Friend NotInheritable Class ox
        Public Shared ReadOnly ToUInt32 As Func(Of IntPtr, UInteger) = Function(p) CUInt(p.ToInt64() And &HFFFFFFFFL)
    End Class

    Friend NotInheritable Class ph
        Public Shared ReadOnly GetViewMode As Func(Of CardCtl, ViewMode) = Function(c) c.ViewMode
    End Class

    Friend NotInheritable Class pl
        Public Shared ReadOnly ToDouble As Func(Of Object, Double) = AddressOf Convert.ToDouble
    End Class

    Friend NotInheritable Class po
        Public Shared ReadOnly Abs As Func(Of Integer, Integer) = AddressOf Math.Abs
    End Class

    Friend NotInheritable Class pt
        Public Shared ReadOnly col As Func(Of Integer, Integer, Integer) = AddressOf Math.Max
        Public Shared ReadOnly Min As Func(Of Integer, Integer, Integer) = AddressOf Math.Min
    End Class

    Friend NotInheritable Class rf
        Public Shared ReadOnly GetFont As Func(Of Control, Font) = Function(c) c.Font
    End Class

    Friend NotInheritable Class ts
        Public Shared ReadOnly IndexOf As Func(Of String, Char, Integer) = Function(s, c) s.IndexOf(c)
    End Class

    Friend NotInheritable Class ua
        Public Shared ReadOnly GetReportType As Func(Of ReportBug, ReportBug.ReportTypes) = Function(r) r.ReportType
    End Class

    Friend NotInheritable Class us
        Public Shared ReadOnly Add As Func(Of ArrayList, Object, Integer) = Function(l, o) l.Add(o)
    End Class

    Friend NotInheritable Class wx
        Public Shared ReadOnly SetSorter As Action(Of ListView, IComparer) = Sub(l, c) l.ListViewItemSorter = c
    End Class

    Friend NotInheritable Class wy
        Public Shared ReadOnly GetSorting As Func(Of ListView, SortOrder) = Function(l) l.Sorting
    End Class

    Friend NotInheritable Class xa
        Public Shared ReadOnly SetSorting As Action(Of ListView, SortOrder) = Sub(l, o) l.Sorting = o
    End Class

    Friend NotInheritable Class xr
        Public Shared ReadOnly GetDirectories As Func(Of DirectoryInfo, DirectoryInfo()) = Function(d) d.GetDirectories()
    End Class

    Friend NotInheritable Class ya
        Public Shared ReadOnly GetFiles As Func(Of DirectoryInfo, FileInfo()) = Function(d) d.GetFiles()
    End Class

    Friend NotInheritable Class yp
        Public Shared ReadOnly AsControl As Func(Of CardCtl, Control) = Function(c) c
        Public Shared ReadOnly GetParent As Func(Of CardCtl, Control) = Function(c) c.Parent
    End Class

    Friend NotInheritable Class zo
        Public Shared ReadOnly dqn As Func(Of Guid) = AddressOf Guid.NewGuid
    End Class

End Namespace
