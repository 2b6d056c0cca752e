' Holds bindable state for the case documents page: a list of document issues with a visibility
' derived from it, and a search string with one trailing asterisk removed. Each class raises
' PropertyChanged when its property is assigned, so WPF bindings refresh.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls


Partial Public Class CaseDocumentsPage
  Inherits UserControl

#Region "Declarations"

#End Region

End Class

#Region "Public Classes"
  Public Class CaseDocumentsPageIssues
    Implements INotifyPropertyChanged

    Private moIssues As List(Of DocumentListIssue) = Nothing

    ''' <summary>
    ''' Null and empty lists both give Collapsed, so bound elements stay hidden until the list holds
    ''' at least one issue.
    ''' </summary>
    Public ReadOnly Property HasIssues() As Visibility
      Get
        If moIssues Is Nothing Then
          Return System.Windows.Visibility.Collapsed
        ElseIf moIssues.Count = 0 Then
          Return System.Windows.Visibility.Collapsed
        Else
          Return System.Windows.Visibility.Visible
        End If
      End Get
    End Property

    Public Property Issues() As List(Of DocumentListIssue)
      Get
        Return moIssues
      End Get
      Set(ByVal value As List(Of DocumentListIssue))
        moIssues = value
        NotifyPropertyChanged("Issues")
        ' HasIssues has no setter, so it must be announced here or its bindings keep the old
        ' visibility; adding to the list in place raises neither event.
        NotifyPropertyChanged("HasIssues")
      End Set
    End Property

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal info As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

  End Class

  Public Class CaseDocumentsSearchBinder
    Implements INotifyPropertyChanged

    Private msSearch As String = String.Empty

    Public Property Search() As String
      Get
        Return msSearch
      End Get
      Set(ByVal Value As String)
        ' Null becomes an empty string, so Search never returns Nothing.
        If String.IsNullOrEmpty(Value) Then
          msSearch = String.Empty
        Else
          msSearch = Value
          ' Only one asterisk is removed: "case**" becomes "case*", and "*" alone becomes empty.
          If msSearch.Substring(msSearch.Length - 1, 1) = "*" Then
            msSearch = msSearch.Substring(0, msSearch.Length - 1)
          End If
        End If
        NotifyPropertyChanged("Search")
      End Set
    End Property

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal info As String)
      RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

    Public Sub New()
    End Sub
  End Class

#End Region
