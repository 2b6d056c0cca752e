Imports System.Data.OleDb
Imports System.Windows

''' <summary>
''' An e-mail that an action template sends: its addressees, subject and text. Added or changed from the action window's
''' Email tab; read with FetchWorkFlowEmail and saved with SaveWorkFlowEmail; DeleteWorkFlowEmail removes one.
''' </summary>
Partial Public Class EmailDialog
    Inherits Window
    Implements DocAssistHost

    Private ReadOnly msMode As String
    Private ReadOnly msRecordID As String
    Private ReadOnly msActionCode As String

    ''' <param name="sMode">"Add" or "Modify".</param>
    ''' <param name="sRecordID">The e-mail's record (empty when adding).</param>
    ''' <param name="sActionCode">The action template's code.</param>
    Public Sub New(ByVal sMode As String, ByVal sRecordID As String, ByVal sActionCode As String)
        InitializeComponent()
        msMode = sMode
        msRecordID = If(sRecordID, String.Empty).Trim
        msActionCode = sActionCode
        Title = sActionCode & " - " & If(sMode = "Modify", "Change E-mail", "Add E-mail")
        If sMode = "Modify" Then
            Dim dt As DataTable = FetchRecord("FetchWorkFlowEmail", New OleDbParameter("@RecordID", msRecordID))
            txtTo.Text = FirstRowText(dt, "ADDRESSTO")
            txtCC.Text = FirstRowText(dt, "CCTO")
            txtBCC.Text = FirstRowText(dt, "BCCTO")
            txtSubject.Text = FirstRowText(dt, "SUBJECT")
            txtBody.Text = FirstRowText(dt, "TEXT")
        End If
    End Sub

    Private Sub btnOK_Click(sender As Object, e As RoutedEventArgs) Handles btnOK.Click
        If txtTo.Text.Trim = String.Empty Then
            Refuse(lblError, txtTo, "EnterEmailAddress")
        Else
            SaveAndClose(Me, "SaveWorkFlowEmail", New OleDbParameter("@RecordID", If(msMode = "Modify", msRecordID, "0")),
                New OleDbParameter("@ActionCode", msActionCode), New OleDbParameter("@AddressTo", txtTo.Text.Trim), New OleDbParameter("@CCTo", txtCC.Text.Trim),
                New OleDbParameter("@BCCTo", txtBCC.Text.Trim), New OleDbParameter("@Subject", txtSubject.Text.Trim), New OleDbParameter("@Text", txtBody.Text))
        End If
    End Sub

    ''' <summary>Document Assist's code (message 4099) is pasted into the field that has the focus here.</summary>
    Public Sub PasteDocAssistCode() Implements DocAssistHost.PasteDocAssistCode
        DatabaseWindow.PasteDocAssistCode(Me)
    End Sub

End Class
