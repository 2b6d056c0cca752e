' Shows a dialog that asks for an invoice number and, on Okay, parses the text to an integer and
' stores it in a shared field for the caller to read. Empty or unparseable input shows a warning
' and leaves the dialog open. Escape closes the window without a result, and closing calls
' KillMyTimers.
Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

Public Class InvoiceNumberDialog
    Implements IDialog
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' Shared, so the parsed value can be read without the dialog instance and stays set from one
    ''' dialog to the next. Nothing for an Integer is 0.
    ''' </summary>
    Public Shared iInvoiceNumber As Integer = Nothing

    Dim WithEvents m_oME As Window

    Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        KillMyTimers(True)

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    'Declaration of button Okay click event
    Private Sub btnOkay_Click(sender As Object, e As RoutedEventArgs)

        ' Only an empty string is caught here. Whitespace-only text passes this check and fails in
        ' CInt below instead.
        If txtInvoiceNumber.Text = "" Then
            Dim ResA As New List(Of String)
            ResA.Add(KHSkin.GetResourceString("OkButton"))

            Globals.ShowMessage(m_oME, ResCode.GetResourceString("InvoiceNumber"), ResCode.GetResourceString("GetInvoiceNumber"), MessageDialog.IconType.Warning, ResA, Nothing, 1)
        Else
            Try
                ' For example, " 42 " trims to "42" and gives 42. "abc" throws
                ' InvalidCastException and "3000000000" throws OverflowException. Both show the
                ' warning and return, so iInvoiceNumber keeps its earlier value.
                iInvoiceNumber = CInt(txtInvoiceNumber.Text.Trim())
            Catch ex As Exception When TypeOf ex Is InvalidCastException OrElse TypeOf ex Is OverflowException
                Dim ResB As New List(Of String)
                ResB.Add(KHSkin.GetResourceString("OkButton"))

                Globals.ShowMessage(m_oME, ResCode.GetResourceString("InvoiceNumber"), ResCode.GetResourceString("GetInvoiceNumber"), MessageDialog.IconType.Warning, ResB, Nothing, 1)
                Return
            End Try
            ' Setting DialogResult to True makes the caller's ShowDialog return True.
            DialogResult = True
            Hide()
        End If
    End Sub

    Private Sub GetInvoiceNumber_KeyDown(sender As Object, e As KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown

        'If you press the {Escape} key, the window will close
        If e.Key = Key.Escape Then
            ' Closing without setting DialogResult makes ShowDialog return False, and
            ' iInvoiceNumber is left unchanged.
            Me.Close()

        End If

    End Sub

End Class
