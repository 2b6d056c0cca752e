''' <summary>
''' Asks the question of a popup code in a document: the answer is picked from the code's options,
''' or typed where it has none. Cancel stops the generation.
''' </summary>
Friend Class SysPopupDialog

    Private ReadOnly moPopup As SysPopupEntry

    Public Property Cancelled As Boolean = True

    Public Sub New(ByVal sCaseCode As String, ByVal nActionID As Integer, ByVal sCurrentHandler As String, ByVal oPopup As SysPopupEntry)
        InitializeComponent()
        moPopup = oPopup
        Title = If(oPopup.oDTG Is Nothing, sCaseCode, oPopup.oDTG.Name & " - " & sCaseCode)
        tbPrompt.Text = oPopup.Prompt
        lbOptions.ItemsSource = oPopup.Options
        If oPopup.Options.Count = 0 Then
            lbOptions.Visibility = Visibility.Collapsed
            txtAnswer.Text = If(oPopup.sValue, String.Empty)
        Else
            txtAnswer.Visibility = Visibility.Collapsed
            lbOptions.SelectedIndex = 0
        End If
    End Sub

    Private Sub btnMaintain_Click(sender As Object, e As RoutedEventArgs)
        KHNetDocumentGenerator.RaiseMaintainPopupParagraphs(Me)
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        If lbOptions.Visibility = Visibility.Visible Then
            If lbOptions.SelectedItem Is Nothing Then Exit Sub
            moPopup.sValue = CStr(lbOptions.SelectedItem)
        Else
            moPopup.sValue = txtAnswer.Text
        End If
        Cancelled = False
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Cancelled = True
        Close()
    End Sub

End Class
