Partial Public Class Globals

    ''' <summary>
    ''' Set when the user adds a word to their own spelling lexicon (the handler's "_Dictionary.lex" file in the temp
    ''' folder) from the action window or the phone log. Nothing in this build reads it yet.
    ''' </summary>
    Public Shared CustomDictionaryChanged As Boolean

    ''' <summary>
    ''' Selects the spelling error that starts at nErrorStart when the menu item is clicked, so an
    ''' add-to-dictionary click that runs after it finds exactly that word in SelectedText.
    ''' </summary>
    Public Shared Sub SelectSpellingErrorOnClick(ByVal oItem As System.Windows.Controls.MenuItem, ByVal oBox As System.Windows.Controls.TextBox, ByVal nErrorStart As Integer)
        Dim nErrorLength As Integer = oBox.GetSpellingErrorLength(oBox.CaretIndex)
        AddHandler oItem.Click, Sub(s As Object, a As System.Windows.RoutedEventArgs)
                                    oBox.SelectionStart = nErrorStart
                                    oBox.SelectionLength = nErrorLength
                                End Sub
    End Sub

End Class
