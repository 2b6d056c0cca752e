''' <summary>
''' The handler codes (master Handlers), opened from the Maintenance ribbon's Handler Codes. A new
''' handler code is made by the new user dialog, which also sets its logon and privileges.
''' </summary>
Public Class HandlerCodesDialog

    Public Sub New()
        InitializeComponent()
        SetUp("Handlers", gvHandlers)
    End Sub

    ''' <summary>The new user dialog names the code it added; the grid is then reloaded on it.</summary>
    Protected Overrides Sub AddCode()
        Dim oNewUser As New NewUserDialog With {.Owner = Me}
        oNewUser.ShowDialog()
        If Not oNewUser.Cancelled AndAlso Not String.IsNullOrEmpty(oNewUser.NewlyAddedUser) Then
            LoadGrid()
            SelectCode(oNewUser.NewlyAddedUser)
        End If
    End Sub

End Class
