' Shared helpers on Globals for four jobs: stopping the preview grab on every page hosted in the
' main centre area, choosing and saving a label printer, showing the modal matter picker, and
' shutting down scan capture windows. The matter search overloads call
' oMainWindow.KillMyTimers(True) before opening MatterSelectDialog. They then read Cancelled and
' the selected entry before disposing the dialog. CloseScanCaptures first tears down the instance
' held in RibbonBarHome.goScanCaptureMain and clears that field. It then sweeps the application's
' open windows for any further ScanCapture windows.
Imports DevExpress.Xpf.Docking
Imports System.Windows.Threading
Imports DevExpress.Xpf.Core
Imports DevExpress.Xpf.Docking.Base
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Editors.Helpers
Imports DevExpress.XtraPrinting.Native
Imports System.Windows.Forms
Imports KHDestroyMatter
Partial Public Class Globals

    ''' <summary>
    ''' Walks every child of gCenterPage and calls StopGrabbing on the preview control of each page
    ''' type that owns one. Every step is wrapped in an empty Try/Catch, so a failing page never
    ''' ends the loop.
    ''' </summary>
    Public Shared Sub StopGrabbing()
        Dim oContainer As Object
        Dim oTarget As KHPreviewControl.PreviewControl
        For Each oContainer In oMainWindow.MainCenterForm.gCenterPage.Children
            ' Reset for each child so that a preview found for the previous child is never stopped
            ' again here.
            oTarget = Nothing


            Try
                Dim goPage As CaseDiaryPage = TryCast(oContainer, CaseDiaryPage)
                If goPage IsNot Nothing Then
                    oTarget = goPage.pvPreview
                    ' After a successful stop, oTarget is cleared, so the fallback chain below
                    ' still runs for this child. If StopGrabbing throws, oTarget stays set, the
                    ' chain is skipped, and the call at the bottom retries that same preview once.
                    oTarget.StopGrabbing()
                    oTarget = Nothing
                End If
            Catch
            End Try

            Try
                Dim goPage As CaseDocumentsPage = TryCast(oContainer, CaseDocumentsPage)
                If goPage IsNot Nothing Then
                    oTarget = goPage.pvPreview
                    oTarget.StopGrabbing()
                    oTarget = Nothing
                End If
            Catch
            End Try

            Try
                Dim goPage As TasksMain = TryCast(oContainer, TasksMain)
                If goPage IsNot Nothing Then
                    oTarget = goPage.pvPreview
                    oTarget.StopGrabbing()
                    oTarget = Nothing
                End If
            Catch
            End Try


            ' The chain picks the first match only; each later type is tested only while no
            ' preview has been found yet.
            If oTarget Is Nothing Then
                Try
                    Dim goPage As CaseDocumentsPage = TryCast(oContainer, CaseDocumentsPage)
                    If goPage IsNot Nothing Then
                        oTarget = goPage.pvPreview
                    End If
                Catch
                End Try
            End If
            If oTarget Is Nothing Then
                Try
                    Dim goPage As CaseDocumentsBriefPage = TryCast(oContainer, CaseDocumentsBriefPage)
                    If goPage IsNot Nothing Then
                        oTarget = goPage.pvPreview
                    End If
                Catch
                End Try
            End If
            If oTarget Is Nothing Then
                Try
                    Dim goPage As DocumentSearchResultsPage = TryCast(oContainer, DocumentSearchResultsPage)
                    If goPage IsNot Nothing Then
                        oTarget = goPage.pvPreview
                    End If
                Catch
                End Try
            End If
            If oTarget Is Nothing Then
                Try
                    Dim goPage As UndertakingsPage = TryCast(oContainer, UndertakingsPage)
                    If goPage IsNot Nothing Then
                        oTarget = goPage.pvPreview
                    End If
                Catch
                End Try
            End If
            If oTarget Is Nothing Then
                Try
                    Dim goPage As TemplateLibraryPage = TryCast(oContainer, TemplateLibraryPage)
                    If goPage IsNot Nothing Then
                        oTarget = goPage.pvPreview
                    End If
                Catch
                End Try
            End If
            If oTarget Is Nothing Then
                Try
                    ' KnowYourClientTab exposes its preview as pvaPreview rather than pvPreview.
                    Dim goKYC As KnowYourClientTab = TryCast(oContainer, KnowYourClientTab)
                    If goKYC IsNot Nothing Then
                        oTarget = goKYC.pvaPreview
                    End If
                Catch
                End Try
            End If
            ' This is the single stop call for previews found by the chain; its exceptions are
            ' ignored like the rest.
            If oTarget IsNot Nothing Then
                Try
                    oTarget.StopGrabbing()
                Catch
                End Try
            End If
        Next
    End Sub

    ''' <summary>
    ''' Opens the Windows Forms print dialog with the last saved printer preselected, and stores the
    ''' chosen printer name in user settings only when the user confirms.
    ''' </summary>
    Public Shared Sub SetupLabelPrinter()
        Dim printDialog1 As New System.Windows.Forms.PrintDialog()
        Dim oTempPrinter As String = String.Empty
        ' If the setting cannot be read, oTempPrinter stays empty and the dialog opens on its
        ' default printer.
        Try
            oTempPrinter = My.Settings.PrinterName
        Catch
        End Try
        If String.IsNullOrEmpty(oTempPrinter) = False Then
            Try
                ' An exception while preselecting the saved name is ignored, so the dialog still
                ' opens.
                printDialog1.PrinterSettings.PrinterName = oTempPrinter
            Catch
            End Try

        End If
        ' On Cancel the settings are left as they were.
        If printDialog1.ShowDialog() <> System.Windows.Forms.DialogResult.OK Then Exit Sub
        oTempPrinter = printDialog1.PrinterSettings.PrinterName.ToString

        ' Save persists the name; without it the choice would only last for the current session.
        My.Settings.PrinterName = oTempPrinter
        My.Settings.Save()


    End Sub

    ''' <summary>
    ''' Shows MatterSelectDialog modally over oOwner and writes the chosen matter code into sMatter.
    ''' When bOpenOnly is True the open/closed filter options are hidden.
    ''' </summary>
    Public Shared Sub DoMatterSearch(oOwner As Windows.Window, ByRef sMatter As String, bOpenOnly As Boolean)
        ' Timers are stopped before the modal dialog is shown.
        oMainWindow.KillMyTimers(True)

        Dim bCancel As Boolean
        Dim oSelected As KHWPFMatSearch.MatterListEntry = Nothing
        Dim ofrm As New MatterSelectDialog
        If bOpenOnly = True Then
            ofrm.ShowOpenClosedOptions = False
        Else
            ofrm.ShowOpenClosedOptions = True
        End If

        ofrm.Owner = oOwner

        ofrm.ShowDialog()
        bCancel = ofrm.Cancelled
        If bCancel = False Then
            ' The selected entry is read before Dispose, because the dialog is no longer used
            ' after that.
            oSelected = ofrm.oSelectedItem
        End If
        ofrm.Dispose()
        ofrm = Nothing
        ' On cancel, sMatter keeps whatever value the caller passed in.
        If bCancel = True Then Exit Sub
        sMatter = oSelected.Matter
    End Sub
    ''' <summary>
    ''' Passing False means the open/closed options are shown.
    ''' </summary>
    Public Shared Sub DoMatterSearch(oOwner As Windows.Window, ByRef sMatter As String)
        DoMatterSearch(oOwner, sMatter, False)
    End Sub
    ''' <summary>
    ''' Same dialog, but returns the whole MatterListEntry. Unlike the string overload, a cancel
    ''' overwrites the caller's variable with Nothing, so callers test for Nothing.
    ''' ShowOpenClosedOptions is left at the dialog's own default.
    ''' </summary>
    Public Shared Sub DoMatterSearch(oOwner As Windows.Window, ByRef oSelectedItem As KHWPFMatSearch.MatterListEntry)
        oMainWindow.KillMyTimers(True)

        Dim bCancel As Boolean
        Dim oSelected As KHWPFMatSearch.MatterListEntry = Nothing
        Dim ofrm As New MatterSelectDialog
        ofrm.Owner = oOwner

        ofrm.ShowDialog()
        bCancel = ofrm.Cancelled
        If bCancel = False Then
            oSelected = ofrm.oSelectedItem
        End If
        ofrm.Dispose()
        ofrm = Nothing
        If bCancel = True Then
            oSelectedItem = Nothing
        Else
            oSelectedItem = oSelected
        End If
    End Sub
    Public shared Sub CloseScanCaptures()
        ' Close current scan capture windows (and dispose of them).

        ' If scan capture window object is already created, close it: 
        If RibbonBarHome.goScanCaptureMain IsNot Nothing Then
            ' 1. Trap errors if already destroyed:
            Try
                ' 2. We remove a given subscription to an event from a particular handler:
                RemoveHandler RibbonBarHome.goScanCaptureMain.RaiseOnScanCaptureWindowCloseEvent, AddressOf RibbonBarHome.ScanCaptureWindow_Closed
            Catch
            End Try
            
            ' 3. Close window:
            Try
                ' The cast to Window gives access to the WPF Close; Dispose is then called
                ' separately on the ScanCapture object.
                DirectCast(RibbonBarHome.goScanCaptureMain, System.Windows.Window).Close()
            Catch

            End Try
            
            ' 4. Dispose of window:
            Try
                ' A Dispose failure is swallowed so the field is still cleared below.
                RibbonBarHome.goScanCaptureMain.Dispose
            Catch

            End Try
            
            ' 5. Set object to Nothing:
            RibbonBarHome.goScanCaptureMain = Nothing
        End If
        
        ' Dispose of all other current secondary instances of scan capture windows:
        
        ' 1. Get a list of all Scan Capture windows:
        Dim lstScanCapture As new List(Of ScanCapture.MainWindow)

        ' Application.Current is Nothing when no WPF Application object exists; the sweep is then
        ' skipped and only the primary instance above is handled.
        If System.Windows.Application.Current IsNot nothing AndAlso System.Windows.Application.Current.Windows IsNot nothing Then
            ' 2. Add all scan capture windows to the list:
            For Each obj In System.Windows.Application.Current.Windows
                ' Get the actual object as a secondary scan capture window (may not work).
                Dim SCWindow As ScanCapture.MainWindow = Nothing
                Try
                    ' TryCast yields Nothing for any window of another type, so those windows are
                    ' simply not added.
                    SCWindow = TryCast(obj, ScanCapture.MainWindow)  
                Catch

                End Try

                ' Add secondary scan capture window to the list (closing and disposing is done after and out of the scope of this enumeration):
                If SCWindow IsNot Nothing Then lstScanCapture.Add(SCWindow)
            Next
        End If


        ' 3. Use the above listed Scan Capture Windows to close and dispose of everything:
        For Each obj As ScanCapture.MainWindow In lstScanCapture
            ' 1. Trap errors if already destroyed:
            Try
                ' 2. We remove a given subscription to an event from a particular handler:
                RemoveHandler obj.RaiseOnScanCaptureWindowCloseEvent, AddressOf RibbonBarHome.ScanCaptureWindow_Closed
            Catch
            End Try
            
            ' 3. Close window:
            Try
                ' Each window gets its own Try blocks, so a failure on one still lets the
                ' remaining windows be closed and disposed.
                DirectCast(obj, System.Windows.Window).Close()
            Catch

            End Try
            
            ' 4. Dispose of window:
            Try
                obj.Dispose
            Catch

            End Try
        Next
        
        ' 4. Get rid of list:
        lstScanCapture = Nothing   
    End Sub
End Class
