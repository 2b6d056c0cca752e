' Links a workflow document to a system file field and saves that link through a stored SQL
' statement. The document code always comes from the WorkFlowBrowseDocuments dialog: its shared
' ActionCode is copied into txtDocument whenever the box is clicked, gains focus, or a button is
' pressed. On OK, the field, document, previous document, optional flag and status go out as OleDb
' parameters. An output result of 1 closes the dialog with DialogResult True; any other result
' shows a warning and leaves it open.
Imports System.ComponentModel

Imports System.IO
Imports System.IO.Path
Imports System.Data
Imports System.Data.SqlClient
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Threading
Imports System.Windows.Interop

Imports DevExpress
Imports DevExpress.Data
Imports DevExpress.Utils
Imports DevExpress.Xpf
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Docking
Imports DevExpress.XtraPrinting

Imports KHSkins



Partial Public Class MaintainSystemFileDocumentsDialog
    Inherits Window
    Implements IDialog

    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Private WithEvents m_oME As Window

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Private DocActionCode As String
    Private DocActionDescription As String

    Public _status As String = ""

#Region " Constructors "

    Public Sub New()
        Me.SetBinding(DataContextProperty, "DorreRa.KHSkin")
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Pre-fills the field name. OK only saves when txtField holds text, so a dialog built without
    ''' a name saves nothing unless the markup fills the box.
    ''' </summary>
    Public Sub New(ByVal _FieldName As String)
        Me.SetBinding(DataContextProperty, "DorreRa.KHSkin")
        InitializeComponent()
        txtField.Text = _FieldName
    End Sub

#Region "Detect Key Down"
    ''' <summary>
    ''' Escape closes without setting DialogResult, so a caller sees the same outcome as Cancel.
    ''' </summary>
    Private Sub MaintainSystemFileDocuments_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
#End Region

#End Region

#Region " Methods "

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

#End Region

#Region " Window Methods "

    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region

    ''' <summary>
    ''' Insert the selected document for the system file field
    ''' </summary>
    Private Sub btnOk_Click_1(sender As Object, e As RoutedEventArgs)
        If Valid() Then
            If txtField.Text <> "" Then
                ' Seeded with 0 and marked Output with a size below, so the statement can write
                ' its result code back into it.
                Dim paramStatus As New OleDb.OleDbParameter("@Result", 0)
                Dim arParams(5) As OleDb.OleDbParameter
                arParams(0) = New OleDb.OleDbParameter("@Field", txtField.Text.Trim)
                arParams(1) = New OleDb.OleDbParameter("@Document", txtDocument.Text.Trim)
                ' Falls back to the current document when AddDocumentAssistDialog holds no old
                ' document. For example, an empty OldDoc and document "X" send "X" for both
                ' @Document and @OldDocument.
                arParams(2) = New OleDb.OleDbParameter("@OldDocument", If(Not AddDocumentAssistDialog.OldDoc.Trim = String.Empty, AddDocumentAssistDialog.OldDoc.Trim, txtDocument.Text.Trim))
                arParams(3) = New OleDb.OleDbParameter("@Optional", If(chkOptional.IsChecked, "Y", "N"))
                arParams(4) = New OleDb.OleDbParameter("@Status", If(_status = "True", "True", "False"))
                arParams(5) = paramStatus

                paramStatus.Direction = ParameterDirection.Output
                paramStatus.Size = 255

                ' OleDb binds parameters by position, so this array's order has to follow the
                ' placeholders in the SystemFileInsertDocument statement.
                moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SystemFileInsertDocument"), arParams, True)

                ' Only a result of 1 counts as success. Any other value is reported to the user as
                ' an existing document.
                If Integer.Parse(paramStatus.Value.ToString()) = 1 Then
                    Me.DialogResult = True
                    Me.Close()
                Else
                    Dim oDV As New List(Of String)
                    oDV.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(m_oME, ResCode.GetResourceString("UDFDOCExist"), ResCode.GetResourceString("CaseActionFlow"), MessageIcons.IconType.Warning, oDV, Nothing, 1)
                    Return
                End If
            End If
        Else
            Return
        End If
    End Sub

    Private Sub btnCancel_Click_1(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    Private Sub txtDocument_MouseDown_1(sender As Object, e As MouseButtonEventArgs)
        BrowserDocument()
    End Sub

    Private Sub txtDocument_GotFocus(sender As Object, e As RoutedEventArgs) Handles txtDocument.GotFocus
        BrowserDocument()
    End Sub

    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        BrowserDocument()
    End Sub

    ''' <summary>
    ''' On an empty document, Valid opens the browser and fills txtDocument but still returns False.
    ''' The user must then press OK again to save.
    ''' </summary>
    Private Function Valid()

        If txtDocument.Text.ToString() = "" Then
            Dim aDialog As New WorkFlowBrowseDocuments("")
            aDialog.ShowDialog()
            DocActionCode = WorkFlowBrowseDocuments.ActionCode
            DocActionDescription = WorkFlowBrowseDocuments.ActionDescription
            Me.txtDocument.Text = DocActionCode
            Return False

        End If
        Return True

    End Function

    ''' <summary>
    ''' txtDocument is overwritten with whatever ActionCode holds once the browser closes, so its
    ''' text always mirrors the shared selection.
    ''' </summary>
    Private Sub BrowserDocument()
        Dim aDialog As New WorkFlowBrowseDocuments("")
        aDialog.ShowDialog()
        DocActionCode = WorkFlowBrowseDocuments.ActionCode
        DocActionDescription = WorkFlowBrowseDocuments.ActionDescription
        Me.txtDocument.Text = DocActionCode
    End Sub

End Class
