' Collects advanced document-search criteria and turns them into two forms: an XML description of
' every field and a boolean query string made of "and"-joined "(Field contains (value))" clauses.
' The query is run against the included dtSearch indexes, or through a local stored-procedure
' route, or through a database search when no index is included, and the result is passed to the
' case documents page. Searches and word-list lookups are deferred through one-shot Windows Forms
' timers that are discarded on tick, so a timer field that is Nothing means nothing is pending.
' The mbLoading flag is raised while code writes into controls, which keeps the text-changed
' handler from opening the suggestion popup.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Scheduler

Public Class AdvancedDocumentSearchPanel
    Inherits UserControl

    ''' <summary>
    ''' True while code is filling or clearing controls; txtSearch_TextChanged checks it and closes
    ''' the suggestion popup instead of arming a lookup.
    ''' </summary>
    Private mbLoading As Boolean = False
    ''' <summary>
    ''' Set when the mouse moves over the suggestion list and reset each time the list is refilled.
    ''' </summary>
    Private mbMouseHasBeenOverPopup As Boolean
    ''' <summary>
    ''' One-shot deferral for the search. PerformSearch replaces it, and its tick handler stops it
    ''' and sets it to Nothing before doing any work; txtSearch_TextChanged reads a non-Nothing
    ''' value as a search in flight.
    ''' </summary>
    Private WithEvents dtPerformSearch As System.Windows.Forms.Timer
    ''' <summary>
    ''' One-shot deferral for filling the suggestion popup. Every keystroke and every Enter discards
    ''' any pending instance, so only the last arming fires.
    ''' </summary>
    Private WithEvents dtGetWordList As System.Windows.Forms.Timer

    Public Event DoAdvancedSearch(ByVal oXML As System.Xml.XmlDocument)
    ''' <summary>
    ''' Passed ByRef so a handler can set bCan to False and veto the popup while this panel is
    ''' collapsed.
    ''' </summary>
    Public Event CanShowWordList(ByRef bCan As Boolean)
    ''' <summary>
    ''' mbLoading is not raised here, so the assignment goes through txtSearch_TextChanged and can
    ''' arm the word-list timer when the text is non-blank and has no "*".
    ''' </summary>
    Public Sub SetText(ByVal sText As String)
        txtSearch.Text = sText
    End Sub
    ''' <summary>
    ''' Binds the handler, department, class and type lookups, decides whether the handler and
    ''' department pickers are shown, and resets the fields. btnOk is enabled on every exit path,
    ''' including when the class list fails to load.
    ''' </summary>
    Public Sub LoadData()
        mbLoading = True
        cmHandler.ItemsSource = HandlerListItem.GetActiveHandlers(False)
        cmDepartment.ItemsSource = DepartmentItem.GetActiveDepartments()
        lblDepartment.Visibility = Visibility.Visible
        cmDepartment.Visibility = Visibility.Visible
        lblHandler.Visibility = Visibility.Visible
        cmHandler.Visibility = Visibility.Visible
        ' The pickers stay visible only when no index has Include = 1. A single included index
        ' collapses all four controls, and the loop stops at the first one it finds.
        For Each oLocal As DTSearchIndex In Globals.EvlavelDTSearchIndices
            If oLocal.Include = 1 Then
                lblDepartment.Visibility = Visibility.Collapsed
                cmDepartment.Visibility = Visibility.Collapsed
                lblHandler.Visibility = Visibility.Collapsed
                cmHandler.Visibility = Visibility.Collapsed
                Exit For
            End If
        Next
        'get data

        Dim oDocClassData As System.Data.DataSet = Nothing
        ' If the class list cannot be read or has no tables, the method returns before the lookups
        ' are bound, but btnOk is still enabled and loading still ends.
        Try
            oDocClassData = DBCode.FillDataSetWithoutTransactionStayConnected("ListDocumentClasses")
        Catch
            btnOk.SetEnabled(True)
            mbLoading = False
            Exit Sub
        End Try
        If oDocClassData IsNot Nothing Then
            If oDocClassData.Tables.Count = 0 Then
                oDocClassData.Dispose()
                oDocClassData = Nothing
                btnOk.SetEnabled(True)
                mbLoading = False
                Exit Sub
            End If
            ' Only the first table is bound. ClassCode becomes EditValue, which PerformSearch
            ' matches exactly, and ClassDescription is the text shown.
            oDocClass.ItemsSource = oDocClassData.Tables(0)

            oDocClass.DisplayMember = "ClassDescription"
            oDocClass.ValueMember = "ClassCode"
            ' DisplayType serves as both the shown text and the value, so oDocType.EditValue later
            ' holds the display string rather than a code.
            oDocType.ItemsSource = DocumentTypeItem.ListDisplayTypesForSelection()
            oDocType.DisplayMember = "DisplayType"
            oDocType.ValueMember = "DisplayType"
            btnOk.SetEnabled(True)
            ' Runs after the lookups are bound so the cleared selections and the client/matter
            ' defaults apply to the freshly loaded lists.
            ClearAllControls()

            mbLoading = False

        Else
            btnOk.SetEnabled(True)
            mbLoading = False
        End If
    End Sub

    ''' <summary>
    ''' Cancel does not close anything; it resets every field to the current matter's defaults and
    ''' returns focus to the main box.
    ''' </summary>
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ClearAllControls()
        txtSearch.Focus()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        PerformSearch()
    End Sub
    ''' <summary>
    ''' Restarts the 100 ms timer instead of searching at once. Repeated calls inside that window
    ''' therefore collapse into a single search, and the caller's event handler returns before the
    ''' work starts.
    ''' </summary>
    Public Sub PerformSearch()
        If dtPerformSearch IsNot Nothing Then
            dtPerformSearch.Stop()
            dtPerformSearch.Enabled = False
            dtPerformSearch = Nothing
        End If

        dtPerformSearch = New System.Windows.Forms.Timer
        dtPerformSearch.Interval = 100
        dtPerformSearch.Enabled = True

    End Sub

    ''' <summary>
    ''' Clears every criterion except the main search text and the client/matter fields. mbLoading
    ''' is dropped back to False on return, even when the caller had already raised it.
    ''' </summary>
    Private Sub ClearAdvancedControls()
        mbLoading = True
        txtDocument.Text = ""
        txtTrackReference.Text = ""
        ' An empty EditValue is what PerformSearch treats as "no class" or "no type", so both the
        ' value and the shown text are blanked.
        oDocClass.EditValue = ""
        oDocClass.DisplayValue = ""
        oDocClass.ToolTip = ""
        oDocType.EditValue = ""
        oDocType.DisplayValue = ""
        oDocType.ToolTip = ""
        txtDate.ClearRange()
        txtCreated.ClearRange()
        txtModified.ClearRange()
        txtAccessed.ClearRange()
        txtOldRef.Text = ""
        txtYourRef.Text = ""
        txtUser1.Text = ""
        txtUser2.Text = ""
        txtUser3.Text = ""
        txtFromAddress.Text = ""
        txtToAddress.Text = ""
        ' An index of -1 leaves SelectedItem as Nothing, which makes PerformSearch write empty
        ' code attributes and add no handler or department clause.
        cmHandler.SelectedIndex = -1
        cmDepartment.SelectedIndex = -1
        mbLoading = False
    End Sub
    Public Sub ClearAllControls()
        mbLoading = True
        ClearAdvancedControls()
        ' This runs after ClearAdvancedControls has reset mbLoading. Because the text is empty,
        ' txtSearch_TextChanged still closes the popup rather than arming a lookup.
        txtSearch.Text = ""
        ' The current matter supplies defaults. Tag holds the code and Text holds the name, and
        ' PerformSearch prefers the code whenever Tag is not empty.
        txtClientname.Text = oMainWindow.moCurrentMatter.ClientName
        txtClientname.Tag = oMainWindow.moCurrentMatter.ClientCode
        txtClientname.ToolTip = oMainWindow.moCurrentMatter.ClientCode & " - " & oMainWindow.moCurrentMatter.ClientName
        txtMatterdescription.Text = oMainWindow.moCurrentMatter.MatterDescription
        txtMatterdescription.Tag = oMainWindow.moCurrentMatter.MatterCode
        txtMatterdescription.ToolTip = oMainWindow.moCurrentMatter.MatterCode & " - " & oMainWindow.moCurrentMatter.MatterDescription

        mbLoading = False
    End Sub

    ''' <summary>
    ''' Shared KeyUp handler for every input. Enter starts a search from any field. F4 in the main
    ''' box only opens suggestions, after 1 ms instead of 500 ms, and only under the same non-blank,
    ''' no-wildcard rule as typing.
    ''' </summary>
    Private Sub CheckForEnter(sender As Object, e As KeyEventArgs) Handles txtSearch.KeyUp, txtTrackReference.KeyUp, txtYourRef.KeyUp, txtUser3.KeyUp, txtUser2.KeyUp, txtUser1.KeyUp, txtToAddress.KeyUp, txtOldRef.KeyUp, txtMatterdescription.KeyUp, txtFromAddress.KeyUp, txtDocument.KeyUp, txtDate.KeyUp, txtAccessed.KeyUp, txtCreated.KeyUp, txtClientname.KeyUp, oDocType.KeyUp, oDocClass.KeyUp, cmHandler.KeyUp, cmDepartment.KeyUp, txtModified.KeyUp
        If e.Key = Key.Enter Or e.Key = Key.Return Then
            FWDoEvents()
            ' Cancels a pending word-list lookup so the popup cannot open over the results of the
            ' search that follows.
            If dtGetWordList IsNot Nothing Then
                dtGetWordList.Stop()
                dtGetWordList.Enabled = False
                dtGetWordList = Nothing
            End If
            PerformSearch()
        End If
        If sender Is txtSearch AndAlso e.Key = Key.F4 Then
            If dtGetWordList IsNot Nothing Then
                dtGetWordList.Stop()
                dtGetWordList.Enabled = False
                dtGetWordList = Nothing
            End If
            ' Text such as "cont*" is skipped because the lookup appends its own "*" to the typed
            ' text.
            If txtSearch.Text.Trim() <> "" AndAlso txtSearch.Text.IndexOf("*") <= -1 Then

                dtGetWordList = New System.Windows.Forms.Timer
                dtGetWordList.Interval = 1
                dtGetWordList.Enabled = True
            End If
            Exit Sub

        End If

    End Sub

    ''' <summary>
    ''' Builds the criteria XML and the query string field by field, then picks one of three search
    ''' routes. The timer is nulled first so that later text changes can arm the word list again.
    ''' </summary>
    Private Sub dtPerformSearch_Tick(sender As Object, e As EventArgs) Handles dtPerformSearch.Tick
        dtPerformSearch.Stop()
        dtPerformSearch.Enabled = False
        dtPerformSearch = Nothing
        txtSearch.Focus()

        FWDoEvents()

        Call BusyOrNot.SetBusy()


        Dim xDoc As New System.Xml.XmlDocument
        Dim xRoot As Xml.XmlElement
        Dim xNode As Xml.XmlElement
        Dim xAttr As Xml.XmlAttribute

        'Provides the query that will be passed to dtsearch. We don't support OR searches so should ensure the query
        'passed is in the format ((x) AND (y)).
        xRoot = xDoc.CreateElement("documentsearch")
        xDoc.AppendChild(xRoot)

        ' The result depends on order. Each index with LocalDTSearch set overwrites the flag, and
        ' the flag is True only if exactly one index has been counted as included up to that
        ' point. For example, [A included, local set] gives True; [A included, B included and
        ' local set] gives False; [A included, B not included but local set] gives True.
        Dim bUsesLocalDTSearch As Boolean = False
        Dim iNoIndexesIncluded As Integer = 0
        For Each oIndex As DTSearchIndex In EvlavelDTSearchIndices
            If oIndex.Include = 1 Then
                iNoIndexesIncluded = iNoIndexesIncluded + 1
            End If
            If String.IsNullOrEmpty(oIndex.LocalDTSearch) = False Then
                If iNoIndexesIncluded = 1 Then
                    bUsesLocalDTSearch = True

                Else
                    bUsesLocalDTSearch = False
                End If

            End If
        Next


        'the top level search containing the search for the first value, the search excluding the near1 & near2 words and the search within the document name

        xNode = xDoc.CreateElement("search")
        ' "text" keeps the raw input. "sqltext" starts with the same value and is overwritten
        ' further down with the quoted, AND-joined term list.
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("text")
        xAttr.Value = txtSearch.Text
        xNode.Attributes.SetNamedItem(xAttr)

        Dim xSqlAttr As Xml.XmlAttribute = xDoc.CreateAttribute("sqltext")
        xSqlAttr.Value = txtSearch.Text
        xNode.Attributes.SetNamedItem(xSqlAttr)

        ' Body and diary-text searching are always sent as "False" from this panel.
        xAttr = xDoc.CreateAttribute("searchbody")
        xAttr.Value = "False"
        xNode.Attributes.SetNamedItem(xAttr)
        xAttr = xDoc.CreateAttribute("searchdiarytext")
        xAttr.Value = "False"
        xNode.Attributes.SetNamedItem(xAttr)
        Dim asElement As List(Of String) = Globals.SplitSearchStrings(txtSearch.Text)
        If asElement IsNot Nothing Then
            ' The proximity attributes are written only for exactly three parts whose middle part
            ' begins with "w/". For example, ["contract","w/5","breach"] gives near1 "contract",
            ' near2 "breach" and wordsbetween "5".
            If asElement.Count = 3 Then
                Dim sNear1 = asElement.Item(0)
                Dim sNear2 = asElement.Item(2)

                Dim sJoinWord = asElement.Item(1)

                If sJoinWord.ToLower.IndexOf("w/") = 0 Then
                    Dim iWordCount As Integer = -1
                    Try
                        ' A non-numeric suffix throws and leaves -1, so no proximity attributes
                        ' are written. "w/0" passes, giving 0, but a negative count such as "w/-3"
                        ' is dropped.
                        iWordCount = CInt(sJoinWord.Substring(2))
                    Catch

                    End Try
                    If iWordCount > -1 Then
                        xAttr = xDoc.CreateAttribute("near1")
                        xAttr.Value = sNear1
                        xNode.Attributes.SetNamedItem(xAttr)

                        xAttr = xDoc.CreateAttribute("near2")
                        xAttr.Value = sNear2
                        xNode.Attributes.SetNamedItem(xAttr)

                        xAttr = xDoc.CreateAttribute("wordsbetween")
                        xAttr.Value = iWordCount.ToString
                        xNode.Attributes.SetNamedItem(xAttr)
                    End If
                End If
            End If
        End If

        ' For the parts ["a","big cat"] this produces the query "((a) and (big cat))" and the
        ' content list "\"a*\" AND \"big cat\"". In the proximity case "w/5" is also ANDed in as
        ' an ordinary term.
        Dim sQuery As String = ""  'contains the full query to include the name and within the doc
        Dim sTextListSql As String = ""   'contains the words to search within the document
        If asElement IsNot Nothing Then
            If asElement.Count > 0 Then
                Dim sReturn As String = "("
                Dim sContentReturn As String = ""
                For Each sWord As String In asElement
                    If sReturn <> "(" Then
                        sReturn = sReturn & " and "
                    End If
                    If sContentReturn <> "" Then
                        sContentReturn = sContentReturn & " AND "
                    End If
                    sReturn = sReturn & "(" & sWord & ")"
                    ' A part containing a space is quoted as an exact phrase. A single word gets a
                    ' trailing "*" so that it matches as a prefix.
                    If sWord.IndexOf(" ") > -1 Then
                        sContentReturn = sContentReturn & """" & sWord & """"
                    Else
                        sContentReturn = sContentReturn & """" & sWord & "*"""

                    End If

                Next
                sReturn = sReturn & ")"
                If sQuery <> "" Then
                    sQuery = sQuery & " and "
                End If
                sQuery = sQuery & sReturn
                sTextListSql = sContentReturn

            End If
        End If
        ' Left empty when the split returns Nothing or no parts.
        xSqlAttr.Value = sTextListSql


        xNode = xDoc.CreateElement("client")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("code")
        xAttr.Value = txtClientname.Tag
        xNode.Attributes.SetNamedItem(xAttr)
        xAttr = xDoc.CreateAttribute("name")
        xAttr.Value = txtClientname.Text
        xNode.Attributes.SetNamedItem(xAttr)

        ' The code is preferred, giving "((ClientCode contains (C1)))". The trimmed name is used
        ' only when Tag is empty, giving a ClientDescription clause.
        If txtClientname.Tag <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery + "((ClientCode contains (" + txtClientname.Tag + ")))"
        ElseIf txtClientname.Text.Trim() <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((ClientDescription contains (" & txtClientname.Text.Trim() & ")))"
        End If
        xNode = xDoc.CreateElement("matter")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("code")
        xAttr.Value = txtMatterdescription.Tag
        xNode.Attributes.SetNamedItem(xAttr)
        xAttr = xDoc.CreateAttribute("description")
        xAttr.Value = txtMatterdescription.Text
        xNode.Attributes.SetNamedItem(xAttr)

        ' Same rule as the client: the matter code in Tag first, otherwise the trimmed
        ' description.
        If txtMatterdescription.Tag <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery + "((MatterCode contains (" + txtMatterdescription.Tag + ")))"
        ElseIf txtMatterdescription.Text.Trim() <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((MatterDescription contains (" & txtMatterdescription.Text.Trim() & ")))"
        End If


        xNode = xDoc.CreateElement("filename")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("text")
        xAttr.Value = txtDocument.Text
        xNode.Attributes.SetNamedItem(xAttr)
        ' Each free-text field below follows one pattern: the XML node keeps the raw text, and a
        ' clause on the trimmed text is ANDed on only when the trimmed text is not blank.
        If txtDocument.Text.ToString.Trim <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((DocumentDisplayName contains (" & txtDocument.Text.ToString.Trim & ")))"
        End If

        xNode = xDoc.CreateElement("trackreference")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("text")
        xAttr.Value = txtTrackReference.Text
        xNode.Attributes.SetNamedItem(xAttr)
        If txtTrackReference.Text.ToString.Trim <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((TrackReference contains (" & txtTrackReference.Text.ToString.Trim & ")))"
        End If

        Dim oSelectedHandler As HandlerListItem = Nothing
        ' TryCast yields Nothing for any item that is not a HandlerListItem, which is then treated
        ' the same as no selection.
        If cmHandler.SelectedItem IsNot Nothing Then oSelectedHandler = TryCast(cmHandler.SelectedItem, HandlerListItem)
        xNode = xDoc.CreateElement("handler")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("code")
        If oSelectedHandler Is Nothing Then
            xAttr.Value = ""
        Else
            xAttr.Value = oSelectedHandler.Code
        End If
        xNode.Attributes.SetNamedItem(xAttr)
        xAttr = xDoc.CreateAttribute("name")
        If oSelectedHandler Is Nothing Then
            xAttr.Value = ""
        Else
            xAttr.Value = oSelectedHandler.Name
        End If
        xNode.Attributes.SetNamedItem(xAttr)
        ' The XML always gets a handler node, but a clause is added only for a selected handler
        ' whose code is not empty.
        If oSelectedHandler IsNot Nothing AndAlso oSelectedHandler.Code <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((Handler contains (" & oSelectedHandler.Code & ")))"
        End If

        Dim oSelectedDepartment As DepartmentItem = Nothing
        If cmDepartment.SelectedItem IsNot Nothing Then oSelectedDepartment = TryCast(cmDepartment.SelectedItem, DepartmentItem)


        xNode = xDoc.CreateElement("department")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("code")
        If oSelectedDepartment Is Nothing Then
            xAttr.Value = ""
        Else
            xAttr.Value = oSelectedDepartment.Code
        End If
        xNode.Attributes.SetNamedItem(xAttr)
        xAttr = xDoc.CreateAttribute("description")
        If oSelectedDepartment Is Nothing Then
            xAttr.Value = ""
        Else
            xAttr.Value = oSelectedDepartment.Description
        End If
        xNode.Attributes.SetNamedItem(xAttr)
        ' Same rule as the handler: the clause is added only when a department is selected and its
        ' code is not empty.
        If oSelectedDepartment IsNot Nothing AndAlso oSelectedDepartment.Code <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((Department contains (" & oSelectedDepartment.Code & ")))"
        End If


        xNode = xDoc.CreateElement("documentclass")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("code")
        xAttr.Value = oDocClass.EditValue
        xNode.Attributes.SetNamedItem(xAttr)
        xAttr = xDoc.CreateAttribute("description")
        xAttr.Value = oDocClass.DisplayValue
        xNode.Attributes.SetNamedItem(xAttr)

        ' A class picked from the list is matched by its code. Otherwise, typed text is matched
        ' against the description as a prefix, so "Corr" becomes "(Corr*)".
        If oDocClass.EditValue <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((DocumentClass contains (" & oDocClass.EditValue & ")))"

        Else
            If oDocClass.DisplayValue.Trim <> "" Then
                If sQuery <> "" Then
                    sQuery = sQuery & " and "
                End If
                sQuery = sQuery & "((DocumentClassDescription contains (" & oDocClass.DisplayValue.Trim & "*)))"

            End If
        End If

        xNode = xDoc.CreateElement("documenttype")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("displaytype")
        xAttr.Value = oDocType.EditValue
        xNode.Attributes.SetNamedItem(xAttr)
        ' The extensions are ORed inside one extra parenthesis so that the group binds as a single
        ' AND term. For ["doc","docx"] the query gains " and ((DocumentType contains(doc)) or
        ' (DocumentType contains(docx)))" and typelist becomes "'doc', 'docx'". A type with no
        ' extensions adds nothing.
        If oDocType.EditValue <> "" Then
            Dim oDocTypeItem As DocumentTypeItem = Nothing
            ' The implicit conversion throws if the selected item is not a DocumentTypeItem; the
            ' Catch leaves it as Nothing so the type filter is skipped.
            Try
                oDocTypeItem = oDocType.SelectedItem
            Catch
            End Try
            If oDocTypeItem IsNot Nothing AndAlso oDocTypeItem.Extensions.Count > 0 Then
                Dim sTypeSearch As String = ""
                Dim sTypeDisplayString As String = ""
                If sQuery <> "" Then
                    sQuery = sQuery & " and ("
                Else
                    sQuery = "("
                End If
                For Each s As String In oDocTypeItem.Extensions
                    If sTypeSearch <> "" Then
                        sTypeSearch = sTypeSearch & " or "
                    End If
                    sTypeSearch = sTypeSearch & "(DocumentType contains(" & s & "))"

                    If sTypeDisplayString <> "" Then
                        sTypeDisplayString = sTypeDisplayString & ", "
                    End If
                    sTypeDisplayString = sTypeDisplayString & "'" & s & "'"
                Next
                sQuery = sQuery & sTypeSearch & ")"
                xAttr = xDoc.CreateAttribute("typelist")
                xAttr.Value = sTypeDisplayString
                xNode.Attributes.SetNamedItem(xAttr)

            End If
        End If

        ' Four date ranges follow, each mapped to its own field: date to CreationDate, created to
        ' DocumentCreateDate, modified to DocumentModifyDate and accessed to DocumentAccessDate.
        ' The XML always records from/to as yyyy-MM-dd, and a clause is added only when
        ' GetDTSearchDateRange gives a non-empty string.
        xNode = xDoc.CreateElement("date")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("from")
        xAttr.Value = Format(txtDate.FromDate, "yyyy-MM-dd")
        xNode.Attributes.SetNamedItem(xAttr)
        xAttr = xDoc.CreateAttribute("to")
        xAttr.Value = Format(txtDate.ToDate, "yyyy-MM-dd")
        xNode.Attributes.SetNamedItem(xAttr)
        Dim sSearchDateString As String = txtDate.GetDTSearchDateRange.ToString
        If sSearchDateString <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((CreationDate contains (" & sSearchDateString & ")))"
        End If

        xNode = xDoc.CreateElement("createddate")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("from")
        xAttr.Value = Format(txtCreated.FromDate, "yyyy-MM-dd")
        xNode.Attributes.SetNamedItem(xAttr)
        xAttr = xDoc.CreateAttribute("to")
        xAttr.Value = Format(txtCreated.ToDate, "yyyy-MM-dd")
        xNode.Attributes.SetNamedItem(xAttr)

        sSearchDateString = txtCreated.GetDTSearchDateRange.ToString
        If sSearchDateString <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((DocumentCreateDate contains (" & sSearchDateString & ")))"
        End If

        xNode = xDoc.CreateElement("modifieddate")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("from")
        xAttr.Value = Format(txtModified.FromDate, "yyyy-MM-dd")
        xNode.Attributes.SetNamedItem(xAttr)
        xAttr = xDoc.CreateAttribute("to")
        xAttr.Value = Format(txtModified.ToDate, "yyyy-MM-dd")
        xNode.Attributes.SetNamedItem(xAttr)

        sSearchDateString = txtModified.GetDTSearchDateRange.ToString
        If sSearchDateString <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If

            sQuery = sQuery & "((DocumentModifyDate contains (" & sSearchDateString & ")))"
        End If


        xNode = xDoc.CreateElement("accesseddate")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("from")
        xAttr.Value = Format(txtAccessed.FromDate, "yyyy-MM-dd")
        xNode.Attributes.SetNamedItem(xAttr)
        xAttr = xDoc.CreateAttribute("to")
        xAttr.Value = Format(txtAccessed.ToDate, "yyyy-MM-dd")
        xNode.Attributes.SetNamedItem(xAttr)

        sSearchDateString = txtAccessed.GetDTSearchDateRange.ToString
        If sSearchDateString <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If

            sQuery = sQuery & "((DocumentAccessDate contains (" & sSearchDateString & ")))"
        End If


        xNode = xDoc.CreateElement("oldref")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("text")
        xAttr.Value = txtOldRef.Text
        xNode.Attributes.SetNamedItem(xAttr)
        If txtOldRef.Text.ToString.Trim <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((OldRef contains (" & txtOldRef.Text.ToString.Trim & ")))"
        End If


        xNode = xDoc.CreateElement("yourref")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("text")
        xAttr.Value = txtYourRef.Text
        xNode.Attributes.SetNamedItem(xAttr)
        If txtYourRef.Text.ToString.Trim <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((YourRef contains (" & txtYourRef.Text.ToString.Trim & ")))"
        End If

        xNode = xDoc.CreateElement("user1")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("text")
        xAttr.Value = txtUser1.Text
        xNode.Attributes.SetNamedItem(xAttr)
        If txtUser1.Text.ToString.Trim <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((User1 contains (" & txtUser1.Text.ToString.Trim & ")))"
        End If

        xNode = xDoc.CreateElement("user2")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("text")
        xAttr.Value = txtUser2.Text
        xNode.Attributes.SetNamedItem(xAttr)
        If txtUser2.Text.ToString.Trim <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((User2 contains (" & txtUser2.Text.ToString.Trim & ")))"
        End If

        xNode = xDoc.CreateElement("user3")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("text")
        xAttr.Value = txtUser3.Text
        xNode.Attributes.SetNamedItem(xAttr)
        If txtUser3.Text.ToString.Trim <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((User3 contains (" & txtUser3.Text.ToString.Trim & ")))"
        End If


        xNode = xDoc.CreateElement("emailfrom")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("text")
        xAttr.Value = txtFromAddress.Text
        xNode.Attributes.SetNamedItem(xAttr)
        If txtFromAddress.Text.ToString.Trim <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            ' The address is wrapped in "*" on both sides, so any address containing the typed
            ' text matches; the To address below is treated the same way.
            sQuery = sQuery & "((EmailFrom contains (*" & txtFromAddress.Text.ToString.Trim & "*)))"
        End If

        xNode = xDoc.CreateElement("emailto")
        xRoot.AppendChild(xNode)
        xAttr = xDoc.CreateAttribute("text")
        xAttr.Value = txtToAddress.Text
        xNode.Attributes.SetNamedItem(xAttr)
        If txtToAddress.Text.ToString.Trim <> "" Then
            If sQuery <> "" Then
                sQuery = sQuery & " and "
            End If
            sQuery = sQuery & "((EmailTo contains (*" & txtToAddress.Text.ToString.Trim & "*)))"
        End If

        Dim sResult As String = ""
        ' Routing: included indexes without the local flag go to KHDTSearch; the local flag goes
        ' through the GetLocalDTSearch procedure; no included index sends the criteria XML to the
        ' database search instead of the query string.
        If iNoIndexesIncluded > 0 Then
            If Not bUsesLocalDTSearch Then
                Dim oSearch As KHDTSearch.DocumentSearch
                oSearch = New KHDTSearch.DocumentSearch
                ' Every included index is added to a single search, and results are capped at 100.
                For Each oIndex As DTSearchIndex In EvlavelDTSearchIndices
                    If oIndex.Include = 1 Then
                        oSearch.AddIndex(oIndex.IndexPath)
                    End If
                Next
                sResult = oSearch.Search(sQuery, 100)
                Dim bMaxResultsExceeded As Boolean = oSearch.MaxResultsExceeded
                oSearch = Nothing
            Else
                'need to iterate the local index list to create the command + two data columns


                Dim sLocalDTSearchPath As String = ""
                Dim sLocalTextSearchPath As String = ""
                ' When several indexes are included, the paths of the last one win.
                For Each oIndex As DTSearchIndex In EvlavelDTSearchIndices
                    If oIndex.Include = 1 Then
                        sLocalDTSearchPath = oIndex.LocalIndexPath
                        sLocalTextSearchPath = oIndex.LocalDTSearch
                    End If
                Next
                ' The three calls share a procedure and differ in their final argument. Call 1
                ' passes the index path and the query, call 2 passes the text-search path, and
                ' call 3, further down, reads the result row.
                DBCode.ExecuteNonQueryStayConnected("GetLocalDTSearch", CurrentUser.msCurrentHandler, sLocalDTSearchPath, "", sQuery, 100, 1, 1)
                DBCode.ExecuteNonQueryStayConnected("GetLocalDTSearch", CurrentUser.msCurrentHandler, "", sLocalTextSearchPath, "", 100, 1, 2)
                Dim oResultSet As System.Data.DataSet = Nothing

                Try
                    ' A failed read is swallowed and leaves sResult blank, which is then reported
                    ' as no results.
                    oResultSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetLocalDTSearch", CurrentUser.msCurrentHandler, "", "", "", 100, 1, 4)
                Catch
                End Try
                If oResultSet IsNot Nothing Then
                    If oResultSet.Tables.Count > 0 Then
                        If oResultSet.Tables(0).Rows.Count > 0 Then
                            ' Only the first row of the first table is read. Its Result column
                            ' holds the XML text that is parsed below.
                            sResult = oResultSet.Tables(0).Rows(0).Item("Result")

                            Dim bAns As Boolean
                            If Not IsDBNull(oResultSet.Tables(0).Rows(0).Item("MaxResultExceeded")) Then
                                bAns = oResultSet.Tables(0).Rows(0).Item("MaxResultExceeded")
                            End If

                        End If

                    End If
                    Try
                        oResultSet.Dispose()
                    Catch

                    End Try
                    oResultSet = Nothing
                End If
            End If
            'If the result is blank, then there are no results.
            If sResult.ToString = "" Then
                Dim omainform = oMainWindow.MainCenterForm.GetCaseDocumentsPageNoRemove
                omainform.AdvancedSearcher_DoAdvancedSearch(Nothing, True)
                Dim oChoices As New List(Of String)
                oChoices.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Dim iChoice As Integer
                iChoice = ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("NoResults"), ResCode.GetResourceString("NoResultsHeader"), MessageDialog.IconType.Information, oChoices, Nothing, 1)
                Exit Sub
            End If
            Dim gotXML As New System.Xml.XmlDocument
            Try
                ' A result that is not well-formed XML is handled exactly like an empty result:
                ' the page is cleared and "no results" is shown.
                gotXML.LoadXml(sResult)
            Catch
                Dim omainform = oMainWindow.MainCenterForm.GetCaseDocumentsPageNoRemove
                omainform.AdvancedSearcher_DoAdvancedSearch(Nothing, True)
                gotXML = Nothing
                Dim oChoices As New List(Of String)
                oChoices.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                Dim iChoice As Integer
                iChoice = ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("NoResults"), ResCode.GetResourceString("NoResultsHeader"), MessageDialog.IconType.Information, oChoices, Nothing, 1)

                Exit Sub
            End Try

            Dim omainform1 = oMainWindow.MainCenterForm.GetCaseDocumentsPageNoRemove
            ' The index routes pass True with the parsed XML; the database route below passes
            ' False.
            omainform1.AdvancedSearcher_DoAdvancedSearch(gotXML, True)

        Else
            'there are no included indexes, so we need to send the select statement instead of an xml document
            Dim bMaxResultsExceeded As Boolean = False
            Dim omainform1 = oMainWindow.MainCenterForm.GetCaseDocumentsPageNoRemove

            ' The criteria XML is passed whole, and the QueryTooLong message appears only when the
            ' call leaves bMaxResultsExceeded True.
            omainform1.AdvancedSearcher_DoAdvancedSearch(DocumentListItem.DocumentSearchAsDTSearchResult(xDoc.InnerXml, bMaxResultsExceeded), False)
            If bMaxResultsExceeded Then
                Dim oChoices As New List(Of String)
                oChoices.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("QueryTooLong"), ResCode.GetResourceString("QueryTooLongHeader"), MessageDialog.IconType.Exclamation, oChoices, Nothing, 1)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Debounces typing. Each change discards the pending lookup and starts a new 500 ms timer, so
    ''' typing "cont" quickly triggers one lookup 500 ms after the last key.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        If dtGetWordList IsNot Nothing Then
            dtGetWordList.Stop()
            dtGetWordList.Enabled = False
            dtGetWordList = Nothing
        End If

        If dtPerformSearch Is Nothing Then ' this is to ensure the wordlist doesn't display after app based search
            If Me.Visibility = Visibility.Collapsed Then 'this is here to prevent the wordlist displaying in non-modal state when control is hidden
                ' Only while the panel is collapsed does the host get a veto through
                ' CanShowWordList; a visible panel skips the question.
                Dim bCanShow As Boolean = True
                RaiseEvent CanShowWordList(bCanShow)
                If bCanShow = False Then
                    potxtSearch.IsOpen = False
                    Exit Sub
                End If
            End If
            If mbLoading Then
                potxtSearch.IsOpen = False
                Exit Sub
            End If
            If txtSearch.Text.Trim() = "" Then
                potxtSearch.IsOpen = False
                Exit Sub
            End If
            If txtSearch.Text.IndexOf("*") > -1 Then
                potxtSearch.IsOpen = False
                Exit Sub
            End If
            dtGetWordList = New System.Windows.Forms.Timer
            dtGetWordList.Interval = 500
            dtGetWordList.Enabled = True
        End If

    End Sub
    ''' <summary>
    ''' Opens the index named by msEvlavelDTSearchIndex and lists up to 100 words that start with
    ''' the trimmed text. It fills the popup with them, or closes the popup when the index won't
    ''' open or nothing matches. The builder is disposed on every path.
    ''' </summary>
    Private Sub dtGetWordList_Tick(sender As Object, e As EventArgs) Handles dtGetWordList.Tick
        dtGetWordList.Stop()
        dtGetWordList.Enabled = False
        dtGetWordList = Nothing
        Call BusyOrNot.SetBusy()
        Dim X As KHDTSearch.cWordListBuilder
        X = New KHDTSearch.cWordListBuilder

        If Not X.OpenIndex(msEvlavelDTSearchIndex) Then
            lvSearchValues.ItemsSource = Nothing
            potxtSearch.IsOpen = False
            X.Dispose()
            X = Nothing
            Exit Sub
        End If
        X.ListMatchingWords(txtSearch.Text.Trim() & "*", 100)
        If X.WordCount < 1 Then
            lvSearchValues.ItemsSource = Nothing
            potxtSearch.IsOpen = False
            X.Dispose()
            X = Nothing
            Exit Sub
        End If


        lvSearchValues.ItemsSource = Nothing
        Dim lSL As New List(Of SearchItem)
        ' The loop counts from 1 for WordCount iterations, but GetNthWord is called with lInd - 1,
        ' so words 0 to WordCount-1 are read.
        For lInd As Integer = 1 To X.WordCount

            Dim oSI As New SearchItem
            oSI.Value = X.GetNthWord(lInd - 1)
            lSL.Add(oSI)
        Next
        lvSearchValues.ItemsSource = lSL
        potxtSearch.IsOpen = True

        mbMouseHasBeenOverPopup = False
        X.Dispose()
        X = Nothing
    End Sub

    Private Sub lvSearchValues_MouseMove(sender As Object, e As MouseEventArgs) Handles lvSearchValues.MouseMove
        mbMouseHasBeenOverPopup = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' Copies a single picked word into the main box with mbLoading raised, so
    ''' txtSearch_TextChanged closes the popup instead of arming another lookup for the new text.
    ''' </summary>
    Private Sub lvSearchValues_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvSearchValues.SelectionChanged
        If lvSearchValues.SelectedItems IsNot Nothing Then
            If lvSearchValues.SelectedItems.Count = 1 Then
                Dim objsi As SearchItem = lvSearchValues.SelectedItem
                mbLoading = True
                txtSearch.Text = objsi.Value
                mbLoading = False
                potxtSearch.IsOpen = False
            End If
        End If
    End Sub

    Private Sub oDocType_ResetColumns() Handles oDocType.ResetColumns
        ' Runs each time the type list resets its columns, so auto-width is applied again after
        ' every reset.
        oDocType.gListView.AutoWidth = True
    End Sub
End Class
