Imports System.Xml
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Xpf.Editors

Partial Public Class SystemConfigurationDialog
    Inherits System.Windows.Window
    Implements IDialog

    ''' <summary>
    ''' Nothing until assigned, so any member access before then throws a
    ''' NullReferenceException.
    ''' </summary>
    Private oXML As XmlDocument
    ''' <summary>
    ''' Boolean fields start as False and String fields start as Nothing, not "". A test for an
    ''' empty category string must cover both, for example with String.IsNullOrEmpty.
    ''' </summary>
    Private _Cancelled As Boolean
    Private _GotFocus As Boolean
    Private mbCreateMissingChequeActions As Boolean
    Private mbLoading As Boolean
    Private _SolicitorCategory As String
    Private _OtherPartyCategory As String
    Private _SupplierCategory As String
    ''' <summary>
    ''' This is a Windows Forms timer inside a WPF window. Its Tick event runs on the thread
    ''' that created it, through the Win32 message loop that the WPF dispatcher pumps. It starts
    ''' disabled with a 100 ms Interval. It keeps an operating-system timer until it is
    ''' disposed.
    ''' </summary>
    Friend WithEvents mdtUndoOutlookCheckDAT As System.Windows.Forms.Timer

    Friend WithEvents chkApplyPasswordPolicy As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkHideLinkWindowsLogin As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents txtPasswordExpiryDays As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents gAutoLogout As System.Windows.Controls.Grid
    Friend WithEvents cbAutoLogoff As System.Windows.Controls.CheckBox
    Friend WithEvents tbAutoLogoffTime As System.Windows.Controls.TextBox
    Friend WithEvents txtEmailId As DevExpress.Xpf.Editors.TextEdit
    ''' <summary>
    ''' This is the DevExpress PasswordBoxEdit, not the WPF PasswordBox used for the
    ''' folder-security and cloud fields. Code written for one type does not carry over to the
    ''' other.
    ''' </summary>
    Friend WithEvents txtPassword As DevExpress.Xpf.Editors.PasswordBoxEdit
    Friend WithEvents txtSmtp As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents txtPort As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents chkEnableSsl As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkUserDefaultCredentials As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents lkStrongRoomAdmin As DevExpress.Xpf.Grid.LookUp.LookUpEdit
    Friend WithEvents txtToEmailId As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents btnSendTestEmail As System.Windows.Controls.Button
    Friend WithEvents chkOutlookIntegration As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents ResetPath As System.Windows.Controls.Button
    Friend WithEvents chkOutlookCheckDAT As DevExpress.Xpf.Editors.CheckEdit
    ''' <summary>
    ''' The grid and its TableView are separate objects. Focus, selection and editing state are
    ''' kept on the view, while the grid holds the rows.
    ''' </summary>
    Friend WithEvents gOutlookFields As DevExpress.Xpf.Grid.GridControl
    Friend WithEvents colOutlookName As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colTable As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents colColumn As DevExpress.Xpf.Grid.GridColumn
    Friend WithEvents gOutlookFieldsView As DevExpress.Xpf.Grid.TableView
    ''' <summary>
    ''' These menu items raise Click like buttons, and their handlers attach through Handles on
    ''' these WithEvents fields.
    ''' </summary>
    Friend WithEvents cmAddOutlookField As System.Windows.Controls.MenuItem
    Friend WithEvents cmDeleteOutlookField As System.Windows.Controls.MenuItem
    Friend WithEvents tbFirmDomainAddress As System.Windows.Controls.TextBox
    Friend WithEvents tbRevenue As DevExpress.Xpf.Core.DXTabItem
    Friend WithEvents txtNewCaseWizardDefaultClient As DevExpress.Xpf.Editors.TextEdit
    Friend WithEvents btnDefaultClientSelect As System.Windows.Controls.Button
    Friend WithEvents spMaxClientCode As DevExpress.Xpf.Editors.SpinEdit
    Friend WithEvents chkAutoNumberClient As System.Windows.Controls.RadioButton
    Friend WithEvents chkAutoAlphaClientNumbering As System.Windows.Controls.RadioButton
    Friend WithEvents spMaxMatterCode As DevExpress.Xpf.Editors.SpinEdit
    Friend WithEvents spMaxMatter As DevExpress.Xpf.Editors.SpinEdit
    Friend WithEvents chkmattercode As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkAutoNumberIfBlank As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents chkUniqueMatterNumbering As DevExpress.Xpf.Editors.CheckEdit
    Friend WithEvents tbClientLabel As System.Windows.Controls.TextBox
End Class
