' Adds an extra case-detail field to the currently open matter. When the host calls AfterLoad,
' PageLoadData fills the combo from a named SQL statement and shows the current matter's code,
' client name and description. The insert button runs Validate, then a named insert statement with
' the matter code and the chosen field, and reads an output result code. A result of 1 stores the
' field in srdDetailsOCD and sets DialogResult, 2 closes the dialog, and any other value shows an
' already-exists warning. Any exception from the insert is logged and the dialog stays open.
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Core
Imports NDde.Server
Imports TelleVia
Imports KHWPFMatSearch
Imports DevExpress.XtraScheduler.Services


Partial Public Class OtherCaseDetailsAddDialog
    Implements IDialog

    Dim _p1 As Integer
    Dim FILEPREFIX As String
    Dim FIELDNAME As String
    ''' <summary>
    ''' Shared, so the last successfully added field stays readable after the dialog closes and
    ''' across instances.
    ''' </summary>
    Public Shared srdDetailsOCD As String = ""
    Public Property Cancelled As Boolean Implements IDialog.Cancelled


#Region "Variable"

#End Region

#Region "Event"


    Private WithEvents m_oME As Window
#End Region
#Region "Constructor"
    Public Sub New(ByVal p1 As Integer, ByVal _FILEPREFIX As String, ByVal _FIELDNAME As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call. 
        _p1 = p1

        FILEPREFIX = _FILEPREFIX
        FIELDNAME = _FIELDNAME
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted


    End Sub

    ''' <summary>
    ''' PageLoadData runs only from here, so the combo and labels stay empty until the host calls
    ''' AfterLoad.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad

        PageLoadData()

    End Sub
#End Region

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call. 
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub


    Private Sub btn_Insert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)

        If Validate() Then
            Try
                ' Starts at 0 and becomes an output parameter below, so the statement can write
                ' its result code into it. OleDb binds parameters by position, so this array's
                ' order must match the statement's placeholders.
                Dim oParam = New OleDbParameter("@Result", 0)
                Dim op As OleDbParameter() =
                    {
                        New OleDbParameter("@CaseCode", Globals.oMainWindow.moCurrentMatter.MatterCode),
                        New OleDbParameter("@FIELDNAME", cmbDetails.EditValue),
                        oParam
                    }
                oParam.Direction = ParameterDirection.Output
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("OtherCaseDetailsInsert"), op, True)

                ' The value goes through ToString, so a DBNull result becomes an empty string,
                ' Integer.Parse throws, and the Catch below logs it.
                If Integer.Parse(oParam.Value.ToString()) = 1 Then

                    srdDetailsOCD = cmbDetails.EditValue.ToString()
                    ' In a window shown with ShowDialog, setting DialogResult also closes it.
                    DialogResult = True

                Else
                    If Integer.Parse(oParam.Value.ToString()) = 2 Then
                        Me.Close()
                    Else
                        Dim listButtons = New List(Of String)
                        listButtons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                        ' The message offers only a Cancel button. A return of 0 closes the
                        ' dialog, and any other return leaves it open for another choice.
                        Dim intOK = Globals.ShowMessage(Me.m_oME, ResCode.GetResourceString("OtherCaseDetailsAlreadyExist", Globals.CaseLabel), ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Warning, listButtons, Nothing, 1)
                        If intOK = 0 Then
                            Me.Close()
                        End If
                    End If
                End If
            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End If
    End Sub

    Private Sub btn_Close_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape closes the dialog without inserting anything.
    ''' </summary>
    Private Sub MaintainOtherCaseDetailAdd_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub PageLoadData()
        Dim dtFIELDNAME As DataTable = New DataTable()
        dtFIELDNAME = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("OtherCaseDetailsloadCmb"))
        cmbDetails.ItemsSource = dtFIELDNAME
        txtCaseCode.Content = Globals.oMainWindow.moCurrentMatter.MatterCode
        txtName.Content = Globals.oMainWindow.moCurrentMatter.ClientName
        txtAddress.Content = Globals.oMainWindow.moCurrentMatter.MatterDescription

    End Sub
    ''' <summary>
    ''' Only the exact placeholder text fails the check, so any other text passes, including empty
    ''' text. It returns False even after closing the window, so the caller still skips the insert.
    ''' </summary>
    Private Function Validate()
        'Kiem tra du lieu
        If cmbDetails.Text = "Select a field" Then
            Dim listButtons As New List(Of String)
            listButtons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
            Dim intOK = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectField"), ResCode.GetResourceString("OtherCaseDetails", Globals.CaseLabel), MessageDialog.IconType.Warning, listButtons, Nothing, 1)
            If intOK = 0 Then
                Me.Close()
            End If
            Return False
        End If

        Return True
    End Function

End Class
