' Shows a dialog for adding one associate detail field to the associate whose code was passed to
' the constructor. When the dialog loads, AfterLoad fills the combo with every associate field
' from a SQL query. Insert checks the selection and then runs the save statement with the
' associate code, the fixed prefix and the chosen field name. The integer output parameter decides
' the outcome: the dialog is accepted, it is closed, or a warning is shown.
Imports System.ComponentModel
Imports System.Windows
Imports DevExpress.Xpf.Core
Imports KHSkins
Imports System.Data.OleDb

Public Class AssociateOtherDetailAddWindow
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
        PageLoadData()
    End Sub
    ''' <summary>
    ''' Set only when the save reports 1, just before DialogResult becomes True, so callers should
    ''' read it only after an accepted dialog.
    ''' </summary>
    Public FieldName As String = ""
    Dim sAssociateCode As String
    Private WithEvents m_oME As Window
    Public Sub New(ByVal AssociateCode As String)
        InitializeComponent()
        sAssociateCode = AssociateCode
    End Sub
    Public Sub New()
        InitializeComponent()
    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers


    End Sub
    Private Sub Window_Closing(ByVal sender As System.Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyClass.Closing

        KillMyTimers(True)

    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    Private Sub btn_Insert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnInsert.Click
        InsertUDF()
    End Sub
    Private Sub btn_Close_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnClose.Click
        Me.Close()
    End Sub
    Private Sub MaintainOtherCaseDetailAdd_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then
            Me.Close()
        End If
    End Sub
    Private Sub PageLoadData()
        Dim dt As DataTable = Nothing

        dt = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchAllAssociateUDFs"))
        cmbDetails.ItemsSource = dt

    End Sub
    ''' <summary>
    ''' Compares the combo text with the placeholder "Select a field". A button result of 0 on the
    ''' warning closes the whole dialog, not just the message.
    ''' </summary>
    Private Function Validate()
        Dim oReturn As Object
        If cmbDetails.Text = "Select a field" Then

            Dim ReturnList As New List(Of String)
            ReturnList.Add(KHSkin.GetResourceString("CancelButton"))
            Dim oResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectField"), ResCode.GetResourceString("OtherCaseDetails", Globals.AssociateLabel), MessageDialog.IconType.Warning, ReturnList, Nothing, 1)
            If oResult = 0 Then
                Me.Close()
            End If
            oReturn = False

        Else
            oReturn = True
        End If
        Return oReturn
    End Function
    Private Sub InsertUDF()
        Try
            If Validate() Then
                Dim sFilePrefix As String = "AUD:"
                Dim sFieldName As String = cmbDetails.EditValue.ToString()
                ' The statement fills this output value, and it is read after ExecuteNonQuery
                ' returns.
                Dim oResult As New OleDbParameter("@Result", 0)
                oResult.Direction = ParameterDirection.Output
                Dim oParams() As System.Data.OleDb.OleDbParameter = _
                                       {New System.Data.OleDb.OleDbParameter("@NAMECODE", sAssociateCode),
                                        New System.Data.OleDb.OleDbParameter("@FILEPREFIX", sFilePrefix),
                                        New System.Data.OleDb.OleDbParameter("@FIELDNAME", sFieldName), oResult}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SaveAssociateUDF"), oParams, True)

                ' Integer.Parse throws on a null or non-numeric result, and the Catch below logs
                ' that. A result of 1 sets DialogResult True, which closes the window as accepted.
                ' A result of 2 closes it without setting DialogResult, and any other value shows
                ' the already-exists warning.
                If Integer.Parse(oResult.Value.ToString) = 1 Then
                    FieldName = sFieldName
                    Me.DialogResult = True
                Else
                    If Integer.Parse(oResult.Value.ToString) = 2 Then
                        Me.Close()
                    Else
                        Dim ReturnList As New List(Of String)
                        ReturnList.Add(KHSkin.GetResourceString("CancelButton"))
                        Dim oResult1 As Integer = Globals.ShowMessage(Me.m_oME, ResCode.GetResourceString("OtherCaseDetailsAlreadyExist", Globals.AssociateLabel), ResCode.GetResourceString("OtherCaseDetails", Globals.AssociateLabel), MessageDialog.IconType.Warning, ReturnList, Nothing, 1)
                        If oResult1 = 0 Then
                            Me.Close()
                        End If
                    End If
                End If

            End If

        Catch ex As Exception
            ' Errors are only logged, so the dialog stays open and the user can try again.
            Application.LogHandledError(ex)
        End Try
    End Sub


End Class
