''' <summary>Reads the choices of the n-up print wizard.</summary>
Friend Module WizardControls

    Private ReadOnly History As New List(Of String)

    ' Remembers the wizard's template; RestoreLastTemplate gives a wizard without one the last.
    Friend Sub RememberTemplate(ByVal wizard As NUpWizard, ByVal keep As Boolean)
        If keep AndAlso Not String.IsNullOrEmpty(wizard.TemplateName) Then History.Remove(wizard.TemplateName) : History.Insert(0, wizard.TemplateName)
    End Sub

    Friend Sub RestoreLastTemplate(ByVal wizard As NUpWizard, ByVal keep As Boolean)
        If keep AndAlso History.Count > 0 AndAlso String.IsNullOrEmpty(wizard.TemplateName) Then wizard.TemplateName = History(0)
    End Sub

    Friend Function SortColumnList(ByVal wizard As NUpWizard) As String
        Dim cols As New List(Of String)
        For Each k As Object In wizard.SortColumns.Values
            cols.Add(CStr(k))
        Next
        Return String.Join(", ", cols.ToArray())
    End Function

    Friend Function PrintLayout(ByVal wizard As NUpWizard) As EspressoForm.PrintOrder
        Return wizard.Layout
    End Function

    Friend Function WizardBackgroundImage(ByVal wizard As NUpWizard) As String
        Return wizard.BackgroundImagePath
    End Function

    Friend Function UsesTemplate(ByVal wizard As NUpWizard) As Boolean
        Return wizard.UseTemplate
    End Function

    Friend Function PrintsSelectedOnly(ByVal wizard As NUpWizard) As Boolean
        Return wizard.PrintSelectedOnly
    End Function

    Friend Function FieldList(ByVal wizard As NUpWizard) As SortedList
        Return wizard.SortColumns
    End Function

End Module
