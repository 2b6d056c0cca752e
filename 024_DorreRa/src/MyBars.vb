' Five WPF bar user controls that work as a two-level tree. CenterRightBar and CenterTopBar are
' containers: on RefreshDataContext each forwards the refresh to every child in gBar that
' implements ICenterBar, applies the current user's access to itself, and then shows or hides its
' child bars from the skin's view flags. The leaf bars apply user access, and some buttons change
' the hosting DatabaseWindow's bar settings and then save its window state. TopBarAccounts sizes
' and fills a handler lookup from the app skin. It restores the handler last chosen for the active
' bottom-menu view from shared fields, which SaveCurrentHandler writes.
Imports System.Windows.Automation.Peers
Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' Interaction logic for CenterRightBar.xaml
''' </summary>
Partial Public Class CenterRightBar
    Inherits UserControl
    Implements IMainBar

    ''' <summary>
    ''' Order matters here: children refresh first, then access is applied to this bar, and only
    ''' then is child visibility synced to the skin flags.
    ''' </summary>
    Public Sub RefreshDataContext() Implements IMainBar.RefreshDataContext
        'Refresh any child user controls
        Dim oCntrlCenterBar As ICenterBar
        For Each oCntrl As Object In gBar.Children
            ' TryCast gives Nothing for children that do not implement ICenterBar, so plain
            ' elements placed in gBar are skipped rather than failing.
            oCntrlCenterBar = TryCast(oCntrl, ICenterBar)
            If oCntrlCenterBar IsNot Nothing Then
                oCntrlCenterBar.RefreshDataContext()
            End If
        Next
        'This menu is enabled according to what the user is allowed to do
        CurrentUser.SetControlAccess(Me)
        ' The Visibility is written only when the skin's value differs from the current one, so
        ' repeated refreshes leave an unchanged bar alone.
        If Me.ctrRightBarBlank.Visibility <> KHSkins.KHSkin.IsBlankView Then
            Me.ctrRightBarBlank.Visibility = KHSkins.KHSkin.IsBlankView
        End If
    End Sub
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

End Class

''' <summary>
''' Interaction logic for RightBarBlank.xaml
''' </summary>
Partial Public Class RightBarBlank
    Inherits UserControl
    Implements ICenterBar

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub RefreshDataContext() Implements ICenterBar.RefreshDataContext
        'This menu is enabled according to what the user is allowed to do
        CurrentUser.SetControlAccess(Me)
    End Sub

    Private Sub Button_Click_3(sender As Object, e As RoutedEventArgs)
        ' The handler expects the bar to be hosted inside a DatabaseWindow, because it reaches
        ' that window's oWindowBarHandler.
        Dim o As DatabaseWindow = Window.GetWindow(Me)
        ' Hides the right bar. SaveWindowState runs after the change so the stored state includes
        ' it.
        o.oWindowBarHandler.RightBarVisible = False
        o.SaveWindowState()
    End Sub

    Private Sub Button_Click_9(sender As Object, e As RoutedEventArgs)
        Dim o As DatabaseWindow = Window.GetWindow(Me)
        ' Each click flips the resizable setting, so two clicks return it to where it started. The
        ' result is saved straight away.
        o.oWindowBarHandler.RightBarResizable = Not o.oWindowBarHandler.RightBarResizable
        o.SaveWindowState()
    End Sub
End Class

''' <summary>
''' Interaction logic for CenterTopBar.xaml
''' </summary>
Partial Public Class CenterTopBar
    Inherits UserControl
    Implements IMainBar

    ''' <summary>
    ''' The same refresh pattern as CenterRightBar, but four child bars are each shown or hidden by
    ''' their own skin flag. Which of them end up visible depends entirely on those flags.
    ''' </summary>
    Public Sub RefreshDataContext() Implements IMainBar.RefreshDataContext
        'Refresh any child user controls
        Dim oCntrlCenterBar As ICenterBar
        For Each oCntrl As Object In gBar.Children
            oCntrlCenterBar = TryCast(oCntrl, ICenterBar)
            If oCntrlCenterBar IsNot Nothing Then
                oCntrlCenterBar.RefreshDataContext()
            End If
        Next
        'This menu is enabled according to what the user is allowed to do
        CurrentUser.SetControlAccess(Me)

        If Me.ctrTopBarClientCase.Visibility <> KHSkins.KHSkin.IsClientCaseSuite Then
            Me.ctrTopBarClientCase.Visibility = KHSkins.KHSkin.IsClientCaseSuite
        End If

        If Me.ctrTopBarTasksMain.Visibility <> KHSkins.KHSkin.IsTasksMainView Then
            Me.ctrTopBarTasksMain.Visibility = KHSkins.KHSkin.IsTasksMainView
        End If


        If Me.ctrTopBarBlank.Visibility <> KHSkins.KHSkin.IsBlankView Then
            Me.ctrTopBarBlank.Visibility = KHSkins.KHSkin.IsBlankView
        End If

        If Me.ctrTopBarAccounts.Visibility <> KHSkins.KHSkin.IsAccountsSuite Then
            Me.ctrTopBarAccounts.Visibility = KHSkins.KHSkin.IsAccountsSuite
        End If
    End Sub
    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

End Class

''' <summary>
''' Interaction logic for TopBarAccounts.xaml
''' </summary>
Partial Public Class TopBarAccounts
    Inherits UserControl
    Implements ICenterBar, IDisposable

    ''' <summary>
    ''' Shared across every TopBarAccounts instance, these hold the last handler chosen for the
    ''' "SearchOpenBills" view and for any other view. They start empty, so the first refresh falls
    ''' back to the current user's handler.
    ''' </summary>
    Private Shared msLastSelectedBillsHandler As String = String.Empty
    Private Shared msLastSelectedChequesHandler As String = String.Empty

    ''' <summary>
    ''' Set True while RefreshDataContext configures the lookup and back to False at its end. It is
    ''' exposed read-only through Loading.
    ''' </summary>
    Private Property mbLoading As Boolean

    Public ReadOnly Property Loading() As Boolean
        Get
            Return mbLoading
        End Get
    End Property

    Public Sub RefreshDataContext() Implements ICenterBar.RefreshDataContext
        'This is virtually always enabled (unless no user being seen)
        CurrentUser.SetControlAccess(Me)
        ' These defaults apply when no AppSkin is found in the application resources under
        ' "MyAppSkin".
        Dim iDefaultComboBoxWidth As Integer = 500
        Dim iDefaultComboBoxHeight As Integer = 24
        Dim oAppSkin As KHSkins.AppSkin = Nothing
        If System.Windows.Application.Current IsNot Nothing AndAlso _
            System.Windows.Application.Current.Resources IsNot Nothing AndAlso _
            System.Windows.Application.Current.Resources.Contains("MyAppSkin") Then
            ' A failed lookup or cast leaves oAppSkin as Nothing, so the 500 by 24 defaults are
            ' kept.
            Try
                oAppSkin = TryCast(System.Windows.Application.Current.Resources("MyAppSkin"), KHSkins.AppSkin)
            Catch
                'Ignore - use default
            End Try
        End If
        If oAppSkin IsNot Nothing Then
            iDefaultComboBoxHeight = oAppSkin.DefaultTextBoxHeight
            ' SizeFactor is treated as a percentage: a factor of 80 gives 500 * 80 / 100 = 400.
            ' Midpoints round away from zero.
            iDefaultComboBoxWidth = Math.Round(iDefaultComboBoxWidth * oAppSkin.SizeFactor / 100, 0, MidpointRounding.AwayFromZero) 'Scale down if required
        End If
        leHandler.Width = iDefaultComboBoxWidth
        leHandler.Height = iDefaultComboBoxHeight
        ' Size is applied even when hidden, but the list work only happens for a visible bar whose
        ' user has a current handler.
        If Me.Visibility = Windows.Visibility.Visible Then
            If Not String.IsNullOrEmpty(CurrentUser.msCurrentHandler) Then
                mbLoading = True

                ' The handler list is fetched only once and then reused on later refreshes.
                ' Dispose clears it.
                If leHandler.ItemsSource Is Nothing Then
                    leHandler.ItemsSource = HandlerListItem.GetActiveHandlersWithAllOption(False)
                End If
                ' Column headers are relabelled with the configured fee-earner and partner labels,
                ' and only when those columns exist.
                If leHandler IsNot Nothing AndAlso leHandler.gList IsNot Nothing AndAlso _
                    leHandler.gList.Columns IsNot Nothing Then
                    If CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn)).GetColumnByName("IsFeeEarner") IsNot Nothing Then
                        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn)).GetColumnByName("IsFeeEarner").Header = "Is " & KHCommonControls.SharedProc.FeeEarnerLabel
                    End If
                    If CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn)).GetColumnByName("IsPartner") IsNot Nothing Then
                        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn)).GetColumnByName("IsPartner").Header = "Is " & Globals.PartnerLabel
                    End If
                End If

                leHandler.DisplayMember = "Name"
                leHandler.ValueMember = "Code"
                ' Picks the remembered handler for the active bottom-menu view. Both branches
                ' leave EditValue equal to the remembered value; the inner comparison only skips
                ' the write when it already matches.
                If Globals.oMainWindow.MainBottomMenu.msCurrentActive = "SearchOpenBills" Then
                    If String.IsNullOrEmpty(leHandler.EditValue) Then
                        leHandler.EditValue = msLastSelectedBillsHandler
                    Else
                        If leHandler.EditValue <> msLastSelectedBillsHandler Then
                            leHandler.EditValue = msLastSelectedBillsHandler
                        End If
                    End If
                Else
                    If String.IsNullOrEmpty(leHandler.EditValue) Then
                        leHandler.EditValue = msLastSelectedChequesHandler
                    Else
                        If leHandler.EditValue <> msLastSelectedChequesHandler Then
                            leHandler.EditValue = msLastSelectedChequesHandler
                        End If
                    End If
                End If
                ' If the remembered value was empty, e.g. a first visit with the current handler
                ' "ABC", EditValue goes from empty to "ABC" here.
                If String.IsNullOrEmpty(leHandler.EditValue) Then
                    leHandler.EditValue = CurrentUser.msCurrentHandler
                End If
                ' This is the same fixed layout that leHandler_ResetColumns applies: Code at width
                ' 100 and Name at width 200 are shown, and every other listed column is hidden.
                ' These lines index the columns by name, so the named columns must exist.
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Code").Width = 100
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Code").Visible = True
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Name").Width = 200
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Name").Visible = True
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Team").Visible = False
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("ExchangeAlias").Visible = False
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Retired").Visible = False
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("IsTeamCode").Visible = False
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Branch").Visible = False
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Nominal").Visible = False
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("TeamName").Visible = False
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Email").Visible = False
                CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("BitWiseID").Visible = False
                leHandler.gListView.AutoWidth = True
                mbLoading = False
            End If
        End If
    End Sub

#Region "IDisposable Support"
    ''' <summary>
    ''' Set after the first Dispose call, so later calls do nothing more than set it again.
    ''' </summary>
    Private disposedValue As Boolean ' To detect redundant calls

    ' IDisposable
    Protected Overridable Sub Dispose(disposing As Boolean)
        ' ItemsSource is only cleared on an explicit Dispose (disposing True) and only the first
        ' time. This also means the next RefreshDataContext would load the handler list again.
        If Not Me.disposedValue Then
            If disposing Then
                leHandler.ItemsSource = Nothing
            End If
        End If
        Me.disposedValue = True
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        ' Do not change this code.  Put cleanup code in Dispose(disposing As Boolean) above.
        Dispose(True)
        GC.SuppressFinalize(Me)
    End Sub
#End Region

    ''' <summary>
    ''' Runs whenever the lookup raises ResetColumns and restores the fixed column layout. Turning
    ''' off auto-generation stops the grid from creating columns beyond that set.
    ''' </summary>
    Private Sub leHandler_ResetColumns() Handles leHandler.ResetColumns
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Code").Width = 100
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Code").Visible = True
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Name").Width = 200
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Name").Visible = True
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Team").Visible = False
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("ExchangeAlias").Visible = False
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Retired").Visible = False
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("IsTeamCode").Visible = False
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Branch").Visible = False
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Nominal").Visible = False
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("TeamName").Visible = False
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("Email").Visible = False
        CType(leHandler.gList.Columns, DevExpress.Xpf.Grid.ColumnCollectionBase(Of DevExpress.Xpf.Grid.GridColumn))("BitWiseID").Visible = False
        leHandler.gList.AutoGenerateColumns = DevExpress.Xpf.Grid.AutoGenerateColumnsMode.None
        leHandler.gListView.AutoWidth = True
    End Sub

    ''' <summary>
    ''' sFor uses the same "SearchOpenBills" key that RefreshDataContext checks against
    ''' MainBottomMenu.msCurrentActive. Any other value, including empty, is stored in the cheques
    ''' slot that the other views read.
    ''' </summary>
    Public Sub SaveCurrentHandler(sFor As String)
        If sFor = "SearchOpenBills" Then
            msLastSelectedBillsHandler = leHandler.EditValue
        Else
            msLastSelectedChequesHandler = leHandler.EditValue
        End If
    End Sub

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub
End Class

''' <summary>
''' Interaction logic for TopBarBlank.xaml
''' </summary>
Partial Public Class TopBarBlank
    Inherits UserControl
    Implements ICenterBar

    Public Sub New()
        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
    End Sub

    Public Sub RefreshDataContext() Implements ICenterBar.RefreshDataContext
        'This menu is enabled according to what the user is allowed to do
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' This button and Button_Click_7 both only save the hosting DatabaseWindow's state. The
    ''' explicit CType fails if the host is not a DatabaseWindow.
    ''' </summary>
    Private Sub Button_Click_1(sender As Object, e As RoutedEventArgs)
        Dim oMainWindow As DatabaseWindow = CType(Window.GetWindow(Me), DatabaseWindow)
        oMainWindow.SaveWindowState()
    End Sub
    Private Sub Button_Click_7(sender As Object, e As RoutedEventArgs)
        Dim oMainWindow As DatabaseWindow = CType(Window.GetWindow(Me), DatabaseWindow)
        oMainWindow.SaveWindowState()
    End Sub
End Class
