' A numeric input field whose inner text box takes both its input mask and its display format from
' NumberFormat, and which selects all of its displayed text shortly after it gains keyboard focus.
' The focus handler starts a short timer, the timer's tick does the selection and sets mbInFocus,
' and LostFocus clears mbInFocus so the next focus selects again.
Imports System.Windows
Imports System.Windows.Input

Public Class NumberField

    Private msFormat As String = ""
    Public Property NumberFormat As String
        Get
            Return msFormat
        End Get
        Set(value As String)
            msFormat = value
            ' Any error from applying the format to tbText is swallowed, and msFormat keeps the
            ' new value either way.
            Try
                tbText.Mask = msFormat
                tbText.DisplayFormatString = msFormat
            Catch
            End Try
        End Set
    End Property

    Private mbInFocus As Boolean = False

    Private WithEvents dtFocus As Forms.Timer
    Private mbGotFocus As Boolean = False
    Private Sub tbText_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs) Handles tbText.GotKeyboardFocus
        If Not (mbInFocus) Then
            If dtFocus IsNot Nothing Then
                dtFocus.Stop()
                dtFocus = Nothing
            End If
            ' Any earlier timer is dropped first, so repeated focus events leave one pending
            ' selection. The selection itself runs on a later tick, after this handler has
            ' returned.
            dtFocus = New Forms.Timer()
            dtFocus.Interval = 10
            dtFocus.Start()
        End If
    End Sub

    Private Sub tbText_LostFocus(sender As Object, e As RoutedEventArgs) Handles tbText.LostFocus
        mbInFocus = False
    End Sub

    Private Sub dtFocus_Tick(sender As Object, e As EventArgs) Handles dtFocus.Tick
        dtFocus.Stop()
        dtFocus = Nothing
        If Not (mbInFocus) Then
            mbInFocus = True
            tbText.SelectionStart = 0
            tbText.SelectionLength = tbText.DisplayText.Length
        End If
    End Sub
End Class
