' Builds a report's parameter form at runtime from the parameter rows loaded for a report id, then
' collects the entered values and opens a report viewer with them. The constructor picks a control
' for each row from its type and entry columns, wraps each control in a labelled LayoutItem inside
' the single shared lay_group, and adds that group to LayoutControl1 only after every row is done.
' The Loaded handler sets the title from the report name. The run button walks the same group,
' works out each control's kind from its type name, and builds a Name/Value table. It then closes
' the hosting popup and shows the viewer modally.
Imports System.Data.OleDb
Imports DevExpress.Xpf.LayoutControl
Imports DevExpress.Xpf.Editors
Imports System.Data.SqlClient
Imports DevExpress.Xpf.Grid
Imports DevExpress.Xpf.Grid.LookUp
Imports System.Windows.Markup
Imports System.Data
Imports System.Windows
Imports System.Windows.Controls
Imports System.Windows.Input




Partial Public Class user_parameter

    Dim err As New ErrorLog()
    Dim obj As New EvlavelData.KHData
    Dim param() As System.Data.OleDb.OleDbParameter
    ''' <summary>
    ''' The only group of parameter controls. The constructor fills it, and btn_run_Click_1 reads it
    ''' back, so the run button relies on the constructor having completed.
    ''' </summary>
    Dim lay_group As New LayoutGroup
    ''' <summary>
    ''' Keeps the Integer id as a String. Loaded and the report viewer both need it after the
    ''' constructor returns.
    ''' </summary>
    Dim rid As String
    ''' <summary>
    ''' Unlike the control Name, this keeps the spaces of the parameter name.
    ''' </summary>
    Dim textbox_name As String = ""
    Sub New(id As Integer)
        InitializeComponent()

        Try
            Dim d1 As New DataTable
            rid = id
            ' param is a shared field that is overwritten before each data call, so it never holds
            ' more than one call's parameters.
            param = New System.Data.OleDb.OleDbParameter() {New System.Data.OleDb.OleDbParameter("@id", id)}
            d1 = obj.FillDataTableWithoutTransaction("load_parameters", param)
            LayoutControl1.Children.Clear()
            lay_group.Header = "Add Parameter"
            lay_group.Orientation = Orientation.Vertical
            ' With zero rows the group is never added and the form stays empty. A later run then
            ' yields a table with no rows.
            If d1.Rows.Count <> 0 Then
                For o = 0 To d1.Rows.Count - 1
                    ' Column 5 picks the data type. Rows whose type is not Text, Date or Number
                    ' get no control. Column 11 then picks the entry style, and a Text row marked
                    ' Entry with an empty column 10 falls through to the plain TextBox branch at
                    ' the end.
                    If d1.Rows(o)(5) = "Text" Then
                        If d1.Rows(o)(11) = "Entry" And d1.Rows(o)(10) <> "" Then

                            If d1.Rows(o)(10) <> "Matters" Then
                                Dim lookup As New LookUpEdit()
                                lookup.Name = Replace(d1.Rows(o)(2), " ", "")
                                lookup.Height = 20
                                lookup.Width = 150
                                lookup.NullText = "Please Select..."

                                ' Column 10 names the source list, such as Contacts or Handlers.
                                ' The same name chooses the display column in
                                ' get_infile_displaymember.
                                param = New System.Data.OleDb.OleDbParameter() {New System.Data.OleDb.OleDbParameter("@type", SqlDbType.VarChar) With {.Value = d1.Rows(o)(10)}}   ''lookup edit infiles
                                Dim ds1 As New DataSet
                                ds1 = obj.FillDataSetWithoutTransaction("load_infiles", param, True)
                                lookup.ItemsSource = ds1.Tables(0)
                                get_infile_displaymember(d1.Rows(o)(10).ToString(), lookup)
                                ' Column 3 is applied first and a non-empty column 7 is applied
                                ' after it, so column 7 wins. For example, "ABC" in column 3 and
                                ' "XYZ" in column 7 shows "XYZ". Every branch below uses this same
                                ' order.
                                If IsDBNull(d1.Rows(o)(3)) Then

                                Else
                                    If d1.Rows(o)(3) <> "" Then
                                        lookup.Text = d1.Rows(o)(3)
                                    End If
                                End If
                                If IsDBNull(d1.Rows(o)(7)) Then
                                Else
                                    If d1.Rows(o)(7) <> "" Then
                                        lookup.Text = d1.Rows(o)(7)
                                    End If
                                End If

                                Dim l As New LayoutItem
                                l.Content = lookup
                                l.Label = d1.Rows(o)(1).ToString()
                                lay_group.Children.Add(l)
                            Else
                                Dim khtextbox As New TextBox
                                khtextbox.Name = Replace(d1.Rows(o)(2), " ", "")
                                ' Only the most recent Matters box name is kept.
                                textbox_name = d1.Rows(o)(2)
                                ' Registered so this box can be located by name later.
                                Me.RegisterName(khtextbox.Name, khtextbox)
                                khtextbox.Height = 20
                                khtextbox.Width = 150
                                ' Both events go to the same handler, which decides from the event
                                ' which one should open the search.
                                AddHandler khtextbox.GotFocus, AddressOf AdvanceMatterSearch
                                AddHandler khtextbox.PreviewMouseDown, AddressOf AdvanceMatterSearch

                                If IsDBNull(d1.Rows(o)(3)) Then
                                Else
                                    If d1.Rows(o)(3) <> "" Then
                                        khtextbox.Text = d1.Rows(o)(3)
                                    End If
                                End If
                                If IsDBNull(d1.Rows(o)(7)) Then
                                Else
                                    If d1.Rows(o)(7) <> "" Then
                                        khtextbox.Text = d1.Rows(o)(7)
                                    End If
                                End If
                                Dim l As New LayoutItem
                                l.Content = khtextbox
                                l.Label = d1.Rows(o)(1).ToString()
                                lay_group.Children.Add(l)

                            End If


                        ElseIf d1.Rows(o)(11) = "List" Then
                            Dim combo As New ComboBox
                            combo.Name = Replace(d1.Rows(o)(2), " ", "")
                            combo.Height = 20
                            combo.Width = 150
                            ' Column 12 holds the choices separated by semicolons. For example,
                            ' "Open;Closed" gives two items, and a trailing ";" adds an empty last
                            ' item.
                            If d1.Rows(o)(12) <> "" Then
                                Dim combo_value() As String
                                combo_value = Split(d1.Rows(o)(12), ";")
                                For p = 0 To UBound(combo_value)
                                    combo.Items.Add(combo_value(p))
                                Next

                            End If
                            If IsDBNull(d1.Rows(o)(3)) Then

                            Else
                                If d1.Rows(o)(3) <> "" Then
                                    combo.Text = d1.Rows(o)(3)
                                End If
                            End If
                            If IsDBNull(d1.Rows(o)(7)) Then
                            Else
                                If d1.Rows(o)(7) <> "" Then
                                    combo.Text = d1.Rows(o)(7)
                                End If
                            End If
                            Dim l As New LayoutItem
                            l.Content = combo
                            l.Label = d1.Rows(o)(1).ToString()
                            lay_group.Children.Add(l)
                        ElseIf d1.Rows(o)(11) = "Check Box" Then
                            Dim check As New CheckBox
                            check.Name = Replace(d1.Rows(o)(2), " ", "")
                            check.Height = 20
                            check.Width = 150
                            If IsDBNull(d1.Rows(o)(3)) Then

                            Else
                                ' Only "Y" in column 3 or column 7 ticks the box. Neither column
                                ' can untick it once the other has ticked it.
                                If d1.Rows(o)(3) = "Y" Then
                                    check.IsChecked = True
                                End If
                            End If
                            If IsDBNull(d1.Rows(o)(7)) Then
                            Else
                                If d1.Rows(o)(7) = "Y" Then
                                    check.IsChecked = True
                                End If
                            End If
                            Dim l As New LayoutItem
                            l.Content = check
                            l.Label = d1.Rows(o)(1).ToString()
                            lay_group.Children.Add(l)
                        Else
                            Dim txt As New TextBox
                            txt.Name = Replace(d1.Rows(o)(2), " ", "")
                            txt.Height = 20
                            txt.Width = 150

                            ' Column 6 sets the length limit. A value of 0 means no limit for a
                            ' WPF TextBox.
                            txt.MaxLength = d1.Rows(o)(6)

                            If IsDBNull(d1.Rows(o)(3)) Then

                            Else
                                If d1.Rows(o)(3) <> "" Then
                                    txt.Text = d1.Rows(o)(3)
                                End If
                            End If
                            If IsDBNull(d1.Rows(o)(7)) Then
                            Else
                                If d1.Rows(o)(7) <> "" Then
                                    txt.Text = d1.Rows(o)(7)
                                End If
                            End If
                            Dim l As New LayoutItem
                            l.Content = txt
                            l.Label = d1.Rows(o)(1).ToString()
                            lay_group.Children.Add(l)
                        End If
                    ElseIf d1.Rows(o)(5) = "Date" Then

                        Dim datechk As New DatePicker

                        ' Spaces are removed because a WPF element Name must be a valid
                        ' identifier.
                        datechk.Name = Replace(d1.Rows(o)(2), " ", "")

                        datechk.Height = 30
                        datechk.Width = 150
                        If IsDBNull(d1.Rows(o)(7)) Then
                        Else
                            ' Only the literal "today()" in column 7 pre-selects a date. Column 3
                            ' is never read for dates, so any other value leaves the picker empty.
                            If d1.Rows(o)(7) = "today()" Then
                                datechk.SelectedDate = Date.Today()
                            End If
                        End If

                        Dim l As New LayoutItem
                        l.Content = datechk
                        l.Label = d1.Rows(o)(1).ToString()

                        lay_group.Children.Add(l)
                    ElseIf d1.Rows(o)(5) = "Number" Then

                        Dim tx As New TextBox

                        tx.Name = Replace(d1.Rows(o)(2), " ", "")

                        tx.Height = 20
                        tx.Width = 150

                        tx.MaxLength = d1.Rows(o)(6)

                        If IsDBNull(d1.Rows(o)(3)) Then
                        Else
                            If d1.Rows(o)(3) <> "" Then
                                tx.Text = d1.Rows(o)(3)
                            End If
                        End If

                        If IsDBNull(d1.Rows(o)(7)) Then
                        Else
                            If d1.Rows(o)(7) <> "" Then
                                tx.Text = d1.Rows(o)(7)
                            End If
                        End If

                        ' The Number branch is the only one that attaches the digit-only key
                        ' filter.
                        AddHandler tx.PreviewKeyDown, AddressOf on_keypress
                        Dim l As New LayoutItem
                        l.Content = tx
                        l.Label = d1.Rows(o)(1).ToString()

                        lay_group.Children.Add(l)


                    End If
                Next

                ' The group is attached only after the loop ends. An exception on any row
                ' therefore leaves the form with no fields at all.
                LayoutControl1.Children.Add(lay_group)
            End If


        Catch ex As Exception
            err.LogError(ex)
        End Try

    End Sub

    ''' <summary>
    ''' Filters keys for the Number boxes. Marking the event handled stops the key from reaching the
    ''' TextBox.
    ''' </summary>
    Private Sub on_keypress(sender As Object, e As KeyEventArgs)
        Dim keyValue As Integer = e.Key

        ' Key values 34 to 43 are the top-row digit keys D0 to D9. Backspace and Delete are also
        ' allowed. Every other key is swallowed, including arrows, Tab, the number pad and the
        ' decimal point.
        If (keyValue < 34 Or keyValue > 43) And e.Key <> Key.Back And e.Key <> Key.Delete Then
            e.Handled = True
            Exit Sub
        End If
    End Sub

    ''' <summary>
    ''' Sets which source column the lookup both shows and returns. For Matters and Client Groups
    ''' both members are set to empty, and names not listed keep the editor's existing settings.
    ''' </summary>
    Private Sub get_infile_displaymember(name As String, lookup As LookUpEdit)
        If name = "Contacts" Then
            lookup.DisplayMember = "CODE"
            lookup.ValueMember = "CODE"
        ElseIf name = "Matters" Then
            lookup.DisplayMember = ""
            lookup.ValueMember = ""
        ElseIf name = "Handlers" Then
            lookup.DisplayMember = "CODE"
            lookup.ValueMember = "CODE"
        ElseIf name = "Departments" Then
            lookup.DisplayMember = "CODE"
            lookup.ValueMember = "CODE"
        ElseIf name = "WorkTypes" Then
            lookup.DisplayMember = "CODE"
            lookup.ValueMember = "CODE"
        ElseIf name = "Fee Earners" Then
            lookup.DisplayMember = "CODE"
            lookup.ValueMember = "CODE"
        ElseIf name = "Client Groups" Then
            lookup.DisplayMember = ""
            lookup.ValueMember = ""
        ElseIf name = "Action" Then
            lookup.DisplayMember = "CODE"
            lookup.ValueMember = "CODE"
        ElseIf name = "Task" Then
            lookup.DisplayMember = "CODE"
            lookup.ValueMember = "CODE"
        ElseIf name = "UndertakingStatus" Then
            lookup.DisplayMember = "STATUSDESC"
            lookup.ValueMember = "STATUSDESC"
        ElseIf name = "CaseAssociates" Then
            lookup.DisplayMember = "CODE"
            lookup.ValueMember = "CODE"
        End If
    End Sub

    ''' <summary>
    ''' Climbs a fixed chain of parents from Button to Grid, Border, StackPanel, this control and
    ''' finally the Popup, then closes the popup. Any other nesting makes one of the casts fail, and
    ''' that error is logged without closing anything.
    ''' </summary>
    Private Sub btn_close_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            Dim bt As Button = sender
            Dim grid As Grid = bt.Parent
            Dim bord As Border = grid.Parent
            Dim stak As StackPanel = bord.Parent
            Dim use_param As user_parameter = stak.Parent
            Dim popuptree As Primitives.Popup = use_param.Parent
            popuptree.IsOpen = False

        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Turns every LayoutItem in lay_group into one Name/Value row. It then hands the DataSet to
    ''' the viewer along with rid.
    ''' </summary>
    Private Sub btn_run_Click_1(sender As Object, e As RoutedEventArgs)
        Try
            Dim parameter_collection_set As New DataSet
            parameter_collection_set.Tables.Add()
            parameter_collection_set.Tables(0).Columns.Add("Name")
            parameter_collection_set.Tables(0).Columns.Add("Value")
            Dim j As Integer = 0
            For Each l As LayoutItem In lay_group.Children
                ' A row is added before the type check. Content that matches no branch therefore
                ' still leaves a row with empty Name and Value, and j stays equal to the newest
                ' row index.
                parameter_collection_set.Tables(0).Rows.Add()
                Dim spl() As String
                spl = Split(l.Content.ToString(), ".")
                Dim type As String = ""
                Try
                    ' The kind comes from the fourth dot-separated part of the control's ToString.
                    ' For example, "System.Windows.Controls.TextBox: 1.5" gives the part "TextBox:
                    ' 1", whose first four letters "Text" select the TextBox branch. Number and
                    ' Matters boxes are TextBoxes, so they land there too.
                    type = Left(spl(3).ToString(), 4)

                Catch ex As Exception
                    ' A type string with fewer than four dot-separated parts makes the index fail,
                    ' and the control is then treated as a date picker.
                    type = "Date"
                End Try

                If type = "Text" Then
                    Dim tex As TextBox = l.Content
                    ' Name is the control Name, which is the parameter name with its spaces
                    ' removed, so the viewer receives names in that form.
                    parameter_collection_set.Tables(0).Rows(j)(0) = tex.Name
                    parameter_collection_set.Tables(0).Rows(j)(1) = tex.Text
                ElseIf type = "Date" Then
                    Dim dat As DatePicker = l.Content
                    parameter_collection_set.Tables(0).Rows(j)(0) = dat.Name
                    parameter_collection_set.Tables(0).Rows(j)(1) = dat.Text
                ElseIf type = "Comb" Then
                    Dim combo As ComboBox = l.Content
                    parameter_collection_set.Tables(0).Rows(j)(0) = combo.Name
                    parameter_collection_set.Tables(0).Rows(j)(1) = combo.Text
                ElseIf type = "Look" Then
                    Dim look As LookUpEdit = l.Content
                    parameter_collection_set.Tables(0).Rows(j)(0) = look.Name
                    parameter_collection_set.Tables(0).Rows(j)(1) = look.Text
                ElseIf type = "Chec" Then
                    Dim ch As CheckBox = l.Content
                    parameter_collection_set.Tables(0).Rows(j)(0) = ch.Name
                    ' An unchecked box leaves Value unset rather than writing "N".
                    If ch.IsChecked = True Then
                        parameter_collection_set.Tables(0).Rows(j)(1) = "Y"

                    End If
                End If
                j = j + 1
            Next
            ' The third viewer argument is passed as Nothing.
            Dim view As New CRReport_viewer(parameter_collection_set, rid, Nothing)
            ' Reuses the parent walk with the run button as sender. This works only if the run
            ' button sits in the same Grid, Border and StackPanel nesting as the close button.
            btn_close_Click_1(sender, e)
            view.Owner = Window.GetWindow(Me)
            view.ShowDialog()


        Catch ex As Exception
            err.LogError(ex)
        End Try


    End Sub

    ''' <summary>
    ''' Runs after the constructor, so rid is already set.
    ''' </summary>
    Private Sub user_parameter_Loaded(sender As Object, e As RoutedEventArgs) Handles Me.Loaded
        Try
        Dim d As New DataTable
        param = New System.Data.OleDb.OleDbParameter() {New System.Data.OleDb.OleDbParameter("@id", rid)}
      d = obj.FillDataTableWithoutTransaction("Load_reports_name", param)

        ' Column 1 of the first row becomes the title. An empty result makes Rows(0) throw, which
        ' is logged, and the title is left unchanged.
        title.Content = d.Rows(0)(1).ToString()

        Catch ex As Exception
            err.LogError(ex)
        End Try
    End Sub

    ''' <summary>
    ''' Handles both GotFocus and PreviewMouseDown for the Matters boxes.
    ''' </summary>
    Private Sub AdvanceMatterSearch(sender As Object, e As RoutedEventArgs)
        Dim result As String = ""
        ' A press on a box without focus is left to GotFocus, so the search opens once.
        If e.RoutedEvent Is UIElement.PreviewMouseDownEvent AndAlso Not CType(sender, TextBox).IsFocused Then Exit Sub
        ' result starts empty. The box text is replaced only if result is non-empty after this
        ' call, so an empty result keeps what the box already holds.
        Globals.EventOwner.RaiseDoMatterSearch(Window.GetWindow(Me), result)
        If Not String.IsNullOrEmpty(result) Then
            Dim khtextbox = TryCast(sender, TextBox)
            If khtextbox IsNot Nothing Then
                khtextbox.Text = result
            End If
        End If
    End Sub

    Private Sub user_parameter_Unloaded(sender As Object, e As RoutedEventArgs) Handles Me.Unloaded

    End Sub
End Class
