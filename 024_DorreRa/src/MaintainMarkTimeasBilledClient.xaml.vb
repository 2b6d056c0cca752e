' A WPF dialog that marks a client's time as billed up to a date, or unmarks it by invoice number.
' The constructor's choice sets the mode, which save then reads to pick the required fields, the
' confirmation text and the SQL statement. Save checks the inputs, asks for confirmation and runs
' the chosen statement with the client code, date and invoice number. The contact picker fills in
' the client code and the name shown in the confirmation.
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

Public Class MaintainMarkTimeasBilledClient
    Implements IDialog
    ''' <summary>
    ''' Mode flag: 0 marks and 1 unmarks. It is set only in the constructor.
    ''' </summary>
    Dim _status As Object = 0
    Private WithEvents m_oME As Window
    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub
    ''' <summary>
    ''' Set only by the contact picker, so a client code typed by hand leaves it Nothing in the
    ''' confirmation text.
    ''' </summary>
    Private _Name As String

    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' A choice of 1 gives unmark mode with the date hidden. Any other value gives mark mode.
    ''' </summary>
    Sub New(ByVal _Choice As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        If _Choice = 1 Then
            _status = 1
            Me.Title = "Unmark Time As Billed By " + Globals.ClientLabel
            txtDate.Visibility = Windows.Visibility.Collapsed
            lblDate.Visibility = Windows.Visibility.Collapsed
        Else
            Me.Title = "Mark Time As Billed By " + Globals.ClientLabel
        End If
    End Sub

    Private Sub btnSave_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnSave.Click
        Try
            If txtClientCode.Text = "" Then
                lblError.Content = "Please enter the " + Globals.ClientLabel + " code"
                Exit Sub
            ElseIf txtInvoiceNo.Text = "" Then
                lblError.Content = "Please enter the invoice no"
                Exit Sub
            ElseIf txtDate.DateTime.HasValue = False AndAlso _status = 0 Then
                lblError.Content = "Please enter the date"
                Exit Sub
            End If

            Dim btns As New List(Of String)

            btns.Add(KHSkin.GetResourceString("OkButton"))
            btns.Add(KHSkin.GetResourceString("CancelButton"))

            ' In unmark mode the message shows the invoice number, and in mark mode it shows the
            ' date. Only a return of 1 goes on to the update.
            Dim lRet As Integer = ShowMessage(m_oME, ResCode.GetResourceString(If(_status = 1, "UnMarkBilled", "MarkBilled"), _Name, CStr(If(_status = 1, txtInvoiceNo.Text, CObj(txtDate.DateTime)))), ResCode.GetResourceString("ConfirmMessage"), MessageDialog.IconType.Information, btns, Nothing, 1)

            If lRet = 1 Then
                ' OleDb binds parameters by position, so these three must stay in the order the
                ' SQL statements expect.
                Dim aParams(2) As System.Data.OleDb.OleDbParameter

                aParams(0) = New System.Data.OleDb.OleDbParameter("@ClientCode", txtClientCode.Text.Trim)
                ' In unmark mode the date is usually empty, so an empty string is sent in its
                ' place.
                aParams(1) = New System.Data.OleDb.OleDbParameter("@ToDate", If(txtDate.DateTime.HasValue = False, "", CObj(txtDate.DateTime)))
                aParams(2) = New System.Data.OleDb.OleDbParameter("@InvoiceNo", txtInvoiceNo.Text)

                If _status = 1 Then
                    moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UnMarkTimeBilledByClient"), aParams, True)
                Else
                    moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MarkTimeBilledByClient"), aParams, True)
                End If

                Me.DialogResult = True
                Me.Close()
            End If
        Catch exx As Exception
            ' The error is logged and the dialog stays open for another try.
            Application.LogHandledError(exx)
        End Try
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub btnSelectContact_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Dim dlg As New ContactSelectionDialog(False)

        dlg.Owner = Window.GetWindow(Me)
        dlg.ShowDialog()

        ' Both paths dispose the picker before leaving.
        If dlg.Cancelled = True Then
            dlg.Dispose()
            dlg = Nothing
            Exit Sub
        End If

        Dim oContact As ContactInfo = dlg.SelectedContact
        dlg.Dispose()
        dlg = Nothing

        If Not oContact Is Nothing Then
            txtClientCode.Text = oContact.Code
            _Name = oContact.Name
        End If
    End Sub

    Private Sub MaintainWindowTemplate_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MaintainWindowTemplate.KeyDown
        If e.Key = Key.Escape Then
            ' Escape closes without setting DialogResult.
            Me.Close()
        End If
    End Sub
End Class
