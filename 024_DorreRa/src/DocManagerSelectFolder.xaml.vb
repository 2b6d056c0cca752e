' Wraps a document-folder tree control in a dialog that returns one folder ID from the current
' matter's folders. The constructor marks the dialog cancelled, so only the OK button, a
' double-click on the tree or HandleAccepted clear that flag before closing. The tree is
' configured and loaded on first activation, and asks this window for its data, icons and display
' settings through events answered by the handlers below. The caller may set SelectedDocFolder
' before showing to preselect a folder and reads it afterwards.
Imports System.ComponentModel
Imports System.Windows


Public Class SelectFolderDialog
    Implements IDialog

    ''' <summary>
    ''' Holds the folder ID last reported by the tree; it stays 0 until a selection arrives or the
    ''' caller sets it.
    ''' </summary>
    Public Property SelectedDocFolder As Integer = 0
    ''' <summary>
    ''' Guards the one-time tree setup, since Activated fires again whenever the window regains
    ''' focus.
    ''' </summary>
    Private mbTreeViewIsVisible As Boolean = False
    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Me.Cancelled = False
        Me.Close()
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True
        Me.Close()
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        dfControl.DefaultRootName = Globals.DocFolderDefaultRootName
        Cancelled = True
        dcLoad.DoLoaded(Me)
    End Sub

    ''' <summary>
    ''' Attached with AddHandler on first activation rather than by Handles, after the tree has been
    ''' reloaded.
    ''' </summary>
    Private Sub dfControl_SelectedFolderChanged(FolderID As Integer, FolderName As String, FolderPath As String)
        SelectedDocFolder = FolderID
    End Sub

    Private Sub dfControl_GetFolderIcon(nID As Integer, ByRef oImg() As Byte) Handles dfControl.GetFolderIcon
        'GetFolderIcon needs an id value to retrieve the correct icon. If you supply this stuff for a treeview,
        'be sure to provide a non-zero id:
        Globals.GetFolderIcon(nID, oImg)
    End Sub

    ''' <summary>
    ''' Chooses the stored procedure by maintenance mode: caseplan and matter modes look the tree up
    ''' by key, any other mode by folder ID. Activated sets matter mode and passes the current
    ''' matter code as the key.
    ''' </summary>
    Private Sub dfControl_GetTreeView(MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, sKey As String, iFolderID As Integer, ByRef oDS As System.Data.DataSet) Handles dfControl.GetTreeView
        If MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.byCaseplanFolders Then
            oDS = FillDataSetWithoutTransactionStayConnected("GetCaseplanDocFolderTree", sKey)
        ElseIf MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.byMatterFolders Then
            oDS = FillDataSetWithoutTransactionStayConnected("GetMatterDocFolderTree", sKey)
        Else
            oDS = FillDataSetWithoutTransactionStayConnected("GetDocFolderTree", iFolderID)
        End If
    End Sub

    Private Sub dfControl_GetDisplaySettings(ByRef oFontFamily As System.Windows.Media.FontFamily, ByRef dFontSize As Double, ByRef nDefaultTextBoxHeight As Integer, ByRef oWindowBackground As System.Windows.Media.SolidColorBrush) Handles dfControl.GetDisplaySettings
        'We'll set display options with parameters here. 
        'This makes the control independant of app specific properties.
        oFontFamily = Me.FontFamily
        dFontSize = Me.FontSize
        Dim oSkin As KHSkins.AppSkin = Nothing
        ' Falls back to a text box height of 25 and a light grey background when no skin resource
        ' exists or it is not an AppSkin.
        If Application.Current IsNot Nothing AndAlso _
            Application.Current.Resources IsNot Nothing AndAlso _
            Application.Current.Resources.Contains("MyAppSkin") Then
            Try
                oSkin = TryCast(Application.Current.Resources("MyAppSkin"), KHSkins.AppSkin)
            Catch

            End Try
        End If
        If oSkin IsNot Nothing Then
            nDefaultTextBoxHeight = oSkin.DefaultTextBoxHeight
            Dim oConverter As System.Windows.Media.BrushConverter = New System.Windows.Media.BrushConverter()
            oWindowBackground = oConverter.ConvertFromString(oSkin.bgBodyFill)
        Else
            nDefaultTextBoxHeight = 25
            oWindowBackground = System.Windows.Media.Brushes.LightGray
        End If

    End Sub

    Private Sub DocManagerSelectFolder_Activated(sender As Object, e As EventArgs) Handles Me.Activated
        If Not mbTreeViewIsVisible Then
            Globals.FWDoEvents()
            With dfControl
                .SelectionOnlyMode = True
                .IncludeAllNode = True
                .DefaultRootName = Globals.DocFolderDefaultRootName

                .MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.byMatterFolders
                .FolderID = 0
                .KeyValue = Globals.oMainWindow.moCurrentMatter.MatterCode
                .ReloadTreeview()
                ' Adding the handler inside the once-only block keeps it from being attached
                ' twice.
                AddHandler .SelectedFolderChanged, AddressOf dfControl_SelectedFolderChanged
                .SelectFolderId(SelectedDocFolder)
            End With
            mbTreeViewIsVisible = True
        End If
    End Sub

    Private Sub DocManagerSelectFolder_Closed(sender As Object, e As EventArgs) Handles Me.Closed
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.Cancelled = False
        Me.Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        ' Leaves Cancelled unchanged, so it is still True unless something else cleared it.
        Me.Close()
    End Sub

    Private Sub dfControl_MouseDoubleClick(sender As Object, e As Input.MouseButtonEventArgs) Handles dfControl.MouseDoubleClick
        Me.Cancelled = False
        Me.Close()
    End Sub
End Class
