' A selection dialog that fills a grid with the fields from OutlookFields.GetAvailableFields and
' asks for a name in a text box. The OK button and a row double-click both go through
' ProcessSelectedRow, which accepts only when the name is non-blank and exactly one row is
' selected. On accept, it stores the trimmed name on that row, clears Cancelled and closes the
' window. The Cancel button clears the selection and closes, so callers read Cancelled and
' SelectedOutlookFields after the window shuts.
Imports DevExpress.Xpf.Grid.Native
Imports DevExpress.XtraRichEdit.Layout
Imports System.ComponentModel
Imports DevExpress.Charts.Model
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing.Native
Imports EvlavelData.Manager

Public Class OutlookFieldSelectDialog : Implements IDisposable, IDialog

#Region "define shared properties"

    Private oOutlookFields As List(Of OutlookFields)

    Private _SelectedOutlookFields As OutlookFields
    ''' <summary>
    ''' After an accept, this holds the chosen row with OutlookName already set from the text box;
    ''' after the Cancel button it is Nothing.
    ''' </summary>
    Public Property SelectedOutlookFields As OutlookFields
        Set(value As OutlookFields)
            _SelectedOutlookFields = value
        End Set
        Get
            Return _SelectedOutlookFields
        End Get
    End Property

    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Set(value As Boolean)
            _Cancelled = value
        End Set
        Get
            Return _Cancelled
        End Get
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' Binds the grid to the available field list, then sets AutoWidth so the view stretches its
    ''' columns to the grid's width instead of using fixed column widths.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        gSelectOutlookFields.ItemsSource = OutlookFields.GetAvailableFields
        gSelectOutlookFieldsView.AutoWidth = True
       
    End Sub
#End Region

#Region "package - public - friend"

    ''' <summary>
    ''' Cancelled starts True, so closing the window any way other than a successful
    ''' ProcessSelectedRow reports a cancel.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Cancelled = True


    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub


#End Region

#Region "package - private"


    ''' <summary>
    ''' Runs the timer cleanup with preview clearing on every close, whichever button or path closed
    ''' the window.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region

#Region "protected"

    ''' <summary>
    ''' Drops the field list reference only when called from the public Dispose; disposedValue is
    ''' set either way, so later calls skip the cleanup.
    ''' </summary>
    Protected Overridable Sub Dispose(disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                Me.oOutlookFields = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

#End Region

#Region "private"

    Private disposedValue As Boolean ' To detect redundant calls.

    ' This code is added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

#Region "events procedures"

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        SelectedOutlookFields = Nothing
        Me.Close()
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        ProcessSelectedRow()
    End Sub

    Private Sub gSelectOutlookFieldsView_RowDoubleClick(ByVal sender As Object, ByVal e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles gSelectOutlookFieldsView.RowDoubleClick
        ProcessSelectedRow()
    End Sub

#End Region

#Region "procedures"

    ''' <summary>
    ''' Does nothing and leaves the dialog open when the name is blank or all whitespace, or when
    ''' zero or several rows are selected.
    ''' </summary>
    Private Sub ProcessSelectedRow()
        If txtOutlookName.Text.Trim <> "" AndAlso gSelectOutlookFields.SelectedItems.Count = 1 Then
            SelectedOutlookFields = TryCast(gSelectOutlookFields.SelectedItems(0), OutlookFields)
            ' TryCast yields Nothing when the selected row is not an OutlookFields, and then the
            ' dialog stays open; SelectedOutlookFields has still been overwritten with Nothing.
            If SelectedOutlookFields IsNot Nothing Then
                SelectedOutlookFields.OutlookName = txtOutlookName.Text.Trim
                Cancelled = False
                Me.Close()
            End If
        End If
    End Sub


#End Region

End Class
