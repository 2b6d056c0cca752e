Imports System.Data.OleDb
Imports DevExpress.Xpf.Grid
Imports EvlaVel
Imports EvlaVel.ResCode

Public Class MergeCaseAssociate
    Implements IDialog
    Private _Contype As String
    Private _Namecode As String
    Private _CaseCode As String
    Private _dtEmail As DataTable
    Private MultiAddStatus As Integer = 0
    Private FromForm As String
    Public Property oAssociateCode As String = String.Empty
    Public Property oAssociateType As String = String.Empty
    ''' <summary>
    ''' The grid is filled here, after the dialog has loaded, rather than in the constructor.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        Call loadGrid()
    End Sub
    Sub New(ByVal namecode As String, ByVal contype As String, ByVal case1 As String, Optional ByVal email As DataTable = Nothing, Optional ByVal _FromForm As String = "")
        InitializeComponent()
        _Contype = contype
        _Namecode = namecode
        _CaseCode = case1
        _dtEmail = email
        FromForm = _FromForm
    End Sub
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal Value As Boolean)
            _Cancelled = Value
        End Set
    End Property
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub
    Private Sub loadGrid()
        Try
            ' With no email table passed in, the dialog is in merge mode and loads candidates for
            ' this case, name and contact type. With a table, it only lists the associates given.
            If _dtEmail Is Nothing Then
                Dim parameters() As OleDbParameter = _
                      {New OleDbParameter("@CASECODE", _CaseCode),
                       New OleDbParameter("@NAMECODE", _Namecode),
                       New OleDbParameter("@CONTYPE", _Contype)}
                dxgMergeCase.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("FetchMergeCaseAssociates"), parameters)
                btn_Select.Visibility = Windows.Visibility.Visible
                btn_Chose.Visibility = Windows.Visibility.Collapsed
                oDlg.FormHeaderCaption.Text = "Select Merge " + CaseLabel + " " + AssociateLabel
            Else
                dxgMergeCase.ItemsSource = _dtEmail
                btn_Select.Visibility = Windows.Visibility.Collapsed
                btn_Chose.Visibility = Windows.Visibility.Visible
                oDlg.FormHeaderCaption.Text = AssociateLabel + "s With Same Email ID"
            End If
        Catch Ex As Exception
            Application.LogHandledError(Ex)
        End Try
    End Sub
    Private Sub MergeCasae()
        Try
            Dim Buttons As New List(Of String)
            Buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Buttons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
            ' The prompt shows the current name code and the focused row's name code. A selection
            ' of 1 is taken as confirmation.
            Dim selection As Integer = GetWindow(Me).ShowMessage(GetResourceString("MergeCase", New String() {_Namecode, dxgMergeCase.GetFocusedRowCellValue("NAMECODE").ToString().Trim(), CaseLabel, AssociateLabel}), GetResourceString("CaseAssociate", New String() {CaseLabel, AssociateLabel}), MessageDialog.IconType.Question, Buttons, Nothing, 1)
            If selection = 1 Then
                Dim parameters() As OleDbParameter = _
                       {New OleDbParameter("@NAMECODE", _Namecode),
                        New OleDbParameter("@NEWNAMECODE", dxgMergeCase.GetFocusedRowCellValue("NAMECODE").ToString().Trim()),
                        New OleDbParameter("@NEWCONTYPE", dxgMergeCase.GetFocusedRowCellValue("CODE").ToString().Trim())}
                ' The current name code is merged into the focused row's name code, and that row's
                ' CODE becomes the new contact type.
                moKHD.FillDataTable(GetSQLStatement("MergeCaseAssociates"), parameters, True)
                ' DialogResult is set to True only after the merge statement has run. Declining
                ' leaves the dialog open.
                Me.DialogResult = True
                Close()
            End If
        Catch Ex As Exception
            Application.LogHandledError(Ex)
        End Try
    End Sub
    ''' <summary>
    ''' These parameters hide the public oAssociateType and oAssociateCode properties, so this
    ''' method leaves those properties unchanged.
    ''' </summary>
    Public Sub Saveoncase(ByVal oAssociateType As String, ByVal oAssociateCode As String)
        Try
            Dim outParam As New OleDbParameter("@Result", 0)
            Dim Parameters = _
                          {New OleDbParameter("@CASECODE", Globals.oMainWindow.moCurrentMatter.MatterCode),
                           New OleDbParameter("@CONTYPE", oAssociateType),
                           New OleDbParameter("@NAMECODE", oAssociateCode),
                           New OleDbParameter("@FORCECONNUM", 0),
                           outParam}
            outParam.Direction = ParameterDirection.Output
            outParam.OleDbType = OleDbType.Integer
            outParam.Value = 1
            moKHD.ExecuteNonQuery(GetSQLStatement("InsertCaseContactForProfessional"), Parameters, True)
            Dim IsAddAnyway As Integer = 0
            ' A result of 1 means the associate is already on the case. The user must confirm
            ' before the second insert runs.
            If outParam.Value = 1 Then
                Dim Buttons As New List(Of String)
                Buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Buttons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                Dim selection As Integer = GetWindow(Me).ShowMessage(GetResourceString("AssociateAlreadyExist", New String() {oAssociateType, CaseLabel, AssociateLabel}), GetResourceString("CaseAssociate", New String() {CaseLabel, AssociateLabel}), MessageDialog.IconType.Question, Buttons, Nothing, 1)
                If selection = 1 Then
                    IsAddAnyway = 1
                End If
            Else
                IsAddAnyway = 1
            End If
            ' When the user declines, the dialog stays open so another row can be picked.
            If IsAddAnyway = 1 Then
                Dim addParameters() As OleDbParameter = _
                     {New OleDbParameter("@CASECODE", Globals.oMainWindow.moCurrentMatter.MatterCode),
                       New OleDbParameter("@CONTYPE", oAssociateType),
                       New OleDbParameter("@NAMECODE", oAssociateCode),
                       New OleDbParameter("@FORCECONNUM", 0)}
                moKHD.ExecuteNonQuery(GetSQLStatement("InsertCaseContactForProfessional"), addParameters, True)

                Me.DialogResult = True
                Close()
            End If
        Catch Ex As Exception
            Application.LogHandledError(Ex)
        End Try
    End Sub
    Private Sub dxgMergeCaseView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles dxgMergeCaseView.RowDoubleClick
        ' With no selected row nothing happens. Values are still read from the focused row.
        If dxgMergeCase.SelectedItems.Count <> 0 Then
            ' Which button is visible tells which mode loadGrid picked. Visible Choose means the
            ' same-email list; otherwise a double-click starts a merge.
            If btn_Chose.Visibility = Windows.Visibility.Visible Then
                ' When opened from AddProfessional, nothing is saved. The caller reads the picked
                ' code and type from the properties after DialogResult is True.
                If FromForm = "AddProfessional" Then
                    oAssociateCode = dxgMergeCase.GetFocusedRowCellValue("NAMECODE").ToString()
                    ' CODE is upper-cased and trimmed before being returned as the associate type.
                    oAssociateType = dxgMergeCase.GetFocusedRowCellValue("CODE").ToString().ToUpper().Trim()
                    Me.DialogResult = True
                    Me.Close()
                Else
                    ' Saveoncase takes the type first and the name code second.
                    Saveoncase(dxgMergeCase.GetFocusedRowCellValue("CODE").ToString().ToUpper().Trim(), dxgMergeCase.GetFocusedRowCellValue("NAMECODE").ToString().Trim())
                End If

            Else
                MergeCasae()
            End If
        End If
    End Sub
    Private Sub btn_Select_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btn_Select.Click
        MergeCasae()
    End Sub

    Private Sub btn_Cancel_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btn_Cancel.Click
        Me.DialogResult = False
        Close()
    End Sub

    Private Sub btn_Chose_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btn_Chose.Click
        If dxgMergeCase.SelectedItems.Count <> 0 Then
            If FromForm = "AddProfessional" Then
                oAssociateCode = dxgMergeCase.GetFocusedRowCellValue("NAMECODE").ToString()
                oAssociateType = dxgMergeCase.GetFocusedRowCellValue("CODE").ToString().ToUpper().Trim()
                Me.DialogResult = True
                Me.Close()
            Else
                Saveoncase(dxgMergeCase.GetFocusedRowCellValue("CODE").ToString().ToUpper().Trim(), dxgMergeCase.GetFocusedRowCellValue("NAMECODE").ToString().Trim())
            End If

        End If
    End Sub
End Class
