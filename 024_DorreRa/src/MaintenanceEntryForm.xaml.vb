' Builds and runs one modal editor for many kinds of lookup record, chosen by the master-type
' string given to the constructor. The constructor assembles a layout group at run time, adds only
' the editors that kind needs, and registers each one under a fixed name. The save handler finds
' those editors again through FindName, so the names used in both places must match exactly.
' Saving checks the code and description, runs scalar duplicate queries that report "True" on a
' clash, writes through one of several keyed statements, and closes with a positive dialog result.
' Key handlers keep the code and description masks in step with per-type length tables, and edits
' to the description re-colour the picker for file colours. An empty code argument means a new
' record; otherwise the code is shown and is usually locked.
Option Explicit On

Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Drawing
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports DevExpress.Xpf.Editors
Imports DevExpress.Xpf.LayoutControl
Imports KHCommonControls
Imports KHSkins

''' <summary>
''' Modal dialog that implements the IDialog hooks; its editors come from the constructor rather
''' than from markup, apart from the Dynamiccontrol host, the FileColourPicker and the save and
''' cancel buttons.
''' </summary>
Public Class MaintenanceEntryWindow
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' Set at the end of a successful save to the text in the code box, so a caller can read the
    ''' saved code after the dialog returns. Because it is Shared, it holds the value from whichever
    ''' instance saved last.
    ''' </summary>
    Public Shared Property Category_Code() As String

    ''' <summary>
    ''' Holds the ustatus argument, which each type uses differently. It is the department text for
    ''' Tasks, the existing code for SDLTForm, the add-or-edit flag for CourtFees and FileColour,
    ''' and the location key for PrintLedgerCosts.
    ''' </summary>
    Private _StatusCode As String
    ''' <summary>
    ''' Selects the record kind and drives every branch of layout, masking, validation and saving.
    ''' Each comparison is an exact string match, so callers must pass the same spelling and
    ''' spacing, for example "Contact Type" with its space and "Worktypes" without one.
    ''' </summary>
    Private mastertype As String = ""
    ''' <summary>
    ''' The code given to the constructor. Empty means the dialog is adding a record. A non-empty
    ''' value turns on the edit paths: duplicate checks that run only when the code changed, the key
    ''' for Undertaking and UDFCategory, the record ID for PrintLedgerCosts and the ID attribute for
    ''' FeeTypes.
    ''' </summary>
    Private mastercode As String = ""
    Private maxcodelen As Integer = 0
    Private Billnumber As Integer = 0
    ''' <summary>
    ''' The maximum code length, taken from a per-type table. The constructor and keypress_text each
    ''' fill it from identical Select Case tables, so any change to one table must be made in the
    ''' other as well, or the mask will change after the first keystroke.
    ''' </summary>
    Private codeLength As Integer = 0
#Region "Window Interface"

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' Shows the colour picker only for file colours. Every other type leaves the picker at the
    ''' visibility set in markup.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        If mastertype = "FileColour" Then
            FileColourPicker.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    ''' <summary>
    ''' Closing goes through the interface's timer hook with preview clearing requested, so any
    ''' timer clean-up added there also runs when the window is closed with Escape, Cancel or a
    ''' save.
    ''' </summary>
    Private Sub Window_Closing(sender As Object, e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)

    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
#End Region
    ''' <summary>
    ''' Builds only the markup content. mastertype stays empty, so no editors are generated, and the
    ''' save handler's FindName lookups find nothing to read.
    ''' </summary>
    Public Sub New()
        InitializeComponent()
    End Sub

    ''' <summary>
    ''' Several arguments mean different things per type. retired carries the tax head for Charge
    ''' Type, the default rate for HandlerChargeGroup and Tasks, and a level letter for ID Code.
    ''' childcare carries a "**"-separated record for Tasks and a flag for Worktypes and Location.
    ''' filecolourvalue is an ARGB colour for FileColour and a bill number for Billing.
    ''' </summary>
    Sub New(ByVal code As String, Optional ByVal mastername As String = "", Optional ByVal desc As String = "", Optional ByVal ustatus As String = "", Optional ByVal retired As String = "",
                                       Optional ByVal childcare As String = "", Optional ByVal filecolourvalue As Integer = -1, Optional ByVal Clientcharge As Integer = 0, Optional ByVal Value As Decimal = 0, Optional ByVal ClientValue As Decimal = 0)

        ' This call is required by the designer.
        InitializeComponent()
        ' ustatus is stored before any layout work because the Tasks department combo and the
        ' PrintLedgerCosts lookup later in this constructor read _StatusCode.
        _StatusCode = ustatus
        ' Add any initialization after the InitializeComponent() call.
        mastertype = mastername
        mastercode = code

        ' These four types show a tall description box of 150 units that wraps text, so the window
        ' is widened to give that box room.
        If mastertype = "ClientType" Or mastertype = "IntroBy" Or mastertype = "ID Code" Or mastertype = "KYCType" Then
            Me.Width = 570
        End If
        ' Billing needs a taller window for its multi-line description. It also reuses
        ' filecolourvalue as its bill number, which the save handler writes as @RGBColour.
        If mastertype = "Billing" Then
            Me.Height = 255
            Billnumber = filecolourvalue
        End If
        ' Clears the host panel so that the layout group built below is its only child.
        Dynamiccontrol.Children.Clear()

        ' The whole form is one vertical group box. Each editor is wrapped in a LayoutItem whose
        ' Label is the caption shown beside it, and the items appear in the order they are added.
        Dim layout As New LayoutGroup
        layout.Orientation = Orientation.Vertical
        layout.View = LayoutGroupView.GroupBox
        ' Fixed group heights for the shorter forms. Types not named in these blocks keep the
        ' group's automatic height.
        If mastertype = "Departments" Or mastertype = "FeeEarners" Or mastertype = "Charge Type" Or mastertype = "Occupation" Or mastertype = "Contact Type" Or
           mastertype = "StatusCodes" Or mastertype = "Maritals" Or mastertype = "Admin Codes" Or mastertype = "Standard Narratives" Or mastertype = "FileColour" Or mastertype = "Undertaking" Or mastertype = "Interest" Then
            layout.Height = 150
        End If

        If mastertype = "Tasks" Then
            layout.Height = 300
        End If
        If mastertype = "Billing" Then
            layout.Height = 250
        End If
        If mastertype = "Location" Then
            layout.Height = 165
        End If
        If mastertype = "CourtFees" Then
            layout.Height = 180
        End If
        If mastertype = "PrintLedgerCosts" Then
            layout.Height = 120
        End If
        If mastertype = "FeeType" Then
            layout.Height = 120
        End If
        ' An empty code means a new record, so the header reads "Add …". Otherwise it reads
        ' "Change …". Types without their own Case get a header built from the master-type string
        ' itself.
        If code = "" Then
            Select Case mastertype
                Case "Departments"
                    layout.Header = "Add Department"
                Case "Worktypes"
                    layout.Header = "Add Work Type"
                Case "FeeEarners"
                    layout.Header = "Add " & SharedProc.FeeEarnerLabel
                Case "FileColour"
                    layout.Header = "Add File Colour"
                Case "Maritals"
                    layout.Header = "Add Marital Status"
                Case "National"
                    layout.Header = "Add Nationalities"
                Case "Admin Codes"
                    layout.Header = "Add Admin Code"
                Case "Undertaking"
                    layout.Header = "Add Undertaking Status"
                Case "Salutation"
                    layout.Header = "Add Salutation Code"
                Case "HandlerChargeGroup"
                    layout.Header = "Add Handler Charge Group"
                Case "KYCType"
                    layout.Header = "Add KYC Type"
                Case "Interest"
                    layout.Header = "Add Interest Code"
                Case "CourtFees"
                    layout.Header = "Add Court Fees"
                Case "PrintLedgerCosts"
                    layout.Header = "Add Document Reproduction Cost"
                Case "FeeTypes"
                    layout.Header = "Add Fee Type"
                Case Else
                    If mastertype = "Contact Type" Then
                        ' Contact Type takes its noun from ContactLabel, so the header follows the
                        ' configured wording instead of a fixed word.
                        layout.Header = "Add " & ContactLabel & " Type"
                    Else
                        ' Any "Client" in the type name is replaced by ClientLabel plus a space.
                        ' For "Client Group" that gives the label, two spaces and "Group", and the
                        ' second Replace collapses the double space to one.
                        layout.Header = "Add " & mastertype.Replace("Client", ClientLabel & " ").Replace("  ", " ")
                    End If
            End Select
        Else
            Select Case mastertype
                Case "Departments"
                    layout.Header = "Change Department"
                Case "Worktypes"
                    layout.Header = "Change Work Type"
                Case "FeeEarners"
                    layout.Header = "Change " & SharedProc.FeeEarnerLabel
                Case "FileColour"
                    layout.Header = "Change File Colour"
                Case "Maritals"
                    layout.Header = "Change Marital Status"
                Case "National"
                    layout.Header = "Change Nationalities"
                Case "Admin Codes"
                    layout.Header = "Change Admin Code"
                Case "Undertaking"
                    layout.Header = "Change Undertaking Status"
                Case "Salutation"
                    layout.Header = "Change Salutation Code"
                Case "HandlerChargeGroup"
                    layout.Header = "Change Handler Charge Group"
                Case "Interest"
                    layout.Header = "Change Interest Code"
                Case "CourtFees"
                    layout.Header = "Change Court Fees"
                Case "PrintLedgerCosts"
                    layout.Header = "Change Document Reproduction Cost"
                Case "FeeTypes"
                    layout.Header = "Change Fee Type"
                Case Else
                    If mastertype = "Contact Type" Then
                        layout.Header = "Change " & ContactLabel & " Type"
                    Else
                        layout.Header = "Change " & mastertype.Replace("Client", ClientLabel & " ").Replace("  ", " ")
                    End If
            End Select
        End If
        If mastertype = "Charge Type" Then
            ' Charge Type adds a tax-head combo at the top of the form. Its items come from the
            ' MaintainLoadMaster statement with @mastertype "Tax Head" and an empty @retired, and
            ' the "Tax Head" column is used for both display and value.
            Dim txt_taxhead As New ComboBoxEdit
            txt_taxhead.Name = "txt_taxhead"
            Dim dt As DataTable = New DataTable
            Dim oparam() As OleDbParameter = {New OleDbParameter("@mastertype", "Tax Head"), New OleDbParameter("@retired", "")}
            dt = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), oparam)
            txt_taxhead.ItemsSource = dt
            txt_taxhead.DisplayMember = "Tax Head"
            txt_taxhead.ValueMember = "Tax Head"
            ' When editing, the retired argument holds the current tax head and is placed in the
            ' combo's text. The save handler requires this text to be non-empty for Charge Type.
            If retired <> "" Then
                txt_taxhead.Text = retired
            End If
            Dim item_taxhead As New LayoutItem
            item_taxhead.Label = "Tax Head"
            ' RegisterName puts the control into this window's name scope so FindName can find it
            ' at save time. Registering the same name twice in one window throws, which is why
            ' each generated control uses a different name.
            Me.RegisterName("txt_taxhead", txt_taxhead)
            item_taxhead.Content = txt_taxhead
            layout.Children.Add(item_taxhead)
        End If


        If mastertype = "Occupation" Or mastertype = "Contact Type" Then
            ' A read-only type marker, "CCL" for Contact Type and "OCC" for Occupation, shown for
            ' reference only.
            Dim txt_type As New TextEdit
            txt_type.Name = "txt_Type"
            If mastertype = "Contact Type" Then
                txt_type.Text = "CCL"
            Else
                txt_type.Text = "OCC"
            End If
            txt_type.IsReadOnly = True
            Dim item_type As New LayoutItem
            item_type.Label = "Type"
            Me.RegisterName("txt_Type", txt_type)
            item_type.Content = txt_type
            layout.Children.Add(item_type)
        End If

        ' The code box. Its mask and MaxLength set here are provisional, because the Try block at
        ' the end of the constructor replaces both with the length-limited values from the
        ' codeLength table.
        Dim txt_code As New TextEdit
        txt_code.Name = "txt_code"
        txt_code.SelectAllOnGotFocus = False
        ' A space is used as the mask placeholder so that unfilled positions look blank instead of
        ' showing the default placeholder character.
        txt_code.MaskPlaceHolder = " "c
        ' Most types take letters, digits, "@" and "_" only, and are forced to upper case.
        ' Undertaking and UDFCategory also allow spaces and lower case, because their code box
        ' holds free text that is saved as the description.
        If mastertype <> "UDFCategory" And mastertype <> "Undertaking" Then
            txt_code.Mask = "[0-9a-zA-Z@_]*"
            txt_code.CharacterCasing = CharacterCasing.Upper
            txt_code.MaskUseAsDisplayFormat = True
        Else
            txt_code.Mask = "[0-9a-zA-Z@_ ]*"
        End If
        txt_code.MaskType = MaskType.RegEx
        ' When editing, the existing code is trimmed, shown and locked, so the duplicate checks in
        ' the save handler normally see an unchanged code.
        If code <> "" Then
            txt_code.Text = code.Trim
            txt_code.IsReadOnly = True
        End If
        ' SDLTForm stays editable even when editing, because its code box holds the form name. Its
        ' duplicate check uses _StatusCode as the key and the box text as the name.
        If mastertype = "SDLTForm" Then
            txt_code.IsReadOnly = False
        End If
        Dim item_code As New LayoutItem
        ' The caption of the code field follows the type. Any type not named here gets "Code".
        If mastertype = "FileColour" Then
            item_code.Label = "Colour Code"
        ElseIf mastertype = "Billing" Then
            item_code.Label = "Billing Code"
        ElseIf mastertype = "Branch Code" Then
            item_code.Label = "Branch Code"
        ElseIf mastertype = "Tax Head" Then
            item_code.Label = "Tax Head"
        ElseIf mastertype = "Charge Type" Then
            item_code.Label = "Charge Type"
        ElseIf mastertype = "Undertaking" Then
            item_code.Label = "Status"
        ElseIf mastertype = "Client Group" Then
            item_code.Label = "Group Code"
        ElseIf mastertype = "UDFCategory" Then
            item_code.Label = "Category"
        ElseIf mastertype = "SDLTForm" Then
            item_code.Label = "Form Name"
        ElseIf mastertype = "KYCType" Or mastertype = "IntroBy" Or mastertype = "ClientType" Then
            item_code.Label = "ID"
        Else
            item_code.Label = "Code"
        End If

        Me.RegisterName("txt_code", txt_code)
        ' Every key press in the code box reapplies the length-limited mask through keypress_text.
        AddHandler txt_code.KeyDown, AddressOf keypress_text
        item_code.Content = txt_code
        ' These types hide the code field. For a new record it is filled with 0, which becomes the
        ' text "0", so the save handler's empty-code check passes and "0" is written as @code.
        ' PrintLedgerCosts later receives its real ID in this box.
        If mastertype = "ClientType" Or mastertype = "IntroBy" Or mastertype = "KYCType" Or mastertype = "PrintLedgerCosts" Or mastertype = "FeeTypes" Then
            If code = "" Then
                txt_code.Text = 0
            End If
            txt_code.Visibility = Windows.Visibility.Collapsed
            item_code.Visibility = Windows.Visibility.Collapsed
        End If

        layout.Children.Add(item_code)

        ' The description box. Its mask limits length through DecriptionLength and allows letters,
        ' digits, space and a fixed set of punctuation.
        Dim txt_desc As New TextEdit
        txt_desc.Name = "txt_desc"
        txt_desc.SelectAllOnGotFocus = False
        ' The five types with a tall free-text description are left unmasked here, so they are
        ' limited only by the MaxLength set further down. keypress_text_desc still applies the
        ' mask to them on each key press.
        If mastertype <> "ClientType" And mastertype <> "IntroBy" And mastertype <> "ID Code" And mastertype <> "KYCType" _
        And mastertype <> "Billing" Then

            ' DecriptionLength returns the limit as text. For "Salutation" it returns "9", so the
            ' mask ends in {1,9} and allows one to nine characters.
            Dim iLength As String = DecriptionLength()
            txt_desc.Mask = "[0-9A-Za-z,.;:#@_'\\\/\[\](){}?!\- ]{1," + iLength.ToString + "}"
            txt_desc.MaskPlaceHolder = " "c
            txt_desc.MaskType = MaskType.RegEx
            txt_desc.HorizontalScrollBarVisibility = ScrollBarVisibility.Auto
        End If
        Me.RegisterName("txt_desc", txt_desc)
        ' The description is trimmed before display so that padded database values do not count
        ' against the mask length.
        If desc <> "" Then
            txt_desc.Text = desc.Trim
        End If
        Dim item_desc As New LayoutItem
        ' Per-type captions and length limits. The txt_code.MaxLength values set in this block are
        ' later overwritten by the codeLength table; FeeEarners, for example, ends with 5 rather
        ' than 40.
        Select Case mastertype
            Case "FeeEarners"
                txt_code.MaxLength = 40
                item_desc.Label = "Name"
            Case "FileColour"
                txt_code.MaxLength = 3
                item_desc.Label = "Colour Description"
                txt_desc.MaxLength = 20
                ' The argument is read as a packed ARGB integer. With the default -1 every bit is
                ' set, so the colour is opaque white (A, R, G and B all 255) before it is copied
                ' into the picker as a WPF colour.
                Dim col As Color = Color.FromArgb(filecolourvalue)
                FileColourPicker.EditValue = Windows.Media.Color.FromArgb(col.A, col.R, col.G, col.B)
            Case "Billing"
                ' Billing's description height is set again a few lines below to 150, which is the
                ' value that stays.
                txt_desc.Height = 35
                txt_code.MaxLength = 20
                item_desc.Label = "Description"
                txt_desc.Height = 125 + 25
                txt_desc.AcceptsReturn = True
                txt_desc.TextWrapping = TextWrapping.Wrap
                txt_desc.VerticalContentAlignment = VerticalAlignment.Top
            Case "Undertaking"
                txt_code.MaxLength = 29
            Case "Location"
                txt_code.MaxLength = 10
                txt_desc.MaxLength = 10
                item_desc.Label = "Description"
            Case "Occupation"
                txt_code.MaxLength = 3
                txt_desc.MaxLength = 100
                item_desc.Label = "Description"
            Case "Client Group"
                txt_code.MaxLength = 10
                txt_desc.MaxLength = 40
                item_desc.Label = "Group Name"
            Case "Contact Type"
                txt_code.MaxLength = 3
                txt_desc.MaxLength = 100
                item_desc.Label = "Description"
            Case "UDFCategory"
                txt_code.MaxLength = 100
            Case "SDLTForm"
                item_desc.Label = "Description"
                txt_code.MaxLength = 100
            ' The KYCType, ClientType, IntroBy and ID Code branches make the description a
            ' 150-unit-high, 150-character, multi-line box that wraps text, matching the wider
            ' window set for those types.
            Case "KYCType"
                item_desc.Label = "Description"
                txt_desc.Height = 125 + 25
                txt_desc.MaxLength = 150
                txt_desc.AcceptsReturn = True
                txt_desc.TextWrapping = TextWrapping.Wrap
                txt_desc.VerticalContentAlignment = VerticalAlignment.Top
            Case "ClientType"
                item_desc.Label = "Description"
                txt_desc.Height = 125 + 25
                txt_desc.MaxLength = 150
                txt_desc.AcceptsReturn = True
                txt_desc.TextWrapping = TextWrapping.Wrap
                txt_desc.VerticalContentAlignment = VerticalAlignment.Top
            Case "IntroBy"
                item_desc.Label = "Description"
                txt_desc.Height = 125 + 25
                txt_desc.MaxLength = 150
                txt_desc.AcceptsReturn = True
                txt_desc.TextWrapping = TextWrapping.Wrap
                txt_desc.VerticalContentAlignment = VerticalAlignment.Top
            Case "ID Code"
                item_desc.Label = "Description"
                txt_desc.Height = 125 + 25
                txt_desc.MaxLength = 150
                txt_desc.AcceptsReturn = True
                txt_desc.TextWrapping = TextWrapping.Wrap
                txt_desc.VerticalContentAlignment = VerticalAlignment.Top
            ' For PrintLedgerCosts the description field holds the page size. When editing, it is
            ' filled from the fetched record near the end of the constructor.
            Case "PrintLedgerCosts"
                txt_desc.MaxLength = 50
                item_desc.Label = "Size"
            Case "FeeTypes"
                txt_desc.MaxLength = 200
                item_desc.Label = "Description"
            Case Else
                txt_code.MaxLength = 50
                item_desc.Label = "Description"
        End Select
        AddHandler txt_desc.KeyDown, AddressOf keypress_text_desc
        AddHandler txt_desc.EditValueChanged, AddressOf textchanged_text_desc
        item_desc.Content = txt_desc
        layout.Children.Add(item_desc)

        ' Undertaking hides the description. When editing, the code box shows the status text from
        ' ustatus and is unlocked, because that text is what the save writes as @description while
        ' mastercode stays the key.
        If mastertype = "Undertaking" Then
            txt_desc.Visibility = Windows.Visibility.Hidden
            If code <> "" Then
                txt_code.Text = ustatus
                txt_code.IsReadOnly = False
            End If
        End If
        ' UDFCategory follows the same pattern as Undertaking: the description is hidden, and the
        ' code box holds the editable category text taken from ustatus.
        If mastertype = "UDFCategory" Then
            txt_desc.Visibility = Windows.Visibility.Hidden
            If code <> "" Then
                txt_code.Text = ustatus
                txt_code.IsReadOnly = False
            End If
        End If
        ' These types get a check box registered as chk_retired. For Tasks it means the Axle flag;
        ' for every other type it means Retired, and it is ticked only when retired is exactly
        ' "Y".
        If mastertype = "Departments" Or mastertype = "Worktypes" Or mastertype = "FeeEarners" Or mastertype = "Tasks" Or mastertype = "StatusCodes" Or
             mastertype = "Maritals" Or mastertype = "Admin Codes" Or mastertype = "Standard Narratives" Or mastertype = "Billing" Or
             mastertype = "FileColour" Or mastertype = "Undertaking" Or mastertype = "Location" Or mastertype = "Interest" Then
            Dim chk_retired As New CheckBox
            chk_retired.Name = "chk_retired"
            Me.RegisterName("chk_retired", chk_retired)
            Dim item_retired As New LayoutItem
            ' For Tasks, childcare is a "**"-separated record: part 0 is the charge-level letter,
            ' part 1 is the Axle flag, part 2 is the department code and part 3 is the numeric
            ' retired flag. For example, "C**Y**DEPT1**0" ticks Axle and selects 100%.
            If mastertype = "Tasks" Then
                If childcare <> "" Then
                    Dim saChildCare() As String = {}
                    ' Part 1 must exist. A non-empty childcare with no "**" raises an index error
                    ' here, which is outside the Try block, so it reaches the code that built the
                    ' dialog.
                    saChildCare = Split(childcare, "**")
                    If saChildCare(1) = "Y" Then chk_retired.IsChecked = True
                End If
                item_retired.Label = "Axle Task"
            Else
                item_retired.Label = "Retired"
                If retired <> "" Then
                    If retired = "Y" Then
                        chk_retired.IsChecked = True
                    End If
                End If

            End If
            item_retired.Content = chk_retired
            layout.Children.Add(item_retired)

        End If
        ' Worktypes adds a ChildCare check box that is ticked by "Y". It is registered as
        ' chk_childcare so that the Worktypes save can read it.
        If mastertype = "Worktypes" Then
            Dim chk_worktype As New CheckBox
            chk_worktype.Name = "chk_childcare"
            Me.RegisterName("chk_childcare", chk_worktype)
            If childcare <> "" Then
                If childcare = "Y" Then
                    chk_worktype.IsChecked = True
                End If
            End If

            Dim item_type As New LayoutItem
            item_type.Label = "ChildCare"
            item_type.Content = chk_worktype
            layout.Children.Add(item_type)

        Else
            ' Location reuses the chk_childcare name for an "Is Full" box. It is ticked by the
            ' string "True" rather than "Y", while the Location save still writes "Y" or "N".
            If mastertype = "Location" Then
                Dim chk_worktype As New CheckBox
                chk_worktype.Name = "chk_childcare"
                Me.RegisterName("chk_childcare", chk_worktype)
                If childcare <> "" Then
                    If childcare = "True" Then
                        chk_worktype.IsChecked = True
                    End If
                End If

                Dim item_type As New LayoutItem
                item_type.Label = "Is Full"
                item_type.Content = chk_worktype
                layout.Children.Add(item_type)
            End If
        End If
        If mastertype = "CourtFees" Then
            txt_code.MaxLength = 3
            txt_desc.MaxLength = 100
            Dim chk_type As New CheckBox
            chk_type.Name = "chk_ClientCharge"
            Me.RegisterName("chk_ClientCharge", chk_type)
            ' Any non-zero Clientcharge ticks the box; the save writes it back as 1 or 0.
            If Clientcharge = 0 Then

            Else
                chk_type.IsChecked = True
            End If
            Dim item_type As New LayoutItem
            item_type.Label = "Charge Cost to " + ClientLabel
            item_type.Content = chk_type
            layout.Children.Add(item_type)
        End If
        If mastertype = "CourtFees" Then
            ' Numeric masks use the format "#####0.00;(#####0.00)": up to six integer digits and
            ' two decimals, with negatives shown in parentheses. The save parses these fields with
            ' Convert.ToDecimal.
            Dim txt_value1 As New TextEdit
            txt_value1.Name = "txt_value1"
            txt_value1.Mask = "#####0.00;(#####0.00)"
            txt_value1.MaskUseAsDisplayFormat = True
            txt_value1.MaskType = MaskType.Numeric
            Me.RegisterName("txt_value1", txt_value1)
            ' The Decimal argument is converted implicitly to text for the masked box. With the
            ' default 0 the field starts at zero.
            txt_value1.Text = Value

            Dim item_value1 As New LayoutItem
            item_value1.Label = "Value"
            item_value1.Content = txt_value1
            layout.Children.Add(item_value1)
        End If
        If mastertype = "CourtFees" Then
            Dim txt_clientvalue As New TextEdit
            txt_clientvalue.Name = "txt_clientvalue"
            txt_clientvalue.Mask = "#####0.00;(#####0.00)"
            txt_clientvalue.MaskUseAsDisplayFormat = True
            txt_clientvalue.MaskType = MaskType.Numeric
            Me.RegisterName("txt_clientvalue", txt_clientvalue)
            txt_clientvalue.Text = ClientValue
            Dim item_value As New LayoutItem
            item_value.Label = ClientLabel + " Charge"
            item_value.Content = txt_clientvalue
            layout.Children.Add(item_value)
        End If

        ' HandlerChargeGroup's default rate arrives in the retired argument and is trimmed before
        ' display. The save sends the box text as @DefaultRate.
        If mastertype = "HandlerChargeGroup" Then
            Dim txt_default As New TextEdit
            txt_default.Name = "txt_default"
            txt_default.Mask = "#####0.00;(#####0.00)"
            txt_default.MaskUseAsDisplayFormat = True
            txt_default.MaskType = MaskType.Numeric
            If retired <> "" Then
                txt_default.Text = retired.Trim
            End If
            Me.RegisterName("txt_default", txt_default)
            Dim item_value As New LayoutItem
            item_value.Label = "Default Rate"
            item_value.Content = txt_default
            layout.Children.Add(item_value)
        End If
        ' ID Code shows three radio buttons in one group. Photographic is checked by default, and
        ' the save maps the buttons to the letters P, N and V.
        If mastertype = "ID Code" Then
            Dim optalevelcontainer As New LayoutGroup
            optalevelcontainer.View = LayoutGroupView.Group
            optalevelcontainer.Orientation = Orientation.Horizontal
            optalevelcontainer.Children.Clear()
            Dim rd_lA As New RadioButton
            rd_lA.Name = "rd_levelA"
            rd_lA.Content = "Photographic ID"
            rd_lA.IsChecked = True
            rd_lA.GroupName = "radio_level"
            Me.RegisterName("rd_levelA", rd_lA)
            optalevelcontainer.Children.Add(rd_lA)
            Dim rd_lB As New RadioButton
            rd_lB.Name = "rd_levelB"
            rd_lB.Content = "Non Photographic ID"
            rd_lB.GroupName = "radio_level"
            Me.RegisterName("rd_levelB", rd_lB)
            optalevelcontainer.Children.Add(rd_lB)
            Dim rd_lC As New RadioButton
            rd_lC.Name = "rd_levelC"
            rd_lC.Content = "Corporate Entities"
            rd_lC.GroupName = "radio_level"
            ' Only the third button gets a left margin, which separates it visually from the first
            ' two.
            rd_lC.Margin = New Windows.Thickness(15, 0, 0, 0)
            Me.RegisterName("rd_levelC", rd_lC)
            optalevelcontainer.Children.Add(rd_lC)

            ' The stored level letter selects a button. Any letter other than P, N or V falls back
            ' to Photographic, so the dialog never opens with no button selected.
            If retired <> "" Then
                Select Case retired
                    Case "P"
                        rd_lA.IsChecked = True
                    Case "N"
                        rd_lB.IsChecked = True
                    Case "V"
                        rd_lC.IsChecked = True
                    Case Else
                        rd_lA.IsChecked = True
                End Select
            End If

            layout.Children.Add(optalevelcontainer)
        End If
        ' Tasks adds a default-value box, a five-step charge-level group, a department combo and a
        ' second retired box. The default value is read from retired, but only when childcare is
        ' non-empty, that is, when editing.
        If mastertype = "Tasks" Then
            Dim txt_default As New TextEdit
            txt_default.Name = "txt_default"
            txt_default.Mask = "#####0.00;(#####0.00)"
            txt_default.MaskUseAsDisplayFormat = True
            txt_default.MaskType = MaskType.Numeric
            If childcare <> "" Then
                txt_default.Text = retired.Trim
            End If
            Me.RegisterName("txt_default", txt_default)
            Dim item_value As New LayoutItem
            item_value.Label = "Default"
            item_value.Content = txt_default
            layout.Children.Add(item_value)
            ' Charge levels A to E are shown as 33%, 67%, 100%, 133% and 167%. 100% (C) is
            ' preselected and is also the fallback for an unknown letter.
            Dim optalevelcontainer As New LayoutGroup
            optalevelcontainer.Height = 25 + 43
            optalevelcontainer.View = LayoutGroupView.GroupBox
            optalevelcontainer.Orientation = Orientation.Horizontal
            optalevelcontainer.Header = "Charge Level"
            optalevelcontainer.Children.Clear()
            Dim rd_lA As New RadioButton
            rd_lA.Name = "rd_levelA"
            rd_lA.Content = "33%"
            rd_lA.GroupName = "radio_level"
            Me.RegisterName("rd_levelA", rd_lA)
            optalevelcontainer.Children.Add(rd_lA)
            Dim rd_lB As New RadioButton
            rd_lB.Name = "rd_levelB"
            rd_lB.Content = "67%"
            rd_lB.GroupName = "radio_level"
            Me.RegisterName("rd_levelB", rd_lB)
            optalevelcontainer.Children.Add(rd_lB)
            Dim rd_lC As New RadioButton
            rd_lC.Name = "rd_levelC"
            rd_lC.Content = "100%"
            rd_lC.IsChecked = True
            rd_lC.GroupName = "radio_level"
            Me.RegisterName("rd_levelC", rd_lC)
            optalevelcontainer.Children.Add(rd_lC)
            Dim rd_lD As New RadioButton
            rd_lD.Name = "rd_levelD"
            rd_lD.Content = "133%"
            rd_lD.GroupName = "radio_level"
            Me.RegisterName("rd_levelD", rd_lD)
            optalevelcontainer.Children.Add(rd_lD)
            Dim rd_lE As New RadioButton
            rd_lE.Name = "rd_levelE"
            rd_lE.Content = "167%"
            rd_lE.GroupName = "radio_level"
            Me.RegisterName("rd_levelE", rd_lE)
            optalevelcontainer.Children.Add(rd_lE)

            ' Part 0 of the "**"-separated task record picks the button. For example, "D**N**…"
            ' selects 133%.
            If childcare <> "" Then
                Dim saChildCare() As String = {}
                saChildCare = Split(childcare, "**")
                Select Case saChildCare(0)
                    Case "A"
                        rd_lA.IsChecked = True
                    Case "B"
                        rd_lB.IsChecked = True
                    Case "C"
                        rd_lC.IsChecked = True
                    Case "D"
                        rd_lD.IsChecked = True
                    Case "E"
                        rd_lE.IsChecked = True
                    Case Else
                        rd_lC.IsChecked = True
                End Select
            End If

            layout.Children.Add(optalevelcontainer)
        End If
        ' The department combo lists the departments returned by MaintainLoadMaster for
        ' @mastertype "Departments" with @retired "N", and also passes the task's current
        ' department code as @Code.
        If mastertype = "Tasks" Then
            Dim cmbTask As New ComboBoxEdit
            cmbTask.Name = "cmbTask"
            Me.RegisterName("cmbTask", cmbTask)

            Dim item_type As New LayoutItem
            item_type.Label = "Department"

            Dim FormCMB As String = ""
            If childcare <> "" Then
                Dim saChildCare() As String = {}
                saChildCare = Split(childcare, "**")
                FormCMB = saChildCare(2)

            End If

            ' FormCMB is part 2 of the task record when editing and empty when adding, so the
            ' query receives an empty @Code for a new task.
            Dim odepartments As OleDbParameter() = {
                 New OleDbParameter("@mastertype", "Departments"),
                                   New OleDbParameter("@retired", "N"),
                                  New OleDbParameter("@Code", FormCMB)}

            Dim dtdepartments As DataTable = moKHD.FillDataTableWithoutTransaction(GetSQLStatement("MaintainLoadMaster"), odepartments)
            ' The primary key is cleared before a blank row is added, so the row cannot clash with
            ' a key constraint. AcceptChanges leaves that row as the only pending change.
            dtdepartments.PrimaryKey = Nothing
            dtdepartments.AcceptChanges()
            ' The blank row lets the user choose no department. Rows.Add expects three columns
            ' here, and sorting by Code ascending puts the empty code first.
            If dtdepartments IsNot Nothing AndAlso dtdepartments.Rows.Count > 0 Then
                dtdepartments.Rows.Add("", "", "")
                dtdepartments.DefaultView.Sort = "Code ASC"
            End If
            cmbTask.ValueMember = "CODE"
            cmbTask.DisplayMember = "Description"
            cmbTask.ItemsSource = dtdepartments.DefaultView

            ' Selects the stored department by its code through ValueMember.
            If childcare <> "" Then
                Dim saChildCare() As String = {}
                saChildCare = Split(childcare, "**")
                cmbTask.EditValue = saChildCare(2)
            End If

            ' A non-empty ustatus then overrides the shown text, so a caller can preset the
            ' department by its text, not only by its code.
            If _StatusCode <> "" Then

                cmbTask.Text = _StatusCode
            End If

            item_type.Content = cmbTask
            layout.Children.Add(item_type)

        End If
        ' A second retired check box, registered as chk_IsRetired because chk_retired already
        ' holds the Axle box for Tasks. It is ticked when part 3 of the task record equals 1.
        If mastertype = "Tasks" Then
            Dim chk_retired As New CheckBox
            chk_retired.Name = "chk_IsRetired"
            Me.RegisterName("chk_IsRetired", chk_retired)
            If childcare <> "" Then
                Dim saChildCare() As String = {}
                saChildCare = Split(childcare, "**")
                ' CDbl requires part 3 to be numeric. A record with fewer than four parts, or a
                ' non-numeric fourth part, throws before the Try block.
                If CDbl(saChildCare(3)) = 1 Then chk_retired.IsChecked = True
            End If

            Dim item_retired As New LayoutItem
            item_retired.Label = "Retired"
            item_retired.Content = chk_retired
            layout.Children.Add(item_retired)

        End If
        ' The finished group is attached before the Try block, so the form still appears even if
        ' the mask set-up or the PrintLedgerCosts lookup below fails.
        Dynamiccontrol.Children.Add(layout)
        ' Errors from here to the end of the constructor are logged and swallowed, and the dialog
        ' opens with whatever has been built so far.
        Try

            ' Maximum code length per type, with 3 for any type not listed. keypress_text keeps an
            ' identical copy of this table.
            Select Case mastertype
                Case "Billing"
                    codeLength = 20
                Case "Standard Narratives"
                    codeLength = 6
                Case "Branch Code"
                    codeLength = 3
                Case "Tax Head"
                    codeLength = 2
                Case "Salutation"
                    codeLength = 6
                Case "Charge Type"
                    codeLength = 2
                Case "Undertaking"
                    codeLength = 30
                Case "Category Type"
                    codeLength = 6
                Case "Location"
                    codeLength = 10
                Case "Departments"
                    codeLength = 5
                Case "FileColour"
                    codeLength = 3
                Case "National"
                    codeLength = 3
                Case "Tasks"
                    codeLength = 6
                Case "TaxType"
                    codeLength = 3
                Case "Maritals"
                    codeLength = 3
                Case "Worktypes"
                    codeLength = 4
                Case "FeeEarners"
                    codeLength = 5
                Case "Item Types"
                    codeLength = 3
                Case "Contact Category"
                    codeLength = 10
                Case "GroupModule"
                    codeLength = 150
                Case "Client Group"
                    codeLength = 10
                Case "UDFCategory"
                    codeLength = 100
                Case "SDLTForm"
                    codeLength = 100

                Case "Outlay Code"
                    codeLength = 4
                Case Else
                    codeLength = 3
            End Select
            ' The final code mask limits length with {1,n}. For Departments, codeLength 5 gives
            ' "[0-9A-Z@_]{1,5}". Undertaking and UDFCategory also accept lower case and space.
            If mastertype = "UDFCategory" Or mastertype = "Undertaking" Then
                txt_code.Mask = "[0-9A-Za-z@_ ]{1," + codeLength.ToString + "}"
                txt_code.MaxLength = codeLength
            Else
                txt_code.Mask = "[0-9A-Z@_]{1," + codeLength.ToString + "}"
                txt_code.MaxLength = codeLength
            End If
            ' PrintLedgerCosts adds an Is Colour box and a Cost box that starts at "0.00". Its
            ' code field is hidden, and mastercode carries the record ID.
            If mastertype = "PrintLedgerCosts" Then
                Dim chk_retired As New CheckBox
                chk_retired.Name = "chk_IsColour"
                Me.RegisterName("chk_IsColour", chk_retired)
                Dim item_retired As New LayoutItem
                item_retired.Label = "Is Colour"
                item_retired.Content = chk_retired
                layout.Children.Add(item_retired)
                Dim txt_cost As New TextEdit
                txt_cost.Name = "txt_cost"
                txt_cost.Mask = "#####0.00;(#####0.00)"
                txt_cost.Text = "0.00"
                txt_cost.MaskUseAsDisplayFormat = True
                txt_cost.MaskType = MaskType.Numeric
                Me.RegisterName("txt_cost", txt_cost)
                Dim item_value As New LayoutItem
                item_value.Label = "Cost"
                item_value.Content = txt_cost
                layout.Children.Add(item_value)
                If mastercode <> "" Then
                    ' When editing, the record is fetched by ID together with the location in
                    ' _StatusCode. Only the first row is used: Size goes to the description,
                    ' IsColour to the check box and Cost to the cost box.
                    Dim oDataSet As DataSet = FillDataSetWithoutTransactionStayConnected("FetchPrintLedgerCost", {mastercode, _StatusCode, ""})
                    If oDataSet IsNot Nothing Then
                        If oDataSet.Tables(0).Rows.Count > 0 Then
                            txt_desc.EditValue = oDataSet.Tables(0).Rows(0).Item("Size")
                            ' IsColour is compared after trimming and lower-casing, so "Yes", "YES
                            ' " and "yes" all tick the box. Any other value leaves it clear.
                            chk_retired.IsChecked = IIf(oDataSet.Tables(0).Rows(0).Item("IsColour").Trim.ToLower = "yes", True, False)
                            txt_cost.EditValue = oDataSet.Tables(0).Rows(0).Item("Cost")
                        End If
                    End If

                End If

            End If
        Catch ex As Exception
            ' Failures during the final set-up are logged through the application's handled-error
            ' path instead of stopping the dialog.
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Runs the checks in a fixed order: Charge Type fields, then an empty code, then an empty
    ''' description, then duplicates. Each failure shows a message and leaves the dialog open. Only
    ''' after all checks pass does it write the record, set DialogResult and publish the code.
    ''' </summary>
    Private Sub btn_save_Click(sender As Object, e As RoutedEventArgs) Handles btn_save.Click
        Try
            Dim ooparam() As OleDbParameter

            ' Charge Type first requires a tax head and a code, because its duplicate check and
            ' its insert both depend on the tax head.
            If mastertype = "Charge Type" Then
                If (TryCast(Me.FindName("txt_taxhead"), ComboBoxEdit).Text = "") Then
                    Dim buttons1 As New List(Of String)
                    buttons1.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), GetResourceString("SelectTaxHead"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                    Exit Sub
                End If
                If (TryCast(Me.FindName("txt_code"), TextEdit).Text.Trim = "") Then
                    Dim buttons1 As New List(Of String)
                    buttons1.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), GetResourceString("EnterChargeType"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                    Exit Sub
                End If
            End If

            ' Every type needs a non-empty trimmed code. Hidden code fields get "0" when the form
            ' is built, so this check only blocks types where the user types the code. The message
            ' wording depends on the type.
            If (TryCast(Me.FindName("txt_code"), TextEdit).Text.Trim = "") Then
                If mastertype = "Billing" Then
                    Dim buttons1 As New List(Of String)
                    buttons1.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), GetResourceString("EnterSearch"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                ElseIf mastertype = "Undertaking" Then
                    Dim buttons1 As New List(Of String)
                    buttons1.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), GetResourceString("EnterStatus"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                ElseIf mastertype = "Client Group" Then
                    Dim buttons1 As New List(Of String)
                    buttons1.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), GetResourceString("EnterGroupCode"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                ElseIf mastertype = "UDFCategory" Then
                    Dim buttons1 As New List(Of String)
                    buttons1.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), GetResourceString("UDFCategory"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                ElseIf mastertype = "SDLTForm" Then
                    Dim buttons1 As New List(Of String)
                    buttons1.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), GetResourceString("EnterSDLTName"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                Else
                    Dim buttons1 As New List(Of String)
                    buttons1.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), GetResourceString("EnterCode"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                End If
                Exit Sub
            End If

            ' An empty description blocks saving for every type except these five. Undertaking and
            ' UDFCategory hide their description, and Occupation, Client Group and Contact Type
            ' may save without one.
            If (TryCast(Me.FindName("txt_desc"), TextEdit).Text.Trim = "") And (mastertype <> "Undertaking") And (mastertype <> "UDFCategory") And (mastertype <> "Occupation") And (mastertype <> "Client Group") And (mastertype <> "Contact Type") Then
                If mastertype = "PrintLedgerCosts" Then
                    Dim buttons1 As New List(Of String)
                    buttons1.Add(KHSkin.GetResourceString("OkButton"))
                    ShowMessage(Window.GetWindow(Me), GetResourceString("EnterPageSize"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                Else
                    ' At this point Undertaking and UDFCategory have already been excluded, so
                    ' only FeeEarners reaches the inner branch and gets the "EnterName" message.
                    ' All other types get "EnterDescription".
                    If mastertype <> "Undertaking" And mastertype <> "FeeEarners" And mastertype <> "UDFCategory" Then
                        Dim buttons1 As New List(Of String)
                        buttons1.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), GetResourceString("EnterDescription"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                    Else
                        If mastertype = "FeeEarners" Then
                            Dim buttons1 As New List(Of String)
                            buttons1.Add(KHSkin.GetResourceString("OkButton"))
                            ShowMessage(Window.GetWindow(Me), GetResourceString("EnterName"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, buttons1, Nothing, 1)
                        End If

                    End If
                End If

                Exit Sub
            End If

            ' Charge Type looks for duplicates by code together with tax head. It checks when
            ' adding, or when editing only if the trimmed code differs from the original.
            If mastertype = "Charge Type" Then
                'code check
                If mastercode = "" Then
                    ooparam = {New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@taxhead", TryCast(Me.FindName("txt_taxhead"), ComboBoxEdit).EditValue)}
                    ' The scalar result is turned into a string and compared with "True". Any
                    ' other result, including Nothing, counts as no duplicate.
                    If CStr(moKHD.ExecuteScalar(GetSQLStatement("MaintainCheckChargeType"), ooparam, True)) = "True" Then
                        Dim buttons1 As New List(Of String)
                        buttons1.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), GetResourceString("CodeAlreadyExists", mastertype), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Information, buttons1, Nothing, 1)

                        Exit Sub
                    End If
                Else
                    ' When editing, an unchanged code skips the duplicate query, so saving a
                    ' record over itself is not reported as a clash.
                    If mastercode.Trim <> TryCast(Me.FindName("txt_code"), TextEdit).Text.Trim Then
                        ooparam = {New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@taxhead", TryCast(Me.FindName("txt_taxhead"), ComboBoxEdit).EditValue)}
                        If CStr(moKHD.ExecuteScalar(GetSQLStatement("MaintainCheckChargeType"), ooparam, True)) = "True" Then
                            Dim buttons1 As New List(Of String)
                            buttons1.Add(KHSkin.GetResourceString("OkButton"))
                            ShowMessage(Window.GetWindow(Me), GetResourceString("CodeAlreadyExists", mastertype), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Information, buttons1, Nothing, 1)

                            Exit Sub
                        End If
                    End If
                End If
            Else

                ' SDLTForm checks the name typed in the code box against the existing code in
                ' _StatusCode, and it runs this check whether adding or editing.
                If mastertype = "SDLTForm" Then
                    ooparam = {New OleDbParameter("@mastertype", mastertype),
                               New OleDbParameter("@code", _StatusCode),
                               New OleDbParameter("@Description", TryCast(Me.FindName("txt_code"), TextEdit).Text)}
                    If CStr(moKHD.ExecuteScalar(GetSQLStatement("MaintainCheckMaster"), ooparam, True)) = "True" Then
                        Dim buttons1 As New List(Of String)
                        buttons1.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), GetResourceString("CodeAlreadyExists", "SDLTForm"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Information, buttons1, Nothing, 1)

                        Exit Sub
                    End If
                ElseIf mastertype = "CourtFees" Then
                    ' CourtFees checks duplicates only when _StatusCode is empty, which is how the
                    ' caller marks a new entry.
                    If _StatusCode = "" Then
                        ooparam = {New OleDbParameter("@mastertype", mastertype),
                                 New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text),
                                   New OleDbParameter("@Description", "")}
                        If CStr(moKHD.ExecuteScalar(GetSQLStatement("MaintainCheckMaster"), ooparam, True)) = "True" Then
                            Dim buttons1 As New List(Of String)
                            buttons1.Add(KHSkin.GetResourceString("OkButton"))
                            ShowMessage(Window.GetWindow(Me), GetResourceString("CodeAlreadyExists", "Court Fees"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Information, buttons1, Nothing, 1)

                            Exit Sub
                        End If
                    End If

                ElseIf mastertype = "KYCType" Or mastertype = "IntroBy" Or mastertype = "ClientType" Then
                    ' KYCType, IntroBy and ClientType check code and description together, because
                    ' their code is the hidden "0" for new entries. The message passes "SDLTForm"
                    ' as its argument for these types too.
                    ooparam = {New OleDbParameter("@mastertype", mastertype),
                               New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text),
                               New OleDbParameter("@Description", TryCast(Me.FindName("txt_desc"), TextEdit).Text)}
                    If CStr(moKHD.ExecuteScalar(GetSQLStatement("MaintainCheckMaster"), ooparam, True)) = "True" Then
                        Dim buttons1 As New List(Of String)
                        buttons1.Add(KHSkin.GetResourceString("OkButton"))
                        ShowMessage(Window.GetWindow(Me), GetResourceString("CodeAlreadyExists", "SDLTForm"), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Information, buttons1, Nothing, 1)

                        Exit Sub
                    End If
                ElseIf mastertype <> "UDFCategory" And mastertype <> "Undertaking" Then
                    If mastercode = "" Then
                        ooparam = {New OleDbParameter("@mastertype", mastertype), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text)}
                        If CStr(moKHD.ExecuteScalar(GetSQLStatement("MaintainCheckMaster"), ooparam, True)) = "True" Then
                            Dim buttons1 As New List(Of String)
                            buttons1.Add(KHSkin.GetResourceString("OkButton"))
                            ' Some type keys are replaced by friendlier names for the message, for
                            ' example "Maritals" becomes "Marital Status". Other types pass their
                            ' key unchanged.
                            Dim isMaster As String = mastertype
                            If mastertype = "Maritals" Then
                                isMaster = "Marital Status"
                            ElseIf mastertype = "National" Then
                                isMaster = "Nationalities"
                            ElseIf mastertype = "HandlerChargeGroup" Then
                                isMaster = "Handler"
                            ElseIf mastertype = "Admin Codes" Then
                                isMaster = "Admin"
                            ElseIf mastertype = "ID Code" Then
                                isMaster = "ID"
                            ElseIf mastertype = "Interest" Then
                                isMaster = "Interest Code"
                            End If
                            ShowMessage(Window.GetWindow(Me), GetResourceString("CodeAlreadyExists", isMaster), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Information, buttons1, Nothing, 1)

                            Exit Sub
                        End If
                    Else
                        ' The edit-path query uses the trimmed code, while the add path above
                        ' passes the text as it stands.
                        If mastercode.Trim <> TryCast(Me.FindName("txt_code"), TextEdit).Text.Trim Then
                            ooparam = {New OleDbParameter("@mastertype", mastertype), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text.Trim)}
                            If CStr(moKHD.ExecuteScalar(GetSQLStatement("MaintainCheckMaster"), ooparam, True)) = "True" Then
                                Dim buttons1 As New List(Of String)
                                buttons1.Add(KHSkin.GetResourceString("OkButton"))
                                ShowMessage(Window.GetWindow(Me), GetResourceString("CodeAlreadyExists", mastertype), GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Information, buttons1, Nothing, 1)

                                Exit Sub
                            End If
                        End If
                    End If
                End If
            End If


            ' Each type writes through a keyed statement. Most use MaintainInsertMaster with
            ' @mastertype, @code, @description, @retired, @childcare and @RGBColour. @retired and
            ' @childcare are flags or extra values depending on the type, and @RGBColour is -1, an
            ' empty string or a type-specific value.
            Select Case mastertype
                Case "Departments"
                    Dim retired As String = ""
                    ' IsChecked is a nullable Boolean, so comparing it with True treats an unset
                    ' state as not ticked and writes "N".
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    Else
                        retired = "N"
                    End If
                    ' Whether this adds or updates is not decided here: the same insert statement
                    ' is used when editing, with the code that was locked in the form.
                    ooparam = {New OleDbParameter("@mastertype", "Departments"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)


                Case "Undertaking"
                    Dim retired As String = ""
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    Else
                        retired = "N"
                    End If
                    ' For Undertaking the key is the original mastercode, and the visible code box
                    ' text is sent as the description. A new status therefore goes out with an
                    ' empty @code.
                    ooparam = {New OleDbParameter("@mastertype", "Undertaking"), New OleDbParameter("@code", mastercode), New OleDbParameter("@description", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Worktypes"
                    Dim retired As String = "N"
                    Dim childcare As String = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    If TryCast(Me.FindName("chk_childcare"), CheckBox).IsChecked = True Then
                        childcare = "Y"
                    End If
                    ooparam = {New OleDbParameter("@mastertype", "Worktypes"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", childcare), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)

                Case "FeeEarners"
                    Dim retired As String = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    ooparam = {New OleDbParameter("@mastertype", "FeeEarners"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                ' FileColour builds an opaque colour from the picker, lets GetColour adjust it
                ' using the description, keeps only the 24 RGB bits, and stores the decimal RGB
                ' value, a code from GetColourCode twice, and the retired flag.
                Case "FileColour"
                    Dim retired As String = "N"
                    Dim RGBColour As Integer = 255
                    ' Alpha is fixed at 255 so the colour is fully opaque, whatever alpha the
                    ' picker holds.
                    Dim rgbColor As Color = Color.FromArgb(RGBColour, FileColourPicker.Color.R, FileColourPicker.Color.G, FileColourPicker.Color.B)
                    ' GetColour receives the description text and the picker's packed ARGB, so a
                    ' description it recognises can replace the picker's choice.
                    rgbColor = GetColour((TryCast(Me.FindName("txt_desc"), TextEdit).Text), rgbColor.ToArgb())
                    ' Masking with 16777215, which is 0xFFFFFF, drops the alpha byte. Opaque red,
                    ' ARGB -65536 (0xFFFF0000), becomes 16711680, and that positive number is what
                    ' is stored as text.
                    Dim intval As Integer = (rgbColor.ToArgb() And 16777215)
                    Dim iRGBval As String = intval.ToString
                    retired = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    ' The colour is resolved again from the description and the alpha-free value,
                    ' and the code used for both the hex and code parameters comes from this
                    ' second result.
                    rgbColor = GetColour((TryCast(Me.FindName("txt_desc"), TextEdit).Text), intval)
                    Dim rgbColor3 As String = GetColourCode(rgbColor)
                    Dim HEXVALUE As String = rgbColor3
                    ' FileColour bypasses the master insert and passes its six values by position
                    ' to MaintainInsertFileColour: code, description, RGB number, hex, colour code
                    ' and retired flag.
                    ExecuteNonQueryStayConnected("MaintainInsertFileColour", {TryCast(Me.FindName("txt_code"), TextEdit).Text, TryCast(Me.FindName("txt_desc"), TextEdit).Text, iRGBval, HEXVALUE, rgbColor3, retired})
                Case "Maritals"
                    Dim retired As String = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    ooparam = {New OleDbParameter("@mastertype", "Maritals"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Interest"
                    Dim retired As String = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    ooparam = {New OleDbParameter("@mastertype", "Interest"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "TaxType"
                    ' Types without a retired box send an empty @retired instead of "N".
                    ooparam = {New OleDbParameter("@mastertype", "TaxType"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)


                Case "National"
                    ooparam = {New OleDbParameter("@mastertype", "National"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)

                Case "Standard Narratives"
                    Dim retired As String = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    ooparam = {New OleDbParameter("@mastertype", "Standard Narratives"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Admin Codes"
                    Dim retired As String = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    ooparam = {New OleDbParameter("@mastertype", "Admin Codes"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Billing"
                    Dim retired As String = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    ' Billing sends the bill number received at construction as @RGBColour instead
                    ' of -1.
                    ooparam = {New OleDbParameter("@mastertype", "Billing"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", Billnumber)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "ID Code"
                    ' The checked radio button gives the level letter, and the letter travels in
                    ' the @retired slot. P is the starting value, so P is written if no button is
                    ' checked.
                    Dim ID As String = "P"
                    If TryCast(Me.FindName("rd_levelA"), RadioButton).IsChecked = True Then
                        ID = "P"
                    ElseIf TryCast(Me.FindName("rd_levelB"), RadioButton).IsChecked = True Then
                        ID = "N"
                    ElseIf TryCast(Me.FindName("rd_levelC"), RadioButton).IsChecked = True Then
                        ID = "V"
                    End If
                    ooparam = {New OleDbParameter("@mastertype", "ID Code"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ID), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Tasks"

                    ' Tasks writes through MaintainInsertorUpdateTasks with its own parameter
                    ' list. "Y" or "N" from the Axle box goes to @axle, and "1" or "0" from the
                    ' separate retired box goes to @IsRetired.
                    Dim retired As String = "N"
                    Dim IsRetired As String = "0"
                    Dim ChargeLevel As String = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    If TryCast(Me.FindName("chk_IsRetired"), CheckBox).IsChecked = True Then
                        IsRetired = "1"
                    End If

                    If TryCast(Me.FindName("rd_levelA"), RadioButton).IsChecked = True Then
                        ChargeLevel = "A"
                    ElseIf TryCast(Me.FindName("rd_levelB"), RadioButton).IsChecked = True Then
                        ChargeLevel = "B"
                    ElseIf TryCast(Me.FindName("rd_levelC"), RadioButton).IsChecked = True Then
                        ChargeLevel = "C"
                    ElseIf TryCast(Me.FindName("rd_levelD"), RadioButton).IsChecked = True Then
                        ChargeLevel = "D"
                    ElseIf TryCast(Me.FindName("rd_levelE"), RadioButton).IsChecked = True Then
                        ChargeLevel = "E"
                    End If
                    ' A department combo with nothing selected sends an empty string. The current
                    ' handler from CurrentUser is sent as @User.
                    ooparam = {New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text),
                               New OleDbParameter("@desc", TryCast(Me.FindName("txt_desc"), TextEdit).Text),
                               New OleDbParameter("@default", TryCast(Me.FindName("txt_default"), TextEdit).Text),
                               New OleDbParameter("@axle", retired),
                               New OleDbParameter("@chargelevel", ChargeLevel),
                               New OleDbParameter("@Department", If(TryCast(Me.FindName("cmbTask"), ComboBoxEdit).EditValue Is Nothing, "", TryCast(Me.FindName("cmbTask"), ComboBoxEdit).EditValue)),
                               New OleDbParameter("@IsRetired", IsRetired),
                               New OleDbParameter("@User", CurrentUser.msCurrentHandler)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertorUpdateTasks"), ooparam, True)

                Case "Category Type"
                    ooparam = {New OleDbParameter("@mastertype", "Category Type"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Branch Code"
                    ooparam = {New OleDbParameter("@mastertype", "Branch Code"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Tax Head"
                    ooparam = {New OleDbParameter("@mastertype", "Tax Head"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Salutation"
                    ooparam = {New OleDbParameter("@mastertype", "Salutation"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Charge Type"
                    ' The selected tax head goes in the @retired slot, matching the way the
                    ' constructor reads the tax head back from the retired argument.
                    ooparam = {New OleDbParameter("@mastertype", "Charge Type"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", TryCast(Me.FindName("txt_taxhead"), ComboBoxEdit).EditValue), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)

                Case "Item Types"
                    ooparam = {New OleDbParameter("@mastertype", "Item Types"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Location"
                    ' Location writes "Y" or "N" for Is Full in the @childcare slot, even though
                    ' the constructor ticks that box only for the string "True".
                    Dim childcare As String = "N"
                    If TryCast(Me.FindName("chk_childcare"), CheckBox).IsChecked = True Then
                        childcare = "Y"
                    End If
                    Dim retired As String = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    ooparam = {New OleDbParameter("@mastertype", "Location"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", childcare), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "UDFCategory"
                    ' UDFCategory uses the same layout as Undertaking: mastercode is the key and
                    ' the visible code box text is the description.
                    ooparam = {New OleDbParameter("@mastertype", "UDFCategory"), New OleDbParameter("@code", mastercode), New OleDbParameter("@description", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "GroupModule"
                    ooparam = {New OleDbParameter("@mastertype", "GroupModule"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", -1)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Occupation"
                    ' These types send an empty string for @RGBColour rather than -1.
                    ooparam = {New OleDbParameter("@mastertype", "Occupation"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", "")}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Contact Type"
                    ooparam = {New OleDbParameter("@mastertype", "Contact Type"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", "")}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Client Group"
                    ooparam = {New OleDbParameter("@mastertype", "Client Group"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", "")}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Contact Category"
                    ooparam = {New OleDbParameter("@mastertype", "Contact Category"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", "")}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "HandlerChargeGroup"
                    ' HandlerChargeGroup adds five extra parameters to the master insert: the
                    ' default rate text, zero client charge and values, and the current handler.
                    ooparam = {New OleDbParameter("@mastertype", "HandlerChargeGroup"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", ""), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", ""), New OleDbParameter("@DefaultRate", TryCast(Me.FindName("txt_default"), TextEdit).Text), New OleDbParameter("@Clientcahrge", 0), New OleDbParameter("@value", 0), New OleDbParameter("@Clientvalue", 0), New OleDbParameter("@User", CurrentUser.msCurrentHandler)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "StatusCodes"
                    Dim retired As String = "N"
                    If TryCast(Me.FindName("chk_retired"), CheckBox).IsChecked = True Then
                        retired = "Y"
                    End If
                    ooparam = {New OleDbParameter("@mastertype", "StatusCodes"), New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text), New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text), New OleDbParameter("@retired", retired), New OleDbParameter("@childcare", ""), New OleDbParameter("@RGBColour", "")}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "SDLTForm"
                    ' SDLTForm sends the original code from _StatusCode in the @RGBColour slot,
                    ' while @code carries the name typed in the code box.
                    ooparam = {New OleDbParameter("@mastertype", "SDLTForm"),
                               New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text),
                               New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text),
                               New OleDbParameter("@retired", ""),
                               New OleDbParameter("@childcare", ""),
                               New OleDbParameter("@RGBColour", _StatusCode)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Undertaking Category"
                    ooparam = {New OleDbParameter("@mastertype", "Undertaking Category"),
                               New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text),
                               New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text),
                               New OleDbParameter("@retired", ""),
                               New OleDbParameter("@childcare", ""),
                               New OleDbParameter("@RGBColour", _StatusCode)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "KYCType"
                    ooparam = {New OleDbParameter("@mastertype", "KYCType"),
                               New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text),
                               New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text),
                               New OleDbParameter("@retired", ""),
                               New OleDbParameter("@childcare", ""),
                               New OleDbParameter("@RGBColour", "")}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "IntroBy"
                    ooparam = {New OleDbParameter("@mastertype", "IntroBy"),
                               New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text),
                               New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text),
                                  New OleDbParameter("@retired", ""),
                                  New OleDbParameter("@childcare", ""),
                                  New OleDbParameter("@RGBColour", "")}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "ClientType"
                    ooparam = {New OleDbParameter("@mastertype", "ClientType"),
                               New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text),
                               New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text),
                               New OleDbParameter("@retired", ""),
                               New OleDbParameter("@childcare", ""),
                               New OleDbParameter("@RGBColour", "")}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "Outlay Code"
                    ooparam = {New OleDbParameter("@mastertype", "Outlay Code"),
                               New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text),
                               New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text),
                               New OleDbParameter("@retired", ""),
                               New OleDbParameter("@childcare", ""),
                               New OleDbParameter("@RGBColour", "")}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "CourtFees"
                    ' CourtFees adds the client-charge flag as 1 or 0 and both amounts parsed with
                    ' Convert.ToDecimal. A masked value shown in parentheses must parse, or the
                    ' Catch block logs the error and the dialog stays open.
                    ooparam = {New OleDbParameter("@mastertype", "CourtFees"),
                               New OleDbParameter("@code", TryCast(Me.FindName("txt_code"), TextEdit).Text),
                               New OleDbParameter("@description", TryCast(Me.FindName("txt_desc"), TextEdit).Text),
                               New OleDbParameter("@retired", ""),
                               New OleDbParameter("@childcare", ""),
                               New OleDbParameter("@RGBColour", ""),
                               New OleDbParameter("@DefaultRate", 0),
                               New OleDbParameter("@Clientcharge", If(TryCast(Me.FindName("chk_ClientCharge"), CheckBox).IsChecked, 1, 0)),
                               New OleDbParameter("@Value", Convert.ToDecimal(TryCast(Me.FindName("txt_value1"), TextEdit).Text)),
                               New OleDbParameter("@Clientvalue", Convert.ToDecimal(TryCast(Me.FindName("txt_clientvalue"), TextEdit).Text))}
                    moKHD.ExecuteNonQuery(GetSQLStatement("MaintainInsertMaster"), ooparam, True)
                Case "PrintLedgerCosts"
                    Dim sMatterCode As String
                    ' An empty mastercode means a new cost line, inserted against the current
                    ' matter or client. Otherwise the existing record is updated by its ID.
                    If mastercode = "" Then

                        sMatterCode = oMainWindow.moCurrentMatter.MatterCode
                        ' A location of exactly "client", in lower case, ties the cost to the
                        ' current matter's client code instead of its matter code.
                        If (_StatusCode = "client") Then _
                            sMatterCode = oMainWindow.moCurrentMatter.ClientCode
                        ooparam = {New OleDbParameter("@Location", _StatusCode),
                               New OleDbParameter("@Code", sMatterCode),
                               New OleDbParameter("@Size", TryCast(Me.FindName("txt_desc"), TextEdit).Text),
                               New OleDbParameter("@IsColour", IIf(TryCast(Me.FindName("chk_IsColour"), CheckBox).IsChecked, "Y", "N")),
                               New OleDbParameter("@Cost", TryCast(Me.FindName("txt_cost"), TextEdit).Text),
                               New OleDbParameter("@RecordID", 0)}
                        ' @RecordID is an output parameter. After the insert, its value is written
                        ' into the hidden code box so that Category_Code carries the new ID back
                        ' to the caller.
                        ooparam(5).Direction = ParameterDirection.Output
                        moKHD.ExecuteNonQuery(GetSQLStatement("InsertPrintLedgerCost"), ooparam, True)
                        TryCast(Me.FindName("txt_code"), TextEdit).Text = ooparam(5).Value
                    Else
                        ' The update sends the record ID first. The location, size, colour flag
                        ' and cost are sent in the order the update statement expects, which
                        ' differs from the insert.
                        ooparam = {New OleDbParameter("@RecordID", mastercode),
                               New OleDbParameter("@Location", _StatusCode),
                               New OleDbParameter("@Size", TryCast(Me.FindName("txt_desc"), TextEdit).Text),
                               New OleDbParameter("@IsColour", IIf(TryCast(Me.FindName("chk_IsColour"), CheckBox).IsChecked, "Y", "N")),
                               New OleDbParameter("@Cost", TryCast(Me.FindName("txt_cost"), TextEdit).Text)}
                        moKHD.ExecuteNonQuery(GetSQLStatement("UpdatePrintLedgerCost"), ooparam, True)
                    End If

                Case "FeeTypes"
                    ' FeeTypes sends a single XML parameter shaped as <data><FeeType
                    ' Description="…" ID="…"/></data>. The ID attribute is included only when
                    ' editing, and its absence is how a new fee type is marked.
                    Dim oXMLDoc As New Xml.XmlDocument
                    oXMLDoc.AppendChild(oXMLDoc.CreateElement("data"))
                    Dim oXMLDataElmt As Xml.XmlElement
                    oXMLDataElmt = oXMLDoc.CreateElement("FeeType")
                    oXMLDataElmt.SetAttribute("Description", TryCast(Me.FindName("txt_desc"), TextEdit).Text)
                    If mastercode <> "" Then
                        oXMLDataElmt.SetAttribute("ID", mastercode)
                    End If
                    oXMLDoc.FirstChild.AppendChild(oXMLDataElmt)

                    ooparam = {New OleDbParameter("@XML", oXMLDoc.OuterXml)}
                    moKHD.ExecuteNonQuery(GetSQLStatement("AddUpdateFeeType"), ooparam, True)


            End Select
            ' These lines run only after every check passed and the write raised no error. Setting
            ' DialogResult to True reports success to the caller.
            Me.DialogResult = True
            Me.Close()
            ' The code is read after Close. For the hidden-code types this is "0", except for a
            ' new PrintLedgerCosts line, where it is the ID returned by the insert.
            Category_Code = TryCast(Me.FindName("txt_code"), TextEdit).Text
        Catch ex As Exception
            ' A database or conversion failure is logged, and the dialog stays open without a
            ' result, so the user can correct the entry or cancel.
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Cancel reports False and closes without writing anything.
    ''' </summary>
    Private Sub btn_cancel_Click(sender As Object, e As RoutedEventArgs) Handles btn_cancel.Click
        Me.DialogResult = False
        Me.Close()
    End Sub
    ''' <summary>
    ''' Rebuilds the length-limited code mask on each key press using the same type table as the
    ''' constructor, so the mask matches the codeLength limit whatever changed it before.
    ''' </summary>
    Private Sub keypress_text(sender As Object, e As KeyEventArgs)
        Try
            Select Case mastertype
                Case "Billing"
                    codeLength = 20
                Case "Standard Narratives"
                    codeLength = 6
                Case "Branch Code"
                    codeLength = 3
                Case "Tax Head"
                    codeLength = 2
                Case "Salutation"
                    codeLength = 6
                Case "Charge Type"
                    codeLength = 2
                Case "Undertaking"
                    codeLength = 30
                Case "Category Type"
                    codeLength = 6
                Case "Location"
                    codeLength = 10
                Case "Departments"
                    codeLength = 5
                Case "FileColour"
                    codeLength = 3
                Case "National"
                    codeLength = 3
                Case "Tasks"
                    codeLength = 6
                Case "TaxType"
                    codeLength = 3
                Case "Maritals"
                    codeLength = 3
                Case "Worktypes"
                    codeLength = 4
                Case "FeeEarners"
                    codeLength = 5
                Case "Item Types"
                    codeLength = 3
                Case "Contact Category"
                    codeLength = 10
                Case "GroupModule"
                    codeLength = 150
                Case "Client Group"
                    codeLength = 10
                Case "UDFCategory"
                    codeLength = 100
                Case "SDLTForm"
                    codeLength = 100

                Case "Outlay Code"
                    codeLength = 4
                Case Else
                    codeLength = 3
            End Select
            ' Tab is left unhandled so that focus still moves to the next editor. Any other key
            ' reapplies the mask.
            If e.Key = Key.Tab Then
                e.Handled = False
            Else
                ' Undertaking and UDFCategory keep their mixed-case mask with spaces. Every other
                ' type gets the upper-case set, for example {1,2} for Tax Head.
                If mastertype = "UDFCategory" Or mastertype = "Undertaking" Then
                    TryCast(Me.FindName("txt_code"), TextEdit).Mask = "[0-9A-Za-z@_ ]{1," + codeLength.ToString + "}"
                Else
                    TryCast(Me.FindName("txt_code"), TextEdit).Mask = "[0-9A-Z@_]{1," + codeLength.ToString + "}"
                End If

            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Reapplies the description mask on each non-Tab key, using the limit from DecriptionLength.
    ''' This also happens for the types the constructor left unmasked.
    ''' </summary>
    Private Sub keypress_text_desc(sender As Object, e As KeyEventArgs)
        Dim iLength As String = DecriptionLength()
        If e.Key = Key.Tab Then
            e.Handled = False
        Else

            ' The allowed characters match the constructor's description mask: letters, digits,
            ' space and the punctuation , . ; : # @ _ ' \ / [ ] ( ) { } ? ! -
            TryCast(Me.FindName("txt_desc"), TextEdit).Mask = "[0-9A-Za-z,.;:#@_'\\\/\[\](){}?!\- ]{1," + iLength.ToString + "}"
        End If
    End Sub
    ''' <summary>
    ''' For file colours, each change to the description asks GetColour for a colour, with -1 as its
    ''' second argument, and copies that colour into the picker.
    ''' </summary>
    Private Sub textchanged_text_desc(sender As Object, e As EditValueChangedEventArgs)
        If mastertype = "FileColour" Then

            Dim rgbColor As Color = GetColour((TryCast(Me.FindName("txt_desc"), TextEdit).Text), -1)
            ' With an empty ustatus, which marks adding, the picker always follows the
            ' description. When editing, a result named "Transparent" is ignored so that the
            ' stored colour is not cleared.
            If _StatusCode = "" Then
                FileColourPicker.Color = Windows.Media.Color.FromArgb(rgbColor.A, rgbColor.R, rgbColor.G, rgbColor.B)
            Else
                If rgbColor.Name <> "Transparent" Then
                    FileColourPicker.Color = Windows.Media.Color.FromArgb(rgbColor.A, rgbColor.R, rgbColor.G, rgbColor.B)
                End If

            End If

        End If
    End Sub

    ''' <summary>
    ''' Escape closes the window without setting DialogResult and without saving.
    ''' </summary>
    Private Sub MaintenanceEntryForm_KeyDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Key.Escape Then

            Me.Close()
        End If
    End Sub
    ''' <summary>
    ''' Returns the maximum description length for the current type as text for the mask builders,
    ''' with 40 for any type not listed. For example, "Charge Type" gives 34 and "Outlay Code" gives
    ''' 30.
    ''' </summary>
    Private Function DecriptionLength() As String
        ' 40 is both the starting value and the Case Else value, so an unlisted type such as
        ' "Interest" is limited to 40 characters.
        Dim iLength As Integer = 40
        Select Case mastertype
            Case "Billing"
                iLength = 49
            Case "Standard Narratives"
                iLength = 100
            Case "Branch Code"
                iLength = 49
            Case "Tax Head"
                iLength = 19
            Case "Admin Codes"
                iLength = 29
            Case "Maritals"
                iLength = 49
            Case "TaxType"
                iLength = 39
            Case "Salutation"
                iLength = 9
            Case "National"
                iLength = 19
            Case "Category Type"
                iLength = 29
            Case "Charge Type"
                iLength = 34
            Case "Tasks"
                iLength = 100
            Case "Item Types"
                iLength = 29
            Case "Location"
                iLength = 100
            Case "FileColour"
                iLength = 19
            Case "Departments"
                iLength = 49
            Case "Undertaking"
                iLength = 29
            Case "Worktypes"
                iLength = 49
            Case "FeeEarners"
                iLength = 39
            Case "Contact Category"
                iLength = 29
            Case "GroupModule"
                iLength = 150
            Case "Occupation"
                iLength = 100
            Case "Contact Type"
                iLength = 100
            Case "SDLTForm"
                iLength = 100
            Case "Undertaking Category"
                iLength = 100
            Case "ID Code"
                iLength = 150
            Case "Outlay Code"
                iLength = 30
            Case "ClientType"

                iLength = 150
            Case "IntroBy"

                iLength = 150
            Case Else
                iLength = 40
        End Select
        ' The integer is returned through the String return type, so callers build the mask from
        ' text such as "100".
        Return iLength
    End Function
End Class
