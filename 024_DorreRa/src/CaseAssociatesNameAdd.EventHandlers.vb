' Handles the events of a case-associate entry window. Most ribbon items, buttons and grid
' double-clicks are passed on to the window's add, edit and delete routines for contacts, other
' case types and user-defined fields, or to helpers in CaseAssociatesShared. Other handlers keep
' related fields in step: they split a full name, copy the trading address into the legal address,
' fill the BIC box from the chosen bank, and check dates against each other into one error label.
' Two lookup buttons fill a code box from a SelectProfessional dialog and lock it, and matching
' clear buttons unlock it. Closing by button or Escape empties two shared tables on CACommon
' first.
Imports System.Data.OleDb
Imports Microsoft.Win32
Imports System.Collections.Generic
Imports System.Windows
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Linq
Imports EvlavelCommon
Imports DevExpress.Xpf.Grid
Partial Public Class CaseAssociatesNameAdd
    Inherits Window
    Implements IDialog

#Region " Windows Event Procedure"

    ''' <summary>
    ''' Code generation runs only when the code box holds something other than whitespace, so
    ''' leaving an empty box does nothing.
    ''' </summary>
    Private Sub txtCode_LostFocus(sender As Object, e As RoutedEventArgs)
        If txtCode.Text.ToString.Trim <> "" Then
            AutoGenerateCode()
        End If
    End Sub

    ''' <summary>
    ''' The two shared CACommon tables are set to Nothing before the window closes. The Escape
    ''' handler below does the same, so both ways out leave them cleared.
    ''' </summary>
    Private Sub btn_Close_Click(sender As Object, e As RoutedEventArgs)
        CACommon.dtCaseAssociateContacts = Nothing
        CACommon.dtCaseAssociateContactsPro = Nothing
        Me.Close()
    End Sub

    Private Sub BarMDIButtonItem_ItemClick(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        AddContact()
    End Sub ' BarMDIButtonItem_ItemClick

    Private Sub BarMDIButtonItem_ItemClick_EditContact(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        Edit()
    End Sub ' BarMDIButtonItem_ItemClick_EditContact

    Private Sub BarMDIButtonItem_ItemClick_DeleteContact(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        DeleteContact()
    End Sub ' BarMDIButtonItem_ItemClick_DeleteContact
    Private Sub BarMDIButtonItem_ItemClick_AddType(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        AddCaseType()
    End Sub ' BarMDIButtonItem_ItemClick_AddType

    Private Sub BarMDIButtonItem_ItemClick_EditType(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        EditType()
    End Sub ' BarMDIButtonItem_ItemClick_EditType

    Private Sub BarMDIButtonItem_ItemClick_DeleteType(sender As Object, e As DevExpress.Xpf.Bars.ItemClickEventArgs)
        DeleteType()
    End Sub ' BarMDIButtonItem_ItemClick_DeleteType

    ''' <summary>
    ''' Any exception from refreshing the type buttons is logged and swallowed, so a selection
    ''' change never ends in an unhandled error.
    ''' </summary>
    Private Sub gvOtherTypes_SelectedItemChanged(sender As Object, e As DevExpress.Xpf.Grid.SelectedItemChangedEventArgs)
        Try

            SetOtherTypeButtons()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' The enabled state of the edit and delete controls for other types is worked out by the
    ''' shared helper from the grid and the type combo. Both the grid-selection and combo-change
    ''' handlers call this.
    ''' </summary>
    Private Sub SetOtherTypeButtons()
        CaseAssociatesShared.SetOtherTypeButtons(gvOtherTypes, cmbType, dpEditType, dpDeleteType, bbChange, bbDelete)
    End Sub

    ''' <summary>
    ''' The owner window, the current code text and every control the insert touches are passed to
    ''' the shared helper, which does all of the work.
    ''' </summary>
    Private Sub btn_InsertType_Click(sender As Object, e As RoutedEventArgs)
        CaseAssociatesShared.InsertType(GetWindow(Me), cmbOtherType, dtOtherCaseType, EditCaseType, msOtherType, txtCode.Text, gvOtherTypes, dpAddTypes, dpEditType, dpDeleteType, lbOtherTypeHeaderLabel, gdBackground, lbOtherTypeHeader)
    End Sub ' btn_InsertType_Click

    Private Sub btn_CloseType_Click(sender As Object, e As RoutedEventArgs)
        CaseAssociatesShared.CloseTypeEntry(gdBackground, lbOtherTypeHeader)
    End Sub ' btn_CloseType_Click

    Private Sub cmbType_SelectedIndexChanged(sender As Object, e As RoutedEventArgs)
        Try

            SetOtherTypeButtons()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    ''' <summary>
    ''' A double-click on a row of the other-types grid does the same as the Edit Type ribbon item.
    ''' </summary>
    Private Sub gvTVOtherTypes_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles gvTVOtherTypes.RowDoubleClick
        EditType()
    End Sub

    ''' <summary>
    ''' A double-click on a contact row opens the same edit as the Edit Contact ribbon item.
    ''' </summary>
    Private Sub TableView_RowDoubleClick_1(sender As Object, e As RowDoubleClickEventArgs)
        Edit()
    End Sub

    Private Sub txtWebAddress_KeyDown_1(sender As Object, e As KeyEventArgs)

        ' KeyDown fires before the key's character is added. A box with fewer than 10 characters
        ' is reset to the 11-character prefix, and the keystroke then makes it 12, so later keys
        ' leave it alone.
        If txtWebAddress.Text.Count < 10 Then
            txtWebAddress.Text = "http://www."
        End If

    End Sub


    ''' <summary>
    ''' Fills first name, surname and legal name from the full name when it loses focus. Emptying
    ''' the full name clears all three.
    ''' </summary>
    Private Sub txtFullname_LostFocus(sender As Object, e As RoutedEventArgs)
        If txtFullname.Text <> "" Then
            Dim SplitString() As String
            ' Split with no arguments breaks on whitespace. Doubled spaces give empty entries in
            ' the middle but do not change the first or last entry.
            SplitString = txtFullname.Text.Trim.Split()
            txtFirstName.Text = SplitString(0)
            ' With several words, the first becomes the first name and the last becomes the
            ' surname, and any middle words are dropped. For example, "Mary Ann Smith" gives Mary
            ' / Smith.
            If SplitString.Length <> 1 Then
                txtSurName.Text = SplitString(SplitString.Length - 1)
            ElseIf txtFullname.Text.Length > 50 Then
                txtFirstName.Text = txtFullname.Text.ToString.Substring(0, 50)
                txtSurName.Text = txtFullname.Text.ToString.Substring(50, txtFullname.Text.Length - 50)
            Else
                txtFirstName.Text = txtFullname.Text.ToString
            End If

            ' The legal name always gets the untrimmed full text, whichever branch ran above.
            txtLegalName.Text = txtFullname.Text
        Else
            txtFirstName.Text = String.Empty
            txtSurName.Text = String.Empty
            txtLegalName.Text = String.Empty
        End If
    End Sub ' fullname_LostFocus

    Private Sub txtAddress_LostFocus(sender As Object, e As RoutedEventArgs)

        ' The trading address is copied into the legal address when the legal address is empty or
        ' the two temporary copies match. TempLegalAddress is refreshed each time the legal
        ' address box loses focus.
        If txtLegalAddress.Text = String.Empty Or TempTradingAddress = TempLegalAddress Then txtLegalAddress.Text = txtAddress.Text

    End Sub ' Address_LostFocus

    Private Sub dteDateOFBirth_EditValueChanged(sender As Object, e As EventArgs)
        If dteDateOFBirth.EditValue IsNot Nothing AndAlso dteDateOFBirth.EditValue.ToString.Count <> 22 Then
            ' Birth date is compared with the marriage, deceased and separation dates in that
            ' order. Only the first conflict found is shown, and the label is cleared when none is
            ' found.
            If dteDateOFBirth.EditValue > dteMarriageDate.EditValue Then
                lblErrMessage.Text = ResCode.GetResourceString("MarriageDate")
            ElseIf dteDateOFBirth.EditValue > dteDeceased.EditValue Then
                lblErrMessage.Text = ResCode.GetResourceString("DeceasedDate")
            ElseIf dteDateOFBirth.EditValue > dteDateSeparated.EditValue Then
                lblErrMessage.Text = ResCode.GetResourceString("SeparateDate")
            Else
                lblErrMessage.Text = String.Empty
            End If
        End If
    End Sub

    Private Sub dteMarriageDate_EditValueChanged(sender As Object, e As EventArgs)
        If dteMarriageDate.EditValue IsNot Nothing AndAlso dteMarriageDate.MaximumDate.ToString.Count <> 22 Then
            ' Checks only whether birth comes after marriage. A message set here replaces any
            ' earlier one in the shared label.
            If dteDateOFBirth.EditValue > dteMarriageDate.EditValue Then
                lblErrMessage.Text = ResCode.GetResourceString("MarriageDate")
            Else
                lblErrMessage.Text = String.Empty
            End If
        End If
    End Sub

    Private Sub cmbMaritalStatus_SelectedIndexChanged(sender As Object, e As RoutedEventArgs)
        Try

            ' The separation date can be edited only for the "Separated" or "Divorced" status
            ' text. Any other status, including an empty one, disables it. Errors here are ignored
            ' without being logged.
            If cmbMaritalStatus.Text = "Separated" Or cmbMaritalStatus.Text = "Divorced" Then
                dteDateSeparated.IsEnabled = True
            Else
                dteDateSeparated.IsEnabled = False
            End If

        Catch ex As Exception
        End Try
    End Sub

    Private Sub dteDateSeparated_EditValueChanged(sender As Object, e As EventArgs)

        If dteDateSeparated.EditValue IsNot Nothing AndAlso dteDateSeparated.MaximumDate.ToString.Count <> 22 Then
            ' The birth-date check first sets or clears the label. The checks below can then
            ' overwrite it, so a separation-after-deceased or marriage-after-separation message
            ' wins over the birth-date result.
            If dteDateOFBirth.EditValue > dteDateSeparated.EditValue Then
                lblErrMessage.Text = ResCode.GetResourceString("SeparateDate")
            Else
                lblErrMessage.Text = String.Empty
            End If
            If dteDateSeparated.EditValue > dteDeceased.EditValue Then
                lblErrMessage.Text = ResCode.GetResourceString("SeparateDeceasedDate")
            ElseIf dteMarriageDate.EditValue > dteDateSeparated.EditValue Then
                lblErrMessage.Text = ResCode.GetResourceString("MarriageSeparateDate")
            End If
        End If
    End Sub

    Private Sub dteDeceased_EditValueChanged(sender As Object, e As EventArgs)
        If dteDeceased.EditValue IsNot Nothing AndAlso dteDeceased.MaximumDate.ToString.Count <> 22 Then
            ' The marriage-after-deceased check runs only when birth is not after the deceased
            ' date, so the birth-date message takes priority.
            If dteDateOFBirth.EditValue > dteDeceased.EditValue Then
                lblErrMessage.Text = ResCode.GetResourceString("DeceasedDate")
            Else
                lblErrMessage.Text = String.Empty
                If dteMarriageDate.EditValue > dteDeceased.EditValue Then
                    lblErrMessage.Text = ResCode.GetResourceString("MarriageDeceasedDate")
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Escape mirrors the Close button: the shared tables are cleared first and then the window
    ''' closes.
    ''' </summary>
    Private Sub CaseAssociatesAdd_KeyDown(sender As Object, e As KeyEventArgs)

        If e.Key = Key.Escape Then
            CACommon.dtCaseAssociateContacts = Nothing
            CACommon.dtCaseAssociateContactsPro = Nothing
            Me.Close()
        End If
    End Sub

    Private Sub rbBOI_Checked(sender As Object, e As RoutedEventArgs) Handles rbBOI.Checked
        ' Each bank radio button puts its fixed BIC code into the BIC box. The "other" option
        ' clears the box so a code can be typed in.
        txtBic.Text = "BOFIIE2D"
    End Sub

    Private Sub rbEBS_Checked(sender As Object, e As RoutedEventArgs) Handles rbEBS.Checked
        txtBic.Text = "EBSIIE2D"
    End Sub

    Private Sub rbKBC_Checked(sender As Object, e As RoutedEventArgs) Handles rbKBC.Checked
        txtBic.Text = "ICONIE2D"
    End Sub

    Private Sub rbPTSB_Checked(sender As Object, e As RoutedEventArgs) Handles rbPTSB.Checked
        txtBic.Text = "IPBSIE2D"
    End Sub

    Private Sub rbULS_Checked(sender As Object, e As RoutedEventArgs) Handles rbULS.Checked
        txtBic.Text = "ULSBIE2D"
    End Sub

    Private Sub rbother_Checked(sender As Object, e As RoutedEventArgs) Handles rbother.Checked
        txtBic.Text = String.Empty
    End Sub

    Private Sub rbAIB_Checked(sender As Object, e As RoutedEventArgs) Handles rbAIB.Checked
        txtBic.Text = "AIBKIE2D"
    End Sub

    Private Sub txtLegalAddress_LostFocus(sender As Object, e As RoutedEventArgs)
        ' The legal address text is saved here so the address handler can tell whether it still
        ' matches the trading copy.
        TempLegalAddress = txtLegalAddress.Text
    End Sub

    Private Sub gvOtherTypes_Search_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        gvOtherTypes_SearchClear.Visibility = Windows.Visibility.Hidden
        ' The null checks let this handler run safely if the search box text changes before the
        ' grid field has been set. The clear icon is hidden first and shown again only while there
        ' is search text.
        If gvOtherTypes_Search IsNot Nothing AndAlso gvOtherTypes IsNot Nothing Then
            If Not String.IsNullOrEmpty(gvOtherTypes_Search.Text) Then
                gvOtherTypes_SearchClear.Visibility = Windows.Visibility.Visible
            End If
            gvOtherTypes.View.SearchString = gvOtherTypes_Search.Text
        End If
    End Sub

    ''' <summary>
    ''' Clearing the text raises TextChanged, which resets the grid's search string and hides the
    ''' clear icon.
    ''' </summary>
    Private Sub gvOtherTypes_SearchClear_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        gvOtherTypes_Search.Text = String.Empty
    End Sub

    Private Sub gvCaseContact_Search_TextChanged(sender As Object, e As System.Windows.Controls.TextChangedEventArgs)
        gvCaseContact_SearchClear.Visibility = Windows.Visibility.Hidden
        ' Works the same way as the other-types search: the clear icon shows only for non-empty
        ' text, and the grid filters on the typed string.
        If gvCaseContact_Search IsNot Nothing AndAlso gvCaseContact IsNot Nothing Then
            If Not String.IsNullOrEmpty(gvCaseContact_Search.Text) Then
                gvCaseContact_SearchClear.Visibility = Windows.Visibility.Visible
            End If
            gvCaseContact.View.SearchString = gvCaseContact_Search.Text
        End If
    End Sub

    Private Sub gvCaseContact_SearchClear_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs)
        gvCaseContact_Search.Text = String.Empty
    End Sub

#Region "Ribbon UDF Events"

    Private Sub dpAddUDF_MouseLeftButtonUp(sender As Object, e As RoutedEventArgs) Handles dpAddUDF.MouseLeftButtonUp
        AddUDF()
    End Sub

    Private Sub dpEditUDF_MouseLeftButtonUp(sender As Object, e As RoutedEventArgs) Handles dpEditUDF.MouseLeftButtonUp
        EditUDF()
    End Sub

    Private Sub dpDeleteUDF_MouseLeftButtonUp(sender As Object, e As RoutedEventArgs) Handles dpDeleteUDF.MouseLeftButtonUp
        DeleteUDF()
    End Sub

    Private Sub dxgTaskView_RowDoubleClick(sender As Object, e As RoutedEventArgs) Handles tvOtherDetails.RowDoubleClick
        EditUDF()
    End Sub

#End Region

    'Connect the normal buttons to be the same as the ribbon bar items.

#Region "Normal UDF"

    Private Sub bInsertUDF_Click(sender As Object, e As RoutedEventArgs) Handles bInsertUDF.Click
        AddUDF()
    End Sub

    Private Sub bChangeUDF_Click(sender As Object, e As RoutedEventArgs) Handles bChangeUDF.Click
        EditUDF()
    End Sub

    Private Sub bDeleteUDF_Click(sender As Object, e As RoutedEventArgs) Handles bDeleteUDF.Click
        DeleteUDF()
    End Sub

#End Region


#Region "Export"
    ''' <summary>
    ''' Each export menu passes a format code to SaveFile: PDF 0, text 1, RTF 2, Excel 3.
    ''' </summary>
    Private Sub bExportPDFMenu_Click(sender As Object, e As RoutedEventArgs) Handles bExportPDFMenu.Click
        SaveFile(0)
    End Sub

    Private Sub bExportExcelMenu_Click(sender As Object, e As RoutedEventArgs) Handles bExportExcelMenu.Click
        SaveFile(3)
    End Sub

    Private Sub bExportTxtMenu_Click(sender As Object, e As RoutedEventArgs) Handles bExportTxtMenu.Click
        SaveFile(1)
    End Sub

    Private Sub bExportRTFMenu_Click(sender As Object, e As RoutedEventArgs) Handles bExportRTFMenu.Click
        SaveFile(2)
    End Sub

#End Region

    Private Sub btnPromptOurCode_Click(sender As Object, e As RoutedEventArgs)
        ' Opens the professional picker as a modal dialog owned by this window.
        Dim PromptOurCode As New SelectProfessional

        PromptOurCode.Owner = GetWindow(Me)
        PromptOurCode.ShowDialog()
        ' On a confirmed choice, the code and display name are copied in, the flag is set, and the
        ' code box is locked against focus and clicks with an info-coloured background. Clearing
        ' undoes all of this.
        If Not PromptOurCode.Cancelled Then
            txtOurCode.Text = PromptOurCode.sSelectedAssociate
            tbOurCode.Text = PromptOurCode.sSelectedNameComp
            tbOurCode.Visibility = Windows.Visibility.Visible
            mbSOLISCAN = True
            txtOurCode.Focusable = False
            txtOurCode.IsHitTestVisible = False
            txtOurCode.Background = Windows.SystemColors.InfoBrush
            tbOurCode.Visibility = Windows.Visibility.Visible
        End If
        PromptOurCode = Nothing

    End Sub

    ''' <summary>
    ''' Same flow as the first lookup, but it fills the second code box and sets its own flag.
    ''' </summary>
    Private Sub btnPromptOurCodeIns_Click(sender As Object, e As RoutedEventArgs)
        Dim PromptOurCodeIns As New SelectProfessional

        PromptOurCodeIns.Owner = GetWindow(Me)
        PromptOurCodeIns.ShowDialog()
        If Not PromptOurCodeIns.Cancelled Then
            txtOurCodeIns.Text = PromptOurCodeIns.sSelectedAssociate
            tbOurCodeIns.Text = PromptOurCodeIns.sSelectedNameComp
            tbOurCodeIns.Visibility = Windows.Visibility.Visible
            mbINSISCAN = True
            txtOurCodeIns.Focusable = False
            txtOurCodeIns.IsHitTestVisible = False
            txtOurCodeIns.Background = Windows.SystemColors.InfoBrush
            tbOurCodeIns.Visibility = Windows.Visibility.Visible
        End If
        PromptOurCodeIns = Nothing
    End Sub
    ''' <summary>
    ''' Reverses the lookup: the flag is reset, the box is emptied and made editable again with a
    ''' white background, and the name label is hidden.
    ''' </summary>
    Private Sub btnClearOurCode_Click(sender As Object, e As RoutedEventArgs)
        mbSOLISCAN = False
        txtOurCode.Text = String.Empty
        txtOurCode.Focusable = True
        txtOurCode.IsHitTestVisible = True
        txtOurCode.Background = Brushes.White
        tbOurCode.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Resets the second code box and its flag in the same way.
    ''' </summary>
    Private Sub btnClearOurCodeIns_Click(sender As Object, e As RoutedEventArgs)
        mbINSISCAN = False
        txtOurCodeIns.Text = String.Empty
        txtOurCodeIns.Focusable = True
        txtOurCodeIns.IsHitTestVisible = True
        txtOurCodeIns.Background = Brushes.White
        tbOurCodeIns.Visibility = Windows.Visibility.Hidden
    End Sub

#End Region

End Class
