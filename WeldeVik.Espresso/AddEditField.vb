Imports System.Text.RegularExpressions
Imports WeldeVik.Espresso.Routines.FieldDescriptor

Public Class AddEditField

    ''' <summary>
    ''' Backs the Static property. When True, the Conditional radio is hidden and disabled, and the
    ''' data-type group and form are resized to match.
    ''' </summary>
    Friend _isStatic As Boolean
    ''' <summary>
    ''' Backs DataType as a FieldDataTypes member. The Load handler pushes it back through the
    ''' DataType setter, so a value set before the form is shown also selects the matching radio.
    ''' </summary>
    Friend _dataType As FieldDataTypes = FieldDataTypes.Text
    ''' <summary>
    ''' Stored and returned unchanged through FieldID and its aliases; nothing in this form reads
    ''' it, so a caller can round-trip an identifier through the dialog.
    ''' </summary>
    Friend _fieldId As Integer

    ''' <summary>
    ''' Names start with a letter or underscore. .NET \w also matches non-ASCII letters and digits
    ''' after the first character.
    ''' </summary>
    Friend _nameRegex As New Regex("^[a-zA-Z_][\w]*$", RegexOptions.ExplicitCapture)

    ''' <summary>
    ''' InitializeComponent runs inside the constructor, so properties that touch controls, such as
    ''' Static or DataType, can be set right after New and before the form is shown.
    ''' </summary>
    Public Sub New()
        MyBase.New()

        '// This call is required by the Windows Form Designer.
        InitializeComponent()

        ' The icon is looked up by its manifest resource name, so this string must match the
        ' embedded resource's name exactly.
        Me.Icon = New System.Drawing.Icon(Me.GetType().Assembly.GetManifestResourceStream("hires-gold-dimndcom-efficon.ico"))

    End Sub

    Private Sub AddEditField_Load(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.Load
        ' This reapplies the stored type so the radios and linked group match it; it defaults to
        ' Text.
        DataType = _dataType.ToString
        ' Sizes the width to the data-type group's right edge plus a 10-pixel margin and keeps the
        ' current height. For example, Left 12 with Width 240 would give 262.
        Me.ClientSize = New Size(DataTypeGroup.Width + DataTypeGroup.Left + 10, Me.ClientSize.Height)
    End Sub

    Private Sub AddEditField_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles MyBase.VisibleChanged
        ' Focus is deferred to the timer so it runs after the form has finished showing. The tick
        ' disables the timer, so this happens once per showing.
        If Me.Visible AndAlso FocusTimer IsNot Nothing Then
            ' Hiding the form leaves the timer untouched; only becoming visible arms it.
            FocusTimer.Enabled = True
        End If
    End Sub

    Private Sub tmrFocus_Tick(ByVal sender As Object, ByVal e As System.EventArgs) Handles FocusTimer.Tick
        ' Runs on the first tick after showing. Disabling the timer right after focusing stops the
        ' focus from repeating on later ticks.
        FieldTextBox.Focus()
        FocusTimer.Enabled = False
    End Sub

#Region " Properties "

    ''' <summary>
    ''' Aliased by FieldIndex and ibFieldIndex, which read and write this same value.
    ''' </summary>
    Public Property FieldID() As Integer
        Get
            Return _fieldId
        End Get
        Set(ByVal Value As Integer)
            _fieldId = Value
        End Set
    End Property

    Public Property [FieldName]() As String
        Get
            ' In VB, comparing a String to Nothing with = is also True for an empty string. Both
            ' Nothing and "" therefore return "" without calling szPackFieldName.
            If FieldTextBox.Text = Nothing OrElse FieldTextBox.Text.Length = 0 Then
                Return ""
            Else
                Return szPackFieldName(FieldTextBox.Text)
            End If
        End Get
        Set(ByVal Value As String)
            ' Nothing or "" clears the box. Any other value is shown as szPackFieldName returns
            ' it, and the getter passes the text through szPackFieldName again.
            If Value = Nothing OrElse Value.Length = 0 Then
                FieldTextBox.Text = ""
            Else
                FieldTextBox.Text = szPackFieldName(Value)
            End If
        End Set
    End Property

    Public Property [DataType]() As String
        Get
            ' Returns the member name, such as "Conditional", which is the same form the setter
            ' and the radio Tags use.
            Return _dataType.ToString
        End Get
        Set(ByVal Value As String)
            ' Enum.Parse throws unless Value is a FieldDataTypes name, so each radio Tag must
            ' match its member exactly ("BarCode"). Setting Checked re-enters this setter through
            ' dt_CheckedChanged with the same value, which ends there because the radio is already
            ' checked.
            _dataType = [Enum].Parse(GetType(FieldDataTypes), Value)
            ' A parsed FieldDataTypes member not listed here is still stored, but the radios and
            ' the linked group stay as they were.
            Select Case _dataType
                Case FieldDataTypes.Text
                    TextTypeRadio.Checked = True
                    LinkedFieldsGroup.Visible = False
                Case FieldDataTypes.BarCode
                    BarcodeTypeRadio.Checked = True
                    LinkedFieldsGroup.Visible = False
                Case FieldDataTypes.Image
                    ImageTypeRadio.Checked = True
                    LinkedFieldsGroup.Visible = False
                Case FieldDataTypes.Conditional
                    ConditionalTypeRadio.Checked = True
                    ' Showing the group raises gbLinkedFields_VisibleChanged, which widens the
                    ' form to the linked group's right edge.
                    LinkedFieldsGroup.Visible = True
            End Select
        End Set
    End Property

    Private Sub gbLinkedFields_VisibleChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles LinkedFieldsGroup.VisibleChanged
        If LinkedFieldsGroup.Visible Then
            ' Conditional fields widen the form to show the linked list: 256 + 312 + 10 = 578.
            Me.ClientSize = New Size(LinkedFieldsGroup.Width + LinkedFieldsGroup.Left + 10, Me.ClientSize.Height)
        ElseIf DataTypeGroup IsNot Nothing Then
            Me.ClientSize = New Size(DataTypeGroup.Width + DataTypeGroup.Left + 10, Me.ClientSize.Height)
        End If
    End Sub

    Public Property [Static]() As Boolean
        Get
            Return _isStatic
        End Get
        Set(ByVal Value As Boolean)
            _isStatic = Value
            ' Only the Conditional radio's visibility changes. _dataType is not reset, so a
            ' Conditional value set earlier stays stored.
            If _isStatic Then
                ConditionalTypeRadio.Enabled = False
                ConditionalTypeRadio.Visible = False
                ' For a static field the Conditional option is hidden and the group shrinks: 79 +
                ' 30 + 10 = 119 pixels instead of 112 + 24 + 10 = 146.
                DataTypeGroup.Height = ImageTypeRadio.Top + ImageTypeRadio.Height + 10
            Else
                ConditionalTypeRadio.Enabled = True
                ConditionalTypeRadio.Visible = True
                DataTypeGroup.Height = ConditionalTypeRadio.Top + ConditionalTypeRadio.Height + 10
            End If
            ' The buttons follow the group's new bottom, e.g. 59 + 119 + 10 = 188.
            SaveButton.Top = DataTypeGroup.Top + DataTypeGroup.Height + 10
            FieldCancelButton.Top = SaveButton.Top
            ' The width is reset to the data-type group's edge even when the linked group is
            ' showing. The height follows the repositioned buttons plus a 10-pixel margin.
            Me.ClientSize = New Size(DataTypeGroup.Width + DataTypeGroup.Left + 10, SaveButton.Top + SaveButton.Height + 10)
        End Set
    End Property

    Public WriteOnly Property [StaticFields]() As ArrayList
        Set(ByVal Value As ArrayList)
            ' The list is handed to LinkedFieldsList as given. The field reads nothing back; only
            ' ChosenItems is exposed through LinkedFields.
            LinkedFieldsList.StaticItems = Value
        End Set
    End Property

    Public Property LinkedFields() As ArrayList
        Get
            ' Returns whatever ChosenItems holds at the time of the call, so the caller reads it
            ' after the dialog closes.
            Return LinkedFieldsList.ChosenItems
        End Get
        Set(ByVal Value As ArrayList)
            ' Nothing keeps the current chosen items.
            If Value IsNot Nothing Then LinkedFieldsList.ChosenItems = Value
        End Set
    End Property

#End Region

#Region " Caller names "

    ''' <summary>
    ''' The properties in this region only forward to the main properties above and add no state of
    ''' their own.
    ''' </summary>
    Public Property FieldIndex() As Integer
        Get
            Return FieldID
        End Get
        Set(ByVal Value As Integer)
            FieldID = Value
        End Set
    End Property

    Public ReadOnly Property ibFieldIndex() As Integer
        Get
            Return FieldID
        End Get
    End Property

    Public Property FieldDataType() As String
        Get
            Return DataType
        End Get
        Set(ByVal Value As String)
            DataType = Value
        End Set
    End Property

    Public ReadOnly Property ibDataType() As String
        Get
            Return DataType
        End Get
    End Property

    Public ReadOnly Property asTextField() As String
        Get
            Return FieldName
        End Get
    End Property

    ''' <summary>
    ''' lbMap, EditMode and EditingField all end up setting Static, so each one applies the same
    ''' layout changes.
    ''' </summary>
    Public Property lbMap() As Boolean
        Get
            Return [Static]
        End Get
        Set(ByVal Value As Boolean)
            [Static] = Value
        End Set
    End Property

    Public WriteOnly Property EditMode() As Boolean
        Set(ByVal Value As Boolean)
            [Static] = Value
        End Set
    End Property

    Public WriteOnly Property EditingField() As Boolean
        Set(ByVal Value As Boolean)
            [Static] = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to StaticFields, which fills LinkedFieldsList.StaticItems.
    ''' </summary>
    Public WriteOnly Property FieldNames() As ArrayList
        Set(ByVal Value As ArrayList)
            StaticFields = Value
        End Set
    End Property

    ''' <summary>
    ''' Forwards to LinkedFields, so Nothing leaves the chosen items unchanged.
    ''' </summary>
    Public WriteOnly Property FieldValueDefault() As ArrayList
        Set(ByVal Value As ArrayList)
            LinkedFields = Value
        End Set
    End Property

    Public ReadOnly Property ConditionalItems() As ArrayList
        Get
            Return LinkedFields
        End Get
    End Property

#End Region

    ''' <summary>
    ''' A radio being unchecked raises CheckedChanged too. Only the newly checked radio updates
    ''' DataType, so each selection sets it once from that radio's Tag.
    ''' </summary>
    Private Sub dt_CheckedChanged(ByVal sender As Object, ByVal e As System.EventArgs) Handles BarcodeTypeRadio.CheckedChanged, ImageTypeRadio.CheckedChanged, ConditionalTypeRadio.CheckedChanged, TextTypeRadio.CheckedChanged
        Dim rbDT As RadioButton = CType(sender, RadioButton)
        If rbDT.Checked Then DataType = CStr(rbDT.Tag)
    End Sub

    Private Sub txtField_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Forms.KeyEventArgs) Handles FieldTextBox.KeyUp
        ' This only marks the box; btnSave_Click repeats the check before closing. Empty text
        ' clears the error.
        If FieldTextBox.Text IsNot Nothing AndAlso FieldTextBox.Text.Length > 0 AndAlso Not _nameRegex.IsMatch(FieldTextBox.Text) Then
            ' For example, "9abc" is marked because its first character is a digit, while "_a1"
            ' passes and clears the marking.
            FieldTextBox.BackColor = Color.Yellow
            FieldTextBox.ForeColor = Color.Red
            FieldErrorProvider.SetError(FieldTextBox, "Field names must start with a letter or underscore and may contain only letters, digits and underscores.")
        Else
            FieldTextBox.BackColor = Color.White
            FieldTextBox.ForeColor = Color.Black
            FieldErrorProvider.SetError(FieldTextBox, "")
        End If
    End Sub

    Private Sub btnSave_Click(ByVal sender As Object, ByVal e As System.EventArgs) Handles SaveButton.Click
        ' Checks an empty box first, so the pattern is only tested on non-empty text. "9abc"
        ' reaches the second message.
        If FieldTextBox.Text Is Nothing OrElse FieldTextBox.Text.Length = 0 Then
            MsgBox("Please enter a field name.")
        ElseIf Not _nameRegex.IsMatch(FieldTextBox.Text) Then
            MsgBox("The field name is not valid.")
        Else
            ' Setting DialogResult to OK lets ShowDialog report success, and the caller can then
            ' read FieldName, DataType and LinkedFields.
            Me.DialogResult = DialogResult.OK
            Me.Close()
        End If
    End Sub

    Private Sub CancelButton_Click(ByVal sender As System.Object, ByVal e As System.EventArgs) Handles FieldCancelButton.Click
        ' Cancel is returned from ShowDialog without any name check, so the caller should ignore
        ' the properties in this case.
        Me.DialogResult = DialogResult.Cancel
        Me.Close()
    End Sub

End Class
