''' <summary>
''' Three classes load profile data into lists by calling
''' DBCode.FillDataSetWithoutTransactionStayConnected with a fixed name and copying each row of the
''' first returned table into a new object. EvlavelControlProfileItem keeps its ID, code and name as
''' properties and stores every other column of its row as a named Boolean flag. Callers can walk
''' these flags by position with ColumnCount and the default ColumnName property, then read each one
''' with GetBooleanMember. EvlavelHandlerProfileItem pairs a handler code and name with profile
''' fields. EvlavelControlProfileClass holds only the profile fields, read from columns named id,
''' Code and Name.
''' </summary>
Public Class EvlavelControlProfileItem
    ' Profile functions and classes
    Private _ProfileID As Integer
    Private _ProfileCode As String
    Private _ProfileName As String
    ''' <summary>
    ''' Maps each flag column name to its value; its keys are the names reported by ColumnCount and
    ''' ColumnName.
    ''' </summary>
    Private moIncludes As New Dictionary(Of String, Boolean)
    Public Property ProfileID() As Integer
        Get
            Return _ProfileID
        End Get
        Set(ByVal Value As Integer)
            _ProfileID = Value
        End Set
    End Property

    Public Property ProfileCode() As String
        Get
            Return _ProfileCode
        End Get
        Set(ByVal Value As String)
            _ProfileCode = Value
        End Set
    End Property
    Public Property ProfileName() As String
        Get
            Return _ProfileName
        End Get
        Set(ByVal Value As String)
            _ProfileName = Value
        End Set
    End Property


    ''' <summary>
    ''' An unknown name returns False, so a missing flag reads the same as a flag set to False.
    ''' </summary>
    Public Function GetBooleanMember(ByVal sName As String) As Boolean
        If moIncludes.ContainsKey(sName) Then
            Return moIncludes(sName)
        End If
        Return False
    End Function

    ''' <summary>
    ''' Overwrites the value when the name already exists and adds it otherwise; the result is True
    ''' on both paths, so it cannot show which one ran.
    ''' </summary>
    Public Function SetBooleanMember(ByVal sName As String, ByVal value As Boolean) As Boolean
        If moIncludes.ContainsKey(sName) Then
            Try
                moIncludes(sName) = value
            Catch
                moIncludes(sName) = False
            End Try
            Return True
        End If
        Try
            moIncludes.Add(sName, value)
        Catch
            moIncludes.Add(sName, False)
        End Try
        Return True
    End Function
    ''' <summary>
    ''' Counts only the flag columns, not ProfileID, ProfileCode or ProfileName.
    ''' </summary>
    Public ReadOnly Property ColumnCount() As Integer
        Get
            Return moIncludes.Count
        End Get
    End Property
    ''' <summary>
    ''' An index below zero or at or past ColumnCount returns an empty string instead of throwing,
    ''' so valid positions run from 0 to ColumnCount - 1.
    ''' </summary>
    Default Public ReadOnly Property ColumnName(ByVal iItem As Integer) As String
        Get
            If iItem < 0 Then
                Return ""
            End If
            If iItem >= moIncludes.Count Then
                Return ""
            End If
            Return moIncludes.Keys(iItem)
        End Get
    End Property
    ''' <summary>
    ''' Builds one item per row, with its flags taken from every column except the three profile
    ''' fields.
    ''' </summary>
    Public Shared Function ListHandlerControlProfileList() As List(Of EvlavelControlProfileItem)
        Dim oList As New List(Of EvlavelControlProfileItem)
        Dim oDS As DataSet = Nothing
        ' Any exception from the load is swallowed and leaves oDS as Nothing, so a failed load
        ' returns the same empty list as a query with no rows.
        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetKHProfileGroupMembership")
        Catch

        End Try
        If Not oDS Is Nothing Then
            If Not oDS.Tables Is Nothing Then
                If oDS.Tables.Count > 0 Then
                    ' Only the first table is read; any further tables in the DataSet are ignored.
                    For Each oRow As DataRow In oDS.Tables(0).Rows
                        Dim op As New EvlavelControlProfileItem
                        op.ProfileID = oRow.Item("ProfileID")
                        op.ProfileCode = oRow.Item("ProfileCode").ToString
                        op.ProfileName = oRow.Item("ProfileName").ToString
                        ' Each column outside the three profile fields becomes a flag, so adding a
                        ' column to the query result adds a flag without changing this code.
                        For iCol As Integer = 0 To oDS.Tables(0).Columns.Count - 1
                            Dim colName As String = oDS.Tables(0).Columns(iCol).ColumnName
                            Select Case colName
                                Case "ProfileID", "ProfileCode", "ProfileName"

                                Case Else
                                    ' Zero maps to False and any other value to True; for example,
                                    ' a column holding 2 is stored as True.
                                    If oRow.Item(colName) = 0 Then
                                        op.SetBooleanMember(colName, False)
                                    Else
                                        op.SetBooleanMember(colName, True)
                                    End If
                            End Select

                        Next
                        oList.Add(op)
                    Next
                End If
            End If
            ' The DataSet is disposed only after every row has been copied into plain objects, so
            ' the returned list does not depend on it.
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing
        End If
        Return oList
    End Function
End Class
''' <summary>
''' Holds one handler and one profile, so a handler linked to several profiles appears once for each
''' profile.
''' </summary>
Public Class EvlavelHandlerProfileItem
    ' Profile functions and classes
    Private _HandlerCode As String
    Private _HandlerName As String
    Private _ProfileID As Integer
    Private _ProfileCode As String
    Private _ProfileName As String
    Public Property HandlerCode() As String
        Get
            Return _HandlerCode
        End Get
        Set(ByVal Value As String)
            _HandlerCode = Value
        End Set
    End Property
    Public Property HandlerName() As String
        Get
            Return _HandlerName
        End Get
        Set(ByVal Value As String)
            _HandlerName = Value
        End Set
    End Property
    Public Property ProfileID() As Integer
        Get
            Return _ProfileID
        End Get
        Set(ByVal Value As Integer)
            _ProfileID = Value
        End Set
    End Property

    Public Property ProfileCode() As String
        Get
            Return _ProfileCode
        End Get
        Set(ByVal Value As String)
            _ProfileCode = Value
        End Set
    End Property
    Public Property ProfileName() As String
        Get
            Return _ProfileName
        End Get
        Set(ByVal Value As String)
            _ProfileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Reads the first table and builds one item per row with five fields. As in the other loaders,
    ''' a failed load returns an empty list.
    ''' </summary>
    Public Shared Function ListEvlavelHandlerProfileItems() As List(Of EvlavelHandlerProfileItem)
        Dim oList As New List(Of EvlavelHandlerProfileItem)
        Dim oDS As DataSet = Nothing
        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("ListHandlersByProfile")

        Catch

        End Try
        If Not oDS Is Nothing Then
            If Not oDS.Tables Is Nothing Then
                If oDS.Tables.Count > 0 Then
                    For Each oRow As DataRow In oDS.Tables(0).Rows
                        Dim op As New EvlavelHandlerProfileItem
                        op.HandlerCode = oRow.Item("HandlerCode").ToString
                        op.HandlerName = oRow.Item("HandlerName").ToString
                        ' The column value is converted to Integer when it is assigned.
                        op.ProfileID = oRow.Item("ProfileID")
                        op.ProfileCode = oRow.Item("ProfileCode").ToString
                        op.ProfileName = oRow.Item("ProfileName").ToString
                        oList.Add(op)
                    Next
                End If
            End If
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing


        End If
        Return oList
    End Function

End Class
''' <summary>
''' Holds only a profile's ID, code and name, with no flags or handler data.
''' </summary>
Public Class EvlavelControlProfileClass
    ' Profile functions and classes
    Private _ProfileID As Integer
    Private _ProfileCode As String
    Private _ProfileName As String

    Public Property ProfileID() As Integer
        Get
            Return _ProfileID
        End Get
        Set(ByVal Value As Integer)
            _ProfileID = Value
        End Set
    End Property

    Public Property ProfileCode() As String
        Get
            Return _ProfileCode
        End Get
        Set(ByVal Value As String)
            _ProfileCode = Value
        End Set
    End Property
    Public Property ProfileName() As String
        Get
            Return _ProfileName
        End Get
        Set(ByVal Value As String)
            _ProfileName = Value
        End Set
    End Property

    ''' <summary>
    ''' Uses the same load-and-copy steps as the other loaders but reads columns named id, Code and
    ''' Name instead of the ProfileID, ProfileCode and ProfileName columns.
    ''' </summary>
    Public Shared Function ListEvlavelControlProfiles() As List(Of EvlavelControlProfileClass)
        Dim oList As New List(Of EvlavelControlProfileClass)
        Dim oDS As DataSet = Nothing
        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("ListControlProfiles")
        Catch

        End Try
        If Not oDS Is Nothing Then
            If Not oDS.Tables Is Nothing Then
                If oDS.Tables.Count > 0 Then
                    For Each oRow As DataRow In oDS.Tables(0).Rows
                        Dim op As New EvlavelControlProfileClass
                        op.ProfileID = oRow.Item("id")
                        op.ProfileCode = oRow.Item("Code").ToString
                        op.ProfileName = oRow.Item("Name").ToString
                        oList.Add(op)
                    Next
                End If
            End If
            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing


        End If
        ' The list is empty, never Nothing, when the load fails or returns no rows.
        Return oList
    End Function


End Class
