' Shows a progress window for a folder-share synchronization that runs on a worker thread. Each
' worker's state lives in a shared dictionary keyed by managed thread ID. The worker writes
' activity, folder, file and counts through shared properties, which store each value and then
' marshal SetProgress onto the WPF dispatcher to redraw. The window's Windows Forms timer polls
' the same entry every 150 ms. On each tick it spins an image, asks about large-file uploads, or,
' once StopSyncProcess is set, refreshes open case pages, reports any error, ends the sync and
' closes. SetProgress reads oWindow, so ShowSyncProcess must have run for that thread ID first.
Option Explicit On

Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Windows.Shapes
Imports System.Dynamic
Imports System.Runtime.InteropServices

#Region " FileShareSyncProcess "

Public Class FileShareSyncWindow
  ''' <summary>
  ''' Thread ID of the worker whose entry this window shows. Instance code runs on the UI thread, so
  ''' it must use this ID rather than CurrentThread.
  ''' </summary>
  Private mnCallingThreadID As Integer

#Region " Dll Imports (Global) "

  ''' <summary>
  ''' Win32 GetAsyncKeyState returns the key's current state, with the high bit set while the key is
  ''' down.
  ''' </summary>
  <DllImport("user32.dll")>
  Public Shared Function GetAsyncKeyState(ByVal vKey As System.Windows.Forms.Keys) As Short
  End Function

#End Region

#Region " Synchronize Parameters object "

  ''' <summary>
  ''' Holds one FileShareSyncParameters per managed thread ID and is shared by every window. Entries
  ''' are created lazily on first lookup and disappear only through FileSyncParametersRemove.
  ''' </summary>
  Private Shared moFileShareSyncProcessParameters As New Generic.Dictionary(Of Integer, FileShareSyncParameters)
  ''' <summary>
  ''' Returns the entry for whichever thread calls it, creating a blank one on first access. Called
  ''' from the UI thread, it returns the UI thread's entry, not a worker's.
  ''' </summary>
  Public Shared ReadOnly Property FileSyncParametersObject As FileShareSyncParameters
    Get
      If DorreRa.FileShareSyncWindow.moFileShareSyncProcessParameters.ContainsKey(System.Threading.Thread.CurrentThread.ManagedThreadId) Then
        Return DorreRa.FileShareSyncWindow.moFileShareSyncProcessParameters.Item(System.Threading.Thread.CurrentThread.ManagedThreadId)
      Else
        DorreRa.FileShareSyncWindow.moFileShareSyncProcessParameters.Add(System.Threading.Thread.CurrentThread.ManagedThreadId, New FileShareSyncParameters)
        Return DorreRa.FileShareSyncWindow.moFileShareSyncProcessParameters.Item(System.Threading.Thread.CurrentThread.ManagedThreadId)
      End If
    End Get
  End Property
  ''' <summary>
  ''' Returns the entry for an explicit thread ID, which lets UI-thread code reach a worker's state.
  ''' An unknown ID silently gets a new default entry instead of failing.
  ''' </summary>
  Public Shared Function FileSyncParametersPrivate(nThread As Integer) As FileShareSyncParameters
    If DorreRa.FileShareSyncWindow.moFileShareSyncProcessParameters.ContainsKey(nThread) Then
      Return DorreRa.FileShareSyncWindow.moFileShareSyncProcessParameters.Item(nThread)
    Else
      DorreRa.FileShareSyncWindow.moFileShareSyncProcessParameters.Add(nThread, New FileShareSyncParameters)
      Return DorreRa.FileShareSyncWindow.moFileShareSyncProcessParameters.Item(nThread)
    End If
  End Function
  ''' <summary>
  ''' Removing an absent ID is a no-op. A later lookup of a removed ID recreates a fresh default
  ''' entry.
  ''' </summary>
  Public Shared Sub FileSyncParametersRemove(nThread As Integer)
    If DorreRa.FileShareSyncWindow.moFileShareSyncProcessParameters.ContainsKey(nThread) Then
      DorreRa.FileShareSyncWindow.moFileShareSyncProcessParameters.Remove(nThread)
    End If
  End Sub

#End Region

#Region " Routines to update from separate threads "


  ''' <summary>
  ''' Each setter stores its value first and then synchronously invokes SetProgress on the UI
  ''' dispatcher at Render priority, so the worker blocks until the redraw has run. With no
  ''' Application or dispatcher, the value is still stored but nothing redraws.
  ''' </summary>
  Public Shared WriteOnly Property Activity(nThreadID As Integer) As String
    Set(value As String)
      FileSyncParametersPrivate(nThreadID).msActivity = value
      If Not Application.Current Is Nothing Then
        If Not Application.Current.Dispatcher Is Nothing Then
          Application.Current.Dispatcher.Invoke(Sub() SetProgress(nThreadID), System.Windows.Threading.DispatcherPriority.Render)
        End If
      End If
    End Set
  End Property
  Public Shared WriteOnly Property FolderName(nThreadID As Integer) As String
    Set(value As String)
      FileSyncParametersPrivate(nThreadID).msFolderName = value
      If Not Application.Current Is Nothing Then
        If Not Application.Current.Dispatcher Is Nothing Then
          Application.Current.Dispatcher.Invoke(Sub() SetProgress(nThreadID), System.Windows.Threading.DispatcherPriority.Render)
        End If
      End If
    End Set
  End Property
  Public Shared WriteOnly Property FileName(nThreadID As Integer) As String
    Set(value As String)
      FileSyncParametersPrivate(nThreadID).msFileName = value
      If Not Application.Current Is Nothing Then
        If Not Application.Current.Dispatcher Is Nothing Then
          Application.Current.Dispatcher.Invoke(Sub() SetProgress(nThreadID), System.Windows.Threading.DispatcherPriority.Render)
        End If
      End If
    End Set
  End Property
  Public Shared WriteOnly Property FolderCount(nThreadID As Integer) As Integer
    Set(value As Integer)
      FileSyncParametersPrivate(nThreadID).mnFolderCount = value
      If Not Application.Current Is Nothing Then
        If Not Application.Current.Dispatcher Is Nothing Then
          Application.Current.Dispatcher.Invoke(Sub() SetProgress(nThreadID), System.Windows.Threading.DispatcherPriority.Render)
        End If
      End If
    End Set
  End Property
  ''' <summary>
  ''' Unlike the other setters this one is readable, so a worker can write FolderItem(id) += 1,
  ''' which reads, stores and refreshes in one step.
  ''' </summary>
  Public Shared Property FolderItem(nThreadID As Integer) As Integer
    Get
      Return FileSyncParametersPrivate(nThreadID).mnFolderItem
    End Get
    Set(value As Integer)
      FileSyncParametersPrivate(nThreadID).mnFolderItem = value
      If Not Application.Current Is Nothing Then
        If Not Application.Current.Dispatcher Is Nothing Then
          Application.Current.Dispatcher.Invoke(Sub() SetProgress(nThreadID), System.Windows.Threading.DispatcherPriority.Render)
        End If
      End If
    End Set
  End Property

  ''' <summary>
  ''' Redraws every control from the thread's entry. A zero folder count shows an empty bar with
  ''' maximum 1 and "0 of 0". An item beyond the count is clamped, so count 5 with item 7 shows a
  ''' full bar and "5 of 5".
  ''' </summary>
  Public Shared Sub SetProgress(nThreadID As Integer)
    If FileSyncParametersPrivate(nThreadID).mnFolderCount = 0 Then
      FileSyncParametersPrivate(nThreadID).oWindow.pbFolders.Maximum = 1
      FileSyncParametersPrivate(nThreadID).oWindow.pbFolders.Value = 0
      FileSyncParametersPrivate(nThreadID).oWindow.rFolderItem.Text = "0"
      FileSyncParametersPrivate(nThreadID).oWindow.rFolderCount.Text = "0"
    Else
      If FileSyncParametersPrivate(nThreadID).mnFolderItem > FileSyncParametersPrivate(nThreadID).mnFolderCount Then
        ' Value is reset to 0 before Maximum changes so the final Value is applied against the new
        ' range rather than one coerced from the old maximum.
        FileSyncParametersPrivate(nThreadID).oWindow.pbFolders.Value = 0
        FileSyncParametersPrivate(nThreadID).oWindow.pbFolders.Maximum = FileSyncParametersPrivate(nThreadID).mnFolderCount
        FileSyncParametersPrivate(nThreadID).oWindow.pbFolders.Value = FileSyncParametersPrivate(nThreadID).mnFolderCount
        FileSyncParametersPrivate(nThreadID).oWindow.rFolderItem.Text = FileSyncParametersPrivate(nThreadID).mnFolderCount.ToString
        FileSyncParametersPrivate(nThreadID).oWindow.rFolderCount.Text = FileSyncParametersPrivate(nThreadID).mnFolderCount.ToString
      Else
        FileSyncParametersPrivate(nThreadID).oWindow.pbFolders.Value = 0
        FileSyncParametersPrivate(nThreadID).oWindow.pbFolders.Maximum = FileSyncParametersPrivate(nThreadID).mnFolderCount
        FileSyncParametersPrivate(nThreadID).oWindow.pbFolders.Value = FileSyncParametersPrivate(nThreadID).mnFolderItem
        FileSyncParametersPrivate(nThreadID).oWindow.rFolderItem.Text = FileSyncParametersPrivate(nThreadID).mnFolderItem.ToString
        FileSyncParametersPrivate(nThreadID).oWindow.rFolderCount.Text = FileSyncParametersPrivate(nThreadID).mnFolderCount.ToString
      End If
    End If
    FileSyncParametersPrivate(nThreadID).oWindow.tbActivity.Text = FileSyncParametersPrivate(nThreadID).msActivity
    FileSyncParametersPrivate(nThreadID).oWindow.tbFolder.Text = FileSyncParametersPrivate(nThreadID).msFolderName
    FileSyncParametersPrivate(nThreadID).oWindow.tbFileName.Text = FileSyncParametersPrivate(nThreadID).msFileName
    ' Ticks are 100 ns units measured from the constructor's stamp. TotalMilliseconds / 10 gives a
    ' counter that rises by 100 per second, and each Integer assignment rounds.
    Dim oSpanSinceStart As TimeSpan = TimeSpan.FromTicks(Date.Now.Ticks - FileSyncParametersPrivate(nThreadID).mnStartTicks)
    Dim nTenthsOfSeconds As Integer = oSpanSinceStart.TotalMilliseconds
    nTenthsOfSeconds = nTenthsOfSeconds / 10
    ' Yields the negative of the counter modulo 360, in the range -359..0. A counter of 250 gives
    ' -250, and 400 gives 360 - 400 = -40. The result is one counterclockwise turn every 3.6
    ' seconds.
    Dim nAngle As Integer = (Math.Floor(nTenthsOfSeconds / 360) * 360) - nTenthsOfSeconds
    ' Rotates about the image's centre, using half its Width and Height.
    Dim oTransform As New RotateTransform(nAngle, FileSyncParametersPrivate(nThreadID).oWindow.imgRotate.Width / 2, FileSyncParametersPrivate(nThreadID).oWindow.imgRotate.Height / 2)
    FileSyncParametersPrivate(nThreadID).oWindow.imgRotate.RenderTransform = oTransform

  End Sub

#End Region

#Region " Start method "

  ''' <summary>
  ''' Clears any earlier cancel request, then stores the window in the entry before Show so
  ''' SetProgress can reach it. As a WPF window, it must be created on the UI thread.
  ''' </summary>
  Public Shared Sub ShowSyncProcess(nThreadID As Integer)
    FileSyncParametersPrivate(nThreadID).CancelProcess = False
    Dim oWin As New FileShareSyncWindow(nThreadID)
    oWin.Owner = Globals.oMainWindow
    FileSyncParametersPrivate(nThreadID).oWindow = oWin
    oWin.Show()
  End Sub


#End Region

#Region " Private methods "

  ''' <summary>
  ''' Filling the case label requires Globals.oMainWindow and its current matter. The start ticks
  ''' stamped here feed both rotation calculations.
  ''' </summary>
  Public Sub New(nThreadID As Integer)
    mnCallingThreadID = nThreadID
    Me.InitializeComponent()
    tbCase.Text = Globals.oMainWindow.moCurrentMatter.MatterCode & " - " & Globals.oMainWindow.moCurrentMatter.MatterDescription

    mtSync = New System.Windows.Forms.Timer
    mtSync.Interval = 150
    mtSync.Start()
    FileSyncParametersPrivate(nThreadID).mnStartTicks = Date.Now.Ticks
  End Sub

  ''' <summary>
  ''' A Windows Forms timer raises Tick on the UI thread's message loop, so the handler can touch
  ''' WPF controls directly.
  ''' </summary>
  Private WithEvents mtSync As System.Windows.Forms.Timer

  ''' <summary>
  ''' Branches are checked in priority order: a pending large-file question, then completion, and
  ''' otherwise just spinning the image. The system-menu call is reapplied on every tick.
  ''' </summary>
  Private Sub mtSync_Tick(sender As Object, e As EventArgs) Handles mtSync.Tick
    Globals.DisableSysMenu(Me)
    If FileSyncParametersPrivate(mnCallingThreadID).FileSyncLargeFileUpload Then
      ' The timer is stopped while the modal prompt is open so later ticks cannot open a second
      ' prompt for the same request.
      mtSync.Stop()
      Dim aButtons As New List(Of String)
      aButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
      aButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
      Dim lsFileName As String = System.IO.Path.GetFileName(FileSyncParametersPrivate(mnCallingThreadID).FileSyncLargeFileName)
      ' A response of 1 is the first button, Yes. Any other response counts as No.
      Dim nResponse As Integer = Globals.ShowMessage(Windows.Window.GetWindow(Me), ResCode.GetResourceString("FileSharingLargeFile", lsFileName), ResCode.GetResourceString("FileSharingLargeFileHeader"), MessageDialog.IconType.Question, aButtons, Nothing, 2)
      If nResponse = 1 Then
        FileSyncParametersPrivate(mnCallingThreadID).FileSyncLargeFileContinue = True
      Else
        FileSyncParametersPrivate(mnCallingThreadID).FileSyncLargeFileContinue = False
      End If
      Globals.FWDoEvents()
      ' The answer is written before the request flag is cleared, so the flag drops only once
      ' FileSyncLargeFileContinue holds the reply.
      FileSyncParametersPrivate(mnCallingThreadID).FileSyncLargeFileUpload = False
      BusyOrNot.SetBusy()
      mtSync.Start()
    ElseIf FileSyncParametersPrivate(mnCallingThreadID).StopSyncProcess Then
      ' The timer stops for good here so the closing sequence runs only once.
      mtSync.Stop()
      For Each oPage As CaseDocumentsPage In Globals.oMainWindow.MainCenterForm.GetOpenCaseDocumentsPages
        oPage.RefreshDocumentList()
      Next
      For Each oPage As CaseDiaryPage In Globals.oMainWindow.MainCenterForm.GetOpenCaseDiaryPages
        oPage.RefreshClick()
      Next
      If FileSyncParametersPrivate(mnCallingThreadID).FileSyncError Then
        Dim aButtons As New List(Of String)
        aButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
        Globals.ShowMessage(Globals.oMainWindow, FileSyncParametersPrivate(mnCallingThreadID).FileSyncErrorText, FileSyncParametersPrivate(mnCallingThreadID).FileSyncErrorCaption, MessageDialog.IconType.Exclamation, aButtons, Nothing, 1)
      End If
      ' Runs after the pages refresh and any error message is dismissed, and before the window
      ' closes.
      FileSharingGlobals.EndSynchronizeFolderShares(mnCallingThreadID)
      Windows.Window.GetWindow(Me).Close()
    Else
      ' Uses the same angle formula as SetProgress so the image keeps turning even when the worker
      ' sends no updates.
      Dim oSpanSinceStart As TimeSpan = TimeSpan.FromTicks(Date.Now.Ticks - FileSyncParametersPrivate(mnCallingThreadID).mnStartTicks)
      Dim nTenthsOfSeconds As Integer = oSpanSinceStart.TotalMilliseconds
      nTenthsOfSeconds = nTenthsOfSeconds / 10
      Dim nAngle As Integer = (Math.Floor(nTenthsOfSeconds / 360) * 360) - nTenthsOfSeconds
      Dim oTransform As New RotateTransform(nAngle, imgRotate.Width / 2, imgRotate.Height / 2)
      imgRotate.RenderTransform = oTransform
    End If

  End Sub

  ''' <summary>
  ''' Mouse handler that only raises CancelProcess for the worker on Yes. The window stays open
  ''' until StopSyncProcess is set.
  ''' </summary>
  Private Sub AskToKill(sender As Object, e As Input.MouseButtonEventArgs)
    Dim aButtons As New List(Of String)
    aButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
    aButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
    Dim nResponse As Integer = Globals.ShowMessage(Nothing, ResCode.GetResourceString("FileSharingSyncCancel"), ResCode.GetResourceString("FileSharingSyncHeader"), MessageDialog.IconType.Question, aButtons, Nothing, 2)
    If nResponse = 1 Then
      FileSyncParametersPrivate(mnCallingThreadID).CancelProcess = True
    End If
  End Sub


#End Region

End Class

''' <summary>
''' A field bag with one instance per dictionary entry, written and read by both the worker and the
''' UI thread.
''' </summary>
Public Class FileShareSyncParameters
  'These are allocated per thread
  Public oWindow As FileShareSyncWindow
  Public oCurrentMatter As CurrentMatter
  ''' <summary>
  ''' When true, the next timer tick runs the closing sequence.
  ''' </summary>
  Public StopSyncProcess As Boolean = False
  ''' <summary>
  ''' Set by AskToKill on Yes and cleared by ShowSyncProcess.
  ''' </summary>
  Public CancelProcess As Boolean = False

  Public msActivity As String
  Public msFolderName As String
  Public msFileName As String
  Public mnFolderCount As Integer
  Public mnFolderItem As Integer
  ''' <summary>
  ''' Date.Now.Ticks captured when the window is constructed.
  ''' </summary>
  Public mnStartTicks As Long

  ''' <summary>
  ''' When set at completion, FileSyncErrorText and FileSyncErrorCaption are shown in an OK message
  ''' box.
  ''' </summary>
  Public FileSyncError As Boolean = False
  Public FileSyncErrorText As String
  Public FileSyncErrorCaption As String
  ''' <summary>
  ''' Request flag for the large-file prompt, naming the file in FileSyncLargeFileName. The window
  ''' clears it after writing FileSyncLargeFileContinue.
  ''' </summary>
  Public FileSyncLargeFileUpload As Boolean = False
  Public FileSyncLargeFileName As String = String.Empty
  Public FileSyncLargeFileContinue As Boolean
End Class

#End Region
