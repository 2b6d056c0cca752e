' Holds one contact's details and loads contacts by building an XML search request, passing it to
' the SelectContacts data call and turning each row of the first returned table into a
' ContactInfo. ContactsForHandler lists contacts for a given handler and GetContact looks one up
' by code for the current handler; both go through the private GetContacts, which does all the
' querying and mapping. GetContacts returns Nothing, not an empty list, when the call fails or
' finds no rows, so callers must check for Nothing before using a result. The properties are plain
' stored values with no checks of their own.
Imports System.Xml
Imports EvlavelData.DBCode
Public Class ContactInfo
    Private _id As Integer
    Private _Code As String
    Private _Name As String
    ''' <summary>
    ''' Left at the Date default when the row's LastAccessed is null, because GetContacts skips the
    ''' assignment in that case.
    ''' </summary>
    Private _LastAccessed As Date
    Private _Address As String
    Private _OtherAddress As String
    Private _PhoneNo As String
    Private _FaxNo As String
    Private _email As String
    Private _Salut As String
    Private _Approved As Integer
    Private _ChargeOutRateInd As String
    Private _BillingMatter As String
    Private _DisallowNewMatter As Boolean = False
    Private _WarningMessage As String = ""
    Private _PPSNo As String = ""
    Private _FeeEarner As String = ""
    Private _SecondaryEmail As String = ""
    Private _MobileNo As String = ""
    Private _LastMatter As Integer = 0

    Property id() As Integer
        Get
            Return _id
        End Get
        Set(ByVal Value As Integer)
            _id = Value
        End Set
    End Property   'ID

    Property Code() As String
        Get
            Return _Code
        End Get
        Set(ByVal Value As String)
            _Code = Value
        End Set
    End Property  'CODE

    Property Name() As String
        Get
            Return _Name
        End Get
        Set(ByVal Value As String)
            _Name = Value
        End Set
    End Property            'NAME
    Property LastAccessed() As Date
        Get
            Return _LastAccessed
        End Get
        Set(ByVal Value As Date)
            _LastAccessed = Value
        End Set
    End Property    'LASTACCESSED
    Property Address() As String
        Get
            Return _Address
        End Get
        Set(ByVal Value As String)
            _Address = Value
        End Set
    End Property         'Address
    Property OtherAddress() As String
        Get
            Return _OtherAddress
        End Get
        Set(ByVal Value As String)
            _OtherAddress = Value
        End Set
    End Property         'OtherAddress
    Property PhoneNo() As String
        Get
            Return _PhoneNo
        End Get
        Set(ByVal Value As String)
            _PhoneNo = Value
        End Set
    End Property         'PhoneNo
    Property FaxNo() As String
        Get
            Return _FaxNo
        End Get
        Set(ByVal Value As String)
            _FaxNo = Value
        End Set
    End Property         'FaxNo
    Property email() As String
        Get
            Return _email
        End Get
        Set(ByVal Value As String)
            _email = Value
        End Set
    End Property         'email
    Property Salut() As String
        Get
            Return _Salut
        End Get
        Set(ByVal Value As String)
            _Salut = Value
        End Set
    End Property
    Property Approved() As Integer
        Get
            Return _Approved
        End Get
        Set(ByVal Value As Integer)
            _Approved = Value
        End Set
    End Property   'Approved
    Property ChargeOutRateInd() As String
        Get
            Return _ChargeOutRateInd
        End Get
        Set(ByVal Value As String)
            _ChargeOutRateInd = Value
        End Set
    End Property         'ChargeOutRateInd
    Property BillingMatter() As String
        Get
            Return _BillingMatter
        End Get
        Set(ByVal Value As String)
            _BillingMatter = Value
        End Set
    End Property         ''Billing Matter
    Property DisallowNewMatter() As Boolean
        Get
            Return _DisallowNewMatter
        End Get
        Set(ByVal Value As Boolean)
            _DisallowNewMatter = Value
        End Set
    End Property
    Property WarningMessage() As String
        Get
            Return _WarningMessage
        End Get
        Set(ByVal Value As String)
            _WarningMessage = Value
        End Set
    End Property
    Property PPSNo() As String
        Get
            Return _PPSNo
        End Get
        Set(ByVal Value As String)
            _PPSNo = Value
        End Set
    End Property
    Property FeeEarner() As String
        Get
            Return _FeeEarner
        End Get
        Set(ByVal Value As String)
            _FeeEarner = Value
        End Set
    End Property
    Property SecondaryEmail() As String
        Get
            Return _SecondaryEmail
        End Get
        Set(ByVal Value As String)
            _SecondaryEmail = Value
        End Set
    End Property
    Property MobileNo() As String
        Get
            Return _MobileNo
        End Get
        Set(ByVal Value As String)
            _MobileNo = Value
        End Set
    End Property
    Property LastMatter() As Integer
        Get
            Return _LastMatter
        End Get
        Set(ByVal Value As Integer)
            _LastMatter = Value
        End Set
    End Property


    ''' <summary>
    ''' Builds one search element and sends its OuterXml to SelectContacts. The element always
    ''' carries the handler, sortby, sortorder, search and maxresult attributes, and carries code
    ''' only when sCode is not empty. For example, sHandlerCode "AB" with all defaults gives search
    ''' handler="AB" sortby="" sortorder="" search="" maxresult="2000". It returns Nothing on an
    ''' exception from the call, a null DataSet, no tables, or no rows in the first table. Otherwise
    ''' it returns a list built from the first table only.
    ''' </summary>
    Private Shared Function GetContacts(sHandlerCode As String, Optional sCode As String = "", Optional sSortBy As String = "", Optional sSortOrder As String = "", Optional sSearch As String = "", Optional nMaxResults As Integer = 2000) As Generic.List(Of ContactInfo)
        Dim oList As New List(Of ContactInfo)
        Dim oAttr As XmlAttribute
        Dim oDS As DataSet = Nothing
        Dim oDoc As New XmlDocument
        Dim oNode As XmlNode
        oNode = oDoc.CreateElement("search")
        oDoc.AppendChild(oNode)
        oAttr = oDoc.CreateAttribute("handler")
        oAttr.Value = sHandlerCode
        oNode.Attributes.SetNamedItem(oAttr)
        If Not String.IsNullOrEmpty(sCode) Then
            oAttr = oDoc.CreateAttribute("code")
            oAttr.Value = sCode
            oNode.Attributes.SetNamedItem(oAttr)
        End If
        oAttr = oDoc.CreateAttribute("sortby")
        oAttr.Value = sSortBy
        oNode.Attributes.SetNamedItem(oAttr)
        oAttr = oDoc.CreateAttribute("sortorder")
        oAttr.Value = sSortOrder
        oNode.Attributes.SetNamedItem(oAttr)
        oAttr = oDoc.CreateAttribute("search")
        oAttr.Value = sSearch
        oNode.Attributes.SetNamedItem(oAttr)
        oAttr = oDoc.CreateAttribute("maxresult")
        ' nMaxResults is sent as its decimal text, so the default 2000 becomes "2000".
        oAttr.Value = nMaxResults.ToString
        oNode.Attributes.SetNamedItem(oAttr)
        ' Any exception from the data call is swallowed without logging and shows up to the caller
        ' only as a Nothing result.
        Try
            oDS = FillDataSetWithoutTransactionStayConnected("SelectContacts", oDoc.OuterXml)
        Catch ex As Exception
            Return Nothing
        End Try
        If oDS Is Nothing Then
            Return Nothing
        Else
            If oDS.Tables.Count = 0 Then
                ' The DataSet is disposed before returning Nothing, and the same is done again
                ' below for an empty first table.
                oDS.Dispose()
                oDS = Nothing
                Return Nothing
            Else
                If oDS.Tables(0).Rows.Count = 0 Then
                    oDS.Dispose()
                    oDS = Nothing
                    Return Nothing
                Else
                    Try
                        ' Rows are added in the order the first table holds them, and no sorting
                        ' is done here.
                        For Each oRow As DataRow In oDS.Tables(0).Rows
                            Dim CI As New ContactInfo
                            ' id and Code are assigned straight from the row with no null check,
                            ' so a null in either raises an exception that the Catch below
                            ' handles.
                            CI.id = oRow("id")
                            CI.Code = oRow("Code")
                            ' The remaining text columns go through ToString, so a null value
                            ' becomes an empty string instead of failing.
                            CI.Name = oRow("Name").ToString
                            If Not IsDBNull(oRow("LastAccessed")) Then
                                CI.LastAccessed = oRow("LastAccessed")
                            End If
                            CI.Address = oRow("address").ToString
                            CI.OtherAddress = oRow("OtherAddress").ToString
                            CI.PhoneNo = oRow("PhoneNo").ToString
                            CI.FaxNo = oRow("FaxNo").ToString
                            CI.Salut = oRow("Salut").ToString
                            CI.email = oRow("email").ToString
                            ' When the setting is above 0, Approved comes from the row, with null
                            ' read as 0. When it is 0 or less, every contact gets 1 whatever the
                            ' row holds.
                            If Globals.PerformMoneyLaunderingCheck > 0 Then
                                If Not IsDBNull(oRow("Approved")) Then
                                    CI.Approved = oRow("Approved")
                                Else
                                    CI.Approved = 0
                                End If
                            Else
                                CI.Approved = 1
                            End If
                            CI.ChargeOutRateInd = oRow("ChargeOutRateInd").ToString
                            CI.BillingMatter = oRow("BillingMatter").ToString
                            ' These columns are read only when the result set includes them and the
                            ' value is not null. Otherwise the defaults from the field declarations stay, for example
                            ' DisallowNewMatter False and LastMatter 0.
                            If oDS.Tables(0).Columns.Contains("DisallowNewMatter") AndAlso Not IsDBNull(oRow("DisallowNewMatter")) Then
                                ' Convert.ToBoolean accepts Boolean and numeric values, so 1 gives
                                ' True and 0 gives False.
                                CI.DisallowNewMatter = Convert.ToBoolean(oRow("DisallowNewMatter"))
                            End If
                            If oDS.Tables(0).Columns.Contains("WarningMsg") AndAlso Not IsDBNull(oRow("WarningMsg")) Then
                                ' The source column is WarningMsg, while the property is named
                                ' WarningMessage.
                                CI.WarningMessage = oRow("WarningMsg")
                            End If
                            If oDS.Tables(0).Columns.Contains("PPSNo") AndAlso Not IsDBNull(oRow("PPSNo")) Then
                                CI.PPSNo = oRow("PPSNo")
                            End If
                            If oDS.Tables(0).Columns.Contains("FeeEarner") AndAlso Not IsDBNull(oRow("FeeEarner")) Then
                                CI.FeeEarner = oRow("FeeEarner")
                            End If
                            If oDS.Tables(0).Columns.Contains("SecondaryEmail") AndAlso Not IsDBNull(oRow("SecondaryEmail")) Then
                                CI.SecondaryEmail = oRow("SecondaryEmail")
                            End If
                            If oDS.Tables(0).Columns.Contains("MobileNo") AndAlso Not IsDBNull(oRow("MobileNo")) Then
                                CI.MobileNo = oRow("MobileNo")
                            End If
                            If oDS.Tables(0).Columns.Contains("LastMatter") AndAlso Not IsDBNull(oRow("LastMatter")) Then
                                ' Convert.ToInt32 accepts any numeric column type, so a stored 12
                                ' of any numeric type becomes the Integer 12.
                                CI.LastMatter = Convert.ToInt32(oRow("LastMatter"))
                            End If

                            oList.Add(CI)
                        Next
                    Catch ex As Exception
                        Application.LogHandledError(ex)
                    End Try
                    Return oList
                End If
            End If
        End If
    End Function
    ''' <summary>
    ''' Passes an empty code, so the request sent by GetContacts carries no code attribute. The
    ''' result may be Nothing, so callers must check before iterating.
    ''' </summary>
    Public Shared Function ContactsForHandler(sHandlerCode As String, Optional sSortBy As String = "", Optional sSortOrder As String = "", Optional sSearch As String = "", Optional nMaxResults As Integer = 2000) As Generic.List(Of ContactInfo)
        Return GetContacts(sHandlerCode, "", sSortBy, sSortOrder, sSearch, nMaxResults)
    End Function
    Public Shared Function GetContact(sCode As String) As ContactInfo
        ' Searches with the handler held in CurrentUser.msCurrentHandler and asks for at most 10
        ' results. Only the first entry is used, so if several rows come back, the first one wins.
        Dim oList As List(Of ContactInfo) = GetContacts(CurrentUser.msCurrentHandler, sCode, "", "", "", 10)
        ' A failed search, an empty search, or a list cut short before its first entry all give
        ' Nothing rather than raising an error.
        If oList Is Nothing Then Return Nothing
        If oList.Count = 0 Then Return Nothing
        If oList(0) Is Nothing Then Return Nothing
        Return oList(0)
    End Function

End Class
