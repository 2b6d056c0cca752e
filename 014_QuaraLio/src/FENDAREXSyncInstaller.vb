' Sets up the service's installer so its event source is registered under a custom log named
' FENDAREXSyncEventsLog instead of the default. The constructor searches the installer tree for
' the first event-log installer and renames its log.
Imports System.Configuration.Install

Partial Public Class FENDAREXSyncInstaller

    Public Sub New()
        InitializeComponent()
        'Set the name of the custom log for the installer based on the name we defined earlier
        Dim ElInstaller As System.Diagnostics.EventLogInstaller = Nothing
        ElInstaller = FindInstaller(MyBase.Installers)
        ' Without a matching installer the log name is left unchanged.
        If Not ElInstaller Is Nothing Then
            ElInstaller.Log = "FENDAREXSyncEventsLog"
        End If

    End Sub

    ''' <summary>
    ''' Depth-first search: each child is tested, then its own nested installers, before moving to
    ''' the next sibling.
    ''' </summary>
    Private Function FindInstaller(ByRef installers As InstallerCollection) As System.Diagnostics.EventLogInstaller
        Dim c As Installer
        If installers Is Nothing Then Return Nothing
        For Each c In installers
            Dim el As System.Diagnostics.EventLogInstaller = Nothing
            Try
                el = TryCast(c, System.Diagnostics.EventLogInstaller)
            Catch
            End Try
            If Not el Is Nothing Then
                Return el
            Else
                el = FindInstaller(c.Installers)
                If Not el Is Nothing Then
                    Return el
                End If
            End If
        Next c
        ' Reached when neither this collection nor any nested one holds an event-log installer.
        Return Nothing

    End Function

End Class
