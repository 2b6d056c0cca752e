' Keeps shared report connection details and defines a window with a collapsible grid.
' GetConnUserPwd reads the configured database type and, only for AzureSQL, splits the stored
' connection string into shared server, port, database, user and password fields, which stay set
' for later readers. Each of Reportparameter's two buttons flips Grid_collapse's visibility.
Imports System.Data
Imports System.Windows
Imports EvlavelData
Imports EvlavelData.KHData
Imports obdanor.kh_report_ClassModule
Imports obdanor.KHReportCMod
Imports System.Windows.Forms

Friend Class ReportModule
    ''' <summary>
    ''' The handler that main_windows was opened for, else the one the host set in Globals.CurrentHandler
    ''' (the criteria dialog opened for a record is given none).
    ''' </summary>
    Public Shared Property GetUserCode As String
        Get
            ' An empty or Nothing KHFUsercode counts as unset.
            Return If(String.IsNullOrEmpty(KHFUsercode), Globals.CurrentHandler, KHFUsercode)
        End Get
        Private Set(ByVal value As String)
            KHFUsercode = value
        End Set
    End Property
    'For Azure DB
    Public Shared KHFUsercode As String = String.Empty
    Public Shared AzurePort As String = String.Empty
    Public Shared AzureServer As String = String.Empty
    Public Shared AzureDatabase As String = String.Empty
    Public Shared AzureUsername As String = String.Empty
    Public Shared AzurePassword As String = String.Empty
    Public Shared DBType As String = String.Empty

    ''' <summary>
    ''' For any type other than AzureSQL it only sets DBType to "SQL" and leaves the Azure fields as
    ''' they were.
    ''' </summary>
    Public Shared Sub GetConnUserPwd()
        Dim strConnUserPwd As String = String.Empty
        If KHData.GetDataValue("<DB_TYPE_KEY>", ConnectionInfo.DBType) <> "AzureSQL" Then
            DBType = "SQL"
            Exit Sub
        Else
            DBType = "AzureSQL"
        End If

        ' If this read throws, the string stays empty, the split yields one empty part, nothing
        ' matches and the Azure fields keep earlier values.
        Try
            strConnUserPwd = KHData.GetDataValue("<CONNECTION_STRING_KEY>", ConnectionInfo.ConnectionString)
        Catch
        End Try

        ' Each value is whatever follows the part's first "=", trimmed, and an empty value never
        ' overwrites a field.
        Dim aryServProps As String() = strConnUserPwd.Split(";"c)
        Dim sVal As String = String.Empty
        For Each sServProp As String In aryServProps
            sVal = String.Empty
            If sServProp.ToLower.TrimStart.IndexOf("server") = 0 Then
                Try
                    sVal = sServProp.Substring(sServProp.IndexOf("=") + 1).Trim
                Catch
                End Try
                If sVal IsNot Nothing AndAlso sVal <> String.Empty Then
                    ' Example: "Server=tcp:myhost,1433" strips "tcp:" and cuts at the last comma,
                    ' giving AzureServer "myhost".
                    If sVal.ToLower.IndexOf("tcp:") = 0 Then sVal = sVal.Substring(4)
                    If sVal.LastIndexOf(",") > -1 Then
                        AzurePort = sVal.Substring(sVal.LastIndexOf(","))
                        AzureServer = sVal.Substring(0, sVal.LastIndexOf(","))
                    Else
                        AzurePort = String.Empty
                        AzureServer = sVal
                    End If
                End If
            ElseIf sServProp.ToLower.TrimStart.IndexOf("initial catalog") = 0 Or sServProp.ToLower.TrimStart.IndexOf("database") = 0 Then
                Try
                    sVal = sServProp.Substring(sServProp.IndexOf("=") + 1).Trim
                Catch
                End Try
                If sVal IsNot Nothing AndAlso sVal <> String.Empty Then AzureDatabase = sVal
            ElseIf sServProp.ToLower.TrimStart.IndexOf("user") = 0 Then
                Try
                    sVal = sServProp.Substring(sServProp.IndexOf("=") + 1).Trim
                Catch
                End Try
                If sVal IsNot Nothing AndAlso sVal <> String.Empty Then AzureUsername = sVal
            ElseIf sServProp.ToLower.IndexOf("password") > -1 Or sServProp.ToLower.IndexOf("pwd") > -1 Then
                Try
                    sVal = sServProp.Substring(sServProp.IndexOf("=") + 1).Trim
                Catch
                End Try
                If sVal IsNot Nothing AndAlso sVal <> String.Empty Then AzurePassword = sVal
            End If

        Next
    End Sub
End Class

Public Class Reportparameter

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        Dim insert As New parameter_insert
    End Sub

    ''' <summary>
    ''' IsVisible is false while an ancestor is hidden, so in that state the grid is set Visible.
    ''' </summary>
    Private Sub btn_insert_Click_1(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        If Me.Grid_collapse.IsVisible = True Then
            Me.Grid_collapse.Visibility = Visibility.Collapsed
        Else
            Me.Grid_collapse.Visibility = Visibility.Visible
        End If

    End Sub

    ''' <summary>
    ''' Performs the same toggle as the insert button.
    ''' </summary>
    Private Sub btn_cancel_Click_1(ByVal sender As Object, ByVal e As Windows.RoutedEventArgs)
        If Me.Grid_collapse.IsVisible = True Then
            Me.Grid_collapse.Visibility = Visibility.Collapsed
        Else
            Me.Grid_collapse.Visibility = Visibility.Visible
        End If


    End Sub

End Class
