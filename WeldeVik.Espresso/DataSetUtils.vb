''' <summary>
''' Builds the tables of the query data set that the export (EspressoForm.QueryDataSetBuild) fills: the main and
''' filter tables get their columns from the fields, the sort and subtable tables hold one row per
''' field keyed by an automatic uid, the relation table links two uids.
''' </summary>
Friend Module DataSetUtils

    Friend Function CreateQueryMainDataTable(ByVal ds As DataSet) As DataTable
        Return ds.Tables.Add("QueryMain")
    End Function

    Friend Function CreateQueryFilterDataTable(ByVal ds As DataSet) As DataTable
        Return ds.Tables.Add("QueryFilter")
    End Function

    Friend Function CreateQuerySortDataTable(ByVal ds As DataSet) As DataTable
        Return AddFieldColumns(ds.Tables.Add("QuerySort"))
    End Function

    Friend Function CreateQuerySubtableDataTable(ByVal ds As DataSet) As DataTable
        Return AddFieldColumns(ds.Tables.Add("QuerySubtable"))
    End Function

    Friend Function CreateQuerySubtableColumnDataTable(ByVal ds As DataSet) As DataTable
        Return AddFieldColumns(ds.Tables.Add("QuerySubtableColumn"))
    End Function

    Friend Function CreateQuerySubtableRelationDataTable(ByVal ds As DataSet) As DataTable
        Dim table As DataTable = ds.Tables.Add("QuerySubtableRelation")
        table.Columns.Add(DsTerms.querycolumnvaluematchcolumnposition.Value, GetType(Integer))
        table.Columns.Add(DsTerms.querycolumnvaluecolumnposition.Value, GetType(Integer))
        Return table
    End Function

    Private Function AddFieldColumns(ByVal table As DataTable) As DataTable
        With table.Columns.Add(DsTerms.querycolumnuid.Value, GetType(Integer))
            .AutoIncrement = True
            .AutoIncrementSeed = 1
        End With
        table.Columns.Add(DsTerms.querymaincolumnname.Value, GetType(String))
        table.Columns.Add(DsTerms.querymaincolumnsortorder.Value, GetType(Integer))
        table.Columns.Add(DsTerms.querymaincolumnwhichpassed.Value, GetType(Boolean))
        table.Columns.Add(DsTerms.querymaincolumnfielddatatype.Value, GetType(String))
        table.Columns.Add(DsTerms.querymaincolumnislinkcolumn.Value, GetType(Boolean))
        table.Columns.Add(DsTerms.querymaincolumnisdefaultsort.Value, GetType(Boolean))
        Return table
    End Function

End Module
