' Handles the brief page's two lists: the section list lvBriefMaintenance and the section
' documents grid gSectionDocuments. The selected section decides which ribbon commands are
' enabled. Alt+arrow keys in either list call MoveBriefSection or MoveBriefDocument. Documents are
' dragged from the grid onto a section: the grid's MouseMove starts a blocking DoDragDrop and sets
' mbDraggingSectionDocuments for its whole length, the section list's drag handlers share
' lvBriefMaintenance_DragDropCheck to find the target section, and Drop passes the chosen
' documents to MoveBriefDocuments. The section list sits in an expander that opens on hover or
' drag and collapses again when the mouse moves over the grid, unless the list is pinned, a state
' saved in the registry.
Imports System
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Grid
Imports BelnoRen
Imports Microsoft.Win32
Imports KHCommonControls
Imports System.Windows.Media.Animation
Imports DevExpress.XtraScheduler.Drawing
Imports DevExpress.Utils
Imports KHFileShare
Imports System.Collections.Generic
Imports DevExpress.Xpf.Controls
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Windows.Media
Imports KHSkins

Partial Public Class CaseDocumentsBriefPage
    Inherits System.Windows.Controls.UserControl

    ''' <summary>
    ''' True only while a drag begun by gSectionDocuments_MouseMove is in progress. DoDragDrop
    ''' blocks until the drop ends, so the flag spans the whole drag and lets
    ''' lvBriefMaintenance_DragDropCheck refuse drags that began anywhere else, such as items
    ''' dragged in from outside the page.
    ''' </summary>
    Private mbDraggingSectionDocuments As Boolean = False

    ''' <summary>
    ''' Every section command on the ribbon is disabled and the toggle hidden first, so any
    ''' selection that fails the tests below (none, several, or the SectionID 0 entry) leaves them
    ''' off without needing else branches.
    ''' </summary>
    Private Sub lvBriefMaintenance_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles lvBriefMaintenance.SelectionChanged

        'Brief section menu items
        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManagerBriefMoveLabel.Content = ResCode.GetResourceString("MoveBriefNothing")
        Globals.oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveBottom.SetEnabled(False)
        Globals.oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveDown.SetEnabled(False)
        Globals.oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveUp.SetEnabled(False)
        Globals.oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveTop.SetEnabled(False)
        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionName.SetEnabled(False)
        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionDelete.SetEnabled(False)
        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionToggle.Visibility = Windows.Visibility.Hidden
        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionToggle.DisabledTooltip = ""
        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionToggle.Caption = ""

        If Not IsNothing(lvBriefMaintenance.SelectedItems) Then
            ' Ribbon commands act on one section, so a multiple selection is treated like no
            ' selection.
            If lvBriefMaintenance.SelectedItems.Count = 1 Then
                Dim oSection As BriefSectionItem = CType(lvBriefMaintenance.SelectedItem, BriefSectionItem)
                If Not IsNothing(oSection) Then
                    ' A SectionID of 0 gets none of the rename, delete, toggle or move commands;
                    ' only a nonzero section enables them.
                    If oSection.SectionID <> 0 Then
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionName.SetEnabled(True)
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionDelete.SetEnabled(True)
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionToggle.Visibility = Windows.Visibility.Visible
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionToggle.SetEnabled(True)
                        ' The toggle offers the opposite of the current state: a cover page
                        ' section is offered as main, any other as cover, and the section's name
                        ' is passed into the tooltip text.
                        If oSection.IsCoverPage = True Then
                            Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionToggle.Caption = ResCode.GetResourceString("MakeSectionMainShort")
                            Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionToggle.EnabledToolTip = ResCode.GetResourceString("MakeSectionMainTT", oSection.Section)
                        Else
                            Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionToggle.Caption = ResCode.GetResourceString("MakeSectionCoverShort")
                            Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManager_BriefSectionToggle.EnabledToolTip = ResCode.GetResourceString("MakeSectionCoverTT", oSection.Section)
                        End If
                        Globals.oMainWindow.MainRibbonBar.grbHome.dpDocumentManagerBriefMoveLabel.Content = ResCode.GetResourceString("MoveBriefSection")
                        Globals.oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveBottom.SetEnabled(True)
                        Globals.oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveDown.SetEnabled(True)
                        Globals.oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveUp.SetEnabled(True)
                        Globals.oMainWindow.MainRibbonBar.grbHome.gDocumentManagerBriefMoveTop.SetEnabled(True)
                    End If
                End If
            End If
        End If

    End Sub

    ''' <summary>
    ''' Polling Keyboard.GetKeyStates instead of reading e.Key is needed because WPF reports a key
    ''' pressed together with Alt as Key.System, so e.Key would not equal Key.Up or Key.Down here.
    ''' Either Alt key qualifies.
    ''' </summary>
    Private Sub lvBriefMaintenance_KeyDown(sender As Object, e As KeyEventArgs) Handles lvBriefMaintenance.KeyDown

        'now test for Alt+up and Alt+down

        If (Keyboard.GetKeyStates(Key.Up) And KeyStates.Down) > 0 _
        AndAlso ((Keyboard.GetKeyStates(Key.LeftAlt) And KeyStates.Down) > 0 _
        Or (Keyboard.GetKeyStates(Key.RightAlt) And KeyStates.Down) > 0) Then
            ' Shift widens the move from one step to the top or bottom, e.g. Alt+Shift+Up calls
            ' MoveBriefSection(Up, FirstOrLast) while Alt+Up calls MoveBriefSection(Up,
            ' SingleItem).
            If (Keyboard.GetKeyStates(Key.LeftShift) And KeyStates.Down) > 0 _
             Or (Keyboard.GetKeyStates(Key.RightShift) And KeyStates.Down) > 0 Then
                MoveBriefSection(DocMoveDirections.Up, DocMoveMagnitude.FirstOrLast)
            Else
                MoveBriefSection(DocMoveDirections.Up, DocMoveMagnitude.SingleItem)
            End If
        End If

        ' Tested separately rather than with ElseIf, so if both arrows read as down, the up move
        ' runs and then the down move.
        If (Keyboard.GetKeyStates(Key.Down) And KeyStates.Down) > 0 _
        AndAlso ((Keyboard.GetKeyStates(Key.LeftAlt) And KeyStates.Down) > 0 _
        Or (Keyboard.GetKeyStates(Key.RightAlt) And KeyStates.Down) > 0) Then
            If (Keyboard.GetKeyStates(Key.LeftShift) And KeyStates.Down) > 0 _
             Or (Keyboard.GetKeyStates(Key.RightShift) And KeyStates.Down) > 0 Then
                MoveBriefSection(DocMoveDirections.Down, DocMoveMagnitude.FirstOrLast)
            Else
                MoveBriefSection(DocMoveDirections.Down, DocMoveMagnitude.SingleItem)
            End If
        End If

    End Sub

    ''' <summary>
    ''' A closed matter refuses every drag; otherwise the shared check decides the effect.
    ''' </summary>
    Private Sub lvBriefMaintenance_DragEnter(sender As Object, e As DragEventArgs) Handles lvBriefMaintenance.DragEnter

        If Globals.oMainWindow.moCurrentMatter.Closed Then
            e.Effects = DragDropEffects.None
            e.Handled = True
        Else
            Call lvBriefMaintenance_DragDropCheck(sender, e)
        End If

    End Sub

    Private Sub lvBriefMaintenance_DragLeave(sender As Object, e As DragEventArgs) Handles lvBriefMaintenance.DragLeave

        e.Effects = DragDropEffects.None
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Runs the check on every move so the drop effect updates as the pointer crosses from one
    ''' section to another.
    ''' </summary>
    Private Sub lvBriefMaintenance_DragOver(sender As Object, e As DragEventArgs) Handles lvBriefMaintenance.DragOver

        Call lvBriefMaintenance_DragDropCheck(sender, e)

    End Sub

    Private Sub lvBriefMaintenance_Drop(sender As Object, e As DragEventArgs) Handles lvBriefMaintenance.Drop

        ' Reruns the check at the drop point; Nothing means the pointer is not over an acceptable
        ' section, and the drop is ignored.
        Dim oDropSection As BriefSectionItem = lvBriefMaintenance_DragDropCheck(sender, e)

        If Not IsNothing(oDropSection) Then

            Try
                Dim oSection As BriefSectionItem = CType(lvBriefMaintenance.SelectedItem, BriefSectionItem)

                Dim oDocuments As New List(Of BriefDocInfo)

                Dim oItem As Object

                ' Documents already in the target section are skipped. For example, if three
                ' documents are selected, two of them in section 5, and they are dropped on
                ' section 5, only the third is passed to MoveBriefDocuments.
                For Each oItem In gSectionDocuments.SelectedItems
                    If CType(oItem, BriefDocInfo).SectionID <> oDropSection.SectionID Then
                        oDocuments.Add(CType(oItem, BriefDocInfo))
                    End If
                Next

                MoveBriefDocuments(oDropSection, oDocuments)

            Catch ex As Exception
                ' Any failure while moving is logged and shown to the user instead of escaping the
                ' drag-drop event.
                Application.LogHandledError(ex)
                Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ex.Message, ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Exclamation, New List(Of String) From {KHSkin.GetResourceString("OkButton")}, Nothing, 1)
            End Try

        End If

    End Sub

    ''' <summary>
    ''' Returns the section under the pointer, or Nothing. It also sets e.Effects and e.Handled, so
    ''' the same code serves DragEnter, DragOver and Drop.
    ''' </summary>
    Private Function lvBriefMaintenance_DragDropCheck(sender As Object, e As DragEventArgs) As BriefSectionItem

        Dim curPoint As Point = e.GetPosition(lvBriefMaintenance)
        Dim hitTest As HitTestResult = Nothing
        Dim originalSource As Visual = Nothing
        Dim curControl As Object = Nothing
        Dim curSection As BriefSectionItem = Nothing

        ' Only drags started from the section documents grid, on an open matter, can target a
        ' section.
        If Globals.oMainWindow.moCurrentMatter.Closed OrElse Not mbDraggingSectionDocuments Then
            e.Effects = DragDropEffects.None
            e.Handled = True
            Return Nothing
        End If

        ' Defaults to no drop; only the paths that find an acceptable section change it to All.
        e.Effects = DragDropEffects.None

        Try
            ' Hit testing the point relative to the list finds the innermost visual under the
            ' pointer; a failure here is swallowed and treated as no hit.
            hitTest = VisualTreeHelper.HitTest(lvBriefMaintenance, curPoint)
        Catch
        End Try

        If hitTest IsNot Nothing Then
            Try
                originalSource = TryCast(hitTest.VisualHit, System.Windows.Media.Visual)
            Catch
            End Try
        Else
            e.Handled = True
            Return Nothing
        End If

        curControl = originalSource     'Mouse point

        If Not IsNothing(curControl) Then
            ' curControl is typed Object, so DataContext is resolved by late binding. A visual
            ' without a DataContext member throws, which ends the check with no target.
            Try
                'Is it over a brief section?
                curSection = TryCast(curControl.DataContext, BriefSectionItem)    'From mouse point
            Catch
                e.Handled = True
                Return Nothing
            End Try
        End If

        If curSection IsNot Nothing Then

            ' Dropping onto the section that is already selected is refused.
            If curSection Is lvBriefMaintenance.SelectedItem Then
                e.Effects = DragDropEffects.None
                e.Handled = True
                Return Nothing
            Else
                e.Effects = DragDropEffects.All
                e.Handled = True
                Return curSection
            End If

        ElseIf curSection Is Nothing Then

            ' When the hit visual carries no section, the search starts again from the event's own
            ' OriginalSource.
            Try
                'Is the original source a document?
                curControl = TryCast(e.OriginalSource, System.Windows.FrameworkElement)       'From originalSource
                If Not IsNothing(curControl) Then
                    curSection = TryCast(curControl.DataContext, BriefSectionItem)
                End If
            Catch
            End Try

            ' Walks up the visual tree until an element's DataContext is a BriefSectionItem,
            ' because the element under the pointer is often an inner part of the row rather than
            ' the row itself; GetParent returning Nothing above the root stops the loop.
            Do While curSection Is Nothing AndAlso curControl IsNot Nothing         'Go up the tree until we find a brief section
                Try
                    curControl = VisualTreeHelper.GetParent(curControl)
                    If curControl IsNot Nothing Then
                        curSection = TryCast(curControl.DataContext, BriefSectionItem)
                    End If
                Catch
                End Try
            Loop

            If curSection IsNot Nothing Then
                e.Effects = DragDropEffects.All
                e.Handled = True
                Return curSection
            Else
                e.Handled = True
                Return Nothing
            End If

        End If

    End Function

    ''' <summary>
    ''' Dragging over the expander shows the section list so documents can be carried onto a
    ''' section; the expander itself never accepts a drop.
    ''' </summary>
    Private Sub gBriefMaintenanceExpander_DragEnter(sender As Object, e As DragEventArgs) Handles gBriefMaintenanceExpander.DragEnter

        If Globals.oMainWindow.moCurrentMatter.Closed Then
            e.Effects = DragDropEffects.None
            e.Handled = True
        Else
            gBriefMaintenanceList.Visibility = Windows.Visibility.Visible
            Me.gBriefMaintenanceExpander.Background = New SolidColorBrush(ColorConverter.ConvertFromString("Transparent"))
            Me.gBriefMaintenanceExpanderLabel.Foreground = New SolidColorBrush(ColorConverter.ConvertFromString("#FF2B579A"))
            Call SetBriefMaintenanceListViewColumns()
            e.Effects = DragDropEffects.None
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' The expander header only reveals the list, so each of its drag events reports no effect and
    ''' marks the event handled.
    ''' </summary>
    Private Sub gBriefMaintenanceExpander_DragLeave(sender As Object, e As DragEventArgs) Handles gBriefMaintenanceExpander.DragLeave

        e.Effects = DragDropEffects.None
        e.Handled = True

    End Sub

    Private Sub gBriefMaintenanceExpander_DragOver(sender As Object, e As DragEventArgs) Handles gBriefMaintenanceExpander.DragOver

        e.Effects = DragDropEffects.None
        e.Handled = True

    End Sub

    Private Sub gBriefMaintenanceExpander_Drop(sender As Object, e As DragEventArgs) Handles gBriefMaintenanceExpander.Drop

        e.Effects = DragDropEffects.None
        e.Handled = True

    End Sub

    ''' <summary>
    ''' Hovering the header shows the list and switches the header from the grey collapsed look, set
    ''' in gSectionDocuments_MouseMove, to the transparent open look.
    ''' </summary>
    Private Sub gBriefMaintenanceExpander_MouseEnter(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gBriefMaintenanceExpander.MouseEnter

        gBriefMaintenanceList.Visibility = Windows.Visibility.Visible
        Me.gBriefMaintenanceExpander.Background = New SolidColorBrush(ColorConverter.ConvertFromString("Transparent"))
        Me.gBriefMaintenanceExpanderLabel.Foreground = New SolidColorBrush(ColorConverter.ConvertFromString("#FF2B579A"))
        Call SetBriefMaintenanceListViewColumns()

    End Sub

    Private Sub gBriefMaintenanceListPin_MouseUp(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles gBriefMaintenanceListPin.MouseUp

        Dim oAppKey As RegistryKey = RegCode.GetAppRegistryKey()

        ' Toggles the pinned state and stores it as the string "True" or "False" under
        ' CaseDocumentsBriefPageSectionListPinned in the application's registry key. Pinning hides
        ' the expander header and stops gSectionDocuments_MouseMove from collapsing the list.
        If mbSectionListPinned = True Then
            Me.gBriefMaintenanceListPinImage.Source = ResCode.GetPNGBitmapImage("PinOff11", Globalization.CultureInfo.CurrentCulture.Name)
            Me.gBriefMaintenanceListPin.ToolTip = ResCode.GetResourceString("AutoHideBriefSectionsOff")
            Me.mbSectionListPinned = False
            oAppKey.SetValue("CaseDocumentsBriefPageSectionListPinned", "False")
            Me.gBriefMaintenanceExpander.Visibility = Windows.Visibility.Visible
        Else
            Me.gBriefMaintenanceListPinImage.Source = ResCode.GetPNGBitmapImage("PinOn11", Globalization.CultureInfo.CurrentCulture.Name)
            Me.gBriefMaintenanceListPin.ToolTip = ResCode.GetResourceString("AutoHideBriefSections")
            Me.mbSectionListPinned = True
            oAppKey.SetValue("CaseDocumentsBriefPageSectionListPinned", "True")
            Me.gBriefMaintenanceExpander.Visibility = Windows.Visibility.Hidden
        End If

    End Sub

    Private Sub gSectionDocuments_ContextMenuOpening(sender As Object, e As ContextMenuEventArgs) Handles gSectionDocuments.ContextMenuOpening

        ' A closed matter gets no context menu at all.
        If Globals.oMainWindow.moCurrentMatter.Closed Then
            gSectionDocuments.ContextMenu.IsOpen = False
            e.Handled = True
        Else

            Call Globals.StopGrabbing()

            ' Copy commands start disabled and are enabled below based on the selection and
            ' moCopyList.
            cmCopyNoDocs.Visibility = Windows.Visibility.Visible
            cmCopyNoDocs.IsEnabled = True
            cmCopyDocs.IsEnabled = False
            cmCopyMoreDocs.IsEnabled = False

            ' Properties, move and classify commands apply to one document only; with no selection
            ' or several selected documents they are all collapsed.
            If gSectionDocuments.SelectedItems Is Nothing Then  'Cursor is not over a document?
                cmProperties.Visibility = Windows.Visibility.Collapsed
                cmMoveDocUp.Visibility = Windows.Visibility.Collapsed
                cmMoveDocTop.Visibility = Windows.Visibility.Collapsed
                cmMoveDocDown.Visibility = Windows.Visibility.Collapsed
                cmMoveDocBottom.Visibility = Windows.Visibility.Collapsed
                cmClassify.Visibility = Windows.Visibility.Collapsed
            ElseIf gSectionDocuments.SelectedItems.Count = 1 Then
                cmProperties.Visibility = Windows.Visibility.Visible
                ' A document with SectionID 0 is offered Classify instead of the four move
                ' commands; any other document gets the move commands and no Classify.
                If CType(gSectionDocuments.SelectedItem, BriefDocInfo).SectionID = 0 Then
                    cmMoveDocUp.Visibility = Windows.Visibility.Collapsed
                    cmMoveDocTop.Visibility = Windows.Visibility.Collapsed
                    cmMoveDocDown.Visibility = Windows.Visibility.Collapsed
                    cmMoveDocBottom.Visibility = Windows.Visibility.Collapsed
                    cmClassify.Visibility = Windows.Visibility.Visible
                Else
                    cmMoveDocUp.Visibility = Windows.Visibility.Visible
                    cmMoveDocTop.Visibility = Windows.Visibility.Visible
                    cmMoveDocDown.Visibility = Windows.Visibility.Visible
                    cmMoveDocBottom.Visibility = Windows.Visibility.Visible
                    cmClassify.Visibility = Windows.Visibility.Collapsed
                End If
            Else
                cmProperties.Visibility = Windows.Visibility.Collapsed
                cmMoveDocUp.Visibility = Windows.Visibility.Collapsed
                cmMoveDocTop.Visibility = Windows.Visibility.Collapsed
                cmMoveDocDown.Visibility = Windows.Visibility.Collapsed
                cmMoveDocBottom.Visibility = Windows.Visibility.Collapsed
                cmClassify.Visibility = Windows.Visibility.Collapsed
            End If
            ' Copy needs any selection; the extra copy command also needs moCopyList to hold items
            ' already. For example, two selected documents and an empty moCopyList enable only
            ' cmCopyDocs.
            If Not gSectionDocuments.SelectedItems Is Nothing Then
                If gSectionDocuments.SelectedItems.Count > 0 Then
                    cmCopyDocs.IsEnabled = True
                    If moCopyList IsNot Nothing Then
                        If moCopyList.Count > 0 Then
                            cmCopyMoreDocs.IsEnabled = True
                        End If
                    End If
                End If
            End If

        End If


    End Sub

    ''' <summary>
    ''' Keeps the grid grouped by Section alone. If the user changes grouping, grouping and sorting
    ''' are cleared, Section grouping is rebuilt, and the user is told it cannot be removed.
    ''' </summary>
    Private Sub gSectionDocuments_EndGrouping(sender As Object, e As RoutedEventArgs) Handles gSectionDocuments.EndGrouping

        ' mbFixSectionDocumentsGrouping is set while this handler regroups, so grouping changes
        ' the handler makes itself are not acted on again.
        If mbFixSectionDocumentsGrouping = False Then
            ' GroupIndex is an Integer used as a Boolean, so any nonzero value enters this branch:
            ' an ungrouped Section column at -1, or Section moved to a lower level such as 1. Only
            ' Section as the first level, index 0, is left alone.
            If gSectionDocuments.Columns("Section").GroupIndex Then

                mbFixSectionDocumentsGrouping = True

                gSectionDocuments.ClearGrouping()
                gSectionDocuments.ClearSorting()

                Call gSectionDocuments.GroupBy("Section")

                mbFixSectionDocumentsGrouping = False

                Dim sButtons As New List(Of String)
                sButtons.Add(KHSkin.GetResourceString("OkButton"))
                Dim iRes As Integer = Globals.ShowMessage(System.Windows.Window.GetWindow(Me), ResCode.GetResourceString("CannotUngroupSection"), ResCode.GetResourceString("CannotUngroupSectionHeader"), MessageDialog.IconType.Exclamation, sButtons, Nothing, 1)

                e.Handled = True

            End If
        End If

    End Sub

    ''' <summary>
    ''' Same Alt and Alt+Shift arrow handling as the section list, but it moves the selected
    ''' document instead of a section.
    ''' </summary>
    Private Sub gSectionDocuments_KeyDown(sender As Object, e As KeyEventArgs) Handles gSectionDocuments.KeyDown

        'now test for Alt+up and ALt+down

        If (Keyboard.GetKeyStates(Key.Up) And KeyStates.Down) > 0 _
        AndAlso ((Keyboard.GetKeyStates(Key.LeftAlt) And KeyStates.Down) > 0 _
        Or (Keyboard.GetKeyStates(Key.RightAlt) And KeyStates.Down) > 0) Then
            If (Keyboard.GetKeyStates(Key.LeftShift) And KeyStates.Down) > 0 _
             Or (Keyboard.GetKeyStates(Key.RightShift) And KeyStates.Down) > 0 Then
                MoveBriefDocument(DocMoveDirections.Up, DocMoveMagnitude.FirstOrLast)
            Else
                MoveBriefDocument(DocMoveDirections.Up, DocMoveMagnitude.SingleItem)
            End If
        End If

        If (Keyboard.GetKeyStates(Key.Down) And KeyStates.Down) > 0 _
        AndAlso ((Keyboard.GetKeyStates(Key.LeftAlt) And KeyStates.Down) > 0 _
        Or (Keyboard.GetKeyStates(Key.RightAlt) And KeyStates.Down) > 0) Then
            If (Keyboard.GetKeyStates(Key.LeftShift) And KeyStates.Down) > 0 _
             Or (Keyboard.GetKeyStates(Key.RightShift) And KeyStates.Down) > 0 Then
                MoveBriefDocument(DocMoveDirections.Down, DocMoveMagnitude.FirstOrLast)
            Else
                MoveBriefDocument(DocMoveDirections.Down, DocMoveMagnitude.SingleItem)
            End If
        End If

    End Sub

    Private Sub gSectionDocuments_MouseMove(sender As Object, e As System.Windows.Input.MouseEventArgs) Handles gSectionDocuments.MouseMove

        'We need to allow for dragging a document only if the mouse was initiated on the document. 
        'Since the grid is always there, the other mouse move events must be ignored.

        If mbSectionListPinned = False Then
            ' When the list is not pinned, moving over the grid collapses it and greys the header,
            ' undoing what hovering over the expander showed.
            Me.gBriefMaintenanceExpander.Background = New SolidColorBrush(ColorConverter.ConvertFromString("#FFABABAB"))
            Me.gBriefMaintenanceExpanderLabel.Foreground = New SolidColorBrush(ColorConverter.ConvertFromString("#FF444444"))
            gBriefMaintenanceList.Visibility = Windows.Visibility.Collapsed
        End If

        ' A drag starts only with the left button down on an open matter, and not when the source
        ' is a thumb, repeat button, text box, border, rectangle, grid panel or DevExpress panel
        ' or thumb, so scrolling, resizing and editing in the grid keep working.
        If e.LeftButton = System.Windows.Input.MouseButtonState.Pressed _
            AndAlso Not Globals.oMainWindow.moCurrentMatter.Closed _
            AndAlso Not TypeOf (e.OriginalSource) Is System.Windows.Controls.Primitives.Thumb _
            AndAlso Not TypeOf (e.OriginalSource) Is System.Windows.Controls.TextBox _
            AndAlso Not TypeOf (e.OriginalSource) Is DevExpress.Xpf.Core.StackVisibleIndexPanel _
            AndAlso Not TypeOf (e.OriginalSource) Is DevExpress.Xpf.Grid.GridThumb _
            AndAlso Not TypeOf (e.OriginalSource) Is System.Windows.Controls.Border _
            AndAlso Not TypeOf (e.OriginalSource) Is System.Windows.Controls.Primitives.RepeatButton _
            AndAlso Not TypeOf (e.OriginalSource) Is System.Windows.Shapes.Rectangle _
            AndAlso Not TypeOf (e.OriginalSource) Is System.Windows.Controls.Grid Then

            ' e.Source is usually the grid itself; otherwise its parent is tried through late
            ' binding, and any failure leaves no grid and no drag.
            Dim oData As GridControl = TryCast(e.Source, GridControl)
            If oData Is Nothing Then
                Try
                    oData = TryCast(e.Source.Parent, GridControl)
                Catch
                End Try
            End If

            'We are only allowing documents to control the DragDrop.
            If oData IsNot Nothing Then
                ' Only a current item that is a BriefDocInfo starts a drag, so the drop handlers
                ' can treat every dragged item as a document.
                If TypeOf oData.CurrentItem Is BriefDocInfo Then
                    mbDraggingSectionDocuments = True
                    Try
                        ' DoDragDrop blocks until the drop or cancel and carries the grid's
                        ' SelectedItems. The Finally clears the flag even if a drop handler
                        ' throws, so later drags from elsewhere are still refused.
                        System.Windows.DragDrop.DoDragDrop(gSectionDocuments, gSectionDocuments.SelectedItems, DragDropEffects.All)       'better for allowing user to abort drag'n'drop
                    Finally
                        mbDraggingSectionDocuments = False
                    End Try
                End If
            End If
        End If

    End Sub

End Class
