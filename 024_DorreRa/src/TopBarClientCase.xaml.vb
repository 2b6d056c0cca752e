' Shows the current matter's client name, description, phone number and fee earner in the top bar,
' and writes edits to several reference fields back to the database. RefreshDataContext reads its
' values from oMainWindow.moCurrentMatter, but only while the control is visible. SetSizes scales
' the matter selector, the label margins and the closed-case image from the application skin. Each
' reference editor saves through SaveMatterDetails when it loses focus.
' MatterSelector_AboutToSelectMatter saves the focused editor against the current matter code
' before another matter is chosen. The left-button-up handlers on the reference grids share
' mnLastMouseUp to detect a double click, which opens the matter details dialog on the matching
' field.
Imports System.Windows.Controls.Primitives
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Automation.Peers
Imports System.Windows.Controls.ToolTip
Imports System.Windows.Input
Imports DevExpress.Xpf.Docking
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Charts
Imports DevExpress.Xpf.Grid.Themes
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Ribbon
Imports KHDTSearchS
Imports KHDocManager
Imports ScanCapture

Partial Public Class TopBarClientCase
    Inherits System.Windows.Controls.UserControl
    Implements ICenterBar

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Tick count of the last left-button release on any reference grid. It is shared, so a quick
    ''' release on one grid followed by another on a different grid also counts as a double click.
    ''' It starts at construction time, so the first release is measured from then.
    ''' </summary>
    Private mnLastMouseUp As Long = DateTime.Now.Ticks

    Public Sub RefreshDataContext() Implements ICenterBar.RefreshDataContext

        ' A hidden control is not populated at all. TopBarClientCase_IsVisibleChanged reapplies
        ' the sizes when it appears.
        If Me.Visibility = Windows.Visibility.Visible Then

            ' With no current matter nothing is touched, so the labels keep whatever the previous
            ' matter left.
            If oMainWindow.moCurrentMatter Is Nothing Then Exit Sub

            ' Access rules are applied before any field is filled.
            CurrentUser.SetControlAccess(Me)

            MatterSelector.CurrentMatter = oMainWindow.moCurrentMatter.MatterCode

            oMainWindow.ctrTopBar.ctrTopBarClientCase.lblClientName.Text = oMainWindow.moCurrentMatter.ClientName
            oMainWindow.ctrTopBar.ctrTopBarClientCase.lblMatterDescription.Text = oMainWindow.moCurrentMatter.TopBarMatterDescription

            oMainWindow.ctrTopBar.ctrTopBarClientCase.lblPhoneNo.Text = oMainWindow.moCurrentMatter.ClientTelNo
            oMainWindow.ctrTopBar.ctrTopBarClientCase.lblPhoneNo.ToolTip = oMainWindow.moCurrentMatter.ClientTelNoTooltip

            oMainWindow.ctrTopBar.ctrTopBarClientCase.lblFe.Text = oMainWindow.moCurrentMatter.FeeEarner
            oMainWindow.ctrTopBar.ctrTopBarClientCase.lblFe.ToolTip = oMainWindow.moCurrentMatter.FeeEarnerName

            TopBarBinding()

            ' The closed-case image follows the matter's Closed flag on every refresh, as it does
            ' after a new matter is selected.
            If oMainWindow.moCurrentMatter.Closed Then
                ImgCaseClosed.Visibility = Windows.Visibility.Visible
            Else
                ImgCaseClosed.Visibility = Windows.Visibility.Collapsed
            End If

            ' Sizes are reapplied last, after the bound fields have been set.
            SetSizes()

        End If
    End Sub

    Private Sub MatterSelector_AboutToSelectMatter() Handles MatterSelector.AboutToSelectMatter
        ' Acts only when keyboard focus is on a TextBox whose DataContext is a TextEdit. The
        ' focused TextBox is expected to carry its owning editor there; any other focus saves
        ' nothing.
        Dim oElement = Keyboard.FocusedElement
        If oElement Is Nothing OrElse Not TypeOf oElement Is TextBox Then Exit Sub

        Dim oTextBox As TextBox = oElement
        If oTextBox.DataContext Is Nothing OrElse Not TypeOf oTextBox.DataContext Is TextEdit Then Exit Sub

        Dim oTextEdit = CType(oTextBox.DataContext, TextEdit)
        ' These keys match the ones used by the LostFocus handlers, so a field saves the same way
        ' whichever path triggers it.
        If oTextEdit Is txtRef1 Then
            SaveMatterDetails("User1", txtRef1.Text)
        ElseIf oTextEdit Is txtRef2 Then
            SaveMatterDetails("User2", txtRef2.Text)
        ElseIf oTextEdit Is txtRef3 Then
            SaveMatterDetails("User3", txtRef3.Text)
        ElseIf oTextEdit Is txtYourRef Then
            SaveMatterDetails("YourRef", txtYourRef.Text)
        ElseIf oTextEdit Is txtOldRef Then
            SaveMatterDetails("OldRef", txtOldRef.Text)
        ElseIf oTextEdit Is txtRecNo Then
            SaveMatterDetails("CSPLAINTNO", txtRecNo.Text)
        ElseIf oTextEdit Is txtOriginalDebt Then
            SaveMatterDetails("OriginalDebt", txtOriginalDebt.Text)
        End If

    End Sub


    Private Sub MatterSelector_NewMatterSelected(ByVal sMatterCode As String) Handles MatterSelector.NewMatterSelected

        ' NewMatterSelected runs before the current matter and form fields are switched to
        ' sMatterCode. The Closed check below then reads the newly set matter.
        NewMatterSelected()

        SetCurrentMatterAndFormFields(sMatterCode, True, True)

        If oMainWindow.moCurrentMatter.Closed Then
            ImgCaseClosed.Visibility = Windows.Visibility.Visible
        Else
            ImgCaseClosed.Visibility = Windows.Visibility.Collapsed
        End If

    End Sub

    'Stops the relevant part of the page resizing when mousing over a text field - would snap back to normal otherwise.
    Private Sub gBG_MouseEnter(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseEventArgs) Handles gBG.MouseEnter
        StopGrabbing()
    End Sub


    ''' <summary>
    ''' Worked example: with DefaultFontSize 12 the selector is 240 wide. With SizeFactor 100 the
    ''' margin is 5 and the image is 48 square. With SizeFactor 130 the margin is Math.Round(6.5) =
    ''' 6, because the default rounding goes to even, and the image is 62.
    ''' </summary>
    Private Sub SetSizes()


        Dim sCurrSkin As KHSkins.AppSkin = Nothing

        ' Each link in the resource chain is checked. TryCast leaves sCurrSkin as Nothing if the
        ' resource is some other type, and then every size stays as it was.
        If Windows.Application.Current IsNot Nothing AndAlso Windows.Application.Current.Resources IsNot Nothing AndAlso Windows.Application.Current.Resources.Contains("MyAppSkin") Then
            Try
                sCurrSkin = TryCast(Windows.Application.Current.Resources("MyAppSkin"), KHSkins.AppSkin)
            Catch
                'cannot cast to appskin
            End Try
        End If

        If Not sCurrSkin Is Nothing Then

            MatterSelector.Width = 20 * sCurrSkin.DefaultFontSize
            Me.FontSize = sCurrSkin.DefaultFontSize

            ' Top margins use normalMargin on the first row (client name, phone), bottom margins
            ' on the second row (description, fee earner). The caption labels get no side margins.
            Dim normalMargin As Integer = CInt(Math.Round(5 * sCurrSkin.SizeFactor / 100, 0))

            MatterSelector.Margin = New Thickness(normalMargin, normalMargin, normalMargin, 0)

            lblClientName.Margin = New Thickness(normalMargin, normalMargin, normalMargin, 0)
            lblTelLabel.Margin = New Thickness(0, normalMargin, 0, 0)
            lblPhoneNo.Margin = New Thickness(normalMargin, normalMargin, normalMargin, 0)
            lblMatterDescription.Margin = New Thickness(normalMargin, 0, normalMargin, normalMargin)
            lblFeLabel.Margin = New Thickness(0, 0, 0, normalMargin)
            lblFe.Margin = New Thickness(normalMargin, 0, normalMargin, normalMargin)


            ImgCaseClosed.Height = CInt(Math.Round(48 * sCurrSkin.SizeFactor / 100, 0))
            ImgCaseClosed.Width = CInt(Math.Round(48 * sCurrSkin.SizeFactor / 100, 0))
        End If
    End Sub

    Private Sub TopBarClientCase_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs) Handles Me.IsVisibleChanged

        ' Only becoming visible triggers a resize, since RefreshDataContext skips all work while
        ' the control is hidden.
        If Me.IsVisible = True Then
            SetSizes()
        End If

    End Sub

    ''' <summary>
    ''' Each reference editor saves its own text under a fixed key when it loses focus, whether or
    ''' not the text changed.
    ''' </summary>
    Private Sub txtRef1_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtRef1.LostFocus
        SaveMatterDetails("User1", txtRef1.Text)
    End Sub

    Private Sub txtRef2_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtRef2.LostFocus
        SaveMatterDetails("User2", txtRef2.Text)
    End Sub

    Private Sub txtRef3_LostFoucs(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtRef3.LostFocus
        SaveMatterDetails("User3", txtRef3.Text)
    End Sub

    Private Sub txtYourRef_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtYourRef.LostFocus
        SaveMatterDetails("YourRef", txtYourRef.Text)
    End Sub

    Private Sub txtOldRef_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtOldRef.LostFocus
        SaveMatterDetails("OldRef", txtOldRef.Text)
    End Sub

    Private Sub txtRecNo_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtRecNo.LostFocus
        SaveMatterDetails("CSPLAINTNO", txtRecNo.Text)
    End Sub

    Private Sub txtOriginalDebt_LostFocus(sender As Object, e As System.Windows.RoutedEventArgs) Handles txtOriginalDebt.LostFocus
        SaveMatterDetails("OriginalDebt", txtOriginalDebt.Text)
    End Sub

    ''' <summary>
    ''' OleDb binds parameters by position rather than by name. The order MatterCode, type key,
    ''' value must therefore match the placeholders in the UpdateTopBarDetails statement. TextType
    ''' picks which field is updated, and TextValue is passed as given, including an empty string.
    ''' </summary>
    Public Sub SaveMatterDetails(TextType As String, TextValue As String)

        ' In VB, Dim oParams(2) declares three elements, indices 0 to 2.
        Dim oParams(2) As System.Data.OleDb.OleDbParameter
        oParams(0) = New System.Data.OleDb.OleDbParameter("@MatterCode", oMainWindow.moCurrentMatter.MatterCode)
        oParams(1) = New System.Data.OleDb.OleDbParameter("@TextEditType", TextType)
        oParams(2) = New System.Data.OleDb.OleDbParameter("@TextEditValue", TextValue)

        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateTopBarDetails"), oParams, True)

    End Sub

    Private Sub OpenMaintainMatters(ByVal oHighlightField As MatterDetailsWindow.HighlightField)

        ' The dialog is modal and owned by the window hosting this control. SetFocusTo tells it
        ' which field to highlight, and this handler waits until it closes.
        Dim omi As New MatterDetailsWindow("") With {.Owner = Windows.Window.GetWindow(Me), .SetFocusTo = oHighlightField}
        omi.ShowDialog()

    End Sub

    Private Sub gRef1_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gRef1.MouseLeftButtonUp

        ' mnLastMouseUp is updated before the test, so each release becomes the reference point
        ' for the next one.
        Dim nTicksSinceMouseUp As Long = DateTime.Now.Ticks - mnLastMouseUp
        mnLastMouseUp = DateTime.Now.Ticks

        'Ignore this double click if more than an hour has passed since last double click.
        If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalHours < 1 Then
            ' Worked example: with a 500 ms system double-click time, releases 300 ms apart open
            ' the dialog. Releases 700 ms apart do nothing. A release two hours after the previous
            ' one fails the hour check first.
            If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalMilliseconds < System.Windows.Forms.SystemInformation.DoubleClickTime Then
                OpenMaintainMatters(MatterDetailsWindow.HighlightField.User1)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Same double-click test as gRef1, highlighting User2.
    ''' </summary>
    Private Sub gRef2_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gRef2.MouseLeftButtonUp

        Dim nTicksSinceMouseUp As Long = DateTime.Now.Ticks - mnLastMouseUp
        mnLastMouseUp = DateTime.Now.Ticks

        'Ignore this double click if more than an hour has passed since last double click.
        If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalHours < 1 Then
            If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalMilliseconds < System.Windows.Forms.SystemInformation.DoubleClickTime Then
                OpenMaintainMatters(MatterDetailsWindow.HighlightField.User2)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Same double-click test, highlighting User3.
    ''' </summary>
    Private Sub gRef3_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gRef3.MouseLeftButtonUp

        Dim nTicksSinceMouseUp As Long = DateTime.Now.Ticks - mnLastMouseUp
        mnLastMouseUp = DateTime.Now.Ticks

        'Ignore this double click if more than an hour has passed since last double click.
        If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalHours < 1 Then
            If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalMilliseconds < System.Windows.Forms.SystemInformation.DoubleClickTime Then
                OpenMaintainMatters(MatterDetailsWindow.HighlightField.User3)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same double-click test, highlighting YourRef.
    ''' </summary>
    Private Sub gYourRef_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gYourRef.MouseLeftButtonUp

        Dim nTicksSinceMouseUp As Long = DateTime.Now.Ticks - mnLastMouseUp
        mnLastMouseUp = DateTime.Now.Ticks

        'Ignore this double click if more than an hour has passed since last double click.
        If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalHours < 1 Then
            If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalMilliseconds < System.Windows.Forms.SystemInformation.DoubleClickTime Then
                OpenMaintainMatters(MatterDetailsWindow.HighlightField.YourRef)
            End If
        End If

    End Sub

    ''' <summary>
    ''' Same double-click test, highlighting OldRef.
    ''' </summary>
    Private Sub gOldRef_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gOldRef.MouseLeftButtonUp

        Dim nTicksSinceMouseUp As Long = DateTime.Now.Ticks - mnLastMouseUp
        mnLastMouseUp = DateTime.Now.Ticks

        'Ignore this double click if more than an hour has passed since last double click.
        If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalHours < 1 Then
            If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalMilliseconds < System.Windows.Forms.SystemInformation.DoubleClickTime Then
                OpenMaintainMatters(MatterDetailsWindow.HighlightField.OldRef)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Same double-click test, highlighting RecNo. That field is saved under the key CSPLAINTNO.
    ''' </summary>
    Private Sub gRecNo_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gRecNo.MouseLeftButtonUp

        Dim nTicksSinceMouseUp As Long = DateTime.Now.Ticks - mnLastMouseUp
        mnLastMouseUp = DateTime.Now.Ticks

        'Ignore this double click if more than an hour has passed since last double click.
        If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalHours < 1 Then
            If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalMilliseconds < System.Windows.Forms.SystemInformation.DoubleClickTime Then
                OpenMaintainMatters(MatterDetailsWindow.HighlightField.RecNo)
            End If
        End If


    End Sub

    ''' <summary>
    ''' Same double-click test, highlighting OriginalDebt. All seven grids share mnLastMouseUp, so
    ''' the timing spans grids.
    ''' </summary>
    Private Sub gOriginalDebt_MouseLeftButtonUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gOriginalDebt.MouseLeftButtonUp

        Dim nTicksSinceMouseUp As Long = DateTime.Now.Ticks - mnLastMouseUp
        mnLastMouseUp = DateTime.Now.Ticks

        'Ignore this double click if more than an hour has passed since last double click.
        If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalHours < 1 Then
            If TimeSpan.FromTicks(nTicksSinceMouseUp).TotalMilliseconds < System.Windows.Forms.SystemInformation.DoubleClickTime Then
                OpenMaintainMatters(MatterDetailsWindow.HighlightField.OriginalDebt)
            End If
        End If


    End Sub

End Class
