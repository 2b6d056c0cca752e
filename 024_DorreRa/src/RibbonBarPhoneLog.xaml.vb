' Phone log ribbon bar whose buttons share one click handler keyed on the button name. Opening,
' adding, changing and deleting phone log entries act on the main window's current action,
' Globals.oMainWindow.moCurrentAction. Change and reload first look for a CentrePhoneLog panel
' among the main centre page's children and act only when one is visible. SetView decides whether
' the change and delete buttons are shown. The main window calls it by name when the view changes,
' and opening the phone log calls it through the main ribbon bar. Deleting removes file shares
' first, then the action, then reloads the grid.
Imports System.Windows
Imports System.Windows.Controls

Imports DevExpress.Xpf.Scheduler.Reporting

Public Class RibbonBarPhoneLog
    Implements IRibbonBar

    Private WithEvents m_oME As Window
    Dim Actionvalue As Object
    Public Sub RefreshDataContext() Implements IRibbonBar.RefreshDataContext

        CurrentUser.SetControlAccess(Me)

    End Sub

    Private Sub ClickRibbonBarItem(sender As Object, e As RoutedEventArgs)
        Dim m_oPanel As CentrePhoneLog
        '' Test if it is of type ImageButton.
        Dim oSender As ImageButton = TryCast(sender, ImageButton)
        If Not oSender Is Nothing Then
            Select Case oSender.Name
                Case "dpShowPhoneLog"
                    ' Showing the phone log switches the bottom menu and then sets the main ribbon
                    ' bar's phone log group to the "PhoneLog" view, which makes the change and
                    ' delete buttons visible.
                    Dim ou As DatabaseWindow = Globals.oMainWindow
                    ou.MainBottomMenu.SetActive("SearchOpenPhoneLog")
                    ou.MainRibbonBar.grbPhoneLog.SetView("PhoneLog")

                Case "dpAddCasePhoneLog"
                    ''--this is for phone log - phase plan window
                    Dim oWindow As New AddPhoneLogWindow("ADD")
                    oWindow.Owner = Window.GetWindow(Me)
                    oWindow.Show()



                Case "dpAddPhoneLog"
                    ''--this is for phone log - phase plan window for add new case
                    Dim oWindow As New AddPhoneLogWindow("ADDCASE")
                    oWindow.Owner = Window.GetWindow(Me)
                    oWindow.Show()


                Case "dpChangePhoneLog"
                    ' Editing is skipped when PhoneActionID equals Nothing, that is, when no phone
                    ' action is selected.
                    If Not (Globals.oMainWindow.moCurrentAction.PhoneActionID = Nothing) Then
                        Dim ou As DatabaseWindow = Globals.oMainWindow
                        m_oPanel = Nothing
                        ' The loop keeps the first CentrePhoneLog it finds and ignores any later
                        ' ones, though it still walks every child.
                        For Each oPanel In ou.MainCenterForm.gCenterPage.Children
                            If m_oPanel Is Nothing Then
                                m_oPanel = TryCast(oPanel, CentrePhoneLog)
                            End If
                        Next
                        ' A panel that exists but is hidden is not edited.
                        If Not m_oPanel Is Nothing AndAlso m_oPanel.Visibility = Visibility.Visible Then
                            m_oPanel.EditPhonelog()
                        End If
                        ou = Nothing
                    End If

                Case "dpDeletePhoneLog"
                    If Not (Globals.oMainWindow.moCurrentAction.PhoneActionID = Nothing) Then
                        DeletePhoneLog()
                    End If

                Case Else
                    ''--not used, just here to show error message
                    Dim oButtonList As New List(Of String)
                    oButtonList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

                    ' Any unmatched button name is shown in a debug message, so a renamed button
                    ' in the XAML surfaces here instead of failing silently.
                    Globals.ShowMessage(Window.GetWindow(Me), oSender.Name, ResCode.GetResourceString("DebugMessage"), MessageDialog.IconType.Information, oButtonList)
                    Exit Select
            End Select
        End If

    End Sub
    ''--added as a standard name so that the mainwindow knows which function to call when
    ''--the view is changed
    Public Sub SetView(sName As String)

        ''--set buttons to disabled
        dpChangePhoneLog.Visibility = Visibility.Collapsed
        ' Both buttons are collapsed first so that every view except "PhoneLog" leaves them
        ' hidden. For example, SetView("Search") ends with both collapsed.
        dpDeletePhoneLog.Visibility = Visibility.Collapsed

        ''--Reactivate depending on view selected
        Select Case sName
            Case "PhoneLog"
                dpChangePhoneLog.Visibility = Visibility.Visible
                dpDeletePhoneLog.Visibility = Visibility.Visible

        End Select

    End Sub
    ''--Added as a standard function for calling later on
    Public Sub ReloadGrid()
        Dim ou As DatabaseWindow = Globals.oMainWindow
        ' This uses the same first-visible-CentrePhoneLog lookup as the change button. With no
        ' such panel, nothing is reloaded.
        Dim m_oPanel As CentrePhoneLog = Nothing
        For Each oPanel In ou.MainCenterForm.gCenterPage.Children
            If m_oPanel Is Nothing Then
                m_oPanel = TryCast(oPanel, CentrePhoneLog)
            End If
        Next
        If Not m_oPanel Is Nothing AndAlso m_oPanel.Visibility = Visibility.Visible Then
            m_oPanel.ReloadPage()
        End If

    End Sub


    Public Sub DeletePhoneLog()
        Dim sMessage As String
        Dim oButtonList As List(Of String)


        Try
            oButtonList = New List(Of String)
            oButtonList.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            oButtonList.Add(KHSkins.KHSkin.GetResourceString("NoButton"))

            ' ShowMessage returns a number for the chosen button, and deletion goes ahead only
            ' when it returns 1.
            Dim iMsg As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeletePhoneLog"), ResCode.GetResourceString("ConfirmDeleteHeader"), MessageDialog.IconType.Question, oButtonList, , 1)

            If iMsg = 1 Then
                ' Shares are removed before the action itself. If that step fails, the action is
                ' left in place and the user is told the operation cannot proceed.
                If FileSharingGlobals.DeleteActionShares(CInt(Globals.oMainWindow.moCurrentAction.PhoneActionID)) = False Then
                    oButtonList = New List(Of String)
                    oButtonList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))


                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileSharingUnableToMod"), ResCode.GetResourceString("CannotProceed"), MessageDialog.IconType.Exclamation, oButtonList, , 1)
                    Exit Sub
                End If

                ' DeleteAction reports success as the string "True". Any other returned text is
                ' shown to the user as the error message.
                sMessage = DiaryItem.DeleteAction(CInt(Globals.oMainWindow.moCurrentAction.PhoneActionID))
                If Not (sMessage = "True") Then
                    oButtonList = New List(Of String)
                    oButtonList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), sMessage, ResCode.GetResourceString("DeleteError"), MessageDialog.IconType.Critical, oButtonList)

                Else
                    ReloadGrid()

                End If

            End If
        Catch oErr As Exception
            ' Exceptions are logged and swallowed, so a failure here gives the user no message.
            Application.LogHandledError(oErr)
        End Try

    End Sub


    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        dpAddPhoneLog.Caption = "Add to " & CaseLabel

    End Sub

End Class
