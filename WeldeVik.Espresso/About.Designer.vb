Partial Class About
    Inherits System.Windows.Forms.Form

    'Form overrides dispose to clean up the component list.
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing AndAlso _components IsNot Nothing Then
            _components.Dispose()
        End If
        MyBase.Dispose(disposing)
    End Sub

    'Required by the Windows Form Designer
    Friend _components As System.ComponentModel.IContainer

    Friend WithEvents TitleLabel As System.Windows.Forms.Label
    Friend WithEvents EspressoIdLink As System.Windows.Forms.LinkLabel
    Friend WithEvents DealerNameLabel As System.Windows.Forms.Label
    Friend WithEvents PhoneLabel As System.Windows.Forms.Label
    Friend WithEvents CloseButton As System.Windows.Forms.Button
    Friend WithEvents EmailLink As System.Windows.Forms.LinkLabel
    Friend WithEvents SupportExpirationLabel As System.Windows.Forms.Label
    Friend WithEvents SuggestFeatureButton As System.Windows.Forms.Button
    Friend WithEvents LogoPictureBox As System.Windows.Forms.PictureBox
    Friend WithEvents DealerGroupBox As System.Windows.Forms.GroupBox
    Friend WithEvents UrlLink As System.Windows.Forms.LinkLabel
    Friend WithEvents SerialNumberLabel As System.Windows.Forms.Label
    Friend WithEvents VersionLabel As System.Windows.Forms.Label
    Friend WithEvents FrameworkVersionLabel As System.Windows.Forms.Label
    Friend WithEvents ContactLabel As System.Windows.Forms.Label
    Friend WithEvents UserReportButton As System.Windows.Forms.Button

    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(About))
        Me.LogoPictureBox = New System.Windows.Forms.PictureBox()
        Me.TitleLabel = New System.Windows.Forms.Label()
        Me.VersionLabel = New System.Windows.Forms.Label()
        Me.EspressoIdLink = New System.Windows.Forms.LinkLabel()
        Me.DealerGroupBox = New System.Windows.Forms.GroupBox()
        Me.SuggestFeatureButton = New System.Windows.Forms.Button()
        Me.UserReportButton = New System.Windows.Forms.Button()
        Me.EmailLink = New System.Windows.Forms.LinkLabel()
        Me.UrlLink = New System.Windows.Forms.LinkLabel()
        Me.ContactLabel = New System.Windows.Forms.Label()
        Me.PhoneLabel = New System.Windows.Forms.Label()
        Me.DealerNameLabel = New System.Windows.Forms.Label()
        Me.CloseButton = New System.Windows.Forms.Button()
        Me.FrameworkVersionLabel = New System.Windows.Forms.Label()
        Me.SerialNumberLabel = New System.Windows.Forms.Label()
        Me.SupportExpirationLabel = New System.Windows.Forms.Label()
        Me.DealerGroupBox.SuspendLayout()
        Me.SuspendLayout()
        '
        'LogoPictureBox
        '
        Me.LogoPictureBox.Location = New System.Drawing.Point(7, 14)
        Me.LogoPictureBox.Name = "LogoPictureBox"
        Me.LogoPictureBox.Size = New System.Drawing.Size(80, 83)
        Me.LogoPictureBox.SizeMode = System.Windows.Forms.PictureBoxSizeMode.StretchImage
        Me.LogoPictureBox.TabIndex = 0
        Me.LogoPictureBox.TabStop = False
        '
        'TitleLabel
        '
        Me.TitleLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.TitleLabel.Location = New System.Drawing.Point(93, 14)
        Me.TitleLabel.Name = "TitleLabel"
        Me.TitleLabel.Size = New System.Drawing.Size(154, 20)
        Me.TitleLabel.TabIndex = 0
        '
        'VersionLabel
        '
        Me.VersionLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.VersionLabel.Location = New System.Drawing.Point(93, 35)
        Me.VersionLabel.Name = "VersionLabel"
        Me.VersionLabel.Size = New System.Drawing.Size(154, 20)
        Me.VersionLabel.TabIndex = 1
        Me.VersionLabel.Text = ""
        '
        'EspressoIdLink
        '
        Me.EspressoIdLink.ActiveLinkColor = System.Drawing.Color.PaleGoldenrod
        Me.EspressoIdLink.AutoSize = True
        Me.EspressoIdLink.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.EspressoIdLink.LinkColor = System.Drawing.Color.PaleGoldenrod
        Me.EspressoIdLink.Location = New System.Drawing.Point(93, 76)
        Me.EspressoIdLink.Name = "EspressoIdLink"
        Me.EspressoIdLink.Size = New System.Drawing.Size(115, 16)
        Me.EspressoIdLink.TabIndex = 3
        Me.EspressoIdLink.TabStop = True
        Me.EspressoIdLink.Text = "www.vendor.example"
        Me.EspressoIdLink.VisitedLinkColor = System.Drawing.Color.PaleGoldenrod
        '
        'DealerGroupBox
        '
        Me.DealerGroupBox.Controls.Add(Me.SuggestFeatureButton)
        Me.DealerGroupBox.Controls.Add(Me.UserReportButton)
        Me.DealerGroupBox.Controls.Add(Me.EmailLink)
        Me.DealerGroupBox.Controls.Add(Me.UrlLink)
        Me.DealerGroupBox.Controls.Add(Me.ContactLabel)
        Me.DealerGroupBox.Controls.Add(Me.PhoneLabel)
        Me.DealerGroupBox.Controls.Add(Me.DealerNameLabel)
        Me.DealerGroupBox.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.DealerGroupBox.Location = New System.Drawing.Point(13, 152)
        Me.DealerGroupBox.Name = "DealerGroupBox"
        Me.DealerGroupBox.Size = New System.Drawing.Size(234, 138)
        Me.DealerGroupBox.TabIndex = 6
        Me.DealerGroupBox.TabStop = False
        Me.DealerGroupBox.Text = ""
        '
        'SuggestFeatureButton
        '
        Me.SuggestFeatureButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.SuggestFeatureButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.SuggestFeatureButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SuggestFeatureButton.Location = New System.Drawing.Point(120, 112)
        Me.SuggestFeatureButton.Name = "SuggestFeatureButton"
        Me.SuggestFeatureButton.Size = New System.Drawing.Size(104, 22)
        Me.SuggestFeatureButton.TabIndex = 6
        Me.SuggestFeatureButton.Text = ""
        '
        'UserReportButton
        '
        Me.UserReportButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.UserReportButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.UserReportButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.UserReportButton.Location = New System.Drawing.Point(8, 112)
        Me.UserReportButton.Name = "UserReportButton"
        Me.UserReportButton.Size = New System.Drawing.Size(96, 22)
        Me.UserReportButton.TabIndex = 5
        Me.UserReportButton.Text = ""
        '
        'EmailLink
        '
        Me.EmailLink.ActiveLinkColor = System.Drawing.Color.PaleGoldenrod
        Me.EmailLink.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.EmailLink.LinkColor = System.Drawing.Color.PaleGoldenrod
        Me.EmailLink.Location = New System.Drawing.Point(8, 112)
        Me.EmailLink.Name = "EmailLink"
        Me.EmailLink.Size = New System.Drawing.Size(220, 20)
        Me.EmailLink.TabIndex = 4
        Me.EmailLink.TabStop = True
        Me.EmailLink.Text = ""
        Me.EmailLink.VisitedLinkColor = System.Drawing.Color.PaleGoldenrod
        '
        'UrlLink
        '
        Me.UrlLink.ActiveLinkColor = System.Drawing.Color.PaleGoldenrod
        Me.UrlLink.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.UrlLink.LinkColor = System.Drawing.Color.PaleGoldenrod
        Me.UrlLink.Location = New System.Drawing.Point(7, 88)
        Me.UrlLink.Name = "UrlLink"
        Me.UrlLink.Size = New System.Drawing.Size(220, 20)
        Me.UrlLink.TabIndex = 3
        Me.UrlLink.TabStop = True
        Me.UrlLink.Text = ""
        Me.UrlLink.VisitedLinkColor = System.Drawing.Color.PaleGoldenrod
        '
        'ContactLabel
        '
        Me.ContactLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.ContactLabel.Location = New System.Drawing.Point(7, 62)
        Me.ContactLabel.Name = "ContactLabel"
        Me.ContactLabel.Size = New System.Drawing.Size(220, 20)
        Me.ContactLabel.TabIndex = 2
        Me.ContactLabel.Text = ""
        '
        'PhoneLabel
        '
        Me.PhoneLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.PhoneLabel.Location = New System.Drawing.Point(7, 42)
        Me.PhoneLabel.Name = "PhoneLabel"
        Me.PhoneLabel.Size = New System.Drawing.Size(220, 20)
        Me.PhoneLabel.TabIndex = 1
        Me.PhoneLabel.Text = ""
        '
        'DealerNameLabel
        '
        Me.DealerNameLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.DealerNameLabel.Location = New System.Drawing.Point(7, 21)
        Me.DealerNameLabel.Name = "DealerNameLabel"
        Me.DealerNameLabel.Size = New System.Drawing.Size(220, 20)
        Me.DealerNameLabel.TabIndex = 0
        Me.DealerNameLabel.Text = ""
        '
        'CloseButton
        '
        Me.CloseButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.CloseButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CloseButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CloseButton.Location = New System.Drawing.Point(160, 296)
        Me.CloseButton.Name = "CloseButton"
        Me.CloseButton.Size = New System.Drawing.Size(83, 22)
        Me.CloseButton.TabIndex = 7
        Me.CloseButton.Text = ""
        '
        'FrameworkVersionLabel
        '
        Me.FrameworkVersionLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.FrameworkVersionLabel.Location = New System.Drawing.Point(93, 55)
        Me.FrameworkVersionLabel.Name = "FrameworkVersionLabel"
        Me.FrameworkVersionLabel.Size = New System.Drawing.Size(160, 20)
        Me.FrameworkVersionLabel.TabIndex = 2
        '
        'SerialNumberLabel
        '
        Me.SerialNumberLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.SerialNumberLabel.Location = New System.Drawing.Point(8, 128)
        Me.SerialNumberLabel.Name = "SerialNumberLabel"
        Me.SerialNumberLabel.Size = New System.Drawing.Size(240, 24)
        Me.SerialNumberLabel.TabIndex = 5
        '
        'SupportExpirationLabel
        '
        Me.SupportExpirationLabel.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.SupportExpirationLabel.Location = New System.Drawing.Point(8, 104)
        Me.SupportExpirationLabel.Name = "SupportExpirationLabel"
        Me.SupportExpirationLabel.Size = New System.Drawing.Size(240, 24)
        Me.SupportExpirationLabel.TabIndex = 4
        '
        'About
        '
        Me.AutoScaleBaseSize = New System.Drawing.Size(5, 13)
        Me.BackColor = System.Drawing.Color.CornflowerBlue
        Me.ClientSize = New System.Drawing.Size(253, 320)
        Me.ControlBox = False
        Me.Controls.Add(Me.SupportExpirationLabel)
        Me.Controls.Add(Me.SerialNumberLabel)
        Me.Controls.Add(Me.FrameworkVersionLabel)
        Me.Controls.Add(Me.CloseButton)
        Me.Controls.Add(Me.DealerGroupBox)
        Me.Controls.Add(Me.EspressoIdLink)
        Me.Controls.Add(Me.VersionLabel)
        Me.Controls.Add(Me.TitleLabel)
        Me.Controls.Add(Me.LogoPictureBox)
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "About"
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterParent
        Me.Text = "About"
        Me.DealerGroupBox.ResumeLayout(False)
        Me.ResumeLayout(False)
    End Sub
End Class
