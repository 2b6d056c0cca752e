' Shows a dialog for one document template, picked by the code passed to the constructor, and
' writes its details back. Loading waits until AfterLoad, which reads the row, fills the labels
' and file path, keeps the start and end tokens in fields, and loads the document class lookup.
' The OK button sends these values, plus fixed action, status and direction values, to the
' InsertDocuments statement. It closes only when the scalar result is the text True; any other
' result is shown as the message.
Imports System.Windows
Imports System.Data.OleDb
Imports DevExpress.Xpf.Grid.LookUp
Public Class AddTemplateLibraryDialog
    Inherits System.Windows.Window
    Implements IDialog

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    Private _code As String
    Private _Name As String
    ''' <summary>
    ''' The start and end tokens are shown in no control; they are copied from the loaded row and
    ''' sent back unchanged, and stay Nothing if no row was found.
    ''' </summary>
    Private _Starttocken As String
    Private _EndTocken As String

    ''' <summary>
    ''' HandleCancel and HandleAccepted do nothing, so this class never sets Cancelled and callers
    ''' see the outcome through DialogResult.
    ''' </summary>
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    ''' <summary>
    ''' Data is fetched only when the host calls AfterLoad, not during construction.
    ''' </summary>
    Private Sub AfterLoad() Implements IDialog.AfterLoad
        LoadData()
    End Sub

    Sub New(ByVal code As String)
        _code = code
        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        lkclassTypes.NullText = "select a " + Globals.CaseLabel + " plan"
    End Sub
    Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Private Sub Window_Closing(sender As System.Object, e As System.ComponentModel.CancelEventArgs) Handles MyBase.Closing

        KillMyTimers(True)
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click

        ' Null text values become empty strings and all others are trimmed, but @Code is passed
        ' untrimmed; ActionCode and INorOUT are always empty and Status is always the string
        ' False.
        Dim SqlParams() As OleDbParameter = {New OleDbParameter("@Code", txtCode.Content),
                                            New OleDbParameter("@FilePath", If(txtFilePath.Text Is Nothing, "", txtFilePath.Text.Trim())),
                                            New OleDbParameter("@Name", If(txtName.Content Is Nothing, "", txtName.Content.Trim())),
                                            New OleDbParameter("@Type", If(txtType.Content Is Nothing, "", txtType.Content.Trim())),
                                            New OleDbParameter("@Docclass", If(lkclassTypes.EditValue Is Nothing, "", lkclassTypes.EditValue.Trim())),
                                            New OleDbParameter("@StartToken", _Starttocken),
                                            New OleDbParameter("@EndToken", _EndTocken),
                                            New OleDbParameter("@ActionCode", ""),
                                             New OleDbParameter("@Status", "False"),
                                            New OleDbParameter("@INorOUT", "")}
        Dim sInsertCommand = ResCode.GetSQLStatement("InsertDocuments")
        ' The scalar result is compared as text: exactly True means success, and any other value
        ' is shown as the warning text under the CaseWorkFlowSetup title.
        Dim retVal As String = DBCode.moKHD.ExecuteScalar(sInsertCommand, SqlParams, True)
        If retVal <> "True" Then
            Dim buttons As List(Of String) = New List(Of String)
            buttons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), retVal, ResCode.GetResourceString("CaseWorkFlowSetup",
                         {Globals.CaseLabel}), MessageDialog.IconType.Warning, buttons, Nothing, 1)
        Else
            DialogResult = True
            Close()
        End If
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Close()
    End Sub

    Private Sub AddTemplateLibrary_KeyDown(sender As Object, e As System.Windows.Input.KeyEventArgs) Handles Me.KeyDown, MyBase.KeyDown

        If e.Key = System.Windows.Input.Key.Escape Then
            Close()
        End If
    End Sub


    Private Sub LoadClass(Optional ByVal _code As String = "")
        ' Passes Retired "N" and the given class code to FetchDocumentClass, and the returned
        ' table becomes the lookup's items source.
        Dim oParams() As OleDbParameter = {New OleDbParameter("@Retired", "N"), New System.Data.OleDb.OleDbParameter("@Code", _code)}
        lkclassTypes.ItemsSource = (DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("FetchDocumentClass"), oParams))
    End Sub

    Private Sub LoadData()
        Dim UpdatePLATable As DataTable
        Dim Params() As OleDbParameter = {New OleDbParameter("@Code", _code)}
        UpdatePLATable = DBCode.moKHD.FillDataTableWithoutTransaction((ResCode.GetSQLStatement("FetchUpdateDocument")), Params)
        ' If no row matches, the controls keep their designer values and LoadClass is never
        ' called, so the class lookup gets no items source here.
        If UpdatePLATable.Rows.Count > 0 Then
            txtCode.Content = _code
            txtFilePath.Text = UpdatePLATable.Rows(0)("FILEPATH").ToString.Trim
            txtType.Content = UpdatePLATable.Rows(0)("TYPE").ToString.Trim
            txtName.Content = UpdatePLATable.Rows(0)("NAME").ToString.Trim
            _Starttocken = UpdatePLATable.Rows(0)("StartToken").ToString.Trim
            _EndTocken = UpdatePLATable.Rows(0)("EndToken").ToString.Trim
            ' The class list is loaded first, and then the same trimmed class code is set as the
            ' lookup's selection.
            LoadClass(UpdatePLATable.Rows(0)("DOCCLASS").ToString.Trim)
            lkclassTypes.EditValue = UpdatePLATable.Rows(0)("DOCCLASS").ToString.Trim
        End If
        ' With blob storage the file path is hidden, but it is still sent on save with whatever
        ' text it holds.
        If Globals.UseAzureBlobStorage Then
            lblFilePath.Visibility = System.Windows.Visibility.Collapsed
            txtFilePath.Visibility = System.Windows.Visibility.Collapsed
        End If
    End Sub

End Class
