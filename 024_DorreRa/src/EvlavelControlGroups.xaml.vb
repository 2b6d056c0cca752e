' Shows control groups in a grid and lets the user add, rename and delete them, and write a SQL
' script of them. The grid is filled from EvlavelControlGroupItem.LoadGroups. Each change goes
' through EvlavelControlGroupItem.Save, and AfterLoad then reloads the grid from the database. A
' delete is sent to the database as a save with a blank GroupName. Locked groups may only be
' changed while connected to server khdata2 and database evlavelmaster, compared without regard to
' case. Three handlers repeat that server check, and the context menu uses it to decide which
' commands to show.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Grid
Imports KHNetworkSecurity


''' <summary>
''' Implements IDialog, so a caller can show the window modally and then read Cancelled to learn how
''' it was closed.
''' </summary>
Public Class EvlavelControlGroupsWindow
    Implements IDialog
    Private _Cancelled As Boolean
    ''' <summary>
    ''' Builds a new list from the database each time and binds it to the grid. Every edit, delete
    ''' and refused change calls this, so the grid drops any cell value the database did not keep.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        gKHGroups.ItemsSource = EvlavelControlGroupItem.LoadGroups()


    End Sub
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Set(value As Boolean)
            _Cancelled = value
        End Set
        Get
            Return _Cancelled
        End Get
    End Property
    ''' <summary>
    ''' Cancelled is set before Close, so a caller reading it after ShowDialog returns sees the
    ''' outcome.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Cancelled = False
        Me.Close()
    End Sub
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
        'not needed
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        'not needed
    End Sub

    ''' <summary>
    ''' The add dialog runs modally. The grid is reloaded only when that dialog reports it was not
    ''' cancelled.
    ''' </summary>
    Private Sub cmAdd_Click(sender As Object, e As RoutedEventArgs) Handles cmAdd.Click
        Dim loItem As New EvlavelControlGroupDialog2()
        loItem.Owner = Window.GetWindow(Me)
        loItem.ShowDialog()
        If loItem.Cancelled = False Then
            AfterLoad()
        End If
    End Sub

    ''' <summary>
    ''' Any committed cell edit saves the whole row at once, with no separate save step.
    ''' </summary>
    Private Sub gKHGroupsView_CellValueChanged(sender As Object, e As CellValueChangedEventArgs) Handles gKHGroupsView.CellValueChanged

        Dim loControlGroupItem As EvlavelControlGroupItem
        loControlGroupItem = TryCast(e.Row, EvlavelControlGroupItem)
        Dim bOKToEdit As Boolean = False
        If loControlGroupItem IsNot Nothing Then
            ' Locked groups may only be edited on the khdata2 server's evlavelmaster database.
            ' The names are lowercased first, so the match ignores case.
            If DBCode.moKHD.EvlavelServer().ToLower = "khdata2" AndAlso DBCode.moKHD.EvlavelDatabase().ToLower = "evlavelmaster" Then
                bOKToEdit = True
            End If

            ' Away from the master database, an edit to a locked row is refused. Reloading puts
            ' the grid's old value back over what the user typed.
            If bOKToEdit = False Then
                If loControlGroupItem.EvlavelLock Then
                    Dim lsaMessages As New List(Of String)
                    lsaMessages.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EvlavelLocked"), ResCode.GetResourceString("EvlavelLockedHeader"), MessageDialog.IconType.Information, lsaMessages, Nothing, 1)
                    AfterLoad()
                    Exit Sub
                End If
            End If
            'warning about delete of group
            If String.IsNullOrEmpty(loControlGroupItem.GroupName) Then
                Dim lsaMessages As New List(Of String)
                lsaMessages.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
                lsaMessages.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
                ' ShowMessage returns the position of the chosen button, and 2 is the second
                ' entry, No. Choosing No reloads the grid, which restores the cleared name.
                If ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, lsaMessages, Nothing, 2) = 2 Then
                    AfterLoad()
                    Exit Sub
                End If
            End If
            ' Save writes the row and reads back its id, name and lock. The reload then shows the
            ' stored state.
            loControlGroupItem.Save()
            AfterLoad()
        End If
    End Sub

    ''' <summary>
    ''' Deletes every selected group after one confirmation, unless a locked group blocks the whole
    ''' selection.
    ''' </summary>
    Private Sub cmDelete_Click(sender As Object, e As RoutedEventArgs) Handles cmDelete.Click
        If gKHGroups.ItemsSource Is Nothing Then Exit Sub
        If gKHGroups.SelectedItems Is Nothing Then Exit Sub
        If gKHGroups.SelectedItems.Count < 1 Then Exit Sub

        Dim bIsSpecial As Boolean = False
        Dim bIsLocked As Boolean = False

        ' The same server and database check as the cell editor. On the master database, the lock
        ' is ignored.
        If DBCode.moKHD.EvlavelServer().ToLower = "khdata2" AndAlso DBCode.moKHD.EvlavelDatabase().ToLower = "evlavelmaster" Then
            bIsSpecial = True
        End If

        ' Every selected row is checked before anything is deleted. For example, if three rows are
        ' selected, one is locked and the master database is not in use, the message is shown and
        ' none of the three is removed.
        Dim liCount As Integer = gKHGroups.SelectedItems.Count
        For loLoop = 0 To liCount - 1
            Dim loControlGroupItem As EvlavelControlGroupItem
            loControlGroupItem = TryCast(gKHGroups.SelectedItems(loLoop), EvlavelControlGroupItem)
            If loControlGroupItem IsNot Nothing Then
                If bIsSpecial = False Then
                    If loControlGroupItem.EvlavelLock Then
                        bIsLocked = True
                    End If
                End If
            End If
        Next
        If bIsLocked Then
            Dim lsaMessages As New List(Of String)
            lsaMessages.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EvlavelLocked"), ResCode.GetResourceString("EvlavelLockedHeader"), MessageDialog.IconType.Information, lsaMessages, Nothing, 1)
            AfterLoad()
            Exit Sub
        Else
            'warning about delete of group
            Dim lsaMessages As New List(Of String)
            lsaMessages.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            lsaMessages.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            ' One Yes/No prompt covers the whole selection. No (return value 2) ends the delete
            ' without changing any row.
            If ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("AboutToDelete"), ResCode.GetResourceString("AboutToDeleteHeader"), MessageDialog.IconType.Question, lsaMessages, Nothing, 2) = 2 Then
                AfterLoad()
                Exit Sub
            End If
        End If

        ' Each row is deleted by blanking its name and saving it. This is the same blank-name form
        ' that the cell editor treats as a delete.
        For loLoop = 0 To liCount - 1
            Dim loControlGroupItem As EvlavelControlGroupItem
            loControlGroupItem = TryCast(gKHGroups.SelectedItems(loLoop), EvlavelControlGroupItem)
            If loControlGroupItem IsNot Nothing Then
                loControlGroupItem.GroupName = ""
                loControlGroupItem.Save()
            End If
        Next

    AfterLoad()
    End Sub

    ''' <summary>
    ''' Writes KHCTLGroups.sql into a Version2DatabaseChanges folder. That folder is found only when
    ''' InIDE is true; otherwise lsScriptsPath stays empty and the method returns at the empty-path
    ''' check without writing anything.
    ''' </summary>
    Private Sub cmGenerateScripts_Click(sender As Object, e As RoutedEventArgs) Handles cmGenerateScripts.Click
        Dim ds As DataSet = Nothing
        Dim loSB As Text.StringBuilder
        Dim lsScriptsPath As String = String.Empty

        If InIDE() Then
            Dim uriApp As Uri = New Uri(System.Reflection.Assembly.GetExecutingAssembly().EscapedCodeBase)
            ' EscapedCodeBase is a file URI. Its path uses forward slashes, which are turned into
            ' backslashes before the folder name is taken.
            Dim sSolution As String = System.IO.Path.GetDirectoryName(uriApp.AbsolutePath.Replace("/", "\"))
            If String.IsNullOrEmpty(sSolution) Then
                Exit Sub
            End If
            ' Climbs parent folders until one is named exactly Framework. The search ends without
            ' output if a parent cannot be read or the path gets shorter than 4 characters; for
            ' example, C:\ is 3.
            Do Until System.IO.Path.GetFileName(sSolution) = "Framework"
                Dim loInfo As IO.DirectoryInfo = Nothing
                Try
                    loInfo = System.IO.Directory.GetParent(sSolution)
                Catch
                End Try
                If loInfo Is Nothing OrElse loInfo.Exists = False Then
                    Exit Sub
                Else
                    sSolution = loInfo.FullName
                    If sSolution.Length < 4 OrElse System.IO.Directory.Exists(sSolution) = False Then
                        Exit Sub
                    End If
                End If
            Loop
            sSolution = System.IO.Path.Combine(sSolution, "Version2DatabaseChanges")
            If System.IO.Directory.Exists(sSolution) Then
                lsScriptsPath = sSolution
            End If
        End If

        If String.IsNullOrEmpty(lsScriptsPath) Then Exit Sub

        ' The first pass starts with a DELETE of KHCtlForms and a GO line. The Statement column of
        ' each row from GenerateKHCtlGroups is then appended as it is, with no separator added.
        loSB = New Text.StringBuilder(String.Empty)
        loSB.Append("DELETE [dbo].[KHCtlForms]")
        loSB.Append(vbCrLf)
        loSB.Append("GO")
        loSB.Append(vbCrLf)
        loSB.Append(vbCrLf)

        Try
            ' A failed call leaves ds as Nothing. The file is still written and then holds only
            ' the DELETE header.
            ds = DBCode.FillDataSetStayConnected("GenerateKHCtlGroups")
        Catch
        End Try
        If ds IsNot Nothing Then
            If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                    For liLoop = 0 To ds.Tables(0).Rows.Count - 1
                        loSB.Append(ds.Tables(0).Rows(liLoop)("Statement"))
                    Next
                End If
            End If
            Try
                ds.Dispose()
            Catch
            End Try
        End If
        ds = Nothing

        NetworkSecurity.FileWriteAllText(System.IO.Path.Combine(lsScriptsPath, "KHCTLGroups.sql"), loSB.ToString(), System.Text.Encoding.UTF8)
        loSB = Nothing


        ' Runs the same procedure again and writes the same file a second time. This pass has only
        ' the Statement rows, so the file left on disk has no DELETE header.
        loSB = New Text.StringBuilder(String.Empty)
        Try
            ds = DBCode.FillDataSetStayConnected("GenerateKHCtlGroups")
        Catch
        End Try
        If ds IsNot Nothing Then
            If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                If ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
                    For liLoop = 0 To ds.Tables(0).Rows.Count - 1
                        loSB.Append(ds.Tables(0).Rows(liLoop)("Statement"))
                    Next
                End If
            End If
            Try
                ds.Dispose()
            Catch
            End Try
        End If
        ds = Nothing

        NetworkSecurity.FileWriteAllText(System.IO.Path.Combine(lsScriptsPath, "KHCTLGroups.sql"), loSB.ToString, System.Text.Encoding.UTF8)
        loSB = Nothing

        Dim lsaMessages As New List(Of String)
        lsaMessages.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
        ' Passing Nothing as the owner means the message is not tied to this window.
        ShowMessage(Nothing, ResCode.GetResourceString("Done"), ResCode.GetResourceString("Done"), MessageDialog.IconType.Information, lsaMessages, Nothing, 1)
    End Sub

    ''' <summary>
    ''' Only a left double-click on a data row opens the edit dialog for that row. Unlike adding,
    ''' nothing is reloaded after the dialog closes.
    ''' </summary>
    Private Sub gKHGroupsView_RowDoubleClick(sender As Object, e As RowDoubleClickEventArgs) Handles gKHGroupsView.RowDoubleClick
        Dim hitInfo As TableViewHitInfo = Nothing
        If e.ChangedButton = System.Windows.Input.MouseButton.Left Then
            Try
                hitInfo = TryCast(e.HitInfo, TableViewHitInfo)
            Catch
            End Try
            If hitInfo IsNot Nothing Then
                Dim loRowItem As EvlavelControlGroupItem = Nothing
                loRowItem = TryCast(gKHGroups.GetRow(hitInfo.RowHandle), EvlavelControlGroupItem)
                If loRowItem IsNot Nothing Then
                    Dim loControlEdit As New EvlavelControlGroupDialog()
                    loControlEdit.Owner = Window.GetWindow(Me)
                    loControlEdit.Item = loRowItem
                    loControlEdit.ShowDialog()
                End If
            End If
        End If
    End Sub

    ''' <summary>
    ''' Rebuilds the menu each time it opens. Both commands are hidden first. Script generation
    ''' appears only on the master database. Delete appears only when exactly one row is selected
    ''' and that row is unlocked or the master database is in use.
    ''' </summary>
    Private Sub gKHGroups_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles gKHGroups.ContextMenuOpening
        Dim bIsSpecial As Boolean = False
        cmDelete.Visibility = Windows.Visibility.Collapsed
        cmGenerateScripts.Visibility = Windows.Visibility.Collapsed
        If DBCode.moKHD.EvlavelServer().ToLower = "khdata2" AndAlso DBCode.moKHD.EvlavelDatabase().ToLower = "evlavelmaster" Then
            cmGenerateScripts.Visibility = Windows.Visibility.Visible
            bIsSpecial = True
        End If
        If gKHGroups.SelectedItems IsNot Nothing Then
            If gKHGroups.SelectedItems.Count = 1 Then
                If TryCast(gKHGroups.SelectedItem, EvlavelControlGroupItem).EvlavelLock Then
                    If bIsSpecial Then
                        cmDelete.Visibility = Windows.Visibility.Visible
                    End If
                Else
                    cmDelete.Visibility = Windows.Visibility.Visible
                End If
            End If
        End If
    End Sub
End Class
''' <summary>
''' Holds one control group row: its database id, its name and its lock flag.
''' </summary>
Public Class EvlavelControlGroupItem
    Public Property id As Integer
    Public Property GroupName As String
    Public Property EvlavelLock As Boolean
    ''' <summary>
    ''' A cache for Controls. The first read loads the controls for the current id. Setting the
    ''' property replaces the cache, and the next read returns that list without going to the
    ''' database.
    ''' </summary>
    Private moGroupControls As List(Of EvlavelControlGroupControl)
    Public Property Controls As List(Of EvlavelControlGroupControl)
        Get
            If moGroupControls Is Nothing Then
                moGroupControls = EvlavelControlGroupControl.GetControls(Me.id)
            End If
            Return moGroupControls
        End Get
        Set(value As List(Of EvlavelControlGroupControl))
            moGroupControls = value
        End Set
    End Property

    ''' <summary>
    ''' Turns each row of GetCtlGroups into an item, in the order the rows are returned.
    ''' </summary>
    Public Shared Function LoadGroups() As List(Of EvlavelControlGroupItem)
        Dim loItems As New List(Of EvlavelControlGroupItem)
        Dim ds As DataSet = Nothing
            Try
            ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetCtlGroups")
        Catch
        End Try
        ' FillDataSetWithoutTransactionStayConnected returns Nothing on a failed call, so the
        ' failure is reported rather than shown as an empty list.
        If ds Is Nothing Then
            Dim lsaMessages As New List(Of String)
            lsaMessages.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(Nothing, DBCode.msLastError, String.Empty, MessageDialog.IconType.Information, lsaMessages, Nothing, 1)
        End If

        If ds IsNot Nothing Then
            If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                ' id goes through CInt and GroupName through ToString. A database null in
                ' GroupName therefore becomes an empty string, not Nothing.
                For Each loRow As DataRow In ds.Tables(0).Rows
                    Dim loNewItem As New EvlavelControlGroupItem With {.id = CInt(loRow("id")),
                                                                        .GroupName = loRow("GroupName").ToString}
                    ' Any non-zero EvlavelLock value counts as locked.
                    If loRow("EvlavelLock") = 0 Then
                        loNewItem.EvlavelLock = False
                    Else
                        loNewItem.EvlavelLock = True
                    End If
                    loItems.Add(loNewItem)
                Next
            End If
            Try
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
        End If
        ' After a failed call this list is empty, and the error message has already been shown.
        Return loItems
    End Function
    ''' <summary>
    ''' Sends id, name and lock to EditCtlGroup. A null name is sent as an empty string and the lock
    ''' as 1 or 0. The procedure's first returned row is copied back into this object, so a new item
    ''' takes the id the database assigned.
    ''' </summary>
    Public Function Save() As Boolean
        If Me.GroupName Is Nothing Then
            Me.GroupName = ""
        End If
        Dim lsGroupName As String = Me.GroupName
        Dim liLock As Integer
        If Me.EvlavelLock Then
            liLock = 1
        Else
            liLock = 0
        End If

        Dim ds As DataSet = Nothing
        Try
            ' The array is declared as String, so id and liLock are converted to text when they
            ' are put into it.
            ds = DBCode.FillDataSetStayConnected("EditCtlGroup", New String() {Me.id, lsGroupName, liLock})
        Catch
        End Try
        If ds IsNot Nothing Then
            If ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 Then
                With ds.Tables(0).Rows(0)
                    Me.id = CInt(.Item("id"))
                    Me.GroupName = CStr(.Item("GroupName"))
                    If .Item("EvlavelLock") = 0 Then
                        Me.EvlavelLock = False
                    Else
                        Me.EvlavelLock = True
                    End If
                End With
                Try
                    ds.Dispose()
                Catch
                End Try
                ds = Nothing
                Return True
            End If
            Try
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
        End If
        ' Reached when the call failed or returned no table. In that case the item keeps the
        ' values it had before Save.
        Return False
    End Function
End Class
