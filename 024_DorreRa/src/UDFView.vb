''' <summary>
''' Represents one saved view from the database as a bindable object whose property setters raise
''' PropertyChanged. ListUDFViews runs the ListUDFViews statement and turns each row of the first
''' returned table into a UDFView. If the query throws, the error is logged and an empty list comes
''' back, so callers never see a database exception from it.
''' </summary>
Public Class UDFView
    Implements System.ComponentModel.INotifyPropertyChanged
    Public Sub New()

    End Sub
    Public Shared Function ListUDFViews() As List(Of UDFView)
        Dim oData As DataSet = Nothing
        Dim oReturn As New List(Of UDFView)
        Try
            oData = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("ListUDFViews"), True)
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try

        If Not oData Is Nothing Then
            If Not oData.Tables Is Nothing Then
                If oData.Tables.Count > 0 Then
                    If Not oData.Tables(0).Rows Is Nothing Then
                        ' Name and Description are copied as they are; only WhereClause has a
                        ' DBNull check, and a null there becomes an empty string.
                        For Each oRow As DataRow In oData.Tables(0).Rows
                            Dim oUDFView As New UDFView
                            oUDFView.Name = oRow.Item("Name")
                            oUDFView.Description = oRow.Item("Description")

                            If Not IsDBNull(oRow.Item("WhereClause")) Then
                                oUDFView.WhereClause = oRow.Item("WhereClause")
                            Else
                                oUDFView.WhereClause = String.Empty
                            End If
                            oReturn.Add(oUDFView)
                        Next
                    End If
                End If
            End If

            ' The DataSet is disposed on every non-Nothing path once its rows have been copied
            ' into the list.
            oData.Dispose()
            oData = Nothing
        End If
        Return oReturn
    End Function
    Private msName As String, msDescription As String, msWhereClause As String
    Public Property Name() As String
        Get
            Return msName
        End Get
        Set(ByVal value As String)
            msName = value
            NotifyPropertyChanged("Name")
        End Set
    End Property
    Public Property Description() As String
        Get
            Return msDescription
        End Get
        Set(ByVal value As String)
            msDescription = value
            NotifyPropertyChanged("Description")
        End Set
    End Property
    Public Property WhereClause() As String
        Get
            Return msWhereClause
        End Get
        Set(ByVal value As String)
            msWhereClause = value
            NotifyPropertyChanged("WhereClause")
        End Set
    End Property
    Public Event PropertyChanged As System.ComponentModel.PropertyChangedEventHandler Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' The name passed in must match the property's name for WPF bindings to refresh it.
    ''' </summary>
    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New System.ComponentModel.PropertyChangedEventArgs(info))
    End Sub
End Class
