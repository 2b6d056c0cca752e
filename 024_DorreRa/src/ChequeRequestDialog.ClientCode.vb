' Event handlers on the cheque request dialog that decide who the cheque pays: the client (client
' payment), a case associate (once-off payment) or a third party. While one of these three
' checkboxes is ticked, the other two are disabled. Picking a client code switches the matter
' selector (msCase) to a matter lookup (txtMatterCode), which is filled from a query keyed on that
' client; changing the matter reloads the case associates. Whenever the payee changes, the
' narrative and ledger narrative on both the form and m_oCheque are rewritten to "Pd " plus the
' payee, unless the user has typed their own text.
Imports KeyhouseCOM
Imports System.Data.OleDb
Imports System.Windows
Imports System.Xml
Imports System.Xml.Serialization
Imports DevExpress.Data
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Grid
Imports nsCheques
Imports nsDocuments
Imports KeyhouseData

Partial Public Class ChequeRequestDialog
    Inherits System.Windows.Window

#Region "Client Code Picking"
    Private Sub btnSelectContact_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            Dim oSearchContacts As New ContactSelectionDialog(False) 'Pass False value as parameter to lock down searching contact by client name
            oSearchContacts.Owner = Window.GetWindow(Me)
            oSearchContacts.ShowDialog()
            ' A cancelled search disposes the dialog and leaves every field as it was.
            If oSearchContacts.Cancelled Then
                oSearchContacts.Dispose()
                oSearchContacts = Nothing
                Exit Sub
            End If
            ' The selection is read before Dispose so it is still available after the dialog is
            ' released.
            Dim oSelectedContact As ContactInfo = oSearchContacts.SelectedContact
            oSearchContacts.Dispose()
            oSearchContacts = Nothing
            If Not oSelectedContact Is Nothing Then
                'set properites
                Me.txtClientCode.Text = oSelectedContact.Code
                Me.tbClientName.Text = oSelectedContact.Name                    'Use description as client name
                ' A picked client replaces the matter selector with the matter lookup, which
                ' txtClientCode_EditValueChanged fills with that client's matters.
                Me.msCase.Visibility = Visibility.Collapsed                     'Pop down the matter selector
                Me.msCase.CurrentMatter = Nothing
                Me.txtMatterCode.Visibility = Visibility.Visible     'Open the lookup edit control
                Me.lePayee.DisplayValue = oSelectedContact.Name      'Set the payee value to the same description as the client

                'Update the narrative
                If leNarratives.DisplayValue = "" Or leNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then
                    ' The lookup's selected item is cleared first, so the free-text "Pd ..." value
                    ' is not tied to a list entry.
                    If Not Me.leNarratives.ItemsSource Is Nothing Then
                        Me.leNarratives.EditValue = ""
                    End If
                    Me.leNarratives.DisplayValue = "Pd " & lePayee.DisplayValue
                    m_oCheque.Narrative = Me.leNarratives.DisplayValue

                Else
                    'Update if this is not a custom narrative of the user
                    If leNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, (IIf(leNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leNarratives.DisplayValue.Length))).ToLower Then
                        If Not Me.leNarratives.ItemsSource Is Nothing Then
                            Me.leNarratives.EditValue = ""
                        End If
                        Me.leNarratives.DisplayValue = "Pd " & lePayee.DisplayValue
                        m_oCheque.Narrative = Me.leNarratives.DisplayValue
                    End If
                End If

                'Update the ledger narrative
                If leLedgerNarratives.DisplayValue = "" Or leLedgerNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then
                    If Not Me.leLedgerNarratives.ItemsSource Is Nothing Then
                        Me.leLedgerNarratives.EditValue = ""
                    End If
                    Me.leLedgerNarratives.DisplayValue = "Pd " & lePayee.DisplayValue
                    m_oCheque.LedgerNarrative = Me.leLedgerNarratives.DisplayValue

                Else
                    'Update if this is not a custom narrative of the user
                    If leLedgerNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, (IIf(leLedgerNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leLedgerNarratives.DisplayValue.Length))).ToLower Then
                        If Not Me.leLedgerNarratives.ItemsSource Is Nothing Then
                            Me.leLedgerNarratives.EditValue = ""
                        End If
                        Me.leLedgerNarratives.DisplayValue = "Pd " & lePayee.DisplayValue
                        m_oCheque.LedgerNarrative = Me.leLedgerNarratives.DisplayValue
                    End If
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed, so the dialog stays open in whatever state was
            ' reached.
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub btnClearCode_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs)
        'Clear client code
        ClearClientCode()

    End Sub


    ''' <summary>
    ''' Ticking client payment shows the client section, forces the payee to the matter's client and
    ''' locks the other payment types.
    ''' </summary>
    Private Sub chkClientPayment_Checked(sender As Object, e As RoutedEventArgs)
        Try
            Me.grdSelectClientPayment.Visibility = Windows.Visibility.Visible
            ClearClientCode()
            'Set the Client Code to the certain matter
            If msCase.CurrentMatter IsNot Nothing Then
                'Determine client number
                Me.txtClientCode.Text = If(msCase.ContactCode = String.Empty, msCase.CurrentMatter.Substring(0, msCase.CurrentMatter.IndexOf("/")), msCase.ContactCode)

                'Get matter details
                Me.tbClientName.Text = oMainWindow.moCurrentMatter.ClientName
                ' The name and description come from the main window's current matter, not from
                ' msCase.
                Me.tbMatterDescription.Text = oMainWindow.moCurrentMatter.MatterDescription

                'Set the payee as the client
                Me.lePayee.DisplayValue = oMainWindow.moCurrentMatter.ClientName
            End If

            'Disable the once off payment controls and third party payment control since they are all the same
            Me.chkOnceOffPayment.IsEnabled = False
            Me.chkThirdParty.IsEnabled = False
            Me.lePayee.IsEnabled = False
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Unticking reverses the client payment setup and puts the matter selector back in place of
    ''' the matter lookup.
    ''' </summary>
    Private Sub chkClientPayment_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkClientPayment.Unchecked
        Try
            Me.grdSelectClientPayment.Visibility = Windows.Visibility.Collapsed 'Collapse scetion
            Me.chkOnceOffPayment.IsEnabled = True
            Me.chkThirdParty.IsEnabled = True
            ClearClientCode()

            'Switch to matter selector to pick a matter
            Me.txtMatterCode.Visibility = Windows.Visibility.Collapsed
            ' The lookup value is cleared so a matter from the previous client is not kept.
            Me.txtMatterCode.EditValue = Nothing
            Me.msCase.Visibility = Windows.Visibility.Visible

            ' The payee is re-enabled only when once-off payment is not ticked, because once-off
            ' payment sets the payee from the case associate.
            If Me.chkOnceOffPayment.IsChecked = False OrElse Me.chkOnceOffPayment.IsChecked = Nothing Then
                Me.lePayee.IsEnabled = True
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Once-off payment shows the case associate lookup, locks the payee and reloads the associates
    ''' to choose from.
    ''' </summary>
    Private Sub chkOnceOffPayment_Checked(sender As Object, e As RoutedEventArgs) Handles chkOnceOffPayment.Checked
        Dim oDs As New DataSet
        Try

            Me.lkCaseAssociate.Visibility = Windows.Visibility.Visible
            Me.chkClientPayment.IsEnabled = False
            Me.chkThirdParty.IsEnabled = False

            Me.lePayee.IsEnabled = False       'disable payee field
            LoadCaseAssociates()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub
    ''' <summary>
    ''' Hides the associate lookup and re-enables the other two payment types.
    ''' </summary>
    Private Sub chkOnceOffPayment_Unchecked(sender As Object, e As RoutedEventArgs) Handles chkOnceOffPayment.Unchecked
        Try
            Me.lkCaseAssociate.Visibility = Windows.Visibility.Collapsed
            Me.chkClientPayment.IsEnabled = True
            Me.chkThirdParty.IsEnabled = True
            If Me.chkOnceOffPayment.IsChecked = False OrElse Me.chkOnceOffPayment.IsChecked = Nothing Then
                Me.lePayee.IsEnabled = True
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Runs when either the matter selector or the matter lookup has a value.
    ''' </summary>
    Private Sub btn_AddProfessional_Click(sender As Object, e As RoutedEventArgs)

        If Not (String.IsNullOrEmpty(Me.msCase.CurrentMatter) And String.IsNullOrEmpty(Me.txtMatterCode.EditValue)) Then
            Dim sMatterId As String = ""
            sMatterId = oMainWindow.moCurrentMatter.MatterCode
            ' Opens the associates dialog modally for an existing matter, then reloads the
            ' associates so any added ones appear in the list.
            Dim oEPM As New CaseAssociatesDialog("", CaseAssociatesDialog.MatterStatus.MatterExists)
            oEPM.Owner = Window.GetWindow(Me)
            oEPM.ShowDialog()
            LoadCaseAssociates()
        End If

        ' The associate popup is opened whether or not the dialog was shown.
        Me.lkCaseAssociate.IsPopupOpen = True


    End Sub
    ''' <summary>
    ''' A chosen case associate becomes the payee, and the narratives are refreshed by the same "Pd
    ''' " rule used when a client is picked.
    ''' </summary>
    Private Sub lkCaseAssociate_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles lkCaseAssociate.EditValueChanged
        Try

            Me.lePayee.IsEnabled = False
            Me.lePayee.DisplayValue = Me.lkCaseAssociate.Text

            ' The payee was just disabled, so its popup is closed to stop it staying open over a
            ' locked field.
            If Me.lePayee.IsEnabled = False Then
                Me.lePayee.poPopup.IsOpen = False
            End If

            'Update narrative accordingly
            If leNarratives.DisplayValue = "" Or leNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then
                Me.leNarratives.DisplayValue = "Pd " & lePayee.DisplayValue

                If Me.leNarratives.ItemsSource IsNot Nothing Then
                    Me.leNarratives.EditValue = ""
                End If
                m_oCheque.Narrative = Me.leNarratives.DisplayValue
            Else

                'Update if this is not a custom narrative of the user
                If leNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, (IIf(leNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leNarratives.DisplayValue.Length))).ToLower Then
                    If Not Me.leNarratives.ItemsSource Is Nothing Then
                        Me.leNarratives.EditValue = ""
                    End If
                    Me.leNarratives.DisplayValue = "Pd " & lePayee.DisplayValue
                    m_oCheque.Narrative = Me.leNarratives.DisplayValue
                End If
            End If

            'Update ledger narrative accordingly
            If Me.leLedgerNarratives.DisplayValue = "" Or leLedgerNarratives.DisplayValue.ToLower.IndexOf("pd ") = 0 Then
                If Me.leLedgerNarratives.ItemsSource IsNot Nothing Then
                    Me.leLedgerNarratives.EditValue = ""
                End If
                Me.leLedgerNarratives.DisplayValue = "Pd " & lePayee.DisplayValue

                m_oCheque.LedgerNarrative = Me.leLedgerNarratives.DisplayValue
            Else
                'Update if this is not a custom ledger narrative of the user
                If leLedgerNarratives.DisplayValue.ToLower = ("pd " & lePayee.DisplayValue).Substring(0, (IIf(leLedgerNarratives.DisplayValue.Length > lePayee.DisplayValue.Length, lePayee.DisplayValue.Length + 3, leLedgerNarratives.DisplayValue.Length))).ToLower Then
                    If Not Me.leLedgerNarratives.ItemsSource Is Nothing Then
                        Me.leLedgerNarratives.EditValue = ""
                    End If
                    Me.leLedgerNarratives.DisplayValue = "Pd " & lePayee.DisplayValue
                    Me.m_oCheque.LedgerNarrative = Me.leLedgerNarratives.DisplayValue
                End If
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
#End Region
#Region "Matter or Client Code changed"

    ''' <summary>
    ''' A new client code locks the payee, checks the client's bank details when EFT is ticked, and
    ''' reloads the matters for that client.
    ''' </summary>
    Private Sub txtClientCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles txtClientCode.EditValueChanged
        Dim oDs As New DataSet
        Try
            Me.lePayee.IsEnabled = False

            If Me.chkEFTYorN.IsChecked Then
                ValidateBankDetails("Client")
            End If

            ' With no matter chosen in the selector, the matter lookup is shown instead.
            If msCase.CurrentMatter Is Nothing Then
                Me.msCase.Visibility = Windows.Visibility.Collapsed
                Me.msCase.CurrentMatter = Nothing
                Me.txtMatterCode.Visibility = Windows.Visibility.Visible                     'Open the lookup edit control
            End If

            'Load up the associate case
            Dim lsCode As String = ""
            If Me.txtClientCode IsNot Nothing AndAlso Me.txtClientCode.Text IsNot Nothing Then
                lsCode = Me.txtClientCode.Text
            End If

            ' When the text box is empty, the code falls back to the client code already held on
            ' the cheque.
            If lsCode = "" And m_oCheque IsNot Nothing Then
                If m_oCheque.ClientCode IsNot Nothing Then
                    lsCode = m_oCheque.ClientCode
                End If
            End If

            'Set up the XML
            Dim oDoc As New XmlDocument
            ' The search is sent as one XML string in the single @Code parameter, built with
            ' SimpleXMLAttribute using the names clientcode and handler, the handler being the
            ' current user's.
            Dim oSearch As XmlElement = oDoc.CreateElement("search")
            SimpleXMLAttribute(oDoc, oSearch, "clientcode", lsCode)
            SimpleXMLAttribute(oDoc, oSearch, "handler", CurrentUser.msCurrentHandler)
            oDoc.AppendChild(oSearch)

            'Set up the parameters
            Dim oParams() = New OleDbParameter() {
                New OleDbParameter("@Code", oDoc.OuterXml)
            }

            'execute the statement
            oDs = moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetechMattersbyClientCode"), oParams, True)

            ' An empty first table clears the lookup. A result with no tables leaves the previous
            ' list in place.
            If oDs.Tables.Count > 0 Then
                If oDs.Tables(0).Rows.Count > 0 Then
                    Me.txtMatterCode.ItemsSource = oDs.Tables(0)
                Else
                    Me.txtMatterCode.ItemsSource = Nothing
                End If
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Case associates depend on the matter, so they are reloaded whenever the matter lookup
    ''' changes.
    ''' </summary>
    Private Sub txtMatterCode_EditValueChanged(sender As Object, e As EditValueChangedEventArgs) Handles txtMatterCode.EditValueChanged
        LoadCaseAssociates()
    End Sub
#End Region
#Region "Third Party Payment"
    ''' <summary>
    ''' Third-party payment excludes the other two payment types.
    ''' </summary>
    Private Sub chkThirdParty_Checked(sender As Object, e As RoutedEventArgs)
        Me.chkOnceOffPayment.IsEnabled = False
        Me.chkClientPayment.IsEnabled = False
    End Sub
    ''' <summary>
    ''' Unticking third party makes both other payment types available again.
    ''' </summary>
    Private Sub chkThirdParty_Unchecked(sender As Object, e As RoutedEventArgs)
        Me.chkOnceOffPayment.IsEnabled = True
        Me.chkClientPayment.IsEnabled = True
    End Sub
#End Region
End Class
