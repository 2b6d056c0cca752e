' Implements a maintenance ribbon bar where most buttons and popup entries open a modal editing
' dialog owned by the window hosting the bar. RefreshDataContext applies the current user's access
' and then shows or hides items according to system settings. Clicks arrive through two
' dispatchers: ClickRibbonBarItem for ImageButtons on the bar and tmrClickedRibbonBarItem_Tick for
' Grid entries. Both switch on the sender's Name and show a debug message for names they do not
' recognise. A group of mouse handlers shares one flag and a watched owner window to decide when
' the general types popup closes. After the mark-time and time write-off dialogs close, any
' visible time ledger page in the main window is reloaded.
Imports KHCommonControls.SharedProc
Imports KHSkins
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input

''' <summary>
''' Interaction logic for RibbonBarMaintenance.xaml
''' </summary>
Public Class RibbonBarMaintenance
    Implements IRibbonBar

    ''' <summary>
    ''' Applies CurrentUser's control access to this bar first, so the visibility settings that
    ''' follow override whatever that call leaves for those elements. With the claim system on, the
    ''' Sheriff EFT group is shown. Otherwise only the button's border is removed and gSheriffEFT
    ''' keeps its current visibility. The UDF view maintenance item is collapsed for supervisors and
    ''' visible for everyone else.
    ''' </summary>
    Public Sub RefreshDataContext() Implements IRibbonBar.RefreshDataContext
        CurrentUser.SetControlAccess(Me)
        If ClaimSystemEnabled Then
            gSheriffEFT.Visibility = Windows.Visibility.Visible
        Else
            bSheriffEFT.BorderThickness = New System.Windows.Thickness(0)
        End If
        If KHSkin.IsSupervisor Then
            dp_UDFViewMaintenance.Visibility = Visibility.Collapsed
        Else
            dp_UDFViewMaintenance.Visibility = Visibility.Visible
        End If
    End Sub


    ''' <summary>
    ''' Most Maintain methods below follow this shape and ignore the dialog result. The dialog's
    ''' Owner is the window hosting this bar, so the dialog stays above that window, and ShowDialog
    ''' blocks until the user closes it.
    ''' </summary>
    Private Sub MaintainKYCType()
        Dim oWindow As New KycTypeMaintenanceWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainClientType()
        Dim oWindow As New ClientTypeDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainIntroBy()
        Dim oWindow As New DepartmentMaintenanceWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainHandlerCodes()
        Dim oWindow As New HandlerCodesDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub


    Private Sub MaintainCategoryTypes()
        Dim oWindow As New CategoryTypeDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub


    Private Sub MaintainContactCategory()
        Dim oWindow As New ContactCategoryDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' _Choice is passed through to the dialog unchanged; the ImageButton dispatcher passes 0 for
    ''' dpMarktime and 1 for dpUnMarkTime.
    ''' </summary>
    Private Sub MaintainMarktime(_Choice As Integer)
        Dim MarktimeWindow = New MaintainMarkTimeasBilledClient(_Choice) With {.Owner = System.Windows.Window.GetWindow(Me)}
        MarktimeWindow.ShowDialog()
        ' DialogResult is a nullable Boolean, so only an explicit True triggers the reload; False
        ' or Nothing leaves the ledger as it is.
        If MarktimeWindow.DialogResult = True Then
            Dim oLedgerPage As TimeLedgerPage = Nothing
            ' The guard keeps the first TimeLedgerPage found. With children [Grid, page A, page
            ' B], the loop ends holding A, and B is never reloaded.
            For Each oChild As Object In oMainWindow.MainCenterForm.gCenterPage.Children
                If oLedgerPage Is Nothing Then oLedgerPage = TryCast(oChild, TimeLedgerPage)
            Next
            ' A ledger page that is present but not visible is skipped, as is the case where no
            ' ledger page exists.
            If oLedgerPage IsNot Nothing AndAlso oLedgerPage.Visibility = Visibility.Visible Then oLedgerPage.ReloadPage()
        End If
    End Sub


    Private Sub MaintainDepartments()
        Dim oWindow As New DepartmentsDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainWorkTypes()
        Dim oWindow As New MaintainWorkTypesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainMaritalStatus()
        Dim oWindow As New MaintainMaritalStatusWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub
    Private Sub MaintainNationalities()
        Dim oWindow As New MaintainNationalitiesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainFileColour()
        Dim oWindow As New FileColourDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainFeeEarner()
        Dim oWindow As New FeeEarnerDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' The ledger refresh runs after the write-off dialog closes whatever its result, because
    ''' RefreshTimeledger is called unconditionally.
    ''' </summary>
    Private Sub MaintainTimeWriteOff()

        Dim oWindow As New TimeWriteOffWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()

        RefreshTimeledger()
    End Sub

    ''' <summary>
    ''' Uses the same lookup as MaintainMarktime: the first TimeLedgerPage among the center page
    ''' children is reloaded only when visible, and nothing happens when none is present.
    ''' </summary>
    Private Sub RefreshTimeledger()
        Dim oLedgerPage As TimeLedgerPage = Nothing
        For Each oChild As Object In oMainWindow.MainCenterForm.gCenterPage.Children
            If oLedgerPage Is Nothing Then oLedgerPage = TryCast(oChild, TimeLedgerPage)
        Next
        If oLedgerPage IsNot Nothing AndAlso oLedgerPage.Visibility = Visibility.Visible Then oLedgerPage.ReloadPage()
    End Sub

    Private Sub MaintainTaxTypes()

        Dim oWindow As New MaintainTaxTypesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub
    Private Sub MaintainTasks()
        Dim oWindow As New MaintainTasksWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainAdminCodes()

        Dim oWindow As New MaintainAdminCodesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub
    Private Sub MaintainStandardNarratives()
        Dim oWindow As New MaintainStandardNarrativesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainBillingNarratives()
        Dim oWindow As New MaintainBillingNarrativesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainBranchCodes()
        Dim oWindow As New BranchCodeWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainChargeType()
        Dim oWindow As New ChargeTypeDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainTaxHead()
        Dim oWindow As New MaintainTaxHeadWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainSalutationCode()
        Dim oWindow As New SalutationCodeWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainUndertakingstatus()
        Dim oWindow As New MaintainUndertakingStatusWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainItemLocation()
        Dim oWindow As New MaintainLocationWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainItemTypes()
        Dim oWindow As New MaintainItemTypesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainFlagDescripiton()
        Dim oWindow As New MaintainFlagDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainPopupparagraphs()
        Dim oWindow As New MaintainDocumentParagraphWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainDocumentClasses()
        Dim oWindow As New WorkFlowDocumentClass("RibbonBar") With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub


    ''' <summary>
    ''' Any exception while creating or showing the import dialog is logged, so the ribbon stays
    ''' usable. The dialog is then disposed if it was constructed, and errors from Dispose are
    ''' swallowed too.
    ''' </summary>
    Private Sub CaseDiaryImport()

        Dim m_oCaseDimport As CaseDiaryImportDialog = Nothing
        Try

            m_oCaseDimport = New CaseDiaryImportDialog
            m_oCaseDimport.Owner = System.Windows.Window.GetWindow(Me)
            m_oCaseDimport.ShowDialog()
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try


        If m_oCaseDimport IsNot Nothing Then

            Try

                m_oCaseDimport.Dispose()

            Catch

            End Try


        End If

        m_oCaseDimport = Nothing

    End Sub

    ''' <summary>
    ''' Holds the hosting window cast to DatabaseWindow, assigned in ClickGenTypeDropdown each time
    ''' the popup is about to open.
    ''' </summary>
    Private WithEvents m_oME As DatabaseWindow

    ''' <summary>
    ''' The main window reference is captured only when the popup is about to open, and the Open
    ''' state is then toggled. CType raises InvalidCastException if this control is not hosted in a
    ''' DatabaseWindow.
    ''' </summary>
    Private Sub ClickGenTypeDropdown()

        If gGeneralTypesAndStatusesPopup.IsOpen = False Then m_oME = CType(System.Windows.Window.GetWindow(Me), DatabaseWindow)

        gGeneralTypesAndStatusesPopup.IsOpen = Not gGeneralTypesAndStatusesPopup.IsOpen
    End Sub

    Private Sub MaintainOccupation()
        Dim oWindow As New MaintainOccupationWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainContactType()
        Dim oWindow As New MaintainContactTypeWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainClientGroup()
        Dim oWindow As New ClientGroupDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainChargearrangement()
        Dim oWindow As New ChargeArrangementDialog("ChargeArrangement") With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub


    Private Sub MaintainHandlerChargeGroup()
        Dim oWindow As New MaintainChargeGroupsWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainStatusCodes()
        Dim oWindow As New MaintainStatusCodesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainUDFCategory()
        Dim oWindow As New MaintainAddUDFCategoryWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainSDLTFormParameter()
        Dim oWindow As New MaintainSdltParameterForm With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainUndertakingCategory()
        Dim oWindow As New MaintainUndertakingCategoryWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainIDCodes()
        Dim oWindow As New MaintainIdCodesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaitainOutlay()
        Dim oWindow As New MaintainOutlayCodesDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainKPIParameters()

        Dim oWindow As New MaintainKpiParametersWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' The leave handler closes the popup only while this flag is True. Moving over the Types
    ''' button sets it to False, and moving over the popup sets it back to True. As a result,
    ''' leaving the button towards the popup does not close the popup before the pointer reaches it.
    ''' </summary>
    Dim mbHaveBeenOverPopupUndertakings As Boolean = True

    Dim m_oGrid As Grid


    ''' <summary>
    ''' Any movement over the Types button clears the flag. A later leave then keeps the popup open
    ''' until the pointer has been over the popup again.
    ''' </summary>
    Private Sub dpPractice_MouseMove(sender As Object, e As MouseEventArgs) Handles dpPractice_Types.MouseMove
        mbHaveBeenOverPopupUndertakings = False
    End Sub
    ''' <summary>
    ''' Shared by the MouseLeave of both the button and the popup. Example: the popup is open and
    ''' the pointer leaves the button with the flag False, so the popup stays open. The pointer then
    ''' moves over the popup (flag True) and leaves it, so the popup closes.
    ''' </summary>
    Private Sub dpPractice_Types_MouseMove(sender As Object, e As MouseEventArgs) Handles dpPractice_Types.MouseLeave, gGeneralTypesAndStatusesPopup.MouseLeave
        If gGeneralTypesAndStatusesPopup.IsOpen And mbHaveBeenOverPopupUndertakings Then
            gGeneralTypesAndStatusesPopup.IsOpen = False
        End If
    End Sub

    ''' <summary>
    ''' Always opens rather than toggles the popup. It starts watching the owner window for moves
    ''' and clears the flag, so the first leave from the button keeps the popup open.
    ''' </summary>
    Private Sub dpPractice_Types_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles dpPractice_Types.MouseUp
        gGeneralTypesAndStatusesPopup.IsOpen = True
        m_oPopupUndertakingsOwner = System.Windows.Window.GetWindow(Me)
        mbHaveBeenOverPopupUndertakings = False
    End Sub

    ''' <summary>
    ''' Declared WithEvents, so assigning a window attaches the LocationChanged handler below and
    ''' assigning Nothing detaches it.
    ''' </summary>
    Private WithEvents m_oPopupUndertakingsOwner As Window

    ''' <summary>
    ''' Marks the popup as visited; e.Handled is set so later handlers on the route see the move as
    ''' handled.
    ''' </summary>
    Private Sub gGeneralTypesAndStatusesPopup_MouseMove(sender As Object, e As MouseEventArgs) Handles gGeneralTypesAndStatusesPopup.MouseMove
        mbHaveBeenOverPopupUndertakings = True
        e.Handled = True
    End Sub

    ''' <summary>
    ''' A WPF Popup does not follow its owner window, so moving the window closes the popup instead
    ''' of leaving it at the old position. Clearing the reference also detaches this handler until
    ''' the next MouseUp on the button.
    ''' </summary>
    Private Sub m_oPopupUndertakingsOwner_LocationChanged(sender As Object, e As EventArgs) Handles m_oPopupUndertakingsOwner.LocationChanged
        m_oPopupUndertakingsOwner = Nothing
        gGeneralTypesAndStatusesPopup.IsOpen = False
    End Sub

    ''' <summary>
    ''' Dispatches clicks on the popup's Grid entries by the sender's Name; a sender that is not a
    ''' Grid is ignored. An unlisted name is shown in a debug message box with one OK button rather
    ''' than being dropped, so a new entry in the markup needs a matching Case here.
    ''' </summary>
    Private Sub tmrClickedRibbonBarItem_Tick(sender As Object, e As EventArgs)
        Dim m_oBarItem As Grid

        m_oBarItem = TryCast(sender, Grid)

        If m_oBarItem IsNot Nothing Then

            Select Case m_oBarItem.Name

                Case "dpTypes_FileColour"
                    MaintainFileColour()
                Case "dpTypes_MaritalStatus"
                    MaintainMaritalStatus()
                Case "dpTypes_Nationalities"
                    MaintainNationalities()
                Case "dpTypes_PPSTaxTypes"
                    MaintainTaxTypes()
                Case "dpTypes_AdminCodes"
                    MaintainAdminCodes()
                Case "dpTypes_Tasks"
                    MaintainTasks()
                Case "dpTypes_StandardNarratives"
                    MaintainStandardNarratives()
                Case "dpTypes_BillingNarratives"
                    MaintainBillingNarratives()
                Case "dpTypes_UndertakingStatus"
                    MaintainUndertakingstatus()
                Case "dpTypes_ChargeTypes"
                    MaintainChargeType()
                Case "dpTypes_CategoryTypes"
                    MaintainCategoryTypes()
                Case "dpTypes_ItemTypes"
                    MaintainItemTypes()
                Case "dpTypes_TaxHead"
                    MaintainTaxHead()
                Case "dpTypes_SalutationCodes"
                    MaintainSalutationCode()
                Case "dpTypes_Locations"
                    MaintainItemLocation()
                Case "dpTypes_FlagDescription"
                    MaintainFlagDescripiton()
                Case "dpTypes_PopupParagraphs"
                    MaintainPopupparagraphs()
                Case "dpTypes_DocumentClasses"
                    MaintainDocumentClasses()
                Case "dpTypes_Occupation"
                    MaintainOccupation()
                Case "dpTypes_ContactType"
                    MaintainContactType()
                Case "dpTypes_ClientGroup"
                    MaintainClientGroup()
                Case "dpTypes_ChargeArrangement"
                    MaintainChargearrangement()
                Case "dpTypes_HandlerChargeGroup"
                    MaintainHandlerChargeGroup()
                Case "dpTypes_Branch"
                    MaintainBranchCodes()
                Case "dpTypes_StatusCodes"
                    MaintainStatusCodes()
                Case "dpTypes_Category"
                    MaintainUDFCategory()
                Case "dpSDLTFormParameter"
                    MaintainSDLTFormParameter()
                Case "dpUndertaking_Category"
                    MaintainUndertakingCategory()
                Case "dpKYCType"
                    MaintainKYCType()
                Case "dpIntroBy"
                    MaintainIntroBy()
                Case "dpClient_Type"
                    MaintainClientType()
                Case "dpIDCode"
                    MaintainIDCodes()
                Case "dpOutlayCode"
                    MaitainOutlay()
                Case "dpKPIParameters"
                    MaintainKPIParameters()
                ' This entry is only visible while registered post logging is enabled; see the
                ' popup Opened handler.
                Case "dpRegisteredPostTypes"
                    DoMaintainRegisteredPostTypes()
                Case "dpInterestCode"
                    MaintainInterestCodes()
                Case "dpCourtFeesParameters"
                    MaintainCourtFees()
                Case "dpDocTypeParameters"
                    MaintainDocumentType()
                Case "dpPrintLedgerCosts"
                    MaintainPrintLedgerCosts()
                Case "dpFeeTypes"
                    MaintainFeeTypes()
                Case Else

                    Dim _Buttons As New List(Of String)
                    _Buttons.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(System.Windows.Window.GetWindow(Me), m_oBarItem.Name, ResCode.GetResourceString("DebugMessage"), MessageDialog.IconType.Information, _Buttons, Nothing, 1)

            End Select

        End If

        m_oBarItem = Nothing

    End Sub

    ''' <summary>
    ''' Handles ImageButton clicks on the bar and closes the popup first for every click, so
    ''' choosing any bar item dismisses it. For dpPractice_Types, ClickGenTypeDropdown then finds
    ''' the popup closed, captures the window and toggles it to open, so that button always ends
    ''' with the popup showing.
    ''' </summary>
    Private Sub ClickRibbonBarItem(sender As Object, e As RoutedEventArgs)
        gGeneralTypesAndStatusesPopup.IsOpen = False
        Dim m_oBarItem As ImageButton = TryCast(sender, ImageButton)
        If m_oBarItem IsNot Nothing Then
            Select Case m_oBarItem.Name

                Case "dpPractice_HandlerCodes"
                    Call MaintainHandlerCodes()
                Case "dpPractice_Departments"
                    Call MaintainDepartments()
                Case "dpPractice_Worktypes"
                    Call MaintainWorkTypes()
                Case "dpPractice_FeeEarners"
                    Call MaintainFeeEarner()
                Case "dp_TimeWriteOff"
                    Call MaintainTimeWriteOff()
                Case "dpContacts_ContactCategories"
                    Call MaintainContactCategory()
                Case "dpContacts_ContactTypes"
                    Call MaintainContactType()
                Case "dpContacts_AssociateTypes"
                    ' Opened inline with the arguments 0 and an empty string rather than through a
                    ' separate Maintain method.
                    Dim oWindow As New CaseAssociateTypeWindow(0, "") With {.Owner = System.Windows.Window.GetWindow(Me)}
                    oWindow.ShowDialog()
                Case "dpPractice_Types"
                    Call ClickGenTypeDropdown()
                Case "dp_CaseDiaryImport"
                    Call CaseDiaryImport()
                Case "dpMarktime"
                    Call MaintainMarktime(0)
                Case "dpUnMarkTime"
                    Call MaintainMarktime(1)
                Case "dpSheriffEFTButton"
                    Call SheriffEFT()
                Case Else
                    Dim _Buttons As New List(Of String)
                    _Buttons.Add(KHSkin.GetResourceString("OkButton"))

                    ShowMessage(System.Windows.Window.GetWindow(Me), m_oBarItem.Name, ResCode.GetResourceString("DebugMessage"), MessageDialog.IconType.Information, _Buttons, Nothing, 1)

            End Select

        End If
    End Sub

    ''' <summary>
    ''' The window is constructed first and shown only if its Cancelled flag is still False after
    ''' construction.
    ''' </summary>
    Private Sub SheriffEFT()
        Dim oCash As New SheriffEftGenWindow
        If oCash IsNot Nothing AndAlso Not oCash.Cancelled Then oCash.ShowDialog()
    End Sub

    ''' <summary>
    ''' Clicking the expander image toggles the popup through the same path as the Types button, but
    ''' without closing it first, so a second click closes it again.
    ''' </summary>
    Private Sub img_OtherCodesExpandable_MouseUp(sender As Object, e As MouseButtonEventArgs) Handles img_OtherCodesExpandable.MouseUp
        ClickGenTypeDropdown()
    End Sub

    ''' <summary>
    ''' Checked on every opening, so a change to UseLogRegisteredPost takes effect the next time the
    ''' popup opens.
    ''' </summary>
    Private Sub gGeneralTypesAndStatusesPopup_Opened(sender As Object, e As EventArgs) Handles gGeneralTypesAndStatusesPopup.Opened
        If UseLogRegisteredPost Then
            dpRegisteredPostTypes.Visibility = Windows.Visibility.Visible
        Else
            dpRegisteredPostTypes.Visibility = Windows.Visibility.Collapsed
        End If
    End Sub

    ''' <summary>
    ''' Reached from the Grid dispatcher under the name dpRegisteredPostTypes.
    ''' </summary>
    Private Sub DoMaintainRegisteredPostTypes()
        Dim oWindow As New MaintainRegisteredPostTypesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    ''' <summary>
    ''' This method and the four after it are reached from the Grid dispatcher under dpInterestCode,
    ''' dpCourtFeesParameters, dpDocTypeParameters, dpPrintLedgerCosts and dpFeeTypes.
    ''' </summary>
    Private Sub MaintainInterestCodes()
        Dim oWindow As New InterestCodeWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainCourtFees()
        Dim oWindow As New CourtFeesWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainDocumentType()
        Dim oWindow As New FileTypeWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainPrintLedgerCosts()
        Dim oWindow As New PrintLedgerCostsDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub

    Private Sub MaintainFeeTypes()
        Dim oWindow As New FeeTypeMaintenanceWindow With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()
    End Sub


    ''' <summary>
    ''' Captions built from configurable labels are set after InitializeComponent, because the named
    ''' elements only exist from then on. For example, a FeeEarnerLabel of Solicitor gives the
    ''' caption Solicitors.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        dpContacts_AssociateTypes.Caption = AssociateLabel & " Types"

        ' The two remaining captions are each wrapped in a Try that swallows any error, so a
        ' failure there cannot stop construction; the AssociateTypes caption above has no such
        ' guard.
        Try
            If dp_CaseDiaryImport IsNot Nothing Then
                dp_CaseDiaryImport.Caption = CaseLabel & " Diary Import"
            End If
        Catch

        End Try

        Try
            If dpPractice_FeeEarners IsNot Nothing Then
                dpPractice_FeeEarners.Caption = FeeEarnerLabel & "s"
            End If
        Catch

        End Try


    End Sub

    ''' <summary>
    ''' Has no Handles clause; it opens the custom views dialog modally, owned by the hosting window
    ''' like the other dialogs.
    ''' </summary>
    Private Sub CustomViews(sender As Object, e As RoutedEventArgs)

        Dim oWindow As New MaintainCustomViewsDialog With {.Owner = System.Windows.Window.GetWindow(Me)}
        oWindow.ShowDialog()

    End Sub

End Class
