' Copies folder paths, image options, proxy settings and state flags into a DataSet through
' Routines.SetDataSetField, folding each call's result into the form's ExportFailed flag so that a
' failure anywhere in the sequence is kept. The load handler only changes which panel is shown.
Imports System.Runtime.InteropServices

' ****************************************************************************************************

Partial Public Class EspressoForm
    Inherits System.Windows.Forms.Form

    ' ****************************************************************************************************

    ' ****************************************************************************************************


    ' ****************************************************************************************************

    Private Sub WriteFieldsToDataSet(ByRef b As System.Data.DataSet)
        ' Or does not short-circuit, so every field is still written after an earlier call reports
        ' failure, and a True already held in ExportFailed is never cleared by a later success.
        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.DataName, LastImageFolder)
        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.BackImagePath, LastBackupFolder)
        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.Body, LastSaveFolder)
        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.DataOwner, LastArchiveFile)

        ' From here on the values come from shared Routines members, not from the form's own
        ' Last... fields; each one is stored under the DataSetField key on the same line.
        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.ShowToolbar, Routines.ScaleImportedImages)
        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.LogLevel, Routines.ImageSizeLimit)
        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.DefaultPadding, Routines.JpegQuality)

        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.CurrentFilePath, Routines.ProxyAddress)
        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.LastErrorMessage, Routines.LastErrorMessage)

        ' The proxy password goes into the DataSet as Routines.ProxyPassword holds it; this method
        ' does not transform it.
        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.ProxyPassword, Routines.ProxyPassword)

        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.IsTrialExpired, Routines.IsTrialExpired)

        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.AutoUpdate, Routines.AlwaysOnTop)

        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.ConfirmExit, Routines.ConfirmExit)

        ExportFailed = ExportFailed Or Routines.SetDataSetField(b, Routines.DataSetField.ShowSplash, Routines.CompressBackup)
    End Sub

    ' ****************************************************************************************************

    Private Sub HandleFormLoad( _
        ByVal sender As Object, _
        ByVal e As System.EventArgs)

        ' Hiding is all this handler does: after both checks PropertiesPanel is hidden whatever
        ' its state on entry, and FieldsPanel is left unchanged.
        If FieldsPanel.Visible Then PropertiesPanel.Visible = False
        If PropertiesPanel.Visible Then PropertiesPanel.Visible = False

    End Sub

    ' ****************************************************************************************************

    Private Sub ResetControls(ByRef b As System.Windows.Forms.Control.ControlCollection)
    End Sub

End Class
