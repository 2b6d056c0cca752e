' Opens report parameter dialogs for the current matter. Each print routine looks up a report
' identifier by report name, then shows a modal DynamicParameter dialog owned by the caller's
' window, with the matter code preset. Exceptions are logged, not passed to the caller.
Imports System.Data.OleDb
Imports System.Windows


Public Class CasePrintHelper

	Public Shared Sub PrintCaseActivityReport(ByVal m_oME As Window)
		Dim strMatterCode As String = Globals.oMainWindow.moCurrentMatter.MatterCode
		Try
			BusyOrNot.SetBusy()

			Dim prmArray(0) As OleDbParameter
			prmArray(0) = New OleDbParameter("@reportname", "Diary Time Report")
            ' The scalar result becomes a 64-bit report identifier, or 0 when it is Nothing.
            Dim oReportFileName = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ReportGetReportFilePath"), prmArray, True)

			' The preset parameter is the name and value joined by a semicolon, for example
			' CaseCode;M100 for matter M100.
			Dim oDynamicParameter As New obdanor.DynamicParameter(IIf(oReportFileName = Nothing, 0, Convert.ToInt64(oReportFileName)), Nothing, Nothing, Nothing, "CaseCode;" & Globals.oMainWindow.moCurrentMatter.MatterCode, "", "", True)
			oDynamicParameter.Owner = m_oME
			oDynamicParameter.ShowDialog()

		Catch oEx As Exception
			DorreRa.Application.LogHandledError(oEx)
		End Try
	End Sub

	Public Shared Sub PrintCaseSummary(ByVal m_oME As Window)
		Dim strMatterCode As String = Globals.oMainWindow.moCurrentMatter.MatterCode
		Try
			BusyOrNot.SetBusy()

			Dim prmArray(0) As OleDbParameter
			prmArray(0) = New OleDbParameter("@reportname", "Case Summary Report")
			Dim oReportFileName = DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("ReportGetReportFilePath"), prmArray, True)

			' This uses the same flow as the activity report, but the parameter is named
			' MatterCode.
			Dim oDynamicParameter As New obdanor.DynamicParameter(IIf(oReportFileName = Nothing, 0, Convert.ToInt64(oReportFileName)), Nothing, Nothing, Nothing, "MatterCode;" & Globals.oMainWindow.moCurrentMatter.MatterCode, "", "", True)
			oDynamicParameter.Owner = m_oME
			oDynamicParameter.ShowDialog()

		Catch oEx As Exception
			DorreRa.Application.LogHandledError(oEx)
		End Try
	End Sub

	Public Shared Sub PrintMatterLabel()
		Dim strMatterCode As String = Globals.oMainWindow.moCurrentMatter.MatterCode


	End Sub

	Public Shared Sub PrintClientLabel()
		Dim strClientCode As String = Globals.oMainWindow.moCurrentMatter.ClientCode
		
	End Sub

End Class
