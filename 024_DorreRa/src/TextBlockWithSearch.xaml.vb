' Shows a text string in a grid, with each non-overlapping, case-insensitive occurrence of a
' search term split out as its own highlighted piece. Text and search term arrive either through
' the TBWSText and TBWSSearch dependency properties, for binding, or through the matching CLR
' properties. Both paths store the value in a private field and call SetTextAndSearch, which
' rebuilds gContainer from nothing on every change. Each piece is a SearchSnippet, flagged True
' for a match, in its own auto-width column, and a final star column keeps the content packed to
' the left.
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls

Friend Class TextBlockWithSearch
    Inherits UserControl
    Implements INotifyPropertyChanged


    ''' <summary>
    ''' Can hold Nothing after the dependency-property callback; SetTextAndSearch treats Nothing the
    ''' same as empty through IsNullOrEmpty.
    ''' </summary>
    Dim msSearch As String = String.Empty
    Dim msText As String = String.Empty


    '============================================================
    'Define the TBWSText DP to be passed back and forth
    '============================================================
    Public Shared ReadOnly TBWSTextProperty As DependencyProperty = _
      DependencyProperty.Register("TBWSText", GetType(String), GetType(TextBlockWithSearch), _
      New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnTBWSTextPropertyChanged)))

    ''' <summary>
    ''' WPF calls this shared callback when the stored value changes; it forwards the change to the
    ''' instance's overridable handler.
    ''' </summary>
    Private Shared Sub OnTBWSTextPropertyChanged(ByVal d As DependencyObject, _
                                                ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, TextBlockWithSearch).OnTBWSTextPropertyChanged(e)
    End Sub

    Protected Overridable Sub OnTBWSTextPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' This path turns null into an empty string, as the CLR property setter below does.
        msText = If(TryCast(e.NewValue, String), String.Empty)
        SetTextAndSearch()
    End Sub

    '============================================================
    'Define the TBWSSearch DP to be passed back and forth
    '============================================================
    Public Shared ReadOnly TBWSSearchProperty As DependencyProperty = _
      DependencyProperty.Register("TBWSSearch", GetType(String), GetType(TextBlockWithSearch), _
      New PropertyMetadata(String.Empty, New PropertyChangedCallback(AddressOf OnTBWSSearchPropertyChanged)))

    Private Shared Sub OnTBWSSearchPropertyChanged(ByVal d As DependencyObject, _
                                                ByVal e As DependencyPropertyChangedEventArgs)
        CType(d, TextBlockWithSearch).OnTBWSSearchPropertyChanged(e)
    End Sub

    Protected Overridable Sub OnTBWSSearchPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' Here a null value stays Nothing; the IsNullOrEmpty check in SetTextAndSearch handles it
        ' as no search.
        msSearch = TryCast(e.NewValue, String)
        SetTextAndSearch()
    End Sub


    '============================================================
    'Implement the TBWSText to handle the DP
    '============================================================
    Public Property TBWSText As String
        Get
            Return msText
        End Get
        Set(value As String)
            ' Null and empty both become String.Empty, so msText never holds Nothing after this
            ' setter.
            Try
                If String.IsNullOrEmpty(value) Then
                    msText = String.Empty
                Else
                    msText = value
                End If
            Catch : End Try
            ' When the value differs, SetValue fires OnTBWSTextPropertyChanged, which also calls
            ' SetTextAndSearch, so the grid can be rebuilt twice for one set.
            SetValue(TBWSTextProperty, msText)
            SetTextAndSearch()
            NotifyPropertyChanged("TBWSText")
        End Set
    End Property

    '============================================================
    'Implement the TBWSSearch to handle the DP
    '============================================================
    Public Property TBWSSearch As String
        Get
            Return msSearch
        End Get
        Set(value As String)
            Try
                If String.IsNullOrEmpty(value) Then
                    msSearch = String.Empty
                Else
                    msSearch = value
                End If
            Catch : End Try
            ' Pushes the normalized value into the dependency property so bindings see it; this
            ' can run the search callback as well as the call below.
            SetValue(TBWSSearchProperty, msSearch)
            SetTextAndSearch()
            NotifyPropertyChanged("TBWSSearch")
        End Set
    End Property

    '============================================================
    'Setup / configure it all
    '============================================================
    Private Sub SetTextAndSearch()
        Dim oSS As SearchSnippet

        ' Removes all old snippets and columns first, so each rebuild starts from an empty grid
        ' and no stale pieces stay behind.
        gContainer.Children.RemoveRange(0, gContainer.Children.Count)
        If gContainer.ColumnDefinitions IsNot Nothing AndAlso gContainer.ColumnDefinitions.Count > 0 Then
            gContainer.ColumnDefinitions.RemoveRange(0, gContainer.ColumnDefinitions.Count)
        End If

        ' This branch is required: IndexOf with an empty search string always returns 0, so the
        ' loop below would never end.
        If String.IsNullOrEmpty(msSearch) Then
            'There is nothing to search, add the value and leave
            gContainer.ColumnDefinitions.Add(New ColumnDefinition())
            gContainer.ColumnDefinitions(gContainer.ColumnDefinitions.Count - 1).Width = GridLength.Auto
            oSS = New SearchSnippet(False, msText)
            oSS.SetValue(Grid.ColumnProperty, gContainer.ColumnDefinitions.Count - 1)
            gContainer.Children.Add(oSS)
        Else
            'There is something to search
            Dim sTemp As String = msText
            ' Example: text "Banana", search "an". i=1 adds "B" and a match "an", leaving "ana";
            ' i=0 adds a match "an", leaving "a"; i=-1 ends the loop. The trailing "a" and the
            ' star column then make five columns in all.
            Dim i As Integer = sTemp.IndexOf(msSearch, 0, StringComparison.CurrentCultureIgnoreCase)
            Do While i > -1
                If i > 0 Then
                    'Add non found pre-text
                    gContainer.ColumnDefinitions.Add(New ColumnDefinition())
                    gContainer.ColumnDefinitions(gContainer.ColumnDefinitions.Count - 1).Width = GridLength.Auto
                    oSS = New SearchSnippet(False, sTemp.Substring(0, i))
                    oSS.SetValue(Grid.ColumnProperty, gContainer.ColumnDefinitions.Count - 1)
                    gContainer.Children.Add(oSS)
                End If
                'Add found text
                gContainer.ColumnDefinitions.Add(New ColumnDefinition())
                gContainer.ColumnDefinitions(gContainer.ColumnDefinitions.Count - 1).Width = GridLength.Auto
                ' The matched piece comes from the text itself, so it keeps the text's casing;
                ' "AN" in the text shows as "AN" even for the search "an".
                oSS = New SearchSnippet(True, sTemp.Substring(i, Len(msSearch)))
                oSS.SetValue(Grid.ColumnProperty, gContainer.ColumnDefinitions.Count - 1)
                gContainer.Children.Add(oSS)
                ' Drops everything up to the end of this match, so the next search starts after it
                ' and matches cannot overlap.
                sTemp = sTemp.Substring(i + Len(msSearch))
                i = sTemp.IndexOf(msSearch, 0, StringComparison.CurrentCultureIgnoreCase)
            Loop

            ' Adds any text left after the last match, or the whole text when nothing matched, as
            ' a plain snippet.
            If Not String.IsNullOrEmpty(sTemp) Then
                gContainer.ColumnDefinitions.Add(New ColumnDefinition())
                gContainer.ColumnDefinitions(gContainer.ColumnDefinitions.Count - 1).Width = GridLength.Auto
                oSS = New SearchSnippet(False, sTemp)
                oSS.SetValue(Grid.ColumnProperty, gContainer.ColumnDefinitions.Count - 1)
                gContainer.Children.Add(oSS)
            End If
        End If
        'Add additional column to force text to left
        gContainer.ColumnDefinitions.Add(New ColumnDefinition())
        gContainer.ColumnDefinitions(gContainer.ColumnDefinitions.Count - 1).Width = New GridLength(1, GridUnitType.Star)

    End Sub


    '============================================================
    'Events to handle the binding updates
    '============================================================
    Public Event PropertyChanged(obj As Object, Info As PropertyChangedEventArgs) Implements INotifyPropertyChanged.PropertyChanged
    ''' <summary>
    ''' Only the CLR setters call this. Changes that arrive through the dependency-property
    ''' callbacks raise no PropertyChanged.
    ''' </summary>
    Private Sub NotifyPropertyChanged(info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

End Class
