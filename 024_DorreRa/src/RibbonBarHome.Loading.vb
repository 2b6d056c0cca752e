#Region "Imports"
Imports EvlavelCOM
Imports KHCommonControls.Global_Items
Imports DorreRa.FrameworkStructure
Imports System.ServiceModel
Imports System.Windows.Controls
Imports System.Windows.Controls.Primitives

#End Region

Partial Public Class RibbonBarHome
    Inherits UserControl
    Implements IRibbonBar

#Region "Controls"
#End Region

#Region "Intialise"

    ''' <summary>
    ''' Keeps the window that holds the tab (the owner of the messages it shows) and sets the
    ''' previewer and brief stay choices from the user's registry key.
    ''' </summary>
    Private Sub RibbonBarHome_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        m_oME = Window.GetWindow(Me)

        Dim oKey = RegCode.GetAppRegistryKey()
        Dim sPreviewer As String = CStr(oKey.GetValue("UseAdobeForPreview", "Adobe"))
        For Each oItem As Object In cmAdobe.Items
            Dim oComboItem As ComboBoxItem = TryCast(oItem, ComboBoxItem)
            If oComboItem IsNot Nothing AndAlso oComboItem.Content.ToString.Trim = sPreviewer Then
                cmAdobe.SelectedItem = oComboItem
            End If
        Next
        chkBriefStay.IsChecked = (CStr(oKey.GetValue("BriefStay", "False")) = "True")
    End Sub

    ''' <summary>
    ''' A new data context refreshes the tab for the current user.
    ''' </summary>
    Private Sub RibbonBarHome_DataContextChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)
        RefreshDataContext()
    End Sub

#End Region

#Region "Documents"

#End Region

#Region "Bricks Timers"

#End Region

#Region "Set Errors/Meeting"

#End Region

#Region "Fee Invoice"

#End Region

#Region "Month End Rotations"


#End Region

End Class
