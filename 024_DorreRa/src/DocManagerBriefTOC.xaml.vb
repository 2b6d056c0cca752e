' Shows every document from a brief's sections with a non-zero SectionID in one editable grid, and
' lets the user rename, redate and reorder those documents. AfterLoad flattens oBrief.oSections
' into moBriefDocuments and binds that list to the grid. Edits and moves are sent straight to the
' database through DBCode.ExecuteNonQueryStayConnected. After a move, or a change from a
' properties or reorder action, the brief is fetched again from the case documents brief page,
' AfterLoad rebuilds the list and, for moves and bulk edits, ReselectOriginalSelection restores
' the selection by record id. oBrief must be set before AfterLoad runs, and a finalised brief
' refuses moves and reordering.
Imports System.Windows
Imports System.Windows.Input
Imports DevExpress.Xpf.Grid

Public Class DocManagerBriefTocDialog
    Implements IDialog

#Region "Members"

    ''' <summary>
    ''' Backing field for oBrief; it is replaced with the brief page's copy after each reload.
    ''' </summary>
    Private _oBrief As BriefInfo
    ''' <summary>
    ''' Flat grid source rebuilt on every AfterLoad. Position i in this list is treated as grid row
    ''' i by MoveBriefDocuments and ReselectOriginalSelection.
    ''' </summary>
    Private moBriefDocuments As List(Of BriefDocInfo)

#End Region

#Region "Enums"

    ''' <summary>
    ''' The integer values are sent as text to MoveBriefDocumentWithinSection, so they must not be
    ''' renumbered.
    ''' </summary>
    Private Enum DocMoveDirections
        Up = 0
        Down = 1
    End Enum

    ''' <summary>
    ''' SingleItem is used by the up/down actions and FirstOrLast by the top/bottom actions; the
    ''' integer values go to the database as they are.
    ''' </summary>
    Private Enum DocMoveMagnitude
        SingleItem = 0
        FirstOrLast = 1
    End Enum

#End Region

#Region "Properties"

    Public Property oBrief As BriefInfo
        Get
            Return _oBrief
        End Get
        Set(value As BriefInfo)
            _oBrief = value
        End Set
    End Property

#End Region

#Region "Page Functions"

    ''' <summary>
    ''' The list follows section order and then each section's own document order. Documents in a
    ''' section with SectionID 0 are never shown.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad


        ' Exit Sub is needed after Close, because the loop below would otherwise read oSections
        ' from Nothing.
        If oBrief Is Nothing Then Me.Close() : Exit Sub

        moBriefDocuments = New List(Of BriefDocInfo)

        For Each oSI As BriefSectionItem In oBrief.oSections
            If oSI.SectionID <> 0 Then
                For Each oBDI As BriefDocInfo In oSI.SectionDocuments
                    moBriefDocuments.Add(oBDI)
                Next
            End If
        Next

        ' A new list instance is assigned each time, so the grid rebinds to the current oBrief
        ' objects.
        gSectionDocuments.ItemsSource = moBriefDocuments
    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    ''' <summary>
    ''' Cancelled is read by the caller after the dialog closes.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    ''' <summary>
    ''' Does nothing here; the dialog stops no timers and clears no preview.
    ''' </summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region

#Region "Events"

    'Name the document based on the value in the cell
    Private Sub gSectionDocumentsView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles gSectionDocumentsView.CellValueChanged
        ' The whole row is written back, name and date together, whichever cell changed. The date
        ' is sent in "yyyyMMdd HH:mm:ss" form.
        Dim oBDI As BriefDocInfo = TryCast(e.Row, BriefDocInfo)
        If oBDI IsNot Nothing Then
            DBCode.ExecuteNonQueryStayConnected("UpdateBriefDocument", {oBDI.recordid.ToString, oBDI.DocumentName, Format(oBDI.DocumentDateTime, "yyyyMMdd HH:mm:ss")})
        End If
    End Sub

    ''' <summary>
    ''' Each change first returns to the single-row state: gMulti is hidden and the name and date
    ''' columns can take focus. With two or more rows selected, the bulk panel is shown and inline
    ''' editing of those columns is blocked.
    ''' </summary>
    Private Sub gSectionDocuments_SelectionChanged(sender As Object, e As GridSelectionChangedEventArgs) Handles gSectionDocuments.SelectionChanged
        If gMulti IsNot Nothing Then
            gMulti.Visibility = Visibility.Collapsed
        End If


        If gSectionDocuments IsNot Nothing Then
            For Each colColumn In gSectionDocuments.Columns
                If colColumn.Name = "colDocumentName" Then
                    colColumn.AllowFocus = True
                End If

                If colColumn.Name = "colDocumentDate" Then
                    colColumn.AllowFocus = True
                End If
            Next
        End If


        If gSectionDocuments.SelectedItems IsNot Nothing AndAlso gSectionDocuments.SelectedItems.Count > 1 Then

            If gMulti IsNot Nothing Then
                gMulti.Visibility = Visibility.Visible
            End If


            If gSectionDocuments IsNot Nothing Then
                For Each colColumn In gSectionDocuments.Columns
                    If colColumn.Name = "colDocumentName" Then
                        colColumn.AllowFocus = False
                    End If

                    If colColumn.Name = "colDocumentDate" Then
                        colColumn.AllowFocus = False
                    End If
                Next
            End If


        End If
    End Sub

    ''' <summary>
    ''' Applies the bulk panel's name and/or date to every selected row. Blank text leaves names
    ''' unchanged, and an empty date picker leaves dates unchanged.
    ''' </summary>
    Private Sub btnRename_Click(sender As Object, e As RoutedEventArgs) Handles btnRename.Click
        Dim sRename = ""
        ' Nothing makes this Date.MinValue, which the check inside the loop treats as "no date
        ' chosen".
        Dim dtRedate As Date = Nothing

        Dim oLst As New List(Of Integer)

        If gSectionDocuments.SelectedItems IsNot Nothing Then
            If txtMultiRename.Text IsNot Nothing AndAlso txtMultiRename.Text.Trim <> "" Then
                sRename = txtMultiRename.Text.Trim
            End If
            If dxeMultiRedate.EditValue IsNot Nothing Then
                dtRedate = CType(dxeMultiRedate.EditValue, Date)
            End If
        End If


        ' Rows are saved one at a time. If an update reports zero rows, the method stops there:
        ' earlier rows stay saved, this row's in-memory values are already changed, and the panel
        ' and grid are not reset.
        For Each oBDI As BriefDocInfo In gSectionDocuments.SelectedItems
            oLst.Add(oBDI.recordid)

            If Not String.IsNullOrEmpty(sRename) Then
                oBDI.DocumentName = txtMultiRename.Text.Trim
            End If

            If dtRedate <> Nothing Then
                oBDI.DocumentDateTime = dtRedate
            End If

            If DBCode.ExecuteNonQueryStayConnected("UpdateBriefDocument", {oBDI.recordid.ToString, oBDI.DocumentName, Format(oBDI.DocumentDateTime, "yyyyMMdd HH:mm:ss")}) <= 0 Then
                Exit Sub
            End If

        Next
        txtMultiRename.Text = ""
        dxeMultiRedate.EditValue = Nothing

        ' The grid is unbound before AfterLoad rebinds it to a list built from the same in-memory
        ' objects; nothing is reloaded from the database here.
        gSectionDocuments.ItemsSource = Nothing

        AfterLoad()

        ' Selects the same documents again by record id, since rebinding loses the selection.
        ReselectOriginalSelection(oLst)
    End Sub

#End Region

#Region "Toolbar Events"

    Private Sub ribBar_BriefProperties() Handles ribBar.BriefProperties
        ShowBriefProperties()
    End Sub

    Private Sub ribBar_DocumentManagerBriefBottom() Handles ribBar.DocumentManagerBriefBottom
        MoveBriefDocuments(DocMoveDirections.Down, DocMoveMagnitude.FirstOrLast)
    End Sub

    Private Sub ribBar_DocumentManagerBriefDown() Handles ribBar.DocumentManagerBriefDown
        MoveBriefDocuments(DocMoveDirections.Down, DocMoveMagnitude.SingleItem)
    End Sub

    Private Sub ribBar_DocumentManagerBriefTop() Handles ribBar.DocumentManagerBriefTop
        MoveBriefDocuments(DocMoveDirections.Up, DocMoveMagnitude.FirstOrLast)
    End Sub

    Private Sub ribBar_DocumentManagerBriefUp() Handles ribBar.DocumentManagerBriefUp
        MoveBriefDocuments(DocMoveDirections.Up, DocMoveMagnitude.SingleItem)
    End Sub

    ''' <summary>
    ''' Unlike the move actions, this runs the brief page's "ReorderBrief" processing and rebuilds
    ''' the list, but it does not restore the selection.
    ''' </summary>
    Private Sub ribBar_ReorderBrief() Handles ribBar.ReorderBrief

        If oBrief.Finalised = 1 Then
            Dim sButs As New List(Of String)
            sButs.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim iResult As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BriefFinalised"), ResCode.GetResourceString("BriefFinalisedHeader"), MessageDialog.IconType.Information, sButs, Nothing, 1)
            Exit Sub
        Else

            Dim oPg = oMainWindow.MainCenterForm.GetCaseDocumentsBriefPageNoRemove
            oPg.ProcessPage("ReorderBrief")

            oBrief = oPg.oBrief
            AfterLoad()
            oPg = Nothing
        End If


    End Sub
#End Region

#Region "Procedures"

    ''' <summary>
    ''' The selected rows are collected into a SortedDictionary keyed by list index, so the keys run
    ''' in grid order. The order of the database calls then decides how several moved documents end
    ''' up relative to each other.
    ''' </summary>
    Private Sub MoveBriefDocuments(dmdDirection As DocMoveDirections, dmdMagnitude As DocMoveMagnitude)
        Dim oDocs As New List(Of Integer)

        If gSectionDocuments Is Nothing Then Exit Sub
        If gSectionDocuments.SelectedItems Is Nothing OrElse gSectionDocuments.SelectedItems.Count = 0 Then Exit Sub

        If oBrief.Finalised = 1 Then
            Dim sButs As New List(Of String)
            sButs.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Dim iResult As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BriefFinalised"), ResCode.GetResourceString("BriefFinalisedHeader"), MessageDialog.IconType.Information, sButs, Nothing, 1)
            Exit Sub
        Else

            Dim docsD As New SortedDictionary(Of Integer, BriefDocInfo)
            For i = 0 To moBriefDocuments.Count - 1
                ' This relies on row handle i being list index i, that is, on the grid showing
                ' rows in moBriefDocuments order.
                If gSectionDocuments.GetSelectedRowHandles.Contains(i) Then
                    docsD.Add(i, moBriefDocuments(i))
                End If
            Next

            ' A single selection is sent as it is, with no boundary check; the database command
            ' decides what happens at a section's edge.
            If docsD.Count = 1 Then ' if there is more than one selected, leave them in their order
                MoveOneBriefDocument(docsD(docsD.Keys(0)), dmdDirection, dmdMagnitude)
                oDocs.Add(docsD(docsD.Keys(0)).recordid)
            Else
                If dmdDirection = DocMoveDirections.Up Then
                    If dmdMagnitude = DocMoveMagnitude.SingleItem Then


                        For i = 0 To docsD.Count - 1
                            ' If any selected document is already first in its section, the whole
                            ' multi-row step up is abandoned: nothing moves and there is no
                            ' reload.
                            If docsD(docsD.Keys(i)) Is docsD(docsD.Keys(i)).SectionObject.SectionDocuments(0) Then Exit Sub
                        Next

                        For i = 0 To docsD.Count - 1
                            MoveOneBriefDocument(docsD(docsD.Keys(i)), dmdDirection, dmdMagnitude)
                            oDocs.Add(docsD(docsD.Keys(i)).recordid)
                        Next

                    Else
                        'reverse iterate if moving up
                        For i = docsD.Count To 1 Step -1
                            ' Moving to the top runs from the lowest selected row upward. For
                            ' selected rows 2 and 5, row 5 moves first and row 2 second, so the
                            ' two keep their relative order.
                            MoveOneBriefDocument(docsD(docsD.Keys(i - 1)), dmdDirection, dmdMagnitude)
                            oDocs.Add(docsD(docsD.Keys(i - 1)).recordid)
                        Next
                    End If
                End If

                If dmdDirection = DocMoveDirections.Down Then
                    If dmdMagnitude = DocMoveMagnitude.SingleItem Then
                        For i = docsD.Count To 1 Step -1
                            ' Same all-or-nothing rule for a step down: the move stops if any
                            ' selected document is last in its section.
                            If docsD(docsD.Keys(i - 1)) Is docsD(docsD.Keys(i - 1)).SectionObject.SectionDocuments(docsD(docsD.Keys(i - 1)).SectionObject.SectionDocuments.Count - 1) Then Exit Sub
                        Next

                        ' A step down runs bottom-up, so each document moves into space its lower
                        ' neighbour has already left.
                        For i = docsD.Count To 1 Step -1
                            MoveOneBriefDocument(docsD(docsD.Keys(i - 1)), dmdDirection, dmdMagnitude)
                            oDocs.Add(docsD(docsD.Keys(i - 1)).recordid)
                        Next

                    Else
                        ' Moving to the bottom runs top-down. For rows 2 and 5, row 2 goes first
                        ' and row 5 follows, so they keep their order.
                        For i = 0 To docsD.Count - 1
                            MoveOneBriefDocument(docsD(docsD.Keys(i)), dmdDirection, dmdMagnitude)
                            oDocs.Add(docsD(docsD.Keys(i)).recordid)
                        Next
                    End If
                End If
            End If

            ' The results of MoveOneBriefDocument are ignored; the brief is reloaded whether or
            ' not each move succeeded.
            Dim oPg = oMainWindow.MainCenterForm.GetCaseDocumentsBriefPageNoRemove
            oPg.OpenBrief(False, False)

            oBrief = oPg.oBrief
            AfterLoad()
            oPg = Nothing

            ReselectOriginalSelection(oDocs)
        End If


    End Sub

    ''' <summary>
    ''' Each record id is searched for across the whole list. Ids that are no longer present are
    ''' skipped without error.
    ''' </summary>
    Private Sub ReselectOriginalSelection(oDocs As List(Of Integer))
        gSectionDocuments.CurrentItem = Nothing
        gSectionDocuments.UnselectAll()

        Dim i As Integer
        For Each iRecordId In oDocs
            For i = 0 To moBriefDocuments.Count - 1
                If moBriefDocuments(i).recordid = iRecordId Then
                    gSectionDocuments.SelectItem(gSectionDocuments.GetRowHandleByListIndex(i))
                End If
            Next
        Next

    End Sub

    ''' <summary>
    ''' Returns True only when the command reports at least one affected row. A Nothing document
    ''' returns False without calling the database.
    ''' </summary>
    Private Function MoveOneBriefDocument(oBDI As BriefDocInfo, dmdDirection As DocMoveDirections, dmdMagnitude As DocMoveMagnitude) As Boolean
        If oBDI Is Nothing Then Return False

        If DBCode.ExecuteNonQueryStayConnected("MoveBriefDocumentWithinSection", {oBDI.recordid.ToString, CInt(dmdDirection).ToString, CInt(dmdMagnitude).ToString}) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

    ''' <summary>
    ''' Alt+Shift+Up or Down moves to the top or bottom, and Alt+Up or Down moves one step.
    ''' SystemKey is read because WPF reports the key as Key.System while Alt is held. Because this
    ''' runs on KeyUp, the modifiers must still be down when the arrow key is released.
    ''' </summary>
    Private Sub gSectionDocumentsView_KeyUp(sender As Object, e As KeyEventArgs) Handles gSectionDocumentsView.KeyUp
        If Keyboard.IsKeyDown(Key.RightAlt) Or Keyboard.IsKeyDown(Key.LeftAlt) Then
            If Keyboard.IsKeyDown(Key.RightShift) Or Keyboard.IsKeyDown(Key.LeftShift) Then
                If e.SystemKey = Key.Down Then
                    MoveBriefDocuments(DocMoveDirections.Down, DocMoveMagnitude.FirstOrLast)
                    e.Handled = True
                    Exit Sub
                End If
                If e.SystemKey = Key.Up Then
                    MoveBriefDocuments(DocMoveDirections.Up, DocMoveMagnitude.FirstOrLast)
                    e.Handled = True
                    Exit Sub
                End If
            Else
                If e.SystemKey = Key.Down Then
                    MoveBriefDocuments(DocMoveDirections.Down, DocMoveMagnitude.SingleItem)
                    e.Handled = True
                    Exit Sub
                End If
                If e.SystemKey = Key.Up Then
                    MoveBriefDocuments(DocMoveDirections.Up, DocMoveMagnitude.SingleItem)
                    e.Handled = True
                    Exit Sub
                End If
            End If

        End If
    End Sub

    ''' <summary>
    ''' Context menu handlers that call the same moves as the ribbon buttons.
    ''' </summary>
    Private Sub cmgDocumentManagerBriefMoveBottom_Click(sender As Object, e As RoutedEventArgs) Handles cmgDocumentManagerBriefMoveBottom.Click
        MoveBriefDocuments(DocMoveDirections.Down, DocMoveMagnitude.FirstOrLast)
    End Sub

    Private Sub cmgDocumentManagerBriefMoveDown_Click(sender As Object, e As RoutedEventArgs) Handles cmgDocumentManagerBriefMoveDown.Click
        MoveBriefDocuments(DocMoveDirections.Down, DocMoveMagnitude.SingleItem)
    End Sub

    Private Sub cmgDocumentManagerBriefMoveUp_Click(sender As Object, e As RoutedEventArgs) Handles cmgDocumentManagerBriefMoveUp.Click
        MoveBriefDocuments(DocMoveDirections.Up, DocMoveMagnitude.SingleItem)
    End Sub

    Private Sub cmgDocumentManagerBriefMoveTop_Click(sender As Object, e As RoutedEventArgs) Handles cmgDocumentManagerBriefMoveTop.Click
        MoveBriefDocuments(DocMoveDirections.Up, DocMoveMagnitude.FirstOrLast)
    End Sub

    ''' <summary>
    ''' Cancelling only disposes the dialog. Accepting also reloads the brief from the brief page
    ''' and rebuilds the grid without restoring the selection.
    ''' </summary>
    Private Sub ShowBriefProperties()
        Dim dlg As BriefPropertiesDialog = New BriefPropertiesDialog()
        dlg.oBrf = oBrief
        dlg.Owner = Window.GetWindow(Me)
        dlg.ShowDialog()

        If dlg.Cancelled = True Then
            dlg.Dispose()
            dlg = Nothing
        Else
            dlg.Dispose()
            dlg = Nothing

            Dim oPg = oMainWindow.MainCenterForm.GetCaseDocumentsBriefPageNoRemove
            oPg.OpenBrief(True, True) 'True Is passed so the correct pathway gets found when refreshing the brief
            oBrief = oPg.oBrief
            AfterLoad()
            oPg = Nothing

        End If

    End Sub
#End Region

End Class
