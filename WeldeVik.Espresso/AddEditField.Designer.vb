Partial Class AddEditField
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (_components Is Nothing) Then
                _components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Private _components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Windows Form Designer
    'It can be modified using the Windows Form Designer.  
    'Do not modify it using the code editor.
    Friend WithEvents FieldTextBox As System.Windows.Forms.TextBox
    Friend WithEvents FieldCancelButton As System.Windows.Forms.Button
    Friend WithEvents TextTypeRadio As System.Windows.Forms.RadioButton
    Friend WithEvents ImageTypeRadio As System.Windows.Forms.RadioButton
    Friend WithEvents FieldErrorProvider As System.Windows.Forms.ErrorProvider
    Friend WithEvents StaticFieldsLabel As System.Windows.Forms.Label
    Friend WithEvents LinkedFieldsList As WeldeVik.Espresso.DualListbox
    Friend WithEvents FieldLabel As System.Windows.Forms.Label
    Friend WithEvents DataTypeGroup As System.Windows.Forms.GroupBox
    Friend WithEvents FocusTimer As System.Windows.Forms.Timer
    Friend WithEvents LinkedFieldsLabel As System.Windows.Forms.Label
    Friend WithEvents SaveButton As System.Windows.Forms.Button
    Friend WithEvents ConditionalTypeRadio As System.Windows.Forms.RadioButton
    Friend WithEvents BarcodeTypeRadio As System.Windows.Forms.RadioButton
    Friend WithEvents LinkedFieldsGroup As System.Windows.Forms.GroupBox
    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Me._components = New System.ComponentModel.Container()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(AddEditField))
        Me.FieldLabel = New System.Windows.Forms.Label()
        Me.FieldTextBox = New System.Windows.Forms.TextBox()
        Me.SaveButton = New System.Windows.Forms.Button()
        Me.FieldCancelButton = New System.Windows.Forms.Button()
        Me.DataTypeGroup = New System.Windows.Forms.GroupBox()
        Me.ImageTypeRadio = New System.Windows.Forms.RadioButton()
        Me.BarcodeTypeRadio = New System.Windows.Forms.RadioButton()
        Me.TextTypeRadio = New System.Windows.Forms.RadioButton()
        Me.FocusTimer = New System.Windows.Forms.Timer(Me._components)
        Me.FieldErrorProvider = New System.Windows.Forms.ErrorProvider()
        Me.ConditionalTypeRadio = New System.Windows.Forms.RadioButton()
        Me.LinkedFieldsList = New WeldeVik.Espresso.DualListbox()
        Me.StaticFieldsLabel = New System.Windows.Forms.Label()
        Me.LinkedFieldsLabel = New System.Windows.Forms.Label()
        Me.LinkedFieldsGroup = New System.Windows.Forms.GroupBox()
        Me.DataTypeGroup.SuspendLayout()
        Me.LinkedFieldsGroup.SuspendLayout()
        Me.SuspendLayout()
        '
        'lblField
        '
        Me.FieldLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.FieldLabel.Location = New System.Drawing.Point(9, 19)
        Me.FieldLabel.Name = "lblField"
        Me.FieldLabel.Size = New System.Drawing.Size(84, 27)
        Me.FieldLabel.TabIndex = 0
        Me.FieldLabel.Text = "DBField"
        '
        'txtField
        '
        Me.FieldTextBox.Location = New System.Drawing.Point(102, 19)
        Me.FieldTextBox.MaxLength = 25
        Me.FieldTextBox.Name = "txtField"
        Me.FieldTextBox.Size = New System.Drawing.Size(130, 22)
        Me.FieldTextBox.TabIndex = 1
        Me.FieldTextBox.Text = ""
        Me.FieldTextBox.WordWrap = False
        '
        'btnSave
        '
        Me.SaveButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.SaveButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SaveButton.Location = New System.Drawing.Point(31, 216)
        Me.SaveButton.Name = "btnSave"
        Me.SaveButton.Size = New System.Drawing.Size(100, 25)
        Me.SaveButton.TabIndex = 3
        Me.SaveButton.Text = "Save"
        '
        'btnCancel
        '
        Me.FieldCancelButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.FieldCancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.FieldCancelButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.FieldCancelButton.Location = New System.Drawing.Point(143, 216)
        Me.FieldCancelButton.Name = "btnCancel"
        Me.FieldCancelButton.Size = New System.Drawing.Size(100, 25)
        Me.FieldCancelButton.TabIndex = 4
        Me.FieldCancelButton.Text = "Cancel"
        '
        'gbDataType
        '
        Me.DataTypeGroup.Controls.AddRange(New System.Windows.Forms.Control() {Me.ConditionalTypeRadio, Me.ImageTypeRadio, Me.BarcodeTypeRadio, Me.TextTypeRadio})
        Me.DataTypeGroup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.DataTypeGroup.Location = New System.Drawing.Point(10, 59)
        Me.DataTypeGroup.Name = "gbDataType"
        Me.DataTypeGroup.Size = New System.Drawing.Size(236, 141)
        Me.DataTypeGroup.TabIndex = 2
        Me.DataTypeGroup.TabStop = False
        Me.DataTypeGroup.Text = "Data Type"
        '
        'rbDataTypeImage
        '
        Me.ImageTypeRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ImageTypeRadio.Location = New System.Drawing.Point(92, 79)
        Me.ImageTypeRadio.Name = "rbDataTypeImage"
        Me.ImageTypeRadio.Size = New System.Drawing.Size(133, 30)
        Me.ImageTypeRadio.TabIndex = 2
        Me.ImageTypeRadio.Tag = "Image"
        Me.ImageTypeRadio.Text = "Image"
        '
        'rbDataTypeBarcode
        '
        Me.BarcodeTypeRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.BarcodeTypeRadio.Location = New System.Drawing.Point(92, 49)
        Me.BarcodeTypeRadio.Name = "rbDataTypeBarcode"
        Me.BarcodeTypeRadio.Size = New System.Drawing.Size(133, 30)
        Me.BarcodeTypeRadio.TabIndex = 1
        Me.BarcodeTypeRadio.Tag = "BarCode"
        Me.BarcodeTypeRadio.Text = "Barcode"
        '
        'rbDataTypeText
        '
        Me.TextTypeRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.TextTypeRadio.Location = New System.Drawing.Point(92, 20)
        Me.TextTypeRadio.Name = "rbDataTypeText"
        Me.TextTypeRadio.Size = New System.Drawing.Size(133, 29)
        Me.TextTypeRadio.TabIndex = 0
        Me.TextTypeRadio.Tag = "Text"
        Me.TextTypeRadio.Text = "Text"
        '
        'tmrFocus
        '
        Me.FocusTimer.Interval = 50
        '
        'rbDataTypeConditional
        '
        Me.ConditionalTypeRadio.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ConditionalTypeRadio.Location = New System.Drawing.Point(92, 112)
        Me.ConditionalTypeRadio.Name = "rbDataTypeConditional"
        Me.ConditionalTypeRadio.Size = New System.Drawing.Size(132, 24)
        Me.ConditionalTypeRadio.TabIndex = 3
        Me.ConditionalTypeRadio.Tag = "Conditional"
        Me.ConditionalTypeRadio.Text = "Conditional"
        '
        'dlbLinkedFields
        '
        Me.LinkedFieldsList.StaticItems = CType(resources.GetObject("dlbLinkedFields.StaticItems"), System.Collections.ArrayList)
        Me.LinkedFieldsList.AvailableSelectionMode = System.Windows.Forms.SelectionMode.MultiExtended
        Me.LinkedFieldsList.DualListboxType = WeldeVik.Espresso.DualListbox.eListType.ListItem
        Me.LinkedFieldsList.Location = New System.Drawing.Point(8, 40)
        Me.LinkedFieldsList.Name = "dlbLinkedFields"
        Me.LinkedFieldsList.ChosenItems = CType(resources.GetObject("dlbLinkedFields.ChosenItems"), System.Collections.ArrayList)
        Me.LinkedFieldsList.Size = New System.Drawing.Size(296, 184)
        Me.LinkedFieldsList.TabIndex = 5
        '
        'lblStaticFields
        '
        Me.StaticFieldsLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.StaticFieldsLabel.Location = New System.Drawing.Point(8, 16)
        Me.StaticFieldsLabel.Name = "lblStaticFields"
        Me.StaticFieldsLabel.Size = New System.Drawing.Size(128, 23)
        Me.StaticFieldsLabel.TabIndex = 6
        Me.StaticFieldsLabel.Text = "Static Fields"
        '
        'lblLinkedFields
        '
        Me.LinkedFieldsLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.LinkedFieldsLabel.Location = New System.Drawing.Point(184, 16)
        Me.LinkedFieldsLabel.Name = "lblLinkedFields"
        Me.LinkedFieldsLabel.Size = New System.Drawing.Size(112, 23)
        Me.LinkedFieldsLabel.TabIndex = 7
        Me.LinkedFieldsLabel.Text = "Linked Fields"
        '
        'gbLinkedFields
        '
        Me.LinkedFieldsGroup.Controls.AddRange(New System.Windows.Forms.Control() {Me.LinkedFieldsList, Me.LinkedFieldsLabel, Me.StaticFieldsLabel})
        Me.LinkedFieldsGroup.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.LinkedFieldsGroup.Location = New System.Drawing.Point(256, 8)
        Me.LinkedFieldsGroup.Name = "gbLinkedFields"
        Me.LinkedFieldsGroup.Size = New System.Drawing.Size(312, 232)
        Me.LinkedFieldsGroup.TabIndex = 9
        Me.LinkedFieldsGroup.TabStop = False
        Me.LinkedFieldsGroup.Text = "Linked Fields"
        '
        'AddEditField
        '
        Me.AcceptButton = Me.SaveButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(6, 15)
        Me.BackColor = System.Drawing.Color.CornflowerBlue
        Me.CancelButton = Me.FieldCancelButton
        Me.ClientSize = New System.Drawing.Size(578, 250)
        Me.ControlBox = False
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.LinkedFieldsGroup, Me.DataTypeGroup, Me.FieldCancelButton, Me.SaveButton, Me.FieldLabel, Me.FieldTextBox})
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AddEditField"
        Me.ShowInTaskbar = False
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "Add/Edit Field"
        Me.DataTypeGroup.ResumeLayout(False)
        Me.LinkedFieldsGroup.ResumeLayout(False)
        Me.ResumeLayout(False)

    End Sub

End Class
