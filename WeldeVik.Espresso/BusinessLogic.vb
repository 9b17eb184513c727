''' <summary>Field list, saving and status of the image import (EspressoForm.TextImport).</summary>
Friend NotInheritable Class BusinessLogic

    ''' <summary>The window's field descriptors by name: static and/or variable, optionally image fields only.</summary>
    Friend Shared Function GetFieldList(ByVal form As EspressoForm, ByVal includeStatic As Boolean, ByVal imagesOnly As Boolean) As SortedList
        Dim fields As New SortedList
        Dim lists As New List(Of ListBox)
        lists.Add(form.LbDynamicFields)
        If includeStatic Then lists.Add(form.LbStaticFields)
        For Each lb As ListBox In lists
            For Each item As Object In lb.Items
                If TypeOf item Is Routines.FieldDescriptor Then
                    Dim fd As Routines.FieldDescriptor = CType(item, Routines.FieldDescriptor)
                    If Not imagesOnly OrElse fd.DataType = Routines.FieldDescriptor.FieldDataTypes.Image Then fields(fd.Name) = fd
                End If
            Next
        Next
        Return fields
    End Function

    Friend Shared Function SaveDataSet(ByVal data As DataSet) As Boolean
        Return Routines.SaveDataSet(data, Routines.DefaultFilePath)
    End Function

    Friend Shared Sub SetStatus(ByVal text As String)
        Trace.WriteLine(text)
    End Sub

End Class
