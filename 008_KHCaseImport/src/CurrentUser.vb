' Keeps the signed-in handler's identity in shared properties and applies that handler's screen
' restrictions to WPF windows and their named controls. SetControlAccess resolves a form name from
' the object it is given and asks ControlSettings for that form's rules. ControlSettings keeps one
' shared XML cache, built from the GetControlSettings query, and rebuilds it whenever the cache is
' empty or was built for another handler. Each restricted control is disabled, hidden or
' collapsed, and change handlers are attached to it. If anything later re-enables or re-shows the
' control, the handlers walk up the logical tree to find the owning form, look the rule up again
' and reapply it.
Option Explicit On

Imports System.Xml
Imports System.Windows
Imports System.Runtime.CompilerServices
Imports DevExpress.Xpf.NavBar

Public Class CurrentUser

#Region "Current Handler"
    ''' <summary>
    ''' Key passed to GetControlSettings and written on the cache root. Assigning a different value
    ''' is enough to make the next rule lookup reload for the new handler.
    ''' </summary>
    Public Shared Property msCurrentHandler As String = ""
    Public Shared Property msCurrentHandlerTeam As String = ""
    Public Shared Property msCurrentHandlerName As String = ""
    Public Shared Property msCurrentHandlerEmail As String = ""
    Public Shared Property mnCurrentHandlerPrivileges As Int64

#End Region

#Region "Security / UI Hash"
    ''' <summary>
    ''' Nothing means the rules are not loaded yet or the last query threw. ControlSettings loads
    ''' again in either case, so a failed query is retried on the next lookup.
    ''' </summary>
    Private Shared moControlSettings As XmlDocument

    ''' <summary>
    ''' Builds the per-handler cache as &lt;User Handler&gt;&lt;Form name&gt;&lt;Control name
    ''' DisableMode/&gt;&lt;/Form&gt;&lt;/User&gt;. If the query fails, the cache is cleared so the
    ''' next lookup loads again. If it returns no rows, the cache keeps only the root, so every
    ''' screen stays unrestricted and the load is not repeated until the handler changes.
    ''' </summary>
    Private Shared Sub LoadControlSettings()

        moControlSettings = New XmlDocument

        Dim oElmRoot As XmlElement = moControlSettings.CreateElement("User")
        moControlSettings.AppendChild(oElmRoot)

        Dim oAttr As XmlAttribute = moControlSettings.CreateAttribute("Handler")
        oAttr.Value = msCurrentHandler

        oElmRoot.Attributes.SetNamedItem(oAttr)
        Dim oDT As DataTable = Nothing

        Try
            ' Any exception, including a result with no tables, leaves the cache Nothing. Callers
            ' then get no rules and apply no restrictions.
            oDT = DBCode.FillDataSetStayConnected("GetControlSettings", New String() {msCurrentHandler}).Tables(0)
        Catch
            moControlSettings = Nothing
            Exit Sub
        End Try

        If oDT IsNot Nothing Then

            If oDT.Rows.Count = 0 Then
                oDT.Dispose()
                oDT = Nothing
                Exit Sub
            End If

            For Each oDR As DataRow In oDT.Rows

                ' An existing Form element is reused, so rows for one form are grouped whatever
                ' order they come in. For example, rows (A,b1), (B,x), (A,b2) give form A the
                ' controls b1 and b2.
                Dim oElmForm As XmlElement = DirectCast(oElmRoot.SelectSingleNode(CStr("Form[@name=""" + oDR("FormName") + """]")), XmlElement)
                If oElmForm Is Nothing Then
                    oElmForm = moControlSettings.CreateElement("Form")
                    oElmRoot.AppendChild(oElmForm)
                    oAttr = moControlSettings.CreateAttribute("name")
                    oAttr.Value = CStr(oDR("FormName"))
                    oElmForm.Attributes.SetNamedItem(oAttr)

                End If

                Dim oElmNew As XmlElement = moControlSettings.CreateElement("Control")
                oElmForm.AppendChild(oElmNew)
                oAttr = moControlSettings.CreateAttribute("name")
                oAttr.Value = CStr(oDR("ControlName"))
                oElmNew.Attributes.SetNamedItem(oAttr)

                oAttr = moControlSettings.CreateAttribute("DisableMode")
                ' Only the codes 0, 1 and 2 get a name. Any other code leaves the attribute empty,
                ' and SetControlAccess and the change handlers treat an empty value as "Disable".
                Select Case oDR("DisableMode")
                    Case 0
                        oAttr.Value = "Disable"
                    Case 1
                        oAttr.Value = "Hide"
                    Case 2
                        oAttr.Value = "Collapse"
                End Select
                oElmNew.Attributes.SetNamedItem(oAttr)

            Next

            oDT.Dispose()
            oDT = Nothing

        End If

    End Sub

    ''' <summary>
    ''' Returns the cached Form element for FormName, or Nothing when the load failed or there are
    ''' no rules for that form. Nothing means the screen is unrestricted.
    ''' </summary>
    Private Shared Function ControlSettings(ByVal FormName As String, ByVal FullName As String) As XmlElement

        If moControlSettings Is Nothing Then
            LoadControlSettings()
        End If

        If moControlSettings Is Nothing Then Return Nothing

        Dim eRoot As XmlElement = DirectCast(moControlSettings.SelectSingleNode("User"), XmlElement)

        ' A load always writes a root carrying a Handler attribute, so these checks reload at most
        ' once before the lookup settles.
        If eRoot Is Nothing Then
            LoadControlSettings()
            Return ControlSettings(FormName, FullName)
        End If

        Dim aHandler As XmlAttribute = DirectCast(eRoot.Attributes.GetNamedItem("Handler"), XmlAttribute)

        If aHandler Is Nothing Then
            LoadControlSettings()
            Return ControlSettings(FormName, FullName)
        End If

        ' Changing msCurrentHandler is enough to switch users: the next lookup finds the cached
        ' Handler attribute no longer matches and reloads. Each recursive call ends because
        ' LoadControlSettings either writes a root with the current handler or leaves the cache
        ' empty, in which case the lookup returns Nothing.
        If aHandler.Value <> msCurrentHandler Then
            LoadControlSettings()
            Return ControlSettings(FormName, FullName)
        End If

        ' FormName must equal the name stored from the FormName column. Callers pass a runtime
        ' type name or a window's Name here.
        Return DirectCast(eRoot.SelectSingleNode("Form[@name=""" & FormName & """]"), XmlElement)

    End Function

    ''' <summary>
    ''' Applies the current handler's rules to oMe and its logical descendants. FindLogicalNode
    ''' searches the tree as it stands at the time of the call, so controls must already be in it.
    ''' </summary>
    Public Shared Sub SetControlAccess(ByVal oMe As Object)

        If oMe Is Nothing Then Exit Sub

        Dim sName As String = ""
        Dim sFullName As String = ""

        Try
            sName = oMe.GetType.Name
            sFullName = oMe.GetType.FullName
        Catch

        End Try

        ' If the type name could not be read, the form name comes from the Name property of the
        ' Window that hosts oMe. Without one, nothing is applied.
        If String.IsNullOrEmpty(sName) Then
            Try
                oMe = Window.GetWindow(DirectCast(oMe, DependencyObject))
            Catch
                oMe = Nothing
            End Try

            sName = ""

            If oMe IsNot Nothing Then
                Try
                    sName = CStr(oMe.Name)
                Catch

                End Try
            End If

            If String.IsNullOrEmpty(sName) Then Exit Sub
        End If

        Dim oForm As XmlElement = ControlSettings(sName, sFullName)

        If oForm IsNot Nothing Then

            ' A Control entry with no name is skipped. A missing or empty DisableMode is treated
            ' as "Disable".
            For Each oCtl As XmlElement In oForm.SelectNodes("Control")

                Dim sCtlName As String = ""
                Dim sDisableMode As String = "Disable"

                Dim oAttr As XmlAttribute = DirectCast(oCtl.Attributes.GetNamedItem("name"), XmlAttribute)

                If oAttr IsNot Nothing Then

                    If Not String.IsNullOrEmpty(oAttr.Value) Then
                        sCtlName = oAttr.Value
                    End If

                End If

                oAttr = DirectCast(oCtl.Attributes.GetNamedItem("DisableMode"), XmlAttribute)

                If oAttr IsNot Nothing Then

                    If Not String.IsNullOrEmpty(oAttr.Value) Then
                        sDisableMode = oAttr.Value
                    End If

                End If

                If String.IsNullOrEmpty(sCtlName) Then Continue For

                Dim oObj As Object = Nothing

                Try
                    ' FindLogicalNode matches by element name within oMe's logical tree. Names
                    ' outside that tree are not found and are skipped.
                    oObj = LogicalTreeHelper.FindLogicalNode(DirectCast(oMe, DependencyObject), sCtlName)
                Catch

                End Try

                If oObj Is Nothing Then Continue For

                Dim oTyp As Type = oObj.GetType

                Dim sType As String = oTyp.Name
                Dim sFullTyp As String = oTyp.FullName

                Select Case sDisableMode
                    Case "Disable"
                        ' Types whose name contains "ImageButton" are first asked for a late-bound
                        ' SetEnabled(False). If that call throws, the code falls back to setting
                        ' IsEnabled directly.
                        If sType.IndexOf("ImageButton") > -1 Then
                            Try
                                oObj.SetEnabled(False)
                            Catch
                                Try
                                    ' NavBarItem is cast on its own because it is not handled
                                    ' through UIElement. For it, both Hide and Collapse map to
                                    ' IsVisible = False, so the two modes do not differ.
                                    If sFullTyp = "DevExpress.Xpf.NavBar.NavBarItem" Then
                                        CType(oObj, NavBarItem).IsEnabled = False
                                    Else
                                        DirectCast(oObj, UIElement).IsEnabled = False
                                    End If
                                Catch

                                End Try
                            End Try
                        Else
                            Try
                                If sFullTyp = "DevExpress.Xpf.NavBar.NavBarItem" Then
                                    CType(oObj, NavBarItem).IsEnabled = False
                                Else
                                    DirectCast(oObj, UIElement).IsEnabled = False
                                End If
                            Catch

                            End Try
                        End If

                    Case "Hide"
                        Try
                            Try
                                If sFullTyp = "DevExpress.Xpf.NavBar.NavBarItem" Then
                                    CType(oObj, NavBarItem).IsVisible = False
                                Else
                                    DirectCast(oObj, UIElement).Visibility = Visibility.Hidden
                                End If
                            Catch

                            End Try
                        Catch

                        End Try

                    Case "Collapse"
                        Try
                            Try
                                If sFullTyp = "DevExpress.Xpf.NavBar.NavBarItem" Then
                                    CType(oObj, NavBarItem).IsVisible = False
                                Else
                                    DirectCast(oObj, UIElement).Visibility = Visibility.Collapsed
                                End If
                            Catch

                            End Try
                        Catch

                        End Try

                End Select

                ' The handlers react only when a restricted control becomes enabled or visible
                ' again. They then reapply its rule, so code elsewhere cannot undo a restriction.
                ' A NavBarItem gets only the enabled-change handler.
                Try

                    If sFullTyp = "DevExpress.Xpf.NavBar.NavBarItem" Then
                        AddHandler CType(oObj, NavBarItem).IsEnabledChanged, AddressOf CTL_IsEnabledChanged
                    Else
                        AddHandler DirectCast(oObj, UIElement).IsEnabledChanged, AddressOf CTL_IsEnabledChanged
                        AddHandler DirectCast(oObj, UIElement).IsVisibleChanged, AddressOf CTL_IsVisibleChanged
                    End If

                Catch

                End Try

                ' KHBtn raises its own visibility and disabled events. These are routed to the
                ' same reapply logic through the adapter subs at the end of the class.
                Dim oBtn As KHButtons.KHBtn = TryCast(oObj, KHButtons.KHBtn)

                If oBtn IsNot Nothing Then
                    AddHandler oBtn.BtnVisiblityChanged, AddressOf CTL_BtnVisiblityChanged
                    AddHandler oBtn.BtnDisabled, AddressOf CTL_BtnDisabled

                End If

            Next

        End If

    End Sub

    ''' <summary>
    ''' Reapplies a control's rule once it becomes enabled. It searches up for an ancestor named
    ''' "gMain" and uses the type name of that ancestor's logical parent as the form name. For
    ''' example, a button inside gMain hosted by a window of type W resolves to "W", the same name
    ''' SetControlAccess used for that window.
    ''' </summary>
    Private Shared Sub CTL_IsEnabledChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)

        ' While the application is closing down, no rule is reapplied.
        If Globals.ClosingDown Then Exit Sub

        Dim oFormName As String = ""
        Dim sFullTyp As String = ""
        Dim sCtlName As String = ""
        Dim bEnabled As Boolean = False

        Try
            ' IsEnabled is read late-bound so NavBarItem, UIElement and KHBtn senders all work. If
            ' the read fails, bEnabled stays False and the handler does nothing.
            bEnabled = CBool(sender.IsEnabled)
        Catch

        End Try

        ' Disabling also raises this event, including the handler's own IsEnabled = False. Exiting
        ' here stops it from acting on that change.
        If Not bEnabled Then Exit Sub

        Dim oMe As Object = sender

        Try
            sCtlName = CStr(oMe.Name)
        Catch
            Exit Sub
        End Try

        If String.IsNullOrEmpty(sCtlName) Then Exit Sub

        Do Until oMe Is Nothing

            oFormName = ""

            Try
                oFormName = CStr(oMe.Name)
            Catch

            End Try

            If oFormName = "gMain" Then
                Exit Do
            Else
                Try
                    oMe = LogicalTreeHelper.GetParent(TryCast(oMe, DependencyObject))
                Catch

                End Try
            End If

        Loop

        ' Reaching Nothing means no "gMain" ancestor was found, so the control's form cannot be
        ' named and nothing is reapplied.
        If oMe Is Nothing Then Exit Sub

        If oFormName = "gMain" Then
            Try
                oMe = LogicalTreeHelper.GetParent(TryCast(oMe, DependencyObject))
            Catch

            End Try
            If oMe Is Nothing Then Exit Sub
            oFormName = oMe.GetType.Name
        End If

        If String.IsNullOrEmpty(oFormName) Then Exit Sub

        ' The rule is read through ControlSettings, so a handler change since SetControlAccess ran
        ' causes a reload. The new handler's rule is the one reapplied.
        Dim oForm As XmlElement = ControlSettings(oFormName, sFullTyp)

        If oForm Is Nothing Then Exit Sub

        Dim oCtl As XmlElement = DirectCast(oForm.SelectSingleNode("Control[@name=""" & sCtlName & """]"), XmlElement)

        If oCtl Is Nothing Then Exit Sub

        Dim sDisableMode As String = "Disable"
        Dim oAttr As XmlAttribute = DirectCast(oCtl.Attributes.GetNamedItem("DisableMode"), XmlAttribute)

        If oAttr IsNot Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                sDisableMode = oAttr.Value
            End If
        End If

        ' The action targets the sender itself. The walk above only determined which form's rules
        ' to use.
        Dim oTyp As Type = sender.GetType

        Dim sType As String = oTyp.Name
        Dim sFullTypName As String = oTyp.FullName

        Select Case sDisableMode

            Case "Disable"
                If sType.IndexOf("ImageButton") > -1 Then
                    Try
                        sender.SetEnabled(False)
                    Catch
                        Try
                            If sFullTypName = "DevExpress.Xpf.NavBar.NavBarItem" Then
                                CType(sender, NavBarItem).IsEnabled = False
                            Else
                                DirectCast(sender, UIElement).IsEnabled = False
                            End If
                        Catch

                        End Try
                    End Try
                Else
                    Try
                        If sFullTypName = "DevExpress.Xpf.NavBar.NavBarItem" Then
                            CType(sender, NavBarItem).IsEnabled = False
                        Else
                            DirectCast(sender, UIElement).IsEnabled = False
                        End If
                    Catch

                    End Try
                End If

            Case "Hide"
                Try
                    If sFullTypName = "DevExpress.Xpf.NavBar.NavBarItem" Then
                        CType(sender, NavBarItem).IsVisible = False
                    Else
                        DirectCast(sender, UIElement).Visibility = Visibility.Hidden
                    End If
                Catch

                End Try

            Case "Collapse"
                Try
                    If sFullTypName = "DevExpress.Xpf.NavBar.NavBarItem" Then
                        CType(sender, NavBarItem).IsVisible = False
                    Else
                        DirectCast(sender, UIElement).Visibility = Visibility.Collapsed
                    End If
                Catch

                End Try

        End Select

    End Sub


    ''' <summary>
    ''' Reapplies a control's rule once it becomes Visible. The form is the first ancestor whose
    ''' full type name starts with "KHCaseImport.", or else the parent of an ancestor named "gMain".
    ''' </summary>
    Private Shared Sub CTL_IsVisibleChanged(sender As Object, e As System.Windows.DependencyPropertyChangedEventArgs)

        If Globals.ClosingDown Then Exit Sub

        Dim oVisible As Visibility

        Dim oFormName As String = ""
        Dim sFullTyp As String = ""
        Dim sCtlName As String = ""

        Try
            ' If this read throws, oVisible keeps its default, Visibility.Visible, so the handler
            ' goes on to reapply the rule.
            oVisible = CType(CByte(sender.Visibility), Visibility)
        Catch

        End Try

        ' The handler's own Hidden and Collapsed writes raise this event as well. Exiting here
        ' keeps it from acting on them.
        If oVisible <> Visibility.Visible Then Exit Sub

        Dim oMe As Object = sender

        Try
            sCtlName = CStr(oMe.Name)
            sFullTyp = oMe.GetType.FullName
        Catch
            Exit Sub
        End Try

        If String.IsNullOrEmpty(sCtlName) Then Exit Sub

        Do Until oMe Is Nothing

            oFormName = ""

            Try
                oFormName = CStr(oMe.Name)
                ' On the first pass the sender's own type equals sFullTyp, so it is cleared. A
                ' sender whose own type is in the KHCaseImport namespace is therefore not taken as
                ' its own form. For example, sender KHCaseImport.X clears the value to "", and the
                ' parent KHCaseImport.W then ends the walk with form name "W".
                If sFullTyp = oMe.GetType.FullName Then
                    sFullTyp = ""
                Else
                    sFullTyp = oMe.GetType.FullName
                End If
            Catch

            End Try

            If sFullTyp.IndexOf("KHCaseImport.") = 0 Then
                Exit Do
            ElseIf oFormName = "gMain" Then
                Exit Do
            Else
                Try
                    oMe = LogicalTreeHelper.GetParent(TryCast(oMe, DependencyObject))
                Catch

                End Try
            End If

        Loop

        If oMe Is Nothing Then Exit Sub

        ' A namespace match names the form after that ancestor's type. A "gMain" match uses the
        ' type of gMain's logical parent instead, as in the enabled handler.
        If sFullTyp.IndexOf("KHCaseImport.") = 0 Then
            oFormName = oMe.GetType.Name
        ElseIf oFormName = "gMain" Then
            Try
                oMe = LogicalTreeHelper.GetParent(TryCast(oMe, DependencyObject))
            Catch

            End Try
            If oMe Is Nothing Then Exit Sub
            oFormName = oMe.GetType.Name
        End If

        If String.IsNullOrEmpty(oFormName) Then Exit Sub

        Dim oForm As XmlElement = ControlSettings(oFormName, sFullTyp)

        If oForm Is Nothing Then Exit Sub

        Dim oCtl As XmlElement = DirectCast(oForm.SelectSingleNode("Control[@name=""" & sCtlName & """]"), XmlElement)

        If oCtl Is Nothing Then Exit Sub

        Dim sDisableMode As String = "Disable"
        Dim oAttr As XmlAttribute = DirectCast(oCtl.Attributes.GetNamedItem("DisableMode"), XmlAttribute)

        If oAttr IsNot Nothing Then
            If Not String.IsNullOrEmpty(oAttr.Value) Then
                sDisableMode = oAttr.Value
            End If
        End If

        ' No NavBarItem case is needed here, because SetControlAccess attaches only the
        ' enabled-change handler to NavBarItem.
        Dim sType As String = sender.GetType.Name

        Select Case sDisableMode
            Case "Disable"
                If sType.IndexOf("ImageButton") > -1 Then
                    Try
                        sender.SetEnabled(False)
                    Catch
                        Try
                            DirectCast(sender, UIElement).IsEnabled = False
                        Catch

                        End Try
                    End Try
                Else
                    Try
                        DirectCast(sender, UIElement).IsEnabled = False
                    Catch

                    End Try
                End If

            Case "Hide"
                Try
                    DirectCast(sender, UIElement).Visibility = Visibility.Hidden
                Catch

                End Try

            Case "Collapse"
                Try
                    DirectCast(sender, UIElement).Visibility = Visibility.Collapsed
                Catch

                End Try

        End Select

    End Sub

    ''' <summary>
    ''' Adapts KHBtn's event signature. The event arguments are never read, so Nothing is passed,
    ''' and the handler reads the button's current Visibility itself.
    ''' </summary>
    Private Shared Sub CTL_BtnVisiblityChanged(oBtn As Object, oVis As Visibility)
        CTL_IsVisibleChanged(oBtn, Nothing)
    End Sub

    ''' <summary>
    ''' Adapts KHBtn's disabled event to the enabled-change handler. That handler reads IsEnabled
    ''' itself and acts only when the button ends up enabled.
    ''' </summary>
    Private Shared Sub CTL_BtnDisabled(oBtn As Object)
        CTL_IsEnabledChanged(oBtn, Nothing)
    End Sub

#End Region

#Region "UIElement Visibility"

    Private WithEvents oCtl As UIElement

#End Region

End Class
