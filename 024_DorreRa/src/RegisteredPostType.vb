' Holds a registered post type and logs registered post against a track reference.
' ListRegisteredPostTypes loads the types, and Save writes one type back as an XML attribute
' string, then stores the scalar the procedure returns as its id. RegisterTrackReference checks
' whether the reference is already logged, lets the user pick a type in a dialog, and calls
' LogRegisteredPost on the chosen type. The Entered fields are not loaded from the database: they
' carry the charge and comment that LogRegisteredPost sends, while the default and flag fields are
' what Save sends.
Imports System.Collections.Generic
Imports System.Windows

Public Class RegisteredPostType

    Private mnid As Integer
    Private msDescription As String
    Private mdDefaultChargeValue As Decimal
    Private mbSetAsDefault As Boolean
    Private mbRetired As Boolean

    ''' <summary>
    ''' These are per-logging values, kept apart from the stored defaults; LogRegisteredPost sends
    ''' these and not DefaultChargeValue.
    ''' </summary>
    Private mdEnteredChargeValue As Decimal
    Private msEnteredComment As String

    Public Property id() As Integer
        Get
            Return mnid
        End Get
        Set(ByVal value As Integer)
            mnid = value
        End Set
    End Property

    Public Property Description() As String
        Get
            Return msDescription
        End Get
        Set(ByVal Value As String)
            msDescription = Value
        End Set
    End Property

    Public Property DefaultChargeValue() As Decimal
        Get
            Return mdDefaultChargeValue
        End Get
        Set(ByVal value As Decimal)
            mdDefaultChargeValue = value
        End Set
    End Property

    Public Property SetAsDefault() As Boolean
        Get
            Return mbSetAsDefault
        End Get
        Set(ByVal value As Boolean)
            mbSetAsDefault = value
        End Set
    End Property

    Public Property Retired() As Boolean
        Get
            Return mbRetired
        End Get
        Set(ByVal value As Boolean)
            mbRetired = value
        End Set
    End Property

    Public Property EnteredChargeValue() As Decimal
        Get
            Return mdEnteredChargeValue
        End Get
        Set(ByVal value As Decimal)
            mdEnteredChargeValue = value
        End Set
    End Property

    Public Property EnteredComment() As String
        Get
            Return msEnteredComment
        End Get
        Set(ByVal value As String)
            msEnteredComment = value
        End Set
    End Property

    Public Shared Function ListRegisteredPostTypes(ByVal bIncludeRetired As Boolean) As List(Of RegisteredPostType)
        Dim sIncludeRetired As String
        ' The flag goes to the procedure as the text "1" or "0".
        If bIncludeRetired Then
            sIncludeRetired = "1"
        Else
            sIncludeRetired = "0"
        End If

        Dim oResults As New List(Of RegisteredPostType)
        Dim oData As DataTable = Nothing

        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("ListRegisteredPostTypes", sIncludeRetired).Tables(0)
        Catch
            Return oResults
        End Try

        If oData Is Nothing Then
            Return oResults
        ElseIf oData.Rows.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return oResults
        End If

        For Each odRow As DataRow In oData.Rows
            Dim oRPT As New RegisteredPostType

            oRPT.id = odRow("id")
            ' Descriptions are trimmed on load, so an instance loaded here and then saved sends
            ' the trimmed text.
            oRPT.Description = odRow("Description").ToString().Trim()
            oRPT.DefaultChargeValue = odRow("DefaultChargeValue")
            If odRow("Retired") Then oRPT.Retired = True Else oRPT.Retired = False
            If odRow("SetAsDefault") Then oRPT.SetAsDefault = True Else oRPT.SetAsDefault = False

            oResults.Add(oRPT)
        Next

        Return oResults
    End Function

    Public Sub Save()
        Dim od As New Xml.XmlDocument
        Dim oe As Xml.XmlElement
        oe = od.CreateElement("registeredposttype")
        od.AppendChild(oe)

        Dim oa As Xml.XmlAttribute

        ' An id of zero or less is left out of the XML, which marks the type as new. Once the
        ' procedure runs, mnid holds the scalar it returns, so a later Save includes the id.
        If mnid > 0 Then
            oa = od.CreateAttribute("id")
            oa.Value = mnid.ToString
            oe.Attributes.SetNamedItem(oa)
        End If

        oa = od.CreateAttribute("Description")
        oa.Value = msDescription
        oe.Attributes.SetNamedItem(oa)

        oa = od.CreateAttribute("DefaultChargeValue")
        ' Two decimals in the invariant culture. 12.5 gives "12.50" whatever the machine's
        ' decimal separator.
        oa.Value = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.00}", mdDefaultChargeValue)
        oe.Attributes.SetNamedItem(oa)

        ' Booleans go out as "1" or "0", the same form ListRegisteredPostTypes uses for its
        ' filter.
        oa = od.CreateAttribute("SetAsDefault")
        If mbSetAsDefault Then
            oa.Value = "1"
        Else
            oa.Value = "0"
        End If
        oe.Attributes.SetNamedItem(oa)

        oa = od.CreateAttribute("Retired")
        If mbRetired Then
            oa.Value = "1"
        Else
            oa.Value = "0"
        End If
        oe.Attributes.SetNamedItem(oa)

        mnid = DBCode.ExecuteScalarStayConnected("SaveRegisteredPostType", od.OuterXml)

    End Sub

    Public Shared Sub RegisterTrackReference(ByVal nTrackReference As Integer, ByVal oOwner As Window)
        Dim oSelRegType As RegisteredPostType = Nothing

        ' The scalar from the check is used as a condition. When it is true, the reference counts
        ' as already logged, the user sees one OK button, and nothing is logged.
        If DBCode.ExecuteScalarStayConnected("CheckRegisteredPostTrackReference", nTrackReference.ToString) Then
            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
            ShowMessage(oOwner, ResCode.GetResourceString("AlreadyLoggedRegisteredPost"), ResCode.GetResourceString("AlreadyLoggedRegisteredPostHeader"),
                        MessageDialog.IconType.Information, oButtons, Nothing, 1)
            Exit Sub
        End If

        Dim oLog As New SelectRegisteredPostTypeDialog
        oLog.Owner = oOwner
        oLog.ShowDialog()
        ' Only a dialog that was not cancelled yields a type; on cancel oSelRegType stays Nothing
        ' and the last line logs nothing.
        If oLog.Cancelled = False Then
            oSelRegType = oLog.oSelectedRegisteredPostType
        End If
        oLog = Nothing

        ' LogRegisteredPost sends whatever EnteredChargeValue and EnteredComment the selected
        ' object holds.
        If oSelRegType IsNot Nothing Then oSelRegType.LogRegisteredPost(nTrackReference)
    End Sub

    Public Sub LogRegisteredPost(ByVal nTrackReference As Integer)
        Dim od As New Xml.XmlDocument
        Dim oe As Xml.XmlElement
        oe = od.CreateElement("logregisteredpost")
        od.AppendChild(oe)

        Dim oa As Xml.XmlAttribute

        ' The type is identified only by mnid, so the instance has to come from the database or be
        ' saved first; an unsaved type would send 0.
        oa = od.CreateAttribute("RegisteredPostTypeID")
        oa.Value = mnid.ToString
        oe.Attributes.SetNamedItem(oa)

        oa = od.CreateAttribute("ChargeAmount")
        ' Same two-decimal, invariant-culture format as DefaultChargeValue.
        oa.Value = String.Format(System.Globalization.CultureInfo.InvariantCulture, "{0:0.00}", mdEnteredChargeValue)
        oe.Attributes.SetNamedItem(oa)

        ' EnteredBy comes from the shared current handler, not from a parameter, and Status is
        ' always "Logged" for this call.
        oa = od.CreateAttribute("EnteredBy")
        oa.Value = CurrentUser.msCurrentHandler
        oe.Attributes.SetNamedItem(oa)

        oa = od.CreateAttribute("Comment")
        oa.Value = EnteredComment
        oe.Attributes.SetNamedItem(oa)

        oa = od.CreateAttribute("Status")
        oa.Value = "Logged"
        oe.Attributes.SetNamedItem(oa)

        oa = od.CreateAttribute("TrackReference")
        oa.Value = nTrackReference.ToString
        oe.Attributes.SetNamedItem(oa)

        ' The scalar result of the log call is not used.
        DBCode.ExecuteScalarStayConnected("LogRegisteredPost", od.OuterXml)
    End Sub

End Class
