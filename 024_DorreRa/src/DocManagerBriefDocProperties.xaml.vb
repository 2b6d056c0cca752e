' Lets the user view and edit the name and date of one brief document, and locks both inputs when
' the owning brief is finalised. The caller must set oDoc and oBrief before AfterLoad runs,
' because AfterLoad reads both to fill and lock the controls. OK sends the name and a formatted
' date string through the UpdateBriefDocument database call. Only when that call reports affected
' rows does it copy the values back into oDoc and close with Cancelled False. Cancel and Escape
' close with Cancelled True and leave oDoc untouched.
Imports System.ComponentModel
Imports System.Windows
Imports KHSkins

Public Class BriefDocPropertiesDialog
    Implements IDialog
    Implements IDisposable

    ''' <summary>
    ''' The document being edited; a successful save updates this object in place, so the caller
    ''' reads the new values from the same instance.
    ''' </summary>
    Public Property oDoc As BriefDocInfo
    Public Property oBrief As BriefInfo
    Public Property Cancelled As Boolean = False Implements IDialog.Cancelled

    Private disposedValue As Boolean

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted


    End Sub

    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        txtDocumentName.Text = oDoc.DocumentName
        oDocumentDate.DateTime = oDoc.DocumentDateTime
        ' Any nonzero Finalised value makes both fields display-only. Hit testing, focus and tab
        ' stops are switched off as well as read-only, so neither mouse nor keyboard can reach
        ' them.
        If oBrief.Finalised <> 0 Then
            txtDocumentName.IsHitTestVisible = False
            txtDocumentName.IsReadOnly = True
            txtDocumentName.Focusable = False
            txtDocumentName.IsTabStop = False
            oDocumentDate.IsHitTestVisible = False
            oDocumentDate.IsReadOnly = True
            oDocumentDate.Focusable = False
            oDocumentDate.IsTabStop = False
        End If
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Protected Overridable Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        Me.Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Handles the click event for the btnCancel control.
    ''' </summary>
    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Handles the click event for the btnOk control.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Dim sCaption As String = txtDocumentName.Text
        ' The date goes to the database as fixed-order text: four-digit year, month, day, then
        ' 24-hour time with seconds.
        Dim sDate As String = Format(oDocumentDate.DateTime, "yyyyMMdd HH:mm:ss")
        ' An empty date string shows an error naming the current culture and its short date
        ' pattern, and the dialog stays open.
        If String.IsNullOrEmpty(sDate) Then
            Dim TheButtons As List(Of String) = New List(Of String)
            TheButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Nothing, ResCode.GetResourceString("InvalidDateFormat", _
                                            System.Globalization.CultureInfo.CurrentCulture.EnglishName, _
                                            System.Globalization.CultureInfo.CurrentCulture.DateTimeFormat.ShortDatePattern), _
            ResCode.GetResourceString("InvalidDateFormatHeader"), MessageDialog.IconType.Exclamation, TheButtons, Nothing, 1)
        Else
            ' The record id, caption and date string are passed positionally. A result of zero or
            ' less leaves the dialog open with no message and oDoc unchanged.
            If DBCode.ExecuteNonQueryStayConnected("UpdateBriefDocument", _
                                                   oDoc.recordid.ToString, sCaption, _
                                                   sDate) > 0 Then
                oDoc.DocumentDateTime = oDocumentDate.DateTime.Value
                ' The display copy uses a two-digit day, abbreviated month name and four-digit
                ' year.
                oDoc.DocumentDate = oDoc.DocumentDateTime.ToString("dd MMM yyyy")
                oDoc.DocumentName = sCaption

                Cancelled = False
                Me.Close()
            End If 'could be any number of fail conditions
        End If
    End Sub

    ''' <summary>
    ''' Escape follows the same path as the Cancel button.
    ''' </summary>
    Private Sub DocManagerBriefDocProperties_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Input.Key.Escape Then
            Cancelled = True
            Me.Close()
        End If
    End Sub
End Class
