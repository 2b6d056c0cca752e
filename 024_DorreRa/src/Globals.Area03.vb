''' <summary>
''' Members of Globals that the case diary and action files (area 03) call and no file held.
''' </summary>
Partial Public Class Globals

    ''' <summary>
    ''' Set by the action window once it has put the attachment's subject on a new action
    ''' (NewTimer.xaml.vb); the diary page's "Send To New Action" (CaseDiaryPage.2.vb) reads it.
    ''' </summary>
    Public Shared UpdateSubjectAndAttachment As Boolean = False

    ''' <summary>
    ''' The short form of ShowMessage that the diary page's attachment checks call with named
    ''' arguments (CaseDiaryPage.4.xaml.vb): no tooltips, the first option is the default.
    ''' </summary>
    Public Shared Function ShowMessage(ByVal oOwner As System.Windows.Window, ByVal sMessage As String, ByVal sTitle As String, Optional ByVal oImageType As MessageDialog.IconType = MessageDialog.IconType.Information, Optional ByVal asOptions As Generic.List(Of String) = Nothing) As Integer
        Return ShowMessage(oOwner, sMessage, sTitle, oImageType, asOptions, Nothing, 1)
    End Function

End Class
