Imports System.Data.OleDb
Imports System.Windows
Imports System.Xml

''' <summary>
''' The editor of one entry of the time day book (the timer popup's entries, My Day Book's new entries,
''' an action's posted time): its case, fee earner, date, minutes, work type and comment, saved into the
''' day book through AddTimeDayBook. Post and New asks the caller for another entry (SaveAndNew).
''' </summary>
Partial Public Class DaybookEntryDialog
    Inherits Window

    ''' <summary>The fee earner picked in the last entry saved, when it is not the logged-on handler; the next new entry goes to them.</summary>
    Public Shared msForFE As String = String.Empty

    Private ReadOnly mnRecordID As Integer
    Private msMatter As String = String.Empty

    Public Property Cancelled As Boolean = True
    Public Property SaveAndNew As Boolean

    ''' <summary>
    ''' Opens entry nRecordID. A date other than 1 Jan 1900 and non-empty details replace the entry's date
    ''' and comment (an action's date and notes).
    ''' </summary>
    Public Sub New(ByVal nRecordID As Integer, ByVal dtActionDate As Date, ByVal strActionDetails As String, Optional ByVal bDisablePostAndNew As Boolean = False)
        InitializeComponent()
        mnRecordID = nRecordID
        If bDisablePostAndNew Then btnPostAndNew.IsEnabled = False
        LoadLists()
        LoadEntry()
        If dtActionDate <> #1/1/1900# Then dpDate.EditValue = dtActionDate.Date
        If Not String.IsNullOrEmpty(strActionDetails) Then txtComment.Text = strActionDetails
    End Sub

    Private Sub LoadLists()
        Try
            cmbFeeEarner.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), New OleDbParameter("@mastername", "Handlers"), New OleDbParameter("@retired", "N")).DefaultView
            Dim aParams() As OleDbParameter = {New OleDbParameter("PostDay", OleDbType.Boolean) With {.Value = True},
                                                New OleDbParameter("Code", OleDbType.VarChar, 20) With {.Value = String.Empty},
                                                New OleDbParameter("HandlerCode", OleDbType.VarChar, 10) With {.Value = String.Empty}}
            cmbWorkType.ItemsSource = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetTasksCodes"), aParams, True).DefaultView
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        cmbFeeEarner.SelectedValue = If(String.IsNullOrEmpty(msForFE), CurrentUser.msCurrentHandler, msForFE)
    End Sub

    Private Sub LoadEntry()
        dpDate.EditValue = Date.Today
        txtMinutes.Text = "0"
        Try
            Dim oTable As DataTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetTimeDayBookDetails"), New OleDbParameter("@RecordID", mnRecordID))
            If oTable Is Nothing OrElse oTable.Rows.Count = 0 Then Exit Sub
            Dim oRow As DataRow = oTable.Rows(0)
            SetMatter(oRow("Matter").ToString.Trim, oRow("Name").ToString.Trim, oRow("MatterDecription").ToString)
            If oRow("Time").ToString.Trim <> "" Then txtMinutes.Text = oRow("Time").ToString.Trim
            cmbWorkType.SelectedValue = oRow("Task").ToString.Trim
            txtComment.Text = oRow("Comment").ToString
            If IsDate(oRow("Date")) Then dpDate.EditValue = CDate(oRow("Date")).Date
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub SetMatter(ByVal sMatter As String, ByVal sName As String, ByVal sDescription As String)
        msMatter = If(sMatter = "~", String.Empty, sMatter)
        tbMatter.Text = msMatter
        tbMatterDetails.Text = If(sName.Length > 0, sName & Environment.NewLine, "") & sDescription
    End Sub

    Private Sub btnMatterSearch_Click(sender As Object, e As RoutedEventArgs)
        Dim sMatter As String = msMatter
        DoMatterSearch(Me, sMatter)
        If String.IsNullOrEmpty(sMatter) OrElse sMatter = msMatter Then Exit Sub
        Dim oTable As DataTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetMatterDatailsForTimeDayBook"), New OleDbParameter("@Matter", sMatter))
        If oTable IsNot Nothing AndAlso oTable.Rows.Count > 0 Then
            SetMatter(oTable.Rows(0)("Matter").ToString.Trim, oTable.Rows(0)("Name").ToString.Trim, oTable.Rows(0)("MatterDecription").ToString)
        Else
            SetMatter(sMatter, String.Empty, String.Empty)
        End If
    End Sub

    Private Sub btnPost_Click(sender As Object, e As RoutedEventArgs)
        If Save() Then Close()
    End Sub

    Private Sub btnPostAndNew_Click(sender As Object, e As RoutedEventArgs)
        If Save() Then
            SaveAndNew = True
            Close()
        End If
    End Sub

    ''' <summary>Writes the entry back into the day book; False, with the reason shown, when it cannot be saved.</summary>
    Private Function Save() As Boolean
        Dim nMinutes As Integer
        If Not Integer.TryParse(txtMinutes.Text.Trim, nMinutes) OrElse nMinutes < 0 Then
            tbError.Text = GetResourceString("EnterValidMinutes")
            Return False
        End If
        If Not dpDate.EditValue.HasValue Then
            tbError.Text = GetResourceString("EnterValidDate")
            Return False
        End If
        Dim sFeeEarner As String = If(cmbFeeEarner.SelectedValue Is Nothing, CurrentUser.msCurrentHandler, cmbFeeEarner.SelectedValue.ToString.Trim)

        Dim oDoc As New XmlDocument
        Dim oNode As XmlElement = oDoc.CreateElement("tdb")
        oDoc.AppendChild(oNode)
        oNode.SetAttribute("matter", msMatter)
        oNode.SetAttribute("feeearner", sFeeEarner)
        oNode.SetAttribute("minutes", nMinutes.ToString)
        oNode.SetAttribute("stopwatchstatus", "1")
        oNode.SetAttribute("recordid", mnRecordID.ToString)
        oNode.SetAttribute("updatebypass", "0")
        oNode.SetAttribute("deletebypass", "1")
        oNode.SetAttribute("addnew", "0")
        oNode.SetAttribute("task", If(cmbWorkType.SelectedValue Is Nothing, String.Empty, cmbWorkType.SelectedValue.ToString.Trim))
        oNode.SetAttribute("comment", txtComment.Text.Trim)
        oNode.SetAttribute("date", dpDate.EditValue.Value.ToString("yyyyMMdd"))
        Try
            Dim oParam As New OleDbParameter("@xml", OleDbType.VarWChar, -1) With {.Value = oDoc.OuterXml}
            moKHD.FillDataSet(GetSQLStatement("AddTimeDayBook"), {oParam}, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
            tbError.Text = ex.Message
            Return False
        End Try
        msForFE = If(sFeeEarner = CurrentUser.msCurrentHandler, String.Empty, sFeeEarner)
        Cancelled = False
        Return True
    End Function

End Class
