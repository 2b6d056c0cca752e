' Shared properties keep display labels and feature switches in private fields. Each getter fills
' its field on first read from the configuration store or the database, and each setter writes the
' new value back. Switches are cached as the text "True" or "False", and an empty field means the
' value has not been loaded yet. Besides these, the class caches the maximum length of each column
' per table, loads all top-bar visibility flags in one query, builds numeric display masks, and
' stores uploaded folder icons in the database and in an in-memory icon dictionary. Once a field
' is filled, its getter does not read the source again.
Imports System.Data.OleDb
Imports EvlavelData

Partial Public Class Globals


#Region "Toggle CM Labels"

    ''' <summary>
    ''' Cache for the label. Nothing or empty means the getter must still go to the configuration
    ''' store; any other text is returned as it is.
    ''' </summary>
    Private Shared msCaseMatterLabel As String

    Public Shared Property CaseMatterLabel() As String
        Get
            ' Once the field is cached, the configuration store is not read again, so a change
            ' made elsewhere is not seen by this getter while the field stays filled.
            If Not String.IsNullOrEmpty(msCaseMatterLabel) Then
                Return msCaseMatterLabel
            End If
            Dim sLabel As String = String.Empty
            ' Any exception from the configuration read is swallowed, which leaves sLabel empty so
            ' that the fallback below applies.
            Try
                sLabel = KHCommonControls.SharedProc.GetConfigurationSetting("CaseMatterLabel")
            Catch ex As Exception
                'do nothing
            End Try
            ' A missing, empty or unreadable setting falls back to "Case/Matter". That default is
            ' cached as well, so the store is not consulted again.
            If String.IsNullOrEmpty(sLabel) Then
                msCaseMatterLabel = "Case/Matter"
            Else
                msCaseMatterLabel = sLabel
            End If
            Return msCaseMatterLabel
        End Get
        Set(ByVal value As String)
            ' Empty or Nothing is ignored and the cache and stored setting keep their old text, so
            ' a label cannot be reset to its default through this setter.
            If Not String.IsNullOrEmpty(value) Then
                msCaseMatterLabel = value
                ' The cache is updated before the write. If the write throws, the new text stays
                ' cached for the session while the stored setting keeps the old one.
                KHCommonControls.SharedProc.SetConfigurationSetting("CaseMatterLabel", value)
            End If
        End Set
    End Property

#End Region

#Region "Case Add Overlay"

    ''' <summary>
    ''' Holds "True" or "False" once loaded; Nothing means the getter still has to read the
    ''' configuration store.
    ''' </summary>
    Private Shared msShowFromToSynopsis As String

    ''' <summary>
    ''' Gets/Sets a value that determines if From/To must be shown.
    ''' </summary>
    Public Shared Property ShowFromToSynopsis() As Boolean
        Get
            ' Any cached text other than exactly "False" reads as True.
            If Not String.IsNullOrEmpty(msShowFromToSynopsis) Then
                If msShowFromToSynopsis = "False" Then
                    Return False
                Else
                    Return True
                End If
            End If
            Dim sVal As String = String.Empty
            Try
                sVal = KHCommonControls.SharedProc.GetConfigurationSetting("ShowFromToSynopsis")
            Catch ex As Exception
                'do nothing
            End Try
            ' A missing, empty or unreadable setting defaults to True here. Only the exact text
            ' "False" turns the option off, so "false" or "0" in configuration still mean True.
            If String.IsNullOrEmpty(sVal) Then
                msShowFromToSynopsis = "True"
            Else
                If sVal = "False" Then
                    msShowFromToSynopsis = "False"
                Else
                    msShowFromToSynopsis = "True"
                End If
            End If
            ' CBool parses the cached text, which the branches above have limited to either "True"
            ' or "False".
            Return CBool(msShowFromToSynopsis)
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                msShowFromToSynopsis = "True"
            Else
                msShowFromToSynopsis = "False"
            End If
            ' The normalised text is what gets stored, so the saved value matches exactly what the
            ' getter compares against.
            KHCommonControls.SharedProc.SetConfigurationSetting("ShowFromToSynopsis", msShowFromToSynopsis)
        End Set
    End Property

#End Region

#Region "Auto Destroy Date"

    Private Shared msAutoDestroyDate As String

    Public Shared Property AutoDestroyDate() As Boolean
        Get
            If Not String.IsNullOrEmpty(msAutoDestroyDate) Then
                If msAutoDestroyDate = "False" Then
                    Return False
                Else
                    Return True
                End If
            End If
            Dim sVal As String = String.Empty
            Try
                sVal = KHCommonControls.SharedProc.GetConfigurationSetting("AutoDestroyDate")
            Catch ex As Exception

            End Try
            ' This default is the opposite of ShowFromToSynopsis. Only the exact text "True"
            ' enables the option, and empty, unreadable or any other text, such as "true" or "1",
            ' gives False.
            If String.IsNullOrEmpty(sVal) Then
                msAutoDestroyDate = "False"
            Else
                If sVal = "True" Then
                    msAutoDestroyDate = "True"
                Else
                    msAutoDestroyDate = "False"
                End If
            End If
            Return CBool(msAutoDestroyDate)
        End Get
        Set(ByVal value As Boolean)
            If value = True Then
                msAutoDestroyDate = "True"
            Else
                msAutoDestroyDate = "False"
            End If
            KHCommonControls.SharedProc.SetConfigurationSetting("AutoDestroyDate", msAutoDestroyDate)
        End Set
    End Property

#End Region

#Region "Auto Destroy Years"

    ''' <summary>
    ''' Holds the year count as text. Empty means either not loaded yet or not a valid integer.
    ''' </summary>
    Private Shared msAutoDestroyYears As String

    ''' <summary>
    ''' Returns the number of years at which to auto-populate the Destruction Date field.
    ''' </summary>
    Public Shared Property AutoDestroyYears() As String
        Get
            ' An empty cache triggers a fresh configuration read. When the stored value is invalid
            ' the result is empty, so the read repeats on every call.
            If Not String.IsNullOrEmpty(msAutoDestroyYears) Then
                Return msAutoDestroyYears
            End If

            Dim sVal As String = String.Empty
            Try
                sVal = KHCommonControls.SharedProc.GetConfigurationSetting("AutoDestroyYears")
            Catch ex As Exception

            End Try
            Dim nVal As Integer
            ' TryParse normalises the text, for example " 07" becomes "7". It accepts surrounding
            ' whitespace and a leading sign, so "-3" is kept as "-3".
            If Integer.TryParse(sVal, nVal) Then
                sVal = nVal.ToString
            Else
                sVal = String.Empty
                ' An unparsable value, including an empty or missing one, is overwritten in
                ' configuration with an empty string, and the getter returns empty.
                KHCommonControls.SharedProc.SetConfigurationSetting("AutoDestroyYears", sVal)
            End If
            msAutoDestroyYears = sVal
            Return msAutoDestroyYears
        End Get
        Set(ByVal value As String)
            Dim nVal As Integer
            ' The setter applies the same normalisation. "10" stores "10", while "ten" or Nothing
            ' caches and persists an empty string.
            If Integer.TryParse(value, nVal) Then
                msAutoDestroyYears = nVal.ToString
            Else
                msAutoDestroyYears = String.Empty
            End If
            KHCommonControls.SharedProc.SetConfigurationSetting("AutoDestroyYears", msAutoDestroyYears)
        End Set
    End Property

#End Region

#Region "Automatic Item Codes for Strongroom"

    ''' <summary>
    ''' Cached "True" or "False" for the flag held in the database control table. Nothing means the
    ''' stored procedure has not been queried yet.
    ''' </summary>
    Private Shared msAutoGenerateStrongroomItemCode As String

    ''' <summary>
    ''' Get/Sets the Strongroom Item Code auto generation. 
    ''' Value is stored locally and changed in the Database
    ''' </summary>
    Public Shared Property [AutoGenerateStrongroomItemCode]() As Boolean
        Get
            If Not String.IsNullOrEmpty(msAutoGenerateStrongroomItemCode) Then
                If msAutoGenerateStrongroomItemCode = "True" Then
                    Return True
                Else
                    Return False
                End If
            End If
            Dim sResult As String = "False"

            Dim moDs As DataSet = Nothing
            ' The procedure's result is read from its first row only. The flag is on only when
            ' that row's IsFileItemCodeAutoGen value equals 1.
            Dim sSql As String = "[dbo].[ky_NETSPIsFileItemCodeAutoGen]"
            Try
                moDs = DBCode.moKHD.FillDataSetWithoutTransaction(sSql, True)

                ' The AndAlso guards short-circuit, so an empty or missing result leaves sResult
                ' at "False" without touching Rows(0).
                If moDs IsNot Nothing AndAlso moDs.Tables IsNot Nothing AndAlso
                    moDs.Tables.Count > 0 AndAlso moDs.Tables(0).Rows IsNot Nothing AndAlso
                    moDs.Tables(0).Rows.Count > 0 Then

                    If moDs.Tables(0).Rows(0).Item("IsFileItemCodeAutoGen") = 1 Then
                        sResult = "True"
                    End If
                End If

            Catch ex As Exception
                ' A failed query or a missing column gives False. That False is then cached below,
                ' so the database is not asked again unless the setter runs.
                sResult = "False"
            Finally
                ' The data set is disposed whether the query succeeded or failed. A Dispose error
                ' is ignored so that it cannot replace the result.
                If moDs IsNot Nothing Then
                    Try
                        moDs.Dispose()
                    Catch exIgnore As Exception
                        'Intentionally ignoring
                    End Try
                    moDs = Nothing
                End If
            End Try

            If String.IsNullOrEmpty(sResult) Then
                msAutoGenerateStrongroomItemCode = "False"
            Else
                If sResult = "True" Then
                    msAutoGenerateStrongroomItemCode = "True"
                Else
                    msAutoGenerateStrongroomItemCode = "False"
                End If
            End If
            Return CBool(msAutoGenerateStrongroomItemCode)
        End Get
        Set(ByVal value As Boolean)
            Dim sValue As String
            If value = False Then
                sValue = "False"
            Else
                sValue = "True"
            End If

            ' The UPDATE has no WHERE clause, so it sets the flag on every row of the control
            ' table. The placeholder is replaced only with the literal 0 or 1 chosen from the
            ' Boolean, never with caller text.
            Dim sSql As String = "UPDATE [CTL] SET [CTL].[IsFileItemCodeAutoGen] = {0} FROM [dbo].[control] [CTL]"
            If value = False Then
                sSql = sSql.Replace("{0}", "0")
            Else
                sSql = sSql.Replace("{0}", "1")
            End If
            Try
                DBCode.moKHD.ExecuteStatement(sSql, True)
                ' The cache changes only after the update succeeds. On failure the old cached
                ' value stays and the error is passed on to the caller.
                msAutoGenerateStrongroomItemCode = sValue
            Catch ex As Exception
                Throw
            End Try
        End Set
    End Property

#End Region

#Region "Allow Multiple Capture Windows"

    Private Shared msAllowMultipleCaptureWindows As String

    Public Shared Property AllowMultipleCaptureWindows() As Boolean
        Get
            If Not String.IsNullOrEmpty(msAllowMultipleCaptureWindows) Then
                If msAllowMultipleCaptureWindows = "True" Then
                    Return True
                Else
                    Return False
                End If
            End If
            Dim sVal As String = String.Empty
            Try
                sVal = KHCommonControls.SharedProc.GetConfigurationSetting("AllowMultipleCaptureWindows")
            Catch ex As Exception

            End Try
            ' Defaults to False. Only the exact text "True" enables the option; empty, unreadable
            ' or any other text keeps it off.
            If String.IsNullOrEmpty(sVal) Then
                msAllowMultipleCaptureWindows = "False"
            Else
                If sVal = "True" Then
                    msAllowMultipleCaptureWindows = "True"
                Else
                    msAllowMultipleCaptureWindows = "False"
                End If
            End If
            Return CBool(msAllowMultipleCaptureWindows)
        End Get
        Set(ByVal value As Boolean)
            If value = False Then
                msAllowMultipleCaptureWindows = "False"
            Else
                msAllowMultipleCaptureWindows = "True"
            End If
            KHCommonControls.SharedProc.SetConfigurationSetting("AllowMultipleCaptureWindows", msAllowMultipleCaptureWindows)
        End Set
    End Property

#End Region

#Region "Case Label"

    Private Shared msCaseLabel As String

    ''' <summary>
    ''' Returns the label to be displayed for case.
    ''' </summary>
    Public Shared Property [CaseLabel]() As String
        Get
            If Not String.IsNullOrEmpty(msCaseLabel) Then
                Return msCaseLabel
            End If
            Dim sLabel As String = String.Empty
            Try
                sLabel = KHCommonControls.SharedProc.GetConfigurationSetting("CaseLabel")
            Catch ex As Exception
                'do nothing
            End Try
            If String.IsNullOrEmpty(sLabel) Then
                msCaseLabel = "Case"
            Else
                msCaseLabel = sLabel
            End If
            Return msCaseLabel
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                msCaseLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("CaseLabel", value)
            End If
        End Set
    End Property

#End Region

#Region "Matter Label"

    Private Shared msMatterLabel As String

    ''' <summary>
    ''' Returns the label to be displayed for matter.
    ''' </summary>
    Public Shared Property [MatterLabel]() As String
        Get
            If Not String.IsNullOrEmpty(msMatterLabel) Then
                Return msMatterLabel
            End If
            Dim sLabel As String = String.Empty
            Try
                sLabel = KHCommonControls.SharedProc.GetConfigurationSetting("MatterLabel")
            Catch ex As Exception
                'do nothing
            End Try
            If String.IsNullOrEmpty(sLabel) Then
                msMatterLabel = "Matter"
            Else
                msMatterLabel = sLabel
            End If
            Return msMatterLabel
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                msMatterLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("MatterLabel", value)
            End If
        End Set
    End Property

#End Region

#Region "Client Label"

    Private Shared msClientLabel As String

    ''' <summary>
    ''' Returns the label to be displayed for client.
    ''' </summary>
    Public Shared Property [ClientLabel]() As String
        Get
            If Not String.IsNullOrEmpty(msClientLabel) Then
                Return msClientLabel
            End If
            Dim sLabel As String = String.Empty
            Try
                sLabel = KHCommonControls.SharedProc.GetConfigurationSetting("ClientLabel")
            Catch ex As Exception
                'do nothing
            End Try
            If String.IsNullOrEmpty(sLabel) Then
                msClientLabel = "Client"
            Else
                msClientLabel = sLabel
            End If
            Return msClientLabel
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                msClientLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("ClientLabel", value)
            End If
        End Set
    End Property

#End Region

#Region "Contact Label"

    Private Shared msContactLabel As String

    ''' <summary>
    ''' Returns the label to be displayed for contact.
    ''' </summary>
    Public Shared Property [ContactLabel]() As String
        Get
            If Not String.IsNullOrEmpty(msContactLabel) Then
                Return msContactLabel
            End If
            Dim sLabel As String = String.Empty
            Try
                sLabel = KHCommonControls.SharedProc.GetConfigurationSetting("ContactLabel")
            Catch ex As Exception
                'do nothing
            End Try
            If String.IsNullOrEmpty(sLabel) Then
                msContactLabel = "Contact"
            Else
                msContactLabel = sLabel
            End If
            Return msContactLabel
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                msContactLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("ContactLabel", value)
            End If
        End Set
    End Property

#End Region

#Region "Partner Label"

    Private Shared msPartnerLabel As String

    ''' <summary>
    ''' Returns the label to be displayed for partner.
    ''' </summary>
    Public Shared Property PartnerLabel() As String
        Get
            If Not String.IsNullOrEmpty(msPartnerLabel) Then
                Return msPartnerLabel
            End If
            Dim sLabel As String = String.Empty
            Try
                sLabel = KHCommonControls.SharedProc.GetConfigurationSetting("PartnerLabel")
            Catch ex As Exception
                'do nothing
            End Try
            If String.IsNullOrEmpty(sLabel) Then
                msPartnerLabel = "Partner"
            Else
                msPartnerLabel = sLabel
            End If
            Return msPartnerLabel
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                msPartnerLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("PartnerLabel", value)
            End If
        End Set
    End Property

#End Region

#Region "Associate Label"

    Private Shared msAssociateLabel As String

    ''' <summary>
    ''' Returns the label to be displayed for associate.
    ''' </summary>
    Public Shared Property AssociateLabel() As String
        Get
            If Not String.IsNullOrEmpty(msAssociateLabel) Then
                Return msAssociateLabel
            End If
            Dim sLabel As String = String.Empty
            Try
                sLabel = KHCommonControls.SharedProc.GetConfigurationSetting("AssociateLabel")
            Catch ex As Exception
                'do nothing
            End Try
            If String.IsNullOrEmpty(sLabel) Then
                msAssociateLabel = "Associate"
            Else
                msAssociateLabel = sLabel
            End If
            Return msAssociateLabel
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                msAssociateLabel = value
                KHCommonControls.SharedProc.SetConfigurationSetting("AssociateLabel", value)
            End If
        End Set
    End Property

#End Region

#Region "Branch Label"

    Private Shared msBranchLabel As String

    ''' <summary>
    ''' Returns the label to be displayed for branch.
    ''' </summary>
    Public Shared Property BranchLabel() As String
        Get
            If Not String.IsNullOrEmpty(msBranchLabel) Then
                Return msBranchLabel
            End If
            Dim sLabel As String = String.Empty
            Try
                sLabel = KHCommonControls.SharedProc.GetConfigurationSetting("BranchLabel")
            Catch ex As Exception
                'do nothing
            End Try
            If String.IsNullOrEmpty(sLabel) Then
                msBranchLabel = "Branch"
            Else
                msBranchLabel = sLabel
            End If
            Return msBranchLabel
        End Get
        Set(ByVal value As String)
            ' The write is skipped when the value equals the cached text. If the getter has never
            ' run, the cache is Nothing, so the first non-empty assignment always writes.
            If Not value = msBranchLabel Then
                If Not String.IsNullOrEmpty(value) Then
                    msBranchLabel = value
                    KHCommonControls.SharedProc.SetConfigurationSetting("BranchLabel", msBranchLabel)
                End If
            End If
        End Set
    End Property

#End Region

#Region "UserPromptLabels"

    ''' <summary>
    ''' These prompt labels neither read from nor write to the configuration store. Each one starts
    ''' empty, and its getter supplies a fixed default.
    ''' </summary>
    Private Shared msUserPrompt1 As String

    ''' <summary>
    ''' Returns the label to be displayed for User Prompt 1.
    ''' </summary>
    Public Shared Property [UserPrompt1]() As String
        Get
            ' The getter stores the default into the field, so later reads return "Ref 1" until a
            ' non-empty value is set. The other three prompts work the same way.
            If String.IsNullOrEmpty(msUserPrompt1) Then
                msUserPrompt1 = "Ref 1"
            End If
            Return msUserPrompt1
        End Get
        Set(ByVal value As String)
            ' Empty or Nothing is ignored, so the current or default text is kept.
            If Not String.IsNullOrEmpty(value) Then
                msUserPrompt1 = value
            End If
        End Set
    End Property

    Private Shared msUserPrompt2 As String

    ''' <summary>
    ''' Returns the label to be displayed for User Prompt 2.
    ''' </summary>
    Public Shared Property [UserPrompt2]() As String
        Get
            If String.IsNullOrEmpty(msUserPrompt2) Then
                msUserPrompt2 = "Ref 2"
            End If
            Return msUserPrompt2
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                msUserPrompt2 = value
            End If
        End Set
    End Property

    Private Shared msUserPrompt3 As String

    ''' <summary>
    ''' Returns the label to be displayed for User Prompt 3.
    ''' </summary>
    Public Shared Property [UserPrompt3]() As String
        Get
            If String.IsNullOrEmpty(msUserPrompt3) Then
                msUserPrompt3 = "Ref 3"
            End If
            Return msUserPrompt3
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                msUserPrompt3 = value
            End If
        End Set
    End Property

    Private Shared msYourRefPrompt As String

    ''' <summary>
    ''' Returns the label to be displayed for YourRef prompt.
    ''' </summary>
    Public Shared Property [YourRefPrompt]() As String
        Get
            If String.IsNullOrEmpty(msYourRefPrompt) Then
                msYourRefPrompt = "Your Ref"
            End If
            Return msYourRefPrompt
        End Get
        Set(ByVal value As String)
            If Not String.IsNullOrEmpty(value) Then
                msYourRefPrompt = value
            End If
        End Set
    End Property

#End Region

    Private Shared moRImg As System.Windows.ResourceDictionary
    Public Shared ReadOnly Property ResourceImages As System.Windows.ResourceDictionary
        Get
            If moRImg IsNot Nothing Then
                Return moRImg
            Else
                moRImg = New System.Windows.ResourceDictionary
                ' The dictionary is built once, on first access. The pack URI points to
                ' SharedResources.xaml inside the DorreRa assembly.
                moRImg.Source = New Uri("pack://application:,,,/DorreRa;component/SharedResources.xaml", UriKind.RelativeOrAbsolute)
                Return moRImg
            End If
        End Get
    End Property

#Region " Table / Columns "

    ''' <summary>
    ''' Per-table map from column name to maximum length. It is created lazily by
    ''' GetTableColumnSize, which must have run once before FetchTableColumns can use it.
    ''' </summary>
    Private Shared dictTableColumns As Dictionary(Of String, Dictionary(Of String, Integer))

    Public Shared Sub FetchTableColumns(ByVal sTable)
        Try
            ' sTable is untyped, so CStr converts it at each use. A table that is already present,
            ' or an empty name, skips the query entirely.
            If Not dictTableColumns.ContainsKey(CStr(sTable)) And Not String.IsNullOrEmpty(CStr(sTable)) Then
                Dim params(0) As OleDbParameter
                params(0) = New OleDbParameter("@TABLENAME", sTable)
                Dim oDs As DataSet = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("GetTableColumns"), params, True)
                If CommonMethods.DataSetSafeToUse(oDs, 0) = 0 Then
                    ' The table entry is added before its columns. If a later row throws, for
                    ' example a duplicate column name in Add, the table keeps the columns added so
                    ' far and is not queried again.
                    dictTableColumns.Add(CStr(sTable), New Dictionary(Of String, Integer))
                    For iRows As Integer = 0 To oDs.Tables(0).Rows.Count - 1
                        If CommonMethods.ColumnSafeToUse(oDs, "Name", 0, iRows) = 0 And CommonMethods.ColumnSafeToUse(oDs, "MaxLength", 0, iRows) = 0 Then
                            dictTableColumns.Item(CStr(sTable)).Add(CStr(oDs.Tables(0).Rows(iRows).Item("Name")), CInt(oDs.Tables(0).Rows(iRows).Item("MaxLength")))
                        End If
                    Next
                End If
            End If
        Catch ex As Exception
            ' Errors are logged and swallowed. If the table entry was never added, the caller
            ' finds nothing and gets 0.
            Application.LogHandledError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Returns a column's maximum length and queries each table's columns only until one load adds
    ''' the table. For example, the first call for a table runs FetchTableColumns and fills the
    ''' cache, and later calls for any column of that table are plain dictionary lookups.
    ''' </summary>
    Public Shared Function GetTableColumnSize(ByVal sTable As String, ByVal sColumn As String)

        If dictTableColumns Is Nothing Then
            dictTableColumns = New Dictionary(Of String, Dictionary(Of String, Integer))
        End If

        ' If the load did not add the table, because the data set was unusable or an exception was
        ' raised, the table stays absent and the next call queries again.
        If Not dictTableColumns.ContainsKey(sTable) Then
            FetchTableColumns(sTable)
        End If

        If dictTableColumns.ContainsKey(sTable) Then
            If dictTableColumns.Item(sTable).ContainsKey(sColumn) Then
                Return dictTableColumns.Item(sTable).Item(sColumn)
            End If
        End If

        ' 0 covers an unknown table, an unknown column and any column whose stored length really
        ' is 0.
        Return 0

    End Function

#End Region

#Region "Numeric Mask"

    ''' <summary>
    ''' Returns a numeric mask based on the parameters given.
    ''' </summary>
    ''' <remarks>Displays Thousand Separator by default.</remarks>
    Public Shared Function NumericMaskGenerator(ByVal nPrecision As Integer,
                                           Optional ByVal nScale As Integer = 2,
                                           Optional ByVal sNegative As String = "-%01",
                                           Optional ByVal sThousandSeparator As String = ",") As Object
        ' nPrecision is the total character width. One place goes to the sign when the negative
        ' pattern contains %01, and nScale + 1 places go to the decimals and the point. Whatever
        ' remains becomes integer digit positions.
        Dim sNumMask As String = "0"
        Dim sNegativeMask As String = "-%01"
        Dim sThousandSep As String = ""
        Dim nRemainingPrecision As Integer = nPrecision

        ' A negative pattern without %01 is ignored and the default "-%01" is used, and in that
        ' case no place is reserved for the sign.
        If sNegative IsNot Nothing Then
            If Not String.IsNullOrEmpty(sNegative) Then
                If sNegative.Contains("%01") Then
                    sNegativeMask = sNegative
                    nRemainingPrecision = nRemainingPrecision - 1
                End If
            End If
        End If

        If sThousandSeparator IsNot Nothing Then
            sThousandSep = sThousandSeparator
        End If
        ' Worked example with the defaults and nPrecision 10: 10 minus 1 for the sign gives 9,
        ' then minus 2 decimals and 1 point gives 6 integer positions.
        If nScale > 0 Then nRemainingPrecision = nRemainingPrecision - nScale - 1

        ' Positions 2 to n each prepend a "#" from right to left. Positions 4, 7, 10 and so on (i
        ' Mod 3 = 1) first prepend the separator. Six positions give "###,##0", or "#####0" with
        ' an empty separator, and fewer than 2 positions leave the mask at "0".
        For i As Integer = 2 To nRemainingPrecision
            If (i Mod 3 = 1) And (i <= nRemainingPrecision) And Not String.IsNullOrEmpty(sThousandSep) Then
                sNumMask = sThousandSep + sNumMask
            End If
            sNumMask = "#" + sNumMask
        Next

        If nScale > 0 Then
            sNumMask = sNumMask + "."
            For i As Integer = 1 To nScale
                sNumMask = sNumMask + "0"
            Next
        End If
        ' The negative section puts the whole positive mask in place of %01. The example therefore
        ' returns "###,##0.00;-###,##0.00", and the pattern "(%01)" would give "(###,##0.00)"
        ' after the semicolon.
        sNumMask = sNumMask + ";" + sNegativeMask.Replace("%01", sNumMask)

        Return sNumMask
    End Function

#End Region

    Private Shared WithEvents dtOpenCase As System.Windows.Forms.Timer
    Private Shared WithEvents OyezClient As OyezHandler.Oyez

    ''' <summary>
    ''' Icon cache keyed by the database id that StoreFolderIcon receives. It must exist before
    ''' StoreFolderIcon runs, and adding an id that is already present throws.
    ''' </summary>
    Public Shared moDocFolderIcons As Dictionary(Of Int32, System.Windows.Media.Imaging.BitmapImage)

    Private Shared _INDICATOR7 As String
    Public Shared Property INDICATOR7() As String
        Get
            Return _INDICATOR7
        End Get
        Set(ByVal value As String)
            _INDICATOR7 = value
        End Set
    End Property

    Public Shared oMainWindow As DorreRa.DatabaseWindow

#Region "TopBar Properties"

    ''' <summary>
    ''' Top-bar flags kept as the text read from the database; Nothing means not loaded.
    ''' GetTopBarSettings fills all nine together.
    ''' </summary>
    Private Shared mbTopBarMatterDetailsEnabled, mbTopBarRef1Enabled As String
    Private Shared mbTopBarRef2Enabled, mbTopBarRef3Enabled As String
    Private Shared mbTopBarYourRefEnabled, mbTopBarOldRefEnabled As String
    Private Shared mbTopBarRecordNoEnabled, mbTopBarOriginalDebtEnabled As String
    Private Shared mbTopBarDebtBalanceEnabled As String

    ''' <summary>
    ''' fetches the latest records from the DB
    ''' changes to topbar are allowed to show the latest
    ''' </summary>
    Private Shared Sub GetTopBarSettings()
        ' Only the first row of the TopBarDetails result is used. If the data set fails the check,
        ' every field stays Nothing and each property access repeats the query.
        Dim oDs As DataSet = DBCode.FillDataSetWithoutTransactionStayConnected("TopBarDetails", {String.Empty})
        If CommonMethods.DataSetSafeToUse(oDs, 0) = 0 Then
            With oDs.Tables(0).Rows(0)
                mbTopBarMatterDetailsEnabled = CStr(.Item("TopBarMatterDetails"))
                mbTopBarRef1Enabled = CStr(.Item("TopBarRef1"))
                mbTopBarRef2Enabled = CStr(.Item("TopBarRef2"))
                mbTopBarRef3Enabled = CStr(.Item("TopBarRef3"))
                mbTopBarYourRefEnabled = CStr(.Item("TopBarYourRef"))
                mbTopBarOldRefEnabled = CStr(.Item("TopBarOldRef"))
                mbTopBarRecordNoEnabled = CStr(.Item("TopBarRecordNo"))
                ' TopBarOriginalDebt and TopBarDebtBalance may be missing from the result. They
                ' are then set to "False" instead of staying Nothing, so their properties do not
                ' trigger another query.
                If oDs.Tables(0).Columns.Contains("TopBarOriginalDebt") Then
                    mbTopBarOriginalDebtEnabled = CStr(.Item("TopBarOriginalDebt"))
                Else
                    mbTopBarOriginalDebtEnabled = CStr(False)
                End If
                If oDs.Tables(0).Columns.Contains("TopBarDebtBalance") Then
                    mbTopBarDebtBalanceEnabled = CStr(.Item("TopBarDebtBalance"))
                Else
                    mbTopBarDebtBalanceEnabled = CStr(False)
                End If
            End With
        End If
    End Sub

    ''' <summary>
    ''' Boolean.TryParse accepts only "True" or "False", ignoring case and surrounding spaces.
    ''' Anything else, such as "1" or "Y", gives False.
    ''' </summary>
    Private Shared Function SafeConvertBoolean(ByVal sValue As String) As Boolean
        If String.IsNullOrEmpty(sValue) Then Return False
        Dim bOut As Boolean = False
        If Boolean.TryParse(sValue, bOut) Then Return bOut
        Return False
    End Function

    Public Shared ReadOnly Property TopBarMatterDetailsEnabled() As Boolean
        Get
            ' The load runs only while this field is Nothing. A successful load fills every flag,
            ' so later reads of any top-bar property use the cached text.
            If mbTopBarMatterDetailsEnabled Is Nothing Then GetTopBarSettings()
            Return SafeConvertBoolean(mbTopBarMatterDetailsEnabled)
        End Get
    End Property

    Public Shared ReadOnly Property TopBarRef1Enabled() As Boolean
        Get
            If mbTopBarRef1Enabled Is Nothing Then GetTopBarSettings()
            Return SafeConvertBoolean(mbTopBarRef1Enabled)
        End Get
    End Property

    Public Shared ReadOnly Property TopBarRef2Enabled() As Boolean
        Get
            If mbTopBarRef2Enabled Is Nothing Then GetTopBarSettings()
            Return SafeConvertBoolean(mbTopBarRef2Enabled)
        End Get
    End Property

    Public Shared ReadOnly Property TopBarRef3Enabled() As Boolean
        Get
            If mbTopBarRef3Enabled Is Nothing Then GetTopBarSettings()
            Return SafeConvertBoolean(mbTopBarRef3Enabled)
        End Get
    End Property

    Public Shared ReadOnly Property TopBarYourRefEnabled() As Boolean
        Get
            If mbTopBarYourRefEnabled Is Nothing Then GetTopBarSettings()
            Return SafeConvertBoolean(mbTopBarYourRefEnabled)
        End Get
    End Property

    Public Shared ReadOnly Property TopBarOldRefEnabled() As Boolean
        Get
            If mbTopBarOldRefEnabled Is Nothing Then GetTopBarSettings()
            Return SafeConvertBoolean(mbTopBarOldRefEnabled)
        End Get
    End Property

    Public Shared ReadOnly Property TopBarRecordNoEnabled() As Boolean
        Get
            If mbTopBarRecordNoEnabled Is Nothing Then GetTopBarSettings()
            Return SafeConvertBoolean(mbTopBarRecordNoEnabled)
        End Get
    End Property

    Public Shared ReadOnly Property TopBarOriginalDebtEnabled() As Boolean
        Get
            If mbTopBarOriginalDebtEnabled Is Nothing Then GetTopBarSettings()
            Return SafeConvertBoolean(mbTopBarOriginalDebtEnabled)
        End Get
    End Property

    Public Shared ReadOnly Property TopBarDebtBalanceEnabled() As Boolean
        Get
            If mbTopBarDebtBalanceEnabled Is Nothing Then GetTopBarSettings()
            Return SafeConvertBoolean(mbTopBarDebtBalanceEnabled)
        End Get
    End Property

    ''' <summary>
    ''' Reads and writes the debt balance text box on the main window's top bar directly. If the
    ''' window or any control along that path is missing, the getter returns Nothing and the setter
    ''' does nothing.
    ''' </summary>
    Public Shared Property TopBarDebtBalance() As String
        Get
            Try
                Return oMainWindow.ctrTopBar.ctrTopBarClientCase.txtDebtBalance.Text
            Catch ex As Exception

            End Try
            Return Nothing
        End Get
        Set(ByVal value As String)
            Try
                ' The assignment is skipped when the text box already shows the same value.
                If value = oMainWindow.ctrTopBar.ctrTopBarClientCase.txtDebtBalance.Text Then Return
                oMainWindow.ctrTopBar.ctrTopBarClientCase.txtDebtBalance.Text = value
            Catch ex As Exception

            End Try
        End Set
    End Property
#End Region

    ''' <summary>
    ''' Inserts the image bytes with the AddDocFolderUploadedImage statement and takes the scalar
    ''' result as the new id. It then decodes the same bytes into a frozen BitmapImage, caches the
    ''' image under that id, and returns the id through NewId.
    ''' </summary>
    Public Shared Sub StoreFolderIcon(ByVal oImg As Byte(), ByRef NewId As Int32)
        Dim oParams(0) As OleDbParameter
        oParams(0) = New OleDbParameter
        oParams(0).OleDbType = OleDbType.VarBinary
        oParams(0).Direction = ParameterDirection.Input
        oParams(0).Value = oImg

        ' The database insert runs first. If decoding below throws, the row exists but neither the
        ' cache entry nor NewId is set.
        Dim nNewId As Int32 = CInt(DBCode.moKHD.ExecuteScalar(ResCode.GetSQLStatement("AddDocFolderUploadedImage"), oParams, True))
        Dim oRetImg As System.Windows.Media.Imaging.BitmapImage = New System.Windows.Media.Imaging.BitmapImage
        Dim bMp As IO.MemoryStream = New IO.MemoryStream(oImg)
        oRetImg.BeginInit()
        ' With OnLoad, EndInit reads the whole stream into memory, which is why the stream can be
        ' closed right afterwards.
        oRetImg.CacheOption = System.Windows.Media.Imaging.BitmapCacheOption.OnLoad

        oRetImg.StreamSource = bMp
        oRetImg.EndInit()
        Try
            ' A frozen image is read-only and can be used from threads other than the one that
            ' created it.
            If oRetImg.CanFreeze Then
                oRetImg.Freeze()
            End If
        Catch
        End Try

        Try
            bMp.Close()
        Catch
        End Try
        Try
            bMp.Dispose()
        Catch
        End Try
        bMp = Nothing

        ' Add throws if the id is already cached, and NewId is assigned only after the add
        ' succeeds.
        moDocFolderIcons.Add(nNewId, oRetImg)
        NewId = nNewId
    End Sub

End Class
