''' <summary>
''' The list the user ticks people in before documents are generated for them: OK keeps the ticks,
''' Skip (where offered) generates without anyone, Cancel stops. The dialogs for case associates
''' and client contacts are this window with their own list and their own maintenance button.
''' </summary>
Friend Class SelectionWindow

    Public Property Cancelled As Boolean = True
    Public Property Skip As Boolean

    ''' <summary>Opens the host's maintenance of the list; the list is then read again.</summary>
    Protected Overridable Sub Maintain()
    End Sub

    ''' <summary>Checks the ticks before OK closes the window.</summary>
    Protected Overridable Function Accept() As Boolean
        Return True
    End Function

    ''' <summary>Shows the people a list field names, to keep or drop; a report (r) keeps them all.</summary>
    Protected Sub ShowParticipants(ByVal oParticipants As IEnumerable, ByVal sSequencerType As String)
        btnMaintain.Visibility = Visibility.Collapsed
        btnSkip.Visibility = Visibility.Collapsed
        If sSequencerType.ToLower = "r" Then
            For Each oParticipant As Object In oParticipants
                oParticipant.Selected = True
            Next
            lbItems.IsEnabled = False
        End If
        lbItems.ItemsSource = oParticipants
    End Sub

    Private Sub btnMaintain_Click(sender As Object, e As RoutedEventArgs)
        Maintain()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        If Not Accept() Then Exit Sub
        Cancelled = False
        Close()
    End Sub

    Private Sub btnSkip_Click(sender As Object, e As RoutedEventArgs)
        Cancelled = True
        Skip = True
        Close()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs)
        Cancelled = True
        Skip = False
        Close()
    End Sub

End Class
