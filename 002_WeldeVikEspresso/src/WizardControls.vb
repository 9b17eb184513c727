''' <summary>Reads the choices of the n-up print wizard.</summary>
Friend Module WizardControls

    Private ReadOnly History As New List(Of String)

    ' Remembers the wizard's template; SaveHistoryList gives a wizard without one the last.
    Friend Sub SaveHistory(ByVal wizard As NUpWizard, ByVal keep As Boolean)
        If keep AndAlso Not String.IsNullOrEmpty(wizard.TemplateName) Then History.Remove(wizard.TemplateName) : History.Insert(0, wizard.TemplateName)
    End Sub

    Friend Sub SaveHistoryList(ByVal wizard As NUpWizard, ByVal keep As Boolean)
        If keep AndAlso History.Count > 0 AndAlso String.IsNullOrEmpty(wizard.TemplateName) Then wizard.TemplateName = History(0)
    End Sub

    Friend Function ParagonSQLStatement(ByVal wizard As NUpWizard) As String
        Dim cols As New List(Of String)
        For Each k As Object In wizard.SortColumns.Values
            cols.Add(CStr(k))
        Next
        Return String.Join(", ", cols.ToArray())
    End Function

    Friend Function DatabaseDrillDownType(ByVal wizard As NUpWizard) As EspressoForm.PrintOrder
        Return wizard.Layout
    End Function

    Friend Function BackgroundTemplate(ByVal wizard As NUpWizard) As String
        Return wizard.BackgroundImagePath
    End Function

    Friend Function ExcludeDuplicateNames(ByVal wizard As NUpWizard) As Boolean
        Return wizard.UseTemplate
    End Function

    Friend Function IncludeUnmergedRecords(ByVal wizard As NUpWizard) As Boolean
        Return wizard.PrintSelectedOnly
    End Function

    Friend Function FieldList(ByVal wizard As NUpWizard) As SortedList
        Return wizard.SortColumns
    End Function

End Module
