' Turns the contacts of one case, as returned by the ListCaseContacts procedure, into a list of
' associate email records. Only rows with both a code and an email address are kept. The data set
' is disposed before returning, and every failure or empty result gives an empty list rather than
' Nothing.
Imports System.Data
Imports System.Collections.Generic

Public Class CaseAssociateEmail
    Public Property Code As String
    Public Property Name As String
    Public Property Company As String
    Public Property Email As String
    Public Property NameCode As String
    Public Property CaseCode As String
    Public Property Type As String
    Public Property TypeDesc As String
    Public Property NameComp As String

    ''' <summary>
    ''' Every field starts as String.Empty, so a column that is DBNull in the row leaves an empty
    ''' string instead of Nothing.
    ''' </summary>
    Public Sub New()
        Me.Code = String.Empty
        Me.Name = String.Empty
        Me.Company = String.Empty
        Me.Email = String.Empty
        Me.NameCode = String.Empty
        Me.CaseCode = String.Empty
        Me.Type = String.Empty
        Me.TypeDesc = String.Empty
        Me.NameComp = String.Empty
    End Sub

    Public Shared Function GetCaseAssociateEmails(ByVal sCaseCode As String) As List(Of CaseAssociateEmail)
        Dim oCaseAssociateEmails As New List(Of CaseAssociateEmail)
        Dim oDS As DataSet = Nothing
        Dim oDT As DataTable = Nothing
        Dim oDR As DataRow = Nothing
        Try
            ' Any exception from the database call is swallowed and reported as an empty list, so
            ' callers cannot tell a failure from a case without contacts.
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("ListCaseContacts", sCaseCode)
        Catch
            Return oCaseAssociateEmails
        End Try
        If oDS Is Nothing Then
            Return oCaseAssociateEmails
        End If
        If oDS.Tables Is Nothing Then
            ' Errors from Dispose are ignored, and each early exit below disposes the same way
            ' before returning the empty list.
            Try
                oDS.Dispose()
            Catch

            End Try
            oDS = Nothing
            Return oCaseAssociateEmails
        End If
        If oDS.Tables.Count = 0 Then
            Try
                oDS.Dispose()
            Catch

            End Try
            oDS = Nothing
            Return oCaseAssociateEmails
        End If
        If oDS.Tables(0).Rows Is Nothing Then
            Try
                oDS.Dispose()
            Catch

            End Try
            oDS = Nothing
            Return oCaseAssociateEmails
        End If
        If oDS.Tables(0).Rows.Count = 0 Then
            Try
                oDS.Dispose()
            Catch

            End Try
            oDS = Nothing
            Return oCaseAssociateEmails
        End If
        oDT = oDS.Tables(0)
        ' A row is added only when CODE and EMAIL are both non-null and non-empty; the other
        ' columns are optional. For example, a row with CODE "A1" and EMAIL DBNull is skipped
        ' entirely.
        For Each oDR In oDT.Rows
            Dim oCaseAssociateEmail As New CaseAssociateEmail()
            If Not IsDBNull(oDR("CODE")) Then
                oCaseAssociateEmail.Code = oDR("CODE")
                If Not String.IsNullOrEmpty(oCaseAssociateEmail.Code) Then
                    If Not IsDBNull(oDR("EMAIL")) Then
                        oCaseAssociateEmail.Email = oDR("EMAIL")
                        If Not String.IsNullOrEmpty(oCaseAssociateEmail.Email) Then
                            If Not IsDBNull(oDR("NAME")) Then oCaseAssociateEmail.Name = oDR("NAME")
                            If Not IsDBNull(oDR("COMPANY")) Then oCaseAssociateEmail.Company = oDR("COMPANY")
                            If Not IsDBNull(oDR("NAMECODE")) Then oCaseAssociateEmail.NameCode = oDR("NAMECODE")
                            If Not IsDBNull(oDR("CASECODE")) Then oCaseAssociateEmail.CaseCode = oDR("CASECODE")
                            If Not IsDBNull(oDR("TYPE")) Then oCaseAssociateEmail.Type = oDR("TYPE")
                            If Not IsDBNull(oDR("TYPEDESC")) Then oCaseAssociateEmail.TypeDesc = oDR("TYPEDESC")
                            If Not IsDBNull(oDR("NAMECOMP")) Then oCaseAssociateEmail.NameComp = oDR("NAMECOMP")

                            oCaseAssociateEmails.Add(oCaseAssociateEmail)
                        End If
                    End If
                End If
            End If
        Next
        oDT = Nothing
        ' Releases the data set once every row has been copied into plain objects that hold only
        ' strings.
        Try
            oDS.Dispose()
        Catch

        End Try
        oDS = Nothing
        Return oCaseAssociateEmails
    End Function
End Class
