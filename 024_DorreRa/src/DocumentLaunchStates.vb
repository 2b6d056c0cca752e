Imports System.Windows

''' <summary>
''' A document that Globals.LaunchDocumentThread opens on its own thread: the file and the window
''' that the launch's prompts belong to. Each state object below carries one prompt to the UI
''' thread, which runs its Show/Request method through the dispatcher; a new one takes over the
''' values of the one it replaces.
''' </summary>
Public Class DocumentRequest
    Public Property DocumentPath As String
    Public Property ParentWindow As Window

    Public Sub New(ByVal oPrevious As DocumentRequest)
        If oPrevious IsNot Nothing Then
            DocumentPath = oPrevious.DocumentPath
            ParentWindow = oPrevious.ParentWindow
        End If
    End Sub
End Class

''' <summary>The password of an encrypted Word document, asked for before Word opens it.</summary>
Public Class OfficePasswordState
    Public Property PasswordRequest As DocumentRequest
    Public Property OfficePassword As String = String.Empty

    Public Sub New(ByVal oPrevious As OfficePasswordState)
        If oPrevious IsNot Nothing Then PasswordRequest = oPrevious.PasswordRequest
    End Sub

    Public Sub RequestOfficePassword()
        OfficePassword = Globals.GetOfficeDocumentPassword(PasswordRequest.DocumentPath, PasswordRequest.ParentWindow)
    End Sub
End Class

''' <summary>The password of an encrypted workbook, asked for before Excel opens it.</summary>
Public Class ExcelWorkbookState
    Public Property ReadOnlyRequest As DocumentRequest
    Public Property ReadOnlyPassword As String = String.Empty

    Public Sub New(ByVal oPrevious As ExcelWorkbookState)
        If oPrevious IsNot Nothing Then ReadOnlyRequest = oPrevious.ReadOnlyRequest
    End Sub

    Public Sub RequestReadOnlyPassword()
        ReadOnlyPassword = Globals.GetOfficeDocumentPassword(ReadOnlyRequest.DocumentPath, ReadOnlyRequest.ParentWindow)
    End Sub
End Class

''' <summary>A workbook that opened read-only.</summary>
Public Class DocumentReadOnlyMessageState
    Public Property ReadOnlyPasswordHolder As ExcelWorkbookState
    Public Property ReadOnlyMessages As List(Of String)

    Public Sub New(ByVal oPrevious As DocumentReadOnlyMessageState)
        If oPrevious IsNot Nothing Then ReadOnlyPasswordHolder = oPrevious.ReadOnlyPasswordHolder
    End Sub

    Public Sub ShowDocumentReadOnlyMessage()
        Globals.ShowMessage(ReadOnlyPasswordHolder.ReadOnlyRequest.ParentWindow, ResCode.GetResourceString("DocumentReadOnly", ReadOnlyPasswordHolder.ReadOnlyRequest.DocumentPath), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, ReadOnlyMessages, Nothing, 1)
    End Sub
End Class

''' <summary>A presentation that opened read-only.</summary>
Public Class DocumentReadOnlyWarningState
    Public Property ReadOnlyWindowInfo As DocumentRequest
    Public Property ReadOnlyWarnings As List(Of String)

    Public Sub New(ByVal oPrevious As DocumentReadOnlyWarningState)
        If oPrevious IsNot Nothing Then ReadOnlyWindowInfo = oPrevious.ReadOnlyWindowInfo
    End Sub

    Public Sub ShowDocumentReadOnlyWarning()
        Globals.ShowMessage(ReadOnlyWindowInfo.ParentWindow, ResCode.GetResourceString("DocumentReadOnly", ReadOnlyWindowInfo.DocumentPath), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, ReadOnlyWarnings, Nothing, 1)
    End Sub
End Class

''' <summary>A dictation with no player set in the console file.</summary>
Public Class ConfigureConsoleMessageState
    Public Property WindowInfo As DocumentRequest
    Public Property TaskMessages As List(Of String)

    Public Sub New(ByVal oPrevious As ConfigureConsoleMessageState)
        If oPrevious IsNot Nothing Then WindowInfo = oPrevious.WindowInfo
    End Sub

    Public Sub ShowConfigureConsoleMessage()
        Globals.ShowMessage(WindowInfo.ParentWindow, ResCode.GetResourceString("ConfigureConsoleFile"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, TaskMessages, Nothing, 1)
    End Sub
End Class

''' <summary>A dictation whose player is not installed.</summary>
Public Class InstallDictationMessageState
    Public Property DictationWindowInfo As DocumentRequest
    Public Property DictationMessages As List(Of String)

    Public Sub New(ByVal oPrevious As InstallDictationMessageState)
        If oPrevious IsNot Nothing Then DictationWindowInfo = oPrevious.DictationWindowInfo
    End Sub

    Public Sub ShowInstallDictationMessage()
        Globals.ShowMessage(DictationWindowInfo.ParentWindow, ResCode.GetResourceString("InstallDictation"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, DictationMessages, Nothing, 1)
    End Sub
End Class

''' <summary>A document whose file is missing.</summary>
Public Class FileNotFoundMessageState
    Public Property FileNotFoundWindowInfo As DocumentRequest
    Public Property FileNotFoundMessages As List(Of String)

    Public Sub New(ByVal oPrevious As FileNotFoundMessageState)
        If oPrevious IsNot Nothing Then FileNotFoundWindowInfo = oPrevious.FileNotFoundWindowInfo
    End Sub

    Public Sub ShowFileNotFoundMessage()
        Globals.ShowMessage(FileNotFoundWindowInfo.ParentWindow, ResCode.GetResourceString("FileNotFound"), ResCode.GetResourceString("Tasks"), MessageDialog.IconType.Question, FileNotFoundMessages, Nothing, 1)
    End Sub
End Class
