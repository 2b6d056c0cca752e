' Collects Excel export settings in a dialog and, when OK is pressed, writes them to kh_report
' members. The window is 140 high with only the export type choices, or 310 high with the column
' width and formatting options; checking rdOption3 or pressing btnOption switches between them. OK
' validates only what the third export type needs, and a failed check shows a message and returns
' without setting DialogResult, so the dialog stays open.
Imports System.Windows
Imports System.Windows.Controls
Partial Public Class ExcelExportOptions

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        cmbcolumnwidthfrmobject.Items.Add("Detail")
        cmbcolumnwidthfrmobject.Items.Add("GroupFooter")
        cmbcolumnwidthfrmobject.Items.Add("GroupHeader")
        cmbcolumnwidthfrmobject.Items.Add("Invalid")
        cmbcolumnwidthfrmobject.Items.Add("PageFooter")
        cmbcolumnwidthfrmobject.Items.Add("PageHeader")
        cmbcolumnwidthfrmobject.Items.Add("ReportFooter")
        cmbcolumnwidthfrmobject.Items.Add("ReportHeader")
        cmbcolumnwidthfrmobject.Items.Add("WholeReport")

        ' Setting these raises their Checked handlers, so the dialog opens on the first export
        ' type with the combo box enabled and the width text box disabled.
        rdOption1.IsChecked = True
        rdColumnwidthmode.IsChecked = True
    End Sub
    Private Sub rdOption3_Checked(sender As Object, e As RoutedEventArgs) Handles rdOption3.Checked
        Me.Height = 310
    End Sub

    Private Sub rdOption3_Unchecked(sender As Object, e As RoutedEventArgs) Handles rdOption3.Unchecked
        Me.Height = 140
    End Sub

    ''' <summary>
    ''' Toggles on the current height rather than a flag, so it agrees with a height rdOption3 has
    ''' set: at 140 it expands to 310, otherwise it collapses to 140.
    ''' </summary>
    Private Sub btnOption_Click(sender As Object, e As RoutedEventArgs) Handles btnOption.Click
        Try
            If Me.Height = 140 Then
                Me.Height = 310
                btnOption.Content = "Otions <<<"
            Else
                Me.Height = 140
                btnOption.Content = "Otions >>>"
            End If
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Try

            ' Export type is stored as 0, 1 or 2; for 0 and 1 none of the detailed settings are
            ' written, so kh_report keeps the values it already held.
            If rdOption1.IsChecked = True Then
                kh_report.ExcelExportType = 0
            ElseIf rdOption2.IsChecked = True Then
                kh_report.ExcelExportType = 1
            ElseIf rdOption3.IsChecked = True Then
                kh_report.ExcelExportType = 2
                If rdColumnwidthmode.IsChecked = True Then
                    If cmbcolumnwidthfrmobject.EditValue Is Nothing Then
                        MsgBox("Please select the Column width mode")
                        Return
                    End If
                    kh_report.ExcelAreaType = CStr(cmbcolumnwidthfrmobject.EditValue)
                    ' ColumnWidth is reset to 0 in this mode, so a constant width from an earlier
                    ' OK does not remain set.
                    kh_report.ColumnWidth = 0
                Else
                    ' Empty text gets its own message before IsNumeric runs; "abc" is then
                    ' rejected, while "12" passes and stores 12.
                    If txtconstantwidth.Text = "" Then
                        MsgBox("Please enter the column width")
                        Return
                    End If
                    If Not IsNumeric(txtconstantwidth.Text) Then
                        MsgBox("Please enter a numeric column width")
                        Return
                    End If
                    ' CDbl uses the current culture; non-numeric text is rejected above with a
                    ' message and the dialog stays open.
                    kh_report.ColumnWidth = CDbl(txtconstantwidth.Text)
                End If

                ' IsChecked is a nullable Boolean, so an unchecked or indeterminate box both take
                ' the Else branch and store False.
                If chkExportObjectFormatting.IsChecked = True Then
                    kh_report.ExportObjectFormatting = True
                Else
                    kh_report.ExportObjectFormatting = False
                End If
                If chkExportimages.IsChecked = True Then
                    kh_report.ExportImages = True
                Else
                    kh_report.ExportImages = False
                End If
                If chkExportpageheaderandpagefooter.IsChecked = True Then
                    kh_report.ExportPageHeaderAndPageFooter = True
                Else
                    kh_report.ExportPageHeaderAndPageFooter = False
                End If
                If chkfunctionsforsummaries.IsChecked = True Then
                    kh_report.UseWorksheetFunctionsForSummaries = True

                Else
                    kh_report.UseWorksheetFunctionsForSummaries = False
                End If
                If chkMaintaincolumnaligment.IsChecked = True Then
                    kh_report.MaintainColumnAlignment = True

                Else
                    kh_report.MaintainColumnAlignment = False
                End If

                If chkMaintainrelativeobjectposition.IsChecked = True Then
                    kh_report.MaintainRelativeObjectPosition = True

                Else
                    kh_report.MaintainRelativeObjectPosition = False
                End If

                If chkSimplifypageheaders.IsChecked = True Then
                    kh_report.SimplifyPageHeaders = True
                Else
                    kh_report.SimplifyPageHeaders = False
                End If

            End If
            ' Setting DialogResult closes a window shown with ShowDialog and makes that call
            ' return True.
            Me.DialogResult = True
        Catch ex As Exception

        End Try
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.DialogResult = False
    End Sub

    ''' <summary>
    ''' The two column-width radio buttons leave exactly one input enabled: the text box for a
    ''' constant width here, or the combo box for an area below.
    ''' </summary>
    Private Sub rdColumnwidth_Checked(sender As Object, e As RoutedEventArgs) Handles rdColumnwidth.Checked
        cmbcolumnwidthfrmobject.IsEnabled = False
        txtconstantwidth.IsEnabled = True
    End Sub

    Private Sub rdColumnwidthmode_Checked(sender As Object, e As RoutedEventArgs) Handles rdColumnwidthmode.Checked
        cmbcolumnwidthfrmobject.IsEnabled = True
        txtconstantwidth.IsEnabled = False
    End Sub
End Class
