' Lets the user add or modify a charge code that has up to six limit and rate bands. The
' constructor stores the mode and the charge code being edited. It then hooks all twelve band
' editors to one pair of focus and click handlers, which share a flag so that a click into a band
' field selects its text. Save checks the arrangement and charge codes, builds eighteen OLE DB
' parameters from the form and runs the InsertChargeCode resource statement through
' DBCode.moKHD.ExecuteScalar. A result of "True" closes the dialog with DialogResult True; any
' other result is shown as a warning and the dialog stays open.
Imports DevExpress.Xpf.Editors
Imports System.Data.OleDb
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Input

Public Class WorkFlowAddChargeCode
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Private _Status As String
    Private _ChargeCode As String
    Private _ARRANGEMENTCODE As String
    ''' <summary>
    ''' Shared by all twelve band editors. LostFocus on any of them sets it, and the next left click
    ''' in a band field consumes it to select the whole text. Because it starts True, the very first
    ''' click into a band field also selects everything.
    ''' </summary>
    Private _GotFocus As Boolean = True


    ''' <summary>
    ''' These IDialog members have empty bodies, and Cancelled is not assigned anywhere in this
    ''' class. A successful save is reported by setting DialogResult to True instead.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub


    Public Sub New(status As String, ARRANGEMENTCODE As String, ChargeCode As String)


        ' This call is required by the designer.
        Me._Status = status
        Me._ChargeCode = ChargeCode
        Me._ARRANGEMENTCODE = ARRANGEMENTCODE
        InitializeComponent()

        ' txtBand1Limit gets its handlers through Handles clauses. These lines give the other
        ' eleven band editors the same two handlers, so all twelve behave alike and share
        ' _GotFocus. The controls exist only after InitializeComponent, so this wiring must come
        ' after that call.
        AddHandler txtBand2Limit.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand2Limit.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand3Limit.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand3Limit.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand4Limit.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand4Limit.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand5Limit.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand5Limit.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand6Limit.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand6Limit.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand1Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand1Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand2Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand2Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand3Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand3Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand4Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand4Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand5Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand5Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp

        AddHandler txtBand6Rate.LostFocus, AddressOf txtBand1Limit_LostFocus
        AddHandler txtBand6Rate.PreviewMouseLeftButtonUp, AddressOf txtBand1Limit_PreviewMouseLeftButtonUp
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' Runs on every way the window closes: the Exit button, the Escape key and a successful save.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Me.KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub btnExit_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnExit.Click
        Me.Close()
    End Sub

#Region "Save"
    Private Sub btnSave_Click(sender As Object, e As Windows.RoutedEventArgs) Handles btnSave.Click
        ' The arrangement code is checked before the charge code, so when both are empty only the
        ' EnterArrangementCode warning appears. Each warning offers a single OK button and leaves
        ' the dialog open for correction.
        If String.IsNullOrEmpty(txtCode.Text.Trim()) Then
            Dim lstMessages As New List(Of String)
            lstMessages.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("EnterArrangementCode"), ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, lstMessages, Nothing, 1)
            Exit Sub
        End If
        ' Like the arrangement code, this check trims, so a charge code of only spaces
        ' is rejected.
        If String.IsNullOrEmpty(txtChargeCode.Text.Trim()) Then
            Dim lstMessages As New List(Of String)
            lstMessages.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, lstMessages, Nothing, 1)
            Exit Sub
        End If
        Dim parameters(17) As System.Data.OleDb.OleDbParameter
        ' The arrangement code is sent upper-cased, so "ab1" is stored as "AB1".
        parameters(0) = New System.Data.OleDb.OleDbParameter("@ARRANGEMENTCODE", txtCode.Text.ToUpper())
        parameters(1) = New System.Data.OleDb.OleDbParameter("@CHARGECODE", If(String.IsNullOrEmpty(Me.txtChargeCode.Text), "", Me.txtChargeCode.Text.Trim()))
        ' The description is trimmed when it has text, or sent as DBNull when empty. Text of only
        ' spaces is not empty, so it goes through as an empty string.
        parameters(2) = New System.Data.OleDb.OleDbParameter("@DESCRIPTION", If(Not String.IsNullOrEmpty(Me.txtDescription.Text), Me.txtDescription.Text.Trim(), DBNull.Value))
        ' An empty band field is sent as DBNull. Any other text must parse as a Decimal in the
        ' current culture, or its parse error is shown as a warning and nothing is saved. This
        ' applies to all twelve band fields.
        Try
        ' For example, in an en-US culture "1,500.50" parses to 1500.50. A field holding " " is
        ' not empty, so it is parsed and throws FormatException. A value beyond Decimal.MaxValue
        ' throws OverflowException.
        parameters(3) = New System.Data.OleDb.OleDbParameter("@BAND1LIMIT", If(String.IsNullOrEmpty(Me.txtBand1Limit.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand1Limit.Text))))
        parameters(4) = New System.Data.OleDb.OleDbParameter("@BAND1RATE", If(String.IsNullOrEmpty(Me.txtBand1Rate.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand1Rate.Text))))
        parameters(5) = New System.Data.OleDb.OleDbParameter("@BAND2LIMIT", If(String.IsNullOrEmpty(Me.txtBand2Limit.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand2Limit.Text))))
        parameters(6) = New System.Data.OleDb.OleDbParameter("@BAND2RATE", If(String.IsNullOrEmpty(Me.txtBand2Rate.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand2Rate.Text))))
        parameters(7) = New System.Data.OleDb.OleDbParameter("@BAND3LIMIT", If(String.IsNullOrEmpty(Me.txtBand3Limit.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand3Limit.Text))))
        parameters(8) = New System.Data.OleDb.OleDbParameter("@BAND3RATE", If(String.IsNullOrEmpty(Me.txtBand3Rate.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand3Rate.Text))))
        parameters(9) = New System.Data.OleDb.OleDbParameter("@BAND4LIMIT", If(String.IsNullOrEmpty(Me.txtBand4Limit.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand4Limit.Text))))
        parameters(10) = New System.Data.OleDb.OleDbParameter("@BAND4RATE", If(String.IsNullOrEmpty(Me.txtBand4Rate.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand4Rate.Text))))
        parameters(11) = New System.Data.OleDb.OleDbParameter("@BAND5LIMIT", If(String.IsNullOrEmpty(Me.txtBand5Limit.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand5Limit.Text))))
        parameters(12) = New System.Data.OleDb.OleDbParameter("@BAND5RATE", If(String.IsNullOrEmpty(Me.txtBand5Rate.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand5Rate.Text))))
        parameters(13) = New System.Data.OleDb.OleDbParameter("@BAND6LIMIT", If(String.IsNullOrEmpty(Me.txtBand6Limit.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand6Limit.Text))))
        parameters(14) = New System.Data.OleDb.OleDbParameter("@BAND6RATE", If(String.IsNullOrEmpty(Me.txtBand6Rate.Text), DBNull.Value, CObj(Decimal.Parse(Me.txtBand6Rate.Text))))
        Catch ex As Exception When TypeOf ex Is FormatException OrElse TypeOf ex Is OverflowException
            Dim lstMessages As New List(Of String)
            lstMessages.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, lstMessages, Nothing, 1)
            Exit Sub
        End Try
        ' The stage code is sent exactly as typed, without trimming, or as DBNull when empty.
        parameters(15) = New System.Data.OleDb.OleDbParameter("@StageCode", If(Not String.IsNullOrEmpty(Me.txtStageCode.Text), Me.txtStageCode.Text, DBNull.Value))
        ' @Status is "False" for the Modify mode and "True" for every other status value.
        parameters(16) = New System.Data.OleDb.OleDbParameter("@Status", If(Me._Status Is "Modify", "False", "True"))
        parameters(17) = New System.Data.OleDb.OleDbParameter("@OLDCHARGECODE", If(Not String.IsNullOrEmpty(Me._ChargeCode), Me._ChargeCode, DBNull.Value))

        ' The SQL text comes from the resource set, and the scalar result comes back as a string
        ' that decides the outcome below.
        Dim retVal As String = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("InsertChargeCode"), parameters, True)

        ' Any result other than the exact text "True" is shown as the warning body. The dialog
        ' stays open, so the user can change the entry and save again.
        If retVal <> "True" Then
            Dim lstMessages As New List(Of String)
            lstMessages.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(System.Windows.Window.GetWindow(Me), retVal, ResCode.GetResourceString("CaseWorkFlowSetup", Globals.CaseLabel), MessageDialog.IconType.Warning, lstMessages, Nothing, 1)
        Else
            Me.DialogResult = True
            Me.Close()
        End If
    End Sub

    Private Sub txtBand1Limit_LostFocus(sender As Object, e As Windows.RoutedEventArgs) Handles txtBand1Limit.LostFocus
        _GotFocus = True
    End Sub
    ''' <summary>
    ''' On the first click after a band field loses focus, this selects all its text and clears the
    ''' flag. On later clicks, text that is still selected when the button is released is widened to
    ''' the whole value, and otherwise the selection is set empty. For example, clicking into a band
    ''' field holding "250" highlights all of it, so typing replaces it.
    ''' </summary>
    Private Sub txtBand1Limit_PreviewMouseLeftButtonUp(sender As Object, e As Windows.Input.MouseButtonEventArgs) Handles txtBand1Limit.PreviewMouseLeftButtonUp
        If _GotFocus Then
            TryCast(sender, TextEdit).SelectAll()
            _GotFocus = False
        Else
            If TryCast(sender, TextEdit).SelectionLength > 0 Then
                TryCast(sender, TextEdit).SelectAll()

            Else
                TryCast(sender, TextEdit).SelectionLength = 0
            End If
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Escape closes the dialog without saving and leaves DialogResult unset, the same as the Exit
    ''' button.
    ''' </summary>
    Private Sub MaintainWindowTemplate_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles MaintainWindowTemplate.KeyDown
        If e.Key = Key.Escape Then Me.Close()
    End Sub
End Class
