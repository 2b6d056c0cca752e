' Drives a WPF dialog for adding, editing or viewing one strong-room file item, together with its
' diary entries and attachments. Each constructor picks a mode: an existing item loaded by number
' for edit or read-only view, a new item tied to a given matter and client, or a blank new item.
' The chosen mode string is stored in _ViewMode and passed to SetVisibilityTabs, and every
' constructor also gives the window its own DocumentProcessor with a temporary folder. The diary
' buttons validate the form first, then open StrongRoomItemDiaryWindow. The result is kept in the
' shared dtDiary table while the item has no number, and is reloaded through LoadDiaryDetails once
' it has one.
Imports System.Windows.Threading
Imports System.ComponentModel
Imports DevExpress.Xpf.Core
Imports System.Windows
Imports KeyhouseCOM
Imports DevExpress.Xpf.Editors.Settings
Imports DevExpress.Printing.Core
Imports DevExpress.XtraPrinting
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Drawing.Image
Imports System.Drawing
Imports DevExpress.Utils.Drawing
Imports KeyhouseCOM.CalandarDiary
Imports KHDocManager.DocumentManager
Imports System.Windows.Markup
Imports System.Windows.Media.Animation
Imports System.Windows.Controls.Primitives
Partial Public Class MaintainStrongRoomManageFileWindow
    Inherits Window
    Implements IDialog

#Region "Fields"
    Private _Cancelled As Boolean
    Private _itemCode As String
    Private _IsEdit As Boolean = False
    ''' <summary>
    ''' Holds the view-mode string given to the history constructor; the other constructors leave it
    ''' unset.
    ''' </summary>
    Private _IsHistory As String
    Private _clientCode As String
    Private _AccessType As String
    ''' <summary>
    ''' One of "ViewMode", "EditMode" or "ManageFiles", or whatever string the caller passes to the
    ''' two-argument constructor.
    ''' </summary>
    Private _ViewMode As String
    ''' <summary>
    ''' True only while a constructor is loading the item, so code that checks the flag can tell
    ''' loading apart from user edits.
    ''' </summary>
    Private mbLoading As Boolean = False
    Private moDocumentProcessor As DocumentProcessor
#End Region

#Region "Public Variables"

    ''' <summary>
    ''' Shared across every instance of this window, so diary rows for an unsaved item stay in
    ''' memory after the dialog closes and are seen by the next one. It is the table that the item
    ''' diary window (StrongRoomItemDiaryWindow) fills for an item not saved yet.
    ''' </summary>
    Public Shared dtDiary As DataTable = DiaryAttachmentWindow.dtDiary

#End Region

#Region "Properties"
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
#End Region
    ''' <summary>
    ''' Opens an existing item for editing, or read-only when bReadOnly is True. The item code can
    ''' never be changed in this mode, and the attachment tab is shown.
    ''' </summary>
    Sub New(ByVal fmiNumber As Integer, ByVal bReadOnly As Boolean, AccessType As String)

        ' This call is required by the designer.
        InitializeComponent()
        _number = fmiNumber
        _IsEdit = True
        mbLoading = True
        FetchFileItemByNumber()
        ' Diary attachments are bound only when the loaded item carries a non-zero action id.
        If _ActionID <> Nothing And _ActionID <> 0 Then
            DiaryAttachmentgridbind(_ActionID)
        End If
        mbLoading = False
        txtItemCode.IsEnabled = False
        txtMatterCode.MaxLength = Globals.MatterCodeSize
        If bReadOnly = True Then
            _ViewMode = "ViewMode"
            SetVisibilityTabs("ViewMode")
        Else
            _ViewMode = "EditMode"
            SetVisibilityTabs("EditMode")
        End If

        ' "FileManager" callers have already fixed the matter, so the matter and contact pickers
        ' are locked.
        If AccessType = "FileManager" Then
            txtMatterCode.IsEnabled = False
            btnMatterCodeClear.IsEnabled = False
            btnSelectContact.IsEnabled = False
        End If
        moDocumentProcessor = New DocumentProcessor()
        moDocumentProcessor.OwnerWindow = Me
        moDocumentProcessor.msTempFolder = CreateATempFolder(False)
        tabAttachment.Visibility = Windows.Visibility.Visible
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Opens an existing item in the caller-named mode, for example a history view. Unlike the edit
    ''' constructor, it neither binds attachments nor locks the item code.
    ''' </summary>
    Sub New(ByVal fmiNumber As Integer, ByVal ViewMode As String)

        ' This call is required by the designer.
        InitializeComponent()
        _number = fmiNumber
        _IsHistory = ViewMode
        mbLoading = True
        FetchFileItemByNumber()
        mbLoading = False
        txtMatterCode.MaxLength = Globals.MatterCodeSize
        _ViewMode = ViewMode
        SetVisibilityTabs(ViewMode)
        moDocumentProcessor = New DocumentProcessor()
        moDocumentProcessor.OwnerWindow = Me
        moDocumentProcessor.msTempFolder = CreateATempFolder(False)
        tabAttachment.Visibility = Windows.Visibility.Visible
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    ''' <summary>
    ''' Starts a new item that is already tied to a matter, so the client and matter fields are
    ''' fixed and the attachment tab is hidden.
    ''' </summary>
    Sub New(ByVal MatterCode As String, ByVal ClientCode As String, AccessType As String)

        ' This call is required by the designer.
        InitializeComponent()
        _matterCode = MatterCode
        _clientCode = ClientCode
        _AccessType = AccessType
        txtClientCode.Text = _clientCode
        txtMatterCode.EditValue = _matterCode
        txtClientCode.IsReadOnly = True
        txtMatterCode.IsEnabled = False
        btnMatterCodeClear.IsEnabled = False
        btnSelectContact.IsEnabled = False
        ' filling Towhom and FromWhom LookUpEdit at MatterCode level only
        Dim FromWhomContacts As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", _matterCode, "0", _number, "F")
        If FromWhomContacts.Tables Is Nothing = False AndAlso FromWhomContacts.Tables.Count > 0 Then
            cmbFromWhomCode.ItemsSource = FromWhomContacts.Tables(0)
        End If
        FromWhomContacts = Nothing
        Dim ToWhomContacts As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", _matterCode, "0", _number, "T")
        If ToWhomContacts.Tables Is Nothing = False AndAlso ToWhomContacts.Tables.Count > 0 Then
            cmbToWhomCode.ItemsSource = ToWhomContacts.Tables(0)
        End If
        txtMatterCode.MaxLength = Globals.MatterCodeSize
        FetchClientInfobyMatterCode()
        _ViewMode = "ManageFiles"
        SetVisibilityTabs("ManageFiles")
        moDocumentProcessor = New DocumentProcessor()
        moDocumentProcessor.OwnerWindow = Me
        moDocumentProcessor.msTempFolder = CreateATempFolder(False)
        tabAttachment.Visibility = Windows.Visibility.Collapsed
        ' Add any initialization after the InitializeComponent() call.

    End Sub


    Private WithEvents ParentWindow As Window

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Private Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    ''' <summary>
    ''' Blank new-item form in "ManageFiles" mode, with the file-open option checked by default and
    ''' no attachment tab.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()
        txtMatterCode.MaxLength = Globals.MatterCodeSize
        _ViewMode = "ManageFiles"
        SetVisibilityTabs("ManageFiles")
        rbIsFileOpen.IsChecked = True
        moDocumentProcessor = New DocumentProcessor()
        moDocumentProcessor.OwnerWindow = Me
        moDocumentProcessor.msTempFolder = CreateATempFolder(False)
        tabAttachment.Visibility = Windows.Visibility.Collapsed
        ' Add any initialization after the InitializeComponent() call.

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    ''' <summary>
    ''' KillMyTimers is empty here, so closing does no cleanup of its own.
    ''' </summary>
    Private Sub Window_Closing(ByVal sender As Object, ByVal e As CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    ''' <summary>
    ''' Opens the diary window to add an entry for this item. ValidateMandatoryField signals failure
    ''' by leaving text in lblError, and only an empty error label lets the dialog open.
    ''' </summary>
    Private Sub btnDiaryInsert_Click_1(sender As Object, e As RoutedEventArgs)
        ValidateMandatoryField()
        If String.IsNullOrEmpty(lblError.Text) = True Then
            If Not txtItemCode.Text = String.Empty Then
                Dim objDiaryInsert As New StrongRoomItemDiaryWindow(_number, txtItemCode.Text)
                objDiaryInsert.Owner = Window.GetWindow(Me)
                ' An unsaved item (number 0) keeps its diary rows in the shared dtDiary, so the
                ' table must have its columns before the diary window can add to it.
                If _number = 0 Then
                    CreatedtStructure()
                End If
                Dim IsDiaryChanged As Boolean
                IsDiaryChanged = objDiaryInsert.ShowDialog().GetValueOrDefault()
                ' A True dialog result means something changed. Unsaved items rebind the in-memory
                ' table, and saved items reload from the database.
                If IsDiaryChanged = True Then
                    If _number = 0 Then
                        ' An empty table is not bound, so the grid keeps whatever it showed
                        ' before.
                        If dtDiary.Rows.Count > 0 Then
                            dxgDiary.ItemsSource = dtDiary
                        End If
                    Else
                        LoadDiaryDetails()
                    End If

                End If
            Else
                Dim MessageButtons As New List(Of String)
                MessageButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ItemCodeEmptyErrorMsg"), ResCode.GetResourceString("ItemCodeEmptyErrorHeader"), MessageIcons.IconType.Information, MessageButtons, Nothing, 1)
                tbManageFilesGeneral.IsSelected = True
                txtItemCode.Focus()
            End If
        Else
            ' On failed validation the General tab is made visible so the errors reported in
            ' lblError can be seen.
            tbManageFilesGeneral.Visibility = Windows.Visibility.Visible
        End If
    End Sub

    ''' <summary>
    ''' Adds the four diary columns only when the shared table has neither rows nor columns. Calling
    ''' it again is therefore harmless, and each column is typed String because no type is given.
    ''' </summary>
    Private Sub CreatedtStructure()
        If dtDiary.Rows.Count <= 0 Then
            If dtDiary.Columns.Count < 1 Then
                dtDiary.Columns.Add("DATE")
                dtDiary.Columns.Add("DETAILS")
                dtDiary.Columns.Add("COMPLETE")
                dtDiary.Columns.Add("RECORDID")
            End If
        End If
    End Sub

    ''' <summary>
    ''' Edits the diary entry picked in the grid, using the same validation gate as the insert
    ''' button.
    ''' </summary>
    Private Sub btnDiaryChange_Click_1(sender As Object, e As RoutedEventArgs)
        ValidateMandatoryField()
        If String.IsNullOrEmpty(lblError.Text) = True Then
            ' With no rows in the grid there is nothing to change, so the user is told that no
            ' entry is selected.
            If dxgDiary.VisibleRowCount > 0 Then
                ' Copies the selected row into _Date, _Details, _Complete and _RecordId, which are
                ' passed on to the diary window next.
                FetchDiaryDetails()
                ' Unlike the insert button, an empty item code here closes nothing and shows no
                ' message.
                If Not txtItemCode.Text = "" Then
                    Dim objDiaryChange As New StrongRoomItemDiaryWindow(_number, txtItemCode.Text, _Date, _Details, _Complete, _RecordId)
                    objDiaryChange.Owner = Window.GetWindow(Me)
                    Dim IsDiaryChanged As Boolean
                    IsDiaryChanged = objDiaryChange.ShowDialog().GetValueOrDefault()
                    If IsDiaryChanged = True Then
                        If _number = 0 Then
                            If dtDiary.Rows.Count > 0 Then
                                dxgDiary.ItemsSource = dtDiary
                            End If
                        Else
                            LoadDiaryDetails()
                        End If

                    End If
                End If
            Else
                Dim MessageButtons As New List(Of String)
                MessageButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("StrongRoomNoFileSelectedMsg"), ResCode.GetResourceString("StrongRoomNoFileSelectedHeader"), MessageIcons.IconType.Information, MessageButtons, Nothing, 1)

            End If
        End If
    End Sub

End Class
