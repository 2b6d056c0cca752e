' Lets the user pick one section of a brief or type a name for a new one, and reports the outcome
' through public properties. The caller sets oBrief and optionally sPreselect, AfterLoad fills and
' preselects the list, and after closing the caller reads oReturnValue, then oSelectedSection or
' sSectionToAdd. Because Cancelled is the enum's first member, oReturnValue stays Cancelled if the
' window closes without a choice.
Imports System.Windows

Public Class DocManagerSelectBriefSection
    Implements IDialog

    Public Enum ReturnValues
        Cancelled
        SectionSelected
        NewSectionNameEntered
    End Enum

    Public Property oBrief As BriefInfo
    Public Property oSelectedSection As BriefSectionItem
    Public Property sSectionToAdd As String
    Public Property sPreselect As String = ""
    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Public Property oReturnValue As ReturnValues
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.oReturnValue = ReturnValues.Cancelled
    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadBriefSections()
    End Sub

    Public Sub New()
        InitializeComponent()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing
        Me.KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Binds the list to the brief's sections, or to nothing when the brief or its section list is
    ''' missing, then looks for the first section whose name equals sPreselect.
    ''' </summary>
    Private Sub LoadBriefSections()
        If oBrief Is Nothing Then
            lvBriefSections.ItemsSource = Nothing
        Else
            If oBrief.oSections Is Nothing Then
                lvBriefSections.ItemsSource = Nothing
            Else
                lvBriefSections.ItemsSource = oBrief.oSections
            End If
        End If


        lvBriefSections.UnselectAll()
        Dim nFoundRow = -1
        If oBrief IsNot Nothing AndAlso oBrief.oSections IsNot Nothing Then
            For iRow As Integer = 0 To oBrief.oSections.Count - 1
                If oBrief.oSections(iRow).Section = sPreselect Then
                    nFoundRow = iRow
                    Exit For
                End If
            Next
        End If
        ' With no match, for example sPreselect "Costs" against sections "Intro" and "Fees", the
        ' text goes into the new-name box so the user can add it directly.
        If nFoundRow > -1 Then
            lvBriefSections.SelectedIndex = nFoundRow
        Else
            txtNewSectionName.Text = sPreselect
        End If
    End Sub

    Private Sub lvBriefSections_MouseDoubleClick(sender As Object, e As System.Windows.Input.MouseButtonEventArgs) Handles lvBriefSections.MouseDoubleClick
        '<Summary>>
        'Work our why we've actually clicked on
        '</Summary>
        Dim oSection As BriefSectionItem = Nothing
        ' Walks up the visual tree from the clicked element until one has a BriefSectionItem as
        ' data context, so a double-click on any text inside a row still finds that row's section.
        ' The late-bound DataContext read is wrapped because not every element exposes it, and the
        ' walk stops at the root or at a non-DependencyObject.
        Dim oElement As Object = e.OriginalSource
        While oElement IsNot Nothing
            Try
                oSection = TryCast(oElement.DataContext, BriefSectionItem)
            Catch
            End Try
            If oSection IsNot Nothing Then
                Exit While
            End If
            Try
                oElement = System.Windows.Media.VisualTreeHelper.GetParent(CType(oElement, DependencyObject))
            Catch
                Exit While
            End Try
        End While
        ' A double-click on empty list space finds no section and leaves the dialog open.
        If oSection IsNot Nothing Then
            Cancelled = False
            oSelectedSection = oSection
            oReturnValue = ReturnValues.SectionSelected
            Me.Close()
        End If
    End Sub

    Private Sub btnSelect_Click(sender As Object, e As RoutedEventArgs) Handles btnSelect.Click
        If lvBriefSections.SelectedItems IsNot Nothing Then
            ' Needs exactly one selected item; with none the click does nothing.
            If lvBriefSections.SelectedItems.Count = 1 Then
                oSelectedSection = lvBriefSections.SelectedItems(0)
                Cancelled = False
                oReturnValue = ReturnValues.SectionSelected
                Me.Close()
            End If
        End If
    End Sub

    Private Sub btnAdd_Click(sender As Object, e As RoutedEventArgs) Handles btnAdd.Click
        If txtNewSectionName.Text.Trim <> "" Then
            ' Compares trimmed, lower-cased text with every listed section, so " costs " matches
            ' an existing "Costs"; a duplicate returns silently and the dialog stays open.
            For Each brfSection As BriefSectionItem In lvBriefSections.Items
                If txtNewSectionName.Text.Trim.ToLower = brfSection.Section.ToLower Then
                    'already here!
                    Return
                End If
            Next
            sSectionToAdd = txtNewSectionName.Text.Trim
            Cancelled = False
            oReturnValue = ReturnValues.NewSectionNameEntered
            Me.Close()
        End If
    End Sub
End Class
