' Lets the user choose sheriff payments due up to a cutoff date, tick them, and produce an EFT
' bank file from them. The constructor fills date limits and both sets of bank details from
' Globals, reads the bank file name, location and last file number from the database, and builds
' the output path; if those details can't be read it shows an error and closes the window.
' AfterLoad and the fetch button fill the payments grid and tick every row, and the tag buttons
' and the cell-changing handler keep totalSelectedValue, the shared Paid plus Fee sum shown in
' teTotal, in step with the ticks. Generating sends an XML request to the SheriffEFT database
' command, starts KHGenEFT if it isn't running and waits for it, then writes the stored EFTXML for
' the sequence number to the output file and shows the sent-payments report.
Imports System.ComponentModel
Imports System.Windows
Imports DevExpress.Xpf.Core

Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting

Imports DevExpress.Xpf.Bars


Imports System.Data.SqlClient
Imports System.Drawing.Printing
Imports DevExpress.Xpf.Grid
Imports System.Xml
Imports System.IO
Imports KHSkins


Partial Public Class SheriffEftGenWindow
    Inherits Window
    Implements IDialog

#Region "Variables"

    Dim ClickedOkbtn As Boolean = False

    ''' <summary>
    ''' Running sum of Paid plus Fee over ticked rows; TagAll and UnTagAll reset it and the
    ''' cell-changing handler adds or subtracts one row at a time, so it is only right if every tick
    ''' change passes through those paths. Nothing for a Decimal is zero.
    ''' </summary>
    Dim totalSelectedValue As Decimal = Nothing

    ''' <summary>
    ''' Set True by DisplayError when the bank file details can't be read, so the caller can tell
    ''' the dialog ended without generating anything.
    ''' </summary>
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

#End Region

#Region "Form specific"

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ' Loads with the default cutoff date, so the grid opens with every returned payment
        ' already ticked.
        LoadGrid()
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region


#Region "Constructor and Loading"

    Public Sub New()

        InitializeComponent()
        ' Cleared first so that, if the details fetch below fails and the constructor returns
        ' early, these boxes are left empty.
        Me.txtBankFileName.Text = ""
        Me.txtLocation.Text = ""
        Me.txtNextFileNum.Text = ""
        Me.txtFileOutput.Text = ""

        'Populate dates
        Me.dpPaymentDate.EditValue = Date.Today
        ' The payment date can be today or any earlier day, never a future day.
        Me.dpPaymentDate.MaximumDate = Date.Today
        ' Both the default and the latest allowed cutoff are 21 days before today, so only
        ' payments at least three weeks old can be selected.
        Me.dpToDate.EditValue = (DateAdd(DateInterval.Day, -21, Date.Today))
        Me.dpToDate.MaximumDate = (DateAdd(DateInterval.Day, -21, Date.Today))

        'Set constant values from Globals
        Me.txtSheriffBankName.Text = Globals.SheriffEFTBankName
        Me.txtSheriffSortCode.Text = Globals.SheriffEFTSortCode
        Me.txtSheriffAccountNumber.Text = Globals.SheriffEFTAccountNumber
        Me.txtSheriffIBAN.Text = Globals.SheriffEFTIBAN
        Me.txtSheriffBIC.Text = Globals.SheriffEFTBIC
        Me.txtSheriffOriginalIDNumber.Text = Globals.SheriffEFTOriginalIDNumber
        Me.txtPayeeBankName.Text = Globals.PayeeEFTBankName
        Me.txtPayeeSortCode.Text = Globals.PayeeEFTSortCode
        Me.txtPayeeAccountNumber.Text = Globals.PayeeEFTAccountNumber
        Me.txtPayeeIBAN.Text = Globals.PayeeEFTIBAN
        Me.txtPayeeBIC.Text = Globals.PayeeEFTBIC

        'Fetch the Bank file Details
        Dim oBankFileDetials As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchEFTDetails"))
        'Verify interface details
        If (oBankFileDetials Is Nothing) Then
            ' DisplayError closes the window; the Return stops the constructor so no later field
            ' is filled from a missing table.
            DisplayError()
            Return
        End If
        If (oBankFileDetials.Rows Is Nothing) Then
            DisplayError()
            Return
        End If
        ' At least one row is required because Rows(0) is read next; only that first row is ever
        ' used.
        If (oBankFileDetials.Rows.Count <= 0) Then
            DisplayError()
            Return
        End If
        Dim sBankFileName As String = (oBankFileDetials.Rows(0).Item("BankFileName").ToString)
        Dim sLocation As String = (oBankFileDetials.Rows(0).Item("Location").ToString)
        ' Both the file name and the location must be non-empty, since together they make the
        ' output path.
        If (String.IsNullOrEmpty(sBankFileName) Or String.IsNullOrEmpty(sLocation)) Then
            DisplayError()
            Return
        End If
        Me.txtBankFileName.Text = sBankFileName
        Me.txtLocation.Text = sLocation
        'Set the next file number
        Dim sFileNumber As Object = (oBankFileDetials.Rows(0).Item("FileNumber"))
        ' The next number is the stored FileNumber plus one, e.g. a stored 41 gives "42"; a null
        ' or DBNull value means no file has been made yet, so numbering starts at 1.
        If ((Not sFileNumber Is Nothing) And (Not IsDBNull(sFileNumber))) Then
            Me.txtNextFileNum.Text = (Convert.ToInt32(sFileNumber) + 1).ToString
        Else
            Me.txtNextFileNum.Text = "1"
        End If
        'Set the output file
        Me.txtFileOutput.Text = Me.txtLocation.Text.Trim
        ' The output path is the trimmed location, a backslash if it lacks one, then the bank file
        ' name, the number and ".xml"; e.g. location "C:\EFT", name "SHERIFF" and number 42 give
        ' "C:\EFT\SHERIFF42.xml".
        If Not String.IsNullOrEmpty(Me.txtFileOutput.Text) Then
            ' Last returns the final Char; CStr turns it into a string so it can be compared with
            ' "\".
            Dim lastChar = CStr(Me.txtFileOutput.Text.Last)
            If (lastChar <> "\") Then
                Me.txtFileOutput.Text = (Me.txtFileOutput.Text) + "\"
            End If
            Me.txtFileOutput.Text = (Me.txtFileOutput.Text) + (Me.txtBankFileName.Text.Trim)
            Me.txtFileOutput.Text = (Me.txtFileOutput.Text) + (Me.txtNextFileNum.Text.Trim)
            Me.txtFileOutput.Text = (Me.txtFileOutput.Text) + ".xml"
        End If
    End Sub

    ''' <summary>
    ''' Shows the fetch-error message with a single OK button, then marks the dialog cancelled and
    ''' closes it.
    ''' </summary>
    Private Sub DisplayError()
        Dim lButtons As New List(Of String)
        lButtons.Add(KHSkin.GetResourceString("OkButton"))
        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SheriffErrorFetchEFTMessage"), ResCode.GetResourceString("SheriffErrorFetchEFTHeader"), MessageDialog.IconType.Question, lButtons, Nothing, 1)
        lButtons = Nothing
        Me.Cancelled = True
        Me.Close()
    End Sub

    Private Sub bFetchPayments_Click(sender As Object, e As System.EventArgs) Handles bFetchPayments.Click
        LoadGrid()
    End Sub

    Private Sub LoadGrid()
        Try
            ' With no cutoff date nothing is queried and the grid keeps its current rows.
            If (Me.dpToDate.EditValue.HasValue) Then
                ' The cutoff is passed as an eight-digit yyyyMMdd string, the same format later
                ' sent to the generator as todate.
                Dim lParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@TODATE", Convert.ToDateTime(Me.dpToDate.EditValue).ToString("yyyyMMdd"))}
                ' Cleared before querying so that an empty result leaves the grid empty instead of
                ' showing the previous fetch.
                Me.gcPayments.ItemsSource = Nothing
                Dim ds As DataSet = Nothing
                ds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchSheriffPayments"), lParams, True)
                If (ds.Tables.Count > 0 AndAlso ds.Tables(0).Rows.Count > 0) Then

                    ' Columns.Add with only a name creates a String column, so Checked holds the
                    ' text "True" or "False"; this is why later code compares it with strings.
                    ds.Tables(0).Columns.Add("Checked")
                    For i As Integer = 0 To ds.Tables(0).Rows.Count - 1
                        ds.Tables(0).Rows(i).Item("Checked") = False
                    Next
                    Me.gcPayments.ItemsSource = ds.Tables(0)
                    ' The first grid column is made editable so that its cells can be ticked.
                    Me.gcPayments.Columns.Item(0).ReadOnly = False
                    ' Every fetched row starts ticked, and TagAll recomputes the total from
                    ' scratch.
                    TagAll(Me.gcPayments)
                End If
            End If

        Catch ex As Exception
            ' Failures are only logged; the user is left with an empty grid.
            Application.LogHandledError(ex)
        End Try
    End Sub

#End Region

#Region "Tagging"

    ''' <summary>
    ''' Ticks every visible data row and rebuilds the total from scratch, so rows hidden by a filter
    ''' are neither ticked nor counted.
    ''' </summary>
    Private Sub TagAll(oGridName As GridControl)
        totalSelectedValue = 0

        Try
            If oGridName.VisibleRowCount > 0 Then
                Dim currentRowHandle As Integer = oGridName.View.FocusedRowHandle
                ' Loop indices from 0 to VisibleRowCount-1 are mapped to row handles; group rows are skipped.
                For i As Integer = 0 To oGridName.VisibleRowCount - 1
                    Dim rowHandle As Integer = oGridName.GetRowHandleByVisibleIndex(i)
                    If Not oGridName.IsGroupRowHandle(rowHandle) Then
                        oGridName.SetCellValue(rowHandle, "Checked", True)
                        ' Each row adds both its Paid and its Fee, e.g. Paid 100.00 and Fee 12.50
                        ' add 112.50.
                        totalSelectedValue += oGridName.GetCellValue(rowHandle, "Paid")
                        totalSelectedValue += oGridName.GetCellValue(rowHandle, "Fee")
                    End If
                Next
            End If
            ' The Decimal total is converted implicitly to text for display.
            Me.teTotal.Text = totalSelectedValue
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Unticks every visible data row; the total is simply set to zero rather than summed.
    ''' </summary>
    Private Sub UnTagAll(oGridName As GridControl)
        totalSelectedValue = 0
        Try
            If oGridName.VisibleRowCount > 0 Then
                For i As Integer = 0 To oGridName.VisibleRowCount - 1
                    Dim rowHandle As Integer = oGridName.GetRowHandleByVisibleIndex(i)
                    If Not oGridName.IsGroupRowHandle(rowHandle) Then
                        oGridName.SetCellValue(rowHandle, "Checked", False)
                    End If
                Next
            End If
            Me.teTotal.Text = totalSelectedValue
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    Private Sub bbiTagAll_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bbiTagAll.ItemClick
        TagAll(Me.gcPayments)
    End Sub

    Private Sub bbiUntagAll_ItemClick(sender As Object, e As ItemClickEventArgs) Handles bbiUntagAll.ItemClick
        UnTagAll(Me.gcPayments)
    End Sub

#End Region

#Region "Generate EFT"

    ''' <summary>
    ''' Checks in order that the generator program exists, that at least one row is ticked, and that
    ''' the output file name is valid; the first failing check shows its message and returns False.
    ''' </summary>
    Private Function VerifyCanGenerate()
        Dim EFTGeneratorLocation As String = Globals.EFTGeneratorLocation
        'check if exists
        If (KHNetworkSecurity.NetworkSecurity.FileExists(EFTGeneratorLocation) = False) Then
            ' When the configured generator is missing, KHGenEFT.exe in the folder of the running
            ' assembly, taken as a UNC path, is tried instead.
            EFTGeneratorLocation = System.IO.Path.GetDirectoryName(Globals.GetUNCPath(System.Reflection.Assembly.GetExecutingAssembly().Location))
            EFTGeneratorLocation = System.IO.Path.Combine(EFTGeneratorLocation, "KHGenEFT.exe")
        End If
        'Verify interface details
        If (KHNetworkSecurity.NetworkSecurity.FileExists(EFTGeneratorLocation) = False) Then
            Dim lButtons As New List(Of String)
            lButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("MissingEFTGenerator", {EFTGeneratorLocation}), ResCode.GetResourceString("MissingEFTGeneratorHeader"), MessageDialog.IconType.Question, lButtons, Nothing, 1)
            lButtons = Nothing
            Return False
        End If

        'Verify whether we have any files ticked
        Dim bTickedSomeFiles As Boolean = False
        For i As Integer = 0 To Me.gcPayments.VisibleRowCount - 1
            Dim rowHandle As Integer = Me.gcPayments.GetRowHandleByVisibleIndex(i)
            ' Checked holds text, so it is compared with the string "True".
            If Not Me.gcPayments.IsGroupRowHandle(rowHandle) AndAlso Me.gcPayments.GetCellValue(rowHandle, "Checked") = "True" Then
                bTickedSomeFiles = True
                Exit For
            End If
        Next
        If (bTickedSomeFiles = False) Then
            Dim lButtons As New List(Of String)
            lButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NoEFTPaymentsSelected"), ResCode.GetResourceString("NoEFTPaymentsSelectedHeader"), MessageDialog.IconType.Question, lButtons, Nothing, 1)
            lButtons = Nothing
            Return False
        End If

        ' Only the file-name part of the path is checked; e.g. "EFT?42.xml" fails because "?" is
        ' an invalid file name character.
        If (System.IO.Path.GetFileName(Me.txtFileOutput.Text).Intersect(System.IO.Path.GetInvalidFileNameChars())).Any() Then
            Dim lButtons As New List(Of String)
            lButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EFTOutputNotValid"), ResCode.GetResourceString("EFTOutputNotValidHeader"), MessageDialog.IconType.Question, lButtons, Nothing, 1)
            lButtons = Nothing
            Return False
        End If

        Return True
    End Function

    Private Sub bGenerateEFT_Click(sender As Object, e As System.EventArgs) Handles bGenerateEFT.Click
        Try


            ' The same fallback path is worked out again here because VerifyCanGenerate returns
            ' only a Boolean, not the path it resolved.
            Dim EFTGeneratorLocation As String = Globals.EFTGeneratorLocation
            If (VerifyCanGenerate()) Then

                'Use the generator beside the application if the configured one is missing
                If (KHNetworkSecurity.NetworkSecurity.FileExists(EFTGeneratorLocation) = False) Then
                    EFTGeneratorLocation = System.IO.Path.Combine(System.IO.Path.GetDirectoryName(Globals.GetUNCPath(System.Reflection.Assembly.GetExecutingAssembly().Location)), "KHGenEFT.exe")
                End If

                'Set the busy cursor
                BusyOrNot.SetBusy()

                ' The request is one "data" root whose attributes carry the function, both sets of
                ' bank details, the dates, the narrative, seqno and the output file name, plus one
                ' "matter" child for each ticked row.
                Dim xdDoc As XmlDocument = New XmlDocument
                Dim xeBase As XmlElement = xdDoc.CreateElement("data")
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "function", "generate")
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "sheriffbankname", Me.txtSheriffBankName.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "sheriffsortcode", Me.txtSheriffSortCode.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "sheriffaccountnumber", Me.txtSheriffAccountNumber.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "sheriffiban", Me.txtSheriffIBAN.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "sheriffbic", Me.txtSheriffBIC.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "sherifforiginalidnumber", Me.txtSheriffOriginalIDNumber.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "todate", Convert.ToDateTime(Me.dpToDate.EditValue).ToString("yyyyMMdd"))
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "paymentdate", Convert.ToDateTime(Me.dpPaymentDate.EditValue).ToString("yyyyMMdd"))
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "narrative", Me.txtNarrative.Text)
                ' seqno is the next file number; the stored result is later fetched by this same
                ' value.
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "seqno", Me.txtNextFileNum.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "filename", Me.txtFileOutput.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "payeebankname", Me.txtPayeeBankName.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "payeesortcode", Me.txtPayeeSortCode.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "payeeaccountnumber", Me.txtPayeeAccountNumber.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "payeeiban", Me.txtPayeeIBAN.Text)
                CommonMethods.SimpleXMLAttribute(xdDoc, xeBase, "payeebic", Me.txtPayeeBIC.Text)

                'expand matters
                If Me.gcPayments.VisibleRowCount > 0 Then
                    Dim currentRowHandle As Integer = Me.gcPayments.View.FocusedRowHandle
                    For i As Integer = 0 To Me.gcPayments.VisibleRowCount - 1
                        Dim rowHandle As Integer = Me.gcPayments.GetRowHandleByVisibleIndex(i)
                        If Not Me.gcPayments.IsGroupRowHandle(rowHandle) AndAlso Me.gcPayments.GetCellValue(rowHandle, "Checked") = "True" Then
                            ' Only visible, ticked data rows are sent, so rows hidden by a filter
                            ' are left out even if ticked.
                            CommonMethods.SimpleXMLElement(xdDoc, xeBase, "matter", Me.gcPayments.GetCellValue(rowHandle, "Matter").ToString)
                        End If
                    Next
                End If

                ' The root is attached only after all of its attributes and children have been
                ' added.
                xdDoc.AppendChild(xeBase)
                ''The SheriffEFT command records the EFT in the database and produces the returned XML - it doesn't need the files to be saved
                DBCode.FillDataSetWithoutTransactionStayConnected("SheriffEFT", xdDoc.OuterXml)

                ''Then we need to check if its running and if not start it
                Dim ps() As System.Diagnostics.Process = System.Diagnostics.Process.GetProcessesByName("KHGenEFT")
                ' The generator is started only when no process named KHGenEFT is running; if one
                ' is already running, the code does not wait and goes straight on to read the
                ' result.
                If (ps.Length <= 0) Then
                    If ((ps.Length <= 0)) Then
                        Dim p As Process = System.Diagnostics.Process.Start(EFTGeneratorLocation)
                        ' Blocks until the started generator exits, so its output is in the
                        ' database before the read below.
                        Call WaitForProcessToExit.DoWaitForProcessToExit(p, Window.GetWindow(sender))
                        ' Errors from Close and Dispose are ignored so that cleanup can't stop the
                        ' file from being written.
                        Try
                            p.Close()
                        Catch
                        End Try
                        Try
                            p.Dispose()
                        Catch
                        End Try
                        p = Nothing
                    End If
                End If

                'Read the whole XML that was recorded last into the database - and write it to the output file
                Dim EFT_SENT As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@SEQNO", Me.txtNextFileNum.Text)}
                Dim EFTSentds As DataSet = Nothing

                ' Fetches the XML recorded for this sequence number.
                EFTSentds = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchEFTSent"), EFT_SENT, True)

                ' A row and an EFTXML column are both required; otherwise the thrown exception is
                ' caught below, shown to the user, and the window stays open.
                If (EFTSentds.Tables.Count > 0 AndAlso (EFTSentds.Tables(0).Rows.Count > 0 And EFTSentds.Tables(0).Columns.Contains("EFTXML"))) Then
                    Dim sEFTXML As String = (EFTSentds.Tables(0).Rows(0).Item("EFTXML"))
                    'string can be written to the output file, assuming we can get a good path from the users
                    'check if file path exists, create it if not
                    If (KHNetworkSecurity.NetworkSecurity.DirectoryExists(System.IO.Path.GetDirectoryName(Me.txtFileOutput.Text)) = False) Then
                        KHNetworkSecurity.NetworkSecurity.DirectoryCreate(System.IO.Path.GetDirectoryName(Me.txtFileOutput.Text))
                    End If
                    If (KHNetworkSecurity.NetworkSecurity.FileExists(Me.txtFileOutput.Text) = True) Then
                        KHNetworkSecurity.NetworkSecurity.DeleteFileHard(Me.txtFileOutput.Text)
                    End If
                    KHNetworkSecurity.NetworkSecurity.FileWriteAllText(Me.txtFileOutput.Text, sEFTXML)
                Else
                    Throw New InvalidOperationException(ResCode.GetResourceString("FileCannotCreate"))
                End If


                'All done - tell user we generated EFT file and close form
                Dim lButtons As New List(Of String)
                lButtons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EFTFileGenerated", {Me.txtFileOutput.Text}), ResCode.GetResourceString("EFTFileGeneratedHeader"), MessageDialog.IconType.Question, lButtons, Nothing, 1)
                lButtons = Nothing

                'Print List


                ''Get the report and print it
                Dim ReportParamsArr As OleDb.OleDbParameter() = {New OleDb.OleDbParameter("@reportname", "Sheriff Payments Sent")}
                ' Looks up the report by name; a null result becomes report id 0.
                Dim oResult As Object = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ReportGetReportFilePath"), ReportParamsArr, True)
                ' The sequence number is passed as a parameter string such as "FileNum;42".
                Dim pWindow As Window = New obdanor.DynamicParameter(IIf(oResult = Nothing, 0, Convert.ToInt64(oResult)), Nothing, Nothing, Nothing, "FileNum;" & Me.txtNextFileNum.Text, True, "", True)
                pWindow.Owner = Window.GetWindow(Me)
                pWindow.ShowDialog()

                ' The window closes only after the report dialog has been closed.
                Me.Close()

            End If
        Catch ex As Exception
            ' Any failure is logged and its message shown with the window title as header; the
            ' window stays open so the user can try again.
            Application.LogHandledError(ex)
            Dim lButtons As New List(Of String)
            lButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ex.Message, Me.Title, MessageDialog.IconType.Question, lButtons, Nothing, 1)
            lButtons = Nothing
        End Try
    End Sub

#End Region

#Region "Fee Calculation Methods"

    ''' <summary>
    ''' Reads the row's Paid and Fee, adds their sum when a value changes from "False" to "True" and
    ''' subtracts it when it changes back; e.g. with Paid 100 and Fee 12.50, ticking adds 112.50 and
    ''' unticking removes it. Any other change leaves the total unchanged.
    ''' </summary>
    Private Sub tvPayments_CellValueChanging(sender As System.Object, e As DevExpress.Xpf.Grid.CellValueChangedEventArgs) Handles tvPayments.CellValueChanging
        Dim intForeignBankCharges As Decimal = Decimal.Parse(Me.gcPayments.GetCellValue(e.RowHandle, "Paid"))
        Dim intTotalCostsFees As Decimal = Decimal.Parse(Me.gcPayments.GetCellValue(e.RowHandle, "Fee"))
        If (e.OldValue = "False" And e.Value = "True") Then
            totalSelectedValue += (intForeignBankCharges + intTotalCostsFees)
        End If
        If (e.OldValue = "True" And e.Value = "False") Then
            totalSelectedValue -= (intForeignBankCharges + intTotalCostsFees)
        End If
        Me.teTotal.Text = totalSelectedValue
    End Sub


#End Region


End Class
