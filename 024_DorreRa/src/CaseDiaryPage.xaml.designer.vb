Partial Public Class CaseDiaryPage
    Inherits System.Windows.Controls.UserControl

    Friend WithEvents btnIsAlarmCommentIgnore As System.Windows.Controls.Button

    Friend WithEvents btnIsAlarmCommentOk As System.Windows.Controls.Button

    Friend WithEvents spApprovedForMoneyLaudering As System.Windows.Controls.Grid

    Friend WithEvents lblApprovedForMoneyLaudering As System.Windows.Controls.TextBlock

    Friend WithEvents btnApprovedForMoneyLauderingIgnore As System.Windows.Controls.Button

    Friend WithEvents btnApprovedForMoneyLauderingOk As System.Windows.Controls.Button

    Friend WithEvents spClientWarningMessage As System.Windows.Controls.Grid

    Friend WithEvents lblClientWarningMessage As System.Windows.Controls.TextBlock

    Friend WithEvents btnClientWarningMessageIgnore As System.Windows.Controls.Button

    Friend WithEvents btnClientWarningMessageOk As System.Windows.Controls.Button

    Friend WithEvents spRetiredFieldNotification As System.Windows.Controls.Grid

    Friend WithEvents lblRetiredFieldNotification As System.Windows.Controls.TextBlock

    Friend WithEvents btnRetiredFieldNotificationIgnore As System.Windows.Controls.Button

    Friend WithEvents btnRetiredFieldNotificationOk As System.Windows.Controls.Button

    Friend WithEvents spClientRetiredFieldNotification As System.Windows.Controls.Grid

    Friend WithEvents lblClientRetiredFieldNotification As System.Windows.Controls.TextBlock

    Friend WithEvents btnClientRetiredFieldNotificationIgnore As System.Windows.Controls.Button

    Friend WithEvents btnClientRetiredFieldNotificationOk As System.Windows.Controls.Button

    Friend WithEvents spAMLApprovalDate As System.Windows.Controls.Grid

    Friend WithEvents lblAMLApprovalDate As System.Windows.Controls.TextBlock

    Friend WithEvents btnAMLApprovalDateIgnore As System.Windows.Controls.Button

    Friend WithEvents btnAMLApprovalDateOk As System.Windows.Controls.Button

    Friend WithEvents gMainContainer As System.Windows.Controls.Grid

    Friend WithEvents gActionWPF As System.Windows.Controls.Grid

    Friend WithEvents gActionToggle As System.Windows.Controls.Grid

    Friend WithEvents tbActionToggle As System.Windows.Controls.TextBlock

    Friend WithEvents bdrAction As System.Windows.Controls.Border

    Friend WithEvents gAction As System.Windows.Controls.Grid

    Friend WithEvents gActionPin As System.Windows.Controls.Grid

    Friend WithEvents iActionPinSet As System.Windows.Controls.Image

    Friend WithEvents iActionUnPin As System.Windows.Controls.Image

    Friend WithEvents btnPanelPreview As System.Windows.Controls.Grid

    Friend WithEvents lkActionTypes As DevExpress.Xpf.Grid.LookUp.LookUpEdit

    Friend WithEvents lstCasePlanActionList As DevExpress.Xpf.Editors.ListBoxEdit

    Friend WithEvents ActionTemplatePreview As System.Windows.Controls.ContextMenu

    Friend WithEvents gCenterPanelWPF As System.Windows.Controls.Grid

    Friend WithEvents gDiaryWPF As System.Windows.Controls.Grid

    Friend WithEvents bdrDiary As System.Windows.Controls.Border

    Friend WithEvents gDiary As System.Windows.Controls.Grid

    Friend WithEvents grdDiary58_Search As GridSearchBar

    Friend WithEvents tbSearch As System.Windows.Controls.TextBlock

    Friend WithEvents grdDiary58 As DevExpress.Xpf.Grid.GridControl

    Friend WithEvents grdDiary58_StatusColumn As DevExpress.Xpf.Grid.GridColumn

    Friend WithEvents grdDiary58_ActionTypeColumn As DevExpress.Xpf.Grid.GridColumn

    Friend WithEvents grdDiary58_PriorityColumn As DevExpress.Xpf.Grid.GridColumn

    Friend WithEvents grdDiary58_DelegationStatusColumn As DevExpress.Xpf.Grid.GridColumn

    Friend WithEvents grdDiary58_AttachmentsColumn As DevExpress.Xpf.Grid.GridColumn

    Friend WithEvents colDate As DevExpress.Xpf.Grid.GridColumn

    Friend WithEvents colTime As DevExpress.Xpf.Grid.GridColumn

    Friend WithEvents grdDiary58_HighlightedsColumn As DevExpress.Xpf.Grid.GridColumn

    Friend WithEvents grdDiary58_FlagColumn As DevExpress.Xpf.Grid.GridColumn

End Class
