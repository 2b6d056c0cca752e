' Shows a list of cases in a dialog grid and opens the case on the double-clicked row. LoadCase
' fills the grid from one of two SQL statements, chosen by the location argument. The open step
' reuses the CaseDiaryPage on the main window's center page when that page is visible. Otherwise
' it opens the case through Globals.DoOpenCase. SaveFile exports the grid to a PDF in the temp
' folder and opens it. Pressing Escape closes the window, which raises Window_Closing.
Imports KHSkins.KHSkin
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Printing
Imports DevExpress.Xpf.Grid
Imports KHNetworkSecurity.NetworkSecurity
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives
Imports System.Windows.Input
Imports System.Windows.Shapes
Imports System.Windows.Threading

Partial Public Class CaseAlertDialog
    Inherits Window
    Implements IDialog


#Region "Class Methods"


    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub


    Private Sub Window_Closing(ByVal sender As Object, ByVal e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

#End Region 'Class Methods

    Private Sub CaseGridView_RowDoubleClick(ByVal sender As Object, ByVal e As RowDoubleClickEventArgs) Handles CaseGridView.RowDoubleClick
        Try
            ' Only a left-button double-click goes on to open a case.
            If Not e.ChangedButton = Input.MouseButton.Left Then Exit Sub

            ' Double-clicks that start on a Border, RepeatButton, Rectangle or layout Grid element
            ' stop here. Double-clicks on other elements, such as cell content, go on to the
            ' selection checks.
            If TypeOf e.OriginalSource Is Border Then
                Exit Sub
            End If

            If TypeOf e.OriginalSource Is RepeatButton Then
                Exit Sub
            End If

            If TypeOf e.OriginalSource Is Rectangle Then
                Exit Sub
            End If

            If TypeOf e.OriginalSource Is System.Windows.Controls.Grid Then
                Exit Sub
            End If

            ' A case opens only when a row is selected and the focused row's Code is not empty.
            ' Convert.ToString turns a null cell into "", so a missing code also exits here.
            If CaseGrid.SelectedItem Is Nothing Then
                Exit Sub
            ElseIf CaseGrid.SelectedItems.Count = 0 Then
                Exit Sub
            Else
                If Convert.ToString(CaseGrid.GetCellValue(CaseGrid.View.FocusedRowHandle, "Code")) = "" Then
                    Exit Sub
                End If
            End If

            ''open created cases          
            Dim oCaseDiary As CaseDiaryPage = Nothing
            Dim currentRows As Object = Nothing
            ' Scans every child of the center page and keeps the first CaseDiaryPage it finds.
            ' Once one is found, later matches do not replace it.
            For Each currentRows In Globals.oMainWindow.MainCenterForm.gCenterPage.Children
                If oCaseDiary Is Nothing Then oCaseDiary = TryCast(currentRows, CaseDiaryPage)

            Next
            If oCaseDiary IsNot Nothing Then
                ' Parses as (Visibility = Visible) = True, so this branch runs only when the diary
                ' page is currently shown.
                If oCaseDiary.Visibility = Visibility.Visible = True Then

                    ' The current matter is switched only when its code is empty or differs from
                    ' the row's Code. If there is no current matter at all, nothing is switched,
                    ' but the diary page is still brought up below.
                    If Globals.oMainWindow.moCurrentMatter IsNot Nothing Then
                        If String.IsNullOrEmpty(Globals.oMainWindow.moCurrentMatter.MatterCode) Then
                            Globals.SetCurrentMatterAndFormFields(CaseGrid.GetCellValue(CaseGrid.View.FocusedRowHandle, "Code"))
                        Else
                            If Not Globals.oMainWindow.moCurrentMatter.MatterCode = CaseGrid.GetCellValue(CaseGrid.View.FocusedRowHandle, "Code") Then
                                Globals.SetCurrentMatterAndFormFields(CaseGrid.GetCellValue(CaseGrid.View.FocusedRowHandle, "Code"))
                            End If
                        End If
                    End If
                    Globals.oMainWindow.MainCenterForm.GetCaseDiaryPage()
                Else
                    ''end of open created cases
                    Globals.DoOpenCase(CaseGrid.GetCellValue(CaseGrid.View.FocusedRowHandle, "Code"))
                End If
            Else
                ' With no CaseDiaryPage on the center page, the case is opened by its Code.
                Globals.DoOpenCase(CaseGrid.GetCellValue(CaseGrid.View.FocusedRowHandle, "Code"))
            End If
        Catch ex As Exception
            ' Any failure in the open path is logged and swallowed, so the dialog stays open.
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub DashboardCaseAlert_KeyDown(ByVal sender As Object, ByVal e As KeyEventArgs) Handles Me.KeyDown
        If e.Key = Key.Escape Then
            ' Closing here raises Window_Closing, which calls KillMyTimers(True).
            Call Me.Close()
        End If
    End Sub

    Private Sub bPrint_Click(ByVal sender As Object, ByVal e As RoutedEventArgs) Handles bPrint.Click
        Call SaveFile()
    End Sub

    Private Function NumericDisplayFormat() As String

        ' The part before the semicolon formats positive values and the part after it formats
        ' negatives. For example, 1234.5 shows as 1,234.50 and -1234.5 shows as (1,234.50).
        Return "###,###,###,##0.00;(###,###,###,##0.00)"
    End Function

    Private Sub LoadCase(ByVal _function As String, ByVal _location As String, ByVal _target As String)
        Try
            Dim oKeysen As OleDbParameter()
            Dim dtData As DataTable = Nothing
            Try
                If _location = "KnowYourClient" Then
                    ' OleDb binds parameters by position, not by name, so the order in each array
                    ' must match the placeholders of its statement.
                    oKeysen = New OleDbParameter() _
                     {
                         New OleDbParameter("@TYPE", "Client"),
                         New OleDbParameter("@TARGET", _target),
                         New OleDbParameter("@FUNCTION", _function),
                         New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                        }
                    dtData = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetKYCFinancial"), oKeysen)
                ElseIf _location = "KnowYourClientGroup" Then
                    oKeysen = New OleDbParameter() _
                    {
                         New OleDbParameter("@TYPE", "ClientGroup"),
                         New OleDbParameter("@TARGET", _target),
                         New OleDbParameter("@FUNCTION", _function),
                         New OleDbParameter("@Handler", CurrentUser.msCurrentHandler)
                    }
                    dtData = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("GetKYCFinancial"), oKeysen)
                Else
                    oKeysen = New OleDbParameter() _
                    {
                        New OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                        New OleDbParameter("@Function", _function)
                        }
                    dtData = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("DashboardCaseAlert"), oKeysen)
                End If

            Catch ex As Exception
                ' Any query failure is logged and empties the grid.
                Application.LogHandledError(ex)
                CaseGrid.ItemsSource = Nothing
                Exit Sub
            End Try

            If dtData Is Nothing Then
                CaseGrid.ItemsSource = Nothing
                Exit Sub
            End If

            ' An empty result clears the grid instead of binding an empty table, the same as a
            ' null result or a query failure.
            If dtData.Rows.Count = 0 Then
                CaseGrid.ItemsSource = Nothing
                dtData.Dispose()
                dtData = Nothing
                Exit Sub
            Else
                CaseGrid.ItemsSource = dtData
                dtData.Dispose()
                dtData = Nothing
            End If


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    Public Sub SaveFile()
        Try
            ' Best fit is switched on only for the export and is reset on both the success path
            ' and the error path.
            CaseGridView.AllowBestFit = True
            Dim msFilePath As String = ""
            ' The file name is the window title, a space, then an eight-digit date and a six-digit
            ' time. This keeps repeated exports from overwriting one another.
            msFilePath = IO.Path.Combine(IO.Path.GetTempPath, Title + " " + DateTime.Now.ToString("yyyyMMdd HHmmss") + ".pdf")
            Dim tr As New PrintableControlLink(CaseGridView)
            ' The grid is printed landscape on B4 paper and scaled to fit one page wide.
            tr.Landscape = True
            tr.PaperKind = System.Drawing.Printing.PaperKind.B4
            tr.PrintingSystem.Document.AutoFitToPagesWidth = 1
            tr.CreateDocument()
            tr.ExportToPdf(msFilePath)
            Dim sFilename() As String = msFilePath.Split("\")
            ' The PDF is opened with its default handler only if the export actually produced the
            ' file.
            If FileExists(msFilePath.Trim) Then
                Process.Start(msFilePath)
            End If
            CaseGridView.AllowBestFit = False
        Catch ex As Exception
            ' On any export failure the user sees a message with a single OK button.
            CaseGridView.AllowBestFit = False
            Dim InfoList As New List(Of String)
            InfoList.Add(KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), GetResourceString("FileCannotCreate"), GetResourceString("PrintLedger"), MessageDialog.IconType.Question, InfoList, Nothing, 1)
            InfoList = Nothing

        End Try

    End Sub

End Class
