' Provides a dialog that creates a new case type or edits an existing one, depending on whether
' the constructor receives an empty code. The constructor fills the department lookup and, in edit
' mode, loads the stored row into the fields. The OK handler checks the code and description and
' fills in a default precedent path when none is given. It creates that folder only when blob
' storage is off, then runs one save statement whose operation flag ("I" or "U") follows the
' constructor's code. The browse button turns a chosen folder into a path under the precedent
' folder. When blob storage is on, the path field is read-only and follows the description as it
' is typed.
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Bars
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.IO
Imports System.Windows.Controls.Grid
Imports System.Windows
Imports System.Windows.Forms

Partial Public Class AddCaseTypeDialog
    Implements IDialog

    ''' <summary>
    ''' Backing field for the IDialog Cancelled flag; nothing in this class assigns it, so it stays
    ''' False unless a caller sets it.
    ''' </summary>
    Private _Cancelled As Boolean

    Public Property Cancelled() As Boolean _
            Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get

        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set

    End Property

    ''' <summary>
    ''' The IDialog callbacks here have empty bodies, so calling them has no effect on this dialog.
    ''' </summary>
    Public Sub HandleCancel() _
            Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() _
            Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() _
            Implements IDialog.AfterLoad


    End Sub


    ''' <summary>
    ''' Empty means a new case type; at save time this decides between the "I" and "U" operation
    ''' flags.
    ''' </summary>
    Private _strCaseType As String = ""
    Public Sub New(strCaseTypeCode As String)

        ' This call is required by the designer.
        InitializeComponent()
        ' In blob storage mode the path is never browsed or typed. The field is shown with the
        ' info background and takes neither clicks nor focus, and its text comes from the
        ' description handler attached at the end of the constructor.
        If DorreRa.Globals.UseAzureBlobStorage = True Then
            btnPath.Visibility = Visibility.Collapsed
            txtPrecedentDocuments.Background = SystemColors.InfoBrush
            txtPrecedentDocuments.IsHitTestVisible = False
            txtPrecedentDocuments.Focusable = False
        End If
        _strCaseType = strCaseTypeCode

        ' Loads departments with no code first, so a new case type still gets a list; edit mode
        ' reloads the list below with the stored department code.
        LoadDepartments()

        ' A non-empty code switches the dialog into edit mode.
        If strCaseTypeCode.Length > 0 Then
            Try
                Me.Title = ResCode.GetResourceString("ChangeCaseType", New String() {DorreRa.Globals.CaseLabel})
                ' The code identifies the row to update, so it cannot be changed while editing.
                Me.txtCode.IsReadOnly = True
                Dim oTbl As DataTable

                Dim params() As OleDb.OleDbParameter = _
                    {
                        New OleDbParameter("@CaseTypeCode", strCaseTypeCode)
                    }

                oTbl = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetCaseTypeDetails"), params)
                

                ' If no row is found, the fields stay blank even though the title already says the
                ' case type is being changed.
                If ((Not oTbl Is Nothing) AndAlso (oTbl.Rows.Count > 0)) Then
                    txtCode.Text = oTbl.Rows(0).Item("CaseTypeCode").ToString
                    txtDescription.Text = oTbl.Rows(0).Item("CaseTypeDescription").ToString
                    txtPrecedentDocuments.Text = oTbl.Rows(0).Item("CaseTypeDocumentPath").ToString

                    ' Reloads the list with the stored department as @DptCode before EditValue is
                    ' set, so the lookup is filled from a query that received that code.
                    LoadDepartments(oTbl.Rows(0).Item("Department").ToString)
                    LookupDepartment.EditValue = oTbl.Rows(0).Item("Department").ToString

                    ' Flags are stored as "Y"/"N"; any other value, including a null column (which
                    ' gives an empty string), leaves the box unchecked.
                    chkAccounts.IsChecked = (oTbl.Rows(0).Item("IsAccount").ToString = "Y")
                    chkLigitation.IsChecked = (oTbl.Rows(0).Item("IsLigitation").ToString = "Y")
                    chkConveyancing.IsChecked = (oTbl.Rows(0).Item("IsConveyancing").ToString = "Y")
                    chkProbate.IsChecked = (oTbl.Rows(0).Item("IsProbate").ToString = "Y")
                    chkDebt.IsChecked = (oTbl.Rows(0).Item("IsDebt").ToString = "Y")
                    chkGenerals.IsChecked = (oTbl.Rows(0).Item("IsGeneral").ToString = "Y")

                    ChkRetired.IsChecked = (oTbl.Rows(0).Item("Retired").ToString = "Y")

                End If
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If


        ' Attached only after the stored description is loaded, so filling the field above does
        ' not overwrite the saved path with a derived one.
        If DorreRa.Globals.UseAzureBlobStorage = True Then
            AddHandler txtDescription.EditValueChanged, AddressOf txtDescription_EditValueChanged
        End If
    End Sub


    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) _
            Implements IDialog.KillMyTimers

    End Sub

    ''' <summary>
    ''' Closing always runs KillMyTimers, which has an empty body in this class.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() _
            Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnOkay_Click(sender As Object, e As RoutedEventArgs) Handles btnOkay.Click
        Try

            ' Validation runs code first, then description; each failure shows a warning and
            ' returns, leaving the dialog open.
            If String.IsNullOrEmpty(txtCode.Text.Trim) Then
                Dim blist As New List(Of String)
                blist.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                DorreRa.Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterCode"),
                                                ResCode.GetResourceString("CaseActionFlow", New String() {DorreRa.Globals.CaseLabel}), MessageDialog.IconType.Warning, blist, Nothing, 1)
                Return


            End If

            If String.IsNullOrEmpty(txtDescription.Text.Trim) Then
                Dim blist As New List(Of String)
                blist.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                DorreRa.Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterDescription"),
                                                ResCode.GetResourceString("CaseActionFlow", New String() {DorreRa.Globals.CaseLabel}), MessageDialog.IconType.Warning, blist, Nothing, 1)
                Return

            End If


            ' if a path has been entered, create the folder if it is not already there
            Try
                ' strFolder is set only when the path was left blank, so only the default path is
                ' ever created on disk. For description "Wills", the field shows
                ' PrecedentFolder\Wills, while the folder is created as PrecedentFolderUNC\Wills.
                Dim strFolder As String = String.Empty
                If txtPrecedentDocuments.Text.Trim.Length > 0 Then
                Else
                    txtPrecedentDocuments.Text = System.IO.Path.Combine(DorreRa.Globals.PrecedentFolder, txtDescription.Text.Trim)
                    strFolder = System.IO.Path.Combine(DorreRa.Globals.PrecedentFolderUNC, txtDescription.Text.Trim)
                End If
                
                ' With blob storage on, no folder is created, although the default path text is
                ' still filled in above.
                If DorreRa.Globals.UseAzureBlobStorage = False Then
                    If String.IsNullOrEmpty(strFolder) = False Then
                        If KHNetworkSecurity.NetworkSecurity.DirectoryExists(strFolder) = False Then
                            KHNetworkSecurity.NetworkSecurity.DirectoryCreate(strFolder)
                        End If
                    End If
                End If
                
            Catch ex As Exception
                ' inform the user
                Dim blist As New List(Of String)
                ' A folder that cannot be created only produces a warning; the save below still
                ' runs with the path text already set.
                blist.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                DorreRa.Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ErrorCreateStorageFolder", {Me.txtPrecedentDocuments.Text}),
                                                ResCode.GetResourceString("CaseActionFlow", New String() {DorreRa.Globals.CaseLabel}), MessageDialog.IconType.Warning, blist, Nothing, 1)
            End Try


            ' next is the part that inserts the record

            Dim params() As OleDb.OleDbParameter = _
                    {
                         New OleDb.OleDbParameter("@WKTYPE", DBNull.Value),
                         New OleDb.OleDbParameter("@WKCODE", txtCode.Text.Trim),
                         New OleDb.OleDbParameter("@WKDESC", txtDescription.Text.Trim),
                         New OleDb.OleDbParameter("@WKACTION", DBNull.Value),
                         New OleDb.OleDbParameter("@WKACCSRN", IIf(chkAccounts.IsChecked.Value = True, "Y", "N")),
                         New OleDb.OleDbParameter("@WKSRNLIT", IIf(chkLigitation.IsChecked.Value = True, "Y", "N")),
                         New OleDb.OleDbParameter("@WKSRNCON", IIf(chkConveyancing.IsChecked.Value = True, "Y", "N")),
                         New OleDb.OleDbParameter("@WKSRNPRB", IIf(chkProbate.IsChecked.Value = True, "Y", "N")),
                         New OleDb.OleDbParameter("@WKSRNDRC", IIf(chkDebt.IsChecked.Value = True, "Y", "N")),
                         New OleDb.OleDbParameter("@WKSRNGEN", IIf(chkGenerals.IsChecked.Value = True, "Y", "N")),
                         New OleDb.OleDbParameter("@WKPATH", txtPrecedentDocuments.Text.Trim),
                         New OleDb.OleDbParameter("@Dept", If(LookupDepartment.EditValue Is Nothing, "", LookupDepartment.EditValue)),
                         New OleDbParameter("@SourceMatter", DBNull.Value),
                         New OleDb.OleDbParameter("@Operation", IIf(_strCaseType = "", "I", "U")),
                         New OleDb.OleDbParameter("@Retired", If(ChkRetired.IsChecked = True, "Y", "N"))
}

            ' OleDb binds parameters by position, so the array order must match the statement.
            ' Checkboxes go back as "Y"/"N", a missing department is sent as "", and the operation
            ' is "I" for a new code or "U" for an edit. The scalar is converted to a string, and
            ' only "True" counts as success.
            Dim sCheck As String = CStr(DBCode.moKHD.ExecuteScalar(DorreRa.ResCode.GetSQLStatement("AddNewCaseType"), params, True))
            ' This is set before the result is checked, so the setup dialog sees the code even
            ' when the save reports that the code already exists.
            CaseWorkflowSetupDialog.NewAddedCaseType = txtCode.Text.Trim
            ' Any result other than "True" is reported as a duplicate code, and the dialog stays
            ' open for correction.
            If sCheck <> "True" Then
                Dim blist As New List(Of String)
                blist.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                DorreRa.Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CaseTypeExists", {txtCode.Text.Trim, DorreRa.Globals.CaseLabel}),
                                                ResCode.GetResourceString("CaseActionFlow", New String() {DorreRa.Globals.CaseLabel}), MessageDialog.IconType.Warning, blist, Nothing, 1)
                Return
            Else
                ' Setting DialogResult True tells the opener that the save succeeded.
                Me.DialogResult = True
                Me.Close()
                Return

            End If


        Catch ex As Exception
            ' Unexpected errors are logged without a message to the user, and the dialog stays
            ' open.
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The picked folder must start with a known base path, compared in lower case. The remainder,
    ''' with one leading backslash removed, is recombined under PrecedentFolder. Example: with base
    ''' B, picking B\Wills\Leases leaves "\Wills\Leases", then "Wills\Leases", giving
    ''' PrecedentFolder\Wills\Leases. Picking the base itself, or a folder outside it, leaves the
    ''' field unchanged.
    ''' </summary>
    Private Sub btnPath_Click(sender As Object, e As RoutedEventArgs) Handles btnPath.Click
        Dim oFBD As Forms.FolderBrowserDialog = New Forms.FolderBrowserDialog

        Dim strCons As String = String.Empty

        Dim strCheckFolder As String = String.Empty

        Dim strFolder As String = String.Empty

        Dim strPrecedentFolder As String = String.Empty

        ' The blob mode base is EvlavelDocGenFolderPath. File mode uses the UNC path first and the
        ' mapped PrecedentFolder as a second choice.
        If DorreRa.Globals.UseAzureBlobStorage Then
            strCons = DorreRa.Globals.EvlavelDocGenFolderPath
            strFolder = DorreRa.Globals.EvlavelDocGenFolderPath

            oFBD.SelectedPath = DorreRa.Globals.EvlavelDocGenFolderPath

        Else
            strCons = DorreRa.Globals.PrecedentFolderUNC
            strFolder = DorreRa.Globals.PrecedentFolder

            oFBD.SelectedPath = DorreRa.Globals.PrecedentFolderUNC

        End If
        Dim rslt As Forms.DialogResult = oFBD.ShowDialog()

        If rslt = Forms.DialogResult.OK Then

            If DorreRa.Globals.UseAzureBlobStorage = True Then
                ' IndexOf returning 0 means the selected path begins with the base, ignoring case.
                If oFBD.SelectedPath.ToLower.IndexOf(strCons.ToLower) = 0 Then

                    strPrecedentFolder = oFBD.SelectedPath.Substring(strCons.Length)
                    If Not String.IsNullOrEmpty(strPrecedentFolder) Then
                        If strPrecedentFolder.Substring(0, 1) = "\" Then
                            strPrecedentFolder = strPrecedentFolder.Substring(1)
                        End If
                    Else
                        Exit Sub
                    End If
                Else
                    Exit Sub
                End If
            Else
                ' selected path is not in the cons folder
                If oFBD.SelectedPath.ToLower.IndexOf(strCons.ToLower) <> 0 Then
                    ' Reached only when the selection is not under the UNC path; it is then tried
                    ' against the mapped precedent folder.
                    If oFBD.SelectedPath.ToLower.IndexOf(strFolder.ToLower) = 0 Then
                        strPrecedentFolder = oFBD.SelectedPath.Substring(strFolder.Length)
                        If Not String.IsNullOrEmpty(strPrecedentFolder) Then
                            If strPrecedentFolder.Substring(0, 1) = "\" Then
                                strPrecedentFolder = strPrecedentFolder.Substring(1)

                            End If

                        Else
                            Exit Sub
                        End If
                    Else
                        Exit Sub
                    End If

                Else
                    ' selected path is in the cons folder

                    strPrecedentFolder = oFBD.SelectedPath.Substring(strCons.Length)
                    If Not String.IsNullOrEmpty(strPrecedentFolder) Then
                        If strPrecedentFolder.Substring(0, 1) = "\" Then
                            strPrecedentFolder = strPrecedentFolder.Substring(1)
                        End If
                    Else
                        Exit Sub
                    End If
                End If
            End If
            ' The relative part is always placed under PrecedentFolder, including in blob mode
            ' where it was cut from a different base.
            If Not String.IsNullOrEmpty(strPrecedentFolder) Then

                txtPrecedentDocuments.Text = System.IO.Path.Combine(DorreRa.Globals.PrecedentFolder, strPrecedentFolder)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Cancel hides the window rather than closing it and sets no DialogResult, while Escape closes
    ''' it.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.Hide()
    End Sub

    Private Sub AddCaseType_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub LoadDepartments(Optional Departmentcode As String = "")
        Try

            'Fill Dept
            Dim params1() As OleDb.OleDbParameter

            params1 = New OleDbParameter() _
            {
               New OleDbParameter("@MasterName", "Departments"),
               New OleDbParameter("@Retired", "N"),
               New OleDbParameter("@DptCode", Departmentcode)
            }

            Dim ds0 As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(DorreRa.ResCode.GetSQLStatement("MaintainLoadMaster"), params1, True)

            If ds0.Tables(0).Rows.Count > 0 Then
                ds0.Tables(0).Rows.Add("", "")
                LookupDepartment.ItemsSource = ds0.Tables(0)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub txtDescription_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        ' The description is passed through MakeFilePathEvenSafer here, but not in the default
        ' path that the OK handler builds.
        txtPrecedentDocuments.Text = System.IO.Path.Combine(DorreRa.Globals.PrecedentFolder, DorreRa.Globals.MakeFilePathEvenSafer(Me.txtDescription.Text))
    End Sub
End Class
