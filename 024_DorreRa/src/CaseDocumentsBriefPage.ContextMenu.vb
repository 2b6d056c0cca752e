' Handles the brief page's document and section context menus, and moves document selections
' between brief sections. The copy, add and move commands gather grid selections into the shared
' moCopyList field. Paste, or the section picker that the move command opens, later hands that
' list to MoveBriefDocuments. MoveBriefDocuments sends the change to the database as XML, updates
' moDocsNotInBriefList, reloads the brief with OpenBrief, and then calls SelectBriefSection and
' ExpandBriefSection to restore the view. Every path that changes documents first refuses a brief
' whose Finalised flag is 1.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml
Imports DevExpress.Xpf.Grid
Imports KHSkins

Partial Public Class CaseDocumentsBriefPage
    Inherits UserControl

#Region "FormProperties"

#End Region


    ''' <summary>
    ''' Moves oDocs into oToSection in one database call, after checks for a finalised brief and a
    ''' section the documents can be placed in. A SectionID of 0 is handled as outside the brief and
    ''' kept in step with moDocsNotInBriefList. After the call succeeds, the brief is reloaded and a
    ''' nearby document is highlighted so the user keeps their place.
    ''' </summary>
    Private Sub MoveBriefDocuments(ByVal oToSection As BriefSectionItem, ByVal oDocs As List(Of BriefDocInfo))
        'Move a documents selection to a section in the brief
        If oBrief.Finalised = 1 Then
            'Brief is finalised, no changes allowed
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkin.GetResourceString("OkButton"))
            Dim nResult As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BriefFinalised"), ResCode.GetResourceString("BriefFinalisedHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
            Exit Sub
        End If
        ' VerifyDocuments only runs when the target is a real section; moving documents to section
        ' 0 is never checked.
        If oToSection.SectionID <> 0 AndAlso Not VerifyDocuments(oDocs) Then Exit Sub       'Not able to place into the section
        ' The target section is saved here because this section is reselected after OpenBrief
        ' rebuilds the section list.
        Dim nRefreshSection As Integer = oToSection.SectionID

        ' Builds <docs tosection briefid> with one <doc> child per document, and sends it whole as
        ' the call's single parameter.
        Dim oXML As New XmlDocument
        Dim oElem As XmlElement = oXML.CreateElement("docs")
        oXML.AppendChild(oElem)
        Dim oAttr As XmlAttribute = oXML.CreateAttribute("tosection")
        oAttr.Value = oToSection.SectionID.ToString
        oElem.Attributes.Append(oAttr)
        oAttr = oXML.CreateAttribute("briefid")
        oAttr.Value = oToSection.BriefID.ToString
        oElem.Attributes.Append(oAttr)

        'For moving to another section
        Dim nFromSection As Integer = -1
        'Changes to moDocsNotInBriefList, applied once the database call succeeds
        Dim oNotInBriefRemove As New List(Of BriefDocInfo)
        Dim oNotInBriefAdd As New List(Of BriefDocInfo)
        Try
            ' nFromSection ends up as the section of the last document in oDocs, or stays -1 when
            ' oDocs is empty; only that one value drives where the view returns afterwards.
            For Each oDoc As BriefDocInfo In oDocs
                'Record details about the change
                nFromSection = oDoc.SectionID
                ' Only moves that cross section 0 change the not-in-brief list: leaving 0 for a
                ' real section queues a removal, and going from a real section to 0 queues an
                ' addition. Moves between two real sections queue neither.
                If oDoc.SectionID = 0 AndAlso oToSection.SectionID <> 0 Then
                    Try
                        'Move documents to another section
                        oNotInBriefRemove.Add(oDoc)
                    Catch
                    End Try
                ElseIf oToSection.SectionID = 0 AndAlso oDoc.SectionID <> 0 Then
                    Try
                        'Move documents to another section
                        oNotInBriefAdd.Add(oDoc)
                    Catch
                    End Try
                End If

                ' Each document's fields are copied into attributes of its own <doc> element, so
                ' the database call has the full record and not just the ID.
                Dim oDocElem As XmlElement = oXML.CreateElement("doc")
                oElem.AppendChild(oDocElem)
                oAttr = oXML.CreateAttribute("recordid")
                oAttr.Value = oDoc.recordid.ToString
                oDocElem.Attributes.Append(oAttr)
                oAttr = oXML.CreateAttribute("DocumentName")
                oAttr.Value = oDoc.DocumentName
                oDocElem.Attributes.Append(oAttr)
                oAttr = oXML.CreateAttribute("IMDocID")
                oAttr.Value = oDoc.IMDocID
                oDocElem.Attributes.Append(oAttr)
                oAttr = oXML.CreateAttribute("TrackReference")
                oAttr.Value = oDoc.TrackReference.ToString
                oDocElem.Attributes.Append(oAttr)
                oAttr = oXML.CreateAttribute("DocumentDate")
                ' The date is sent as eight digits in year, month, day order with no separators.
                oAttr.Value = Format(oDoc.DocumentDateTime, "yyyyMMdd")
                oDocElem.Attributes.Append(oAttr)
                oAttr = oXML.CreateAttribute("FileLocation")
                oAttr.Value = oDoc.FileLocation
                oDocElem.Attributes.Append(oAttr)
                oAttr = oXML.CreateAttribute("DocumentType")
                oAttr.Value = oDoc.DocumentType
                oDocElem.Attributes.Append(oAttr)
                oAttr = oXML.CreateAttribute("DocumentClass")
                oAttr.Value = oDoc.DocumentClass
                oDocElem.Attributes.Append(oAttr)
            Next
        Catch ex As Exception
        End Try

        ' moDocsNotInBriefList and the view only change when the database call reports success;
        ' after a failure the method returns with nothing changed locally.
        If ExecuteNonQueryStayConnected("MoveBriefDocuments", oXML.InnerXml) Then
            For Each oMovedDoc As BriefDocInfo In oNotInBriefRemove
                Try
                    moDocsNotInBriefList.Remove(oMovedDoc)
                Catch
                End Try
            Next
            For Each oMovedDoc As BriefDocInfo In oNotInBriefAdd
                Try
                    moDocsNotInBriefList.Add(oMovedDoc)
                Catch
                End Try
            Next
            ' nTrack holds the TrackReference of the row to highlight after the reload; 0 means no
            ' row is highlighted.
            Dim nTrack As Integer = 0
            Try
                Dim nLastRow As Integer = -1
                Dim oDoc As BriefDocInfo = Nothing
                ' The grid has not been reloaded yet, so visible indices here still show the rows
                ' as they were before the move.
                If oMainWindow.MainRibbonBar.grbHome.chkBriefStay.IsChecked.GetValueOrDefault() = True Then
                    'Remaining in the same position in the list
                    For Each nRow As Integer In gSectionDocuments.GetSelectedRowHandles
                        ' The largest visible index among the selected rows is kept. For example,
                        ' selected rows at visible indices 4, 5 and 7 give nLastRow 7.
                        If gSectionDocuments.GetRowVisibleIndexByHandle(nRow) > nLastRow Then nLastRow = gSectionDocuments.GetRowVisibleIndexByHandle(nRow)
                    Next
                    If nLastRow > -1 Then
                        ' In the example, row 8 is checked first. It is only used if it belongs to
                        ' the same source section.
                        oDoc = gSectionDocuments.GetRow(gSectionDocuments.GetRowHandleByVisibleIndex(nLastRow + 1))        'The row moved down because the documents were no longer in the view
                        If Not oDoc Is Nothing AndAlso oDoc.SectionID = nFromSection Then nTrack = oDoc.TrackReference
                        If nTrack = 0 Then
                            ' If the row below gave no TrackReference, the row above the last
                            ' selected one is tried, index 6 in the example, with the same section
                            ' test.
                            oDoc = gSectionDocuments.GetRow(gSectionDocuments.GetRowHandleByVisibleIndex(nLastRow - 1))
                            If Not oDoc Is Nothing AndAlso oDoc.SectionID = nFromSection Then nTrack = oDoc.TrackReference
                        End If
                    End If
                Else
                    'Move back up the list to the top selected item
                    For Each nRow As Integer In gSectionDocuments.GetSelectedRowHandles
                        ' This branch also finds the largest visible index, but then uses the
                        ' selected row at that index itself, not a row next to it.
                        If gSectionDocuments.GetRowVisibleIndexByHandle(nRow) > nLastRow Then nLastRow = gSectionDocuments.GetRowVisibleIndexByHandle(nRow)
                    Next
                    If nLastRow > -1 Then
                        oDoc = gSectionDocuments.GetRow(gSectionDocuments.GetRowHandleByVisibleIndex(nLastRow))
                        If Not oDoc Is Nothing Then nTrack = oDoc.TrackReference
                    End If
                End If
            Catch
            End Try
            ' The brief is reloaded before any selection is made, so the section list and grid
            ' rows used below are the new ones.
            OpenBrief(False, False)
            SelectBriefSection(nRefreshSection)
            If oMainWindow.MainRibbonBar.grbHome.chkBriefStay.IsChecked.GetValueOrDefault() = True Then
                ' nFromSection above -1 means at least one document was processed, so stay mode
                ' returns to the section the documents came from.
                If nFromSection > -1 Then
                    SelectBriefSection(nFromSection)
                    ExpandBriefSection(nFromSection, nTrack)
                Else
                    SelectBriefSection(nRefreshSection)
                    ExpandBriefSection(nRefreshSection, nTrack)
                End If
            Else
                'Always expand from the top
                SelectBriefSection(nRefreshSection)
                ExpandBriefSection(nRefreshSection, nTrack)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Finds the grid group whose rows belong to nBriefSection and expands it. If nHighlightRecord
    ''' is positive, it also selects and focuses the row carrying that TrackReference.
    ''' </summary>
    Private Sub ExpandBriefSection(ByVal nBriefSection As Integer, ByVal nHighlightRecord As Integer)
        Dim nRow As Integer = -1
        Dim nRowHandle As Integer
        Dim nDataRows As Integer
        Do
            Try
                ' DevExpress group rows have negative handles (-1, -2, ...), so nRow walks the
                ' groups in turn. The call gives the first data row handle of each group, and the
                ' loop ends when that call fails or returns a negative handle.
                nRowHandle = gSectionDocuments.GetDataRowHandleByGroupRowHandle(nRow)
            Catch
                Exit Do
            End Try
            If nRowHandle < 0 Then Exit Do
            ' Data row handles are compared against the item count of the grid's source list,
            ' which is the upper bound for the scan below.
            nDataRows = CType(gSectionDocuments.ItemsSource, List(Of BriefDocInfo)).Count
            ' A group is matched through its first data row's SectionObject.SectionID.
            If CType(gSectionDocuments.GetRow(nRowHandle), BriefDocInfo).SectionObject.SectionID = nBriefSection Then
                gSectionDocuments.ExpandGroupRow(nRow)
                If nHighlightRecord > 0 Then
                    'Try to highlight a record
                    Do While nRowHandle < nDataRows
                        Try
                            If CType(gSectionDocuments.GetRow(nRowHandle), BriefDocInfo).TrackReference = nHighlightRecord Then
                                gSectionDocuments.SelectItem(nRowHandle)
                                gSectionDocuments.View.Focus()
                                gSectionDocuments.View.FocusedRowHandle = nRowHandle
                            End If
                        Catch
                            ' Any error while reading rows ends the whole method, so later groups
                            ' are not expanded.
                            Exit Sub
                        End Try
                        nRowHandle += 1
                    Loop
                End If
            End If
            ' Moves on to the next group handle.
            nRow -= 1
        Loop
    End Sub

    ''' <summary>
    ''' Selects the first section in lvBriefMaintenance with the given ID. If no ID matches, the
    ''' current selection stays as it was.
    ''' </summary>
    Private Sub SelectBriefSection(ByVal nBriefSection As Integer)
        Dim oSectionItem As BriefSectionItem
        For Each oSectionItem In lvBriefMaintenance.ItemsSource
            If oSectionItem.SectionID = nBriefSection Then
                lvBriefMaintenance.SelectedItem = oSectionItem
                Exit For
            End If
        Next
    End Sub

    ''' <summary>
    ''' Resets the ribbon's move controls to disabled with the "nothing" label, then enables them
    ''' only when the selection allows a move. The preview is refreshed in every case.
    ''' </summary>
    Private Sub gSectionDocuments_SelectionChanged(sender As Object, e As GridSelectionChangedEventArgs)
        oMainWindow.MainRibbonBar.grbHome.dpDocumentManagerBriefMoveLabel.Content = ResCode.GetResourceString("MoveBriefNothing")
        oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveBottom.SetEnabled(False)
        oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveDown.SetEnabled(False)
        oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveUp.SetEnabled(False)
        oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveTop.SetEnabled(False)
        ' The move buttons need exactly one selected document; with more than one, or none, they
        ' stay disabled.
        If gSectionDocuments.SelectedItems IsNot Nothing AndAlso gSectionDocuments.SelectedItems.Count = 1 Then
            Dim oDoc As BriefDocInfo = Nothing
            Try
                oDoc = CType(gSectionDocuments.SelectedItem, BriefDocInfo)
            Catch
            End Try
            If Not oDoc Is Nothing Then
                ' A document in section 0 is outside the brief and cannot be reordered, so the
                ' controls stay disabled.
                If oDoc.SectionID = 0 Then
                    'Do nothing here
                Else
                    oMainWindow.MainRibbonBar.grbHome.dpDocumentManagerBriefMoveLabel.Content = ResCode.GetResourceString("MoveBriefDocument")
                    oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveBottom.SetEnabled(True)
                    oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveDown.SetEnabled(True)
                    oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveUp.SetEnabled(True)
                    oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveTop.SetEnabled(True)
                End If
            End If
        End If
        DoPreview()
    End Sub

    'Handles the click event for Properties button in grid context menu.
    Private Sub cmProperties_Click(sender As Object, e As RoutedEventArgs) Handles cmProperties.Click
        ShowDocProperties()
    End Sub

    'Handles the click event for BatchClassify button in grid context menu.
    Private Sub cmClassify_Click(sender As Object, e As RoutedEventArgs) Handles cmClassify.Click
        ReclassifyDocs()
    End Sub

    'Handles the click event for Email button in grid context menu.
    Private Sub cmEmail_Click(sender As Object, e As RoutedEventArgs) Handles cmEmail.Click
        DocumentEmail()
    End Sub

    'Handles the click event for Move Document to Top button in grid context menu.
    Private Sub cmMoveDocTop_Click(sender As Object, e As RoutedEventArgs) Handles cmMoveDocTop.Click
        ' Up with FirstOrLast means move to the top, and Down with FirstOrLast means move to the
        ' bottom. SingleItem moves one place.
        MoveBriefDocument(DocMoveDirections.Up, DocMoveMagnitude.FirstOrLast)
    End Sub

    'Handles the click event for Move Document Up button in grid context menu.
    Private Sub cmMoveDocUp_Click(sender As Object, e As RoutedEventArgs) Handles cmMoveDocUp.Click
        MoveBriefDocument(DocMoveDirections.Up, DocMoveMagnitude.SingleItem)
    End Sub

    'Handles the click event for Move Document Down button in grid context menu.
    Private Sub cmMoveDocDown_Click(sender As Object, e As RoutedEventArgs) Handles cmMoveDocDown.Click
        MoveBriefDocument(DocMoveDirections.Down, DocMoveMagnitude.SingleItem)
    End Sub

    'Handles the click event for Move Document to Bottom button in grid context menu.
    Private Sub cmMoveDocBottom_Click(sender As Object, e As RoutedEventArgs) Handles cmMoveDocBottom.Click
        MoveBriefDocument(DocMoveDirections.Down, DocMoveMagnitude.FirstOrLast)
    End Sub

    'Handles the click event for Add Brief Section button in grid context menu.
    Private Sub cmSAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmSAdd.Click
        AddBriefSection()
    End Sub

    'Handles the click event for Delete Brief Section button in grid context menu.
    Private Sub cmSDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmSDelete.Click
        DeleteBriefSection()
    End Sub

    'Handles the click event for Toggle Brief Section button in grid context menu.
    Private Sub cmSToggle_Click(sender As Object, e As RoutedEventArgs) Handles cmSToggle.Click
        ToggleBriefSection()
    End Sub

    'Handles the click event for Rename Brief Section button in grid context menu.
    Private Sub cmSName_Click(sender As Object, e As RoutedEventArgs) Handles cmSName.Click
        RenameBriefSection()
    End Sub

    'Handles the click event for Move Section to Top button in grid context menu.
    Private Sub cmMoveSTop_Click(sender As Object, e As RoutedEventArgs) Handles cmMoveSTop.Click
        ' Sections use the same direction and magnitude pairs as documents.
        MoveBriefSection(DocMoveDirections.Up, DocMoveMagnitude.FirstOrLast)
    End Sub

    'Handles the click event for Move Section Up button in grid context menu.
    Private Sub cmMoveSUp_Click(sender As Object, e As RoutedEventArgs) Handles cmMoveSUp.Click
        MoveBriefSection(DocMoveDirections.Up, DocMoveMagnitude.SingleItem)
    End Sub

    'Handles the click event for Move Section Down button in grid context menu.
    Private Sub cmMoveSDown_Click(sender As Object, e As RoutedEventArgs) Handles cmMoveSDown.Click
        MoveBriefSection(DocMoveDirections.Down, DocMoveMagnitude.SingleItem)
    End Sub

    'Handles the click event for Move Section to Bottom button in grid context menu.
    Private Sub cmMoveSBottom_Click(sender As Object, e As RoutedEventArgs) Handles cmMoveSBottom.Click
        MoveBriefSection(DocMoveDirections.Down, DocMoveMagnitude.FirstOrLast)
    End Sub

    'Handles the click event for Move Section button in grid context menu.
    Private Sub cmMoveDocs_Click(sender As Object, e As RoutedEventArgs) Handles cmMoveDocs.Click
        ' Collects the selected documents and asks the user for an existing or new section, then
        ' moves the documents there. moCopyList is cleared first, so an empty selection leaves no
        ' pending copy.
        Dim sPrevailingDocumentClass As String = Nothing
        moCopyList = Nothing
        ' Count is used as a Boolean here, so any non-zero count passes.
        If Not gSectionDocuments.SelectedItems Is Nothing AndAlso gSectionDocuments.SelectedItems.Count Then
            If oBrief.Finalised = 1 Then
                'Brief is finalised, no changes allowed
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkin.GetResourceString("OkButton"))
                Dim nResult As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BriefFinalised"), ResCode.GetResourceString("BriefFinalisedHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                Exit Sub
            End If
            moCopyList = New List(Of BriefDocInfo)
            For Each oDoc As BriefDocInfo In gSectionDocuments.SelectedItems
                ' The prevailing class is the first document's class. It becomes an empty string
                ' as soon as one class differs and then stays empty: classes A, A give "A"; A, B,
                ' A give "".
                If sPrevailingDocumentClass Is Nothing Then sPrevailingDocumentClass = oDoc.DocumentClass
                If sPrevailingDocumentClass <> oDoc.DocumentClass Then sPrevailingDocumentClass = ""
                moCopyList.Add(oDoc)
            Next
            Dim oWin As New DocManagerSelectBriefSection
            oWin.oBrief = oBrief
            oWin.Owner = Window.GetWindow(Me)
            ' The shared class, if there is one, is handed to the dialog as its initial choice.
            oWin.sPreselect = sPrevailingDocumentClass
            oWin.ShowDialog()
            ' Both the early exits below and the Cancelled case leave moCopyList holding the
            ' selection, so a later paste can still use it.
            Select Case oWin.oReturnValue
                Case DocManagerSelectBriefSection.ReturnValues.SectionSelected
                    Dim oSectionItem As BriefSectionItem = Nothing
                    For Each oSectionItem In lvBriefMaintenance.ItemsSource
                        ' The chosen section is looked up in the page's own list. If it is not
                        ' there, the selection is left as it was, and the ID comparison below
                        ' stops the move.
                        If oSectionItem.SectionID = oWin.oSelectedSection.SectionID Then
                            lvBriefMaintenance.SelectedItem = oSectionItem
                            Exit For
                        End If
                    Next
                    If lvBriefMaintenance.SelectedItems Is Nothing Then
                        oWin = Nothing
                        Exit Sub
                    End If
                    If lvBriefMaintenance.SelectedItems.Count <> 1 Then
                        oWin = Nothing
                        Exit Sub
                    End If
                    ' The field is cleared before the move, so the same list cannot be pasted a
                    ' second time.
                    Dim oMoveList As List(Of BriefDocInfo) = moCopyList
                    moCopyList = Nothing
                    oSectionItem = CType(lvBriefMaintenance.SelectedItems(0), BriefSectionItem)
                    If oSectionItem.SectionID = oWin.oSelectedSection.SectionID Then
                        MoveBriefDocuments(oSectionItem, oMoveList)
                        oMoveList = Nothing
                        oSectionItem = Nothing
                    End If
                Case DocManagerSelectBriefSection.ReturnValues.NewSectionNameEntered
                    Dim oSectionItem As BriefSectionItem = Nothing
                    Dim nNextSectionID As Integer
                    ' A new section is created for this brief with the entered name. When the call
                    ' returns more than 0, the brief is reloaded.
                    If ExecuteNonQueryStayConnected("CreateNamedBriefSection", oBrief.ID.ToString, "0", oWin.sSectionToAdd) > 0 Then
                        OpenBrief(False, False)
                        nNextSectionID = -1
                        For Each oSectionItem In lvBriefMaintenance.ItemsSource
                            ' The section with the highest SectionID is selected; the code treats
                            ' that section as the one just created.
                            If oSectionItem.SectionID > nNextSectionID Then
                                nNextSectionID = oSectionItem.SectionID
                                lvBriefMaintenance.SelectedItem = oSectionItem
                            End If
                        Next
                    End If
                    If lvBriefMaintenance.SelectedItems Is Nothing Then
                        oWin = Nothing
                        Exit Sub
                    End If
                    If lvBriefMaintenance.SelectedItems.Count <> 1 Then
                        oWin = Nothing
                        Exit Sub
                    End If
                    Dim oMoveList As List(Of BriefDocInfo) = moCopyList
                    moCopyList = Nothing
                    oSectionItem = CType(lvBriefMaintenance.SelectedItems(0), BriefSectionItem)
                    MoveBriefDocuments(oSectionItem, oMoveList)
                    oMoveList = Nothing
                    oSectionItem = Nothing
                ' Cancelled does nothing, so moCopyList still holds the selected documents.
                Case DocManagerSelectBriefSection.ReturnValues.Cancelled
            End Select
            oWin = Nothing
        End If
    End Sub


    'Handles the click event for Copy All Documents to Brief button in grid context menu.
    Private Sub cmCopyDocs_Click(sender As Object, e As RoutedEventArgs) Handles cmCopyDocs.Click
        ' Replaces any pending list with the current selection. A finalised brief or an empty
        ' selection leaves moCopyList as Nothing.
        moCopyList = Nothing
        If Not gSectionDocuments.SelectedItems Is Nothing AndAlso gSectionDocuments.SelectedItems.Count Then
            If oBrief.Finalised = 1 Then
                'Brief is finalised, no changes allowed
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkin.GetResourceString("OkButton"))
                Dim nResult As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BriefFinalised"), ResCode.GetResourceString("BriefFinalisedHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                Exit Sub
            End If
            moCopyList = New List(Of BriefDocInfo)
            For Each oDoc As BriefDocInfo In gSectionDocuments.SelectedItems
                moCopyList.Add(oDoc)
            Next
        End If
    End Sub

    'Handles the click event for Copy No Documents to Brief button in grid context menu.
    Private Sub cmCopyNoDocs_Click(sender As Object, e As RoutedEventArgs) Handles cmCopyNoDocs.Click
        ' Clears any pending list, so paste has nothing to act on.
        moCopyList = Nothing
    End Sub

    'Handles the click event for Add Documents to Brief button in grid context menu.
    Private Sub cmCopyMoreDocs_Click(sender As Object, e As RoutedEventArgs) Handles cmCopyMoreDocs.Click
        If Not gSectionDocuments.SelectedItems Is Nothing AndAlso gSectionDocuments.SelectedItems.Count Then
            If oBrief.Finalised = 1 Then
                'Brief is finalised, no changes allowed
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkin.GetResourceString("OkButton"))
                Dim nResult As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BriefFinalised"), ResCode.GetResourceString("BriefFinalisedHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                Exit Sub
            End If
            ' Adds to the existing pending list rather than replacing it, and creates the list if
            ' none exists.
            If moCopyList Is Nothing Then moCopyList = New List(Of BriefDocInfo)
            Dim bFound As Boolean
            For Each oDoc As BriefDocInfo In gSectionDocuments.SelectedItems
                bFound = False
                For Each oCopyDoc As BriefDocInfo In moCopyList
                    ' Duplicates are found by object reference, so the same row object is never
                    ' added twice.
                    If oDoc Is oCopyDoc Then bFound = True
                Next
                If Not bFound Then
                    moCopyList.Add(oDoc)
                End If
            Next
        End If
    End Sub

    'Handles the click event for Paste Brief Documents button in grid context menu.
    Private Sub cmSPaste_Click(sender As Object, e As RoutedEventArgs) Handles cmSPaste.Click
        ' Paste needs a non-empty pending list and exactly one selected section. The finalised
        ' check happens inside MoveBriefDocuments.
        If Not moCopyList Is Nothing AndAlso moCopyList.Count AndAlso
        Not lvBriefMaintenance.SelectedItems Is Nothing AndAlso lvBriefMaintenance.SelectedItems.Count = 1 Then
            Dim oToSection As BriefSectionItem = Nothing
            Try
                oToSection = CType(lvBriefMaintenance.SelectedItem, BriefSectionItem)
            Catch
            End Try
            If Not oToSection Is Nothing Then
                Dim oMoveList As List(Of BriefDocInfo) = moCopyList
                ' The pending list is cleared before the move, so each copy can be pasted only
                ' once.
                moCopyList = Nothing
                MoveBriefDocuments(oToSection, oMoveList)
            End If
        End If
    End Sub

End Class
