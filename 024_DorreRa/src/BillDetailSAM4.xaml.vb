' Edits or creates one bill line (fee, outlay, misc outlay, or an "N" line with most fields
' hidden) in a WPF dialog, working on the object returned by Clone rather than the passed detail
' item. The constructor builds or clones the item, and AfterLoad fills the lookups and copies the
' item into the controls while mbLoading holds back the recalculating handlers. AfterLoad then
' locks fields on released or invoiced bills according to bit flags in a control number. While the
' dialog is open, changes to line type, fee earner, net and VAT code set the nominal, VAT code and
' VAT value. OK runs ValidateMandatoryFields, then Validate, copies the controls back to the item
' and calls Save, and Cancelled records which button closed the window.
Imports System.Windows
Imports System.ComponentModel
Imports System.Windows.Controls
Imports System.Windows.Media
Imports KHCommonControls

Public Class BillDetailDialog
    Implements IDialog
    Private WithEvents mchkShowRetiredSuppliers As CheckBox
    ''' <summary>
    ''' Created at run time by SetFeeEarnerPopup, not in XAML. Because the field is WithEvents,
    ''' assigning the checkbox hooks up ChangeFeeEarnerList, and leFeeEarner_ResetColumns treats
    ''' Nothing as "retired column hidden".
    ''' </summary>
    Private WithEvents mchkShowRetiredFeeEarners As CheckBox
    Private WithEvents mchkShowThirdPartySuppliersOnly As CheckBox
    ''' <summary>
    ''' The line being edited. It is set once in the constructor, read by almost every handler, and
    ''' written back field by field in Validate and AddOrUpdateBillDetail before Save.
    ''' </summary>
    Private m_oBillDetailSAM4 As BillDetailItemSAM4
    Private mdClientBal As Double

    ''' <summary>
    ''' Inner text box of the narrative lookup, captured in the constructor. KeyUp uses it to keep
    ''' the item's Narrative in step with typing, and leNarratives_EditValueChanged writes the
    ''' combined narrative back into it.
    ''' </summary>
    Private WithEvents mtxtNarr As TextBox

    ''' <summary>
    ''' True only while AfterLoad runs. It stops the net, VAT code and line type handlers from
    ''' recalculating VAT or resetting defaults while stored values are being loaded.
    ''' </summary>
    Private mbLoading As Boolean
    ''' <summary>
    ''' Both flags start False and are set only in AfterLoad from the ChangeAfterApproval control
    ''' number. They only have an effect once the bill is released or invoiced.
    ''' </summary>
    Private bCanChangeAddress As Boolean = False
    Private bCanInsertDeleteLines As Boolean = False
    ''' <summary>
    ''' Set True by btnCancel_Click and False only after OK has saved the line.
    ''' </summary>
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleCancel() Implements IDialog.HandleCancel


    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted


    End Sub
    Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad

        mbLoading = True

        leNarratives.EnableSpellChecker()

        ' Bit 1 allows narrative edits and OK on a locked bill, and bit 16 also unlocks type, fee
        ' earner, nominal, net and VAT. For example, 17 sets both flags, 16 sets only the second
        ' (which also enables narratives and OK), and 1 allows only narrative edits and OK.
        Dim decSecureControlSet As Decimal = Globals.GetCtrlNum("ChangeAfterApproval")
        If (CLng(decSecureControlSet) And 1) Then
            bCanChangeAddress = True
        End If

        If (CLng(decSecureControlSet) And 16) Then
            bCanInsertDeleteLines = True
        End If

        ' The stored type chooses the radio button. Because mbLoading is True, PickDetailLineType
        ' returns at once and does not overwrite the stored nominal and VAT code. An "N" or
        ' unknown type checks no radio button.
        Select Case m_oBillDetailSAM4.Type
            Case "F"
                radFees.IsChecked = True
            Case "O"
                radOutlays.IsChecked = True
                gOutlayCode.Visibility = Visibility.Visible
                vbPreBilledOutlay.Visibility = Visibility.Visible
                chkPreBilledOutlay.IsChecked = m_oBillDetailSAM4.PreBilledOutlay
            Case "M"
                radMiscOutlays.IsChecked = True
        End Select

        lblClientName.Content = Globals.oMainWindow.moCurrentMatter.ClientName
        lblMatterDescription.Content = Globals.oMainWindow.moCurrentMatter.MatterDescription
        leVATCodes.ItemsSource = VATCodeListItem.ListAllVATCodes

        ' Nominal Codes
        SetSortedNominalList()
        If Not String.IsNullOrEmpty(m_oBillDetailSAM4.NominalCode) Then
            leNominals.EditValue = m_oBillDetailSAM4.NominalCode
        End If
        Try
            Dim oSelectedItem As BankListItem = leNominals.SelectedItem
        Catch
        End Try


        ' Narratives have to come from their Table
        leNarratives.ItemsSource = NarrativeListItem.ListBillNarratives()
        leOutlayCodes.ItemsSource = OutlayCodeListItem.ListOutlayCodes()
        If Not String.IsNullOrEmpty(m_oBillDetailSAM4.OutlayCode) Then
            leOutlayCodes.EditValue = m_oBillDetailSAM4.OutlayCode.Trim
        End If

        leFeeEarner.ItemsSource = HandlerListItem.GetActiveHandlers(True)
        SetFeeEarnerPopup(False)

        ' A new line has no fee earner code, so it defaults to the current matter's fee earner.
        If m_oBillDetailSAM4.FeeEarnerCode Is Nothing Then
            leFeeEarner.EditValue = Globals.oMainWindow.moCurrentMatter.FeeEarner
        Else
            leFeeEarner.EditValue = m_oBillDetailSAM4.FeeEarnerCode
        End If

        ' Finds the lookup entry whose text exactly equals the stored narrative, and the last
        ' match wins. If nothing matches, the raw text is shown through DisplayValue, with the
        ' lookup's Loading flag raised around the assignment.
        For Each oNewEle As NarrativeListItem In leNarratives.ItemsSource
            If oNewEle.Narrative = m_oBillDetailSAM4.Narrative Then
                leNarratives.EditValue = oNewEle.Code
            End If
        Next

        If leNarratives.EditValue = "" Then
            leNarratives.Loading = True
            leNarratives.DisplayValue = m_oBillDetailSAM4.Narrative
            leNarratives.Loading = False
        End If

        'This should not simply show blank: better to show "new" (until date of save)
        If m_oBillDetailSAM4.ID = 0 Then
            lblLineNo.Content = "(new)"
        Else
            lblLineNo.Content = m_oBillDetailSAM4.Sequence.ToString
        End If

        txtNet.EditValue = m_oBillDetailSAM4.Net
        ' An empty VAT code is replaced by "Z" on the item itself before it is shown.
        If m_oBillDetailSAM4.VATCode = "" Then
            m_oBillDetailSAM4.VATCode = "Z"
        End If

        ' Sets the nominal again for the chosen type. A fee line takes the selected fee earner's
        ' nominal, which replaces the stored one. Outlay and misc outlay lines keep the stored
        ' nominal and use the control defaults only when it is Nothing, so an empty string is
        ' kept.
        Select Case True
            Case radFees.IsChecked
                Dim oSelectedFeeEarner As HandlerListItem = Nothing
                Try
                    oSelectedFeeEarner = leFeeEarner.SelectedItem
                Catch
                End Try
                If oSelectedFeeEarner IsNot Nothing Then
                    leNominals.EditValue = oSelectedFeeEarner.Nominal
                End If
            Case radOutlays.IsChecked
                If m_oBillDetailSAM4.NominalCode Is Nothing Then
                    leNominals.EditValue = DBOControlData.DefaultOutlayNominal
                Else
                    leNominals.EditValue = m_oBillDetailSAM4.NominalCode
                End If
            Case radMiscOutlays.IsChecked
                If m_oBillDetailSAM4.NominalCode Is Nothing Then
                    leNominals.EditValue = DBOControlData.DefaultMISCFENominal
                Else
                    leNominals.EditValue = m_oBillDetailSAM4.NominalCode
                End If
        End Select

        leVATCodes.EditValue = m_oBillDetailSAM4.VATCode
        txtVATValue.EditValue = m_oBillDetailSAM4.VATValue

        ' Accepts "N" or "n". Such lines hide the type picker, fee earner, nominal, net and
        ' summary. They then get a fixed nominal, VAT code and fee earner, whatever was stored.
        If m_oBillDetailSAM4.Type.ToLower = "n" Then
            'Hide all controls we dont want them to touch, and set them accordingly
            gTypePicker.Visibility = Visibility.Collapsed

            lblFeeEarner.Visibility = Visibility.Collapsed
            leFeeEarner.Visibility = Visibility.Collapsed

            lblNominal.Visibility = Visibility.Collapsed
            leNominals.Visibility = Visibility.Collapsed

            lblNet.Visibility = Visibility.Collapsed
            gSummary.Visibility = Visibility.Collapsed

            leNominals.EditValue = DBOControlData.DefaultOutlayNominal
            leVATCodes.EditValue = DBOControlData.ExcludeVAT
            leFeeEarner.EditValue = Globals.oMainWindow.moCurrentMatter.FeeEarner
        End If

        ' Cleared before the lock step, so edits made by the user from here on recalculate VAT.
        mbLoading = False

        ' A bill that is released ("Y") or has an invoice number becomes read-only, except for
        ' what the two flags allow. The type picker is blocked by turning off hit testing and
        ' focus.
        If m_oBillDetailSAM4.Bill.Released = "Y" Or m_oBillDetailSAM4.Bill.InvoiceNo <> 0 Then

            gTypePicker.Focusable = bCanInsertDeleteLines
            gTypePicker.IsHitTestVisible = bCanInsertDeleteLines

            leFeeEarner.IsEnabled = bCanInsertDeleteLines
            leNominals.IsEnabled = bCanInsertDeleteLines

            txtNet.IsEnabled = bCanInsertDeleteLines
            leVATCodes.IsEnabled = bCanInsertDeleteLines
            txtVATValue.IsEnabled = bCanInsertDeleteLines

            leNarratives.IsEnabled = bCanChangeAddress Or bCanInsertDeleteLines
            btnAddNarrative.IsEnabled = bCanChangeAddress Or bCanInsertDeleteLines
            btnOk.IsEnabled = bCanChangeAddress Or bCanInsertDeleteLines

        End If
    End Sub

    ''' <summary>
    ''' oBill is used only when no detail is passed. A new line gets ID 0, an empty narrative, type
    ''' sType (or "F" when it is empty) and the default VAT code.
    ''' </summary>
    Public Sub New(ByVal oBill As BillListItemSAM4, ByVal oBillDetail As BillDetailItemSAM4, Optional ByVal sType As String = "")

        If Not oBillDetail Is Nothing Then
            oBillDetail = TryCast(oBillDetail.Clone(), BillDetailItemSAM4)
        End If

        InitializeComponent()

        If oBillDetail Is Nothing Then
            oBillDetail = New BillDetailItemSAM4
            oBillDetail.ID = 0
            oBillDetail.Narrative = ""
            If Not String.IsNullOrEmpty(sType) Then
                oBillDetail.Type = sType
            Else
                oBillDetail.Type = "F"
            End If
            oBillDetail.Bill = oBill
            oBillDetail.VATCode = DBOControlData.DefaultVATCODE
        End If

        m_oBillDetailSAM4 = oBillDetail

        ' The BillColumns table may give a maximum narrative length. Any error while reading it is
        ' swallowed, so the dialog still opens. MaxLength is then set again from the BillDetails
        ' NARRATIVE column size, and that second value is the one the control keeps.
        Dim oCols As DataTable = Nothing
        Try
            oCols = DBCode.FillDataSetWithoutTransactionStayConnected("BillColumns").Tables(0)
        Catch ex As Exception
            'Columns table probably doesn't exist
        End Try
        If Not oCols Is Nothing Then
            If (oCols.Rows.Count > 0) Then
                For Each oRow As DataRow In oCols.Rows
                    Select Case oRow("ColumnName").ToString
                        Case "narrative"
                            If Not IsDBNull(oRow("maxlength")) Then
                                leNarratives.MaxLength = CInt(oRow("maxlength"))
                            End If
                    End Select
                Next
            End If
            oCols.Dispose()
            oCols = Nothing
        End If

        ' This runs after InitializeComponent, because the lookup's inner text box must exist
        ' before it can be captured.
        mtxtNarr = leNarratives.oText

        leNarratives.MaxLength = CInt(Globals.GetTableColumnSize("BillDetails", "NARRATIVE"))

    End Sub

    ''' <summary>
    ''' Performs cleanup of timers that are trying to preview matters or documents in the background.
    ''' </summary>
    ''' <remarks></remarks>
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
        ' If you add a new timer or background thread preview based to this screen
        ' add it here to be stopped
    End Sub

    ''' <summary>
    ''' Stops the timers of this window when it is closing
    ''' </summary>
    ''' <param name="sender">window being closed</param>
    ''' <param name="e"></param>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Switches the fee earner list between all handlers and active handlers when the popup
    ''' checkbox toggles. It then passes the new state to SetFeeEarnerPopup, which does nothing once
    ''' the popup rows already exist.
    ''' </summary>
    Private Sub ChangeFeeEarnerList(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles mchkShowRetiredFeeEarners.Checked, mchkShowRetiredFeeEarners.Unchecked
        If mchkShowRetiredFeeEarners.IsChecked Then
            leFeeEarner.ItemsSource = HandlerListItem.GetAllHandlers(True)
        Else
            leFeeEarner.ItemsSource = HandlerListItem.GetActiveHandlers(True)
        End If
        SetFeeEarnerPopup(mchkShowRetiredFeeEarners.IsChecked.Value)
    End Sub

    ''' <summary>
    ''' Builds the extra popup row only once, guarded by the popup grid having no row definitions,
    ''' so bShowRetired matters only on the first call. The existing list (child 0) moves into a
    ''' second row 400 high. A white grid with a border and the checkbox goes into a first row 50
    ''' high.
    ''' </summary>
    Private Sub SetFeeEarnerPopup(ByVal bShowRetired As Boolean)
        If leFeeEarner.gPopup.RowDefinitions.Count = 0 Then

            'Move grid downwards to make room for RO check box
            leFeeEarner.gPopup.RowDefinitions.Add(New RowDefinition)
            leFeeEarner.gPopup.RowDefinitions(0).Height = New GridLength(50)

            leFeeEarner.gPopup.RowDefinitions.Add(New RowDefinition)
            leFeeEarner.gPopup.RowDefinitions(1).Height = New GridLength(400)

            'MoveGrid
            leFeeEarner.gPopup.Children(0).SetValue(Grid.RowProperty, 1)

            Dim oGrid As New Grid
            oGrid.Background = Brushes.White
            leFeeEarner.gPopup.Children.Add(oGrid)

            Dim oBorder As New Border
            oBorder.BorderBrush = Brushes.Black
            oBorder.BorderThickness = New Thickness(1)
            oGrid.Children.Add(oBorder)
            oGrid.SetValue(Grid.RowProperty, 0)

            Dim oCHK As New CheckBox
            oCHK.HorizontalAlignment = HorizontalAlignment.Left
            oCHK.VerticalAlignment = VerticalAlignment.Center
            oCHK.Content = "Show Retired " & SharedProc.FeeEarnerLabel & "s"
            oCHK.Margin = New Thickness(5)
            oCHK.IsChecked = bShowRetired
            oGrid.Children.Add(oCHK)

            ' Assigning the checkbox to the WithEvents field wires its Checked and Unchecked
            ' events to ChangeFeeEarnerList.
            mchkShowRetiredFeeEarners = oCHK

        End If
    End Sub

    ''' <summary>
    ''' On fee lines, choosing a fee earner replaces the nominal with that handler's nominal. This
    ''' handler is not gated by mbLoading. If reading SelectedItem throws, the result is treated as
    ''' no selection.
    ''' </summary>
    Private Sub leFeeEarner_EditValueChanged() Handles leFeeEarner.EditValueChanged
        Dim oSelectedFeeEarner As HandlerListItem = Nothing
        Try
            oSelectedFeeEarner = leFeeEarner.SelectedItem
        Catch
        End Try
        If oSelectedFeeEarner IsNot Nothing Then
            If radFees.IsChecked Then
                leNominals.EditValue = oSelectedFeeEarner.Nominal
            End If

        End If

    End Sub

    ''' <summary>
    ''' The Retired column is shown only while the popup checkbox exists and is checked. The
    ''' internal handler columns are hidden.
    ''' </summary>
    Private Sub leFeeEarner_ResetColumns() Handles leFeeEarner.ResetColumns
        leFeeEarner.gList.Columns.Item("Code").Width = 50
        leFeeEarner.gList.Columns.Item("Name").Width = 200
        leFeeEarner.gList.Columns("Retired").Visible = True
        leFeeEarner.gList.Columns.Item("Nominal").Visible = False
        leFeeEarner.gList.Columns.Item("BitWiseID").Visible = False
        leFeeEarner.gList.Columns.Item("IsFeeEarner").Visible = False
        leFeeEarner.gList.Columns.Item("IsTeamCode").Visible = False
        leFeeEarner.gList.Columns.Item("Team").Visible = False
        If mchkShowRetiredFeeEarners Is Nothing Then
            leFeeEarner.gList.Columns("Retired").Visible = False
        Else
            If mchkShowRetiredFeeEarners.IsChecked Then
                leFeeEarner.gList.Columns("Retired").Visible = True
            Else
                leFeeEarner.gList.Columns("Retired").Visible = False
            End If
        End If
        leFeeEarner.gListView.AutoWidth = True
    End Sub

    Private Sub leNominals_EditValueChanged() Handles leNominals.EditValueChanged
        Dim oSelectedNominal As BankListItem = Nothing
        Try
            oSelectedNominal = leNominals.SelectedItem
        Catch
        End Try


    End Sub

    ''' <summary>
    ''' Hides the internal nominal columns and puts Description first, followed by Code and the
    ''' account and type columns.
    ''' </summary>
    Private Sub leNominals_ResetColumns() Handles leNominals.ResetColumns
        leNominals.gList.Columns.Item("Sequence").Visible = False
        leNominals.gList.Columns.Item("PorB").Visible = False
        leNominals.gList.Columns.Item("NominalTypeCode").Visible = False
        leNominals.gList.Columns.Item("Description").VisibleIndex = 0
        leNominals.gList.Columns.Item("Code").VisibleIndex = 1
        leNominals.gList.Columns.Item("ClientAccount").VisibleIndex = 2
        leNominals.gList.Columns.Item("DepositAccount").VisibleIndex = 3
        leNominals.gList.Columns.Item("DepositType").VisibleIndex = 4
        leNominals.gList.Columns.Item("NominalType").VisibleIndex = 5
    End Sub

    ''' <summary>
    ''' Merges a chosen stored narrative into the line's text. If the current text is found inside
    ''' the choice (ignoring case), the choice replaces it: current "court" with choice "Attending
    ''' Court" gives "Attending Court", and an empty current text always takes this path. Otherwise,
    ''' if the choice is not already in the text (case-sensitive check), it is appended after a
    ''' space: "Attending court" plus "Letter to client" gives "Attending court Letter to client".
    ''' If the choice is already in the text, the text box is simply restored.
    ''' </summary>
    Private Sub leNarratives_EditValueChanged() Handles leNarratives.EditValueChanged

        If leNarratives.SelectedItem IsNot Nothing Then
            Dim oNewNar As NarrativeListItem = leNarratives.SelectedItem


            If oNewNar.Narrative.IndexOf(m_oBillDetailSAM4.Narrative, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                If m_oBillDetailSAM4.Narrative.IndexOf(oNewNar.Narrative) < 0 Then
                    If m_oBillDetailSAM4.Narrative <> "" Then
                        ' Clears the lookup selection so the box shows the combined free text
                        ' rather than the single chosen entry.
                        leNarratives.EditValue = ""
                        m_oBillDetailSAM4.Narrative = m_oBillDetailSAM4.Narrative & " "
                    End If
                    m_oBillDetailSAM4.Narrative = (m_oBillDetailSAM4.Narrative & oNewNar.Narrative)
                    mtxtNarr.Text = m_oBillDetailSAM4.Narrative
                Else
                    If oNewNar.Narrative <> m_oBillDetailSAM4.Narrative Then
                        leNarratives.EditValue = ""
                        mtxtNarr.Text = m_oBillDetailSAM4.Narrative
                    End If
                End If
            Else
                m_oBillDetailSAM4.Narrative = (oNewNar.Narrative)
            End If
        End If
    End Sub

    ''' <summary>
    ''' Hides the narrative code column and aligns the text box content to the top.
    ''' </summary>
    Private Sub leNarratives_ResetColumns() Handles leNarratives.ResetColumns
        leNarratives.gList.Columns.Item("Code").Visible = False
        leNarratives.gList.Columns.Item("Narrative").Width = 300

        leNarratives.gListView.AutoWidth = True

        leNarratives.oText.VerticalContentAlignment = VerticalAlignment.Top

    End Sub

    ''' <summary>
    ''' Second check after ValidateMandatoryFields. Lines other than "N" need a nominal that
    ''' resolves to a list item and a non-empty narrative. A failure shows a message, focuses the
    ''' field and returns StayOnScreen. A resolved nominal's code and display text are copied to the
    ''' item.
    ''' </summary>
    Private Function Validate() As ValidationResult
        'Validates that all manditory fields are filled in
        If m_oBillDetailSAM4.Type.ToLower <> "n" Then
            Dim oNo As BankListItem = leNominals.SelectedItem
            If oNo Is Nothing Then
                Dim Actions As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DraftBillValidationFailedNoNominal"), ResCode.GetResourceString("DraftBillValidationFailedHeader"), MessageDialog.IconType.Exclamation, Actions, Nothing, 1)
                leNominals.Focus()
                Return ValidationResult.StayOnScreen
            End If
            m_oBillDetailSAM4.NominalCode = leNominals.EditValue
            m_oBillDetailSAM4.Nominal = leNominals.DisplayValue
        End If

        If leNarratives.DisplayValue = "" And m_oBillDetailSAM4.Type.ToLower() <> "n" Then
            Dim Actions As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
            Dim sSave As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DraftBillValidationFailedNoNarrative"), ResCode.GetResourceString("DraftBillValidationFailedHeader"), MessageDialog.IconType.Exclamation, Actions, Nothing, 1)
            Select Case sSave
                Case 1
                    leNarratives.Focus()
                    Return ValidationResult.StayOnScreen

                Case 2
                    Return ValidationResult.ExitScreen
            End Select
        End If

        ' Copies the narrative text, which may be empty for an "N" line.
        m_oBillDetailSAM4.Narrative = leNarratives.DisplayValue


        Return ValidationResult.ValidationPassed
    End Function

    ''' <summary>
    ''' Returns True when the dialog may close: either after a successful Save, or when Validate
    ''' returns ExitScreen, in which case nothing is saved. False keeps the dialog open.
    ''' </summary>
    Private Function AddOrUpdateBillDetail() As Boolean
        Select Case Validate()
            Case ValidationResult.StayOnScreen
                Return False
            Case ValidationResult.ExitScreen
                Return True
            Case ValidationResult.ValidationPassed
                Dim iCurrentLEID As Integer = m_oBillDetailSAM4.ID
                iCurrentLEID.ToString()

                m_oBillDetailSAM4.FeeEarnerCode = leFeeEarner.EditValue
                m_oBillDetailSAM4.FeeEarner = leFeeEarner.DisplayValue
                m_oBillDetailSAM4.Narrative = leNarratives.DisplayValue
                m_oBillDetailSAM4.Net = CDbl(txtNet.EditValue)
                m_oBillDetailSAM4.VATValue = CDbl(txtVATValue.EditValue)
                m_oBillDetailSAM4.VATCode = leVATCodes.EditValue
                ' No radio button is checked for "N" lines, so Case Else keeps "N" and turns any
                ' other unmatched type into "F".
                Select Case True
                    Case radFees.IsChecked
                        m_oBillDetailSAM4.Type = "F"
                    Case radOutlays.IsChecked
                        m_oBillDetailSAM4.Type = "O"
                    Case radMiscOutlays.IsChecked
                        m_oBillDetailSAM4.Type = "M"
                    Case Else
                        If m_oBillDetailSAM4.Type = "N" Then 'Type should have been set right in the constructor, so no need to do it here
                        Else
                            m_oBillDetailSAM4.Type = "F"
                        End If
                End Select

                m_oBillDetailSAM4.NominalCode = leNominals.EditValue
                m_oBillDetailSAM4.Nominal = leNominals.DisplayValue

                ' The outlay code and pre-billed flag are written only for outlays, so other types
                ' keep their stored values.
                If radOutlays.IsChecked Then
                    m_oBillDetailSAM4.OutlayCode = leOutlayCodes.EditValue
                    m_oBillDetailSAM4.PreBilledOutlay = chkPreBilledOutlay.IsChecked
                End If

                ' A save error shows a warning. Any other result that is not Success keeps the
                ' dialog open without a message.
                Select Case m_oBillDetailSAM4.Save
                    Case BillDetailItemSAM4.BillDetailItemSaveResultSAM4.Success
                        Return True
                    Case BillDetailItemSAM4.BillDetailItemSaveResultSAM4.ErrorRaised
                        Dim Actions As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
                        Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("UnableToUpdate"), ResCode.GetResourceString("UnableToUpdateHeader"), MessageDialog.IconType.Warning, Actions, Nothing, 1)
                        Return False
                    Case Else
                        'Do nothing, we are done
                        Return False
                End Select

        End Select
        Return 0

    End Function

    Private Enum ValidationResult
        StayOnScreen
        ExitScreen
        ValidationPassed
    End Enum

    ''' <summary>
    ''' First runs the quick check for an empty fee earner or nominal, which reports through the
    ''' inline error label. Only when that passes do the message-box validation and save run, and
    ''' only a True result closes the dialog with Cancelled set to False.
    ''' </summary>
    Private Sub btnOk_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click

        Dim bProceed As Boolean = True

        If ValidateMandatoryFields() Then
            Dim bResul As Boolean = AddOrUpdateBillDetail()
            If bResul = bProceed Then
                Cancelled = False
                Me.Close()
            End If
        End If
    End Sub

    ''' <summary>
    ''' "N" lines skip these checks. The fee earner is checked before the nominal, so the label
    ''' shows at most one error at a time.
    ''' </summary>
    Public Function ValidateMandatoryFields() As Boolean
        If m_oBillDetailSAM4.Type.ToLower = "n" Then
            Return True
        End If
        Dim bResult = True
        If leFeeEarner.EditValue = "" Then
            bResult = False
            lblError.Content = ResCode.GetResourceString("SelectFeeEarner", {SharedProc.FeeEarnerLabel})
        ElseIf leNominals.EditValue = "" Then
            bResult = False
            lblError.Content = ResCode.GetResourceString("DraftBillValidationFailedNoNominal")
        End If
        Return bResult
    End Function


    ''' <summary>
    ''' Keeps the item's Narrative equal to what has been typed, so leNarratives_EditValueChanged
    ''' compares a picked narrative against the current text.
    ''' </summary>
    Private Sub mtxtNarr_KeyUp(sender As Object, e As Input.KeyEventArgs) Handles mtxtNarr.KeyUp
        m_oBillDetailSAM4.Narrative = mtxtNarr.Text
    End Sub


    Private Sub btnCancel_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Cancelled = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Opens the ledger dialog for the bill's matter, owned by the window that contains this
    ''' dialog.
    ''' </summary>
    Private Sub ShowAcLedgerDialog(ByVal sender As Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Dim oWin As Window = Window.GetWindow(Me)
        Globals.ShowACLedgerDialog(oWin, Me.m_oBillDetailSAM4.Bill.Matter)
    End Sub

    ''' <summary>
    ''' Offers to store the current narrative text as a reusable entry. On the first button (Yes),
    ''' it runs AddBillNarrative and reloads the list only when at least one row was affected.
    ''' </summary>
    Private Sub btnAddNarrative_Click(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnAddNarrative.Click
        Dim Actions As New List(Of String) From {KHSkins.KHSkin.GetResourceString("YesButton"), KHSkins.KHSkin.GetResourceString("NoButton")}
        Dim sSave As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AddBillDescription"), ResCode.GetResourceString("AddBillDescriptionHeader"), MessageDialog.IconType.Question, Actions, Nothing, 2)
        If sSave = 1 Then
            If DBCode.ExecuteNonQueryStayConnected("AddBillNarrative", New String() {leNarratives.DisplayValue}) > 0 Then
                leNarratives.ItemsSource = NarrativeListItem.ListBillNarratives()
            End If
        End If
    End Sub

    ''' <summary>
    ''' VAT is recalculated when the code changes, but not while AfterLoad is loading stored values.
    ''' </summary>
    Private Sub leVATCodes_EditValueChanged() Handles leVATCodes.EditValueChanged
        If Not mbLoading Then
            CalculateVATValue()
        End If
    End Sub

    ''' <summary>
    ''' Narrows the code and rate columns and shows the rate as a decimal with two places.
    ''' </summary>
    Private Sub leVATCodes_ResetColumns() Handles leVATCodes.ResetColumns
        leVATCodes.gList.Columns.Item("Code").Width = 25

        leVATCodes.gList.Columns.Item("Rate").Width = 30
        CType(leVATCodes.gList.Columns.Item("Rate"), DevExpress.Xpf.Grid.GridColumn).UnboundType = DevExpress.Data.UnboundColumnType.Decimal
        CType(leVATCodes.gList.Columns.Item("Rate"), DevExpress.Xpf.Grid.GridColumn).EditSettings.DisplayFormat = "N2"

        leVATCodes.gListView.AutoWidth = True
    End Sub

    ''' <summary>
    ''' Same gating as the VAT code handler, so a loaded VAT value is not overwritten by
    ''' recalculation.
    ''' </summary>
    Private Sub txtNet_EditValueChanged(ByVal sender As Object, ByVal e As DevExpress.Xpf.Editors.EditValueChangedEventArgs) Handles txtNet.EditValueChanged
        If Not mbLoading Then
            CalculateVATValue()
        End If
    End Sub

    ''' <summary>
    ''' Calculate the VAT value based on current net and selected VAT code
    ''' </summary>
    Private Sub CalculateVATValue()
        Dim dNet As Double = CDbl(txtNet.EditValue)

        Dim oCode As VATCodeListItem = Nothing
        Try
            oCode = leVATCodes.SelectedItem
        Catch
        End Try

        If oCode Is Nothing Then
            If Not mbLoading Then
                txtVATValue.EditValue = 0
            End If
        Else
            Dim dNewVatValue = dNet * CDbl(oCode.Rate) / 100
            dNewVatValue = Math.Round(dNewVatValue, 2, MidpointRounding.AwayFromZero)
            txtVATValue.EditValue = dNewVatValue
            txtVATValue.ToolTip = Nothing
        End If

    End Sub

    ''' <summary>
    ''' Handles both Checked and Unchecked for every radio button. Whichever event triggers it, the
    ''' Select acts on the button that is checked now, reloading the nominal list and resetting
    ''' nominal, VAT code and fee earner to the defaults for that type. The outlay fields are shown
    ''' only for outlays.
    ''' </summary>
    Private Sub PickDetailLineType(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles radFees.Checked, radFees.Unchecked, radMiscOutlays.Checked, radMiscOutlays.Unchecked, radOutlays.Checked, radOutlays.Unchecked
        If Not mbLoading Then
            SetSortedNominalList()
            Select Case True
                Case radFees.IsChecked
                    Dim oSelectedFeeEarner As HandlerListItem = Nothing
                    Try
                        oSelectedFeeEarner = leFeeEarner.SelectedItem
                    Catch
                    End Try
                    If oSelectedFeeEarner IsNot Nothing Then
                        ' Setting the fee earner below fires leFeeEarner_EditValueChanged when the
                        ' value changes. For fee lines, that sets the nominal again from the
                        ' matter's fee earner.
                        leNominals.EditValue = oSelectedFeeEarner.Nominal
                    End If
                    leVATCodes.EditValue = DBOControlData.DefaultVATCODE
                    leFeeEarner.EditValue = Globals.oMainWindow.moCurrentMatter.FeeEarner
                    vbPreBilledOutlay.Visibility = Visibility.Hidden
                    gOutlayCode.Visibility = Visibility.Collapsed
                Case radOutlays.IsChecked
                    leNominals.EditValue = DBOControlData.DefaultOutlayNominal
                    leVATCodes.EditValue = DBOControlData.ExcludeVAT
                    leFeeEarner.EditValue = Globals.oMainWindow.moCurrentMatter.FeeEarner
                    gOutlayCode.Visibility = Visibility.Visible
                    vbPreBilledOutlay.Visibility = Visibility.Visible
                Case radMiscOutlays.IsChecked
                    leNominals.EditValue = DBOControlData.DefaultMISCOUTLAY
                    leFeeEarner.EditValue = Globals.oMainWindow.moCurrentMatter.FeeEarner
                    leVATCodes.EditValue = DBOControlData.DefaultVATCODE
                    ' If the matter's fee earner gives no display text, the current user's handler
                    ' is used instead.
                    If leFeeEarner.DisplayValue = String.Empty Then leFeeEarner.EditValue = CurrentUser.msCurrentHandler
                    gOutlayCode.Visibility = Visibility.Collapsed
                    vbPreBilledOutlay.Visibility = Visibility.Hidden

            End Select
        End If
    End Sub

    ''' <summary>
    ''' Only outlay lines load the OUTLAY nominals. Fees, misc outlays and "N" lines all load
    ''' INCOME. The item's stored nominal code, or an empty string, is passed with the type.
    ''' </summary>
    Private Sub SetSortedNominalList()
        Dim sCurrentValue As String = ""

        If Not String.IsNullOrEmpty(m_oBillDetailSAM4.NominalCode) Then
            sCurrentValue = m_oBillDetailSAM4.NominalCode
        End If

        If radFees.IsChecked Then
            leNominals.ItemsSource = BankListItem.AllNominals("INCOME", sCurrentValue)
        ElseIf radOutlays.IsChecked Then
            leNominals.ItemsSource = BankListItem.AllNominals("OUTLAY", sCurrentValue)
        ElseIf radMiscOutlays.IsChecked Then
            leNominals.ItemsSource = BankListItem.AllNominals("INCOME", sCurrentValue)
        Else
            leNominals.ItemsSource = BankListItem.AllNominals("INCOME", sCurrentValue)
        End If
    End Sub

End Class
