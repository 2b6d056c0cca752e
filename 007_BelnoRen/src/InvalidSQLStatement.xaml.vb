' Lets the user page through field name and SQL statement pairs read from the first table of a
' dataset. The constructor loads every row, then sets the title, shows the first pair and the
' count; Next steps an index that wraps back to the first pair.
Imports System.Windows

Public Class oInvalidSQLField

    Public Property FieldName As String

    Public Property SQLStatement As String

End Class
Public Class InvalidSQLStatement

    Private moFields As New List(Of BelnoRen.oInvalidSQLField)
    Private nCurrentField As Integer = 0
    ''' <summary>
    ''' A Nothing dataset leaves the list empty, so the text boxes stay blank and the count shows 0.
    ''' </summary>
    Public Sub New(ByVal sPrefix As String, ByVal oDS As DataSet)
        If oDS IsNot Nothing Then
            For Each oRow As Object In oDS.Tables(0).Rows
                Dim oSQL As New BelnoRen.oInvalidSQLField
                oSQL.FieldName = oRow.item("FIELDNAME")
                oSQL.SQLStatement = oRow.item("SQLSTATEMENT")
                moFields.Add(oSQL)
            Next
        End If

        InitializeComponent()
        ' Each "%01" in the window title becomes the prefix.
        Dim sTitle As String = Me.Title.Replace("%01", sPrefix)
        Me.Title = sTitle

        Me.rFieldPrefix.Text = sPrefix
        If moFields.Count > 0 Then
            Me.tbFieldName.Text = moFields.Item(0).FieldName
            Me.tbSQLStatement.Text = moFields.Item(0).SQLStatement
        End If
        Me.rNumFields.Text = moFields.Count.ToString

    End Sub
    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        ' Closes the window that hosts this element.
        Dim moWin As Window = Windows.Window.GetWindow(Me)
        moWin.Close()
    End Sub

    Private Sub btnNext_Click(sender As Object, e As RoutedEventArgs) Handles btnNext.Click
        ' With three fields, index 2 shows a message and wraps to 0; with none, Count - 1 is -1,
        ' so the Else branch resets to 0.
        If nCurrentField < moFields.Count - 1 Then
            nCurrentField = nCurrentField + 1
        ElseIf nCurrentField = moFields.Count - 1 Then
            MsgBox("No further fields. Showing First Field again.", MsgBoxStyle.Information, "All fields were shown")
            nCurrentField = 0
        Else
            nCurrentField = 0
        End If

        ' Skips the empty list, where index 0 is out of range.
        If nCurrentField < moFields.Count Then
            Me.tbFieldName.Text = moFields.Item(nCurrentField).FieldName
            Me.tbSQLStatement.Text = moFields.Item(nCurrentField).SQLStatement
        End If

    End Sub
End Class
