Public Class CommonMethods
#Region "Settings"
    ''' <summary>
    ''' Only the first matching row is read. A missing key or any logged error returns an empty
    ''' string, and errors are never rethrown.
    ''' </summary>
    Public Shared Function GetSystemSettings(ByVal Keyname As String) As String
        Dim KeyValue As String = String.Empty
        Dim oDT As DataTable = Nothing
        Dim oParams As OleDb.OleDbParameter()
        Try
            oParams = {New OleDb.OleDbParameter("@keyname", Keyname)}
            oDT = moKHD.FillDataTable(GetSQLStatement("GetSettings"), oParams, True)
            If oDT.Rows.Count > 0 Then
                KeyValue = oDT.Rows(0)("KeyValue").ToString()
            End If
        Catch ex As Exception
            RaiseLogHandledError(ex)
        Finally
            If oDT IsNot Nothing Then
                oDT.Dispose()
            End If
            oParams = Nothing
        End Try

        Return KeyValue
    End Function

    Public Shared Function GetSystemSettingsBool(ByVal Keyname As String, Optional ByVal bDefault As Boolean = False) As Boolean
        Dim Keyvalue As Boolean = bDefault
        Dim oDT As DataTable = Nothing
        Dim oParams As OleDb.OleDbParameter()
        Try
            oParams = {New OleDb.OleDbParameter("@keyname", Keyname)}
            ' Without a database object the default is returned unchanged.
            If moKHD IsNot Nothing Then
                oDT = moKHD.FillDataTable(GetSQLStatement("GetSettings"), oParams, True)
            End If
            If oDT IsNot Nothing AndAlso oDT.Rows IsNot Nothing AndAlso oDT.Columns IsNot Nothing AndAlso oDT.Columns.Contains("KeyValue") AndAlso oDT.Rows.Count > 0 AndAlso IsDBNull(oDT.Rows(0)("KeyValue")) = False Then
                Dim val As String = oDT.Rows(0)("KeyValue").ToString()
                ' The match is exact-case, unlike GetRevenueSettingsBool. "0", "False" and "N"
                ' mean false, an empty value keeps bDefault, and other text means true. For
                ' example, "false" or "Yes" gives True.
                If val = "0" OrElse val = "False" OrElse val = "N" Then
                    Keyvalue = False
                ElseIf val = "" Then
                Else
                    Keyvalue = True
                End If
            End If
        Catch ex As Exception
            RaiseLogHandledError(ex)
        Finally
            If oDT IsNot Nothing Then
                oDT.Dispose()
            End If
            oParams = Nothing
        End Try
        Return Keyvalue
    End Function
    Public Shared Sub SetSystemSettings(ByVal Keyname As String, ByVal Keyvalue As String)
        Dim oParams As OleDb.OleDbParameter()
        Try
            oParams = {New OleDb.OleDbParameter("@KeyName", Keyname), New OleDb.OleDbParameter("@KeyValue", Keyvalue)}
            moKHD.ExecuteNonQuery(GetSQLStatement("SetSettings"), oParams, True)
        Catch ex As Exception
            RaiseLogHandledError(ex)
        Finally
            oParams = Nothing
        End Try
    End Sub
    Public Shared Function GetRevenueSettings(ByVal KeyName As String) As String
        Dim Result As String = String.Empty
        Dim oDS As DataSet = Nothing
        Try
            oDS = FillDataSetWithoutTransactionStayConnected("GetRevenueSettings", {KeyName})
            If oDS IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 AndAlso oDS.Tables(0).Columns.Contains("KeyValue") Then
                ' A NULL KeyValue makes CStr throw. The handler logs it and the empty string is
                ' returned.
                Result = CStr(oDS.Tables(0).Rows(0)("KeyValue"))
            End If
        Catch ex As Exception
            RaiseLogHandledError(ex)
        Finally
            If oDS IsNot Nothing Then
                oDS.Dispose()
            End If
        End Try

        Return Result
    End Function
    Public Shared Function GetRevenueSettingsBool(ByVal KeyName As String, ByVal bDefault As Boolean) As Boolean
        Dim bResult As Boolean = bDefault
        Dim oDS As DataSet = Nothing
        Try
            oDS = FillDataSetWithoutTransactionStayConnected("GetRevenueSettings", {KeyName})
            If oDS IsNot Nothing AndAlso oDS.Tables.Count > 0 AndAlso oDS.Tables(0).Rows.Count > 0 AndAlso oDS.Tables(0).Columns.Contains("KeyValue") AndAlso Not IsDBNull(oDS.Tables(0).Rows(0)("KeyValue")) Then
                Dim sTmp As String = oDS.Tables(0).Rows(0)("KeyValue").ToString.ToLower
                ' The value is lowercased before matching, so "FALSE" and "N" mean false. An empty
                ' value is also false here, while a missing row or NULL keeps bDefault.
                If sTmp = "0" OrElse sTmp = "false" OrElse sTmp = "n" OrElse sTmp = String.Empty Then
                    bResult = False
                Else
                    bResult = True
                End If
            End If
        Catch ex As Exception
            RaiseLogHandledError(ex)
        Finally
            If oDS IsNot Nothing Then
                oDS.Dispose()
            End If
        End Try

        Return bResult
    End Function
    Public Shared Sub SetRevenueSettings(ByVal KeyName As String, ByVal KeyValue As String)
        Try
            DBCode.ExecuteNonQuery("SetRevenueSettings", {KeyName, KeyValue})
        Catch ex As Exception
            RaiseLogHandledError(ex)
        End Try
    End Sub

    Public Shared Function GetUserSettings(ByVal Handler As String, ByVal Keyname As String) As String
        Dim KeyValue As String = String.Empty
        Dim oDT As DataTable = Nothing
        Dim oParams As OleDb.OleDbParameter()
        Try
            oParams = {New OleDb.OleDbParameter("@Handler", Handler), New OleDb.OleDbParameter("@key", Keyname)}
            oDT = moKHD.FillDataTable(GetSQLStatement("GetUserSettings"), oParams, True)
            ' User settings keep their text in a "Value" column, not "KeyValue".
            If oDT IsNot Nothing AndAlso oDT.Rows IsNot Nothing AndAlso oDT.Columns IsNot Nothing AndAlso oDT.Columns.Contains("Value") AndAlso oDT.Rows.Count > 0 AndAlso IsDBNull(oDT.Rows(0)("Value")) = False Then
                KeyValue = oDT.Rows(0)("Value").ToString()
            End If
            If oDT.Rows.Count > 0 Then
                KeyValue = oDT.Rows(0)("Value").ToString()
            End If
        Catch ex As Exception
            RaiseLogHandledError(ex)
        Finally
            If oDT IsNot Nothing Then
                oDT.Dispose()
            End If
            oParams = Nothing
        End Try

        Return KeyValue
    End Function

    Public Shared Function GetUserSettingsBool(ByVal Handler As String, ByVal Keyname As String, Optional ByVal bDefault As Boolean = False) As Boolean
        Dim KeyValue As Boolean = bDefault
        Dim oDT As DataTable = Nothing
        Dim oParams As OleDb.OleDbParameter()
        Try
            oParams = {New OleDb.OleDbParameter("@Handler", Handler), New OleDb.OleDbParameter("@key", Keyname)}
            oDT = moKHD.FillDataTable(GetSQLStatement("GetUserSettings"), oParams, True)
            If oDT IsNot Nothing AndAlso oDT.Rows IsNot Nothing AndAlso oDT.Columns IsNot Nothing AndAlso oDT.Columns.Contains("Value") AndAlso oDT.Rows.Count > 0 AndAlso IsDBNull(oDT.Rows(0)("Value")) = False Then
                ' Boolean.ToString gives "True" or "False", so only that exact text flips the
                ' default. With bDefault False, "True" returns True, but "true" or "1" keeps
                ' False.
                If oDT.Rows(0)("Value").ToString = (Not bDefault).ToString Then
                    KeyValue = Not (bDefault)
                End If
            End If
        Catch ex As Exception
            ' Any failure returns the default rather than a partly read value.
            KeyValue = bDefault
            RaiseLogHandledError(ex)
        Finally
            If oDT IsNot Nothing Then
                oDT.Dispose()
            End If
            oParams = Nothing
        End Try

        Return KeyValue
    End Function
    Public Shared Sub SetUserSettings(ByVal Handler As String, ByVal Keyname As String, ByVal KeyValue As String)
        Dim oParams As OleDb.OleDbParameter()
        Try
            oParams = {New OleDb.OleDbParameter("@Handler", Handler), New OleDb.OleDbParameter("@key", Keyname), New OleDb.OleDbParameter("@value", KeyValue)}
            moKHD.ExecuteNonQuery(GetSQLStatement("SetUserSettings"), oParams, True)
        Catch ex As Exception
            RaiseLogHandledError(ex)
        Finally
            oParams = Nothing
        End Try
    End Sub
#End Region
#Region "M2Xml"
    ''' <summary>
    ''' SetNamedItem replaces an attribute with the same name rather than adding a second one.
    ''' </summary>
    Public Shared Sub SimpleXMLAttribute(ByRef oXML As Xml.XmlDocument, ByRef oElement As Xml.XmlElement, ByVal AttributeName As String, ByVal AttributeValue As String)
        Dim XMLAttr As Xml.XmlAttribute = oXML.CreateAttribute(AttributeName)
        XMLAttr.Value = AttributeValue
        oElement.Attributes.SetNamedItem(XMLAttr)
    End Sub
    Public Shared Sub SimpleXMLElement(ByRef oXML As Xml.XmlDocument, ByRef oParent As Xml.XmlElement, ByVal ElementName As String, ByVal ElementValue As String)
        Dim oNewElement As Xml.XmlNode = oXML.CreateElement(ElementName)
        ' InnerText escapes markup characters, so ElementValue is stored as plain text and never
        ' parsed as XML. The new element goes after any existing children.
        oNewElement.InnerText = ElementValue
        oParent.AppendChild(oNewElement)
    End Sub
#End Region
#Region "DataSetCheckers"
    ''' <summary>
    ''' Returns 0 when the table at tableIndex exists and has columns. Otherwise the code names the
    ''' first failed check, from 1 for no dataset to 6 for no row collection. A table with zero rows
    ''' still passes. The return type is Object, so callers convert it with CInt.
    ''' </summary>
    Public Shared Function DataSetSafeToUse(ByRef ds As DataSet, Optional ByVal tableIndex As Integer = 0)
        If ds Is Nothing Then
            Return 1
        End If

        If ds.Tables Is Nothing Then
            Return 2
        End If
        ' tableIndex is zero-based. For example, one table with tableIndex 1 returns 3.
        If ds.Tables.Count <= tableIndex Then
            Return 3
        End If
        If ds.Tables(tableIndex).Columns Is Nothing Then
            Return 4
        End If
        If ds.Tables(tableIndex).Columns.Count <= 0 Then
            Return 5
        End If
        If ds.Tables(tableIndex).Rows Is Nothing Then
            Return 6
        End If
        Return 0
    End Function
    ''' <summary>
    ''' Codes 1 to 6 come from DataSetSafeToUse, and 7 to 12 follow in check order. 0 means the cell
    ''' exists and is not DBNull.
    ''' </summary>
    Public Shared Function ColumnSafeToUse(ByRef ds As DataSet, ByVal columnName As String, Optional ByVal tableIndex As Integer = 0, Optional ByVal rowIndex As Integer = 0)
        Dim ret As Integer = CInt(DataSetSafeToUse(ds, tableIndex))
        If ret <> 0 Then
            Return ret
        End If
        If ds.Tables(tableIndex).Rows.Count <= rowIndex Then
            Return 7
        End If
        If columnName Is Nothing Then
            Return 8
        End If
        ' Null was already rejected as 8, so only an empty name reaches this check.
        If String.IsNullOrEmpty(columnName) Then
            Return 9
        End If
        If Not ds.Tables(tableIndex).Columns.Contains(columnName) Then
            Return 10
        End If
        If ds.Tables(tableIndex).Rows(rowIndex)(columnName) Is Nothing Then
            Return 11
        End If

        If IsDBNull(ds.Tables(tableIndex).Rows(rowIndex)(columnName)) Then
            Return 12
        End If
        Return 0
    End Function
#End Region
End Class
