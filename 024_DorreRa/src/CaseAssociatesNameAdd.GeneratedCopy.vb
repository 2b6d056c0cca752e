Option Strict Off
Option Explicit On

Imports KHDMSPOSE
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Grid
Imports System.Windows.Controls
Imports System.Windows
Imports KHEM

Partial Public Class CaseAssociatesNameAdd
    Inherits System.Windows.Window
    Implements IDialog

#Region "Declaration"

#End Region

    Public Sub InitializeComponent()
        If Not _contentLoaded Then
            _contentLoaded = True
            Dim resourceLocator As New System.Uri("/DorreRa;component/dialogs/maintenance/caseassociatesnameadd.xaml", System.UriKind.Relative)
            System.Windows.Application.LoadComponent(Me, resourceLocator)
        End If
    End Sub

End Class
