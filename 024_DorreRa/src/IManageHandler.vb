' Finds the document-store matter code for a local matter code, first by a database lookup and,
' when that gives none, by a workspace picker whose choice is saved back. The CurrentMatter
' overload hands off to the string overload and copies the result onto the matter. Both overloads
' return True at once when the integration is inactive or not on the REST API.
Imports KHIManageIntegration

''' <summary>
''' DorreRa's side of the document store bridge, whose body is ScanCapture's IManageHandler (which
''' Scan Capture, running in this process, shares): the matter checks that need DorreRa's
''' CurrentMatter and its workspace picker.
''' </summary>
Public Class IManageHandler
    Inherits ScanCapture.IManageHandler

    ''' <summary>
    ''' Returns False for a missing matter or an empty matter code.
    ''' </summary>
    Public Shared Function CheckImanageMatter(ByVal oMatter As CurrentMatter) As Boolean
        If bImanageActive = False Then Return True
        If IsRestAPI() = False Then Return True
        If oMatter Is Nothing Then Return False
        If String.IsNullOrEmpty(oMatter.MatterCode) Then Return False

        Dim sIManageMatter As String = String.Empty

        ' The non-empty test rejects an empty picked code, which the string overload still reports
        ' as True.
        If CheckImanageMatter(oMatter.MatterCode, sIManageMatter) AndAlso Not String.IsNullOrEmpty(sIManageMatter) Then
            oMatter.IMMatter = sIManageMatter
            Return True
        End If
        Return False
    End Function
    Public Shared Function CheckImanageMatter(ByVal sMatter As String, ByRef sIManageMatter As String) As Boolean
        If bImanageActive = False Then Return True
        If IsRestAPI() = False Then Return True
        ' Cleared only after the early checks, so an early True leaves the caller's value
        ' unchanged.
        sIManageMatter = String.Empty

        Dim sIManageClientNumber As String = String.Empty
        Dim sIManageMatterNumber As String = String.Empty
        Dim dsIManageData As DataSet = Nothing

        ' If the lookup throws, the dataset stays Nothing and the picker is shown.
        Try
            dsIManageData = DBCode.FillDataSetWithoutTransactionStayConnected("GetIManageMatterAndClientNumber", New String() {sMatter})
        Catch
        End Try

        If dsIManageData IsNot Nothing Then
            If dsIManageData.Tables.Count > 0 Then
                If dsIManageData.Tables(0).Rows.Count > 0 Then
                    ' Only the first row is read. Its client number filters the picker if the
                    ' mapped matter code is empty.
                    sIManageClientNumber = dsIManageData.Tables(0).Rows(0)("IManageClient").ToString
                    sIManageMatterNumber = dsIManageData.Tables(0).Rows(0)("IManageMatterNumber").ToString
                    sIManageMatter = dsIManageData.Tables(0).Rows(0)("IManageMatter").ToString
                End If
            End If
            dsIManageData.Dispose()
            dsIManageData = Nothing
        End If

        If String.IsNullOrEmpty(sIManageMatter) Then
            Dim oImanageSelectWorkspace As New IMSelectWorkspace(sIManageClientNumber)
            oImanageSelectWorkspace.EvlavelMatter = sMatter
            oImanageSelectWorkspace.ShowDialog()
            If oImanageSelectWorkspace.Cancelled = False Then
                sIManageMatter = oImanageSelectWorkspace.SelectedWorkSpace.IManageMatterCode
                ' Saving the choice lets the next lookup for this matter find it without asking
                ' again.
                DBCode.ExecuteNonQueryStayConnected("UpdateIManageMatterCode", New String() {sMatter, sIManageMatter})
                Return True
            End If
            oImanageSelectWorkspace = Nothing
            ' A cancelled picker returns False and saves nothing.
            Return False
        End If
        Return True
    End Function

    Private Shared Sub CheckSelectedWorkspace(ByVal sEvlavelMatter As String, ByVal oWorkspace As cIM2WorkSpace)
    End Sub

End Class
