' Hosts a document-folder tree control and supplies all of its data through the control's events.
' Those events load the tree, save its XML, copy documents, store icons, give display settings and
' reset the tree. The constructors set the maintenance mode and key on the control before
' AfterLoad runs. AfterLoad shows either a case-plan list or a matter picker, does one tree load,
' and only then attaches change handlers. After that, each new selection re-keys and reloads the
' tree. OK and Cancel close the window and set Cancelled, while the second OK and Cancel buttons
' save or discard in place and keep the window open.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Media

Public Class DocFolderMaintenanceWindow
  Inherits Window
  Implements System.IDisposable, IDialog

  ''' <summary>
  ''' Raised after an in-place save and after a reset, so listeners can refresh while this window
  ''' stays open.
  ''' </summary>
  Public Event TreeChanged()

  ''' <summary>
  ''' Starts True in DoNew, and only the closing OK button sets it False, so any other way of
  ''' closing reports a cancel.
  ''' </summary>
  Public Property Cancelled As Boolean Implements IDialog.Cancelled
  ''' <summary>
  ''' Set by the parameterised constructors and read in AfterLoad and in the timer tick to choose
  ''' which picker and handlers are active.
  ''' </summary>
  Public Property MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.None

  Public Sub HandleCancel() Implements IDialog.HandleCancel

  End Sub
  Public Sub HandleAccepted() Implements IDialog.HandleAccepted

  End Sub
  ''' <summary>
  ''' Relies on the constructor having already set MaintenanceMode and dfControl.KeyValue, because
  ''' both the picker's initial value and the first tree load come from them.
  ''' </summary>
  Private Sub IDialog_AfterLoad() Implements IDialog.AfterLoad
    Select Case Me.MaintenanceMode
      Case KHDocFolderTree.DocFolderMaintenanceMode.CasePlan
        gCasePlan.Visibility = Visibility.Visible
        Dim dsCasePlans As DataSet = Nothing
        Try
          ' Any database error is swallowed, so dsCasePlans stays Nothing and the list is simply
          ' left unbound.
          dsCasePlans = DBCode.FillDataSetWithoutTransactionStayConnected("CASEDIARYFetchActionTypes", {CurrentUser.msCurrentHandler, Globals.oMainWindow.moCurrentMatter.MatterCode})
        Catch
        End Try
        If dsCasePlans IsNot Nothing Then
          If Not dsCasePlans.Tables Is Nothing Then
            If dsCasePlans.Tables.Count > 0 Then
              If Not dsCasePlans.Tables(0).Columns Is Nothing Then
                ' Binds only when both columns exist and at least one row was returned, because
                ' ResetColumns addresses "Code" and "Actions" by name.
                If dsCasePlans.Tables(0).Columns.Contains("Code") AndAlso dsCasePlans.Tables(0).Columns.Contains("Actions") Then
                  If Not dsCasePlans.Tables(0).Rows Is Nothing Then
                    If dsCasePlans.Tables(0).Rows.Count > 0 Then
                      mlcCasePlans.ItemsSource = dsCasePlans.Tables(0)
                    End If
                  End If
                End If
              End If
            End If
          End If
          Try
            dsCasePlans.Dispose()
          Catch
          End Try
          dsCasePlans = Nothing
        End If
        ' Happens before the change handler is attached, so this initial assignment does not
        ' trigger a second tree reload.
        mlcCasePlans.EditValue = dfControl.KeyValue
        ' Keeps the list's inner text box so its LostFocus can be watched for a cleared value.
        CasePlanTextBox = mlcCasePlans.oText
      Case KHDocFolderTree.DocFolderMaintenanceMode.Matter
        gMatter.Visibility = Visibility.Visible
        msMatter.CurrentMatter = dfControl.KeyValue
        Call GetMatterDescription()
    End Select
    ReloadTreeview()
    ' Handlers are attached only after the initial values and the first reload, so the startup
    ' assignments above do not reload the tree again.
    Select Case Me.MaintenanceMode
      Case KHDocFolderTree.DocFolderMaintenanceMode.CasePlan
        AddHandler mlcCasePlans.EditValueChanged, AddressOf mlcCasePlans_EditValueChanged
        AddHandler CasePlanTextBox.LostFocus, AddressOf CasePlanTextBox_LostFocus
      Case KHDocFolderTree.DocFolderMaintenanceMode.Matter
        AddHandler msMatter.NewMatterSelected, AddressOf msMatter_NewMatterSelected
    End Select
  End Sub
  Private Sub ReloadTreeview()
    dfControl.ReloadTreeview()
  End Sub
  ''' <summary>
  ''' Shared by every constructor: it builds the XAML content, sizes the window from the app skin
  ''' with 500 by 500 passed in, and then pins that size as the minimum so the user cannot shrink it
  ''' further.
  ''' </summary>
  Public Sub DoNew()
    Me.Cancelled = True
    Me.InitializeComponent()
    dfControl.DefaultRootName = Globals.DocFolderDefaultRootName
    KHSkins.AppSkin.SetSizeFromAppSkin(Me, 500, 500)
    Me.MinWidth = Me.Width
    Me.MinHeight = Me.Height
  End Sub

  ''' <summary>
  ''' Leaves MaintenanceMode as None with an empty key and folder 0, so GetTreeView asks for folder
  ''' "0".
  ''' </summary>
  Public Sub New()
    Me.DoNew()
    dfControl.KeyValue = ""
    dfControl.FolderID = 0
  End Sub
  ''' <summary>
  ''' Folder mode: because MaintenanceMode is None, GetTreeView loads by this folder ID. For
  ''' example, New(42) queries GetDocFolderTree with "42".
  ''' </summary>
  Public Sub New(ByVal iFolderID As Integer)
    Me.DoNew()
    Me.MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.None
    dfControl.DefaultRootName = Globals.DocFolderDefaultRootName
    dfControl.MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.None
    dfControl.KeyValue = ""
    dfControl.FolderID = iFolderID
  End Sub
  ''' <summary>
  ''' Key mode for a case plan or matter. A Nothing value is stored as "" so the control never holds
  ''' a null key, and the folder ID is unused and set to 0.
  ''' </summary>
  Public Sub New(ByVal ForMaintenanceOf As KHDocFolderTree.DocFolderMaintenanceMode, ByVal sValue As String)
    Me.DoNew()
    Me.MaintenanceMode = ForMaintenanceOf
    dfControl.DefaultRootName = Globals.DocFolderDefaultRootName
    dfControl.MaintenanceMode = ForMaintenanceOf
    If String.IsNullOrEmpty(sValue) Then
      dfControl.KeyValue = ""
    Else
      dfControl.KeyValue = sValue
    End If
    dfControl.FolderID = 0
  End Sub

  Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
  End Sub

  Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
    KillMyTimers(True)
  End Sub

  Public Sub SaveWindowState() Implements IDialog.SaveWindowState
  End Sub

  '
  'IDisposable
  '
  Private disposedValue As Boolean

  ' IDisposable
  Protected Overridable Sub Dispose(ByVal disposing As Boolean)
    If Not Me.disposedValue Then
      ' nothing to free
    End If
    Me.disposedValue = True
  End Sub

  ' This code added by Visual Basic to correctly implement the disposable pattern.
  Public Sub Dispose() Implements IDisposable.Dispose
    ' Do not change this code.  Put cleanup code in Dispose(ByVal disposing As Boolean) above.
    Dispose(True)
    GC.SuppressFinalize(Me)
  End Sub
  Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
    Cancelled = True
    Close()
  End Sub
  ''' <summary>
  ''' Discards unsaved edits by reloading the tree from the database, while leaving the window open.
  ''' </summary>
  Private Sub btnCancel2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel2.Click
    ReloadTreeview()
  End Sub
  ''' <summary>
  ''' If SaveChanges throws, Close and the Cancelled change are never reached, so the window stays
  ''' open and still reports cancelled.
  ''' </summary>
  Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
    dfControl.SaveChanges()
    Cancelled = False
    Close()
  End Sub
  ''' <summary>
  ''' Saves, reloads so the tree shows what the database now holds, and notifies listeners without
  ''' closing.
  ''' </summary>
  Private Sub btnOk2_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk2.Click
    dfControl.SaveChanges()
    ReloadTreeview()
    RaiseEvent TreeChanged()
  End Sub

  ''' <summary>
  ''' Re-keys the tree to the newly chosen case-plan code and reloads it.
  ''' </summary>
  Private Sub mlcCasePlans_EditValueChanged()
    dfControl.KeyValue = mlcCasePlans.EditValue
    Call ReloadTreeview()
  End Sub
  ''' <summary>
  ''' The names here must match the columns checked before the list is bound in AfterLoad.
  ''' </summary>
  Private Sub mlcCasePlans_ResetColumns() Handles mlcCasePlans.ResetColumns
    With mlcCasePlans.gList.Columns
      .Item("Code").Width = 50.0#
      .Item("Actions").Width = 400.0#
    End With
    mlcCasePlans.gListView.AutoWidth = True
  End Sub

  ''' <summary>
  ''' One-shot timer that defers the check for an emptied case-plan value.
  ''' </summary>
  Private WithEvents dpReset As System.Windows.Forms.Timer
  Private CasePlanTextBox As System.Windows.Controls.TextBox

  ''' <summary>
  ''' Each focus loss throws away any pending timer and starts a new 100 ms one, so a quick run of
  ''' focus changes gives a single tick after the list has settled.
  ''' </summary>
  Private Sub CasePlanTextBox_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
    If dpReset IsNot Nothing Then
      dpReset.Stop()
      dpReset.Enabled = False
      dpReset = Nothing
    End If
    dpReset = New System.Windows.Forms.Timer
    dpReset.Interval = 100
    dpReset.Start()
  End Sub
  ''' <summary>
  ''' Stops the timer first so it fires only once. If the user has cleared the case-plan text while
  ''' the tree still has a key, the picker is set back to that key so the two stay in agreement.
  ''' </summary>
  Private Sub dpReset_Tick(sender As Object, e As EventArgs) Handles dpReset.Tick
    If dpReset IsNot Nothing Then
      dpReset.Stop()
      dpReset.Enabled = False
      dpReset = Nothing
    End If
    If Me.MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.CasePlan Then
      If String.IsNullOrEmpty(mlcCasePlans.EditValue) AndAlso Not String.IsNullOrEmpty(dfControl.KeyValue) Then
        mlcCasePlans.EditValue = dfControl.KeyValue
      End If
    End If
  End Sub
  ''' <summary>
  ''' Tells the application about the new matter, refreshes the client and matter text, then re-keys
  ''' and reloads the tree.
  ''' </summary>
  Private Sub msMatter_NewMatterSelected(ByVal sMatterCode As String)
    Globals.NewMatterSelected()
    Call GetMatterDescription()
    dfControl.KeyValue = msMatter.CurrentMatter
    dfControl.ReloadTreeview()
  End Sub
  ''' <summary>
  ''' Clears both fields first, so an empty matter or a failed lookup shows blanks rather than the
  ''' previous matter's details.
  ''' </summary>
  Private Sub GetMatterDescription()
    Dim oDs As DataSet = Nothing
    tbClientName.Text = ""
    tbMatterDescription.Text = ""
    If Not String.IsNullOrEmpty(msMatter.CurrentMatter) Then
      Try
        oDs = DBCode.FillDataSetWithoutTransactionStayConnected("GetMatterDatailsForTimeDayBook", New String() {msMatter.CurrentMatter})
        If Not oDs Is Nothing Then
          If Not oDs.Tables Is Nothing Then
            If oDs.Tables.Count > 0 Then
              If Not oDs.Tables(0).Rows Is Nothing Then
                If oDs.Tables(0).Rows.Count > 0 Then
                  ' Column names must match the result set exactly, including "MatterDecription".
                  tbClientName.Text = oDs.Tables(0).Rows(0).Item("Name").ToString.Trim
                  tbMatterDescription.Text = oDs.Tables(0).Rows(0).Item("MatterDecription").ToString.Trim
                End If
              End If
            End If
          End If
        End If
      Catch
      End Try
      ' Runs even after a swallowed query error, as long as a DataSet was returned.
      If oDs IsNot Nothing Then
        oDs.Dispose()
        oDs = Nothing
      End If
    End If
  End Sub
  ''' <summary>
  ''' The buttons are listed OK then Cancel, so only a result of 1 lets the reset proceed, and any
  ''' other result, including dismissing the dialog, blocks it.
  ''' </summary>
  Private Sub dfControl_CheckResetRequest(ByRef bGoAhead As Boolean) Handles dfControl.CheckResetRequest
    Dim lsButtons As New List(Of String)
    lsButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
    lsButtons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
    Dim iResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DocFoldersResetDocFolders", {Globals.CaseLabel}), ResCode.GetResourceString("DocFoldersResetDocFoldersHeader"), MessageDialog.IconType.Question, lsButtons, Nothing, 2)
    If iResult <> 1 Then
      bGoAhead = False
    Else
      bGoAhead = True
    End If
  End Sub
  ''' <summary>
  ''' Icon bytes are fetched and stored through Globals, and the results come back through the ByRef
  ''' parameters.
  ''' </summary>
  Private Sub dfControl_GetFolderIcon(ByVal nID As Integer, ByRef oImg() As Byte) Handles dfControl.GetFolderIcon
    Globals.GetFolderIcon(nID, oImg)
  End Sub
  Private Sub dfControl_StoreFolderIcon(ByVal oImg() As Byte, ByRef NewId As Integer) Handles dfControl.StoreFolderIcon
    Globals.StoreFolderIcon(oImg, NewId)
  End Sub
  ''' <summary>
  ''' Picks the procedure by mode: case plan and matter load by key string, and every other mode
  ''' loads by folder ID converted to text.
  ''' </summary>
  Private Sub dfControl_GetTreeView(ByVal MaintenanceMode As KHDocFolderTree.DocFolderMaintenanceMode, ByVal sKey As String, ByVal iFolderID As Integer, ByRef oDS As System.Data.DataSet) Handles dfControl.GetTreeView
    If MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.CasePlan Then
      oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetCaseplanDocFolderTree", {sKey})
    ElseIf MaintenanceMode = KHDocFolderTree.DocFolderMaintenanceMode.Matter Then
      oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetMatterDocFolderTree", {sKey})
    Else
      oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetDocFolderTree", {CStr(iFolderID)})
    End If
  End Sub
  ''' <summary>
  ''' Passes the control's serialized tree to the database and returns the resulting DataSet to the
  ''' control through oDS.
  ''' </summary>
  Private Sub dfControl_SaveDocFolderTree(ByVal sXML As String, ByRef oDS As System.Data.DataSet) Handles dfControl.SaveDocFolderTree
    oDS = DBCode.FillDataSetStayConnected("SaveDocFolderTree", {sXML})
  End Sub
  Private Sub dfControl_CopyDocsToFolder(ByVal sXML As String) Handles dfControl.CopyDocsToFolder
    DBCode.ExecuteNonQueryStayConnected("CopyDocsToDocFolder", {sXML})
  End Sub
  ''' <summary>
  ''' Gives the control the runtime type of a dragged document list. Type.GetType returns Nothing if
  ''' this name cannot be resolved.
  ''' </summary>
  Private Sub dfControl_GetDocsType(ByRef oType As System.Type) Handles dfControl.GetDocsType
    oType = System.Type.GetType("System.Collections.Generic.List`1[[DorreRa.DocumentListItem]]")
  End Sub
  ''' <summary>
  ''' nItem is a zero-based index. Anything that is not a DocumentListItem list, or an index past
  ''' the end, leaves nTrackReference unchanged.
  ''' </summary>
  Private Sub dfControl_GetTrackReference(ByVal oDocs As Object, ByVal nItem As Integer, ByRef nTrackReference As Integer) Handles dfControl.GetTrackReference
    oDocs = TryCast(oDocs, List(Of DocumentListItem))
    If oDocs IsNot Nothing Then
      If oDocs.Count > nItem Then
        Dim oListItem As DocumentListItem
        oListItem = oDocs.item(nItem)
        nTrackReference = oListItem.TrackReference
      End If
    End If
  End Sub
  ''' <summary>
  ''' Input that is not a DocumentListItem list leaves nItems at whatever value the caller supplied.
  ''' </summary>
  Private Sub dfControl_GetDraggedDocumentListCount(ByVal oDraggedDocs As Object, ByRef nItems As Integer) Handles dfControl.GetDraggedDocumentListCount
    If Not oDraggedDocs Is Nothing Then
      Dim oDocs As List(Of DocumentListItem) = TryCast(oDraggedDocs, List(Of DocumentListItem))
      If Not oDocs Is Nothing Then
        nItems = oDocs.Count
      End If
    End If
  End Sub
  ''' <summary>
  ''' Font settings come from this window, and the text box height and background come from the
  ''' "MyAppSkin" resource when it is present.
  ''' </summary>
  Private Sub dfControl_GetDisplaySettings(ByRef oFontFamily As System.Windows.Media.FontFamily, ByRef dFontSize As Double, ByRef nDefaultTextBoxHeight As Integer, ByRef oWindowBackground As System.Windows.Media.SolidColorBrush) Handles dfControl.GetDisplaySettings
    oFontFamily = Me.FontFamily
    dFontSize = Me.FontSize
    Dim skin As KHSkins.AppSkin = Nothing
    If Not Application.Current Is Nothing Then
      If Not Application.Current.Resources Is Nothing Then
        If Application.Current.Resources.Contains("MyAppSkin") Then
          Try
            skin = TryCast(Application.Current.Resources.Item("MyAppSkin"), KHSkins.AppSkin)
          Catch
          End Try
        End If
      End If
    End If
    If Not skin Is Nothing Then
      nDefaultTextBoxHeight = skin.DefaultTextBoxHeight
      Dim oBrushConverter As New BrushConverter
      ' bgBodyFill must be a colour string that BrushConverter turns into a solid brush, or the
      ' cast fails.
      oWindowBackground = DirectCast(oBrushConverter.ConvertFromString(skin.bgBodyFill), System.Windows.Media.SolidColorBrush)
    Else
      ' Fallback values used when no skin resource can be found.
      nDefaultTextBoxHeight = 25
      oWindowBackground = Brushes.LightGray
    End If
  End Sub
  ''' <summary>
  ''' Resets the tree stored for the current key, reloads it, and then notifies listeners.
  ''' </summary>
  Private Sub dfControl_DoReset() Handles dfControl.DoReset
    DBCode.ExecuteNonQueryStayConnected("ResetMatterDocFolderTree", {dfControl.KeyValue})
    dfControl.ReloadTreeview()
    RaiseEvent TreeChanged()
  End Sub
End Class
