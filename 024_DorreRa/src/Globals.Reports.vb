''' <summary>
''' RunReport, which the shell calls unqualified (RibbonBarHome's print, label and page reports,
''' SideMenuTimeCosting's reports; also TransactionDetailSAM4) and no file holds.
''' </summary>
Partial Public Class Globals

    ''' <summary>
    ''' Runs the report titled sReportName, one of the reports the user may run (system, billing,
    ''' user and partner reports, as the report module lists them), in the report module's
    ''' parameter window: sParameters ("name;value;name;value") fills its values, bAutoRun runs it
    ''' at once, bCanViewAll lets the user pick other fee earners. A title the list lacks is
    ''' reported to the user.
    ''' </summary>
    Public Shared Sub RunReport(oOwner As Window, sReportName As String, sParameters As String, bAutoRun As Boolean, bCanViewAll As Boolean)
        Dim oParams() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@report_type", "'S','B','U','P'"),
                                                 New OleDb.OleDbParameter("@UserCode", CurrentUser.msCurrentHandler),
                                                 New OleDb.OleDbParameter("@Supervisor", "No")}
        Dim nReportID As Integer = 0
        Dim oReports As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction("ky_NETReports_load_tree", oParams)
        If oReports IsNot Nothing Then
            For Each oRow As DataRow In oReports.Rows
                If nReportID = 0 AndAlso Convert.ToInt32(oRow("rid")) <> 0 AndAlso
                    oRow.ItemArray.Any(Function(oValue) String.Equals(Convert.ToString(oValue).Trim, sReportName, StringComparison.OrdinalIgnoreCase)) Then
                    nReportID = Convert.ToInt32(oRow("rid"))
                End If
            Next
        End If

        If nReportID = 0 Then
            Dim asButtons As New List(Of String) From {KHSkins.KHSkin.GetResourceString("OkButton")}
            ShowMessage(oOwner, ResCode.GetResourceString("ReportNotFound", sReportName), sReportName, MessageDialog.IconType.Exclamation, asButtons, Nothing, 1)
            Exit Sub
        End If

        Dim oReport As New obdanor.DynamicParameter(nReportID, Nothing, Nothing, Nothing, sParameters, If(bAutoRun, "Y", ""), "", bCanViewAll)
        oReport.Owner = oOwner
        oReport.Show()
    End Sub

End Class
