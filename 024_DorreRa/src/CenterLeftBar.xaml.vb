''' <summary>
''' Refreshes every child of gMain that implements ICenterBar. It then applies user access and
''' matches the blank left bar's visibility to the skin's IsBlankView value.
''' </summary>
Public Class CenterLeftBar
    Implements IMainBar

#Region "Sub RefreshDataContext"
    Public Sub RefreshDataContext() Implements IMainBar.RefreshDataContext
        For Each b In gMain.Children
            Dim oBar As ICenterBar = TryCast(b, ICenterBar)
            If oBar IsNot Nothing Then
                oBar.RefreshDataContext()
            End If
        Next
        CurrentUser.SetControlAccess(Me)
        ' Assigns only when the value differs, avoiding a needless visibility change.
        If ctrLeftBarBlank.Visibility <> KHSkins.KHSkin.IsBlankView Then
            ctrLeftBarBlank.Visibility = KHSkins.KHSkin.IsBlankView
        End If
        CurrentUser.SetControlAccess(Me)
    End Sub
#End Region

End Class
