Imports System.Windows
Imports System.Windows.Input
Imports KHSkins

Partial Public Class Activation
    Implements IDialog
    ''' <summary>
    ''' Mode string given to a constructor; the first constructor only reacts to "NewLicense",
    ''' "LicExpired" or "LicenseInfo", while the second stores whatever it is passed.
    ''' </summary>
    Private _LicenseType As String
    ''' <summary>
    ''' Days left on the current license, supplied by the second constructor; the same value is also
    ''' formatted into the warning message text.
    ''' </summary>
    Private _licenseValidRemainingDays As Integer
    ''' <summary>
    ''' Filled by FetchLicenseInformation from the first stored license row and compared in
    ''' CheckForLatestLicenseInformation; FetchCurrentLicenseInformation declares locals with the
    ''' same names, so it never changes this field or SerialKey.
    ''' </summary>
    Private ActivationKey As String = String.Empty
    ''' <summary>
    ''' An empty value after FetchLicenseInformation means no license row or an empty serial, which
    ''' CheckForLatestLicenseInformation reports as code 0.
    ''' </summary>
    Private SerialKey As String = String.Empty
    ''' <summary>
    ''' Picks the first panel from LicenseType and records it in PreviousPage (1 new, 2 expired, 3
    ''' info) so the back image can return to it; the string match is exact and case-sensitive, and
    ''' any other value shows no panel from this code and leaves PreviousPage at 0.
    ''' </summary>
    Public Sub New(ByVal LicenseType As String)

        ' This call is required by the designer.
        InitializeComponent()


        ' Add any initialization after the InitializeComponent() call.
        _LicenseType = LicenseType
        If LicenseType = "NewLicense" Then
            spinitialScreenForNewLicense.Visibility = Windows.Visibility.Visible
            PreviousPage = 1
        ElseIf LicenseType = "LicExpired" Then
            spLicenseExpiryWarning.Visibility = Windows.Visibility.Hidden
            spInitialScreenForLicExpired.Visibility = Windows.Visibility.Visible
            PreviousPage = 2
        ElseIf LicenseType = "LicenseInfo" Then
            ' This runs before the next line on purpose: with no stored key it calls
            ' ContinueTrail, which makes spTrailInformation visible, and the next line hides it
            ' again so only the license information panel shows.
            Call FetchCurrentLicenseInformation() 'Cannot expire. Show Info
            spTrailInformation.Visibility = Windows.Visibility.Hidden
            spLicenseExpiryWarning.Visibility = Windows.Visibility.Hidden
            spLicenseInformation.Visibility = Windows.Visibility.Visible
            PreviousPage = 3
        End If
        ' Called for its side effects: it fills txtMachineCode with the processor id and prefills
        ' the registration name; the returned id is not kept.
        Call getCPU_ID()

    End Sub

    ''' <summary>
    ''' Hides five panels but not spLicenseExpiryWarning or spOfflineLicenseActivation; callers that
    ''' need those hidden set them themselves.
    ''' </summary>
    Private Sub hideAllPages()
        spLicenseInformation.Visibility = Windows.Visibility.Hidden
        spTrailInformation.Visibility = Windows.Visibility.Hidden
        spActivation.Visibility = Windows.Visibility.Hidden
        spinitialScreenForNewLicense.Visibility = Windows.Visibility.Hidden
        spInitialScreenForLicExpired.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Constructor for the near-expiry warning: it always shows the warning panel whatever
    ''' LicenseType holds, and PreviousPage 4 lets the back image return to this panel.
    ''' </summary>
    Public Sub New(ByVal LicenseType As String, ByVal LicenseValidRemainingDays As Integer)

        ' This call is required by the designer.
        InitializeComponent()
        ' Add any initialization after the InitializeComponent() call.
        _LicenseType = LicenseType
        _licenseValidRemainingDays = LicenseValidRemainingDays
        Call hideAllPages()
        spLicenseExpiryWarning.Visibility = Windows.Visibility.Visible
        ' The three arguments fill the resource's placeholders in this order: remaining days,
        ' sales address, info address.
        txtLicenseWarningMessage.Text = ResCode.GetResourceString("LicenseWarningMessage", {Convert.ToString(LicenseValidRemainingDays), Globals.SalesEmailAddress, Globals.InfoEmailAddress})
        PreviousPage = 4
        Call getCPU_ID()
    End Sub

    ''' <summary>
    ''' Ctrl+V of a serial in the form "AAAAA-BBBBB-CCCCC-DDDDD-EEEEE" splits into five parts and
    ''' spreads them over the five boxes, then moves focus to the activate button; any other part
    ''' count falls through to normal auto-advance.
    ''' </summary>
    Private Sub txtSerial1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        ' KeyUp runs after the text box has handled the paste itself, so assigning the split parts
        ' replaces whatever the paste put into this box.
        If e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = Key.V Then
            Dim splitText As String() = Clipboard.GetText().ToString().Split("-")
            If splitText.Count = 5 Then
                txtSerial1.Text = splitText(0)
                txtSerial2.Text = splitText(1)
                txtSerial3.Text = splitText(2)
                txtSerial4.Text = splitText(3)
                txtSerial5.Text = splitText(4)
                btnActivate.Focus()
                e.Handled = True
                Exit Sub
            End If
        End If

        ' Segments are treated as five characters long; reaching five moves focus to the next box.
        If txtSerial1.Text.Length = 5 Then
            txtSerial2.Focus()
        End If
    End Sub

    ''' <summary>
    ''' KeyUp fires after the character is deleted, so removing the last character (for example "A"
    ''' to "") moves focus back at once; Exit Sub keeps a backspace from ever triggering the forward
    ''' advance.
    ''' </summary>
    Private Sub txtSerial2_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If e.Key = Key.Back Then
            If txtSerial2.Text.Length = 0 Then
                txtSerial1.Focus()
            End If
            Exit Sub
        End If

        If txtSerial2.Text.Length = 5 Then
            txtSerial3.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Same backspace-back and five-character-forward rule as the second box, linking boxes two and
    ''' four.
    ''' </summary>
    Private Sub txtSerial3_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If e.Key = Key.Back Then
            If txtSerial3.Text.Length = 0 Then
                txtSerial2.Focus()
            End If
            Exit Sub
        End If

        If txtSerial3.Text.Length = 5 Then
            txtSerial4.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Same rule, linking boxes three and five.
    ''' </summary>
    Private Sub txtSerial4_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If e.Key = Key.Back Then
            If txtSerial4.Text.Length = 0 Then
                txtSerial3.Focus()
            End If
            Exit Sub
        End If

        If txtSerial4.Text.Length = 5 Then
            txtSerial5.Focus()
        End If

    End Sub

    ''' <summary>
    ''' The last box has nowhere to advance to, so a full segment only marks the key event handled
    ''' and focus stays here.
    ''' </summary>
    Private Sub txtSerial5_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If e.Key = Key.Back Then
            If txtSerial5.Text.Length = 0 Then
                txtSerial4.Focus()
            End If
            Exit Sub
        End If

        If txtSerial5.Text.Length = 5 Then
            e.Handled = True
        End If

    End Sub

    ''' <summary>
    ''' Reads the date from the database through a ten-character output parameter and parses it as
    ''' an eight-digit year-month-day value with the invariant culture, so all license date checks
    ''' use the database's date rather than the local clock; any other shape throws FormatException.
    ''' </summary>
    Public Function GetServerDate() As Date
        Dim parResult As New OleDb.OleDbParameter("@Result", "")
        Dim params() As OleDb.OleDbParameter = {parResult}
        parResult.Direction = ParameterDirection.Output
        parResult.Size = 10
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("GetServerDate"), params, True)
        Return Date.ParseExact(parResult.Value, "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
    End Function
    ''' <summary>
    ''' Online activation: joins the five boxes with dashes, asks the license service for the key,
    ''' and treats "-" as an unknown serial. A key is accepted only when activation date &lt;=
    ''' server date &lt;= expiration date, and is then stored. Setting DialogResult closes a window
    ''' opened with ShowDialog and reports True, while the info page (PreviousPage 3) just closes.
    ''' </summary>
    Private Sub btnActivate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Try

            BusyOrNot.SetBusy()

            Dim objLicence As New LicenceService.Service1Client()
            Dim LicenseKey As String = String.Empty

            ' Empty boxes still contribute their dashes, so five empty boxes send "----".
            Dim Serialkey As String = txtSerial1.Text & "-" & txtSerial2.Text & "-" & txtSerial3.Text & "-" & txtSerial4.Text & "-" & txtSerial5.Text
            LicenseKey = objLicence.GetLicenseKeyBySerial(Serialkey)
            If LicenseKey <> "-" Then
                Dim serverDate As Date = GetServerDate()
                ' The decrypted key is split on "*"; elements 2, 4 and 6 each hold a "label:value"
                ' pair, and the value after the colon is used.
                Dim dtTemp As String() = Encryption.Decrypt(LicenseKey).Split("*")

                Dim LicenseActivateDate As Date
                ' An empty date value leaves the variable at Date's default minimum, so an empty
                ' activation date always passes the lower bound, and an empty expiration date
                ' always fails the upper bound and shows InvalidLicense.
                If dtTemp(2).Split(":")(1) <> String.Empty Then
                    LicenseActivateDate = Date.ParseExact(dtTemp(2).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                End If

                Dim LicenseExpirationDate As Date
                If dtTemp(4).Split(":")(1) <> String.Empty Then
                    LicenseExpirationDate = Date.ParseExact(dtTemp(4).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                End If

                ' CInt throws on a non-numeric count, which is caught by the general Catch below.
                Dim LicenseCount As Integer = CInt(dtTemp(6).Split(":")(1))
                ' VB's And evaluates both comparisons; both must hold for the date window to be
                ' valid.
                If LicenseActivateDate <= serverDate And LicenseExpirationDate >= serverDate Then

                    ' Nothing more happens here when UpdateValidLicense returns False, because
                    ' that method has already shown the duplicate warning or logged the error.
                    If UpdateValidLicense(Serialkey, LicenseKey) Then
                        If PreviousPage <> 3 Then
                            DialogResult = True
                        Else
                            Me.Close()
                        End If
                    End If
                Else 'These keys dates are Invalid
                    Dim buttons As New List(Of String)
                    buttons.Add(KHSkin.GetResourceString("OkButton"))
                    Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InvalidLicense"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
                End If
            Else  'Serial Key is Invalid
                Dim buttons As New List(Of String)
                buttons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InvalidSerialKey"), ResCode.GetResourceString("HeaderError"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
            End If


        Catch endpoint As System.ServiceModel.EndpointNotFoundException
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfigureLicenseError"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, buttons, Nothing, 1)
        Catch ex As Exception
            ' Matches the inner exception's message text against a fixed phrase to show the
            ' connection error; every other exception is only logged.
            If ex.InnerException.ToString.Contains("Unable to connect to the remote server") Then
                Dim buttons As New List(Of String)
                buttons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RemoteServerFailed"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, buttons, Nothing, 1)
            Else
                Application.LogHandledError(ex)
            End If
        End Try

    End Sub

    Private Sub btnCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub


    ''' <summary>
    ''' Stores the serial, the still-encrypted activation key and the registration name through the
    ''' UpdateValidLicenseInformation statement; its five-character output is converted with CBool.
    ''' True shows the success message, false shows the duplicate-license warning, and an exception
    ''' is logged and returns False.
    ''' </summary>
    Private Function UpdateValidLicense(ByVal SerialKey As String, ByVal ActivationKey As String) As Boolean
        Dim Status As Boolean = False
        Dim paramResult As New OleDb.OleDbParameter("@Result", 0)


        Try
            ' Both activation paths pass the encrypted key text, which is the form
            ' FetchCurrentLicenseInformation later decrypts.
            Dim params() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@SerialKey", SerialKey), New OleDb.OleDbParameter("@ActivationKey", ActivationKey), New OleDb.OleDbParameter("@RegisteredName", txtRegistrationName.Text), paramResult}
            paramResult.Direction = ParameterDirection.Output
            paramResult.Size = 5

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateValidLicenseInformation"), params, True)
            Status = CBool(paramResult.Value)
            If Status Then
                Dim buttons As New List(Of String)
                buttons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("RegistrationSuccessful"), ResCode.GetResourceString("Success"), MessageDialog.IconType.Information, buttons, Nothing, 1)
            Else
                Dim buttons As New List(Of String)
                buttons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DuplicateLicense"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
            End If


        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return Status
    End Function

    ''' <summary>
    ''' Which panel the back image returns to: 1 new license, 2 expired, 3 license info, 4 expiry
    ''' warning, 0 when the first constructor gets an unknown type.
    ''' </summary>
    Private PreviousPage As Integer
    ''' <summary>
    ''' Switches to the online activation panel; the offline link is shown and the online link
    ''' hidden, so the visible link always points to the other mode.
    ''' </summary>
    Private Sub btnMovetoActivateLicense_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        hideAllPages()
        spActivation.Visibility = Windows.Visibility.Visible
        txtOffline.Visibility = Windows.Visibility.Visible
        txtOnline.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Shows the trial panel and its remaining days through ContinueTrail.
    ''' </summary>
    Private Sub btnContinueTrail_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Call ContinueTrail()

    End Sub

    ''' <summary>
    ''' Asks the database how many trial days are left through a three-character output parameter.
    ''' With 12 days the count box shows 12 and "XXX" in the existing message becomes 12. With 0 or
    ''' fewer, for example -3, the count shows 0, btnTry is disabled and the expired text replaces
    ''' the message.
    ''' </summary>
    Private Sub ContinueTrail()
        spinitialScreenForNewLicense.Visibility = Windows.Visibility.Hidden
        spTrailInformation.Visibility = Windows.Visibility.Visible

        Dim DaysLeft As Integer = 0
        Dim parResult As New OleDb.OleDbParameter("@Result", 0)
        Dim params() As OleDb.OleDbParameter = {parResult}
        parResult.Direction = ParameterDirection.Output
        parResult.Size = 3

        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("ContinueWithTrail"), params, True)
        DaysLeft = CInt(parResult.Value)
        ' Assigning an Integer to Text relies on VB's implicit conversion to String.
        DaysRemaining.Text = DaysLeft
        If DaysLeft <= 0 Then
            btnTry.IsEnabled = False
            DaysRemaining.Text = 0
            txtLicenseRemainingMessage.Text = ResCode.GetResourceString("EvaluationExpired")
        Else
            ' Only the "XXX" placeholder in the message already on screen is replaced; the rest of
            ' the text is kept.
            txtLicenseRemainingMessage.Text = txtLicenseRemainingMessage.Text.Replace("XXX", DaysLeft)
            txtDaysRemaining.Text = ResCode.GetResourceString("EvaluationWarning", {DaysRemaining.Text})
        End If
    End Sub

    ''' <summary>
    ''' Cancel link: closes the window without setting DialogResult.
    ''' </summary>
    Private Sub txtCancel_MouseDown(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.Close()
    End Sub
    ''' <summary>
    ''' Same switch to online activation as btnMovetoActivateLicense_Click, used from the
    ''' new-license panel.
    ''' </summary>
    Private Sub btnNewLicenseActivate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        hideAllPages()
        spActivation.Visibility = Windows.Visibility.Visible
        txtOffline.Visibility = Windows.Visibility.Visible
        txtOnline.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Closes the expired-license screen without setting DialogResult.
    ''' </summary>
    Private Sub btnLicExpiredCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' From the trial, warning or info panels, shows online activation; it hides those three panels
    ''' directly instead of calling hideAllPages.
    ''' </summary>
    Private Sub btnActivateFromTrial_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        spTrailInformation.Visibility = Windows.Visibility.Hidden
        spLicenseExpiryWarning.Visibility = Windows.Visibility.Hidden
        spLicenseInformation.Visibility = Windows.Visibility.Hidden

        spActivation.Visibility = Windows.Visibility.Visible
        txtOffline.Visibility = Windows.Visibility.Visible
        txtOnline.Visibility = Windows.Visibility.Hidden


    End Sub

    ''' <summary>
    ''' Continuing the trial returns True, the same result a successful activation returns from a
    ''' modal window.
    ''' </summary>
    Private Sub btnTry_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        DialogResult = True
        Me.Close()
    End Sub

    ''' <summary>
    ''' Closes the window without setting DialogResult.
    ''' </summary>
    Private Sub btnRenewCancel_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Dismissing the expiry warning also returns True, so the caller gets the same result as when
    ''' the user accepts.
    ''' </summary>
    Private Sub btnCancelWarning_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        DialogResult = True
        Me.Close()
    End Sub


    ''' <summary>
    ''' Loads the stored license for display. If the first query throws, it runs the StayConnected
    ''' variant of the same statement. With a key, it decrypts it and shows serial, dates, instance
    ''' count, license length and days remaining. With no row or an empty key, it falls back to
    ''' evaluation mode through ContinueTrail. With no tables at all, nothing on screen changes.
    ''' </summary>
    Private Sub FetchCurrentLicenseInformation()
        Dim dsLicenseInfo As New DataSet
        Dim ActivationKey As String = String.Empty
        Dim SerialKey As String = String.Empty
        Try
            dsLicenseInfo = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchLicenseInformation"), True)
        Catch ex As Exception
            'preventing disconnect
            dsLicenseInfo = DBCode.FillDataSetWithoutTransactionStayConnected(ResCode.GetSQLStatement("FetchLicenseInformation"))
        End Try
        If dsLicenseInfo.Tables.Count > 0 Then
            If dsLicenseInfo.Tables(0).Rows.Count > 0 Then
                ' Only the first row is read; ToString turns a DBNull into an empty string, which
                ' sends the code to the evaluation branch.
                ActivationKey = CStr(dsLicenseInfo.Tables(0).Rows(0)("LicenseKey").ToString)
                SerialKey = CStr(dsLicenseInfo.Tables(0).Rows(0)("SerialKey").ToString)
            End If
            If Not String.IsNullOrEmpty(ActivationKey) Then
                Dim dtTemp As String() = Encryption.Decrypt(ActivationKey).Split("*")

                txtSerialNumber.Text = "Serial Key: " & SerialKey

                ' Fields 2 and 4 of the decrypted key are the activation and expiration dates in
                ' the same eight-digit format GetServerDate parses; the Date is turned into text
                ' by VB's string conversion in the current culture.
                txtActivationDate.Text = "Activation Date: " & Date.ParseExact(dtTemp(2).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

                txtExpirationDate.Text = "Expiration Date: " & Date.ParseExact(dtTemp(4).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)

                ' License length is the day difference between the two dates; for dates 365 days
                ' apart with a count of 5 this reads "License: 5 Instance for 365 Days".
                txtLicenseCount.Text = "License: " & dtTemp(6).Split(":")(1) & " Instance for " & Date.ParseExact(dtTemp(4).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture).Subtract(Date.ParseExact(dtTemp(2).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)).Days.ToString & " Days"
                txtActiveStatus.Text = "Status: Active"
                ' Remaining days are measured from the database date, so the value is negative
                ' once the expiration date has passed.
                txtDaysRemaining.Text = "Remaining: " & Date.ParseExact(dtTemp(4).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture).Subtract(GetServerDate()).Days.ToString & " Days"
            Else
                ' ContinueTrail fills the trial day fields; the lines after it replace the serial
                ' text with the evaluation label and hide the four license-detail lines.
                ContinueTrail()
                txtSerialNumber.Text = ResCode.GetResourceString("EvaluationMode")
                txtActivationDate.Visibility = Windows.Visibility.Hidden
                txtExpirationDate.Visibility = Windows.Visibility.Hidden
                txtLicenseCount.Visibility = Windows.Visibility.Hidden
                txtActiveStatus.Visibility = Windows.Visibility.Hidden
            End If
        End If
    End Sub

    ''' <summary>
    ''' Close image: shuts the window without setting DialogResult.
    ''' </summary>
    Private Sub Image_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        Me.Close()
    End Sub

    ''' <summary>
    ''' Back image: returns to the panel recorded in PreviousPage and hides both activation panels'
    ''' extras, so it works from either the online or the offline panel. With PreviousPage 0 it only
    ''' hides the offline panel and both mode links.
    ''' </summary>
    Private Sub Image_MouseUp_1(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)

        If PreviousPage = 1 Then
            spActivation.Visibility = Windows.Visibility.Hidden
            spTrailInformation.Visibility = Windows.Visibility.Hidden
            spinitialScreenForNewLicense.Visibility = Windows.Visibility.Visible
        ElseIf PreviousPage = 2 Then
            spActivation.Visibility = Windows.Visibility.Hidden
            spInitialScreenForLicExpired.Visibility = Windows.Visibility.Visible
        ElseIf PreviousPage = 3 Then
            spActivation.Visibility = Windows.Visibility.Hidden
            spLicenseInformation.Visibility = Windows.Visibility.Visible
        ElseIf PreviousPage = 4 Then
            spActivation.Visibility = Windows.Visibility.Hidden
            spLicenseExpiryWarning.Visibility = Windows.Visibility.Visible
        End If
        ' Run for every PreviousPage value so the offline panel and both mode links never stay
        ' visible after going back.
        spOfflineLicenseActivation.Visibility = Windows.Visibility.Hidden
        txtOnline.Visibility = Windows.Visibility.Hidden
        txtOffline.Visibility = Windows.Visibility.Hidden

    End Sub

    ''' <summary>
    ''' Switches from online to offline activation; the online link becomes the way back.
    ''' </summary>
    Private Sub txtOffline_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        spActivation.Visibility = Windows.Visibility.Hidden
        spOfflineLicenseActivation.Visibility = Windows.Visibility.Visible
        txtOnline.Visibility = Windows.Visibility.Visible
        txtOffline.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Switches from offline to online activation; the offline link becomes the way back.
    ''' </summary>
    Private Sub txtOnline_MouseUp(ByVal sender As System.Object, ByVal e As System.Windows.Input.MouseButtonEventArgs)
        spOfflineLicenseActivation.Visibility = Windows.Visibility.Hidden
        spActivation.Visibility = Windows.Visibility.Visible
        txtOffline.Visibility = Windows.Visibility.Visible
        txtOnline.Visibility = Windows.Visibility.Hidden
    End Sub

    ''' <summary>
    ''' Offline activation: after form validation, it decrypts the pasted activation key and
    ''' requires the embedded name to match the registration name (ignoring case), the embedded
    ''' serial to equal the dash-joined offline boxes, and the date window to hold. Every failure
    ''' ends in Status False and one InvalidLicense message. A validation failure has already shown
    ''' its own message and keeps Status True, so no second message appears.
    ''' </summary>
    Private Sub btnActivateOfflineLicense_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        Dim Status As Boolean = True
        If ValidateOfflineRegistrationForm() Then

            Dim LicenseKey As String = String.Empty
            Dim registeredname As String = String.Empty
            Dim Serialkey As String = String.Empty
            ' The server date and the typed serial are read before decryption so all the checks
            ' below compare against the same values.
            Dim serverDate As Date = GetServerDate()
            Dim onlineSerialKey As String = String.Empty
            onlineSerialKey = GetOnlineSerialKey()
            Try
                ' A decryption exception is swallowed, which leaves LicenseKey empty and sends the
                ' code to the invalid branch.
                LicenseKey = Encryption.Decrypt(txtActivationKey.Text)
            Catch ex As Exception

            End Try

            If LicenseKey <> String.Empty Then

                ' Fields 2, 4, 6, 8 and 10 hold "label:value" pairs for activation date,
                ' expiration date, count, registered name and serial; the value after each colon
                ' is used.
                Dim dtTemp As String() = LicenseKey.Split("*")
                Dim LicenseActivateDate As Date
                Dim LicenseExpirationDate As Date
                Dim LicenseCount As Integer

                ' With too few parts Status becomes False, but execution continues. The registered
                ' name stays empty, and validation has guaranteed a non-empty registration name,
                ' so the name check below also fails.
                If dtTemp.Count >= 10 Then
                    If dtTemp(2).Split(":")(1) <> String.Empty Then
                        LicenseActivateDate = Date.ParseExact(dtTemp(2).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                    End If
                    If dtTemp(4).Split(":")(1) <> String.Empty Then
                        LicenseExpirationDate = Date.ParseExact(dtTemp(4).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                    End If
                    LicenseCount = CInt(dtTemp(6).Split(":")(1))
                    registeredname = dtTemp(8).Split(":")(1)
                    Serialkey = dtTemp(10).Split(":")(1)
                Else
                    'invalid license key
                    Status = False
                End If
                ' Both sides are lowercased, so the name comparison ignores case; the serial
                ' comparison below is exact.
                If registeredname.ToLower = txtRegistrationName.Text.ToLower Then
                    If Serialkey = onlineSerialKey Then
                        If LicenseActivateDate <= serverDate And LicenseExpirationDate >= serverDate Then

                            ' Stores the activation key exactly as typed, still encrypted,
                            ' matching what the online path stores.
                            If UpdateValidLicense(Serialkey, txtActivationKey.Text) Then
                                If PreviousPage <> 3 Then
                                    DialogResult = True
                                Else
                                    Me.Close()
                                End If
                            End If
                        Else 'These keys dates are Invalid
                            Status = False
                        End If
                    Else
                        Status = False
                    End If
                Else
                    Status = False
                End If
            Else  'Serial Key is Invalid
                Status = False
            End If
        End If

        If Not Status Then
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("InvalidLicense"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
        End If
    End Sub

    ''' <summary>
    ''' Joins the non-empty offline boxes with dashes, skipping an empty box together with its dash.
    ''' All five filled gives "AAAAA-BBBBB-CCCCC-DDDDD-EEEEE"; box five empty leaves a trailing
    ''' dash. The offline handler only calls this after validation has required all five boxes.
    ''' </summary>
    Public Function GetOnlineSerialKey() As String
        Dim onlineSerialKey As String = String.Empty
        If txtOfflineSerial1.Text <> String.Empty Then
            onlineSerialKey = txtOfflineSerial1.Text & "-"
        End If
        If txtOfflineSerial2.Text <> String.Empty Then
            onlineSerialKey = onlineSerialKey & txtOfflineSerial2.Text & "-"
        End If
        If txtOfflineSerial3.Text <> String.Empty Then
            onlineSerialKey = onlineSerialKey & txtOfflineSerial3.Text & "-"
        End If
        If txtOfflineSerial4.Text <> String.Empty Then
            onlineSerialKey = onlineSerialKey & txtOfflineSerial4.Text & "-"
        End If
        If txtOfflineSerial5.Text <> String.Empty Then
            onlineSerialKey = onlineSerialKey & txtOfflineSerial5.Text
        End If
        Return onlineSerialKey
    End Function
    ''' <summary>
    ''' Checks, in order, the registration name, then all five offline serial boxes, then the
    ''' activation key; only the first failure is reported. Whitespace-only text counts as filled.
    ''' </summary>
    Public Function ValidateOfflineRegistrationForm() As Boolean
        Dim valid As Boolean = True
        If txtRegistrationName.Text = String.Empty Then
            valid = False
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterRegister"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, buttons, Nothing, 1)
        ElseIf txtOfflineSerial1.Text = String.Empty Or txtOfflineSerial2.Text = String.Empty Or txtOfflineSerial3.Text = String.Empty Or txtOfflineSerial4.Text = String.Empty Or txtOfflineSerial5.Text = String.Empty Then
            valid = False
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterSerialKey"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, buttons, Nothing, 1)
        ElseIf txtActivationKey.Text = String.Empty Then
            valid = False
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("EnterLicenseKey"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, buttons, Nothing, 1)
        End If
        Return valid
    End Function

    ''' <summary>
    ''' Queries WMI's Win32_Processor class and keeps the ProcessorId of the first instance
    ''' returned, showing it in txtMachineCode; later processors are skipped by the empty check. It
    ''' also prefills the registration name from the trimmed global licensed name when one is set.
    ''' </summary>
    Public Function getCPU_ID() As String

        Dim ProcessorId As String = String.Empty
        Dim classOne As System.Management.ManagementClass
        classOne = New System.Management.ManagementClass("Win32_Processor")
        Dim classOneObjectCollection As System.Management.ManagementObjectCollection = _
         classOne.GetInstances
        For Each oReturn As System.Management.ManagementObject In classOneObjectCollection
            If ProcessorId = String.Empty Then
                ProcessorId = oReturn.Properties("ProcessorId").Value.ToString()
                txtMachineCode.Text = ProcessorId
            End If

        Next oReturn
        If Not String.IsNullOrEmpty(Globals.gLicensedName) Then
            txtRegistrationName.Text = Globals.gLicensedName.Trim()
        End If
        Return ProcessorId

    End Function

    ''' <summary>
    ''' Offline counterpart of the first online box: a five-part dash-separated paste fills all
    ''' offline boxes and focuses the offline activate button.
    ''' </summary>
    Private Sub txtOfflineSerial1_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If e.KeyboardDevice.Modifiers = ModifierKeys.Control And e.Key = Key.V Then
            Dim splitText As String() = Clipboard.GetText().ToString().Split("-")
            If splitText.Count = 5 Then
                txtOfflineSerial1.Text = splitText(0)
                txtOfflineSerial2.Text = splitText(1)
                txtOfflineSerial3.Text = splitText(2)
                txtOfflineSerial4.Text = splitText(3)
                txtOfflineSerial5.Text = splitText(4)
                btnActivateOfflineLicense.Focus()
                e.Handled = True
                Exit Sub
            End If
        End If

        If txtOfflineSerial1.Text.Length = 5 Then
            txtOfflineSerial2.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Same backspace-back and five-character-forward rule as the online boxes, for offline boxes
    ''' one to three.
    ''' </summary>
    Private Sub txtOfflineSerial2_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If e.Key = Key.Back Then
            If txtOfflineSerial2.Text.Length = 0 Then
                txtOfflineSerial1.Focus()
            End If
            Exit Sub
        End If

        If txtOfflineSerial2.Text.Length = 5 Then
            txtOfflineSerial3.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Same rule, linking offline boxes two and four.
    ''' </summary>
    Private Sub txtOfflineSerial3_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If e.Key = Key.Back Then
            If txtOfflineSerial3.Text.Length = 0 Then
                txtOfflineSerial2.Focus()
            End If
            Exit Sub
        End If

        If txtOfflineSerial3.Text.Length = 5 Then
            txtOfflineSerial4.Focus()
        End If
    End Sub

    ''' <summary>
    ''' Same rule, linking offline boxes three and five.
    ''' </summary>
    Private Sub txtOfflineSerial4_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If e.Key = Key.Back Then
            If txtOfflineSerial4.Text.Length = 0 Then
                txtOfflineSerial3.Focus()
            End If
            Exit Sub
        End If

        If txtOfflineSerial4.Text.Length = 5 Then
            txtOfflineSerial5.Focus()
        End If

    End Sub

    ''' <summary>
    ''' Unlike the last online box, a full fifth offline box moves focus on to the offline activate
    ''' button.
    ''' </summary>
    Private Sub txtOfflineSerial5_KeyUp(ByVal sender As Object, ByVal e As System.Windows.Input.KeyEventArgs)

        If e.Key = Key.Back Then
            If txtOfflineSerial5.Text.Length = 0 Then
                txtOfflineSerial4.Focus()
            End If
            Exit Sub
        End If

        If txtOfflineSerial5.Text.Length = 5 Then
            btnActivateOfflineLicense.Focus()
        End If

    End Sub
    ''' <summary>
    ''' Same query and fallback as FetchCurrentLicenseInformation, but stores the first row's key
    ''' and serial in the class fields. With no tables or no rows the fields keep their previous
    ''' values, which start empty.
    ''' </summary>
    Public Sub FetchLicenseInformation()
        Dim dsLicenseInfo As New DataSet
        Try
            dsLicenseInfo = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("FetchLicenseInformation"), True)
        Catch ex As Exception
            dsLicenseInfo = DBCode.FillDataSetWithoutTransactionStayConnected(ResCode.GetSQLStatement("FetchLicenseInformation"))
        End Try
        If dsLicenseInfo.Tables.Count > 0 Then
            If dsLicenseInfo.Tables(0).Rows.Count > 0 Then
                Me.ActivationKey = CStr(dsLicenseInfo.Tables(0).Rows(0)("LicenseKey").ToString)
                Me.SerialKey = CStr(dsLicenseInfo.Tables(0).Rows(0)("SerialKey").ToString)
            End If
        End If

    End Sub


    ''' <summary>
    ''' Passes the database name from EvlavelDatabase to the FrameworkLicenseCount statement and
    ''' returns its five-character output converted with CInt.
    ''' </summary>
    Public Function GetLicenseUsageCount() As Integer
        Dim val As Integer
        Dim strDatabase As String = DBCode.moKHD.EvlavelDatabase()

        Dim parResult As New OleDb.OleDbParameter("@Result", 0)
        Dim params() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@Database", strDatabase), parResult}
        parResult.Direction = ParameterDirection.Output
        parResult.Size = 5
        DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("FrameworkLicenseCount"), params, True)
        val = CInt(parResult.Value)

        Return val
    End Function

    '0 no serial key stored (proceed with trail)
    '1 license usage exceeds the licensed count
    '2 no change (or serial key not found)
    '3 current license information updated
    '4 new license dates are invalid
    Public Function CheckForLatestLicenseInformation() As Integer

        ' Starts at 0, so a service failure before any branch sets a value returns 0, the same
        ' code as "no serial key stored".
        Dim val As Integer = 0
        Dim objLicence As New LicenceService.Service1Client()

        Dim LicenseKey As String = String.Empty
        Dim dtTemp As String()
        Dim LicenseActivateDate As Date
        Dim LicenseExpirationDate As Date
        Dim LicenseCountCurrent As Integer = 0
        ' The database date is read outside the Try, so a failure here reaches the caller instead
        ' of being logged.
        Dim serverDate As Date = GetServerDate()
        Dim LicenseCount As Integer = 0

        Try

            'Fetch Local License if any:
            Call FetchLicenseInformation()
            ' Depends on FetchLicenseInformation having just filled the fields; an empty serial
            ' ends the check before the service is contacted.
            If Me.SerialKey = String.Empty Then
                Return 0
            End If
            'check online with the stored serial 
            LicenseKey = objLicence.GetLicenseKeyBySerial(Me.SerialKey)
            If LicenseKey <> "-" Then
                ' Compares the encrypted strings directly; the stored key is the same encrypted
                ' form the service returns.
                If LicenseKey = Me.ActivationKey Then
                    'there is no change
                    val = 2
                Else
                    'there is a new activation key, check if it is valid
                    LicenseCount = GetLicenseUsageCount()
                    dtTemp = Encryption.Decrypt(LicenseKey).Split("*")
                    LicenseActivateDate = Date.ParseExact(dtTemp(2).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                    LicenseExpirationDate = Date.ParseExact(dtTemp(4).Split(":")(1), "yyyyMMdd", System.Globalization.CultureInfo.InvariantCulture)
                    LicenseCountCurrent = CInt(dtTemp(6).Split(":")(1))
                    If LicenseActivateDate <= serverDate And LicenseExpirationDate >= serverDate Then
                        ' Usage may equal the licensed count. With 5 licensed, a usage of 5 gives
                        ' 3 and stores the key, while a usage of 6 gives 1 and stores nothing.
                        If LicenseCount > LicenseCountCurrent Then
                            val = 1
                        Else
                            val = 3
                            Call UpdateWithValidNewLicense(Me.SerialKey, LicenseKey)
                        End If
                    Else 'These keys dates are Invalid
                        val = 4
                    End If
                End If
            Else 'Serial Key is Invalid (withdrawn Fraud or Any other reason)
                val = 2
            End If

        Catch endpoint As System.ServiceModel.EndpointNotFoundException
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfigureLicenseError"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, buttons, Nothing, 1)
            Return val
        Catch fault As ServiceModel.FaultException
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ConfigureLicenseError"), ResCode.GetResourceString("ErrorHeader"), MessageDialog.IconType.Critical, buttons, Nothing, 1)
            Return val
        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return val
    End Function

    ''' <summary>
    ''' Only code 3 refreshes the info panel and announces the new license; every other code leaves
    ''' the screen unchanged.
    ''' </summary>
    Private Sub btnCheckForUpdate_Click(ByVal sender As System.Object, ByVal e As System.Windows.RoutedEventArgs)
        If CheckForLatestLicenseInformation() = 3 Then
            Call FetchCurrentLicenseInformation()
            Dim buttons As New List(Of String)
            buttons.Add(KHSkin.GetResourceString("OkButton"))
            Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("NewLicenseUpdated"), ResCode.GetResourceString("Information"), MessageDialog.IconType.Information, buttons, Nothing, 1)
        End If
    End Sub

    ''' <summary>
    ''' Runs the same UpdateValidLicenseInformation statement as UpdateValidLicense but stays silent
    ''' on success, showing only the duplicate-license warning on failure. The registration name
    ''' comes from the text box that getCPU_ID prefilled.
    ''' </summary>
    Private Function UpdateWithValidNewLicense(ByVal SerialKey As String, ByVal ActivationKey As String) As Boolean
        Dim Status As Boolean = False
        Dim paramResult As New OleDb.OleDbParameter("@Result", 0)


        Try
            Dim params() As OleDb.OleDbParameter = {New OleDb.OleDbParameter("@SerialKey", SerialKey), New OleDb.OleDbParameter("@ActivationKey", ActivationKey), New OleDb.OleDbParameter("@RegisteredName", txtRegistrationName.Text), paramResult}
            paramResult.Direction = ParameterDirection.Output
            paramResult.Size = 5

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("UpdateValidLicenseInformation"), params, True)
            Status = CBool(paramResult.Value)
            If Not Status Then
                Dim buttons As New List(Of String)
                buttons.Add(KHSkin.GetResourceString("OkButton"))
                Globals.ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("DuplicateLicense"), ResCode.GetResourceString("Warning"), MessageDialog.IconType.Warning, buttons, Nothing, 1)
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
        Return Status
    End Function

#Region "ImplementIDialog"
    ''' <summary>
    ''' These IDialog hooks have empty bodies here; the window's outcome is decided by its button
    ''' handlers through DialogResult and Close.
    ''' </summary>
    Public Sub AfterLoad() Implements IDialog.AfterLoad

    End Sub

    Private _Cancelled As Boolean
    ''' <summary>
    ''' Plain property backed by _Cancelled; nothing in this class sets it.
    ''' </summary>
    Public Property Cancelled() As Boolean Implements IDialog.Cancelled
        Get
            Return _Cancelled
        End Get
        Set(ByVal value As Boolean)
            _Cancelled = value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel

    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers

    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState

    End Sub
#End Region
End Class
