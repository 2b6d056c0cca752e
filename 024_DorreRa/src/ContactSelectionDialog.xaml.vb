Imports System.Windows

''' <summary>
''' Picks one client contact of the logged-on handler's contacts (SelectContacts), searched by the text
''' typed (MaintainMarkTimeasBilledClient, MaintainContactCrossRef, MaintainOfficersEntry, ChequeRequest).
''' </summary>
Partial Public Class ContactSelectionDialog
    Inherits Window
    Implements IDisposable

    Public Property Cancelled As Boolean = True
    Public Property SelectedContact As ContactInfo

    ''' <param name="bMultiSelect">Lets more than one contact be selected; SelectedContact is the first.</param>
    Public Sub New(ByVal bMultiSelect As Boolean)
        InitializeComponent()
        If bMultiSelect Then lvContacts.SelectionMode = Controls.SelectionMode.Extended
        LoadContacts()
    End Sub

    Private Sub LoadContacts()
        lvContacts.ItemsSource = ContactInfo.ContactsForHandler(CurrentUser.msCurrentHandler, "Name", "", txtSearch.Text.Trim)
    End Sub

    Private Sub btnSearch_Click(sender As Object, e As RoutedEventArgs)
        LoadContacts()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs)
        SelectedContact = TryCast(lvContacts.SelectedItem, ContactInfo)
        If SelectedContact Is Nothing Then Exit Sub
        Cancelled = False
        Close()
    End Sub

    Public Sub Dispose() Implements IDisposable.Dispose
        lvContacts.ItemsSource = Nothing
    End Sub

End Class
