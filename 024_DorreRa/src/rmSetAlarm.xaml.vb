' Creates a new alarm in a WPF dialog, optionally prefilled from a diary action. AfterLoad builds
' a fresh RMAlarmItem for the current handler, fills the handler list, sets the date and time to
' now and, when an action id was given, looks up that action's case and subject. OK copies the
' title, detail, date-plus-minutes and matter into the alarm and saves it. The dialog closes with
' Cancelled False only when Save returns True; Cancel closes it with Cancelled True.
Imports System.Windows

Partial Public Class RMSetAlarmDialog
    Inherits Window
    Implements IDialog
    Implements IDisposable


    Private mbLoading As Boolean = True
    ''' <summary>
    ''' Created in AfterLoad; SetActionAlarm and HandleAccepted dereference it, so both depend on
    ''' AfterLoad having run first.
    ''' </summary>
    Private moAlarm As RMAlarmItem

    Public Sub New()
        InitializeComponent()
        dcLoad.DoLoaded(Me)
    End Sub

    Private mnActionID As Integer = 0
    Private msAlarmFor As String = String.Empty

    ''' <summary>
    ''' An alarm on a diary action ("Action": linked to the action) or on the action's case ("Case"):
    ''' the action's case and subject are filled in when the dialog has loaded.
    ''' </summary>
    Public Sub New(ByVal nActionID As Integer, ByVal sAlarmFor As String)
        ' The ids are set before the load, whose AfterLoad links the alarm to them.
        mnActionID = nActionID
        msAlarmFor = sAlarmFor
        InitializeComponent()
        dcLoad.DoLoaded(Me)
    End Sub

    Private Sub SetActionAlarm()
        ' An id of 0, as left by the parameterless constructor, means no lookup and no link.
        If mnActionID = 0 Then Exit Sub
        ' Only "Action" links the alarm. Any other value, such as "Case", still prefills the
        ' matter and title but leaves LinkID unset.
        If msAlarmFor = "Action" Then moAlarm.LinkID = mnActionID.ToString
        Try
            Dim oTable As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchDiaryItemByID"), New OleDb.OleDbParameter("@ActionID", OleDb.OleDbType.Integer) With {.Value = mnActionID})
            If oTable IsNot Nothing AndAlso oTable.Rows.Count > 0 Then
                ' Only the first row is used. The matter is set before GetMatterDescription, which
                ' reads it to fill the description label.
                msMatter.CurrentMatter = oTable.Rows(0)("CASECODE").ToString.Trim
                tbAlarmTitle.Text = oTable.Rows(0)("SUBJECT").ToString.Trim
                GetMatterDescription()
            End If
        Catch ex As Exception
            ' A failed lookup is logged, and the dialog keeps its defaults.
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad

        moAlarm = New RMAlarmItem
        moAlarm.HandlerCode = CurrentUser.msCurrentHandler

        'Load the list of fee earners
        Dim oHandlerList As List(Of HandlerListItem) = HandlerListItem.GetActiveHandlers(False)
        cmHandler.ItemsSource = oHandlerList
        For Each oHandler As HandlerListItem In oHandlerList
            If oHandler.Code = CurrentUser.msCurrentHandler Then
                cmHandler.SelectedItem = oHandler
            End If
            'DICTATION HUB - Read Only Logic
            If KHSkins.KHSkin.IsSupervisor Then
                cmHandler.IsHitTestVisible = False
                cmHandler.IsEditable = False
                cmHandler.Focusable = False
                cmHandler.IsReadOnly = True
            End If
        Next

        dpDate.EditValue = Today
        ' Minutes since midnight, so the default time is now; at 14:30 this gives 870.
        mteTime.ValueInMinutes = DateDiff(DateInterval.Minute, Today, Date.Now)
        SetActionAlarm()
        mbLoading = False
    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Property CloseAlarmDialogs As Boolean = False


    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

        'Save the alarm
        If tbAlarmTitle.Text.Trim <> "" Then
            ' A blank or whitespace-only title saves nothing, and the dialog stays open.
            moAlarm.Title = tbAlarmTitle.Text.Trim
            moAlarm.Message = tbAlarmDetail.Text
            ' The chosen day's midnight plus the minutes; 870 gives 14:30 on that day. The
            ' deferred date starts out equal to it.
            moAlarm.OriginalDate = DateAdd(DateInterval.Minute, mteTime.ValueInMinutes, dpDate.EditValue.Value)
            moAlarm.DeferredDate = moAlarm.OriginalDate

            If msMatter.CurrentMatter IsNot Nothing Then
                moAlarm.MatterRef = msMatter.CurrentMatter.ToString.Trim
            End If

            moAlarm.ID = "" 'Set the ID to empty so that the object doesn't think this is an existing reminder
            ' Without a selected handler nothing is saved, and the dialog stays open.
            If cmHandler.SelectedItem IsNot Nothing Then
                Dim item = TryCast(cmHandler.SelectedItem, HandlerListItem)
                If item IsNot Nothing Then
                    moAlarm.HandlerCode = item.Code
                    'Save and quit
                    If moAlarm.Save = True Then
                        ' Reached only when Save succeeds; a failed save leaves the dialog open
                        ' with Cancelled unchanged.
                        Me.Cancelled = False
                        Me.Close()
                    End If
                End If
            End If
        End If
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#Region "Dispose"
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub msMatter_NewMatterSelected(ByVal sMatterCode As System.String) Handles msMatter.NewMatterSelected
        ' The global handler runs first, then the label is refreshed for the new matter.
        Call Globals.NewMatterSelected()
        Call GetMatterDescription()
    End Sub

    Private Sub GetMatterDescription()
        Dim oDS As DataSet

        oDS = Nothing

        ' Cleared first, so an empty matter or a failed lookup leaves the label blank rather than
        ' stale.
        Me.lblMatterDescription.Text = ""

        If String.IsNullOrEmpty(Me.msMatter.CurrentMatter) = False Then

            Try
                ' The matter code is the only parameter. Errors here are swallowed silently,
                ' unlike in SetActionAlarm, which logs them.
                oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetMatterDatailsForTimeDayBook", New String() {msMatter.CurrentMatter})
                If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                    ' Gives "Name / MatterDecription" from the first row only, e.g. "A / B".
                    lblMatterDescription.Text = oDS.Tables(0).Rows(0).Item("Name").ToString.Trim + " / " + oDS.Tables(0).Rows(0).Item("MatterDecription").ToString.Trim
                End If
            Catch
            End Try

            ' The dataset is disposed whether or not the query succeeded.
            If oDS IsNot Nothing Then
                oDS.Dispose()
                oDS = Nothing
            End If
        End If

    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ' The buttons route to the same IDialog handlers used by the dialog host.
        Call HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Call HandleCancel()
    End Sub

End Class
