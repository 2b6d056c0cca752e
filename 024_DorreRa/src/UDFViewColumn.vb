''' <summary>
''' Describes one column of a saved view, either a plain field or a column defined by its own SQL
''' statement, and raises PropertyChanged from each setter for binding. ListUDFViewColumns and
''' ListAvailableUDFViewColumns each load a column list for a named view from their own statement.
''' Both pass the view name as a single positional parameter, log any query error and then return an
''' empty list. When SQLSTATEMENT is non-empty, the FieldName getter yields the alias instead of the
''' stored field name, which is how SQL-defined columns get their name.
''' </summary>
Public Class UDFViewColumn
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Sub New()

    End Sub
    ''' <summary>
    ''' Passes sViewName as nvarchar of up to 120 characters to the ListUDFViewColumns statement and
    ''' builds one column per row of the first table, copying every stored field including the SQL.
    ''' </summary>
    Public Shared Function ListUDFViewColumns(ByVal sViewName As String) As List(Of UDFViewColumn)
        Dim oData As DataSet = Nothing
        Dim oReturn As New List(Of UDFViewColumn)
        Dim oParam As New Data.OleDb.OleDbParameter("Name", Data.OleDb.OleDbType.VarWChar, 120)
        oParam.Value = sViewName
        Dim params() As Data.OleDb.OleDbParameter = {oParam}
        Try
            oData = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("ListUDFViewColumns"), params, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        If Not oData Is Nothing Then
            If Not oData.Tables Is Nothing Then
                If oData.Tables.Count > 0 Then
                    If Not oData.Tables(0).Rows Is Nothing Then
                        For Each oRow As DataRow In oData.Tables(0).Rows
                            Dim oUDFViewColumn As New UDFViewColumn
                            oUDFViewColumn.FilePrefix = oRow.Item("FilePrefix")
                            oUDFViewColumn.FieldName = oRow.Item("FieldName")
                            oUDFViewColumn.Format = oRow.Item("Format")
                            oUDFViewColumn.DefaultFormat = oRow.Item("DefaultFormat")
                            oUDFViewColumn.FieldAlias = oRow.Item("Alias")
                            oUDFViewColumn.SQLSTATEMENT = oRow.Item("SQLSTATEMENT")
                            ' Prompt falls back in order: the SQL statement if there is one, else
                            ' the Prompt column, else the field name; a row with no SQL, an empty
                            ' Prompt and FieldName CustNo gets prompt CustNo.
                            If Not String.IsNullOrEmpty(oUDFViewColumn.SQLSTATEMENT) Then
                                oUDFViewColumn.Prompt = oUDFViewColumn.SQLSTATEMENT
                            Else
                                If String.IsNullOrEmpty(oRow.Item("Prompt")) Then
                                    ' This branch runs only when SQLSTATEMENT is empty, so
                                    ' FieldName here returns the stored field name, not the alias.
                                    oUDFViewColumn.Prompt = oUDFViewColumn.FieldName
                                Else
                                    oUDFViewColumn.Prompt = oRow.Item("Prompt")
                                End If
                            End If

                            oReturn.Add(oUDFViewColumn)
                        Next
                    End If
                End If
            End If

            oData.Dispose()
            oData = Nothing
        End If
        Return oReturn
    End Function
    ''' <summary>
    ''' Reads the same kind of row but leaves Format and FieldAlias empty and SQLSTATEMENT as
    ''' Nothing, so each column it returns has FieldName reading back the stored field name and a
    ''' prompt from the Prompt column or that name.
    ''' </summary>
    Public Shared Function ListAvailableUDFViewColumns(sViewName As String) As List(Of UDFViewColumn)
        Dim oData As DataSet = Nothing
        Dim oReturn As New List(Of UDFViewColumn)
        Dim oParam As New Data.OleDb.OleDbParameter("Name", Data.OleDb.OleDbType.VarWChar, 120)
        oParam.Value = sViewName
        Dim params() As Data.OleDb.OleDbParameter = {oParam}
        Try
            oData = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("ListAvailableUDFViewColumns"), params, True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        If Not oData Is Nothing Then
            If Not oData.Tables Is Nothing Then
                If oData.Tables.Count > 0 Then
                    If Not oData.Tables(0).Rows Is Nothing Then
                        For Each oRow As DataRow In oData.Tables(0).Rows
                            Dim oUDFViewColumn As New UDFViewColumn
                            oUDFViewColumn.FilePrefix = oRow.Item("FilePrefix")
                            oUDFViewColumn.FieldName = oRow.Item("FieldName")
                            oUDFViewColumn.Format = String.Empty
                            oUDFViewColumn.DefaultFormat = oRow.Item("DefaultFormat")
                            oUDFViewColumn.FieldAlias = String.Empty
                            If String.IsNullOrEmpty(oRow.Item("Prompt")) Then
                                oUDFViewColumn.Prompt = oUDFViewColumn.FieldName
                            Else
                                oUDFViewColumn.Prompt = oRow.Item("Prompt")
                            End If
                            oReturn.Add(oUDFViewColumn)
                        Next
                    End If
                End If
            End If

            oData.Dispose()
            oData = Nothing
        End If
        Return oReturn
    End Function
    ''' <summary>
    ''' msAlias feeds FieldAlias and, whenever msSQLSTATEMENT is non-empty, FieldName as well.
    ''' </summary>
    Private msFilePrefix As String, msFieldName As String, msFormat As String, msDefaultFormat As String, msPrompt As String, msAlias As String, msSQLSTATEMENT As String
    Public Property FilePrefix() As String
        Get
            Return msFilePrefix
        End Get
        Set(ByVal value As String)
            msFilePrefix = value
            NotifyPropertyChanged("FilePrefix")
        End Set
    End Property
    ''' <summary>
    ''' For a column with FieldName X, alias Total and SQL SELECT 1 this returns Total; clear the
    ''' SQL and it returns X again. The setter always stores the value, even when the getter will
    ''' ignore it.
    ''' </summary>
    Public Property FieldName() As String
        Get
            If Not String.IsNullOrEmpty(msSQLSTATEMENT) Then
                Return msAlias
            Else
                Return msFieldName
            End If

        End Get
        Set(ByVal value As String)
            msFieldName = value
            NotifyPropertyChanged("FieldName")
        End Set
    End Property
    Public Property Prompt() As String
        Get
            Return msPrompt
        End Get
        Set(ByVal value As String)
            msPrompt = value
            NotifyPropertyChanged("Prompt")
        End Set
    End Property
    Public Property Format() As String
        Get
            Return msFormat
        End Get
        Set(ByVal value As String)
            msFormat = value
            NotifyPropertyChanged("Format")
        End Set
    End Property
    Public Property DefaultFormat() As String
        Get
            Return msDefaultFormat
        End Get
        Set(ByVal value As String)
            msDefaultFormat = value
            NotifyPropertyChanged("DefaultFormat")
        End Set
    End Property
    ''' <summary>
    ''' Changing the alias or the SQL can change what FieldName returns, but these setters raise
    ''' only their own property name.
    ''' </summary>
    Public Property FieldAlias() As String
        Get
            Return msAlias
        End Get
        Set(ByVal value As String)
            msAlias = value
            NotifyPropertyChanged("FieldAlias")
        End Set
    End Property
    Public Property SQLSTATEMENT() As String
        Get
            Return msSQLSTATEMENT
        End Get
        Set(ByVal value As String)
            msSQLSTATEMENT = value
            NotifyPropertyChanged("SQLSTATEMENT")
        End Set
    End Property
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Raised with the property name as a plain string, which bindings match against to pick up the
    ''' change.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub
End Class
