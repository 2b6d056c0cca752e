' Declares the state of the diary action dialog, which is a shared reload event plus per-window
' fields, none of them initialised here.
Imports System.Windows.Forms
Imports System.ComponentModel
Imports System.Data.SqlClient
Imports EvlavelData.Personnel
Imports EvlavelData.CaseDailyDiary
Imports DevExpress.Xpf.Editors
Imports System.Windows
Imports System.Windows.Controls
Imports System.Threading
Imports DevExpress.Xpf.RichEdit
Imports DevExpress.Export
Imports DevExpress.XtraRichEdit
Imports System.Net.Mail
Imports System.ServiceModel
Imports System.Web
Imports DevExpress.Xpf.Layout.Core
Imports EvlavelData
Imports System.Drawing
Imports KHIManageIntegration
Imports PdfFileWriter
Imports DorreRa.frmImanage
Imports KHNetDoc
Imports DocumentManagement
Imports System.Drawing.Drawing2D
Imports DevExpress.Xpf.Printing
Imports DevExpress.XtraPrinting
Imports System.Drawing.Printing
Imports System.Windows.Markup
Imports Microsoft.Win32

Partial Public Class DiaryActionWindow
    Inherits System.Windows.Window
    Implements IDialog
#Region "IDialog Variables "

    ''' <summary>
    ''' Because the event is Shared, a handler attached once receives it from every instance of this
    ''' window.
    ''' </summary>
    Public Shared Event ReloadAction As ReloadActionEventHandler
    ''' <summary>
    ''' A Boolean field starts as False until something sets it.
    ''' </summary>
    Private MyDialogResult As Boolean

    ' We set a variable to flag that the user changed the matter. After that happens, we cannot attach,
    ' make an internet copy, preview, or send the email

    Private _Cancelled As Boolean
#End Region


    Dim docNamingMethod As String
    Dim status As String
    Dim category As String
    Dim fnName, fnCode As String
    Dim TeamCode As String
    ''' <summary>
    ''' As an Integer field, it holds 0 until a value is assigned.
    ''' </summary>
    Dim nextTrackReferenceNo As Integer
    Dim FromWhat As Integer
    Dim StatusUpdate As StatusUpdateType
    ''' <summary>
    ''' Exdate and Extime hold DateTime.MinValue until set.
    ''' </summary>
    Dim Exdate As DateTime
    Dim Extime As DateTime
    Dim CompleteActionStatus As String
    ''' <summary>
    ''' This is the one Public field, so code outside the class can reach it, and it stays Nothing
    ''' until assigned.
    ''' </summary>
    Public oTasksAddActionData As TaskAddActionData
    Dim ActionType As String

    Private _retired As String
    Private _Code As String

#Region "Diary values"
    ''' <summary>
    ''' DueDate's Date keyword is VB's alias for DateTime, so both fields share one type.
    ''' </summary>
    Dim DiaryDate As DateTime
    Dim DueDate As Date

#End Region


End Class
