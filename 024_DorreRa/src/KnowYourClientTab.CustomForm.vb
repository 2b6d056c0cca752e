' Builds and drives a per-client form of user-defined fields on this tab, chosen through the
' CmbUDFForm drop-down. When a form is picked, the current values are saved first. The fields are
' then read for the form and the current client, and each row becomes one group box holding a
' matching editor, a hidden TextBlock that carries the row's file prefix and field name, and a
' "..." button. Clicking that button reads the hidden text back from its own group and opens a
' modal MaintainOtherCaseDetailWindow for that field. The drop-down is reloaded after that window
' closes. Choosing form 0 instead returns to the ordinary grid view.
Imports System.ComponentModel
Imports System.Data.OleDb
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Grid

Partial Public Class KnowYourClientTab
    Inherits System.Windows.Controls.UserControl

#Region "Document Upload Process Started"

    ''' <summary>
    ''' The selection is saved before anything on screen is cleared. SaveUDFFormDetails therefore
    ''' still sees the editors of the previously shown form, and only then is the layout rebuilt for
    ''' the new one.
    ''' </summary>
    Private Sub CmbUDFForm_SelectedIndexChanged(sender As Object, e As RoutedEventArgs) Handles CmbUDFForm.SelectedIndexChanged
        ' Any exception is logged. Groups built before the failing row stay on screen, and the
        ' later rows are missing.
        Try
            ' With no selection nothing is saved or rebuilt, so the layout stays exactly as it
            ' was.
            If CmbUDFForm.EditValue Is Nothing Then
                Exit Sub
            End If
            ' Form 0 means no custom form. The grid is shown and the dynamic layout hidden, then
            ' values are saved for the current matter and the page data is reloaded.
            If CmbUDFForm.EditValue = 0 Then
                Me.gvOtherCaseDetails.Visibility = Windows.Visibility.Visible
                Me.DynamicLayout.Visibility = Windows.Visibility.Collapsed
                SaveUDFFormDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)
                Dim oMainWin = Globals.oMainWindow
                PageLoadData()
                Exit Sub
            End If
            Me.gvOtherCaseDetails.Visibility = Windows.Visibility.Collapsed
            Me.DynamicLayout.Visibility = Windows.Visibility.Visible
            SaveUDFFormDetails(Globals.oMainWindow.moCurrentMatter.MatterCode)

            ' OleDb matches parameters by position, not by name, so this order must follow the
            ' placeholders in the GetClientUDFDetailsForPage statement: form id first, client code
            ' second.
            Dim oParam(1) As System.Data.OleDb.OleDbParameter
            oParam(0) = New System.Data.OleDb.OleDbParameter("@FORMID", CmbUDFForm.EditValue)
            oParam(1) = New System.Data.OleDb.OleDbParameter("@ClientCode", Globals.oMainWindow.moCurrentMatter.ClientCode)
            Dim otbUDF As New DataTable
            otbUDF = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("GetClientUDFDetailsForPage"),
                                                              oParam)

            ' The old editors are removed before the new ones are added, so switching forms never
            ' mixes fields from two forms.
            Me.DynamicLayout.Children.Clear()
            If Not otbUDF Is Nothing Then
                If otbUDF.Rows.Count > 0 Then
                    otbUDF.AcceptChanges()
                    If otbUDF.Rows.Count = 0 Then
                        Exit Sub
                    End If

                    Dim IsValueAssigned As Boolean = False
                    ' Each row gives one group box. The editor is chosen first by the VALIDATION
                    ' code (L, T, Y, R), then by the TYPE column (Text, Numeric, Date), and any
                    ' other row falls through to a plain text box. The row index is appended to
                    ' every control name, so names stay unique across rows.
                    For iIndex As Integer = 0 To otbUDF.Rows.Count - 1
                        Dim GP1 As New DevExpress.Xpf.LayoutControl.LayoutGroup
                        GP1.View = DevExpress.Xpf.LayoutControl.LayoutGroupView.GroupBox
                        ' "L" rows get a searchable lookup whose items are read separately for
                        ' this row's FIELDNAME. CODE is the stored value, DESCRIPTION is what the
                        ' user sees, and TEXT1 preselects the current code.
                        If otbUDF.Rows(iIndex)("VALIDATION") = "L" Then
                            Dim cmb As New DevExpress.Xpf.Grid.LookUp.LookUpEdit
                            cmb.StyleSettings = New DevExpress.Xpf.Grid.LookUp.SearchLookUpEditStyleSettings
                            cmb.Name = "combox" & iIndex.ToString
                            Dim oParamGL(0) As System.Data.OleDb.OleDbParameter
                            oParamGL(0) = New System.Data.OleDb.OleDbParameter("@FIELDNAME", otbUDF.Rows(iIndex)("FIELDNAME"))

                            Dim otblGeneraLdeatil As DataTable = DBCode.moKHD.FillDataTableWithoutTransaction(ResCode.GetSQLStatement("OtherCaseDetailsFetchListOnly"), oParamGL)
                            cmb.ItemsSource = otblGeneraLdeatil
                            cmb.ValueMember = "CODE"
                            cmb.DisplayMember = "DESCRIPTION"
                            AddHandler cmb.PopupOpened, AddressOf combox_PopupOpened

                            cmb.AllowSpinOnMouseWheel = False
                            cmb.EditValue = otbUDF.Rows(iIndex)("TEXT1")

                            AddHandler cmb.LostFocus, AddressOf LostFocus_text
                            AddHandler cmb.KeyDown, AddressOf KeyDown_text


                            Dim DY As New DevExpress.Xpf.LayoutControl.LayoutItem
                            DY.Content = cmb
                            GP1.Header = otbUDF.Rows(iIndex)("Detail")
                            GP1.Children.Add(DY)
                            IsValueAssigned = True


                        ElseIf otbUDF.Rows(iIndex)("VALIDATION") = "T" Then
                            ' "T" rows are a single check box. Only the exact string "True" in
                            ' TEXT1 checks it; any other value, blank included, leaves it
                            ' unchecked.
                            Dim CHK As New CheckBox
                            CHK.Name = "CHK" & iIndex.ToString
                            If Convert.ToString(otbUDF.Rows(iIndex)("TEXT1")) = "True" Then
                                CHK.IsChecked = True
                            Else
                                CHK.IsChecked = False
                            End If
                            CHK.Content = "True"


                            Dim DY As New DevExpress.Xpf.LayoutControl.LayoutItem
                            DY.Content = CHK
                            AddHandler CHK.LostFocus, AddressOf LostFocus_text
                            AddHandler CHK.KeyDown, AddressOf KeyDown_text
                            DY.HorizontalAlignment = Windows.HorizontalAlignment.Left
                            DY.VerticalAlignment = Windows.VerticalAlignment.Top

                            DY.Label = " Set True Or False     "
                            GP1.Children.Add(DY)

                            GP1.Width = 752
                            GP1.Header = otbUDF.Rows(iIndex)("Detail")
                            IsValueAssigned = True
                        ElseIf otbUDF.Rows(iIndex)("VALIDATION") = "Y" Then
                            ' "Y" rows hold two radio buttons side by side in separate layout
                            ' items.
                            GP1.Orientation = Orientation.Horizontal
                            Dim RDY As New RadioButton
                            Dim RDN As New RadioButton
                            ' The group name is built from the row's Detail text, so the Yes/No
                            ' pair excludes each other. Radio buttons in other rows with a
                            ' different Detail are not affected.
                            RDY.GroupName = "RD" + otbUDF.Rows(iIndex)("Detail")
                            RDN.GroupName = "RD" + otbUDF.Rows(iIndex)("Detail")
                            RDY.Name = "RD1" & iIndex.ToString
                            RDN.Name = "RD2" & iIndex.ToString
                            ' Only "Yes" or "No" preselects a button; any other TEXT1 leaves both
                            ' buttons clear.
                            If Convert.ToString(otbUDF.Rows(iIndex)("TEXT1")) = "Yes" Then
                                RDY.IsChecked = True
                            ElseIf Convert.ToString(otbUDF.Rows(iIndex)("TEXT1")) = "No" Then
                                RDN.IsChecked = True
                            End If

                            RDY.Content = "Yes  "
                            RDN.Content = "No"


                            Dim DY As New DevExpress.Xpf.LayoutControl.LayoutItem
                            DY.Content = RDY
                            AddHandler RDY.LostFocus, AddressOf LostFocus_text
                            AddHandler RDN.LostFocus, AddressOf LostFocus_text
                            AddHandler RDY.KeyDown, AddressOf KeyDown_text
                            AddHandler RDN.KeyDown, AddressOf KeyDown_text
                            DY.HorizontalAlignment = Windows.HorizontalAlignment.Left
                            DY.VerticalAlignment = Windows.VerticalAlignment.Top

                            DY.Label = " Set Yes Or No    "
                            GP1.Children.Add(DY)

                            DY = New DevExpress.Xpf.LayoutControl.LayoutItem
                            DY.HorizontalAlignment = Windows.HorizontalAlignment.Left
                            DY.Content = RDN
                            GP1.Children.Add(DY)
                            GP1.Header = otbUDF.Rows(iIndex)("Detail")

                            IsValueAssigned = True

                        ElseIf otbUDF.Rows(iIndex)("VALIDATION") = "R" Then
                            ' "R" rows use a spin editor filled from TEXT1. Mouse-wheel spinning
                            ' is off so that scrolling the page cannot change the value.
                            Dim txt As New DevExpress.Xpf.Editors.SpinEdit
                            txt.Name = "Spintextbox" & iIndex.ToString
                            txt.Text = otbUDF.Rows(iIndex)("TEXT1")
                            txt.AllowSpinOnMouseWheel = False
                            AddHandler txt.LostFocus, AddressOf LostFocus_text
                            AddHandler txt.KeyDown, AddressOf KeyDown_text
                            Dim DY As New DevExpress.Xpf.LayoutControl.LayoutItem
                            DY.Content = txt
                            GP1.Header = otbUDF.Rows(iIndex)("Detail")
                            GP1.Children.Add(DY)
                            IsValueAssigned = True

                        ElseIf otbUDF.Rows(iIndex)("TYPE") = "Text" Then
                            Dim txt As New DevExpress.Xpf.Editors.TextEdit
                            txt.Name = "TextBox" & iIndex.ToString


                            ' A blank or non-numeric Size gives 0.
                            Dim iTextValue As Integer = 0
                            ' Size drives both the line mode and the length limit. For example,
                            ' Size "200" gives a wrapping box that accepts Enter with MaxLength
                            ' 200, and Size "30" gives a single line limited to 30 characters.
                            Integer.TryParse(otbUDF.Rows(iIndex)("Size").ToString.Trim, iTextValue)
                            If iTextValue > 50 Then
                                txt.VerticalContentAlignment = Windows.VerticalAlignment.Top
                                txt.TextWrapping = TextWrapping.Wrap
                                txt.AcceptsReturn = True
                            End If

                            txt.MaxLength = iTextValue
                            txt.Text = otbUDF.Rows(iIndex)("TEXT1")
                            txt.AllowSpinOnMouseWheel = False
                            AddHandler txt.LostFocus, AddressOf LostFocus_text
                            AddHandler txt.KeyDown, AddressOf KeyDown_text
                            Dim DY As New DevExpress.Xpf.LayoutControl.LayoutItem
                            DY.Content = txt
                            GP1.Header = otbUDF.Rows(iIndex)("Detail")
                            GP1.Children.Add(DY)
                            IsValueAssigned = True


                        ElseIf otbUDF.Rows(iIndex)("TYPE") = "Numeric" Then
                            Dim txt As New DevExpress.Xpf.Editors.TextEdit
                            txt.Name = "TextBox" & iIndex.ToString

                            ' Numeric rows read NumberValue rather than TEXT1. An empty value is
                            ' shown as "0.00" so the numeric mask has something to format.
                            txt.Text = otbUDF.Rows(iIndex)("NumberValue")
                            txt.AllowSpinOnMouseWheel = False
                            If txt.Text = "" Then
                                txt.Text = "0.00"
                            End If
                            txt.MaskType = DevExpress.Xpf.Editors.MaskType.Numeric

                            ' DECIMAL picks the number of places shown: "0" gives none, "1" gives
                            ' one, and any other value gives two. Negatives are shown in
                            ' parentheses; with DECIMAL "1", -1234.5 displays as (1,234.5).
                            If otbUDF.Rows(iIndex)("DECIMAL") = "0" Then
                                txt.Mask = "###,###,###,###,0;(###,###,###,###,0)"
                            ElseIf otbUDF.Rows(iIndex)("DECIMAL") = "1" Then
                                txt.Mask = "###,###,###,###,0.0;(###,###,###,###,0.0)"
                            Else
                                txt.Mask = "###,###,###,###,0.00;(###,###,###,###,0.00)"
                            End If
                            txt.MaskUseAsDisplayFormat = True
                            AddHandler txt.LostFocus, AddressOf LostFocus_text
                            AddHandler txt.KeyDown, AddressOf KeyDown_text
                            Dim DY As New DevExpress.Xpf.LayoutControl.LayoutItem
                            DY.Content = txt
                            GP1.Header = otbUDF.Rows(iIndex)("Detail")
                            GP1.Children.Add(DY)
                            IsValueAssigned = True
                        ElseIf otbUDF.Rows(iIndex)("TYPE") = "Date" Then
                            Dim Dt As New DatePicker
                            Dt.Name = "Dateedit" & iIndex.ToString
                            ' A blank DateValue leaves the picker empty. Any other value goes
                            ' through Convert.ToDateTime, so text that cannot be read as a date
                            ' throws here.
                            Dt.DateDisplay.Text = If(otbUDF.Rows(iIndex)("DateValue") = "", "", Convert.ToDateTime(otbUDF.Rows(iIndex)("DateValue")))


                            AddHandler Dt.LostFocus, AddressOf LostFocus_text
                            AddHandler Dt.KeyDown, AddressOf KeyDown_text
                            Dim DY As New DevExpress.Xpf.LayoutControl.LayoutItem
                            DY.Content = Dt
                            GP1.Header = otbUDF.Rows(iIndex)("Detail")
                            GP1.Children.Add(DY)
                            IsValueAssigned = True


                        Else
                            ' This fallback sizes the box the same way as the Text branch, then
                            ' applies a second height rule further down.
                            Dim txt As New DevExpress.Xpf.Editors.TextEdit
                            txt.Name = "TextBox" & iIndex.ToString

                            Dim iTextValue As Integer = 0
                            Integer.TryParse(otbUDF.Rows(iIndex)("Size").ToString.Trim, iTextValue)
                            If iTextValue > 50 Then
                                txt.VerticalContentAlignment = Windows.VerticalAlignment.Top
                                txt.TextWrapping = TextWrapping.Wrap
                                txt.AcceptsReturn = True
                            End If

                            txt.MaxLength = iTextValue
                            txt.Text = otbUDF.Rows(iIndex)("TEXT1")
                            txt.AllowSpinOnMouseWheel = False
                            AddHandler txt.LostFocus, AddressOf LostFocus_text
                            AddHandler txt.KeyDown, AddressOf KeyDown_text
                            Dim DY As New DevExpress.Xpf.LayoutControl.LayoutItem
                            DY.Content = txt
                            GP1.Header = otbUDF.Rows(iIndex)("Detail")
                            GP1.Children.Add(DY)
                            IsValueAssigned = True
                            Dim sHight As Integer = 0
                            Integer.TryParse(otbUDF.Rows(iIndex)("SIZE").ToString.Trim, sHight)

                            ' Here a missing size counts as long text. Size "" or "0" gives 0, so
                            ' the box becomes a 180-high wrapping editor, just as Size "80" does,
                            ' while Size "40" stays a single line.
                            If sHight = 0 Or sHight > 50 Then
                                txt.VerticalContentAlignment = Windows.VerticalAlignment.Top
                                txt.Height = "180"
                                txt.TextWrapping = TextWrapping.Wrap
                                txt.AcceptsReturn = True
                            End If

                        End If

                        ' Every branch above sets the flag, so each row's group is added to the
                        ' layout. The flag is reset at the end so the next row starts clear.
                        If IsValueAssigned Then
                            Dim DY As New DevExpress.Xpf.LayoutControl.LayoutItem
                            Dim txt As New TextBlock
                            ' The hidden TextBlock holds FILEPREFIX and FIELDNAME joined by "***".
                            ' btn_clicked finds this text inside the button's own group and splits
                            ' it on the same marker, so the two must stay in step.
                            txt.Text = otbUDF.Rows(iIndex)("FILEPREFIX") + "***" + otbUDF.Rows(iIndex)("FIELDNAME")
                            txt.Visibility = Windows.Visibility.Hidden
                            txt.Width = 720
                            DY.Width = 20
                            DY.Content = txt
                            GP1.Children.Add(DY)
                            GP1.Width = 750
                            GP1.Margin = New Thickness(0, 0, 0, 10)
                            GP1.HorizontalAlignment = Windows.HorizontalAlignment.Left
                            Me.DynamicLayout.Children.Add(GP1)

                            IsValueAssigned = False
                        End If

                        ' The button is added after the group is already in the layout. It still
                        ' appears, because the group is the same object the layout holds.
                        Dim btn As New Button
                        btn.Name = "btn" & iIndex.ToString
                        btn.Content = "..."
                        btn.Height = 25
                        btn.Width = 25
                        AddHandler btn.Click, AddressOf btn_clicked
                        Dim LB As New DevExpress.Xpf.LayoutControl.LayoutItem
                        LB.Content = btn
                        LB.HorizontalAlignment = Windows.HorizontalAlignment.Right
                        GP1.Children.Add(LB)

                    Next

                    ' The custom layout replaces the grid. Rows 1 and 3 of gPage are set to zero
                    ' height so the rest of the page gives up its space to the layout.
                    Me.gvOtherCaseDetails.Visibility = Windows.Visibility.Collapsed
                    Me.DynamicLayout.Visibility = Windows.Visibility.Visible

                    Me.gPage.RowDefinitions(1).Height = New GridLength(0)
                    Me.gPage.RowDefinitions(3).Height = New GridLength(0)
                End If

            End If
            otbUDF = Nothing

        Catch ex As Exception
            Application.LogHandledError(ex)
        End Try
    End Sub
    ''' <summary>
    ''' Opens the detail window for the field whose "..." button was pressed. The field is
    ''' identified only by the hidden text stored in the same group.
    ''' </summary>
    Private Sub btn_clicked(sender As Object, e As RoutedEventArgs)
        Try
            Dim obj As Object = Nothing
            Dim GB As New DevExpress.Xpf.LayoutControl.LayoutItem
            Dim OTextSource As String = ""
            ' The cast chain assumes the button sits in a LayoutItem whose parent is a
            ' LayoutGroup, which is how the loop above builds it. If the last row's structure
            ' changes, this cast fails and the error is logged.
            For Each obj In CType(CType(CType(sender, Button).Parent, DevExpress.Xpf.LayoutControl.LayoutItem).Parent, DevExpress.Xpf.LayoutControl.LayoutGroup).Children

                Try

                    ' Children that are not LayoutItems give Nothing here. Reading Content then
                    ' throws, and the inner Catch skips that child.
                    GB = TryCast(obj, DevExpress.Xpf.LayoutControl.LayoutItem)
                    ' TextBlock does not override ToString, so its content reports its full type
                    ' name. This comparison picks out the hidden carrier among the editors and the
                    ' button.
                    If GB.Content.ToString = "System.Windows.Controls.TextBlock" Then
                        OTextSource = TryCast(GB.Content, TextBlock).Text
                    End If
                Catch obj_Exception As Exception
                End Try
            Next

            ' "KYC***ADDR" splits into "KYC" and "ADDR". Text without the marker gives a single
            ' element.
            Dim spDocumentSource() As String = Split(OTextSource, "***")

            Dim sFilePrefix As String = ""
            Dim sFieldName As String = ""
            ' When the marker is missing, reading element 1 is out of range. The Catch then leaves
            ' sFieldName as "" while keeping any prefix already read.
            Try
                If Not spDocumentSource(0) Is Nothing Then
                    sFilePrefix = spDocumentSource(0)
                End If
                If Not spDocumentSource(1) Is Nothing Then
                    sFieldName = spDocumentSource(1)
                End If
            Catch ex As Exception
            End Try

            ' An existing window reference is closed and dropped instead of opening a second
            ' window. ShowDialog blocks below, so the reference is normally cleared before the
            ' next click.
            If Not m_oMaintainOtherCaseDetail Is Nothing Then
                m_oMaintainOtherCaseDetail.Close()
                m_oMaintainOtherCaseDetail = Nothing
            Else
                ' Mode 1, the prefix, the field name and the selected form id go to the window.
                ' CInt needs the drop-down to hold a numeric value.
                m_oMaintainOtherCaseDetail = New MaintainOtherCaseDetailWindow(1, sFilePrefix, sFieldName, CInt(CmbUDFForm.EditValue))
                m_oMaintainOtherCaseDetail.Owner = Window.GetWindow(Me)
                m_oMaintainOtherCaseDetail.ShowDialog()
                ' Runs only after the modal window has closed, so the drop-down reflects anything
                ' changed in it.
                LoadUDFFormDropDown()
                m_oMaintainOtherCaseDetail = Nothing
            End If

        Catch ex As Exception
            Application.LogHandledError(ex)
            Exit Sub
        End Try
    End Sub
#End Region

End Class
