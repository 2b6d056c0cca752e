Imports System.IO
Imports System.Reflection
Imports System.Xml

Partial Public Class KHNetDocumentGenerator

    Public Delegate Sub CreateCaseAssociateTypeEventHandler(ByVal oOwner As System.Windows.Window, ByVal sCode As String, ByRef bCreated As Boolean)
    Public Delegate Sub DoSysFunctionEventHandler(ByVal oOwner As System.Windows.Window, ByVal sSysFunctionString As String, ByRef sResult As String)
    Public Delegate Sub EditCaseAssociateEventHandler(ByVal oOwner As System.Windows.Window, ByVal sNameCode As String, ByVal sAssociateType As String, ByVal nSeq As Integer)
    Public Delegate Sub EditClientContactEventHandler(ByVal oOwner As System.Windows.Window, ByVal ContactCode As String, ByVal OtherContactDetailsInitials As String, ByVal OtherContactDetailsFullName As String, ByVal OtherContactDetailsHomePhone As String, ByVal OtherContactDetailsFWorkPhone As String, ByVal OtherContactDetailsMobile As String, ByVal OtherContactDetailsFirstName As String, ByVal OtherContactDetailsSurname As String, ByVal OtherContactDetailsSalutation As String, ByVal OtherContactDetailsPPSNumber As String, ByVal OtherContactDetailsTitle As String, ByVal OtherContactDetailsAddress As String, ByVal OtherContactDetailsEamilAddress As String, ByVal OtherContactDetailsDOB As String, ByVal OtherContactDetailsMarriageDate As String, ByVal OtherContactDetailsOccupation As String, ByVal OtherContactDetailsDateofDeath As String, ByVal OtherContactDetailsMaritalStatus As String, ByVal OtherContactDetailsFaxNumber As String, ByVal OtherContactDetailsPostalCode As String, ByVal OtherContactDetailsCounty As String, ByVal OtherContactDetailsClientNumber As String)
    Public Delegate Sub ErrorUpdatingPrecedentEventHandler(oOwner As System.Windows.Window, ByVal sFilePath As String, oError As KHDocManager.DocManagerResult)
    Public Delegate Sub LaunchPrecedentEventHandler(ByVal sFile As String)
    Public Delegate Sub MaintainCaseAssociatesEventHandler(oOwner As System.Windows.Window, ByVal sAssociateType As String, nForceNewConnum As Integer, ByRef NewAssociateCode As String, ByRef NewAssociateType As String)
    Public Delegate Sub MaintainClientContactsEventHandler(oOwner As System.Windows.Window)
    Public Delegate Sub MaintainPopupParagraphsEventHandler(oOwner As System.Windows.Window)
    Public Delegate Sub PromptForMissingAUDEventHandler(sAUDFieldName As String, sAUDAssociateType As String, nAUDAssociateNumber As Integer)
    Public Delegate Sub PromptForMissingUDFEventHandler(sUDFFieldName As String)
    Public Delegate Sub StartDocAssistEventHandler()

    Friend Delegate Sub RefocusEventHandler()

    Public Delegate Sub ChangeGenProgressEventHandler(ByVal nCurrentFile As Integer, ByVal nTotalFiles As Integer)
    Public Delegate Sub ChangeParseProgressEventHandler(ByVal nCurrentFile As Integer, ByVal nTotalFiles As Integer)
    Public Delegate Sub ChangePrepareProgressEventHandler(ByVal nCurrentFile As Integer, ByVal nTotalFiles As Integer)
    Public Delegate Sub CloseGenProgressEventHandler()
    Public Delegate Sub CloseParseProgressEventHandler()
    Public Delegate Sub ClosePrepareProgressEventHandler()

    Public Delegate Sub ShowGenProgressEventHandler()
    Public Delegate Sub ShowParseProgressEventHandler()
    Public Delegate Sub ShowPrepareProgressEventHandler()

    ''' <summary>
    ''' One shared instance is kept in the WPF application resources, so its permission cache
    ''' lasts for the whole application. With no current Application, each call returns a fresh
    ''' instance and nothing is cached between calls.
    ''' </summary>
    Friend Shared ReadOnly Property MyAuthorisations As HandlerAuthorisations
        Get
            Dim oResult As HandlerAuthorisations = Nothing
            Try
                ' Any failure while adding the entry is swallowed, and the read below then
                ' falls back to a new instance.
                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Resources IsNot Nothing AndAlso Not System.Windows.Application.Current.Resources.Contains("MyAuthorisations") Then
                    System.Windows.Application.Current.Resources.Add("MyAuthorisations", New HandlerAuthorisations)
                End If
            Catch
                'Do nothing
            End Try
            Try
                If System.Windows.Application.Current IsNot Nothing AndAlso System.Windows.Application.Current.Resources IsNot Nothing Then
                    oResult = TryCast(System.Windows.Application.Current.Resources("MyAuthorisations"), HandlerAuthorisations)
                End If
            Catch
                'Do nothing
            End Try
            ' Callers always get an object, never Nothing, even when the resource is missing
            ' or of another type.
            If oResult Is Nothing Then
                oResult = New HandlerAuthorisations
            End If
            Return oResult
        End Get
    End Property

    ''' <summary>
    ''' Re-reads the embedded resource on every access, so each caller gets its own XmlDocument
    ''' that it can change freely.
    ''' </summary>
    Friend Shared ReadOnly Property RevenueDebtBreakdownXML As XmlDocument
        Get
            Dim sXML As String = ""
            For Each sName As String In Assembly.GetCallingAssembly.GetManifestResourceNames
                ' A case-sensitive substring match, so the namespace prefix of the resource
                ' name does not matter. The first match wins.
                If sName.IndexOf("revenuedebtbreakdown.xml") > -1 Then
                    Dim sr As New StreamReader(Assembly.GetExecutingAssembly.GetManifestResourceStream(sName))
                    sXML = sr.ReadToEnd
                    sr.Close()
                    sr.Dispose()
                    Exit For
                End If
            Next
            Dim oXML As New XmlDocument
            ' If no resource matched, an empty document is returned. Malformed XML in the
            ' resource throws from LoadXml.
            If Not String.IsNullOrEmpty(sXML) Then
                oXML.LoadXml(sXML)
            End If
            Return oXML
        End Get
    End Property

End Class

Public Class DependentAction
    ''' <summary>
    ''' bAnyUndone is True when at least one prerequisite step has Done = 0. A database failure
    ''' is swallowed and gives an empty list with bAnyUndone False, which the caller cannot tell
    ''' apart from "no prerequisites".
    ''' </summary>
    Public Shared Function ListDependentActions(ByVal nActionID As Integer, ByRef bAnyUndone As Boolean) As List(Of DependentAction)
        Dim oResults As New List(Of DependentAction)
        Dim oDS As DataSet = Nothing
        ' Reset first so a value left over from an earlier call is never reported.
        bAnyUndone = False
        Try
            oDS = DBCode.FillDataSet("CheckDependentActionsCompleted", {nActionID.ToString})
        Catch
            'Do nothing
        End Try
        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim oItem As New DependentAction
                oItem.TimeFrame = CStr(oRow("TimeFrame"))
                ' Only a fixed period gets its amount put in front. For example, TimeFrame
                ' "Days" with TimeFrameAmount 3 gives "3 Days", while "Any Time" stays as it
                ' is.
                If oRow("TimeFrame") <> "Any Time" Then oItem.TimeFrame = oRow("TimeFrameAmount").ToString & " " & oItem.TimeFrame
                oItem.DependentActionCode = CStr(oRow("DependentActionCode"))
                oItem.DependentActionDescription = CStr(oRow("Description"))
                ' Any non-zero Done value counts as completed.
                If oRow("Done") = 0 Then
                    bAnyUndone = True
                    oItem.Done = False
                Else
                    oItem.Done = True
                End If
                oResults.Add(oItem)
            Next
        End If
        Try
            If oDS IsNot Nothing Then oDS.Dispose()
        Catch
            'Do nothing
        End Try
        Try
            oDS = Nothing
        Catch
            'Do nothing
        End Try
        Return oResults
    End Function
    Public Property TimeFrame As String
    Public Property DependentActionCode As String
    Public Property DependentActionDescription As String
    Public Property Done As Boolean
    ''' <summary>
    ''' Steps still to do are drawn in red, and in bold via FontWeight, so they stand out in a
    ''' bound list.
    ''' </summary>
    Public ReadOnly Property ForegroundBrush As System.Windows.Media.Brush
        Get
            If Done Then
                Return System.Windows.Media.Brushes.Black
            Else
                Return System.Windows.Media.Brushes.Red
            End If
        End Get
    End Property
    Public ReadOnly Property FontWeight As System.Windows.FontWeight
        Get
            If Done Then
                Return System.Windows.FontWeights.Normal
            Else
                Return System.Windows.FontWeights.Bold
            End If
        End Get
    End Property
End Class

Friend Class SDLTItem
    Public Property sFieldName As String
    Public Property sFieldValue As String
    Public Property nFormID As Integer
    Public Property sFormName As String
    Public Property bIsText As Boolean

    Public Shared Function ListSDLTItems(ByVal nSDLTFormID As Integer)
        Dim oDS As DataSet = Nothing
        Dim oRes As New List(Of SDLTItem)
        Try
            oDS = DBCode.FillDataSet("GetSDLTParameterandQuery", {nSDLTFormID.ToString})
        Catch
            'Do nothing
        End Try
        If oDS IsNot Nothing AndAlso oDS.Tables IsNot Nothing AndAlso oDS.Tables.Count <> 0 AndAlso oDS.Tables(0).Rows IsNot Nothing AndAlso oDS.Tables(0).Rows.Count <> 0 Then
            For Each oRow As DataRow In oDS.Tables(0).Rows
                Dim oItem As New SDLTItem
                oItem.nFormID = nSDLTFormID
                oItem.sFormName = CStr(oRow("FormName"))
                oItem.sFieldName = CStr(oRow("FieldName"))
                oItem.sFieldValue = CStr(oRow("Value"))
                Try
                    ' If IsText is missing, null or not convertible, bIsText stays False and
                    ' the row is still added.
                    oItem.bIsText = CBool(oRow("IsText"))
                Catch
                    'Do nothing
                End Try

                oRes.Add(oItem)
            Next
        End If
        Try
            If oDS IsNot Nothing Then oDS.Dispose()
        Catch
        End Try
        Try
            oDS = Nothing
        Catch
        End Try

        Return oRes
    End Function

End Class

Friend Class HandlerAuthorisations
    Private moAuthorisations As Dictionary(Of String, Boolean)
    Private msCurrentHandler As String = String.Empty
    ''' <summary>
    ''' Each group name is resolved once per instance and then answered from the dictionary.
    ''' Later changes in the database are not seen until a new instance is made.
    ''' </summary>
    Private Function CanDoThis(ByVal sThis As String) As Boolean
        CanDoThis = False
        If moAuthorisations.ContainsKey(sThis) Then
            CanDoThis = moAuthorisations(sThis)
        Else
            ' Only supervisors are checked against the database, and everyone else is allowed
            ' every group. An exception from ExecuteScalar propagates, and nothing is cached
            ' for that group.
            If KHSkins.KHSkin.IsSupervisor Then
                ' Checked for the handler captured when this instance was built, not for
                ' whoever is logged on now.
                CanDoThis = DBCode.ExecuteScalar("HandlerIsAuthorisedToControlGroup", {msCurrentHandler, sThis}) <> 0
            Else
                CanDoThis = True
            End If
            moAuthorisations.Add(sThis, CanDoThis)
        End If
    End Function
    Public ReadOnly Property CanMaintainClientAndCaseDetails As Boolean
        Get
            Return CanDoThis("Maintain Client and Case details")
        End Get
    End Property
    Public ReadOnly Property ShowMaintainClientAndCaseDetails As System.Windows.Visibility
        Get
            If CanDoThis("Maintain Client and Case details") Then Return System.Windows.Visibility.Visible Else Return System.Windows.Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property CanOpenPrecedents As Boolean
        Get
            ' "And" does not short-circuit, so both groups are always looked up and cached.
            ' The property is only True if both are allowed.
            Return CanDoThis("Action Flow Setup") And CanDoThis("Precedents")
        End Get
    End Property
    Public ReadOnly Property ShowOpenPrecedents As System.Windows.Visibility
        Get
            If CanDoThis("Action Flow Setup") And CanDoThis("Precedents") Then Return System.Windows.Visibility.Visible Else Return System.Windows.Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property CanDocumentAssists As Boolean
        Get
            Return CanDoThis("Document Assists")
        End Get
    End Property
    Public ReadOnly Property ShowDocumentAssists As System.Windows.Visibility
        Get
            If CanDoThis("Document Assists") Then Return System.Windows.Visibility.Visible Else Return System.Windows.Visibility.Collapsed
        End Get
    End Property
    Public ReadOnly Property TrueIsTrue As Boolean
        Get
            Return True
        End Get
    End Property
    Public Sub New()
        moAuthorisations = New Dictionary(Of String, Boolean)
        ' The logged-on handler is read once, so a later change of logon does not change this
        ' instance's answers.
        msCurrentHandler = ComponentLogon.LogonHandler.sHandler
    End Sub
End Class

Friend Class CAType
    Public Property sSeq As String
    Public Property sPrefix As String
End Class
