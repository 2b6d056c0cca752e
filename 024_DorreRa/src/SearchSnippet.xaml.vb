Friend Class SearchSnippet

    ''' <summary>
    ''' The text is always set, but the snippet becomes visible only when bFound is True.
    ''' </summary>
    Sub New(bFound As Boolean, sText As String)

        ' This call is required by the designer.
        InitializeComponent()
        tbSnippet.Text = sText
        If bFound Then
            gFound.Visibility = Visibility.Visible
        End If
        ' Add any initialization after the InitializeComponent() call.

    End Sub

End Class
