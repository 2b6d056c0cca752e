' Runs a ribbon-style tab strip in which each tab header is a Grid holding a Border and a Label,
' and clicking a header passes the label's text to SetCurrentTab. SetCurrentTab highlights the
' header whose text matches, using the brushes and corner radius held in the fields, then shows
' the ribbon group for that name and collapses the others. It then sets the phone-log group's view
' from whether a phone-log page is visible in the main window's center area. Clicks are refused
' while the skin's current view is Setup. RefreshDataContext refreshes each child of gRibbonBar
' that implements IRibbonBar, then applies the current user's control access to the whole bar.
Imports System.Reflection
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media
Imports KHSkins

Partial Public Class RibbonBar
    Inherits UserControl

    ''' <summary>
    ''' Built once per bar and assigned by reference to whichever tab heading SetCurrentTab selects,
    ''' so every selected heading shares this brush instance.
    ''' </summary>
    Private moBorderBackground As Media.SolidColorBrush = New Media.SolidColorBrush(ColorConverter.ConvertFromString("#FFFAFAFA"))
    ''' <summary>
    ''' All four corners are zero, so the selected heading is drawn with square corners.
    ''' </summary>
    Private moCornerRadius As New CornerRadius(0, 0, 0, 0)
    ''' <summary>
    ''' The skin's color string is converted only when the field initializer runs, so a later change
    ''' to KHSkin.bgRibbonBarBorderBrush does not reach this brush.
    ''' </summary>
    Private moBorderBrush As New Media.SolidColorBrush(ColorConverter.ConvertFromString(KHSkin.bgRibbonBarBorderBrush))

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Try
            ' Sets the Case tab's text to CaseLabel so that SetCurrentTab finds the same name on
            ' the label. The empty Catch means a failure leaves the text from the markup and
            ' construction still completes.
            If Not lblCase Is Nothing Then
                lblCase.Content = CaseLabel
            End If
        Catch
        End Try

    End Sub

    Public Sub RefreshDataContext()
        ' Only children that implement IRibbonBar are refreshed; any other element in the panel is
        ' skipped without error.
        For Each item As Object In gRibbonBar.Children
            Dim ribbonBar As IRibbonBar = TryCast(item, IRibbonBar)
            If ribbonBar IsNot Nothing Then
                ribbonBar.RefreshDataContext()
            End If
        Next

        ' Runs after every child has been refreshed, so access settings are applied last on each
        ' call.
        CurrentUser.SetControlAccess(Me)
    End Sub

    ''' <summary>
    ''' sName is expected to be the exact text of a tab label, or "Case"; the headings, the group
    ''' panels and the phone-log view are all updated from this one string.
    ''' </summary>
    Public Sub SetCurrentTab(sName As String)
        Globals.LogNavigation(MethodBase.GetCurrentMethod.Name, "Entered SetCurrentTab for " & sName)
        'First Do BackGrounds
        For Each grbTab As Grid In DirectCast(gTabs.Children(0), StackPanel).Children

            ' Every child of the first StackPanel in gTabs must be a Grid with the heading Border
            ' at index 0 and the Label at index 1; any other layout makes these casts throw.
            Dim bHeading As Border = DirectCast(grbTab.Children(0), Border)
            Dim lbl As Label = DirectCast(grbTab.Children(1), Label)

            ' Maps the alias "Case" to the configured label text. It sits inside the loop, so it
            ' runs on the first tab; if there are no tab grids, sName stays "Case" and the
            ' Globals.CaseLabel branch below can only match if that label is also "Case".
            If sName = "Case" Then sName = CaseLabel

            Dim sTabName As String = String.Empty
            ' Plain string content is used as-is; other content is read late-bound through its
            ' inlines property, which assumes a text element such as a TextBlock.
            If TypeName(lbl.Content) = "String" Then
                sTabName = lbl.Content
            Else
                Dim coliColl As List(Of Inline) = Nothing
                If TypeOf (lbl.Content.inlines) Is InlineCollection Then
                    coliColl = TryCast(lbl.Content.inlines, InlineCollection).ToList
                End If
                ' Only Run text is joined, with nothing inserted between runs. For example, runs
                ' "Phone" and " Log" give "Phone Log", but "Phone", a LineBreak and "Log" give
                ' "PhoneLog", which matches no case below.
                For Each coliInline As Inline In coliColl
                    If TypeOf (coliInline) Is Run Then
                        sTabName &= TryCast(coliInline, Run).Text
                    End If
                Next
            End If

            ' Only the heading whose text equals sName is shown with the shared styling; a name
            ' that matches no tab collapses every heading.
            If sTabName = sName Then
                bHeading.Background = moBorderBackground
                bHeading.CornerRadius = moCornerRadius
                bHeading.BorderBrush = moBorderBrush
                bHeading.Visibility = Windows.Visibility.Visible
            Else
                bHeading.Visibility = Windows.Visibility.Collapsed
            End If

        Next

        Globals.LogNavigation(MethodBase.GetCurrentMethod.Name, "Pre-processed all grids")

        ' The first matching Case wins. A name that matches none leaves every group's visibility
        ' as it was, even though the headings were already updated above.
        Select Case sName
            Case "Home"
                ' Each branch follows the same pattern: the chosen group is set Visible only if it
                ' is not already, and every other group is set Collapsed unless it is currently
                ' Hidden, in which case it stays Hidden and still holds its layout space.
                If grbHome.Visibility <> Windows.Visibility.Visible Then
                    grbHome.Visibility = Windows.Visibility.Visible
                End If
                If grbMaintenance.Visibility <> Windows.Visibility.Hidden Then
                    grbMaintenance.Visibility = Windows.Visibility.Collapsed
                End If
                If grbReports.Visibility <> Windows.Visibility.Hidden Then
                    grbReports.Visibility = Windows.Visibility.Collapsed
                End If
                If grbSetup.Visibility <> Windows.Visibility.Hidden Then
                    grbSetup.Visibility = Windows.Visibility.Collapsed
                End If
                If grbCase.Visibility <> Windows.Visibility.Hidden Then
                    grbCase.Visibility = Windows.Visibility.Collapsed
                End If
                If grbHelp.Visibility <> Windows.Visibility.Hidden Then
                    grbHelp.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPhoneLog.Visibility <> Windows.Visibility.Hidden Then
                    grbPhoneLog.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPartners.Visibility <> Windows.Visibility.Hidden Then
                    grbPartners.Visibility = Windows.Visibility.Collapsed
                End If
            Case "Maintain"
                If grbHome.Visibility <> Windows.Visibility.Hidden Then
                    grbHome.Visibility = Windows.Visibility.Collapsed
                End If
                If grbMaintenance.Visibility <> Windows.Visibility.Visible Then
                    grbMaintenance.Visibility = Windows.Visibility.Visible
                    ' The print-ledger panel is decided only when the Maintenance group changes
                    ' from not visible to Visible, so calling again while it is shown does not
                    ' re-read PrintLedgerVisibility. Any value other than the string "True" hides
                    ' the panel, and Hidden keeps its space in the layout.
                    If PrintLedgerVisibility = "True" Then
                        grbMaintenance.dpPrintLedgerCosts.Visibility = Windows.Visibility.Visible
                    Else
                        grbMaintenance.dpPrintLedgerCosts.Visibility = Windows.Visibility.Hidden
                    End If

                End If
                If grbReports.Visibility <> Windows.Visibility.Hidden Then
                    grbReports.Visibility = Windows.Visibility.Collapsed
                End If
                If grbSetup.Visibility <> Windows.Visibility.Hidden Then
                    grbSetup.Visibility = Windows.Visibility.Collapsed
                End If
                If grbCase.Visibility <> Windows.Visibility.Hidden Then
                    grbCase.Visibility = Windows.Visibility.Collapsed
                End If
                If grbHelp.Visibility <> Windows.Visibility.Hidden Then
                    grbHelp.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPhoneLog.Visibility <> Windows.Visibility.Hidden Then
                    grbPhoneLog.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPartners.Visibility <> Windows.Visibility.Hidden Then
                    grbPartners.Visibility = Windows.Visibility.Collapsed
                End If
            Case "Reports"
                If grbHome.Visibility <> Windows.Visibility.Hidden Then
                    grbHome.Visibility = Windows.Visibility.Collapsed
                End If
                If grbMaintenance.Visibility <> Windows.Visibility.Hidden Then
                    grbMaintenance.Visibility = Windows.Visibility.Collapsed
                End If
                If grbReports.Visibility <> Windows.Visibility.Visible Then
                    grbReports.Visibility = Windows.Visibility.Visible
                End If
                If grbSetup.Visibility <> Windows.Visibility.Hidden Then
                    grbSetup.Visibility = Windows.Visibility.Collapsed
                End If
                If grbCase.Visibility <> Windows.Visibility.Hidden Then
                    grbCase.Visibility = Windows.Visibility.Collapsed
                End If
                If grbHelp.Visibility <> Windows.Visibility.Hidden Then
                    grbHelp.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPhoneLog.Visibility <> Windows.Visibility.Hidden Then
                    grbPhoneLog.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPartners.Visibility <> Windows.Visibility.Hidden Then
                    grbPartners.Visibility = Windows.Visibility.Collapsed
                End If
            ' The Partners name is built from PartnerLabel at run time; for example, if
            ' PartnerLabel were "Client", this branch would match "Clients". Because it is tested
            ' before Setup and the later cases, it wins if it equals one of their names.
            Case PartnerLabel & "s"
                If grbHome.Visibility <> Windows.Visibility.Hidden Then
                    grbHome.Visibility = Windows.Visibility.Collapsed
                End If
                If grbMaintenance.Visibility <> Windows.Visibility.Hidden Then
                    grbMaintenance.Visibility = Windows.Visibility.Collapsed
                End If
                If grbReports.Visibility <> Windows.Visibility.Hidden Then
                    grbReports.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPartners.Visibility <> Windows.Visibility.Visible Then
                    grbPartners.Visibility = Windows.Visibility.Visible
                End If
                If grbSetup.Visibility <> Windows.Visibility.Hidden Then
                    grbSetup.Visibility = Windows.Visibility.Collapsed
                End If
                If grbCase.Visibility <> Windows.Visibility.Hidden Then
                    grbCase.Visibility = Windows.Visibility.Collapsed
                End If
                If grbHelp.Visibility <> Windows.Visibility.Hidden Then
                    grbHelp.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPhoneLog.Visibility <> Windows.Visibility.Hidden Then
                    grbPhoneLog.Visibility = Windows.Visibility.Collapsed
                End If

            Case "Setup"
                If grbHome.Visibility <> Windows.Visibility.Hidden Then
                    grbHome.Visibility = Windows.Visibility.Collapsed
                End If
                If grbMaintenance.Visibility <> Windows.Visibility.Hidden Then
                    grbMaintenance.Visibility = Windows.Visibility.Collapsed
                End If
                If grbReports.Visibility <> Windows.Visibility.Hidden Then
                    grbReports.Visibility = Windows.Visibility.Collapsed
                End If
                If grbSetup.Visibility <> Windows.Visibility.Visible Then
                    grbSetup.Visibility = Windows.Visibility.Visible
                End If
                If grbCase.Visibility <> Windows.Visibility.Hidden Then
                    grbCase.Visibility = Windows.Visibility.Collapsed
                End If
                If grbHelp.Visibility <> Windows.Visibility.Hidden Then
                    grbHelp.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPhoneLog.Visibility <> Windows.Visibility.Hidden Then
                    grbPhoneLog.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPartners.Visibility <> Windows.Visibility.Hidden Then
                    grbPartners.Visibility = Windows.Visibility.Collapsed
                End If

            ' Matches the configured case label, which is also what the "Case" alias was mapped to
            ' above.
            Case Globals.CaseLabel
                If grbHome.Visibility <> Windows.Visibility.Hidden Then
                    grbHome.Visibility = Windows.Visibility.Collapsed
                End If
                If grbMaintenance.Visibility <> Windows.Visibility.Hidden Then
                    grbMaintenance.Visibility = Windows.Visibility.Collapsed
                End If
                If grbReports.Visibility <> Windows.Visibility.Hidden Then
                    grbReports.Visibility = Windows.Visibility.Collapsed
                End If
                If grbSetup.Visibility <> Windows.Visibility.Hidden Then
                    grbSetup.Visibility = Windows.Visibility.Collapsed
                End If
                If grbCase.Visibility <> Windows.Visibility.Visible Then
                    grbCase.Visibility = Windows.Visibility.Visible
                End If
                If grbHelp.Visibility <> Windows.Visibility.Hidden Then
                    grbHelp.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPhoneLog.Visibility <> Windows.Visibility.Hidden Then
                    grbPhoneLog.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPartners.Visibility <> Windows.Visibility.Hidden Then
                    grbPartners.Visibility = Windows.Visibility.Collapsed
                End If

            Case "Help"
                If grbHome.Visibility <> Windows.Visibility.Hidden Then
                    grbHome.Visibility = Windows.Visibility.Collapsed
                End If
                If grbMaintenance.Visibility <> Windows.Visibility.Hidden Then
                    grbMaintenance.Visibility = Windows.Visibility.Collapsed
                End If
                If grbReports.Visibility <> Windows.Visibility.Hidden Then
                    grbReports.Visibility = Windows.Visibility.Collapsed
                End If
                If grbSetup.Visibility <> Windows.Visibility.Hidden Then
                    grbSetup.Visibility = Windows.Visibility.Collapsed
                End If
                If grbCase.Visibility <> Windows.Visibility.Hidden Then
                    grbCase.Visibility = Windows.Visibility.Collapsed
                End If
                If grbHelp.Visibility <> Windows.Visibility.Visible Then
                    grbHelp.Visibility = Windows.Visibility.Visible
                End If
                If grbPhoneLog.Visibility <> Windows.Visibility.Hidden Then
                    grbPhoneLog.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPartners.Visibility <> Windows.Visibility.Hidden Then
                    grbPartners.Visibility = Windows.Visibility.Collapsed
                End If

            ' The literal includes the space, so the tab label must read "Phone Log" exactly, runs
            ' included.
            Case "Phone Log"
                If grbHome.Visibility <> Windows.Visibility.Hidden Then
                    grbHome.Visibility = Windows.Visibility.Collapsed
                End If
                If grbMaintenance.Visibility <> Windows.Visibility.Hidden Then
                    grbMaintenance.Visibility = Windows.Visibility.Collapsed
                End If
                If grbReports.Visibility <> Windows.Visibility.Hidden Then
                    grbReports.Visibility = Windows.Visibility.Collapsed
                End If
                If grbSetup.Visibility <> Windows.Visibility.Hidden Then
                    grbSetup.Visibility = Windows.Visibility.Collapsed
                End If
                If grbCase.Visibility <> Windows.Visibility.Hidden Then
                    grbCase.Visibility = Windows.Visibility.Collapsed
                End If
                If grbHelp.Visibility <> Windows.Visibility.Hidden Then
                    grbHelp.Visibility = Windows.Visibility.Collapsed
                End If
                If grbPhoneLog.Visibility <> Windows.Visibility.Visible Then
                    grbPhoneLog.Visibility = Windows.Visibility.Visible
                End If
                If grbPartners.Visibility <> Windows.Visibility.Hidden Then
                    grbPartners.Visibility = Windows.Visibility.Collapsed
                End If
        End Select
        Globals.LogNavigation(MethodBase.GetCurrentMethod.Name, "Set Correct Visibility")
        'Then Do Phone Log
        Dim moPhoneLog As CentrePhoneLog = Nothing
        Dim leftTile As Object
        ' Scans the center page on every call, whatever tab was chosen. The Is Nothing guard keeps
        ' the first CentrePhoneLog found, so any later ones are ignored.
        For Each leftTile In oMainWindow.MainCenterForm.gCenterPage.Children
            If moPhoneLog Is Nothing Then moPhoneLog = TryCast(leftTile, CentrePhoneLog)
        Next
        ' With no phone-log page present, the phone-log group is given the empty view.
        If moPhoneLog Is Nothing Then
            grbPhoneLog.SetView("")
        End If
        If moPhoneLog IsNot Nothing Then
            ' The "PhoneLog" view is used only when the page exists and is Visible; Hidden and
            ' Collapsed both give the empty view.
            If moPhoneLog.Visibility = Windows.Visibility.Visible Then
                grbPhoneLog.SetView("PhoneLog")
            Else
                grbPhoneLog.SetView("")
            End If
            ' Logged only when a phone-log page was found, so this message shows whether one was
            ' present.
            Globals.LogNavigation(MethodBase.GetCurrentMethod.Name, "Handled Phone Log Page")
        End If

    End Sub

    ''' <summary>
    ''' Any exception while reading the label or switching tabs is caught here and logged, so a
    ''' click never raises to the caller.
    ''' </summary>
    Private Sub ClickTab(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Try
            ' While the skin's view is "Setup", tab switching is refused. The user gets an
            ' exclamation dialog with a single OK button, its message built from a resource string
            ' with the current view name inserted, and the current tab stays as it was.
            If KHSkin.CurrentView = "Setup" Then
                Dim lsButtons As List(Of String) = New List(Of String)
                lsButtons.Add(KHSkin.GetResourceString("OkButton"))
                Dim iResult As Integer = ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("SelectSection", New String() {KHSkin.CurrentView}), ResCode.GetResourceString("SelectSectionHeader"), MessageDialog.IconType.Exclamation, lsButtons, Nothing, 1)
            Else
                Dim sTabName As String = String.Empty
                ' sender must be the header Grid itself. The label at index 1 is read with the
                ' same String-or-Inlines rule that SetCurrentTab uses, so both produce the same
                ' text for a given header.
                If TypeName(CType(CType(sender, Grid).Children(1), Label).Content) = "String" Then
                    sTabName = CType(CType(sender, Grid).Children(1), Label).Content
                Else
                    Dim coliColl As List(Of Inline) = Nothing
                    If TypeOf (CType(CType(sender, Grid).Children(1), Label).Content.inlines) Is InlineCollection Then
                        coliColl = TryCast(CType(CType(sender, Grid).Children(1), Label).Content.inlines, InlineCollection).ToList
                    End If
                    For Each coliInline As Inline In coliColl
                        If TypeOf (coliInline) Is Run Then
                            sTabName &= TryCast(coliInline, Run).Text
                        End If
                    Next
                End If
                ' SetCurrentTab re-reads every header and highlights the one whose text equals
                ' this value, so the clicked tab is selected through the same comparison.
                Me.SetCurrentTab(sTabName)
            End If
        Catch ex As Exception
            ' Logged as a handled error and not rethrown, so a bad header layout or a failed
            ' switch leaves the ribbon in whatever state it reached before the exception.
            Application.LogHandledError(ex)

        End Try
    End Sub

End Class
