' A WPF dialog that lists database entries read from the caller-supplied XmlDocument and lets the
' user pick one, ask for a new database, or remove an entry. Selecting a row rewrites the
' "default" attributes in that same XmlDocument, so the caller sees the choice through the
' document. The caller sets oDatabases and PromptAgain before showing the dialog. After it closes,
' the caller reads PromptAgain, NewDatabase and NewDatabaseName.
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input
Imports System.Xml

Public Class PromptForDatabase

    Public Property SelectedServer As String
    Public Property SelectedDatabase As String

    Public Property oDatabases As XmlDocument

    Public Property PromptAgain As Boolean = True
    Public Property NewDatabase As Boolean = False
    Public Property NewDatabaseName As String = String.Empty

    Private Sub PromptForDatabase_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Application.DisableMaximizeButton(Me)
        Application.DisableMinimizeButton(Me)

        LoadDBEntries()

        Me.cbDoNotPrompt.IsChecked = Not Me.PromptAgain

        AddHandler Me.SizeChanged, AddressOf Me.PromptForDatabase_SizeChanged
        AddHandler Me.lvDatabases.SelectionChanged, AddressOf Me.lvDatabases_SelectionChanged
    End Sub

    ''' <summary>
    ''' Builds the list with entries marked default="True" first, then those marked exactly "False".
    ''' An entry with any other default value is left out, and no entry is added twice.
    ''' </summary>
    Private Sub LoadDBEntries()
        Dim oDBEntries As New List(Of DBEntry)

        If Me.oDatabases IsNot Nothing Then
            Dim oDBEntry As DBEntry

            Dim oDatabasesNode As XmlElement = Me.oDatabases.SelectSingleNode("Databases")

            Dim oServerAttribute As XmlAttribute
            For Each oDefaultEntry As XmlElement In oDatabasesNode.SelectNodes("database[@default=""True""]")

                oDBEntry = New DBEntry
                oDBEntry.IsDefault = True
                oServerAttribute = oDefaultEntry.Attributes.GetNamedItem("server")
                oDBEntry.Server = oServerAttribute.Value
                oServerAttribute = oDefaultEntry.Attributes.GetNamedItem("database")
                oDBEntry.Database = oServerAttribute.Value
                oServerAttribute = oDefaultEntry.Attributes.GetNamedItem("displayname")
                oDBEntry.DisplayName = oServerAttribute.Value
                oDBEntry.XMLNode = oDefaultEntry

                oDBEntries.Add(oDBEntry)
            Next

            For Each oNode As XmlElement In oDatabasesNode.SelectNodes("database")
                oServerAttribute = oNode.Attributes.GetNamedItem("default")
                If oServerAttribute.Value = "False" Then
                    oDBEntry = New DBEntry
                    oDBEntry.IsDefault = False
                    oServerAttribute = oNode.Attributes.GetNamedItem("server")
                    oDBEntry.Server = oServerAttribute.Value
                    oServerAttribute = oNode.Attributes.GetNamedItem("database")
                    oDBEntry.Database = oServerAttribute.Value
                    oServerAttribute = oNode.Attributes.GetNamedItem("displayname")
                    oDBEntry.DisplayName = oServerAttribute.Value
                    oDBEntry.XMLNode = oNode

                    oDBEntries.Add(oDBEntry)
                End If
            Next

            Me.lvDatabases.ItemsSource = oDBEntries
            ' Selecting the first row puts a default entry at the top. On the first load this
            ' happens before the SelectionChanged handler is attached, so the XML is not rewritten
            ' yet.
            Me.lvDatabases.SelectedIndex = 0
        End If
    End Sub

    Private Sub PromptForDatabase_SizeChanged(sender As Object, e As SizeChangedEventArgs)
        ' Keeps the name column 26 units narrower than the window, so it fills the remaining
        ' width.
        Me.gcDBName.Width = Me.ActualWidth - 26
    End Sub

    Private Sub lvDatabases_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvDatabases.MouseDoubleClick
        Dim oDBEntry As DBEntry = Nothing
        Try
            ' Late-bound access: a double-click on a header or empty space has no DBEntry context,
            ' or throws, so it is ignored.
            oDBEntry = TryCast(e.OriginalSource.DataContext, DBEntry)
        Catch

        End Try
        If oDBEntry IsNot Nothing Then
            ProcessSelection()
        End If
    End Sub

    ''' <summary>
    ''' Makes the selected row the only default in the XML. For three entries where the second is
    ''' chosen, the values become False, True, False. The change stays in the document even if the
    ''' dialog is then dismissed without OK.
    ''' </summary>
    Private Sub lvDatabases_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        Dim oDBEntry As DBEntry = Nothing
        Try
            oDBEntry = TryCast(Me.lvDatabases.SelectedItem, DBEntry)
        Catch

        End Try

        If oDBEntry IsNot Nothing Then
            Dim oDBEntries As List(Of DBEntry) = Nothing
            Try
                oDBEntries = TryCast(Me.lvDatabases.ItemsSource, List(Of DBEntry))
            Catch

            End Try
            If oDBEntries IsNot Nothing Then
                For Each oItem As DBEntry In oDBEntries
                    oItem.IsDefault = False
                    DirectCast(oItem.XMLNode.Attributes.GetNamedItem("default"), XmlAttribute).Value = "False"
                Next
            End If
            oDBEntry.IsDefault = True
            CType(oDBEntry.XMLNode.Attributes.GetNamedItem("default"), XmlAttribute).Value = "True"
        End If
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ProcessSelection()
    End Sub

    Private Sub ProcessSelection()
        ' Accepts only when exactly one row is selected.
        If Me.lvDatabases IsNot Nothing AndAlso Me.lvDatabases.SelectedItems IsNot Nothing AndAlso Me.lvDatabases.SelectedItems.Count = 1 Then
            CloseWithSuccess()
        End If
    End Sub

    Private Sub btnNewDatabase_Click(sender As Object, e As RoutedEventArgs) Handles btnNewDatabase.Click
        ' The name entered here is returned to the caller through NewDatabaseName rather than
        ' added to the list.
        Dim oSelectDB As New NewDatabaseName
        oSelectDB.Owner = Window.GetWindow(Me)
        Dim oResult As Boolean? = oSelectDB.ShowDialog
        ' A Nothing result is treated the same as True.
        If oResult Is Nothing OrElse oResult = True Then
            Me.NewDatabaseName = oSelectDB.DatabaseName
            oSelectDB = Nothing

            For Each oNode As XmlElement In Me.oDatabases.SelectNodes("Databases/database")
                ' Clears every default so that no existing entry stays chosen alongside the new
                ' database.
                DirectCast(oNode.Attributes.GetNamedItem("default"), XmlAttribute).Value = "False"
            Next

            Me.NewDatabase = True
            ' Unchecking forces PromptAgain to True in CloseWithSuccess, so the user is prompted
            ' again next time.
            Me.cbDoNotPrompt.IsChecked = False
            CloseWithSuccess()
        End If
    End Sub

    Private Sub CloseWithSuccess()
        ' IsChecked is a nullable Boolean, so an indeterminate state counts as unchecked.
        If cbDoNotPrompt.IsChecked = True Then
            Me.PromptAgain = False
        Else
            Me.PromptAgain = True
        End If

        Me.DialogResult = True
        Me.Close()
    End Sub

    Private Sub mnuDelete_Click(sender As Object, e As RoutedEventArgs) Handles mnuDelete.Click
        If Me.lvDatabases IsNot Nothing AndAlso Me.lvDatabases.SelectedItems IsNot Nothing AndAlso Me.lvDatabases.SelectedItems.Count = 1 Then
            Dim oDBEntry As DBEntry = Nothing
            Try
                oDBEntry = TryCast(Me.lvDatabases.SelectedItem, DBEntry)
            Catch

            End Try
            If oDBEntry IsNot Nothing Then
                ' Any answer other than No goes ahead with the removal.
                If MsgBox("Are you sure you want to remove database """ & oDBEntry.DisplayName & """ from the list?", vbYesNo + vbQuestion, "About to remove database entry") <> MsgBoxResult.No Then
                    ' Removes the entry from the source XmlDocument itself. Reloading resets the
                    ' selection to the first row, which now fires SelectionChanged and makes that
                    ' row the default.
                    DirectCast(oDBEntry.XMLNode.ParentNode, XmlElement).RemoveChild(oDBEntry.XMLNode)
                    LoadDBEntries()
                End If
            End If
        End If
    End Sub

End Class

''' <summary>
''' A row of the list that keeps its source XmlElement, so that selection and deletion can change
''' the document directly.
''' </summary>
Public Class DBEntry
    Public Property DisplayName As String
    Public Property Server As String
    Public Property Database As String
    Public Property IsDefault As Boolean
    Public Property XMLNode As XmlElement
End Class
