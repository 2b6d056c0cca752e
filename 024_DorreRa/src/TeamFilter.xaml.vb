' A WPF dialog that lets the user tick teams to filter by. It starts from a filter fragment passed
' in and returns the ticked team codes as an XML fragment. The constructor wraps the incoming
' fragment in a TMCodes root and loads the teams for the matter. It marks a team selected when a
' TMCode element with a matching Value attribute exists. On OK, HandleAccepted rebuilds the
' document from the ticked items, and Filter then reads it; only the "Diary" type ever yields a
' non-empty filter.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Xml

''' <summary>
''' Interaction logic for TeamFilter.xaml
''' </summary>
Partial Public Class TeamFilterDialog
    Implements IDialog
    Private moTeams As List(Of TeamFilterItem)
    Private moSelectedFilter As XmlDocument
    Private msType As String = String.Empty

    ''' <summary>
    ''' Returns the inner XML of TMCodes, a run of TMCode elements without the root. This is the
    ''' same form the constructor accepts as SelectedFilter, so the value can be passed back in. It
    ''' is empty when the dialog was cancelled, when nothing was accepted, when no TMCode was
    ''' ticked, or for non-Diary types.
    ''' </summary>
    Public ReadOnly Property Filter() As String
        Get
            If Me.Cancelled Then Return String.Empty

            If moSelectedFilter Is Nothing Then Return String.Empty

            If msType = "Diary" Then
                Dim xeTMCodes As XmlElement = moSelectedFilter.SelectSingleNode("TMCodes")
                If xeTMCodes Is Nothing Then Return String.Empty
                If xeTMCodes.ChildNodes Is Nothing Then Return String.Empty
                If xeTMCodes.SelectNodes("TMCode").Count = 0 Then Return String.Empty
                Return xeTMCodes.InnerXml
            Else
                Return String.Empty
            End If
        End Get
    End Property

    Public Sub AfterLoad() Implements IDialog.AfterLoad
    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled

    ''' <summary>
    ''' Replaces the loaded document entirely, so the result reflects only the current ticks. It
    ''' walks moTeams rather than the filtered view, so ticked teams hidden by the search box are
    ''' still included.
    ''' </summary>
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' Build filter
        moSelectedFilter = New XmlDocument
        If msType = "Diary" Then
            Dim xeTMCodes As XmlElement = moSelectedFilter.CreateElement("TMCodes")
            moSelectedFilter.AppendChild(xeTMCodes)
            For Each filterItem As TeamFilterItem In moTeams
                If filterItem.Selected Then
                    Dim xeTMCode As XmlElement = moSelectedFilter.CreateElement("TMCode")
                    xeTMCodes.AppendChild(xeTMCode)
                    Dim xaValue As XmlAttribute = moSelectedFilter.CreateAttribute("Value")
                    xaValue.Value = filterItem.Code
                    xeTMCode.Attributes.SetNamedItem(xaValue)
                End If
            Next
        Else
            ' Non-Diary types keep no document, which Filter reports as an empty string.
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
        ' not Needed
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        ' Not needed currently
    End Sub

    Public Sub New(ByVal Type As String, ByVal Matter As String, ByVal SelectedFilter As String)
        MyBase.New()
        'This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        moSelectedFilter = New XmlDocument
        ' Get the list of teams
        Dim loItems As List(Of HandlerListItem)
        msType = Type
        If Type = "Diary" Then
            loItems = HandlerListItem.GetDiaryTeams(Matter)
            ' Load the passed in selected values into the filter
            If Not String.IsNullOrEmpty(SelectedFilter) Then
                ' The incoming value is a fragment of sibling TMCode elements, and wrapping it
                ' gives LoadXml a single root. Malformed input makes LoadXml throw here, before
                ' any teams are listed.
                SelectedFilter = "<TMCodes>" & SelectedFilter & "</TMCodes>"
            Else
                SelectedFilter = "<TMCodes/>"
            End If
            moSelectedFilter.LoadXml(SelectedFilter)
        Else
            loItems = New List(Of HandlerListItem)
        End If
        ' Now loop through teams - add selected/unselected tickboxes
        moTeams = New List(Of TeamFilterItem)
        For Each loItem As HandlerListItem In loItems
            Dim oTeam As New TeamFilterItem
            Dim oTM As XmlElement = Nothing
            If Type = "Diary" Then
                Try
                    ' The code is spliced into the query inside double quotes, so code ABC gives
                    ' TMCodes/TMCode[@Value="ABC"]. If the query cannot be evaluated, the
                    ' exception is swallowed and the team stays unselected.
                    oTM = moSelectedFilter.SelectSingleNode("TMCodes/TMCode[@Value=""" & loItem.Code & """]")
                Catch
                End Try
                If oTM Is Nothing Then
                    oTeam.Selected = False
                Else
                    oTeam.Selected = True
                End If
            Else
                oTeam.Selected = False
            End If
            oTeam.Code = loItem.Code
            oTeam.Name = loItem.Name
            moTeams.Add(oTeam)
        Next
        ' Binds the full list first; the search box later swaps in filtered lists that hold the
        ' same item objects.
        lvItems.ItemsSource = moTeams

        dcLoad.DoLoaded(Me)
    End Sub

    Private Sub txtSearch_TextChanged(sender As Object, e As TextChangedEventArgs) Handles txtSearch.TextChanged
        ' The loop below still runs after this line. An empty search matches every name because
        ' IndexOf of an empty string is 0, so the view ends up with all teams in a new list.
        If String.IsNullOrEmpty(txtSearch.Text) Then lvItems.ItemsSource = moTeams
        Dim loFilteredTeams As New List(Of TeamFilterItem)
        For Each loTeam As TeamFilterItem In moTeams
            ' Case-insensitive substring match made by lowercasing both sides, so "fam" matches
            ' "Family Team".
            If loTeam.Name.ToLower.IndexOf(txtSearch.Text.ToLower) > -1 Then
                loFilteredTeams.Add(loTeam)
            End If
        Next
        lvItems.ItemsSource = loFilteredTeams
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.HandleCancel()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.HandleAccepted()
    End Sub
End Class

''' <summary>
''' Row model for the list: Code is written into the filter XML, Name is shown and searched, and
''' Selected holds the tick state.
''' </summary>
Public Class TeamFilterItem
    Public Property Selected As Boolean
    Public Property Code As String
    Public Property Name As String
End Class
