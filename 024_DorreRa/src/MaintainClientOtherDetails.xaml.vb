' Runs a dialog where the user picks a client, chooses or creates a named UDF form for that
' client, and builds that form's ordered list of fields. AfterLoad fills the client lookup, the
' form lookup and the left grid of available UDF fields, each from a named SQL statement. Fields
' reach the right grid by being dragged from the left grid. They are reordered by dragging or by
' the top, up, down and bottom bar buttons, removed with the Delete key or the delete bar item,
' and written back by btnOk. _value and _DragValue are shared state: the bar delete fills them,
' while a client or form change and a save clear them, and _DragValue = 1 makes every close path
' ask for confirmation first. On closing, a visible KnowYourClientTab in the main window has its
' form dropdown reloaded with its selection kept.
Imports DevExpress.Xpf.LayoutControl
Imports System.Data.OleDb
Imports System.ComponentModel
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

Public Class MaintainClientOtherDetailsWindow : Implements IDialog
    ''' <summary>
    ''' Holds the ParamIDs the bar delete item has removed from the grid but not yet from the
    ''' database, joined with "**", for example "12**15". btnOk_Click splits this list, deletes each
    ''' ID, then empties it.
    ''' </summary>
    Dim _value As String = ""
    ''' <summary>
    ''' Order matters: clients first, then the forms for an empty client code, then the pool of
    ''' available fields for the left grid.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        LoadClientCode()
        LoadUDFFormDropDown("")
        LoadUDFGrid()
    End Sub
    Dim _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
    ''' <summary>
    ''' Set to True when the name box is opened to add a form, and to False when it is opened to
    ''' rename one. FormOkbtn_Click reads it to choose between the server duplicate check with
    ''' FormId 0 and the local name check with the selected form's ID.
    ''' </summary>
    Dim CombAddClicked As Boolean = False
    ''' <summary>
    ''' Set to 1 only by the bar delete item, once a stored parameter has been queued in _value.
    ''' HandleCancel, btnCancel and Escape then ask before closing. It is reset to 0 on a client or
    ''' form change and after a save.
    ''' </summary>
    Dim _DragValue As Integer = 0
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    ''' <summary>
    ''' With unsaved queued deletions, result 1 (the first button, OK) closes the window. Result 2
    ''' (Cancel) sets FormClosed on oDlg to False and leaves the window open. With nothing pending,
    ''' the window closes at once.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Try
            If _DragValue = 1 Then
                Dim sMessage As String = ResCode.GetResourceString("CloseMessage")
                Dim msTitle As String = "Maintain Client OtherDetail Forms"
                Dim lstButtonLabels As New List(Of String)
                lstButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
                lstButtonLabels.Add(KHSkin.GetResourceString("CancelButton"))
                Dim Result As Integer = ShowMessage(Me, sMessage, msTitle, MessageDialog.IconType.Question, lstButtonLabels, Nothing, 1)
                If Result = 1 Then
                    Me.Close()
                ElseIf Result = 2 Then
                    oDlg.FormClosed = False
                End If
            Else
                Me.Close()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
    ''' <summary>
    ''' The title is built from ClientLabel. The search control is bound to the left field grid and
    ''' given this window as owner, so typing in it works on that grid.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
        Me.Title = "Maintain " & ClientLabel & " Other Details"
        gvOtherCaseDetails_Search.oGrid = gvOtherCaseDetails
        gvOtherCaseDetails_Search.oOwner = Me
        gvOtherCaseDetails_Search.txtSearch.Text = ""
    End Sub
    Private Sub LoadUDFGrid()
        Try
            ' Rows bound here carry a FILEPREFIX column, and the drop handler uses that column to
            ' tell a new field from a reorder within the right grid.
            gvOtherCaseDetails.ItemsSource = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CaseplanUDF"))
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub LoadUDFFormDropDown(ClientCode As String)

        Try
            ' In VB a string compared with Nothing is also equal when it is empty, so both a
            ' missing and an empty code are sent as String.Empty.
            If ClientCode = Nothing Then
                ClientCode = String.Empty
            End If
            Dim parmsFormIDs(0) As OleDbParameter
            parmsFormIDs(0) = New OleDbParameter("@ClientCode", ClientCode)
            Dim FormTable As New DataTable
            FormTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetClientUDFForms"), parmsFormIDs)
            dxlookupUDFForms.ItemsSource = Nothing
            dxlookupUDFForms.ItemsSource = FormTable
            ' Resetting EditValue leaves no form selected after every reload. That is why the
            ' client change handler normally finds "" here and empties the form grid rather than
            ' loading parameters.
            dxlookupUDFForms.EditValue = ""
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub LoadClientCode()
        Try
            Dim sSearchStr As String = String.Empty
            Dim sStartsWith As String = String.Empty
            Dim sEndsWith As String = String.Empty
            ' Fetches up to 2000 contacts for the current handler, with all three search filters
            ' empty.
            Dim iMaxReturnVal As Integer = 2000
            dxlookupClient.ItemsSource = ContactInfo.ContactsForHandler(CurrentUser.msCurrentHandler, sSearchStr, sStartsWith, sEndsWith, iMaxReturnVal)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Fills the right grid with the stored fields of one form. The same call returns, through an
    ''' 8-character output parameter, whether the form is global, and that value drives chkIsGlobal.
    ''' FormName is not read.
    ''' </summary>
    Private Sub LoadFormParameters(FormID As Long, Optional FormName As String = "")
        Try
            Dim IsGlobal As New OleDbParameter("@Result", "")
            Dim parmsIsGlobal(1) As OleDbParameter
            parmsIsGlobal(0) = New OleDbParameter("@FORMID", FormID)
            parmsIsGlobal(1) = IsGlobal
            IsGlobal.Size = 8
            IsGlobal.Direction = ParameterDirection.Output
            Dim FormDataTable As New DataTable
            FormDataTable = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetClientUDFFormParameters"), parmsIsGlobal)
            ' The output value is read only after the fill has run, because it is filled in as
            ' part of that call.
            chkIsGlobal.IsChecked = CBool(IsGlobal.Value)
            ' Every column is made writable so that grid edits, SetCellValue on OrderID and the
            ' bar reorder handlers, which write column 0, can change the loaded rows.
            For index = 0 To FormDataTable.Columns.Count - 1
                FormDataTable.Columns(index).ReadOnly = False
            Next
            dxgFormGrid.ItemsSource = FormDataTable
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles a change of client: it drops any queued deletions, reloads that client's forms from
    ''' the trimmed code and resets the form buttons. Because the reload clears the form selection,
    ''' the form grid is usually emptied here. If the name box is open, InvokeClear closes it and
    ''' makes Edit and Delete visible again, which overrides the two Hidden settings below.
    ''' </summary>
    Private Sub dxlookupCaseTypes_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles dxlookupClient.SelectedIndexChanged
        Try
            _value = ""
            _DragValue = 0
            Dim clientcode As String = ""
            clientcode = Convert.ToString(dxlookupClient.EditValue)
            clientcode = clientcode.Trim()
            LoadUDFFormDropDown(clientcode)
            If dxlookupUDFForms.EditValue Is Nothing = True Or dxlookupUDFForms.EditValue = "" Then
                dxgFormGrid.ItemsSource = Nothing
            Else
                LoadFormParameters(dxlookupUDFForms.EditValue)
            End If

            FormAddbtn.Visibility = Windows.Visibility.Visible
            CombEditbtn.Visibility = Windows.Visibility.Hidden
            CombDeletebtn.Visibility = Windows.Visibility.Hidden
            FormOkbtn.Visibility = Windows.Visibility.Hidden
            If txtFormName.Visibility = Windows.Visibility.Visible Then
                InvokeClear()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Handles a change of form: it drops any queued deletions and turns the selection into an ID,
    ''' with Nothing or an empty value giving 0. An ID of 0 only shows a warning. Any other ID loads
    ''' that form's fields and shows the Edit and Delete buttons.
    ''' </summary>
    Private Sub dxlookupUDFForms_SelectedIndexChanged(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles dxlookupUDFForms.SelectedIndexChanged
        Try
            _value = ""
            _DragValue = 0
            Dim FormId As Integer = 0
            If dxlookupUDFForms.EditValue Is Nothing = True Then
                FormId = 0
            Else
                If dxlookupUDFForms.EditValue.ToString <> String.Empty Then
                    ' The Int64 result is stored in an Integer, so an ID outside the Int32 range
                    ' throws here, and the catch below logs it.
                    FormId = Convert.ToInt64(dxlookupUDFForms.EditValue)
                End If
            End If
            If FormId = 0 Then
                Dim lstButtonLabels As New List(Of String)
                lstButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Me, "Please Choose UDF Form", "Maintain Client OtherDetail Forms", MessageDialog.IconType.Warning, lstButtonLabels, Nothing, 1)
            Else
                LoadFormParameters(FormId)

                CombEditbtn.Visibility = Windows.Visibility.Visible
                CombDeletebtn.Visibility = Windows.Visibility.Visible
                FormAddbtn.Visibility = Windows.Visibility.Visible
                FormOkbtn.Visibility = Windows.Visibility.Hidden
                CombCancelbtn.Visibility = Windows.Visibility.Hidden
                ' Focus moves to the field grid so keyboard actions such as Delete apply to it
                ' straight away.
                dxgFormGrid.Focus()
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Puts the form row into add mode: the name box replaces the lookup, and only OK and Cancel
    ''' stay visible. The global checkbox is offered only when a client is chosen, and
    ''' CombAddClicked routes OK to the duplicate check and to insertion.
    ''' </summary>
    Private Sub FormAddbtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles FormAddbtn.Click
        FormOkbtn.Visibility = Windows.Visibility.Visible
        FormAddbtn.Visibility = Windows.Visibility.Hidden
        txtFormName.Visibility = Windows.Visibility.Visible
        dxlookupUDFForms.Visibility = Windows.Visibility.Hidden
        CombEditbtn.Visibility = Windows.Visibility.Hidden
        CombDeletebtn.Visibility = Windows.Visibility.Hidden
        CombCancelbtn.Visibility = Windows.Visibility.Visible
        If Not dxlookupClient.EditValue = Nothing Then
            chkIsGlobal.Visibility = Windows.Visibility.Visible
        End If
        CombAddClicked = True
    End Sub
    ''' <summary>
    ''' Saves a new or renamed form. A blank name is refused. In add mode the server check blocks on
    ''' result 1 or 2. In edit mode the local check rejects a name already used by another form in
    ''' the lookup. The form is then written with its ID, name, global flag and client code. Finally
    ''' the form list is reloaded and the lookup mode restored.
    ''' </summary>
    Private Sub FormOkbtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles FormOkbtn.Click
        Try
            ' Stays 0 on the add path, so the insert-or-update statement receives FormId 0 for a
            ' new form.
            Dim FormId As Integer = 0
            If String.IsNullOrEmpty(txtFormName.Text.Trim()) Then
                Dim lstButtonLabels As New List(Of String)
                lstButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
                ShowMessage(Me, "Please enter the Form name", "Maintain Client OtherDetail Forms", MessageDialog.IconType.Warning, lstButtonLabels, Nothing, 1)
                Exit Sub
            End If
            If CombAddClicked = True Then
                Dim Valid As Integer = CheckUDFDuplicateForms()
                ' 1 and 2 are the duplicate codes, which CheckUDFDuplicateForms has already shown
                ' to the user, so the save simply stops.
                If (Valid = 1 Or Valid = 2) Then
                    Exit Sub

                End If
            End If

            If CombAddClicked = False Then
                FormId = Convert.ToInt64(dxlookupUDFForms.EditValue)
                Dim FormTable As DataTable = DirectCast(dxlookupUDFForms.ItemsSource, DataTable)
                ' Each form in the lookup's current table is compared with the typed name,
                ' skipping the row of the form being edited. Keeping a form's own name is
                ' therefore allowed.
                For count As Integer = 0 To FormTable.Rows.Count - 1
                    If FormId <> Convert.ToInt64(FormTable.Rows(count)("FormID")) Then
                        If txtFormName.Text = Convert.ToString(FormTable.Rows(count)("FormName")) Then
                            Dim lstButtonLabels As New List(Of String)
                            lstButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
                            ShowMessage(Me, "Form name already exists", "Maintain Client OtherDetail Forms", MessageDialog.IconType.Warning, lstButtonLabels, Nothing, 1)
                            txtFormName.Focus()
                            Exit Sub
                        End If
                    End If
                Next
                ' From here the flag reads as add mode again, so a later OK without a new Edit
                ' click goes through the server duplicate check.
                CombAddClicked = True
            End If
            Dim parms(3) As OleDbParameter
            parms(0) = New OleDbParameter("@FORMID", FormId)
            parms(1) = New OleDbParameter("@FORMNAME", txtFormName.Text.Trim)
            parms(2) = New OleDbParameter("@IsGlobal", chkIsGlobal.IsChecked.Value)
            ' A missing client is sent as an empty string, which is the same convention
            ' CheckUDFDuplicateForms uses.
            parms(3) = New OleDbParameter("@ClientCode", If(dxlookupClient.EditValue = Nothing, String.Empty, dxlookupClient.EditValue))
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ClientInsertandUpdateUDFForms"), parms, True)
            Dim Clientparms(0) As OleDbParameter
            Clientparms(0) = New OleDbParameter("@ClientCode", Convert.ToString(dxlookupClient.EditValue))
            ' The lookup is refilled directly, so unlike LoadUDFFormDropDown this does not reset
            ' EditValue to "".
            dxlookupUDFForms.ItemsSource = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetClientUDFForms"), Clientparms)
            FormOkbtn.Visibility = Windows.Visibility.Hidden
            FormAddbtn.Visibility = Windows.Visibility.Visible
            txtFormName.Visibility = Windows.Visibility.Collapsed
            CombEditbtn.Visibility = Windows.Visibility.Visible
            CombDeletebtn.Visibility = Windows.Visibility.Visible
            CombCancelbtn.Visibility = Windows.Visibility.Hidden
            dxlookupUDFForms.Visibility = Windows.Visibility.Visible
            ' The saved name is copied into the lookup's text here, before txtFormName is cleared
            ' two lines below. Reversing that order would copy an empty string.
            dxlookupUDFForms.Text = txtFormName.Text.Trim
            chkIsGlobal.Visibility = Windows.Visibility.Collapsed
            txtFormName.Text = ""
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Asks the database whether the typed name is already taken for this client. It returns two
    ''' outputs: a code of up to 3 characters and, up to 20 characters, the client that already has
    ''' it. Code 1 shows a plain message. Code 2 names that client when one is returned. The code is
    ''' returned to the caller, which treats 1 and 2 as blocking and lets any other value through.
    ''' </summary>
    Private Function CheckUDFDuplicateForms() As Integer
        Dim IsExists As New OleDbParameter("@Result", "")
        Dim clientCode As New OleDbParameter("@AvailClientCode", "")
        Dim parms(3) As OleDbParameter
        parms(0) = New OleDbParameter("@FormName", txtFormName.Text.Trim)
        parms(1) = New OleDbParameter("@ClientCode", If(dxlookupClient.EditValue = Nothing, String.Empty, dxlookupClient.EditValue))
        parms(2) = clientCode
        parms(3) = IsExists
        clientCode.Direction = ParameterDirection.Output
        clientCode.Size = 20
        IsExists.Direction = ParameterDirection.Output
        IsExists.Size = 3
        moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CheckClientUDFFormsIsExists"), parms, True)
        If IsExists.Value = 1 Then
            Dim lstButtonLabels As New List(Of String)
            lstButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Me, "Form name already exists", "Maintain Client OtherDetail Forms", MessageDialog.IconType.Warning, lstButtonLabels, Nothing, 1)
        ElseIf IsExists.Value = 2 Then
            Dim Result As String = ""
            If Convert.ToString(clientCode.Value) = "" Then
                Result = "Form name already exists"
            Else
                Result = "Form name already exists in Client " + Convert.ToString(clientCode.Value)
            End If
            Dim lstButtonLabels As New List(Of String)
            lstButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Me, Result, "Maintain Client OtherDetail Forms", MessageDialog.IconType.Warning, lstButtonLabels, Nothing, 1)
        End If
        Return IsExists.Value
    End Function
    ''' <summary>
    ''' Shared warning used by btnOk_Click when no form is selected.
    ''' </summary>
    Private Sub SelectUDFForm()
        Dim lstButtonLabels As New List(Of String)
        lstButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
        ShowMessage(Me, "Please Select Form", "Maintain Client OtherDetail Forms", MessageDialog.IconType.Warning, lstButtonLabels, Nothing, 1)
    End Sub
    ''' <summary>
    ''' Saves the field list of the selected form. Each visible row is written through the
    ''' insert-or-update statement with FormID, ParamID, Name, Prefix and OrderID, and rows dropped
    ''' in from the left grid carry ParamID 0. The ParamIDs queued in _value are then deleted, the
    ''' pending state is cleared, and the grid is reloaded from the database.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Try
            If dxlookupUDFForms.EditValue Is Nothing = True Then
                SelectUDFForm()
                ' Marking the event handled stops the click from going further when the save is
                ' refused.
                e.Handled = True
                Exit Sub
            End If
            If dxlookupUDFForms.EditValue.ToString = String.Empty Then
                SelectUDFForm()
                e.Handled = True
                Exit Sub
            End If
            ' Visible row index is used as the row handle, so the rows are sent in the order the
            ' grid shows them.
            For i As Integer = 0 To dxgFormGrid.VisibleRowCount - 1
                Dim parms(4) As OleDbParameter
                parms(0) = New OleDbParameter("@UDFFORMID", dxgFormGrid.GetCellValue(i, "FormID"))
                parms(1) = New OleDbParameter("@PARAMID", dxgFormGrid.GetCellValue(i, "ParamID"))
                parms(2) = New OleDbParameter("@UDFNAME", dxgFormGrid.GetCellValue(i, "Name"))
                parms(3) = New OleDbParameter("@UDFPREFIX", dxgFormGrid.GetCellValue(i, "Prefix"))
                parms(4) = New OleDbParameter("@SEQNO", dxgFormGrid.GetCellValue(i, "OrderID"))
                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ClientUDFInsertorUpdateFormParameter"), parms, True)
            Next
            ' Split turns "12**15" into "12" and "15", and one delete statement runs for each.
            Dim UDFarry() As String = Strings.Split(_value, "**")
            For Each Udf In UDFarry
                Dim parms1(0) As OleDbParameter
                parms1(0) = New OleDbParameter("@PARAMID", Udf)
                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteClientUDFParameter"), parms1, True)
            Next
            _value = ""
            _DragValue = 0
            LoadFormParameters(dxlookupUDFForms.EditValue)
            Dim lstButtonLabels As New List(Of String)
            lstButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Me, "Saved Successfully", "Maintain Client OtherDetail Forms", MessageDialog.IconType.Information, lstButtonLabels, Nothing, 1)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Puts the form row into rename mode with the current name in the box. It asks
    ''' CheckUDFFormIsGlobal, with Source "Client", whether the form is global, and shows the
    ''' checkbox only if it is. Either way chkIsGlobal keeps the value LoadFormParameters gave it,
    ''' and OK sends that value back.
    ''' </summary>
    Private Sub CombEditbtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CombEditbtn.Click
        Try
            ' EditValue is converted to a string for this test, so both Nothing and "" stop the
            ' edit.
            If String.IsNullOrEmpty(dxlookupUDFForms.EditValue) Then
                Exit Sub
            End If
            txtFormName.Text = dxlookupUDFForms.Text
            txtFormName.Visibility = Windows.Visibility.Visible
            FormOkbtn.Visibility = Windows.Visibility.Visible
            CombCancelbtn.Visibility = Windows.Visibility.Visible
            FormAddbtn.Visibility = Windows.Visibility.Hidden
            dxlookupUDFForms.Visibility = Windows.Visibility.Hidden
            CombEditbtn.Visibility = Windows.Visibility.Hidden
            CombDeletebtn.Visibility = Windows.Visibility.Hidden
            Dim IsGlobal As New OleDbParameter("@Result", "")
            Dim parmsIsGlobal(2) As OleDbParameter
            parmsIsGlobal(0) = New OleDbParameter("@FormId", dxlookupUDFForms.EditValue)
            parmsIsGlobal(1) = New OleDbParameter("@Source", "Client")
            parmsIsGlobal(2) = IsGlobal
            IsGlobal.Direction = ParameterDirection.Output
            IsGlobal.Size = 10
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CheckUDFFormIsGlobal"), parmsIsGlobal, True)
            If CBool(IsGlobal.Value) Then
                chkIsGlobal.Visibility = Windows.Visibility.Visible
            End If
            CombAddClicked = False
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub CombCancelbtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CombCancelbtn.Click
        InvokeClear()
    End Sub
    ''' <summary>
    ''' Returns the form row to lookup mode: it hides and empties the name box, shows the lookup
    ''' with Add, Edit and Delete, and hides OK, Cancel and the checkbox. CombAddClicked is left as
    ''' it is.
    ''' </summary>
    Private Sub InvokeClear()
        Try
            txtFormName.Visibility = Windows.Visibility.Collapsed
            txtFormName.Text = ""
            dxlookupUDFForms.Visibility = Windows.Visibility.Visible
            FormAddbtn.Visibility = Windows.Visibility.Visible
            CombEditbtn.Visibility = Windows.Visibility.Visible
            CombDeletebtn.Visibility = Windows.Visibility.Visible
            CombCancelbtn.Visibility = Windows.Visibility.Hidden
            FormOkbtn.Visibility = Windows.Visibility.Hidden
            chkIsGlobal.Visibility = Windows.Visibility.Collapsed
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Same confirmation rule as HandleCancel. Here, though, choosing Cancel simply leaves the
    ''' window open.
    ''' </summary>
    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Try

            If _DragValue = 1 Then
                Dim sMessage As String = ResCode.GetResourceString("CloseMessage")
                Dim msTitle As String = "Maintain Client OtherDetail Forms"
                Dim lstButtonLabels As New List(Of String)
                lstButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
                lstButtonLabels.Add(KHSkin.GetResourceString("CancelButton"))
                Dim Result As Integer = ShowMessage(Me, sMessage, msTitle, MessageDialog.IconType.Question, lstButtonLabels, Nothing, 1)
                If Result = 1 Then
                    Me.Close()
                End If
            Else
                Me.Close()
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unlike the bar delete item, the Delete key removes a stored field from the database at once
    ''' with DeleteUDFParameter. It therefore leaves _DragValue untouched, and closing does not
    ''' prompt. Rows with ParamID 0 exist only in the grid and are just removed.
    ''' </summary>
    Private Sub dxgFormGrid_PreviewKeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles dxgFormGrid.PreviewKeyDown
        Try
            Dim view = TryCast((TryCast(sender, DevExpress.Xpf.Grid.GridControl)).View, DevExpress.Xpf.Grid.TableView)
            If e.Key = Key.Delete Then
                If Convert.ToInt64(dxgFormGrid.GetCellValue(view.FocusedRowHandle, "ParamID")) <> 0 Then
                    Dim parms2(0) As OleDbParameter
                    parms2(0) = New OleDbParameter("@PARAMID", dxgFormGrid.GetCellValue(view.FocusedRowHandle, "ParamID"))
                    moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("DeleteUDFParameter"), parms2, True)
                End If
                view.DeleteRow(view.FocusedRowHandle)
                ' Only rows from the focused handle onward are renumbered, to handle + 1. For
                ' example, after deleting the third of five rows, the rows at handles 2 and 3 get
                ' OrderID 3 and 4, and the rows before them keep theirs.
                For i As Integer = 0 To dxgFormGrid.VisibleRowCount - 1
                    If i >= view.FocusedRowHandle Then
                        dxgFormGrid.SetCellValue(i, "OrderID", i + 1)
                    End If
                Next
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Removes the focused field from the grid and defers any database delete to btnOk. A stored
    ''' ParamID is appended to _value, for example "12" becomes "12**15", and _DragValue is set so
    ''' that closing asks first. All remaining rows are then renumbered 1..n.
    ''' </summary>
    Private Sub bDelete_ItemClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Bars.ItemClickEventArgs) Handles bDelete.ItemClick
        Dim view = DirectCast(dxgFormGrid.View, DevExpress.Xpf.Grid.TableView)
        If Convert.ToInt64(dxgFormGrid.GetCellValue(view.FocusedRowHandle, "ParamID")) <> 0 Then
            _DragValue = 1
            If _value = "" Then
                _value = dxgFormGrid.GetCellValue(view.FocusedRowHandle, "ParamID")
            Else
                _value = _value + "**" + dxgFormGrid.GetCellValue(view.FocusedRowHandle, "ParamID").ToString
            End If
        End If
        view.DeleteRow(view.FocusedRowHandle)
        For i As Integer = 0 To dxgFormGrid.VisibleRowCount - 1
            dxgFormGrid.SetCellValue(i, "OrderID", i + 1)
        Next

    End Sub
    ''' <summary>
    ''' Deletes the selected form through ClientUdfFormDelete. It then empties the field grid,
    ''' reloads the current client's forms, which clears the selection, and returns to lookup mode.
    ''' Only Nothing stops the call.
    ''' </summary>
    Private Sub CombDeletebtn_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles CombDeletebtn.Click
        Try
            Dim formId = dxlookupUDFForms.EditValue
            If formId Is Nothing = True Then
                Exit Sub
            End If
            Dim parmsform(0) As OleDbParameter
            parmsform(0) = New OleDbParameter("@FORMID", formId)
            moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ClientUdfFormDelete"), parmsform, True)
            dxgFormGrid.ItemsSource = Nothing
            LoadUDFFormDropDown(Convert.ToString(dxlookupClient.EditValue))
            InvokeClear()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Escape closes the window. When deletions are queued, the user is asked first, and both
    ''' answers mark the key handled; only answer 1 closes.
    ''' </summary>
    Private Sub MaintainOtherCaseDetailsForms_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            If _DragValue = 1 Then
                Dim lstButtonLabels As New List(Of String)
                lstButtonLabels.Add(KHSkin.GetResourceString("OkButton"))
                lstButtonLabels.Add(KHSkin.GetResourceString("CancelButton"))
                Dim iResult As Integer = ShowMessage(Me, ResCode.GetResourceString("CloseMessage"), "Maintain Client OtherDetail Forms", MessageDialog.IconType.Question, lstButtonLabels, Nothing, 1)
                Select Case iResult
                    Case 1
                        e.Handled = True
                        Me.Close()
                    Case 2
                        e.Handled = True
                End Select
            Else
                Me.Close()
            End If
        End If
    End Sub
    ''' <summary>
    ''' Runs on every close path, including the Close calls above. It takes the first
    ''' KnowYourClientTab among the main window's center page children. If that tab is visible, it
    ''' remembers the tab's selected form ID, reloads the tab's form dropdown and restores the ID,
    ''' so forms added, renamed or deleted here show up there.
    ''' </summary>
    Private Sub MaintainClientOtherDetails_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Try
            Dim frmCaseInfo As KnowYourClientTab = Nothing
            Dim item As Object = Nothing
            For Each item In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                ' Once a match is found, later items are only iterated, so the first matching tab
                ' wins.
                If frmCaseInfo Is Nothing Then frmCaseInfo = TryCast(item, KnowYourClientTab)
            Next
            If frmCaseInfo Is Nothing Then Exit Sub
            If frmCaseInfo.Visibility = Windows.Visibility.Visible Then
                Dim SelectFormId As Integer = frmCaseInfo.CmbUDFForm.EditValue
                frmCaseInfo.LoadUDFFormDropDown()
                frmCaseInfo.CmbUDFForm.EditValue = SelectFormId
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Moves the focused field up one place, which relies on OrderID running 1..n in handle order.
    ''' For example, at handle 3 the row at sorted position 3 gets 3 and the row above it gets 4, so
    ''' the rebuilt sorted table has them swapped. Handle 0 is left alone, and focus follows the row
    ''' to handle 2.
    ''' </summary>
    Private Sub barUpOne_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles barUpOne.Click
        Try
            Dim Rowhandle As Int32 = dxgformview.FocusedRowHandle
            If Rowhandle <> 0 Then
                Dim dt As DataTable = DirectCast(dxgFormGrid.ItemsSource, DataTable)
                dt.DefaultView.Sort = "OrderID ASC"
                Dim dv As New DataView(dt)
                dv.Sort = "OrderID ASC"
                dt = dv.ToTable
                ' Column index 0 is written; in the tables the drop handler builds, that column is
                ' OrderID.
                dv.Item(Rowhandle)(0) = Rowhandle
                dv.Item((Rowhandle - 1))(0) = Rowhandle + 1
                dv.Sort = "OrderID Asc"
                dxgFormGrid.ItemsSource = dv.ToTable
                dt.Dispose()

                dxgFormGrid.SelectItem(Rowhandle - 1)
                dxgFormGrid.View.Focus()
                dxgFormGrid.View.FocusedRowHandle = (Rowhandle - 1)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves the focused field down one place, under the same 1..n assumption. At handle 1, the row
    ''' there gets 3 and the row below it gets 2, so the two swap in the rebuilt table, and focus
    ''' goes to handle 2. The last row is left alone.
    ''' </summary>
    Private Sub barDownOne_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles barDownOne.Click
        Try
            Dim Rowhandle As Int32 = dxgformview.FocusedRowHandle
            Dim dt As DataTable = DirectCast(dxgFormGrid.ItemsSource, DataTable)
            If Rowhandle <> dt.Rows.Count - 1 Then
                dt.DefaultView.Sort = "OrderID ASC"
                Dim dv As New DataView(dt)
                dv.Sort = "OrderID ASC"
                dt = dv.ToTable
                dv.Item(Rowhandle)(0) = Rowhandle + 2
                dv.Item((Rowhandle + 1))(0) = Rowhandle + 1
                dv.Sort = "OrderID Asc"
                dxgFormGrid.ItemsSource = dv.ToTable
                dt.Dispose()
                dxgFormGrid.SelectItem(Rowhandle + 1)
                dxgFormGrid.View.Focus()
                dxgFormGrid.View.FocusedRowHandle = (Rowhandle + 1)
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves the focused field to the top. Its column 0 is set to 0 and the view is re-sorted. The
    ''' loop then writes handle + 1 into positions from the original handle down to 1, and position
    ''' 0 finally gets 1. For handle 3 this writes 4, 3, 2 and then 1. Focus ends on handle 0.
    ''' </summary>
    Private Sub barTop_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles barTop.Click
        Try
            Dim Rowhandle As Int32 = dxgformview.FocusedRowHandle
            Dim dt As DataTable = DirectCast(dxgFormGrid.ItemsSource, DataTable)
            If Rowhandle <> 0 Then
                dt.DefaultView.Sort = "OrderID ASC"
                Dim dv As New DataView(dt)
                dv.Sort = "OrderID ASC"
                dt = dv.ToTable
                dv.Item(Rowhandle)(0) = 0
                dv.Sort = "OrderID Asc"
                While Rowhandle > 0
                    dv.Item(Rowhandle)(0) = Rowhandle + 1
                    Rowhandle = Rowhandle - 1
                End While
                dv.Item(0)(0) = 1
                dxgFormGrid.ItemsSource = dv.ToTable
                dt.Dispose()

                dxgFormGrid.SelectItem(0)
                dxgFormGrid.View.Focus()
                dxgFormGrid.View.FocusedRowHandle = 0
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Moves the focused field to the bottom. Its column 0 is set to 0 and the view is re-sorted.
    ''' For each position after the original handle, the loop writes that position's own index, and
    ''' position 0 finally gets the row count. With five rows and handle 1, positions 2, 3 and 4 get
    ''' 2, 3 and 4, and position 0 gets 5.
    ''' </summary>
    Private Sub barBottom_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles barBottom.Click
        Try
            Dim Rowhandle As Int32 = dxgformview.FocusedRowHandle
            Dim dt As DataTable = DirectCast(dxgFormGrid.ItemsSource, DataTable)
            If Rowhandle <> dt.Rows.Count - 1 Then
                dt.DefaultView.Sort = "OrderID ASC"
                Dim dv As New DataView(dt)
                dv.Sort = "OrderID ASC"
                dt = dv.ToTable
                dv.Item(Rowhandle)(0) = 0
                dv.Sort = "OrderID Asc"
                While Rowhandle < dt.Rows.Count - 1
                    dv.Item(Rowhandle + 1)(0) = Rowhandle + 1
                    Rowhandle = Rowhandle + 1
                End While
                dv.Item(0)(0) = dt.Rows.Count

                dxgFormGrid.ItemsSource = dv.ToTable
                dt.Dispose()
                dxgFormGrid.SelectItem(dt.Rows.Count - 1)
                dxgFormGrid.View.Focus()
                dxgFormGrid.View.FocusedRowHandle = dt.Rows.Count - 1
            End If
        Catch ex As Exception
        End Try
    End Sub

    ''' <summary>
    ''' Starts a drag while the left button is held over a data row of either grid, provided that
    ''' grid has a selected row. From the left grid, the selected DataRow is sent so it can be added
    ''' as a new field. From the right grid, it is sent so it can be reordered. DoDragDrop blocks
    ''' until the drop ends, so the hint text shows only while the drag lasts.
    ''' </summary>
    Private Sub gvOtherCaseDetails_MouseMove(sender As System.Object, e As System.Windows.Input.MouseEventArgs) Handles gvOtherCaseDetails.MouseMove, dxgFormGrid.MouseMove
        If e.LeftButton = Input.MouseButtonState.Pressed Then
            If Not sender Is Nothing Then
                If sender Is gvOtherCaseDetails Then
                    If gvOtherCaseDetails Is Nothing Then
                        tbMessage.Text = String.Empty
                        Exit Sub
                    End If
                    If gvOtherCaseDetails.SelectedItem Is Nothing Then
                        tbMessage.Text = String.Empty
                        Exit Sub
                    End If
                ElseIf sender Is dxgFormGrid Then
                    If dxgFormGrid Is Nothing Then
                        tbMessage.Text = String.Empty
                        Exit Sub
                    End If
                    If dxgFormGrid.SelectedItem Is Nothing Then
                        tbMessage.Text = String.Empty
                        Exit Sub
                    End If
                End If
                If Not e.OriginalSource Is Nothing Then
                    If Globals.IsTryingToDragOrDropOnDataRow(e) Then
                        If sender Is gvOtherCaseDetails Then
                            tbMessage.Text = "Drag to the grid on the right to insert UDF field"
                            Dim sourceDataRow As DataRow = DirectCast(gvOtherCaseDetails.SelectedItem, System.Data.DataRowView).Row
                            DragDrop.DoDragDrop(gvOtherCaseDetails, sourceDataRow, DragDropEffects.All)
                            tbMessage.Text = String.Empty
                        Else
                            tbMessage.Text = "Drag within this grid to reorder UDF field. Drop will place dragged item before target."
                            Dim sourceDataRow As DataRow = DirectCast(dxgFormGrid.SelectedItem, System.Data.DataRowView).Row
                            DragDrop.DoDragDrop(dxgFormGrid, sourceDataRow, DragDropEffects.All)
                            tbMessage.Text = String.Empty
                        End If
                    End If
                End If
            End If
        Else
            tbMessage.Text = String.Empty
        End If
    End Sub
    ''' <summary>
    ''' Accepts only payloads carrying a DataRow, showing a copy cursor, so other dragged data
    ''' cannot be dropped on the field grid.
    ''' </summary>
    Private Sub Dragging(ByVal sender As Object, ByVal e As DragEventArgs) Handles dxgFormGrid.DragOver, dxgFormGrid.DragEnter, dxgFormGrid.DragLeave
        If e.Data.GetDataPresent("System.Data.DataRow") Then
            e.Effects = DragDropEffects.Copy
        Else
            e.Effects = DragDropEffects.None
        End If
    End Sub
    ''' <summary>
    ''' Handles a drop on the field grid, choosing the case from the columns of the dropped row's
    ''' table. A FILEPREFIX column means a new field from the left grid, which is appended.
    ''' Otherwise an OrderID column means a reorder within the grid. Failures in any step are
    ''' swallowed.
    ''' </summary>
    Private Sub dxgFormGrid_Drop(ByVal sender As Object, ByVal e As System.Windows.DragEventArgs) Handles dxgFormGrid.Drop
        If Not e Is Nothing Then
            If Not e.Data Is Nothing Then
                If e.Data.GetDataPresent("System.Data.DataRow") Then
                    Dim returnDataRow As DataRow = Nothing
                    Try
                        returnDataRow = TryCast(e.Data.GetData("System.Data.DataRow"), DataRow)
                    Catch
                        ' Fail gracefully so that the exception does not bubble up
                    End Try
                    If Not returnDataRow Is Nothing Then
                        If Not returnDataRow.Table Is Nothing Then
                            If Not returnDataRow.Table.Columns Is Nothing Then
                                Dim boolUTB As Boolean = False
                                Dim boolReorder As Boolean = False
                                If returnDataRow.Table.Columns.Contains("FILEPREFIX") Then
                                    boolUTB = True
                                ElseIf returnDataRow.Table.Columns.Contains("OrderID") Then
                                    boolReorder = True
                                End If
                                If boolUTB = True Then
                                    Dim dt As DataTable = Nothing
                                    Try
                                        dt = TryCast(dxgFormGrid.ItemsSource, DataTable)
                                    Catch
                                    End Try
                                    ' With no table bound yet, a table is built with the six
                                    ' columns the save loop and the reorder code read.
                                    If dt Is Nothing Then
                                        dt = New DataTable
                                        dt.Columns.Add("OrderID", GetType(Integer))
                                        dt.Columns.Add("Prompt")
                                        dt.Columns.Add("Name")
                                        dt.Columns.Add("Prefix")
                                        dt.Columns.Add("FormID")
                                        dt.Columns.Add("ParamID")
                                    End If
                                    Dim dr As DataRow = Nothing
                                    Try
                                        dr = dt.Rows.Add
                                    Catch
                                    End Try
                                    If Not dr Is Nothing Then
                                        Try
                                            ' OrderID is the row count after the add, so with
                                            ' three rows the new field gets 4. ParamID 0 marks it
                                            ' as not yet stored, and a missing form selection
                                            ' gives FormID 0.
                                            dr("OrderID") = dt.Rows.Count
                                            dr("Prompt") = returnDataRow("Prompt").ToString.Trim
                                            dr("Name") = returnDataRow("FIELDNAME").ToString.Trim
                                            dr("Prefix") = returnDataRow("FILEPREFIX").ToString.Trim
                                            dr("FormID") = Convert.ToInt64(If(dxlookupUDFForms.EditValue.ToString = "", 0, dxlookupUDFForms.EditValue))
                                            dr("ParamID") = 0
                                            dxgFormGrid.ItemsSource = dt
                                        Catch
                                        End Try
                                    End If
                                ElseIf boolReorder = True Then
                                    ' The dragged row is placed before the row it was dropped on.
                                    ' When no row is under the pointer, a drop more than 20 px
                                    ' down gets onOrderID 999999, which matches no row and so
                                    ' sends it to the end. A drop higher up keeps onOrderID 1,
                                    ' which puts it first.
                                    Dim MoveBeforeRow As DataRow = returnDataRow
                                    Dim DroppedOnRow As DataRow = GetDraggedOrDroppedOnDataRow(e)
                                    Dim targetPoint = e.GetPosition(dxgFormGrid)

                                    Dim onOrderID As Integer = 1
                                    Dim moveOrderID As Integer = CType(returnDataRow("OrderID"), Integer)
                                    If DroppedOnRow Is Nothing Then
                                        If targetPoint.Y > 20 Then
                                            onOrderID = 999999
                                        End If
                                    Else
                                        onOrderID = CType(DroppedOnRow("OrderID"), Integer)
                                    End If
                                    Dim dt As DataTable = Nothing
                                    Dim dtNew As DataTable = Nothing
                                    Try
                                        dt = TryCast(dxgFormGrid.ItemsSource, DataTable)
                                    Catch
                                    End Try
                                    If dt Is Nothing Then
                                        dt = New DataTable
                                        dt.Columns.Add("OrderID", GetType(Integer))
                                        dt.Columns.Add("Prompt")
                                        dt.Columns.Add("Name")
                                        dt.Columns.Add("Prefix")
                                        dt.Columns.Add("FormID")
                                        dt.Columns.Add("ParamID")
                                    End If
                                    dtNew = New DataTable
                                    dtNew.Columns.Add("OrderID", GetType(Integer))
                                    dtNew.Columns.Add("Prompt")
                                    dtNew.Columns.Add("Name")
                                    dtNew.Columns.Add("Prefix")
                                    dtNew.Columns.Add("FormID")
                                    dtNew.Columns.Add("ParamID")

                                    Dim RowCount As Integer = dt.Rows.Count
                                    Dim i As Integer = 0
                                    Dim OnID As Integer = 0
                                    Dim moveBeforeRowAdded As Boolean = False
                                    Dim UpRowHandle As Integer = -1
                                    ' Copies rows into dtNew numbered 1..n, inserting the dragged
                                    ' row when the target is reached and skipping its old copy.
                                    ' For example, with OrderIDs 1..4 and row 4 dropped on row 2,
                                    ' the result is 1, 4, 2, 3, and UpRowHandle is 1. Dropping a
                                    ' row on itself leaves the order unchanged.
                                    While i < RowCount
                                        returnDataRow = dt.Rows(i)
                                        If CInt(returnDataRow("OrderID")) = onOrderID Then
                                            Dim MoveBeforeRowNew As DataRow = dtNew.Rows.Add
                                            UpRowHandle = OnID
                                            OnID = OnID + 1
                                            MoveBeforeRowNew("OrderID") = OnID
                                            MoveBeforeRowNew("Prompt") = MoveBeforeRow("Prompt")
                                            MoveBeforeRowNew("Name") = MoveBeforeRow("Name")
                                            MoveBeforeRowNew("Prefix") = MoveBeforeRow("Prefix")
                                            MoveBeforeRowNew("FormID") = MoveBeforeRow("FormID")
                                            MoveBeforeRowNew("ParamID") = MoveBeforeRow("ParamID")
                                            moveBeforeRowAdded = True
                                        End If
                                        If returnDataRow("OrderID") <> moveOrderID Then
                                            Dim newdtRow As DataRow = dtNew.Rows.Add
                                            OnID = OnID + 1
                                            newdtRow("OrderID") = OnID
                                            newdtRow("Prompt") = returnDataRow("Prompt")
                                            newdtRow("Name") = returnDataRow("Name")
                                            newdtRow("Prefix") = returnDataRow("Prefix")
                                            newdtRow("FormID") = returnDataRow("FormID")
                                            newdtRow("ParamID") = returnDataRow("ParamID")

                                        End If
                                        i = i + 1
                                    End While
                                    ' No row matched the target, as with 999999, so the dragged
                                    ' row is appended last and focus goes to that last handle.
                                    If moveBeforeRowAdded = False Then
                                        Dim MoveBeforeRowNew As DataRow = dtNew.Rows.Add
                                        UpRowHandle = OnID
                                        OnID = OnID + 1
                                        MoveBeforeRowNew("OrderID") = OnID
                                        MoveBeforeRowNew("Prompt") = MoveBeforeRow("Prompt")
                                        MoveBeforeRowNew("Name") = MoveBeforeRow("Name")
                                        MoveBeforeRowNew("Prefix") = MoveBeforeRow("Prefix")
                                        MoveBeforeRowNew("FormID") = MoveBeforeRow("FormID")
                                        MoveBeforeRowNew("ParamID") = MoveBeforeRow("ParamID")
                                    End If
                                    ' The grid is switched to the rebuilt table, and the moved row
                                    ' is selected and focused at the handle recorded during the
                                    ' copy.
                                    dxgFormGrid.ItemsSource = dtNew
                                    If UpRowHandle > -1 Then
                                        dxgFormGrid.SelectItem(UpRowHandle)
                                        dxgformview.FocusedRowHandle = UpRowHandle
                                    End If
                                End If
                            End If
                        End If
                    End If
                End If
            End If
        End If
    End Sub
End Class
