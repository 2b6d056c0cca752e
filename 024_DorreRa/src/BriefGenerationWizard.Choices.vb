' Event handlers for the brief generation wizard window. The program selector's OK button records
' whether the classic or the new generator is used, storing it in mbClassicBriefGenerator and on
' oPageHandler. It then starts a short one-shot timer whose tick calls StartBriefGenerator. The
' ready-to-go combo shows one explanation label per choice and reads the same flag to decide
' whether to add a warning for large briefs. Other handlers set document regeneration flags in the
' preprocessing list and show or hide the bespoke layout groups.
Imports KHDocManager
Imports KHDocFolderTree
Imports KHCaseImport
Imports KHShared
Imports KHShared.KHDocuments
Imports DevExpress.Xpf.Scheduler
Imports DevExpress.Xpf.Grid
Imports BelnoRen
Imports KHAzureFunctions
Imports System.Threading
Imports System.Windows
Imports System.Windows.Controls

Partial Public Class BriefGenerationWizard
    Inherits System.Windows.Window
        'Brief Generator
    'MAIN
    Private Sub cboReadyToGo_SelectionChanged(sender As Object, e As SelectionChangedEventArgs) Handles cboReadyToGo.SelectionChanged
        Dim iIndex As Integer = cboReadyToGo.SelectedIndex

        ' If the first explanation label is not yet assigned, the handler leaves everything
        ' unchanged.
        If lblReadyExplain0 Is Nothing Then
            Return
        End If

        ' All five labels are hidden first so that at most the one matching the index ends up
        ' visible. An index of -1 or above 4 leaves them all hidden.
        lblReadyExplain0.Visibility = Windows.Visibility.Collapsed
        lblReadyExplain1.Visibility = Windows.Visibility.Collapsed
        lblReadyExplain2.Visibility = Windows.Visibility.Collapsed
        lblReadyExplain3.Visibility = Windows.Visibility.Collapsed
        lblReadyExplain4.Visibility = Windows.Visibility.Collapsed

        Select Case Me.cboReadyToGo.SelectedIndex
            Case 0
                lblReadyExplain0.Visibility = Windows.Visibility.Visible
            Case 1
                lblReadyExplain1.Visibility = Windows.Visibility.Visible
                ' The warning depends on the generator chosen in BGenProgramSelectorOk_Click. Only
                ' choices 1 to 3 carry it; choices 0 and 4 have no warning run.
                If mbClassicBriefGenerator Then
                    rNotRecommended1.Text = "This is not recommended for large Briefs."
                Else
                    rNotRecommended1.Text = String.Empty
                End If
            Case 2
                lblReadyExplain2.Visibility = Windows.Visibility.Visible
                If mbClassicBriefGenerator Then
                    rNotRecommended2.Text = "This is not recommended for large Briefs."
                Else
                    rNotRecommended2.Text = String.Empty
                End If
            Case 3
                lblReadyExplain3.Visibility = Windows.Visibility.Visible
                If mbClassicBriefGenerator Then
                    rNotRecommended3.Text = "This is not recommended for large Briefs."
                Else
                    rNotRecommended3.Text = String.Empty
                End If
            Case 4
                lblReadyExplain4.Visibility = Windows.Visibility.Visible
        End Select
    End Sub
    Private Sub mdtStart_Tick(sender As Object, e As EventArgs) Handles mdtStart.Tick
        ' The timer is stopped, disabled and released before the generator starts, so each OK
        ' click starts the generator only once.
        mdtStart.Stop()
        mdtStart.Enabled = False
        Me.mdtStart = Nothing

        StartBriefGenerator()
    End Sub
    'PREPROCESSING
    Private Sub ProcessCBAll(sender As Object, e As System.Windows.RoutedEventArgs)
        Dim colSources As List(Of BriefSectionItem) = Me.lvGenPreprocessing.ItemsSource
        For Each sectionItem In colSources
            For Each oBriefDoc In sectionItem.SectionDocuments
                ' An out-of-date mirror is always marked for regeneration whatever the checkbox
                ' says. Only up-to-date documents follow it, so unchecking the box leaves stale
                ' documents set to True.
                If oBriefDoc.MirrorUpToDate = False Then

                    oBriefDoc.MirrorRegenerate = True

                Else
                    Try
                        ' If the sender is not a CheckBox, or IsChecked is null, the exception is
                        ' swallowed and the flag keeps its previous value.
                        oBriefDoc.MirrorRegenerate = (TryCast(sender, System.Windows.Controls.CheckBox)).IsChecked.Value
                    Catch
                        'Continue
                    End Try

                End If
            Next
        Next

        ' Clearing and then reassigning the same list makes the view rebind and show the changed
        ' flags.
        Me.lvGenPreprocessing.ItemsSource = Nothing
        Me.lvGenPreprocessing.ItemsSource = colSources
    End Sub
    'RENDER SETTINGS
    Private Sub BGenProgramSelectorOk_Click(sender As Object, e As RoutedEventArgs) Handles BGenProgramSelectorOk.Click
        ' A null or unchecked "new" option selects the classic generator.
        If Me.BGenProgamSelectorNew.IsChecked.GetValueOrDefault() Then
            mbClassicBriefGenerator = False
            Me.oPageHandler.ClassicGenerator = False
        Else
            mbClassicBriefGenerator = True
            Me.oPageHandler.ClassicGenerator = True
        End If

        ' With a 100 ms timer, StartBriefGenerator runs only after this click handler has
        ' returned.
        mdtStart = New System.Windows.Forms.Timer
        mdtStart.Interval = 100
        mdtStart.Start()
    End Sub
    Private Sub BGenProgramSelectorCancel_Click(sender As Object, e As RoutedEventArgs) Handles BGenProgramSelectorCancel.Click
        Me.Close()
    End Sub
    Private Sub cbUseBespokeValues_Checked(sender As Object, e As RoutedEventArgs) Handles cbUseBespokeValues.Checked, cbUseBespokeValues.Unchecked
        ' A null checked state counts as unchecked, which hides all three bespoke groups.
        If cbUseBespokeValues.IsChecked.GetValueOrDefault() Then
            gAsposeBespokeFooter.Visibility = Windows.Visibility.Visible
            gAsposeBespokeTOCPage.Visibility = Windows.Visibility.Visible
            gAsposeBespokeTOCSectionNaming.Visibility = Windows.Visibility.Visible
        Else
            gAsposeBespokeFooter.Visibility = Windows.Visibility.Collapsed
            gAsposeBespokeTOCPage.Visibility = Windows.Visibility.Collapsed
            gAsposeBespokeTOCSectionNaming.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

End Class
