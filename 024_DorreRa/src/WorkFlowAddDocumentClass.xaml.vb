' Shows a dialog for entering a new document class or editing an existing one, and saves it
' through a single SQL statement. The constructor stores the mode and the existing values.
' AfterLoad then calls LoadData, which copies them into the controls in Modify mode. OK checks
' that a code was entered and calls SaveDocument. The dialog closes with DialogResult True only
' when the database returns "True"; any other reply is shown as a warning.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports DevExpress.Xpf.Editors
Imports KHSkins

Public Class DocumentClassDialog
    Inherits System.Windows.Window
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadData()
    End Sub

#Region "Variables"
    Private Status As String

    Dim ClassCode As String
    Dim ClassDescription As String
    Dim ClassRetired As String
#End Region
    ''' <summary>
    ''' The values are only stored here; they reach the controls later, when AfterLoad runs
    ''' LoadData.
    ''' </summary>
    Sub New(ByVal status1 As String, ByVal code As String, ByVal descriptn As String, ByVal retired As String)
        Status = status1
        ClassCode = code
        ClassDescription = descriptn
        ClassRetired = retired
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    ''' <summary>
    ''' KillMyTimers does nothing in this class, so closing needs no cleanup.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ' Trimming first means a code of only spaces is rejected, just like an empty one.
        If String.IsNullOrEmpty(txtCode.Text.Trim) Then
            Dim aryButtons As New List(Of String)
            aryButtons.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, aryButtons, Nothing, 1)
            Exit Sub
        End If

        SaveDocument()
    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.Close()
    End Sub

    Private Sub WorkFlowAddDocumentClass_KeyDown(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown
        ' Escape closes the dialog without setting DialogResult, the same as Cancel.
        If e.Key = Windows.Input.Key.Escape Then Me.Close()
    End Sub

    Public Sub LoadData()
        ' Any status other than "Modify" leaves every field blank and the code editable.
        If Status = "Modify" Then
            txtCode.IsReadOnly = True
            txtCode.Text = ClassCode
            txtDescription.Text = ClassDescription
            ' Only "Y" checks the box; any other stored value, including an empty one, leaves it
            ' unchecked.
            If ClassRetired = "Y" Then
                chkRetired.IsChecked = True
            Else
                chkRetired.IsChecked = False
            End If
        End If
    End Sub

    Public Sub SaveDocument()
        Dim oParam() As OleDbParameter
        Dim TempMsg As String

        ReDim oParam(3)

        oParam(0) = New OleDbParameter("@ClassCode", txtCode.Text.Trim)
        ' A null or empty description is sent as an empty string.
        oParam(1) = New OleDbParameter("@ClassDescription", If(String.IsNullOrEmpty(txtDescription.Text), "", txtDescription.Text.Trim))
        oParam(2) = New OleDbParameter("@Retired", If(chkRetired.IsChecked, "Y", "N"))
        oParam(3) = New OleDbParameter("@Status", If(Status Is "Modify", "False", "True"))

        ' The statement's scalar result is text: "True" means success, and anything else is
        ' treated as the message to show.
        TempMsg = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("InsertDocumentClass"), oParam, True)

        ' The shared class code is updated before the result is checked, so it changes even when
        ' the save fails.
        WorkFlowDocumentClass.ClassCode = txtCode.Text.Trim
        If TempMsg <> "True" Then
            Dim aryButtons As New List(Of String)
            aryButtons.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(GetWindow(Me), TempMsg, ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, aryButtons, Nothing, 1)
            Exit Sub
        End If
        DialogResult = True
        Close()
    End Sub
End Class
