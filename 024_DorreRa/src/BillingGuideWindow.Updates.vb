' Holds the actions that change a draft bill's billing guide, plus the loading and saving of grid
' layouts. Most editing actions first check CanEditBillingGuide and the current oPage.Page value.
' They then build one XML element that carries DraftNo, GetBillingGuide="1", action-specific
' attributes and child records, and pass its OuterXml as the only OLE DB parameter to a named SQL
' statement through moKHD.FillDataSet. The returned DataSet goes to FetchBillingGuide so the grids
' show the new state. Generation moves the page from "intro" to "groups" or "compmatters",
' DrillDown moves it to "details", and the update methods refuse to run on other pages. The two
' prompt methods gather distinct codes from the selected matter, show a picker and forward the
' choice to UpdateGroup.
Imports System.Xaml
Imports System.Xml
Imports System.Data.OleDb
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.RichEdit
Imports KeyhouseXML


Partial Public Class BillingGuideWindow
    Inherits Window

    ''' <summary>
    ''' Runs only from the intro page. It reads SelectedDate.Value from three date pickers, so each
    ''' picker must hold a date or .Value throws before any query is sent.
    ''' </summary>
    Private Sub GenerateBillingGuide()
        If Not CanEditBillingGuide() Then Return
        If Not oPage.Page = "intro" Then Return

        BusyOrNot.SetBusy()

        Dim oXML As New XmlDocument()
        Dim npQuery As XmlElement = oXML.CreateElement("GenerateBillingGuide")
        ' Both codes default to SINGLELINE, which is what gets sent when no checkbox or radio
        ' button in a group is checked.
        Dim sTime As String = "SINGLELINE"
        Dim sOutlay As String = "SINGLELINE"

        ' The "no fees" checkbox is tested first, so it wins over any radio choice. IsChecked is a
        ' nullable Boolean, and an unset value counts as false in the If.
        If cbNoFees.IsChecked Then
            sTime = "NOFEES"
        ElseIf rbTimeSingleLineOfFees.IsChecked Then
            sTime = "SINGLELINE"
        ElseIf rbTimeByFeeEarner.IsChecked Then
            sTime = "GROUPBYFE"
        ElseIf rbTimeNoGrouping.IsChecked Then
            sTime = "NOGROUP"
        End If

        If cbNoOutlay.IsChecked Then
            sOutlay = "NOOUTLAY"
        ElseIf rbOutlaySingleLineOfOutlays.IsChecked Then
            sOutlay = "SINGLELINE"
        ElseIf rbOutlayByFeeEarner.IsChecked Then
            ' The outlay radio button named for fee earners sends the code GROUPBYTYPE.
            sOutlay = "GROUPBYTYPE"
        ElseIf rbOutlayNoGrouping.IsChecked Then
            sOutlay = "NOGROUP"
        End If

        SimpleXMLAttribute(oXML, npQuery, "DraftNo", m_oBill.DraftNo.ToString.Trim)
        ' The yyyyMMdd format gives an eight-digit, year-first date string with no separators.
        SimpleXMLAttribute(oXML, npQuery, "FeesDate", cdTime.SelectedDate.Value.ToString("yyyyMMdd"))
        SimpleXMLAttribute(oXML, npQuery, "Fees", sTime)
        SimpleXMLAttribute(oXML, npQuery, "OutlayDate", cdOutlay.SelectedDate.Value.ToString("yyyyMMdd"))
        SimpleXMLAttribute(oXML, npQuery, "Outlay", sOutlay)
        SimpleXMLAttribute(oXML, npQuery, "DocumentDate", cdDocumentReproduction.SelectedDate.Value.ToString("yyyyMMdd"))

        ' Document reproduction grouping is sent only when bPrintLedgerEnabled is set. Otherwise
        ' the Document attribute is forced to NODOCUMENTS, whatever the document controls show.
        If bPrintLedgerEnabled Then
            Dim sDocReproductions As String = "SINGLELINE"
            If bPrintLedgerEnabled Then
                If cbNoDocument.IsChecked Then
                    sDocReproductions = "NODOCUMENTS"
                ElseIf rbDocumentReproductionSingleLine.IsChecked Then
                    sDocReproductions = "SINGLELINE"
                ElseIf rbDocumentNoGrouping.IsChecked Then
                    sDocReproductions = "NOGROUP"
                End If
            End If
            SimpleXMLAttribute(oXML, npQuery, "Document", sDocReproductions)
        Else
            SimpleXMLAttribute(oXML, npQuery, "Document", "NODOCUMENTS")
        End If

        SimpleXMLAttribute(oXML, npQuery, "GetBillingGuide", "1")

        ' The attribute is written only for composite bills, so when it is present its value is
        ' always "True".
        If m_oBill.CompositeBill Then
            SimpleXMLAttribute(oXML, npQuery, "CompositeBill", m_oBill.CompositeBill.ToString)
        End If

        oXML.AppendChild(npQuery)
        Dim oParams As OleDbParameter() = {New OleDbParameter("XML", oXML.OuterXml)}
        Dim oDS As DataSet = moKHD.FillDataSet(ResCode.GetSQLStatement("GenerateBillingGuideSAM4"), oParams, True)
        FetchBillingGuide(True, oDS)

        ' Composite bills open on the matters page with the first row of both composite grids
        ' selected, and the overview grid is focused last. Ordinary bills open on the groups page.
        If m_oBill.CompositeBill Then
            gBillingGuideCompMatters.SelectItem(0)
            gBillingGuideCompMatters.Focus()
            gBillingGuideCompOverview.SelectItem(0)
            gBillingGuideCompOverview.Focus()
            oPage.Page = "compmatters"
        Else
            gBillingGuideOverview.SelectItem(0)
            gBillingGuideOverview.Focus()
            oPage.Page = "groups"
        End If

        ' An empty BillingGuideMatters collection after the fetch means there was nothing to bill,
        ' so a warning with a single OK button is shown. The page has already been switched.
        If BillingGuideMatters.Count = 0 Then
            Dim InstantiateBillButtons As New List(Of String)
            InstantiateBillButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BillingGuideNoUnbilledMessage"), ResCode.GetResourceString("BillingGuideNoUnbilledHeader"), MessageDialog.IconType.Warning, InstantiateBillButtons, Nothing, 1)
        End If

    End Sub

    ''' <summary>
    ''' Shows one group's child items on the details page. Column visibility is chosen from
    ''' RecordType, compared case-insensitively. A record type other than FEES, OUTLAY or DOCUMENT
    ''' leaves the columns as the last drill-down set them. RecordType and Narrative must not be
    ''' Nothing, or ToUpper and Substring throw.
    ''' </summary>
    Private Sub DrillDown(ByVal oGroup As BillingGuideGroupSAM4)

        If Not oPage Is Nothing Then oPage.Page = "details"

        If oGroup.RecordType.ToUpper = "FEES" Then
            colBGDFeCode.Visible = True
            colBGDOutlayBilled.Visible = False
            colBGDOutlayCode.Visible = False
        End If
        If oGroup.RecordType.ToUpper = "OUTLAY" Then
            colBGDFeCode.Visible = False
            colBGDOutlayBilled.Visible = True
            colBGDOutlayCode.Visible = True
        End If
        If oGroup.RecordType.ToUpper = "DOCUMENT" Then
            colBGDFeCode.Visible = False
            colBGDOutlayBilled.Visible = False
            colBGDOutlayCode.Visible = True
        End If

        gBillingGuideDrillDown.ItemsSource = oGroup.Children
        Dim sDescription As String = oGroup.Narrative
        ' Clips the header to 40 characters: a 55-character narrative shows its first 40, and a
        ' 12-character one shows all 12.
        tbDrilldownName.Text = sDescription.Substring(0, Math.Min(sDescription.Length, 40))

    End Sub

    ''' <summary>
    ''' Returns True when the caller may go on. A Nothing list, an empty list, or one with no
    ''' PreviouslyBilled item passes without a prompt. The loop stops at the first previously billed
    ''' item and asks one yes/no question for the whole set. A dialog result of 1 continues and any
    ''' other result cancels.
    ''' </summary>
    Private Function CheckPreviouslyBilled(ByRef oSelectedItems As List(Of BillingGuideBaseItem)) As Boolean

        If oSelectedItems Is Nothing Then Return True

        Dim bPreviouslyBilled As Boolean = False
        For Each oItem As BillingGuideBaseItem In oSelectedItems
            If oItem.PreviouslyBilled Then
                bPreviouslyBilled = True
                Exit For
            End If
        Next

        If bPreviouslyBilled Then
            Dim BillButtons As New List(Of String)
            BillButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            BillButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            Dim oResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("BillingGuidePreviouslyBilled"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, BillButtons, Nothing, 1)
            If oResult = 1 Then
                Return True
            Else
                Return False
            End If
        Else
            Return True
        End If
    End Function

    ''' <summary>
    ''' Tags detail rows with Y, N or X, for either ALL rows bound to the drill-down grid or only
    ''' the SELECTED ones. Target and value are matched case-insensitively, and any other
    ''' combination does nothing. Tagging with Y first runs the previously-billed check. Every item
    ''' must be a BillingGuideItemSAM4, because the loop casts each one to that type.
    ''' </summary>
    Private Sub UpdateItems(ByVal sTarget As String, ByVal sValue As String)

        If Not CanEditBillingGuide() Then Return
        If String.IsNullOrEmpty(sTarget) Then Return

        sTarget = sTarget.ToUpper
        If sTarget = "ALL" Or sTarget = "SELECTED" Then
            If Not String.IsNullOrEmpty(sValue) Then
                sValue = sValue.ToUpper
                If sValue = "Y" Or sValue = "N" Or sValue = "X" Then

                    Dim slRecordIDs As New List(Of String)
                    gBillingGuideDrillDown.GetFocusedRowCellValue("RecordID")?.ToString()
                    Dim oSelectedItems As Object = Nothing
                    If sTarget = "ALL" Then
                        ' For ALL, ItemsSource must not be Nothing, because Cast on a Nothing
                        ' sequence throws.
                        oSelectedItems = CType(gBillingGuideDrillDown.ItemsSource, IEnumerable).Cast(Of BillingGuideBaseItem).ToList
                    Else
                        oSelectedItems = gBillingGuideDrillDown.SelectedItems.Cast(Of BillingGuideBaseItem).ToList
                    End If

                    If Not oSelectedItems Is Nothing Then
                        If sValue = "Y" Then
                            If Not CheckPreviouslyBilled(oSelectedItems) Then Return
                        End If
                        ' One RecordID string is collected per item, in grid order, and each
                        ' becomes its own Record element carrying the same Tag.
                        For Each oSelection As BillingGuideItemSAM4 In oSelectedItems
                            slRecordIDs.Add(oSelection.RecordID.ToString)
                        Next

                        ' With SELECTED and no rows selected the list stays empty, so no query
                        ' runs and the grid is left unchanged.
                        If slRecordIDs.Count > 0 Then
                            Dim oXML As New XmlDocument()
                            Dim npQuery As XmlElement = oXML.CreateElement("BillingGuideDetails")
                            SimpleXMLAttribute(oXML, npQuery, "DraftNo", m_oBill.DraftNo.ToString.Trim)
                            SimpleXMLAttribute(oXML, npQuery, "GetBillingGuide", "1")
                            For Each sRecordID As String In slRecordIDs
                                Dim oRecord As XmlElement = oXML.CreateElement("Record")
                                SimpleXMLAttribute(oXML, oRecord, "RecordID", sRecordID)
                                SimpleXMLAttribute(oXML, oRecord, "Tag", sValue)
                                npQuery.AppendChild(oRecord)
                            Next
                            oXML.AppendChild(npQuery)

                            Dim oParams As OleDbParameter() = {New OleDbParameter("XML", oXML.OuterXml)}
                            Dim oDS As DataSet = moKHD.FillDataSet(ResCode.GetSQLStatement("UpdateBillingGuideDetailsSAM4"), oParams, True)
                            FetchBillingGuide(True, oDS)
                        End If
                    End If

                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Opens the item editor as a modal dialog owned by this window. The guide is refetched only
    ''' when the dialog was not cancelled, and Nothing is passed because no update query runs here.
    ''' </summary>
    Private Sub EditItem(ByRef oItem As BillingGuideItemSAM4)

        If Not CanEditBillingGuide() Then Return
        Dim frmEdit As New BillingGuideItemDialog(oItem, m_oBill.CompositeBill)
        frmEdit.Owner = Window.GetWindow(Me)
        frmEdit.ShowDialog()
        If frmEdit.Cancelled Then Return
        ' Refetching after the dialog closes reloads whatever the dialog saved, so the grids are
        ' not left showing the old item values.
        FetchBillingGuide(True, Nothing)
    End Sub

    ''' <summary>
    ''' Applies a group-level action from the groups or matters page. UNGROUPITEM, BILLINFULL,
    ''' DONOTBILL and EXCLUDEFROMALLBILLS act on the rows selected in the grid that matches the
    ''' current page, and return early when none are selected. Other actions, such as
    ''' GROUPALLOUTLAYOFTYPE from PromptForOutlay, send no Group children. SelectedMatter must not
    ''' be Nothing, because its MatterCode is always sent.
    ''' </summary>
    Private Sub UpdateGroup(ByVal sAction As String, Optional sTarget As String = "")

        If Not CanEditBillingGuide() Then Exit Sub
        ' This reads as (Not a) And (Not b), so the method exits only when the page is neither
        ' "groups" nor "compmatters".
        If Not oPage.Page = "groups" And Not oPage.Page = "compmatters" Then Exit Sub
        If String.IsNullOrEmpty(sAction) Then Return

        If mnuItemGroup.IsOpen = True Then mnuItemGroup.IsOpen = False

        ' The action is upper-cased and trimmed, so "GroupAllFeesFor" from PromptForFeeEarner
        ' matches GROUPALLFEESFOR below.
        sAction = sAction.ToUpper.Trim
        If sAction = "BILLINFULL" Then
            Dim oSelectedItems As List(Of BillingGuideBaseItem)
            If oPage.Page = "groups" Then
                oSelectedItems = gBillingGuideOverview.SelectedItems.Cast(Of BillingGuideBaseItem).ToList
                If Not CheckPreviouslyBilled(oSelectedItems) Then Return
            ElseIf oPage.Page = "compmatters" Then
                oSelectedItems = gBillingGuideCompOverview.SelectedItems.Cast(Of BillingGuideBaseItem).ToList
                If Not CheckPreviouslyBilled(oSelectedItems) Then Return
            End If
        End If

        Dim slRecordIDs As New List(Of String)
        If sAction = "UNGROUPITEM" Or sAction = "BILLINFULL" Or sAction = "DONOTBILL" Or sAction = "EXCLUDEFROMALLBILLS" Then
            If oPage.Page = "groups" Then
                For Each oSelectedGroup As BillingGuideGroupSAM4 In gBillingGuideOverview.SelectedItems
                    slRecordIDs.Add(CType(oSelectedGroup.RecordID, String))
                Next
            End If

            If oPage.Page = "compmatters" Then
                For Each oSelectedGroup As BillingGuideGroupSAM4 In gBillingGuideCompOverview.SelectedItems
                    slRecordIDs.Add(CType(oSelectedGroup.RecordID, String))
                Next
            End If

            If slRecordIDs.Count <= 0 Then Return
        End If

        Dim oXML As New XmlDocument()
        Dim npQuery As XmlElement = oXML.CreateElement("BillingGuideGroup")
        SimpleXMLAttribute(oXML, npQuery, "DraftNo", m_oBill.DraftNo.ToString.Trim)
        SimpleXMLAttribute(oXML, npQuery, "Action", sAction)
        SimpleXMLAttribute(oXML, npQuery, "GetBillingGuide", "1")

        ' Target is sent only for the two group-all actions, where it carries the chosen outlay
        ' code or fee earner code.
        If sAction = "GROUPALLOUTLAYOFTYPE" Or sAction = "GROUPALLFEESFOR" Then
            SimpleXMLAttribute(oXML, npQuery, "Target", sTarget)
        End If

        SimpleXMLAttribute(oXML, npQuery, "Composite", m_oBill.CompositeBill.ToString)
        SimpleXMLAttribute(oXML, npQuery, "Matter", SelectedMatter.MatterCode)

        For Each sRecordID As String In slRecordIDs
            Dim oGroup As XmlElement = oXML.CreateElement("Group")
            SimpleXMLAttribute(oXML, oGroup, "RecordID", sRecordID)
            npQuery.AppendChild(oGroup)
        Next

        oXML.AppendChild(npQuery)
        Dim oParams As OleDbParameter() = {New OleDbParameter("XML", oXML.OuterXml)}
        Dim oDS As DataSet = moKHD.FillDataSet(ResCode.GetSQLStatement("UpdateBillingGuideGroupSAM4"), oParams, True)

        ' The three billing-decision actions call FetchBillingGuide with True, while grouping
        ' actions pass False.
        If sAction = "BILLINFULL" Or sAction = "DONOTBILL" Or sAction = "EXCLUDEFROMALLBILLS" Then
            FetchBillingGuide(True, oDS)
        Else
            FetchBillingGuide(False, oDS)
        End If

    End Sub

    ''' <summary>
    ''' Applies an action to the matters selected in a composite bill. The action menu is closed
    ''' before any guard, so it closes even when nothing is done. Each selected item is cast to
    ''' BillingGuideCompositeMatterSAM4, and for BILLINFULL also to BillingGuideBaseItem, so both
    ''' casts must succeed. One Matter element is sent per selected matter code.
    ''' </summary>
    Private Sub UpdateMatter(ByVal sAction As String)

        mnuCompMatterActions.IsOpen = False

        If Not CanEditBillingGuide() Then Return
        If oPage Is Nothing Then Return
        If Not oPage.Page = "compmatters" Then Return
        If Not m_oBill.CompositeBill Then Return
        If String.IsNullOrEmpty(sAction) Then Return
        If gBillingGuideCompMatters Is Nothing Then Return
        If gBillingGuideCompMatters.ItemsSource Is Nothing Then Return
        If gBillingGuideCompMatters.SelectedItems Is Nothing Then Return
        If gBillingGuideCompMatters.SelectedItems.Count <= 0 Then Return

        sAction = sAction.ToUpper
        If sAction = "BILLINFULL" Then
            Dim oSelectedItems As List(Of BillingGuideBaseItem) = gBillingGuideCompMatters.SelectedItems.Cast(Of BillingGuideBaseItem).ToList
            If Not CheckPreviouslyBilled(oSelectedItems) Then Return
        End If

        Dim slMatterCodes As New List(Of String)
        For Each oSelectedMatter As BillingGuideCompositeMatterSAM4 In gBillingGuideCompMatters.SelectedItems
            slMatterCodes.Add(oSelectedMatter.MatterCode)
        Next

        Dim oXML As New XmlDocument()
        Dim npQuery As XmlElement = oXML.CreateElement("BillingGuideMatter")
        SimpleXMLAttribute(oXML, npQuery, "DraftNo", m_oBill.DraftNo.ToString.Trim)
        SimpleXMLAttribute(oXML, npQuery, "Action", sAction)
        SimpleXMLAttribute(oXML, npQuery, "GetBillingGuide", "1")

        For Each sMatterCode As String In slMatterCodes
            Dim oMatter As XmlElement = oXML.CreateElement("Matter")
            SimpleXMLAttribute(oXML, oMatter, "MatterCode", sMatterCode)
            npQuery.AppendChild(oMatter)
        Next

        oXML.AppendChild(npQuery)
        Dim oParams As OleDbParameter() = {New OleDbParameter("XML", oXML.OuterXml)}
        Dim oDS As DataSet = moKHD.FillDataSet(ResCode.GetSQLStatement("UpdateBillingGuideMatterSAM4"), oParams, True)
        FetchBillingGuide(True, oDS)

    End Sub

    ''' <summary>
    ''' Builds a list of distinct outlay codes from the selected matter's OUTLAY groups, using a
    ''' linear search per child. The first description seen for a code is kept: children with codes
    ''' A, B, A give a list of A then B. An empty list or a cancelled picker only closes the group
    ''' menu. Otherwise the chosen code is passed to UpdateGroup.
    ''' </summary>
    Private Sub PromptForOutlay()

        If Not CanEditBillingGuide() Then Return

        Dim NewOutlayCodeList As New List(Of OutlayCodeListItem)
        If Not SelectedMatter Is Nothing Then
            For Each oChild As BillingGuideGroupSAM4 In SelectedMatter.Children
                If oChild.RecordType.ToUpper = "OUTLAY" Then
                    Dim OutlayAdded As Boolean = False
                    For Each oOutlayListItem As OutlayCodeListItem In NewOutlayCodeList
                        If oOutlayListItem.Code = oChild.OutlayCode Then
                            OutlayAdded = True
                            Exit For
                        End If
                    Next
                    If Not OutlayAdded Then
                        Dim oNewOutlayListItem As New OutlayCodeListItem
                        oNewOutlayListItem.Code = oChild.OutlayCode
                        oNewOutlayListItem.Description = oChild.OutlayDescription
                        NewOutlayCodeList.Add(oNewOutlayListItem)
                    End If
                End If
            Next
        Else
            Return
        End If

        If NewOutlayCodeList.Count <= 0 Then
            If mnuItemGroup.IsOpen = True Then mnuItemGroup.IsOpen = False
        Else
            Dim FindOutlay As New SelectOutlayTypeDialog(NewOutlayCodeList)
            FindOutlay.Owner = Window.GetWindow(Me)
            FindOutlay.ShowDialog()
            Dim oOutlayType As OutlayCodeListItem = FindOutlay.SelectedOutlayType
            If oOutlayType Is Nothing Then
                If mnuItemGroup.IsOpen = True Then mnuItemGroup.IsOpen = False
            Else
                UpdateGroup("GroupAllOutlayOfType", oOutlayType.Code)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Works like PromptForOutlay but for FEES groups, keyed on FeCode with the first FeeEarner
    ''' name kept. The picker hides its email and team columns and shows the code column. The choice
    ''' is forwarded as GroupAllFeesFor.
    ''' </summary>
    Private Sub PromptForFeeEarner()

        If Not CanEditBillingGuide() Then Exit Sub

        Dim FeeEarnerList As New List(Of HandlerListItem)
        If Not SelectedMatter Is Nothing Then
            For Each oChild As BillingGuideGroupSAM4 In SelectedMatter.Children
                If oChild.RecordType.ToUpper = "FEES" Then
                    Dim bAdded As Boolean = False
                    For Each oFeeEarner As HandlerListItem In FeeEarnerList
                        If oFeeEarner.Code = oChild.FeCode Then
                            bAdded = True
                            Exit For
                        End If
                    Next
                    If Not bAdded Then
                        Dim oFeeEarner As New HandlerListItem
                        oFeeEarner.Code = oChild.FeCode
                        oFeeEarner.Name = oChild.FeeEarner
                        FeeEarnerList.Add(oFeeEarner)
                    End If
                End If
            Next
        Else
            Return
        End If

        If FeeEarnerList.Count <= 0 Then
            If mnuItemGroup.IsOpen = True Then mnuItemGroup.IsOpen = False
        Else
            Dim FindFE As New FeeEarnerPickerDialog(FeeEarnerList)
            FindFE.colEmail.Visible = False
            FindFE.colTeam.Visible = False
            FindFE.colCode.Visible = True
            FindFE.Owner = Window.GetWindow(Me)
            FindFE.ShowDialog()
            Dim oFe As HandlerListItem = FindFE.SelectedFeeEarner
            If oFe Is Nothing Then
                If mnuItemGroup.IsOpen = True Then mnuItemGroup.IsOpen = False
            Else
                UpdateGroup("GroupAllFeesFor", oFe.Code)
            End If
        End If

    End Sub

#Region "Layout Management"

    ''' <summary>
    ''' Debounces layout saving. Each call throws away any running timer and starts a fresh
    ''' one-second timer, so a burst of calls produces one save, one second after the last call.
    ''' Because Tick is wired with a Handles clause, assigning the new Timer to timerSave is what
    ''' connects timerSave_Tick to it.
    ''' </summary>
    Private Sub TrySaveLayout()
        If Not timerSave Is Nothing Then
            timerSave.Stop()
            timerSave.Dispose()
            timerSave = Nothing
        End If
        timerSave = New Forms.Timer()
        timerSave.Interval = 1000
        timerSave.Start()
    End Sub

    ''' <summary>
    ''' The timer is stopped, disposed and cleared before saving, so each timer saves at most once.
    ''' A later TrySaveLayout call then starts from an empty field.
    ''' </summary>
    Private Sub timerSave_Tick(sender As Object, e As EventArgs) Handles timerSave.Tick
        timerSave.Stop()
        timerSave.Dispose()
        timerSave = Nothing
        SaveLayouts()
    End Sub

    ''' <summary>
    ''' Restores each registered control's layout and skips Nothing entries. LoadLayout catches its
    ''' own exceptions, so one failing control does not stop the rest from loading.
    ''' </summary>
    Private Sub FetchLayouts()
        If lControls Is Nothing Then Return
        For Each oControl As Object In lControls
            If oControl Is Nothing Then Continue For
            LoadLayout(oControl)
        Next
    End Sub

    Private Sub SaveLayouts()
        If lControls Is Nothing Then Return
        For Each oControl As Object In lControls
            If oControl Is Nothing Then Continue For
            SaveLayout(oControl)
        Next
    End Sub

    ''' <summary>
    ''' oControl is late-bound, so Name, RestoreLayoutFromStream and UpdateLayout are resolved at
    ''' run time and must exist on the passed object. Settings are looked up by current handler,
    ''' control name and this window's Name. A missing table or row, or an empty value, leaves the
    ''' control's current layout as it is. Any exception is logged and swallowed.
    ''' </summary>
    Private Sub LoadLayout(ByRef oControl As Object)
        Try
            Dim oData As DataSet = _
                DBCode.FillDataSetWithoutTransactionStayConnected("GetHandlerControlSettings", _
                                                                  {CurrentUser.msCurrentHandler, _
                                                                   CType(oControl.Name, String), _
                                                                   Name})
            If oData Is Nothing Then Return
            If oData.Tables Is Nothing Then Return
            If oData.Tables.Count <= 0 Then Return
            If oData.Tables(0) Is Nothing Then Return
            If oData.Tables(0).Rows Is Nothing Then Return
            If oData.Tables(0).Rows.Count <= 0 Then Return
            If oData.Tables(0).Rows(0) Is Nothing Then Return

            Dim sIn As String = oData.Tables(0).Rows(0).Item("ControlSettings").ToString
            If String.IsNullOrEmpty(sIn) Then Return
            ' Any filter is stripped from the saved layout text before it is applied.
            sIn = ClearFilterFromData(sIn)

            Dim ms As New IO.MemoryStream()
            ' StreamWriter writes the text into the memory stream as UTF-8. Flush is needed so the
            ' bytes actually reach the stream before it is read.
            Dim writer As New IO.StreamWriter(ms)
            writer.Write(sIn)
            writer.Flush()
            ' After writing, the stream position sits at the end, so it must be rewound or the
            ' restore would read nothing.
            ms.Seek(0, IO.SeekOrigin.Begin)

            oControl.RestoreLayoutFromStream(ms)

            oControl.UpdateLayout()
            writer.Dispose()
            ms.Dispose()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

End Class
