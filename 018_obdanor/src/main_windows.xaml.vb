' Hosts the reporting screens in a WPF window. A constructor chooses which report_tree goes into
' dock_page, and the tile click handlers swap dock_page's content for other screens. The first
' constructor records its tree in mcLoadedControls, so closing the window removes and disposes it
' through Dispose(Boolean). Whether the report menu starts docked is read from a per-user setting
' keyed by KHFUsercode. That setting is written back whenever the dock window is docked or hidden.
Imports System
Imports System.Data
Imports Microsoft
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Media
Imports EvlavelData
Imports DevExpress.Xpf.Docking.Base
Imports DevExpress.Xpf.Docking


''' <summary>
''' Interaction logic for main_windows.xaml
''' </summary>
Partial Public Class main_windows
    Implements IDisposable
    ''' <summary>
    ''' Turns hex colour strings into brushes for the tile backgrounds.
    ''' </summary>
    Dim bc As New BrushConverter()
    Dim dt As New DataTable
    Dim obj As New ErrorLog
    ''' <summary>
    ''' Controls this window owns; Dispose(Boolean) removes each IDisposable one from dock_page and
    ''' disposes it.
    ''' </summary>
    Dim mcLoadedControls As New List(Of UIElement)
    Private disposedValue As Boolean

    ''' <summary>
    ''' ReportType selects the screen. UR, BR, SR and PR each hide the dock menu and load a
    ''' report_tree of that type with a matching title. Any other value, including the default empty
    ''' string, loads the setup tree with IsSupervisor forced to True and may dock the menu.
    ''' Exceptions go to obj.LogError instead of escaping.
    ''' </summary>
    Sub New(Optional ByVal ReportType As String = "", Optional ByVal usercode As String = "", Optional ByVal IsSupervisor As Boolean = True)
        Try
            InitializeComponent()
            ' Publishes this window through the shared field, so kh_report.omain points to the
            ' most recently built window.
            kh_report.omain = Me
            ' An empty usercode keeps whatever KHFUsercode already holds; the default branch and
            ' the dock handler both read that value, so it must be set before them.
            If usercode <> "" Then
                ReportModule.KHFUsercode = usercode
            End If
            Select Case ReportType
                Case ("UR")
                    Me.DockMenu.Visibility = Visibility.Hidden
                    Dim main_windows As New report_tree("UR", usercode, IsSupervisor)
                    Try
                        ' Tracking the tree lets Dispose(Boolean) dispose it on close; if this
                        ' fails the constructor returns without showing anything.
                        mcLoadedControls.Add(main_windows)
                    Catch ex As Exception
                        main_windows = Nothing
                        Return
                    End Try
                    dock_page.Children.Clear()

                    dock_page.Children.Add(main_windows)
                    Me.Title = "User Reports"
                    main_windows.Dispose()
                Case ("BR")
                    Me.DockMenu.Visibility = Visibility.Hidden
                    Dim main_windows As New report_tree("BR", usercode, IsSupervisor)
                    Try
                        mcLoadedControls.Add(main_windows)
                    Catch ex As Exception
                        main_windows = Nothing
                        Return
                    End Try
                    dock_page.Children.Clear()

                    dock_page.Children.Add(main_windows)
                    Me.Title = "Billing Reports"
                    main_windows.Dispose()
                Case ("SR")
                    Me.DockMenu.Visibility = Visibility.Hidden
                    Dim main_windows As New report_tree("SR", usercode, IsSupervisor)
                    Try
                        mcLoadedControls.Add(main_windows)
                    Catch ex As Exception
                        main_windows = Nothing
                        Return
                    End Try
                    dock_page.Children.Clear()

                    dock_page.Children.Add(main_windows)
                    Me.Title = "System Reports"
                    main_windows.Dispose()
                Case ("PR")
                    Me.DockMenu.Visibility = Visibility.Hidden
                    Dim main_windows As New report_tree("PR", usercode, IsSupervisor)
                    Try
                        mcLoadedControls.Add(main_windows)
                    Catch ex As Exception
                        main_windows = Nothing
                        Return
                    End Try
                    dock_page.Children.Clear()

                    dock_page.Children.Add(main_windows)
                    Me.Title = "Partner Reports"
                    main_windows.Dispose()
                Case Else
                    Dim ksh As New KHData
                    Dim para = {New OleDb.OleDbParameter("@Handler", KHFUsercode),
                                      New OleDb.OleDbParameter("@key", "ReportMenuIsDocked")}

                    ' Convert.ToString yields an empty string for a null result, so a missing
                    ' setting leaves the menu undocked; only the exact text True docks it.
                    Dim ReportMenuIsDocked = Convert.ToString(ksh.ExecuteScalar("Ky_NETGetUserSettings", para, True))
                    If ReportMenuIsDocked = "True" Then
                        DockWindow.DockController.Dock(test)
                    End If

                    Dim main_windows As New report_tree("", usercode, True)
                    Try
                        mcLoadedControls.Add(main_windows)
                    Catch ex As Exception
                        main_windows = Nothing
                        Return
                    End Try
                    dock_page.Children.Clear()

                    dock_page.Children.Add(main_windows)
                    Me.Title = "Reports Setup"
                    main_windows.Dispose()
            End Select

        Catch ex As Exception
            obj.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' This tree is not added to mcLoadedControls, so closing the window does not dispose it
    ''' through Dispose(Boolean).
    ''' </summary>
    Sub New(ByVal dt As Integer)
        InitializeComponent()
        kh_report.omain = Me

        Dim main_windows As New report_tree(dt)
        dock_page.Children.Clear()
        dock_page.Children.Add(main_windows)
        main_windows.Dispose()

    End Sub
    Private Sub report_tree_tile_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

        report_tree_tile.Background = bc.ConvertFrom("#FF9D758C")

        report_tree_tile.Background = bc.ConvertFrom("#FF9D758C")

        Dim main_windows As New report_tree("", "", True)
        dock_page.Children.Clear()

        dock_page.Children.Add(main_windows)
        main_windows.Dispose()
    End Sub

    Private Sub report_detail_tile_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

        report_detail_tile.Background = bc.ConvertFrom("#FFB45A8E")
        report_detail_tile.Background = bc.ConvertFrom("#FF9D758C")


        report_detail_tile.Background = bc.ConvertFrom("#FF9D758C")

        Dim main_windows As New UserControl1(0)
        dock_page.Children.Clear()
        dock_page.Children.Add(main_windows)
        main_windows = Nothing
    End Sub

    Private Sub add_report_tile_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)

        add_report_tile.Background = bc.ConvertFrom("#FFB45A8E")
        add_report_tile.Background = bc.ConvertFrom("#FF9D758C")


        add_report_tile.Background = bc.ConvertFrom("#FF9D758C")

        Dim main_windows As New parameter_add(9999)
        dock_page.Children.Clear()
        dock_page.Children.Add(main_windows)
        main_windows = Nothing
    End Sub

    ''' <summary>
    ''' If building ImportData throws, the exception is logged and dock_page keeps its previous
    ''' content.
    ''' </summary>
    Private Sub import_data_Click_1(ByVal sender As System.Object, ByVal e As System.EventArgs)
        Try
            Dim main_windows As New ImportData()
            dock_page.Children.Clear()
            dock_page.Children.Add(main_windows)
            main_windows = Nothing
        Catch ex As Exception
            obj.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Closing runs the managed cleanup; errors during it are ignored so the window still closes.
    ''' </summary>
    Private Sub main_windows_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing

        Try
            Dispose(True)

        Catch ex As Exception

        End Try
    End Sub

    ''' <summary>
    ''' The loop counts down because items are removed from mcLoadedControls inside it; counting up
    ''' would skip the element after each removal. Controls that are not IDisposable stay in the
    ''' list and on dock_page. disposedValue is set even when disposing is False, so a later call
    ''' with True does nothing.
    ''' </summary>
    Protected Overridable Overloads Sub Dispose(ByVal disposing As Boolean)

        If disposedValue = False Then
            If disposing Then

                'Dispose of managed resources.
                Dim ctrl As UIElement
                For nCtrl As Integer = (mcLoadedControls.Count - 1) To 0 Step -1
                    ctrl = mcLoadedControls(nCtrl)
                    If TypeOf ctrl Is IDisposable Then
                        dock_page.Children.Remove(ctrl)
                        mcLoadedControls.Remove(ctrl)
                        TryCast(ctrl, IDisposable).Dispose()
                        ctrl = Nothing
                    End If
                Next

                bc = Nothing
                dt = Nothing
                obj = Nothing
            End If
        End If
        Me.disposedValue = True

    End Sub
    ''' <summary>
    ''' Runs the managed cleanup, forces a garbage collection, then tells the runtime no finalizer
    ''' call is needed.
    ''' </summary>
    Public Overloads Sub Dispose() Implements IDisposable.Dispose
        Dispose(True)
        GC.Collect()
        GC.SuppressFinalize(Me)
    End Sub

    ''' <summary>
    ''' Persists the menu state for KHFUsercode: Dock stores True and Hide stores False, which the
    ''' constructor's default branch reads next time; other operations store nothing, and database
    ''' errors are ignored.
    ''' </summary>
    Private Sub DockWindow_DockOperationCompleted_1(ByVal sender As System.Object, ByVal e As DevExpress.Xpf.Docking.Base.DockOperationCompletedEventArgs)

        Try
            Dim ksh As New KHData
            Select Case e.DockOperation
                Case DockOperation.Dock
                    Dim para = {New OleDb.OleDbParameter("@Handler", KHFUsercode),
                       New OleDb.OleDbParameter("@key", "ReportMenuIsDocked"),
                       New OleDb.OleDbParameter("@value", "True")}
                    ksh.ExecuteNonQuery("Ky_NETSetUserSettings", para, True)
                Case DockOperation.Hide
                    Dim para = {New OleDb.OleDbParameter("@Handler", KHFUsercode),
                       New OleDb.OleDbParameter("@key", "ReportMenuIsDocked"),
                       New OleDb.OleDbParameter("@value", "False")}
                    ksh.ExecuteNonQuery("Ky_NETSetUserSettings", para, True)
            End Select
        Catch ex As Exception

        End Try
    End Sub
End Class
