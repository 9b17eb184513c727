' Declares the shared fields of the main card window: Windows message and system-command codes,
' private flags for cropping, browsing, deleting, dragging and resizing, and Friend state for
' templates, printing, image acquisition, grids, licensing and the form's controls. Because the
' class is Partial, these fields are the state its other parts read and write. Apart from
' SelectedItems and ProfileName, no non-constant field is given a value here, so each starts as
' Nothing, zero or False. The only method body is a constructor that runs the parameterless
' constructor, pumps pending messages, keeps the splash screen it was given, and passes that
' splash to SplashScreen.CloseForm unless this form already owns it.
Imports System.ComponentModel
Imports System.Web
Imports System.Text.RegularExpressions
Imports WeldeVik.Espresso.EspressoLib
Imports WeldeVik.Espresso.EspressoLib.TwainLib

Imports RichTextBoxSupportsXHTML

Imports Microsoft.Win32

Imports Xceed.FileSystem
Imports Xceed.Grid
Imports Xceed.Grid.Editors
Imports Xceed.Grid.Printing
Imports Xceed.Zip
Imports Xceed.Compression

Imports System.Runtime.InteropServices
Imports Xheo.Licensing
Imports Crownwood.Magic.Menus
Imports Crownwood.Magic.Controls
Imports Crownwood.Magic.Collections
Imports Crownwood.Magic.Common

<LicenseProvider(GetType(ExtendedLicenseProvider))> _
Partial Public Class EspressoForm
	Inherits Form

#Region " Constants "

       ''' <summary>
       ''' Standard Win32 message sent when the user double-clicks the left mouse button in the
       ''' window's non-client area, such as the title bar.
       ''' </summary>
       Public Const WM_NCLBUTTONDBLCLK As Integer = &HA3
       ''' <summary>
       ''' Standard message sent once a window leaves its move or size modal loop, so a finished
       ''' drag or resize arrives as one message rather than as every intermediate size change.
       ''' </summary>
       Public Const WM_EXITSIZEMOVE As Integer = &H232
       ''' <summary>
       ''' Standard message for commands from the window menu and caption buttons; the command
       ''' arrives in WParam, and the SC_ constants in this class are values that can arrive there.
       ''' </summary>
       Public Const WM_SYSCOMMAND As Integer = &H112

#End Region

#Region " Private Fields "

       Private _cropEnabled As Boolean
       Private _savedX As Integer
       Private _browseEnabled As Boolean

       ''' <summary>
       ''' Close command for WM_SYSCOMMAND; Windows reserves the low four bits of that WParam, so
       ''' WParam is masked with &amp;HFFF0 before it is compared with any SC_ value.
       ''' </summary>
       Public Const SC_CLOSE As Integer = &HF060

       Public mcSupplier As MenuCommand
       Public mcUpdate As MenuCommand

       ''' <summary>
       ''' Minimize, maximize and restore commands use the same WParam masking rule as SC_CLOSE.
       ''' </summary>
       Public Const SC_MINIMIZE As Integer = &HF020
       Public Const SC_MAXIMIZE As Integer = &HF030
       Public Const SC_RESTORE As Integer = &HF120

       Dim _pageIndex As Integer
       Dim _textOffsetX As Single
       Private _textOffsetY As Single
       Private _dragStartX, _dragStartY As Integer
       Dim _deleteEnabled As Boolean
       Private _isResizing As Boolean
       Private _imageAcquirer As AcquireImage

#End Region

#Region " Form Fields "

       Friend PageIndex As Integer
       Friend PrintRows As System.Data.DataRow()
       Friend TemplateName As String
       Friend FieldIndex As Integer
       Friend IsTemplateLoaded As Boolean

#End Region

#Region " Fonts "

       Friend DesignFont As Font
       Friend PrintFont As Font
       Friend BackgroundImagePath As String
       Friend RowCount As Integer

#End Region

#Region " Menus "

       Friend McNewTemplate As MenuCommand
       Friend McOpenTemplate As MenuCommand
       Friend CardCache As Hashtable
       Friend FileMenuCommand As MenuCommand
       Friend McSave As MenuCommand

#End Region

#Region " Printing "

       ''' <summary>
       ''' WithEvents lets methods with a Handles CcPrint clause receive this card control's events;
       ''' assigning another control moves those handlers to the new instance, and assigning Nothing
       ''' detaches them.
       ''' </summary>
       Friend WithEvents CcPrint As WeldeVik.Controls.CardCtl
       Friend McPrintSetup As MenuCommand
       Friend Cancelled As Boolean

       Friend TotalPages As Integer
       Friend Copies As Integer
       Friend CardsPerPage As Integer
       Friend LayoutOrder As PrintOrder
       Friend IsDuplex As Boolean

#End Region

#Region " Keys "

       ''' <summary>
       ''' Virtual-key code of F2, equal to Keys.F2, while F1Key below equals Keys.F1, so either
       ''' constant can be compared with a KeyCode or KeyValue cast to Integer.
       ''' </summary>
       Friend Const F2Key As Integer = 113
       Friend Const F1Key As Integer = 112

#End Region

#Region " Card State "

       Friend IsFitToPage As Boolean
       Friend LastMouseLocation As Point
       Friend SelectedFilePath As String
       Friend HelpTopicFormat As String
       Friend HeaderFontSize As Single
       Friend IsCardModified As Boolean
       Friend CardSize As Size
       Friend IsSplashShown As Boolean
       Friend DataEntryCanceled As Boolean
       Friend _isLoading As Boolean
       Friend FieldNameRegex As Regex
       Friend StaticFieldValues As Hashtable

#End Region

#Region " Initialization "

       Friend _splashScreen As SplashScreen
       Friend HeaderFont As Font
       Friend IsPreviewing As Boolean
       Friend PreviewPage As Integer
       Friend PreviewOffset As Point
       Friend IsPreviewLoaded As Boolean

#End Region

#Region " Selection "

       ''' <summary>
       ''' Created together with the form instead of being left as Nothing, so items can be added or
       ''' counted before any selection exists; ArrayList is untyped, so each entry has to be cast
       ''' when it is read.
       ''' </summary>
       Friend SelectedItems As New ArrayList
       Friend LastImageFolder As String
       Friend IsDropHintShown As Boolean
       ''' <summary>
       ''' Because this is a Const, its text is compiled into each place that uses it instead of
       ''' being read at run time.
       ''' </summary>
       Friend Const DropBackgroundHintText As String = "Drop Background Image Here"
       Friend IsHeaderMeasureDue As Boolean
       Friend IsFrontSide As Boolean
       Friend IsBackSide As Boolean
       Friend IsDesignMode As Boolean

#End Region

#Region " Menu Commands "

       Friend McFileNew As MenuCommand
       Friend WithEvents McWebForum As MenuCommand
       Friend WithEvents HelpWebSiteCommand As MenuCommand
       Friend WithEvents McImageFormatTiff As MenuCommand
       Friend WithEvents HelpAboutCommand As MenuCommand
       Friend WithEvents HelpUpdateRegInfoCommand As MenuCommand
       Friend WithEvents HelpUpdateLicenseCommand As MenuCommand
       Friend WithEvents HelpUpdateAppCommand As MenuCommand
       Friend WithEvents ImageFormatCommand As MenuCommand
       Friend WithEvents JpegFormatCommand As MenuCommand
       Friend WithEvents GifFormatCommand As MenuCommand
       Friend WithEvents BmpFormatCommand As MenuCommand
       Friend WithEvents McImageFormatPng As MenuCommand

       Friend LastArchiveFile As String
       Friend LastBackupFolder As String
       Friend LastSaveFolder As String
       Friend FieldCount As Integer

#End Region

#Region " Component Designer generated code "

       'Required by the Windows Form Designer
       Friend Components As System.ComponentModel.IContainer

#End Region

#Region " Template Limits "

       Friend PendingCount As Integer
       ''' <summary>
       ''' As a Const, this limit is fixed at compile time and cannot be changed for an individual
       ''' template at run time.
       ''' </summary>
       Friend Const MaxTemplateFields As Integer = 11

#End Region

       Friend WithEvents HelpSeparatorCommand As MenuCommand
       Friend WithEvents McHelpReportBug As MenuCommand
       Friend WithEvents McHelpSuggestFeature As MenuCommand
       Friend ProfileName As String = ""
       Friend Acquiring As Boolean
       Friend EditMenuCommand As MenuCommand
       ''' <summary>
       ''' Unlike CcPrint and CcDesign, this field is declared without WithEvents, so no Handles
       ''' clause can target it; any events it needs are wired with AddHandler and have to be
       ''' removed with RemoveHandler when it is reassigned.
       ''' </summary>
       Friend CurrentCard As WeldeVik.Controls.CardCtl
       Friend WithEvents BtnDataView As System.Windows.Forms.Button
       Friend WithEvents BtnAcquire As System.Windows.Forms.Button
       Friend WithEvents GrdAllCardHolders As Xceed.Grid.GridControl
       Friend WithEvents MiSeparator As System.Windows.Forms.MenuItem
       Friend WithEvents BtnBrowse As System.Windows.Forms.Button
       Friend WithEvents IlFieldTypes16 As System.Windows.Forms.ImageList
       Friend WithEvents TtMain As System.Windows.Forms.ToolTip
       Friend WithEvents LblDynamicFields As System.Windows.Forms.Label
       Friend WithEvents MiAllCardHoldersDelete As System.Windows.Forms.MenuItem
       Friend WithEvents GbDesignView As System.Windows.Forms.GroupBox
       Friend WithEvents CtxFieldDefinition As System.Windows.Forms.ContextMenu
       Friend WithEvents MiFieldDefinitionDelete As System.Windows.Forms.MenuItem
       Friend WithEvents RbPrintViewFront As System.Windows.Forms.RadioButton
       Friend WithEvents PbLogo As System.Windows.Forms.PictureBox
       Friend WithEvents RbDesignViewBack As System.Windows.Forms.RadioButton
       Friend WithEvents GbPrintView As System.Windows.Forms.GroupBox
       Friend WithEvents TxtFindCardHolder As System.Windows.Forms.TextBox

#Region " Components "

       Friend WithEvents CpnlHelp As CollapsiblePanel
       Friend WithEvents CtxCardViewModePrint As System.Windows.Forms.ContextMenu
       Friend WithEvents MnuCardViewModePrintFront As System.Windows.Forms.MenuItem
       Friend WithEvents PnlFindCardHolder As System.Windows.Forms.Panel
       Friend WithEvents RbDesignViewBoth As System.Windows.Forms.RadioButton
       Friend WithEvents SplVariableFieldsShapes As System.Windows.Forms.Splitter
       Friend WithEvents CtxAllCardHolders As System.Windows.Forms.ContextMenu
       Friend WithEvents SplDesignCard1 As System.Windows.Forms.Splitter
       Friend WithEvents BtnAddFieldStatic As System.Windows.Forms.Button
       Friend WithEvents CboDesignTemplate As System.Windows.Forms.ComboBox
       Friend WithEvents DlgSaveFile As System.Windows.Forms.SaveFileDialog
       Friend WithEvents PnlDesignCardCenter As System.Windows.Forms.Panel
       Friend WithEvents TbBackBackground As System.Windows.Forms.TrackBar
       Friend WithEvents BtnDeleteCardHolder As System.Windows.Forms.Button
       Friend WithEvents PgDesign As Crownwood.Magic.Controls.TabPage
       Friend WithEvents ChShapes As System.Windows.Forms.ColumnHeader
       Friend WithEvents PnlAddData As System.Windows.Forms.Panel
       Friend WithEvents PnlDesignCard As System.Windows.Forms.Panel
       Friend WithEvents CboDataEntryTemplate As System.Windows.Forms.ComboBox
       Friend WithEvents PbDeleteField As System.Windows.Forms.PictureBox
       Friend WithEvents BtnAddFieldVariable As System.Windows.Forms.Button
       Friend WithEvents BtnCopyTemplate As System.Windows.Forms.Button
       Friend WithEvents IlTabImages As System.Windows.Forms.ImageList
       Friend WithEvents SplAddData2 As System.Windows.Forms.Splitter
       Friend WithEvents LblStaticFields As System.Windows.Forms.Label
       Friend WithEvents GbEditStaticData As System.Windows.Forms.GroupBox
       ''' <summary>
       ''' This field also lacks WithEvents, so its events can be handled only through AddHandler,
       ''' never through a Handles clause.
       ''' </summary>
       Friend StaticTextEditor As RichTextBoxSupportsXHTML.RichTextBoxSupportsXHTML
       Friend WithEvents LbDynamicFields As System.Windows.Forms.ListBox
       Friend WithEvents DlgOpenFile As System.Windows.Forms.OpenFileDialog
       Friend WithEvents LblDesignTemplate As System.Windows.Forms.Label
       Friend WithEvents PnlEditStaticImage As System.Windows.Forms.Panel
       Friend WithEvents TxtStaticText As System.Windows.Forms.TextBox
       Friend WithEvents MnuCardViewModePrintBack As System.Windows.Forms.MenuItem
       Friend WithEvents LvShapes As System.Windows.Forms.ListView
       Friend WithEvents MnuCardViewModeDesignFront As System.Windows.Forms.MenuItem
       Friend WithEvents MnuCardViewModeDesignBoth As System.Windows.Forms.MenuItem
       Friend WithEvents LvSelectedStaticFields As System.Windows.Forms.ListView
       Friend WithEvents ChVariableFields As System.Windows.Forms.ColumnHeader
       Friend WithEvents BtnFindCardHolder As System.Windows.Forms.Button
       Friend WithEvents PnlCardHolders As System.Windows.Forms.Panel
       Friend WithEvents PgPrint As Crownwood.Magic.Controls.TabPage
       Friend WithEvents MnuMain As Crownwood.Magic.Menus.MenuControl
       Friend WithEvents BtnNewCardHolder As System.Windows.Forms.Button
       Friend WithEvents PgData As Crownwood.Magic.Controls.TabPage
       Friend WithEvents PnlFrontBackground As System.Windows.Forms.Panel
       Friend WithEvents CtxCardViewModeDesign As System.Windows.Forms.ContextMenu
       Friend WithEvents GbFrontBackground As System.Windows.Forms.GroupBox
       Friend WithEvents GbBackBackground As System.Windows.Forms.GroupBox
       Friend WithEvents RbPrintViewBoth As System.Windows.Forms.RadioButton

#End Region

#Region " Acquisition "

       Friend IsAcquiring As Boolean
       Friend AcquireCount As Integer
       ''' <summary>
       ''' Delegate fields stay Nothing until they are assigned. Invoking one while it is Nothing
       ''' throws NullReferenceException, so it has to be tested before it is called.
       ''' </summary>
       Friend AcquireCancelHandler As AcquireCancelDelegate

#End Region

#Region " Image data "

       ''' <summary>
       ''' Starts as Nothing. The System.Drawing Image.Save overloads that take an ImageFormat throw
       ''' ArgumentNullException when given Nothing, so this field has to be set before any save
       ''' that passes it.
       ''' </summary>
       Friend ImageFormat As System.Drawing.Imaging.ImageFormat
       Friend ThumbnailImages As ImageList
       Friend SeparatorSettings As Hashtable

#End Region

#Region " Card State Flags "

       Friend CanRenderPreview As Boolean
       Friend DragActive As Boolean
       Friend IsCardLocked As Boolean
       Friend HasUnsavedChanges As Boolean
       Friend ImageLoaded As Boolean
       Friend IsBusy As Boolean
       Friend AcceptImages As Boolean

#End Region

       Friend ImageAcquiredHandler As ImageAcquiredDelegate

#Region " Grid Fields "

       Friend ExportFailed As Boolean
       Friend Scanner As WeldeVik.Espresso.EspressoLib.TwainLib.Twain

       ''' <summary>
       ''' These grid rows are held WithEvents, so Handles clauses on these names follow whichever
       ''' row object is currently stored, and replacing a row rewires its handlers without extra
       ''' code.
       ''' </summary>
       Friend WithEvents DataEditColumnRow As Xceed.Grid.ColumnManagerRow
       Friend WithEvents AllCardHoldersRow As Xceed.Grid.DataRow
       Friend WithEvents DataEditRow As Xceed.Grid.DataRow
       Friend WithEvents DataEditGroupRow As Xceed.Grid.GroupByRow
       Friend WithEvents AllCardHoldersColumnRow As Xceed.Grid.ColumnManagerRow
       Friend WithEvents CcDesign As WeldeVik.Controls.CardCtl
       Friend WithEvents AllCardHoldersStyle As Xceed.Grid.VisualGridElementStyle
       Friend WithEvents AllCardHoldersGroupRow As Xceed.Grid.GroupByRow
       Friend FieldNames As Generic.List(Of String)
       Friend _gridStyleSheet As Xceed.Grid.StyleSheet
       Friend FieldTypeNames As Generic.List(Of String)
       Friend FieldVisibility As Generic.List(Of Boolean)
       Friend IsLocked As Boolean
       Friend IsAdministrator As Boolean
       Friend GridStyleSheetAlt As Xceed.Grid.StyleSheet

#End Region

#Region " Licensing "

       Friend License As ExtendedLicense
       Friend DataChanged As Boolean

#End Region

       Friend WithEvents SplStaticVariableFields As System.Windows.Forms.Splitter
       Friend WithEvents RbDesignViewFront As System.Windows.Forms.RadioButton
       Friend WithEvents MnuCardViewModeDesignBack As System.Windows.Forms.MenuItem
       Friend WithEvents PnlFieldsAndShapes As System.Windows.Forms.Panel
       Friend WithEvents LvSelectedFields As System.Windows.Forms.ListView
       Friend WithEvents TabMain As Crownwood.Magic.Controls.TabControl
       Friend WithEvents PnlFieldLists As System.Windows.Forms.Panel
       Friend WithEvents PnlEditStaticText As System.Windows.Forms.Panel
       Friend WithEvents LbStaticFields As System.Windows.Forms.ListBox
       Friend WithEvents PbStaticImage As System.Windows.Forms.PictureBox
       Friend WithEvents TxtStaticBarcode As System.Windows.Forms.TextBox
       Friend WithEvents LblCardHolderCount As System.Windows.Forms.Label
       Friend WithEvents BtnPrint As System.Windows.Forms.Button
       Friend WithEvents TbFrontBackground As System.Windows.Forms.TrackBar
       Friend WithEvents LblDataEntryTemplate As System.Windows.Forms.Label
       Friend WithEvents SplAddData1 As System.Windows.Forms.Splitter
       Friend WithEvents MiFieldDefinitionMoveUp As System.Windows.Forms.MenuItem
       Friend WithEvents MiFieldDefinitionMoveDown As System.Windows.Forms.MenuItem
       Friend WithEvents PnlEditCenterBottom As System.Windows.Forms.Panel
       Friend WithEvents BtnDuplicate As System.Windows.Forms.Button
       Friend _dataSet As System.Data.DataSet
       Friend _isRefreshing As Boolean
       Friend WithEvents MenuItem3 As System.Windows.Forms.MenuItem
       ''' <summary>
       ''' Keys use the default case-sensitive ordinal String comparison. Add throws
       ''' ArgumentException on a duplicate key and the indexer throws KeyNotFoundException for a
       ''' missing one, while assigning through the indexer overwrites. Point is a value type, so a
       ''' looked-up location is a copy and changing it leaves the stored entry unchanged.
       ''' </summary>
       Friend FieldLocations As Generic.Dictionary(Of String, Point)
       Friend WithEvents GrdDataEdit As Xceed.Grid.GridControl
       Friend WithEvents PnlBackBackground As System.Windows.Forms.Panel
       Friend WithEvents MnuCardViewModePrintBoth As System.Windows.Forms.MenuItem
       Friend WithEvents MiFieldDefinitionProperties As System.Windows.Forms.MenuItem
       Friend WithEvents ChStaticFields As System.Windows.Forms.ColumnHeader
       Friend WithEvents PnlEditCenter As System.Windows.Forms.Panel
       Friend WithEvents RbPrintViewBack As System.Windows.Forms.RadioButton
       Friend WithEvents BtnNewTemplate As System.Windows.Forms.Button

#Region " Native Methods "

       ''' <summary>
       ''' Win32 GDI call that returns the capability of device context hdc selected by capindex.
       ''' hdc has to be a live device context, and the meaning of the returned Integer depends on
       ''' the index passed.
       ''' </summary>
       <DllImport("gdi32.dll")>
       Public Shared Function GetDeviceCaps(ByVal hdc As IntPtr, ByVal capindex As Integer) As Integer
       End Function


#End Region

#Region " Constructors "

       ''' <summary>
       ''' Constructor used when a splash screen is already showing. PreloadedSplashScreen must not
       ''' be Nothing, because its Owner property is read without a check and would throw
       ''' NullReferenceException.
       ''' </summary>
       Public Sub New(ByVal PreloadedSplashScreen As SplashScreen)
           ' Visual Basic allows Me.New only as the first statement, so everything the
           ' parameterless constructor initializes is finished before the splash is examined.
           ' Reading Me.Handle further down forces the window handle to be created if it does not
           ' exist yet.
           Me.New()

           ' Handles the Windows messages queued on this thread, including paint requests for the
           ' visible splash, before the constructor continues; handlers for windows that already
           ' exist can run re-entrantly at this point.
           Application.DoEvents()
           ' The splash is stored before the owner check, so the form keeps a reference whichever
           ' branch runs. OrElse skips the Handle comparison when Owner is Nothing, which would
           ' otherwise throw. CloseForm is called with both the splash and this form when the
           ' splash has no owner or its owner's handle differs from this form's handle.
           _splashScreen = PreloadedSplashScreen

           ' make sure that scope is limited to Form
           If _splashScreen.Owner Is Nothing OrElse
             _splashScreen.Owner.Handle <> Me.Handle Then

               ' if so, then make sure that it still gets closed, that it never gets left hanging
               SplashScreen.CloseForm(_splashScreen, Me)

           End If

       End Sub

#End Region

   End Class
