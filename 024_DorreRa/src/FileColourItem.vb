''' <summary>
''' Builds file colour choices for display, each with a code, a description and WPF brushes taken
''' from a stored colour name. GetFileColours can first add a transparent "All FileColours" entry
''' with an empty code, then loads rows through the MaintainLoadMaster call. Each colour name
''' becomes a background brush, falling back to transparent when the converter rejects it, and the
''' text brush comes from GetTextForegroundColour. Both wrappers ask for non-retired colours, one
''' with the leading entry and one without.
''' </summary>
Public Class FileColourItem


    Public Property Code As String
    Public Property Description As String
    Public Property BackgroundName As String
    Public Property Background As System.Windows.Media.Brush
    Public Property Foreground As System.Windows.Media.Brush

    Public Shared Function GetActiveFileColoursWithAllOption() As List(Of FileColourItem)

        Return GetFileColours("N", True)

    End Function

    Public Shared Function GetActiveFileColours() As List(Of FileColourItem)

        Return GetFileColours("N", False)

    End Function

    Public Shared Function GetFileColours(ByVal sRetired As String, ByVal bIncludeAllOption As Boolean) As List(Of FileColourItem)

        Dim aFileColours As New List(Of FileColourItem)

        If bIncludeAllOption Then
            Dim oFT As New FileColourItem
            oFT.Code = ""
            oFT.Description = "All FileColours"
            oFT.BackgroundName = "Transparent"
            oFT.Background = System.Windows.Media.Brushes.Transparent
            oFT.Foreground = System.Windows.Media.Brushes.Black
            aFileColours.Add(oFT)
        End If

        ' Only a case-insensitive "n" becomes "N". Null, empty or any other value, such as "x",
        ' becomes "Y".
        If String.IsNullOrEmpty(sRetired) Then
            sRetired = "Y"
        ElseIf sRetired.ToLower = "n" Then
            sRetired = "N"
        Else
            sRetired = "Y"
        End If

        Dim oDT As DataTable = Nothing
        Try
            oDT = DBCode.FillDataSetWithoutTransactionStayConnected("MaintainLoadMaster", New String() {"FileColour", sRetired}).Tables(0)
        Catch
            Return aFileColours
        End Try

        If oDT Is Nothing Then
            Return aFileColours
        ElseIf oDT.Rows.Count = 0 Then
            oDT.Dispose()
            oDT = Nothing
            Return aFileColours
        End If

        For Each oRow As DataRow In oDT.Rows
            Dim oHS As New FileColourItem
            oHS.Code = oRow.Item("File Colour").ToString()
            oHS.Description = oRow.Item("Colour Description").ToString()
            oHS.BackgroundName = oRow.Item("BackgroundColour").ToString()
            Dim oBrushConverter As New System.Windows.Media.BrushConverter
            Dim nRGB As Integer
            If Not IsDBNull(oRow.Item("RGB Value")) Then
                nRGB = CInt(oRow.Item("RGB Value"))
            End If
            Try
                oHS.Background = oBrushConverter.ConvertFromString(oHS.BackgroundName)
            Catch
                oHS.Background = System.Windows.Media.Brushes.Transparent
            End Try
            ' The foreground is chosen from the raw BackgroundColour column value, not from the
            ' parsed background brush.
            oHS.Foreground = oBrushConverter.ConvertFromString(GetTextForegroundColour(CStr(oRow.Item("BackgroundColour"))))

            aFileColours.Add(oHS)
        Next

        Return aFileColours

    End Function

End Class
