' Fills the professionals grid of the case associate windows with the parties of the associate
' type focused in a types grid, and handles those windows' contacts, other types and other
' details. Each party load reads the grid's first sort column and direction and the search bar
' text. It passes these with the type code to Associates.LoadAssociateParties, and the loads
' differ only in the row limit and in what they do with the table that comes back. The other-type
' entry runs in order: AddCaseType or EditType sets the caller's EditCaseType and msOtherType and
' shows the entry, then InsertType reads those values back to add or rewrite a row in the caller's
' table. InsertType or CloseTypeEntry then hides the entry. The loading, deleting, inserting and
' exporting routines log exceptions through Application.LogHandledError instead of raising them.
Imports System.Data.OleDb

''' <summary>
''' Holds only shared members. Callers pass in their own grids, tables and controls, so the class
''' keeps no per-window state apart from mnMaxGrid.
''' </summary>
Public Class CaseAssociatesShared

    ''' <summary>
    ''' This is the shared default row limit for LoadAddProfessionalGrid.
    ''' Changing it affects every caller.
    ''' </summary>
    Public Shared mnMaxGrid As Integer = 200

#Region "Helper"

    ''' <summary>
    ''' Loads the parties for the focused associate type using the shared mnMaxGrid limit and passes
    ''' sMustIncludeContact through. The result is bound to the grid and also handed back to the
    ''' caller through dtParties.
    ''' </summary>
    Public Shared Sub LoadAddProfessionalGrid(ByVal lstAssociateTypes As DevExpress.Xpf.Grid.GridControl, ByVal gParties As DevExpress.Xpf.Grid.GridControl, ByVal gParties_Search As GridSearchBar, ByRef dtParties As DataTable, sRetired As String, sMustIncludeContact As String)
        Try
            ' Defaults to CODE ascending when the grid has no sort. Only SortInfo(0) is read, so a
            ' grid sorted on NAME descending and then on CODE gives "NAME" and "DESC".
            Dim sOrderBy As String = "CODE"
            Dim sAscDesc As String = "ASC"
            If gParties.SortInfo.Count > 0 Then
                Dim sortInfo As DevExpress.Xpf.Grid.GridSortInfo = gParties.SortInfo(0)
                sOrderBy = sortInfo.FieldName
                If sortInfo.SortOrder = ComponentModel.ListSortDirection.Descending Then
                    sAscDesc = "DESC"
                End If
            End If

            Dim sAssociateCode As String = ""
            ' The type code comes from the CODE cell of the types grid's focused row, trimmed.
            ' When there is no value, the parties grid is cleared and dtParties keeps whatever the
            ' caller passed in.
            If Not IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
                sAssociateCode = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString.Trim

                ' The search bar's text is passed untrimmed, along with the retired flag, and
                ' mnMaxGrid goes in as the limit.
                dtParties = Associates.LoadAssociateParties(sOrderBy, sAscDesc, sAssociateCode, gParties_Search.txtSearch.Text, sRetired, sMustIncludeContact, mnMaxGrid)

                gParties.ItemsSource = dtParties
            Else
                gParties.ItemsSource = Nothing
            End If

            ' Each column has its own Try, so one failure still leaves the other columns
            ' unfocusable and named from their FieldName through Globals.MakeFieldNameValid.
            For Each objGridColumn As DevExpress.Xpf.Grid.GridColumn In gParties.Columns
                Try
                    objGridColumn.AllowFocus = False
                    objGridColumn.Name = Globals.MakeFieldNameValid(objGridColumn.FieldName)
                Catch
                    ' Do nothing... just keep on chugging...
                End Try
            Next

            '' Eliminate main form KeyDown errors
            gParties.CurrentItem = Nothing
            ' Pointing CurrentColumn at the first column and then clearing it leaves the grid with
            ' no current item, column or selection. A grid with no columns throws here, the outer
            ' Catch logs it, and the SelectedItem reset below is skipped.
            gParties.CurrentColumn = gParties.Columns(0)
            gParties.CurrentColumn = Nothing
            gParties.SelectedItem = Nothing
        Catch ex As Exception
            ' Errors are logged and not rethrown, so a failed load leaves the grid as the steps
            ' before the failure set it.
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Supply max grid limit.
    ''' </summary>
    Public Shared Sub LoadAddProfessionalGrid2(ByVal lstAssociateTypes As DevExpress.Xpf.Grid.GridControl, ByVal gParties As DevExpress.Xpf.Grid.GridControl, ByVal gParties_Search As GridSearchBar, ByRef dtParties As DataTable, sRetired As String, nMaxGrid As Integer)
        ' Same steps as LoadAddProfessionalGrid, except that the caller sets the limit in nMaxGrid
        ' and an empty string always goes in the must-include-contact position.
        Try
            Dim sOrderBy As String = "CODE"
            Dim sAscDesc As String = "ASC"
            If gParties.SortInfo.Count > 0 Then
                Dim sortInfo As DevExpress.Xpf.Grid.GridSortInfo = gParties.SortInfo(0)
                sOrderBy = sortInfo.FieldName
                If sortInfo.SortOrder = ComponentModel.ListSortDirection.Descending Then
                    sAscDesc = "DESC"
                End If
            End If

            Dim sAssociateCode As String = ""
            If Not IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
                sAssociateCode = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString.Trim

                ' With nMaxGrid 50 this load is capped at 50 rows, where LoadAddProfessionalGrid
                ' would use mnMaxGrid (200 unless changed).
                dtParties = Associates.LoadAssociateParties(sOrderBy, sAscDesc, sAssociateCode, gParties_Search.txtSearch.Text, sRetired, String.Empty, nMaxGrid)

                gParties.ItemsSource = dtParties
            Else
                gParties.ItemsSource = Nothing
            End If

            For Each objGridColumn As DevExpress.Xpf.Grid.GridColumn In gParties.Columns
                Try
                    objGridColumn.AllowFocus = False
                    objGridColumn.Name = Globals.MakeFieldNameValid(objGridColumn.FieldName)
                Catch
                    ' Do nothing... just keep on chugging...
                End Try
            Next

            '' Eliminate main form KeyDown errors
            gParties.CurrentItem = Nothing
            gParties.CurrentColumn = gParties.Columns(0)
            gParties.CurrentColumn = Nothing
            gParties.SelectedItem = Nothing
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs LoadAddProfessionalGrid2 with 999999 as the limit, far above the 200 default; the grid
    ''' handling is otherwise identical.
    ''' </summary>
    Public Shared Sub LoadAddProfessionalGridFull(ByVal lstAssociateTypes As DevExpress.Xpf.Grid.GridControl, ByVal gParties As DevExpress.Xpf.Grid.GridControl, ByVal gParties_Search As GridSearchBar, ByRef dtParties As DataTable, sRetired As String)
        LoadAddProfessionalGrid2(lstAssociateTypes, gParties, gParties_Search, dtParties, sRetired, 999999)
    End Sub

    ''' <summary>
    ''' Runs the same query as LoadAddProfessionalGridFull but returns the table instead of binding
    ''' it. The grid, its columns and dtParties are left untouched; the grid is read only for its
    ''' sort.
    ''' </summary>
    Public Shared Function GetFullDataset(ByVal lstAssociateTypes As DevExpress.Xpf.Grid.GridControl, ByVal gParties As DevExpress.Xpf.Grid.GridControl,
                                          ByVal gParties_Search As GridSearchBar, sRetired As String) As System.Data.DataTable
        Try
            Dim sOrderBy As String = "CODE"
            Dim sAscDesc As String = "ASC"
            If gParties.SortInfo.Count > 0 Then
                Dim sortInfo As DevExpress.Xpf.Grid.GridSortInfo = gParties.SortInfo(0)
                sOrderBy = sortInfo.FieldName
                If sortInfo.SortOrder = ComponentModel.ListSortDirection.Descending Then
                    sAscDesc = "DESC"
                End If
            End If

            Dim sAssociateCode As String = ""
            If Not IsNothing(lstAssociateTypes.GetFocusedRowCellValue("CODE")) Then
                sAssociateCode = lstAssociateTypes.GetFocusedRowCellValue("CODE").ToString.Trim
                ' Nothing is returned both when no type row is focused and when the load throws,
                ' so callers cannot tell the two cases apart from the result.
                Return Associates.LoadAssociateParties(sOrderBy, sAscDesc, sAssociateCode, gParties_Search.txtSearch.Text, sRetired, String.Empty, 999999)
            Else
                Return Nothing
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
            Return Nothing
        End Try
    End Function

#Region "Contacts, other types and other details (the case associate and professional windows)"

    ''' <summary>The focused contact of an associate's contacts grid, or Nothing.</summary>
    Public Shared Function FocusedContact(ByVal gvCaseContact As DevExpress.Xpf.Grid.GridControl) As DataRow
        ' The empty check comes first, so the focused row is never requested from an empty grid. A
        ' focused row that isn't a DataRowView also gives Nothing.
        If gvCaseContact.VisibleRowCount = 0 Then Return Nothing
        Dim oRow As DataRowView = TryCast(gvCaseContact.GetFocusedRow, DataRowView)
        Return If(oRow Is Nothing, Nothing, oRow.Row)
    End Function

    ''' <summary>A new, empty contact row (KEYID 0 until saved) in the window's contacts table, focused for typing in.</summary>
    Public Shared Sub AddContact(ByVal gvCaseContact As DevExpress.Xpf.Grid.GridControl, ByVal dtContacts As DataTable)
        ' KEYID 0 is what DeleteContact reads as not yet saved, so removing a new contact never
        ' reaches the database.
        Dim oRow As DataRow = dtContacts.NewRow
        oRow("KEYID") = 0
        dtContacts.Rows.Add(oRow)
        ' VisibleRowCount - 1 is the handle of the last visible row. With 3 rows visible before
        ' the add, handle 3 is focused once the new row shows as the fourth.
        gvCaseContact.View.FocusedRowHandle = gvCaseContact.VisibleRowCount - 1
        ' EditContact opens editing on whatever row is focused after this step.
        EditContact(gvCaseContact)
    End Sub

    ''' <summary>The contacts grid takes the typing for the focused contact.</summary>
    Public Shared Sub EditContact(ByVal gvCaseContact As DevExpress.Xpf.Grid.GridControl)
        ' With no focused contact, editing stays as it was; none of these methods sets
        ' AllowEditing back to False.
        If FocusedContact(gvCaseContact) Is Nothing Then Exit Sub
        gvCaseContact.View.AllowEditing = True
        gvCaseContact.View.Focus()
    End Sub

    ''' <summary>Removes the focused contact; a saved one is deleted from the associate too. True when one was removed.</summary>
    Public Shared Function DeleteContact(ByVal gvCaseContact As DevExpress.Xpf.Grid.GridControl, ByVal sNameCode As String) As Boolean
        ' A KEYID above zero marks a saved contact. DBNull or 0 (as AddContact sets) means the
        ' contact exists only in the window's table, so only the local row is removed.
        Dim oRow As DataRow = FocusedContact(gvCaseContact)
        If oRow Is Nothing Then Return False
        Try
            If Not IsDBNull(oRow("KEYID")) AndAlso CInt(oRow("KEYID")) > 0 Then
                Dim oParams() As OleDbParameter = {New OleDbParameter("@NameCode", sNameCode), New OleDbParameter("@Id", oRow("KEYID"))}
                ' The result of ExecuteNonQuery is not checked, so a delete that matches no
                ' database row still goes on to remove the local row.
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteCaseContact"), oParams, True)
            End If
            Dim dtContacts As DataTable = oRow.Table
            ' Delete followed by AcceptChanges takes the row out of the table at once instead of
            ' leaving it in the Deleted state. It also commits every other pending change in the
            ' table, so afterwards no row there reports itself as added or modified.
            oRow.Delete()
            dtContacts.AcceptChanges()
            Return True
        Catch ex As Exception
            ' After an exception the local row may still be in place, and False is returned.
            Application.LogHandledError(ex)
        End Try
        Return False
    End Function

    ''' <summary>
    ''' Shows the overlay and the header with the given text and puts keyboard focus in the type
    ''' combo. AddCaseType and EditType differ only in what they set before calling it.
    ''' </summary>
    Private Shared Sub ShowTypeEntry(ByVal sHeader As String, ByVal cmbOtherType As DevExpress.Xpf.Editors.ComboBoxEdit, ByVal lbOtherTypeHeaderLabel As TextBlock, ByVal gdBackground As Grid, ByVal lbOtherTypeHeader As Grid)
        lbOtherTypeHeaderLabel.Text = sHeader
        gdBackground.Visibility = Visibility.Visible
        lbOtherTypeHeader.Visibility = Visibility.Visible
        cmbOtherType.Focus()
    End Sub

    ''' <summary>The other-type entry, for a new type.</summary>
    Public Shared Sub AddCaseType(ByRef EditCaseType As Integer, ByRef msOtherType As String, ByVal cmbOtherType As DevExpress.Xpf.Editors.ComboBoxEdit,
                                  ByVal lbOtherTypeHeaderLabel As TextBlock, ByVal gdBackground As Grid, ByVal lbOtherTypeHeader As Grid)
        ' EditCaseType 0 tells InsertType to add a new row. msOtherType is cleared because there
        ' is no existing code to look up.
        EditCaseType = 0
        msOtherType = String.Empty
        cmbOtherType.EditValue = Nothing
        ShowTypeEntry(ResCode.GetResourceString("AddOtherTypes"), cmbOtherType, lbOtherTypeHeaderLabel, gdBackground, lbOtherTypeHeader)
    End Sub

    ''' <summary>The other-type entry for the focused other type, unless it is used in a case.</summary>
    Public Shared Sub EditType(ByVal gvOtherTypes As DevExpress.Xpf.Grid.GridControl, ByRef EditCaseType As Integer, ByRef msOtherType As String, ByVal cmbOtherType As DevExpress.Xpf.Editors.ComboBoxEdit,
                               ByVal lbOtherTypeHeaderLabel As TextBlock, ByVal gdBackground As Grid, ByVal lbOtherTypeHeader As Grid)
        Dim oRow As DataRowView = TryCast(gvOtherTypes.SelectedItem, DataRowView)
        ' Only an exact "N" in UsedInCase allows editing, so a blank value also blocks it.
        If oRow Is Nothing OrElse oRow("UsedInCase").ToString <> "N" Then Exit Sub
        ' EditCaseType 1 and the original TYPECODE in msOtherType are what InsertType uses to find
        ' and rewrite this row.
        EditCaseType = 1
        msOtherType = oRow("TYPECODE").ToString
        cmbOtherType.EditValue = msOtherType
        ShowTypeEntry(ResCode.GetResourceString("ChangeOtherTypes"), cmbOtherType, lbOtherTypeHeaderLabel, gdBackground, lbOtherTypeHeader)
    End Sub

    ''' <summary>
    ''' Removes the focused other type, unless it is used in a case; a saved associate's is deleted
    ''' from the database too. True when it was removed.
    ''' </summary>
    Public Shared Function DeleteType(ByVal gvOtherTypes As DevExpress.Xpf.Grid.GridControl, ByVal dtOtherCaseType As DataTable, ByVal bSaved As Boolean, ByVal sNameCode As String) As Boolean
        Dim oRow As DataRowView = TryCast(gvOtherTypes.SelectedItem, DataRowView)
        ' Same "N" rule as EditType, so a type marked otherwise is left alone and False is
        ' returned.
        If oRow Is Nothing OrElse oRow("UsedInCase").ToString <> "N" Then Return False
        Try
            ' For an associate not yet saved, the type lives only in dtOtherCaseType, so only the
            ' local rows are removed.
            If bSaved Then
                Dim oParams() As OleDbParameter = {New OleDbParameter("@NameCode", sNameCode), New OleDbParameter("@TypeCode", oRow("TYPECODE").ToString)}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteAssociateOtherType"), oParams, True)
            End If
            ' Quotes are doubled for the DataTable filter syntax, so a code A'B becomes TYPECODE =
            ' 'A''B'. Every matching row is removed, not just the selected one.
            For Each oType As DataRow In dtOtherCaseType.Select("TYPECODE = '" & oRow("TYPECODE").ToString.Replace("'", "''") & "'")
                dtOtherCaseType.Rows.Remove(oType)
            Next
            ' Rebinding to the DefaultView is what makes the grid show the removal.
            gvOtherTypes.ItemsSource = dtOtherCaseType.DefaultView
            Return True
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return False
    End Function

    Public Shared Sub SetOtherTypeButtons(ByVal gvOtherTypes As DevExpress.Xpf.Grid.GridControl, ByVal cmbType As DevExpress.Xpf.Grid.LookUp.LookUpEdit,
                                          ByVal dpEditType As Grid, ByVal dpDeleteType As Grid, ByVal bbChange As DevExpress.Xpf.Bars.BarButtonItem, ByVal bbDelete As DevExpress.Xpf.Bars.BarButtonItem)
        ' Everything is first hidden and disabled, each control guarded against Nothing, so any
        ' case that does not reach the inner branch leaves them all off.
        If dpEditType IsNot Nothing Then
            dpEditType.Visibility = Visibility.Hidden
        End If
        If dpDeleteType IsNot Nothing Then
            dpDeleteType.Visibility = Visibility.Hidden
        End If
        If bbChange IsNot Nothing Then
            bbChange.IsEnabled = False
        End If
        If bbDelete IsNot Nothing Then
            bbDelete.IsEnabled = False
        End If
        If gvOtherTypes IsNot Nothing Then
            If gvOtherTypes.SelectedItems IsNot Nothing Then
                ' Only a single selected row can enable the buttons; zero or several selected rows
                ' leave them off.
                If gvOtherTypes.SelectedItems.Count = 1 Then
                    Dim selecteditem = gvOtherTypes.SelectedItems
                    Dim rowview As System.Data.DataRowView = Nothing
                    Try
                        ' An item that throws or isn't a DataRowView ends as Nothing and leaves
                        ' the buttons off.
                        rowview = TryCast(gvOtherTypes.SelectedItems(0), DataRowView)
                    Catch
                    End Try
                    If rowview IsNot Nothing Then
                        ' A row whose TYPECODE equals cmbType's value keeps the buttons off. For
                        ' example, with cmbType on EXPERT, the EXPERT row cannot be changed or
                        ' deleted here.
                        If rowview("TYPECODE").ToString <> cmbType.EditValue Then
                            ' From here the four controls are set without checks, so a caller
                            ' reaching this branch must pass all of them.
                            If rowview("UsedInCase").ToString = "N" Then
                                dpEditType.Visibility = Visibility.Visible
                                dpDeleteType.Visibility = Visibility.Visible
                                bbChange.IsEnabled = True
                                bbDelete.IsEnabled = True
                            Else
                                dpEditType.Visibility = Visibility.Hidden
                                dpDeleteType.Visibility = Visibility.Hidden
                                bbChange.IsEnabled = False
                                bbDelete.IsEnabled = False
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub

    ''' <summary>The other-type entry's Update: a new type added to the list, or the one being changed rewritten.</summary>
    Public Shared Sub InsertType(ByVal oOwner As Window, ByVal cmbOtherType As DevExpress.Xpf.Editors.ComboBoxEdit, ByVal dtOtherCaseType As DataTable, ByVal EditCaseType As Integer,
                                 ByVal msOtherType As String, ByVal sNameCode As String, ByVal gvOtherTypes As DevExpress.Xpf.Grid.GridControl, ByVal dpAddTypes As Grid,
                                 ByVal dpEditType As Grid, ByVal dpDeleteType As Grid, ByVal lbOtherTypeHeaderLabel As TextBlock, ByVal gdBackground As Grid, ByVal lbOtherTypeHeader As Grid)
        Try
            ' A blank EditValue stops here with ValidateType's warning and leaves the entry open,
            ' because the hiding at the end is inside this If.
            If ValidateType(oOwner, cmbOtherType) Then
                Dim sInsertedRec As String = String.Empty
                ' The output parameter, sized to 50 characters, carries the query's result; the
                ' return value of ExecuteScalar is not used.
                Dim OutPutCaseAsociateContactParam As New OleDbParameter("@Result", "")

                Dim OutPutCaseAsociateContactParams() As OleDbParameter = {New OleDbParameter("@TypeCode", cmbOtherType.EditValue.ToString.Trim),
                                                                           OutPutCaseAsociateContactParam}
                OutPutCaseAsociateContactParam.Direction = ParameterDirection.Output
                OutPutCaseAsociateContactParam.Size = 50

                DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("OtherTypeDescription"), OutPutCaseAsociateContactParams, True)

                ' In the edit branch this value becomes the row's SEARCHCODE; the add branch does
                ' not use it.
                sInsertedRec = OutPutCaseAsociateContactParam.Value.ToString

                If EditCaseType = 1 Then
                    Try
                        ' Every column is made writable and TYPECODE is widened to 100 characters
                        ' before the rewrite, so column settings the loaded table may carry do not
                        ' refuse the new value.
                        For Each columnn As DataColumn In dtOtherCaseType.Columns
                            columnn.ReadOnly = False
                        Next
                        dtOtherCaseType.Columns("TYPECODE").MaxLength = 100

                        ' msOtherType holds the code as it was when EditType ran, so this finds
                        ' the row being changed even though the combo now holds the new code.
                        Dim rowsToErase As System.Data.DataRow() = dtOtherCaseType.Select("TYPECODE = '" & msOtherType.Replace("'", "''") & "'")
                        '改了用户的习惯输入方法,所以改这里的程序，应该检测插入时，所输入的类型是不是已经存在，
                        Dim strSource As String = "TYPECODE = '" & cmbOtherType.Text.Replace("'", "''") & "'"
                        Dim rows() As System.Data.DataRow = dtOtherCaseType.Select(strSource)
                        '如果找不到先前的条件,意味着这是没有修改过类型或者与先前输入的类型不一致,这样可以检测重复型的
                        If rows.Length = 0 Or rowsToErase(0)("TYPECODE") = If(rows.Length = 0, "0", rows(0)("TYPECODE")) Then
                            rowsToErase(0)("TYPECODE") = cmbOtherType.EditValue
                            rowsToErase(0)("SEARCHCODE") = sInsertedRec
                            cmbOtherType.Text = String.Empty


                            dpAddTypes.Visibility = Visibility.Visible
                            dpEditType.Visibility = Visibility.Visible
                            dpDeleteType.Visibility = Visibility.Visible
                            lbOtherTypeHeaderLabel.Text = ResCode.GetResourceString("AddOtherTypes")
                            ' Rebinding the DefaultView refreshes the grid after the in-place
                            ' change.
                            gvOtherTypes.ItemsSource = dtOtherCaseType.DefaultView
                        Else '如果已知与先前输入的类型一致,那么不提示已知重复,只提示不能输入相同类型

                            Dim MBButtons As New List(Of String)
                            MBButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                            Globals.ShowMessage(oOwner, ResCode.GetResourceString("DuplicateNotAllowed"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, MBButtons, Nothing, 1)
                        End If

                    Catch ex As Exception
                        Application.LogHandledError(ex)
                    End Try
                Else
                    lbOtherTypeHeaderLabel.Text = ResCode.GetResourceString("AddOtherTypes")
                    ' Duplicates are found by the combo's display Text, with quotes doubled for
                    ' the filter syntax.
                    Dim rowstocheck As System.Data.DataRow() = dtOtherCaseType.Select("TYPECODE = '" & cmbOtherType.Text.Replace("'", "''") & "'")

                    'Check if types is not null
                    If cmbOtherType.Text <> "" Then
                        If rowstocheck.Length = 0 Then
                            ' Values go in by column position, so dtOtherCaseType's columns must
                            ' stay in this order. The trailing "N" marks the new type as not in
                            ' use, which lets EditType, DeleteType and SetOtherTypeButtons act on
                            ' it.
                            dtOtherCaseType.Rows.Add(sNameCode, cmbOtherType.EditValue, cmbOtherType.EditValue, cmbOtherType.Text, "N")
                            ' When rows are already shown, the grid is bound to a merged copy, so
                            ' later changes to dtOtherCaseType reach the grid only when it is
                            ' rebound, as DeleteType and the edit branch do. An empty grid is
                            ' bound to the table itself.
                            Dim newTable As New DataTable
                            If gvOtherTypes.VisibleRowCount > 0 Then
                                newTable.Merge(dtOtherCaseType)
                                gvOtherTypes.ItemsSource = newTable
                            Else
                                gvOtherTypes.ItemsSource = dtOtherCaseType
                            End If
                        Else
                            Dim MBButtons As New List(Of String)
                            MBButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                            Globals.ShowMessage(oOwner, ResCode.GetResourceString("DuplicateNotAllowed"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, MBButtons, Nothing, 1)
                        End If
                    Else
                        Dim MBButtons As New List(Of String)
                        MBButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                        Globals.ShowMessage(oOwner, ResCode.GetResourceString("SelectCase", Globals.CaseLabel), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, MBButtons, Nothing, 1)
                    End If
                End If
                ' The entry closes after an add, a rewrite or a duplicate warning alike, so after
                ' a duplicate the user must open it again.
                gdBackground.Visibility = Visibility.Hidden
                lbOtherTypeHeader.Visibility = Visibility.Hidden
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>The other-type entry's Close.</summary>
    Public Shared Sub CloseTypeEntry(ByVal gdBackground As Grid, ByVal lbOtherTypeHeader As Grid)
        ' Hides the overlay only. EditCaseType, msOtherType and the combo keep their values until
        ' AddCaseType or EditType runs again.
        gdBackground.Visibility = Visibility.Hidden
        lbOtherTypeHeader.Visibility = Visibility.Hidden
    End Sub

    Private Shared Function ValidateType(ByVal oOwner As Window, ByVal cmbOtherType As DevExpress.Xpf.Editors.ComboBoxEdit) As Boolean
        ' Input made only of spaces counts as empty because of the Trim.
        If cmbOtherType.EditValue Is Nothing OrElse cmbOtherType.EditValue.ToString.Trim = String.Empty Then
            Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
            Globals.ShowMessage(oOwner, ResCode.GetResourceString("DocumentAssociateType"), ResCode.GetResourceString("CaseAssociate", Globals.CaseLabel, Globals.AssociateLabel), MessageDialog.IconType.Warning, lstButtons, Nothing, 1)
            Return False
        End If
        Return True
    End Function

    ''' <summary>A field picked for the associate, then its value (AUD: fields). True once the dialogs have run.</summary>
    Public Shared Function AddUDF(ByVal oOwner As Window, ByVal sNameCode As String, ByVal sCaseCode As String) As Boolean
        ' A blank or whitespace name code returns False before any dialog opens. A cancelled pick
        ' or an empty FieldName skips the value dialog but still returns True.
        If sNameCode.Trim = String.Empty Then Return False
        Dim oAdd As New AssociateOtherDetailAddWindow(sNameCode) With {.Owner = oOwner}
        If oAdd.ShowDialog() = True AndAlso oAdd.FieldName <> String.Empty Then
            ' "AUD:" is the same prefix that DeleteUDF passes, so values added here are the ones
            ' it can delete.
            Dim oValue As New AssociateOtherDetailDialog(sNameCode, "AUD:", oAdd.FieldName, sCaseCode) With {.Owner = oOwner}
            oValue.ShowDialog()
        End If
        Return True
    End Function

    ''' <summary>The focused other detail's value. True once its dialog has run.</summary>
    Public Shared Function EditUDF(ByVal oOwner As Window, ByVal gcOtherDetails As DevExpress.Xpf.Grid.GridControl, ByVal sNameCode As String, ByVal sCaseCode As String) As Boolean
        If gcOtherDetails.VisibleRowCount = 0 Then Return False
        ' A focused row without a FIELDNAME value returns False without opening the dialog.
        Dim oField As Object = gcOtherDetails.GetFocusedRowCellValue("FIELDNAME")
        If oField Is Nothing Then Return False
        Dim oValue As New AssociateOtherDetailDialog(sNameCode, "AUD:", oField.ToString.Trim, sCaseCode) With {.Owner = oOwner}
        oValue.ShowDialog()
        Return True
    End Function

    ''' <summary>Deletes the focused other detail, once confirmed. True when the delete was sent.</summary>
    Public Shared Function DeleteUDF(ByVal oOwner As Window, ByVal gcOtherDetails As DevExpress.Xpf.Grid.GridControl, ByVal sNameCode As String) As Boolean
        If gcOtherDetails.VisibleRowCount = 0 Then Return False
        Dim oField As Object = gcOtherDetails.GetFocusedRowCellValue("FIELDNAME")
        If oField Is Nothing Then Return False
        Dim lstButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}
        ' The buttons are Yes then No, and only a result of 1 goes on to the delete; any other
        ' result returns False.
        If Globals.ShowMessage(oOwner, ResCode.GetResourceString("ConfirmDelete"), ResCode.GetResourceString("OtherCaseDetails", Globals.AssociateLabel), MessageDialog.IconType.Question, lstButtons, Nothing, 2) <> 1 Then Return False
        Try
            Dim oParams() As OleDbParameter = {New OleDbParameter("@NAMECODE", sNameCode),
                                               New OleDbParameter("@FILEPREFIX", "AUD:"),
                                               New OleDbParameter("@FIELDNAME", oField.ToString.Trim)}
            ' True is returned once the delete has been attempted, whether or not it threw.
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteAssociateUDF"), oParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return True
    End Function

    ''' <summary>Exports the other details: 0 PDF, 1 text, 2 RTF, 3 Excel.</summary>
    Public Shared Sub SaveFile(ByVal tvOtherDetails As DevExpress.Xpf.Grid.TableView, ByVal nFileType As Integer)
        Try
            Dim oSave As New System.Windows.Forms.SaveFileDialog With {.RestoreDirectory = True}
            ' The array index selects the filter, so an nFileType outside 0 to 3 throws here and
            ' is logged before any dialog opens. Type 3 offers two filters, one for .xls and one
            ' for .xlsx.
            oSave.Filter = {"PDF Files|*.pdf", "TEXT Files|*.txt", "RTF Files|*.rtf", "Excel File|*.xls|Excel File|*.xlsx"}(nFileType)
            If oSave.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
            Select Case nFileType
                Case 0 : tvOtherDetails.ExportToPdf(oSave.FileName)
                Case 1 : tvOtherDetails.ExportToText(oSave.FileName)
                ' RTF is exported through a PrintableControlLink built on the view rather than
                ' through a method on the view.
                Case 2 : Call New DevExpress.Xpf.Printing.PrintableControlLink(tvOtherDetails).ExportToRtf(oSave.FileName)
                Case 3
                    ' The chosen name's extension picks the format, compared ignoring case, so
                    ' report.XLS gets ExportToXls and any other name gets ExportToXlsx.
                    If oSave.FileName.EndsWith(".xls", StringComparison.OrdinalIgnoreCase) Then
                        tvOtherDetails.ExportToXls(oSave.FileName)
                    Else
                        tvOtherDetails.ExportToXlsx(oSave.FileName)
                    End If
            End Select
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

End Class
