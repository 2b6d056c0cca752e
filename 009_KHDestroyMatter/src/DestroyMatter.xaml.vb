' Runs a five-page wizard that picks matters with no activity since a chosen date, narrowed by
' client, matter, fee earner, department and work type, and passes the ticked ones to the
' ScheduleDestroyMatters database call. ChangePage moves between pages. Reaching the selection
' page calls FetchMatters_Start, which runs FetchMatters on a BackgroundWorker and hands the
' dataset to the grid in FetchMatters_End. The filter values are copied into the d_ properties so
' the query runs again only when something changed. ClickFinish turns the ticked rows and the
' retain/delete options into job XML and sends it with the last search criteria. SaveFile exports
' the grid to a file.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Bars
Imports System.Data
Imports DevExpress.Xpf.Grid
Imports System.Windows.Media.Imaging
Imports KHCommonControls.CommonMethods
Imports System.Windows.Forms
Imports System.Windows.Input
Imports System.ComponentModel
Imports System.Net.WebRequestMethods
Imports DevExpress.XtraExport.Implementation
Imports System.IO


''' <summary>
''' Interaction logic for DestroyMatter.xaml
''' </summary>
Partial Public Class DestroyMatterWindow
    Implements KHBase.IDialog


#Region "Attributes"
    Private _Cancelled As Boolean
    ''' <summary>
    ''' These d_ values hold the filters used by the last fetch. FetchMatters_Start compares them
    ''' with the controls to decide whether to query again, and FetchMatters reads them on the
    ''' worker thread because it cannot touch the WPF controls.
    ''' </summary>
    Private _d_deLastActivity As DateTime
    Private _d_teClientFilter As String
    Private _d_teMatterFilter As String
    Private _d_teFEFilter As String
    Private _d_teDeptFilter As String
    Private _d_teWTypeFilter As String
    Private _User As String
    ''' <summary>
    ''' Holds the search XML of the most recent fetch. ClickFinish schedules nothing while it is
    ''' empty, so the selection page must have loaded data first.
    ''' </summary>
    Private _sCriteria As String

    ''' <summary>
    ''' Is non-Nothing only while a fetch is running or finishing. FetchMatters_End disposes it and
    ''' sets it back to Nothing.
    ''' </summary>
    Private bgwWorker As BackgroundWorker = Nothing
    ''' <summary>
    ''' Is written on the worker thread and bound to the grid after completion. While it is Nothing,
    ''' FetchMatters_Start always queries.
    ''' </summary>
    Dim dsMatters As DataSet = Nothing
#End Region


#Region "Properties"
    Public Property Cancelled() As Boolean Implements KHBase.IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal Value As Boolean)
            _Cancelled = Value
        End Set
    End Property


    Public Property d_deLastActivity As DateTime
        Get
            Return _d_deLastActivity
        End Get
        Set(value As DateTime)
            _d_deLastActivity = value
        End Set
    End Property

    Public Property d_teClientFilter As String
        Get
            Return _d_teClientFilter
        End Get
        Set(value As String)
            _d_teClientFilter = value
        End Set
    End Property

    Public Property d_teMatterFilter As String
        Get
            Return _d_teMatterFilter
        End Get
        Set(value As String)
            _d_teMatterFilter = value
        End Set
    End Property

    Public Property d_teFEFilter As String
        Get
            Return _d_teFEFilter
        End Get
        Set(value As String)
            _d_teFEFilter = value
        End Set
    End Property

    Public Property d_teDeptFilter As String
        Get
            Return _d_teDeptFilter
        End Get
        Set(value As String)
            _d_teDeptFilter = value
        End Set
    End Property

    Public Property d_teWTypeFilter As String
        Get
            Return _d_teWTypeFilter
        End Get
        Set(value As String)
            _d_teWTypeFilter = value
        End Set
    End Property

    Public Property User As String
        Get
            Return _User
        End Get
        Set(value As String)
            _User = value
        End Set
    End Property

    Private Property sCriteria As String
        Get
            Return _sCriteria
        End Get
        Set(value As String)
            _sCriteria = value
        End Set
    End Property


    Private _nMonthsOfInactivity As Integer = 0


    Private Property nMonthsOfInactivity As Integer
        Get
            Return _nMonthsOfInactivity
        End Get
        Set(value As Integer)
            _nMonthsOfInactivity = value
        End Set
    End Property

    Public ReadOnly Property MonthsOfInactivity As Integer
        Get
            ' The setting is read lazily and cached. If it is missing or not a number, TryParse
            ' leaves 0, so the read is tried again on every call and the default date becomes
            ' today.
            If nMonthsOfInactivity = 0 Then
                Integer.TryParse(KHCommonControls.SharedProc.GetConfigurationSetting("DestroyMatterMonthsLastActivity"), nMonthsOfInactivity)
            End If
            Return nMonthsOfInactivity
        End Get
    End Property

    Private _sRetainMatterText As String = "Ticking this box will mean the matter code will stay in the system, but all of the other data is removed. "

    Private Property sRetainMatterText As String
        Get
            Return _sRetainMatterText
        End Get
        Set(value As String)
            _sRetainMatterText = value
        End Set
    End Property


#End Region


#Region "Dialog Overrides"

    Public Sub HandleCancel() Implements KHBase.IDialog.HandleCancel
    End Sub

    Public Sub HandleAccepted() Implements KHBase.IDialog.HandleAccepted
    End Sub

    Private Sub IDialog_AfterLoad() Implements KHBase.IDialog.AfterLoad
        ' With the setting at 24, both the default and the latest selectable date are today minus
        ' 24 months, so the picker cannot choose a more recent cut-off.
        deLastActivity.DateTime = DateAdd(DateInterval.Month, -MonthsOfInactivity, Date.Today)
        deLastActivity.MaxValue = DateAdd(DateInterval.Month, -MonthsOfInactivity, Date.Today)

        btnPrevious.Visibility = Windows.Visibility.Visible
        btnNext.Visibility = Windows.Visibility.Visible
        btnFinish.Visibility = Windows.Visibility.Collapsed
        ' Starts on the welcome page with Previous disabled and Finish hidden, matching what
        ' ChangePage would set for index 0.
        pvWizard.SelectedIndex = 0
        btnPrevious.IsEnabled = False
        pvWizardWelcome.IsEnabled = True
    End Sub

#End Region

#Region "Window Set-Up"

    Public Sub New(ByVal sUser As String)

        ' Binds the data context before InitializeComponent, but the later assignment of Me makes
        ' the window its own data context, so XAML bindings resolve against these properties.
        Me.SetBinding(FrameworkElement.DataContextProperty, "DorreRa.KHSkin")

        ' This call is required by the designer.
        Me.InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.DataContext = Me

        ' An empty or missing user leaves User as Nothing. In VB, Nothing compares equal to
        ' String.Empty, so ClickFinish then skips scheduling.
        If Not String.IsNullOrEmpty(sUser) Then
            Me.User = sUser
        End If
    End Sub

    Public Sub New()
        Me.New(String.Empty)
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements KHBase.IDialog.KillMyTimers
    End Sub

#Region "Window and Control Events"


    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements KHBase.IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' Escape closes the window the same way as the close button, which also runs Window_Closing.
    ''' </summary>
    Private Sub DestroyMatter_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles MyBase.KeyDown
        If e.Key = Key.Escape Then
            Me.Close()
        End If
    End Sub

#End Region

#End Region


    Private Sub btnPrevious_Click()
        ChangePage(-1)
    End Sub

    Private Sub btnNext_Click()
        ChangePage(1)
    End Sub

    Private Sub btnFinish_Click()
        ClickFinish()
    End Sub

    Private Sub bbiTagAll_ItemClick() Handles bbiTagAll.ItemClick
        TagAll(gcMatters)
    End Sub

    Private Sub bbiUntagAll_ItemClick() Handles bbiUntagAll.ItemClick
        UnTagAll(gcMatters)
    End Sub

    ''' <summary>
    ''' Finish is enabled only when all three boxes (database backup, document backup and
    ''' confirmation) are ticked. Any tick or untick re-evaluates all three.
    ''' </summary>
    Private Sub CheckBoxes(sender As Object, e As EventArgs) Handles chkDBBackup.Checked, chkDocBackup.Checked, chkDBBackup.Unchecked, chkDocBackup.Unchecked, chkConfirm.Checked, chkConfirm.Unchecked
        If chkDBBackup.IsChecked = True And chkDocBackup.IsChecked = True And chkConfirm.IsChecked = True Then
            btnFinish.IsEnabled = True
        Else
            btnFinish.IsEnabled = False
        End If
    End Sub

    Private Sub btnPrint_Click(sender As Object, e As RoutedEventArgs) Handles btnPrint.Click

        SaveFile(tvMatters)

    End Sub

    ''' <summary>
    ''' Retaining the description only makes sense when the matter code is kept, so it is enabled
    ''' and cleared together with that box. Deleting clients with no matters is unticked and locked
    ''' while matters are kept.
    ''' </summary>
    Private Sub chkRetainMatter_Checked(sender As Object, e As RoutedEventArgs) Handles chkRetainMatter.Checked, chkRetainMatter.Unchecked
        If chkRetainMatter.IsChecked = True Then
            chkRetainDescription.IsEnabled = True
            chkDeleteClientsWithNoMatters.IsChecked = False
            chkDeleteClientsWithNoMatters.IsEnabled = False
        Else
            chkRetainDescription.IsChecked = False
            chkRetainDescription.IsEnabled = False
            chkDeleteClientsWithNoMatters.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Called each time the selection page (index 3) is shown. It queries only when a filter
    ''' changed or nothing has been loaded yet.
    ''' </summary>
    Private Sub FetchMatters_Start()

        'Check if anything has actually changed, just in case they have clicked Next > Next > Back >Back >Next >next >next etc
        If bgwWorker IsNot Nothing Then
            ' A fetch already in progress is left alone. The snapshot is not updated here, so the
            ' next visit compares against the values the running fetch used.
            If bgwWorker.IsBusy Then
                Exit Sub
            End If
        End If

        ' Example: going Next to page 3, Back to 2 and Next again with the same filters finds
        ' every value equal and dsMatters set, so no new query runs.
        Dim bGoGetNewData As Boolean = False
        If (d_deLastActivity <> deLastActivity.DateTime) Or _
            (d_teClientFilter <> teClientFilter.Text) Or _
            (d_teMatterFilter <> teMatterFilter.Text) Or _
            (d_teFEFilter <> teFEFilter.Text) Or _
            (d_teDeptFilter <> teDeptFilter.Text) Or _
            (d_teWTypeFilter <> teWTypeFilter.Text) Or _
            (dsMatters Is Nothing) Then
            bGoGetNewData = True
        End If

        d_deLastActivity = deLastActivity.DateTime
        d_teClientFilter = teClientFilter.Text
        d_teMatterFilter = teMatterFilter.Text
        d_teFEFilter = teFEFilter.Text
        d_teDeptFilter = teDeptFilter.Text
        d_teWTypeFilter = teWTypeFilter.Text

        ' The snapshot is updated before this exit, so it always reflects the controls as they
        ' were when the page was last entered.
        If bGoGetNewData = False Then Exit Sub
        bgwWorker = New BackgroundWorker
        bgwWorker.WorkerReportsProgress = False
        bgwWorker.WorkerSupportsCancellation = False

        AddHandler bgwWorker.DoWork, AddressOf FetchMatters
        AddHandler bgwWorker.RunWorkerCompleted, AddressOf FetchMatters_End

        ' The grid and print button are locked until FetchMatters_End runs, so the user cannot
        ' tick rows or export a half-loaded list.
        btnPrint.IsEnabled = False
        gcMatters.IsHitTestVisible = False
        gcMatters.ShowLoadingPanel = True
        bgwWorker.RunWorkerAsync()
    End Sub

    ''' <summary>
    ''' Runs on the worker thread. It builds a search element from the snapshot values and stores
    ''' both the XML string and the returned dataset for the completion handler.
    ''' </summary>
    Private Sub FetchMatters()
        Try
            Dim SbXmlDoc As New System.Xml.XmlDocument
            Dim SbXmlEle As System.Xml.XmlElement
            SbXmlEle = SbXmlDoc.CreateElement("search")
            ' The cut-off date is sent as yyyyMMdd text. For example, the 5th of March would be
            ' sent as the year followed by 0305.
            SimpleXMLAttribute(SbXmlDoc, SbXmlEle, "lastactdate", Convert.ToDateTime(d_deLastActivity).ToString("yyyyMMdd"))
            SimpleXMLAttribute(SbXmlDoc, SbXmlEle, "client", d_teClientFilter)
            SimpleXMLAttribute(SbXmlDoc, SbXmlEle, "matter", d_teMatterFilter)
            SimpleXMLAttribute(SbXmlDoc, SbXmlEle, "feeearner", d_teFEFilter)
            SimpleXMLAttribute(SbXmlDoc, SbXmlEle, "department", d_teDeptFilter)
            SimpleXMLAttribute(SbXmlDoc, SbXmlEle, "worktype", d_teWTypeFilter)
            SbXmlDoc.AppendChild(SbXmlEle)
            sCriteria = SbXmlDoc.OuterXml

            ' sCriteria is set before the query, so it keeps the last search even if the query
            ' fails.
            dsMatters = DBCode.FillDataSet("FetchMattersToPurge", SbXmlDoc.OuterXml)
            If DataSetSafeToUse(dsMatters, 0) = 0 Then
                ' Columns.Add with only a name creates a String column. Assigning True stores the
                ' text "True", which is why the selection loops compare with "True". Every
                ' returned row starts ticked.
                dsMatters.Tables(0).Columns.Add("Checked")
                For i = 0 To dsMatters.Tables(0).Rows.Count - 1
                    dsMatters.Tables(0).Rows(i).Item("Checked") = True
                Next
            End If
        Catch ex As Exception
            ' Errors are only logged. RunWorkerCompleted still fires, so FetchMatters_End
            ' re-enables the grid either way.
            RaiseLogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Raised through RunWorkerCompleted on the UI thread, because the worker was created there.
    ''' That makes it safe to update the grid.
    ''' </summary>
    Private Sub FetchMatters_End()
        If dsMatters IsNot Nothing Then
            gcMatters.ItemsSource = dsMatters.Tables(0)
        End If
        ' The first column is made editable so rows can be ticked and unticked by hand.
        gcMatters.Columns(0).ReadOnly = False
        gcMatters.ShowLoadingPanel = False
        gcMatters.IsHitTestVisible = True
        btnPrint.IsEnabled = True
        If Not bgwWorker Is Nothing Then
            bgwWorker.Dispose()
        End If
        bgwWorker = Nothing
    End Sub

    ''' <summary>
    ''' Direction is +1 or -1. Pages run from 0 (welcome) to 4 (confirm), and a move past either end
    ''' is ignored. The buttons and page states are still refreshed.
    ''' </summary>
    Private Sub ChangePage(Direction As Integer)
        Try
            ' Example: at index 4, a Next does not change the index. At index 3, Next moves to 4,
            ' which hides Next and shows Finish.
            If (Direction > 0 And pvWizard.SelectedIndex < 4) Or (Direction < 0 And pvWizard.SelectedIndex > 0) Then
                pvWizard.SelectedIndex += Direction 'Move To The Next/Previous Page
            End If
            If pvWizard.SelectedIndex < 4 Then
                btnNext.Visibility = Windows.Visibility.Visible
                btnFinish.Visibility = Windows.Visibility.Collapsed
            Else
                btnNext.Visibility = Windows.Visibility.Collapsed
                btnFinish.Visibility = Windows.Visibility.Visible
            End If

            If pvWizard.SelectedIndex = 0 Then
                btnPrevious.IsEnabled = False
            Else
                btnPrevious.IsEnabled = True
            End If

            ' Only the current page is enabled, so controls on hidden pages cannot take input or
            ' focus.
            pvWizardWelcome.IsEnabled = pvWizard.SelectedIndex = 0
            pvWizardSettings.IsEnabled = pvWizard.SelectedIndex = 1
            pvWizardCriteria.IsEnabled = pvWizard.SelectedIndex = 2
            pvWizardSelect.IsEnabled = pvWizard.SelectedIndex = 3
            pvWizardConfirm.IsEnabled = pvWizard.SelectedIndex = 4


            ' The matter list loads on entering the selection page, after the settings and
            ' criteria pages have been filled in.
            If pvWizard.SelectedIndex = 3 Then
                'Select screen is being shown - lets get the data and load it up...
                FetchMatters_Start()
            ElseIf pvWizard.SelectedIndex = 4 Then
                'Confirm Screen is being shown
                btnFinish.IsEnabled = False


                Dim nChecked As Integer = 0
                For nRowLoop = 0 To gcMatters.VisibleRowCount - 1
                    If gcMatters.GetCellValue(nRowLoop, "Checked") = "True" Then
                        nChecked = nChecked + 1
                    End If
                Next


            End If

        Catch ex As Exception
            RaiseLogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Builds a job element with four Y/N option attributes and one matter child per ticked row,
    ''' then schedules it with the user and the search criteria. It closes the window on success.
    ''' </summary>
    Private Sub ClickFinish()
        Try

            Dim SbXmlDoc As New System.Xml.XmlDocument
            Dim SbXmlEle As System.Xml.XmlElement
            SbXmlEle = SbXmlDoc.CreateElement("job")

            ' Each option is encoded as "Y" when ticked and "N" otherwise.
            SimpleXMLAttribute(SbXmlDoc, SbXmlEle, "retainmatter", IIf(chkRetainMatter.IsChecked.Value, "Y", "N"))
            SimpleXMLAttribute(SbXmlDoc, SbXmlEle, "retaindescription", IIf(chkRetainDescription.IsChecked.Value, "Y", "N"))
            SimpleXMLAttribute(SbXmlDoc, SbXmlEle, "deleteclient", IIf(chkDeleteClientsWithNoMatters.IsChecked.Value, "Y", "N"))
            SimpleXMLAttribute(SbXmlDoc, SbXmlEle, "retainstrongroom", IIf(chkRetainStrongroom.IsChecked.Value, "Y", "N"))

            If gcMatters.VisibleRowCount > 0 Then

                Dim nRowHandle As Integer = gcMatters.View.FocusedRowHandle
                For nRowLoop = 0 To gcMatters.VisibleRowCount - 1
                    ' Only rows whose Checked text is "True" are added to the job, and each one is
                    ' identified by its Matter value.
                    If gcMatters.GetCellValue(nRowLoop, "Checked") = "True" Then
                        SimpleXMLElement(SbXmlDoc, SbXmlEle, "matter", gcMatters.GetCellValue(nRowLoop, "Matter").ToString)
                    End If
                Next
            End If

            SbXmlDoc.AppendChild(SbXmlEle)


            ' When there is no user or no fetch has run, the window simply closes without
            ' scheduling anything.
            If User <> String.Empty And sCriteria <> String.Empty Then
                Dim ds As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("ScheduleDestroyMatters", User, sCriteria, SbXmlDoc.OuterXml)
                ' A Nothing result becomes an exception carrying the database error text. The
                ' Catch logs it, and Me.Close is skipped, so the window stays open.
                If ds Is Nothing Then Throw New InvalidOperationException(DBCode.moKHD.KHError)

            End If

            Me.Close()

        Catch ex As Exception
            RaiseLogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Ticks every row the grid currently shows. Rows hidden by grid filtering are not changed.
    ''' </summary>
    Private Sub TagAll(oGridName As GridControl)
        Try
            If oGridName.VisibleRowCount > 0 Then
                Dim nRowHandle As Integer = oGridName.View.FocusedRowHandle
                For nRowLoop = 0 To oGridName.VisibleRowCount - 1
                    oGridName.SetCellValue(nRowLoop, "Checked", True)
                Next
            End If
        Catch ex As Exception
            RaiseLogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Clears the tick on every visible row. The Checked column then holds "False", so ClickFinish
    ''' skips those rows.
    ''' </summary>
    Private Sub UnTagAll(oGridName As GridControl)
        Try
            If oGridName.VisibleRowCount > 0 Then
                For nRowLoop = 0 To oGridName.VisibleRowCount - 1
                    oGridName.SetCellValue(nRowLoop, "Checked", False)
                Next
            End If
        Catch ex As Exception
            RaiseLogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Loads an image from the Images folder of the application's resources through a pack URI.
    ''' </summary>
    Private Function GetImage(ByVal resourceName As String) As BitmapFrame
        Return BitmapFrame.Create(New Uri("pack://application:,,,/Images/" + resourceName, UriKind.Absolute))
    End Function

    ''' <summary>
    ''' Asks for a file name, exports the table view in the requested format, then opens the saved
    ''' file. Failures show a message instead of being thrown.
    ''' </summary>
    Public Sub SaveFile(ByRef tvTarget As TableView, Optional FileType As Integer = escExportFileType.EXCEL) 'Excel (3) is the default

        If tvTarget IsNot Nothing Then

            Try
                Dim SaveFileDialog1 As New SaveFileDialog()
                SaveFileDialog1.FilterIndex = 2
                SaveFileDialog1.RestoreDirectory = True
                Select Case FileType ' Built in DevEx export formats + Excel to save mass printing.
                    Case escExportFileType.PDF
                        SaveFileDialog1.Filter = "PDF Files|*.pdf"
                    Case escExportFileType.TEXT : SaveFileDialog1.Filter = "TEXT Files|*.txt"
                    Case escExportFileType.RTF : SaveFileDialog1.Filter = "RTF Files|*.rtf"
                    Case escExportFileType.EXCEL : SaveFileDialog1.Filter = "Excel File|*.xls|Excel File|*.xlsx"
                End Select

                ' The WinForms dialog is given this WPF window, wrapped, as its owner so it stays
                ' modal to the wizard.
                If SaveFileDialog1.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = Windows.Forms.DialogResult.OK Then
                    Dim pc As DevExpress.Xpf.Printing.PrintableControlLink
                    Dim ext As String() 'Needed for XLS / XLSX
                    ' Best fit is turned on only for the export so columns size to their content,
                    ' and it is turned off again afterwards.
                    tvTarget.AllowBestFit = True
                    Dim sFileAndPath As String = ""

                    sFileAndPath = SaveFileDialog1.FileName
                    Select Case FileType ' Built in DevEx export formats and Excel to save mass printing.
                        Case escExportFileType.PDF
                            ' PDF and RTF go through a printable link set to landscape B4, fitted
                            ' to one page wide, and the document must be created before it is
                            ' exported.
                            pc = New DevExpress.Xpf.Printing.PrintableControlLink(tvTarget)
                            pc.Landscape = True
                            pc.PaperKind = System.Drawing.Printing.PaperKind.B4
                            pc.PrintingSystem.Document.AutoFitToPagesWidth = 1

                            pc.CreateDocument()
                            pc.ExportToPdf(sFileAndPath)

                        Case escExportFileType.TEXT
                            tvTarget.ExportToText(sFileAndPath)
                        Case escExportFileType.RTF
                            pc = New DevExpress.Xpf.Printing.PrintableControlLink(tvTarget)
                            pc.Landscape = True
                            pc.PaperKind = System.Drawing.Printing.PaperKind.B4
                            pc.PrintingSystem.Document.AutoFitToPagesWidth = 1

                            pc.CreateDocument()
                            pc.ExportToRtf(sFileAndPath)
                        Case escExportFileType.EXCEL
                            ' Only "xls" after the last dot, in any case, gives the XLS format.
                            ' Anything else, including a name with no dot, is written as XLSX.
                            ext = sFileAndPath.Split(".")
                            If ext(ext.Length - 1).ToLower = "xls" Then
                                tvTarget.ExportToXls(sFileAndPath)
                            Else
                                tvTarget.ExportToXlsx(sFileAndPath)
                            End If
                    End Select

                    Dim sPath As String() = sFileAndPath.Split("\")
                    ' Opens the saved file with its default program, but only once it is confirmed
                    ' to exist.
                    If KHNetworkSecurity.NetworkSecurity.FileExists(sFileAndPath.Trim) Then
                        System.Diagnostics.Process.Start(sFileAndPath)
                    End If

                    tvTarget.AllowBestFit = False
                End If
                SaveFileDialog1 = Nothing
            Catch ex As Exception
                ' Any failure in the dialog or the export shows a single-button message saying the
                ' file could not be created.
                Dim aoButtonList As New List(Of String)
                aoButtonList.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileCannotCreate"), ResCode.GetResourceString("TimeLedger"), b.IconType.Question, aoButtonList, Nothing, 1)

                aoButtonList = Nothing
            End Try
        End If
    End Sub

End Class
