' Posts a new time daybook entry by building one tdb XML element, passing it as the @xml parameter
' to the AddTimeDayBook SQL statement, and acting on the record ID that the statement returns.
' That ID goes to NewTimerPopup.UpdateDayBookEntry, and when that call returns False the new
' record is deleted again. The insert repeats only while UpdateDayBookEntry leaves the retry flag
' set, and each repeat reuses the same XML document with its matter and fee earner refreshed. The
' daybook grid is reloaded at the end whatever the outcome.
Imports KHDTSearchS
Imports DotNet = DevExpress.XtraRichEdit.API.Native
Imports System.Windows
Imports DevExpress.Xpf.Printing
Imports System.Xml
Imports System.Windows.Documents
Imports DevExpress.Mvvm.UI.Native.ViewGenerator
Imports DevExpress.Xpf.Docking.VisualElements
Imports EvlavelData

Partial Public Class RibbonBarHome
    Inherits System.Windows.Controls.UserControl
    Implements IRibbonBar

#Region "Post Time Code 2."
    ''' <summary>
    ''' Every argument is optional, but sender must be a DependencyObject, because its window is
    ''' passed to the update and delete calls; a failed cast is caught and logged like any other
    ''' error.
    ''' </summary>
    Public Shared Sub PostTime(ByVal sender As Object, Optional ByVal _From As String = "", Optional ByVal sTask As String = "", Optional ByVal sMatter As String = "", Optional ByVal sFeeEarner As String = "", Optional ByVal sComment As String = "")
        Try

            Dim sHandler As String

            ' The fee earner falls back to the current handler, but a non-empty
            ' DaybookEntryDialog.msForFE overrides both it and sFeeEarner before the attribute is
            ' written.
            If Not String.IsNullOrEmpty(sFeeEarner) Then
                sHandler = sFeeEarner
            Else
                sHandler = CurrentUser.msCurrentHandler
            End If

            Dim dt As New DataSet
            Dim doc As New XmlDocument
            Dim root As XmlElement = doc.CreateElement("tdb")
            doc.AppendChild(root)
            Dim attribute As XmlAttribute
            attribute = doc.CreateAttribute("matter")
            If Not String.IsNullOrEmpty(sMatter) Then
                attribute.Value = sMatter
            Else
                ' Without an explicit matter, the current matter code is used only when _From is
                ' "P"; any other source leaves the matter empty.
                attribute.Value = If(_From = "P", Globals.oMainWindow.moCurrentMatter.MatterCode, "")
            End If
            root.Attributes.SetNamedItem(attribute)
            attribute = doc.CreateAttribute("feeearner")
            If Not String.IsNullOrEmpty(DaybookEntryDialog.msForFE) Then
                sHandler = DaybookEntryDialog.msForFE
            End If
            attribute.Value = sHandler
            root.Attributes.SetNamedItem(attribute)
            ' These values are fixed: zero minutes, record ID 0, and the stopwatch, bypass and
            ' addnew flags set to 1. Only task and comment below are conditional, and they are
            ' left out entirely when empty.
            attribute = doc.CreateAttribute("minutes")
            attribute.Value = "0"
            root.Attributes.SetNamedItem(attribute)
            attribute = doc.CreateAttribute("stopwatchstatus")
            attribute.Value = "1"
            root.Attributes.SetNamedItem(attribute)
            attribute = doc.CreateAttribute("recordid")
            attribute.Value = "0"
            root.Attributes.SetNamedItem(attribute)
            attribute = doc.CreateAttribute("updatebypass")
            attribute.Value = "1"
            root.Attributes.SetNamedItem(attribute)
            attribute = doc.CreateAttribute("deletebypass")
            attribute.Value = "1"
            root.Attributes.SetNamedItem(attribute)
            attribute = doc.CreateAttribute("addnew")
            attribute.Value = "1"
            root.Attributes.SetNamedItem(attribute)
            If Not String.IsNullOrEmpty(sTask) Then
                attribute = doc.CreateAttribute("task")
                attribute.Value = sTask
                root.Attributes.SetNamedItem(attribute)
            End If
            If Not String.IsNullOrEmpty(sComment) Then
                attribute = doc.CreateAttribute("comment")
                attribute.Value = sComment
                root.Attributes.SetNamedItem(attribute)
            End If
            Dim paramXML As System.Data.OleDb.OleDbParameter = New System.Data.OleDb.OleDbParameter("@xml", OleDb.OleDbType.VarWChar, -1)
            paramXML.Value = doc.OuterXml
            Dim aParams() As System.Data.OleDb.OleDbParameter = {paramXML}
            Dim bTryInsertAgain As Boolean = True

            While bTryInsertAgain = True
                Dim iRecordId As Integer = 0
                ' The flag is cleared before each attempt, so another pass happens only if
                ' UpdateDayBookEntry sets it through its third argument.
                bTryInsertAgain = False
                dt = moKHD.FillDataSet(ResCode.GetSQLStatement("AddTimeDayBook"), aParams, True)

                'check whether record update required

                If Not dt Is Nothing Then
                    If dt.Tables.Count > 0 Then
                        If dt.Tables(0).Rows.Count > 0 Then
                            ' Only the first row of the first table is read; a missing or empty
                            ' result skips the update, and the loop ends because the flag stays
                            ' False.
                            iRecordId = Convert.ToInt32(dt.Tables(0).Rows(0)("RecordID"))
                            If NewTimerPopup.UpdateDayBookEntry(iRecordId, Window.GetWindow(CType(sender, DependencyObject)), bTryInsertAgain) = False Then
                                NewTimerPopup.DeleteDaybook(New List(Of Integer) From {Convert.ToInt32(dt.Tables(0).Rows(0)("RecordID"))}, Window.GetWindow(CType(sender, DependencyObject)), False)
                            End If
                        End If
                    End If

                    Try

                        dt.Dispose()
                    Catch
                    End Try
                    Try

                        dt = Nothing
                    Catch

                    End Try
                End If


                If bTryInsertAgain = True Then
                    Try
                        If Not String.IsNullOrEmpty(DaybookEntryDialog.msForFE) Then
                            sHandler = DaybookEntryDialog.msForFE
                        End If

                        ' On a retry, the matter is copied from the daybook item whose RecordID
                        ' matches the record just returned. A matter of "~" is stored as empty,
                        ' and if no item matches, the previous matter stays.
                        For Each timeitem In NewTimerPopup.FullDaybookFor(sHandler)
                            If timeitem.RecordID = iRecordId Then

                                attribute = root.Attributes.GetNamedItem("matter")
                                If timeitem.MATTER = "~" Then
                                    attribute.Value = String.Empty
                                Else
                                    attribute.Value = timeitem.MATTER
                                End If
                            End If
                        Next
                        attribute = root.Attributes.GetNamedItem("feeearner")
                        ' Unlike the first pass, an empty msForFE here resets the fee earner to
                        ' the current handler, so sFeeEarner is not reused on a retry.
                        If String.IsNullOrEmpty(DaybookEntryDialog.msForFE) Then
                            sHandler = CurrentUser.msCurrentHandler
                        End If
                        attribute.Value = sHandler

                        ' The parameter is rebuilt from the edited document because the earlier
                        ' one still holds the old XML string.
                        paramXML = New System.Data.OleDb.OleDbParameter("@xml", OleDb.OleDbType.VarWChar, -1)
                        paramXML.Value = doc.OuterXml
                        aParams = {paramXML}
                    Catch

                    End Try
                End If
            End While

        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try

        ' This runs outside the Try, so the grid reloads even after a logged error.
        NewTimerPopup.ReloadDaybookGrid(True)
    End Sub
#End Region


End Class
