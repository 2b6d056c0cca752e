' Shows a list of document classes as checkable filter items and turns the user's choices into an
' XML filter fragment. The constructor loads the classes for the matter only when the type is
' "Diary", and pre-selects those named in the incoming fragment. The search box narrows the
' visible list by description. On OK, HandleAccepted rebuilds the XML from the selected items. The
' Filter property then returns the same kind of fragment that the constructor accepts, so a caller
' can pass it back in later to restore the selection.
Imports System.Windows
Imports System.Windows.Controls

Public Class DocClassFilterDialog
    Implements IDialog

#Region "Properties"
    Private moDocClasses As List(Of DocClassFilterItem)
    Private moSelectedFilter As Xml.XmlDocument
    Private msType As String = String.Empty
    ''' <summary>
    ''' Returns only the DocClass elements, not the DocClasses root. It is empty when the dialog was
    ''' cancelled, when the type is not "Diary", or when no class was selected.
    ''' </summary>
    ReadOnly Property Filter As String
        Get
            If Cancelled Then Return String.Empty
            If moSelectedFilter Is Nothing Then Return String.Empty

            If msType = "Diary" Then
                Dim oDocClasses As Xml.XmlElement = moSelectedFilter.SelectSingleNode("DocClasses")
                If oDocClasses Is Nothing Then Return String.Empty
                If oDocClasses.ChildNodes Is Nothing Then Return String.Empty
                ' Accepting with nothing ticked gives an empty string, the same result as having
                ' no filter.
                If oDocClasses.SelectNodes("DocClass").Count = 0 Then Return String.Empty
                Return oDocClasses.InnerXml
            Else
                Return String.Empty
            End If
        End Get
    End Property
#End Region

#Region "IDIalog"
    Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' Starts from a new document so that classes from the incoming filter that are no longer
        ' ticked are dropped.
        moSelectedFilter = New Xml.XmlDocument
        If msType = "Diary" Then
            Dim oDocClasses As Xml.XmlElement = moSelectedFilter.CreateElement("DocClasses")
            moSelectedFilter.AppendChild(oDocClasses)
            For Each oDocClass As DocClassFilterItem In moDocClasses
                If oDocClass.Selected Then
                    Dim oElement As Xml.XmlElement = moSelectedFilter.CreateElement("DocClass")
                    oDocClasses.AppendChild(oElement)
                    Dim oAttribute As Xml.XmlAttribute = moSelectedFilter.CreateAttribute("Value")
                    oAttribute.Value = oDocClass.Code
                    oElement.Attributes.SetNamedItem(oAttribute)
                End If
            Next
        Else
            ' Makes Filter return an empty string for types other than "Diary".
            moSelectedFilter = Nothing
        End If
        Cancelled = False
        Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Cancelled = True
        Close()
    End Sub

    Public Sub KillMyTimers(ByVal bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        'not persised

    End Sub
#End Region

    Public Sub New(ByVal Type As String, ByVal Matter As String, ByVal SelectedFilter As String)
        ' This call is required by the designer.
        InitializeComponent()
        moSelectedFilter = New Xml.XmlDocument
        msType = Type
        Dim oDocClasses As List(Of DocumentClassItem)
        If Type = "Diary" Then
            oDocClasses = DocumentClassItem.GetDiaryDocClasses(Matter)
            If Not String.IsNullOrEmpty(SelectedFilter) Then
                ' Wraps the fragment in a single root so LoadXml can parse it. For example,
                ' <DocClass Value="A"/> becomes <DocClasses><DocClass Value="A"/></DocClasses>,
                ' and the item with Code "A" starts selected. A malformed fragment makes LoadXml
                ' throw out of the constructor.
                SelectedFilter = "<DocClasses>" & SelectedFilter & "</DocClasses>"
            Else
                SelectedFilter = "<DocClasses/>"
            End If
            moSelectedFilter.LoadXml(SelectedFilter)
        Else
            oDocClasses = New List(Of DocumentClassItem)
        End If
        moDocClasses = New List(Of DocClassFilterItem)
        For Each oDocClass As DocumentClassItem In oDocClasses
            Dim oDocClassFilterItem As New DocClassFilterItem
            Dim oNode As Xml.XmlElement = Nothing
            If Type = "Diary" Then
                Try
                    ' The code is put into the XPath between double quotes. If the resulting
                    ' expression is invalid, the exception is swallowed and the item is left
                    ' unselected.
                    oNode = moSelectedFilter.SelectSingleNode("DocClasses/DocClass[@Value=" & Chr(34) & oDocClass.Code & Chr(34) & "]")
                Catch : End Try
                If oNode Is Nothing Then
                    oDocClassFilterItem.Selected = False
                Else
                    oDocClassFilterItem.Selected = True
                End If
            Else
                oDocClassFilterItem.Selected = False
            End If
            oDocClassFilterItem.Code = oDocClass.Code
            oDocClassFilterItem.Description = oDocClass.Description
            moDocClasses.Add(oDocClassFilterItem)
        Next

        ' Holds the complete list that HandleAccepted reads later.
        lvItems.ItemsSource = moDocClasses

        dcLoad.DoLoaded(Me)
    End Sub

    ''' <summary>
    ''' Matches descriptions without regard to case. The filtered list holds the same item objects,
    ''' so ticks made while filtering still reach HandleAccepted.
    ''' </summary>
    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        If String.IsNullOrEmpty(txtSearch.Text) Then
            lvItems.ItemsSource = moDocClasses
        End If

        Dim oFiltered As New List(Of DocClassFilterItem)
        For Each oDocClass As DocClassFilterItem In moDocClasses
            If oDocClass.Description.ToLower.IndexOf(txtSearch.Text.ToLower) > -1 Then
                oFiltered.Add(oDocClass)
            End If
        Next

        lvItems.ItemsSource = oFiltered
    End Sub

#Region " Click Handlers "
    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.HandleCancel()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.HandleAccepted()
    End Sub

#End Region
End Class
