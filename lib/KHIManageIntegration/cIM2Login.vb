''' <summary>
''' The sign-in to the document store's REST interface: CurrentAuthentication holds the signed-in
''' session, and is Nothing while nobody has signed in.
''' </summary>
Public Class cIM2Login
    Public Shared Property CurrentAuthentication As Object
End Class
