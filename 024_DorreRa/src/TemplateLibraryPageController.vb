' Both properties hide the path whenever Globals.UseAzureBlobStorage is true, one as a WPF
' Visibility, one as a Boolean.
Imports System.Windows

Public Class TemplateLibraryPageController
    Public Sub New()

    End Sub

    Public ReadOnly Property PathVisibility As Visibility
        Get
            If Globals.UseAzureBlobStorage Then
                ' Collapsed, unlike Hidden, also frees the element's layout space.
                Return Visibility.Collapsed
            End If
            Return Visibility.Visible
        End Get
    End Property

    Public ReadOnly Property PathVisible As Boolean
        Get
            If Globals.UseAzureBlobStorage Then
                Return False
            End If
            Return True
        End Get
    End Property
End Class
