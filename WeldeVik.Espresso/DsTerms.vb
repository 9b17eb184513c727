''' <summary>Column names of the query tables (DataSetUtils); hidden strings looked up by name.</summary>
Friend NotInheritable Class DsTerms

    Public ReadOnly Value As String

    Private Sub New(ByVal name As String)
        Value = "[" & name & "]"
    End Sub

    Public Shared ReadOnly querycolumnuid As New DsTerms("querycolumnuid")
    Public Shared ReadOnly querymaincolumnname As New DsTerms("querymaincolumnname")
    Public Shared ReadOnly querymaincolumnsortorder As New DsTerms("querymaincolumnsortorder")
    Public Shared ReadOnly querymaincolumnwhichpassed As New DsTerms("querymaincolumnwhichpassed")
    Public Shared ReadOnly querymaincolumnfielddatatype As New DsTerms("querymaincolumnfielddatatype")
    Public Shared ReadOnly querymaincolumnislinkcolumn As New DsTerms("querymaincolumnislinkcolumn")
    Public Shared ReadOnly querymaincolumnisdefaultsort As New DsTerms("querymaincolumnisdefaultsort")
    Public Shared ReadOnly querycolumnvaluematchcolumnposition As New DsTerms("querycolumnvaluematchcolumnposition")
    Public Shared ReadOnly querycolumnvaluecolumnposition As New DsTerms("querycolumnvaluecolumnposition")

End Class
