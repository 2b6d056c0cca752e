''' <summary>
''' Starts a new bundle (brief) for the current matter, empty or from a saved template
''' (CreateBrief returns the new bundle's ID), and hands it back as SelectedBrief.
''' </summary>
Public Class DocManagerNewBriefWizardWindow
    Implements IDialog, IDisposable

    Public Property Cancelled As Boolean = True Implements IDialog.Cancelled
    Public Property SelectedBrief As BriefInfo

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        txtAuthor.Text = CurrentUser.msCurrentHandler
        Dim oTemplates As New List(Of BriefTemplateItem)
        oTemplates.Add(New BriefTemplateItem With {.ID = 0, .Title = String.Empty})
        Dim oDS As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("ListAllBriefTemplates")
        If oDS IsNot Nothing Then
            If oDS.Tables.Count > 0 Then
                For Each oRow As DataRow In oDS.Tables(0).Rows
                    oTemplates.Add(New BriefTemplateItem With {.ID = CInt(oRow("ID")), .Title = oRow("Title").ToString, .Author = oRow("Author").ToString, .Description = oRow("Description").ToString})
                Next
            End If
            oDS.Dispose()
        End If
        cboTemplate.ItemsSource = oTemplates
        cboTemplate.SelectedIndex = 0
        txtTitle.Focus()
    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        If txtTitle.Text.Trim = String.Empty Then Exit Sub
        Dim oTemplate As BriefTemplateItem = TryCast(cboTemplate.SelectedItem, BriefTemplateItem)
        Dim nTemplate As Integer = If(oTemplate Is Nothing, 0, oTemplate.ID)
        Dim oDS As DataSet = DBCode.FillDataSetStayConnected("CreateBrief", Globals.oMainWindow.moCurrentMatter.MatterCode, txtTitle.Text.Trim, txtDescription.Text.Trim, txtAuthor.Text.Trim, nTemplate.ToString)
        If oDS Is Nothing Then Exit Sub
        Dim nID As Integer = 0
        If oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 Then Integer.TryParse(oDS.Tables(0).Rows(0)(0).ToString, nID)
        oDS.Dispose()
        If nID = 0 Then Exit Sub
        SelectedBrief = BriefInfo.GetBrief(nID)
        Cancelled = SelectedBrief Is Nothing
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
    End Sub

    Private Sub DocManagerNewBriefWizardWindow_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        AfterLoad()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        HandleCancel()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
    End Sub

End Class
