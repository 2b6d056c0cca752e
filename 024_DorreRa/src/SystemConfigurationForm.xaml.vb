' Settings dialog logic: checkbox handlers keep dependent controls in step, and a helper gathers
' table/key/value records into one XML string. Checking the Outlook check-DAT box reads the
' "CanCheckFiles" dataset; if no folder comes back, or the flag is false, a 10 ms Windows Forms
' timer is started, and its Tick unchecks the box again. The security and destroy-matter handlers
' enable, clear or refill dependent fields from Globals. The XML document oXML is created on the
' first AddXMLSystemOption call, and GetXMLSystemOptionString returns whatever has been added up
' to that point.
Imports System.Windows.Forms
Imports System.Windows
Imports DevExpress.Xpf.Editors.Validation
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Core
Imports System.Windows.Controls
Imports DevExpress.Xpf.NavBar
Imports DevExpress.Utils
Imports DevExpress.Xpf.Grid.LookUp

Partial Public Class SystemConfigurationDialog
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' WithEvents is what allows controls declared this way to be named in Handles clauses.
    ''' </summary>
    Friend WithEvents MaintainSystemConfiguration As SystemConfigurationDialog
    Friend WithEvents gMain As System.Windows.Controls.Grid
    Friend WithEvents gBody As System.Windows.Controls.Grid
    Friend WithEvents chkAttachmentAction As System.Windows.Controls.CheckBox
    Friend WithEvents chkUpdateDocFieldsOnCopy As System.Windows.Controls.CheckBox
    Friend WithEvents chkLeaveDocumentsOpenOnGenerate As System.Windows.Controls.CheckBox
    Friend WithEvents chkAllowMultipleCaptureWindows As System.Windows.Controls.CheckBox
    Friend WithEvents gSAM4Billing As System.Windows.Controls.Grid
    Friend WithEvents tbLogonWebPage As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents ChkAddAssociates As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents cmAdobe As System.Windows.Controls.ComboBox
    Friend WithEvents rSecuritySCWPFolder As System.Windows.Documents.Run
    Friend WithEvents rSecurityPrecedentsFolder As System.Windows.Documents.Run

    ''' <summary>
    ''' The box stays checked only when the first row gives a non-empty "Client Documents Folder"
    ''' and a true "Can Check Files". For example, folder "X" with flag False shows a message and
    ''' then reverts, while an empty folder reverts without a message.
    ''' </summary>
    Private Sub chkOutlookCheckDAT_Checked(sender As Object, e As RoutedEventArgs) Handles chkOutlookCheckDAT.Checked
        Dim oDS As DataSet = Nothing
        Dim bCanCheck As Boolean = False
        Dim sCheckDocFolder As String = String.Empty

        BusyOrNot.SetBusy()
        Try
            ' A failed query is swallowed and leaves oDS Nothing, so the folder stays empty and
            ' the box is reverted.
            oDS = DBCode.FillDataSetStayConnected("CanCheckFiles")
        Catch
        End Try
        If oDS IsNot Nothing Then
            'Have data
            If oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 Then
                'Has table
                If oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
                    'Has row
                    Try
                        ' A missing column, a DBNull or a non-Boolean value falls into the Catch,
                        ' which leaves bCanCheck False.
                        bCanCheck = CType(oDS.Tables(0).Rows(0)("Can Check Files"), Boolean)
                    Catch
                    End Try
                    Try
                        ' A DBNull here fails the cast to String, so sCheckDocFolder stays empty.
                        sCheckDocFolder = CType(oDS.Tables(0).Rows(0)("Client Documents Folder"), String)
                    Catch
                    End Try
                End If
            End If
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
        End If

        If String.IsNullOrEmpty(sCheckDocFolder) Then
            'No Check Doc Folder code
            If mdtUndoOutlookCheckDAT IsNot Nothing Then
                ' Any pending revert timer is stopped and disposed before a new one is made, so at
                ' most one revert is pending.
                Try
                    mdtUndoOutlookCheckDAT.Stop()
                Catch
                End Try
                Try
                    mdtUndoOutlookCheckDAT.Dispose()
                Catch
                End Try
            End If
            mdtUndoOutlookCheckDAT = New System.Windows.Forms.Timer
            ' The short interval moves the revert out of the Checked handler and onto a later
            ' message-loop tick.
            mdtUndoOutlookCheckDAT.Interval = 10
            mdtUndoOutlookCheckDAT.Start()
        Else
            'Has Check Doc Folder code
            If bCanCheck = False Then
                'Can't Set
                Dim lButtons As New List(Of String)
                lButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ' The message text is built from the folder value, and the option is undone after
                ' it is shown.
                Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("CannotCheckFilesOption", sCheckDocFolder), ResCode.GetResourceString("CannotSetThisOption"), MessageDialog.IconType.Exclamation, lButtons, Nothing, 1)
                If mdtUndoOutlookCheckDAT IsNot Nothing Then
                    Try
                        mdtUndoOutlookCheckDAT.Stop()
                    Catch
                    End Try
                    Try
                        mdtUndoOutlookCheckDAT.Dispose()
                    Catch
                    End Try
                End If
                mdtUndoOutlookCheckDAT = New System.Windows.Forms.Timer
                mdtUndoOutlookCheckDAT.Interval = 10
                mdtUndoOutlookCheckDAT.Start()
            End If
        End If
    End Sub

    ''' <summary>
    ''' The timer is torn down before the box is unchecked, so each started timer reverts the box
    ''' once.
    ''' </summary>
    Private Sub mdtUndoOutlookCheckDAT_Tick(sender As Object, e As EventArgs) Handles mdtUndoOutlookCheckDAT.Tick
        If mdtUndoOutlookCheckDAT IsNot Nothing Then
            Try
                mdtUndoOutlookCheckDAT.Stop()
            Catch
            End Try
            Try
                mdtUndoOutlookCheckDAT.Dispose()
            Catch
            End Try
        End If
        mdtUndoOutlookCheckDAT = Nothing
        ' Setting False raises Unchecked, not Checked, so chkOutlookCheckDAT_Checked is not run
        ' again by this line.
        chkOutlookCheckDAT.IsChecked = False
    End Sub

    ''' <summary>
    ''' IsChecked is Nullable(Of Boolean), and a Nothing value is treated as False here, so the
    ''' indeterminate state takes the Else branch.
    ''' </summary>
    Private Sub chkUseClientDocumentFolderSecurity_Change(sender As Object, e As RoutedEventArgs) Handles chkUseClientDocumentFolderSecurity.Checked, chkUseClientDocumentFolderSecurity.Unchecked
        If chkUseClientDocumentFolderSecurity.IsChecked Then
            tbClientDocumentsSecurityUserName.IsEnabled = True
            tbClientDocumentsSecurityPassword.IsEnabled = True
            chkUseCheckoutFunctionality.IsEnabled = True
            gAlwaysSaveNewVersion.Visibility = Visibility.Visible
        Else
            ' Clearing the credentials while disabling them means stale values are not left behind
            ' when security is off.
            tbClientDocumentsSecurityUserName.Text = String.Empty
            tbClientDocumentsSecurityPassword.Password = String.Empty
            tbClientDocumentsSecurityUserName.IsEnabled = False
            tbClientDocumentsSecurityPassword.IsEnabled = False
            chkUseCheckoutFunctionality.IsChecked = False
            chkUseCheckoutFunctionality.IsEnabled = False
            gAlwaysSaveNewVersion.Visibility = Visibility.Collapsed
            ' While security is off, the hidden always-save-new-version option is forced to True
            ' rather than left at its last value.
            chkAlwaysSaveNewVersion.IsChecked = True
        End If
    End Sub

    ''' <summary>
    ''' Same pattern as the client document security handler, without the checkout and versioning
    ''' options.
    ''' </summary>
    Private Sub chkUsePrecedentsFolderSecurity_Change(sender As Object, e As RoutedEventArgs) Handles chkUsePrecedentsFolderSecurity.Checked, chkUsePrecedentsFolderSecurity.Unchecked
        If chkUsePrecedentsFolderSecurity.IsChecked Then
            tbPrecedentsSecurityUserName.IsEnabled = True
            tbPrecedentsSecurityPassword.IsEnabled = True
        Else
            tbPrecedentsSecurityUserName.Text = String.Empty
            tbPrecedentsSecurityPassword.Password = String.Empty
            tbPrecedentsSecurityUserName.IsEnabled = False
            tbPrecedentsSecurityPassword.IsEnabled = False
        End If
    End Sub

    Private Sub chkEnableDestroyMatter_Changed(sender As Object, e As RoutedEventArgs) Handles chkEnableDestroyMatter.Checked, chkEnableDestroyMatter.Unchecked
        If chkEnableDestroyMatter.IsChecked Then
            chkAutoDestroyDate.IsEnabled = True
            ' Assigning IsChecked can raise chkAutoDestroyDate_Changed, which also sets
            ' txtDestroyYears. The branch below sets the same state, so the result matches either
            ' way.
            chkAutoDestroyDate.IsChecked = Globals.AutoDestroyDate
            If Globals.AutoDestroyDate = False Then
                txtDestroyYears.IsEnabled = False
                txtDestroyYears.Text = String.Empty
            Else
                txtDestroyYears.IsEnabled = True
                txtDestroyYears.Text = Globals.AutoDestroyYears
            End If
            teDestroyLastActivityMonths.IsEnabled = True
        Else
            ' Unchecking first lets chkAutoDestroyDate_Changed clear the years before the box is
            ' disabled.
            chkAutoDestroyDate.IsChecked = False
            chkAutoDestroyDate.IsEnabled = False
            txtDestroyYears.Text = String.Empty
            txtDestroyYears.IsEnabled = False
            teDestroyLastActivityMonths.IsEnabled = False
        End If
    End Sub

    Private Sub chkAutoDestroyDate_Changed(sender As Object, e As RoutedEventArgs) Handles chkAutoDestroyDate.Checked, chkAutoDestroyDate.Unchecked
        If chkAutoDestroyDate.IsChecked Then
            txtDestroyYears.IsEnabled = True
            ' Globals.AutoDestroyYears is assigned straight to Text, so a non-String value relies
            ' on VB implicit conversion.
            txtDestroyYears.Text = Globals.AutoDestroyYears
        Else
            txtDestroyYears.IsEnabled = False
            txtDestroyYears.Text = String.Empty
        End If
    End Sub

    ''' <summary>
    ''' Each call appends a new record under the root, so repeated keys produce duplicate records
    ''' rather than replacing earlier ones.
    ''' </summary>
    Private Sub AddXMLSystemOption(Table As String, Key As String, Value As String)
        If oXML Is Nothing Then
            oXML = New Xml.XmlDocument
            oXML.AppendChild(oXML.CreateElement("data"))
        End If
        Dim xRec As Xml.XmlElement = oXML.CreateElement("record")
        CommonMethods.SimpleXMLAttribute(oXML, xRec, "table", Table)
        CommonMethods.SimpleXMLAttribute(oXML, xRec, "key", Key)
        CommonMethods.SimpleXMLAttribute(oXML, xRec, "value", Value)
        ' FirstChild is the "data" element, because it is the only child ever appended to the
        ' document.
        oXML.FirstChild.AppendChild(xRec)
    End Sub
    ''' <summary>
    ''' Returns an empty string when no option has been added, otherwise the whole document's
    ''' OuterXml.
    ''' </summary>
    Private Function GetXMLSystemOptionString() As String
        If oXML Is Nothing Then
            GetXMLSystemOptionString = String.Empty
        Else
            GetXMLSystemOptionString = oXML.OuterXml
        End If
    End Function

End Class
