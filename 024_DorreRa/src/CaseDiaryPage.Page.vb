Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media

''' <summary>
''' The page's own upkeep: its timers, disposal, the layout of its three panes (case plan,
''' attachments and preview), which is stored per handler as CaseDiarySetSettings and read back by
''' ReloadPage, and the strips that show a pane that is not docked while the pointer is over it.
''' </summary>
Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' Stops every pending timer of the page and of its document processor. Each timer is used
    ''' once, so it is dropped as well; a Tick already queued then finds its field empty.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        If Not moDocumentProcessor Is Nothing Then
            Try
                moDocumentProcessor.KillMyTimers(True)
            Catch
            End Try
        End If
        StopTimer(dtDiaryAttachmentGridBindAfterLoad) : dtDiaryAttachmentGridBindAfterLoad = Nothing
        StopTimer(dtFetchAction) : dtFetchAction = Nothing
        StopTimer(dtLoadPreviewDocument) : dtLoadPreviewDocument = Nothing
        StopTimer(dtDiarySelectedItemChanged) : dtDiarySelectedItemChanged = Nothing
        StopTimer(dtAttachmentLoad) : dtAttachmentLoad = Nothing
        StopTimer(dtModifyAction) : dtModifyAction = Nothing
        StopTimer(dtNewAction) : dtNewAction = Nothing
        StopTimer(dtAlarmAction) : dtAlarmAction = Nothing
        StopTimer(dtAlarmCase) : dtAlarmCase = Nothing
        StopTimer(dtShowAssignments) : dtShowAssignments = Nothing
        StopTimer(dtAssginAction) : dtAssginAction = Nothing
        StopTimer(dtPhnMsg) : dtPhnMsg = Nothing
        StopTimer(dtAppointment) : dtAppointment = Nothing
        StopTimer(dtNote) : dtNote = Nothing
        StopTimer(dtGenerateDoc) : dtGenerateDoc = Nothing
        StopTimer(dtReGenerateDoc) : dtReGenerateDoc = Nothing
        StopTimer(dtOutlookNew) : dtOutlookNew = Nothing
        StopTimer(dtOutlook) : dtOutlook = Nothing
        StopTimer(dtOutlookTemplate) : dtOutlookTemplate = Nothing
        StopTimer(dtShowNextDoc) : dtShowNextDoc = Nothing
        StopTimer(dtShowPreviousDoc) : dtShowPreviousDoc = Nothing
        StopTimer(dtPreviewChecked) : dtPreviewChecked = Nothing
        StopTimer(dtPreviewUnchecked) : dtPreviewUnchecked = Nothing
        StopTimer(dtAttachmentchange) : dtAttachmentchange = Nothing
        StopTimer(mdtShowBillDetailEdit) : mdtShowBillDetailEdit = Nothing
        StopTimer(mdtShowChequeDetailEdit) : mdtShowChequeDetailEdit = Nothing
        StopTimer(dtPlayDication) : dtPlayDication = Nothing
        StopTimer(dtShowLodgementTransfer) : dtShowLodgementTransfer = Nothing
        If mdtRefocusTimer IsNot Nothing Then
            mnRefocusCounter = 0
            StopTimer(mdtRefocusTimer)
            mdtRefocusTimer = Nothing
        End If
        If bClearPreview Then
            Try
                pvPreview.StopGrabbing()
            Catch
            End Try
        End If
    End Sub

    Private Shared Sub StopTimer(ByVal oTimer As System.Windows.Forms.Timer)
        If oTimer Is Nothing Then Exit Sub
        Try
            oTimer.Stop()
        Catch
        End Try
        Try
            oTimer.Enabled = False
        Catch
        End Try
    End Sub

    ''' <summary>
    ''' Nothing asks this page to go back: the page stays on the diary of the open matter.
    ''' </summary>
    Public Sub GoBack() Implements ICanGoBack.GoBack

    End Sub

    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)
        If Not Me.disposedValue Then
            If disposing Then
                KillMyTimers(True)
                StopTimer(mdtDoApptOut) : mdtDoApptOut = Nothing
                StopTimer(mdtDoDiaryDoubleClick) : mdtDoDiaryDoubleClick = Nothing
                StopTimer(mdtDoAttDoubleClick) : mdtDoAttDoubleClick = Nothing
                StopTimer(mdtDoDocumentTextClick) : mdtDoDocumentTextClick = Nothing
                StopTimer(mdtDoCasePlanDoubleClick) : mdtDoCasePlanDoubleClick = Nothing
                StopTimer(mdtAddToCaseFromTemplatePreview) : mdtAddToCaseFromTemplatePreview = Nothing
                StopTimer(mdtDoCasePlanDragDrop) : mdtDoCasePlanDragDrop = Nothing
                If dtSetColumnChooserHeaders IsNot Nothing Then
                    dtSetColumnChooserHeaders.Stop()
                    dtSetColumnChooserHeaders = Nothing
                End If
                Try
                    RemoveHandler DiaryActionWindow.ReloadAction, AddressOf ReloadAttachments
                    RemoveHandler Globals.oMainWindow.moCurrentMatter.CurrentMatterChanged, AddressOf CurrentMatterChanged
                    RemoveHandler pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged
                Catch
                End Try
                If moVCPD IsNot Nothing Then
                    moVCPD.RemoveValueChanged(dxgTaskView, AddressOf moVCPD_ValueChanged)
                    moVCPD = Nothing
                End If
                m_oMatterSelector = Nothing
                If moDocumentProcessor IsNot Nothing Then
                    moDocumentProcessor.Dispose()
                    moDocumentProcessor = Nothing
                End If
                If oTasksAddActionResult IsNot Nothing Then
                    oTasksAddActionResult.Dispose()
                    oTasksAddActionResult = Nothing
                End If
                grdDiary58_Search.StoreCurrentView()
                StoreCasediaryLayout()
            End If
            ' The previews of this page are written to the "KHCaseDiary" temporary subfolder.
            Globals.ClearTempSubfolder("KHCaseDiary")
        End If
        Me.disposedValue = True
    End Sub

    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' A page that is shown again reloads the open matter's diary; a page that is hidden stops its
    ''' timers and stores its layout.
    ''' </summary>
    Private Sub CaseDiaryPage_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged
        DiaryItem.LogDiary(System.Reflection.MethodBase.GetCurrentMethod().Name, Nothing)
        If CBool(e.NewValue) Then
            m_oME = Window.GetWindow(Me)
        Else
            KillMyTimers(True)
            StoreCasediaryLayout()
        End If
    End Sub

#Region "Layout of the panes"

    ''' <summary>
    ''' The window the page sits in; the pane strips measure the pointer against it.
    ''' </summary>
    Private m_oME As Window

    ''' <summary>
    ''' Stores the state and size of the three panes in the form that ReloadPage reads back:
    ''' XtraSerializer holding PreviewSettings (PreviewState, PreviewWidth), ActionSettings
    ''' (ActionState, ActionWidth) and AttachSettings (AttachState, AttachHeight).
    ''' </summary>
    Public Sub StoreCasediaryLayout()
        Try
            Dim xmlDoc As New System.Xml.XmlDocument()
            Dim xmlRoot As System.Xml.XmlElement = xmlDoc.CreateElement("XtraSerializer")
            xmlDoc.AppendChild(xmlRoot)

            Dim xmlPreviewSettings As System.Xml.XmlElement = xmlDoc.CreateElement("PreviewSettings")
            xmlRoot.AppendChild(xmlPreviewSettings)
            AppendSetting(xmlPreviewSettings, "PreviewState", If(gPreviewToggle.Visibility = Visibility.Visible, "Auto Hide", "Docked"))
            AppendSetting(xmlPreviewSettings, "PreviewWidth", CInt(Math.Max(300, gPreview.ActualWidth)).ToString)

            Dim xmlActionSettings As System.Xml.XmlElement = xmlDoc.CreateElement("ActionSettings")
            xmlRoot.AppendChild(xmlActionSettings)
            AppendSetting(xmlActionSettings, "ActionState", If(gActionToggle.Visibility = Visibility.Visible, "Auto Hide", "Docked"))
            AppendSetting(xmlActionSettings, "ActionWidth", CInt(Math.Max(300, gAction.ActualWidth)).ToString)

            Dim xmlAttachSettings As System.Xml.XmlElement = xmlDoc.CreateElement("AttachSettings")
            xmlRoot.AppendChild(xmlAttachSettings)
            AppendSetting(xmlAttachSettings, "AttachState", If(gAttachToggle.Visibility = Visibility.Visible, "Auto Hide", "Docked"))
            If gAttachToggle.Visibility <> Visibility.Visible AndAlso gCenterPanelWPF.RowDefinitions(1).ActualHeight > 0 Then
                AppendSetting(xmlAttachSettings, "AttachHeight", CInt(gCenterPanelWPF.RowDefinitions(1).ActualHeight).ToString)
            End If

            Dim poParams(3) As OleDbParameter
            poParams(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            poParams(1) = New OleDbParameter("@ControlName", "dxdoDockLayout")
            poParams(2) = New OleDbParameter("@OwnerName", "CaseDiary")
            poParams(3) = New OleDbParameter("@ControlSettings", xmlDoc.InnerXml)
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseDiarySetSettings"), poParams, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Shared Sub AppendSetting(ByVal oParent As System.Xml.XmlElement, ByVal sName As String, ByVal sValue As String)
        Dim oElement As System.Xml.XmlElement = oParent.OwnerDocument.CreateElement(sName)
        oElement.InnerText = sValue
        oParent.AppendChild(oElement)
    End Sub

    ''' <summary>
    ''' True when the pointer lies outside the element, in the coordinates of the page's window.
    ''' </summary>
    Private Function PointerIsOutside(ByVal oElement As FrameworkElement) As Boolean
        If m_oME Is Nothing Then m_oME = Window.GetWindow(Me)
        If m_oME Is Nothing Then Return True
        Dim poMousePoint As Point = Mouse.GetPosition(m_oME)
        Dim poElementPoint As Point = oElement.TranslatePoint(New Point(0, 0), m_oME)
        Return poMousePoint.X < poElementPoint.X OrElse poMousePoint.X > poElementPoint.X + oElement.ActualWidth OrElse
               poMousePoint.Y < poElementPoint.Y OrElse poMousePoint.Y > poElementPoint.Y + oElement.ActualHeight
    End Function

    ''' <summary>
    ''' An undocked pane is hidden again, and its strip greyed, once the pointer has left it. The
    ''' preview stays while its context menu is open.
    ''' </summary>
    Private Sub HidePreviewToggle()
        If gPreviewToggle.Visibility = Visibility.Visible AndAlso Not pvPreview.IsShowingContextMenu Then
            bdrPreview.Visibility = Visibility.Collapsed
            gPreviewToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
            tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
        End If
    End Sub

    Private Sub HideActionToggle()
        If gActionToggle.Visibility = Visibility.Visible Then
            bdrAction.Visibility = Visibility.Collapsed
            gActionToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
            tbActionToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
        End If
    End Sub

    Private Sub HideAttachToggle()
        If gAttachToggle.Visibility = Visibility.Visible Then
            bdrAttach.Visibility = Visibility.Collapsed
            gAttachToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
            tbAttachToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
        End If
    End Sub

    Private Sub gPreviewToggle_MouseEnter(sender As Object, e As MouseEventArgs) Handles gPreviewToggle.MouseEnter
        bdrPreview.Visibility = Visibility.Visible
        pvPreview.ForceReload()
        gPreviewToggle.Background = New BrushConverter().ConvertFromString("Transparent")
        tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#2B579A")
    End Sub

    Private Sub gActionToggle_MouseEnter(sender As Object, e As MouseEventArgs) Handles gActionToggle.MouseEnter
        bdrAction.Visibility = Visibility.Visible
        gActionToggle.Background = New BrushConverter().ConvertFromString("Transparent")
        tbActionToggle.Foreground = New BrushConverter().ConvertFromString("#2B579A")
    End Sub

    Private Sub gAttachToggle_MouseEnter(sender As Object, e As MouseEventArgs) Handles gAttachToggle.MouseEnter
        bdrAttach.Visibility = Visibility.Visible
        gAttachToggle.Background = New BrushConverter().ConvertFromString("Transparent")
        tbAttachToggle.Foreground = New BrushConverter().ConvertFromString("#2B579A")
    End Sub

    Private Sub gPreviewWPF_MouseLeave(sender As Object, e As MouseEventArgs) Handles gPreviewWPF.MouseLeave, pvPreview.MouseLeave
        If PointerIsOutside(gPreviewWPF) Then HidePreviewToggle()
    End Sub

    Private Sub gActionWPF_MouseLeave(sender As Object, e As MouseEventArgs) Handles gActionWPF.MouseLeave
        If PointerIsOutside(gActionWPF) Then HideActionToggle()
    End Sub

    Private Sub gAttachWPF_MouseLeave(sender As Object, e As MouseEventArgs) Handles gAttachWPF.MouseLeave
        If PointerIsOutside(gAttachWPF) Then HideAttachToggle()
    End Sub

    ''' <summary>
    ''' Moving into the diary, the case plan, the preview or a splitter closes the other panes that
    ''' are not docked.
    ''' </summary>
    Private Sub grdDiary58_MouseEnter(sender As Object, e As MouseEventArgs) Handles grdDiary58.MouseEnter, gsPreviewSplitter.MouseEnter
        HidePreviewToggle()
        HideActionToggle()
        HideAttachToggle()
    End Sub

    Private Sub gActionWPF_MouseEnter(sender As Object, e As MouseEventArgs) Handles gActionWPF.MouseEnter
        HidePreviewToggle()
        HideAttachToggle()
    End Sub

    Private Sub pvPreview_MouseEnter(sender As Object, e As MouseEventArgs) Handles pvPreview.MouseEnter
        HideActionToggle()
        HideAttachToggle()
    End Sub

    Private Sub dxgAttachments_MouseEnter(sender As Object, e As MouseEventArgs) Handles dxgAttachments.MouseEnter
        HidePreviewToggle()
        HideActionToggle()
    End Sub

    Private Sub dxgAttachments_MouseLeave(sender As Object, e As MouseEventArgs) Handles dxgAttachments.MouseLeave
        If PointerIsOutside(gAttachWPF) Then HideAttachToggle()
    End Sub

    ''' <summary>
    ''' Each pin toggles its pane between docked and shown from its strip.
    ''' </summary>
    Private Sub gPreviewPin_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gPreviewPin.MouseLeftButtonUp
        TogglePin(gPreviewToggle, iPreviewPinSet, iPreviewUnPin, gsPreviewSplitter, Visibility.Hidden)
    End Sub

    Private Sub gActionPin_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gActionPin.MouseLeftButtonUp
        TogglePin(gActionToggle, iActionPinSet, iActionUnPin, gsActionSplitter, Visibility.Hidden)
    End Sub

    Private Sub gAttachPin_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gAttachPin.MouseLeftButtonUp
        bdrAttach.Margin = If(TogglePin(gAttachToggle, iAttachPinSet, iAttachUnPin, AttachmentSplitter, Visibility.Collapsed), New Thickness(3, 2, 3, 2), New Thickness(3, 2, 3, 6))
    End Sub

    ''' <summary>
    ''' Moves a pane from docked to its strip (True) or back: the strip and the pin's two images swap, and the pane's
    ''' splitter is hidden (as nHidden) while the pane is on its strip.
    ''' </summary>
    Private Shared Function TogglePin(oStrip As UIElement, oPinSet As UIElement, oUnPin As UIElement, oSplitter As UIElement, nHidden As Visibility) As Boolean
        Dim bToStrip As Boolean = (oStrip.Visibility = Visibility.Collapsed)
        oStrip.Visibility = If(bToStrip, Visibility.Visible, Visibility.Collapsed)
        oPinSet.Visibility = If(bToStrip, Visibility.Visible, Visibility.Collapsed)
        oUnPin.Visibility = If(bToStrip, Visibility.Collapsed, Visibility.Visible)
        oSplitter.Visibility = If(bToStrip, nHidden, Visibility.Visible)
        Return bToStrip
    End Function

    ''' <summary>
    ''' A dragged splitter leaves its column at a fixed width; the width moves to the pane, less
    ''' the 8 pixels of the splitter, and the column follows the pane again. A pane is at least 300
    ''' wide: a drag below that is cancelled.
    ''' </summary>
    Private Sub gsPreviewSplitter_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles gsPreviewSplitter.DragCompleted
        SplitterDragged(gPreview, 3)
    End Sub

    Private Sub gsPreviewSplitter_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles gsPreviewSplitter.DragDelta
        SplitterDragging(gsPreviewSplitter, gPreview, 3)
    End Sub

    Private Sub gsActionSplitter_DragCompleted(sender As Object, e As System.Windows.Controls.Primitives.DragCompletedEventArgs) Handles gsActionSplitter.DragCompleted
        SplitterDragged(gAction, 1)
    End Sub

    Private Sub gsActionSplitter_DragDelta(sender As Object, e As System.Windows.Controls.Primitives.DragDeltaEventArgs) Handles gsActionSplitter.DragDelta
        SplitterDragging(gsActionSplitter, gAction, 1)
    End Sub

    Private Sub SplitterDragged(oPane As FrameworkElement, nColumn As Integer)
        Try
            oPane.Width = Math.Max(300, gMainContainer.ColumnDefinitions(nColumn).ActualWidth - 8)
            gMainContainer.ColumnDefinitions(nColumn).Width = GridLength.Auto
        Catch
        End Try
    End Sub

    Private Sub SplitterDragging(oSplitter As GridSplitter, oPane As FrameworkElement, nColumn As Integer)
        Try
            If gMainContainer.ColumnDefinitions(nColumn).ActualWidth - 8 < 300 Then
                oSplitter.CancelDrag()
                oPane.Width = 300
                gMainContainer.ColumnDefinitions(nColumn).Width = GridLength.Auto
            End If
        Catch
        End Try
    End Sub

#End Region

End Class
