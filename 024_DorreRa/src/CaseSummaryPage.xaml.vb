' Case summary page that follows the main window's matter selector and reloads when the selected
' matter changes. ReloadPage attaches handlers for AboutToSelectMatter and NewMatterSelected while
' the page is visible and detaches them when it is not. Before a switch, CheckCommentChange offers
' to save comment text that differs from the last saved copy. After a switch, the page hides its
' comment controls, clears its grids and starts a one-shot timer whose Tick calls InitialPageLoad.
' m_oMatterSelector and dtInitialLoad carry this state between the handlers.
Imports EvlavelCOM
Imports VB = Microsoft.VisualBasic
Imports EvlavelCOM.Errors

Imports System.Windows
Imports System.Windows.Controls
Imports System.Deployment.Application
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Ribbon
Imports KHSkins.KHSkin
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Editors

Imports obdanor
Imports DevExpress.Xpo
Imports System.Windows.Threading
Imports DevExpress.Xpf.LayoutControl

Imports DevExpress.Xpf.Charts
Imports TelleVia.TelleVia
Imports DevExpress.XtraScheduler.Native

Imports DevExpress.Utils.About
Imports KHFileShare
Imports DevExpress.Xpf.ConditionalFormatting
Imports KHAzureFunctions.KHAzureFunctions
Imports System.Data
Imports System.Data.SqlClient
Imports KHIManageIntegration
Imports obdanor.Buttons
Imports DevExpress.Xpo.DB
Imports Microsoft.Reporting.WinForms
Imports System.Web

Imports System.Drawing
Imports System.Windows.Forms
Imports DevExpress.Pdf

Imports kh_int_eupd
Imports KHCommonControls
Imports System.ServiceModel


Imports System.Web.UI.WebControls

Imports DevExpress.Utils.Serializing
Imports System.Deployment.Application.ApplicationDeployment
Imports System.Deployment.Application.DeploymentException


Partial Public Class CaseSummaryPage
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

#Region "Private Variables"

#Region " Window Events etc "
    Private WithEvents m_oME As Window
    ''' <summary>
    ''' Selector borrowed from the main window's top bar. It is kept only so its handlers can be
    ''' removed later, and it is set to Nothing while the page is hidden.
    ''' </summary>
    Private m_oMatterSelector As MatterSelector
    ''' <summary>
    ''' One-shot delay timer, created again on each matter change. Because it is declared
    ''' WithEvents, the Handles clause on dtInitialLoad_Tick attaches automatically to every new
    ''' instance assigned here.
    ''' </summary>
    Private WithEvents dtInitialLoad As System.Windows.Forms.Timer

    Private WithEvents dtFocusComment As System.Windows.Forms.Timer
#End Region
    Dim msLastCaseViewed As String
    Dim mbchkShowCommentInAlarm_EditValueChangedSet As Boolean

    Private mbLoading As Boolean
    Private dsPageLoad As DataSet
    Private OldEstimateValue As Decimal
    Private IsLoadPage As Boolean

    Private disposedValue As Boolean

#End Region

#Region " Controls "


#End Region


#Region " Refresh Data Context "

    ''' <summary>
    ''' Applies the current user's control access first, so any reload below runs against controls
    ''' that are already enabled or disabled for that user.
    ''' </summary>
    Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
        If IsLoadPage Then

            Call PageLoad()
        End If

    End Sub

#End Region


#Region "Page Load"

    ''' <summary>
    ''' Called when the page is shown or hidden. The page listens to matter changes only while it is
    ''' visible.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage

        Call RegCode.GetAppRegistryKey()

        If Me.Visibility = Visibility.Visible Then
            m_oMatterSelector = oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
            Try
                If (m_oMatterSelector IsNot Nothing) Then
                    ' Removing each handler before adding it keeps the subscription to one, even
                    ' when ReloadPage runs several times while the page is visible. RemoveHandler
                    ' on a delegate that is not attached does nothing.
                    RemoveHandler m_oMatterSelector.AboutToSelectMatter, AddressOf m_oMatterSelector_AboutToSelectMatter
                    AddHandler m_oMatterSelector.AboutToSelectMatter, AddressOf m_oMatterSelector_AboutToSelectMatter
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected

                End If
            Catch ex As Exception

            End Try

            If IsLoadPage Then
                Call PageLoad()
            End If


            AMLCount = 1
        Else

            Try
                If (m_oMatterSelector IsNot Nothing) Then
                    RemoveHandler m_oMatterSelector.AboutToSelectMatter, AddressOf m_oMatterSelector_AboutToSelectMatter
                    RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected

                End If
            Catch ex As Exception

            End Try


            ' Dropping the reference makes NewMatterSelected fetch and subscribe to the selector
            ' again if it fires after the page is hidden.
            m_oMatterSelector = Nothing
        End If


    End Sub

    Private Sub InitialPageLoad()

        BusyOrNot.SetBusy()

        mbLoading = True

        mbLoading = False

    End Sub

    Private Sub m_oMatterSelector_AboutToSelectMatter()

        Call CheckCommentChange()
    End Sub

    ''' <summary>
    ''' txtComment.Tag holds the last saved comment text. A difference from Text means there are
    ''' unsaved edits. This runs before the matter changes, so a save is applied to the matter that
    ''' is still current.
    ''' </summary>
    Private Sub CheckCommentChange()

        If lyiComment.Visibility = Visibility.Visible AndAlso txtComment.Tag IsNot Nothing Then
            If txtComment.Tag.ToString <> txtComment.Text Then

                Dim labels As New List(Of String)()
                labels.Add(GetResourceString("OkButton"))

                labels.Add(GetResourceString("CancelButton"))
                ' The result is the 1-based position of the chosen label: 1 saves the comment and
                ' 2 restores the saved text. Any other result leaves the edits in place.
                Select Case Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CommentSaveConfirm", New String() {Globals.MatterLabel}), ResCode.GetResourceString("CommentSave"), MessageDialog.IconType.Question, labels, Nothing, 1)
                    Case 1
                        Call InsertComment(oMainWindow.moCurrentMatter.MatterCode.ToString)
                    Case 2
                        txtComment.Text = txtComment.Tag.ToString
                End Select
                labels = Nothing

            End If

        End If

    End Sub

    Private Sub m_oMatterSelector_NewMatterSelected(sMatterCode As String)
        If Me.Visibility = Visibility.Visible Then

            Globals.NewMatterSelected()


            lyiComment.Visibility = Windows.Visibility.Collapsed
            btn_Insert.Visibility = Windows.Visibility.Collapsed
            btn_Close.Visibility = Windows.Visibility.Collapsed
            brdtick.Visibility = Windows.Visibility.Collapsed

            ClearDynamicGrids()

            If IsLoadPage Then
                Call PageLoad()
            End If

            ' Stopping and discarding any pending timer means a second change during the delay
            ' starts a new delay instead of firing the load twice.
            If Not dtInitialLoad Is Nothing Then
                dtInitialLoad.Stop()
                dtInitialLoad.Enabled = False
                dtInitialLoad = Nothing
            End If

            dtInitialLoad = New System.Windows.Forms.Timer


            ' If the reference was cleared, the selector is fetched and subscribed again. Failures
            ' are swallowed, and the timer still starts.
            If (m_oMatterSelector Is Nothing) Then
                'Gets current matter selector in the form.
                'we need to do it this way is because matterselector instance is defined in different form
                Try
                    m_oMatterSelector = oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
                Catch ex As Exception
                End Try

                Try
                    If (m_oMatterSelector IsNot Nothing) Then
                        AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                        AddHandler m_oMatterSelector.AboutToSelectMatter, AddressOf m_oMatterSelector_AboutToSelectMatter
                    End If
                Catch ex As Exception

                End Try
            End If

            ' While the user steps with the cycle buttons, the load waits 500 ms. Each step within
            ' that time replaces the timer, so only the last matter shown is loaded. Otherwise 1
            ' ms runs the load on the next message loop. With no selector, the timer keeps the
            ' WinForms default of 100 ms.
            If (m_oMatterSelector IsNot Nothing) Then
                'Only pickup the matter change when user is not busy with cycling in the matter
                If m_oMatterSelector.UsingCycleButtons Then
                    dtInitialLoad.Interval = 500

                Else
                    dtInitialLoad.Interval = 1
                End If

            End If
            dtInitialLoad.Enabled = True


            AMLCount = 1
        End If


    End Sub

    ''' <summary>
    ''' The timer is stopped and released before the load runs, so each matter change produces a
    ''' single InitialPageLoad.
    ''' </summary>
    Private Sub dtInitialLoad_Tick(sender As Object, e As EventArgs) Handles dtInitialLoad.Tick
        dtInitialLoad.Stop()
        dtInitialLoad.Enabled = False
        dtInitialLoad = Nothing

        Call InitialPageLoad()

    End Sub


#End Region


#Region " Kill timers "

    Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
    End Sub

#End Region

End Class
