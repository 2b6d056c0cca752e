' Stores the current user's billing guide preferences in the database user settings table, with
' one shared string cache field per preference. Each getter runs the "GetUserSettings" statement
' on first read, keyed by the current handler and a setting name, and caches only values that pass
' validation. Each setter writes through "SetUserSettings" only when the value differs from the
' cache. GetCtrlNum keeps a similar per-key cache of numeric control values, GetURIImage turns a
' URI string into a frozen WPF bitmap, and three shared events are declared for brief
' verification.
Partial Public Class Globals

#Region " Current User Settings "

    ''' <summary>
    ''' Cached lowercase text "true" or "false". Nothing or empty means the value has not been
    ''' loaded or saved yet, which sends the getter to the database.
    ''' </summary>
    Private Shared msBillingGuide_NoTime As String

    ''' <summary>
    ''' NoTime option persistence in the user settings table in the database
    ''' </summary>
    ''' <value>Whether or not to receive Fee Note without the time (false by default)</value>
    ''' <returns>Whether or not to receive Fee Note without the time</returns>
    Public Shared Property BillingGuide_NoTime() As Boolean
        Get

            ' The database is queried only while the cache is empty, so after one valid read or
            ' write, later reads do not touch the database again.
            If (msBillingGuide_NoTime Is Nothing Or String.IsNullOrEmpty(msBillingGuide_NoTime)) Then
                Dim moQuery As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                         {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                          New OleDb.OleDbParameter("@key", "BillingGuide_NoTime")}
                Dim oData As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), moQuery, True)
                ' The first table is read only when DataSetSafeToUse reports 0 for it. Only the
                ' first column of the first row is used.
                If DataSetSafeToUse(oData, 0) = 0 Then
                    If oData.Tables(0).Rows.Count > 0 Then
                        ' The text is trimmed and lowercased before validation. For example, a
                        ' stored " True " becomes "true", is cached, and the getter returns True.
                        Dim stemp As String = oData.Tables(0).Rows(0).Item(0).ToString.Trim.ToLower
                        If (stemp = "true" Or stemp = "false") Then
                            msBillingGuide_NoTime = stemp
                            Return Convert.ToBoolean(stemp)
                        End If
                    End If
                End If
                Dim default_value As Boolean = CBool("false")
                ' The default is not cached, so every read goes back to the database until a valid
                ' value has been stored or read.
                Return False
            Else
                Return Convert.ToBoolean(msBillingGuide_NoTime)
            End If
        End Get
        Set(value As Boolean)
            ' Boolean.ToString gives "True" or "False", so after lowering, the validity check
            ' below always passes for this property.
            Dim scurrentBillingGuide_NoTime As String = value.ToString.Trim.ToLower
            ' An unchanged value skips the database write. Because "false" never equals an empty
            ' cache, the first set of the session always writes.
            If scurrentBillingGuide_NoTime = msBillingGuide_NoTime Then Exit Property
            Try
                Dim boolValue As String = scurrentBillingGuide_NoTime
                If (boolValue = "true" Or boolValue = "false") Then
                    ' The cache is updated before the write. If ExecuteNonQuery throws, the cache
                    ' still holds the new value while the database keeps the old one.
                    msBillingGuide_NoTime = boolValue
                    Dim moQuery As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                             {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                              New OleDb.OleDbParameter("@key", "BillingGuide_NoTime"),
                              New OleDb.OleDbParameter("@value", boolValue)}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), moQuery, True)
                End If

            Catch ex As Exception
                ' Failures are logged and swallowed, so callers of the setter are never told that
                ' the save failed.
                Application.LogHandledError(ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Cached grouping name. It only ever holds one of the three accepted radio-button names.
    ''' </summary>
    Private Shared msBillingGuide_OutlayGrouping As String

    ''' <summary>
    ''' Default grouping option persistence in the user settings table in the database for Letter Flyouts
    ''' </summary>
    ''' <value>Default grouping option, "rbOutlaySingleLineOfOutlays" by default</value>
    ''' <returns>Default grouping option</returns>
    Public Shared Property BillingGuide_OutlayGrouping() As String
        Get

            If (msBillingGuide_OutlayGrouping Is Nothing Or String.IsNullOrEmpty(msBillingGuide_OutlayGrouping)) Then
                Dim moQuery As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                         {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                          New OleDb.OleDbParameter("@key", "BillingGuide_OutlayGrouping")}
                Dim oData As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), moQuery, True)
                If DataSetSafeToUse(oData, 0) = 0 Then
                    If oData.Tables(0).Rows.Count > 0 Then
                        ' Unlike the Boolean settings, this text is trimmed but not lowercased, so
                        ' the stored name must match one of the three names below exactly.
                        Dim stemp As String = oData.Tables(0).Rows(0).Item(0).ToString.Trim
                        If (stemp = "rbOutlaySingleLineOfOutlays" Or stemp = "rbOutlayByFeeEarner" Or stemp = "rbOutlayNoGrouping") Then
                            msBillingGuide_OutlayGrouping = stemp
                            Return stemp
                        End If
                    End If
                End If
                ' An unknown or missing stored name falls back to the single-line option without
                ' caching it, so the query repeats on the next read.
                Dim default_value As String = "rbOutlaySingleLineOfOutlays"
                Return "rbOutlaySingleLineOfOutlays"
            Else
                Return msBillingGuide_OutlayGrouping
            End If
        End Get
        Set(value As String)
            ' Visual Basic string equality treats Nothing and "" as equal, so setting Nothing or
            ' "" while the cache is empty exits here.
            If msBillingGuide_OutlayGrouping = value Then Exit Property
            Try
                ' Any name outside the three accepted values is ignored without an error, leaving
                ' both the cache and the database unchanged.
                If (value = "rbOutlaySingleLineOfOutlays" Or value = "rbOutlayByFeeEarner" Or value = "rbOutlayNoGrouping") Then
                    msBillingGuide_OutlayGrouping = value
                    Dim moQuery As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                             {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                              New OleDb.OleDbParameter("@key", "BillingGuide_OutlayGrouping"),
                              New OleDb.OleDbParameter("@value", value)}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), moQuery, True)
                End If

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Cached "true" or "false" for the no-outlay flag. It is loaded and saved the same way as the
    ''' NoTime flag, under its own key.
    ''' </summary>
    Private Shared msBillingGuide_NoOutlay As String

    ''' <summary>
    ''' Do not show Outlay persistence in the user settings table in the database for Letter Flyouts
    ''' </summary>
    ''' <returns>Whether or not to show outlay</returns>
    Public Shared Property BillingGuide_NoOutlay() As Boolean
        Get

            If (msBillingGuide_NoOutlay Is Nothing Or String.IsNullOrEmpty(msBillingGuide_NoOutlay)) Then
                Dim moQuery As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                         {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                          New OleDb.OleDbParameter("@key", "BillingGuide_NoOutlay")}
                Dim oData As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), moQuery, True)
                If DataSetSafeToUse(oData, 0) = 0 Then
                    If oData.Tables(0).Rows.Count > 0 Then
                        ' Stored text is lowercased first, so "FALSE" in the table is accepted and
                        ' cached as "false".
                        Dim stemp As String = oData.Tables(0).Rows(0).Item(0).ToString.Trim.ToLower
                        If (stemp = "true" Or stemp = "false") Then
                            msBillingGuide_NoOutlay = stemp
                            Return Convert.ToBoolean(stemp)
                        End If
                    End If
                End If
                Dim default_value As Boolean = CBool("false")
                Return False
            Else
                Return Convert.ToBoolean(msBillingGuide_NoOutlay)
            End If
        End Get
        Set(value As Boolean)

            Dim scurrentBillingGuide_NoOutlay As String = value.ToString.Trim.ToLower
            If scurrentBillingGuide_NoOutlay = msBillingGuide_NoOutlay Then Exit Property
            Try
                Dim boolValue As String = scurrentBillingGuide_NoOutlay
                If (boolValue = "true" Or boolValue = "false") Then
                    msBillingGuide_NoOutlay = boolValue
                    Dim moQuery As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                             {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                              New OleDb.OleDbParameter("@key", "BillingGuide_NoOutlay"),
                              New OleDb.OleDbParameter("@value", boolValue)}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), moQuery, True)
                End If

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Cached document grouping name. Only the two reproduction option names below are ever stored
    ''' here.
    ''' </summary>
    Private Shared msBillingGuide_DocumentsGrouping As String

    ''' <summary>
    ''' Default grouping option persistence in the user settings table in the database for Letter Flyouts
    ''' </summary>
    ''' <value>Default grouping option, "rbDocumentReproductionSingleLine" by default</value>
    ''' <returns>Default grouping option</returns>
    Public Shared Property BillingGuide_DocumentsGrouping() As String
        Get

            If (msBillingGuide_DocumentsGrouping Is Nothing Or String.IsNullOrEmpty(msBillingGuide_DocumentsGrouping)) Then
                Dim moQuery As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                         {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                          New OleDb.OleDbParameter("@key", "BillingGuide_DocumentsGrouping")}
                Dim oData As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), moQuery, True)
                If DataSetSafeToUse(oData, 0) = 0 Then
                    If oData.Tables(0).Rows.Count > 0 Then
                        Dim stemp As String = oData.Tables(0).Rows(0).Item(0).ToString.Trim
                        ' Only these two names count as valid. Anything else, including a
                        ' different letter case, falls through to the single-line default.
                        If (stemp = "rbDocumentReproductionSingleLine" Or stemp = "rbDocumentNoGrouping") Then
                            msBillingGuide_DocumentsGrouping = stemp
                            Return stemp
                        End If
                    End If
                End If
                Dim default_value As String = "rbDocumentReproductionSingleLine"
                Return "rbDocumentReproductionSingleLine"
            Else
                Return msBillingGuide_DocumentsGrouping
            End If
        End Get
        Set(value As String)
            If msBillingGuide_DocumentsGrouping = value Then Exit Property
            Try
                ' Invalid names are dropped silently, exactly as in the outlay grouping setter.
                If (value = "rbDocumentReproductionSingleLine" Or value = "rbDocumentNoGrouping") Then
                    msBillingGuide_DocumentsGrouping = value
                    Dim moQuery As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                             {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                              New OleDb.OleDbParameter("@key", "BillingGuide_DocumentsGrouping"),
                              New OleDb.OleDbParameter("@value", value)}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), moQuery, True)
                End If

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End Set
    End Property

    ''' <summary>
    ''' Cached "true" or "false" for the no-documents flag. Like the other flags, it reads as False
    ''' when nothing valid is stored.
    ''' </summary>
    Private Shared msBillingGuide_NoDocuments As String

    ''' <summary>
    ''' Do not show Documents persistence in the user settings table in the database for Letter Flyouts
    ''' </summary>
    ''' <returns>Whether or not to show reproduction (false by default)</returns>
    Public Shared Property BillingGuide_NoDocuments() As Boolean
        Get

            If (msBillingGuide_NoDocuments Is Nothing Or String.IsNullOrEmpty(msBillingGuide_NoDocuments)) Then
                Dim moQuery As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                         {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                          New OleDb.OleDbParameter("@key", "BillingGuide_NoDocuments")}
                Dim oData As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetUserSettings"), moQuery, True)
                If DataSetSafeToUse(oData, 0) = 0 Then
                    If oData.Tables(0).Rows.Count > 0 Then
                        Dim stemp As String = oData.Tables(0).Rows(0).Item(0).ToString.Trim.ToLower
                        If (stemp = "true" Or stemp = "false") Then
                            msBillingGuide_NoDocuments = stemp
                            Return Convert.ToBoolean(stemp)
                        End If
                    End If
                End If
                Dim default_value As Boolean = CBool("false")
                Return False
            Else
                Return Convert.ToBoolean(msBillingGuide_NoDocuments)
            End If
        End Get
        Set(value As Boolean)
            Dim scurrentBillingGuide_NoDocuments As String = value.ToString.Trim.ToLower
            ' A first set with an empty cache always reaches the database, even if the stored
            ' value is already the same.
            If scurrentBillingGuide_NoDocuments = msBillingGuide_NoDocuments Then Exit Property
            Try
                Dim boolValue As String = scurrentBillingGuide_NoDocuments
                If (boolValue = "true" Or boolValue = "false") Then
                    msBillingGuide_NoDocuments = boolValue
                    Dim moQuery As OleDb.OleDbParameter() = New OleDb.OleDbParameter() _
                             {New OleDb.OleDbParameter("@Handler", CurrentUser.msCurrentHandler),
                              New OleDb.OleDbParameter("@key", "BillingGuide_NoDocuments"),
                              New OleDb.OleDbParameter("@value", boolValue)}
                    DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), moQuery, True)
                End If

            Catch ex As Exception
                Application.LogHandledError(ex)
            End Try
        End Set
    End Property

#End Region

    ''' <summary>
    ''' Per-key cache of control numbers, created lazily on first use. Keys are kept for the life of
    ''' the process.
    ''' </summary>
    Private Shared mdCtrlNum As Dictionary(Of String, Decimal)
    ''' <summary>
    ''' Returns the cached value for key, or loads it through "GetControlNumber" with the arguments
    ''' key and "0". Only a successful read is cached, so failed lookups are retried on the next
    ''' call.
    ''' </summary>
    Public Shared Function GetCtrlNum(ByVal key As String) As Decimal
        Try

            If mdCtrlNum Is Nothing Then mdCtrlNum = New Dictionary(Of String, Decimal)
            If mdCtrlNum.ContainsKey(key) Then
                Return mdCtrlNum(key)
            End If
            Dim oDs As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("GetControlNumber", {key, CStr(0)})
            ' The value is used only when ColumnSafeToUse reports 0 for "IndicatorValue" in table
            ' 0, row 0.
            If ColumnSafeToUse(oDs, "IndicatorValue", 0, 0) = 0 Then
                ' CDec converts the column value to Decimal. A value that cannot be converted
                ' throws, and the handler below logs it.
                mdCtrlNum(key) = CDec(oDs.Tables(0).Rows(0)("IndicatorValue"))

                Return mdCtrlNum(key)
            End If
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        ' Nothing converted to Decimal is 0, so a missing row, a failed query or a logged
        ' exception all return 0D to the caller.
        Return Nothing
    End Function

    ''' <summary>
    ''' Builds a bitmap from a relative or absolute URI string. It returns Nothing only when the Uri
    ''' cannot be parsed or the BitmapImage cannot be created.
    ''' </summary>
    Public Shared Function GetURIImage(ByVal URIString As String) As System.Windows.Media.ImageSource

        Dim imageUri As Uri = Nothing

        Try
            ' A malformed or Nothing string makes the Uri constructor throw. That exception is
            ' swallowed, imageUri stays Nothing, and the function returns Nothing.
            imageUri = New Uri(URIString, UriKind.RelativeOrAbsolute)
        Catch
        End Try

        If Not imageUri Is Nothing Then

            Dim image As System.Windows.Media.Imaging.BitmapImage = Nothing

            Try
                image = New System.Windows.Media.Imaging.BitmapImage()
            Catch ex As Exception

            End Try

            If Not image Is Nothing Then
                ' Each initialization step has its own empty handler, so a failure in one step
                ' does not stop the later steps from being tried.
                Try
                    image.BeginInit()
                Catch

                End Try

                Try
                    image.UriSource = imageUri
                Catch

                End Try

                Try
                    ' EndInit is where WPF starts loading from UriSource. A load failure here is
                    ' swallowed, and the partly initialised image is still returned.
                    image.EndInit()
                Catch

                End Try

                Try
                    ' A frozen Freezable is read-only and can be used from threads other than the
                    ' one that created it. Freezing is attempted only when CanFreeze allows it.
                    If image.CanFreeze Then
                        image.Freeze()
                    End If
                Catch

                End Try

            End If

            Return image

        Else

            Return Nothing

        End If

    End Function

    ''' <summary>
    ''' These shared events are raised and subscribed through the class itself. A shared event holds
    ''' its handlers until they are removed with RemoveHandler.
    ''' </summary>
    Public Shared Event VerifyBriefNotFound As VerifyBriefNotFoundEventHandler
    Public Shared Event VerifyBriefNotSuitable As VerifyBriefNotSuitableEventHandler
    Public Shared Event VerifyBriefProgress As VerifyBriefProgressEventHandler

End Class
