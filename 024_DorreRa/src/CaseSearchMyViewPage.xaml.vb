' Shows the rows of the view picked in cmView in a ListView whose GridView columns are built at
' run time from the result table, filtered by a search box, a max-results box, an open/closed
' choice and clickable sort headers. The constructor restores the last view, search, limit, sort
' and open/closed choice from per-user settings and builds the grid once; RunViewQuery writes each
' of those settings back before every query. Column widths and the one stretched column live in
' moViewXML, which a debounced timer saves per view; header elements exist only after their
' templates render, so the mouse and size handlers find and register them on first use. Every
' input change restarts one of three DispatcherTimers (reload, open case, save view), and
' KillMyTimers stops all three, so starting any one cancels the others. Export copies an embedded
' workbook and points its data connection at the same query with the same filter values.
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Data
Imports System.Windows.Input
Imports System.Windows.Media
Imports System.Data.OleDb
Imports KHSkins
Imports KHSkins.KHSkin
Imports System.IO
Imports System.Xml
Imports Ionic.Zip

''' <summary>
''' The host calls KillMyTimers, RefreshDataContext and ReloadPage through ICenterForm; the page
''' also calls KillMyTimers itself before each timer start.
''' </summary>
Public Class CaseSearchMyViewPage

    Inherits System.Windows.Controls.UserControl
    Implements ICenterForm


    Private WithEvents m_oME As Window

    ''' <summary>
    ''' Keyed by the raw result column name, spaces included; rebuilt on each view change and used
    ''' by the size handler and by StretchColumn and UnstretchColumn to find the GridViewColumn to
    ''' bind.
    ''' </summary>
    Private moColumns As New Dictionary(Of String, GridViewColumn)
    ''' <summary>
    ''' Keyed by "gCAL_" plus the column name with spaces written as "_spc_". Each Grid fills one
    ''' column of gColAlign, and its ActualWidth is the binding source for the matching
    ''' GridViewColumn width, so sizing the alignment grid sizes the list column.
    ''' </summary>
    Private moColAligns As New Dictionary(Of String, Grid)

    ''' <summary>
    ''' Headers registered so far. They are found lazily from mouse and size events on the header
    ''' template, and the list is used to detach their Click handlers when the view changes.
    ''' </summary>
    Private moColHeaders As New List(Of GridViewColumnHeader)
    ''' <summary>
    ''' Sort arrow images keyed by the header grid name plus "_down" (here) or "_up" (next field).
    ''' They are created in cmView_SelectionChanged and filled as headers register; HeaderClick
    ''' hides them all and shows one.
    ''' </summary>
    Private moColHeaderDown As Dictionary(Of String, Image)
    Private moColHeaderUp As Dictionary(Of String, Image)

    ''' <summary>
    ''' Empty means unsorted. Restored from settings, cycled by HeaderClick, and cleared by
    ''' RunViewQuery when the query fails with it.
    ''' </summary>
    Private msCurrentSortColumn As String = String.Empty
    ''' <summary>
    ''' "up" sends Ascending True and "down" sends False; empty goes with an empty sort column.
    ''' </summary>
    Private msCurrentSortDirection As String = String.Empty

    ''' <summary>
    ''' Debounces reloads: 300 ms after typing in either box, 10 ms after clicks. Whether it is
    ''' Nothing is also tested before scheduling a save, so layout changes never cancel a pending
    ''' reload.
    ''' </summary>
    Private WithEvents mdtReload As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Carries the double-clicked DataRow in its Tag until the tick opens the case.
    ''' </summary>
    Private WithEvents mdtOpenCase As System.Windows.Threading.DispatcherTimer
    ''' <summary>
    ''' Saves moViewXML 300 ms after the last width or stretch change; each change restarts it, so a
    ''' drag produces one save.
    ''' </summary>
    Private WithEvents mdtSaveView As System.Windows.Threading.DispatcherTimer

    ''' <summary>
    ''' Current layout: root "view" with one "Column" element per result column in result order,
    ''' each with a name attribute and an optional width that is a number or "stretch". Rebuilt on
    ''' each view change and saved by mdtSaveView_Tick.
    ''' </summary>
    Private moViewXML As XmlDocument

    ''' <summary>
    ''' Stops and drops all three timers. Every timer start calls this first, so at most one timer
    ''' is live at a time; starting a save therefore drops a pending reload or open-case.
    ''' </summary>
    Public Sub KillMyTimers(bClearPreview As Boolean) Implements ICenterForm.KillMyTimers

        If Not (mdtReload Is Nothing) Then
            mdtReload.Stop()
        End If
        ' Setting the field to Nothing matters: other methods test "mdtReload Is Nothing" to see
        ' whether a reload is pending, and reassigning a WithEvents field detaches its Tick
        ' handler.
        mdtReload = Nothing

        If Not (mdtOpenCase Is Nothing) Then
            mdtOpenCase.Stop()
        End If
        mdtOpenCase = Nothing

        If Not (mdtSaveView Is Nothing) Then
            mdtSaveView.Stop()
        End If
        mdtSaveView = Nothing

    End Sub
    ''' <summary>
    ''' Reapplies the current user's access rules to this control.
    ''' </summary>
    Public Sub RefreshDataContext() Implements ICenterForm.RefreshDataContext


        CurrentUser.SetControlAccess(Me)


    End Sub
    ''' <summary>
    ''' Has no body; the grid reloads only through view selection and mdtReload ticks.
    ''' </summary>
    Public Sub ReloadPage() Implements ICenterForm.ReloadPage

    End Sub

    ''' <summary>
    ''' The order matters: the views are listed, six saved settings are read, a view is selected and
    ''' the grid is built by calling the handler directly, and only then are the change handlers
    ''' attached. Restoring the saved values therefore neither saves settings again nor starts
    ''' reload timers.
    ''' </summary>
    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Feeds the combo and gives the fallback view when no view name is saved.
        Dim Handlers As List(Of UDFView) = UDFView.ListUDFViews()
        cmView.ItemsSource = Handlers

        Dim sView As String = String.Empty

        Dim oDS As DataSet = Nothing
        ' Each settings read follows the same pattern: a failing read is swallowed and leaves the
        ' default, which is an empty string for the view and the XAML value for the controls. Only
        ' the first row's "Value" field is used.
        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "MySelectedMatterView")
        Catch
        End Try
        If Not (oDS Is Nothing) Then
            If Not (oDS.Tables Is Nothing) Then
                If oDS.Tables.Count > 0 Then
                    If Not (oDS.Tables(0).Rows Is Nothing) Then
                        If oDS.Tables(0).Rows.Count > 0 Then
                            ' Holds the saved view name, which is matched against Handlers further
                            ' down.
                            sView = oDS.Tables(0).Rows(0)("Value").ToString
                        End If
                    End If
                End If
            End If
            oDS.Dispose()
            oDS = Nothing
        End If

        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "MySelectedMatterViewSearch")
        Catch
        End Try
        If Not (oDS Is Nothing) Then
            If Not (oDS.Tables Is Nothing) Then
                If oDS.Tables.Count > 0 Then
                    If Not (oDS.Tables(0).Rows Is Nothing) Then
                        If oDS.Tables(0).Rows.Count > 0 Then
                            ' Set before TextChanged is hooked up, so restoring the text does not
                            ' start a reload.
                            tbSearch.Text = oDS.Tables(0).Rows(0)("Value").ToString

                        End If
                    End If
                End If
            End If
            oDS.Dispose()
            oDS = Nothing
        End If

        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "MySelectedMatterViewMaxResults")
        Catch
        End Try
        If Not (oDS Is Nothing) Then
            If Not (oDS.Tables Is Nothing) Then
                If oDS.Tables.Count > 0 Then
                    If Not (oDS.Tables(0).Rows Is Nothing) Then
                        If oDS.Tables(0).Rows.Count > 0 Then
                            ' Stored and restored as text; RunViewQuery converts it to an integer.
                            tbMaxResults.EditValue = oDS.Tables(0).Rows(0)("Value").ToString

                        End If
                    End If
                End If
            End If
            oDS.Dispose()
            oDS = Nothing
        End If

        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "MySelectedMatterViewSortColumn")
        Catch
        End Try
        If Not (oDS Is Nothing) Then
            If Not (oDS.Tables Is Nothing) Then
                If oDS.Tables.Count > 0 Then
                    If Not (oDS.Tables(0).Rows Is Nothing) Then
                        If oDS.Tables(0).Rows.Count > 0 Then
                            ' Restored before the grid is built so the matching header arrow is
                            ' made visible while the columns are created.
                            msCurrentSortColumn = oDS.Tables(0).Rows(0)("Value").ToString
                        End If
                    End If
                End If
            End If
            oDS.Dispose()
            oDS = Nothing
        End If

        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "MySelectedMatterViewSortDirection")
        Catch
        End Try
        If Not (oDS Is Nothing) Then
            If Not (oDS.Tables Is Nothing) Then
                If oDS.Tables.Count > 0 Then
                    If Not (oDS.Tables(0).Rows Is Nothing) Then
                        If oDS.Tables(0).Rows.Count > 0 Then
                            msCurrentSortDirection = oDS.Tables(0).Rows(0)("Value").ToString
                        End If
                    End If
                End If
            End If
            oDS.Dispose()
            oDS = Nothing
        End If

        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetUserSettings", CurrentUser.msCurrentHandler, "MySelectedMatterViewOpenClosed")
        Catch
        End Try
        If Not (oDS Is Nothing) Then
            If Not (oDS.Tables Is Nothing) Then
                If oDS.Tables.Count > 0 Then
                    If Not (oDS.Tables(0).Rows Is Nothing) Then
                        If oDS.Tables(0).Rows.Count > 0 Then

                            ' "1" checks open matters and "2" checks closed matters. Anything
                            ' else, including the "0" RunViewQuery saves for all matters, leaves
                            ' the radios as the XAML set them.
                            Select Case oDS.Tables(0).Rows(0)("Value").ToString
                                Case "1"
                                    radOpenMatters.IsChecked = True
                                Case "2"
                                    radClosedMatters.IsChecked = True
                                Case Else

                            End Select

                        End If
                    End If
                End If
            End If
            oDS.Dispose()
            oDS = Nothing
        End If

        ' With no saved view the first listed view is used. With an empty list sView stays empty
        ' and nothing is selected.
        If String.IsNullOrEmpty(sView) AndAlso Handlers.Count > 0 Then

            sView = Handlers(0).Name

        End If

        If Not String.IsNullOrEmpty(sView) Then

            ' Matched by Name. A saved name that is no longer in the list selects nothing, and the
            ' grid stays empty until the user picks a view.
            For Each oHndlr As UDFView In Handlers

                If oHndlr.Name = sView Then
                    cmView.SelectedItem = oHndlr
                    Exit For
                End If

            Next

        End If

        If cmView.SelectedItem IsNot Nothing Then

            ' Called directly with Nothing arguments because the handler is not attached yet; it
            ' reads cmView rather than its arguments.
            cmView_SelectionChanged(Nothing, Nothing)

        End If

        ' Attached only after the restore above, so restored values do not fire these handlers.
        AddHandler cmView.SelectionChanged, AddressOf cmView_SelectionChanged
        AddHandler tbSearch.TextChanged, AddressOf tbSearch_TextChanged
        AddHandler tbMaxResults.EditValueChanged, AddressOf tbMaxResults_EditValueChanged

        ' All three radios share one handler. Checked fires only on the radio being checked, so
        ' one change gives one reload.
        AddHandler radAllMatters.Checked, AddressOf radOpenClosed_Checked
        AddHandler radOpenMatters.Checked, AddressOf radOpenClosed_Checked
        AddHandler radClosedMatters.Checked, AddressOf radOpenClosed_Checked

    End Sub

    ''' <summary>
    ''' Rebuilds the whole grid for the selected view. It saves the choice, tears down the old
    ''' columns, header handlers and alignment grids, runs the query, and checks any saved layout
    ''' against the result columns. For each result column it then creates an alignment grid, a
    ''' header template (name plus two sort arrows), a cell template bound to that field and, when a
    ''' width is saved, a width binding. An empty or failed result leaves the grid with no columns
    ''' and no rows.
    ''' </summary>
    Private Sub cmView_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)

        ' Cleared first so that on an early exit below no old rows remain under the new, empty
        ' column set.
        lvSelect.ItemsSource = Nothing

        ' When nothing is selected, .Name on the Nothing from TryCast throws and the Catch skips
        ' the save.
        Try
            Dim SQLParameters As New Generic.List(Of OleDbParameter)
            SQLParameters.Add(New OleDbParameter("@Handler", CurrentUser.msCurrentHandler))
            SQLParameters.Add(New OleDbParameter("@key", "MySelectedMatterView"))
            SQLParameters.Add(New OleDbParameter("@value", TryCast(cmView.SelectedItem, UDFView).Name))

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), SQLParameters.ToArray, True)

        Catch ex As Exception

        End Try

        ' Old headers are detached so they stop calling HeaderClick and the list can be replaced.
        For Each oHeader As GridViewColumnHeader In moColHeaders

            RemoveHandler oHeader.Click, AddressOf HeaderClick

        Next

        ' gColAlign must start with no children and no definitions, because each new column takes
        ' its index from ColumnDefinitions.Count.
        Do While gColAlign.Children.Count > 0

            gColAlign.Children.RemoveAt(0)

        Loop

        Do While gColAlign.ColumnDefinitions.Count > 0

            gColAlign.ColumnDefinitions.RemoveAt(0)

        Loop

        ' Fresh collections; the new headers and arrow images re-register themselves as the new
        ' templates render.
        moColHeaders = New List(Of GridViewColumnHeader)
        moColumns = New Dictionary(Of String, GridViewColumn)
        moColAligns = New Dictionary(Of String, Grid)
        moColHeaderDown = New Dictionary(Of String, Image)
        moColHeaderUp = New Dictionary(Of String, Image)

        Do While gvSelect.Columns.Count > 0

            gvSelect.Columns.RemoveAt(0)

        Loop

        If Not (cmView.SelectedItem Is Nothing) Then

            Dim oDS As DataSet = Nothing

            ' RunViewQuery also saves every filter setting as it builds the parameters.
            oDS = RunViewQuery()

            If Not (oDS Is Nothing) Then

                ' Each of the four guards (no table collection, no table, no column collection, no
                ' columns) disposes the DataSet and leaves the grid empty.
                If oDS.Tables Is Nothing Then

                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                    Exit Sub

                End If

                If oDS.Tables.Count = 0 Then

                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                    Exit Sub

                End If

                If oDS.Tables(0).Columns Is Nothing Then

                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                    Exit Sub

                End If

                If oDS.Tables(0).Columns.Count = 0 Then

                    Try
                        oDS.Dispose()
                    Catch
                    End Try
                    oDS = Nothing
                    Exit Sub

                End If

                ' A new layout is built alongside the columns; widths are copied into it from the
                ' saved layout only when that layout still matches.
                moViewXML = New XmlDocument

                Dim oViewXML As XmlElement = moViewXML.CreateElement("view")
                moViewXML.AppendChild(oViewXML)

                Dim oView As XmlDocument = GetSavedView()

                If Not (oView Is Nothing) Then

                    ' The saved layout is used only if it has one Column node per result column
                    ' and the names match position by position. For example, saved [Code, Client]
                    ' against result [Client, Code] fails at the first node, and every column
                    ' falls back to Auto width.
                    If oView.SelectNodes("view/Column").Count <> oDS.Tables(0).Columns.Count Then
                        oView = Nothing

                    Else

                        Dim nCount As Integer = oView.SelectNodes("view/Column").Count

                        For nCntr As Integer = 0 To nCount - 1

                            ' The node index is the same as the DataTable column position being
                            ' compared.
                            Dim oColumn As XmlElement = oView.SelectNodes("view/Column").Item(nCntr)

                            If CType(oColumn.Attributes.GetNamedItem("name"), XmlAttribute).Value <> oDS.Tables(0).Columns(nCntr).ColumnName Then

                                oView = Nothing
                                Exit For

                            End If

                        Next

                    End If

                End If

                Try

                    ' Alternates the alignment grid backgrounds from one column to the next.
                    Dim bAdd As Boolean = False

                    For Each oColumn As DataColumn In oDS.Tables(0).Columns

                        Dim oGVC As New GridViewColumn
                        ' Auto by default; a saved "stretch" turns this definition into a star
                        ' column that takes the width gColAlign has left over.
                        Dim oCD As New ColumnDefinition : oCD.Width = GridLength.Auto

                        If Not (oView Is Nothing) Then

                            Dim oNode As XmlNode = Nothing
                            Try
                                ' The name is placed inside double quotes in the XPath; if the
                                ' expression fails, the Catch keeps the Auto width.
                                oNode = oView.SelectSingleNode("view/Column[@name=""" & oColumn.ColumnName & """]")
                                If Not (oNode Is Nothing) Then

                                    Dim oAttr As XmlAttribute = Nothing
                                    oAttr = CType(oNode.Attributes.GetNamedItem("width"), XmlAttribute)
                                    If Not (oAttr Is Nothing) Then
                                        If oAttr.Value = "stretch" Then
                                            oCD.Width = New GridLength(1, GridUnitType.Star)
                                        End If

                                    End If

                                End If
                            Catch
                            End Try



                        End If

                        Dim oG As New Grid

                        If bAdd = False Then
                            oG.Background = Brushes.Red
                        Else
                            oG.Background = Brushes.Blue
                        End If
                        bAdd = Not bAdd

                        ' The index is set before the Add, so it equals this definition's
                        ' position; StretchColumn and UnstretchColumn read it back through
                        ' Grid.ColumnProperty.
                        Grid.SetColumn(oG, gColAlign.ColumnDefinitions.Count)
                        gColAlign.ColumnDefinitions.Add(oCD)
                        ' Spaces are encoded because WPF element names cannot contain them. For
                        ' example, "Client Name" becomes "gCAL_Client_spc_Name", which the size
                        ' handler derives from the header name "gSCMCol_Client_spc_Name".
                        oG.Name = "gCAL_" & oColumn.ColumnName.Replace(" ", "_spc_")

                        ' Dictionary.Add throws on a duplicate key; DataTable column names are
                        ' unique, so each column adds one entry.
                        moColAligns.Add(oG.Name, oG)

                        gColAlign.Children.Add(oG)

                        ' The new layout gets one Column element per result column, in result
                        ' order, which is the order the next load checks.
                        Dim oEl As XmlElement = moViewXML.CreateElement("Column")
                        oViewXML.AppendChild(oEl)

                        Dim oAt As XmlAttribute = moViewXML.CreateAttribute("name")
                        oAt.Value = oColumn.ColumnName

                        oEl.Attributes.SetNamedItem(oAt)

                        If Not (oView Is Nothing) Then

                            ' Copies the saved width (number or "stretch") into the new layout so
                            ' it is kept when the layout is saved again.
                            Dim oAtt As XmlAttribute = CType(CType(oView.SelectSingleNode("view/Column[@name=""" & oColumn.ColumnName & """]"), XmlElement).Attributes.GetNamedItem("width"), XmlAttribute)

                            If Not (oAtt Is Nothing) Then
                                oAt = CType(oEl.Attributes.GetNamedItem("width"), XmlAttribute)
                                If (oAt Is Nothing) Then

                                    oAt = moViewXML.CreateAttribute("width")
                                    oAt.Value = oAtt.Value
                                    oEl.Attributes.SetNamedItem(oAt)

                                Else

                                    oAt.Value = oAtt.Value

                                End If

                            End If

                        End If


                        ' Header template: a Grid with a star column for the name and two Auto
                        ' columns for the down and up arrows. Its children are added as text,
                        ' down, up; the left-button and size handlers rely on Children(1) being
                        ' down and Children(2) being up.
                        Dim oDT As New DataTemplate

                        Dim oSP As New FrameworkElementFactory(GetType(Grid))
                        Dim oTB As New FrameworkElementFactory(GetType(TextBlock))
                        Dim oCDf As New FrameworkElementFactory(GetType(ColumnDefinition))
                        oCDf.SetValue(ColumnDefinition.WidthProperty, New GridLength(1, GridUnitType.Star))
                        oSP.AppendChild(oCDf)
                        oCDf = New FrameworkElementFactory(GetType(ColumnDefinition))
                        oCDf.SetValue(ColumnDefinition.WidthProperty, GridLength.Auto)
                        oSP.AppendChild(oCDf)
                        oCDf = New FrameworkElementFactory(GetType(ColumnDefinition))
                        oCDf.SetValue(ColumnDefinition.WidthProperty, GridLength.Auto)
                        oSP.AppendChild(oCDf)
                        oDT.VisualTree = oSP
                        oSP.SetValue(Grid.BackgroundProperty, Brushes.Transparent)
                        ' The header grid name is "gSCMCol_" plus the encoded column name; the
                        ' right-click and size handlers decode the column name from it.
                        oSP.SetValue(Grid.NameProperty, "gSCMCol_" & oColumn.ColumnName.Replace(" ", "_spc_"))


                        moColumns.Add(oColumn.ColumnName, oGVC)

                        ' The handlers are attached through the factory, so every header grid the
                        ' template produces gets them; this is how the page finds its headers.
                        oSP.AddHandler(UIElement.PreviewMouseLeftButtonDownEvent, New MouseButtonEventHandler(AddressOf PreviewHeaderMouseLeftButtonDown))
                        oSP.AddHandler(UIElement.PreviewMouseRightButtonUpEvent, New MouseButtonEventHandler(AddressOf PreviewHeaderMouseRightButtonUp))
                        oSP.AddHandler(FrameworkElement.SizeChangedEvent, New SizeChangedEventHandler(AddressOf ColumnHeaderSizeChanged))

                        oTB.SetValue(TextBlock.TextProperty, oColumn.ColumnName)
                        oTB.SetValue(Grid.ColumnProperty, 0)
                        oSP.AppendChild(oTB)

                        Dim oAr As New FrameworkElementFactory(GetType(Image))

                        ' The arrow image takes its picture from imgSortDown's Source; the up
                        ' arrow below uses imgSortUp the same way.
                        Dim oB As New Binding
                        oB.Source = imgSortDown.Source
                        oAr.SetBinding(Image.SourceProperty, oB)
                        oAr.SetValue(Image.HeightProperty, 5.0)
                        oAr.SetValue(Image.WidthProperty, 9.0)
                        oAr.SetValue(Image.VerticalAlignmentProperty, VerticalAlignment.Center)
                        oAr.SetValue(Grid.ColumnProperty, 1)
                        oAr.SetValue(Image.MarginProperty, New Thickness(5.0, 0.0, 5.0, 0.0))

                        ' Sets the initial arrow visibility from the restored sort; after that,
                        ' HeaderClick changes the registered images directly.
                        If msCurrentSortColumn = oColumn.ColumnName And msCurrentSortDirection = "down" Then
                            oAr.SetValue(Image.VisibilityProperty, Visibility.Visible)
                        Else
                            oAr.SetValue(Image.VisibilityProperty, Visibility.Collapsed)
                        End If

                        oSP.AppendChild(oAr)

                        oAr = New FrameworkElementFactory(GetType(Image))

                        oB = New Binding
                        oB.Source = imgSortUp.Source
                        oAr.SetBinding(Image.SourceProperty, oB)
                        oAr.SetValue(Image.HeightProperty, 5.0)
                        oAr.SetValue(Image.WidthProperty, 9.0)
                        oAr.SetValue(Image.VerticalAlignmentProperty, VerticalAlignment.Center)
                        oAr.SetValue(Grid.ColumnProperty, 2)
                        oAr.SetValue(Image.MarginProperty, New Thickness(5.0, 0.0, 5.0, 0.0))

                        If msCurrentSortColumn = oColumn.ColumnName And msCurrentSortDirection = "up" Then
                            oAr.SetValue(Image.VisibilityProperty, Visibility.Visible)
                        Else
                            oAr.SetValue(Image.VisibilityProperty, Visibility.Collapsed)
                        End If

                        oSP.AppendChild(oAr)

                        oGVC.HeaderTemplate = oDT

                        Dim oDT2 As New DataTemplate

                        Dim oSP2 As New FrameworkElementFactory(GetType(Grid))
                        Dim oSP3 As New FrameworkElementFactory(GetType(Grid))

                        Dim oSS As New Binding
                        oSS.Source = tbSearch
                        oSS.Path = New PropertyPath(TextBox.TextProperty) 'this binding tracks when the search has changed- don't remove it
                        Dim oTB2 As New FrameworkElementFactory(GetType(TextBlockWithSearch2))

                        ' The cell text binds to the row field with the same name as the column,
                        ' and the search binding below gives each cell the current search text.
                        oTB2.SetBinding(TextBlockWithSearch2.TBWSTextProperty, New Binding(oColumn.ColumnName))
                        oTB2.SetBinding(TextBlockWithSearch2.TBWSSearchProperty, oSS)

                        oSP3.AppendChild(oTB2)

                        ' Cells wrap long text instead of clipping it to one line.
                        oTB2.SetValue(TextBlockWithSearch2.TextWrappingProperty, TextWrapping.Wrap)

                        oDT2.VisualTree = oTB2

                        oGVC.CellTemplate = oDT2

                        If Not (oView Is Nothing) Then

                            Dim oNode As XmlNode = Nothing
                            Try
                                oNode = oView.SelectSingleNode("view/Column[@name=""" & oColumn.ColumnName & """]")
                                If Not (oNode Is Nothing) Then

                                    Dim oAtt As XmlAttribute = Nothing
                                    oAtt = CType(oNode.Attributes.GetNamedItem("width"), XmlAttribute)
                                    If Not (oAtt Is Nothing) Then

                                        ' Only columns with a saved width are bound here: the list
                                        ' column follows the ActualWidth of its alignment grid. A
                                        ' number fixes the grid's width (for example "120.5" gives
                                        ' a 120.5-wide column), and "stretch" leaves the grid to
                                        ' fill its star column. Other columns stay auto-sized
                                        ' until the size handler binds them during a drag.
                                        Dim oBind As New Binding
                                        oBind.Source = oG
                                        oBind.Path = New PropertyPath(FrameworkElement.ActualWidthProperty)

                                        If oAtt.Value <> "stretch" Then
                                            oG.Width = CDbl(oAtt.Value)
                                        End If
                                        BindingOperations.SetBinding(oGVC, GridViewColumn.WidthProperty, oBind)

                                    End If

                                End If
                            Catch
                            End Try


                        End If

                        gvSelect.Columns.Add(oGVC)

                    Next

                    ' A DataTable's IListSource.GetList returns its default DataView, so the items
                    ' are DataRowView objects, which the double-click handler expects.
                    lvSelect.ItemsSource = CType(oDS.Tables(0), System.ComponentModel.IListSource).GetList

                Catch
                End Try

                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing

            End If

        End If

    End Sub
    ''' <summary>
    ''' Builds the eight parameters from the page state and saves each user-chosen value as a user
    ''' setting along the way, so the next page load restores it. OleDb passes parameters by
    ''' position, so the array order near the end must match the statement's parameter order. If the
    ''' query fails, it is retried once with sorting cleared. Returns Nothing when both attempts
    ''' fail.
    ''' </summary>
    Private Function RunViewQuery() As DataSet

        Dim pHandler As New OleDbParameter("handler", OleDbType.VarChar, 10)
        pHandler.Value = CurrentUser.msCurrentHandler

        Dim pHandlerCheck As New OleDbParameter("handlercheck", OleDbType.Integer)
        pHandlerCheck.Value = CurrentUser.mnCurrentHandlerCheck

        Dim pView As New OleDbParameter("view", OleDbType.VarWChar, 120)
        pView.Value = CType(cmView.SelectedItem, UDFView).Name

        ' The same view setting cmView_SelectionChanged saves; it is written again on every
        ' reload.
        Try
            Dim SQLParameters As New Generic.List(Of OleDbParameter)
            SQLParameters.Add(New OleDbParameter("@Handler", CurrentUser.msCurrentHandler))
            SQLParameters.Add(New OleDbParameter("@key", "MySelectedMatterView"))
            SQLParameters.Add(New OleDbParameter("@value", TryCast(cmView.SelectedItem, UDFView).Name))

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), SQLParameters.ToArray, True)

        Catch ex As Exception

        End Try

        ' An empty box sends 0, the same value ExportView always writes in this position.
        Dim pMaxResult As New OleDbParameter("MaxResult", OleDbType.Integer)
        If String.IsNullOrEmpty(tbMaxResults.EditValue) Then
            pMaxResult.Value = 0
        Else
            ' CType parses the edit value, so "250" is sent as 250.
            pMaxResult.Value = CType(tbMaxResults.EditValue, Integer)
        End If

        Try
            Dim sValue As String = String.Empty
            ' The saved setting is trimmed, so " 50 " is stored as "50".
            If Not (tbMaxResults.EditValue Is Nothing) Then
                sValue = tbMaxResults.EditValue.ToString.Trim
            End If

            Dim SQLParameters As New Generic.List(Of OleDbParameter)
            SQLParameters.Add(New OleDbParameter("@Handler", CurrentUser.msCurrentHandler))
            SQLParameters.Add(New OleDbParameter("@key", "MySelectedMatterViewMaxResults"))
            SQLParameters.Add(New OleDbParameter("@value", sValue))

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), SQLParameters.ToArray, True)

        Catch ex As Exception

        End Try

        Dim pOrderBy As New OleDbParameter("OrderBy", OleDbType.VarChar, 128)
        pOrderBy.Value = msCurrentSortColumn

        Try
            Dim SQLParameters As New Generic.List(Of OleDbParameter)
            SQLParameters.Add(New OleDbParameter("@Handler", CurrentUser.msCurrentHandler))
            SQLParameters.Add(New OleDbParameter("@key", "MySelectedMatterViewSortColumn"))
            SQLParameters.Add(New OleDbParameter("@value", msCurrentSortColumn))

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), SQLParameters.ToArray, True)

        Catch ex As Exception

        End Try

        ' Ascending is False only for "down" with a sort column set. For example, column "Client"
        ' with "down" sends OrderBy "Client" and Ascending False; no column sends an empty OrderBy
        ' and True.
        Dim pAscending As New OleDbParameter("Ascending", OleDbType.Boolean)
        If msCurrentSortColumn = String.Empty Then
            pAscending.Value = True
        ElseIf msCurrentSortDirection = "down" Then
            pAscending.Value = False
        Else
            pAscending.Value = True
        End If

        Try
            Dim SQLParameters As New Generic.List(Of OleDbParameter)
            SQLParameters.Add(New OleDbParameter("@Handler", CurrentUser.msCurrentHandler))
            SQLParameters.Add(New OleDbParameter("@key", "MySelectedMatterViewSortDirection"))
            SQLParameters.Add(New OleDbParameter("@value", msCurrentSortDirection))

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), SQLParameters.ToArray, True)

        Catch ex As Exception

        End Try

        ' 1 means open, 2 closed and 0 all, the same codes the constructor reads back.
        Dim pOpenClosed As New OleDbParameter("OpenClosed", OleDbType.Integer)
        If radOpenMatters.IsChecked Then
            pOpenClosed.Value = 1
        ElseIf radClosedMatters.IsChecked Then
            pOpenClosed.Value = 2
        Else
            pOpenClosed.Value = 0
        End If

        Try
            Dim SQLParameters As New Generic.List(Of OleDbParameter)
            SQLParameters.Add(New OleDbParameter("@Handler", CurrentUser.msCurrentHandler))
            SQLParameters.Add(New OleDbParameter("@key", "MySelectedMatterViewOpenClosed"))
            ' Saved as "0", "1" or "2"; on load only "1" and "2" change the radios.
            SQLParameters.Add(New OleDbParameter("@value", pOpenClosed.Value.ToString))

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), SQLParameters.ToArray, True)

        Catch ex As Exception

        End Try

        Dim pSearch As New OleDbParameter("Search", OleDbType.VarChar, 200)
        pSearch.Value = tbSearch.Text

        Try
            Dim SQLParameters As New Generic.List(Of OleDbParameter)
            SQLParameters.Add(New OleDbParameter("@Handler", CurrentUser.msCurrentHandler))
            SQLParameters.Add(New OleDbParameter("@key", "MySelectedMatterViewSearch"))
            SQLParameters.Add(New OleDbParameter("@value", tbSearch.Text))

            DBCode.moKHD.ExecuteNonQuery(ResCode.GetSQLStatement("SetUserSettings"), SQLParameters.ToArray, True)

        Catch ex As Exception

        End Try

        Dim oParams() As OleDbParameter = {pHandler, pHandlerCheck, pView, pMaxResult, pOrderBy, pAscending, pOpenClosed, pSearch}

        Dim oDS As DataSet = Nothing

        Try

            ' Any exception leads to the retry below. A saved sort column that no longer exists in
            ' the view is one case the retry recovers from.
            oDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("SelectFromUDFView"), oParams, True)

        Catch

            ' The fields are cleared as well as the parameters, so the next run saves an empty
            ' sort. When called from cmView_SelectionChanged, the headers are built after this and
            ' show no arrow.
            msCurrentSortColumn = String.Empty
            msCurrentSortDirection = String.Empty
            pOrderBy.Value = String.Empty
            pAscending.Value = True

            Try
                oDS = DBCode.moKHD.FillDataSetWithoutTransaction(ResCode.GetSQLStatement("SelectFromUDFView"), oParams, True)
            Catch
            End Try

        End Try

        ' Nothing when the retry also fails; both callers then leave the grid without new rows.
        RunViewQuery = oDS

    End Function
    ''' <summary>
    ''' Registers the header under the mouse the first time it is pressed. It walks up logical
    ''' parents to the template's root Grid, names and records its two arrow images, then walks
    ''' TemplatedParent up to the GridViewColumnHeader, names it and hooks its Click to HeaderClick.
    ''' Preview events run before Click, so the first click on a header already sorts.
    ''' </summary>
    Private Sub PreviewHeaderMouseLeftButtonDown(sender As Object, e As MouseButtonEventArgs)

        Dim oHeader As GridViewColumnHeader = Nothing
        Dim sIdentifierName As String = String.Empty

        Dim obj As Object = e.OriginalSource
        If Not (obj Is Nothing) Then
            Try
                ' obj is an Object, so .Parent is late-bound; the loop stops at the element with
                ' no logical parent, the header Grid. Any failure is swallowed, leaving obj at the
                ' last element reached.
                Do While Not (obj.Parent Is Nothing)
                    obj = obj.Parent
                Loop
            Catch
            End Try
        End If

        If Not (obj Is Nothing) AndAlso TypeOf (obj) Is Grid Then
            sIdentifierName = CType(obj, Grid).Name
            Dim oDown As Image = CType(CType(obj, Grid).Children(1), Image)
            Dim oUp As Image = CType(CType(obj, Grid).Children(2), Image)
            ' An empty Name means the image is not registered yet. Naming it makes the Add run
            ' only once per image, since a second Add with the same key would throw.
            If String.IsNullOrEmpty(oDown.Name) Then
                oDown.Name = sIdentifierName & "_down"
                moColHeaderDown.Add(oDown.Name, oDown)
            End If
            If String.IsNullOrEmpty(oUp.Name) Then
                oUp.Name = sIdentifierName & "_up"
                moColHeaderUp.Add(oUp.Name, oUp)
            End If

            Try
                ' Climbs the templated parents until one is a GridViewColumnHeader, then stops.
                Do While Not (obj.TemplatedParent Is Nothing)
                    obj = obj.TemplatedParent
                    oHeader = TryCast(obj, GridViewColumnHeader)
                    If Not (oHeader Is Nothing) Then Exit Do
                Loop
            Catch
            End Try

            If Not (oHeader Is Nothing) AndAlso Not (moColHeaders.Contains(oHeader)) Then
                ' For example, "gSCMCol_Client_spc_Name" makes the header
                ' "gCHgSCMCol_Client_spc_Name"; HeaderClick strips both prefixes from it.
                oHeader.Name = "gCH" & sIdentifierName
                moColHeaders.Add(oHeader)
                AddHandler oHeader.Click, AddressOf HeaderClick
            End If
        End If

    End Sub
    ''' <summary>
    ''' Opens the column options menu for the right-clicked header. It shows "stretch" or
    ''' "unstretch" according to the column's width attribute in moViewXML and puts that Column
    ''' element in the menu's Tag for the option handlers. For example, "gSCMCol_Client_spc_Name"
    ''' decodes to "Client Name".
    ''' </summary>
    Private Sub PreviewHeaderMouseRightButtonUp(sender As Object, e As MouseButtonEventArgs)

        Dim oG As Grid = TryCast(sender, Grid)

        If Not (oG Is Nothing) AndAlso Not String.IsNullOrEmpty(oG.Name) Then

            Dim sCol As String = oG.Name
            ' IndexOf returning 0 means the name starts with the prefix.
            If sCol.IndexOf("gSCMCol_") = 0 Then

                sCol = sCol.Replace("gSCMCol_", "").Replace("_spc_", " ")

                'open column tool tray here
                Dim oCol As XmlElement = CType(moViewXML.SelectSingleNode("view/Column[@name=""" & sCol & """]"), XmlElement)

                If Not (oCol Is Nothing) Then

                    Dim oW As XmlAttribute = CType(oCol.Attributes.GetNamedItem("width"), XmlAttribute)
                    ' No width, or a numeric width, offers stretch; "stretch" offers unstretch.
                    If oW Is Nothing Then

                        gUnStretchColumn.Visibility = Visibility.Collapsed
                        gStretchColumn.Visibility = Visibility.Visible

                    Else

                        If oW.Value = "stretch" Then

                            gUnStretchColumn.Visibility = Visibility.Visible
                            gStretchColumn.Visibility = Visibility.Collapsed

                        Else

                            gUnStretchColumn.Visibility = Visibility.Collapsed
                            gStretchColumn.Visibility = Visibility.Visible

                        End If

                    End If

                    mnuColumnOptions.Tag = oCol
                    ' With no target and Mouse placement, the menu opens at the pointer.
                    mnuColumnOptions.PlacementTarget = Nothing
                    mnuColumnOptions.Placement = Primitives.PlacementMode.Mouse
                    mnuColumnOptions.IsOpen = True

                    ' Marking the preview event handled also stops the matching bubbling event
                    ' from reaching other handlers.
                    e.Handled = True

                End If

            End If

        End If

    End Sub
    ''' <summary>
    ''' Cycles the sort for the clicked column: a different column starts at "up", the same column
    ''' goes from "up" to "down", and from "down" back to unsorted. Three clicks on Client therefore
    ''' give up, down, none. It then hides every arrow, shows the one for the new state, and
    ''' schedules a 10 ms reload so RunViewQuery sends the new order.
    ''' </summary>
    Private Sub HeaderClick(sender As Object, e As RoutedEventArgs)

        Dim oG As GridViewColumnHeader = Nothing
        oG = TryCast(sender, GridViewColumnHeader)


        If Not (oG Is Nothing) Then

            Dim sCol As String = oG.Name
            ' For example, "gCHgSCMCol_Client_spc_Name" gives sControl "gSCMCol_Client_spc_Name"
            ' (the image key prefix) and sCol "Client Name".
            sCol = sCol.Substring("gCH".Length)
            Dim sControl As String = sCol
            sCol = sCol.Substring("gSCMCol_".Length)
            sCol = Replace(sCol, "_spc_", " ")

            For Each sKey As String In moColHeaderDown.Keys
                moColHeaderDown(sKey).Visibility = Visibility.Collapsed
            Next

            For Each sKey As String In moColHeaderUp.Keys
                moColHeaderUp(sKey).Visibility = Visibility.Collapsed
            Next

            If Not msCurrentSortColumn = sCol Then

                msCurrentSortColumn = sCol
                msCurrentSortDirection = "up"

            ElseIf msCurrentSortDirection = "up" Then

                msCurrentSortDirection = "down"

            ElseIf msCurrentSortDirection = "down" Then

                msCurrentSortColumn = String.Empty
                msCurrentSortDirection = String.Empty

            End If

            If Not String.IsNullOrEmpty(msCurrentSortColumn) Then

                If msCurrentSortDirection = "down" Then
                    ' ContainsKey skips images that are not registered yet; headers normally
                    ' register on the press or first size event, before Click.
                    If moColHeaderDown.ContainsKey(sControl & "_down") Then
                        moColHeaderDown(sControl & "_down").Visibility = Visibility.Visible
                    End If
                ElseIf msCurrentSortDirection = "up" Then
                    If moColHeaderUp.ContainsKey(sControl & "_up") Then
                        moColHeaderUp(sControl & "_up").Visibility = Visibility.Visible
                    End If
                End If

            End If

            ' This also drops a pending save or open-case.
            KillMyTimers(True)
            mdtReload = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
            mdtReload.Interval = TimeSpan.FromMilliseconds(10)
            mdtReload.Start()

        End If

    End Sub
    ''' <summary>
    ''' Reruns the query with the current state and rebinds the rows without rebuilding the columns.
    ''' The cell templates bind by column name, so it relies on the result having the columns built
    ''' by cmView_SelectionChanged. It does not clear ItemsSource first, so if the query fails the
    ''' old rows stay on screen.
    ''' </summary>
    Private Sub ReloadGrid()

        Dim oDS As DataSet = Nothing

        oDS = RunViewQuery()

        If Not (oDS Is Nothing) Then

            If oDS.Tables Is Nothing Then

                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                Exit Sub

            End If

            If oDS.Tables.Count = 0 Then

                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                Exit Sub

            End If

            If oDS.Tables(0).Columns Is Nothing Then

                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                Exit Sub

            End If

            If oDS.Tables(0).Columns.Count = 0 Then

                Try
                    oDS.Dispose()
                Catch
                End Try
                oDS = Nothing
                Exit Sub

            End If

            lvSelect.ItemsSource = CType(oDS.Tables(0), System.ComponentModel.IListSource).GetList

            Try
                oDS.Dispose()
            Catch
            End Try
            oDS = Nothing

        End If


    End Sub
    ''' <summary>
    ''' Each keystroke restarts a 300 ms timer, so typing "smith" without pausing runs one query.
    ''' With ApplicationIdle priority, the tick also waits until the dispatcher is idle.
    ''' </summary>
    Private Sub tbSearch_TextChanged(sender As Object, e As TextChangedEventArgs)

        KillMyTimers(True)
        mdtReload = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        mdtReload.Interval = TimeSpan.FromMilliseconds(300)
        mdtReload.Start()


    End Sub
    ''' <summary>
    ''' Same 300 ms debounce as the search box.
    ''' </summary>
    Private Sub tbMaxResults_EditValueChanged(sender As Object, e As DevExpress.Xpf.Editors.EditValueChangedEventArgs)

        KillMyTimers(True)
        mdtReload = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        mdtReload.Interval = TimeSpan.FromMilliseconds(300)
        mdtReload.Start()

    End Sub
    ''' <summary>
    ''' The timer stops itself before the query so it does not fire again, and so that "mdtReload Is
    ''' Nothing" checks no longer see a pending reload.
    ''' </summary>
    Private Sub mdtReload_Tick(sender As Object, e As EventArgs) Handles mdtReload.Tick

        KillMyTimers(True)
        ReloadGrid()

    End Sub
    ''' <summary>
    ''' Only left double-clicks on a row open a case. Opening happens on a 10 ms ApplicationIdle
    ''' tick after this handler returns, with the row carried in the timer's Tag.
    ''' </summary>
    Private Sub lvSelect_MouseDoubleClick(sender As Object, e As MouseButtonEventArgs) Handles lvSelect.MouseDoubleClick

        LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Double Click on Matter", Nothing)
        ' Drops a pending reload, so the rows are not replaced before the case opens.
        KillMyTimers(True)

        If e.ChangedButton = MouseButton.Left Then

            Dim oDRV As DataRowView = Nothing
            ' Rows are DataRowView objects because ItemsSource is the table's view; a double-click
            ' on the header or on empty space gives another DataContext, TryCast returns Nothing,
            ' and nothing happens.
            oDRV = TryCast(e.OriginalSource.DataContext, DataRowView)

            If Not (oDRV Is Nothing) Then

                Dim oSenderRow As DataRow = Nothing

                Try
                    oSenderRow = oDRV.Row
                Catch
                End Try

                If Not (oSenderRow Is Nothing) Then

                    LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Established Selected Row", Nothing)

                    mdtOpenCase = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                    mdtOpenCase.Interval = TimeSpan.FromMilliseconds(10)
                    mdtOpenCase.Tag = oSenderRow
                    mdtOpenCase.Start()

                    LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Started OpenCase Timer", Nothing)

                End If


            End If

        End If

    End Sub
    ''' <summary>
    ''' Opens the case whose "MatterCode" field is in the stored row, so the view's result must
    ''' include a MatterCode column.
    ''' </summary>
    Private Sub mdtOpenCase_Tick(sender As Object, e As EventArgs) Handles mdtOpenCase.Tick

        LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "OpenCase Timer Ticked", Nothing)

        If Not (mdtOpenCase Is Nothing) Then


            ' With no row stored, the timer is just stopped.
            If mdtOpenCase.Tag Is Nothing Then
                KillMyTimers(True)

                Exit Sub
            End If

            Dim oSelectedRow As DataRow = TryCast(mdtOpenCase.Tag, DataRow)
            If Not (oSelectedRow Is Nothing) Then

                ' Stopped before DoOpenCase so it cannot tick again while the case opens.
                KillMyTimers(True)
                LogNavigation(System.Reflection.MethodInfo.GetCurrentMethod.Name, "Got Selected Case", Nothing)
                DoOpenCase(oSelectedRow("MatterCode").ToString)

            End If


        End If

    End Sub
    ''' <summary>
    ''' A radio change reloads after 10 ms through the same path as the other filters.
    ''' </summary>
    Private Sub radOpenClosed_Checked(sender As Object, e As RoutedEventArgs)

        KillMyTimers(True)
        mdtReload = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        mdtReload.Interval = TimeSpan.FromMilliseconds(10)
        mdtReload.Start()

    End Sub
    ''' <summary>
    ''' Asks for an .xlsx path with a WinForms SaveFileDialog owned by this page's window, then
    ''' calls ExportView. Any exception from the dialog or the export, including rethrown write and
    ''' save failures, disposes the dialog and shows the FileCannotCreate message. Does nothing when
    ''' no view is selected.
    ''' </summary>
    Private Sub btnExportView_Click(sender As Object, e As RoutedEventArgs) Handles btnExportView.Click

        Dim oSFD As Windows.Forms.SaveFileDialog = Nothing

        If Not (cmView.SelectedItem Is Nothing) Then

            Try

                oSFD = New Windows.Forms.SaveFileDialog

                oSFD.FilterIndex = 2
                oSFD.RestoreDirectory = True
                oSFD.Filter = "Excel File|*.xlsx"

                If oSFD.ShowDialog(New Win32Wrapper(Window.GetWindow(Me))) = System.Windows.Forms.DialogResult.OK Then
                    Dim sFile As String = ""
                    sFile = oSFD.FileName

                    ExportView(sFile)
                End If

                oSFD.Dispose()
                oSFD = Nothing


            Catch ex As Exception

                If Not (oSFD Is Nothing) Then
                    Try
                        oSFD.Dispose()
                    Catch
                    End Try
                    oSFD = Nothing
                End If

                'no need to send to the error log? (user doesn't have the permission so they're probably not going to be able to fix it) Just let them know that the file cannot be created.
                Dim oButtons As New List(Of String)
                oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("FileCannotCreate"), "Custom Views", MessageDialog.IconType.Critical, oButtons, Nothing, 1)
                oButtons = Nothing

            End Try

        End If

    End Sub
    ''' <summary>
    ''' Copies the embedded template workbook to sFileName, then rewrites docProps/core.xml and
    ''' xl/connections.xml inside it so Excel's data connection runs the current view's query. A
    ''' failure in writing the file or saving the zip is passed to the caller. A failure in the
    ''' temp folder or opening the zip ends the export with no message.
    ''' </summary>
    Private Sub ExportView(sFileName As String)

        ' One timestamp serves the core.xml created and modified values and the file's own times,
        ' so they all agree.
        Dim dtAdded As DateTime = DateTime.Now

        Try
            ' Writes the embedded template to the chosen path; a failure is rethrown to
            ' btnExportView_Click, which shows the message.
            KHNetworkSecurity.NetworkSecurity.FileWriteAllBytes(sFileName, GetEmbeddedResourceBytes("UDFViewOutput.xlsx"))
        Catch
            Throw
        End Try

        ' The file is edited only if the write produced it.
        If File.Exists(sFileName) Then

            Dim sTempFolder As String = String.Empty

            Try
                sTempFolder = EvlavelTempFolderPath
            Catch
                Exit Sub
            End Try

            If Not Directory.Exists(sTempFolder) Then
                Try
                    Directory.CreateDirectory(sTempFolder)
                Catch
                    Exit Sub
                End Try
            End If

            ' The fixed "exportview" subfolder is reused for every export; the extract calls
            ' overwrite what an earlier export left there.
            sTempFolder = Path.Combine(sTempFolder, "exportview")

            If Not Directory.Exists(sTempFolder) Then
                Try
                    Directory.CreateDirectory(sTempFolder)
                Catch
                    Exit Sub
                End Try
            End If

            Dim oZip As ZipFile = Nothing

            Try
                oZip = New ZipFile(sFileName)
            Catch
                Exit Sub
            End Try

            If Not (oZip Is Nothing) Then

                Try
                    ' Extracts the docProps/core.xml entry keeping its folder, so it lands at
                    ' docProps\core.xml under the temp folder, which is the path checked next.
                    oZip.ExtractSelectedEntries("core.xml", "docProps", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Catch
                End Try
                If File.Exists(Path.Combine(sTempFolder, "docProps", "core.xml")) Then

                    Dim oXML As New XmlDocument
                    oXML.Load(Path.Combine(sTempFolder, "docProps", "core.xml"))
                    Dim oNS As New XmlNamespaceManager(oXML.NameTable)
                    oNS.AddNamespace("cp", "http://schemas.openxmlformats.org/package/2006/metadata/core-properties")
                    oNS.AddNamespace("dc", "http://purl.org/dc/elements/1.1/")
                    oNS.AddNamespace("dcterms", "http://purl.org/dc/terms/")

                    ' The core properties elements are namespaced, so the XPath needs the prefixes
                    ' bound to the standard core-properties, Dublin Core and DCMI terms
                    ' namespaces.
                    Dim oRoot As XmlNode = oXML.SelectSingleNode("cp:coreProperties", oNS)

                    oRoot.SelectSingleNode("dc:creator", oNS).InnerText = CurrentUser.msCurrentHandlerName
                    oRoot.SelectSingleNode("cp:lastModifiedBy", oNS).InnerText = CurrentUser.msCurrentHandlerName
                    ' Written in UTC as date, "T", time and "Z"; for a local time two hours ahead
                    ' of UTC, 14:05:09 is written as 12:05:09 followed by Z.
                    oRoot.SelectSingleNode("dcterms:created", oNS).InnerText = dtAdded.ToUniversalTime.ToString("yyyy-MM-dd") & "T" & dtAdded.ToUniversalTime.ToString("HH:mm:ss") & "Z"
                    oRoot.SelectSingleNode("dcterms:modified", oNS).InnerText = dtAdded.ToUniversalTime.ToString("yyyy-MM-dd") & "T" & dtAdded.ToUniversalTime.ToString("HH:mm:ss") & "Z"

                    Try
                        oXML.Save(Path.Combine(sTempFolder, "docProps", "core.xml"))
                        ' Replaces the docProps/core.xml entry in the zip with the edited file; a
                        ' failure is swallowed and leaves the template's values.
                        oZip.UpdateFile(Path.Combine(sTempFolder, "docProps", "core.xml"), "docProps")
                    Catch
                    End Try

                End If

                Try
                    oZip.ExtractSelectedEntries("connections.xml", "xl", sTempFolder, ExtractExistingFileAction.OverwriteSilently)
                Catch
                End Try
                If File.Exists(Path.Combine(sTempFolder, "xl", "connections.xml")) Then

                    Dim oXML As New XmlDocument
                    oXML.Load(Path.Combine(sTempFolder, "xl", "connections.xml"))
                    Dim oNS As New XmlNamespaceManager(oXML.NameTable)
                    oNS.AddNamespace("xl", "http://schemas.openxmlformats.org/spreadsheetml/2006/main")

                    Dim oRoot As XmlNode = oXML.SelectSingleNode("xl:connections", oNS)

                    ' Every connection in the template is rewritten the same way.
                    For Each oNode As XmlNode In oRoot.SelectNodes("xl:connection", oNS)

                        Dim oAtt As XmlAttribute = CType(oNode.Attributes.GetNamedItem("description"), XmlAttribute)
                        oAtt.Value = "Export"

                        oAtt = CType(oNode.Attributes.GetNamedItem("name"), XmlAttribute)
                        oAtt.Value = "Export for View"

                        Dim oDBPR As XmlNode = oNode.SelectSingleNode("xl:dbPr", oNS)

                        oAtt = CType(oDBPR.Attributes.GetNamedItem("command"), XmlAttribute)

                        ' The command is the statement text after "EXEC", with the arguments as
                        ' literals in the same order as RunViewQuery's parameters. Single quotes
                        ' are doubled so a value such as O'Brien stays inside its literal as
                        ' 'O''Brien'. Unlike the grid query, max results is always 0 and the
                        ' search text is trimmed.
                        Dim sSQL As String = "EXEC "

                        sSQL &= ResCode.GetSQLStatement("SelectFromUDFView")

                        sSQL &= " '" & CurrentUser.msCurrentHandler.Replace("'", "''") & "'"
                        sSQL &= ", " & CurrentUser.mnCurrentHandlerCheck.ToString
                        sSQL &= ", '" & CType(cmView.SelectedItem, UDFView).Name.Replace("'", "''") & "'"
                        sSQL &= ", 0"
                        sSQL &= ", '" & msCurrentSortColumn.Replace("'", "''") & "'"


                        ' "down" writes 0 and anything else, including no sort, writes 1, the same
                        ' mapping as pAscending.
                        If msCurrentSortDirection = "down" Then
                            sSQL &= ", 0"
                        Else
                            sSQL &= ", 1"
                        End If

                        If radOpenMatters.IsChecked Then
                            sSQL &= ", 1"
                        ElseIf radClosedMatters.IsChecked Then
                            sSQL &= ", 2"
                        Else
                            sSQL &= ", 0"
                        End If

                        sSQL &= ", '" & tbSearch.Text.Trim.Replace("'", "''") & "'"


                        oAtt.Value = sSQL

                        oAtt = CType(oDBPR.Attributes.GetNamedItem("connection"), XmlAttribute)

                        'Note same code as EvlavelData.KHData.vb ExportSearchView
                        'Get the provider if there is one - we need to add this to the connection string in the export file so the data will be refreshed
                        Dim sConnString As String = DBCode.moKHD.EvlavelConnection.ConnectionString
                        ' Uses the connection's Provider property; if that is empty, the value
                        ' after "provider=" is taken from the connection string up to the next ";"
                        ' or the end. For example, "Data Source=S;Provider=X" gives "X".
                        Dim sProvider As String = String.Empty
                        sProvider = DBCode.moKHD.EvlavelConnection.Provider
                        Dim nProviderStart As Integer = sConnString.ToLower.IndexOf("provider")
                        Dim nProviderEnd As Integer = -1
                        If String.IsNullOrEmpty(sProvider) And nProviderStart > -1 Then
                            nProviderStart = sConnString.IndexOf("=", nProviderStart)
                            If nProviderStart > -1 Then
                                nProviderStart += 1
                                nProviderEnd = sConnString.IndexOf(";", nProviderStart)
                                If nProviderEnd > -1 Then
                                    sProvider = sConnString.Substring(nProviderStart, nProviderEnd - nProviderStart)
                                Else
                                    sProvider = sConnString.Substring(nProviderStart)
                                End If
                            End If
                        End If

                        ' Rebuilds the connection for the workbook with Windows integrated
                        ' security, the app connection's database and server, and this machine's
                        ' name as the Workstation ID, so refreshing the workbook queries as
                        ' whoever opens it.
                        oAtt.Value = "Provider=" & sProvider & ";"
                        oAtt.Value += "Integrated Security=SSPI;Persist Security Info=True;Initial Catalog="
                        oAtt.Value += DBCode.moKHD.EvlavelConnection.Database & ";"
                        oAtt.Value += "Data Source="
                        oAtt.Value += DBCode.moKHD.EvlavelConnection.DataSource & ";"

                        oAtt.Value += "Use Procedure for Prepare=1;Auto Translate=True;Packet Size=4096;" & "Workstation ID="
                        oAtt.Value += Environment.MachineName & ";Use Encryption for Data=False;Tag with column collation when possible=False"
                    Next

                    Try
                        oXML.Save(Path.Combine(sTempFolder, "xl", "connections.xml"))
                        oZip.UpdateFile(Path.Combine(sTempFolder, "xl", "connections.xml"), "xl")
                    Catch
                    End Try

                End If


                Try
                    ' Writes the changed entries back into sFileName. On failure the zip is
                    ' disposed to release the file before the exception goes to the caller.
                    oZip.Save()
                Catch
                    Try
                        oZip.Dispose()
                    Catch
                    End Try
                    Throw
                End Try

                Try
                    oZip.Dispose()
                Catch
                End Try

                oZip = Nothing

                ' Sets the file's creation and write times to dtAdded, matching the core
                ' properties.
                File.SetCreationTime(sFileName, dtAdded)
                File.SetLastWriteTime(sFileName, dtAdded)

                Dim oButtons2 As New List(Of String)
                oButtons2.Add(KHSkins.KHSkin.GetResourceString("OkButton"))
                ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("ExcelViewCreatedSuccessfully"), ResCode.GetResourceString("ExcelViewCreatedSuccessfullyHeader"), MessageDialog.IconType.Information, oButtons2, Nothing, 1)
                oButtons2 = Nothing

                ' Starting a file path opens it in the application associated with .xlsx files.
                Process.Start(sFileName)

            End If

        End If

    End Sub
    ''' <summary>
    ''' Clearing the text fires TextChanged, which schedules the usual 300 ms reload; the background
    ''' is reset from the pressed colour BtnPreviewMouseDown set.
    ''' </summary>
    Private Sub gSearchClear_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gSearchClear.MouseLeftButtonUp
        gSearchClear.Background = Brushes.Transparent
        tbSearch.Text = String.Empty
    End Sub
    ''' <summary>
    ''' Runs whenever a rendered header grid changes size: on first layout, on reloads and while a
    ''' column splitter is dragged. A header's first event registers it as the left-button handler
    ''' does. While the left button is held, the dragged header's width is recorded in moViewXML,
    ''' its column is bound to its alignment grid if not yet bound, and a save is scheduled; every
    ''' registered header is then recorded the same way. Without the button held, only registration
    ''' happens.
    ''' </summary>
    Private Sub ColumnHeaderSizeChanged(sender As Object, e As SizeChangedEventArgs)

        Dim oG As GridViewColumnHeader = Nothing
        Dim sIdentifierName As String = String.Empty

        Dim obj As Object = e.OriginalSource
        If Not (obj Is Nothing) Then
            Try
                Do While Not (obj.Parent Is Nothing)
                    obj = obj.Parent
                Loop
            Catch
            End Try
        End If

        If Not (obj Is Nothing) AndAlso TypeOf (obj) Is Grid Then
            sIdentifierName = CType(obj, Grid).Name
            Dim nWidth As Double = 0.0
            Dim oDown As Image = CType(CType(obj, Grid).Children(1), Image)
            Dim oUp As Image = CType(CType(obj, Grid).Children(2), Image)
            If String.IsNullOrEmpty(oDown.Name) Then
                oDown.Name = sIdentifierName & "_down"
                moColHeaderDown.Add(oDown.Name, oDown)
            End If
            If String.IsNullOrEmpty(oUp.Name) Then
                oUp.Name = sIdentifierName & "_up"
                moColHeaderUp.Add(oUp.Name, oUp)
            End If

            Try
                Do While Not (obj.TemplatedParent Is Nothing)
                    obj = obj.TemplatedParent
                    oG = TryCast(obj, GridViewColumnHeader)
                    If Not (oG Is Nothing) Then
                        ' The width is captured only while the left button is down, which
                        ' separates user drags from layout passes.
                        If (Mouse.LeftButton = MouseButtonState.Pressed) Then
                            nWidth = oG.ActualWidth
                        Else
                            nWidth = 0.0
                        End If
                        Exit Do
                    End If
                Loop
            Catch
            End Try

            If Not (oG Is Nothing) Then
                If Not (moColHeaders.Contains(oG)) Then
                    oG.Name = "gCH" & sIdentifierName
                    moColHeaders.Add(oG)
                    AddHandler oG.Click, AddressOf HeaderClick
                ElseIf (Mouse.LeftButton = MouseButtonState.Pressed) AndAlso mdtReload Is Nothing Then
                    KillMyTimers(True)
                    mdtSaveView = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                    mdtSaveView.Interval = TimeSpan.FromMilliseconds(300)
                    mdtSaveView.Start()
                End If
                If (Mouse.LeftButton = MouseButtonState.Pressed) Then

                    ' For example, "gSCMCol_Client_spc_Name" gives the field "Client Name" and the
                    ' alignment grid "gCAL_Client_spc_Name".
                    Dim sBindingName As String = sIdentifierName.Replace("gSCMCol_", "").Replace("_spc_", " ")
                    Dim sAlignName As String = sIdentifierName.Replace("gSCMCol_", "gCAL_")

                    Dim oCol As XmlElement = CType(moViewXML.SelectSingleNode("view/Column[@name=""" & sBindingName & """]"), XmlElement)
                    Dim oW As XmlAttribute = Nothing
                    oW = CType(oCol.Attributes.GetNamedItem("width"), XmlAttribute)
                    If nWidth <> 0.0 Then

                        If oW Is Nothing Then
                            oW = moViewXML.CreateAttribute("width")
                            ' Stored as the Double's text, for example 132.5 becomes "132.5"; an
                            ' existing "stretch" is kept, so a dragged stretched column stays
                            ' stretched.
                            oW.Value = nWidth.ToString.Trim
                            oCol.Attributes.SetNamedItem(oW)
                        Else
                            If oW.Value <> "stretch" Then
                                oW.Value = nWidth.ToString.Trim
                            End If
                        End If

                        Dim oGVC As GridViewColumn = moColumns(sBindingName)
                        ' Bound only once. The alignment grid is given the dragged width and the
                        ' column then follows its ActualWidth: a drag to 150 sets the grid to 150,
                        ' and the column width follows to 150.
                        If BindingOperations.GetBinding(oGVC, GridViewColumn.WidthProperty) Is Nothing Then

                            Dim oCD As Grid = moColAligns(sAlignName)
                            Dim oB As New Binding
                            oB.Source = oCD
                            oB.Path = New PropertyPath(FrameworkElement.ActualWidthProperty)
                            If Not (oW Is Nothing) Then
                                If Not oW.Value = "stretch" Then
                                    oCD.Width = nWidth
                                End If
                            End If
                            BindingOperations.SetBinding(oGVC, GridViewColumn.WidthProperty, oB)

                        End If

                    Else
                        'could be being unstretched-
                        If Not (oW Is Nothing) Then
                            ' A zero width with a non-stretch value drops the attribute, so the
                            ' column loads with Auto width next time.
                            If Not oW.Value = "stretch" Then
                                oCol.Attributes.Remove(oW)
                            End If
                        End If
                    End If

                End If

            End If

            If (Mouse.LeftButton = MouseButtonState.Pressed) Then

                ' Reuses oG as the loop variable. Each registered header's current ActualWidth is
                ' recorded, so the saved layout holds every width, not just the dragged one.
                For Each oG In moColHeaders

                    ' The save timer is restarted for each header; each restart kills the previous
                    ' one, so one save runs.
                    If mdtReload Is Nothing Then
                        KillMyTimers(True)
                        mdtSaveView = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
                        mdtSaveView.Interval = TimeSpan.FromMilliseconds(300)
                        mdtSaveView.Start()
                    End If

                    sIdentifierName = oG.Name
                    ' Header names carry both prefixes: "gCHgSCMCol_Client_spc_Name" gives
                    ' "gCAL_Client_spc_Name" here and "Client Name" below.
                    Dim sAlignName As String = sIdentifierName.Replace("gCHgSCMCol_", "gCAL_")

                    nWidth = oG.ActualWidth

                    Dim sBinding As String = sIdentifierName.Replace("gCHgSCMCol_", "").Replace("_spc_", " ")

                    Dim oCol As XmlElement = CType(moViewXML.SelectSingleNode("view/Column[@name=""" & sBinding & """]"), XmlElement)
                    Dim oW As XmlAttribute = Nothing
                    oW = CType(oCol.Attributes.GetNamedItem("width"), XmlAttribute)
                    If nWidth <> 0.0 Then

                        If oW Is Nothing Then
                            oW = moViewXML.CreateAttribute("width")
                            oW.Value = nWidth.ToString.Trim
                            oCol.Attributes.SetNamedItem(oW)
                        Else
                            If oW.Value <> "stretch" Then
                                oW.Value = nWidth.ToString.Trim
                            End If

                        End If

                    Else
                        'could be being unstretched-
                        If Not (oW Is Nothing) Then
                            If Not oW.Value = "stretch" Then
                                oCol.Attributes.Remove(oW)
                            End If
                        End If
                    End If

                    Dim oGVC As GridViewColumn = moColumns(sBinding)

                    If BindingOperations.GetBinding(oGVC, GridViewColumn.WidthProperty) Is Nothing Then

                        Dim oCD As Grid = moColAligns(sAlignName)
                        Dim oB As New Binding
                        oB.Source = oCD
                        oB.Path = New PropertyPath(FrameworkElement.ActualWidthProperty)
                        If Not (oW Is Nothing) Then
                            If Not oW.Value = "stretch" Then
                                oCD.Width = nWidth
                            End If
                        End If
                        BindingOperations.SetBinding(oGVC, GridViewColumn.WidthProperty, oB)

                    End If

                Next

            End If
        End If

    End Sub
    ''' <summary>
    ''' Before saving, any auto-width column (Width NaN) wider than 400 is fixed at 400; for
    ''' example, an auto column measuring 650 becomes 400. That cap is not written into moViewXML.
    ''' The layout is then saved under "CM_" plus the view name for this page, the same key
    ''' GetSavedView reads.
    ''' </summary>
    Private Sub mdtSaveView_Tick(sender As Object, e As EventArgs) Handles mdtSaveView.Tick

        For Each oColumn As GridViewColumn In gvSelect.Columns
            If Double.IsNaN(oColumn.Width) AndAlso Not Double.IsNaN(oColumn.ActualWidth) Then

                If oColumn.ActualWidth > 400 Then

                    oColumn.Width = 400

                    FWDoEvents()

                End If

            End If
        Next

        ' The timer is one-shot: it is stopped once the widths are handled.
        KillMyTimers(True)

        If Not (cmView.SelectedItem Is Nothing) Then

            Dim sName As String = "CM_" & TryCast(cmView.SelectedItem, UDFView).Name

            DBCode.ExecuteNonQueryStayConnected("SaveHandlerControlSettings", CurrentUser.msCurrentHandler, sName, "CaseSearchMyViewPage", moViewXML.OuterXml)

        End If

    End Sub
    ''' <summary>
    ''' Returns the layout saved for "CM_" plus the selected view name, or Nothing when no view is
    ''' selected, no row or text is found, or the XML does not parse; cmView_SelectionChanged then
    ''' builds the default layout.
    ''' </summary>
    Private Function GetSavedView() As XmlDocument

        If cmView.SelectedItem Is Nothing Then
            GetSavedView = Nothing
            Exit Function
        End If

        Dim sName As String = "CM_" & TryCast(cmView.SelectedItem, UDFView).Name
        Dim sXML As String = String.Empty

        Dim oDS As DataSet = Nothing

        Try
            oDS = DBCode.FillDataSetWithoutTransactionStayConnected("GetHandlerControlSettings", CurrentUser.msCurrentHandler, sName, "CaseSearchMyViewPage")
        Catch
        End Try

        If Not (oDS Is Nothing) Then
            If oDS.Tables.Count > 0 Then
                If oDS.Tables(0).Rows.Count > 0 Then
                    ' Only the first row's ControlSettings is used.
                    sXML = oDS.Tables(0).Rows(0)("ControlSettings").ToString
                End If
            End If
            oDS.Dispose()
            oDS = Nothing
        End If

        'load into variable here for safeguard (to make sure it will not break the app if the xml fails to load for some reason)
        If String.IsNullOrEmpty(sXML) Then
            GetSavedView = Nothing
            Exit Function
        End If

        Dim oViewXML As XmlDocument = Nothing

        Try
            oViewXML = New XmlDocument

            oViewXML.LoadXml(sXML)

            If String.IsNullOrEmpty(oViewXML.OuterXml) Then
                GetSavedView = Nothing
                Exit Function
            End If


        Catch
            GetSavedView = Nothing
            Exit Function
        End Try

        GetSavedView = oViewXML

    End Function
    ''' <summary>
    ''' Hover highlight shared by the four grid buttons; the leave handler and each button's
    ''' MouseLeftButtonUp reset it to Transparent.
    ''' </summary>
    Private Sub GBtnMouseEnter(sender As Object, e As MouseEventArgs) Handles gReload.MouseEnter, gSearchClear.MouseEnter, gStretchColumn.MouseEnter, gUnStretchColumn.MouseEnter
        Dim oGrid As Grid = TryCast(sender, Grid)
        If Not (oGrid Is Nothing) Then
            oGrid.Background = Brushes.AliceBlue
        End If
    End Sub
    Private Sub GBtnMouseLeave(sender As Object, e As MouseEventArgs) Handles gReload.MouseLeave, gSearchClear.MouseLeave, gStretchColumn.MouseLeave, gUnStretchColumn.MouseLeave
        Dim oGrid As Grid = TryCast(sender, Grid)
        If Not (oGrid Is Nothing) Then
            oGrid.Background = Brushes.Transparent
        End If
    End Sub
    ''' <summary>
    ''' Reruns the query with the current filters after 10 ms; the columns are not rebuilt.
    ''' </summary>
    Private Sub gReload_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gReload.MouseLeftButtonUp
        gReload.Background = Brushes.Transparent

        KillMyTimers(True)
        mdtReload = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
        mdtReload.Interval = TimeSpan.FromMilliseconds(10)
        mdtReload.Start()

    End Sub
    ''' <summary>
    ''' Keeps one stretched column at most: the first Column marked "stretch" in moViewXML is
    ''' unstretched before the column in the menu's Tag is stretched.
    ''' </summary>
    Private Sub gStretchColumn_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gStretchColumn.MouseLeftButtonUp

        mnuColumnOptions.IsOpen = False

        Dim oUnstretchedColumn As XmlElement = Nothing
        Try
            oUnstretchedColumn = CType(moViewXML.SelectSingleNode("view/Column[@width=""stretch""]"), XmlElement)
        Catch
        End Try

        If Not (oUnstretchedColumn Is Nothing) Then UnstretchColumn(oUnstretchedColumn)

        Dim oStretchedColumn As XmlElement = Nothing
        ' Tag holds the Column element the right-click handler stored.
        oStretchedColumn = TryCast(mnuColumnOptions.Tag, XmlElement)

        If Not (oStretchedColumn Is Nothing) Then StretchColumn(oStretchedColumn)

    End Sub
    ''' <summary>
    ''' Freezes the tagged column at its current width; the menu offers this only for a column
    ''' marked "stretch".
    ''' </summary>
    Private Sub gUnStretchColumn_MouseLeftButtonUp(sender As Object, e As MouseButtonEventArgs) Handles gUnStretchColumn.MouseLeftButtonUp

        mnuColumnOptions.IsOpen = False

        Dim oStretchedColumn As XmlElement = Nothing
        oStretchedColumn = TryCast(mnuColumnOptions.Tag, XmlElement)

        If Not (oStretchedColumn Is Nothing) Then UnstretchColumn(oStretchedColumn)

    End Sub
    ''' <summary>
    ''' Makes the column fill the width left in gColAlign: its definition becomes star, the
    ''' alignment grid's fixed width is cleared (NaN means auto), and the column width is bound to
    ''' the grid's ActualWidth. If the grid still has zero width after layout, no space was left: it
    ''' reverts to Auto with width 400, UnstretchColumn records the grid's actual width, and the
    ''' user is told the column cannot be stretched. On success, "stretch" is recorded and a save is
    ''' scheduled.
    ''' </summary>
    Private Sub StretchColumn(oUnstretchedColumn As XmlElement)

        Dim sColumnName As String = String.Empty

        Dim oW As XmlAttribute = CType(oUnstretchedColumn.Attributes.GetNamedItem("name"), XmlAttribute)
        sColumnName = oW.Value

        Dim oGVC As GridViewColumn = moColumns(sColumnName)

        Dim oCalign As Grid = moColAligns("gCAL_" & sColumnName.Replace(" ", "_spc_"))

        ' The index set through Grid.SetColumn when the grid was built.
        Dim nIndex As Integer = oCalign.GetValue(Grid.ColumnProperty)

        gColAlign.ColumnDefinitions(nIndex).Width = New GridLength(1, GridUnitType.Star)
        oCalign.Width = Double.NaN

        FWDoEvents()

        Dim oB As New Binding
        oB.Source = oCalign
        oB.Path = New PropertyPath(FrameworkElement.ActualWidthProperty)
        BindingOperations.SetBinding(oGVC, GridViewColumn.WidthProperty, oB)

        ' A zero width means the star column received no space.
        If oCalign.ActualWidth = 0.0 Then

            gColAlign.ColumnDefinitions(nIndex).Width = GridLength.Auto

            oGVC.Width = 400
            oCalign.Width = 400

            FWDoEvents()

            UnstretchColumn(oUnstretchedColumn)

            Dim oButtons As New List(Of String)
            oButtons.Add(KHSkins.KHSkin.GetResourceString("OkButton"))

            ShowMessage(Window.GetWindow(Me), ResCode.GetResourceString("CannotStretchColumn"), ResCode.GetResourceString("CannotStretchColumnHeader"), MessageDialog.IconType.Information, oButtons, Nothing, 1)
            oButtons = Nothing
            Exit Sub

        End If

        oW = CType(oUnstretchedColumn.Attributes.GetNamedItem("width"), XmlAttribute)

        If oW Is Nothing Then
            oW = moViewXML.CreateAttribute("width")
            oW.Value = "stretch"
            oUnstretchedColumn.Attributes.SetNamedItem(oW)
        Else
            oW.Value = "stretch"
        End If

        ' Skipped while a reload is pending, because KillMyTimers would drop that reload; the
        ' change stays in moViewXML until a later save.
        If mdtReload Is Nothing Then
            KillMyTimers(True)
            mdtSaveView = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
            mdtSaveView.Interval = TimeSpan.FromMilliseconds(300)
            mdtSaveView.Start()
        End If


    End Sub
    ''' <summary>
    ''' Freezes the column at its on-screen width: the definition becomes Auto, the alignment grid
    ''' gets the captured width, the column is rebound to the grid, and the width is written into
    ''' the layout. For example, a stretched column showing 310 wide gets a grid width of 310 and
    ''' width "310".
    ''' </summary>
    Private Sub UnstretchColumn(oStretchedColumn As XmlElement)

        Dim sColumnName As String = String.Empty

        Dim oW As XmlAttribute = CType(oStretchedColumn.Attributes.GetNamedItem("name"), XmlAttribute)
        sColumnName = oW.Value

        Dim oGVC As GridViewColumn = moColumns(sColumnName)

        Dim oCAlign As Grid = moColAligns("gCAL_" & sColumnName.Replace(" ", "_spc_"))
        ' Captured before the definition changes so the width the user saw is kept.
        Dim nWidth As Double = oCAlign.ActualWidth

        Dim nIndex As Integer = oCAlign.GetValue(Grid.ColumnProperty)

        gColAlign.ColumnDefinitions(nIndex).Width = GridLength.Auto

        oCAlign.Width = nWidth

        Dim oB As New Binding
        oB.Source = oCAlign
        oB.Path = New PropertyPath(FrameworkElement.ActualWidthProperty)

        BindingOperations.SetBinding(oGVC, GridViewColumn.WidthProperty, oB)

        oW = CType(oStretchedColumn.Attributes.GetNamedItem("width"), XmlAttribute)

        If oW Is Nothing Then
            oW = moViewXML.CreateAttribute("width")
            oW.Value = oCAlign.ActualWidth.ToString
            oStretchedColumn.Attributes.SetNamedItem(oW)
        Else
            oW.Value = oCAlign.ActualWidth.ToString
        End If

        ' Same rule as in StretchColumn: no save is scheduled while a reload is pending.
        If mdtReload Is Nothing Then
            KillMyTimers(True)
            mdtSaveView = New System.Windows.Threading.DispatcherTimer(System.Windows.Threading.DispatcherPriority.ApplicationIdle)
            mdtSaveView.Interval = TimeSpan.FromMilliseconds(300)
            mdtSaveView.Start()
        End If

    End Sub
    ''' <summary>
    ''' Sets the pressed colour on the four grid buttons; their MouseLeftButtonUp handlers set it
    ''' back to Transparent.
    ''' </summary>
    Private Sub BtnPreviewMouseDown(sender As Object, e As MouseButtonEventArgs) Handles gReload.PreviewMouseDown, gSearchClear.PreviewMouseDown, gStretchColumn.PreviewMouseDown, gUnStretchColumn.PreviewMouseDown
        Dim SBrush As Brush = New BrushConverter().ConvertFromString("#D9E9FF")
        Dim oGrid As Grid = TryCast(sender, Grid)
        If Not (oGrid Is Nothing) Then
            oGrid.Background = SBrush
        End If
    End Sub
End Class
