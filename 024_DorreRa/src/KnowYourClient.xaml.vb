' Drives a client information tab that shows a client's categories, activity, diary and other
' contact grids, a PDF preview and a set of financial figure tiles. The constructor restores the
' preview zoom from the application registry key, links each search box to its grid and loads
' layouts. When the tab is visible, ReloadPage hooks the top bar's matter selector and calls
' Initial_Load for the current matter's client. Initial_Load looks up the client group, rebinds
' the dropdowns and reloads grids, and each financial tile opens a modeless alert window keyed by
' an alert name and the stored client or group code. Category rows are added, changed or deleted
' through a dialog or a direct query, and each change is followed by ReloadCategory.
Imports System.Windows
Imports System.ServiceModel
Imports KHPreviewControl
Imports KHSkins
Imports KHWPFMatSearch

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm


#Region "Class Level Declarations"
    ''' <summary>
    ''' Matter selector taken from the main window's top bar and fetched again on every visible
    ''' reload; its NewMatterSelected event triggers reloads of this tab.
    ''' </summary>
    Dim m_oMatterSelector As MatterSelector
    Dim msCurrentMatterCode As String = String.Empty

    'Timers and variables to support refocus of certain items following closure of show child windows
    Private WithEvents OwnerWindow As Window
    Private WithEvents m_oMaintainOtherCaseDetail As MaintainOtherCaseDetailWindow

    ''' <summary>
    ''' Attachment load timer; KillMyTimers stops, disables and drops it, so a new one must be
    ''' created before it can run again.
    ''' </summary>
    Private WithEvents dtAttachmentLoad As Windows.Forms.Timer

    ''' <summary>
    ''' Group name from the first row of the GetKYCFinancial result; reset to empty at the start of
    ''' each Initial_Load.
    ''' </summary>
    Private _ClientGroupName As String

#End Region

    ''' <summary>
    ''' The Shared members below hold one value for every instance of this tab, not one per
    ''' instance.
    ''' </summary>
    Private Shared bLoadedBefore As Boolean = False
    Public Shared Property shrRecordId As Integer
    Public Shared Property shrCode As String
    Public Shared Property shrDISCHARGEDATE As String

#Region "Class Level Declarations"
    Private mbLoading As Boolean = False

#End Region

    Private gcDiaryRecordSelectedIndex As Integer = 0

#Region "Controls"
#End Region

#Region "Constructor"

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()


        ' Fit-to-width is the default, used whenever the stored setting is missing, unreadable or
        ' fails to parse.
        Dim bDefaultZoomFit As Boolean = True
        Dim oRegKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey
        Try
            ' A stored value that is not "True" or "False" fails the parse and keeps fit-to-width.
            If Not Boolean.TryParse(oRegKey.GetValue("KYCPageZoomFit", "True"), bDefaultZoomFit) Then bDefaultZoomFit = True
            pvPreview.PDFFitToWidth = bDefaultZoomFit
        Catch
            bDefaultZoomFit = True
            pvPreview.PDFFitToWidth = bDefaultZoomFit
        End Try

        ' A fixed zoom factor is read only when fit-to-width is off; for example a stored "False"
        ' with a factor of "150" sets the preview to 150.
        If bDefaultZoomFit = False Then
            Dim nDefaultZoomFactor As Double = 100
            Try
                If Double.TryParse(oRegKey.GetValue("KYCPageZoomFactor", "100"), nDefaultZoomFactor) Then

                    ' The Double is tested as a Boolean, so any nonzero factor is applied, while a
                    ' stored 0 falls back to fit-to-width, as does a factor that fails to parse.
                    If nDefaultZoomFactor Then
                        pvPreview.PDFZoomFactor = nDefaultZoomFactor
                    Else
                        'fit to width
                        pvPreview.PDFFitToWidth = True
                    End If
                Else
                    'fit to width
                    pvPreview.PDFFitToWidth = True
                End If
            Catch
                'fit to width
                pvPreview.PDFFitToWidth = True
            End Try
        End If

        ' Zoom changes made in the preview are written back to the registry by
        ' PDFZoomSettingChanged, so the next instance opens with them.
        AddHandler pvPreview.PDFZoomSettingChanged, AddressOf PDFZoomSettingChanged

        'Create the Grid
        gcCategories_Search.oGrid = gcCategories
        ' Each search box is given its grid and this tab as owner; the pairs are gcCategories,
        ' gcActivityGrid, gcDiaryRecord and gcOtherDetails.
        gcCategories_Search.oOwner = Me
        gcActivityGrid_Search.oGrid = gcActivityGrid
        gcActivityGrid_Search.oOwner = Me

        gcDiaryRecord_Search.oGrid = gcDiaryRecord
        gcDiaryRecord_Search.oOwner = Me


        dxgClientContact_Search.oGrid = gcOtherDetails
        dxgClientContact_Search.oOwner = Me

        OwnerWindow = Window.GetWindow(Me)
        ' Layouts are loaded before any contact data is fetched.
        LoadLayout()
        ActivityTabLoadLayout()
        FetchLatestOtherContactDetails()

        ' The main window's ribbon is switched to the client category view and made visible each
        ' time this tab is built.
        Dim oMain As DatabaseWindow = Globals.oMainWindow
        oMain.MainRibbonBar.grbHome.SetView("ClientCategory")
        oMain.MainRibbonBar.Visibility = Visibility.Visible

    End Sub
#End Region

    ''' <summary>
    ''' Saves the fit flag as "True" or "False" text, the form the constructor parses back. The zoom
    ''' factor is saved only when it is nonzero, so a zero factor leaves the previously stored
    ''' factor in place.
    ''' </summary>
    Private Sub PDFZoomSettingChanged()
        Dim oRegKey As Microsoft.Win32.RegistryKey = RegCode.GetAppRegistryKey()
        oRegKey.SetValue("KYCPageZoomFit", pvPreview.PDFFitToWidth.ToString)
        If pvPreview.PDFZoomFactor Then
            oRegKey.SetValue("KYCPageZoomFactor", pvPreview.PDFZoomFactor.ToString())
        End If
    End Sub
#Region "KillMyTimers"
    ''' <summary>
    ''' Each stop and disable step is wrapped separately, so a failure in one still lets the next
    ''' run and the field still ends as Nothing. The refocus counter is reset to 0 along with its
    ''' timer.
    ''' </summary>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements ICenterForm.KillMyTimers
        If dtAttachmentLoad IsNot Nothing Then
            Try
                dtAttachmentLoad.Stop()
            Catch

            End Try

            Try
                dtAttachmentLoad.Enabled = False
            Catch

            End Try

            dtAttachmentLoad = Nothing
        End If

        If mdtRefocusTimer IsNot Nothing Then
            mnRefocusCounter = 0
            Try
                mdtRefocusTimer.Stop()
            Catch
            End Try
            Try
                mdtRefocusTimer.Enabled = False
            Catch
            End Try
            Try
                mdtRefocusTimer = Nothing
            Catch
            End Try

        End If

    End Sub
#End Region

    ''' <summary>
    ''' Called through ICenterForm; it only reapplies access and does not reload any data.
    ''' </summary>
    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext
        'Get the Appropriate Access based on the positions of the specified User
        CurrentUser.SetControlAccess(Me)
    End Sub
#Region "ReloadPage"
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage

        Try
            ' Visibility 0 is Visibility.Visible, so a hidden or collapsed tab skips the reload
            ' entirely; any error in this block is swallowed.
            If Me.Visibility = 0 Then
                m_oMatterSelector = Globals.oMainWindow.ctrTopBar.ctrTopBarClientCase.MatterSelector
                Try
                    If m_oMatterSelector IsNot Nothing Then
                        ' The handler is detached and attached again on every visible reload, after
                        ' the current selector is fetched from the top bar, so it is held only once.
                        RemoveHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                        AddHandler m_oMatterSelector.NewMatterSelected, AddressOf m_oMatterSelector_NewMatterSelected
                    End If
                Catch
                End Try
                ' The busy state is set before Initial_Load runs its queries.
                BusyOrNot.SetBusy()
                Initial_Load(Globals.oMainWindow.moCurrentMatter.ClientCode, Globals.oMainWindow.moCurrentMatter.ClientName)

            End If
        Catch ex As Exception
            'Not too bothered here
        End Try

    End Sub
#End Region
    ''' <summary>
    ''' Raised by the top bar's matter selector. The busy state is set first, and a reload follows
    ''' only when a selector is held and this tab is visible.
    ''' </summary>
    Private Sub m_oMatterSelector_NewMatterSelected(ByVal sMatterCode As String)

        BusyOrNot.SetBusy()

        If m_oMatterSelector IsNot Nothing Then
            If Me.Visibility = 0 Then

                ' Globals.NewMatterSelected runs before Initial_Load, which reads the client code
                ' and name from the main window's current matter.
                Globals.NewMatterSelected()
                Initial_Load(Globals.oMainWindow.moCurrentMatter.ClientCode, Globals.oMainWindow.moCurrentMatter.ClientName)

            End If
        End If
    End Sub

#Region "Initial_Load"
    Private Sub Initial_Load(ClientCode As String, clientName As String)
        ' Any error is logged, and the remaining steps after the failing one are skipped, which
        ' can leave dropdowns or grids empty.
        Try

            ' The client code is stored for the financial tiles, which pass it to each alert
            ' window. The group fields are reset so that a failed lookup leaves them empty rather
            ' than holding the previous client's group.
            _ClientCode = ClientCode
            _ClientGroup = ""
            _ClientGroupName = ""
            Dim oDSClientGroup As System.Data.DataSet = Nothing
            Try
                ' The string array pairs names with values: client with the client code, and
                ' clientgroup with the current handler. Only the first row of the first table is
                ' read, and each column only if present, so a result without GroupName still sets
                ' the group code.
                oDSClientGroup = DBCode.FillDataSetWithoutTransactionStayConnected("GetKYCFinancial", New String() {"client", _ClientCode, "clientgroup", CurrentUser.msCurrentHandler})
                If oDSClientGroup IsNot Nothing Then
                    If oDSClientGroup.Tables.Count > 0 Then
                        If oDSClientGroup.Tables(0).Rows.Count > 0 Then
                            If oDSClientGroup.Tables(0).Columns.Contains("ClientGroup") Then
                                _ClientGroup = oDSClientGroup.Tables(0).Rows(0)("ClientGroup")
                            End If
                            If oDSClientGroup.Tables(0).Columns.Contains("GroupName") Then
                                _ClientGroupName = oDSClientGroup.Tables(0).Rows(0)("GroupName")
                            End If
                        End If
                    End If
                End If
            Catch

            End Try

            ' Dropdowns are emptied first so that a failed query below leaves them blank instead
            ' of showing the previous client's lists.
            cmbType.ItemsSource = Nothing
            cmbClientType.ItemsSource = Nothing
            cmdIntroductionBy.ItemsSource = Nothing
            cmbStatus.Items.Clear()

            Dim oDS As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("KYCLoadDropDown"), True)

            ' The result's first three tables feed type, client type and introduction-by, in that
            ' order.
            If Not oDS Is Nothing AndAlso oDS.Tables.Count > 0 Then
                cmbType.ItemsSource = oDS.Tables(0)
                cmbClientType.ItemsSource = oDS.Tables(1)
                cmdIntroductionBy.ItemsSource = oDS.Tables(2)
            End If

            ' Status choices are a fixed list with a blank first entry; the Clear above keeps
            ' repeat loads from adding them twice.
            cmbStatus.Items.Add("")
            cmbStatus.Items.Add("In Progress")
            cmbStatus.Items.Add("Complete")


            ' Form dropdowns, the grid and other contact details reload after the lookups above.
            LoadUDFFormDropDown()
            LoadGrid()

            FetchLatestOtherContactDetails()


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region

#Region "AddCategory"
    Private Sub btnCategoryInsert_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCategoryInsert.Click
        Insertcategory()
    End Sub
#End Region

#Region "EditCategory"
    ''' <summary>
    ''' The focused row must carry a RECORDID before ChangeCategory is called; ChangeCategory
    ''' repeats the check so it can also be called directly.
    ''' </summary>
    Private Sub btnCategoryChange_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCategoryChange.Click
        Dim ID As String = String.Empty
        If gcCategories.GetFocusedRowCellValue("RECORDID") IsNot Nothing Then
            ID = gcCategories.GetFocusedRowCellValue("RECORDID").ToString
        End If
        If Not [String].IsNullOrEmpty(ID) Then
            ChangeCategory()
        End If
    End Sub
#End Region

#Region "DeleteCategory"
    ''' <summary>
    ''' The delete runs only when the focused row has a RECORDID; confirmation is still asked for
    ''' inside DeleteCategory.
    ''' </summary>
    Private Sub btnCategoryDelete_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCategoryDelete.Click
        Dim ID As String = String.Empty

        If gcCategories.GetFocusedRowCellValue("RECORDID") IsNot Nothing Then
            ID = gcCategories.GetFocusedRowCellValue("RECORDID").ToString
        End If
        If Not [String].IsNullOrEmpty(ID) Then
            DeleteCategory()
        End If
    End Sub
#End Region

    ''' <summary>
    ''' Opens the category dialog modally for the current matter's client, with mode value 0, empty
    ''' code and type, and record id 0. The grid reloads only when the dialog returns True; False or
    ''' Nothing are both treated as False by If.
    ''' </summary>
    Public Sub Insertcategory()

        Dim nValue As Integer = 0
        Dim oResult As Nullable(Of Boolean) = New CategoryDialog(Globals.oMainWindow.moCurrentMatter.ClientCode, Globals.oMainWindow.moCurrentMatter.ClientName, nValue, "", "", 0) With {.Owner = Window.GetWindow(Me)}.ShowDialog

        If oResult Then
            ReloadCategory()
        End If

    End Sub

    ''' <summary>
    ''' Passes mode value 1 with the focused row's Code, CategoryType and RECORDID to the dialog.
    ''' After a save the grid is reloaded and focus is restored by row handle, which is a position,
    ''' so if the reload reorders rows a different record ends up focused.
    ''' </summary>
    Public Sub ChangeCategory()
        If gcCategories.VisibleRowCount > 0 Then
            'Then change that item again
            If gcCategories.GetFocusedRowCellValue("RECORDID") IsNot Nothing AndAlso _
                 Not gcCategories.GetFocusedRowCellValue("RECORDID").ToString = "" Then 'make sure there's something to change

                Dim nValue As Integer = 1
                Dim nFocusRow As Integer = gcCategories.View.FocusedRowHandle
                Dim oResult As Nullable(Of Boolean) = New CategoryDialog(Globals.oMainWindow.moCurrentMatter.ClientCode, Globals.oMainWindow.moCurrentMatter.ClientName, nValue _
                                                 , CStr(gcCategories.GetFocusedRowCellValue("Code")), CStr(gcCategories.GetFocusedRowCellValue("CategoryType")) _
                                                 , CInt(gcCategories.GetFocusedRowCellValue("RECORDID"))) With {.Owner = Window.GetWindow(Me)}.ShowDialog

                If oResult Then
                    ReloadCategory()
                    gcCategories.SelectItem(nFocusRow)
                    gcCategories.View.Focus()
                    gcCategories.View.FocusedRowHandle = nFocusRow
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Asks for confirmation with Yes and No buttons. Only a result of 1 runs the delete query,
    ''' binding the focused RECORDID to its single parameter, and then reloads the grid.
    ''' </summary>
    Public Sub DeleteCategory()

        If gcCategories.VisibleRowCount > 0 Then
            'make sure there's something to delete
            If gcCategories.GetFocusedRowCellValue("RECORDID") IsNot Nothing AndAlso _
               Not gcCategories.GetFocusedRowCellValue("RECORDID").ToString = "" Then

                Dim oMB As New List(Of String)
                oMB.Add(KHSkin.GetResourceString("YesButton"))
                oMB.Add(KHSkin.GetResourceString("NoButton"))
                Dim nResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfirmDeleteMsg"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, oMB, Nothing, 1)


                If nResult = 1 Then
                    Dim oParams(0) As System.Data.OleDb.OleDbParameter
                    oParams(0) = New System.Data.OleDb.OleDbParameter("@CATEGORYTYPE", gcCategories.GetFocusedRowCellValue("RECORDID"))
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CONDeleteCategory"), oParams, True)

                    'Do the following if you confirm deletion
                    ReloadCategory()
                End If

            End If
        End If

    End Sub
    ''' <summary>
    ''' Reloads categories for the main window's current matter client rather than the stored
    ''' _ClientCode; the returned table replaces the grid's source.
    ''' </summary>
    Public Sub ReloadCategory()
        Dim oParams(0) As System.Data.OleDb.OleDbParameter
        oParams(0) = New System.Data.OleDb.OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode)

        Dim dt As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("CONFetchCategoryDetails"), oParams)
        gcCategories.ItemsSource = dt

    End Sub


#Region "Open Dv3OpenMatter"


    ''' <summary>
    ''' Each financial tile opens a CaseAlertDialog owned by the host window, passing an alert name,
    ''' the "KnowYourClient" context and the client code stored by Initial_Load. Show is used rather
    ''' than ShowDialog, so several alert windows can be open at once; errors are logged and the tab
    ''' stays usable.
    ''' </summary>
    Private Sub tbFinancialUnitOpenMatters_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitOpenMatters.MouseUp
        Try
            Dim frmOpenMatter As New CaseAlertDialog("OpenMatter", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmOpenMatter.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try

    End Sub

#End Region

#Region "Open fw Open matter this year"


    ''' <summary>
    ''' Same pattern, with the OpenMatterThisYear alert.
    ''' </summary>
    Private Sub tbFinancialUnitOpenMattersThisYear_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitOpenMattersThisYear.MouseUp

        Try
            Dim frmOpenMatterThisYear As New CaseAlertDialog("OpenMatterThisYear", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmOpenMatterThisYear.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try

    End Sub
#End Region

#Region "Open fw Dormant"


    Private Sub tbFinancialUnitDormantMatters_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitDormantMatters.MouseUp

        Try
            Dim frmDormantMatter As New CaseAlertDialog("DormantMatter", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmDormantMatter.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try


    End Sub


#End Region

#Region "tbFinancialUnitInvoiceDatePassed"


    Private Sub tbFinancialUnitInvoiceDatePassed_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitInvoiceDatePassed.MouseUp

        Try
            Dim frmInvoiceDatePassed As New CaseAlertDialog("InvoiceDatePassed", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmInvoiceDatePassed.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try

    End Sub

#End Region

#Region "tbFinancialUnitNoEstimateFee"


    Private Sub tbFinancialUnitNoEstimateFee_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitNoEstimateFee.MouseUp

        Try
            Dim frmNoEstimateFee As New CaseAlertDialog("NoEstimateFee", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmNoEstimateFee.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try

    End Sub

#End Region

#Region "tbFinancialUnitApproachingEstimateFee"


    Private Sub tbFinancialUnitApproachingEstimateFee_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitApproachingEstimateFee.MouseUp

        Try
            Dim frmApproachingEstimateFee As New CaseAlertDialog("ApproachingEstimateFee", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmApproachingEstimateFee.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try


    End Sub

#End Region

#Region "tbFinancialUnitNoEstimateGiven"


    Private Sub tbFinancialUnitNoEstimateGiven_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitNoEstimateGiven.MouseUp

        Try
            Dim frmNoEstimateGiven As New CaseAlertDialog("NoEstimateGiven", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmNoEstimateGiven.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try

    End Sub

#End Region

#Region "tbFinancialUnitApproachingLockedUp"

    Private Sub tbFinancialUnitApproachingLockedUp_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitApproachingLockedUp.MouseUp
        Try
            Dim frmApproachingLockedUp As New CaseAlertDialog("ApproachingLockedUp", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmApproachingLockedUp.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try

    End Sub

#End Region

#Region "tbFinancialUnitOutstandingInvoices"


    Private Sub tbFinancialUnitOutstandingInvoices_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitOutstandingInvoices.MouseUp
        Try
            Dim frmOSInvoices As New CaseAlertDialog("OSInvoices", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmOSInvoices.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub

#End Region

#Region "tbFinancialUnitAverageDebtorDays"

    ''' <summary>
    ''' Average debtor days opens the same OSInvoices alert as the outstanding invoices tile.
    ''' </summary>
    Private Sub tbFinancialUnitAverageDebtorDays_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitAverageDebtorDays.MouseUp
        Try
            Dim frmOSInvoices As New CaseAlertDialog("OSInvoices", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmOSInvoices.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub


#End Region

#Region "tbFinancialMoneyFeesCurrent"


    Private Sub tbFinancialMoneyFeesCurrent_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyFeesCurrent.MouseUp
        Try
            Dim frmFeesCurrent As New CaseAlertDialog("FeesCurrent", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmFeesCurrent.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try

    End Sub

#End Region

#Region "tbFinancialMoneyFeesYTD"

    Private Sub tbFinancialMoneyFeesYTD_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyFeesYTD.MouseUp
        Try
            Dim frmFeesYTD As New CaseAlertDialog("FeesYTD", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmFeesYTD.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub


#End Region

#Region "tbFinancialMoneyFeesLastQuarter"

    Private Sub tbFinancialMoneyFeesLastQuarter_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyFeesLastQuarter.MouseUp
        Try
            Dim frmFeesLastQuarter As New CaseAlertDialog("FeesLastQuarter", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmFeesLastQuarter.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub


#End Region

#Region "tbFinancialMoneyDebtBal"

    ''' <summary>
    ''' The debt, outlay, client current and client deposit balance tiles all open the same
    ''' CurrentBalance alert.
    ''' </summary>
    Private Sub tbFinancialMoneyDebtBal_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyDebtBal.MouseUp

        Try
            Dim frmCurrentBalance As New CaseAlertDialog("CurrentBalance", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmCurrentBalance.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub
#End Region

#Region "tbFinancialMoneyOutlayBal"

    Private Sub tbFinancialMoneyOutlayBal_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyOutlayBal.MouseUp

        Try
            Dim frmCurrentBalance As New CaseAlertDialog("CurrentBalance", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmCurrentBalance.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub

#End Region

#Region "tbFinancialMoneyClientCurBal"

    Private Sub tbFinancialMoneyClientCurBal_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyClientCurBal.MouseUp

        Try
            Dim frmCurrentBalance As New CaseAlertDialog("CurrentBalance", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmCurrentBalance.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub


#End Region

#Region "tbFinancialMoneyClientDepBal"

    Private Sub tbFinancialMoneyClientDepBal_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyClientDepBal.MouseUp
        Try
            Dim frmCurrentBalance As New CaseAlertDialog("CurrentBalance", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmCurrentBalance.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub

#End Region

#Region "tbFinancialMoneyWIP"

    Private Sub tbFinancialMoneyWIP_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyWIP.MouseUp
        Try
            Dim frmWIP As New CaseAlertDialog("WIP", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmWIP.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub


#End Region

#Region "tbFinancialMoneyChargeLastMonth"

    ''' <summary>
    ''' Last month's charge tile opens the TimeRecLastMonth alert.
    ''' </summary>
    Private Sub tbFinancialMoneyChargeLastMonth_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyChargeLastMonth.MouseUp
        Try
            Dim frmTimeRecLastMonth As New CaseAlertDialog("TimeRecLastMonth", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmTimeRecLastMonth.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub

#End Region

#Region "tbFinancialMoneyValueOS"

    ''' <summary>
    ''' Value outstanding also uses the OSInvoices alert.
    ''' </summary>
    Private Sub tbFinancialMoneyValueOS_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialMoneyValueOS.MouseUp

        Try
            Dim frmOSInvoices As New CaseAlertDialog("OSInvoices", "KnowYourClient", _ClientCode) With {.Owner = Window.GetWindow(Me)}
            frmOSInvoices.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub

#End Region

    ''' <summary>
    ''' Uses the group context and _ClientGroup, so when the group lookup in Initial_Load found
    ''' nothing or failed, the alert receives an empty code.
    ''' </summary>
    Private Sub tbFinancialUnitOpenMattersClientGroup_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles tbFinancialUnitOpenMattersClientGroup.MouseUp


        Try
            Dim frmOpenMatter As New CaseAlertDialog("OpenMatter", "KnowYourClientGroup", _ClientGroup) With {.Owner = Window.GetWindow(Me)}
            frmOpenMatter.Show()
        Catch ex As System.Exception
            Application.LogHandledError(ex)

        End Try
    End Sub


End Class
