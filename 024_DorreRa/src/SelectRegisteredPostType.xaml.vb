' Lets the user choose a registered post type from a combo box and enter a charge amount and a
' comment for it, prefilled from the type marked as default. The Ok button and the accept path
' apply the same rule: a type must be selected, the charge must be above zero and the comment must
' not be blank. On acceptance the entered values are written onto the selected post type object,
' and the caller reads that object through the public field together with Cancelled. AfterLoad
' must run after construction to fill the list and wire the change handlers.
Imports System.Windows
Imports System.Windows.Controls
Imports DevExpress.Xpf.Editors

Public Class SelectRegisteredPostTypeDialog
    Implements IDialog

    ''' <summary>
    ''' Backing field for Cancelled; the constructor sets it True, so any close other than an
    ''' accepted one reports a cancel.
    ''' </summary>
    Private _Cancelled As Boolean

#Region " IDialog Implementation "

    Public Sub AfterLoad() Implements IDialog.AfterLoad
        Dim oPostTypes As List(Of RegisteredPostType) = Nothing
        Dim x As Integer

        ' Ok starts disabled; the SetButtons call at the end decides its final state.
        Me.btnOk.IsEnabled = False
        oPostTypes = RegisteredPostType.ListRegisteredPostTypes(False)
        Me.cmType.ItemsSource = oPostTypes
        ' Prefills from the first type flagged SetAsDefault and stops there; if none is flagged
        ' nothing is selected and Ok stays disabled.
        For x = 0 To oPostTypes.Count - 1
            If oPostTypes(x).SetAsDefault = True Then
                Me.oSelectedRegisteredPostType = oPostTypes(x)
                Me.cmType.SelectedIndex = x
                Me.txtChargeAmount.EditValue = oPostTypes(x).DefaultChargeValue
                Me.txtComment.Text = oPostTypes(x).Description
                Exit For
            End If
        Next

        ' Handlers are attached only after the prefill, so the assignments above do not fire them;
        ' SetButtons then checks the state once.
        AddHandler Me.cmType.SelectionChanged, AddressOf Me.cmType_SelectionChanged
        AddHandler Me.txtChargeAmount.EditValueChanged, AddressOf Me.txtChargeAmount_EditValueChanged
        AddHandler Me.txtComment.EditValueChanged, AddressOf Me.txtComment_EditValueChanged

        Me.SetButtons()

    End Sub

    Public Property Cancelled As Boolean Implements IDialog.Cancelled
        Get
            Return Me._Cancelled
        End Get
        Set(value As Boolean)
            Me._Cancelled = value
        End Set
    End Property

    Public Sub HandleAccepted() Implements IDialog.HandleAccepted

        ' Repeats the SetButtons checks; an early Return leaves the dialog open with Cancelled
        ' still True.
        If Me.oSelectedRegisteredPostType IsNot Nothing Then
            If Me.txtChargeAmount.EditValue <= 0 Then
                Return
            End If
            If Me.txtComment.Text.Trim() = String.Empty Then
                Return
            End If
            ' The entered values go onto the selected object itself, which is how the caller
            ' receives them.
            Me.oSelectedRegisteredPostType.EnteredChargeValue = CType(Me.txtChargeAmount.EditValue, Decimal)
            Me.oSelectedRegisteredPostType.EnteredComment = CType(Me.txtComment.EditValue, String)
            Me.Cancelled = False
            Me.Close()
        End If

    End Sub

    Public Sub HandleCancel() Implements IDialog.HandleCancel
        Me.Cancelled = True
        Me.Close()
    End Sub

    Public Sub KillMyTimers(bClearPreview As Boolean) Implements IDialog.KillMyTimers
        ' nothing to do here
    End Sub

    Public Sub SaveWindowState() Implements IDialog.SaveWindowState
        ' nothing to do here
    End Sub

#End Region

    ''' <summary>
    ''' Read by the caller after the dialog closes; it stays Nothing until a type is chosen or
    ''' prefilled.
    ''' </summary>
    Public oSelectedRegisteredPostType As RegisteredPostType = Nothing

    Public Sub New()

        ' This call is required by the designer.
        InitializeComponent()

        ' Add any initialization after the InitializeComponent() call.

        Me.dcLoad.DoLoaded(Me)

        Me.Cancelled = True

    End Sub

    Private Sub cmType_SelectionChanged(sender As Object, e As SelectionChangedEventArgs)
        ' Choosing a type replaces both the charge and the comment with that type's defaults,
        ' discarding anything typed before.
        Me.oSelectedRegisteredPostType = DirectCast(Me.cmType.SelectedItem, RegisteredPostType)
        Me.txtChargeAmount.EditValue = Me.oSelectedRegisteredPostType.DefaultChargeValue
        Me.txtComment.Text = Me.oSelectedRegisteredPostType.Description
        Me.SetButtons()
    End Sub

    Private Sub btnOk_Click(sender As Object, e As RoutedEventArgs) Handles btnOk.Click
        Me.HandleAccepted()
    End Sub

    Private Sub btnCancel_Click(sender As Object, e As RoutedEventArgs) Handles btnCancel.Click
        Me.HandleCancel()
    End Sub

    ''' <summary>
    ''' Enables Ok only when all three conditions hold; for example, a charge of 0 or a comment of "
    ''' " leaves it disabled.
    ''' </summary>
    Private Sub SetButtons()
        Me.btnOk.IsEnabled = False
        If Me.oSelectedRegisteredPostType IsNot Nothing Then
            If Me.txtChargeAmount.EditValue <= 0 Then
                Return
            End If
            If Me.txtComment.Text.Trim() = String.Empty Then
                Return
            End If
            Me.btnOk.IsEnabled = True
        End If
    End Sub

    ''' <summary>
    ''' Each edit of the charge or the comment re-evaluates the Ok rule.
    ''' </summary>
    Private Sub txtChargeAmount_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        Me.SetButtons()
    End Sub

    Private Sub txtComment_EditValueChanged(sender As Object, e As EditValueChangedEventArgs)
        Me.SetButtons()
    End Sub

End Class
