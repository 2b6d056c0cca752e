Imports System.Windows
Imports System.Windows.Controls

''' <summary>
''' The time-of-day field of the alarm dialogs (local:MyTimeEntry): the time typed as hh:mm, held as
''' ValueInMinutes, the minutes since midnight (14:30 is 870). Text that is not a time puts back the
''' last value when the field is left.
''' </summary>
Public Class MyTimeEntry
    Inherits UserControl

    Private ReadOnly tbTime As New TextBox With {.VerticalContentAlignment = VerticalAlignment.Center}
    Private mnValueInMinutes As Integer

    Public Sub New()
        Content = tbTime
        AddHandler tbTime.LostFocus, AddressOf tbTime_LostFocus
        ShowValue()
    End Sub

    ''' <summary>Minutes since midnight, from 0 to 1439.</summary>
    Public Property ValueInMinutes As Integer
        Get
            Return mnValueInMinutes
        End Get
        Set(ByVal value As Integer)
            mnValueInMinutes = Math.Max(0, Math.Min(value, 24 * 60 - 1))
            ShowValue()
        End Set
    End Property

    Public Property IsReadOnly As Boolean
        Get
            Return tbTime.IsReadOnly
        End Get
        Set(ByVal value As Boolean)
            tbTime.IsReadOnly = value
        End Set
    End Property

    Private Sub ShowValue()
        tbTime.Text = String.Format("{0:00}:{1:00}", mnValueInMinutes \ 60, mnValueInMinutes Mod 60)
    End Sub

    Private Sub tbTime_LostFocus(ByVal sender As Object, ByVal e As RoutedEventArgs)
        Dim tsValue As TimeSpan
        If TimeSpan.TryParse(tbTime.Text.Trim, tsValue) AndAlso tsValue >= TimeSpan.Zero AndAlso tsValue.TotalMinutes < 24 * 60 Then
            ValueInMinutes = CInt(Math.Floor(tsValue.TotalMinutes))
        Else
            ShowValue()
        End If
    End Sub

End Class
