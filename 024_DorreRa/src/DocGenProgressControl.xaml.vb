' Shows a progress panel for four stages of document work: preparing precedents, processing doc
' assists, generating documents and attaching documents. While the control is loaded, it
' subscribes to shared Show, Change and Close events on KHNetDocumentGenerator and Globals. Each
' Show handler sets the stage caption, resets the counters and bar, and makes the panel visible.
' Each Change handler writes the current and total counts to the text and the bar. Each Close
' handler clears the caption and collapses the panel, and every handler ends by calling
' Globals.FWDoEvents.
Imports System.Data.SqlClient

Imports TelleVia

Public Class DocGenProgressControl
    ''' <summary>
    ''' Handlers are attached to events reached through the KHNetDocumentGenerator and Globals types
    ''' rather than an instance, so every loaded panel responds to every stage.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        AddHandler Me.Loaded, AddressOf Me.AttachProgressHandlers
        AddHandler Me.Unloaded, AddressOf Me.DetachProgressHandlers
    End Sub

    ''' <summary>
    ''' Detaches first because Loaded can fire more than once for the same control. Without that,
    ''' each extra load would add another copy of every handler, and each stage event would update
    ''' the panel several times. RemoveHandler on a handler that was never added does nothing, so
    ''' the first load is unaffected.
    ''' </summary>
    Private Sub AttachProgressHandlers(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        DetachProgressHandlers(sender, e)
        AddHandler KHNetDocumentGenerator.ShowPrepareProgress, AddressOf Me.ShowPrepareProgress
        AddHandler KHNetDocumentGenerator.ClosePrepareProgress, AddressOf Me.ClosePrepareProgress
        AddHandler KHNetDocumentGenerator.ChangePrepareProgress, AddressOf Me.ChangePrepareProgress
        AddHandler KHNetDocumentGenerator.ShowParseProgress, AddressOf Me.ShowParseProgress
        AddHandler KHNetDocumentGenerator.CloseParseProgress, AddressOf Me.CloseParseProgress
        AddHandler KHNetDocumentGenerator.ChangeParseProgress, AddressOf Me.ChangeParseProgress
        AddHandler KHNetDocumentGenerator.ShowGenProgress, AddressOf Me.ShowGenProgress
        AddHandler KHNetDocumentGenerator.CloseGenProgress, AddressOf Me.CloseGenProgress
        AddHandler KHNetDocumentGenerator.ChangeGenProgress, AddressOf Me.ChangeGenProgress
        AddHandler Globals.ShowCopyProgress, AddressOf Me.ShowCopyProgress
        AddHandler Globals.CloseCopyProgress, AddressOf Me.CloseCopyProgress
        AddHandler Globals.ChangeCopyProgress, AddressOf Me.ChangeCopyProgress
    End Sub

    ''' <summary>
    ''' Runs on Unloaded as well as before each attach. The events are reached through the types,
    ''' not through an instance, so their delegates would keep calling this control after it leaves
    ''' the visual tree unless they are removed here.
    ''' </summary>
    Private Sub DetachProgressHandlers(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs)
        RemoveHandler KHNetDocumentGenerator.ShowPrepareProgress, AddressOf Me.ShowPrepareProgress
        RemoveHandler KHNetDocumentGenerator.ClosePrepareProgress, AddressOf Me.ClosePrepareProgress
        RemoveHandler KHNetDocumentGenerator.ChangePrepareProgress, AddressOf Me.ChangePrepareProgress
        RemoveHandler KHNetDocumentGenerator.ShowParseProgress, AddressOf Me.ShowParseProgress
        RemoveHandler KHNetDocumentGenerator.CloseParseProgress, AddressOf Me.CloseParseProgress
        RemoveHandler KHNetDocumentGenerator.ChangeParseProgress, AddressOf Me.ChangeParseProgress
        RemoveHandler KHNetDocumentGenerator.ShowGenProgress, AddressOf Me.ShowGenProgress
        RemoveHandler KHNetDocumentGenerator.CloseGenProgress, AddressOf Me.CloseGenProgress
        RemoveHandler KHNetDocumentGenerator.ChangeGenProgress, AddressOf Me.ChangeGenProgress
        RemoveHandler Globals.ShowCopyProgress, AddressOf Me.ShowCopyProgress
        RemoveHandler Globals.CloseCopyProgress, AddressOf Me.CloseCopyProgress
        RemoveHandler Globals.ChangeCopyProgress, AddressOf Me.ChangeCopyProgress
    End Sub

    ''' <summary>
    ''' Shows a placeholder of 0 of 1 until the first ChangePrepareProgress call supplies the real
    ''' total.
    ''' </summary>
    Private Sub ShowPrepareProgress()
        Me.rDocGenCurrentAction.Text = "Preparing Precedents"
        Me.rDocGenProgressCurrent.Text = "0"
        Me.rDocGenProgressTotal.Text = "1"

        Me.pbDocGenProgress.Minimum = 0
        Me.pbDocGenProgress.Maximum = 1
        Me.pbDocGenProgress.Value = 0
        Me.Visibility = System.Windows.Visibility.Visible
        Globals.FWDoEvents()
    End Sub

    ''' <summary>
    ''' Clears only the caption and hides the panel. The counters and bar keep their last values
    ''' until the next Show handler resets them.
    ''' </summary>
    Private Sub ClosePrepareProgress()
        Me.rDocGenCurrentAction.Text = String.Empty
        Me.Visibility = System.Windows.Visibility.Collapsed
        Globals.FWDoEvents()
    End Sub

    ''' <summary>
    ''' Maximum is assigned before Value, so a new Value above the old maximum of 1 is already in
    ''' range when it is set. For example, (3, 10) shows "3" and "10" and fills the bar to 30%. If
    ''' nCurrent is greater than nTotal, the text shows the raw numbers, but the WPF bar coerces
    ''' Value down to Maximum.
    ''' </summary>
    Private Sub ChangePrepareProgress(ByVal nCurrent As Integer, ByVal nTotal As Integer)
        Me.rDocGenProgressTotal.Text = nTotal.ToString
        Me.rDocGenProgressCurrent.Text = nCurrent.ToString

        Me.pbDocGenProgress.Maximum = nTotal
        Me.pbDocGenProgress.Minimum = 0
        Me.pbDocGenProgress.Value = nCurrent
        Globals.FWDoEvents()
    End Sub

    ''' <summary>
    ''' Fixes the total at 8, which matches the eight captions that ChangeParseProgress chooses
    ''' from.
    ''' </summary>
    Private Sub ShowParseProgress()
        Me.rDocGenCurrentAction.Text = "Processing Doc Assists"
        Me.rDocGenProgressCurrent.Text = "0"
        Me.rDocGenProgressTotal.Text = "8"

        Me.pbDocGenProgress.Minimum = 0
        Me.pbDocGenProgress.Maximum = 8
        Me.pbDocGenProgress.Value = 0
        Me.Visibility = System.Windows.Visibility.Visible
        Globals.FWDoEvents()
    End Sub

    Private Sub CloseParseProgress()
        Me.rDocGenCurrentAction.Text = String.Empty
        Me.Visibility = System.Windows.Visibility.Collapsed
        Globals.FWDoEvents()
    End Sub

    ''' <summary>
    ''' nCurrent selects the sub-step caption as well as the count. For example, 3 builds
    ''' "Processing " plus CaseLabel, a space, AssociateLabel and " Doc Assists". Values outside 1
    ''' to 8 leave the previous caption in place, while the counters and bar still update.
    ''' </summary>
    Private Sub ChangeParseProgress(ByVal nCurrent As Integer, ByVal nTotal As Integer)
        Select Case nCurrent
            Case 1
                Me.rDocGenCurrentAction.Text = "Processing UDF Doc Assists"
            Case 2
                Me.rDocGenCurrentAction.Text = "Processing SYS Doc Assists"
            Case 3
                Me.rDocGenCurrentAction.Text = "Processing " & Globals.CaseLabel & " " & Globals.AssociateLabel & " Doc Assists"
            Case 4
                Me.rDocGenCurrentAction.Text = "Processing " & Globals.CaseLabel & " " & Globals.ContactLabel & " Doc Assists"
            Case 5
                Me.rDocGenCurrentAction.Text = "Building Run Doc Assists List"
            Case 6
                Me.rDocGenCurrentAction.Text = "Processing Run Doc Assists"
            Case 7
                Me.rDocGenCurrentAction.Text = "Processing SYS Functions"
            Case 8
                Me.rDocGenCurrentAction.Text = "Inserting UDF Doc Assists"
        End Select

        Me.rDocGenProgressTotal.Text = nTotal.ToString
        Me.rDocGenProgressCurrent.Text = nCurrent.ToString

        Me.pbDocGenProgress.Maximum = nTotal
        Me.pbDocGenProgress.Minimum = 0
        Me.pbDocGenProgress.Value = nCurrent
        Globals.FWDoEvents()
    End Sub

    ''' <summary>
    ''' Like the other Show handlers, starts at 0 of 1 until ChangeGenProgress reports the real
    ''' count.
    ''' </summary>
    Private Sub ShowGenProgress()
        Me.rDocGenCurrentAction.Text = "Generating Documents"
        Me.rDocGenProgressCurrent.Text = "0"
        Me.rDocGenProgressTotal.Text = "1"

        Me.pbDocGenProgress.Minimum = 0
        Me.pbDocGenProgress.Maximum = 1
        Me.pbDocGenProgress.Value = 0
        Me.Visibility = System.Windows.Visibility.Visible
        Globals.FWDoEvents()
    End Sub

    Private Sub CloseGenProgress()
        Me.rDocGenCurrentAction.Text = String.Empty
        Me.Visibility = System.Windows.Visibility.Collapsed
        Globals.FWDoEvents()
    End Sub

    ''' <summary>
    ''' Uses the same count-to-bar logic as ChangePrepareProgress, but for the generation stage.
    ''' </summary>
    Private Sub ChangeGenProgress(ByVal nCurrent As Integer, ByVal nTotal As Integer)
        Me.rDocGenProgressTotal.Text = nTotal.ToString
        Me.rDocGenProgressCurrent.Text = nCurrent.ToString

        Me.pbDocGenProgress.Maximum = nTotal
        Me.pbDocGenProgress.Minimum = 0
        Me.pbDocGenProgress.Value = nCurrent
        Globals.FWDoEvents()
    End Sub

    ''' <summary>
    ''' Driven by events on Globals rather than KHNetDocumentGenerator, but it shares the same
    ''' caption, counters and bar as the other stages.
    ''' </summary>
    Private Sub ShowCopyProgress()
        Me.rDocGenCurrentAction.Text = "Attaching Documents"
        Me.rDocGenProgressCurrent.Text = "0"
        Me.rDocGenProgressTotal.Text = "1"

        Me.pbDocGenProgress.Minimum = 0
        Me.pbDocGenProgress.Maximum = 1
        Me.pbDocGenProgress.Value = 0
        Me.Visibility = System.Windows.Visibility.Visible
        Globals.FWDoEvents()
    End Sub

    Private Sub CloseCopyProgress()
        Me.rDocGenCurrentAction.Text = String.Empty
        Me.Visibility = System.Windows.Visibility.Collapsed
        Globals.FWDoEvents()
    End Sub

    ''' <summary>
    ''' Updates the shared bar, so if two stages overlap, the most recent Change call is the one
    ''' shown.
    ''' </summary>
    Private Sub ChangeCopyProgress(ByVal nCurrent As Integer, ByVal nTotal As Integer)
        Me.rDocGenProgressTotal.Text = nTotal.ToString
        Me.rDocGenProgressCurrent.Text = nCurrent.ToString

        Me.pbDocGenProgress.Maximum = nTotal
        Me.pbDocGenProgress.Minimum = 0
        Me.pbDocGenProgress.Value = nCurrent
        Globals.FWDoEvents()
    End Sub
End Class
