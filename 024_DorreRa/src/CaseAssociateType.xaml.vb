' Window for adding or changing a case associate type (code, backup code, description) and
' maintaining the ordered list of user-defined fields attached to it. Two shared fields drive
' everything: nForEdit holds the mode (0 means add, anything else change) and sCode holds the type
' code used to fetch data. After the window loads, ReloadData fills the text boxes and the field
' grid from sCode. DoUpdate saves the type. The add, edit, delete and move handlers change fields
' through dialogs or XML-driven statements, then call ReloadData so the grid shows the stored
' order.
Imports System.Data.OleDb
Imports System.Windows

Public Class CaseAssociateTypeWindow
    Implements IDialog
    ''' <summary>
    ''' Add-or-change constructor that leaves sCode empty, so ReloadData does nothing until a code
    ''' is assigned. When document assist is unavailable, it hides the insert-contact border and
    ''' removes the grid's row cell menu customizations by deleting index 0 until the collection is
    ''' empty.
    ''' </summary>
    Sub New(p1 As Integer)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        nForEdit = p1
        If nForEdit = 0 Then
            rAddOrEdit.Text = "Add"
        Else
            rAddOrEdit.Text = "Change"
        End If
        If Not Globals.CanDoDocAssist Then
            bdrInsertContact.Visibility = Windows.Visibility.Collapsed
            Do While viewUserDefineFields.RowCellMenuCustomizations.Count > 0
                viewUserDefineFields.RowCellMenuCustomizations.RemoveAt(0)
            Loop
        End If
    End Sub
    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    ''' <summary>
    ''' Holds the trimmed code after the save statement reports result 1. It stays empty otherwise,
    ''' so callers should read it only after a successful first save.
    ''' </summary>
    Public Property oAssociateType As String = String.Empty
    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub
    ''' <remarks>Perform UI Updates after window is loaded; At this point all children will exist</remarks>
    Private Sub Load() Implements IDialog.AfterLoad
        ReloadData()
    End Sub

    ''' <summary>
    ''' Same as the first constructor, but it also stores the code, so the reload after loading
    ''' fills the text boxes and grid for that type.
    ''' </summary>
    Sub New(_Edit As Integer, Code As String)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        nForEdit = _Edit
        Me.sCode = Code
        If nForEdit = 0 Then
            rAddOrEdit.Text = "Add"
        Else
            rAddOrEdit.Text = "Change"
        End If
        If Not Globals.CanDoDocAssist Then
            bdrInsertContact.Visibility = Windows.Visibility.Collapsed
            Do While viewUserDefineFields.RowCellMenuCustomizations.Count > 0
                viewUserDefineFields.RowCellMenuCustomizations.RemoveAt(0)
            Loop
        End If
    End Sub
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
    Private Sub Window_Closing(sender As Object, e As System.ComponentModel.CancelEventArgs) Handles Me.Closing
        KillMyTimers(True)
    End Sub
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
    Private nForEdit As Integer
    Private sCode As String
    ''' <summary>
    ''' Validates the code, then runs the insert statement and branches on its integer output. It
    ''' returns True only when bFromOkButton is False and the result is 1 or 2. Every other path
    ''' returns False, including a failed validation, an exception, a rejected code, and the
    ''' OK-button success path, which sets DialogResult and closes instead.
    ''' </summary>
    Private Function DoUpdate(bFromOkButton As Boolean) As Boolean
        If Validate() Then
            Try
                ' Output parameter sized 255 that is read back after the statement runs and parsed
                ' as an integer. A non-numeric value throws, and the Catch below logs it.
                Dim oResult As New OleDbParameter("@Result", 0)
                ' Code and backup code are sent uppercased. @Edit passes the current mode value.
                Dim oParam() As OleDbParameter = {New OleDbParameter("@Code", txtCode.Text.ToUpper),
                                                  New OleDbParameter("@BckCode", txtBckCode.Text.ToUpper),
                                                  New OleDbParameter("@Description", txtDescription.Text),
                                                  New OleDbParameter("@Edit", nForEdit),
                                                  oResult}
                oResult.Direction = ParameterDirection.Output
                oResult.Size = 255
                Call DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("InsertCaseAssociateType"), oParam, True)
                ' Result 1 shows a confirmation naming the backup code, or the code when the
                ' backup is blank. For example, a blank backup and a code of " abc " give "abc" in
                ' the message and in oAssociateType, not uppercased.
                If Integer.Parse(oResult.Value.ToString) = 1 Then
                    oAssociateType = txtCode.Text.ToString.Trim
                    Dim sValue = txtBckCode.Text.ToString.Trim
                    If String.IsNullOrEmpty(sValue) Then
                        sValue = txtCode.Text.ToString.Trim
                    End If
                    Dim oButtons As New List(Of String)
                    oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Call Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CaseAssociateTypeAddMsg", sValue, Globals.CaseLabel, Globals.AssociateLabel), ResCode.GetResourceString("AssociateType", Globals.AssociateLabel), MessageDialog.IconType.Information, oButtons, Nothing, 1)
                    If bFromOkButton Then
                        Me.DialogResult = True
                        CaseAssociateType.Close()
                    Else
                        ' Switching to change mode means later saves from this window send @Edit
                        ' as 1, and the label reads Change.
                        nForEdit = 1
                        rAddOrEdit.Text = "Change"
                        Return True
                    End If
                ElseIf Integer.Parse(oResult.Value.ToString) = 2 Then
                    If bFromOkButton Then
                        Me.DialogResult = True
                        CaseAssociateType.Close()
                    Else
                        nForEdit = 1
                        rAddOrEdit.Text = "Change"
                        Return True
                    End If
                Else
                    ' Any other result is treated as the code already existing: a warning is shown
                    ' and the function returns False.
                    Dim oButtons As New List(Of String)
                    oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                    Call Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CaseAssociateTypeAlreadyExist", txtCode.Text, Globals.CaseLabel, Globals.AssociateLabel), ResCode.GetResourceString("AssociateType", Globals.AssociateLabel), MessageDialog.IconType.Warning, oButtons, Nothing, 1)
                End If
            Catch ex As Exception
                Call Application.LogHandledError(ex)
            End Try
        End If
        Return False
    End Function
    Private Sub btn_Insert_Click(sender As Object, e As RoutedEventArgs)
        Call DoUpdate(True)
    End Sub

    Private Sub btn_Close_Click(sender As Object, e As RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Escape closes the window from anywhere in it. This handler is attached to both
    ''' MyBase.KeyDown and Me.KeyDown.
    ''' </summary>
    Private Sub CaseAssociateType_KeyDown(sender As Object, e As Input.KeyEventArgs) Handles MyBase.KeyDown, Me.KeyDown
        If e.Key = Input.Key.Escape Then
            Me.Close()
        End If
    End Sub

    Private Sub dpAddSystemFields_MouseUp(sender As Object, e As RoutedEventArgs) Handles dpAddSystemField.MouseLeftButtonUp
        Call AddSystemField()
    End Sub

    Private Sub dpEditSystemFields_MouseUp(sender As Object, e As RoutedEventArgs) Handles dpEditSystemField.MouseLeftButtonUp
        Call EditSystemField()
    End Sub

    Private Sub dpDeleteSystemField_MouseUp(send As Object, e As RoutedEventArgs) Handles dpDeleteSystemField.MouseLeftButtonUp
        Call DeleteSystemField()
    End Sub

    Private Sub dpMoveToTop_MouseUp(sender As Object, e As RoutedEventArgs) Handles dpMoveToTop.MouseLeftButtonUp
        Call MoveSystemField("MoveToTop")
    End Sub

    Private Sub dpMoveUp_MouseUp(sender As Object, e As RoutedEventArgs) Handles dpMoveUp.MouseLeftButtonUp
        Call MoveSystemField("MoveUp")
    End Sub

    Private Sub dpMoveDown_MouseUp(sender As Object, e As RoutedEventArgs) Handles dpMoveDown.MouseLeftButtonUp
        Call MoveSystemField("MoveDown")
    End Sub

    Private Sub dpMoveToBottom_MouseUp(sender As Object, e As RoutedEventArgs) Handles dpMoveToBottom.MouseLeftButtonUp
        Call MoveSystemField("MoveToBottom")
    End Sub

    ''' <summary>
    ''' Double-click editing is honoured only when document assist is enabled, matching the menu
    ''' items removed in the constructors.
    ''' </summary>
    Private Sub viewUserDefineFields_RowDoubleClick(sender As Object, e As RoutedEventArgs) Handles viewUserDefineFields.RowDoubleClick
        If Globals.CanDoDocAssist Then
            Call EditSystemField()
        End If
    End Sub

    Private Sub bInsert_ItemClick(sender As Object, e As RoutedEventArgs) Handles bInsert.ItemClick
        Call AddSystemField()
    End Sub

    Private Sub bChange_ItemClick(sender As Object, e As RoutedEventArgs) Handles bChange.ItemClick
        Call EditSystemField()
    End Sub

    Private Sub bDelete_ItemClick(sender As Object, e As RoutedEventArgs) Handles bDeleteUDF.ItemClick
        Call DeleteSystemField()
    End Sub
    ''' <summary>
    ''' Binds the parent category combo to the default view of the table returned by the
    ''' AssociateTypeLoadData statement. Errors are logged and the combo keeps its previous source.
    ''' </summary>
    Private Sub AssociateTypeLoadData()
        Try
            cmbParentCategory.ItemsSource = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("AssociateTypeLoadData")).DefaultView
        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Only a non-blank code is required. The error label is set on failure but is not cleared when
    ''' validation later passes.
    ''' </summary>
    Private Function Validate() As Boolean
        If txtCode.Text.Trim = "" Then
            lbERType.Content = ResCode.GetResourceString("EnterCode")
            Return False
        End If
        Return True

    End Function
    ''' <summary>
    ''' Gives 0 when the grid or its selection collection is Nothing, so callers can compare the
    ''' count without null checks.
    ''' </summary>
    Private Function SelectedItems() As Integer
        If gvUserDefineFields Is Nothing Then
            Return 0
        ElseIf gvUserDefineFields.SelectedItems Is Nothing Then
            Return 0
        Else
            Return gvUserDefineFields.SelectedItems.Count
        End If
    End Function
    ''' <summary>
    ''' Fields can only attach to a saved type. In add mode, the user must choose Proceed (result 2
    ''' is Cancel) and the type is saved first. sCode and the backup code are then set so that
    ''' ReloadData can find the new type after the field dialog closes.
    ''' </summary>
    Private Sub AddSystemField()
        Try
            If Not (Validate()) Then
                Exit Sub
            End If
            If nForEdit = 0 Then
                Dim oButtons As List(Of String) = New List(Of String)
                oButtons.Add(ResCode.GetResourceString("Proceed"))
                oButtons.Add(KHSkins.KHSkin.GetResourceString("CancelButton"))
                Dim nResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NewAssociateSystemFieldsPrompt", Globals.CaseLabel, Globals.AssociateLabel), ResCode.GetResourceString("Proceed") & "?", MessageDialog.IconType.Question, oButtons, Nothing, 2)
                If nResult = 2 Then
                    Exit Sub
                End If
                If Not (DoUpdate(False)) Then Exit Sub
                sCode = txtCode.Text
                txtBckCode.Text = sCode
            End If
            If txtCode.EditValue = "" Then
                Exit Sub
            End If
            Dim oAddSystemField As New UserDefinedFieldDialog(txtCode.EditValue.ToString.Trim, True, "", "", "", "AUD:")
            oAddSystemField.Owner = Window.GetWindow(Me)
            ' ShowDialog returns a nullable Boolean. A Nothing result behaves as False in the If,
            ' so the grid reloads only on an explicit True.
            Dim bReload = oAddSystemField.ShowDialog
            If bReload Then
                Call ReloadData()
            End If

        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub
    Private Sub EditSystemField()
        Try
            ' Editing needs exactly one selected row. The prefix and field name are read from the
            ' focused row and passed to the change dialog.
            If SelectedItems() <> 1 Then Exit Sub
            If txtCode.EditValue = "" Then
                Exit Sub
            End If
            Dim sPrefix As String = gvUserDefineFields.GetFocusedRowCellValue("FILEPREFIX").ToString.Trim
            Dim sFieldName As String = gvUserDefineFields.GetFocusedRowCellValue("FIELDNAME").ToString.Trim
            Dim oChangeSystemField As Window = New BelnoRen.AddDocumentAssistDialog(False, "SystemFields", sPrefix, sFieldName)
            oChangeSystemField.Owner = Window.GetWindow(Me)
            oChangeSystemField.Title = "Change User Defined Field"
            Dim bReload = oChangeSystemField.ShowDialog
            If bReload Then
                Call ReloadData()
            End If
        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Deletes every selected row in one call after confirmation (button 1 is Yes, 2 is No). It
    ''' builds a data element carrying the associate type and the action "delete", plus one item
    ''' element per selected row holding its ID. It then sends the XML to the statement and reloads.
    ''' </summary>
    Private Sub DeleteSystemField()
        Try
            If SelectedItems() < 1 Then
                Exit Sub
            End If
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("YesButton"))
            oButtons.Add(KHSkins.KHSkin.GetResourceString("NoButton"))
            Dim nResult As Integer = Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("PrintLedgerDelete"), ResCode.GetResourceString("ConfirmDelete"), MessageDialog.IconType.Question, oButtons, Nothing, 1)
            If nResult = 2 Then
                Exit Sub
            End If
            Dim xmlDoc As New Xml.XmlDocument
            Dim data As Xml.XmlElement = xmlDoc.CreateElement("data")
            Dim item As Xml.XmlElement = Nothing
            Call CommonMethods.SimpleXMLAttribute(xmlDoc, data, "associatetype", txtCode.EditValue.ToString)
            Call CommonMethods.SimpleXMLAttribute(xmlDoc, data, "action", "delete")
            For Each item1 As DataRowView In gvUserDefineFields.SelectedItems
                item = xmlDoc.CreateElement("item")
                Call CommonMethods.SimpleXMLAttribute(xmlDoc, item, "id", item1.Row("ID"))
                data.AppendChild(item)
            Next
            xmlDoc.AppendChild(data)
            Call DBCode.ExecuteNonQueryStayConnected("DeleteAssociateTypeUDF", {xmlDoc.OuterXml})
            Call ReloadData()

            data = Nothing
            xmlDoc = Nothing
        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Moves the selected rows in the given direction through a statement that receives the same
    ''' XML shape as delete, with the direction as the action. It exits when fewer than two rows
    ''' exist or every row is selected, since reordering cannot change anything then. Focus and
    ''' selection are restored by ID after the reload.
    ''' </summary>
    Private Sub MoveSystemField(sDirection As String)
        Try
            If String.IsNullOrEmpty(sDirection) Then Exit Sub
            If SelectedItems() < 1 Then
                Exit Sub
            End If
            Dim oDT As DataTable = TryCast(gvUserDefineFields.ItemsSource, DataTable)
            If oDT Is Nothing Then Exit Sub
            If oDT.Rows Is Nothing Then Exit Sub
            If oDT.Rows.Count < 2 Then Exit Sub
            If oDT.Rows.Count = SelectedItems() Then Exit Sub
            oDT.Dispose()
            oDT = Nothing
            ' The focused ID and the selected IDs are captured before the reload, because the
            ' reload rebinds the grid and row positions change.
            Dim nFocus As Integer = CInt(gvUserDefineFields.GetFocusedRowCellValue("ID"))
            Dim lstSelections As New List(Of Integer)
            Dim xmlDoc As New Xml.XmlDocument
            Dim data As Xml.XmlElement = xmlDoc.CreateElement("data")
            Dim item As Xml.XmlElement = Nothing
            Call CommonMethods.SimpleXMLAttribute(xmlDoc, data, "associatetype", txtCode.EditValue.ToString)
            Call CommonMethods.SimpleXMLAttribute(xmlDoc, data, "action", sDirection)
            ' Each selected ID is stored for reselection and also written as an item element.
            For Each ritem As DataRowView In gvUserDefineFields.SelectedItems
                lstSelections.Add(CInt(ritem.Row("ID")))
                item = xmlDoc.CreateElement("item")
                Call CommonMethods.SimpleXMLAttribute(xmlDoc, item, "id", ritem.Row("ID"))
                data.AppendChild(item)
            Next
            xmlDoc.AppendChild(data)
            Call DBCode.ExecuteNonQueryStayConnected("MoveAssociateTypeUDF", {xmlDoc.OuterXml})
            Call ReloadData()
            gvUserDefineFields.UnselectAll()
            ' Each pass scans all rows for the first remaining saved ID, selects the matching row,
            ' and refocuses the row whose ID equals nFocus. For example, with rows ordered 5, 7, 9
            ' and row 9 moved to top, ID 9 is now at row 0, so row 0 is reselected and focused.
            While lstSelections.Count > 0
                For n As Integer = 0 To TryCast(gvUserDefineFields.ItemsSource, DataTable).Rows.Count
                    If gvUserDefineFields.GetCellValue(n, "ID") = lstSelections(0) Then
                        gvUserDefineFields.SelectItem(n)
                    End If
                    If gvUserDefineFields.GetCellValue(n, "ID") = nFocus Then
                        gvUserDefineFields.View.FocusedRowHandle = n
                    End If
                Next
                lstSelections.RemoveAt(0)
            End While
            lstSelections = Nothing
            item = Nothing
            data = Nothing
            xmlDoc = Nothing
        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Loads the type named by sCode, exiting silently when it is empty. Table 0 supplies the code
    ''' and description, and table 1 supplies the field grid.
    ''' </summary>
    Private Sub ReloadData()
        If String.IsNullOrEmpty(sCode) Then Exit Sub
        Dim oDS As DataSet = Nothing
        Dim pParams() As OleDbParameter = {
                        New OleDbParameter("@lstAssociateTypeCode", sCode.Trim)}
        oDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchCaseAssociateTypeOnCode"), pParams, True)

        ' When the first table is not usable, nothing is changed, not even the text boxes.
        If CommonMethods.DataSetSafeToUse(oDS, 0) <> 0 Then
            Return
        End If
        Try
            ' The text boxes are first seeded with sCode so they hold a value even if table 0 has
            ' no rows. Any assignment failure is ignored.
            txtBckCode.Text = sCode
            txtCode.Text = sCode
        Catch
        End Try
        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count > 0 Then
            ' The stored code is kept as-is in the backup box but shown uppercased in the code
            ' box.
            txtBckCode.Text = oDS.Tables(0).Rows(0).Item("CODE").ToString
            txtCode.Text = oDS.Tables(0).Rows(0).Item("CODE").ToString.ToUpper
            txtDescription.Text = oDS.Tables(0).Rows(0).Item("DESCRIPTION").ToString
        End If
        ' The grid is rebound only when table 1 is usable. Otherwise it keeps its previous rows.
        If CommonMethods.DataSetSafeToUse(oDS, 1) = 0 Then
            gvUserDefineFields.ItemsSource = oDS.Tables(1)
        End If
    End Sub
End Class
