' Manages the client "other details" part of the Know Your Client tab. It loads the current
' client's detail rows into the gvOtherCaseDetails grid and moves the selection one row at a time.
' It opens windows to add or edit details, emails the focused contact and deletes contacts after a
' confirmation prompt. It also writes answers from the generated controls in DynamicLayout back to
' the database, keyed by the client code of the current matter. PageLoadData must run before the
' navigation and edit methods, because they read the grid it binds; EditOtherCaseDetails later
' overwrites the dtOtherCaseDetails field.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.LayoutControl
Imports KHNetworkSecurity

Partial Public Class KnowYourClientTab
    Inherits UserControl

    ''' <summary>
    ''' Does nothing unless the contact grid has visible rows and at least one selected item;
    ''' deletion goes ahead only when the confirmation dialog returns 1.
    ''' </summary>
    Private Sub btnDeleteClientContact_Click(sender As Object, e As RoutedEventArgs) Handles btnDeleteClientContact.Click
        If Me.gcOtherDetails.VisibleRowCount <> 0 AndAlso Me.gcOtherDetails.SelectedItems.Count > 0 Then
            Dim Buttons As New List(Of String)
            Buttons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            Buttons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

            Dim i As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteMsg"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, Buttons, Nothing, 1)
            If i = 1 Then
                DeleteOtherContactDetails()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Convert.ToString turns an empty cell into an empty string, so Trim cannot fail on a missing
    ''' address. The processor gets an empty document list and sends to the focused row's address.
    ''' </summary>
    Private Sub bMailClientContact_ItemClick(sender As Object, e As RoutedEventArgs) Handles bMailClientContact.Click
        Dim sendTo As String = Convert.ToString(gcOtherDetails.GetFocusedRowCellValue("EmailAddress")).Trim()
        Dim docProcessor As New DocumentProcessor With {.Documents = New List(Of NSDocItem),
                       .OverrideSendTo = sendTo}
        docProcessor.DocumentEmail()
        docProcessor.Dispose()
    End Sub
    ''' <summary>
    ''' Replaces dtOtherCaseDetails with a fresh fetch for the current client code, rebinds the grid
    ''' and selects row 0, which the navigation and edit methods below then start from.
    ''' </summary>
    Public Sub PageLoadData()
        Dim params() As System.Data.OleDb.OleDbParameter = {New OleDbParameter("@clientCode", Globals.oMainWindow.moCurrentMatter.ClientCode)}
        dtOtherCaseDetails = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("ClientOtherDetailsFetchMainGrid"), params)
        gvOtherCaseDetails.ItemsSource = dtOtherCaseDetails
        gvOtherCaseDetails.SelectItem(0)
    End Sub
    ''' <summary>
    ''' Moves the selection down one row, starting from the last selected row handle.
    ''' </summary>
    Public Sub ShowNextDocument()
        Dim intSelectedRowCount As Integer
        If gvOtherCaseDetails.SelectedItems.Count = 0 Then
            ' With nothing selected, the start is -1, so the step below lands on row 0.
            intSelectedRowCount = -1

        Else
            ' With handles 1 and 4 selected, the start is 4.
            intSelectedRowCount = gvOtherCaseDetails.GetSelectedRowHandles(gvOtherCaseDetails.GetSelectedRowHandles.Count - 1)
        End If

        Dim intRowCount As Integer = 0
        ' If VisibleRowCount cannot be read, the count stays 0, so the test below stops any move.
        Try
            intRowCount = gvOtherCaseDetails.VisibleRowCount

        Catch
        End Try


        ' Stays put on the last row: with 5 rows and handle 4 selected, 4 >= 4 is true; with
        ' handle 2 the next selected row is 3.
        If intSelectedRowCount >= intRowCount - 1 Then

        Else
            intSelectedRowCount += 1
            ' Clears every selected item first so that only the new row remains selected.
            While gvOtherCaseDetails.SelectedItems.Count > 0
                gvOtherCaseDetails.SelectedItems.Remove(Me.gvOtherCaseDetails.SelectedItems(0))
            End While


            gvOtherCaseDetails.SelectItem(intSelectedRowCount)
            ' Focusing the view and setting FocusedRowHandle keeps the focused row in step with
            ' the selected one.
            gvOtherCaseDetails.View.Focus()
            gvOtherCaseDetails.View.FocusedRowHandle = intSelectedRowCount
            intSelectedRowCount = Nothing
            intRowCount = Nothing

        End If
    End Sub
    ''' <summary>
    ''' Mirror of ShowNextDocument that moves up one row.
    ''' </summary>
    Public Sub ShowPreviousDocument()
        Dim intSelectedRowCount As Integer
        If gvOtherCaseDetails.SelectedItems.Count = 0 Then
            ' With nothing selected, the start is 1, so the step below lands on row 0.
            intSelectedRowCount = 1

        Else
            intSelectedRowCount = gvOtherCaseDetails.GetSelectedRowHandles(gvOtherCaseDetails.GetSelectedRowHandles.Count - 1)
        End If

        Dim intRowCount As Integer = 0
        Try
            intRowCount = gvOtherCaseDetails.VisibleRowCount

        Catch
        End Try


        ' No move for an empty grid or when row 0 or above is not available; for example handle 3
        ' becomes 2, but handle 0 stays.
        If intRowCount = 0 Then

        ElseIf intSelectedRowCount <= 0 Then

        Else

            intSelectedRowCount -= 1
            While gvOtherCaseDetails.SelectedItems.Count > 0
                gvOtherCaseDetails.SelectedItems.Remove(Me.gvOtherCaseDetails.SelectedItems(0))
            End While


            gvOtherCaseDetails.SelectItem(intSelectedRowCount)
            gvOtherCaseDetails.View.Focus()
            gvOtherCaseDetails.View.FocusedRowHandle = intSelectedRowCount
            intSelectedRowCount = Nothing
            intRowCount = Nothing

        End If
    End Sub
    ''' <summary>
    ''' Identifies the detail row by file prefix, field name and UDF category, taken from the first
    ''' selected item or, with no selection, from row 0 of the bound table.
    ''' </summary>
    Private Sub EditOtherCaseDetails()
        If gvOtherCaseDetails.VisibleRowCount > 0 Then
            Dim fileprefix As String
            Dim fieldname As String
            Dim udfcategory As String

            ' Focuses row 0 so the grid shows the row whose keys are read from the table.
            If gvOtherCaseDetails.SelectedItems.Count = 0 Then
                gvOtherCaseDetails.View.FocusedRowHandle = 0

                With DirectCast(gvOtherCaseDetails.ItemsSource, DataTable)
                    fileprefix = .Rows(0).Item("FILEPREFIX").ToString
                    fieldname = .Rows(0).Item("FIELDNAME").ToString
                    udfcategory = .Rows(0).Item("UDFCategory").ToString

                End With
            Else
                With gvOtherCaseDetails.SelectedItems
                    With DirectCast(gvOtherCaseDetails.SelectedItems(0), System.Data.DataRowView)

                        fileprefix = .Item("FILEPREFIX").ToString
                        fieldname = .Item("FIELDNAME").ToString
                        udfcategory = .Item("UDFCategory").ToString


                    End With
                End With
            End If
            Dim params() As System.Data.OleDb.OleDbParameter = {New OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode),
                                        New OleDbParameter("@FILEPREFIX", fileprefix),
                                        New OleDbParameter("@FIELDNAME", fieldname),
                                        New OleDbParameter("@UDFCategory", udfcategory)}
            ' Overwrites the shared dtOtherCaseDetails field with the edit-dialog query result;
            ' the grid's ItemsSource is not reassigned here.
            dtOtherCaseDetails = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("ClientOtherDetailsFetchEditDialog"), params)

            ' If a detail window is still held, this call only closes and releases it instead of
            ' opening a second one.
            If m_oMaintainOtherCaseDetail IsNot Nothing Then
                m_oMaintainOtherCaseDetail.Close()
                m_oMaintainOtherCaseDetail = Nothing
            Else
                m_oMaintainOtherCaseDetail = New MaintainOtherCaseDetailWindow(1, fileprefix, fieldname, 0)
                m_oMaintainOtherCaseDetail.Owner = Window.GetWindow(Me)
                ' ShowDialog blocks until the window closes, so the field is cleared only after
                ' editing ends.
                m_oMaintainOtherCaseDetail.ShowDialog()
                m_oMaintainOtherCaseDetail = Nothing
            End If
            fileprefix = Nothing
            fieldname = Nothing
            udfcategory = Nothing
            params = Nothing
        End If
    End Sub


    ''' <summary>
    ''' Two steps: the client-details dialog picks the detail, and only if it returns True does the
    ''' entry window open for that detail with the "UDF:" prefix.
    ''' </summary>
    Public Sub OtherCaseAdd()
        Dim frmPopup As New MaintainClientOtherDetailsDialog
        frmPopup.Owner = Window.GetWindow(Me)
        frmPopup.ShowDialog()
        If frmPopup.DialogResult = True Then
            Dim m_oOtherDetailEntry As New MaintainOtherCaseDetailWindow(1, "UDF:", frmPopup.cmbDetails.EditValue, 0)

            m_oOtherDetailEntry.Owner = Window.GetWindow(Me)
            m_oOtherDetailEntry.ShowDialog()
            ' Reloads the grid after the entry window closes, then reselects the detail recorded
            ' in the dialog's shared srdDetailsOCD.
            PageLoadData()
            SelectOtherCaseDetails(MaintainClientOtherDetailsDialog.srdDetailsOCD)
        End If


        frmPopup = Nothing

    End Sub
    ''' <summary>
    ''' The control name carries both its kind and its position: the prefix selects the editor type
    ''' and the rest is the index into DynamicLayout.Children; for example "TextBox3" reads child 3
    ''' and "Spintextbox12" reads child 12.
    ''' </summary>
    Private Sub SaveDynamicValue(_Name As String)
        Dim strText As String = ""
        Dim decNumber As Decimal = 0
        Dim strDate As String = ""

        Dim strFileprefix As String = ""
        Dim strFieldName As String = ""
        Dim strUDFCategory As String = ""
        Dim strCaption As String = ""
        strText = ""
        decNumber = 0
        strDate = ""
        Dim rowindex As Integer = 0
        ' In each layout group, child 1 holds the editor; a name matching no prefix leaves
        ' rowindex at 0.
        If _Name.StartsWith("TextBox") Then
            rowindex = _Name.Substring(7)
            If DynamicLayout.Children(rowindex).IsLayoutGroup Then
                ' A numeric mask sends the value as @Number; any other text edit sends it as
                ' @Text.
                If DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(1), LayoutItem).Content, TextEdit).MaskType = DevExpress.Xpf.Editors.MaskType.Numeric Then
                    decNumber = System.Convert.ToDecimal(DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(1), LayoutItem).Content, TextEdit).Text)
                Else
                    strText = DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(1), LayoutItem).Content, TextEdit).Text
                End If
            End If
        ElseIf _Name.StartsWith("combox") Then
            rowindex = _Name.Substring(6)
            If DynamicLayout.Children(rowindex).IsLayoutGroup Then
                strText = DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(1), LayoutItem).Content, LookUpEdit).EditValue
            End If
        ElseIf _Name.StartsWith("Spintextbox") Then
            rowindex = _Name.Substring(11)
            If DynamicLayout.Children(rowindex).IsLayoutGroup Then
                strText = DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(1), LayoutItem).Content, SpinEdit).Value
            End If
        ElseIf _Name.StartsWith("Dateedit") Then
            rowindex = _Name.Substring(8)
            If DynamicLayout.Children(rowindex).IsLayoutGroup Then
                strDate = Convert.ToString(DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(1), LayoutItem).Content, DatePicker).EditValue)
            End If
        ElseIf _Name.StartsWith("CHK") Then
            ' "CHK" and "RD" both skip three characters, so for "RD" names the index starts at the
            ' fourth character.
            rowindex = _Name.Substring(3)
            If DynamicLayout.Children(rowindex).IsLayoutGroup Then
                If DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(1), LayoutItem).Content, CheckBox).IsChecked Then
                    strText = "True"
                Else
                    strText = "False"
                End If
            End If
        End If
        If _Name.StartsWith("RD") Then
            rowindex = _Name.Substring(3)
            If DynamicLayout.Children(rowindex).IsLayoutGroup Then

                ' A radio button captioned "Yes" saves Yes or No; any other radio button saves
                ' True or False.
                If DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(1), LayoutItem).Content, RadioButton).Content.ToString.Trim = "Yes" Then
                    If DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(1), LayoutItem).Content, RadioButton).IsChecked Then
                        strText = "Yes"
                    Else
                        strText = "No"
                    End If
                Else
                    If DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(1), LayoutItem).Content, RadioButton).IsChecked Then
                        strText = "True"
                    Else
                        strText = "False"
                    End If
                End If


                ' Radio groups keep their caption TextBlock at child 3; all other editors keep it
                ' at child 2.
                strCaption = DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(3), LayoutItem).Content, TextBlock).Text
            End If
        Else
            If DynamicLayout.Children(rowindex).IsLayoutGroup Then

                strCaption = DirectCast(DirectCast(DirectCast(DynamicLayout.Children(rowindex), LayoutGroup).Children(2), LayoutItem).Content, TextBlock).Text
            End If
        End If

        If DynamicLayout.Children(rowindex).IsLayoutGroup Then
            If strCaption <> "" Then
                ' The caption holds key parts separated by "*": part 0 is the file prefix and part
                ' 3 the field name, so it must have at least four parts.
                Dim caplist = strCaption.Split("*")
                If caplist(0) IsNot Nothing Then strFileprefix = caplist(0)
                If caplist(3) IsNot Nothing Then strFieldName = caplist(3)
            End If
            Dim params() As OleDbParameter = {New OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode),
                                        New OleDbParameter("@FILEPREFIX", strFileprefix),
                                        New OleDbParameter("@FIELDNAME", strFieldName),
                                        New OleDbParameter("@Text", If(strText Is Nothing, "", strText)),
                                        New OleDbParameter("@Number", decNumber),
                                        New OleDbParameter("@Date", If(strDate = "", "", Convert.ToDateTime(strDate).ToShortDateString)
                                  )}
            ' The same statement inserts or updates the client's answer for this file prefix and
            ' field name.
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ClientUDFAnswerInsertorUpdate"), params, True)

        End If
    End Sub
    Private Sub SaveUDFFormDetails(casecode As String)
        Try
            Dim params() As OleDbParameter = {
                New OleDbParameter("@FORMID", CmbUDFForm.EditValue),
                New OleDbParameter("@HANDLER", CurrentUser.msCurrentHandler),
                New OleDbParameter("@CASECODE", Globals.oMainWindow.moCurrentMatter.ClientCode)
            }
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertORUpdateClientUDFDetails"), params, True)
        Catch ex As Exception
            ' Failures are logged and not rethrown, so the caller carries on without knowing the
            ' save failed.
            Application.LogHandledError(ex)
        End Try
    End Sub

End Class
