' Reports whether iManage counts as connected, based on a stored login authentication that is
' checked only in REST API mode.
Imports System.ComponentModel
Imports System.Security.Cryptography.Pkcs
Imports System.Windows
Imports EvlavelData.UserSettings
Imports EvlavelLib
Imports EvlavelLib.Configuration
Imports KHCommonControls.MessageBoxWindow
Imports KHCommonControls.KHToolbarControl
Imports DevExpress.Xpf.Docking
Imports KHNetworkSecurity
Imports KHDocFolderTree
Imports ComponentLogon
Imports KHIManageIntegration
Imports System.Web
Imports EvlavelData
Imports KHCommonControls

Public Class IManageEarly
    Public Shared ReadOnly Property IManageConnected As Boolean
        Get
            ' In REST API mode, connection depends solely on whether a current authentication
            ' object exists.
            If IManageHandler.IsRestAPI Then
                If KHIManageIntegration.cIM2Login.CurrentAuthentication IsNot Nothing Then
                    Return True
                Else
                    Return False
                End If
            End If
            ' Outside REST API mode nothing is checked, so the property always reports connected.
            Return True

        End Get
    End Property
End Class
