Imports System.Data
Imports System.Windows
Imports System.Windows.Controls

Imports KHSkins

Public Class ItemTypeDialog
    Implements IDialog

    Private msChangedCode As String

#Region " Variables "
    Public ReadOnly Property ChangedCode As String
        Get
            Return msChangedCode
        End Get
    End Property

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        ' An empty code means add mode; otherwise the description is selected so typing replaces
        ' it.
        If tbCode.Text = "" Then
            tbCode.Focus()
        Else
            tbDescription.SelectAll()
            tbDescription.Focus()
        End If
    End Sub

    Private _Cancelled As Boolean
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
#End Region

#Region " Base Methods "
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        '*********************************************************************
        '*   Desc:  This routine handles when the accepted action is requested
        '*********************************************************************
        'Handle changes

        Dim deedType As String = "0"
        ' The flags are sent as "1" or "0" because every parameter is a string. An unchecked or
        ' Nothing IsChecked gives "0". Both buttons share a panel, so at most one is "1".
        If cbDeedType.IsChecked Then
            deedType = "1"
        End If
        Dim WillType As String = "0"
        If cbWillType.IsChecked Then
            WillType = "1"
        End If

        ' Example: deed checked gives {"CODE", "Desc", "1", "0"}.
        DBCode.ExecuteNonQueryStayConnected("SaveItemType", New String() {tbCode.Text.ToUpper().Trim(), tbDescription.Text.Trim(), deedType, WillType})

        ' Set before closing so the caller can read it once the dialog returns.
        Me.Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        '*********************************************************************
        '*   Desc:  This routine handles when the cancel action is requested
        '*********************************************************************

        Me.Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region

    Sub New(TypeCode As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Title = ResCode.GetResourceString("AddItemType")
        Dim ds As DataSet = Nothing
        Try
            ds = DBCode.FillDataSetWithoutTransactionStayConnected("GetItemType", New String() {TypeCode})
        Catch
            Throw
        End Try
        ' A failed lookup gives Nothing. For an existing type it is thrown to the caller, which logs
        ' it, so the dialog does not open in add mode.
        If ds Is Nothing AndAlso Not String.IsNullOrEmpty(TypeCode) Then Throw New ApplicationException(DBCode.msLastError)
        ' An empty result or no matching row leaves the dialog in add mode, with
        ' an empty code box and the add title.
        If ds IsNot Nothing AndAlso ds.Tables IsNot Nothing AndAlso ds.Tables.Count > 0 _
            AndAlso ds.Tables(0).Rows IsNot Nothing AndAlso ds.Tables(0).Rows.Count > 0 Then
            Dim dataRow As DataRow = ds.Tables(0).Rows(0)
            tbCode.Text = CStr(dataRow("TYPECODE"))
            tbDescription.Text = CStr(dataRow("TYPEDESCRIPTION"))
            ' IsChecked is Boolean?, so the stored flags are read as Boolean? directly.
            cbDeedType.IsChecked = DirectCast(dataRow("DeedType"), Boolean?)
            cbWillType.IsChecked = DirectCast(dataRow("WillType"), Boolean?)
            ' Once an existing type is loaded the code is locked, so the save always sends the
            ' same code that was looked up.
            tbCode.IsHitTestVisible = False
            tbCode.IsReadOnly = True
            tbCode.Background = System.Windows.SystemColors.InfoBrush
            Title = ResCode.GetResourceString("EditItemType")
            dataRow = Nothing
        End If
        dcLoad.DoLoaded(Me)
    End Sub


    Public Function Validate() As Boolean
        '*********************************************************************
        '*   Desc:  This function validates the entry form
        '*********************************************************************
        If tbCode.Text.Trim() = "" Then
            Dim lButtons As New Generic.List(Of String)
            lButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("EnterCode"), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, lButtons, Nothing, 1)

            Return False
        ElseIf tbDescription.Text.Trim() = "" Then
            Dim lButtons As New Generic.List(Of String)
            lButtons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(GetWindow(Me), ResCode.GetResourceString("EnterDescription"), ResCode.GetResourceString("MaintainEntryForm"), MessageDialog.IconType.Exclamation, lButtons, Nothing, 1)

            Return False
        Else
            Return True
        End If
    End Function

    Private Sub btnOk_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        '*********************************************************************
        '*   Desc:  This routine handles when the accept button is clicked
        '*********************************************************************
        If Me.Validate Then
            Me.HandleAccepted()
        End If

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        '*********************************************************************
        '*   Desc:  This routine handles when the cancel button is clicked
        '*********************************************************************
        Me.HandleCancel()

    End Sub

    Private Sub tbCode_TextChanged(ByVal sender As System.Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles tbCode.TextChanged
        ' This keeps the same upper-cased, trimmed form that is saved, including text set by the
        ' constructor.
        msChangedCode = tbCode.Text.ToUpper.Trim
    End Sub
End Class
