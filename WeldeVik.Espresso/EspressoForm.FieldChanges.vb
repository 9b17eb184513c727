' Keeps the form's two field lists and its field editor panel in step. lbAssignedNonCode holds
' static fields, whose caption is edited in a text, barcode or image panel; lbUnassigned holds
' non-static fields. RefreshFieldPanels shows the editor for the selected static field,
' SaveFieldValue writes the edited caption back into that list entry, and TryCommitField checks an
' added or edited field, renames its data when _dataSet is loaded, and stores it. ImageLoaded is
' cleared by refresh and commit and is checked by SaveFieldValue, while DataChanged is set after
' each stored change.
Imports System.IO
Imports System.Runtime.InteropServices

Partial Public Class EspressoForm
    Inherits Form


#Region "Trap Field Changes"

    ''' <summary>
    ''' Builds the editor for the field selected in the given list. Only static fields get an
    ''' editor, chosen by DataType; for any other field the edit group is hidden.
    ''' </summary>
    Private Sub RefreshFieldPanels(ByVal ParamlbDesign As ListBox)

        Dim iSelectedField As Routines.FieldDescriptor

        Try
            ' With no selection nothing changes, not even the other list's selection.
            If ParamlbDesign.SelectedItem Is Nothing Then Exit Sub
            ' _isRefreshing is raised only while the other list's selection is cleared, so that at
            ' most one of the two lists keeps a selected field.
            Me._isRefreshing = True
            If ParamlbDesign IsNot Me.lbAssignedNonCode Then
                Me.lbAssignedNonCode.ClearSelected()
            Else
                Me.lbUnassigned.ClearSelected()
            End If
            Me._isRefreshing = False

            ' Default settings for Text and Image
            Me.IsPreviewing = True

            ' The Select Case has no branch for other data types, so a static field of another
            ' type leaves the panels as they were but still shows the edit group.
            iSelectedField = DirectCast(ParamlbDesign.SelectedItem, Routines.FieldDescriptor)
            If iSelectedField.IsStatic Then

                Select Case iSelectedField.DataType
                    Case Routines.FieldDescriptor.FieldDataTypes.Text

                        ' Within splitImageText, the shown editor is docked Fill and the hidden
                        ' one is undocked, so the two never share the space.
                        Me.splitImageBoxes.Visible = False
                        Me.splitImageBoxes.Dock = DockStyle.None
                        Me.splitImageText.Dock = DockStyle.Fill
                        Me.barcodeEditText.Dock = DockStyle.None
                        Me.textBoxEditText.Dock = DockStyle.Fill
                        Me.barcodeEditText.Visible = False
                        Me.textBoxEditText.Visible = True
                        Me.splitImageText.Visible = True

                        ' An empty or missing caption clears the editor and moves focus to it,
                        ' ready for typing.
                        If iSelectedField.Caption IsNot Nothing AndAlso iSelectedField.Caption.Length > 0 Then
                            Me.textBoxEditText.Text = iSelectedField.Caption
                        Else
                            Me.textBoxEditText.Text = ""
                            Me.textBoxEditText.Focus()
                        End If

                        Me.grpFieldEdit.Text = GetString(831) & iSelectedField.Name

                    Case Routines.FieldDescriptor.FieldDataTypes.BarCode

                        ' Mirrors the Text case with the two editors swapped.
                        Me.splitImageBoxes.Visible = False
                        Me.splitImageBoxes.Dock = DockStyle.None
                        Me.splitImageText.Dock = DockStyle.Fill
                        Me.textBoxEditText.Dock = DockStyle.None
                        Me.barcodeEditText.Dock = DockStyle.Fill
                        Me.textBoxEditText.Visible = False
                        Me.barcodeEditText.Visible = True
                        Me.splitImageText.Visible = True

                        If iSelectedField.Caption IsNot Nothing AndAlso iSelectedField.Caption.Length > 0 Then
                            Me.barcodeEditText.Text = iSelectedField.Caption
                        Else
                            Me.barcodeEditText.Text = ""
                            Me.barcodeEditText.Focus()
                        End If

                        Me.grpFieldEdit.Text = GetString(832) & iSelectedField.Name

                    Case Routines.FieldDescriptor.FieldDataTypes.Image

                        Me.splitImageText.Visible = False
                        Me.splitImageText.Dock = DockStyle.None
                        Me.splitImageBoxes.Dock = DockStyle.Fill

                        ' The old bitmap is disposed before its reference is dropped, so each
                        ' refresh frees the previous image.
                        If Me.sbImage.Image IsNot Nothing Then Me.sbImage.Image.Dispose()
                        Me.sbImage.Image = Nothing
                        Me.splitImageBoxes.Visible = True

                        ' Load assigned Image path
                        If iSelectedField.Caption IsNot Nothing AndAlso iSelectedField.Caption.Length > 0 Then
                            LoadPicture(Me.sbImage, iSelectedField.Caption)
                        Else
                            ' With no stored caption, LoadPicture is still called, with an empty
                            ' path, and focus goes to the browse button.
                            LoadPicture(Me.sbImage, "")
                            Me.btnBrowseImage.Focus()
                        End If

                        Me.grpFieldEdit.Text = GetString(833) & iSelectedField.Name

                End Select

                ' IsPreviewing stays True for a non-static field; it is cleared only once a static
                ' field's editor is built.
                Me.IsPreviewing = False
                Me.grpFieldEdit.Visible = True
            Else
                Me.grpFieldEdit.Visible = False
            End If

            ' Starts each selection with ImageLoaded False, so SaveFieldValue writes nothing back
            ' until ImageLoaded is set again.
            Me.ImageLoaded = False

        Catch ex As Exception
        End Try

    End Sub ' Trap field changes


    ''' <summary>
    ''' Checks the field described by Param and stores it; returns False, with both lists unchanged,
    ''' on a duplicate name or a failed rename. ibFieldIndex is the index in the list that matches
    ''' lbMap (static to lbAssignedNonCode, non-static to lbUnassigned), or -1 for a new field.
    ''' </summary>
    Private Function TryCommitField(ByRef Param As AddEditField) As Boolean

        Dim iDesignField As Routines.FieldDescriptor, iNewField As Routines.FieldDescriptor, iPreviousField As Routines.FieldDescriptor
        iNewField.Name = Param.asTextField
        iNewField.DataType = CType([Enum].Parse(GetType(Routines.FieldDescriptor.FieldDataTypes), Param.ibDataType), Routines.FieldDescriptor.FieldDataTypes)
        iNewField.IsStatic = Param.lbMap

        If iNewField.DataType = Routines.FieldDescriptor.FieldDataTypes.Conditional Then
            iNewField.Items = Param.ConditionalItems
        End If

        Dim m As Integer
        Dim drFields() As DataRow

        ' Names are compared case-insensitively. A match in the static list is allowed only when
        ' it is the same static entry being edited, so renaming "total" at index 2 to "Total"
        ' passes, but a match at index 3 fails.
        For m = 0 To Me.lbAssignedNonCode.Items.Count - 1
            iDesignField = CType(Me.lbAssignedNonCode.Items(m), Routines.FieldDescriptor)
            If iDesignField.Name.ToUpper() = iNewField.Name.ToUpper() Then
                If Not iNewField.IsStatic OrElse (iNewField.IsStatic AndAlso m <> Param.ibFieldIndex) Then

                    ' Error message
                    MsgBox(GetString(834), MsgBoxStyle.Information, GetString(835))

                    ' Clean up and go back to Edit window
                    Return False
                End If
            End If
        Next

        ' The mirror check: a match in the non-static list is allowed only for the non-static
        ' entry at ibFieldIndex.
        For m = 0 To Me.lbUnassigned.Items.Count - 1
            iDesignField = CType(Me.lbUnassigned.Items(m), Routines.FieldDescriptor)
            If iDesignField.Name.ToUpper() = iNewField.Name.ToUpper() Then
                If iNewField.IsStatic OrElse (Not iNewField.IsStatic AndAlso m <> Param.ibFieldIndex) Then

                    ' Error message
                    MsgBox(GetString(834), MsgBoxStyle.Information, GetString(835))

                    ' Clean up and go back to Edit window
                    Return False
                End If
            End If
        Next

        If iNewField.IsStatic Then

            ' Field is already selected
            If Param.ibFieldIndex > -1 Then
                iDesignField = CType(Me.lbAssignedNonCode.Items(Param.ibFieldIndex), Routines.FieldDescriptor)

                ' The caption is kept when the type is unchanged or moves between Text and
                ' BarCode; changing to or from Image leaves the new field's caption unset.
                If (iDesignField.DataType = iNewField.DataType) OrElse _
                   ((iDesignField.DataType = Routines.FieldDescriptor.FieldDataTypes.Text OrElse iDesignField.DataType = Routines.FieldDescriptor.FieldDataTypes.BarCode) _
                    AndAlso (iNewField.DataType = Routines.FieldDescriptor.FieldDataTypes.Text OrElse iNewField.DataType = Routines.FieldDescriptor.FieldDataTypes.BarCode)) Then

                    iPreviousField = CType(Me.lbAssignedNonCode.Items(Param.ibFieldIndex), Routines.FieldDescriptor)
                    iNewField.Caption = iPreviousField.Caption
                End If

                ' On a rename, exactly one matching row must be found; its name column is updated,
                ' the matching column of the table is renamed, and the data set is committed. Zero
                ' or several matches skip the data rename but still store the field.
                If iDesignField.Name <> iNewField.Name AndAlso Me._dataSet IsNot Nothing Then
                    drFields = Me._dataSet.Tables(GetString(194)).Select(String.Concat(GetString(830), iDesignField.Name, GetString(836)))
                    If drFields.Length = 1 Then
                        Try
                            drFields(0).Item(GetString(196)) = iNewField.Name
                            Me._dataSet.Tables(GetString(202)).Columns(iDesignField.Name).ColumnName = iNewField.Name
                            Routines.CommitDataSet(Me._dataSet)
                        Catch exConstraint As ConstraintException
                            ' A constraint or duplicate-name failure shows a message and returns
                            ' before the list entry is replaced.
                            MsgBox(GetString(837), MsgBoxStyle.Information, GetString(835))
                            Return False
                        Catch exDuplicateName As DuplicateNameException
                            MsgBox(GetString(838), MsgBoxStyle.Information, GetString(835))
                            Return False
                        End Try
                    End If
                End If

                Me.lbAssignedNonCode.Items(Param.ibFieldIndex) = iNewField

            Else

                ' Items.Add returns the new index, so the added field becomes the selected one.
                Me.lbAssignedNonCode.SelectedIndex = Me.lbAssignedNonCode.Items.Add(iNewField)

                Select Case iNewField.DataType
                    Case Routines.FieldDescriptor.FieldDataTypes.Text, Routines.FieldDescriptor.FieldDataTypes.BarCode
                        ' Both Text and BarCode focus textBoxEditText here.
                        Me.textBoxEditText.Focus()

                    Case Routines.FieldDescriptor.FieldDataTypes.Image
                        Me.btnBrowseImage.Focus()

                End Select
            End If

        ElseIf Param.ibFieldIndex > -1 Then

            ' Editing a non-static field renames its data in the same way as the static branch,
            ' but against a different column table.
            iDesignField = CType(Me.lbUnassigned.Items(Param.ibFieldIndex), Routines.FieldDescriptor)

            ' As in the static branch, the data is renamed only when a data set is loaded.
            If iDesignField.Name <> iNewField.Name AndAlso Me._dataSet IsNot Nothing Then
                drFields = Me._dataSet.Tables(GetString(194)).Select(String.Concat(GetString(830), iDesignField.Name, GetString(839)))
                If drFields.Length = 1 Then
                    Try
                        drFields(0).Item(GetString(196)) = iNewField.Name
                        Me._dataSet.Tables(GetString(203)).Columns(iDesignField.Name).ColumnName = iNewField.Name
                        Routines.CommitDataSet(Me._dataSet)
                    Catch exConstraint As ConstraintException
                        MsgBox(GetString(837), MsgBoxStyle.Information, GetString(835))
                        Return False
                    Catch exDuplicateName As DuplicateNameException
                        MsgBox(GetString(838), MsgBoxStyle.Information, GetString(835))
                        Return False
                    End Try
                End If
            End If

            Me.lbUnassigned.Items(Param.ibFieldIndex) = iNewField

        Else

            ' A new non-static field goes last, with Order one past the current last item (7
            ' becomes 8). The first one, in an empty list, keeps its own Order.
            If Me.lbUnassigned.Items.Count > 0 Then
                iPreviousField = CType(Me.lbUnassigned.Items(Me.lbUnassigned.Items.Count - 1), Routines.FieldDescriptor)
                iNewField.Order = iPreviousField.Order + 1
            End If
            ' The new field is appended and selected in the non-static list.
            Me.lbUnassigned.SelectedIndex = Me.lbUnassigned.Items.Add(iNewField)

        End If

        ' ImageLoaded is cleared and DataChanged set only on success; every failure path returns
        ' before reaching here.
        Me.ImageLoaded = False
        Me.DataChanged = True
        Return True

    End Function


    ''' <summary>
    ''' Copies the current editor content into the caption of the selected static field. It acts
    ''' only while ImageLoaded is True and an item is selected in lbAssignedNonCode.
    ''' </summary>
    Private Sub SaveFieldValue()

        If Me.ImageLoaded Then

            If Me.lbAssignedNonCode.SelectedItem Is Nothing Then
                Return
            End If

            Dim iNewField As Routines.FieldDescriptor = DirectCast(Me.lbAssignedNonCode.SelectedItem, Routines.FieldDescriptor)
            Dim asImage As String

            Select Case iNewField.DataType
                Case Routines.FieldDescriptor.FieldDataTypes.Text

                    ' Empty editor text is stored as a Nothing caption rather than as an empty
                    ' string.
                    If Me.textBoxEditText.Text Is Nothing OrElse Me.textBoxEditText.Text.Length = 0 OrElse Me.textBoxEditText.Text = "" Then
                        iNewField.Caption = Nothing

                    ElseIf Me.textBoxEditText.Text <> "" Then

                        iNewField.Caption = Me.textBoxEditText.Text

                    End If

                Case Routines.FieldDescriptor.FieldDataTypes.BarCode

                    If Me.barcodeEditText.Text Is Nothing OrElse Me.barcodeEditText.Text.Length = 0 OrElse Me.barcodeEditText.Text = "" Then
                        iNewField.Caption = Nothing

                    ElseIf Me.barcodeEditText.Text <> "" Then

                        iNewField.Caption = Me.barcodeEditText.Text

                    End If

                Case Routines.FieldDescriptor.FieldDataTypes.Image

                    If Me.sbImage.Tag IsNot Nothing Then

                        asImage = CStr(Me.sbImage.Tag)
                        ' Only the file name part of the path in sbImage.Tag is kept, so
                        ' "C:\pics\logo.png" becomes "logo.png". A Tag of Nothing stores a Nothing
                        ' caption.
                        iNewField.Caption = New FileInfo(asImage).Name

                    Else

                        iNewField.Caption = Nothing
                    End If

            End Select

            ' ImageLoaded is cleared before the write-back, so another call without new input does
            ' nothing.
            Me.ImageLoaded = False

            Dim iOldField As Routines.FieldDescriptor = DirectCast(Me.lbAssignedNonCode.SelectedItem, Routines.FieldDescriptor)

            ' The list entry is replaced only when the caption differs from the one currently held
            ' by the list.
            If iOldField.Caption <> iNewField.Caption Then

                Me.lbAssignedNonCode.Items(Me.lbAssignedNonCode.SelectedIndex) = iNewField

            End If

            ' DataChanged is set even when the caption was equal and nothing was replaced.
            Me.DataChanged = True

        End If

    End Sub


#End Region

#Region "Control Manipulations"

    ''' <summary>
    ''' Resets all three editors to empty and hides both panel groups.
    ''' </summary>
    Private Sub ClearFieldInputs()

        Me.textBoxEditText.Text = ""
        Me.barcodeEditText.Text = ""

        If Me.sbImage.Image IsNot Nothing Then

            ' The bitmap is disposed before the reference is cleared, as in RefreshFieldPanels.
            Me.sbImage.Image.Dispose()

        End If

        Me.sbImage.Image = Nothing
        ' Clearing Tag means SaveFieldValue would store a Nothing caption for an image field.
        Me.sbImage.Tag = Nothing
        Me.splitImageBoxes.Visible = False
        Me.splitImageText.Visible = False

    End Sub

#End Region

End Class
