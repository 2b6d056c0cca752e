' Holds the case ribbon bar. One shared click handler uses each button's name to call a helper
' that opens the matching window: some open non-modally through Show, while the merge and document
' search windows open modally. The constructor fills captions and labels from resource strings
' with the configured case label inserted. Moving a case depends on CheckMatterIsClosed, which
' asks the database through an output parameter whether the current matter is closed.
Imports System.Windows
Imports System.Windows.Controls.Primitives


Public Class RibbonBarCase
    Implements IRibbonBar

    Private Actionvalue As Object
    Private WithEvents m_oME As Window

    Public Sub RefreshDataContext() Implements IRibbonBar.RefreshDataContext
        ' Called through IRibbonBar when the bar is refreshed; the whole bar is handed to
        ' CurrentUser.SetControlAccess to apply the user's access rules.
        CurrentUser.SetControlAccess(Me)
    End Sub

    Private Sub NewCaseWizard()
        ' With the claim system enabled the case wizard opens, otherwise the matter wizard; either
        ' is shown non-modally with no owner.
        If Globals.ClaimSystemEnabled = True Then
            Dim oNewCaseWizard As New NewCaseWizard
            oNewCaseWizard.Show()
        Else
            Dim oNewMatterWizard As New NewMatterWizard
            oNewMatterWizard.Show()
        End If
    End Sub

    Private Sub MoveCase()
        'actual call to move a case!
        If CheckMatterIsClosed() Then
            Dim lstButtons As New List(Of String)
            lstButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CurrentMatterClosed", Globals.MatterLabel), ResCode.GetResourceString("MoveMatter", Globals.MatterLabel), MessageDialog.IconType.Exclamation, lstButtons, Nothing, 1)
        Else
            Dim oMove As New MoveCaseWizard

            oMove.Show()
        End If
    End Sub

    Private Sub CopyCaseWizard()
        Dim oCopyCaseWindow As New CopyCaseWindow
        oCopyCaseWindow.Show()
    End Sub

    Private Sub CaseActionFlowSetUp()
        Dim oCaseWorkFlowSetup As New CaseWorkflowSetupDialog
        oCaseWorkFlowSetup.Show()
    End Sub

    Private Sub OpenConflictSearch(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try
            Dim winSearchConflict As New ConflictSearchWindow
            ' Owner keeps the non-modal window above the main window. Any error while opening it
            ' is logged.
            winSearchConflict.Owner = Window.GetWindow(Me)
            winSearchConflict.Show()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub ClickRibbonBarItem(sender As Object, e As Windows.RoutedEventArgs)
        ' The button's Name, not its caption, picks the action. Senders that are not ImageButtons,
        ' and names not listed below, do nothing here.
        Dim oItem As ImageButton = TryCast(sender, ImageButton)
        If oItem IsNot Nothing Then
            Select Case oItem.Name
                Case "gCase_NewCase"
                    NewCaseWizard()
                Case "gCase_CopyCase"
                    CopyCaseWizard()
                Case "gCase_MoveCase"
                    MoveCase()
                Case "gCase_CaseWorkFlowSetup"
                    CaseActionFlowSetUp()
                Case "gCase_MergeCase"
                    OpenMergeMatterWizard()
                Case "gCase_CaseImport"
                    OpenCaseImport()
            End Select
        End If
    End Sub

    Private Sub dp_Search_Click_1(sender As System.Object, e As System.Windows.RoutedEventArgs)
        Try
            Dim win As New MaintainDocumentSearchWindow
            win.Owner = Window.GetWindow(Me)
            ' Modal, with the containing window as owner, so the ribbon waits until the search
            ' window closes; any error while opening it is logged, not raised.
            win.ShowDialog()

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub


    Public Function CheckMatterIsClosed() As Boolean
        Dim Result As Boolean = False
        ' The output parameter starts as False and is read back after the call; Size 10 reserves
        ' room for the returned value.
        Dim pReturn As New System.Data.OleDb.OleDbParameter("@Result", Result)
        Try

            Dim parameters() As System.Data.OleDb.OleDbParameter = { _
          New System.Data.OleDb.OleDbParameter("@MatterCode", Globals.oMainWindow.moCurrentMatter.MatterCode), pReturn}
            pReturn.Direction = ParameterDirection.Output
            pReturn.Size = 10

            Dbcode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("CheckCurrentMatterIsClosed"), parameters, True)
            ' Any exception, including a failed conversion of the returned value, skips this
            ' assignment and leaves Result False.
            Result = CBool(pReturn.Value)

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        Return Result

    End Function

    Private Sub OpenMergeMatterWizard()
        Try
            Dim winMergeMatters As New MergeCase

            winMergeMatters.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub

    Private Sub OpenCaseImport()
        Globals.StartCaseImport()
    End Sub

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        ' Captions are set after InitializeComponent because the named controls exist only then.
        ' Each string takes Globals.CaseLabel so the wording follows the configured case term.
        Me.gCase_NewCase.Caption = ResCode.GetResourceString("NewCaseLabel", Globals.CaseLabel)
        Me.gCase_CopyCase.Caption = ResCode.GetResourceString("CopyCaseLabel", Globals.CaseLabel)
        Me.gCase_CloseCase.Caption = ResCode.GetResourceString("CloseCaseLabel", Globals.CaseLabel)
        Me.gCase_MoveCase.Caption = ResCode.GetResourceString("MoveCaseLabel", Globals.CaseLabel)
        Me.gCase_MergeCase.Caption = ResCode.GetResourceString("MergeCaseLabel", Globals.CaseLabel)
        Me.gCase_CaseImport.Caption = ResCode.GetResourceString("CaseImportLabel", Globals.CaseLabel)
        Me.lblCaseMaintenance.Content = ResCode.GetResourceString("CaseMaintenanceLabel", Globals.CaseLabel)

        Me.lblCaseRelated.Content = ResCode.GetResourceString("CaseRelated", Globals.CaseLabel)

    End Sub


End Class
