Imports System.IO
Imports Crownwood.Magic.Menus
Imports WeldeVik.Controls

Partial Public Class EspressoForm

    ' Other names the import, export, backup, document, licence and folder-security pieces, WorkFlow and forms.espresso use for the window's controls.

    Friend ReadOnly Property Ribbon As Control
        Get
            Return MnuMain
        End Get
    End Property

    Friend ReadOnly Property RibbonCaption As Form
        Get
            Return Me
        End Get
    End Property

    ' The window builds no toolbars: detached ones take the state ValidateLicense sets.
    Private ReadOnly NoToolbarPrimary As New ToolStrip, NoToolbarSecondary As New ToolStrip
    Friend ReadOnly Property ToolbarPrimary As Control
        Get
            Return NoToolbarPrimary
        End Get
    End Property

    Friend ReadOnly Property ToolbarSecondary As Control
        Get
            Return NoToolbarSecondary
        End Get
    End Property

    Friend ReadOnly Property DeleteRecordButton As Button
        Get
            Return BtnDeleteCardHolder
        End Get
    End Property

    Friend ReadOnly Property CopyButton As Button
        Get
            Return BtnDuplicate
        End Get
    End Property

    Friend ReadOnly Property DesignSplitContainer As Splitter
        Get
            Return SplDesignCard1
        End Get
    End Property

    Friend ReadOnly Property CardSplitContainer As Splitter
        Get
            Return SplStaticVariableFields
        End Get
    End Property

    Friend ReadOnly Property ShapeSplitContainer As Splitter
        Get
            Return SplVariableFieldsShapes
        End Get
    End Property

    Friend ReadOnly Property DataEntrySplitContainer As Splitter
        Get
            Return SplAddData1
        End Get
    End Property

    Friend ReadOnly Property DataEntryDetailSplitContainer As Splitter
        Get
            Return SplAddData2
        End Get
    End Property

    Friend ReadOnly Property VisibleFieldsList As ListBox
        Get
            Return LbDynamicFields
        End Get
    End Property

    Friend ReadOnly Property HiddenFieldsList As ListBox
        Get
            Return LbStaticFields
        End Get
    End Property

    Friend ReadOnly Property ctlCard As CardCtl
        Get
            Return CcDesign
        End Get
    End Property

    Friend ReadOnly Property picPhoto As PictureBox
        Get
            Return PbStaticImage
        End Get
    End Property

    Friend ReadOnly Property picPreview As PictureBox
        Get
            Return PbStaticImage
        End Get
    End Property

    Friend ReadOnly Property cboRecords As ComboBox
        Get
            Return CboDataEntryTemplate
        End Get
    End Property

    Friend ReadOnly Property cboProjectEntries As ComboBox
        Get
            Return CboDataEntryTemplate
        End Get
    End Property

    Friend ReadOnly Property cboProjectFields As ComboBox
        Get
            Return CboDesignTemplate
        End Get
    End Property

    Friend ReadOnly Property dsgProjects As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property dsgSearchResults As Xceed.Grid.GridControl
        Get
            Return GrdAllCardHolders
        End Get
    End Property

    Friend ReadOnly Property lvwCardHolders As ListView
        Get
            Return LvCardHolders
        End Get
    End Property

    Friend ReadOnly Property lvRecordList As ListView
        Get
            Return LvCardHolders
        End Get
    End Property

    Friend ReadOnly Property lvCardList As ListView
        Get
            Return LvCardHolders
        End Get
    End Property

    Friend ReadOnly Property rdgSearchResults As ListView
        Get
            Return LvCardHolders
        End Get
    End Property

    Friend ReadOnly Property rdgProjects As ListView
        Get
            Return LvCardHolders
        End Get
    End Property

    Friend ReadOnly Property lvwThumbnails As ListView
        Get
            Return LvThumbnails
        End Get
    End Property

    Friend ReadOnly Property lvwCardImages As ListView
        Get
            Return LvThumbnails
        End Get
    End Property

    Friend ReadOnly Property CurrentDataState As Routines.DataState
        Get
            Return CaptureDataState()
        End Get
    End Property

    ' Controls and commands the pieces use that the window did not have yet.

    Friend WithEvents LvCardHolders As New ListView
    Friend WithEvents LvThumbnails As New ListView
    Friend DataFileList As New FileListBox
    Friend WithEvents PasteButton As New Button
    Friend WithEvents UndoButton As New Button
    Friend WithEvents AddShapeButton As New Button
    Friend WithEvents FirstRecordButton As New Button
    Friend WithEvents PreviousRecordButton As New Button
    Friend WithEvents NextRecordButton As New Button
    Friend WithEvents AdminModeButton As New Button
    Friend PrintLayoutPanel As New Panel
    Friend PrintOrderPanel As New Panel
    Friend PrintOptionsPanel As New Panel
    Friend PrintButtonsPanel As New Panel
    Friend DesignFitPageButton As New RadioButton
    Friend DesignActualSizeButton As New RadioButton
    Friend DesignFitWidthButton As New RadioButton
    Friend DesignCutterRadioButton As New RadioButton
    Friend PrintFitPageButton As New RadioButton
    Friend PrintActualSizeButton As New RadioButton
    Friend PrintFitWidthButton As New RadioButton
    Friend PrintCutterRadioButton As New RadioButton
    Friend PrintPreviewCheckBox As New CheckBox
    Friend cmuProject As New ContextMenu
    Friend cmuProjectField As New ContextMenu
    Friend cbpGeneral As New ContextMenu
    ' The capture-source commands of the File menu: OnMenuCommandClick's branches 1031 (scanner) and 1033 (camera).
    Friend WithEvents TwainMenuItem As New MenuCommand("[1031]", AddressOf OnMenuCommandClick)
    Friend WithEvents DirectShowMenuItem As New MenuCommand("[1033]", AddressOf OnMenuCommandClick)
    Friend WithEvents PrintPreviewMenuItem As New MenuCommand("")
    Friend ViewLastMenu As MenuCommand
    Friend ViewBeanMenu As MenuCommand

    Friend Const WM_SETREDRAW As Integer = &HB
    Friend Const DATA_TYPE_STRING As Integer = 1
    Friend Const SPECIES_TYPES_TABLE As String = "[SPECIES_TYPES_TABLE]"
    Friend Const SPECIES_TYPE_CONTROL As String = "[SPECIES_TYPE_CONTROL]"
    Friend Const SPECIES_TYPE_INDEX As String = "[SPECIES_TYPE_INDEX]"
    Friend Const SPECIES_TYPES_OBJECTS As String = "[SPECIES_TYPES_OBJECTS]"
    Friend Const OBJECTS_COLORS As String = "[OBJECTS_COLORS]"
    Friend Const OBJECT_ID As String = "[OBJECT_ID]"

    Friend Function dictTableNames(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function

    Friend Function dictFieldNames(ByVal id As Integer) As String
        Return "[" & id & "]"
    End Function

    ' Members the pieces call and no piece held.

    Friend Sub LogThis(ByVal message As String)
        Trace.WriteLine(message)
    End Sub

    Friend Sub SetStatus(ByVal message As String)
        Trace.WriteLine(message)
    End Sub

    Friend Sub StatusLabel(ByVal message As String)
        SetStatus(message)
    End Sub

    Friend Sub SetProgressText(ByVal message As String)
        If PopupProgress.IsOpen Then PopupProgress.UpdateProgress(PopupProgress.Value, message)
    End Sub

    Friend Shared Function BoolToLong(ByVal value As Boolean) As Long
        Return If(value, 1L, 0L)
    End Function

    ''' <summary>Enables or disables a control, and with recurse each control inside it.</summary>
    Friend Sub Enable(ByVal owner As Form, ByVal target As Control, ByVal enabled As Boolean, ByVal recurse As Boolean)
        If target Is Nothing Then Return
        target.Enabled = enabled
        If recurse Then
            For Each child As Control In target.Controls
                Enable(owner, child, enabled, True)
            Next
        End If
    End Sub

    Friend Sub LockForm(ByVal target As Object, ByVal enabled As Boolean)
        If TypeOf target Is MenuCommand Then
            DirectCast(target, MenuCommand).Enabled = enabled
        ElseIf TypeOf target Is Control Then
            DirectCast(target, Control).Enabled = enabled
        End If
    End Sub

    Friend Sub CreateDefaultFields()
        If _dataSet Is Nothing Then _dataSet = New DataSet
        DataSetStorage.CreateFieldTable(_dataSet)
        LoadFields(_dataSet)
    End Sub

    Friend Sub CreateDefaultRecords()
        If _dataSet Is Nothing Then _dataSet = New DataSet
        DataSetStorage.CreateDocumentsTable(_dataSet)
        LoadRecords(_dataSet)
    End Sub

    Friend Sub LoadCard(ByVal cardName As String, ByVal card As CardCtl)
        Dim result As Integer = 0
        ' A template not saved yet has no file to load; the card keeps what it holds.
        If Not IO.File.Exists(Path.Combine(Routines.TemplateFolder, cardName)) Then Return
        card.LoadCard(Routines.TemplateFolder, cardName, result)
    End Sub

    Friend Sub LoadDesignTemplate()
        If DesignTemplateList.SelectedItem Is Nothing Then Return
        LoadCard(CStr(DesignTemplateList.SelectedItem), DesignCard)
        DesignCard.Enabled = True
    End Sub

    Friend Function GetCardFilePath(ByVal cardName As String, ByVal index As Integer) As String
        If String.IsNullOrEmpty(cardName) Then Return Nothing
        Dim file As String = Path.Combine(Routines.TemplateFolder, cardName)
        If index > 0 Then file &= index.ToString()
        Return If(IO.File.Exists(file), file, Nothing)
    End Function

    Friend Sub ShowSaveToolbar(ByVal owner As Form, ByVal card As CardCtl)
        HasUnsavedChanges = True
        If McSave IsNot Nothing Then McSave.Enabled = True
        If card IsNot Nothing Then card.Refresh()
    End Sub

    Friend Sub ApplyRow(ByVal card As CardCtl, ByVal row As DataRow)
        ApplyRowToCard(card, row)
    End Sub

    Friend Function ShowPopupProgress(ByVal title As String, ByVal message As String, ByVal maximum As Integer, ByVal mode As PopupProgress.ProgressMode, ByVal canCancel As Boolean, ByVal owner As Form) As Boolean
        Return PopupProgress.ShowProgress(title, message, maximum, mode, canCancel, owner)
    End Function

    ''' <summary>The drawing objects of a card, as the export job walks them (collections.Grids).</summary>
    Friend ReadOnly Property collections As EspressoForm
        Get
            Return Me
        End Get
    End Property

    Friend Function Grids(ByVal card As CardCtl) As IEnumerable
        Return card.Objects
    End Function

    Friend Function GetDataState() As Routines.DataState
        Return CaptureDataState()
    End Function

    Friend Sub UnhookTwainImageEvent()
        ' Stops the source's messages; the handlers stay until PreFilterMessage has called them.
        Application.RemoveMessageFilter(Me)
    End Sub

    Friend Sub closeTwain(ByVal source As EspressoLib.TwainLib.Twain)
        If source IsNot Nothing Then source.CloseSrc()
        AcceptImages = False
        Application.RemoveMessageFilter(Me)
    End Sub

    Friend Function AcquireTwainImage(ByVal onAcquired As ImageAcquiredDelegate, ByVal onCancel As AcquireCancelDelegate) As Boolean
        Return TwainAcquire(onAcquired, onCancel)
    End Function

    Friend Function ConfirmLeaveAdminMode() As Boolean
        Return MsgBox("", MsgBoxStyle.YesNo Or MsgBoxStyle.Question, Text) = MsgBoxResult.Yes
    End Function

    Friend Function Authenticate(ByVal data As DataSet, ByVal userName As String, ByVal password As String) As Routines.Role
        Return Routines.UsrTarget(data, userName, password)
    End Function

    Friend Sub PrepareActivation(ByVal lic As Xheo.Licensing.ExtendedLicense, ByVal trialKey As String, ByVal licensee As String)
        Routines.TransferLicenseKey(lic, trialKey, licensee)
    End Sub

    Friend Function GetMachineProfile() As Xheo.Licensing.MachineProfile
        Return Xheo.Licensing.MachineProfile.Profile
    End Function

    Friend Function GetProfileHash() As String
        Return Xheo.Licensing.MachineProfile.Profile.Hash
    End Function

    Friend Sub SubscribeEvents()
        DesignCard.Refresh()
    End Sub

    Friend Sub UnsubscribeEvents()
        PrintCard.Refresh()
    End Sub

    Friend Sub GetLicenseValues(ByVal values As Xheo.Licensing.LicenseValuesCollection, ByVal text As String)
        values.Clear()
        values.AddRange(text)
    End Sub

    Friend Function MakeWhereClause(ByVal column As String, ByVal value As String, ByVal dataType As Integer) As String
        If dataType = DATA_TYPE_STRING Then Return "[" & column & "] = '" & value.Replace("'", "''") & "'"
        Return "[" & column & "] = " & value
    End Function

    Friend Shared Function ToBin(ByVal text As String) As Byte()
        Return Convert.FromBase64String(text)
    End Function

    Friend Shared Function Decrypt(ByVal data As Byte(), ByVal key As String, ByVal iv As String, ByVal mode As ISICrypto.CryptoMode) As String
        Return System.Text.Encoding.UTF8.GetString(ISICrypto.Decrypt(data, key, iv, mode))
    End Function

End Class
