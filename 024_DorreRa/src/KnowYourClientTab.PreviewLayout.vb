' Manages the two document preview panels of the Know Your Client tab: the main one around
' pvPreview and the activity-tab one around pvaPreview. LoadLayout and ActivityTabLoadLayout read
' an XML settings string from the database, keyed by handler, control name and owner name. They
' take the preview state and width from it and set the border, pin icons, toggle strip and
' splitter to either docked or auto-hide. StoreCasediaryLayout writes the main panel's state and
' width back under the same keys. Mouse and splitter handlers switch between the two modes and
' keep the preview at least 300 wide. The activity handlers step through
' dtActivityTabPreviewAttachment using the shared nPreviewRow index and pass each row's fields to
' pvaPreview.
Imports System.Data.OleDb
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports TelleVia
Imports KHNetworkSecurity
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Markup
Imports System.Xml

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl

#Region " ICentreForm Properties "

#End Region

    ''' <summary>
    ''' Answers the preview control's question through the ByRef argument. The answer is True only
    ''' while bdrPreview is Visible, so a Collapsed or Hidden border counts as not shown.
    ''' </summary>
    Private Sub pvPreview_AmIVisible(ByRef bVisible As Boolean) Handles pvPreview.AmIVisible

        'Set a boolean to tell our Preview control if this preview window is being displayed at present or not.
        If bdrPreview.Visibility = Windows.Visibility.Visible Then
            bVisible = True
        Else
            bVisible = False
        End If

    End Sub

    ''' <summary>
    ''' Moves keyboard focus back to the activity grid's view and its selected row. This happens
    ''' only when exactly one row is selected; with none or several there is no single row to focus,
    ''' so nothing changes.
    ''' </summary>
    Private Sub pvPreview_Refocus() Handles pvPreview.Refocus

        If gcActivityGrid.IsFocused = False Then
            If gcActivityGrid.SelectedItems.Count = 1 Then
                gcActivityGrid.View.Focus()
                ' Index 0 exists here because the count check above guarantees one selected
                ' handle.
                gcActivityGrid.View.FocusedRowHandle = gcActivityGrid.GetSelectedRowHandles()(0)
            End If
        End If

    End Sub

#Region "PREVIEW WINDOW"

    ''' <summary>
    ''' Hovering over the toggle strip shows the preview as a flyout without changing the pinned
    ''' state. The border is made visible before ForceReload, so any AmIVisible query raised during
    ''' the reload gets True.
    ''' </summary>
    Private Sub gPreviewToggle_MouseEnter(sender As Object, e As Input.MouseEventArgs) Handles gPreviewToggle.MouseEnter

        bdrPreview.Visibility = Windows.Visibility.Visible
        pvPreview.ForceReload()

        ' The transparent background and blue text mark the hovered strip; they replace the grey
        ' pair that LoadLayout's auto-hide branch sets.
        gPreviewToggle.Background = New BrushConverter().ConvertFromString("Transparent")
        tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#2B579A")

    End Sub

#End Region

#Region "Auto Layout Code"

    ''' <summary>
    ''' Restores the main preview panel from the stored layout. Missing or unreadable settings fall
    ''' back to auto-hide at width 300.
    ''' </summary>
    Public Sub LoadLayout()

        Dim sOutputXML As String = ""
        Dim sPreviewState As String = ""
        Dim nPreviewWidth As Integer = 300
        Dim sActionState As String = ""
        Dim nActionWidth As Integer = 0
        Dim sAttachState As String = ""
        Dim oXMLDoc As XmlDocument
        Dim oXMLControl As XmlElement
        Dim oXMLSection As XmlElement
        ' A bound of 2 gives three slots, indices 0 to 2, one for each key below.
        Dim collParams(2) As OleDbParameter

        ' Handler, control name and owner name together pick the stored record;
        ' StoreCasediaryLayout writes with the same three values, so the two methods share one
        ' record.
        collParams(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
        collParams(1) = New OleDbParameter("@ControlName", "dxdoDockLayout")
        collParams(2) = New OleDbParameter("@OwnerName", "FirmUndertaking")
        sOutputXML = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CaseDiaryGetSettings"), collParams, True)

        oXMLDoc = New XmlDocument
        ' Empty text skips loading, and malformed XML is swallowed by the empty Catch. In both
        ' cases oXMLDoc stays empty, so the root check below takes the default path.
        Try

            If sOutputXML = "" Then
            Else
                oXMLDoc.LoadXml(sOutputXML)
            End If

        Catch
        End Try

        ' Without the XtraSerializer root nothing is read and the defaults apply.
        If oXMLDoc.SelectSingleNode("XtraSerializer") Is Nothing Then

            sPreviewState = "Auto Hide"
            nPreviewWidth = 300
            sOutputXML = ""

        Else

            ' Preview settings
            oXMLSection = oXMLDoc.SelectSingleNode("XtraSerializer/PreviewSettings")
            ' A root without a PreviewSettings section also gives auto-hide at width 300.
            If oXMLSection Is Nothing Then
                sOutputXML = ""
                nPreviewWidth = 300
                sPreviewState = "Auto Hide"
            Else
                oXMLControl = oXMLSection.SelectSingleNode("PreviewState")
                If oXMLControl Is Nothing Then
                    sPreviewState = "Auto Hide"
                Else
                    ' The state text is used as it stands. Only the exact text "Docked" pins the
                    ' panel further down; any other value, including empty text or the "AutoHide"
                    ' that StoreCasediaryLayout writes, leads to the auto-hide branch.
                    sPreviewState = oXMLControl.InnerText
                End If
                ' The width is reset to 300 before the optional element is read, so a missing,
                ' empty or non-numeric PreviewWidth leaves 300.
                nPreviewWidth = 300
                oXMLControl = oXMLSection.SelectSingleNode("PreviewWidth")
                If oXMLControl Is Nothing Then
                Else
                    Try
                        If oXMLControl.InnerText = "" Then
                        Else
                            ' Text that CInt cannot convert throws, the error is swallowed, and
                            ' the width stays at 300. Fractional text is rounded: a stored "412.5"
                            ' becomes 412.
                            nPreviewWidth = CInt(oXMLControl.InnerText)
                        End If
                    Catch
                    End Try
                End If
                ' Each section is removed once read, so sOutputXML holds the document minus the
                ' sections already consumed.
                oXMLDoc.SelectSingleNode("XtraSerializer").RemoveChild(oXMLSection)
                sOutputXML = oXMLDoc.InnerXml
            End If

            'Action settings
            oXMLSection = oXMLDoc.SelectSingleNode("XtraSerializer/ActionSettings")
            If oXMLSection Is Nothing Then
                sOutputXML = ""
            Else
                oXMLControl = oXMLSection.SelectSingleNode("ActionState")
                If oXMLControl Is Nothing Then
                Else
                    sActionState = oXMLControl.InnerText
                End If
                oXMLControl = oXMLSection.SelectSingleNode("ActionWidth")
                If oXMLControl Is Nothing Then
                Else
                    Try
                        If oXMLControl.InnerText = "" Then
                        Else
                            nActionWidth = CInt(oXMLControl.InnerText)
                        End If
                    Catch
                    End Try
                End If
                oXMLDoc.SelectSingleNode("XtraSerializer").RemoveChild(oXMLSection)
                sOutputXML = oXMLDoc.InnerXml
            End If

            'Attach settings
            oXMLSection = oXMLDoc.SelectSingleNode("XtraSerializer/AttachSettings")
            If oXMLSection Is Nothing Then
                sOutputXML = ""
            Else
                oXMLControl = oXMLSection.SelectSingleNode("AttachState")
                If oXMLControl Is Nothing Then
                Else
                    sAttachState = oXMLControl.InnerText
                End If
                oXMLDoc.SelectSingleNode("XtraSerializer").RemoveChild(oXMLSection)
                sOutputXML = oXMLDoc.InnerXml
            End If

        End If

        ' Docked: the toggle strip goes away, the splitter appears, and the border is shown and
        ' reloaded. The unpin icon is shown so the user can switch back to auto-hide.
        If sPreviewState = "Docked" Then
            gPreviewToggle.Visibility = Windows.Visibility.Collapsed
            gsPreviewSplitter.Visibility = Windows.Visibility.Visible
            bdrPreview.Visibility = Windows.Visibility.Visible
            ' ForceReload is called only in this branch because only here is the border visible.
            pvPreview.ForceReload()
            iPreviewUnPin.Visibility = Windows.Visibility.Visible
            iPreviewPinSet.Visibility = Windows.Visibility.Collapsed
        Else
            bdrPreview.Visibility = Windows.Visibility.Collapsed
            iPreviewPinSet.Visibility = Windows.Visibility.Visible
            iPreviewUnPin.Visibility = Windows.Visibility.Collapsed

            gPreviewToggle.Visibility = Windows.Visibility.Visible
            ' Hidden rather than Collapsed keeps the splitter's space in the grid layout while it
            ' is not drawn.
            gsPreviewSplitter.Visibility = Windows.Visibility.Hidden

            gPreviewToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
            tbPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
        End If

        ' The width is applied in both branches, so a flyout opened later by hovering uses the
        ' stored width.
        gPreview.Width = nPreviewWidth

        'DON'T MOVE THIS
        DatabaseWindow.TaskLoadLayout = False

    End Sub

    ''' <summary>
    ''' Saves the main preview layout as fresh XML. The root holds three sections, but only
    ''' PreviewState and PreviewWidth get values; the action and attach elements are written empty.
    ''' </summary>
    Public Sub StoreCasediaryLayout()

        Dim collParams(3) As OleDbParameter
        Dim sLayout As String = ""

        Try

            Dim oXMLDoc As New XmlDocument
            Dim oXMLRoot As XmlElement
            Dim oXMLSection As XmlElement
            Dim oXMLControl As XmlElement

            oXMLRoot = oXMLDoc.CreateElement("XtraSerializer")
            oXMLDoc.AppendChild(oXMLRoot)

            If Not oXMLRoot Is Nothing Then

                oXMLSection = oXMLDoc.CreateElement("PreviewSettings")
                oXMLRoot.AppendChild(oXMLSection)

                oXMLControl = oXMLDoc.CreateElement("PreviewState")
                oXMLSection.AppendChild(oXMLControl)
                ' A visible toggle strip means auto-hide mode. The text "AutoHide" written here is
                ' not "Docked", so LoadLayout restores it as auto-hide.
                If gPreviewToggle.Visibility = Windows.Visibility.Visible Then
                    oXMLControl.InnerText = "AutoHide"
                Else
                    oXMLControl.InnerText = "Docked"
                End If

                oXMLControl = oXMLDoc.CreateElement("PreviewWidth")
                oXMLSection.AppendChild(oXMLControl)
                Try
                    ' The stored width never drops below 300. For example, a collapsed panel with
                    ' ActualWidth 0 is saved as "300", while 450 is saved as "450".
                    If gPreview.ActualWidth < 300 Then
                        oXMLControl.InnerText = "300"
                    Else
                        oXMLControl.InnerText = gPreview.ActualWidth.ToString
                    End If
                Catch
                    oXMLControl.InnerText = "300"
                End Try

                oXMLSection = oXMLDoc.CreateElement("ActionSettings")
                oXMLRoot.AppendChild(oXMLSection)

                oXMLControl = oXMLDoc.CreateElement("ActionState")
                oXMLSection.AppendChild(oXMLControl)

                oXMLControl = oXMLDoc.CreateElement("ActionWidth")
                oXMLSection.AppendChild(oXMLControl)

                oXMLSection = oXMLDoc.CreateElement("AttachSettings")
                oXMLRoot.AppendChild(oXMLSection)

                oXMLControl = oXMLDoc.CreateElement("AttachState")
                oXMLSection.AppendChild(oXMLControl)

                ' sLayout stays empty unless the root was built, and empty text makes LoadLayout
                ' fall back to its defaults.
                sLayout = oXMLDoc.InnerXml

            End If

            ' These keys match LoadLayout's, with the layout XML added as the fourth parameter.
            collParams(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
            collParams(1) = New OleDbParameter("@ControlName", "dxdoDockLayout")
            collParams(2) = New OleDbParameter("@OwnerName", "FirmUndertaking")
            collParams(3) = New OleDbParameter("@ControlSettings", sLayout)
            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CaseDiarySetSettings"), collParams, True)

        Catch ex As Exception

            ' Any failure, in building the XML or in the database call, is logged and not
            ' rethrown, so the caller carries on.
            Application.LogHandledError(ex)

        End Try


    End Sub

#End Region

#Region "PREVIEW CONTROL WORK"

    ''' <summary>
    ''' Toggles between docked and auto-hide. A Collapsed toggle strip means the panel is docked, so
    ''' the first branch unpins it; the else branch pins it. Neither branch changes bdrPreview's
    ''' visibility.
    ''' </summary>
    Private Sub gPreviewPin_MouseLeftButtonUp(sender As Object, e As Input.MouseButtonEventArgs) Handles gPreviewPin.MouseLeftButtonUp

        If gPreviewToggle.Visibility = Windows.Visibility.Collapsed Then

            iPreviewPinSet.Visibility = Windows.Visibility.Visible
            iPreviewUnPin.Visibility = Windows.Visibility.Collapsed

            gPreviewToggle.Visibility = Windows.Visibility.Visible
            ' In auto-hide mode the strip returns and the splitter is hidden so the column cannot
            ' be dragged.
            gsPreviewSplitter.Visibility = Windows.Visibility.Hidden

        Else

            gPreviewToggle.Visibility = Windows.Visibility.Collapsed
            gsPreviewSplitter.Visibility = Windows.Visibility.Visible

            iPreviewUnPin.Visibility = Windows.Visibility.Visible
            iPreviewPinSet.Visibility = Windows.Visibility.Collapsed

        End If

    End Sub

    ''' <summary>
    ''' Handles leaving either the preview grid or the preview control. The panel is hidden only
    ''' when the pointer is outside gPreviewWPF's rectangle, in OwnerWindow coordinates. For
    ''' example, with the top-left at (500,100) and a width of 300, a pointer at X=810 hides it,
    ''' while (650,150) is inside and leaves it open.
    ''' </summary>
    Private Sub gPreviewWPF_MouseLeave(sender As Object, e As Input.MouseEventArgs) Handles gPreviewWPF.MouseLeave,
                                                                                    pvPreview.MouseLeave

        Dim sPoint As Point

        sPoint = Mouse.GetPosition(OwnerWindow)

        ' Translating the origin into OwnerWindow space puts the rectangle in the same coordinates
        ' as the mouse position above.
        Dim oTopLeftSearch As Point = gPreviewWPF.TranslatePoint(New Point(0, 0), OwnerWindow)

        If sPoint.X < (oTopLeftSearch.X) Then
            'LEFT
            HidePreviewToggle()
        ElseIf sPoint.X > (oTopLeftSearch.X + gPreviewWPF.ActualWidth) Then
            'RIGHT
            HidePreviewToggle()
        ElseIf sPoint.Y < oTopLeftSearch.Y Then
            'ABOVE
            HidePreviewToggle()
        ElseIf sPoint.Y > oTopLeftSearch.Y + gPreviewWPF.ActualHeight Then
            'BELOW
            HidePreviewToggle()
        End If

    End Sub

    ''' <summary>
    ''' After a drag ends, the column's width minus 8 becomes gPreview's fixed width; for example, a
    ''' 508-wide column gives 500. The column is then set back to Auto so it sizes to gPreview.
    ''' Exceptions, such as a bad mnPreviewColumn index, are ignored.
    ''' </summary>
    Private Sub gsPreviewSplitter_DragCompleted(sender As Object, e As DragCompletedEventArgs) Handles gsPreviewSplitter.DragCompleted

        Try
            gPreview.Width = (gMainContainer.ColumnDefinitions.Item(mnPreviewColumn).ActualWidth - 8)
            gMainContainer.ColumnDefinitions.Item(mnPreviewColumn).Width = Windows.GridLength.Auto

        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Stops the drag once the column width minus 8 would fall below 300. For example, a 305-wide
    ''' column gives 297, so the drag is cancelled, the pending UI work is flushed, and the width is
    ''' set to exactly 300 with the column back on Auto.
    ''' </summary>
    Private Sub gsPreviewSplitter_DragDelta(sender As Object, e As DragDeltaEventArgs) Handles gsPreviewSplitter.DragDelta

        Try
            If (gMainContainer.ColumnDefinitions.Item(mnPreviewColumn).ActualWidth - 8) < 300 Then
                gsPreviewSplitter.CancelDrag()
                Globals.FWDoEvents()
                gPreview.Width = 300
                gMainContainer.ColumnDefinitions.Item(mnPreviewColumn).Width = Windows.GridLength.Auto
            End If
        Catch ex As Exception

        End Try

    End Sub

    ''' <summary>
    ''' Maps the selected tab's name to a ribbon view. Several tabs, and any unlisted name, share
    ''' "KYC". An empty name leaves the current view alone, yet the ribbon is still made visible
    ''' below.
    ''' </summary>
    Private Sub KYCTab_SelectionChanged(sender As Object, e As TabControlSelectionChangedEventArgs) Handles KYCTab.SelectionChanged

        Select Case KYCTab.SelectedTabItem.Name
            Case "tbGeneral"
                Globals.oMainWindow.MainRibbonBar.grbHome.SetView("ClientCategory")
            Case "tbMoneyLandering"
                Globals.oMainWindow.MainRibbonBar.grbHome.SetView("MoneyLaundering")
            Case "tbFinancial"
                Globals.oMainWindow.MainRibbonBar.grbHome.SetView("KYC")
            Case "tbClientRecord"
                Globals.oMainWindow.MainRibbonBar.grbHome.SetView("KYC")
            Case "tbOtherDetails"
                Globals.oMainWindow.MainRibbonBar.grbHome.SetView("KYCOtherCase")
            Case "tbActivity"
                Globals.oMainWindow.MainRibbonBar.grbHome.SetView("KYC")
            Case "tbClientContacts"
                Globals.oMainWindow.MainRibbonBar.grbHome.SetView("ClientContacts")
            Case ""
            Case Else
                Globals.oMainWindow.MainRibbonBar.grbHome.SetView("KYC")
        End Select

        Globals.oMainWindow.MainRibbonBar.Visibility = Windows.Visibility.Visible

    End Sub

#End Region

#Region "CaseDiary Activity Tab Preview Window"

    ''' <summary>
    ''' Opens a single attachment from the activity preview. GetDocumentContext is given the track
    ''' reference and two variables; sDocEntity is then used as the item's MatterCode.
    ''' </summary>
    Private Sub pvaPreview_OpenDocument(sIMDocID As String, sFilePath As String, sType As String, sDocName As String, nTrackReference As Integer) Handles pvaPreview.OpenDocument

        Dim saDocX As List(Of NSDocItem) = New List(Of NSDocItem)
        Dim dum As NSDocItem

        Dim nDocEntity As Integer = 0
        Dim sDocEntity As String = String.Empty

        NSDocItem.GetDocumentContext(nTrackReference, sDocEntity, nDocEntity)

        dum = New NSDocItem
        dum.IMDocID = sIMDocID
        dum.FilePath = sFilePath
        dum.Type = sType
        dum.DocumentName = sDocName
        dum.TrackReference = nTrackReference
        dum.MatterCode = sDocEntity
        saDocX.Add(dum)

        ' The processor is created once and reused, so the owner window and temp folder are set
        ' only on first use.
        If moDocumentProcessor Is Nothing Then
            moDocumentProcessor = New DocumentProcessor
            moDocumentProcessor.OwnerWindow = OwnerWindow
            moDocumentProcessor.msTempFolder = Globals.CreateATempFolder(False)
        End If

        ' The document list is replaced on each call, so only this one document is opened.
        moDocumentProcessor.Documents = saDocX

        moDocumentProcessor.DocumentOpen()

    End Sub

    ''' <summary>
    ''' Advances the shared row index only while it is below the last row. With 3 rows, index 2
    ''' stays at 2, and that same row is shown again.
    ''' </summary>
    Private Sub pvaPreview_ShowNextDocument() Handles pvaPreview.ShowNextDocument

        If (Not dtActivityTabPreviewAttachment Is Nothing) Then
            If dtActivityTabPreviewAttachment.Rows.Count - 1 > nPreviewRow Then
                nPreviewRow = nPreviewRow + 1
            End If
            ActivityTabShowNextDocument(nPreviewRow)
        End If

    End Sub

    ''' <summary>
    ''' Steps back but never below 0. At row 0 the first document is shown again.
    ''' </summary>
    Private Sub pvaPreview_ShowPreviousDocument() Handles pvaPreview.ShowPreviousDocument

        If (Not dtActivityTabPreviewAttachment Is Nothing) Then
            If nPreviewRow <> 0 Then
                nPreviewRow = nPreviewRow - 1
            End If
            ActivityTabShowPreviousDocument(nPreviewRow)
        End If

    End Sub

    ''' <summary>
    ''' Shows the attachment at row _ID. It first looks up the focused diary row by its ActionId
    ''' among the visible rows, then selects and refocuses that row.
    ''' </summary>
    Private Sub ActivityTabShowNextDocument(_ID As Integer)

        Try

            BusyOrNot.SetBusy()

            Dim vAID As Object = Me.gcDiaryRecord.GetFocusedRowCellValue("ActionId")

            Dim nCounter As Integer = 0
            Dim bFound As Boolean = False
            Dim nHandle As Integer = 0
            For nCounter = 0 To Me.gcDiaryRecord.VisibleRowCount - 1
                nHandle = Me.gcDiaryRecord.GetRowHandleByVisibleIndex(nCounter)
                ' Group rows are skipped, so only data rows are compared with the focused
                ' ActionId. If nothing matches, the selection is left as it was.
                If Not Me.gcDiaryRecord.IsGroupRowHandle(nHandle) AndAlso Me.gcDiaryRecord.GetCellValue(nHandle, "ActionId") = vAID Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound = True Then
                Me.gcDiaryRecord.SelectItem(nHandle)
                Me.gcDiaryRecord.View.Focus()
                Me.gcDiaryRecord.Focus()
                Me.gcDiaryRecord.View.FocusedRowHandle = nHandle
            End If

            ' The refocus above runs even when there is no attachment table; only the preview part
            ' is skipped.
            If dtActivityTabPreviewAttachment Is Nothing Then
                Exit Sub
            End If

            ' A preview needs at least one row and a true Globals.SCWPFolderExists.
            If dtActivityTabPreviewAttachment.Rows.Count > 0 And Globals.SCWPFolderExists Then

                Me.pvaPreview.PreviewTempSubfolder = "KHTasksMain"

                'Record a preview access in the document consult log.
                If dtActivityTabPreviewAttachment.Rows(_ID).Item("TRACKREFERENCE") <> 0 Then _
                    DocumentListItem.LogAccess(dtActivityTabPreviewAttachment.Rows(_ID).Item("TRACKREFERENCE"), "Preview")

                ' Arguments go in the order name, path, type, id, track reference. The type is
                ' trimmed and upper-cased, so "pdf " becomes "PDF".
                Me.pvaPreview.PreviewFile(
                    dtActivityTabPreviewAttachment.Rows(_ID).Item("DOCUMENT").ToString.Trim(),
                    dtActivityTabPreviewAttachment.Rows(_ID).Item("FILEPATH").ToString.Trim(),
                    dtActivityTabPreviewAttachment.Rows(_ID).Item("TYPE").ToString.Trim.ToUpper(),
                    dtActivityTabPreviewAttachment.Rows(_ID).Item("IMDOCID").ToString.Trim(),
                    dtActivityTabPreviewAttachment.Rows(_ID).Item("TRACKREFERENCE"))

            End If

        Catch ex As Exception

            ' Errors, such as an _ID past the last row, are logged and swallowed.
            Application.LogHandledError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Same steps as ActivityTabShowNextDocument, but the rows are read at the nPreviewRow field
    ''' rather than the _ID argument. Its only shown caller passes nPreviewRow, so both give the
    ''' same row.
    ''' </summary>
    Private Sub ActivityTabShowPreviousDocument(_ID As Integer)

        Try

            BusyOrNot.SetBusy()

            Dim vAID As Object = Me.gcDiaryRecord.GetFocusedRowCellValue("ActionId")

            Dim nCounter As Integer = 0
            Dim bFound As Boolean = False
            Dim nHandle As Integer = 0
            For nCounter = 0 To Me.gcDiaryRecord.VisibleRowCount - 1
                nHandle = Me.gcDiaryRecord.GetRowHandleByVisibleIndex(nCounter)
                If Not Me.gcDiaryRecord.IsGroupRowHandle(nHandle) AndAlso Me.gcDiaryRecord.GetCellValue(nHandle, "ActionId") = vAID Then
                    bFound = True
                    Exit For
                End If
            Next
            If bFound = True Then
                Me.gcDiaryRecord.SelectItem(nHandle)
                Me.gcDiaryRecord.View.Focus()
                Me.gcDiaryRecord.Focus()
                Me.gcDiaryRecord.View.FocusedRowHandle = nHandle
            End If

            If dtActivityTabPreviewAttachment Is Nothing Then
                Exit Sub
            End If

            If dtActivityTabPreviewAttachment.Rows.Count > 0 And Globals.SCWPFolderExists Then

                Me.pvaPreview.PreviewTempSubfolder = "KHTasksMain"

                'Record a preview access in the document consult log.
                If dtActivityTabPreviewAttachment.Rows(nPreviewRow).Item("TRACKREFERENCE") <> 0 Then _
                    DocumentListItem.LogAccess(dtActivityTabPreviewAttachment.Rows(nPreviewRow).Item("TRACKREFERENCE"), "Preview")

                Me.pvaPreview.PreviewFile(
                    dtActivityTabPreviewAttachment.Rows(nPreviewRow).Item("DOCUMENT").ToString.Trim(),
                    dtActivityTabPreviewAttachment.Rows(nPreviewRow).Item("FILEPATH").ToString.Trim(),
                    dtActivityTabPreviewAttachment.Rows(nPreviewRow).Item("TYPE").ToString.Trim.ToUpper(),
                    dtActivityTabPreviewAttachment.Rows(nPreviewRow).Item("IMDOCID").ToString.Trim(),
                    dtActivityTabPreviewAttachment.Rows(nPreviewRow).Item("TRACKREFERENCE"))

            End If

        Catch ex As Exception

            Application.LogHandledError(ex)

        End Try

    End Sub

    ''' <summary>
    ''' Collapses the activity preview only in auto-hide mode, when the toggle strip is visible. It
    ''' does nothing while pvaPreview shows a context menu, so opening a menu does not close the
    ''' flyout. The strip's grey colours are restored.
    ''' </summary>
    Private Sub ActivityTabHidePreviewToggle()
        If gaPreviewToggle.Visibility = Windows.Visibility.Visible Then
            If Not pvaPreview.IsShowingContextMenu Then
                badrPreview.Visibility = Windows.Visibility.Collapsed
                gaPreviewToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
                tbaPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
            End If
        End If
    End Sub

#End Region

    ' CaseDiary Activity Tab

#Region "Auto Layout Code"

    ''' <summary>
    ''' Same steps as LoadLayout, but for the activity-tab preview: its record uses the owner name
    ''' "KYCActivityTab" and it drives the "a"-prefixed controls.
    ''' </summary>
    Public Sub ActivityTabLoadLayout()

        Dim sOutputXML As String = ""
        Dim sPreviewState As String = ""
        Dim nPreviewWidth As Integer = 300
        Dim sActionState As String = ""
        Dim nActionWidth As Integer = 0
        Dim sAttachState As String = ""
        Dim oXMLDoc As XmlDocument
        Dim oXMLControl As XmlElement
        Dim oXMLSection As XmlElement
        Dim collParams(2) As OleDbParameter

        collParams(0) = New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
        collParams(1) = New OleDbParameter("@ControlName", "dxdoDockLayout")
        ' This different owner name keeps the activity preview's layout in its own record,
        ' separate from the "FirmUndertaking" one.
        collParams(2) = New OleDbParameter("@OwnerName", "KYCActivityTab")
        sOutputXML = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("CaseDiaryGetSettings"), collParams, True)

        oXMLDoc = New XmlDocument
        Try

            If sOutputXML = "" Then
            Else
                oXMLDoc.LoadXml(sOutputXML)
            End If

        Catch
        End Try

        If oXMLDoc.SelectSingleNode("XtraSerializer") Is Nothing Then

            sPreviewState = "Auto Hide"
            nPreviewWidth = 300
            sOutputXML = ""

        Else

            ' Preview settings
            oXMLSection = oXMLDoc.SelectSingleNode("XtraSerializer/PreviewSettings")
            If oXMLSection Is Nothing Then
                sOutputXML = ""
                nPreviewWidth = 300
                sPreviewState = "Auto Hide"
            Else
                oXMLControl = oXMLSection.SelectSingleNode("PreviewState")
                If oXMLControl Is Nothing Then
                    sPreviewState = "Auto Hide"
                Else
                    sPreviewState = oXMLControl.InnerText
                End If
                nPreviewWidth = 300
                oXMLControl = oXMLSection.SelectSingleNode("PreviewWidth")
                If oXMLControl Is Nothing Then
                Else
                    Try
                        If oXMLControl.InnerText = "" Then
                        Else
                            nPreviewWidth = CInt(oXMLControl.InnerText)
                        End If
                    Catch
                    End Try
                End If
                oXMLDoc.SelectSingleNode("XtraSerializer").RemoveChild(oXMLSection)
                sOutputXML = oXMLDoc.InnerXml
            End If

            'Action settings
            oXMLSection = oXMLDoc.SelectSingleNode("XtraSerializer/ActionSettings")
            If oXMLSection Is Nothing Then
                sOutputXML = ""
            Else
                oXMLControl = oXMLSection.SelectSingleNode("ActionState")
                If oXMLControl Is Nothing Then
                Else
                    sActionState = oXMLControl.InnerText
                End If
                oXMLControl = oXMLSection.SelectSingleNode("ActionWidth")
                If oXMLControl Is Nothing Then
                Else
                    Try
                        If oXMLControl.InnerText = "" Then
                        Else
                            nActionWidth = CInt(oXMLControl.InnerText)
                        End If
                    Catch
                    End Try
                End If
                oXMLDoc.SelectSingleNode("XtraSerializer").RemoveChild(oXMLSection)
                sOutputXML = oXMLDoc.InnerXml
            End If

            'Attach settings
            oXMLSection = oXMLDoc.SelectSingleNode("XtraSerializer/AttachSettings")
            If oXMLSection Is Nothing Then
                sOutputXML = ""
            Else
                oXMLControl = oXMLSection.SelectSingleNode("AttachState")
                If oXMLControl Is Nothing Then
                Else
                    sAttachState = oXMLControl.InnerText
                End If
                oXMLDoc.SelectSingleNode("XtraSerializer").RemoveChild(oXMLSection)
                sOutputXML = oXMLDoc.InnerXml
            End If

        End If

        ' Docked shows and reloads the activity preview border and offers the unpin icon; any
        ' other state collapses the border and shows the grey toggle strip.
        If sPreviewState = "Docked" Then
            gaPreviewToggle.Visibility = Windows.Visibility.Collapsed
            gsaPreviewSplitter.Visibility = Windows.Visibility.Visible
            badrPreview.Visibility = Windows.Visibility.Visible
            pvaPreview.ForceReload()

            iaPreviewUnPin.Visibility = Windows.Visibility.Visible
            iaPreviewPinSet.Visibility = Windows.Visibility.Collapsed
        Else
            badrPreview.Visibility = Windows.Visibility.Collapsed
            iaPreviewPinSet.Visibility = Windows.Visibility.Visible
            iaPreviewUnPin.Visibility = Windows.Visibility.Collapsed

            gaPreviewToggle.Visibility = Windows.Visibility.Visible
            gsaPreviewSplitter.Visibility = Windows.Visibility.Hidden

            gaPreviewToggle.Background = New BrushConverter().ConvertFromString("#FFABABAB")
            tbaPreviewToggle.Foreground = New BrushConverter().ConvertFromString("#FF444444")
        End If

        ' As in LoadLayout, the width applies in both modes and is 300 unless a stored value was
        ' parsed.
        gaPreview.Width = nPreviewWidth

        'DON'T MOVE THIS
        DatabaseWindow.TaskLoadLayout = False

    End Sub

#End Region

End Class
