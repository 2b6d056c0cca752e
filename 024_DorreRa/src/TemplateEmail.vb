''' <summary>
''' Holds one email template's fields: record ID, case and action codes, addresses, subject, body,
''' attachment and read-receipt switches, and priority. Every property starts as empty, zero, False
''' or normal priority, so none starts as Nothing.
''' </summary>
Public Class TemplateEmail
    Public Property RECORDID As Integer = 0
    Public Property CASECODE As String = String.Empty
    Public Property ACTIONCODE As String = String.Empty
    Public Property EMAILTO As String = String.Empty
    Public Property EMAILCC As String = String.Empty
    Public Property EMAILBCC As String = String.Empty
    Public Property SUBJECT As String = String.Empty
    Public Property INCLUDEATTACHMENTS As Boolean = False
    Public Property INCLUDEATTACHMENTSPDF As Boolean = False
    Public Property REQUESTREADRECEIPT As Boolean = False
    Public Property PRIORITY As MailOut.MailPriority = MailOut.MailPriority.Normal
    Public Property BODY As String = String.Empty
End Class
