Partial Class CaseRibbon
    Inherits Microsoft.Office.Tools.Ribbon.RibbonBase

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New(ByVal container As System.ComponentModel.IContainer)
        MyClass.New()

        'Required for Windows.Forms Class Composition Designer support
        If (container IsNot Nothing) Then
            container.Add(Me)
        End If

    End Sub

    <System.Diagnostics.DebuggerNonUserCode()> _
    Public Sub New()
        MyBase.New(Globals.Factory.GetRibbonFactory())

        'This call is required by the Component Designer.
        InitializeComponent()
        btnSaveToCase.Label = btnSaveToCase.Label.Replace("Case", KHCaseDocs.CaseDoc.CaseLabel)
        btnFindInCase.Label = btnFindInCase.Label.Replace("Case", KHCaseDocs.CaseDoc.CaseLabel)

    End Sub

    'Component overrides dispose to clean up the component list.
    <System.Diagnostics.DebuggerNonUserCode()> _
    Protected Overrides Sub Dispose(ByVal disposing As Boolean)
        Try
            If disposing AndAlso components IsNot Nothing Then
                components.Dispose()
            End If
        Finally
            MyBase.Dispose(disposing)
        End Try
    End Sub

    'Required by the Component Designer
    Private components As System.ComponentModel.IContainer

    'NOTE: The following procedure is required by the Component Designer
    'It can be modified using the Component Designer.
    'Do not modify it using the code editor.
    <System.Diagnostics.DebuggerStepThrough()> _
    Private Sub InitializeComponent()
        Me.tCase = Me.Factory.CreateRibbonTab
        Me.grpCase = Me.Factory.CreateRibbonGroup
        Me.btnSaveToCase = Me.Factory.CreateRibbonButton
        Me.btnFindInCase = Me.Factory.CreateRibbonButton
        Me.btnAbout = Me.Factory.CreateRibbonButton
        Me.tCase.SuspendLayout()
        Me.grpCase.SuspendLayout()
        '
        'tCase
        '
        Me.tCase.ControlId.ControlIdType = Microsoft.Office.Tools.Ribbon.RibbonControlIdType.Office
        Me.tCase.ControlId.OfficeId = "TabHome"
        Me.tCase.Groups.Add(Me.grpCase)
        Me.tCase.Label = "TabHome"
        Me.tCase.Name = "tCase"
        '
        'grpCase
        '
        Me.grpCase.Items.Add(Me.btnSaveToCase)
        Me.grpCase.Items.Add(Me.btnFindInCase)
        Me.grpCase.Items.Add(Me.btnAbout)
        Me.grpCase.Label = "Case"
        Me.grpCase.Name = "grpCase"
        Me.grpCase.Position = Me.Factory.RibbonPosition.AfterOfficeId("GroupClipboard")
        '
        'btnSaveToCase
        '
        Me.btnSaveToCase.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnSaveToCase.Image = My.Resources.Resources.SaveToCase32
        Me.btnSaveToCase.Label = "Save to Case"
        Me.btnSaveToCase.Name = "btnSaveToCase"
        Me.btnSaveToCase.ScreenTip = "Save this presentation into the Evlavel Case system"
        Me.btnSaveToCase.ShowImage = True
        Me.btnSaveToCase.SuperTip = "Save this presentation into the Evlavel Case system"
        Me.btnSaveToCase.Tag = "Save To Case [WD2007]"
        '
        'btnFindInCase
        '
        Me.btnFindInCase.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnFindInCase.Image = My.Resources.Resources.Search25
        Me.btnFindInCase.Label = "Find in Case"
        Me.btnFindInCase.Name = "btnFindInCase"
        Me.btnFindInCase.ScreenTip = "Save this presentation into the Evlavel Case system"
        Me.btnFindInCase.ShowImage = True
        Me.btnFindInCase.SuperTip = "Save this presentation into the Evlavel Case system"
        Me.btnFindInCase.Tag = "Save To Case [WD2007]"
        '
        'btnAbout
        '
        Me.btnAbout.ControlSize = Microsoft.Office.Core.RibbonControlSize.RibbonControlSizeLarge
        Me.btnAbout.Image = My.Resources.Resources.QuestionMark
        Me.btnAbout.Label = "About this Addin"
        Me.btnAbout.Name = "btnAbout"
        Me.btnAbout.ScreenTip = "About this Add-in"
        Me.btnAbout.ShowImage = True
        Me.btnAbout.Tag = "About Save To Case [WD2007]"
        '
        'CaseRibbon
        '
        Me.Name = "CaseRibbon"
        Me.RibbonType = "Microsoft.PowerPoint.Presentation"
        Me.Tabs.Add(Me.tCase)
        Me.tCase.ResumeLayout(False)
        Me.tCase.PerformLayout()
        Me.grpCase.ResumeLayout(False)
        Me.grpCase.PerformLayout()

    End Sub

    Friend WithEvents tCase As Microsoft.Office.Tools.Ribbon.RibbonTab
    Friend WithEvents grpCase As Microsoft.Office.Tools.Ribbon.RibbonGroup
    Friend WithEvents btnSaveToCase As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnAbout As Microsoft.Office.Tools.Ribbon.RibbonButton
    Friend WithEvents btnFindInCase As Microsoft.Office.Tools.Ribbon.RibbonButton
End Class
