Option Strict Off
Option Explicit On

Partial Public Class BriefGenerationWizard
    Inherits System.Windows.Window
    Implements System.IDisposable, IDialog, System.Windows.Markup.IComponentConnector, System.Windows.Markup.IStyleConnector

#Region " Generated Designer Variables "

    Friend WithEvents cboOutputTOCFont As System.Windows.Controls.ComboBox
    Friend WithEvents chkOutputTOCBold As System.Windows.Controls.CheckBox
    Friend WithEvents cbUseBespokeValues As System.Windows.Controls.CheckBox
    Friend WithEvents gAsposeBespokeFooter As System.Windows.Controls.Grid
    Friend WithEvents txtAsposeBespokeFooter As System.Windows.Controls.TextBox
    Friend WithEvents gAsposeBespokeTOCSectionNaming As System.Windows.Controls.Grid
    Friend WithEvents txtAsposeBespokeTOCSectionNaming As System.Windows.Controls.TextBox
    Friend WithEvents gAsposeBespokeTOCPage As System.Windows.Controls.Grid
    Friend WithEvents txtAsposeBespokeTOCPage As System.Windows.Controls.TextBox
    Friend WithEvents chkOutputCreateBookmarks As System.Windows.Controls.CheckBox
    Friend WithEvents chkOutputLeftAlignTOC As System.Windows.Controls.CheckBox
    Friend WithEvents btnBGenOutpCancel As System.Windows.Controls.Button
    Friend WithEvents btnBGenOutpPrevious As System.Windows.Controls.Button
    Friend WithEvents btnBGenOutpNext As System.Windows.Controls.Button
    Friend WithEvents BGenCopyDocs As System.Windows.Controls.Grid
    Friend WithEvents BGenCopyDocsCurrentSection As System.Windows.Controls.Label
    Friend WithEvents BGenCopyDocsCurrentDoc As System.Windows.Controls.TextBlock
    Friend WithEvents pbCopyDocsSection As System.Windows.Controls.ProgressBar
    Friend WithEvents pbCopyDocsDocuments As System.Windows.Controls.ProgressBar
    Friend WithEvents BGenReady As System.Windows.Controls.Grid
    Friend WithEvents bdrReadyToGenerate As System.Windows.Controls.Border
    Friend WithEvents cboReadyToGo As System.Windows.Controls.ComboBox
    Friend WithEvents lblReadyExplain0 As System.Windows.Controls.TextBlock
    Friend WithEvents lblReadyExplain1 As System.Windows.Controls.TextBlock
    Friend WithEvents rNotRecommended1 As System.Windows.Documents.Run
    Friend WithEvents lblReadyExplain2 As System.Windows.Controls.TextBlock
    Friend WithEvents rNotRecommended2 As System.Windows.Documents.Run
    Friend WithEvents lblReadyExplain3 As System.Windows.Controls.TextBlock
    Friend WithEvents rNotRecommended3 As System.Windows.Documents.Run
    Friend WithEvents lblReadyExplain4 As System.Windows.Controls.TextBlock
    Friend WithEvents btnBGenReadyCancel As System.Windows.Controls.Button
    Friend WithEvents btnBGenReadyPrevious As System.Windows.Controls.Button
    Friend WithEvents btnBGenReadyFinish As System.Windows.Controls.Button
    Friend WithEvents BGenAddDocsToBrief As System.Windows.Controls.Grid
    Friend WithEvents BGenAddDocsCurrentSection As System.Windows.Controls.TextBlock
    Friend WithEvents BGenAddDocsCurrentDoc As System.Windows.Controls.TextBlock
    Friend WithEvents BGenAddDocsProgress As System.Windows.Controls.TextBlock
    Friend WithEvents pbAddDocsSection As System.Windows.Controls.ProgressBar
    Friend WithEvents pbAddDocsSectionLabel As System.Windows.Controls.TextBlock
    Friend WithEvents pbAddDocsSectionText As System.Windows.Controls.TextBlock
    Friend WithEvents pbAddDocsDocuments As System.Windows.Controls.ProgressBar
    Friend WithEvents pbAddDocsDocumentsLabel As System.Windows.Controls.TextBlock
    Friend WithEvents pbAddDocsDocumentsText As System.Windows.Controls.TextBlock
    Friend WithEvents BGenBusy As System.Windows.Controls.Grid

    Private _contentLoaded As Boolean

#End Region

    ''' <summary>
    ''' InitializeComponent
    ''' </summary>
    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Public Sub InitializeComponent() Implements System.Windows.Markup.IComponentConnector.InitializeComponent
        If _contentLoaded Then
            Return
        End If
        _contentLoaded = True
        Dim resourceLocater As System.Uri = New System.Uri("/DorreRa;component/dialogs/docmanager/docmanagergeneratebriefwizard.xaml", System.UriKind.Relative)

        System.Windows.Application.LoadComponent(Me, resourceLocater)
    End Sub

    <System.Diagnostics.DebuggerNonUserCodeAttribute(), _
     System.CodeDom.Compiler.GeneratedCodeAttribute("PresentationBuildTasks", "4.0.0.0")> _
    Friend Function _CreateDelegate(ByVal delegateType As System.Type, ByVal handler As String) As System.Delegate
        Return System.[Delegate].CreateDelegate(delegateType, Me, handler)
    End Function

End Class
