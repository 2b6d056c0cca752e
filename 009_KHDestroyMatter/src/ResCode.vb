''' <summary>
''' UI text by key, as the skin gives it: the text from its string resource, the key itself where it
''' has none. (The statements by id go through KHCommonControls' DBCode.)
''' </summary>
Friend Class ResCode
    Friend Shared Function GetResourceString(ByVal sKey As String, ByVal ParamArray sValues() As String) As String
        Return KHSkins.KHSkin.GetResourceString(sKey, sValues)
    End Function
End Class
