' Gives shared helpers for modal MessageDialog prompts, a delayed opener for context popups,
' search-text splitting, HTML and number, date and time formatting, loading search index rows from
' the database, cached colour lookups, visual-tree walking and a timer-driven background folder
' check. The dialog helpers fill a MessageDialog, show it modally, then copy the picked action and
' checkbox states back through ByRef parameters. The colour functions stack three caches keyed by
' name plus RGB number: GetColour resolves the base colour, GetColourForBlackTextBackground
' lightens it, and GetColourValues turns both into hex strings. The popup and keep-alive helpers
' use WinForms timers, so their Tick handlers run on the UI thread, and each replaces any earlier
' timer or thread before starting another.
Imports System.Windows

Partial Public Class Globals

#Region "Popup"
    ''' <summary>
    ''' Holds the popup waiting for its delayed open; ShowContextPopup sets it and the timer Tick
    ''' handler clears it after opening.
    ''' </summary>
    Private Shared moPopup As System.Windows.Controls.Primitives.Popup

    ''' <summary>
    ''' Passes a timeout of 0, so the temporary-message shortcut never applies and a modal dialog is
    ''' shown unless auto log-off is in progress.
    ''' </summary>
    Public Shared Function ShowMessageWithOptions(ByVal oOwner As System.Windows.Window, ByVal sMessage As String, ByVal sTitle As String, ByVal nIcon As MessageDialog.IconType, ByVal sButtons As List(Of String), ByVal sTooltips As List(Of String), ByVal nDefaultButton As Integer, ByVal bShowDoNotShowAgain As Boolean, ByVal bShowDoNotShowAgainAndRemember As Boolean, ByRef DoNotShowAgainPicked As Boolean, ByRef DoNotShowAgainAndRememberPicked As Boolean, ShowTopMost As Boolean) As Integer
        Return ShowMessageWithTimeOutAndOptions(oOwner, sMessage, sTitle, nIcon, sButtons, sTooltips, nDefaultButton, bShowDoNotShowAgain, bShowDoNotShowAgainAndRemember, DoNotShowAgainPicked, DoNotShowAgainAndRememberPicked, ShowTopMost, 0)
    End Function
    ''' <summary>
    ''' Returns the dialog's ActionPicked value. During auto log-off it returns nDefaultButton at
    ''' once and leaves the ByRef flags as the caller passed them, because the return comes before
    ''' they are reset.
    ''' </summary>
    Public Shared Function ShowMessageWithTimeOutAndOptions(ByVal oOwner As System.Windows.Window, ByVal sMessage As String, ByVal sTitle As String, ByVal nIcon As MessageDialog.IconType, ByVal sButtons As List(Of String), ByVal sTooltips As List(Of String), ByVal nDefaultButton As Integer, ByVal bShowDoNotShowAgain As Boolean, ByVal bShowDoNotShowAgainAndRemember As Boolean, ByRef DoNotShowAgainPicked As Boolean, ByRef DoNotShowAgainAndRememberPicked As Boolean, ShowTopMost As Boolean, TimeOutSeconds As Integer) As Integer

        If IsAutoLoggingOff Then
            Return nDefaultButton
        End If

        DoNotShowAgainPicked = False
        DoNotShowAgainAndRememberPicked = False

        If String.IsNullOrEmpty(sTitle) Then sTitle = "<untitled>"

        ' Only an Information message with exactly one button and a positive timeout is handed to
        ' the ShowTemporaryMessage event. For example, Information, {"OK"} and 5 seconds raises
        ' the event and returns nDefaultButton without waiting. And evaluates every operand, so
        ' sButtons must not be Nothing even when the icon differs.
        If nIcon = MessageDialog.IconType.Information And sButtons.Count = 1 And TimeOutSeconds > 0 Then
            'popup temporary info messages
            RaiseEvent ShowTemporaryMessage(sTitle, sMessage, TimeOutSeconds)
            Return nDefaultButton
        End If


        Dim oWindow As New MessageDialog
        oWindow.Timeout = TimeOutSeconds
        oWindow.Title = sTitle
        If String.IsNullOrEmpty(sMessage) Then sMessage = "<no message>"
        oWindow.TheMessage = sMessage
        oWindow.MessageIcon = nIcon
        oWindow.sButtons = sButtons
        ' A Nothing tooltip list becomes an empty list, so the dialog always receives a list
        ' object.
        If sTooltips Is Nothing Then
            oWindow.sToolTips = New List(Of String)
        Else
            oWindow.sToolTips = sTooltips
        End If

        oWindow.nDefaultButton = nDefaultButton
        oWindow.ShowDoNotShow = bShowDoNotShowAgain
        oWindow.ShowDoNotShowAndRemember = bShowDoNotShowAgainAndRemember
        ' An exception while setting Owner is ignored, so the dialog still opens, just without an
        ' owner, rather than the call failing.
        Try
            oWindow.Owner = oOwner
        Catch : End Try
        If ShowTopMost Then
            oWindow.Topmost = True
        End If
        ' ShowDialog blocks until the window closes; only after that are the picked values valid
        ' to read.
        oWindow.ShowDialog()
        DoNotShowAgainPicked = oWindow.DoNotShowPicked
        DoNotShowAgainAndRememberPicked = oWindow.DoNotShowAndRememberPicked
        Dim p = oWindow.ActionPicked
        oWindow = Nothing
        Return p

    End Function
    ''' <summary>
    ''' Adds a document class lookup below the message. sDocumentClassPicked is both input and
    ''' output: its incoming value preselects the lookup, and after the dialog closes it receives
    ''' the lookup's value. When the class list cannot be loaded it returns 0 without showing
    ''' anything, after the ByRef flags have been reset. Unlike ShowMessageWithTimeOutAndOptions, it
    ''' applies no title or message placeholders and does not guard the Owner assignment.
    ''' </summary>
    Public Shared Function ShowMessageWithDocumentClassSelector(ByVal oOwner As System.Windows.Window, ByVal sMessage As String, ByVal sTitle As String, ByVal nIcon As MessageDialog.IconType, ByVal sButtons As List(Of String), ByVal sTooltips As List(Of String), ByVal nDefaultButton As Integer, ByVal bShowDoNotShowAgain As Boolean, ByVal bShowDoNotShowAgainAndRemember As Boolean, ByRef DoNotShowAgainPicked As Boolean, ByRef DoNotShowAgainAndRememberPicked As Boolean, ShowTopMost As Boolean, ByRef sDocumentClassPicked As String) As Integer

        If IsAutoLoggingOff Then
            Return nDefaultButton
        End If

        DoNotShowAgainPicked = False
        DoNotShowAgainAndRememberPicked = False


        Dim KHMessage As New MessageDialog
        KHMessage.Title = sTitle
        KHMessage.TheMessage = sMessage
        KHMessage.MessageIcon = nIcon
        KHMessage.sButtons = sButtons
        If sTooltips Is Nothing Then
            KHMessage.sToolTips = New List(Of String)
        Else
            KHMessage.sToolTips = sTooltips
        End If

        KHMessage.nDefaultButton = nDefaultButton
        KHMessage.ShowDoNotShow = bShowDoNotShowAgain
        KHMessage.ShowDoNotShowAndRemember = bShowDoNotShowAgainAndRemember
        KHMessage.Owner = oOwner
        If ShowTopMost Then KHMessage.Topmost = True

        ' Two columns: an auto-sized one for the caption and a star column that gives the lookup
        ' the remaining width.
        Dim oGrid As New Windows.Controls.Grid
        Dim oCol As New Windows.Controls.ColumnDefinition
        oCol.Width = GridLength.Auto
        oGrid.ColumnDefinitions.Add(oCol)
        oCol = New Windows.Controls.ColumnDefinition
        oCol.Width = New System.Windows.GridLength(1, GridUnitType.Star)
        oGrid.ColumnDefinitions.Add(oCol)
        oGrid.SetValue(Windows.Controls.Grid.RowProperty, 0)

        Dim oText As New System.Windows.Controls.TextBlock
        oText.VerticalAlignment = VerticalAlignment.Center
        oText.Margin = New Thickness(10, 5, 5, 5)
        oText.SetValue(Windows.Controls.Grid.ColumnProperty, 0)
        oText.Text = "Document Class:"
        oGrid.Children.Add(oText)

        Dim oData As DataSet = Nothing
        ' The class list is queried before the dialog is built into the window; any exception ends
        ' the method with 0.
        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("ListDocumentClasses")
        Catch
            Return 0
        End Try

        ' A missing DataSet or one without tables also returns 0, so the dialog only appears when
        ' a table can be bound.
        If oData Is Nothing Then
            Return 0
        ElseIf oData.Tables.Count = 0 Then
            oData.Dispose()
            oData = Nothing
            Return 0
        End If

        Dim oCMB As New MyLookupControl
        oCMB.Name = "oDocClass"
        oCMB.SetValue(Windows.Controls.Grid.ColumnProperty, 1)
        oCMB.VerticalAlignment = VerticalAlignment.Center
        oCMB.VerticalContentAlignment = VerticalAlignment.Center
        oCMB.Margin = New Thickness(5)
        oGrid.Children.Add(oCMB)
        If oData IsNot Nothing Then
            ' ValueMember is ClassCode, so the incoming sDocumentClassPicked is matched against
            ' class codes, not descriptions, and the value read back is a code.
            oCMB.ItemsSource = oData.Tables(0)
            oCMB.DisplayMember = "ClassDescription"
            oCMB.ValueMember = "ClassCode"
            oCMB.EditValue = sDocumentClassPicked
        End If
        oData.Dispose()
        oData = Nothing


        KHMessage.gBottomControls.Children.Add(oGrid)
        KHMessage.ShowDialog()
        ' Any failure converting EditValue to String is ignored, leaving sDocumentClassPicked with
        ' its incoming value.
        Try
            sDocumentClassPicked = oCMB.EditValue
        Catch ex As Exception

        End Try
        DoNotShowAgainPicked = KHMessage.DoNotShowPicked
        DoNotShowAgainAndRememberPicked = KHMessage.DoNotShowAndRememberPicked
        Dim nAction = KHMessage.ActionPicked

        ' The added controls are detached after the dialog has closed and its results have been
        ' read.
        oGrid.Children.Remove(oCMB)
        oGrid.Children.Remove(oText)
        oCMB = Nothing
        oText = Nothing
        KHMessage.gBottomControls.Children.Remove(oGrid)
        oGrid = Nothing
        KHMessage = Nothing
        Return nAction

    End Function
    ''' <summary>
    ''' Opens the popup 100 ms later through a timer rather than at once. A second call before the
    ''' tick replaces both the stored popup and the timer, so only the most recently requested popup
    ''' opens.
    ''' </summary>
    Public Shared Sub ShowContextPopup(ByVal oPopup As System.Windows.Controls.Primitives.Popup)
        moPopup = oPopup
        If mdtShowPopup IsNot Nothing Then
            mdtShowPopup.Enabled = False
            mdtShowPopup.Dispose()
        End If
        mdtShowPopup = New Windows.Forms.Timer
        mdtShowPopup.Interval = 100
        mdtShowPopup.Enabled = True
    End Sub

    ''' <summary>
    ''' Runs once: the timer is disabled and dropped before the popup opens, errors from IsOpen are
    ''' ignored, and the stored popup is cleared either way.
    ''' </summary>
    Private Shared Sub mdtShowPopup_Tick(sender As Object, e As EventArgs) Handles mdtShowPopup.Tick
        mdtShowPopup.Enabled = False
        mdtShowPopup = Nothing
        Try
            If moPopup IsNot Nothing Then moPopup.IsOpen = True
        Catch : End Try
        moPopup = Nothing
    End Sub
#End Region

    ''' <summary>
    ''' Returns Nothing, not an empty list, for null, empty or whitespace input. Quoted phrases stay
    ''' as single terms. For example, cat "big dog" x gives cat, big dog and x: spaces inside the
    ''' quotes become ***SP***, the quotes become spaces, the text is split at spaces and the
    ''' placeholder turns back into a space. A quote with no closing partner simply acts as a space.
    ''' </summary>
    Public Shared Function SplitSearchStrings(ByVal sSearchText As String) As List(Of String)
        Dim lstSearchStrings As New List(Of String)
        If String.IsNullOrEmpty(sSearchText) Then Return Nothing
        If sSearchText.Trim = "" Then Return Nothing
        'add quoted text first
        Dim i As Integer = sSearchText.IndexOf(ControlChars.Quote)
        Dim iEnd As Integer
        Dim sAfterText As String

        Do While i > -1
            'find next quote
            iEnd = sSearchText.IndexOf(ControlChars.Quote, i + 1)
            If iEnd = -1 Then Exit Do
            'replace all spaces between quotes with '***SP***'
            Dim sBefore As String = sSearchText.Substring(0, i + 1) & sSearchText.Substring(i + 1, iEnd - i - 1).Replace(" ", "***SP***")
            sAfterText = sSearchText.Substring(iEnd)
            ' The placeholder lengthens the text, so the closing quote's position is recomputed.
            ' For a "b c": i=2 and the old iEnd=6; sBefore becomes a "b***SP***c with length 13,
            ' which is the new index of the closing quote, and the next search starts at 14.
            iEnd = sBefore.Length
            sSearchText = sBefore & sAfterText
            'Find start of next quoted text
            i = sSearchText.IndexOf(ControlChars.Quote, iEnd + 1)
        Loop
        sSearchText = sSearchText.Replace(ControlChars.Quote, " ")
        'replace quotes with spaces, split at spaces and replace '***SP***' placeholder with a space
        Dim sList() As String = sSearchText.Split(" "c)
        ' Consecutive spaces produce empty entries in the split; these are skipped. Input that
        ' already contains ***SP*** also turns into a space.
        For Each sSearchText In sList
            If Not String.IsNullOrEmpty(sSearchText) Then
                If sSearchText.Trim <> "" Then lstSearchStrings.Add(sSearchText.Replace("***SP***", " "))
            End If
        Next
        Return lstSearchStrings
    End Function
    ''' <summary>
    ''' Null or empty input gives "". Line breaks become a marker that HtmlEncode leaves alone, then
    ''' become &lt;BR&gt; afterwards. CRLF is replaced before lone CR and LF so that one break
    ''' yields one &lt;BR&gt;, not two. For example, a&lt;b followed by CRLF and c gives
    ''' a&amp;lt;b&lt;BR&gt;c.
    ''' </summary>
    Public Shared Function HTMLEncode(ByVal sOriginal As String) As String
        Dim s As String = ""
        Dim x As String = ""

        If String.IsNullOrEmpty(sOriginal) Then Return ""

        sOriginal = sOriginal.Replace(ControlChars.NewLine, "**newline**")
        sOriginal = sOriginal.Replace(ControlChars.Cr, "**newline**")
        sOriginal = sOriginal.Replace(ControlChars.Lf, "**newline**")
        sOriginal = sOriginal.Replace("�", " ")
        sOriginal = System.Web.HttpUtility.HtmlEncode(sOriginal)

        sOriginal = sOriginal.Replace("**newline**", "<BR>")
        Return sOriginal

    End Function
    ''' <summary>
    ''' Formats with N2 in the current culture. For example, 1234.5 gives 1,234.50 under an en-US
    ''' culture. Nothing, DBNull or an unconvertible value gives zero formatted the same way.
    ''' </summary>
    Public Shared Function ConvertToCurrency(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return (0).ToString("N2")
        If IsDBNull(oValue) Then Return (0).ToString("N2")
        Try
            Return CDbl(oValue).ToString("N2")
        Catch
            Return (0).ToString("N2")
        End Try
    End Function
    ''' <summary>
    ''' A negative value is shown as its absolute amount in parentheses. For example, -1234.5 gives
    ''' (1,234.50). Conversion goes through Decimal, so a value outside Decimal's range falls to the
    ''' catch and returns zero.
    ''' </summary>
    Public Shared Function ConvertToCurrencyWithParentheses(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return (0).ToString("N2")
        If IsDBNull(oValue) Then Return (0).ToString("N2")
        Try
            Dim decValue As Decimal = CDec(oValue)
            If decValue >= 0 Then
                Return decValue.ToString("N2")
            End If

            decValue = -(decValue)
            Return "(" & decValue.ToString("N2") & ")"
        Catch
            Return (0).ToString("N2")
        End Try
    End Function
    ''' <summary>
    ''' nPlaces sets the N format's precision. For example, 3.14159 with 2 gives 3.14; with 0 it
    ''' gives 3. Unusable values give zero at that precision.
    ''' </summary>
    Public Shared Function ConvertToDec(ByVal oValue As Object, ByVal nPlaces As Integer) As String
        If oValue Is Nothing Then Return (0).ToString("N" & nPlaces.ToString)
        If IsDBNull(oValue) Then Return (0).ToString("N" & nPlaces.ToString)
        Try
            Return CDbl(oValue).ToString("N" & nPlaces.ToString)
        Catch
            Return (0).ToString("N" & nPlaces.ToString)
        End Try
    End Function
    ''' <summary>
    ''' Tries a normal date conversion first, then the fixed invariant patterns yyyyMMdd HH:mm and
    ''' yyyyMMdd HH:mm:ss. The result uses the current culture's short date format, or "" when every
    ''' attempt fails.
    ''' </summary>
    Public Shared Function ConvertToShortDate(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If IsDBNull(oValue) Then Return ""
        Try
            Return CDate(oValue).ToString("d")
        Catch
            Try
                Return DateTime.ParseExact(CStr(oValue), "yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture).ToString("d")
            Catch
                Try
                    Return DateTime.ParseExact(CStr(oValue), "yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture).ToString("d")
                Catch
                    Return ""
                End Try
            End Try
        End Try

    End Function
    ''' <summary>
    ''' Follows the same three-step parse as ConvertToShortDate but returns 24-hour HH:mm, for
    ''' example 14:05.
    ''' </summary>
    Public Shared Function ConvertToShortTime(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If IsDBNull(oValue) Then Return ""
        Try
            Return CDate(oValue).ToString("HH:mm")
        Catch
            Try
                Return DateTime.ParseExact(CStr(oValue), "yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture).ToString("HH:mm")
            Catch
                Try
                    Return DateTime.ParseExact(CStr(oValue), "yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture).ToString("HH:mm")
                Catch
                    Return ""
                End Try
            End Try
        End Try

    End Function
    ''' <summary>
    ''' Follows the same parse chain and returns HH:mm:ss. Text in the minutes-only pattern gets :00
    ''' seconds.
    ''' </summary>
    Public Shared Function ConvertToLongTime(ByVal oValue As Object) As String
        If oValue Is Nothing Then Return ""
        If IsDBNull(oValue) Then Return ""
        Try
            Return CDate(oValue).ToString("HH:mm:ss")
        Catch
            Try
                Return DateTime.ParseExact(CStr(oValue), "yyyyMMdd HH:mm", System.Globalization.CultureInfo.InvariantCulture).ToString("HH:mm:ss")
            Catch
                Try
                    Return DateTime.ParseExact(CStr(oValue), "yyyyMMdd HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture).ToString("HH:mm:ss")
                Catch
                    Return ""
                End Try
            End Try
        End Try

    End Function
    ''' <summary>
    ''' Normalises whitespace by trimming, turning vbNewLine into a space and collapsing runs of
    ''' spaces. Only text longer than nLength+20 is cut. With nLength 10 and 40 characters, it is
    ''' cut to 30; if the last space is at index 24 the result is 24 characters, but if the last
    ''' space is before index 10, all 30 characters are kept even when that ends mid-word. A lone CR
    ''' or LF and tabs are not replaced.
    ''' </summary>
    Public Shared Function CreateShortenedText(ByVal oValue As Object, ByVal nLength As Integer) As String
        Dim Value As String
        Try
            If oValue Is Nothing Then
                Value = ""
            ElseIf IsDBNull(oValue) Then
                Value = ""
            Else
                Value = oValue.ToString
            End If
        Catch
            Value = ""
        End Try
        Value = Value.Trim
        Value = Value.Replace(vbNewLine, " ")
        Do While Value.IndexOf("  ") > -1
            Value = Value.Replace("  ", " ")
        Loop
        If Value.Length > nLength + 20 Then
            Value = Value.Substring(0, nLength + 20)
            If Value.LastIndexOf(" ") > (nLength - 1) Then
                Value = Value.Substring(0, Value.LastIndexOf(" "))
            End If
        End If
        Return Value
    End Function

#Region "DTIndices"
    Public Shared Property msEvlavelDTSearchIndex As String
    Public Shared Property EvlavelDTSearchIndices As List(Of DTSearchIndex)
    ''' <summary>
    ''' Replaces the list with a new empty one before querying, so a failed load leaves an empty
    ''' list instead of the previous entries. An exception part-way keeps the rows added so far.
    ''' </summary>
    Public Shared Sub LoadDTSearchIndices()
        Dim oData As DataSet = Nothing
        EvlavelDTSearchIndices = New List(Of DTSearchIndex)
        Try
            oData = DBCode.FillDataSetWithoutTransactionStayConnected("ListDTIndices", "N")
            If oData IsNot Nothing Then
                If oData.Tables.Count > 0 Then
                    If oData.Tables(0).Rows.Count > 0 Then
                        Dim oIndex As DTSearchIndex
                        For Each oRow As DataRow In oData.Tables(0).Rows
                            oIndex = New DTSearchIndex
                            oIndex.ID = 0
                            ' A null ID is stored as 0.
                            If Not IsDBNull(oRow("ID")) Then oIndex.ID = CInt(oRow("ID"))
                            oIndex.IndexName = oRow("IndexName").ToString
                            ' The msOriginal fields keep the loaded name, path and type alongside
                            ' the editable values.
                            oIndex.msOriginalName = oIndex.IndexName
                            oIndex.IndexPath = oRow("IndexPath").ToString
                            oIndex.msOriginalPath = oIndex.IndexPath
                            oIndex.IndexType = oRow("IndexType").ToString
                            oIndex.msOriginalType = oIndex.IndexType
                            If IsDBNull(oRow("IncludeByDefault")) Then
                                oIndex.IncludeByDefault = 0
                            Else
                                oIndex.IncludeByDefault = CInt(oRow("IncludeByDefault"))
                            End If
                            ' Include starts with the same value as IncludeByDefault, where a null
                            ' becomes 0.
                            oIndex.Include = oIndex.IncludeByDefault
                            ' A null LocalIndexPath or LocalDTSearch is read as an empty
                            ' string.
                            oIndex.LocalIndexPath = oRow("LocalIndexPath").ToString
                            oIndex.LocalDTSearch = oRow("LocalDTSearch").ToString
                            EvlavelDTSearchIndices.Add(oIndex)
                            ' msEvlavelDTSearchIndex ends up as the path of the last Evlavel row
                            ' included by default. If there is no such row, it keeps its previous
                            ' value.
                            If oIndex.IndexType = "Evlavel" Then
                                If oIndex.IncludeByDefault = 1 Then
                                    msEvlavelDTSearchIndex = oIndex.IndexPath
                                End If
                            End If
                        Next
                    End If
                End If
            End If
        Catch
        End Try
        ' The DataSet is disposed whether the load succeeded or not.
        If oData IsNot Nothing Then
            oData.Dispose()
            oData = Nothing
        End If
    End Sub
#End Region

#Region "Colour"
    ''' <summary>
    ''' The four caches are keyed by sName joined with the number's text; for example, Red with -1
    ''' gives the key Red-1. These methods only read and add to them and never create them.
    ''' </summary>
    Private Shared mcolFileColours As Dictionary(Of String, System.Drawing.Color)
    Private Shared mcolBackgroundColours As Dictionary(Of String, System.Drawing.Color)
    Private Shared mcolFCStrings As Dictionary(Of String, String)
    Private Shared mcolBGStrings As Dictionary(Of String, String)
    ''' <summary>
    ''' On a cache miss it computes and stores both hex strings, then calls itself once; that second
    ''' call finds the key and returns. Both string caches are filled together, so a hit in
    ''' mcolBGStrings implies a hit in mcolFCStrings.
    ''' </summary>
    Public Shared Sub GetColourValues(ByVal sName As String, ByVal iRGB As Integer, ByRef sColourBG As String, ByRef sColour As String)
        Dim s As String = sName & iRGB.ToString
        If mcolBGStrings.ContainsKey(s) Then
            sColourBG = mcolBGStrings(s)
            sColour = mcolFCStrings(s)
            Exit Sub
        End If
        Dim oColor As System.Drawing.Color = GetColourForBlackTextBackground(sName, iRGB)
        mcolBGStrings.Add(s, GetColourCode(oColor))
        oColor = GetColour(sName, iRGB)
        mcolFCStrings.Add(s, GetColourCode(oColor))
        GetColourValues(sName, iRGB, sColourBG, sColour)

    End Sub
    ''' <summary>
    ''' Lightens the base colour in steps of ControlPaint.Light with 0.2 until its brightness
    ''' reaches 0.8, giving a pale background that black text can be read on. Transparent is cached
    ''' and returned unchanged.
    ''' </summary>
    Public Shared Function GetColourForBlackTextBackground(ByVal sName As String, ByVal iRGB As Integer) As System.Drawing.Color
        Dim s As String = sName & iRGB.ToString
        If mcolBackgroundColours.ContainsKey(s) Then
            Return mcolBackgroundColours(s)
        End If
        Dim oColor As System.Drawing.Color = GetColour(sName, iRGB)
        If oColor.Name = "Transparent" Then
            mcolBackgroundColours.Add(s, oColor)
            Return oColor
        End If

        Dim fBrightness As Single = oColor.GetBrightness
        Do While fBrightness < 0.8
            oColor = System.Windows.Forms.ControlPaint.Light(oColor, 0.2F)
            fBrightness = oColor.GetBrightness
        Loop
        mcolBackgroundColours.Add(s, oColor)
        Return oColor
    End Function
    ''' <summary>
    ''' Builds #FF followed by RR, GG and BB in hex, so alpha is always FF; for example, R=255,
    ''' G=128, B=0 gives #FFFF8000. Only a colour named Transparent returns the word Transparent.
    ''' </summary>
    Public Shared Function GetColourCode(ByVal oColor As System.Drawing.Color) As String

        If oColor.Name = "Transparent" Then Return "Transparent"
        Return $"#FF{oColor.R:X2}{oColor.G:X2}{oColor.B:X2}"


    End Function
    ''' <summary>
    ''' When iRGB is -1, the name is resolved with Color.FromName. Otherwise iRGB is read as RGB
    ''' with the alpha byte forced to FF; for example, 255 gives opaque blue. Each result is cached,
    ''' including the Transparent fallback returned after any exception.
    ''' </summary>
    Public Shared Function GetColour(ByVal sName As String, ByVal iRGB As Integer) As System.Drawing.Color
        Dim s As String = sName & iRGB.ToString
        If mcolFileColours.ContainsKey(s) Then Return mcolFileColours(s)
        Try
            Dim oColour As System.Drawing.Color

            If iRGB = -1 Then
                oColour = System.Drawing.Color.FromName(sName)
                ' Color.FromName gives a colour whose ARGB value is 0 for a name it does not know,
                ' so such names end up cached as Transparent.
                If oColour.ToArgb <> 0 Then
                    mcolFileColours.Add(s, oColour)
                    Return oColour
                Else
                    If sName.ToLower = "black" Then
                        mcolFileColours.Add(s, oColour)
                        Return oColour
                    End If
                    If iRGB = -1 Then
                        oColour = System.Drawing.Color.Transparent
                        mcolFileColours.Add(s, oColour)
                        Return oColour
                    End If

                End If
            End If
            oColour = System.Drawing.Color.FromArgb(iRGB Or &HFF000000)

            mcolFileColours.Add(s, oColour)
            Return oColour
        Catch
            Dim oColour As System.Drawing.Color = System.Drawing.Color.Transparent
            mcolFileColours.Add(s, oColour)
            Return oColour
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Walks the visual tree depth-first and appends every visual that has a non-empty Name, in
    ''' pre-order, to one list shared across the recursion. A named visual of a permitted type is
    ''' added but its children are not visited; unnamed visuals are not added, but their children
    ''' are still searched. An owner that is not a Visual returns the list unchanged.
    ''' </summary>
    Public Shared Function GetAllMyControls(ByVal oOwner As Object, Optional ByVal oSoFar As List(Of System.Windows.Media.Visual) = Nothing) As List(Of System.Windows.Media.Visual)
        Dim sName As String
        Dim sType As String
        Dim bIsPermitted As Boolean

        If oSoFar Is Nothing Then oSoFar = New List(Of System.Windows.Media.Visual)
        Dim oVisual As System.Windows.Media.Visual = Nothing
        Try
            oVisual = TryCast(oOwner, System.Windows.Media.Visual)
        Catch : End Try
        If oVisual IsNot Nothing Then
            sName = ""
            sType = ""
            bIsPermitted = False
            Try
                ' Name is read through late binding, so a visual without a Name member throws here
                ' and is treated as unnamed.
                sName = CType(oVisual, Object).Name
            Catch
            End Try


            If Not String.IsNullOrEmpty(sName) Then

                Try
                    sType = oVisual.GetType.Name
                Catch
                End Try
                If sType = "TextBox" Then
                    bIsPermitted = True
                ElseIf sType = "TextBlock" Then
                    bIsPermitted = True
                ElseIf sType = "TextEdit" Then
                    bIsPermitted = True
                ElseIf sType = "Label" Then
                    bIsPermitted = True
                ElseIf sType = "CheckBox" Then
                    bIsPermitted = True
                ElseIf sType = "RadioButton" Then
                    bIsPermitted = True
                End If
                ' When the short name does not match, the full type name is checked for a prefix.
                ' If reading FullName fails, sType keeps the short name.
                If Not bIsPermitted Then
                    Try
                        sType = oVisual.GetType.FullName
                    Catch
                    End Try
                    If sType.IndexOf("KHButtons") = 0 Then
                        bIsPermitted = True
                    ElseIf sType.IndexOf("DorreRa") = 0 Then
                        bIsPermitted = True
                    ElseIf sType.IndexOf("KHWPFMatSearch") = 0 Then
                        bIsPermitted = True
                    End If
                End If
                oSoFar.Add(oVisual)
            End If

            If Not bIsPermitted Then
                ' Now look for children controls
                For i As Integer = 0 To System.Windows.Media.VisualTreeHelper.GetChildrenCount(oVisual) - 1
                    Dim oChildVisual As System.Windows.Media.Visual = Nothing
                    oChildVisual = TryCast(System.Windows.Media.VisualTreeHelper.GetChild(oVisual, i), System.Windows.Media.Visual)
                    If oChildVisual IsNot Nothing Then
                        GetAllMyControls(oChildVisual, oSoFar) ' Recursive call
                    End If
                Next
            End If

        End If
        Return oSoFar

    End Function

    Private Shared mtKeepNetworkAlive As System.Threading.Thread
    ''' <summary>
    ''' Does nothing when UseAzureBlobStorage is set. Only one timer is created, so repeated calls
    ''' do not stack timers. The first tick comes after 1 s and later ticks every 60 s.
    ''' </summary>
    Public Shared Sub KeepNetworkAlive()
        If UseAzureBlobStorage Then Exit Sub
        If mdtKeepNetworkAlive Is Nothing Then
            mdtKeepNetworkAlive = New Windows.Forms.Timer
            mdtKeepNetworkAlive.Interval = 1000
            mdtKeepNetworkAlive.Enabled = True
        End If
    End Sub
    ''' <summary>
    ''' Stops the timer and aborts any check thread still running. Each step checks for Nothing, so
    ''' it can be called when nothing has started.
    ''' </summary>
    Public Shared Sub StopKeepingNetworkAlive()

        If mdtKeepNetworkAlive IsNot Nothing Then
            mdtKeepNetworkAlive.Stop()
            mdtKeepNetworkAlive.Enabled = False
            mdtKeepNetworkAlive = Nothing
        End If
        If mtKeepNetworkAlive IsNot Nothing Then
            If mtKeepNetworkAlive.IsAlive Then mtKeepNetworkAlive.Abort()
            mtKeepNetworkAlive = Nothing
        End If
    End Sub

    ''' <summary>
    ''' Aborts a check still running from the previous tick, so at most one check thread exists at a
    ''' time. It then sets the 60 s interval and runs CheckSCWPFolderExists on a new STA thread,
    ''' keeping the UI thread free while the folder is checked.
    ''' </summary>
    Private Shared Sub mdtKeepNetworkAlive_Tick(sender As Object, e As EventArgs) Handles mdtKeepNetworkAlive.Tick
        If mtKeepNetworkAlive IsNot Nothing Then
            If mtKeepNetworkAlive.IsAlive Then mtKeepNetworkAlive.Abort()
            mtKeepNetworkAlive = Nothing
        End If
        mdtKeepNetworkAlive.Interval = 60000
        mtKeepNetworkAlive = New System.Threading.Thread(Sub() CheckSCWPFolderExists(KHNetworkSecurity.NetworkSecurity.SCWPFolder))
        mtKeepNetworkAlive.SetApartmentState(System.Threading.ApartmentState.STA)
        mtKeepNetworkAlive.Start()
    End Sub

End Class
