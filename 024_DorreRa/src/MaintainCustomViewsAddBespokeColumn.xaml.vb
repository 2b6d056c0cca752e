Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors
Public Class CustomViewColumnDialog
    Implements IDialog
#Region "Properties"
    ''' <summary>
    ''' Holds the column being edited; the caller's object is changed in place on OK, and AfterLoad
    ''' swaps a Nothing here for a blank column.
    ''' </summary>
    Private _MyUDFViewColumn As UDFViewColumn = Nothing
    Public Property MyUDFViewColumn() As UDFViewColumn
        Get
            Return _MyUDFViewColumn
        End Get
        Set(value As UDFViewColumn)
            _MyUDFViewColumn = value
        End Set
    End Property
#End Region

#Region "AfterLoad"

    ''' <summary>
    ''' Guarantees a non-Nothing column with every string property empty and the prefix "BSP:", so
    ''' the text box assignments below and the writes in btnOk_Click never hit Nothing; a column
    ''' passed in keeps all its values, and only its alias and SQL are shown.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad
        If MyUDFViewColumn Is Nothing Then
            MyUDFViewColumn = New UDFViewColumn
            MyUDFViewColumn.FieldAlias = String.Empty
            MyUDFViewColumn.FieldName = String.Empty
            MyUDFViewColumn.FilePrefix = "BSP:"
            MyUDFViewColumn.Prompt = String.Empty
            MyUDFViewColumn.DefaultFormat = String.Empty
            MyUDFViewColumn.Format = String.Empty
            MyUDFViewColumn.SQLSTATEMENT = String.Empty

        End If

        Me.txtAlias.Text = MyUDFViewColumn.FieldAlias
        Me.txtSQLSTATEMENT.Text = MyUDFViewColumn.SQLSTATEMENT
    End Sub
#End Region

#Region "Cancelled"
    Private _Cancelled As Boolean
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property
#End Region

#Region "HandleAccepted"

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        Me.Cancelled = False
        Me.Close()
    End Sub
#End Region

#Region "HandleCancel"
    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True
        Me.Close()
    End Sub
#End Region

#Region "KillMyTimers"
    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub
#End Region

#Region "SaveWindowState"
    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
#End Region

#Region "New"
    Public Sub New(oUDFViewColumn As UDFViewColumn)

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Me.MyUDFViewColumn = oUDFViewColumn
        ' Starts as cancelled, so only the accepted path through HandleAccepted reports False and
        ' any other close leaves it True.
        Me.Cancelled = True

        Me.dcLoad.DoLoaded(Me)

    End Sub
#End Region

#Region "btnOk_Click"
    ''' <summary>
    ''' OK only accepts after a trial run of the SQL: the column is changed only if both boxes are
    ''' non-blank and RunViewQuery returns a DataSet with at least one table, and every other
    ''' outcome leaves the column untouched and the dialog open.
    ''' </summary>
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        'Run the query
        If String.IsNullOrEmpty(txtAlias.Text.Trim) OrElse String.IsNullOrEmpty(txtSQLSTATEMENT.Text.Trim) Then
            ' A blank alias or blank SQL returns without any message.
            Exit Sub
        Else
            Dim oData As DataSet = Nothing
            Try
                oData = RunViewQuery()
            Catch
                InvalidSQLStatement()
                Exit Sub
            End Try
            If oData Is Nothing Then
                InvalidSQLStatement()
                Exit Sub
            End If
            ' Dispose is wrapped so that a failure there cannot stop the error message from
            ' showing.
            If oData.Tables Is Nothing Then
                Try
                    oData.Dispose()
                Catch
                End Try
                oData = Nothing
                InvalidSQLStatement()
                Exit Sub
            End If
            If oData.Tables.Count = 0 Then
                Try
                    oData.Dispose()
                Catch
                End Try
                oData = Nothing
                InvalidSQLStatement()
                Exit Sub
            End If

            ' The alias goes into both FieldAlias and FieldName, and the SQL into both Prompt and
            ' SQLSTATEMENT; with SQLSTATEMENT set, UDFViewColumn.FieldName then reads back the
            ' alias.
            MyUDFViewColumn.FieldAlias = txtAlias.Text.Trim
            MyUDFViewColumn.FieldName = txtAlias.Text.Trim
            MyUDFViewColumn.Prompt = txtSQLSTATEMENT.Text.Trim
            MyUDFViewColumn.SQLSTATEMENT = txtSQLSTATEMENT.Text.Trim

            Me.HandleAccepted()
        End If

    End Sub
#End Region

    Private Sub InvalidSQLStatement()
        Dim oButtons As New List(Of String)
        oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
        ' Shows a critical message with a single OK button, owned by the window that hosts this
        ' dialog.
        ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InvalidSQLStatement"), ResCode.GetResourceString("InvalidSQLStatementHeader"), MessageDialog.IconType.Critical, oButtons, Nothing, 1)
        oButtons = Nothing
    End Sub

#Region "btnCancel_Click"
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.HandleCancel()
    End Sub
#End Region

#Region "Run Query"
    ''' <summary>
    ''' Builds one FieldName element under a UDFS root and passes its XML to the CreateUDFView
    ''' statement as a test run; for alias Total and SQL SELECT 1 the XML is
    ''' &lt;UDFS&gt;&lt;FieldName alias="Total" sqlstatement="SELECT
    ''' 1"&gt;BSP:Total&lt;/FieldName&gt;&lt;/UDFS&gt;, with name and description fixed to test and
    ''' an empty where clause.
    ''' </summary>
    Private Function RunViewQuery() As DataSet
        Dim oDoc As New System.Xml.XmlDocument
        Dim oUDFsNode As System.Xml.XmlElement = oDoc.CreateElement("UDFS")
        oDoc.AppendChild(oUDFsNode)

        Dim oUDFNode As System.Xml.XmlElement = oDoc.CreateElement("FieldName")
        oUDFNode.InnerText = "BSP:" & txtAlias.Text.Trim
        ' A blank alias leaves the element detached, so the XML is just the empty root, though
        ' btnOk_Click never calls this with a blank alias.
        If Not String.IsNullOrEmpty(txtAlias.Text.Trim) Then
            oUDFsNode.AppendChild(oUDFNode)
        End If

        Dim oAtt As System.Xml.XmlAttribute

        oAtt = oDoc.CreateAttribute("alias")
        oAtt.Value = txtAlias.Text.Trim
        oUDFNode.Attributes.SetNamedItem(oAtt)

        oAtt = oDoc.CreateAttribute("sqlstatement")
        oAtt.Value = txtSQLSTATEMENT.Text.Trim
        oUDFNode.Attributes.SetNamedItem(oAtt)

        Dim param1 As New System.Data.OleDb.OleDbParameter("XML", System.Data.OleDb.OleDbType.VarChar, -1)
        Dim param2 As New System.Data.OleDb.OleDbParameter("Name", System.Data.OleDb.OleDbType.VarWChar, 120)
        Dim param3 As New System.Data.OleDb.OleDbParameter("Description", System.Data.OleDb.OleDbType.VarWChar, 500)
        Dim param4 As New System.Data.OleDb.OleDbParameter("WhereClause", System.Data.OleDb.OleDbType.VarWChar, -1)
        Dim param5 As New System.Data.OleDb.OleDbParameter("ForPreview", System.Data.OleDb.OleDbType.Boolean)
        param1.Value = oDoc.OuterXml
        param2.Value = "test"
        param3.Value = "test"
        param4.Value = String.Empty
        param5.Value = True
        ' OleDb binds parameters by position, so this array order has to match the placeholders in
        ' the CreateUDFView statement.
        Dim params() As System.Data.OleDb.OleDbParameter = {param1, param2, param3, param4, param5}
        Return DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("CreateUDFView"), params, True)
    End Function


#End Region

End Class
