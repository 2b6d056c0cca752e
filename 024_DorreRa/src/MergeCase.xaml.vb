' Runs a four-page wizard that merges a source matter into a destination matter. Next and Previous
' move pvWizard between the pages. Page 1 takes the two codes, and the database checks them before
' the list of tables to merge is fetched. Next on page 2 loads UDF and charge-out rate conflicts
' into paired destination and source grids. Conflict state lives in the Content text of three
' buttons ("Conflict", "Resolved", "No Conflict") and in ConflictStatus, and Finish checks the
' buttons before doMergeMatters runs. The merge runs one statement for the whole matter, then one
' statement per grid row for each Selection choice, then switches the main window to the
' destination matter.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Data.OleDb


Public Class MergeCase
    Implements IDialog

    Dim ConflictStatus As Boolean = False

#Region "Implementation of IDialog"


    ''' <summary>
    ''' The IDialog members below have empty bodies, so the host's calls to them have no effect on
    ''' this wizard.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    ''' <summary>
    ''' Auto-property required by IDialog; nothing in this class assigns it, so it stays False
    ''' unless the host sets it.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region

    ' Move Next to the Next step in wizards
    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs)

        ' Any exception from a page change is logged and swallowed, so the wizard stays on
        ' whatever page and header MoveNext had reached.
        Try
            MoveNext()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ' On Finish button Click calls the Method to Merge Matters
    Private Sub btnFinish_Click(sender As Object, e As RoutedEventArgs)

        ' After Close the method goes on, but the Finish test below then fails because the content
        ' reads "Close", so no second merge can start.
        If btnFinish.Content = "Close" Then
            Close()
        End If


        ' Finish does nothing unless FetchTableList bound at least one visible row; an empty or
        ' unbound table list blocks the merge silently.
        If grdTableList.VisibleRowCount > 0 Then
            If btnFinish.Content = "Finish" Then
                Dim sValidateResult = ValidateConflicts()
                If sValidateResult = True Then
                    doMergeMatters()
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Button Content doubles as state here: any of the three conflict buttons still reading
    ''' "Conflict" means unresolved. "Resolved" and "No Conflict" both pass.
    ''' </summary>
    Public Function ValidateConflicts() As Boolean

        Dim sValidateResult As Boolean = True

        ' The ElseIf chain stops at the first unresolved button, but all outcomes lead to the same
        ' single message, so order does not change the result.
        If btnResolveUDFConflicts.Content = "Conflict" Then
            sValidateResult = False
        ElseIf btnChargeoutRatesConflicts.Content = "Conflict" Then
            sValidateResult = False
        ElseIf btnCaseAssociatesConflicts.Content = "Conflict" Then
            sValidateResult = False
        End If

        If sValidateResult = False Then
            lblError.Text = ResCode.GetResourceString("ResolveConflicts", Globals.MatterLabel)
        End If

        Return sValidateResult
    End Function

    ' Move Previous to the next stepIn wizards
    Private Sub btnPrevious_Click(sender As Object, e As RoutedEventArgs)

        Try
            MovePrevious()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ' Based on the step called from the Next method, Performs the operation
    Private Sub MoveNext()

        'Source Matter
        If pvWizard.SelectedIndex = 0 Then
            ' Page 0 to 1: enables the page for entering the codes and shows Previous, which is
            ' hidden on page 0.
            pvWizard.SelectedIndex = 1
            pviWizardSelctSource.IsEnabled = True
            pvWizard.Header = "Source Matter"
            btnPrevious.Visibility = System.Windows.Visibility.Visible
            ' List of Tables Copied
        ElseIf pvWizard.SelectedIndex = 1 Then
            ' The wizard only leaves the code page when both codes pass ValidateFields; otherwise
            ' it stays on page 1 with the error shown.
            If ValidateFields() Then
                lblError.Text = ""

                FetchTableList()
                pvWizard.SelectedIndex = 2
                pviWizardListOfTablesCopied.IsEnabled = True
                pvWizard.Header = "Merge Matters"
            End If
            ' Resolve Conflicts
        ElseIf (pvWizard.SelectedIndex = 2) Then
            ' UDFs must be fetched before charge-out rates: FetchConflictUDFs may reset
            ' ConflictStatus to False, while FetchConflictChargeOutRates can only raise it to
            ' True.
            FetchConflictUDFs()
            FetchConflictChargeOutRates()
            pvWizard.SelectedIndex = 3
            pvWizard.Header = "Resolve UDF Conflicts"
            ' The conflict page is the last, so Next is replaced by Finish here and MovePrevious
            ' swaps them back.
            btnNext.Visibility = System.Windows.Visibility.Collapsed
            btnFinish.Visibility = System.Windows.Visibility.Visible
            pviWizardRemoveConflict.IsEnabled = True
        End If

    End Sub

    ' Based on the step called from the Previous method, Performs the operation
    Private Sub MovePrevious()

        ' Each step back disables the page being left, so it has to be reached again through
        ' MoveNext and its checks.
        If pvWizard.SelectedIndex = 3 Then
            pvWizard.SelectedIndex = 2
            pvWizard.Header = "Merge Matters"
            btnFinish.Visibility = System.Windows.Visibility.Collapsed
            btnNext.Visibility = System.Windows.Visibility.Visible
            pviWizardRemoveConflict.IsEnabled = False

        ElseIf pvWizard.SelectedIndex = 2 Then
            pvWizard.SelectedIndex = 1
            pviWizardListOfTablesCopied.IsEnabled = False
            pvWizard.Header = "Source Matter"

        ElseIf pvWizard.SelectedIndex = 1 Then
            pvWizard.SelectedIndex = 0
            pviWizardSelctSource.IsEnabled = False
            pvWizard.Header = "Merge Matter Wizard"
            btnPrevious.Visibility = System.Windows.Visibility.Hidden

        End If

    End Sub

    ''' <summary>
    ''' Loads the tables that will be merged for the source code. An empty source box leaves the
    ''' grid's previous contents in place.
    ''' </summary>
    Private Sub FetchTableList()

        Dim oDS As DataSet = Nothing

        Try

            If txtSourceMatter.Text <> "" Then
                oDS = DBCode.FillDataSetWithoutTransactionStayConnected("FetchTablestobeMerged", txtSourceMatter.Text)
                If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 Then

                    ' Only the first returned table is used; a first table with no rows unbinds
                    ' the grid, which then disables Finish.
                    If (oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0) Then
                        grdTableList.ItemsSource = oDS.Tables(0)
                    Else
                        grdTableList.ItemsSource = Nothing
                    End If

                End If

            End If

        Catch ex As Exception
            ' The DataSet is disposed on error and again in Finally; each attempt is wrapped so a
            ' dispose failure cannot replace the logged exception.
            Try
                If Not (oDS Is Nothing) Then
                    oDS.Dispose()
                End If
            Catch
            End Try
            Application.LogHandledError(ex)
        Finally
            Try
                If Not (oDS Is Nothing) Then
                    oDS.Dispose()
                End If
            Catch
            End Try
        End Try

    End Sub

    ' for the Destination Matter Code Search button click event
    Private Sub btnDestinationMatterSearch_Click(sender As Object, e As RoutedEventArgs)

        Dim oXDoc As System.Xml.XmlDocument = Nothing

        ' Opens the shared matter search with a single default "Select" choice; the picked entry
        ' comes back through oMatterListEntry.
        Dim oMS As New KHWPFMatSearch.MatSearch

        ' Get Matter Code from Search
        Dim oMatterListEntry As KHWPFMatSearch.MatterListEntry = Nothing

        Dim oChoices As New List(Of KHWPFMatSearch.MatterSearchChoice)
        Dim oChoice As New KHWPFMatSearch.MatterSearchChoice
        oChoice.ButtonOption = "Select"
        oChoice.DefaultOption = True
        oChoices.Add(oChoice)
        Dim bShowPotentialMatters As Boolean
        oMS.AdvancedMatterSearchForFramework(Window.GetWindow(Me), Nothing, CurrentUser.msCurrentHandler, String.Empty,
        String.Empty, bShowPotentialMatters, oChoices,
         oMatterListEntry, False, False, False, False, Globals.DocFolderDefaultRootName, oXDoc)
        ' A search closed without a pick leaves the entry as Nothing, so the destination box keeps
        ' its current text.
        If Not oMatterListEntry Is Nothing Then
            txtDestinationMatter.Text = oMatterListEntry.Matter
        End If

    End Sub

    ' for the Source Matter Code Search button click event
    Private Sub btnSourceMatterSearch_Click(sender As Object, e As RoutedEventArgs)

        Dim oXDoc As System.Xml.XmlDocument = Nothing

        Dim oMS As New KHWPFMatSearch.MatSearch

        ' Get Matter Code from Search
        Dim oMatterListEntry As KHWPFMatSearch.MatterListEntry = Nothing

        Dim oChoices As New List(Of KHWPFMatSearch.MatterSearchChoice)
        Dim oChoice As New KHWPFMatSearch.MatterSearchChoice
        oChoice.ButtonOption = "Select"
        oChoice.DefaultOption = True
        oChoices.Add(oChoice)
        Dim bShowPotentialMatters As Boolean
        oMS.AdvancedMatterSearchForFramework(Window.GetWindow(Me), Nothing, CurrentUser.msCurrentHandler, String.Empty,
        String.Empty, bShowPotentialMatters, oChoices,
         oMatterListEntry, False, False, False, False, Globals.DocFolderDefaultRootName, oXDoc)
        ' Same as the destination search: the source box changes only when the search returns an
        ' entry.
        If Not oMatterListEntry Is Nothing Then
            txtSourceMatter.Text = oMatterListEntry.Matter
        End If

    End Sub

    Private Sub doMergeMatters()


        BusyOrNot.SetBusy()

        Try

            Dim iResult As Integer = 0
            ' @Result is an output parameter with Size 5; the value written back by the statement
            ' is read after the call.
            Dim pOutResult As OleDbParameter = New OleDbParameter("@Result", iResult)
            Dim oParams(3) As OleDbParameter
            oParams(0) = New OleDbParameter("@FromCase", txtSourceMatter.Text.Trim)
            oParams(1) = New OleDbParameter("@ToCase", txtDestinationMatter.Text.Trim)
            ' Tells the merge statement whether any UDF or charge-out rate conflicts were found on
            ' the last pass through page 2.
            oParams(2) = New OleDbParameter("@ConflictStatus", ConflictStatus)
            oParams(3) = pOutResult
            pOutResult.Direction = ParameterDirection.Output
            pOutResult.Size = 5

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("MergeToNewCase"), oParams, True)
            iResult = CInt(pOutResult.Value)
            ' Only 1 is treated as success. 0 and any other value leave the dialog open with the
            ' Finish button unchanged.
            If iResult = 0 Then
                'Failed!

            ElseIf iResult = 1 Then
                'Database updated
                MergeCaseUDF(grdDestinationCaseUDF, "Destination")
                ' Destination rows are sent before source rows for both UDFs and charge-out rates.
                ' A grid with no ItemsSource has no visible rows, so it adds no calls.
                MergeCaseUDF(grdSourceCaseUDF, "Source")
                MergeChargeRate(grdDestinationCaseChargeRates, "Destination")
                MergeChargeRate(grdSourceChargeRates, "Source")
                btnFinish.Content = "Close"
                btnPrevious.Visibility = System.Windows.Visibility.Hidden
                ' Makes the destination the current matter and moves the main window to the
                ' ClientCaseMain view before the dialog closes.
                Globals.SetCurrentMatterAndFormFields(txtDestinationMatter.Text.Trim)
                RedirecttoCaseDiary()
                Close()
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub


    ' Validate the Fields in Source & Destination Fields
    Public Function ValidateFields() As Boolean

        ' Clears the earlier error first, so a pass leaves lblError empty.
        lblError.Text = String.Empty
        Dim sresults As Boolean = True

        ' The same-code test runs only when both boxes have text. It compares the trimmed text of the
        ' two boxes.
        If txtSourceMatter.Text <> String.Empty And txtDestinationMatter.Text <> String.Empty Then
            ' Both codes are trimmed before comparing, so "ABC" and "ABC " count as the same code.
            ' The emptiness test above uses the untrimmed text.
            If txtSourceMatter.Text.Trim = txtDestinationMatter.Text.Trim Then
                lblError.Text = "Source and target code cannot be same"
                sresults = False
            End If

        End If
        ' Source is checked before destination, and the ElseIf means an invalid source skips the
        ' destination lookup, so at most one message box appears per attempt. This check runs even
        ' after the same-code error.
        If Not ValidMatterCheck(txtSourceMatter.Text) Then
            Dim sOKbtn As New List(Of String)
            sOKbtn.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("MergeInvalidMatterCode", "Source", Globals.MatterLabel), ResCode.GetResourceString("MergeMatter", Globals.MatterLabel), MessageDialog.IconType.Warning, sOKbtn, Nothing, 1)
            sresults = False
            txtSourceMatter.Focus()
        ElseIf Not ValidMatterCheck(txtDestinationMatter.Text) Then
            Dim sOKbtn As New List(Of String)
            sOKbtn.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("MergeInvalidMatterCode", "Destination", Globals.MatterLabel), ResCode.GetResourceString("MergeMatter", Globals.MatterLabel), MessageDialog.IconType.Warning, sOKbtn, Nothing, 1)
            sresults = False
            txtDestinationMatter.Focus()
        End If
        Return sresults
    End Function

    ' Checking  the Case Code is Valid 
    Private Function ValidMatterCheck(Matter) As Object
        ' The statement returns its answer as text in a 255-character output parameter.
        Dim pOutResult As OleDbParameter = New OleDbParameter("@Result", "")
        Dim oParams() As OleDbParameter = {New OleDbParameter("@CaseCode", Matter), pOutResult}
        pOutResult.Direction = ParameterDirection.Output
        pOutResult.Size = 255
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CopyCaseMatterCheck"), oParams, True)
        ' The output is parsed as an integer, and only 1 counts as a valid code. Text that is not
        ' a number makes Integer.Parse throw, which reaches MoveNext's caller and is logged there.
        If Integer.Parse(pOutResult.Value.ToString) = 1 Then
            Return True
        Else
            Return False
        End If
    End Function

    ' Fetching Conflict Items
    Private Sub FetchConflictUDFs()
        Try
            Dim ds As DataSet

            Dim iConflictCount As Integer = 0
            Dim piConflictCounts As OleDbParameter = New OleDbParameter("@ConflictCount", iConflictCount)
            Dim oParams(2) As OleDbParameter
            oParams(0) = New OleDbParameter("@SourceMatterCode", txtSourceMatter.Text.Trim)
            oParams(1) = New OleDbParameter("@DestinationMatterCode", txtDestinationMatter.Text.Trim)
            oParams(2) = piConflictCounts
            piConflictCounts.Direction = ParameterDirection.Output
            piConflictCounts.Size = 5

            ' The statement returns the destination UDFs in table 0 and the source UDFs in table
            ' 1, and the conflict total through @ConflictCount.
            ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchCaseUDFbyMatterCode"), oParams, True)
            iConflictCount = CInt(piConflictCounts.Value)
            ' Any nonzero count, for example 3, marks conflicts and enables the resolve button; 0
            ' clears both grids and disables it.
            If Not (iConflictCount = 0) Then
                ConflictStatus = True
                If (ds.Tables(0).Rows.Count > 0) Then
                    ds.Tables(0).TableName = "DestinationCaseUDF"
                    ' Every column is made writable so the Selection check box can be edited in
                    ' the grid and set by code.
                    For i As Integer = 0 To ds.Tables(0).Columns.Count - 1
                        ds.Tables(0).Columns(i).ReadOnly = False
                    Next
                    grdDestinationCaseUDF.ItemsSource = ds.Tables(0)
                    ' Destination values are pre-selected, so by default the merge keeps the
                    ' destination's UDF values.
                    CheckedDestinationUDFMatterByDefault()
                End If
                ' When the count is nonzero but a table has no rows, that grid keeps whatever
                ' ItemsSource it had before.
                If (ds.Tables(1).Rows.Count > 0) Then
                    ds.Tables(1).TableName = "SourceCaseUDF"
                    For i As Integer = 0 To ds.Tables(1).Columns.Count - 1
                        ds.Tables(1).Columns(i).ReadOnly = False
                    Next
                    grdSourceCaseUDF.ItemsSource = ds.Tables(1)
                End If
                btnResolveUDFConflicts.IsEnabled = True
                btnResolveUDFConflicts.Content = "Conflict"
            Else
                ConflictStatus = False
                grdDestinationCaseUDF.ItemsSource = Nothing
                grdSourceCaseUDF.ItemsSource = Nothing
                btnResolveUDFConflicts.IsEnabled = False
                btnResolveUDFConflicts.Content = "No Conflict"
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub FetchConflictChargeOutRates()
        Try
            Dim ds As DataSet

            Dim iConflictCount As Integer = 0
            Dim piConflictCounts As OleDbParameter = New OleDbParameter("@ConflictCount", iConflictCount)
            Dim oParams(2) As OleDbParameter
            oParams(0) = New OleDbParameter("@SourceMatterCode", txtSourceMatter.Text.Trim)
            oParams(1) = New OleDbParameter("@DestinationMatterCode", txtDestinationMatter.Text.Trim)
            oParams(2) = piConflictCounts
            piConflictCounts.Direction = ParameterDirection.Output
            piConflictCounts.Size = 5

            ' Same layout as the UDF fetch: destination rates in table 0, source rates in table 1,
            ' and the count in @ConflictCount.
            ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchMatterChargeOutRateConflicts"), oParams, True)
            iConflictCount = CInt(piConflictCounts.Value)
            If Not (iConflictCount = 0) Then
                ' With no rate conflicts ConflictStatus is left as FetchConflictUDFs set it, which
                ' is why the UDF fetch has to run first.
                ConflictStatus = True
                If (ds.Tables(0).Rows.Count > 0) Then
                    ds.Tables(0).TableName = "DestinationCaseChargeRates"
                    For i As Integer = 0 To ds.Tables(0).Columns.Count - 1
                        ds.Tables(0).Columns(i).ReadOnly = False
                    Next
                    grdDestinationCaseChargeRates.ItemsSource = ds.Tables(0)
                    ' Destination rates start selected, mirroring the UDF default.
                    CheckedDestinationChargeRates()
                End If
                If (ds.Tables(1).Rows.Count > 0) Then
                    ds.Tables(1).TableName = "SourceCaseChargeRates"
                    For i As Integer = 0 To ds.Tables(1).Columns.Count - 1
                        ds.Tables(1).Columns(i).ReadOnly = False
                    Next
                    grdSourceChargeRates.ItemsSource = ds.Tables(1)
                End If
                btnChargeoutRatesConflicts.IsEnabled = True
                btnChargeoutRatesConflicts.Content = "Conflict"
            Else
                grdDestinationCaseChargeRates.ItemsSource = Nothing
                grdSourceChargeRates.ItemsSource = Nothing
                btnChargeoutRatesConflicts.IsEnabled = False
                btnChargeoutRatesConflicts.Content = "No Conflict"
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub Window_Loaded(sender As Object, e As RoutedEventArgs)
        ' Pre-fills the destination with the main window's current matter, but only when that
        ' matter has a code and is not closed.
        If Not Globals.oMainWindow.moCurrentMatter.MatterCode Is Nothing AndAlso Not (String.IsNullOrEmpty(Globals.oMainWindow.moCurrentMatter.MatterCode)) AndAlso Globals.oMainWindow.moCurrentMatter.Closed = False Then
            txtDestinationMatter.Text = Globals.oMainWindow.moCurrentMatter.MatterCode
        End If
    End Sub

    Private Sub MergeCaseUDF(oGridCaseUDF As DevExpress.Xpf.Grid.GridControl, CaseUDFType As String)
        ' Only visible rows are sent, so rows hidden by a grid filter are not merged. Each row is
        ' one statement call, and its result set is not used.
        For i As Integer = 0 To oGridCaseUDF.VisibleRowCount - 1
            Dim iCaseUDFRow As DataRowView = oGridCaseUDF.GetRow(i)
            Dim oParams(6) As OleDbParameter
            oParams(0) = New OleDbParameter("@CaseCode", iCaseUDFRow("CASECODE").ToString.Trim)
            oParams(1) = New OleDbParameter("@UDFFILE", iCaseUDFRow("UDFFILE").ToString.Trim)
            oParams(2) = New OleDbParameter("@UDFNAME", iCaseUDFRow("UDFNAME").ToString.Trim)
            ' Selection is passed as its trimmed string form, such as "True" or "False", together
            ' with the grid side in @Type.
            oParams(3) = New OleDbParameter("@IsChecked", iCaseUDFRow("Selection").ToString.Trim)
            oParams(4) = New OleDbParameter("@Type", CaseUDFType)
            oParams(5) = New OleDbParameter("@DestinationMatterCode", txtDestinationMatter.Text.Trim)
            oParams(6) = New OleDbParameter("@SourceMatterCode", txtSourceMatter.Text.Trim)
            DBCode.moKHD.FillDataSet(ResCode.GetSQLStatement("MergeCaseUDF"), oParams, True)
        Next
    End Sub

    Private Sub MergeChargeRate(oGridCaseUDF As DevExpress.Xpf.Grid.GridControl, ChargeRateType As String)
        For i As Integer = 0 To oGridCaseUDF.VisibleRowCount - 1
            Dim iCaseUDFRow As DataRowView = oGridCaseUDF.GetRow(i)
            Dim oParams(5) As OleDbParameter
            ' Rate rows use MatterCode and Handler columns. The Handler value goes in the second
            ' slot under the @UDFFILE parameter name.
            oParams(0) = New OleDbParameter("@CaseCode", iCaseUDFRow("MatterCode").ToString.Trim)
            oParams(1) = New OleDbParameter("@UDFFILE", iCaseUDFRow("Handler").ToString.Trim)
            oParams(2) = New OleDbParameter("@IsChecked", iCaseUDFRow("Selection").ToString.Trim)
            oParams(3) = New OleDbParameter("@Type", ChargeRateType)
            oParams(4) = New OleDbParameter("@DestinationMatterCode", txtDestinationMatter.Text.Trim)
            oParams(5) = New OleDbParameter("@SourceMatterCode", txtSourceMatter.Text.Trim)
            DBCode.moKHD.FillDataSet(ResCode.GetSQLStatement("MergeMatterChargeOutRates"), oParams, True)
        Next
    End Sub

    Private Sub tvDestinationMatterCode_CellValueChanging(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        ' Keeps the two UDF grids opposite row by row. Unchecking destination row 2 (old value
        ' True) sets source row 2 to True, and checking it sets source to False. This relies on
        ' both grids listing matching rows at the same row handles.
        grdSourceCaseUDF.SetCellValue(e.RowHandle, "Selection", e.OldValue)
    End Sub

    Private Sub tvSourceMatterCode_CellValueChanging(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        ' Mirror of the destination handler: a change in a source row sets the destination row at
        ' the same handle to the source's old value.
        grdDestinationCaseUDF.SetCellValue(e.RowHandle, "Selection", e.OldValue)
    End Sub

    ''' <summary>
    ''' Sets every visible destination row to True; the source grid keeps its loaded values, which
    ''' the paired handlers then hold opposite.
    ''' </summary>
    Private Sub CheckedDestinationUDFMatterByDefault()
        For i As Integer = 0 To grdDestinationCaseUDF.VisibleRowCount - 1
            grdDestinationCaseUDF.SetCellValue(i, "Selection", True)
        Next
    End Sub

    Private Sub CheckedDestinationChargeRates()
        For i As Integer = 0 To grdDestinationCaseChargeRates.VisibleRowCount - 1
            grdDestinationCaseChargeRates.SetCellValue(i, "Selection", True)
        Next
    End Sub

    Private Sub RedirecttoCaseDiary()
        ' Switches the main window's bottom menu to the ClientCaseMain view after a successful
        ' merge.
        Globals.oMainWindow.MainBottomMenu.SetActive("ClientCaseMain")
    End Sub

    Private Sub btnResolveUDFConflicts_Click(sender As Object, e As RoutedEventArgs)
        ' Shows the shared conflict panel with the UDF section; the charge-out rate button shows
        ' the same outer panel with its own section.
        spConflictItems.Visibility = System.Windows.Visibility.Visible
        spConflictUDF.Visibility = System.Windows.Visibility.Visible
    End Sub

    Private Sub btnChargeoutRatesConflicts_Click(sender As Object, e As RoutedEventArgs)
        spConflictItems.Visibility = System.Windows.Visibility.Visible
        spConflictChargeRates.Visibility = System.Windows.Visibility.Visible
    End Sub

    Private Sub btnCaseAssociatesConflicts_Click(sender As Object, e As RoutedEventArgs)

    End Sub

    Private Sub btnUDFResolveConflicts_Click(sender As Object, e As RoutedEventArgs)
        spConflictItems.Visibility = System.Windows.Visibility.Collapsed
        spConflictUDF.Visibility = System.Windows.Visibility.Collapsed
        ' Setting "Resolved" is what lets ValidateConflicts pass for UDFs. The grid selections are
        ' read only later, when doMergeMatters runs.
        btnResolveUDFConflicts.Content = "Resolved"
        lblError.Text = ""
    End Sub

    Private Sub btnChargeRateResolveConflicts_Click(sender As Object, e As RoutedEventArgs)
        spConflictItems.Visibility = System.Windows.Visibility.Collapsed
        spConflictChargeRates.Visibility = System.Windows.Visibility.Collapsed
        ' Marks charge-out rates as resolved for ValidateConflicts and clears the "resolve
        ' conflicts" error.
        btnChargeoutRatesConflicts.Content = "Resolved"
        lblError.Text = ""
    End Sub

    Private Sub tvDestinationChargeRates_CellValueChanging(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        ' Holds the charge-out rate grids opposite row by row, in the same way as the UDF
        ' handlers: the source row at the same handle takes the destination's old value.
        grdSourceChargeRates.SetCellValue(e.RowHandle, "Selection", e.OldValue)
    End Sub

    Private Sub tvSourceChargeRates_CellValueChanging(sender As Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs)
        ' Reverse pairing: a source rate change sets the destination row at the same handle to the
        ' source's old value.
        grdDestinationCaseChargeRates.SetCellValue(e.RowHandle, "Selection", e.OldValue)
    End Sub

End Class
