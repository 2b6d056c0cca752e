' Hosts a ucSaveDetails control in a window and, when doc folders are in use, sets how that window
' may be resized. The constructor builds the control from the given selection data and makes it
' the only child of spSaveDetail. A 50 ms timer then runs the sizing step once, after
' construction, when the control can sit inside a window. That step reloads the control's doc
' folders, subscribes once to its NewMatterSelected event and runs again on each new matter,
' allowing resizing only when a matter code is set.
Imports System.ComponentModel
Imports System.Windows
Imports DevExpress.Xpf.Spreadsheet
Imports DevExpress.Xpf.Editors

Partial Class DXItem

    ''' <summary>
    ''' One-shot timer, created only when doc folders are in use and set to Nothing after its first
    ''' tick.
    ''' </summary>
    Private WithEvents dtDocFolders As System.Windows.Forms.Timer
    ''' <summary>
    ''' Keeps NewMatterSelected from being subscribed twice, since SetWindowSizability runs again on
    ''' every new matter.
    ''' </summary>
    Private mbHandlerAdded As Boolean = False

  Sub New(ByVal objSelectedFiles As DataTable, ByVal selPathorFilePath As String, ByVal dirSelPath As String, ByVal matCode As String)


    ' This call is required by the designer.
    InitializeComponent()

      Title = "Assign checked documents to " & CaseMatterLabel

      ' Create the Interior of the Save Details dialog within the enclosing (tabbed) window
      Dim oSaveDetails As New ucSaveDetails(objSelectedFiles, selPathorFilePath, dirSelPath, matCode)
      spSaveDetail.Children.Clear()
      spSaveDetail.Children.Add(oSaveDetails)  ' Save Details Dialog Box

      If CBool(UseDocFolders) Then
          dtDocFolders = New System.Windows.Forms.Timer
          dtDocFolders.Interval = 50
          dtDocFolders.Start()
      End If
  End Sub 'New

  Private Sub SaveWindow_Closing(sender As Object, e As CancelEventArgs)
  End Sub


  Private Sub dtDocFolders_Tick(sender As Object, e As EventArgs) Handles dtDocFolders.Tick

    ' Stopping and dropping the timer turns the tick into a single deferred call.
    If (dtDocFolders IsNot Nothing) Then
      dtDocFolders.Stop()
      dtDocFolders.Enabled = False
      dtDocFolders = Nothing
    End If

    Call SetWindowSizability(Window.GetWindow(Me))

  End Sub

    Private Sub SetWindowSizability(ByVal oWin As Window)
        Dim bMatterSelected As Boolean = False
        If CBool(Globals.UseDocFolders) Then
            If spSaveDetail.Children IsNot Nothing Then
                If spSaveDetail.Children.Count > 0 Then
                    Dim oSaveDetails As ucSaveDetails
                    oSaveDetails = TryCast(spSaveDetail.Children(0), ucSaveDetails)
                    If oSaveDetails IsNot Nothing Then
                        ' A non-empty matter code counts as a chosen matter, which is what allows
                        ' resizing below.
                        If String.IsNullOrEmpty(oSaveDetails.matterCode) = False Then
                            bMatterSelected = True
                        End If
                        If mbHandlerAdded = False Then
                            mbHandlerAdded = True
                            AddHandler oSaveDetails.NewMatterSelected, AddressOf Me.oSaveDetails_NewMatterSelected
                        End If
                        oSaveDetails.ReloadMatterDocFolders()
                    End If
                End If
            End If
        End If
        With oWin
            .SizeToContent = SizeToContent.WidthAndHeight

            If bMatterSelected = True Then
                .ResizeMode = ResizeMode.CanResize
                ' The current size becomes the minimum, so the window can grow but not shrink
                ' below it.
                .MinWidth = .ActualWidth
                .MinHeight = .ActualHeight
            Else
                .ResizeMode = ResizeMode.NoResize
            End If

        End With


    End Sub

    Private Sub oSaveDetails_NewMatterSelected()
        SetWindowSizability(Window.GetWindow(Me))
    End Sub
End Class 'DXItem
