''' <summary>
''' One reminder alarm on a matter for a fee earner. Dates are held here in local time. Save passes
''' them through GetUTCTime, and ListAlarms passes them back through GetLocalTime.
''' </summary>
Public Class RMAlarmItem

#Region "Variables"

    Private _ID As String
    Private _HandlerCode As String
    ''' <summary>
    ''' MatterRef, LinkID and Title start as empty strings rather than Nothing. Save calls
    ''' LinkID.ToString, and ListAlarms always assigns these from ToString results.
    ''' </summary>
    Private _MatterRef As String = ""
    Private _LinkID As String = ""
    Private _OriginalDate As Date
    Private _DeferredDate As Date
    Private _Title As String = ""
    Private _Message As String
    Private _Type As Integer
    Private _Status As Integer
    Private _TypeDescription As String
    Private _StatusDescription As String
    Private _MatterInfo As String

#End Region

#Region "Properties"

    Public Property ID() As String
        Get
            Return Me._ID
        End Get
        Set(ByVal value As String)
            Me._ID = value
        End Set
    End Property

    Public Property HandlerCode() As String
        Get
            Return Me._HandlerCode
        End Get
        Set(ByVal value As String)
            Me._HandlerCode = value
        End Set
    End Property

    Public Property MatterRef() As String
        Get
            Return Me._MatterRef
        End Get
        Set(ByVal value As String)
            Me._MatterRef = value
        End Set
    End Property

    Public Property LinkID() As String
        Get
            Return Me._LinkID
        End Get
        Set(ByVal value As String)
            Me._LinkID = value
        End Set
    End Property

    Public Property OriginalDate() As Date
        Get
            Return Me._OriginalDate
        End Get
        Set(ByVal value As Date)
            Me._OriginalDate = value
        End Set
    End Property

    Public Property DeferredDate() As Date
        Get
            Return Me._DeferredDate
        End Get
        Set(ByVal value As Date)
            Me._DeferredDate = value
        End Set
    End Property

    Public Property Title() As String
        Get
            Return Me._Title
        End Get
        Set(ByVal value As String)
            Me._Title = value
        End Set
    End Property

    Public Property Message() As String
        Get
            Return Me._Message
        End Get
        Set(ByVal value As String)
            Me._Message = value
        End Set
    End Property

    Public Property Type() As Integer
        Get
            Return Me._Type
        End Get
        Set(ByVal value As Integer)
            Me._Type = value
        End Set
    End Property

    Public Property Status() As Integer
        Get
            Return Me._Status
        End Get
        Set(ByVal value As Integer)
            Me._Status = value
        End Set
    End Property

    Public Property TypeDescription() As String
        Get
            Return Me._TypeDescription
        End Get
        Set(ByVal value As String)
            Me._TypeDescription = value
        End Set
    End Property

    Public Property StatusDescription() As String
        Get
            Return Me._StatusDescription
        End Get
        Set(ByVal value As String)
            Me._StatusDescription = value
        End Set
    End Property

    Public Property MatterInfo() As String
        Get
            Return Me._MatterInfo
        End Get
        Set(ByVal value As String)
            Me._MatterInfo = value
        End Set
    End Property

#End Region

#Region "Save"

    ''' <summary>
    ''' Sends the alarm to SetRMAlarm as a single XML string. The root is &lt;alarm&gt;, and each
    ''' field is a child element holding its text in a "value" attribute. Returns True only when the
    ''' call reports more than zero rows affected.
    ''' </summary>
    Public Function Save() As Boolean
        Dim oXMLDoc As New Xml.XmlDocument
        Dim oParentNode As Xml.XmlElement
        Dim oChildNode As Xml.XmlElement
        Dim oAttr As Xml.XmlAttribute

        oParentNode = oXMLDoc.CreateElement("alarm")
        oXMLDoc.AppendChild(oParentNode)

        ' ID
        If String.IsNullOrEmpty(Me.ID) = False Then
            oChildNode = oXMLDoc.CreateElement("id")
            oParentNode.AppendChild(oChildNode)
            oAttr = oXMLDoc.CreateAttribute("value")
            oAttr.Value = Me.ID
            oChildNode.Attributes.SetNamedItem(oAttr)
        End If
        ' matter
        If String.IsNullOrEmpty(Me.MatterRef) = False Then
            oChildNode = oXMLDoc.CreateElement("matter")
            oParentNode.AppendChild(oChildNode)
            oAttr = oXMLDoc.CreateAttribute("value")
            oAttr.Value = Me.MatterRef
            oChildNode.Attributes.SetNamedItem(oAttr)
        End If
        ' handler
        oChildNode = oXMLDoc.CreateElement("handler")
        oParentNode.AppendChild(oChildNode)
        oAttr = oXMLDoc.CreateAttribute("value")
        oAttr.Value = Me.HandlerCode
        oChildNode.Attributes.SetNamedItem(oAttr)
        ' title
        oChildNode = oXMLDoc.CreateElement("title")
        oParentNode.AppendChild(oChildNode)
        oAttr = oXMLDoc.CreateAttribute("value")
        oAttr.Value = Me.Title
        oChildNode.Attributes.SetNamedItem(oAttr)
        ' message
        oChildNode = oXMLDoc.CreateElement("message")
        oParentNode.AppendChild(oChildNode)
        oAttr = oXMLDoc.CreateAttribute("value")
        oAttr.Value = Me.Message
        oChildNode.Attributes.SetNamedItem(oAttr)
        ' original date
        oChildNode = oXMLDoc.CreateElement("originaldate")
        oParentNode.AppendChild(oChildNode)
        oAttr = oXMLDoc.CreateAttribute("value")
        ' The pattern is a four-digit year, two-digit month and day, a space, then 24-hour time.
        ' The string carries no offset, so it is UTC only by agreement with the stored procedure.
        ' ListAlarms sends @ByDate in the same pattern.
        oAttr.Value = GetUTCTime(Me.OriginalDate).ToString("yyyyMMdd HH:mm:ss")
        oChildNode.Attributes.SetNamedItem(oAttr)
        ' deferred date
        oChildNode = oXMLDoc.CreateElement("deferreddate")
        oParentNode.AppendChild(oChildNode)
        oAttr = oXMLDoc.CreateAttribute("value")
        ' With no ID, DeferredDate is ignored and the deferred date is saved equal to the original
        ' date. DeferredDate is only sent once the alarm has an ID.
        If String.IsNullOrEmpty(Me.ID) Then
            oAttr.Value = GetUTCTime(Me.OriginalDate).ToString("yyyyMMdd HH:mm:ss")
        Else
            oAttr.Value = GetUTCTime(Me.DeferredDate).ToString("yyyyMMdd HH:mm:ss")
        End If
        oChildNode.Attributes.SetNamedItem(oAttr)
        ' link id
        oChildNode = oXMLDoc.CreateElement("linkid")
        oParentNode.AppendChild(oChildNode)
        oAttr = oXMLDoc.CreateAttribute("value")
        ' Throws if LinkID has been set to Nothing, so callers should leave it empty instead.
        oAttr.Value = Me.LinkID.ToString
        oChildNode.Attributes.SetNamedItem(oAttr)

        If DBCode.ExecuteNonQueryStayConnected("SetRMAlarm", oXMLDoc.OuterXml) > 0 Then
            Return True
        Else
            Return False
        End If
    End Function

#End Region

#Region "Lists"

    ''' <summary>
    ''' Lists all the alarms which require the
    ''' attention of the current user either
    ''' by being associated with matters
    ''' assigned to the user or the user
    ''' is being asked to approve the alarm
    ''' when adding it.
    ''' </summary>
    ''' <param name="sHandler">
    ''' The code of the current user
    ''' </param>
    ''' <param name="omKHD"></param>
    ''' <returns>A list of alarms</returns>
    ''' <remarks></remarks>
    Public Shared Function ListAttentionAlarms(ByVal omKHD As EvlavelData.KHData, ByVal sHandler As String) As List(Of RMAlarmItem)
        ''''''''''''''''''''''''''''''''''''''''''''
        ' We want only the alarms needing attention
        ''''''''''''''''''''''''''''''''''''''''''''
        Dim sXML As String
        ' Unlike the other list calls, this one queries the KHData passed in rather than
        ' DBCode.moKHD.
        Dim dDate As Date

        ' this will give us a chunk of XML
        ' that we can pass through to the
        ' stored procedure.
        sXML = StatusXML("Attention")
        ' DateTime.Now is local time. ListAlarms converts it to UTC before it reaches the
        ' procedure.
        dDate = DateTime.Now

        ''''''''''''''''''''''''''''''''''''''''''''
        ' Call ListAlarms passing through the
        ' relevent parameters and return the
        ' List of RMAlarmItems
        ''''''''''''''''''''''''''''''''''''''''''''

        Return ListAlarms(omKHD, dDate, sXML, sHandler)
    End Function

    ''' <summary>
    ''' Lists all the active alarms
    ''' Requires that the alarms are for
    ''' matters that are assigned to the user.
    ''' </summary>
    ''' <param name="sHandler">The user's handler code</param>
    ''' <returns>A list of alarms</returns>
    ''' <remarks></remarks>
    Public Shared Function ListActiveAlarms(ByVal sHandler As String) As List(Of RMAlarmItem)
        ''''''''''''''''''''''''''''''''''''''''''''
        ' We want to list only active alarms
        ''''''''''''''''''''''''''''''''''''''''''''
        Dim sXML As String
        Dim dDate As Date

        ' this will give us chunk of XML
        ' that we can pass through the 
        ' stored procedure.
        sXML = StatusXML("Active", "Attention")
        ' The active list also asks for "Attention" alarms, so it is a superset of
        ' ListAttentionAlarms for the same handler.
        dDate = DateTime.Now

        ''''''''''''''''''''''''''''''''''''''''''''
        ' Call ListAlarms passing through the
        ' relevent parameters and return the
        ' List of RMAlarmItems
        ''''''''''''''''''''''''''''''''''''''''''''
        Return ListAlarms(DBCode.moKHD, dDate, sXML, sHandler)
    End Function

    ''' <summary>
    ''' Get a list of all the alarms
    ''' for the current user. All active alarms
    ''' are based upon all matters
    ''' assigned to the current user.
    ''' </summary>
    ''' <param name="sHandler">The user's handler code.</param>
    ''' <returns>A list of alarms</returns>
    ''' <remarks></remarks>
    Public Shared Function ListAllAlarms(ByVal sHandler As String, ByVal bActive As Boolean, ByVal bActioned As Boolean, ByVal bDisabled As Boolean, ByVal bHold As Boolean) As List(Of RMAlarmItem)
        ' bActive is passed twice, so "Attention" alarms are requested exactly when active ones
        ' are. There is no separate flag for them. With every flag False the status list is an
        ' empty <status />.
        Dim sXML As String
        Dim dDate As Date
        ''''''''''''''''''''''''''''''''''''''''''''
        ' Depending on which parameters are given
        ' two different list of alarm will be given
        ' The active list is based upon all the
        ' matters assigned to the user. The other
        ' list of alarms, actioned, disabled and 
        ' delayed, are based upon the handler
        ' therefore the proc does not need to go
        ' through all the matters.
        ''''''''''''''''''''''''''''''''''''''''''''

        ' obtain an XML chunk which can be used as parameter/s
        ' in our stored procedure.
        sXML = StatusXML(bActive, bActioned, bDisabled, bHold, bActive)
        dDate = DateTime.Now

        ''''''''''''''''''''''''''''''''''''''''''''
        ' Call ListAlarms passing through the
        ' relevent parameters and return the
        ' List of RMAlarmItems
        ''''''''''''''''''''''''''''''''''''''''''''
        Return ListAlarms(DBCode.moKHD, dDate, sXML, sHandler)
    End Function

    ''' <summary>
    ''' Builds the same status list as the listing calls, from the five flags in the fixed order,
    ''' and passes nOlderThan through unchanged. The affected row count is discarded, so the caller
    ''' gets no indication of how many alarms went.
    ''' </summary>
    Public Shared Sub DeleteAlarms(ByVal bActive As Boolean, ByVal bActioned As Boolean, ByVal bDisabled As Boolean, ByVal bOnHold As Boolean, ByVal bAttention As Boolean, ByVal sHandler As String, ByVal nOlderThan As Integer)
        Dim sXML As String

        sXML = StatusXML(bActive, bActioned, bDisabled, bOnHold, bAttention)

        DBCode.ExecuteNonQueryStayConnected("DeleteAlarms", sHandler, nOlderThan, sXML)
    End Sub

    ''' <summary>
    ''' Lists the alarms from the table dealing
    ''' with risk assessments
    ''' </summary>
    ''' <param name="omKHD">EvlavelData.KHData object</param>
    ''' <param name="dDate">Date as of which alarms get returned</param>
    ''' <param name="sXML"></param>
    ''' <param name="sHandler">String. The code of the current user</param>
    ''' <returns>A list of RMAlarmItems</returns>
    ''' <remarks></remarks>
    Private Shared Function ListAlarms(ByVal omKHD As EvlavelData.KHData, ByVal dDate As Date, ByVal sXML As String, ByVal sHandler As String) As List(Of RMAlarmItem)
        ' Always returns a list, never Nothing. Failure to build the parameters, an exception from
        ' the fill, or no rows all give an empty list. A failed query therefore looks the same as
        ' a handler with no alarms.
        Dim oItem As RMAlarmItem
        Dim oparams() As OleDb.OleDbParameter = Nothing
        Dim oAlarms As New List(Of RMAlarmItem)

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' Prepare the parameters
        ''''''''''''''''''''''''''''''''''''''''''''''''
        Try
            ' @ByDate uses the same UTC text pattern that Save writes. For example, a local time
            ' passed in is converted by GetUTCTime first, then formatted as year-month-day, a
            ' space, and HH:mm:ss.
            oparams = {New OleDb.OleDbParameter("@Handler", sHandler), _
                       New OleDb.OleDbParameter("@ByDate", Format(GetUTCTime(dDate), "yyyyMMdd HH:mm:ss")), _
                       New OleDb.OleDbParameter("@statuslist", sXML)}

        Catch ex As Exception
            Return oAlarms
        End Try

        ''''''''''''''''''''''''''''''''''''''''''''''''
        ' Obtain the dataset, which was filled
        ' with data from the appropriate table
        ' by the stored procedure "ListAlarms"
        '
        ' The parameters assigned above get
        ' fed into the stored procedure
        ''''''''''''''''''''''''''''''''''''''''''''''''
        Dim ds As DataSet = Nothing
        Try
            ' Any exception here is swallowed and leaves ds as Nothing, which skips straight to
            ' returning the empty list.
            ds = omKHD.FillDataSetWithoutTransaction(GetSQLStatement("ListAlarms"), oparams, True)
        Catch
        End Try
        If Not ds Is Nothing Then
            If Not ds.Tables Is Nothing Then
                If ds.Tables.Count > 0 Then
                    If Not ds.Tables(0).Rows Is Nothing Then
                        If ds.Tables(0).Rows.Count > 0 Then
                            For Each oRow As DataRow In ds.Tables(0).Rows
                                '''''''''''''''''''''''''''''''''''''''''''''''
                                ' Extract the relevent data from
                                ' the row
                                '''''''''''''''''''''''''''''''''''''''''''''''
                                oItem = New RMAlarmItem
                                With oRow
                                    ' Using RMAlarmItem (oItem)
                                    If IsDBNull(.Item("ID")) = False Then
                                        oItem.ID = .Item("ID")
                                    End If
                                    ' HandlerCode
                                    oItem.HandlerCode = .Item("HandlerCode").ToString
                                    ' MatterRef
                                    oItem.MatterRef = .Item("MatterRef").ToString
                                    ' LinkID
                                    oItem.LinkID = .Item("LinkID").ToString
                                    ' OriginalDate
                                    If IsDBNull(.Item("OriginalDate")) = False Then
                                        ' Stored values are read as UTC and converted back to
                                        ' local time, mirroring Save.
                                        oItem.OriginalDate = GetLocalTime(CDate(.Item("OriginalDate")))
                                    Else
                                        ' Nothing for a Date is Date.MinValue. A null date
                                        ' therefore shows up as that value rather than as a
                                        ' missing value.
                                        oItem.OriginalDate = Nothing
                                    End If
                                    ' DeferredDate
                                    If IsDBNull(.Item("DeferredDate")) = False Then
                                        oItem.DeferredDate = GetLocalTime(CDate(.Item("DeferredDate")))
                                    Else
                                        oItem.DeferredDate = Nothing
                                    End If
                                    ' Title
                                    oItem.Title = .Item("Title").ToString
                                    ' Message
                                    oItem.Message = .Item("Message").ToString
                                    ' Status
                                    If IsDBNull(.Item("Status")) = False Then
                                        oItem.Status = CInt(.Item("Status"))
                                    End If
                                    ' Type
                                    If IsDBNull(.Item("Type")) = False Then
                                        oItem.Type = CInt(.Item("Type"))
                                    End If
                                    ' TypeDescription
                                    oItem.TypeDescription = .Item("Description").ToString
                                    ' StatusDescription
                                    oItem.StatusDescription = .Item("StatusDescription").ToString
                                    ' MatterInfo
                                    oItem.MatterInfo = .Item("MatterInfo").ToString
                                    '''''''''''''''''''''''''''''''''''''''''''''''
                                    ' Add oItem (RMAlarmItem) to the
                                    ' List of (RMAlarmItem) objects to be returned
                                    '''''''''''''''''''''''''''''''''''''''''''''''
                                    oAlarms.Add(oItem)
                                End With
                            Next
                        End If
                    End If
                End If
            End If
            ' Dispose runs only when a DataSet came back. Any error from it is ignored so that the
            ' list already built is still returned.
            Try
                ds.Dispose()
            Catch
            End Try
            ds = Nothing
        End If
        Return oAlarms

    End Function

    ''' <summary>
    ''' Constructs an XML string that can be 
    ''' fed into the stored procedure to list
    ''' the alarms based upon these statuses
    ''' </summary>
    ''' <param name="bActive">Boolean</param>
    ''' <param name="bActioned">Boolean</param>
    ''' <param name="bDisabled">Boolean</param>
    ''' <param name="bOnHold">Boolean</param>
    ''' <param name="bAttention">Boolean</param>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Shared Function StatusXML(ByVal bActive As Boolean, _
                                     ByVal bActioned As Boolean, _
                                     ByVal bDisabled As Boolean, _
                                     ByVal bOnHold As Boolean, _
                                     ByVal bAttention As Boolean) As String
        ' Builds the <status> list used by the list and delete procedures, one <description
        ' value="..."/> per True flag. The order is always Active, Actioned, Disabled, On hold,
        ' Attention. For example, bActive and bOnHold alone give <status><description
        ' value="Active" /><description value="On hold" /></status>. All False gives <status />.
        Dim oXMLdoc As New Xml.XmlDocument
        Dim oParentNode As Xml.XmlElement
        Dim oChildNode As Xml.XmlElement
        Dim oAttr As Xml.XmlAttribute

        ' create a parent node ("status")
        oParentNode = oXMLdoc.CreateElement("status")
        oXMLdoc.AppendChild(oParentNode)

        If bActive = True Then
            ' create a child node (description) each time
            oChildNode = oXMLdoc.CreateElement("description")
            ' and append them to the (status) parent node
            oParentNode.AppendChild(oChildNode)
            ' then assign the status description to be a particular value (attribute)
            oAttr = oXMLdoc.CreateAttribute("value")
            oAttr.Value = "Active"
            ' set the particular value which belongs to the description
            oChildNode.Attributes.SetNamedItem(oAttr)
        End If

        If bActioned Then
            ' repeat for all other variables
            oChildNode = oXMLdoc.CreateElement("description")
            oParentNode.AppendChild(oChildNode)
            oAttr = oXMLdoc.CreateAttribute("value")
            oAttr.Value = "Actioned"
            oChildNode.Attributes.SetNamedItem(oAttr)
        End If

        If bDisabled Then
            oChildNode = oXMLdoc.CreateElement("description")
            oParentNode.AppendChild(oChildNode)
            oAttr = oXMLdoc.CreateAttribute("value")
            oAttr.Value = "Disabled"
            oChildNode.Attributes.SetNamedItem(oAttr)
        End If

        If bOnHold Then
            oChildNode = oXMLdoc.CreateElement("description")
            oParentNode.AppendChild(oChildNode)
            oAttr = oXMLdoc.CreateAttribute("value")
            ' "On hold" contains a space, unlike the other status names. The text must match the
            ' status description exactly as sent.
            oAttr.Value = "On hold"
            oChildNode.Attributes.SetNamedItem(oAttr)
        End If

        If bAttention Then
            oChildNode = oXMLdoc.CreateElement("description")
            oParentNode.AppendChild(oChildNode)
            oAttr = oXMLdoc.CreateAttribute("value")
            oAttr.Value = "Attention"
            oChildNode.Attributes.SetNamedItem(oAttr)
        End If


        ''''''''''''''''''''''''''''''''''''''''''''''
        ' return the XML (tree/nodes) as an outer
        ' XML (text)
        ''''''''''''''''''''''''''''''''''''''''''''''
        Return oXMLdoc.OuterXml

    End Function
    ''' <summary>
    ''' Constructs an XML string that can be 
    ''' fed into the stored procedure to list
    ''' the alarms based upon these statuses
    ''' </summary>
    ''' <param name="Descriptions">String</param>
    ''' <returns>string</returns>
    ''' <remarks></remarks>
    Public Shared Function StatusXML(ByVal ParamArray Descriptions() As String) As String
        ' Same shape as the Boolean overload, but the descriptions are written in the order given.
        ' Duplicates are kept, and there is no check against the known status names.
        Dim oXMLdoc As New Xml.XmlDocument
        Dim oParentNode As Xml.XmlElement
        Dim oChildNode As Xml.XmlElement
        Dim oAttr As Xml.XmlAttribute

        ' create a parent node ("status")
        oParentNode = oXMLdoc.CreateElement("status")
        oXMLdoc.AppendChild(oParentNode)
        ' Stays -1 when UBound throws, for example if Nothing is passed as the array. The loop
        ' then runs zero times and the result is <status />. A call with no arguments also gives
        ' -1, from an empty array.
        Dim ParamCount As Integer = -1
        Try
            ParamCount = UBound(Descriptions)
        Catch
        End Try
        For Count As Integer = 0 To ParamCount
            Dim oDescription As String = Descriptions(Count)
            ' create a child node (description) each time
            oChildNode = oXMLdoc.CreateElement("description")
            ' and append them to the (status) parent node
            oParentNode.AppendChild(oChildNode)
            ' then assign the status description to be a particular value (attribute)
            oAttr = oXMLdoc.CreateAttribute("value")
            oAttr.Value = oDescription
            ' set the particular value which belongs to the description
            oChildNode.Attributes.SetNamedItem(oAttr)
        Next


        ''''''''''''''''''''''''''''''''''''''''''''''
        ' return the XML (tree/nodes) as an outer
        ' XML (text)
        ''''''''''''''''''''''''''''''''''''''''''''''
        Return oXMLdoc.OuterXml

    End Function

#End Region

End Class
