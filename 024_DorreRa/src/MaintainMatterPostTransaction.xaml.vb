' A WPF dialog that posts a new accounts transaction against a matter or edits an existing one.
' The constructor fixes the mode: the long overload stores the transaction's values and sets
' _IsEdit, and the others leave it False. On load, the transaction-type lookup is filled from the
' database. In edit mode the controls are then filled and the fields that cannot change are
' disabled. The post button validates first, then SavePostTransaction runs a parameterised insert
' or an XML-driven update, and the window closes only once _Saved is set.
Imports System.Windows.Input
Imports DevExpress.Xpf.Controls
Imports DevExpress.Xpf.Grid
Imports System.Windows
Imports System.Windows.Controls
Imports DataTransferKH
Imports System.Xml
Imports System.Data

Public Class MatterPostTransactionWindow
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' Identifies the row being edited. It is only sent in the update XML and stays 0 for new
    ''' transactions.
    ''' </summary>
    Private Property RecordID As Integer = 0
    Dim _MatterCode As String
    Dim _transactionType As String
    Dim AccountsTransType As String
    Dim _IsEdit As Boolean = False
    Dim _transDate As String
    Dim _transDescription As String
    Dim _transCode As String
    Dim _transAmount As String
    Dim _transVAT As String
    Dim _transReference As String
    Dim _transAcSeq As String
    ''' <summary>
    ''' True when the next click in the amount box (or the VAT box) should select all its text. It
    ''' starts True so the first click selects everything.
    ''' </summary>
    Dim _GotFocus As Boolean = True
    ''' <summary>
    ''' Set by SavePostTransaction once the database call returns. The post button closes the window
    ''' only when it is True.
    ''' </summary>
    Dim _Saved As Boolean = False
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        txtCaseCode.MaxLength = Globals.MatterCodeSize  ' Add MatterCodeSize to MatterCode 
        ' Only this constructor wires the VAT box to the amount box's select-on-click handlers, so
        ' the other constructors leave the VAT box with its default click behaviour.
        AddHandler txtVAT.LostFocus, AddressOf txtAmount_LostFocus  ' Add LostFocus Event
        AddHandler txtVAT.PreviewMouseLeftButtonUp, AddressOf txtAmount_PreviewMouseLeftButtonUp    ' Add PreviewMouseLeftButtonUp Event
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub New(MatterCode As String, TransactionType As String)

        ' This call is required by the designer.
        InitializeComponent()
        _MatterCode = MatterCode
        _transactionType = TransactionType
        ' Only shows the matter code. The insert takes its matter code from the main window's
        ' current matter, not from this field.
        txtCaseCode.Text = MatterCode
        txtCaseCode.MaxLength = Globals.MatterCodeSize  ' Add MatterCodeSize to MatterCode 
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    ''' <summary>
    ''' Edit-mode constructor. Values are only stored here and are pushed into the controls by
    ''' SetValueForEdit during Window_Loaded, after the lookup has its items.
    ''' </summary>
    Public Sub New(MatterCode As String, TransactionType As String, TransDate As String, TransDescription As String, TransCode As String,
                   TransAmount As String, TransVAT As String, TransReference As String, TransAcSeq As String, RecordID As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        Me.RecordID = RecordID
        _MatterCode = MatterCode
        _transactionType = TransactionType
        _transDate = TransDate
        _transDescription = TransDescription
        _transCode = TransCode
        _transAmount = TransAmount
        _transVAT = TransVAT
        _transReference = TransReference
        _transAcSeq = TransAcSeq
        _IsEdit = True
        txtCaseCode.MaxLength = Globals.MatterCodeSize  ' Add MatterCodeSize to MatterCode 
        ' Add any initialization after the InitializeComponent() call.

    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad

    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    ''' <summary>
    ''' Releases timers through the IDialog hook however the window is closed, whether by button,
    ''' Escape or the title bar.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState


    End Sub
    Private Sub btnPostTransaction_Click_1(sender As Object, e As RoutedEventArgs)
        If (ValidateManditoryFields()) Then
            SavePostTransaction()
            ' The window stays open when the save failed, so the message in lblError can be read
            ' and the entry retried.
            If (_Saved) Then Me.Close()
        End If
    End Sub

    Private Sub btnCancel_Click_1(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub
    Private Sub Window_Loaded_1(sender As Object, e As RoutedEventArgs)
        Dim oData As New DataTable
        Try
            Dim params() As System.Data.OleDb.OleDbParameter = {
                     New System.Data.OleDb.OleDbParameter("@Code", If(_transCode Is Nothing, "", _transCode))}
            oData = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("MATFetchTrasanctionType"), params)
            ' An empty result leaves the lookup with no items, so validation will then stop on the
            ' transaction type.
            If (oData.Rows.Count > 0) Then lkTransactionType.ItemsSource = oData
            ' Edit values are applied after the item source is set, so the lookup can match the
            ' stored code.
            If (_IsEdit) Then
                SetValueForEdit()

            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    Private Sub txtAmount_LostFocus(sender As Object, e As RoutedEventArgs) Handles txtAmount.LostFocus
        _GotFocus = True
    End Sub
    Private Sub txtAmount_PreviewMouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles txtAmount.PreviewMouseLeftButtonUp
        ' A click just after focus arrives selects all and clears the flag. A later click selects
        ' all again if text is still selected, otherwise it clears the selection.
        If (_GotFocus) Then
            TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
            _GotFocus = False
        ElseIf ((TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength > 0)) Then
            TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectAll()
        Else
            TryCast(sender, DevExpress.Xpf.Editors.TextEdit).SelectionLength = 0
        End If

    End Sub
    Private Sub MaintainMatterPostTransaction_KeyDown(sender As Object, e As KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        ' Close Window when press "ESCAPE" Key
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' An insert sends every field as its own parameter. An edit sends only the description, the
    ''' reference and RecordID as attributes of a single Transaction element.
    ''' </summary>
    Private Sub SavePostTransaction()
        Try
            If (_IsEdit = False) Then
                Dim oParam() As System.Data.OleDb.OleDbParameter = {
                    New System.Data.OleDb.OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode),
                    New System.Data.OleDb.OleDbParameter("@AccType", _transactionType),
                    New System.Data.OleDb.OleDbParameter("@ActrnDate", If(deCaseDate.EditValue.HasValue = True, Convert.ToDateTime(deCaseDate.EditValue.ToString()), DBNull.Value)),
                    New System.Data.OleDb.OleDbParameter("@ActrnCode", If(lkTransactionType.EditValue Is Nothing = True, "", lkTransactionType.EditValue)),
                    New System.Data.OleDb.OleDbParameter("@AcTrnDesc", txtDescription.Text),
                    New System.Data.OleDb.OleDbParameter("@ActrnAmt", txtAmount.Text),
                    New System.Data.OleDb.OleDbParameter("@ActrnVat", If(txtVAT.Text = "", 0.00, txtVAT.Text)),
                    New System.Data.OleDb.OleDbParameter("@AcTrnRef", txtReference.Text)}
                DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MATInsertTransaction"), oParam, True)
            Else
                Dim oXMLDoc As New XmlDocument
                Dim oTransaction As XmlElement = oXMLDoc.CreateElement("Transaction")
                oXMLDoc.AppendChild(oTransaction)
                oTransaction.SetAttribute("ACTRNDESC", txtDescription.Text)
                oTransaction.SetAttribute("ACTRNREF", txtReference.Text)
                oTransaction.SetAttribute("RecordID", RecordID.ToString)
                Dim sSQL As String
                sSQL = ResCode.GetSQLStatement("MATUpdateTransaction")
                Dim oParams() As System.Data.OleDb.OleDbParameter = {
                    New System.Data.OleDb.OleDbParameter("@XML", oXMLDoc.OuterXml)}
                DBCode.moKHD.ExecuteNonQuery(sSQL, oParams, True)
            End If
            _Saved = True
            ' Set only when the insert or update did not throw. On failure the error is logged,
            ' shown to the user, and the window stays open.
            Me.DialogResult = True

        Catch ex As Exception
            Application.LogHandledError(ex)
            ' WPF throws when DialogResult is set on a window not opened with ShowDialog. By then
            ' _Saved is True, so this message appears only when the insert, update or parameter
            ' building failed.
            If (Not _Saved) Then lblError.Content = ex.Message
        End Try
    End Sub
    Private Sub SetValueForEdit()
        txtCaseCode.Text = _MatterCode
        ' An empty date string leaves the date editor blank. Any other value must be convertible
        ' by CDate, or Window_Loaded's handler logs the error and the remaining fields stay
        ' unfilled.
        If (_transDate <> "") Then
            deCaseDate.EditValue = CDate(_transDate)
        End If
        txtDescription.Text = _transDescription
        lkTransactionType.EditValue = _transCode
        txtAmount.Text = _transAmount
        txtVAT.Text = _transVAT
        txtReference.Text = _transReference
        ' Date, type, amount and VAT are locked because the update only writes the description and
        ' the reference.
        deCaseDate.IsEnabled = False
        lkTransactionType.IsEnabled = False
        deCaseDate.IsEnabled = False
        txtAmount.IsEnabled = False
        txtVAT.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Checks the fields in the order date, description, amount, type. The first failure writes its
    ''' resource message, focuses that control and returns False, and success clears lblError.
    ''' </summary>
    Private Function ValidateManditoryFields() As Boolean
        Dim bResult As Boolean = True
        If (deCaseDate.EditValue.HasValue = False) Then
            bResult = False
            lblError.Content = ResCode.GetResourceString("EnterTransactionDate")
            deCaseDate.Focus()
        ElseIf (txtDescription.Text = "") Then
            bResult = False
            lblError.Content = ResCode.GetResourceString("EnterDescription")
            txtDescription.Focus()
        ElseIf (txtAmount.Text = "") Or (txtAmount.Text = "0.00") Then
            bResult = False
            lblError.Content = ResCode.GetResourceString("EnterAmount")
            txtAmount.Focus()
        ElseIf (lkTransactionType.EditValue = "") Then
            bResult = False
            lblError.Content = ResCode.GetResourceString("EnterTransactionType")
            lkTransactionType.Focus()
        Else
            bResult = True
            lblError.Content = ""
        End If
        Return bResult
    End Function


End Class
