' Holds the signed-in handler's identity in shared properties and applies per-form control
' restrictions read from the database. SetControlAccess receives a form or control. It hooks focus
' tracking across its visual tree, then asks ControlSettings for that form's entry in an XML
' cache, which LoadControlSettings builds and which is rebuilt whenever msCurrentHandler changes.
' Each listed control is then disabled, hidden or collapsed. While KHSkins.KHSkin.IsSupervisor is
' true, change handlers are also subscribed so that a restricted control that becomes enabled or
' visible again gets its restriction reapplied, unless Globals.ClosingDown is set. Separately, the
' focus handlers record for each window the last control that got focus or mouse capture, and
' GetCurrentControl returns it.
Imports DevExpress.Xpf.Bars
Imports DevExpress.Xpf.NavBar
Imports System.Windows
Imports System.Windows.Media
Imports System.Windows.Input

Public Class CurrentUser
		''' <summary>
		''' The cached settings are tied to this value: ControlSettings reloads them whenever it
		''' differs from the Handler attribute stored in the cache.
		''' </summary>
		Public Shared Property msCurrentHandler As String = ""
		Public Shared Property msCurrentHandlerTeam As String = ""
		Public Shared Property msCurrentHandlerName As String = ""
		Public Shared Property msCurrentHandlerEmail As String = ""
		Public Shared Property msCurrentHandlerType As String = ""
		Public Shared Property mnCurrentHandlerPrivileges As Int64
		Public Shared Property mnCurrentHandlerCheck As Int32 = 0
		Public Shared Property mbIsPartner As Boolean = False
		Private Shared moControlSettings As System.Xml.XmlDocument
		Public Sub New()

		End Sub


		''' <summary>
		''' Replaces the whole cache, so settings for a previous handler are discarded. Each row of
		''' the first result table becomes one Control element under the Form element for its
		''' FormName.
		''' </summary>
		Private Shared Sub LoadControlSettings()
			Dim oElem As System.Xml.XmlElement
			Dim oAttr As System.Xml.XmlAttribute
			Dim oForm As System.Xml.XmlElement
			Dim oCtl As System.Xml.XmlElement
			Dim oDT As System.Data.DataTable = Nothing
			Dim oRow As System.Data.DataRow
			Dim oDS As System.Data.DataSet = Nothing

			' The User element and Handler attribute are built before the query runs. If the query
			' fails, the cache is cleared so the next lookup loads it again. If it returns no rows,
			' the cache still holds an empty User for this handler, so no restrictions apply and
			' nothing is reloaded until the handler changes.
			moControlSettings = New System.Xml.XmlDocument
			oElem = moControlSettings.CreateElement("User")
			moControlSettings.AppendChild(oElem)
			oAttr = moControlSettings.CreateAttribute("Handler")
			oAttr.Value = msCurrentHandler
			oElem.Attributes.SetNamedItem(oAttr)
			Try
				' The handler code is the only argument. A DataSet with no tables makes Tables(0)
				' throw inside this Try, which also ends in the Catch.
				oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetControlSettings", msCurrentHandler)
				If oDS IsNot Nothing Then
					oDT = oDS.Tables(0)
				End If
			Catch
				moControlSettings = Nothing
				Return
			End Try
			With oDT
				' oDT can only be Nothing here when no DataSet came back, so the cache is dropped
				' and the next lookup tries the load again.
				If oDT Is Nothing Then
					moControlSettings = Nothing
					If oDS Is Nothing = False Then
						Try
							oDS.Dispose()
						Catch
						End Try
					End If
				Else
					If oDT.Rows.Count = 0 Then
						oDT.Dispose()
						oDT = Nothing
						oDS.Dispose()
						oDS = Nothing
						Return
					End If
					For Each oRow In oDT.Rows
						' Looks for an existing Form first, so rows that repeat a FormName append
						' to one shared element rather than creating siblings.
						oForm = oElem.SelectSingleNode("Form[@name=""" + oRow.Item("FormName") + """]")
						If oForm Is Nothing Then
							oForm = moControlSettings.CreateElement("Form")
							oElem.AppendChild(oForm)
							oAttr = moControlSettings.CreateAttribute("name")
							oAttr.Value = oRow.Item("FormName")
							oForm.Attributes.SetNamedItem(oAttr)
						End If

						oCtl = moControlSettings.CreateElement("Control")
						oForm.AppendChild(oCtl)
						oAttr = moControlSettings.CreateAttribute("name")
						oAttr.Value = oRow.Item("ControlName")
						oCtl.Attributes.SetNamedItem(oAttr)
						oAttr = moControlSettings.CreateAttribute("DisableMode")
						' Codes map 0 to Disable, 1 to Hide and 2 to Collapse. Any other code
						' leaves the attribute empty, for example code 5 gives DisableMode="", and
						' readers then fall back to Disable.
						Select Case oRow.Item("DisableMode")
							Case 0
								oAttr.Value = "Disable"
							Case 1
								oAttr.Value = "Hide"
							Case 2
								oAttr.Value = "Collapse"
						End Select
						oCtl.Attributes.SetNamedItem(oAttr)
					Next
					oDT.Dispose()
					oDT = Nothing
					oDS.Dispose()
					oDS = Nothing
				End If
			End With

		End Sub

		''' <summary>
		''' Returns the Form element for FormName, or Nothing if loading failed or the form has no
		''' restrictions. Each failed check reloads and calls itself again. A successful load always
		''' writes a User element whose Handler equals msCurrentHandler, so the second pass returns
		''' directly. A failed load gets one more attempt before Nothing is returned.
		''' </summary>
		Private Shared Function ControlSettings(ByVal FormName As String, ByVal FullName As String) As System.Xml.XmlElement
			Dim oElem As System.Xml.XmlElement
			Dim oAttr As System.Xml.XmlAttribute

			If moControlSettings Is Nothing Then
				LoadControlSettings()
			End If

			If moControlSettings Is Nothing Then Return Nothing

			oElem = moControlSettings.SelectSingleNode("User")
			If oElem Is Nothing Then
				LoadControlSettings()
				Return ControlSettings(FormName, FullName)
			End If
			oAttr = oElem.Attributes.GetNamedItem("Handler")
			If oAttr Is Nothing Then
				LoadControlSettings()
				Return ControlSettings(FormName, FullName)
			End If
			' The handler changed after the cache was built, for example the cache holds "A" but
			' msCurrentHandler is now "B", so settings are fetched again for B.
			If oAttr.Value <> CurrentUser.msCurrentHandler Then
				LoadControlSettings()
				Return ControlSettings(FormName, FullName)
			End If

			' Form names must match the caller's type name exactly.
			Return oElem.SelectSingleNode("Form[@name=""" + FormName + """]")

		End Function
		''' <summary>
		''' Hidden from the debugger so stepping skips it. FindLogicalNode searches oMe and its
		''' logical descendants by Name, and any exception becomes Nothing, so callers treat a
		''' failure like no match.
		''' </summary>
		<DebuggerHidden()>
		Public Shared Function GetLogicalTreeNode(ByVal oMe As DependencyObject, ByVal sControlName As String) As Object
			Dim oRes As Object = Nothing

			Try
				oRes = LogicalTreeHelper.FindLogicalNode(oMe, sControlName)
			Catch
				Return Nothing
			End Try

			Return oRes
		End Function

		''' <summary>
		''' Applies the cached restrictions for oMe's form. The form name is the short type name of
		''' oMe, and controls are found by Name in its logical tree.
		''' </summary>
		Public Shared Sub SetControlAccess(oMe As Object)
			Dim sClass As String = ""
			Dim sFullName As String = ""
			Dim oElem As System.Xml.XmlElement
			Dim oCtl As System.Xml.XmlElement
			Dim oAttr As System.Xml.XmlAttribute
			Dim sControlName As String = ""
			Dim sDisableMode As String = "Disable"
			Dim oCC As Object

			If oMe Is Nothing Then Return
			Try
				sClass = oMe.GetType.Name
				sFullName = oMe.GetType.FullName
			Catch
			End Try
			' A type name is normally never empty, so this fallback runs only when reading the
			' type above threw. It then uses the hosting window's Name as the form name.
			If String.IsNullOrEmpty(sClass) Then
				Try
					oMe = System.Windows.Window.GetWindow(oMe)
				Catch
					oMe = Nothing
				End Try
				sClass = ""
				If oMe Is Nothing Then Return
				Try
					sClass = oMe.Name
				Catch
				End Try
				If String.IsNullOrEmpty(sClass) Then Return
			End If

			' Focus handlers are attached before any settings are read, so focus tracking works
			' even for forms with no restrictions or when the load fails.
			CTL_FocusHandlers(oMe)

			oElem = ControlSettings(sClass, sFullName)
			If oElem Is Nothing = False Then
				' Each Control element defaults to Disable when DisableMode is missing or empty.
				' An entry without a name is skipped.
				For Each oCtl In oElem.SelectNodes("Control")
					sControlName = ""
					sDisableMode = "Disable"
					oAttr = oCtl.Attributes.GetNamedItem("name")
					If oAttr Is Nothing = False Then
						If String.IsNullOrEmpty(oAttr.Value) = False Then
							sControlName = oAttr.Value
						End If
					End If
					oAttr = oCtl.Attributes.GetNamedItem("DisableMode")
					If oAttr Is Nothing = False Then
						If String.IsNullOrEmpty(oAttr.Value) = False Then
							sDisableMode = oAttr.Value
						End If
					End If
					If String.IsNullOrEmpty(sControlName) = False Then
						oCC = Nothing
						' A control that is not found by name in the logical tree is skipped
						' silently.
						oCC = GetLogicalTreeNode(oMe, sControlName)
						If oCC Is Nothing = False Then
							Dim oCCType As System.Type = oCC.GetType
							Dim sCCName As String = oCCType.Name
							Dim sCCFullName As String = oCCType.FullName
							' Every mode acts only when IsSupervisor is true. Otherwise the
							' control is left untouched and no change handlers are added.
							Select Case sDisableMode
								Case "Disable"
									' For types whose name contains ImageButton, a late-bound
									' SetEnabled call is tried first. If it throws, the same typed
									' fallback used for other controls runs.
									If sCCName.IndexOf("ImageButton") > -1 Then
										Try
											If KHSkins.KHSkin.IsSupervisor Then oCC.SetEnabled(False)
										Catch
											Try
												' The two DevExpress item types are matched by exact
												' full name and cast to their own types. Anything
												' else is treated as a UIElement, and a failed cast
												' is swallowed.
												Select Case sCCFullName
													Case "DevExpress.Xpf.NavBar.NavBarItem"
														CType(oCC, NavBarItem).IsEnabled = False
													Case "DevExpress.Xpf.Bars.BarButtonItem"
														CType(oCC, BarButtonItem).IsEnabled = False
													Case Else
														CType(oCC, UIElement).IsEnabled = False
												End Select
											Catch
											End Try
										End Try
									Else
										If KHSkins.KHSkin.IsSupervisor Then
											Try
												Select Case sCCFullName
													Case "DevExpress.Xpf.NavBar.NavBarItem"
														CType(oCC, NavBarItem).IsEnabled = False
													Case "DevExpress.Xpf.Bars.BarButtonItem"
														CType(oCC, BarButtonItem).IsEnabled = False
													Case Else
														CType(oCC, UIElement).IsEnabled = False
												End Select
											Catch
											End Try
										End If
									End If
									Exit Select
								' Visibility.Hidden keeps the control's layout space, while
								' Collapse removes it. The DevExpress items only get IsVisible
								' False, so Hide and Collapse act the same on them.
								Case "Hide"
									Try
										If KHSkins.KHSkin.IsSupervisor Then
											Try
												Select Case sCCFullName
													Case "DevExpress.Xpf.NavBar.NavBarItem"
														CType(oCC, NavBarItem).IsVisible = False
													Case "DevExpress.Xpf.Bars.BarButtonItem"
														CType(oCC, BarButtonItem).IsVisible = False
													Case Else
														CType(oCC, UIElement).Visibility = Visibility.Hidden
												End Select
											Catch
											End Try
										End If
									Catch
									End Try
									Exit Select
								Case "Collapse"
									Try
										If KHSkins.KHSkin.IsSupervisor Then
											Try
												Select Case sCCFullName
													Case "DevExpress.Xpf.NavBar.NavBarItem"
														CType(oCC, NavBarItem).IsVisible = False
													Case "DevExpress.Xpf.Bars.BarButtonItem"
														CType(oCC, BarButtonItem).IsVisible = False
													Case Else
														CType(oCC, UIElement).Visibility = Visibility.Collapsed
												End Select
											Catch
											End Try
										End If
									Catch
									End Try
									Exit Select
							End Select
							' These subscriptions keep the restriction in place: when other code
							' re-enables or shows the control, the handlers below apply the mode
							' again. IsVisibleChanged is hooked only on UIElements. Handlers are
							' added on every call, with no check for an earlier subscription.
							Try
								If KHSkins.KHSkin.IsSupervisor Then
									Select Case sCCFullName
										Case "DevExpress.Xpf.NavBar.NavBarItem"
											AddHandler CType(oCC, NavBarItem).IsEnabledChanged, New System.Windows.DependencyPropertyChangedEventHandler(AddressOf CTL_IsEnabledChanged)
										Case "DevExpress.Xpf.Bars.BarButtonItem"
											AddHandler CType(oCC, BarButtonItem).IsEnabledChanged, New System.Windows.DependencyPropertyChangedEventHandler(AddressOf CTL_IsEnabledChanged)
										Case Else
											AddHandler CType(oCC, UIElement).IsEnabledChanged, New System.Windows.DependencyPropertyChangedEventHandler(AddressOf CTL_IsEnabledChanged)
											AddHandler CType(oCC, UIElement).IsVisibleChanged, New System.Windows.DependencyPropertyChangedEventHandler(AddressOf CTL_IsVisibleChanged)
									End Select
								End If
							Catch
							End Try
							' KHBtn raises its own events, which reach the same two handlers
							' through the adapters further down.
							Dim oBtn As KHButtons.KHBtn = TryCast(oCC, KHButtons.KHBtn)
							If oBtn IsNot Nothing AndAlso KHSkins.KHSkin.IsSupervisor Then
								AddHandler oBtn.BtnVisiblityChanged, AddressOf CTL_BtnVisiblityChanged
								AddHandler oBtn.BtnDisabled, AddressOf CTL_BtnDisabled
							End If
						End If
					End If
				Next
			End If

		End Sub
		''' <summary>
		''' Reapplies a control's configured mode once it becomes enabled. Setting IsEnabled False
		''' raises this event again, but that pass reads IsEnabled False and returns, so it does not
		''' loop.
		''' </summary>
		Private Shared Sub CTL_IsEnabledChanged(sender As Object, e As DependencyPropertyChangedEventArgs)

			Dim sParentName As String = ""
			Dim sFullName As String = ""
			Dim sControlName As String = ""
			Dim o As Object
			Dim oElem As System.Xml.XmlElement
			Dim oCtl As System.Xml.XmlElement
			Dim oAttr As System.Xml.XmlAttribute
			Dim sDisableMode As String = ""

			If Globals.ClosingDown Then Return
			If KHSkins.KHSkin.IsSupervisor = False Then Return

			Dim bEnabled As Boolean = False

			' This is a late-bound read. If the sender has no IsEnabled, the value stays False and
			' the handler returns.
			Try
				bEnabled = CType(sender.IsEnabled, Boolean)
			Catch
			End Try
			If bEnabled = False Then Return

			o = sender

			Try
				sControlName = o.Name
			Catch
				Return
			End Try

			If String.IsNullOrEmpty(sControlName) Then Return
			' Walks logical parents up to the element named gMain. The form is taken to be gMain's
			' logical parent.
			While o IsNot Nothing
				sParentName = ""
				Try
					sParentName = o.Name
				Catch
				End Try
				If sParentName = "gMain" Then Exit While

				Try
					o = System.Windows.LogicalTreeHelper.GetParent(TryCast(o, DependencyObject))
				Catch
				End Try
			End While
			' Reaching the top of the logical tree without meeting gMain leaves o as Nothing, and
			' the handler ends here.
			If o Is Nothing Then Return

			' The form name is the type name of gMain's parent. For example, a window class
			' OrderForm whose child is named gMain gives the form name "OrderForm".
			If sParentName = "gMain" Then
				Try
					o = System.Windows.LogicalTreeHelper.GetParent(TryCast(o, DependencyObject))
				Catch
				End Try
				If o Is Nothing Then Return
				sParentName = o.GetType.Name
			End If

			If String.IsNullOrEmpty(sParentName) Then Return

			oElem = ControlSettings(sParentName, sFullName)
			If oElem Is Nothing Then Return
			' The Control element is matched by the sender's own Name, the same name
			' SetControlAccess looked up.
			oCtl = oElem.SelectSingleNode("Control[@name=""" + sControlName + """]")
			If oCtl Is Nothing Then Return

			sDisableMode = "Disable"
			oAttr = oCtl.Attributes.GetNamedItem("DisableMode")
			If oAttr Is Nothing = False Then
				If String.IsNullOrEmpty(oAttr.Value) = False Then
					sDisableMode = oAttr.Value
				End If
			End If

			Dim oCCType As System.Type = sender.GetType
			Dim sCCName As String = oCCType.Name
			Dim sCCFullName As String = oCCType.FullName

			' Hide and Collapse are also applied on this path, so re-enabling such a control hides
			' it again.
			Select Case sDisableMode
				Case "Disable"
					If sCCName.IndexOf("ImageButton") > -1 Then
						Try
							sender.SetEnabled(False)
						Catch
							Try
								Select Case sCCFullName
									Case "DevExpress.Xpf.NavBar.NavBarItem"
										CType(sender, NavBarItem).IsEnabled = False
									Case "DevExpress.Xpf.Bars.BarButtonItem"
										CType(sender, BarButtonItem).IsEnabled = False
									Case Else
										CType(sender, UIElement).IsEnabled = False
								End Select
							Catch
							End Try
						End Try
						Return
					End If
					Try
						Select Case sCCFullName
							Case "DevExpress.Xpf.NavBar.NavBarItem"
								CType(sender, NavBarItem).IsEnabled = False
							Case "DevExpress.Xpf.Bars.BarButtonItem"
								CType(sender, BarButtonItem).IsEnabled = False
							Case Else
								CType(sender, UIElement).IsEnabled = False
						End Select
					Catch
					End Try
					Return
				Case "Hide"
					Try
						Select Case sCCFullName
							Case "DevExpress.Xpf.NavBar.NavBarItem"
								CType(sender, NavBarItem).IsVisible = False
							Case "DevExpress.Xpf.Bars.BarButtonItem"
								CType(sender, BarButtonItem).IsVisible = False
							Case Else
								CType(sender, UIElement).Visibility = Visibility.Hidden
						End Select
					Catch
					End Try
					Return
				Case "Collapse"
					Try
						Select Case sCCFullName
							Case "DevExpress.Xpf.NavBar.NavBarItem"
								CType(sender, NavBarItem).IsVisible = False
							Case "DevExpress.Xpf.Bars.BarButtonItem"
								CType(sender, BarButtonItem).IsVisible = False
							Case Else
								CType(sender, UIElement).Visibility = Visibility.Collapsed
						End Select
					Catch
					End Try
					Return
			End Select
		End Sub
		''' <summary>
		''' Reapplies a control's mode once it becomes visible. Unlike the enabled handler, the
		''' parent walk also stops at the first ancestor in the DorreRa namespace, and only
		''' UIElement casts are used.
		''' </summary>
		Private Shared Sub CTL_IsVisibleChanged(sender As Object, e As DependencyPropertyChangedEventArgs)
			Dim sParentName As String = ""
			Dim sAltFullName As String = ""
			Dim sControlName As String = ""
			Dim o As Object
			Dim oElem As System.Xml.XmlElement
			Dim oCtl As System.Xml.XmlElement
			Dim oAttr As System.Xml.XmlAttribute
			Dim sDisableMode As String = ""

			If Globals.ClosingDown Then Return
			If KHSkins.KHSkin.IsSupervisor = False Then Return

			Dim enVis As System.Windows.Visibility

			' Visible is 0, Hidden is 1 and Collapsed is 2. Any nonzero value converts to True and
			' returns, so only a change to Visible goes further. If the read fails, enVis stays
			' Visible and the handler continues.
			Try
				enVis = CType(sender.Visibility, System.Windows.Visibility)
			Catch
			End Try
			If enVis Then Return

			o = sender

			Try
				sControlName = o.Name
				sAltFullName = o.GetType.FullName
			Catch
				Return
			End Try

			If String.IsNullOrEmpty(sControlName) Then Return
			While o IsNot Nothing
				sParentName = ""
				Try
					sParentName = o.Name
					' Each pass compares with the type seen on the pass before. An ancestor of the
					' same type as the one just checked clears the name and cannot end the walk,
					' for example a Grid directly inside a Grid.
					If sAltFullName = o.GetType.FullName Then
						sAltFullName = ""
					Else
						sAltFullName = o.GetType.FullName
					End If
				Catch
				End Try
				' The first pass compares the sender with its own type and clears the name, so the
				' sender never stops the walk at itself. Any ancestor whose type is in the
				' DorreRa namespace ends the walk, and that ancestor's type name becomes the form
				' name.
				If sAltFullName.IndexOf("DorreRa.") = 0 Then Exit While
				If sParentName = "gMain" Then Exit While

				Try
					o = System.Windows.LogicalTreeHelper.GetParent(TryCast(o, DependencyObject))
				Catch
				End Try
			End While
			If o Is Nothing Then Return

			' A DorreRa-namespace ancestor found by the walk is itself the form. Otherwise the
			' form is the parent of gMain, as in the enabled handler.
			If sAltFullName.IndexOf("DorreRa.") = 0 Then
				sParentName = o.GetType.Name
			Else
				If sParentName = "gMain" Then
					Try
						o = System.Windows.LogicalTreeHelper.GetParent(TryCast(o, DependencyObject))
					Catch
					End Try
					If o Is Nothing Then Return
					sParentName = o.GetType.Name
				End If
			End If

			If String.IsNullOrEmpty(sParentName) Then Return

			oElem = ControlSettings(sParentName, sAltFullName)
			If oElem Is Nothing Then Return
			oCtl = oElem.SelectSingleNode("Control[@name=""" + sControlName + """]")
			If oCtl Is Nothing Then Return

			sDisableMode = "Disable"
			oAttr = oCtl.Attributes.GetNamedItem("DisableMode")
			If oAttr Is Nothing = False Then
				If String.IsNullOrEmpty(oAttr.Value) = False Then
					sDisableMode = oAttr.Value
				End If
			End If

			Dim sCCName As String = sender.GetType.Name

			Select Case sDisableMode
				Case "Disable"
					If sCCName.IndexOf("ImageButton") > -1 Then
						Try
							sender.SetEnabled(False)
						Catch
							Try
								CType(sender, UIElement).IsEnabled = False
							Catch
							End Try
						End Try
						Return
					End If
					Try
						CType(sender, UIElement).IsEnabled = False
					Catch
					End Try
					Return
				Case "Hide"
					Try
						CType(sender, UIElement).Visibility = Visibility.Hidden
					Catch
					End Try
					Return
				Case "Collapse"
					Try
						CType(sender, UIElement).Visibility = Visibility.Collapsed
					Catch
					End Try
					Return
			End Select
		End Sub
		''' <summary>
		''' Adapts the KHBtn event to the shared handler. The Visibility argument is ignored because
		''' the handler reads the button's own state, and e is passed as Nothing because the handler
		''' never reads it.
		''' </summary>
		Private Shared Sub CTL_BtnVisiblityChanged(oBtn As Object, oVis As Visibility)
			CTL_IsVisibleChanged(oBtn, Nothing)
		End Sub
		''' <summary>
		''' Routes the KHBtn disable event into the enabled handler, which acts only if the button
		''' now reports IsEnabled True.
		''' </summary>
		Private Shared Sub CTL_BtnDisabled(oBtn As Object)
			CTL_IsEnabledChanged(oBtn, Nothing)
		End Sub
		Private WithEvents oCtl As UIElement
		''' <summary>
		''' Recursively hooks every UIElement in the visual tree below oControl. Recursion stops at
		''' any child that is not a UIElement. Elements that join the tree later, such as parts of a
		''' template applied afterwards, are not hooked. A second call on the same tree adds the
		''' handlers again.
		''' </summary>
		Private Shared Sub CTL_FocusHandlers(oControl As Object)
			Dim oUIE As UIElement = Nothing
			Dim i As Int32
			Dim iCndChld As Int32 = 0

			oUIE = TryCast(oControl, UIElement)
			If oUIE IsNot Nothing Then
				AddHandler oUIE.GotFocus, New RoutedEventHandler(AddressOf CTL_GotFocus)
				AddHandler oUIE.GotKeyboardFocus, New KeyboardFocusChangedEventHandler(AddressOf CTL_GotKeyboardFocus)
				AddHandler oUIE.GotMouseCapture, New MouseEventHandler(AddressOf CTL_GotMouseCapture)
				Try
					iCndChld = VisualTreeHelper.GetChildrenCount(oUIE)
				Catch ex As Exception
				End Try
				If iCndChld > 0 Then
					For i = 0 To iCndChld - 1
						oControl = Nothing
						Try
							oControl = VisualTreeHelper.GetChild(oUIE, i)
							If oControl Is Nothing = False Then
								CTL_FocusHandlers(oControl)
							End If
						Catch
						End Try
					Next
				End If
			End If
		End Sub
		''' <summary>
		''' Maps each window to the control that last got focus or mouse capture in it. Keys are
		''' held weakly, so an entry does not keep a closed window alive.
		''' </summary>
		Private Shared moWins As New System.Runtime.CompilerServices.ConditionalWeakTable(Of Object, Object)

		''' <summary>
		''' This event bubbles, so one focus change runs this handler once for each hooked element
		''' on the route. Each run stores the same OriginalSource. The preference order is
		''' OriginalSource, then Source, then sender, taking the first one that is a UIElement.
		''' </summary>
		Private Shared Sub CTL_GotKeyboardFocus(sender As Object, e As KeyboardFocusChangedEventArgs)
			Dim oWin As Object = Nothing
			Dim oCtl As UIElement = Nothing

			Try
				oWin = System.Windows.Window.GetWindow(sender)
			Catch ex As Exception
			End Try
			If oWin Is Nothing Then Return
			' ConditionalWeakTable.Add throws when the key already exists, so the old entry is
			' removed first. Remove on a missing key simply returns False.
			Try
				Call moWins.Remove(oWin)
			Catch
			End Try
			Try
				If e.OriginalSource Is Nothing = False Then
					oCtl = TryCast(e.OriginalSource, UIElement)
				End If
			Catch
			End Try
			If oCtl IsNot Nothing Then
				moWins.Add(oWin, e.OriginalSource)
				Return
			End If
			Try
				If e.Source Is Nothing = False Then
					oCtl = TryCast(e.Source, UIElement)
				End If
			Catch
			End Try
			If oCtl IsNot Nothing Then
				moWins.Add(oWin, e.Source)
				Return
			End If
			If sender Is Nothing = False Then
				moWins.Add(oWin, sender)
			End If
		End Sub
		''' <summary>
		''' Same recording rule as the keyboard-focus handler, applied to logical focus changes.
		''' </summary>
		Private Shared Sub CTL_GotFocus(sender As Object, e As RoutedEventArgs)
			Dim oWin As Object = Nothing
			Dim oCtl As UIElement = Nothing

			Try
				oWin = Window.GetWindow(sender)
			Catch ex As Exception
			End Try
			If oWin Is Nothing Then Return
			Try
				Call moWins.Remove(oWin)
			Catch
			End Try
			Try
				If e.OriginalSource Is Nothing = False Then
					oCtl = TryCast(e.OriginalSource, UIElement)
				End If
			Catch
			End Try
			If oCtl IsNot Nothing Then
				moWins.Add(oWin, e.OriginalSource)
				Return
			End If
			Try
				If e.Source Is Nothing = False Then
					oCtl = TryCast(e.Source, UIElement)
				End If
			Catch
			End Try
			If oCtl IsNot Nothing Then
				moWins.Add(oWin, e.Source)
				Return
			End If
			If sender Is Nothing = False Then
				moWins.Add(oWin, sender)
			End If
		End Sub
		''' <summary>
		''' Returns Nothing when no focus change has been recorded for the window. It also returns
		''' Nothing when oWin is Nothing, because TryGetValue throws on a null key and the Catch
		''' clears the result.
		''' </summary>
		Public Shared Function GetCurrentControl(ByVal oWin As Object) As Object
			Dim oCtl As Object = Nothing

			Try
				Call moWins.TryGetValue(oWin, oCtl)
			Catch ex As Exception
				oCtl = Nothing
			End Try

			Return oCtl
		End Function
		''' <summary>
		''' Mouse capture also updates the entry, so pressing on a control that captures the mouse
		''' without taking focus still records it as the window's current control.
		''' </summary>
		Private Shared Sub CTL_GotMouseCapture(sender As Object, e As MouseEventArgs)
			Dim oWin As Object = Nothing
			Dim oCtl As UIElement = Nothing

			Try
				oWin = Window.GetWindow(sender)
			Catch ex As Exception
			End Try
			If oWin Is Nothing Then Return
			Try
				Call moWins.Remove(oWin)
			Catch
			End Try
			Try
				If e.OriginalSource Is Nothing = False Then
					oCtl = TryCast(e.OriginalSource, UIElement)
				End If
			Catch
			End Try
			If oCtl IsNot Nothing Then
				moWins.Add(oWin, e.OriginalSource)
				Return
			End If
			Try
				If e.Source Is Nothing = False Then
					oCtl = TryCast(e.Source, UIElement)
				End If
			Catch
			End Try
			If oCtl IsNot Nothing Then
				moWins.Add(oWin, e.Source)
				Return
			End If
			If sender Is Nothing = False Then
				moWins.Add(oWin, sender)
			End If
		End Sub
	End Class
