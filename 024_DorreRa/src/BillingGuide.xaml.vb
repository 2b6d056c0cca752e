' Provides a billing guide window that moves between three numbered pages by setting PageNumber on
' one BillingGuidePage taken from the window's resources. The constructor loads that object and
' starts it at page 1. The Next, Back and OK buttons and a row double-click in the overview grid
' then switch it between pages 1, 2 and 3. Callers read Cancelled after the window closes to tell
' acceptance from cancellation.
Imports DevExpress.Xpo
Imports EvlavelCOM
Imports DevExpress.Xpf.Printing


Public Class BillingGuideDialog
	Inherits System.Windows.Window
	Implements IDialog
	''' <summary>
	''' Stays Nothing if the resource lookup fails, so every page change checks it first and the
	''' buttons then do nothing.
	''' </summary>
	Private oPage As BillingGuidePage = Nothing


	'*************************************************************************************************************************************
	'*************************************************************************************************************************************
	'*************************************************************************************************************************************
	'*************************************************************************************************************************************
	'***** Standard Dialog code
#Region "Standard Dialog"
	Private _Cancelled As Boolean

	Public Property Cancelled() As Boolean Implements IDialog.Cancelled
		Get
			Return _Cancelled
		End Get
		Set(ByVal value As Boolean)
			_Cancelled = value
		End Set
	End Property

	''' <summary>
	''' Cancelled is set before Close so a caller reading it after the window closes sees the final
	''' outcome.
	''' </summary>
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
	Public Sub AfterLoad() Implements IDialog.AfterLoad
	End Sub


#End Region
	'*************************************************************************************************************************************
	'*************************************************************************************************************************************
	'*************************************************************************************************************************************
	'*************************************************************************************************************************************

	Public Sub New()
		MyBase.New()
		InitializeComponent()
		Try
			' Any exception from the lookup, such as a missing key, is swallowed so the window
			' still opens, only without page switching.
			oPage = TryCast(MyBase.FindResource("oBGPage"), BillingGuidePage)
		Catch ex As Exception
		End Try
		If (oPage IsNot Nothing) Then
			oPage.PageNumber = 1
		End If
		rClient.Text = Globals.ClientLabel
		rCase.Text = Globals.MatterLabel

		' Runs last, after the page and the client and matter labels are set up.
		Me.dcLoad.DoLoaded(Me)
	End Sub

	Private Sub btnRegenerate_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnRegenerate.Click
		' Only opens the mnuActions popup; nothing is regenerated by this handler itself.
		Me.mnuActions.IsOpen = True
	End Sub

	Private Sub btnNext_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnNext.Click
		If (oPage IsNot Nothing) Then
			oPage.PageNumber = 2
		End If
	End Sub

	''' <summary>
	''' Double-clicking any row goes to page 3, as btnOkOverview does; which row was clicked is not
	''' passed on.
	''' </summary>
	Private Sub gBillingGuideOverviewView_RowDoubleClick(sender As Object, e As DevExpress.Xpf.Grid.RowDoubleClickEventArgs) Handles gBillingGuideOverviewView.RowDoubleClick
		If (oPage IsNot Nothing) Then
			oPage.PageNumber = 3
		End If
	End Sub

	''' <summary>
	''' Both btnOkDrilldown and btnBackFromDrillThrough return to page 2, so OK and Back do the same
	''' thing here.
	''' </summary>
	Private Sub btnOkDrilldown_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOkDrilldown.Click
		If (oPage IsNot Nothing) Then
			oPage.PageNumber = 2
		End If
	End Sub

	Private Sub btnBackFromOverview_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBackFromOverview.Click
		If (oPage IsNot Nothing) Then
			oPage.PageNumber = 1
		End If
	End Sub

	Private Sub btnBackFromDrillThrough_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnBackFromDrillThrough.Click
		If (oPage IsNot Nothing) Then
			oPage.PageNumber = 2
		End If
	End Sub

	Private Sub btnOkOverview_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOkOverview.Click
		If (oPage IsNot Nothing) Then
			oPage.PageNumber = 3
		End If
	End Sub
End Class
