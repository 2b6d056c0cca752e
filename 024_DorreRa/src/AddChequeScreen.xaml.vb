' Handles the payee, fee-earner and narrative inputs of a cheque request window, and keeps the
' narrative and ledger narrative on the held cheque in step with what the user picks. Choosing a
' payee sets the third-party box, hides the payment-type options and rewrites a default "Pd
' <payee>" narrative. Choosing a stock narrative merges it into the cheque narrative, and the
' ledger narrative follows while it still holds the default. The payee and fee-earner lookup
' popups get a header row of filter checkboxes, built in code once; those checkboxes sit in
' WithEvents fields so their Checked and Unchecked events reload the lists. m_oCheque must be set
' before any change handler runs, as they read it without a null check.
Imports KHDataTypes
Imports EvlavelData
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports KHCommonControls
Imports EvlavelData.ModelExtensions
Imports EvlavelData.Entities
Imports EvlavelData.Services.Entities
Imports EvlavelData.Services.DataContracts
Imports EvlavelData.DataTypes
Imports EvlavelData.Services
Imports EvlavelData.Model

Partial Public Class ChequeRequestDialog
    Inherits Window
    Implements IDialog

    ''' <summary>
    ''' Cheque being edited; the narrative handlers read and write its Narrative and LedgerNarrative
    ''' directly.
    ''' </summary>
    Private m_oCheque As ChequeListItem

    ''' <summary>
    ''' Filter checkboxes created in SetPayeePopup and SetFeeEarnerPopup; their Handles clauses take
    ''' effect only once a checkbox is assigned to the field.
    ''' </summary>
    Private WithEvents mchkShowRetiredSuppliers As CheckBox
    Private WithEvents mchkShowRetiredFeeEarners As CheckBox
    Private WithEvents mchkShowThirdPartySuppliersOnly As CheckBox


    Friend WithEvents lePayee As MyLookupControl

    Friend WithEvents chkClientPaymentViewbox As System.Windows.Controls.Viewbox

    Friend WithEvents grdSelectClientPayment As System.Windows.Controls.Grid

    Friend WithEvents leFeeEarner As MyLookupControl

    Friend WithEvents chkThirdParty As System.Windows.Controls.CheckBox

    Friend WithEvents leNarratives As MyLookupControl

    Friend WithEvents btnNarrSuffix As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents btnNarrPrefix As System.Windows.Controls.Primitives.ToggleButton

    Friend WithEvents msCase As MatterSelector

    Friend WithEvents chkOnceOffPaymentViewbox As System.Windows.Controls.Viewbox

    Friend WithEvents lkCaseAssociate As DevExpress.Xpf.Grid.LookUp.LookUpEdit

    Friend WithEvents leLedgerNarratives As MyLookupControl

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    ''' <summary>
    ''' Reports 0 both when no cheque is held and when its ID is negative, so callers only ever see
    ''' a positive ID or 0.
    ''' </summary>
    Public ReadOnly Property ChequeID As Integer
        Get
            If m_oCheque Is Nothing Then Return 0
            If m_oCheque.ID < 0 Then Return 0
            Return m_oCheque.ID
        End Get
    End Property

    ''' <summary>
    ''' Reloads the payee list with both filter flags, then calls SetPayeePopup, which does nothing
    ''' after the popup header exists. It only runs once the checkboxes are assigned, so
    ''' IsChecked.Value is read from real controls.
    ''' </summary>
    Private Sub ChangeSupplierList(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mchkShowRetiredSuppliers.Checked, mchkShowRetiredSuppliers.Unchecked,
        mchkShowThirdPartySuppliersOnly.Checked, mchkShowThirdPartySuppliersOnly.Unchecked
        lePayee.ItemsSource = SupplierListItem.ListSuppliersForChequeRequest(mchkShowRetiredSuppliers.IsChecked.Value, mchkShowThirdPartySuppliersOnly.IsChecked.Value)
        SetPayeePopup(mchkShowRetiredSuppliers.IsChecked.Value, mchkShowThirdPartySuppliersOnly.IsChecked.Value)
    End Sub

    ''' <summary>
    ''' Checked loads every handler; unchecked asks for the active list, passing the current
    ''' matter's fee earner along.
    ''' </summary>
    Private Sub ChangeFeeEarnerList(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles mchkShowRetiredFeeEarners.Checked, mchkShowRetiredFeeEarners.Unchecked
        If mchkShowRetiredFeeEarners.IsChecked.GetValueOrDefault Then
            leFeeEarner.ItemsSource = HandlerListItem.GetAllHandlers(True)
        Else
            leFeeEarner.ItemsSource = HandlerListItem.GetActiveHandlersAndCurrentHandler(True, oMainWindow.moCurrentMatter.FeeEarner)
        End If
        SetFeeEarnerPopup(mchkShowRetiredFeeEarners.IsChecked.Value)
    End Sub

    ''' <summary>
    ''' Builds the filter header of the payee popup on first call only; later calls leave it
    ''' untouched, because the first call leaves two row definitions.
    ''' </summary>
    Private Sub SetPayeePopup(ByVal bShowRetired As Boolean, ByVal bShowThirdPartyOnly As Boolean)
        If lePayee.gPopup.RowDefinitions.Count = 0 Then
            lePayee.gPopup.RowDefinitions.Add(New RowDefinition())
            lePayee.gPopup.RowDefinitions(0).Height = New GridLength(50)
            lePayee.gPopup.RowDefinitions.Add(New RowDefinition())
            lePayee.gPopup.RowDefinitions(1).Height = New GridLength(400)
            ' Moves the popup's existing first child into the 400-high second row so the 50-high
            ' first row is free for the filter bar.
            lePayee.gPopup.Children(0).SetValue(Grid.RowProperty, 1)

            Dim newGrid As New Grid
            newGrid.Background = Brushes.White
            lePayee.gPopup.Children.Add(newGrid)

            Dim newBorder As New Border
            newBorder.BorderBrush = Brushes.Black
            newBorder.BorderThickness = New Thickness(1)
            newBorder.SetValue(Grid.ColumnSpanProperty, 2)
            newGrid.Children.Add(newBorder)
            newGrid.SetValue(Grid.RowProperty, 0)

            newGrid.ColumnDefinitions.Add(New ColumnDefinition())
            newGrid.ColumnDefinitions(0).Width = GridLength.Auto
            newGrid.ColumnDefinitions.Add(New ColumnDefinition())
            newGrid.ColumnDefinitions(1).Width = New GridLength(1, GridUnitType.Star)

            Dim chkShowRetired As New CheckBox

            chkShowRetired.HorizontalAlignment = HorizontalAlignment.Left
            chkShowRetired.VerticalAlignment = VerticalAlignment.Center
            chkShowRetired.Content = "Show Retired Suppliers"
            chkShowRetired.Margin = New Thickness(5)
            chkShowRetired.SetValue(Grid.ColumnProperty, 0)
            ' IsChecked is set before the checkbox is stored in its WithEvents field, so setting
            ' it does not fire ChangeSupplierList and start a reload.
            chkShowRetired.IsChecked = bShowRetired
            newGrid.Children.Add(chkShowRetired)
            Me.mchkShowRetiredSuppliers = chkShowRetired

            Dim chkShowThirdPartyOnly As New CheckBox

            chkShowThirdPartyOnly.HorizontalAlignment = HorizontalAlignment.Left
            chkShowThirdPartyOnly.VerticalAlignment = VerticalAlignment.Center
            chkShowThirdPartyOnly.Content = "Show Third Parties only"
            chkShowThirdPartyOnly.Margin = New Thickness(5)
            chkShowThirdPartyOnly.SetValue(Grid.ColumnProperty, 1)
            newGrid.Children.Add(chkShowThirdPartyOnly)
            chkShowThirdPartyOnly.IsChecked = bShowThirdPartyOnly
            ' Assigning the field here attaches ChangeSupplierList to this checkbox's Checked and
            ' Unchecked events.
            Me.mchkShowThirdPartySuppliersOnly = chkShowThirdPartyOnly

        End If
    End Sub

    ''' <summary>
    ''' Same one-time header build as SetPayeePopup, but with one checkbox and no column split.
    ''' </summary>
    Private Sub SetFeeEarnerPopup(ByVal bShowRetired As Boolean)
        If leFeeEarner.gPopup.RowDefinitions.Count = 0 Then
            leFeeEarner.gPopup.RowDefinitions.Add(New RowDefinition())
            leFeeEarner.gPopup.RowDefinitions(0).Height = New GridLength(50)
            leFeeEarner.gPopup.RowDefinitions.Add(New RowDefinition())
            leFeeEarner.gPopup.RowDefinitions(1).Height = New GridLength(400)
            leFeeEarner.gPopup.Children(0).SetValue(Grid.RowProperty, 1)

            Dim newGrid As New Grid
            newGrid.Background = Brushes.White
            leFeeEarner.gPopup.Children.Add(newGrid)

            Dim newBorder As New Border
            newBorder.BorderBrush = Brushes.Black
            newBorder.BorderThickness = New Thickness(1)
            newGrid.Children.Add(newBorder)
            newGrid.SetValue(Grid.RowProperty, 0)

            Dim chkShowRetired As New CheckBox

            chkShowRetired.HorizontalAlignment = HorizontalAlignment.Left
            chkShowRetired.VerticalAlignment = VerticalAlignment.Center
            ' The label reads "Show Retired " plus the configured fee-earner label plus "s".
            chkShowRetired.Content = "Show Retired " + KHCommonControls.SharedProc.FeeEarnerLabel + "s"
            chkShowRetired.Margin = New Thickness(5)
            chkShowRetired.IsChecked = bShowRetired
            newGrid.Children.Add(chkShowRetired)
            Me.mchkShowRetiredFeeEarners = chkShowRetired

        End If
    End Sub

    ''' <summary>
    ''' Runs only when a payee row is actually selected; a cleared selection leaves the flags and
    ''' narratives alone.
    ''' </summary>
    Private Sub lePayee_EditValueChanged() Handles lePayee.EditValueChanged
        If lePayee.gList.SelectedItem Is Nothing Then Exit Sub

        ' Only the exact value "Y" ticks the third-party box; anything else clears it.
        If TryCast(lePayee.gList.SelectedItem, SupplierListItem).ThirdParty = "Y" Then
            chkThirdParty.IsChecked = True
        Else
            chkThirdParty.IsChecked = False
        End If

        ' Picking a payee hides the client-payment and once-off options and the case-associate
        ' lookup.
        chkClientPaymentViewbox.Visibility = Windows.Visibility.Collapsed
        grdSelectClientPayment.Visibility = Windows.Visibility.Collapsed
        chkOnceOffPaymentViewbox.Visibility = Windows.Visibility.Collapsed
        lkCaseAssociate.Visibility = Windows.Visibility.Collapsed

        ' The narrative is treated as a default to overwrite when it is empty, starts with "pd "
        ' in any case, or is a partial typing of that prefix. With payee "Smith", "P" is compared
        ' with "p", the first character of "pd smith", so it matches and becomes "Pd Smith", while
        ' "Fees" is kept.
        If leNarratives.DisplayValue = "" Or leNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then
            leNarratives.EditValue = ""
            leNarratives.DisplayValue = "Pd " & lePayee.DisplayValue
            m_oCheque.Narrative = leNarratives.DisplayValue
        ElseIf leNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, IIf((leNarratives.DisplayValue.Length > lePayee.DisplayValue.Length), lePayee.DisplayValue.Length + 3, leNarratives.DisplayValue.Length)).ToLower Then

            leNarratives.EditValue = ""
            leNarratives.DisplayValue = "Pd " & lePayee.DisplayValue
            m_oCheque.Narrative = leNarratives.DisplayValue
        End If

        ' Same replace rule, applied to the ledger narrative lookup and the cheque's
        ' LedgerNarrative.
        If leLedgerNarratives.DisplayValue = "" Or leLedgerNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then
            leLedgerNarratives.EditValue = ""
            leLedgerNarratives.DisplayValue = "Pd " & lePayee.DisplayValue
            m_oCheque.LedgerNarrative = leLedgerNarratives.DisplayValue
        ElseIf leLedgerNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, IIf((leLedgerNarratives.DisplayValue.Length > lePayee.DisplayValue.Length), lePayee.DisplayValue.Length + 3, leLedgerNarratives.DisplayValue.Length)).ToLower Then

            leLedgerNarratives.EditValue = ""
            leLedgerNarratives.DisplayValue = "Pd " & lePayee.DisplayValue
            m_oCheque.LedgerNarrative = leLedgerNarratives.DisplayValue
        End If

    End Sub

    ''' <summary>
    ''' Leaves the fee-earner list with Code (80) and Name (200) visible and hides every other
    ''' column; returns early if the list or its columns do not exist yet.
    ''' </summary>
    Private Sub leFeeEarner_ResetColumns() Handles leFeeEarner.ResetColumns

        If leFeeEarner Is Nothing OrElse _
            leFeeEarner.gList Is Nothing OrElse _
            leFeeEarner.gList.Columns Is Nothing Then _
        Exit Sub

        With leFeeEarner.gList.Columns
            ' The loop starts at 1, so the first column is never resized or hidden.
            For ndx As Integer = 1 To .Count - 1
                If .Item(ndx).FieldName = "Code" Then
                    .Item(ndx).Width = 80
                ElseIf .Item(ndx).FieldName = "Name" Then
                    .Item(ndx).Width = 200
                Else
                    .Item(ndx).Visible = False
                End If
            Next
        End With

        leFeeEarner.gListView.AutoWidth = True

    End Sub

    ''' <summary>
    ''' Leaving a non-empty payee hides only the two option viewboxes; the client-payment grid and
    ''' case-associate lookup are hidden only in EditValueChanged.
    ''' </summary>
    Private Sub lePayee_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles lePayee.LostFocus
        If lePayee.DisplayValue <> String.Empty Then
            chkClientPaymentViewbox.Visibility = Windows.Visibility.Collapsed
            chkOnceOffPaymentViewbox.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Shows Code, Name, Address and Nominal at fixed widths and hides the rest; as with fee
    ''' earners, column 0 is skipped.
    ''' </summary>
    Private Sub lePayee_ResetColumns() Handles lePayee.ResetColumns

        If lePayee Is Nothing OrElse _
            lePayee.gList Is Nothing OrElse _
            lePayee.gList.Columns Is Nothing Then _
            Exit Sub
        With lePayee.gList.Columns
            For ndx As Integer = 1 To .Count - 1
                If .Item(ndx).FieldName = "Code" Then
                    .Item(ndx).Width = 80
                ElseIf .Item(ndx).FieldName = "Name" Then
                    .Item(ndx).Width = 80
                ElseIf .Item(ndx).FieldName = "Address" Then
                    .Item(ndx).Width = 120
                ElseIf .Item(ndx).FieldName = "Nominal" Then
                    .Item(ndx).Width = 50
                Else
                    .Item(ndx).Visible = False
                End If
            Next
        End With

        lePayee.gListView.AutoWidth = True

    End Sub

    ''' <summary>
    ''' Merges the chosen stock narrative into the cheque narrative. sPd is the fallback text: the
    ''' current narrative if there is one, else "Pd " plus the payee, else "Pd " plus the matter
    ''' contact's name, else empty.
    ''' </summary>
    Private Sub leNarratives_EditValueChanged() Handles leNarratives.EditValueChanged
        Dim oNarrative As NarrativeListItem
        Dim sPd As String = String.Empty

        If m_oCheque.Narrative = "" Then
            If Not String.IsNullOrEmpty(lePayee.DisplayValue) Then
                sPd = "Pd " & lePayee.DisplayValue
            ElseIf msCase.Contact IsNot Nothing Then
                sPd = "Pd " & msCase.Contact.Name
            End If
        Else
            sPd = m_oCheque.Narrative
        End If


        ' With no selected item, only the ledger sync below runs.
        If leNarratives.SelectedItem IsNot Nothing Then
            oNarrative = DirectCast(leNarratives.SelectedItem, NarrativeListItem)

            ' The prefix and suffix toggles replace the narrative outright; for "Counsel fee" and
            ' payee "Smith" with an empty narrative, prefix gives "Counsel fee Pd Smith" and
            ' suffix "Pd Smith Counsel fee".
            If btnNarrPrefix.IsChecked = True Then
                m_oCheque.Narrative = (oNarrative.Narrative & " " & sPd).Trim()
                mtxtNarr.Text = m_oCheque.Narrative
            ElseIf btnNarrSuffix.IsChecked = True Then
                m_oCheque.Narrative = (sPd & " " & oNarrative.Narrative).Trim()
                mtxtNarr.Text = m_oCheque.Narrative
            ElseIf oNarrative.Narrative.IndexOf(m_oCheque.Narrative, StringComparison.CurrentCultureIgnoreCase) < 0 Then
                If m_oCheque.Narrative.IndexOf(oNarrative.Narrative) < 0 Then

                    ' With "Pd Smith" held and "re hearing" chosen, the lookup text is cleared and
                    ' the narrative becomes "Pd Smith re hearing".
                    If m_oCheque.Narrative <> "" Then
                        leNarratives.EditValue = ""
                        m_oCheque.Narrative &= " "
                    End If
                    m_oCheque.Narrative &= oNarrative.Narrative
                    mtxtNarr.Text = m_oCheque.Narrative
                ElseIf oNarrative.Narrative <> m_oCheque.Narrative Then
                    leNarratives.EditValue = ""
                    mtxtNarr.Text = m_oCheque.Narrative
                End If
            Else
                ' The current narrative is already inside the chosen one, so the chosen text takes
                ' its place.
                m_oCheque.Narrative = oNarrative.Narrative
            End If
        End If

        ' sPd was captured before the change, so the ledger narrative is overwritten only while it
        ' is empty or still equals the earlier narrative or default; a ledger narrative edited
        ' separately is kept.
        If m_oCheque.LedgerNarrative = "" Or m_oCheque.LedgerNarrative = sPd Then
            leLedgerNarratives.EditValue = leNarratives.EditValue
            leLedgerNarratives.DisplayValue = m_oCheque.Narrative
        End If

    End Sub

    ''' <summary>
    ''' Sizes the Code and Narrative columns by name, so both columns must exist in the list.
    ''' </summary>
    Private Sub leNarratives_ResetColumns() Handles leNarratives.ResetColumns
        leNarratives.gList.Columns("Code").Width = 50
        leNarratives.gList.Columns("Narrative").Width = 300

        leNarratives.gListView.AutoWidth = True
    End Sub
    ''' <summary>
    ''' Applies the same contain-or-append merge as the cash narrative to the ledger narrative,
    ''' without prefix or suffix toggles and without touching the cash narrative.
    ''' </summary>
    Private Sub leLedgerNarratives_EditValueChanged() Handles leLedgerNarratives.EditValueChanged
        Dim oNarrative As NarrativeListItem

        If leLedgerNarratives.SelectedItem Is Nothing Then Exit Sub

        oNarrative = DirectCast(leLedgerNarratives.SelectedItem, NarrativeListItem)
        ' The first test ignores case and the second is case-sensitive, so "Fee" held and "fee"
        ' chosen still counts as contained and replaces rather than appends.
        If oNarrative.Narrative.IndexOf(m_oCheque.LedgerNarrative, StringComparison.CurrentCultureIgnoreCase) < 0 Then
            If m_oCheque.LedgerNarrative.IndexOf(oNarrative.Narrative) < 0 Then
                If m_oCheque.LedgerNarrative <> "" Then
                    leLedgerNarratives.EditValue = ""
                    m_oCheque.LedgerNarrative &= " "
                End If
                m_oCheque.LedgerNarrative &= oNarrative.Narrative
                mtxtLedgerNarr.Text = m_oCheque.LedgerNarrative
            ElseIf oNarrative.Narrative <> m_oCheque.LedgerNarrative Then
                leLedgerNarratives.EditValue = ""
                mtxtLedgerNarr.Text = m_oCheque.LedgerNarrative
            End If
        Else
            m_oCheque.LedgerNarrative = oNarrative.Narrative
        End If
    End Sub

    ''' <summary>
    ''' Same column layout as the cash narrative lookup.
    ''' </summary>
    Private Sub leLedgerNarratives_ResetColumns() Handles leLedgerNarratives.ResetColumns
        leLedgerNarratives.gList.Columns("Code").Width = 50
        leLedgerNarratives.gList.Columns("Narrative").Width = 300

        leLedgerNarratives.gListView.AutoWidth = True
    End Sub
End Class
