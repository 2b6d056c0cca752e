' Runs the administration page where handlers (users) are listed in a grid and an administrator
' turns their activation, supervisor status, group privileges, report permissions and passwords on
' and off. LoadData reads the handler table, decodes the stored Active and Supervisor values and
' the per-group marker values into plain Yes/No, and binds the result to gUsers. A right click on
' a row builds the context popup and its two sub-lists for that row, and the popup's handlers
' write each change to the database before mirroring it in the grid row. Every action works on the
' grid's CurrentItem and does nothing when no row is selected.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid
Imports DorreRa.Globals
Imports KHSkins.KHSkin

Public Class AdminPage
    Implements ICenterForm

    ''' <summary>
    ''' Owner window for message boxes. It is set only in LoadData, so the password reset messages
    ''' need LoadData to have run first.
    ''' </summary>
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' Shared, so it covers every instance of the page. It stays False until the page first reloads
    ''' while visible.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    ''' <summary>
    ''' Shared view name saved by StoreView and reapplied by ReloadPage. Any exception while saving
    ''' is swallowed, which leaves the previous name in place.
    ''' </summary>
    Private Shared msSearchView As String = String.Empty

    Public Sub StoreView()
        Try
            msSearchView = Me.gUsers_Search.GetViewName()
            Me.gUsers_Search.StoreCurrentView()
        Catch

        End Try
    End Sub


    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        ' reset all the relevant control access parameters
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' Acts only when the page is visible. The first time it applies the search control's default
    ''' view, and after that it applies the view last saved by StoreView.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Visibility = Visibility.Visible Then
            If bLoadedBefore Then
                Me.gUsers_Search.SetView(msSearchView)
            Else
                Me.gUsers_Search.SetDefaultView()
            End If
            bLoadedBefore = True
        End If
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        ' not required for this page
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Links the search control to the grid and to this page so that its view calls act on
        ' gUsers.
        Me.gUsers_Search.oGrid = Me.gUsers
        Me.gUsers_Search.oOwner = Me

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Rebuilds the grid from GetHandlerActivations and then reselects the handler whose code is
    ''' passed in. Callers pass the current handler's code after a change so that the row stays
    ''' selected.
    ''' </summary>
    Public Sub LoadData(sSelectedHandler As String)
        Dim oTable As DataTable = Nothing
        Dim oGroupRow As DataRow = Nothing
        Dim nCount As Integer = 0
        m_oME = Window.GetWindow(Me)

        oTable = FillDataSetWithoutTransactionStayConnected("GetHandlerActivations").Tables(0)
        ' Columns are made writable so the decoded Yes/No text can replace the values read from
        ' the database.
        For Each oColumn As DataColumn In oTable.Columns
            oColumn.ReadOnly = False
        Next
        For Each oRow As DataRow In oTable.Rows
            If oRow.IsNull("Active") Then
                oRow("Active") = "No"
            Else
                ' The stored Active value is compared with HashString("Yes", handler code). A
                ' match shows Yes, and anything else, including a value stored for another
                ' handler, shows No.
                If oRow("Active") = HashString("Yes", oRow("HandlerCode")) Then
                    oRow("Active") = "Yes"
                Else
                    oRow("Active") = "No"
                End If
            End If
            If oRow.IsNull("Supervisor") Then
                oRow("Supervisor") = "No"
            Else
                ' Works like Active, but the code is suffixed with "Supervisor" before hashing, so
                ' the same word gives a different stored value for each flag.
                If oRow("Supervisor") = HashString("Yes", oRow("HandlerCode") + "Supervisor") Then
                    oRow("Supervisor") = "Yes"
                Else
                    oRow("Supervisor") = "No"
                End If
            End If
            ' Supervisor is decoded before this loop because the markers below depend on it. Empty
            ' strings are skipped. A null, ***NULL*** or ***NO*** becomes Yes for a supervisor and
            ' No otherwise, and ***YES*** becomes Yes. Any other text, such as the handler code or
            ' the decoded Active and Supervisor values, is left as it is.
            For Each oColumn As DataColumn In oTable.Columns
                oColumn.ReadOnly = False
                If oRow.IsNull(oColumn.ColumnName) OrElse Not String.IsNullOrEmpty(oRow(oColumn.ColumnName).ToString()) Then
                    If oRow.IsNull(oColumn.ColumnName) Then
                        If oRow("Supervisor") = "Yes" Then
                            oRow(oColumn.ColumnName) = "Yes"
                        Else
                            oRow(oColumn.ColumnName) = "No"
                        End If
                    Else
                        If oRow(oColumn.ColumnName).ToString() = "***NULL***" Then
                            If oRow("Supervisor") = "Yes" Then
                                oRow(oColumn.ColumnName) = "Yes"
                            Else
                                oRow(oColumn.ColumnName) = "No"
                            End If
                        ElseIf oRow(oColumn.ColumnName).ToString() = "***YES***" Then
                            oRow(oColumn.ColumnName) = "Yes"
                        ElseIf oRow(oColumn.ColumnName).ToString() = "***NO***" Then
                            If oRow("Supervisor") = "Yes" Then
                                oRow(oColumn.ColumnName) = "Yes"
                            Else
                                oRow(oColumn.ColumnName) = "No"
                            End If
                        End If
                    End If
                End If
            Next
        Next
        Me.gUsers.ItemsSource = oTable
        Me.gUsers.SelectedItems = Nothing
        Me.gUsers.CurrentItem = Nothing
        ' Every column is editable, so the check boxes can be clicked, but none takes focus.
        ' BitWiseID is kept in the data but hidden.
        For Each oColumn As GridColumn In Me.gUsers.Columns
            oColumn.AllowEditing = DevExpress.Utils.DefaultBoolean.True
            oColumn.AllowFocus = False
            If oColumn.FieldName = "BitWiseID" Then
                oColumn.Visible = False
            End If
        Next
        Me.gUsers.CurrentColumn = Me.gUsers.Columns.Item(0)
        Me.gUsers.CurrentColumn = Nothing
        If Not String.IsNullOrEmpty(sSelectedHandler) Then
            ' Compares trimmed, lower-case codes, so " adm" matches "ADM". List indexes are mapped
            ' to row handles so that grid sorting does not matter. If several rows match, each one
            ' is selected and the focus ends on the last.
            While nCount < oTable.Rows.Count
                If oTable.Rows(nCount)("HandlerCode").ToString().Trim().ToLower() = sSelectedHandler.Trim().ToLower() Then
                    Me.gUsers.SelectItem(Me.gUsers.GetRowHandleByListIndex(nCount))
                    Me.gUsers.View.FocusedRowHandle = Me.gUsers.GetRowHandleByListIndex(nCount)
                End If
                nCount = nCount + 1
            End While
            nCount = 0
        End If
        oTable = Nothing
        oGroupRow = Nothing
        For Each oHeader As GridColumn In Me.gUsers.Columns
            If oHeader.Header Is Nothing Then
                ' Columns without a header use their field name with doubled quotes collapsed, for
                ' example Manager''s becomes Manager's.
                oHeader.Header = oHeader.FieldName.ToString().Replace("''", "'")
            End If
        Next
    End Sub

    ''' <summary>
    ''' Applies the new password to the selected handler. ADM gets the hashed AdminResetPassword
    ''' setting, and every other handler gets the hashed box text. The current Active text is hashed
    ''' again so that ChangeHandlerActivation rewrites the same activation along with the password.
    ''' </summary>
    Private Sub popResetHandlerPasswordBtn_Click(sender As Object, e As RoutedEventArgs) Handles popResetHandlerPasswordBtn.Click
        Dim oRow As DataRow = Nothing
        Dim sActive As String
        Dim sPword As String
        Dim bFoundError As Boolean = False

        If Me.gUsers.GetSelectedRowHandles().Count() Then
            oRow = CType(Me.gUsers.CurrentItem, DataRowView).Row
            ' ADM gets the reset value of the AdminResetPassword setting rather than the box text;
            ' the box is hidden for ADM in the menu.
            If oRow.Item("HandlerCode") = "ADM" Then
                sPword = HashString(My.Settings.AdminResetPassword, oRow.Item("HandlerCode"))
            Else
                sPword = HashString(popResetHandlerPasswordPB.Password, oRow.Item("HandlerCode"))
            End If
            sActive = HashString(oRow.Item("Active"), oRow.Item("HandlerCode"))
            Dim oResponses As New List(Of String)
            oResponses.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ' The password standard is checked against the box text for every handler, ADM
            ' included.
            If CommonMethods.CheckPasswordStandard(popResetHandlerPasswordPB.Password) = True Then
                ' A result of -1 is reported as a recently used password.
                If ExecuteNonQueryStayConnected("ChangeHandlerActivation", oRow.Item("HandlerCode"), sActive, sPword, "") = -1 Then
                    ShowMessage(m_oME, GetResourceString("RecentlyUsedPasswordError"), GetResourceString("ResetPasswordHeader"), MessageDialog.IconType.Critical, oResponses, Nothing, 1)
                    bFoundError = True
                End If
            Else
                ShowMessage(m_oME, GetResourceString("PasswordInfo"), GetResourceString("ResetPasswordHeader"), MessageDialog.IconType.Critical, oResponses, Nothing, 1)
                bFoundError = True
            End If
            ' The box is cleared and the popup closed only after success, so a rejected password
            ' can be corrected in place.
            If bFoundError = False Then
                If gUsers_Context.IsOpen Then
                    popResetHandlerPasswordPB.Password = String.Empty
                    gUsers_Context.IsOpen = False
                End If
            End If
            oRow = Nothing
            sActive = Nothing
            sPword = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Grants or removes one group privilege for the selected handler by changing a single bit in
    ''' its BitWiseID and saving the whole value.
    ''' </summary>
    Private Sub hpIsAuthorised_Click(sender As Object, e As RoutedEventArgs)
        Dim oRow As DataRow = Nothing
        Dim oPriv As HandlerPrivileges
        Dim nBitWiseID As Int64
        Dim nMask As Int64
        Dim oChkBox As CheckBox = TryCast(sender, CheckBox)
        If Not oChkBox Is Nothing Then
            If Me.gUsers.GetSelectedRowHandles().Count() Then
                oRow = CType(Me.gUsers.CurrentItem, DataRowView).Row
                ' A supervisor's privileges cannot be unticked. The box is ticked again and a
                ' message is shown, and nothing is saved.
                If oRow.Item("Supervisor") = "Yes" Then
                    If Not oChkBox.IsChecked Then

                        oChkBox.IsChecked = True
                        Dim oResponses As New List(Of String)
                        oResponses.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                        Dim nResponse = ShowMessage(Window.GetWindow(Me), GetResourceString("SupervisorIsAlwaysAuthorised", mnLastErrorCode.ToString(), msLastError), GetResourceString("SupervisorIsAlwaysAuthorisedHeader"), MessageDialog.IconType.Information, oResponses, Nothing, 1)

                        Return

                    End If
                End If

                oPriv = CType(oChkBox.DataContext, HandlerPrivileges)
                nBitWiseID = CLng(oRow.Item("BitWiseID"))
                ' Group n uses bit n-1, so group 1 gives mask 1 and group 3 gives mask 4. Groups
                ' 64 and above all share the sign bit, because 2 * -(2^62) equals -2^63.
                If oPriv.GroupID < 64 Then
                    nMask = 2 ^ (oPriv.GroupID - 1)
                Else
                    nMask = 2 * (-2 ^ 62)
                End If
                If oChkBox.IsChecked = True Then
                    nBitWiseID = nBitWiseID Or nMask
                Else
                    ' Setting the bit and then XORing it clears it whatever its state was. For
                    ' example, 5 (binary 101) with mask 4 gives 5, then 1.
                    nBitWiseID = nBitWiseID Or nMask
                    nBitWiseID = nBitWiseID Xor nMask
                End If
                ' The grid row's group column and BitWiseID are updated only when the database
                ' reports at least one row changed, so the grid never shows an unsaved value.
                If ExecuteNonQueryStayConnected("SetHandlerPrivileges", oRow.Item("HandlerCode"), nBitWiseID.ToString()) > 0 Then
                    If oChkBox.IsChecked = True Then
                        oRow.Item(oPriv.GroupName.ToString()) = "Yes"
                    Else
                        oRow.Item(oPriv.GroupName.ToString()) = "No"
                    End If
                    oRow.Item("BitWiseID") = nBitWiseID
                End If
            End If
        End If
        oRow = Nothing
        oPriv = Nothing
        nBitWiseID = 0
        nMask = 0
    End Sub

    ''' <summary>
    ''' Any mouse up closes the context popup. A right click on a selected row fills the popup for
    ''' that row and opens it.
    ''' </summary>
    Private Sub gUsers_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles gUsers.MouseUp
        gUsers_Context.IsOpen = False
        If e.ChangedButton = MouseButton.Right Then
            Dim oRow As DataRow = Nothing
            Dim oGroupPriv As DataTable
            Dim oGroupRow As DataRow
            Dim oList As List(Of HandlerPrivileges)
            Dim oNewPriv As HandlerPrivileges

            Dim oRepRows As DataTable
            Dim oRepGRow As DataRow
            Dim oRepList As List(Of ReportPrivileges)
            Dim oNewRepPriv As ReportPrivileges
            Dim parm() As OleDb.OleDbParameter

            oRow = Nothing
            If Me.gUsers.GetSelectedRowHandles().Count() Then
                oRow = CType(Me.gUsers.CurrentItem, DataRowView).Row
                ' ADM cannot be deactivated or have its supervisor status changed, so those
                ' entries are collapsed. The label and icon of the activation entry follow the
                ' row's current state.
                If oRow.Item("HandlerCode") = "ADM" Then
                    popActivateHandler.Visibility = Visibility.Collapsed
                    popMakeHandlerSupervisor.Visibility = Visibility.Collapsed
                Else
                    popActivateHandler.Visibility = Visibility.Visible
                    If oRow.Item("Active") = "Yes" Then
                        popActivateHandlerOn.Visibility = Visibility.Hidden
                        popActivateHandlerOff.Visibility = Visibility.Visible
                        popActivateHandlerLabel.Content = GetResourceString("DeactivateThisHandler")
                    Else
                        popActivateHandlerOff.Visibility = Visibility.Hidden
                        popActivateHandlerOn.Visibility = Visibility.Visible
                        popActivateHandlerLabel.Content = GetResourceString("ActivateThisHandler")
                    End If
                    popMakeHandlerSupervisor.Visibility = Visibility.Visible
                End If
                popResetHandlerPasswordLabel.Content = GetResourceString("ResetHandlerPassword")
                If oRow.Item("HandlerCode") = "ADM" Then
                    popResetHandlerPasswordSP.Visibility = Visibility.Collapsed
                Else
                    popResetHandlerPasswordSP.Visibility = Visibility.Visible
                End If
                If oRow.Item("Supervisor") = "Yes" Then
                    popMakeHandlerSupervisorLabel.Content = GetResourceString("MakeHandlerNonSupervisor")
                Else
                    popMakeHandlerSupervisorLabel.Content = GetResourceString("MakeHandlerASupervisor")
                End If

                mnuGHPLabel.Content = GetResourceString("SetHandlerGroupPrivileges")
                oGroupPriv = Nothing
                oGroupRow = Nothing
                oList = New List(Of HandlerPrivileges)
                ' The handler's supervisor status is passed as "1" or "0" to
                ' ListHandlerPrivileges.
                If oRow.Item("Supervisor") = "Yes" Then
                    oGroupPriv = FillDataSetWithoutTransactionStayConnected("ListHandlerPrivileges", oRow.Item("HandlerCode"), "1").Tables(0)
                Else
                    oGroupPriv = FillDataSetWithoutTransactionStayConnected("ListHandlerPrivileges", oRow.Item("HandlerCode"), "0").Tables(0)
                End If
                For Each oGroupRow In oGroupPriv.Rows
                    oNewPriv = New HandlerPrivileges()
                    oNewPriv.GroupID = CInt(oGroupRow.Item("GroupID"))
                    oNewPriv.GroupName = CStr(oGroupRow.Item("GroupName"))
                    ' An IsAuthorised of 0 gives False, and any other value gives True. The report
                    ' list below uses the same rule.
                    If oGroupRow.Item("IsAuthorised") = 0 Then
                        oNewPriv.IsAuthorised = False
                    Else
                        oNewPriv.IsAuthorised = True
                    End If
                    oList.Add(oNewPriv)
                Next
                Me.lvPrivileges.ItemsSource = oList
                oGroupPriv.Dispose()

                mnuMGPLabel.Content = GetResourceString("ReportModulePermission")

                oRepRows = New DataTable
                oRepGRow = Nothing

                oRepList = New List(Of ReportPrivileges)

                ReDim parm(0)
                ' The report permissions query is parameterised with the trimmed handler code.
                parm(0) = New OleDbParameter("@UserCode", Convert.ToString(oRow.Item("HandlerCode")).Trim())
                oRepRows = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetUserGroupPermission"), parm)
                For Each oRepGRow In oRepRows.Rows
                    oNewRepPriv = New ReportPrivileges()
                    oNewRepPriv.GroupID = CInt(oRepGRow.Item("GroupID"))
                    oNewRepPriv.GroupName = CStr(oRepGRow.Item("GroupName"))
                    If oRepGRow.Item("IsAuthorised") = 0 Then
                        oNewRepPriv.IsAuthorised = False
                    Else
                        oNewRepPriv.IsAuthorised = True
                    End If
                    oRepList.Add(oNewRepPriv)
                Next
                Me.lvGroup.ItemsSource = oRepList
                oRepRows.Dispose()

                ' Both sub-popups are closed before the menu opens, so that a stale list is not
                ' left showing.
                gGHPPopup.IsOpen = False
                gMGPPopup.IsOpen = False
                ShowContextPopup(gUsers_Context)
                oRow = Nothing
                oGroupRow = Nothing
                oGroupPriv = Nothing
                oList = Nothing
                oNewPriv = Nothing

                oRepRows = Nothing
                oRepGRow = Nothing
                oRepList = Nothing
                oNewRepPriv = Nothing
            End If
        End If
    End Sub


    ''' <summary>
    ''' Toggles the selected handler's activation, except for ADM, by storing the hashed opposite
    ''' word. The empty password and supervisor arguments are passed to ChangeHandlerActivation
    ''' alongside the new activation.
    ''' </summary>
    Private Sub popActivateHandler_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles popActivateHandler.MouseUp
        Dim oRow As DataRow = Nothing
        gUsers_Context.IsOpen = False
        If Me.gUsers.GetSelectedRowHandles().Count() Then
            oRow = CType(Me.gUsers.CurrentItem, DataRowView).Row
            If Not oRow.Item("HandlerCode") = "ADM" Then
                Dim sActive As String
                If oRow.Item("Active") = "Yes" Then
                    sActive = HashString("No", oRow.Item("HandlerCode"))
                Else
                    sActive = HashString("Yes", oRow.Item("HandlerCode"))
                End If
                ' The integer result is used as a Boolean, so any non-zero result counts as
                ' success and flips the grid text.
                If ExecuteNonQueryStayConnected("ChangeHandlerActivation", oRow.Item("HandlerCode"), sActive, "", "") Then
                    If oRow.Item("Active") = "Yes" Then
                        oRow.Item("Active") = "No"
                    Else
                        oRow.Item("Active") = "Yes"
                    End If
                End If
                oRow = Nothing
                sActive = Nothing
            End If
        End If

    End Sub

    ''' <summary>
    ''' Toggles supervisor status for any handler other than ADM. On promotion SetHandlerPrivileges
    ''' gets -1, which has every bit set and so grants all groups. On demotion the supervisor
    ''' privileges are removed. Either way the grid is reloaded so that the marker columns are
    ''' decoded again under the new status.
    ''' </summary>
    Private Sub popMakeHandlerSupervisor_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles popMakeHandlerSupervisor.MouseUp
        Dim oRow As DataRow = Nothing
        gUsers_Context.IsOpen = False
        If Me.gUsers.GetSelectedRowHandles().Count() Then
            oRow = CType(Me.gUsers.CurrentItem, DataRowView).Row
            If Not oRow.Item("HandlerCode") = "ADM" Then
                Dim sSupervisor As String
                If oRow.Item("Supervisor") = "Yes" Then
                    sSupervisor = HashString("No", oRow.Item("HandlerCode") + "Supervisor")
                Else
                    sSupervisor = HashString("Yes", oRow.Item("HandlerCode") + "Supervisor")
                End If
                If ExecuteNonQueryStayConnected("ChangeHandlerActivation", oRow.Item("HandlerCode"), "", "", sSupervisor) Then
                    If oRow.Item("Supervisor") = "Yes" Then
                        oRow.Item("Supervisor") = "No"
                        If ExecuteNonQueryStayConnected("RemoveHandlerSupervisorPrivileges", oRow.Item("HandlerCode")) > 0 Then
                            LoadData(oRow.Item("HandlerCode"))
                        End If
                    Else
                        oRow.Item("Supervisor") = "Yes"
                        If ExecuteNonQueryStayConnected("SetHandlerPrivileges", oRow.Item("HandlerCode"), "-1") > 0 Then
                            LoadData(oRow.Item("HandlerCode"))
                        End If
                    End If
                End If
                oRow = Nothing
                sSupervisor = Nothing
            End If
        End If

    End Sub

    Private Sub popResetHandlerPassword_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles popResetHandlerPassword.MouseUp
        If Me.gUsers.GetSelectedRowHandles().Count() Then
            ' The double negative means this runs only when the selected handler is ADM.
            If Not CType(Me.gUsers.CurrentItem, DataRowView).Row.Item("HandlerCode") <> "ADM" Then
                Dim oResponses As New List(Of String)
                oResponses.Add(GetResourceString("AdminLogonResetHeader"))
                oResponses.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                Dim nResponse = ShowMessage(Window.GetWindow(Me), GetResourceString("AdminLogonReset2"), GetResourceString("AdminLogonResetHeader"), MessageDialog.IconType.Exclamation, oResponses, Nothing, 2)
                ' Any response of 0 or 2 leaves without a change, so only the first button goes
                ' on.
                If nResponse = 0 OrElse nResponse = 2 Then Exit Sub
                ' delete the ADM log
                ExecuteNonQueryStayConnected("DeleteHandlerNETLogon", "ADM")
                ' and close down now
                oResponses = New List(Of String)
                oResponses.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                nResponse = ShowMessage(Window.GetWindow(Me), GetResourceString("AdminLogonReset3"), GetResourceString("AdminLogonResetHeader"), MessageDialog.IconType.Information, oResponses, Nothing, 1)
                ' The flag is set and the database connection closed before the window closes.
                ClosingDown = True

                CloseDBConnection()
                Window.GetWindow(Me).Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' Marking the event handled stops mouse moves over the popup from reaching the controls
    ''' beneath it.
    ''' </summary>
    Private Sub gUsers_Context_MouseMove(sender As Object, e As MouseEventArgs) Handles gUsers_Context.MouseMove
        e.Handled = True
    End Sub

    Private Sub gGHPPopup_MouseMove(sender As Object, e As MouseEventArgs) Handles gGHPPopup.MouseMove
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Saves one report group permission for the selected handler with the check box item's
    ''' IsAuthorised value. That value matches the box only if its binding has updated before Click.
    ''' </summary>
    Private Sub GroupIsAuthorised_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            Dim oRepRow As DataRow = Nothing
            Dim oChkBox As CheckBox = TryCast(sender, CheckBox)

            If oChkBox Is Nothing Then Return
            If Me.gUsers.GetSelectedRowHandles().Count() = 0 Then Return

            oRepRow = CType(Me.gUsers.CurrentItem, DataRowView).Row
            If oRepRow Is Nothing Then Return

            Dim oRepPriv = CType(oChkBox.DataContext, ReportPrivileges)

            ' OleDb binds parameters by position rather than by name, so this order has to match
            ' the placeholders in SetUserReportPermission.
            Dim parm() = {
                New OleDbParameter("@GroupID", oRepPriv.GroupID),
                New OleDbParameter("@UserCode", oRepRow.Item("HandlerCode")),
                New OleDbParameter("@value", oRepPriv.IsAuthorised)
            }

            moKHD.ExecuteNonQuery(GetSQLStatement("SetUserReportPermission"), parm, True)

            oRepRow = Nothing
            oChkBox = Nothing
            oRepPriv = Nothing
            parm = Nothing
        Catch ex As Exception
            ' On failure the box is flipped back to its previous state and the error text is
            ' shown.
            Dim oFailChk As CheckBox = TryCast(sender, CheckBox)
            If oFailChk IsNot Nothing Then oFailChk.IsChecked = Not oFailChk.IsChecked
            Dim oResponses As New List(Of String)
            oResponses.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ex.Message, GetResourceString("ReportModulePermission"), MessageDialog.IconType.Critical, oResponses, Nothing, 1)
        End Try

    End Sub

    ''' <summary>
    ''' Hovering the report permissions row opens the report popup and closes the group privileges
    ''' popup. Hovering any other grid closes only the report popup.
    ''' </summary>
    Private Sub PopupGroupMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim oGridType As Grid
        oGridType = TryCast(sender, Grid)
        If oGridType Is Nothing Then
            gMGPPopup.IsOpen = False
            gGHPPopup.IsOpen = False
            Return
        End If
        If oGridType.Name = "popGroupPrivileges" Then
            gMGPPopup.IsOpen = True
            gGHPPopup.IsOpen = False
        Else
            gMGPPopup.IsOpen = False
            Return
        End If
        oGridType = Nothing
    End Sub

    ''' <summary>
    ''' Mirrors PopupGroupMouseMove for the group privileges row and its popup.
    ''' </summary>
    Private Sub PopupHandlerMouseUp(ByVal sender As Object, ByVal e As MouseEventArgs)
        Dim oGridType As Grid
        oGridType = TryCast(sender, Grid)
        If oGridType Is Nothing Then
            gGHPPopup.IsOpen = False
            gMGPPopup.IsOpen = False
            Return
        End If
        If oGridType.Name = "popGrantHandlerPrivileges" Then
            gGHPPopup.IsOpen = True
            gMGPPopup.IsOpen = False
        Else
            gGHPPopup.IsOpen = False
            Return
        End If
        oGridType = Nothing
    End Sub

    ''' <summary>
    ''' Moving over any other menu entry closes both sub-popups.
    ''' </summary>
    Private Sub PopupNewMouseMove(ByVal sender As Object, ByVal e As MouseEventArgs)
        gGHPPopup.IsOpen = False
        gMGPPopup.IsOpen = False
    End Sub

End Class
