Imports DorreRa.XMLFunctions
Imports System.Drawing
Imports EvlavelData
Imports DevExpress.Xpf.Printing
Imports System.Data.SqlClient.SqlConnection
Imports DevExpress.Xpf.Grid.LookUp
Imports DevExpress.Xpf.Grid
Imports System.Security.Cryptography
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Editors.Helpers

Partial Public Class ChequeRequestDialog
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Set on the first call to InitializeComponent so later calls return at once. Building twice
    ''' would try to add elements that already have a parent.
    ''' </summary>
    Private _contentLoaded As Boolean

    ''' <summary>
    ''' These two text blocks fill the status bar: InitializeComponent adds txtRequestedBy as column
    ''' 0 and lblReqNo as column 1 of gStatusbar.
    ''' </summary>
    Friend WithEvents txtRequestedBy As System.Windows.Controls.TextBlock
    Friend WithEvents lblReqNo As System.Windows.Controls.TextBlock

    Private Enum ValidationResult
        StayOnScreen
        ExitScreen
        ValidationPassed
    End Enum

    Public Sub InitializeComponent()
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True

        ChequeRequestSAM4 = Me

        gMain = New System.Windows.Controls.Grid()
        tcCheque = New DevExpress.Xpf.Core.DXTabControl()
        tbCheque = New DevExpress.Xpf.Core.DXTabItem()
        gBody = New System.Windows.Controls.Grid()
        gEditControls = New System.Windows.Controls.Grid()
        leBanks = New System.Windows.Controls.TextBox()
        leBanksDescription = New System.Windows.Controls.TextBlock()
        chkEFTViewbox = New System.Windows.Controls.Viewbox()
        chkEFTYorN = New System.Windows.Controls.CheckBox()
        deRequestDate = New KHCommonControls.DatePicker()
        lePayee = New MyLookupControl()
        txtValue = New DevExpress.Xpf.Editors.TextEdit()
        chkClientPaymentViewbox = New System.Windows.Controls.Viewbox()
        chkClientPayment = New System.Windows.Controls.CheckBox()
        grdSelectClientPayment = New System.Windows.Controls.Grid()
        txtClientCode = New DevExpress.Xpf.Editors.TextEdit()
        btnClearCode = New System.Windows.Controls.Image()
        btnSelectContact = New System.Windows.Controls.Button()
        leFeeEarner = New MyLookupControl()
        chkThirdParty = New System.Windows.Controls.CheckBox()
        leNarratives = New MyLookupControl()
        btnNarrSuffix = New System.Windows.Controls.Primitives.ToggleButton()
        btnNarrPrefix = New System.Windows.Controls.Primitives.ToggleButton()
        txtNotes = New System.Windows.Controls.TextBox()
        msCase = New MatterSelector()
        txtMatterCode = New DevExpress.Xpf.Grid.LookUp.LookUpEdit()
        Dim gLedger As New System.Windows.Controls.Grid()
        tbClientName = New System.Windows.Controls.TextBlock()
        tbMatterDescription = New System.Windows.Controls.TextBlock()
        tbClientOrDeposit = New System.Windows.Controls.TextBlock()
        chkOnceOffPaymentViewbox = New System.Windows.Controls.Viewbox()
        chkOnceOffPayment = New System.Windows.Controls.CheckBox()
        lkCaseAssociate = New DevExpress.Xpf.Grid.LookUp.LookUpEdit()
        tbOutlayCode = New System.Windows.Controls.TextBlock()
        leOutlayCodes = New MyLookupControl()
        tbOutlayBalance = New System.Windows.Controls.TextBlock()
        txtOutlayAccount = New System.Windows.Controls.TextBox()
        tbClientCurAccount = New System.Windows.Controls.TextBlock()
        txtClientCurAccount = New System.Windows.Controls.TextBox()
        tbClientCurAdjusted = New System.Windows.Controls.TextBlock()
        txtClientCurAdjusted = New System.Windows.Controls.TextBox()
        leLedgerNarratives = New MyLookupControl()
        gButtons = New System.Windows.Controls.Grid()
        btnPrint = New System.Windows.Controls.Button()
        lblError = New System.Windows.Controls.Label()
        btnOk = New System.Windows.Controls.Button()
        btnCancel = New System.Windows.Controls.Button()
        gReleaseControls = New System.Windows.Controls.Grid()
        chkNotifyRelease = New System.Windows.Controls.CheckBox()
        btnRelease = New System.Windows.Controls.Button()
        btnReturn = New System.Windows.Controls.Button()
        tbLog = New DevExpress.Xpf.Core.DXTabItem()
        gLog = New System.Windows.Controls.Grid()
        dxgLog = New DevExpress.Xpf.Grid.GridControl()
        gStatusbar = New System.Windows.Controls.Grid()
        txtRequestedBy = New System.Windows.Controls.TextBlock()
        lblReqNo = New System.Windows.Controls.TextBlock()

        ' Check boxes sit inside their view boxes
        chkEFTViewbox.Child = chkEFTYorN
        chkClientPaymentViewbox.Child = chkClientPayment
        chkOnceOffPaymentViewbox.Child = chkOnceOffPayment

        ' Client code selection
        AddLayoutColumn(grdSelectClientPayment, txtClientCode)
        AddLayoutColumn(grdSelectClientPayment, btnClearCode)
        AddLayoutColumn(grdSelectClientPayment, btnSelectContact)

        ' Client and matter details open the ledger on click
        AddLayoutRow(gLedger, tbClientName)
        AddLayoutRow(gLedger, tbMatterDescription)
        AddLayoutRow(gLedger, tbClientOrDeposit)

        ' Button in the case associate popup
        Dim addProfessionalFactory As New System.Windows.FrameworkElementFactory(GetType(System.Windows.Controls.Button))
        addProfessionalFactory.AddHandler(System.Windows.Controls.Primitives.ButtonBase.ClickEvent, New System.Windows.RoutedEventHandler(AddressOf btn_AddProfessional_Click))
        Dim addProfessionalTemplate As New System.Windows.Controls.ControlTemplate()
        addProfessionalTemplate.VisualTree = addProfessionalFactory
        lkCaseAssociate.PopupBottomAreaTemplate = addProfessionalTemplate

        ' Edit controls
        AddLayoutRow(gEditControls, leBanks)
        AddLayoutRow(gEditControls, leBanksDescription)
        AddLayoutRow(gEditControls, chkEFTViewbox)
        AddLayoutRow(gEditControls, deRequestDate)
        AddLayoutRow(gEditControls, lePayee)
        AddLayoutRow(gEditControls, txtValue)
        AddLayoutRow(gEditControls, chkClientPaymentViewbox)
        AddLayoutRow(gEditControls, grdSelectClientPayment)
        AddLayoutRow(gEditControls, leFeeEarner)
        AddLayoutRow(gEditControls, chkThirdParty)
        AddLayoutRow(gEditControls, leNarratives)
        AddLayoutRow(gEditControls, btnNarrSuffix)
        AddLayoutRow(gEditControls, btnNarrPrefix)
        AddLayoutRow(gEditControls, txtNotes)
        AddLayoutRow(gEditControls, msCase)
        AddLayoutRow(gEditControls, txtMatterCode)
        AddLayoutRow(gEditControls, gLedger)
        AddLayoutRow(gEditControls, chkOnceOffPaymentViewbox)
        AddLayoutRow(gEditControls, lkCaseAssociate)
        AddLayoutRow(gEditControls, tbOutlayCode)
        AddLayoutRow(gEditControls, leOutlayCodes)
        AddLayoutRow(gEditControls, tbOutlayBalance)
        AddLayoutRow(gEditControls, txtOutlayAccount)
        AddLayoutRow(gEditControls, tbClientCurAccount)
        AddLayoutRow(gEditControls, txtClientCurAccount)
        AddLayoutRow(gEditControls, tbClientCurAdjusted)
        AddLayoutRow(gEditControls, txtClientCurAdjusted)
        AddLayoutRow(gEditControls, leLedgerNarratives)

        ' Release controls
        AddLayoutColumn(gReleaseControls, chkNotifyRelease)
        AddLayoutColumn(gReleaseControls, btnRelease)
        AddLayoutColumn(gReleaseControls, btnReturn)

        ' Buttons
        AddLayoutColumn(gButtons, btnPrint)
        AddLayoutColumn(gButtons, lblError)
        AddLayoutColumn(gButtons, btnOk)
        AddLayoutColumn(gButtons, btnCancel)
        AddLayoutColumn(gButtons, gReleaseControls)

        ' Cheque tab
        gBody.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
        gBody.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = System.Windows.GridLength.Auto})
        System.Windows.Controls.Grid.SetRow(gEditControls, 0)
        System.Windows.Controls.Grid.SetRow(gButtons, 1)
        gBody.Children.Add(gEditControls)
        gBody.Children.Add(gButtons)
        tbCheque.Content = gBody

        ' Log tab
        gLog.Children.Add(dxgLog)
        tbLog.Content = gLog

        tcCheque.Items.Add(tbCheque)
        tcCheque.Items.Add(tbLog)

        ' Status bar
        AddLayoutColumn(gStatusbar, txtRequestedBy)
        AddLayoutColumn(gStatusbar, lblReqNo)

        ' Main grid
        gMain.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = New System.Windows.GridLength(1, System.Windows.GridUnitType.Star)})
        gMain.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = System.Windows.GridLength.Auto})
        System.Windows.Controls.Grid.SetRow(tcCheque, 0)
        System.Windows.Controls.Grid.SetRow(gStatusbar, 1)
        gMain.Children.Add(tcCheque)
        gMain.Children.Add(gStatusbar)

        Me.Content = gMain

        ' Event handlers
        AddHandler chkClientPayment.Checked, AddressOf chkClientPayment_Checked
        AddHandler CType(txtClientCode, System.Windows.UIElement).GotFocus, AddressOf txtClientCode_GotFocus
        AddHandler CType(txtClientCode, System.Windows.UIElement).LostFocus, AddressOf txtClientCode_LostFocus
        AddHandler btnClearCode.MouseLeftButtonUp, AddressOf btnClearCode_MouseLeftButtonUp
        AddHandler btnSelectContact.Click, AddressOf btnSelectContact_Click_1
        AddHandler chkThirdParty.Checked, AddressOf chkThirdParty_Checked
        AddHandler chkThirdParty.Unchecked, AddressOf chkThirdParty_Unchecked
        AddHandler gLedger.MouseUp, AddressOf ShowAcLedgerDialog
    End Sub

    ''' <summary>
    ''' Appends one Auto-height row and places the element in it, so call order sets the
    ''' top-to-bottom order. The element must not already have a parent.
    ''' </summary>
    Private Shared Sub AddLayoutRow(grid As System.Windows.Controls.Grid, element As System.Windows.UIElement)
        ' An Auto row sizes to its element's desired height, so the rows in gEditControls stack
        ' with no fixed spacing; the Star rows in gBody and gMain take the leftover space instead.
        grid.RowDefinitions.Add(New System.Windows.Controls.RowDefinition With {.Height = System.Windows.GridLength.Auto})
        ' Count - 1 is the row just added; for example, the third call on an empty grid puts the
        ' element in row 2.
        System.Windows.Controls.Grid.SetRow(element, grid.RowDefinitions.Count - 1)
        ' Grid reads the attached row value at layout time, so setting it before or after this add
        ' places the element the same.
        grid.Children.Add(element)
    End Sub

    ''' <summary>
    ''' Column counterpart of AddLayoutRow: call order sets the left-to-right order, and each call
    ''' adds one Auto-width column.
    ''' </summary>
    Private Shared Sub AddLayoutColumn(grid As System.Windows.Controls.Grid, element As System.Windows.UIElement)
        ' For example, gButtons receives five calls, so btnPrint lands in column 0 and
        ' gReleaseControls in column 4.
        grid.ColumnDefinitions.Add(New System.Windows.Controls.ColumnDefinition With {.Width = System.Windows.GridLength.Auto})
        System.Windows.Controls.Grid.SetColumn(element, grid.ColumnDefinitions.Count - 1)
        ' A nested grid such as gReleaseControls is added as one element and fills one column of
        ' the outer grid.
        grid.Children.Add(element)
    End Sub

End Class
