' Saves a control's layout for the current handler and this window, with any grid filter text
' blanked first. SaveLayout has the control write its layout to a memory stream, reads that back
' as text, and passes it to ClearFilterFromData. That function then hands back the XML with the
' filter value emptied. The result goes to the SaveHandlerControlSettings procedure, and any error
' is logged instead of raised.
Imports System.ComponentModel
Imports System.IO
Imports System.Xml
Imports EvlavelData

Partial Public Class BillingGuideWindow
    Inherits System.Windows.Window
    Implements IDialog, INotifyPropertyChanged

    ''' <summary>
    ''' oControl is late-bound, so SaveLayoutToStream and Name are resolved at run time.
    ''' </summary>
    Private Sub SaveLayout(ByRef oControl As Object)
        Try
            Dim sData As String = Nothing
            Dim mStream As New MemoryStream
            oControl.SaveLayoutToStream(mStream)
            ' Writing leaves the stream at its end, so without rewinding, ReadToEnd would return
            ' empty text and nothing would be saved.
            mStream.Position = 0
            Dim sr As New StreamReader(mStream)
            sData = sr.ReadToEnd
            mStream.Dispose()
            sr.Dispose()

            sData = ClearFilterFromData(sData)

            ' Empty layout text is never stored.
            If Not String.IsNullOrEmpty(sData) Then
                Call DBCode.ExecuteNonQueryStayConnected(
                "SaveHandlerControlSettings",
                New String() {CurrentUser.msCurrentHandler, CStr(oControl.Name), Me.Name, sData})
            End If
        Catch ex As Exception
            Call Application.LogHandledError(ex)
        End Try
    End Sub

    Private Function ClearFilterFromData(sData As String) As String
        If String.IsNullOrEmpty(sData) Then Return String.Empty

        Dim xDoc As New XmlDocument
        Try
            xDoc.LoadXml(sData)
            ' Text that is not XML, or whose root is not a single XtraSerializer element, leaves
            ' xDoc Nothing, so the input text is returned unchanged.
            If String.IsNullOrEmpty(xDoc.OuterXml) Then
                xDoc = Nothing
            ElseIf xDoc.SelectNodes("*").Count <> 1 Then
                xDoc = Nothing
            ElseIf xDoc.SelectNodes("XtraSerializer").Count <> 1 Then
                xDoc = Nothing
            End If
        Catch
            xDoc = Nothing
        End Try

        Dim xNode As XmlElement = Nothing
        If xDoc IsNot Nothing Then
            Try
                xNode = CType(xDoc.SelectSingleNode("XtraSerializer"), XmlElement)
            Catch
                xNode = Nothing
            End Try
        End If

        If xNode IsNot Nothing Then
            Try
                ' Each missing step on the XtraSerializer → $GridControl → FilterString path
                ' leaves xNode Nothing, and the document is then returned without edits.
                xNode = CType(xNode.SelectSingleNode("property[@name=""$GridControl""]"), XmlElement)
            Catch ex As Exception
                xNode = Nothing
            End Try
        End If

        If xNode IsNot Nothing Then
            Try
                xNode = CType(xNode.SelectSingleNode("property[@name=""FilterString""]"), XmlElement)
            Catch
                xNode = Nothing
            End Try
        End If

        If xNode IsNot Nothing Then
            xNode.InnerText = String.Empty
        End If

        ' A parsed document is always re-serialized from OuterXml, even when it had no filter
        ' node.
        If xDoc IsNot Nothing Then
            sData = xDoc.OuterXml
        End If

        Return sData
    End Function

End Class
