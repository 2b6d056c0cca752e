' A WPF dialog for adding an other-detail field to the current client. When the dialog's AfterLoad
' runs, it fills the field combo from a stored SQL statement and shows the current matter's code,
' client name and description. On insert it checks that a field is chosen, then runs an insert
' statement with the client code and chosen field and reads back a numeric result code. Code 1
' records the field and closes with DialogResult True, code 2 just closes, and any other code
' warns that the field already exists.
Imports System.Data.SqlClient
Imports System.Windows
Imports DevExpress.Xpf.Editors
Imports System.Data.OleDb
Imports KHButtons


Public Class MaintainClientOtherDetailsDialog
    Inherits Window
    Implements IDialog

#Region "Global"
    '----variables--
    '-public
    '-functions
    '-friends
    Public Shared srdDetailsOCD As String = ""

    Public Property Cancelled() As Boolean Implements IDialog.Cancelled


#Region "submodules _ functions"
    Dim _p1 As Integer
    Dim FILEPREFIX As String
    Dim FIELDNAME As String


    ''' <summary>
    ''' Fills the title from the current client label before storing the passed values.
    ''' </summary>
    Public Sub New(ByVal p1 As Integer, ByVal _FILEPREFIX As String, ByVal _FIELDNAME As String)
        ' This call is required by the designer.
        InitializeComponent()
        Me.Title = "Maintain " + Globals.ClientLabel + " Other Details"

        _p1 = p1
        FILEPREFIX = _FILEPREFIX
        FIELDNAME = _FIELDNAME

    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' The combo box has no items until this runs, so an insert needs it to have been called first.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        PageLoadData()
    End Sub

#End Region

#End Region

#Region "Initialize Form Related Stuff"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        Me.Title = "Maintain " + Globals.ClientLabel + " Other Details"
    End Sub
#End Region

#Region "Dialog Form related Functions"

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
#End Region

#Region "Form and Control Events"

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
#End Region

#Region "Pass Vars between dialogs"


    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
#End Region

#Region "Buttons and Controls"
    Private Sub btn_Insert_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        If Validate() Then
            Try
                ' DialogResult is set only once the insert reports result code 1.
                Dim param1 As New OleDbParameter("@Result", "")
                Dim oParams() As OleDbParameter =
                    {
                        New OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode),
                        New OleDbParameter("@FIELDNAME", cmbDetails.EditValue),
                          param1
                    }

                ' An output string parameter needs its Direction and Size set before execution, so
                ' that the provider can return up to 255 characters into it.
                param1.Direction = ParameterDirection.Output
                param1.Size = 255

                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ClientOtherDetailsInsert"), oParams, True)

                ' The output is read as text and parsed. A non-numeric result, such as an empty
                ' value, makes Integer.Parse throw, and the Catch below handles it.
                If Integer.Parse(param1.Value.ToString) = 1 Then
                    srdDetailsOCD = cmbDetails.EditValue.ToString()
                    ' Setting DialogResult on a window opened with ShowDialog closes it, and
                    ' ShowDialog then returns True.
                    DialogResult = True

                ElseIf Integer.Parse(param1.Value.ToString) = 2 Then
                    ' Closes without setting DialogResult, so the caller does not see the True
                    ' that code 1 produces.
                    Me.Close()
                Else
                    ' Reached for any result code other than 1 or 2, for example 0. The dialog
                    ' stays open so the user can pick another field.
                    Dim buttonNames As New List(Of String)
                    buttonNames.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), "Already Exists", "Maintain Client OtherDetails Form", MessageDialog.IconType.Warning, buttonNames, Nothing, 1)
                End If
            Catch ex As System.Exception
                ' Errors are logged and shown to the user.
                Application.LogHandledError(ex)
                Dim errButtonNames As New List(Of String)
                errButtonNames.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ex.Message, "Maintain Client OtherDetails Form", MessageDialog.IconType.Warning, errButtonNames, Nothing, 1)

            End Try


        End If


    End Sub

    Private Sub btn_Close_Click(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape closes the dialog the same way the Close button does, with no insert.
    ''' </summary>
    Private Sub MaintainOtherCaseDetailAdd_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

#End Region

#Region "Page_Load"
    Private Sub PageLoadData()

        Dim oTable As New System.Data.DataTable
        ' The empty table created above is replaced by the query result, which becomes the combo's
        ' item source.
        oTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("OtherCaseDetailsloadCmb"))
        cmbDetails.ItemsSource = oTable

        txtCaseCode.Content = Globals.oMainWindow.moCurrentMatter.MatterCode
        txtName.Content = Globals.oMainWindow.moCurrentMatter.ClientName
        txtAddress.Content = Globals.oMainWindow.moCurrentMatter.MatterDescription
    End Sub
#End Region

#Region "Validations"
    Private Function Validate()
        ' Only the exact placeholder text is rejected. Any other displayed text, including an
        ' empty one, passes validation.
        If cmbDetails.Text = "Select a field" Then
            Dim buttonNames As New List(Of String)
            buttonNames.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectField"), ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Warning, buttonNames, Nothing, 1)
            Return False
        Else
            Return True
        End If

    End Function
#End Region

End Class
