''' <summary>
''' Shows a matter's precedents with tick boxes and returns the ticked ones as an XML filter
''' fragment, and only the "Diary" type does any real work. The constructor loads the matter's
''' precedents through PrecedentFilterItem.GetDiaryPrecedents. It ticks each one whose Code matches
''' a Value attribute in the incoming fragment, then binds the list to lvItems. The search box
''' rebinds subsets of that same list. On OK, HandleAccepted rebuilds moSelectedFilter from the
''' ticks, and Filter returns its Name elements in the same shape the constructor accepts, so the
''' result can be passed back in next time.
''' </summary>
Public Class PrecedentFilterDialog : Implements IDialog

#Region "Variables"
    ''' <summary>
    ''' Full list of items. Search results hold these same objects, so ticks made in a filtered view
    ''' stay on them.
    ''' </summary>
    Private moPrecedents As List(Of PrecedentFilterItem)
    Private moSelectedFilter As Xml.XmlDocument
    ''' <summary>
    ''' Only "Diary" enables loading, building and returning a filter; any other value leaves the
    ''' list empty.
    ''' </summary>
    Private msType As String = String.Empty
#End Region

#Region "Properties"

#Region "IDialog Properties"
    Public ReadOnly Property Filter As String
        Get
            ' Checked first because after a cancel moSelectedFilter still holds the filter loaded
            ' in the constructor.
            If Me.Cancelled = True Then
                Return String.Empty
            End If
            If moSelectedFilter Is Nothing Then Return String.Empty

            If msType = "Diary" Then
                Dim oSelected As Xml.XmlElement = moSelectedFilter.SelectSingleNode("Names")

                If oSelected Is Nothing Then Return String.Empty
                If oSelected.ChildNodes Is Nothing Then Return String.Empty
                If oSelected.SelectNodes("Name").Count = 0 Then Return String.Empty

                ' Returns the Name elements without the Names wrapper. For example, ticked codes A
                ' and B give <Name Value="A" /><Name Value="B" />.
                Return oSelected.InnerXml
            Else
                Return String.Empty
            End If

        End Get
    End Property

    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
    Public Sub HandleAccepted() Implements IDialog.HandleAccepted
        ' Starts from a new document, so only current ticks count. Codes in the incoming filter
        ' that are not among this matter's precedents are dropped.
        moSelectedFilter = New Xml.XmlDocument
        If msType = "Diary" Then
            Dim oRoot As Xml.XmlElement = moSelectedFilter.CreateElement("Names")
            moSelectedFilter.AppendChild(oRoot)

            ' Walks the full list rather than the displayed one, so ticked items hidden by the
            ' search are still included.
            For Each pf As PrecedentFilterItem In moPrecedents
                If pf.Selected Then
                    Dim [oF] As Xml.XmlElement = moSelectedFilter.CreateElement("Name")
                    oRoot.AppendChild([oF])
                    Dim att As Xml.XmlAttribute = moSelectedFilter.CreateAttribute("Value")
                    att.Value = pf.Code
                    [oF].Attributes.SetNamedItem(att)
                End If
            Next
        Else
            moSelectedFilter = Nothing
        End If

        Me.Cancelled = False
        Me.Close()
    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub

#End Region


#End Region

#Region "Constructor"
    Public Sub New(ByVal Type As String, ByVal Matter As String, ByVal SelectedFilter As String)
        MyBase.New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.
        moSelectedFilter = New Xml.XmlDocument

        msType = Type
        Dim rawPrecedents As List(Of PrecedentFilterItem)
        If Type = "Diary" Then
            rawPrecedents = PrecedentFilterItem.GetDiaryPrecedents(Matter)
            ' Wrapping gives LoadXml a single root element; empty input becomes an empty Names
            ' root.
            If Not String.IsNullOrEmpty(SelectedFilter) Then
                SelectedFilter = "<Names>" & SelectedFilter & "</Names>"
            Else
                SelectedFilter = "<Names/>"
            End If
            moSelectedFilter.LoadXml(SelectedFilter)
        Else
            rawPrecedents = New List(Of PrecedentFilterItem)
        End If

        moPrecedents = New List(Of PrecedentFilterItem)
        For Each itm In rawPrecedents
            ' Builds new items, so tick state belongs to this dialog and not to the loaded list.
            Dim pf As PrecedentFilterItem = New PrecedentFilterItem

            Dim oSelected As Xml.XmlElement = Nothing
            If Type = "Diary" Then
                Try
                    ' Linear match on the Value attribute; the first match wins, so duplicate
                    ' codes in the filter still tick the item once.
                    For Each oName As Xml.XmlElement In moSelectedFilter.SelectNodes("Names/Name")
                        If oName.GetAttribute("Value") = itm.Code Then
                            oSelected = oName
                            Exit For
                        End If
                    Next
                Catch
                End Try
                If oSelected Is Nothing Then
                    pf.Selected = False
                Else
                    pf.Selected = True
                End If
            Else
                pf.Selected = False
            End If

            pf.Code = itm.Code
            pf.Precedent = itm.Precedent
            moPrecedents.Add(pf)
        Next

        'Set itemsSource
        lvItems.ItemsSource = moPrecedents

        dcLoad.DoLoaded(Me)
    End Sub
#End Region

#Region "Handlers"

    Private Sub txtSearch_TextChanged(ByVal sender As Object, ByVal e As System.Windows.Controls.TextChangedEventArgs) Handles txtSearch.TextChanged
        ' The loop below still runs for empty text: IndexOf of an empty string is 0, so every item
        ' matches and a copy of the full list is bound.
        If String.IsNullOrEmpty(txtSearch.Text) Then
            lvItems.ItemsSource = moPrecedents
        End If

        Dim ps As New List(Of PrecedentFilterItem)
        For Each p As PrecedentFilterItem In moPrecedents
            ' Case-insensitive substring match, so "lea" matches "Lease".
            If p.Precedent.ToLower.IndexOf(txtSearch.Text.ToLower) > -1 Then
                ps.Add(p)
            End If
        Next

        lvItems.ItemsSource = ps
    End Sub

    Private Sub btnCancel_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnCancel.Click
        Me.HandleCancel()
    End Sub

    Private Sub btnOk_Click(sender As System.Object, e As System.Windows.RoutedEventArgs) Handles btnOk.Click
        Me.HandleAccepted()
    End Sub

#End Region


End Class

#Region "Class PrecedentFilterItem"
Public Class PrecedentFilterItem
    Public Property Selected As Boolean
    Public Property Code As String
    Public Property Precedent As String

    Public Shared Function GetDiaryPrecedents(sMatterCode As String) As List(Of PrecedentFilterItem)
        Dim pfs As New List(Of PrecedentFilterItem)

        Dim oResults As DataSet = Nothing
        Dim oSqlParams(0) As OleDb.OleDbParameter
        ' The matter code goes in as a 20-character VarChar parameter; the SQL text is looked up
        ' by key through ResCode.
        oSqlParams(0) = New OleDb.OleDbParameter("Matter", OleDb.OleDbType.VarChar, 20)
        oSqlParams(0).Value = sMatterCode

        Try
            oResults = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetDiaryPrecedents"), oSqlParams, True)
        Catch
            ' A failed query gives an empty list, so the dialog shows no items rather than raising
            ' an error.
            Return pfs
        End Try
        If oResults Is Nothing Then Return pfs

        If oResults.Tables IsNot Nothing AndAlso oResults.Tables.Count > 0 Then
            If oResults.Tables(0).Rows IsNot Nothing AndAlso oResults.Tables(0).Rows.Count > 0 Then
                For Each row As DataRow In oResults.Tables(0).Rows
                    Dim pf As New PrecedentFilterItem
                    ' ToString turns a DBNull column into an empty string, so null codes or names
                    ' do not throw.
                    pf.Code = row("CODE").ToString
                    pf.Precedent = row("Precedent").ToString
                    pfs.Add(pf)
                Next
            End If
        End If

        Try
            oResults.Dispose()
        Catch
        End Try

        oResults = Nothing

        Return pfs
    End Function
End Class
#End Region
