' Shows one print-ledger record, chosen by the record ID passed to the constructor, in a dialog
' where it can be edited and saved. The constructor loads the record, the handler lookup list and
' the print cost table for the current matter. After loading, changes to page size, colour or page
' count recompute the cost from that table. Save sends the values back as an XML UPDATE request
' and closes the dialog with DialogResult True only when the database call succeeds. The
' finishedLoading flag keeps the cost from being recalculated while the constructor fills the
' controls, and a record with a nonzero invoice number opens read-only.
Imports System.ComponentModel
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Grid
Imports KHCommonControls
Imports EvlavelCOM
Imports KHGeneralCode

''' <summary>
''' Interaction logic for ManagePrintLedger.xaml
''' </summary>
Partial Public Class ManagePrintLedgerWindow
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleCancel() Implements IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
    End Sub

    ''' <summary>
    ''' When the current matter is closed, only saving is disabled after load; the other controls
    ''' stay editable, but their changes cannot be saved.
    ''' </summary>
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
        If oMainWindow.moCurrentMatter.Closed Then
            btnSave.IsEnabled = False
        End If
    End Sub

    ''' <summary>
    ''' Set once in the constructor; it is used both in the FETCH request in LoadData and as the
    ''' record element in the UPDATE request in SaveData.
    ''' </summary>
    Private RecordID As Integer = 0

    Public Sub New(ByVal _RecordID As Integer)
        ' Dit is 'n vereiste aanroep vir die ontwerper.
        InitializeComponent()

        RecordID = _RecordID

        ' Voeg enige toevoegings tot inisialisering na die InitializeComponent()-aanroep.
        finishedLoading = False
        ' LoadData runs while finishedLoading is False, so the EditValueChanged and Checked events
        ' raised by filling the controls do not reach DetailsChanged and replace the stored cost.
        LoadData()
        finishedLoading = True
    End Sub

    Private _GotFocus As Boolean = True
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        Call KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' A failed save leaves the dialog open; SaveData has already passed the error to the
    ''' application exception handler.
    ''' </summary>
    Private Sub btnSave_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        If Not SaveData() Then Return

        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Me.DialogResult = False
        Me.Close()
    End Sub

    Private Sub lkHandler_SelectedIndexChanged(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles lkHandler.SelectedIndexChanged
        Dim drv As DataRowView = DirectCast(lkHandler.SelectedItem, DataRowView)
    End Sub

    Private Sub ManagePrintLedger_KeyDown(sender As System.Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, Me.KeyDown
        If e.Key = System.Windows.Input.Key.Escape Then
            Call Me.Close()
        End If
    End Sub

    ''' <summary>
    ''' When the query returns no rows, ItemsSource is left unset. Errors are logged and swallowed,
    ''' so the dialog still opens with an empty lookup.
    ''' </summary>
    Private Sub LoadHandlerCodes()
        Try
            Dim dt As New DataTable
            dt = moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetHandlersList"))

            If Not dt Is Nothing AndAlso dt.Rows.Count > 0 Then
                lkHandler.ItemsSource = dt
            End If
        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' One row of the cost table. location is lowercased on load and matched against "system",
    ''' "client" and "matter"; size is either a page size or "default"; cost is a per-page amount.
    ''' </summary>
    Private Structure PrintLedgerCost
        Public location As String
        Public size As String
        Public iscolour As Boolean
        Public cost As Decimal
    End Structure

    Private plcList As List(Of PrintLedgerCost)
    Private Sub LoadCosts()
        Try
            ' The list is recreated before the query runs, so a failed or empty query leaves it
            ' empty rather than Nothing, and DetailsChanged then computes a cost of zero.
            plcList = New Generic.List(Of PrintLedgerCost)
            Dim ds As New DataSet
            Dim params(2) As System.Data.OleDb.OleDbParameter
            params(0) = New System.Data.OleDb.OleDbParameter("@RecordID", String.Empty)
            params(1) = New System.Data.OleDb.OleDbParameter("@Location", "all")
            params(2) = New System.Data.OleDb.OleDbParameter("@Code", oMainWindow.moCurrentMatter.MatterCode)
            ds = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchPrintLedgerCost"), params, True)
            If DataSetSafeToUse(ds, 0) = 0 Then
                For Each dr As DataRow In ds.Tables(0).Rows
                    Dim plc As New PrintLedgerCost
                    plc.location = Convert.ToString(dr("Location")).ToLower
                    plc.size = dr("Size")
                    ' Only the text "yes", in any case, counts as colour; any other value,
                    ' including an empty one, is stored as not colour.
                    plc.iscolour = IIf(Convert.ToString(dr("IsColour")).ToLower = "yes", True, False)
                    plc.cost = Convert.ToDecimal(dr("Cost"))
                    plcList.Add(plc)
                Next
            End If
        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub LoadData()
        Try
            SetBusy()
            Dim xdDoc As New System.Xml.XmlDocument
            Dim xeTemp As System.Xml.XmlNode
            Dim xaTemp As System.Xml.XmlAttribute

            ' The request is one element, for example <search function="FETCH" recordid="42"/> for
            ' RecordID 42.
            xeTemp = xdDoc.CreateElement("search")
            xdDoc.AppendChild(xeTemp)

            xaTemp = xdDoc.CreateAttribute("function")
            xaTemp.Value = "FETCH"
            xeTemp.Attributes.SetNamedItem(xaTemp)

            xaTemp = xdDoc.CreateAttribute("recordid")
            xaTemp.Value = RecordID.ToString
            xeTemp.Attributes.SetNamedItem(xaTemp)

            Dim ds As DataSet = FillDataSetWithoutTransactionStayConnected("FetchPrintLedger", xdDoc.OuterXml)
            ' The handler list and cost table load before any control is filled, so that the
            ' handler value set on lkHandler has items to match.
            LoadHandlerCodes()
            LoadCosts()
            If DataSetSafeToUse(ds, 0) = 0 Then
                lkHandler.EditValue = ds.Tables(0).Rows(0)("Handler")
                txtFilename.EditValue = ds.Tables(0).Rows(0)("FileName")
                txtDeviceName.EditValue = ds.Tables(0).Rows(0)("DeviceName")
                ' Only the value "1" checks the box. The Checked event this raises is ignored by
                ' DetailsChanged, because finishedLoading is still False at this point.
                If ds.Tables(0).Rows(0)("IsColorPrinter") = "1" Then
                    chkIsColour.IsChecked = True
                Else
                    chkIsColour.IsChecked = False
                End If
                txtPageSize.EditValue = ds.Tables(0).Rows(0)("PageSize")
                txtStatus.EditValue = ds.Tables(0).Rows(0)("Status")

                ' Each of these three fields is set only when its column exists and holds text;
                ' otherwise the editor keeps its empty default.
                If ColumnSafeToUse(ds, "NoOfPages", 0, 0) = 0 AndAlso Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("NoOfPages")) Then txtNumPages.EditValue = ds.Tables(0).Rows(0)("NoOfPages")
                If ColumnSafeToUse(ds, "Cost", 0, 0) = 0 AndAlso Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("Cost")) Then txtCost.EditValue = ds.Tables(0).Rows(0)("Cost")
                If ColumnSafeToUse(ds, "NoOfCopies", 0, 0) = 0 AndAlso Not String.IsNullOrEmpty(ds.Tables(0).Rows(0)("NoOfCopies")) Then txtNumCopies.EditValue = ds.Tables(0).Rows(0)("NoOfCopies")

                ' A present, non-"0" InvoiceNo disables every editor and the Save button; when the
                ' column is missing, the record stays editable.
                If ColumnSafeToUse(ds, "InvoiceNo", 0, 0) = 0 AndAlso ds.Tables(0).Rows(0)("InvoiceNo").ToString <> "0" Then
                    lkHandler.IsEnabled = False
                    txtFilename.IsEnabled = False
                    txtDeviceName.IsEnabled = False
                    chkIsColour.IsEnabled = False
                    txtPageSize.IsEnabled = False
                    txtNumPages.IsEnabled = False
                    txtCost.IsEnabled = False
                    txtNumCopies.IsEnabled = False
                    txtStatus.IsEnabled = False
                    btnSave.IsEnabled = False
                End If
            End If
        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a &lt;data function="UPDATE" …&gt; element whose attributes carry the editor values,
    ''' plus a child record element holding RecordID. It returns True on success. Any exception,
    ''' including the one thrown for a Nothing result, goes to the application exception handler,
    ''' and the function returns False.
    ''' </summary>
    Public Function SaveData() As Boolean
        Try
            SetBusy()
            Dim xdDoc As New System.Xml.XmlDocument
            Dim xeRoot As System.Xml.XmlElement = xdDoc.CreateElement("data")

            SimpleXMLAttribute(xdDoc, xeRoot, "function", "UPDATE")
            SimpleXMLAttribute(xdDoc, xeRoot, "handler", lkHandler.EditValue)
            SimpleXMLAttribute(xdDoc, xeRoot, "filename", txtFilename.EditValue)
            SimpleXMLAttribute(xdDoc, xeRoot, "devicename", txtDeviceName.EditValue)
            SimpleXMLAttribute(xdDoc, xeRoot, "noofpages", txtNumPages.EditValue)
            SimpleXMLAttribute(xdDoc, xeRoot, "iscolorprinter", IIf(chkIsColour.IsChecked.Value = True, "1", "0"))
            SimpleXMLAttribute(xdDoc, xeRoot, "pagesize", txtPageSize.EditValue)
            SimpleXMLAttribute(xdDoc, xeRoot, "status", txtStatus.EditValue)
            SimpleXMLAttribute(xdDoc, xeRoot, "who", msCurrentHandler)
            SimpleXMLAttribute(xdDoc, xeRoot, "cost", txtCost.EditValue)
            SimpleXMLAttribute(xdDoc, xeRoot, "noofcopies", txtNumCopies.Text)
            Call SimpleXMLElement(xdDoc, xeRoot, "record", RecordID.ToString)
            xdDoc.AppendChild(xeRoot)

            ' FillDataSetWithoutTransactionStayConnected returns Nothing on a failed call.
            If FillDataSetWithoutTransactionStayConnected("PrintLedgerFunctions", xdDoc.OuterXml) Is Nothing Then Throw New ApplicationException(DBCode.msLastError)
            Return True
        Catch ex As Exception
            Call Application.ApplicationExceptionHandler(Me, ex)
        End Try
        Return False
    End Function

    Private finishedLoading As Boolean = False
    ''' <summary>
    ''' Copy-count changes are not handled here, so the number of copies never enters the computed
    ''' cost.
    ''' </summary>
    Private Sub DetailsChanged(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtPageSize.EditValueChanged, txtNumPages.EditValueChanged, chkIsColour.Checked, chkIsColour.Unchecked
        ' plcList is Nothing only if LoadCosts has not run; finishedLoading blocks the events
        ' raised during construction.
        If Not plcList Is Nothing And finishedLoading Then
            'Cost - First the default cost
            Dim plcDict As New Dictionary(Of String, Decimal)
            ' Fills up to six slots. For each slot, the first matching row wins, and the
            ' ContainsKey checks skip later duplicates. "default" is compared in lowercase, but a
            ' specific size must equal the page size text exactly, including case. Because the
            ' branches are an ElseIf chain, each row fills at most one slot.
            For Each plc As PrintLedgerCost In plcList
                '1. System default
                If plc.location = "system" And plc.size.ToLower = "default" And plc.iscolour = chkIsColour.IsChecked And Not plcDict.ContainsKey("systemdefault") Then
                    plcDict.Add("systemdefault", plc.cost)
                    '2. system
                ElseIf plc.location = "system" And plc.size = txtPageSize.Text And plc.iscolour = chkIsColour.IsChecked And Not plcDict.ContainsKey("system") Then
                    plcDict.Add("system", plc.cost)
                    '3. firm/client default
                ElseIf plc.location = "client" And plc.size.ToLower = "default" And plc.iscolour = chkIsColour.IsChecked And Not plcDict.ContainsKey("clientdefault") Then
                    plcDict.Add("clientdefault", plc.cost)
                    '4. firm/client
                ElseIf plc.location = "client" And plc.size = txtPageSize.Text And plc.iscolour = chkIsColour.IsChecked And Not plcDict.ContainsKey("client") Then
                    plcDict.Add("client", plc.cost)
                    '5. matter default
                ElseIf plc.location = "matter" And plc.size.ToLower = "default" And plc.iscolour = chkIsColour.IsChecked And Not plcDict.ContainsKey("matterdefault") Then
                    plcDict.Add("matterdefault", plc.cost)
                    '6. matter size
                ElseIf plc.location = "matter" And plc.size = txtPageSize.Text And plc.iscolour = chkIsColour.IsChecked And Not plcDict.ContainsKey("matter") Then
                    plcDict.Add("matter", plc.cost)
                End If
            Next

            Dim cost As Decimal
            ' Picks the most specific slot found: matter size, then matter default, client size,
            ' client default, system size, and finally system default. Example: with a system
            ' default row of 0.50 and a matter A4 row of 0.80, page size A4 gives 0.80 per page,
            ' while A3 falls back to 0.50.
            If plcDict.ContainsKey("matter") Then
                cost = plcDict("matter")
            ElseIf plcDict.ContainsKey("matterdefault") Then
                cost = plcDict("matterdefault")
            ElseIf plcDict.ContainsKey("client") Then
                cost = plcDict("client")
            ElseIf plcDict.ContainsKey("clientdefault") Then
                cost = plcDict("clientdefault")
            ElseIf plcDict.ContainsKey("system") Then
                cost = plcDict("system")
            ElseIf plcDict.ContainsKey("systemdefault") Then
                cost = plcDict("systemdefault")
            Else
                ' When no row matches the colour setting, the cost per page is zero.
                cost = 0
            End If

            'times the number of pages; a cleared or non-whole count counts as none
            Dim nPages As Integer = 0
            Integer.TryParse(txtNumPages.Text, nPages)
            ' Example: 0.80 per page with "10" in the pages box gives 8.00; an entry of "abc" or
            ' "2.5" leaves nPages at 0 and gives 0.
            cost = cost * nPages
            ' Writing Text overwrites any cost that was loaded or typed in.
            txtCost.Text = Convert.ToString(cost)
        End If
    End Sub

End Class
