' Hosts a task list user control that switches between a personal and a team view. The mode is
' kept in mnIsTeamView: 2 means team, 1 means personal, and 0 is treated as personal the first
' time it is read. A real mode change clears both shared load flags, renames the control and
' rebuilds the views of dxgDiary_Search.
Imports System.Windows.Media.Animation
Imports DevExpress.Data
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.Grid
Imports EvlavelData
Imports obdanor

Partial Public Class TasksMain
    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm, IDisposable

    Private _mbLoading As Boolean
    Private Property mbLoading() As Boolean
        Get
            Return _mbLoading
        End Get
        Set(ByVal value As Boolean)
            _mbLoading = value
        End Set
    End Property

    Private _mfirstLoad As Boolean
    Private Property mfirstLoad() As Boolean
        Get
            Return _mfirstLoad
        End Get
        Set(ByVal value As Boolean)
            _mfirstLoad = value
        End Set
    End Property

    Public Shared Property status As String
    ''' <summary>
    ''' These are Shared, so clearing them in one instance affects every TasksMain.
    ''' </summary>
    Private Shared Property bMeLoadedBefore As Boolean = False
    Private Shared Property bTeamLoadedBefore As Boolean = False

    Private Property mnTotalRecords As Integer
    Private Property nPreviewRow As Integer
    Private WithEvents oTasksAddActionResult As TaskAddActionResult
    Const mnPreviewColumn As Integer = 1

    ' for printing Engine

    Public Property IsTeamView() As Boolean
        Get
            ' A value of 0 is settled to 1 on the first read, so this getter also clears both
            ' shared load flags that one time.
            If mnIsTeamView = 0 Then
                mnIsTeamView = 1
                bMeLoadedBefore = False
                bTeamLoadedBefore = False
            End If
            If mnIsTeamView = 2 Then
                Return True
            Else
                Return False
            End If
        End Get
        Set(ByVal value As Boolean)
            If value Then
                ' This only runs on a real change. For example, setting True while mnIsTeamView is
                ' already 2 leaves the name, the flags and the grid views untouched.
                If Not mnIsTeamView = 2 Then
                    mnIsTeamView = 2
                    bMeLoadedBefore = False
                    bTeamLoadedBefore = False
                    Me.Name = "TasksMain_Team"
                    dxgDiary_Search.ClearViews()
                    dxgDiary_Search.ListViews(True)
                    dxgDiary_Search.SetDefaultView()
                End If
            Else
                If Not mnIsTeamView = 1 Then
                    mnIsTeamView = 1
                    bMeLoadedBefore = False
                    bTeamLoadedBefore = False
                    Me.Name = "TasksMain"
                    dxgDiary_Search.ClearViews()
                    dxgDiary_Search.ListViews(True)
                    dxgDiary_Search.SetDefaultView()
                End If
            End If
        End Set
    End Property


#Region " IDisposable Support "

#End Region


End Class
