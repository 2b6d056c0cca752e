Partial Public Class Globals

    ''' <summary>
    ''' Set when the user adds a word to their own spelling lexicon (the handler's "_Dictionary.lex" file in the temp
    ''' folder) from the action window or the phone log. Nothing in this build reads it yet.
    ''' </summary>
    Public Shared CustomDictionaryChanged As Boolean

End Class
