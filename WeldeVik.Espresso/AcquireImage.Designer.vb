Option Strict Off
Option Explicit On
Partial Class AcquireImage
    Inherits System.Windows.Forms.Form

#Region " Windows Form Designer generated code "

    Friend Components As System.ComponentModel.IContainer
    Friend WithEvents BrowseButton As System.Windows.Forms.Button
    Friend WithEvents SecondButton As System.Windows.Forms.Button
    Friend WithEvents DeleteButton As System.Windows.Forms.Button
    Friend WithEvents AcquireButton As System.Windows.Forms.Button
    Friend WithEvents CropButton As System.Windows.Forms.Button
    Friend Shadows WithEvents CancelButton As System.Windows.Forms.Button

    'Form overrides dispose to clean up the component list.
    Protected Overloads Overrides Sub Dispose(ByVal disposing As Boolean)
        If disposing Then
            If Not (Components Is Nothing) Then
                Components.Dispose()
            End If
        End If
        MyBase.Dispose(disposing)
    End Sub

    <System.Diagnostics.DebuggerStepThrough()> Private Sub InitializeComponent()
        Dim resources As System.Resources.ResourceManager = New System.Resources.ResourceManager(GetType(AcquireImage))
        Me.AcquireButton = New System.Windows.Forms.Button
        Me.CropButton = New System.Windows.Forms.Button
        Me.CancelButton = New System.Windows.Forms.Button
        Me.BrowseButton = New System.Windows.Forms.Button
        Me.SecondButton = New System.Windows.Forms.Button
        Me.DeleteButton = New System.Windows.Forms.Button
        Me.SuspendLayout()
        '
        'AcquireButton
        '
        Me.AcquireButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.AcquireButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.AcquireButton.Image = CType(resources.GetObject("btnAcquire.Image"), System.Drawing.Bitmap)
        Me.AcquireButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.AcquireButton.Location = New System.Drawing.Point(8, 8)
        Me.AcquireButton.Name = "btnAcquire"
        Me.AcquireButton.Size = New System.Drawing.Size(75, 56)
        Me.AcquireButton.TabIndex = 0
        Me.AcquireButton.Text = "Acquire"
        '
        'CropButton
        '
        Me.CropButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.CropButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CropButton.Image = CType(resources.GetObject("btnCrop.Image"), System.Drawing.Bitmap)
        Me.CropButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.CropButton.Location = New System.Drawing.Point(96, 8)
        Me.CropButton.Name = "btnCrop"
        Me.CropButton.Size = New System.Drawing.Size(75, 56)
        Me.CropButton.TabIndex = 1
        Me.CropButton.Text = "Crop"
        '
        'CancelButton
        '
        Me.CancelButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.CancelButton.DialogResult = System.Windows.Forms.DialogResult.Cancel
        Me.CancelButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.CancelButton.Location = New System.Drawing.Point(360, 8)
        Me.CancelButton.Name = "btnCancel"
        Me.CancelButton.Size = New System.Drawing.Size(75, 56)
        Me.CancelButton.TabIndex = 4
        Me.CancelButton.Text = "Cancel"
        '
        'BrowseButton
        '
        Me.BrowseButton.FlatStyle = System.Windows.Forms.FlatStyle.System
        Me.BrowseButton.Image = CType(resources.GetObject("btnBrowse.Image"), System.Drawing.Bitmap)
        Me.BrowseButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.BrowseButton.Location = New System.Drawing.Point(96, 8)
        Me.BrowseButton.Name = "btnBrowse"
        Me.BrowseButton.Size = New System.Drawing.Size(75, 56)
        Me.BrowseButton.TabIndex = 1
        Me.BrowseButton.Text = "Browse"
        '
        'SecondButton
        '
        Me.SecondButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.SecondButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.SecondButton.Image = CType(resources.GetObject("Button2.Image"), System.Drawing.Bitmap)
        Me.SecondButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.SecondButton.Location = New System.Drawing.Point(184, 8)
        Me.SecondButton.Name = "Button2"
        Me.SecondButton.Size = New System.Drawing.Size(75, 56)
        Me.SecondButton.TabIndex = 2
        Me.SecondButton.Text = "Button2"
        '
        'DeleteButton
        '
        Me.DeleteButton.BackColor = System.Drawing.Color.PaleGoldenrod
        Me.DeleteButton.FlatStyle = System.Windows.Forms.FlatStyle.Flat
        Me.DeleteButton.Image = CType(resources.GetObject("btnDelete.Image"), System.Drawing.Bitmap)
        Me.DeleteButton.ImageAlign = System.Drawing.ContentAlignment.TopCenter
        Me.DeleteButton.Location = New System.Drawing.Point(272, 8)
        Me.DeleteButton.Name = "btnDelete"
        Me.DeleteButton.Size = New System.Drawing.Size(75, 56)
        Me.DeleteButton.TabIndex = 3
        Me.DeleteButton.Text = "Delete"
        '
        'AcquireImage
        '
        Me.AcceptButton = Me.AcquireButton
        Me.AutoScaleBaseSize = New System.Drawing.Size(7, 19)
        Me.BackColor = System.Drawing.Color.CornflowerBlue
        MyBase.CancelButton = Me.CancelButton
        Me.ClientSize = New System.Drawing.Size(442, 72)
        Me.ControlBox = False
        Me.Controls.AddRange(New System.Windows.Forms.Control() {Me.DeleteButton, Me.SecondButton, Me.CancelButton, Me.CropButton, Me.AcquireButton, Me.BrowseButton})
        Me.Font = New System.Drawing.Font("Tahoma", 9.0!, System.Drawing.FontStyle.Regular, System.Drawing.GraphicsUnit.Point, CType(0, Byte))
        Me.FormBorderStyle = System.Windows.Forms.FormBorderStyle.FixedDialog
        Me.Icon = CType(resources.GetObject("$this.Icon"), System.Drawing.Icon)
        Me.MaximizeBox = False
        Me.MinimizeBox = False
        Me.Name = "AcquireImage"
        Me.SizeGripStyle = System.Windows.Forms.SizeGripStyle.Hide
        Me.StartPosition = System.Windows.Forms.FormStartPosition.CenterScreen
        Me.Text = "Acquire Image"
        Me.TopMost = True
        Me.ResumeLayout(False)

    End Sub
#End Region

End Class
