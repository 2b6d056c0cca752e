Imports System.Data.OleDb

''' <summary>
''' The strong room's centre page (CenterPage.GetStrongRoomItemEnquiryPage). Opened from a case's file manager
''' ("FileManager") it lists the current matter's items; opened from the search and open item enquiry ("ItemEnquiry")
''' it lists every item. The Home ribbon's item commands (add, change, view, delete, history, diary) act on the
''' selected item through ProcessPage, in the item window (MaintainStrongRoomManageFileWindow).
''' </summary>
Partial Public Class StrongRoomFileManager
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm

    ''' <summary>Where the page was opened from: "FileManager" or "ItemEnquiry" (the print report reads it).</summary>
    Public _AccessType As String = String.Empty

    Public Sub New()
        InitializeComponent()
        AddHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
    End Sub

    Public Sub SetStrongRoomAccessFrom(sAccessFrom As String)
        _AccessType = sAccessFrom
    End Sub

    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' Lists the items while the page shows: the current matter's for the file manager, all for the item enquiry.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage
        If Visibility <> Visibility.Visible Then Exit Sub
        Try
            Dim sMatterCode As String = If(_AccessType = "FileManager", Globals.oMainWindow.moCurrentMatter.MatterCode, String.Empty)
            Dim oParams As OleDbParameter() = {New OleDbParameter("@MatterCode", sMatterCode)}
            gvStrongRoomItems.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("StrongRoomFetchItems"), oParams)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        ' The page runs no timers.
    End Sub

    Private Sub CurrentMatterChanged()
        If _AccessType = "FileManager" Then ReloadPage()
    End Sub

    ''' <summary>
    ''' The Home ribbon's strong-room commands, by the name of the ribbon item.
    ''' </summary>
    Public Sub ProcessPage(ByVal sAction As String)
        If sAction = "dpStrongroomFileAddNew" Then
            Dim oNewItem As MaintainStrongRoomManageFileWindow
            If _AccessType = "FileManager" Then
                oNewItem = New MaintainStrongRoomManageFileWindow(Globals.oMainWindow.moCurrentMatter.MatterCode, Globals.oMainWindow.moCurrentMatter.ClientCode, _AccessType)
            Else
                oNewItem = New MaintainStrongRoomManageFileWindow()
            End If
            ShowItemWindow(oNewItem)
            Exit Sub
        End If

        Dim nNumber As Integer = SelectedNumber()
        If nNumber = 0 Then Exit Sub
        Select Case sAction
            Case "dpStrongroomFileChange"
                ShowItemWindow(New MaintainStrongRoomManageFileWindow(nNumber, False, _AccessType))
            Case "dpStrongroomFileView"
                ShowItemWindow(New MaintainStrongRoomManageFileWindow(nNumber, True, _AccessType))
            Case "dpStrongroomHistory"
                ShowItemWindow(New MaintainStrongRoomManageFileWindow(nNumber, "History"))
            Case "dpStrongroomDiary"
                ShowItemWindow(New MaintainStrongRoomManageFileWindow(nNumber, "Diary"))
            Case "dpStrongroomFileDelete"
                Dim asButtons As New List(Of String)
                asButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                asButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                If Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteMsg"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, asButtons, Nothing, 1) = 1 Then
                    Try
                        Dim oParams As OleDbParameter() = {New OleDbParameter("@Number", nNumber), New OleDbParameter("@LastActionWho", CurrentUser.msCurrentHandler)}
                        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("StrongRoomDeleteFileItem"), oParams, True)
                    Catch ex As Exception
                        Application.LogHandledError(ex)
                    End Try
                    ReloadPage()
                End If
        End Select
    End Sub

    ''' <summary>The number of the selected item, 0 when none is selected.</summary>
    Private Function SelectedNumber() As Integer
        If gvStrongRoomItems.VisibleRowCount = 0 Then Return 0
        Dim oNumber As Object = gvStrongRoomItems.GetFocusedRowCellValue("NUMBER")
        If oNumber Is Nothing OrElse IsDBNull(oNumber) Then Return 0
        Return CInt(oNumber)
    End Function

    ''' <summary>The item window, modal over the main window; the list is read again when it closes.</summary>
    Private Sub ShowItemWindow(oItem As MaintainStrongRoomManageFileWindow)
        oItem.Owner = Window.GetWindow(Me)
        oItem.ShowDialog()
        ReloadPage()
    End Sub

End Class
