' Queues document launches: each request checks the file out, then wraps a worker thread for it in
' an entry on a shared list, and a short one-shot timer starts queued workers. LaunchDocument
' fills the list and StartNextLaunchThread arms the timer, whose handler starts one waiting worker
' or clears the list when none is left. SimpleLaunch bypasses the queue and opens a file through
' the shell, except PDFs while Adobe protected mode is on.
Imports System.IO
Imports System.Collections.Generic
Imports System.Xml.Serialization
Imports System.Windows.Threading
Imports KHDTSearchS
Imports KHSkins
Imports System.Windows
Imports DevExpress.Data
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid

Partial Public Class Globals
    ''' <summary>
    ''' Entries stay listed after their thread ends, until a tick finds none unstarted and replaces
    ''' the list.
    ''' </summary>
    Private Shared moLaunchThreads As List(Of KHLaunchThread) 'Used to track threads currently running to launch a document
    ''' <summary>
    ''' Lives only from StartNextLaunchThread to the next tick, which disposes it, so it fires once
    ''' per arming.
    ''' </summary>
    Private Shared WithEvents mtStartNextLaunchThread As System.Windows.Forms.Timer

#Region " Overloads LaunchDocument "
    Public Shared Sub LaunchDocument(ByVal sFile As String, ByVal sDocMatter As String, ByVal oOwner As Window, ByVal bRecalculate As Boolean, ByVal bBringToFore As Boolean)
        Dim sOldFile As String
        Dim bNewLaunchList As Boolean = False
        If moLaunchThreads Is Nothing Then
            moLaunchThreads = New List(Of KHLaunchThread)
            bNewLaunchList = True
        End If
        ' Checkouts are reviewed only when nothing is queued, e.g. on the first call or after a
        ' reset.
        If moLaunchThreads.Count = 0 Then bNewLaunchList = True
        If bNewLaunchList Then
            KHNetworkSecurity.NetworkSecurity.ReviewCheckouts(CurrentUser.msCurrentHandler)
        End If
        Dim iCheckesIn As Integer = 0
        Dim iSkippedCheckesIn As Integer = 0
        sOldFile = sFile
        ' An empty result means checkout was refused; the path before checkout still reaches the
        ' worker as sOldFile.
        sFile = KHNetworkSecurity.NetworkSecurity.FileCheckout(sFile, oOwner, CurrentUser.msCurrentHandler, iCheckesIn, iSkippedCheckesIn)
        If String.IsNullOrEmpty(sFile) Then 'Not checked out
            dGenerateOrLaunchFinished = DateTime.Now
            Exit Sub
        End If
        Dim oThread As KHLaunchThread
        Dim oWorker As System.Threading.Thread
        If Not moLaunchThreads Is Nothing Then
            ' Compared with the checked-out path, so a repeat request for a file still listed is
            ' dropped.
            For Each oThread In moLaunchThreads
                If oThread.sFile = sFile Then
                    'Already processing a launch for this file
                    Exit Sub
                End If
            Next
        End If

        '20150716 - Added option to use a separate thread to launch certain file types
        oWorker = New System.Threading.Thread(Sub()
                                                  LaunchDocumentThread(sFile, sDocMatter, oOwner, 0, 0, sOldFile, bRecalculate, bBringToFore)
                                              End Sub)
        oThread = New KHLaunchThread
        oThread.oThread = oWorker
        oThread.sFile = sFile
        ' Apartment state must be set before Start; the thread stays Unstarted until a tick picks
        ' it.
        oWorker.SetApartmentState(System.Threading.ApartmentState.STA)
        moLaunchThreads.Add(oThread)
        StartNextLaunchThread()

    End Sub

    Private Shared Sub mtStartNextLaunchThread_Tick(sender As Object, e As EventArgs) Handles mtStartNextLaunchThread.Tick
        If mtStartNextLaunchThread IsNot Nothing Then
            Try
                mtStartNextLaunchThread.Stop()
            Catch
            End Try
            Try
                mtStartNextLaunchThread.Dispose()
            Catch
            End Try
            mtStartNextLaunchThread = Nothing
        End If
        If moLaunchThreads Is Nothing Then
            moLaunchThreads = New List(Of KHLaunchThread)
        End If
        Dim bStarted As Boolean = False
        ' Starts only the first Unstarted entry in list order, then leaves; later entries wait for
        ' another arming.
        For Each oLaunch As KHLaunchThread In moLaunchThreads
            If oLaunch.oThread.ThreadState = System.Threading.ThreadState.Unstarted Then
                oLaunch.oThread.Start()
                bStarted = True
                Exit Sub
            End If
        Next
        ' Reached only when every entry has already been started, so the spent list is discarded.
        If Not bStarted Then
            moLaunchThreads = New List(Of KHLaunchThread)
        End If
    End Sub

    Public Shared Sub StartNextLaunchThread()
        ' A request while a timer is pending joins that tick instead of creating a second timer.
        If mtStartNextLaunchThread Is Nothing Then
            mtStartNextLaunchThread = New System.Windows.Forms.Timer
            mtStartNextLaunchThread.Interval = 100
            mtStartNextLaunchThread.Start()
        End If
    End Sub

    Public Shared Sub SimpleLaunch(oOwner As Window, sFile As String)
        Dim sExt As String = String.Empty
        Dim bLaunch As Boolean = True
        Try
            ' If GetExtension throws, sExt stays empty and the file is still launched.
            sExt = System.IO.Path.GetExtension(sFile).ToLower
        Catch
        End Try
        If sExt = ".pdf" AndAlso AdobeProtectedMode Then
            bLaunch = False
            Dim msgBoxOption As New List(Of String)
            msgBoxOption.Add(KHSkin.GetResourceString("OkButton"))
            ' Invoke blocks until the message has been shown on the UI thread, so this can run
            ' from a worker thread.
            Application.Current.Dispatcher.Invoke(Sub()
                                                      ShowMessage(oOwner, "You are about to open a PDF file with Adobe Protected view mode turned on (an option under View/Preferences), When in this mode, the PDF file cannot be saved locally and cannot be viewed in the document pane on Librarian. Turn off protected view if you wish to save or view the document in Librarian.", "", MessageDialog.IconType.Information, msgBoxOption, Nothing, 1)
                                                  End Sub, DispatcherPriority.Render)
        End If
        If bLaunch Then
            System.Diagnostics.Process.Start(sFile)
        End If
    End Sub


#End Region


End Class
