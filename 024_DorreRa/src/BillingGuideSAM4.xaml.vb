' Keeps the billing guide window's grouping choices, loads the guide for a draft bill into a
' three-level tree, rebinds its grids, and sends the chosen layout to the database as XML.
' FetchBillingGuide builds the tree from one dataset: items from table 3, then groups from table
' 2, then composite matters from table 1. Items attach to groups where SelectionID equals the
' group's RecordID, and groups attach to matters by MatterCode. Before rebinding, it records the
' grids' selected and focused record IDs, restores them through SelectItems, and then calls
' RecalcTotals. AddToInvoice reads the same radio and check boxes that GroupChanged mirrors into
' the BillingGuide_ properties.
Imports System.Data.OleDb
Imports EvlavelData
Imports BelnoRen
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.NavBar
Imports System.ComponentModel
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Xml
Partial Public Class BillingGuideWindow
    Inherits System.Windows.Window

    ''' <summary>
    ''' Shared handler for the grouping radio buttons and exclusion check boxes, dispatched on the
    ''' control's Name through late binding. A radio button stores its own name as the chosen
    ''' grouping, while a check box stores its nullable IsChecked value.
    ''' </summary>
    Private Sub GroupChanged(ByVal sender As Object, ByVal e As System.EventArgs)
        ' A sender with no usable Name cannot be mapped to a setting, so it is ignored.
        If sender Is Nothing OrElse sender.Name Is Nothing OrElse String.IsNullOrEmpty(sender.Name) Then
            Exit Sub
        End If

        Select Case sender.Name
            Case "rbTimeSingleLineOfFees", "rbTimeByFeeEarner", "rbTimeNoGrouping"
                BillingGuide_TimeGrouping = sender.Name
            Case "rbOutlaySingleLineOfOutlays", "rbOutlayByFeeEarner", "rbOutlayNoGrouping"
                BillingGuide_OutlayGrouping = sender.Name
            Case "rbDocumentReproductionSingleLine", "rbDocumentNoGrouping"
                BillingGuide_DocumentsGrouping = sender.Name
            Case "cbNoFees"
                BillingGuide_NoTime = cbNoFees.IsChecked
            Case "cbNoOutlay"
                BillingGuide_NoOutlay = cbNoOutlay.IsChecked
            Case "cbNoDocument"
                BillingGuide_NoDocuments = cbNoDocument.IsChecked
        End Select
    End Sub

    ''' <summary>
    ''' Raises PropertyChanged with the given name as the property that changed.
    ''' </summary>
    Private Sub NotifyFieldChanged(ByVal FieldName As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(FieldName))
    End Sub
    ''' <summary>
    ''' Decides whether a mouse event hit a grid row whose data object is of the given type. The row
    ''' data is looked up on the original source first and then on its visual parent.
    ''' </summary>
    Private Function CheckRightClick(Of Type As Class)(ByRef e As MouseEventArgs) As Boolean
        If e Is Nothing Then Return False
        Dim src As Object = e.OriginalSource
        If src IsNot Nothing Then
            ' A parent whose DataContext is not RowData makes the CType throw, and the Catch turns
            ' that into False.
            Try
                src = TryCast(src.DataContext, DevExpress.Xpf.Grid.RowData)
                If src Is Nothing Then
                    src = VisualTreeHelper.GetParent(e.OriginalSource)
                    If src IsNot Nothing Then
                        src = CType(src.DataContext, DevExpress.Xpf.Grid.RowData)
                    End If
                End If
                If src Is Nothing Then Return False
                If src.Row Is Nothing Then Return False
                ' A row of another data type, such as a different record kind in the same grid,
                ' fails the check.
                If TryCast(src.Row, Type) Is Nothing Then Return False
            Catch
                Return False
            End Try
        End If
        Return True
    End Function
    ''' <summary>
    ''' Asks how to treat existing bill details, maps the grouping controls to codes, and passes one
    ''' XML document to the AddBillingGuideToInvoiceSAM4 command.
    ''' </summary>
    Private Sub AddToInvoice()
        Dim bDeleteExisting As Boolean = False
        Dim lButtonList As New List(Of String)
        ' The question is only shown when the bill already has details; otherwise bDeleteExisting
        ' stays False.
        If m_oBill.BillDetails.Count > 0 Then
            lButtonList.Add(ResCode.GetResourceString("BillingGuideAddToInvoiceDeleteExisting"))
            lButtonList.Add(ResCode.GetResourceString("BillingGuideAddToInvoiceKeepExisting"))
            lButtonList.Add(ResCode.GetResourceString("BillingGuideAddToInvoiceCancel"))
            ' The cases treat the result as the 1-based position in lButtonList: 1 deletes
            ' existing details, 2 keeps them, and 3 cancels without touching the database.
            Select Case Globals.ShowMessage(Nothing, ResCode.GetResourceString("BillingGuideAddToInvoiceMessage"), ResCode.GetResourceString("BillingGuideAddToInvoiceHeader"), MessageDialog.IconType.Question, lButtonList, Nothing, 1)
                Case 1
                    bDeleteExisting = True
                Case 2
                    bDeleteExisting = False
                Case 3
                    Exit Sub
            End Select
        End If

        ' SINGLELINE is the fallback when no radio button in a group is checked.
        Dim sFees As String = "SINGLELINE"
        Dim sOutlay As String = "SINGLELINE"

        ' The exclusion check box takes priority over the radio buttons, so a checked No Fees box
        ' sends NOFEES whatever grouping is selected.
        If cbNoFees.IsChecked.GetValueOrDefault() Then
            sFees = "NOFEES"
        Else
            If rbTimeSingleLineOfFees.IsChecked.GetValueOrDefault() Then
                sFees = "SINGLELINE"
            ElseIf rbTimeByFeeEarner.IsChecked.GetValueOrDefault() Then
                sFees = "GROUPBYFE"
            ElseIf rbTimeNoGrouping.IsChecked.GetValueOrDefault() Then
                sFees = "NOGROUP"
            End If
        End If

        If cbNoOutlay.IsChecked.GetValueOrDefault() Then
            sOutlay = "NOOUTLAY"
        Else
            If rbOutlaySingleLineOfOutlays.IsChecked.GetValueOrDefault() Then
                sOutlay = "SINGLELINE"
            ElseIf rbOutlayByFeeEarner.IsChecked.GetValueOrDefault() Then
                ' The outlay by-fee-earner radio button sends the code GROUPBYTYPE, not GROUPBYFE
                ' as the fees group does.
                sOutlay = "GROUPBYTYPE"
            ElseIf rbOutlayNoGrouping.IsChecked.GetValueOrDefault() Then
                sOutlay = "NOGROUP"
            End If
        End If
        ' Each value is passed to SimpleXMLAttribute under its name for the Data root element.
        ' DeleteExisting goes through Convert.ToInt16, so it is sent as 0 or 1 rather than True or
        ' False.
        Dim xmlBill As XmlDocument = New XmlDocument
        Dim xmlRoot As XmlElement = xmlBill.CreateElement("Data")
        CommonMethods.SimpleXMLAttribute(xmlBill, xmlRoot, "DraftNo", m_oBill.DraftNo)
        CommonMethods.SimpleXMLAttribute(xmlBill, xmlRoot, "DeleteExisting", Convert.ToInt16(bDeleteExisting))
        CommonMethods.SimpleXMLAttribute(xmlBill, xmlRoot, "CompositeBill", m_oBill.CompositeBill.ToString)
        CommonMethods.SimpleXMLAttribute(xmlBill, xmlRoot, "Fees", sFees)
        CommonMethods.SimpleXMLAttribute(xmlBill, xmlRoot, "Outlay", sOutlay)
        ' When bPrintLedgerEnabled is False the document controls are not read, and NODOCUMENTS is
        ' sent.
        If bPrintLedgerEnabled Then
            Dim sDocuments As String = "SINGLELINE"
            If bPrintLedgerEnabled Then
                If cbNoDocument.IsChecked.GetValueOrDefault() Then
                    sDocuments = "NODOCUMENTS"
                ElseIf rbDocumentReproductionSingleLine.IsChecked.GetValueOrDefault() Then
                    sDocuments = "SINGLELINE"
                ElseIf rbDocumentNoGrouping.IsChecked.GetValueOrDefault() Then
                    sDocuments = "NOGROUP"
                End If
            End If
            CommonMethods.SimpleXMLAttribute(xmlBill, xmlRoot, "Document", sDocuments)
        Else
            CommonMethods.SimpleXMLAttribute(xmlBill, xmlRoot, "Document", "NODOCUMENTS")
        End If

        ' The root is appended only after all values are set, and its OuterXml is the command's
        ' single parameter.
        xmlBill.AppendChild(xmlRoot)

        DBCode.ExecuteNonQueryStayConnected("AddBillingGuideToInvoiceSAM4", New String() {xmlBill.OuterXml})
    End Sub

    ''' <summary>
    ''' Editing is refused once the bill is released (a Released value of "y" or "Y"), has a
    ''' positive invoice number, or its matter is closed. Because Or does not short-circuit, all
    ''' three conditions are evaluated, so Released must not be Nothing.
    ''' </summary>
    Private Function CanEditBillingGuide() As Boolean
        If (m_oBill.Released.ToUpper() = "Y") Or m_oBill.InvoiceNo > 0 Or m_oBill.MatterClosed Then
            Return False
        Else
            Return True
        End If
    End Function
    ''' <summary>
    ''' Totals come only from group-level NetValue, one level below each composite matter, bucketed
    ''' by RecordType without regard to case; other record types are ignored. For example, fee
    ''' groups of 100 and 50 plus an outlay group of 20 show fees 150, outlay 20, documents 0 and a
    ''' grand total of 170.
    ''' </summary>
    Private Sub RecalcTotals()
        If BillingGuideMatters Is Nothing Then Exit Sub

        Dim nTotalFees As Decimal = 0
        Dim nTotalOutlay As Decimal = 0
        Dim nTotalDocs As Decimal = 0
        For Each oCompMatter In BillingGuideMatters
            For Each oGroup In oCompMatter.Children
                Select Case oGroup.RecordType.ToUpper
                    Case "FEES"
                        nTotalFees += oGroup.NetValue
                    Case "OUTLAY"
                        nTotalOutlay += oGroup.NetValue
                    Case "DOCUMENT"
                        nTotalDocs += oGroup.NetValue
                End Select
            Next
        Next

        teTotalFees.Text = nTotalFees.ToString
        teTotalOutlay.Text = nTotalOutlay.ToString
        teTotalDocs.Text = nTotalDocs.ToString
        teTotalGrand.Text = (nTotalFees + nTotalOutlay + nTotalDocs).ToString


        ' The grid summaries are refreshed explicitly, because changed NetValues do not update
        ' them here on their own.
        If gBillingGuideOverview IsNot Nothing Then
            gBillingGuideOverview.UpdateTotalSummary()
            gBillingGuideOverview.UpdateGroupSummary()
        End If
        If gBillingGuideDrillDown IsNot Nothing Then
            gBillingGuideDrillDown.UpdateTotalSummary()
            gBillingGuideDrillDown.UpdateGroupSummary()
        End If
        If gBillingGuideCompOverview IsNot Nothing Then
            gBillingGuideCompOverview.UpdateTotalSummary()
            gBillingGuideCompOverview.UpdateGroupSummary()
        End If
    End Sub
    ''' <summary>
    ''' Rebuilds the matter/group/item tree from a supplied dataset or from the GetBillingGuideSAM4
    ''' query for this draft. It then rebinds the grids with their earlier selection and returns
    ''' False only at the empty-data check below.
    ''' </summary>
    Private Function FetchBillingGuide(Optional ByVal bKeepGroupSelection As Boolean = True, Optional ByVal dsBillingGuide As DataSet = Nothing) As Boolean
        If dsBillingGuide Is Nothing Then
            Dim oParams(0) As OleDb.OleDbParameter
            oParams(0) = New System.Data.OleDb.OleDbParameter("@DRAFTNO", m_oBill.DraftNo)
            dsBillingGuide = DBCode.moKHD.FillDataSet(ResCode.GetSQLStatement("GetBillingGuideSAM4"), oParams, True)
        End If

        ' The old tree is replaced before any checks, so an early False return leaves an empty
        ' list behind.
        oBillingGuideMatters = New List(Of BillingGuideCompositeMatterSAM4)
        ' False is returned only when DataSetSafeToUse gives 0 for both table 1 and table 3 and
        ' either table has no rows.
        If CommonMethods.DataSetSafeToUse(dsBillingGuide, 1) = 0 And CommonMethods.DataSetSafeToUse(dsBillingGuide, 3) = 0 Then
            If dsBillingGuide.Tables(1).Rows.Count = 0 Or dsBillingGuide.Tables(3).Rows.Count = 0 Then
                Return False
            End If
        End If
        Dim lBillingGuideGroup As New List(Of BillingGuideGroupSAM4)
        Dim lBillingGuideItem As New List(Of BillingGuideItemSAM4)

        ' Items are built first so each group can collect its children as it is created.
        If CommonMethods.DataSetSafeToUse(dsBillingGuide, 3) = 0 Then
            For Each rItem As DataRow In dsBillingGuide.Tables(3).Rows
                Dim oNewItem As New BillingGuideItemSAM4(CInt(rItem.Item("RecordID")), m_oBill.DraftNo, rItem.Item("MatterCode"), _
                                        rItem.Item("Date"), rItem.Item("Description"), CDec(rItem.Item("ChargeValue")), rItem.Item("FeCode"), rItem.Item("FeeEarner"), _
                                        rItem.Item("OutlayCode"), rItem.Item("OutlayDescription"), rItem.Item("VatCode"), rItem.Item("Tag"), rItem.Item("Billed"), _
                                        rItem.Item("Type"), CDec(rItem.Item("OutLayBilled")), CDec(rItem.Item("OriginalValue")), System.Convert.ToBoolean(rItem.Item("PreviouslyBilled")), _
                                        CInt(rItem.Item("SelectionID")))
                lBillingGuideItem.Add(oNewItem)
            Next
        End If
        If CommonMethods.DataSetSafeToUse(dsBillingGuide, 2) = 0 Then
            For Each rGroupItem As DataRow In dsBillingGuide.Tables(2).Rows
                Dim oNewGroup As New BillingGuideGroupSAM4(CInt(rGroupItem.Item("RecordID")), m_oBill.DraftNo, _
                                                         rGroupItem.Item("RecordType"), rGroupItem.Item("FeCode"), rGroupItem.Item("FeeEarner"), _
                                                         rGroupItem.Item("OutlayCode"), rGroupItem.Item("OutlayDescription"), _
                                                         rGroupItem.Item("VatCode"), CDec(rGroupItem.Item("NetValue")), rGroupItem.Item("Narrative"), rGroupItem.Item("MatterCode"), _
                                                         CDec(rGroupItem.Item("OriginalValue")))
                ' Each group scans every item, which costs items times groups. An item whose
                ' SelectionID matches no group is attached nowhere.
                For Each oItem In lBillingGuideItem
                    If oItem.SelectionID = oNewGroup.RecordID Then
                        oNewGroup.Children.Add(oItem)
                        ' PreviouslyBilled moves upward: one previously billed item marks its
                        ' group, and such a group marks its matter below.
                        If oItem.PreviouslyBilled = True Then
                            oNewGroup.PreviouslyBilled = True
                        End If
                    End If
                Next
                lBillingGuideGroup.Add(oNewGroup)
            Next

        End If

        If CommonMethods.DataSetSafeToUse(dsBillingGuide, 1) = 0 Then
            For Each rMatterItem As DataRow In dsBillingGuide.Tables(1).Rows
                Dim oNewMatter As New BillingGuideCompositeMatterSAM4(CInt(rMatterItem.Item("RecordID")), rMatterItem.Item("MatterCode"), rMatterItem.Item("User1"), _
                             rMatterItem.Item("Description"), CDec(rMatterItem.Item("TotalValue")), CDec(rMatterItem.Item("FeesValue")), _
                             CDec(rMatterItem.Item("OutlayValue")), CInt(rMatterItem.Item("BillingNo")), CDec(rMatterItem.Item("TotalOriginal")), CDec(rMatterItem.Item("FeesOriginal")), CDec(rMatterItem.Item("OutlayValue")))
                ' A group whose MatterCode matches no matter row is not shown in the tree.
                For Each oGroupItem In lBillingGuideGroup
                    If oGroupItem.MatterCode = oNewMatter.MatterCode Then
                        oNewMatter.Children.Add(oGroupItem)
                        If oGroupItem.PreviouslyBilled = True Then
                            oNewMatter.PreviouslyBilled = True
                        End If
                    End If
                Next
                oBillingGuideMatters.Add(oNewMatter)
            Next
        End If
        lBillingGuideGroup = Nothing
        lBillingGuideItem = Nothing

        ' Selection and focus are captured as RecordIDs before ItemsSource is replaced, because
        ' the rebuilt objects are new instances. IDs can match them after the reload, but the old
        ' object references cannot.
        Dim oCompositeSelectedIDs As New List(Of Integer)
        Dim nCompositeFocusID As Integer = 0

        Dim oSelectedIDs As New List(Of Integer)
        Dim nFocusId As Integer = 0
        Dim oDrillSelectedIDs As New List(Of Integer)
        Dim nDrillFocusId As Integer = 0


        If gBillingGuideCompMatters.SelectedItems IsNot Nothing Then
            Dim lItem As List(Of BillingGuideCompositeMatterSAM4) = gBillingGuideCompMatters.SelectedItems.Cast(Of BillingGuideCompositeMatterSAM4).ToList()
            If lItem IsNot Nothing Then
                For Each oItem In lItem
                    oCompositeSelectedIDs.Add(oItem.RecordID)
                Next
            End If
            Dim oFocusRow As BillingGuideCompositeMatterSAM4 = TryCast(gBillingGuideCompMatters.GetFocusedRow(), BillingGuideCompositeMatterSAM4)
            If oFocusRow IsNot Nothing Then nCompositeFocusID = oFocusRow.RecordID
        End If


        ' With bKeepGroupSelection False, oSelectedIDs stays empty, so SelectItems leaves the
        ' overview grid's selection as the rebind sets it.
        If bKeepGroupSelection Then
            ' A composite bill shows its groups in the composite overview grid, and any other bill
            ' uses the plain overview grid. The same choice is made again when the selection is
            ' restored.
            If m_oBill.CompositeBill Then
                If gBillingGuideCompOverview.SelectedItems IsNot Nothing Then
                    Dim lItem As List(Of BillingGuideGroupSAM4) = gBillingGuideCompOverview.SelectedItems.Cast(Of BillingGuideGroupSAM4).ToList()
                    If lItem IsNot Nothing Then
                        For Each oItem In lItem
                            oSelectedIDs.Add(oItem.RecordID)
                        Next
                    End If
                    Dim oFocusRow As BillingGuideGroupSAM4 = TryCast(gBillingGuideCompOverview.GetFocusedRow(), BillingGuideGroupSAM4)
                    If oFocusRow IsNot Nothing Then nFocusId = oFocusRow.RecordID
                End If
            Else
                If gBillingGuideOverview.SelectedItems IsNot Nothing Then
                    Dim lItem As List(Of BillingGuideGroupSAM4) = gBillingGuideOverview.SelectedItems.Cast(Of BillingGuideGroupSAM4).ToList()
                    If lItem IsNot Nothing Then
                        For Each oItem In lItem
                            oSelectedIDs.Add(oItem.RecordID)
                        Next
                    End If
                    Dim oFocusRow As BillingGuideGroupSAM4 = TryCast(gBillingGuideOverview.GetFocusedRow(), BillingGuideGroupSAM4)
                    If oFocusRow IsNot Nothing Then nFocusId = oFocusRow.RecordID
                End If
            End If
        End If

        ' Drill-down selection is only captured and restored while the details page is shown.
        If gBillingGuideDrillDown IsNot Nothing And oPage.Page = "details" Then
            If gBillingGuideDrillDown.SelectedItems IsNot Nothing Then
                Dim lItem As List(Of BillingGuideItemSAM4) = gBillingGuideDrillDown.SelectedItems.Cast(Of BillingGuideItemSAM4).ToList()
                If lItem IsNot Nothing Then
                    For Each oItem In lItem
                        oDrillSelectedIDs.Add(oItem.RecordID)
                    Next
                End If
                Dim oFocusRow As BillingGuideItemSAM4 = TryCast(gBillingGuideDrillDown.GetFocusedRow(), BillingGuideItemSAM4)
                If oFocusRow IsNot Nothing Then nDrillFocusId = oFocusRow.RecordID
            End If
        End If

        gBillingGuideCompMatters.ItemsSource = BillingGuideMatters
        SelectItems(Of BillingGuideCompositeMatterSAM4)(gBillingGuideCompMatters, oCompositeSelectedIDs, nCompositeFocusID)

        If m_oBill.CompositeBill Then
            SelectItems(Of BillingGuideGroupSAM4)(gBillingGuideCompOverview, oSelectedIDs, nFocusId)
        Else
            SelectItems(Of BillingGuideGroupSAM4)(gBillingGuideOverview, oSelectedIDs, nFocusId)
        End If

        ' The drill-down grid is rebound to the current SelectedGroup's new children. With no
        ' selected group it keeps its previous source.
        If oPage.Page = "details" And SelectedGroup IsNot Nothing Then
            gBillingGuideDrillDown.ItemsSource = SelectedGroup.Children

            SelectItems(Of BillingGuideItemSAM4)(gBillingGuideDrillDown, oDrillSelectedIDs, nDrillFocusId)
        End If

        ' Totals are recomputed last, after every grid holds the new objects, so the summary
        ' refresh reads current data.
        RecalcTotals()
        Return True
    End Function
    ''' <summary>
    ''' Reselects rows by RecordID and sets the focused row. The ID list passed in is emptied as it
    ''' is consumed, so callers must not reuse it.
    ''' </summary>
    Private Sub SelectItems(Of TargetType As BillingGuideBaseItem)(ByRef gGrid As GridControl, ByVal lItems As List(Of Integer), ByVal nFocusedItem As Integer)
        ' An empty ID list exits at once, so the focus ID is not applied either, even when it is
        ' non-zero.
        If gGrid Is Nothing OrElse lItems Is Nothing OrElse lItems.Count = 0 Then
            Exit Sub
        End If
        gGrid.UnselectAll()
        ' The focus defaults to the first visible row's handle.
        Dim nFocusHandle As Integer = gGrid.GetRowHandleByVisibleIndex(0)
        While lItems.Count > 0
            Dim nSelection As Integer = lItems(0)
            lItems.RemoveAt(0)

            ' Each remaining ID is matched by a full pass over the visible rows. Group rows are
            ' skipped because they carry no record of TargetType.
            For nLoop As Integer = 0 To gGrid.VisibleRowCount - 1
                Dim nHandle As Integer = gGrid.GetRowHandleByVisibleIndex(nLoop)
                Dim oItem As TargetType = TryCast(gGrid.GetRow(nHandle), TargetType)
                If Not gGrid.IsGroupRowHandle(nHandle) AndAlso oItem IsNot Nothing Then
                    ' The focused record is left out here and selected once at the end. For
                    ' example, IDs {5, 9} with focus 9 select row 5 in the loop, remember row 9's
                    ' handle, and then focus and select row 9.
                    If oItem.RecordID = nSelection And oItem.RecordID <> nFocusedItem Then gGrid.SelectItem(nHandle)
                    If oItem.RecordID = nFocusedItem Then nFocusHandle = nHandle
                End If
            Next
        End While

        ' If the focus ID is 0 or not among the visible rows, nFocusHandle stays the first visible
        ' row's handle, so that row is focused and also selected.
        gGrid.View.FocusedRowHandle = nFocusHandle
        gGrid.SelectItem(nFocusHandle)
    End Sub

End Class
