Imports System.Data.OleDb

''' <summary>
''' A stored document's properties (name, date, class, subject), saved through the document
''' manager's update (UpdateDocManagerDoc). The file keeps its name on disk.
''' </summary>
Public Class DocumentPropertiesDialog
    Implements IDialog, IDisposable

    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled
    Public Property oDoc As DocumentListItem

    ''' <summary>
    ''' What the caller passed (CACommon passes whether the document goes on to a new action).
    ''' </summary>
    Public Property SendToNewAction As String

    Public Sub New(ByVal sSendToNewAction As String)
        InitializeComponent()
        SendToNewAction = sSendToNewAction
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        If oDoc Is Nothing Then Exit Sub
        txtDocumentName.Text = oDoc.DocumentName
        If oDoc.DocumentDate <> Date.MinValue Then txtDocumentDate.Text = oDoc.DocumentDate.ToString("dd/MM/yyyy")
        txtSubject.Text = oDoc.Subject
        cboDocumentClass.ItemsSource = DocumentClassItem.GetDiaryDocClasses(oDoc.MatterCode)
        cboDocumentClass.SelectedValue = oDoc.RowDocClass
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Dim dDate As Date
        If Not Date.TryParseExact(txtDocumentDate.Text.Trim, "dd/MM/yyyy", Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.None, dDate) Then
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Me, ResCode.GetResourceString("InvalidDate"), Me.Title, MessageDialog.IconType.Warning, oButtons, Nothing, 1)
            Exit Sub
        End If
        Dim sClass As String = If(cboDocumentClass.SelectedValue Is Nothing, oDoc.RowDocClass, cboDocumentClass.SelectedValue.ToString)
        Dim paramResult As New OleDbParameter("@Result", OleDbType.VarChar, 255)
        paramResult.Direction = ParameterDirection.Output
        Dim oParams() As OleDbParameter = {
            New OleDbParameter("@TrackReference", oDoc.TrackReference.ToString),
            New OleDbParameter("@Document", txtDocumentName.Text.Trim),
            New OleDbParameter("@DocumentDate", dDate.ToString("yyyy-MM-dd")),
            New OleDbParameter("@ClassCode", sClass),
            New OleDbParameter("@Subject", txtSubject.Text),
            New OleDbParameter("@DocumentPath", IO.Path.GetFileName(oDoc.FilePath)),
            paramResult}
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateDocManagerDoc"), oParams, True)
        oDoc.DocumentName = txtDocumentName.Text.Trim
        oDoc.DocumentDate = dDate
        oDoc.RowDocClass = sClass
        oDoc.Subject = txtSubject.Text
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub DocumentPropertiesDialog_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AfterLoad()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        HandleCancel()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
