Imports System.Data
Imports System.Linq
Imports System.Windows.Forms
Imports WeldeVik.Espresso
Imports Xheo.Licensing

Public Class DataFileTests
    Private Shared Function NewFolder() As String
        Dim f As String = Path.Combine(Path.GetTempPath(), "r3df" & Guid.NewGuid().ToString("N")) & Path.DirectorySeparatorChar
        Directory.CreateDirectory(f)
        Return f
    End Function

    Private Shared Function NewData() As DataSet
        Dim ds As New DataSet("[220]")
        Routines.AddCardsTable(ds)
        Routines.AddLayoutsTable(ds)
        Routines.AddImagesTable(ds)
        Routines.AddGroupsTable(ds)
        Routines.AddRolesTable(ds)
        Routines.AddHistoryTable(ds)
        Dim r As DataRow = ds.Tables("Fields").NewRow()
        r("Name") = "Name"
        r("Order") = 1
        ds.Tables("Fields").Rows.Add(r)
        Return ds
    End Function

    <Fact> Public Sub DataFile_SavesAndReadsBack()
        Dim folder As String = NewFolder()
        Dim ds As DataSet = NewData()
        Assert.True(Routines.SaveDataSet(ds, folder))
        Dim back As DataSet = Routines.ReadDataSet(folder & "[1783]", "[1946]")
        Assert.Equal(TriState.True, Routines.GetDataSetState(back))
        Assert.Equal("Name", back.Tables("Fields").Rows(0)("Name"))
    End Sub

    ' OpenDataSet reads the window's passwords: a window object without its constructor (whose menus fail under Mono) holds none.
    Private Shared Function Open(ByVal folder As String) As DataSet
        Routines.MainForm = CType(Runtime.Serialization.FormatterServices.GetUninitializedObject(GetType(EspressoForm)), EspressoForm)
        Try
            Return Routines.OpenDataSet(False, folder)
        Finally
            Routines.MainForm = Nothing
        End Try
    End Function

    <Fact> Public Sub OpenDataSet_OpensTheSavedFileAndRotatesItsBackups()
        Dim folder As String = NewFolder()
        Routines.SaveDataSet(NewData(), folder)
        Assert.Equal(TriState.True, Routines.GetDataSetState(Open(folder)))
        Assert.True(File.Exists(folder & "[1783][1961]"))
        Assert.False(File.Exists(folder & "[1783][1960]"))
        Dim ds As DataSet = Open(folder)
        Assert.Equal("Name", ds.Tables("Fields").Rows(0)("Name"))
        Assert.True(File.Exists(folder & "[1783][1960]"))
        Assert.True(File.Exists(folder & "[1783][1961]"))
    End Sub
End Class
