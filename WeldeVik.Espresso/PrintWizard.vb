''' <summary>
''' A Windows Forms window whose constructor does nothing but call InitializeComponent.
''' </summary>
Public Class PrintWizard
    Inherits System.Windows.Forms.Form

    Public Sub New()
        InitializeComponent()
    End Sub

End Class
