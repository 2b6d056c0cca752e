' Runs the preview pane of the activity tab and saves its layout. Hovering over the toggle strip
' opens the pane. Moving the pointer out of the pane hides it. The pin button switches the pane
' between auto-hide and docked. Splitter handlers keep the pane at least 300 wide. The pane's
' state and width are saved as XML under the current handler. Dispose collapses the control,
' unhooks the matter selector, stores the search-grid views and saves both case diary layouts. The
' label properties build captions from resource strings and the global client and case labels.
Imports DevExpress.Xpf.Core
Imports System.Data.OleDb
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Docking.Base
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Xml

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

    ''' <summary>
    ''' Builds an XtraSerializer document with three groups: PreviewSettings, ActionSettings and
    ''' AttachSettings. Only PreviewSettings gets values; the action and attachment elements are
    ''' written empty. The XML is saved under the current handler, control name "dxdoDockLayout" and
    ''' owner "KYCActivityTab". Any exception is logged through Application.LogHandledError and not
    ''' rethrown, so a failed save never stops the caller.
    ''' </summary>
    Public Sub ActivityTabStoreCasediaryLayout()
        Try
            Dim docLayout As XmlDocument
            Dim xRoot As XmlElement
            Dim xPreview As XmlElement
            Dim xPreviewState As XmlElement
            Dim xPreviewWidth As XmlElement
            Dim xAction As XmlElement
            Dim xActionState As XmlElement
            Dim xActionWidth As XmlElement
            Dim xAttachments As XmlElement
            Dim xAttachmentsState As XmlElement
            Dim sIndocLayout As String = ""
            docLayout = New XmlDocument
            xRoot = docLayout.CreateElement("XtraSerializer")
            docLayout.AppendChild(xRoot)
            If xRoot IsNot Nothing Then
                xPreview = docLayout.CreateElement("PreviewSettings")
                xRoot.AppendChild(xPreview)

                xPreviewState = docLayout.CreateElement("PreviewState")
                xPreview.AppendChild(xPreviewState)
                ' A visible toggle strip means the pane is unpinned, which
                ' gaPreviewPin_MouseLeftButtonUp sets up, so that mode is stored as "AutoHide".
                If gaPreviewToggle.Visibility = Visibility.Visible Then
                    xPreviewState.InnerText = "AutoHide"
                Else
                    xPreviewState.InnerText = "Docked"
                End If

                xPreviewWidth = docLayout.CreateElement("PreviewWidth")
                xPreview.AppendChild(xPreviewWidth)
                Try
                    ' Widths below 300 are raised to 300, the same minimum the splitter drag
                    ' enforces. For example, an ActualWidth of 250 is stored as "300" and 412.5 is
                    ' stored as "412.5". A failed read also falls back to "300".
                    If gaPreview.ActualWidth < 300 Then
                        xPreviewWidth.InnerText = "300"
                    Else
                        xPreviewWidth.InnerText = gaPreview.ActualWidth.ToString
                    End If
                Catch
                    xPreviewWidth.InnerText = "300"
                End Try

                xAction = docLayout.CreateElement("ActionSettings")
                xRoot.AppendChild(xAction)

                xActionState = docLayout.CreateElement("ActionState")
                xAction.AppendChild(xActionState)

                xActionWidth = docLayout.CreateElement("ActionWidth")
                xAction.AppendChild(xActionWidth)

                xAttachments = docLayout.CreateElement("AttachSettings")
                xRoot.AppendChild(xAttachments)

                xAttachmentsState = docLayout.CreateElement("AttachState")
                xAttachments.AppendChild(xAttachmentsState)
                sIndocLayout = docLayout.InnerXml
            End If

            ' Dim oParams(3) gives four slots, indexes 0 to 3. OleDb binds parameters by position,
            ' so this order must match the placeholders in the CaseDiarySetSettings statement.
            Dim oParams(3) As System.Data.OleDb.OleDbParameter
            oParams(0) = New System.Data.OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            oParams(1) = New System.Data.OleDb.OleDbParameter("@ControlName", "dxdoDockLayout")
            oParams(2) = New System.Data.OleDb.OleDbParameter("@OwnerName", "KYCActivityTab")
            oParams(3) = New System.Data.OleDb.OleDbParameter("@ControlSettings", sIndocLayout)
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseDiarySetSettings"), oParams, True)
        Catch ex As System.Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Answers the preview control's query about whether it is shown, using the visibility of the
    ''' badrPreview border that hosts it.
    ''' </summary>
    Private Sub pvaPreview_AmIVisible(ByRef bVisible As Boolean) Handles pvaPreview.AmIVisible
        If badrPreview.Visibility = Visibility.Visible Then
            bVisible = True
        Else
            bVisible = False
        End If
    End Sub

    ''' <summary>
    ''' Acts only when exactly one diary record is selected. It focuses the grid view, then moves
    ''' the focused row onto that selected row so that keyboard focus and the previewed record stay
    ''' the same.
    ''' </summary>
    Private Sub pvaPreview_Refocus() Handles pvaPreview.Refocus
        If Not gcDiaryRecord.IsFocused Then
            If gcDiaryRecord.SelectedItems.Count = 1 Then
                gcDiaryRecord.View.Focus()

                gcDiaryRecord.View.FocusedRowHandle = gcDiaryRecord.GetSelectedRowHandles()(0)

            End If
        End If
    End Sub

    ''' <summary>
    ''' Hovering over the collapsed toggle strip opens the preview border and reloads its content.
    ''' The strip background is cleared and its text colour is changed to mark it as active.
    ''' </summary>
    Private Sub gaPreviewToggle_MouseEnter(ByVal sender As Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles gaPreviewToggle.MouseEnter
        badrPreview.Visibility = Visibility.Visible

        pvaPreview.ForceReload()

        gaPreviewToggle.Background = CType(New System.Windows.Media.BrushConverter().ConvertFromString("Transparent"), System.Windows.Media.Brush)

        tbaPreviewToggle.Foreground = CType(New System.Windows.Media.BrushConverter().ConvertFromString("#2B579A"), System.Windows.Media.Brush)
    End Sub

    Private Sub gaPreviewPin_MouseLeftButtonUp(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs) Handles gaPreviewPin.MouseLeftButtonUp
        ' A collapsed toggle means the pane is docked, so this branch switches to auto-hide. It
        ' shows the pin icon and the toggle strip and hides the splitter. Hidden keeps the
        ' splitter's layout space, whereas Collapsed would give it up.
        If gaPreviewToggle.Visibility = Visibility.Collapsed Then
            iaPreviewPinSet.Visibility = Visibility.Visible
            iaPreviewUnPin.Visibility = Visibility.Collapsed

            gaPreviewToggle.Visibility = Visibility.Visible
            gsaPreviewSplitter.Visibility = Visibility.Hidden
        Else
            gaPreviewToggle.Visibility = Visibility.Collapsed
            gsaPreviewSplitter.Visibility = Visibility.Visible

            iaPreviewUnPin.Visibility = Visibility.Visible
            iaPreviewPinSet.Visibility = Visibility.Collapsed
        End If
    End Sub

    Private Sub gaPreviewWPF_MouseLeave(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gaPreviewWPF.MouseLeave, pvaPreview.MouseLeave
        ' The pointer position and the pane's top-left corner are both taken in OwnerWindow
        ' coordinates so they can be compared directly.
        Dim oPoint As System.Windows.Point = System.Windows.Input.Mouse.GetPosition(OwnerWindow)
        Dim oAreaPoint As System.Windows.Point = gaPreviewWPF.TranslatePoint(New System.Windows.Point(0, 0), OwnerWindow)
        ' Each of the four checks hides the pane if the pointer is past one edge, and a point
        ' exactly on an edge counts as inside. For example, with the pane at X=600 and 300 wide, a
        ' pointer at X=950 is greater than 900 and hides it, while X=900 keeps it open. This
        ' handler also runs when the pointer leaves pvaPreview.
        If oPoint.X < oAreaPoint.X Then
            ActivityTabHidePreviewToggle()
            Exit Sub
        End If

        If oPoint.X > oAreaPoint.X + gaPreviewWPF.ActualWidth Then
            ActivityTabHidePreviewToggle()
            Exit Sub
        End If

        If oPoint.Y < oAreaPoint.Y Then
            ActivityTabHidePreviewToggle()
            Exit Sub
        End If

        If oPoint.Y > oAreaPoint.Y + gaPreviewWPF.ActualHeight Then
            ActivityTabHidePreviewToggle()
            Exit Sub
        End If

    End Sub

    Private Sub gsaPreviewSplitter_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles gsaPreviewSplitter.DragCompleted
        Try
            ' Fixes the pane's width at the column's final width minus 8, then sets the column to
            ' Auto so it sizes to that width. Exceptions are swallowed, so a failed resize leaves
            ' the previous layout in place.
            gaPreview.Width = gMainContainer.ColumnDefinitions(1).ActualWidth - 8
            gaMainContainer.ColumnDefinitions(1).Width = GridLength.Auto
        Catch ex As Exception

        End Try

    End Sub

    Private Sub gsaPreviewSplitter_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles gsaPreviewSplitter.DragDelta
        Try
            ' Runs during the drag. If the column would leave the pane under 300, for example a
            ' 305-wide column giving 297, the drag is cancelled. Pending UI work is processed, the
            ' pane width is set to exactly 300 and the column returns to Auto.
            If gaMainContainer.ColumnDefinitions(1).ActualWidth - 8 < 300 Then
                gsaPreviewSplitter.CancelDrag()
                Call FWDoEvents()

                gaPreview.Width = 300
                gaMainContainer.ColumnDefinitions(1).Width = GridLength.Auto
            End If
        Catch ex As Exception

        End Try

    End Sub

#Region "IDisposable Support"

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' disposedValue makes teardown run only once, so later Dispose calls do nothing. The flag
        ' is set even when disposing is False, and no managed cleanup is done in that case.
        If Not Me.disposedValue Then
            If disposing Then
                Try
                    ' Collapsing first hides the tab while the slower saves below run. A failure
                    ' to collapse is ignored so cleanup still goes ahead.
                    Me.Visibility = Visibility.Collapsed
                Catch
                End Try
                ' Saves the UDF form details for the matter that is currently open in oMainWindow.
                SaveUDFFormDetails(oMainWindow.moCurrentMatter.MatterCode)

                Try
                    If Not m_oMatterSelector Is Nothing Then
                        ' Removing the NewMatterSelected handler means the selector no longer
                        ' holds a reference to this tab or calls into it after disposal.
                        RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    End If
                Catch
                End Try

                m_oMatterSelector = Nothing
                OwnerWindow = Nothing
                m_oMaintainOtherCaseDetail = Nothing

                ' Each search grid's view name is copied into its field before that grid stores
                ' its current view.
                msgcCategories_SearchView = gcCategories_Search.GetViewName
                gcCategories_Search.StoreCurrentView()
                msgcActivityGrid_SearchView = gcActivityGrid_Search.GetViewName
                gcActivityGrid_Search.StoreCurrentView()
                msgcDiaryRecord_SearchView = gcDiaryRecord_Search.GetViewName
                gcDiaryRecord_Search.StoreCurrentView()
                msdxgClientContact_SearchView = dxgClientContact_Search.GetViewName()
                dxgClientContact_Search.StoreCurrentView()
                'Persist layout
                StoreCasediaryLayout()

                ' Saves the activity tab's layout after the general case diary layout. It uses the
                ' same CaseDiarySetSettings statement, with owner "KYCActivityTab".
                ActivityTabStoreCasediaryLayout()

            End If
        End If
        Me.disposedValue = True
    End Sub

    ' This code added by Visual Basic to correctly implement the disposable pattern.
    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        ' The disposing path has already done the cleanup, so there is no need for the runtime to
        ' finalize this object.
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    Private Sub gcOtherDetails_MouseDown(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gcOtherDetails.MouseDown
        ' Insert is always enabled. Change, delete and mail need at least one selected contact.
        ' The state reflects the selection at the moment of the mouse press.
        If gcOtherDetails.SelectedItems.Count > 0 Then
            bInsertClientContact.IsEnabled = True
            bChangeClientContact.IsEnabled = True
            bDeleteClientContact.IsEnabled = True
            bMailClientContact.IsEnabled = True
        Else
            bInsertClientContact.IsEnabled = True
            bChangeClientContact.IsEnabled = False
            bDeleteClientContact.IsEnabled = False
            bMailClientContact.IsEnabled = False
        End If
    End Sub

#Region "  Label Functions   "

    ''' <summary>
    ''' These read-only properties give the tab its captions. Some return a global label directly;
    ''' others pass it into a resource string.
    ''' </summary>
    Public ReadOnly Property MatterLabel() As String
        Get
            Return Globals.MatterLabel
        End Get
    End Property

    Public ReadOnly Property CaseLabel() As String
        Get
            Return Globals.CaseLabel
        End Get
    End Property

    Public ReadOnly Property CaseCodeLabel() As String
        Get
            ' The case label is passed as an argument into the "CaseCodeLabel" resource string.
            ' The client properties below do the same with the client label.
            Return ResCode.GetResourceString("CaseCodeLabel", Globals.CaseLabel)
        End Get
    End Property

    Public ReadOnly Property ClientLabel() As String
        Get
            Return Globals.ClientLabel
        End Get
    End Property

    Public ReadOnly Property ClientRecords() As String
        Get
            Return ResCode.GetResourceString("ClientRecords", Globals.ClientLabel)
        End Get
    End Property

    Public ReadOnly Property ClientContacts() As String
        Get
            Return ResCode.GetResourceString("ClientContacts", Globals.ClientLabel)
        End Get
    End Property

    Public ReadOnly Property ClientCategoryProfile() As String
        Get
            Return ResCode.GetResourceString("ClientCategoryProfile", Globals.ClientLabel)
        End Get
    End Property

    Public ReadOnly Property ClientGroup() As String
        Get
            Return ResCode.GetResourceString("ClientGroup", Globals.ClientLabel)
        End Get
    End Property

    Public ReadOnly Property ClientCurrentAccount() As String
        Get
            Return ResCode.GetResourceString("ClientCurrentAccount", Globals.ClientLabel)
        End Get
    End Property

    Public ReadOnly Property ClientDepositAccount() As String
        Get
            Return ResCode.GetResourceString("ClientDepositAccount", Globals.ClientLabel)
        End Get
    End Property

    Public ReadOnly Property ClientCurrentBalance() As String
        Get
            Return ResCode.GetResourceString("ClientCurrentBalance", Globals.ClientLabel)
        End Get
    End Property

    Public ReadOnly Property ClientDepositBalance() As String
        Get
            Return ResCode.GetResourceString("ClientDepositBalance", Globals.ClientLabel)
        End Get
    End Property

    Public ReadOnly Property GoToCaseDiaryLabel() As String
        Get
            ' The caption text is read from the "GoToCaseDiary" resource, which is built with the
            ' case label.
            Return ResCode.GetResourceString("GoToCaseDiary", Globals.CaseLabel)
        End Get
    End Property

#End Region

End Class
