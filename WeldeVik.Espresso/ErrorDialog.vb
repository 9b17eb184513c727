Namespace ErrorDialog

    ''' <summary>Shows an error's message, with its details (the error report) below when asked.</summary>
    Public Class ErrorForm
        Inherits Form

        Public ReadOnly [Error] As Exception
        Public ReadOnly Details As New TextBox With {.Multiline = True, .ReadOnly = True, .Dock = DockStyle.Fill, .ScrollBars = ScrollBars.Both, .WordWrap = False}

        Public Sub New(ByVal ex As Exception, ByVal showDetails As Boolean, ByVal allowCopy As Boolean, ByVal title As String, ByVal message As String)
            [Error] = ex
            Text = title
            ClientSize = New Size(480, If(showDetails, 320, 120))
            StartPosition = FormStartPosition.CenterScreen
            Dim top As New Label With {.Text = message & Environment.NewLine & If(ex Is Nothing, "", ex.Message), .Dock = DockStyle.Top, .Height = 60}
            Dim buttons As New FlowLayoutPanel With {.Dock = DockStyle.Bottom, .Height = 34, .FlowDirection = FlowDirection.RightToLeft}
            Dim ok As New Button With {.Text = "OK", .DialogResult = DialogResult.OK}
            ' Shown modeless too, where DialogResult alone does not close the form.
            AddHandler ok.Click, Sub() If Not Modal Then Close()
            buttons.Controls.Add(ok)
            AcceptButton = ok
            If allowCopy Then
                Dim copy As New Button With {.Text = "Copy"}
                AddHandler copy.Click, Sub() Clipboard.SetText(Details.Text)
                buttons.Controls.Add(copy)
            End If
            Details.Visible = showDetails
            If ex IsNot Nothing Then Details.Text = Routines.BuildErrorReport(ex, True, False)
            Controls.AddRange(New Control() {Details, top, buttons})
        End Sub
    End Class

End Namespace
