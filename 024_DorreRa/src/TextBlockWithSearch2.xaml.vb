Option Strict On
Option Explicit On
Imports System.ComponentModel
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Documents
Imports System.Windows.Media

Partial Public Class TextBlockWithSearch2
    Inherits System.Windows.Controls.UserControl
    Implements System.ComponentModel.INotifyPropertyChanged

    Private msSearch As String = System.String.Empty
    Private msText As String = System.String.Empty

#Region "Dependency Properties"

    ''' <summary>
    ''' The TBWSText and TBWSSearch wrappers below call SetValue, so setting them in code updates
    ''' the fields, raises PropertyChanged and also updates the dependency property values.
    ''' </summary>
    Public Shared ReadOnly TBWSTextProperty As DependencyProperty _
    = DependencyProperty.Register("TBWSText", GetType(String), GetType(TextBlockWithSearch2), New PropertyMetadata(String.Empty, AddressOf OnTBWSTextPropertyChanged))

    Public Shared ReadOnly TBWSSearchProperty As DependencyProperty _
    = DependencyProperty.Register("TBWSSearch", GetType(String), GetType(TextBlockWithSearch2), New PropertyMetadata(String.Empty, AddressOf OnTBWSSearchPropertyChanged))

    Public Shared ReadOnly TextWrappingProperty As DependencyProperty _
    = DependencyProperty.Register("TextWrapping", GetType(TextWrapping), GetType(TextBlockWithSearch2), New PropertyMetadata(TextWrapping.NoWrap, AddressOf OnTextWrappingPropertyChanged))

    Public Sub New()
        MyBase.New()
        InitializeComponent()
    End Sub

    Private Shared Sub OnTBWSTextPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl As TextBlockWithSearch2 = CType(d, TextBlockWithSearch2)
        ctl.OnTBWSTextPropertyChanged(e)
    End Sub

    Protected Overridable Sub OnTBWSTextPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' TryCast leaves msText as Nothing when the new value is null, unlike the setter, which
        ' stores String.Empty; PropertyChanged is not raised on this path.
        msText = TryCast(e.NewValue, String)
        Me.SetTextAndSearch()
    End Sub

    Private Shared Sub OnTBWSSearchPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl As TextBlockWithSearch2 = CType(d, TextBlockWithSearch2)
        ctl.OnTBWSSearchPropertyChanged(e)
    End Sub

    Protected Overridable Sub OnTBWSSearchPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        msSearch = TryCast(e.NewValue, String)
        Me.SetTextAndSearch()
    End Sub

    Private Shared Sub OnTextWrappingPropertyChanged(d As DependencyObject, e As DependencyPropertyChangedEventArgs)
        Dim ctl As TextBlockWithSearch2 = CType(d, TextBlockWithSearch2)
        ctl.OnTextWrappingPropertyChanged(e)
    End Sub

    Protected Overridable Sub OnTextWrappingPropertyChanged(ByVal e As DependencyPropertyChangedEventArgs)
        ' Wrapping is applied to the inner TextBlock, which holds the rendered runs.
        Me.tbWS.TextWrapping = CType(e.NewValue, TextWrapping)

        Me.SetTextAndSearch()
    End Sub

#End Region

#Region "Properties"

    Public Property TBWSText() As String
        Get
            Return msText
        End Get
        Set(ByVal value As String)
            Try
                If String.IsNullOrEmpty(value) Then
                    msText = String.Empty
                Else
                    msText = value
                End If
            Catch
            End Try
            Me.SetValue(TBWSTextProperty, msText)
            Me.SetTextAndSearch()
            NotifyPropertyChanged("TBWSText")
        End Set
    End Property

    Public Property TBWSSearch() As String
        Get
            Return msSearch
        End Get
        Set(ByVal value As String)
            Try
                If String.IsNullOrEmpty(value) Then
                    msSearch = String.Empty
                Else
                    msSearch = value
                End If
            Catch
            End Try
            Me.SetValue(TBWSSearchProperty, msSearch)
            Me.SetTextAndSearch()
            NotifyPropertyChanged("TBWSSearch")
        End Set
    End Property

    Public Property TextWrapping() As TextWrapping
        Get
            Return Me.tbWS.TextWrapping
        End Get
        Set(ByVal value As TextWrapping)
            Me.tbWS.TextWrapping = value
            Me.SetTextAndSearch()
            NotifyPropertyChanged("TextWrapping")
        End Set
    End Property

#End Region

#Region "Private Functions"

    Private Sub SetTextAndSearch()

        'Remove all child inlines
        While Me.tbWS.Inlines.Count > 0
            ' Every change rebuilds the runs from scratch, so the old ones must go or the text
            ' would appear twice.
            Me.tbWS.Inlines.Remove(Me.tbWS.Inlines(0))
        End While

        'If the search string is blank then set the text block text to be the entire string
        If String.IsNullOrEmpty(msSearch) Then
            Me.tbWS.Inlines.Add(New Documents.Run(msText))
            Exit Sub
        End If

        If String.IsNullOrEmpty(msText) Then
            Me.tbWS.Inlines.Add(New Documents.Run(msText))
            Exit Sub
        End If

        'if the search string is not found in the text then add the entire string as the test ot be displayed
        If Not msText.ToLower.IndexOf(msSearch.ToLower) >= 0 Then
            Me.tbWS.Inlines.Add(New Documents.Run(msText))
            Exit Sub
        End If

        Dim sTextToProcess As String = msText
        ' Matching ignores case by lowering both strings; the highlighted pieces are cut from the
        ' original text, so its own casing is shown.
        Dim nIndex As Integer = sTextToProcess.ToLower.IndexOf(msSearch.ToLower)

        ' For example, text "Smith v smith" with search "SMITH" gives a highlighted "Smith", a
        ' plain " v " and a highlighted "smith", with no trailing run.
        While nIndex > -1

            'Add in a run of Text that not need to be highligted
            'If the index is not zero then we have found a match 
            If nIndex > 0 Then
                ' This is skipped for a match at index 0, so no empty leading run is added.
                Dim oCRHD1 As New Run(sTextToProcess.Substring(0, nIndex))
                Me.tbWS.Inlines.Add(oCRHD1)
            End If

            ' Add in a run of text that needs to be highlgted
            Dim oCRHD As New Run()
            oCRHD.Background = System.Windows.Media.Brushes.Yellow
            oCRHD.Foreground = System.Windows.Media.Brushes.Black
            oCRHD.Text = sTextToProcess.Substring(nIndex, msSearch.Length)
            Me.tbWS.Inlines.Add(oCRHD)

            ' Remove the searched term and prepare it for the next search
            sTextToProcess = sTextToProcess.Substring(nIndex + msSearch.Length)
            ' The search resumes after the whole match, so matches never overlap: text "aaa" with
            ' search "aa" gives one highlight and a plain "a".
            nIndex = sTextToProcess.ToLower.IndexOf(msSearch.ToLower)

        End While

        'Add in a run of Text that not need to be highligted
        If Not System.String.IsNullOrEmpty(sTextToProcess) Then

            ' This is reached only when text remains after the last match; a text ending in a
            ' match adds nothing here.
            Dim oCRHD As New Run(sTextToProcess)
            Me.tbWS.Inlines.Add(oCRHD)

        End If

    End Sub

#End Region

#Region "INotifyPropertyChanged Members"

    Public Event PropertyChanged(ByVal sender As Object, ByVal e As System.ComponentModel.PropertyChangedEventArgs) Implements System.ComponentModel.INotifyPropertyChanged.PropertyChanged

    Private Sub NotifyPropertyChanged(ByVal info As String)
        RaiseEvent PropertyChanged(Me, New PropertyChangedEventArgs(info))
    End Sub

#End Region

End Class
