Imports System.Data.SqlClient
Imports System.IO.Compression
Imports System.Net.Dns
Imports ComponentLogon.ADCheck
Imports ComponentLogon.ComponentLogon
Imports Ionic.Zip
Imports EvlaVel
Imports EvlaVel.KHCaseAssociate
Imports EvlaVel.KHCaseSecurity
Imports EvlaVel.KHCalendarEvent
Imports EvlaVel.KHClientContact
Imports EvlaVel.KHContactTerms
Imports EvlaVel.KHDocManagerGlobals
Imports EvlaVel.KHImportExport
Imports EvlaVel.KHLinkedItem
Imports EvlaVel.KHTagParagraphs
Imports EvlaVel.KHPrecedentsInFolder
Imports EvlaVel.KHShortcuts
Imports EvlaVel.KHUser
Imports EvlaVel.KHUserDefinedField
Imports EvlaVel.KHWordInterop
Imports KHCommonControls.Screen
Imports KHPreviewControl
Imports KHNetworkSecurity
Imports TelleVia.DocumentDispatcher

Partial Public Class KHNetDocumentGenerator

#Region "Declarations"

    ''' <summary>
    ''' Shared, so a single data connection object serves every generator in the process.
    ''' </summary>
    Friend Shared moData As EvlavelData.KHData
    ''' <summary>
    ''' Starts as an empty string, unlike the two folder paths below, which stay Nothing until
    ''' assigned.
    ''' </summary>
    Private Shared msEvlavelTempFolderPath As String = String.Empty
    Private Shared msEvlavelApplicationFolderPath As String
    Private Shared msEvlavelDocGenFolderPath As String
    Private Shared ContextKey As String = String.Empty
    Private Shared mnIsSupervisor As Integer = 0
    Private Shared msCurrentHandler As String = String.Empty
    Private Shared mnPrivileges As Int64 = 0
    ''' <summary>
    ''' -1 in Int64 has all 64 bits set, so as a mask it grants every privilege.
    ''' </summary>
    Private Const MaxPrivileges As Int64 = -1
    Friend Shared moDockedOutPreview As DockedOutPreview
    ''' <summary>
    ''' Held as text, not Boolean, so checks must compare against the exact string.
    ''' </summary>
    Friend Shared ShowDockedOutPreview As String = "yes"
    Friend Shared CaseCode As String
    Friend Shared ClientName As String
    Friend Shared MatterDescription As String
    ''' <summary>
    ''' Keyed by Guid; Dictionary.Add with a key already present throws ArgumentException.
    ''' </summary>
    Friend Shared moGarbage As New Dictionary(Of Guid, DocumentToGenerate)

    ''' <summary>
    ''' Public so the host can replace the default wording shown for these terms.
    ''' </summary>
    Public Shared CaseLabel As String = "Case"
    Public Shared ClientLabel As String = "Client"
    Public Shared MatterLabel As String = "Matter"
    Public Shared AssociateLabel As String = "Associate"

    Public Shared RepeatAfterListChange As Boolean = False

    Friend Shared Property Redo As Boolean = False
    Friend Shared Property HardCancelA As Integer = 0
    Friend Shared Property HardCancelB As Integer = 0
    Friend Shared Property HardCancelC As Boolean = False

#End Region

#Region "Events"

    ''' <summary>
    ''' Shared events keep subscribers alive until the handler is removed; RaiseEvent with no
    ''' handler attached does nothing.
    ''' </summary>
    Public Shared Event PromptForMissingUDF As PromptForMissingUDFEventHandler

    Public Shared Event PromptForMissingAUD As PromptForMissingAUDEventHandler

    Public Shared Event MaintainCaseAssociates As MaintainCaseAssociatesEventHandler

    Public Shared Event EditCaseAssociate As EditCaseAssociateEventHandler

    Public Shared Event MaintainClientContacts As MaintainClientContactsEventHandler

    Public Shared Event EditClientContact As EditClientContactEventHandler

    Public Shared Event MaintainPopupParagraphs As MaintainPopupParagraphsEventHandler

    Public Shared Event LaunchPrecedent As LaunchPrecedentEventHandler

    Public Shared Event StartDocAssist As StartDocAssistEventHandler
    ' Message to inform DocMgr to refocus on Edit screen
    Friend Shared Event Refocus As RefocusEventHandler


    ' Perform WorkFlow Steps
    Public Shared Event DoSysFunction As DoSysFunctionEventHandler

    ' Events to generate the progress bar
    Public Shared Event ShowPrepareProgress As ShowPrepareProgressEventHandler

    Public Shared Event ChangePrepareProgress As ChangePrepareProgressEventHandler

    Public Shared Event ClosePrepareProgress As ClosePrepareProgressEventHandler

    Public Shared Event ShowParseProgress As ShowParseProgressEventHandler

    Public Shared Event ChangeParseProgress As ChangeParseProgressEventHandler

#End Region

End Class
