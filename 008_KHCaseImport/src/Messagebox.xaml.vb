' A WPF dialog that shows a message with an icon-coloured frame and up to four captioned buttons,
' then reports the button chosen through ActionPicked and the two check-box flags. Callers set the
' public properties before showing it. Window_Loaded builds the form handler, runs AfterLoad to
' apply those properties, and starts an optional close timer. Every way out passes through
' MessageBox_Closing, which turns an unanswered dialog (ActionPicked 0) into nDefaultButton's
' number, so a timeout, cancel or shutdown reports the default button.
Imports System.Windows
Imports System.Windows.Media

Public Class Messagebox
	Public Property TheMessage As String
	''' <summary>
	''' Holds 1 to 4 for the clicked button. It stays 0 until a click, and Closing then replaces 0
	''' with nDefaultButton.
	''' </summary>
	Public Property ActionPicked As Integer
	Public Property MessageIcon As IconType

	Public Enum IconType
		Information = 0
		Question = 1
		Warning = 2
		Exclamation = 3
		Critical = 4
	End Enum

	''' <summary>
	''' Captions in button order: index 0 goes to Button1, and items past index 3 are ignored. A
	''' null or empty list shows a single "Ok" button.
	''' </summary>
	Public Property sButtons As List(Of String)
	Public Property sToolTips As List(Of String)
	''' <summary>
	''' Receives focus on load and is reported when the dialog closes without a click. Values below
	''' 2 or above 4 focus Button1.
	''' </summary>
	Public Property nDefaultButton As Integer
	Public Property ShowDoNotShow As Boolean = False
	Public Property ShowDoNotShowAndRemember As Boolean = False
	Public Property DoNotShowPicked As Boolean
	Public Property DoNotShowAndRememberPicked As Boolean
	Public Property MakeTopMost As Boolean
	''' <summary>
	''' Seconds after which the dialog closes by itself, reporting nDefaultButton; 0 waits for the
	''' user.
	''' </summary>
	Public Property Timeout As Integer

	''' <summary>Default-button numbers by name, as the program's callers pass them.</summary>
	Public Enum DefaultKey
		First = 1
		Second = 2
		Third = 3
		Fourth = 4
	End Enum

	Public Enum defaultButton
		Button1 = 1
		Button2 = 2
		Button3 = 3
		Button4 = 4
	End Enum

	''' <summary>The button row's layout, which one caller passes in the default button's place.</summary>
	Public Enum MessageFormButtons
		Horz = 0
		Vert = 1
	End Enum

	''' <summary>
	''' Declared WithEvents so mtTimeout_Tick can handle it. It is created only when Timeout is
	''' above 0.
	''' </summary>
	Private WithEvents mtTimeout As Windows.Threading.DispatcherTimer

	Private oFormHandler As FormHandler

	''' <summary>
	''' Clears the result to 0, but Closing still maps 0 to nDefaultButton. A cancel followed by a
	''' close therefore reports the default button, not 0.
	''' </summary>
	Public Sub HandleCancel()
		ActionPicked = 0
		DoNotShowAndRememberPicked = False
		DoNotShowPicked = False
	End Sub

	Public Sub HandleAccepted()

	End Sub

	Private Sub AfterLoad()

		If ShowDoNotShow = True Then
			DoNotShowAgain.Visibility = Windows.Visibility.Visible
		Else
			DoNotShowAgain.Visibility = Windows.Visibility.Collapsed
		End If

		If ShowDoNotShowAndRemember = True Then
			DoNotShowAgainAndRemember.Visibility = Windows.Visibility.Visible
		Else
			DoNotShowAgainAndRemember.Visibility = Windows.Visibility.Collapsed
		End If

		FormHeaderCaption.Content = Title
		FormSubHeaderCaption.Content = ""

		' Sets only the body grid's bottom margin to 0 and keeps its other sides as the XAML set
		' them.
		BodyGrid.Margin = New Thickness(BodyGrid.Margin.Left, BodyGrid.Margin.Top, BodyGrid.Margin.Right, 0)

		txtMessage.Text = TheMessage

		' Each icon type sets the image, the window border and the header colour. The header uses
		' the same RGB as the border at alpha 80 hex (128 of 255). Only Critical also thickens the
		' border to 8.
		Select Case MessageIcon
			Case IconType.Information
				imgIcon.Source = KHSkins.KHSkin.GetImageSource("info256")
				BorderBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#FF007DFB"))
				HeaderBar.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#80007DFB"))
			Case IconType.Question
				imgIcon.Source = KHSkins.KHSkin.GetImageSource("question256")
				BorderBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#FF008B4D"))
				HeaderBar.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#80008B4D"))
			Case IconType.Warning
				imgIcon.Source = KHSkins.KHSkin.GetImageSource("warning256")
				BorderBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#FFCBCB1D"))
				HeaderBar.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#80CBCB1D"))
			Case IconType.Exclamation
				imgIcon.Source = KHSkins.KHSkin.GetImageSource("exclamation256")
				BorderBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#FFCB1D1D"))
				HeaderBar.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#80CB1D1D"))
			Case IconType.Critical
				imgIcon.Source = KHSkins.KHSkin.GetImageSource("critical256")
				BorderBrush = New SolidColorBrush(ColorConverter.ConvertFromString("#FFFB4D4D"))
				HeaderBar.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#80FB4D4D"))
				BorderThickness = New Thickness(8)
		End Select

		' Each count test is independent, so every button up to the count is shown. For example,
		' with 3 captions grids 3, 2 and 1 become visible and gGrid4 keeps its XAML visibility.
		If sButtons IsNot Nothing Then
			If sButtons.Count > 3 Then
				gGrid4.Visibility = Visibility.Visible
				Button4Caption.Content = sButtons(3)
			End If
			If sButtons.Count > 2 Then
				gGrid3.Visibility = Visibility.Visible
				Button3Caption.Content = sButtons(2)
			End If
			If sButtons.Count > 1 Then
				gGrid2.Visibility = Visibility.Visible
				Button2Caption.Content = sButtons(1)
			End If
			If sButtons.Count > 0 Then
				gGrid1.Visibility = Visibility.Visible
				Button1Caption.Content = sButtons(0)
			Else
				gGrid1.Visibility = Visibility.Visible
				Button1Caption.Content = "Ok"
			End If

		Else
			gGrid1.Visibility = Visibility.Visible
			Button1Caption.Content = "Ok"
		End If

		' Puts each tip on both the button and its caption. A list shorter than the button list
		' leaves the later buttons without tips.
		If sToolTips IsNot Nothing Then
			If sToolTips.Count > 3 Then
				Button4.ToolTip = sToolTips(3)
				Button4Caption.ToolTip = sToolTips(3)
			End If
			If sToolTips.Count > 2 Then
				Button3.ToolTip = sToolTips(2)
				Button3Caption.ToolTip = sToolTips(2)
			End If
			If sToolTips.Count > 1 Then
				Button2.ToolTip = sToolTips(1)
				Button2Caption.ToolTip = sToolTips(1)
			End If
			If sToolTips.Count > 0 Then
				Button1.ToolTip = sToolTips(0)
				Button1Caption.ToolTip = sToolTips(0)
			End If
		End If

		If nDefaultButton <= 1 Then
			Button1.Focus()
		End If

		' Falls back to Button1 when the requested button's own Visibility is not Visible. For
		' example, nDefaultButton 3 with Button3 collapsed focuses Button1.
		If nDefaultButton = 2 Then
			If Button2.Visibility = Windows.Visibility.Visible Then
				Button2.Focus()
			Else
				Button1.Focus()
			End If
		End If

		If nDefaultButton = 3 Then
			If Button3.Visibility = Windows.Visibility.Visible Then
				Button3.Focus()
			Else
				Button1.Focus()
			End If
		End If

		If nDefaultButton = 4 Then
			If Button4.Visibility = Windows.Visibility.Visible Then
				Button4.Focus()
			Else
				Button1.Focus()
			End If
		End If

		If nDefaultButton > 4 Then
			Button1.Focus()
		End If
	End Sub

	Public Sub KillMyTimers(bClearPreview As Boolean)
	End Sub

	''' <summary>
	''' Runs on every close path. An unanswered dialog gets nDefaultButton as its result, and the
	''' timer is stopped so it cannot tick after the window closes.
	''' </summary>
	Private Sub MessageBox_Closing(ByVal sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
		If ActionPicked = 0 Then
			ActionPicked = nDefaultButton
		End If
		If mtTimeout IsNot Nothing Then mtTimeout.Stop()

		KillMyTimers(True)
	End Sub

	Public Sub New()
		Me.SetBinding(FrameworkElement.DataContextProperty, "KHCaseImport.KHSkin")
		InitializeComponent()
	End Sub

	Private Sub Window_Loaded(ByVal sender As Object, ByVal e As System.Windows.RoutedEventArgs) Handles Me.Loaded

		' FormHandler is given the header, caption and window-button controls before AfterLoad
		' writes the title into FormHeaderCaption.
		oFormHandler = New FormHandler(Me, FormHeaderCaption, SizeButtonImg, FormHeader, FormSubHeaderCaption, FormTopLeft, xButton, SizeButton, MinButton)

		AfterLoad()

		' During program shutdown the dialog clears its result and closes immediately. Closing
		' then reports nDefaultButton.
		If Globals.ClosingDown = True Then
			Try
				KillMyTimers(True)
				ActionPicked = 0
				DoNotShowAndRememberPicked = False
				DoNotShowPicked = False
				Me.Close()
			Catch ex As Exception
			End Try
		End If

		If MakeTopMost = True Then
			Me.Topmost = True
		End If

		' Interval is Timeout in seconds, and a single Tick closes the window. ActionPicked is
		' still 0 at that point, so the default button becomes the result.
		If Timeout > 0 Then
			mtTimeout = New Windows.Threading.DispatcherTimer With {.Interval = TimeSpan.FromSeconds(Timeout)}
			mtTimeout.Start()
		End If

	End Sub

	Private Sub mtTimeout_Tick(sender As Object, e As EventArgs) Handles mtTimeout.Tick
		' Stopping and clearing the timer before Close means Closing finds no timer left to stop.
		mtTimeout.Stop()
		mtTimeout = Nothing
		Me.Close()
	End Sub

	Public Sub SaveWindowState()

	End Sub

	''' <summary>
	''' Each button handler records its number and copies both check boxes' states, even when a box
	''' is collapsed, before closing.
	''' </summary>
	Private Sub Button1_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button1.Click
		ActionPicked = 1
		DoNotShowAndRememberPicked = DoNotShowAgainAndRemember.IsChecked.Value
		DoNotShowPicked = DoNotShowAgain.IsChecked.Value
		Me.Close()
	End Sub

	Private Sub Button2_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button2.Click
		ActionPicked = 2
		DoNotShowAndRememberPicked = DoNotShowAgainAndRemember.IsChecked.Value
		DoNotShowPicked = DoNotShowAgain.IsChecked.Value
		Me.Close()
	End Sub

	Private Sub Button3_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button3.Click
		ActionPicked = 3
		DoNotShowAndRememberPicked = DoNotShowAgainAndRemember.IsChecked.Value
		DoNotShowPicked = DoNotShowAgain.IsChecked.Value
		Me.Close()
	End Sub

	Private Sub Button4_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles Button4.Click
		ActionPicked = 4
		DoNotShowAndRememberPicked = DoNotShowAgainAndRemember.IsChecked.Value
		DoNotShowPicked = DoNotShowAgain.IsChecked.Value
		Me.Close()
	End Sub
End Class
