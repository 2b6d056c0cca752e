Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class en_IE
        
        Private Shared resourceMan As Global.System.Resources.ResourceManager
        
        Private Shared resourceCulture As Global.System.Globalization.CultureInfo
        
        <Global.System.Diagnostics.CodeAnalysis.SuppressMessageAttribute("Microsoft.Performance", "CA1811:AvoidUncalledPrivateCode")>  _
        Friend Sub New()
            MyBase.New
        End Sub
        
        '''<summary>
        '''  Returns the cached ResourceManager instance used by this class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared ReadOnly Property ResourceManager() As Global.System.Resources.ResourceManager
            Get
                If Object.ReferenceEquals(resourceMan, Nothing) Then
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("KHDestroyMatter.en-IE", GetType(en_IE).Assembly)
                    resourceMan = temp
                End If
                Return resourceMan
            End Get
        End Property
        
        '''<summary>
        '''  Overrides the current thread's CurrentUICulture property for all
        '''  resource lookups using this strongly typed resource class.
        '''</summary>
        <Global.System.ComponentModel.EditorBrowsableAttribute(Global.System.ComponentModel.EditorBrowsableState.Advanced)>  _
        Friend Shared Property Culture() As Global.System.Globalization.CultureInfo
            Get
                Return resourceCulture
            End Get
            Set
                resourceCulture = value
            End Set
        End Property
        
        Friend Shared ReadOnly Property AA_ApplicationTitle() As String
            Get
                Return ResourceManager.GetString("AA_ApplicationTitle", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutToDelete() As String
            Get
                Return ResourceManager.GetString("AboutToDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutToDeleteHeader() As String
            Get
                Return ResourceManager.GetString("AboutToDeleteHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutToFinaliseBrief() As String
            Get
                Return ResourceManager.GetString("AboutToFinaliseBrief", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AboutToFinaliseBriefHeader() As String
            Get
                Return ResourceManager.GetString("AboutToFinaliseBriefHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AccountLedger() As String
            Get
                Return ResourceManager.GetString("AccountLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ActionAlreadyBelongs() As String
            Get
                Return ResourceManager.GetString("ActionAlreadyBelongs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ActionDetails() As String
            Get
                Return ResourceManager.GetString("ActionDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ActionUpdateFailed() As String
            Get
                Return ResourceManager.GetString("ActionUpdateFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ActivateThisHandler() As String
            Get
                Return ResourceManager.GetString("ActivateThisHandler", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddBillDescription() As String
            Get
                Return ResourceManager.GetString("AddBillDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddBillDescriptionHeader() As String
            Get
                Return ResourceManager.GetString("AddBillDescriptionHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddClientChargeOutRate() As String
            Get
                Return ResourceManager.GetString("AddClientChargeOutRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddCommands() As String
            Get
                Return ResourceManager.GetString("AddCommands", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddMatterChargeOutRate() As String
            Get
                Return ResourceManager.GetString("AddMatterChargeOutRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddOtherTypes() As String
            Get
                Return ResourceManager.GetString("AddOtherTypes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddPhoneLog() As String
            Get
                Return ResourceManager.GetString("AddPhoneLog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddProfessional() As String
            Get
                Return ResourceManager.GetString("AddProfessional", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddView() As String
            Get
                Return ResourceManager.GetString("AddView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddViewTooltip() As String
            Get
                Return ResourceManager.GetString("AddViewTooltip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AdminLogonReset() As String
            Get
                Return ResourceManager.GetString("AdminLogonReset", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AdminLogonReset2() As String
            Get
                Return ResourceManager.GetString("AdminLogonReset2", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AdminLogonReset3() As String
            Get
                Return ResourceManager.GetString("AdminLogonReset3", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AdminLogonResetHeader() As String
            Get
                Return ResourceManager.GetString("AdminLogonResetHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AdminUser() As String
            Get
                Return ResourceManager.GetString("AdminUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AdminUserHeader() As String
            Get
                Return ResourceManager.GetString("AdminUserHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Alreadyexists() As String
            Get
                Return ResourceManager.GetString("Alreadyexists", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AlreadyHandlerAssign() As String
            Get
                Return ResourceManager.GetString("AlreadyHandlerAssign", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AlreadyHandlerAssignArgs() As String
            Get
                Return ResourceManager.GetString("AlreadyHandlerAssignArgs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ApplyOutlayBudgettoAllHeader() As String
            Get
                Return ResourceManager.GetString("ApplyOutlayBudgettoAllHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ApplyOutlayBudgettoAllMessage() As String
            Get
                Return ResourceManager.GetString("ApplyOutlayBudgettoAllMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ApprovedMoneyLaunderingHeader() As String
            Get
                Return ResourceManager.GetString("ApprovedMoneyLaunderingHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ApprovedMoneyLaunderingMessage() As String
            Get
                Return ResourceManager.GetString("ApprovedMoneyLaunderingMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AssociateType() As String
            Get
                Return ResourceManager.GetString("AssociateType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AttNameAsSubject() As String
            Get
                Return ResourceManager.GetString("AttNameAsSubject", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AutoHideBriefSections() As String
            Get
                Return ResourceManager.GetString("AutoHideBriefSections", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AutoHideBriefSectionsOff() As String
            Get
                Return ResourceManager.GetString("AutoHideBriefSectionsOff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AvailableViews() As String
            Get
                Return ResourceManager.GetString("AvailableViews", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BankAccountClient() As String
            Get
                Return ResourceManager.GetString("BankAccountClient", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BankAccountOutlay() As String
            Get
                Return ResourceManager.GetString("BankAccountOutlay", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefAlreadyGenerated() As String
            Get
                Return ResourceManager.GetString("BriefAlreadyGenerated", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefAlreadyGeneratedHeader() As String
            Get
                Return ResourceManager.GetString("BriefAlreadyGeneratedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefAlreadyGeneratedThis() As String
            Get
                Return ResourceManager.GetString("BriefAlreadyGeneratedThis", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefFinalised() As String
            Get
                Return ResourceManager.GetString("BriefFinalised", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefFinalisedHeader() As String
            Get
                Return ResourceManager.GetString("BriefFinalisedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefFolderUnsupported() As String
            Get
                Return ResourceManager.GetString("BriefFolderUnsupported", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefFolderUnsupportedHeader() As String
            Get
                Return ResourceManager.GetString("BriefFolderUnsupportedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefGenFailedCopy() As String
            Get
                Return ResourceManager.GetString("BriefGenFailedCopy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefGenFailedHeader() As String
            Get
                Return ResourceManager.GetString("BriefGenFailedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefGenFailedLocal() As String
            Get
                Return ResourceManager.GetString("BriefGenFailedLocal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefGenFailedLocalHeader() As String
            Get
                Return ResourceManager.GetString("BriefGenFailedLocalHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefGenSuccess() As String
            Get
                Return ResourceManager.GetString("BriefGenSuccess", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefGenSuccessHeader() As String
            Get
                Return ResourceManager.GetString("BriefGenSuccessHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefGenTempFailure() As String
            Get
                Return ResourceManager.GetString("BriefGenTempFailure", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefGenTempLock() As String
            Get
                Return ResourceManager.GetString("BriefGenTempLock", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefNotStoredHeader() As String
            Get
                Return ResourceManager.GetString("BriefNotStoredHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefNotStoredTemp() As String
            Get
                Return ResourceManager.GetString("BriefNotStoredTemp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefTemplateAlreadyExists() As String
            Get
                Return ResourceManager.GetString("BriefTemplateAlreadyExists", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefTemplateAlreadyExistsHeader() As String
            Get
                Return ResourceManager.GetString("BriefTemplateAlreadyExistsHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CancelBrandNewBill() As String
            Get
                Return ResourceManager.GetString("CancelBrandNewBill", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CancelBrandNewBillDiscard() As String
            Get
                Return ResourceManager.GetString("CancelBrandNewBillDiscard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CancelBrandNewBillHeader() As String
            Get
                Return ResourceManager.GetString("CancelBrandNewBillHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CancelBrandNewBillSave() As String
            Get
                Return ResourceManager.GetString("CancelBrandNewBillSave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CancelContact() As String
            Get
                Return ResourceManager.GetString("CancelContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotAssignAction() As String
            Get
                Return ResourceManager.GetString("CannotAssignAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCloseMatterAlready() As String
            Get
                Return ResourceManager.GetString("CannotCloseMatterAlready", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCloseMatterBalances() As String
            Get
                Return ResourceManager.GetString("CannotCloseMatterBalances", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCloseMatterBankRec() As String
            Get
                Return ResourceManager.GetString("CannotCloseMatterBankRec", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCloseMatterDiary() As String
            Get
                Return ResourceManager.GetString("CannotCloseMatterDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCloseMatterHeader() As String
            Get
                Return ResourceManager.GetString("CannotCloseMatterHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCloseMatterUndertakings() As String
            Get
                Return ResourceManager.GetString("CannotCloseMatterUndertakings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCompareWordVersion() As String
            Get
                Return ResourceManager.GetString("CannotCompareWordVersion", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCompareWordVersionHeader() As String
            Get
                Return ResourceManager.GetString("CannotCompareWordVersionHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCreateBriefFolder() As String
            Get
                Return ResourceManager.GetString("CannotCreateBriefFolder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCreateBriefMissingPP() As String
            Get
                Return ResourceManager.GetString("CannotCreateBriefMissingPP", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCreateBriefSectionFolder() As String
            Get
                Return ResourceManager.GetString("CannotCreateBriefSectionFolder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotCreateBriefTempFolder() As String
            Get
                Return ResourceManager.GetString("CannotCreateBriefTempFolder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotDelete() As String
            Get
                Return ResourceManager.GetString("CannotDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotDeleteAction() As String
            Get
                Return ResourceManager.GetString("CannotDeleteAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotDeleteAssignedtoCase() As String
            Get
                Return ResourceManager.GetString("CannotDeleteAssignedtoCase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotDeleteSNGHandler() As String
            Get
                Return ResourceManager.GetString("CannotDeleteSNGHandler", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotDeleteSNGHeader() As String
            Get
                Return ResourceManager.GetString("CannotDeleteSNGHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotDeleteSNGMatter() As String
            Get
                Return ResourceManager.GetString("CannotDeleteSNGMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotEdit() As String
            Get
                Return ResourceManager.GetString("CannotEdit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotFinaliseIncompleteBrief() As String
            Get
                Return ResourceManager.GetString("CannotFinaliseIncompleteBrief", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotFinaliseIncompleteBriefHeader() As String
            Get
                Return ResourceManager.GetString("CannotFinaliseIncompleteBriefHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotFindBriefDocument() As String
            Get
                Return ResourceManager.GetString("CannotFindBriefDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotFindBriefDocumentHeader() As String
            Get
                Return ResourceManager.GetString("CannotFindBriefDocumentHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotGenerateBriefHeader() As String
            Get
                Return ResourceManager.GetString("CannotGenerateBriefHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotGenerateMirrorDocHeader() As String
            Get
                Return ResourceManager.GetString("CannotGenerateMirrorDocHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotGenerateMirrorDocPDF() As String
            Get
                Return ResourceManager.GetString("CannotGenerateMirrorDocPDF", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotMovePseudoSection() As String
            Get
                Return ResourceManager.GetString("CannotMovePseudoSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotMovePseudoSectionHeader() As String
            Get
                Return ResourceManager.GetString("CannotMovePseudoSectionHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotMoveSectionDocsNotInBrief() As String
            Get
                Return ResourceManager.GetString("CannotMoveSectionDocsNotInBrief", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotMoveSectionDocsNotInBriefHeader() As String
            Get
                Return ResourceManager.GetString("CannotMoveSectionDocsNotInBriefHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotMoveSortedSectionDoc() As String
            Get
                Return ResourceManager.GetString("CannotMoveSortedSectionDoc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotMoveSortedSectionDocHeader() As String
            Get
                Return ResourceManager.GetString("CannotMoveSortedSectionDocHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotNavigateHeader() As String
            Get
                Return ResourceManager.GetString("CannotNavigateHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotNavigateToDiary() As String
            Get
                Return ResourceManager.GetString("CannotNavigateToDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotOpenFileHeader() As String
            Get
                Return ResourceManager.GetString("CannotOpenFileHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotReleaseHeader() As String
            Get
                Return ResourceManager.GetString("CannotReleaseHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotReleaseOutlay() As String
            Get
                Return ResourceManager.GetString("CannotReleaseOutlay", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotReleaseOutlayBack() As String
            Get
                Return ResourceManager.GetString("CannotReleaseOutlayBack", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotReleaseOutlayRelease() As String
            Get
                Return ResourceManager.GetString("CannotReleaseOutlayRelease", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotReleaseUnapproved() As String
            Get
                Return ResourceManager.GetString("CannotReleaseUnapproved", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotReleaseZero() As String
            Get
                Return ResourceManager.GetString("CannotReleaseZero", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotSaveDraftBillHeader() As String
            Get
                Return ResourceManager.GetString("CannotSaveDraftBillHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotSaveDraftBillInvalidDate() As String
            Get
                Return ResourceManager.GetString("CannotSaveDraftBillInvalidDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotSaveDraftBillNoAddressee() As String
            Get
                Return ResourceManager.GetString("CannotSaveDraftBillNoAddressee", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotSaveDraftBillNoDescription() As String
            Get
                Return ResourceManager.GetString("CannotSaveDraftBillNoDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotSaveDraftBillNoInvoice() As String
            Get
                Return ResourceManager.GetString("CannotSaveDraftBillNoInvoice", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotSaveDraftBillNoMatter() As String
            Get
                Return ResourceManager.GetString("CannotSaveDraftBillNoMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotTakeCompletedAction() As String
            Get
                Return ResourceManager.GetString("CannotTakeCompletedAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotUngroupSection() As String
            Get
                Return ResourceManager.GetString("CannotUngroupSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CannotUngroupSectionHeader() As String
            Get
                Return ResourceManager.GetString("CannotUngroupSectionHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseActionFlow() As String
            Get
                Return ResourceManager.GetString("CaseActionFlow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociate() As String
            Get
                Return ResourceManager.GetString("CaseAssociate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateAddMsg() As String
            Get
                Return ResourceManager.GetString("CaseAssociateAddMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateAlreadyExist() As String
            Get
                Return ResourceManager.GetString("CaseAssociateAlreadyExist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateDeleteHeader() As String
            Get
                Return ResourceManager.GetString("CaseAssociateDeleteHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateDeleteMsg() As String
            Get
                Return ResourceManager.GetString("CaseAssociateDeleteMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateTypeAddMsg() As String
            Get
                Return ResourceManager.GetString("CaseAssociateTypeAddMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateTypeAlreadyExist() As String
            Get
                Return ResourceManager.GetString("CaseAssociateTypeAlreadyExist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseContact() As String
            Get
                Return ResourceManager.GetString("CaseContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseDiary() As String
            Get
                Return ResourceManager.GetString("CaseDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CasePlan() As String
            Get
                Return ResourceManager.GetString("CasePlan", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CasePlanMandatory() As String
            Get
                Return ResourceManager.GetString("CasePlanMandatory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseTypeExists() As String
            Get
                Return ResourceManager.GetString("CaseTypeExists", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseWorkFlowSetup() As String
            Get
                Return ResourceManager.GetString("CaseWorkFlowSetup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeAssociatedAction() As String
            Get
                Return ResourceManager.GetString("ChangeAssociatedAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeAssociatedDocument() As String
            Get
                Return ResourceManager.GetString("ChangeAssociatedDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeCaseType() As String
            Get
                Return ResourceManager.GetString("ChangeCaseType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeChargeArrangement() As String
            Get
                Return ResourceManager.GetString("ChangeChargeArrangement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeChargeCode() As String
            Get
                Return ResourceManager.GetString("ChangeChargeCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeClientChargeOutRate() As String
            Get
                Return ResourceManager.GetString("ChangeClientChargeOutRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeCommands() As String
            Get
                Return ResourceManager.GetString("ChangeCommands", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeDefaultCasePlan() As String
            Get
                Return ResourceManager.GetString("ChangeDefaultCasePlan", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeDependentAction() As String
            Get
                Return ResourceManager.GetString("ChangeDependentAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeDetails() As String
            Get
                Return ResourceManager.GetString("ChangeDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeDocumentClass() As String
            Get
                Return ResourceManager.GetString("ChangeDocumentClass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangedSamFileLocation() As String
            Get
                Return ResourceManager.GetString("ChangedSamFileLocation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeFileType() As String
            Get
                Return ResourceManager.GetString("ChangeFileType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeL_UDFDOCRecord() As String
            Get
                Return ResourceManager.GetString("ChangeL_UDFDOCRecord", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeMatterChargeOutRate() As String
            Get
                Return ResourceManager.GetString("ChangeMatterChargeOutRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangePhoneLog() As String
            Get
                Return ResourceManager.GetString("ChangePhoneLog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeReserveLedger() As String
            Get
                Return ResourceManager.GetString("ChangeReserveLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeUserDefinedField() As String
            Get
                Return ResourceManager.GetString("ChangeUserDefinedField", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeView() As String
            Get
                Return ResourceManager.GetString("ChangeView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeViewTooltip() As String
            Get
                Return ResourceManager.GetString("ChangeViewTooltip", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChargeArrangement() As String
            Get
                Return ResourceManager.GetString("ChargeArrangement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CheckChargeReference() As String
            Get
                Return ResourceManager.GetString("CheckChargeReference", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CheckDocImages() As String
            Get
                Return ResourceManager.GetString("CheckDocImages", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CheckDocImagesHeader() As String
            Get
                Return ResourceManager.GetString("CheckDocImagesHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CheckForUpdate() As String
            Get
                Return ResourceManager.GetString("CheckForUpdate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeReqReleaseBody() As String
            Get
                Return ResourceManager.GetString("ChequeReqReleaseBody", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeReqReleaseBodyCopy() As String
            Get
                Return ResourceManager.GetString("ChequeReqReleaseBodyCopy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeReqReleaseNotificationFailed() As String
            Get
                Return ResourceManager.GetString("ChequeReqReleaseNotificationFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeReqReleaseNotificationFailedHeader() As String
            Get
                Return ResourceManager.GetString("ChequeReqReleaseNotificationFailedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeReqReleaseSubject() As String
            Get
                Return ResourceManager.GetString("ChequeReqReleaseSubject", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeValidationFailedHeader() As String
            Get
                Return ResourceManager.GetString("ChequeValidationFailedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeValidationFailedNoBank() As String
            Get
                Return ResourceManager.GetString("ChequeValidationFailedNoBank", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeValidationFailedNoMatter() As String
            Get
                Return ResourceManager.GetString("ChequeValidationFailedNoMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeValidationFailedNoNarrative() As String
            Get
                Return ResourceManager.GetString("ChequeValidationFailedNoNarrative", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeValidationFailedNoPayee() As String
            Get
                Return ResourceManager.GetString("ChequeValidationFailedNoPayee", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeValidationFailedNoValue() As String
            Get
                Return ResourceManager.GetString("ChequeValidationFailedNoValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeValidationFailedOverdraft() As String
            Get
                Return ResourceManager.GetString("ChequeValidationFailedOverdraft", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeValidationFailedOverdraftEnter() As String
            Get
                Return ResourceManager.GetString("ChequeValidationFailedOverdraftEnter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeValidationFailedOverdraftOverdraw() As String
            Get
                Return ResourceManager.GetString("ChequeValidationFailedOverdraftOverdraw", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChooseABriefTemplate() As String
            Get
                Return ResourceManager.GetString("ChooseABriefTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChooseABriefTemplateHeader() As String
            Get
                Return ResourceManager.GetString("ChooseABriefTemplateHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ClickToEstimateFee() As String
            Get
                Return ResourceManager.GetString("ClickToEstimateFee", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ClickToUpdateComments() As String
            Get
                Return ResourceManager.GetString("ClickToUpdateComments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ClientCodeAlreadyExists() As String
            Get
                Return ResourceManager.GetString("ClientCodeAlreadyExists", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ClientContactHeader() As String
            Get
                Return ResourceManager.GetString("ClientContactHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ClientContactMessage() As String
            Get
                Return ResourceManager.GetString("ClientContactMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CloseMatterWarningCharge() As String
            Get
                Return ResourceManager.GetString("CloseMatterWarningCharge", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CloseMatterWarningHeader() As String
            Get
                Return ResourceManager.GetString("CloseMatterWarningHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CloseMatterWarningNo() As String
            Get
                Return ResourceManager.GetString("CloseMatterWarningNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CloseMatterWarningQuestion() As String
            Get
                Return ResourceManager.GetString("CloseMatterWarningQuestion", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CloseMatterWarningRecTran() As String
            Get
                Return ResourceManager.GetString("CloseMatterWarningRecTran", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CloseMatterWarningTime() As String
            Get
                Return ResourceManager.GetString("CloseMatterWarningTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CloseMatterWarningYes() As String
            Get
                Return ResourceManager.GetString("CloseMatterWarningYes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CodeAlreadyExistInHandler() As String
            Get
                Return ResourceManager.GetString("CodeAlreadyExistInHandler", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CodeAlreadyExistInHandlerChargeGroup() As String
            Get
                Return ResourceManager.GetString("CodeAlreadyExistInHandlerChargeGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CodeAlreadyExists() As String
            Get
                Return ResourceManager.GetString("CodeAlreadyExists", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ColumnDescMissing() As String
            Get
                Return ResourceManager.GetString("ColumnDescMissing", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CommentSave() As String
            Get
                Return ResourceManager.GetString("CommentSave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CommentsHeader() As String
            Get
                Return ResourceManager.GetString("CommentsHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CommentWarning() As String
            Get
                Return ResourceManager.GetString("CommentWarning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CompleteStatuteDateSure() As String
            Get
                Return ResourceManager.GetString("CompleteStatuteDateSure", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ComponentMissing() As String
            Get
                Return ResourceManager.GetString("ComponentMissing", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ComponentsMissing() As String
            Get
                Return ResourceManager.GetString("ComponentsMissing", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CompositeBillingMatter() As String
            Get
                Return ResourceManager.GetString("CompositeBillingMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfigureConsoleFile() As String
            Get
                Return ResourceManager.GetString("ConfigureConsoleFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmApprovedMoneyLaunderingMessage() As String
            Get
                Return ResourceManager.GetString("ConfirmApprovedMoneyLaunderingMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmAttachmentDeleteMessage() As String
            Get
                Return ResourceManager.GetString("ConfirmAttachmentDeleteMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmCancel() As String
            Get
                Return ResourceManager.GetString("ConfirmCancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmClose() As String
            Get
                Return ResourceManager.GetString("ConfirmClose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmCloseMessage() As String
            Get
                Return ResourceManager.GetString("ConfirmCloseMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmDelete() As String
            Get
                Return ResourceManager.GetString("ConfirmDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmDeleteAction() As String
            Get
                Return ResourceManager.GetString("ConfirmDeleteAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmDeleteAllMsg() As String
            Get
                Return ResourceManager.GetString("ConfirmDeleteAllMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmDeleteBriefSection() As String
            Get
                Return ResourceManager.GetString("ConfirmDeleteBriefSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmDeleteBriefSectionHeader() As String
            Get
                Return ResourceManager.GetString("ConfirmDeleteBriefSectionHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmDeleteHeader() As String
            Get
                Return ResourceManager.GetString("ConfirmDeleteHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmDeleteMessage() As String
            Get
                Return ResourceManager.GetString("ConfirmDeleteMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmDeleteMsg() As String
            Get
                Return ResourceManager.GetString("ConfirmDeleteMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmDeletePhoneLog() As String
            Get
                Return ResourceManager.GetString("ConfirmDeletePhoneLog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmGenerateItemCodeHeader() As String
            Get
                Return ResourceManager.GetString("ConfirmGenerateItemCodeHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmPassword() As String
            Get
                Return ResourceManager.GetString("ConfirmPassword", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConfirmPasswordHeader() As String
            Get
                Return ResourceManager.GetString("ConfirmPasswordHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConflictSearch() As String
            Get
                Return ResourceManager.GetString("ConflictSearch", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConflictSearchMissing() As String
            Get
                Return ResourceManager.GetString("ConflictSearchMissing", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConnectionFailure() As String
            Get
                Return ResourceManager.GetString("ConnectionFailure", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ConnectionProblem() As String
            Get
                Return ResourceManager.GetString("ConnectionProblem", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ContactCategory() As String
            Get
                Return ResourceManager.GetString("ContactCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyBriefCancel() As String
            Get
                Return ResourceManager.GetString("CopyBriefCancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyBriefRetry() As String
            Get
                Return ResourceManager.GetString("CopyBriefRetry", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyCaseWizard() As String
            Get
                Return ResourceManager.GetString("CopyCaseWizard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyToClipboard() As String
            Get
                Return ResourceManager.GetString("CopyToClipboard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyUndertaking() As String
            Get
                Return ResourceManager.GetString("CopyUndertaking", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CorrectMatterCode() As String
            Get
                Return ResourceManager.GetString("CorrectMatterCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CreateZeroMatterHeader() As String
            Get
                Return ResourceManager.GetString("CreateZeroMatterHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CreateZeroMatterMsg() As String
            Get
                Return ResourceManager.GetString("CreateZeroMatterMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CrossRefEdit() As String
            Get
                Return ResourceManager.GetString("CrossRefEdit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CrossReference() As String
            Get
                Return ResourceManager.GetString("CrossReference", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CrossRefNew() As String
            Get
                Return ResourceManager.GetString("CrossRefNew", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CurrentMatterClosed() As String
            Get
                Return ResourceManager.GetString("CurrentMatterClosed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CurrentTimerDelete() As String
            Get
                Return ResourceManager.GetString("CurrentTimerDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeactivateThisHandler() As String
            Get
                Return ResourceManager.GetString("DeactivateThisHandler", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtLedger() As String
            Get
                Return ResourceManager.GetString("DebtLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtLedgerPostInterest() As String
            Get
                Return ResourceManager.GetString("DebtLedgerPostInterest", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtLedgerPostPayment() As String
            Get
                Return ResourceManager.GetString("DebtLedgerPostPayment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtorWarning() As String
            Get
                Return ResourceManager.GetString("DebtorWarning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebugMessage() As String
            Get
                Return ResourceManager.GetString("DebugMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteAssociates() As String
            Get
                Return ResourceManager.GetString("DeleteAssociates", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteBrief() As String
            Get
                Return ResourceManager.GetString("DeleteBrief", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteBriefHeader() As String
            Get
                Return ResourceManager.GetString("DeleteBriefHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteBriefTemplate() As String
            Get
                Return ResourceManager.GetString("DeleteBriefTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteBriefTemplateHeader() As String
            Get
                Return ResourceManager.GetString("DeleteBriefTemplateHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteConfirm() As String
            Get
                Return ResourceManager.GetString("DeleteConfirm", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteError() As String
            Get
                Return ResourceManager.GetString("DeleteError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteFollowup() As String
            Get
                Return ResourceManager.GetString("DeleteFollowup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteMatterReference() As String
            Get
                Return ResourceManager.GetString("DeleteMatterReference", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteSection() As String
            Get
                Return ResourceManager.GetString("DeleteSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteTemplateLibrary() As String
            Get
                Return ResourceManager.GetString("DeleteTemplateLibrary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteTimeEntry() As String
            Get
                Return ResourceManager.GetString("DeleteTimeEntry", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DepartmentMandatory() As String
            Get
                Return ResourceManager.GetString("DepartmentMandatory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DependentAlreadyExists() As String
            Get
                Return ResourceManager.GetString("DependentAlreadyExists", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DescriptionMandatory() As String
            Get
                Return ResourceManager.GetString("DescriptionMandatory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DestinationMatterCode() As String
            Get
                Return ResourceManager.GetString("DestinationMatterCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DischargeCannotDeletedMsg() As String
            Get
                Return ResourceManager.GetString("DischargeCannotDeletedMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocMgr() As String
            Get
                Return ResourceManager.GetString("DocMgr", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentAssists() As String
            Get
                Return ResourceManager.GetString("DocumentAssists", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentAssitsImport() As String
            Get
                Return ResourceManager.GetString("DocumentAssitsImport", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentAssociateType() As String
            Get
                Return ResourceManager.GetString("DocumentAssociateType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Done() As String
            Get
                Return ResourceManager.GetString("Done", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DraftBillValidationFailedHeader() As String
            Get
                Return ResourceManager.GetString("DraftBillValidationFailedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DraftBillValidationFailedNoNarrative() As String
            Get
                Return ResourceManager.GetString("DraftBillValidationFailedNoNarrative", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DraftBillValidationFailedNoNominal() As String
            Get
                Return ResourceManager.GetString("DraftBillValidationFailedNoNominal", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DuplicateChargeOutRateHeader() As String
            Get
                Return ResourceManager.GetString("DuplicateChargeOutRateHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DuplicateChargeOutRates() As String
            Get
                Return ResourceManager.GetString("DuplicateChargeOutRates", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DuplicateLicense() As String
            Get
                Return ResourceManager.GetString("DuplicateLicense", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DuplicateNotAllowed() As String
            Get
                Return ResourceManager.GetString("DuplicateNotAllowed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EditClientCharageRateIndicator() As String
            Get
                Return ResourceManager.GetString("EditClientCharageRateIndicator", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EmailWarning() As String
            Get
                Return ResourceManager.GetString("EmailWarning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterAction() As String
            Get
                Return ResourceManager.GetString("EnterAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterActionCode() As String
            Get
                Return ResourceManager.GetString("EnterActionCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterAddress() As String
            Get
                Return ResourceManager.GetString("EnterAddress", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterAmount() As String
            Get
                Return ResourceManager.GetString("EnterAmount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterArrangementCode() As String
            Get
                Return ResourceManager.GetString("EnterArrangementCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterCaller() As String
            Get
                Return ResourceManager.GetString("EnterCaller", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterCase() As String
            Get
                Return ResourceManager.GetString("EnterCase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterClientCode() As String
            Get
                Return ResourceManager.GetString("EnterClientCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterCloseFileDate() As String
            Get
                Return ResourceManager.GetString("EnterCloseFileDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterCloseFileNumber() As String
            Get
                Return ResourceManager.GetString("EnterCloseFileNumber", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterCode() As String
            Get
                Return ResourceManager.GetString("EnterCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterColumnLookup() As String
            Get
                Return ResourceManager.GetString("EnterColumnLookup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterColumnName() As String
            Get
                Return ResourceManager.GetString("EnterColumnName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterComments() As String
            Get
                Return ResourceManager.GetString("EnterComments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterCompleteDate() As String
            Get
                Return ResourceManager.GetString("EnterCompleteDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterDescription() As String
            Get
                Return ResourceManager.GetString("EnterDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterDetails() As String
            Get
                Return ResourceManager.GetString("EnterDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterDiaryDate() As String
            Get
                Return ResourceManager.GetString("EnterDiaryDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterDischargeDate() As String
            Get
                Return ResourceManager.GetString("EnterDischargeDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterEstimateFee() As String
            Get
                Return ResourceManager.GetString("EnterEstimateFee", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterFirstName() As String
            Get
                Return ResourceManager.GetString("EnterFirstName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterForWho() As String
            Get
                Return ResourceManager.GetString("EnterForWho", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterFullName() As String
            Get
                Return ResourceManager.GetString("EnterFullName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterGroupCode() As String
            Get
                Return ResourceManager.GetString("EnterGroupCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterItemCode() As String
            Get
                Return ResourceManager.GetString("EnterItemCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterMessage() As String
            Get
                Return ResourceManager.GetString("EnterMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterName() As String
            Get
                Return ResourceManager.GetString("EnterName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterOrder() As String
            Get
                Return ResourceManager.GetString("EnterOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterPaymentDate() As String
            Get
                Return ResourceManager.GetString("EnterPaymentDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterPaymentMethod() As String
            Get
                Return ResourceManager.GetString("EnterPaymentMethod", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterPaymentType() As String
            Get
                Return ResourceManager.GetString("EnterPaymentType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterRate() As String
            Get
                Return ResourceManager.GetString("EnterRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterRelationship() As String
            Get
                Return ResourceManager.GetString("EnterRelationship", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterSearch() As String
            Get
                Return ResourceManager.GetString("EnterSearch", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterStatus() As String
            Get
                Return ResourceManager.GetString("EnterStatus", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterTransactionDate() As String
            Get
                Return ResourceManager.GetString("EnterTransactionDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterTransactionType() As String
            Get
                Return ResourceManager.GetString("EnterTransactionType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterType() As String
            Get
                Return ResourceManager.GetString("EnterType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EnterValue() As String
            Get
                Return ResourceManager.GetString("EnterValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ErrorCaptureDocument() As String
            Get
                Return ResourceManager.GetString("ErrorCaptureDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ErrorCreateStorageFolder() As String
            Get
                Return ResourceManager.GetString("ErrorCreateStorageFolder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ErrorHeader() As String
            Get
                Return ResourceManager.GetString("ErrorHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ErrorMoveStorageFolder() As String
            Get
                Return ResourceManager.GetString("ErrorMoveStorageFolder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ErrorOccurred() As String
            Get
                Return ResourceManager.GetString("ErrorOccurred", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ErrorStorageFolder() As String
            Get
                Return ResourceManager.GetString("ErrorStorageFolder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExceedLicense() As String
            Get
                Return ResourceManager.GetString("ExceedLicense", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExpBillDateWarning() As String
            Get
                Return ResourceManager.GetString("ExpBillDateWarning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExpectedBill() As String
            Get
                Return ResourceManager.GetString("ExpectedBill", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExportView() As String
            Get
                Return ResourceManager.GetString("ExportView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ExportViews() As String
            Get
                Return ResourceManager.GetString("ExportViews", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FieldName() As String
            Get
                Return ResourceManager.GetString("FieldName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FileCannotCreate() As String
            Get
                Return ResourceManager.GetString("FileCannotCreate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FileLocation() As String
            Get
                Return ResourceManager.GetString("FileLocation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FileNotFound() As String
            Get
                Return ResourceManager.GetString("FileNotFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FileNotFoundWithPath() As String
            Get
                Return ResourceManager.GetString("FileNotFoundWithPath", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlagDescription() As String
            Get
                Return ResourceManager.GetString("FlagDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetInvoiceNumber() As String
            Get
                Return ResourceManager.GetString("GetInvoiceNumber", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandlerActivationPending() As String
            Get
                Return ResourceManager.GetString("HandlerActivationPending", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandlerActivationPendingHeader() As String
            Get
                Return ResourceManager.GetString("HandlerActivationPendingHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HeaderError() As String
            Get
                Return ResourceManager.GetString("HeaderError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImanageDocsCannotBeReclassified() As String
            Get
                Return ResourceManager.GetString("ImanageDocsCannotBeReclassified", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImanageDocsCannotBeReclassifiedHeader() As String
            Get
                Return ResourceManager.GetString("ImanageDocsCannotBeReclassifiedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImportCaseDiary() As String
            Get
                Return ResourceManager.GetString("ImportCaseDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImportView() As String
            Get
                Return ResourceManager.GetString("ImportView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImportViews() As String
            Get
                Return ResourceManager.GetString("ImportViews", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IncorrectFileSelected() As String
            Get
                Return ResourceManager.GetString("IncorrectFileSelected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IndexRebuild() As String
            Get
                Return ResourceManager.GetString("IndexRebuild", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IndexRebuildCancel() As String
            Get
                Return ResourceManager.GetString("IndexRebuildCancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IndexRebuildDelete() As String
            Get
                Return ResourceManager.GetString("IndexRebuildDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IndexRebuildHeader() As String
            Get
                Return ResourceManager.GetString("IndexRebuildHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InitialisationError() As String
            Get
                Return ResourceManager.GetString("InitialisationError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InitialisationErrorHeader() As String
            Get
                Return ResourceManager.GetString("InitialisationErrorHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertContactCategory() As String
            Get
                Return ResourceManager.GetString("InsertContactCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertReserveLedger() As String
            Get
                Return ResourceManager.GetString("InsertReserveLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InstallDictation() As String
            Get
                Return ResourceManager.GetString("InstallDictation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InstallDrivers() As String
            Get
                Return ResourceManager.GetString("InstallDrivers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvalidColumn() As String
            Get
                Return ResourceManager.GetString("InvalidColumn", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvalidFile() As String
            Get
                Return ResourceManager.GetString("InvalidFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvalidLastActivityContent() As String
            Get
                Return ResourceManager.GetString("InvalidLastActivityContent", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvalidLicense() As String
            Get
                Return ResourceManager.GetString("InvalidLicense", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvalidRows() As String
            Get
                Return ResourceManager.GetString("InvalidRows", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvalidSerialKey() As String
            Get
                Return ResourceManager.GetString("InvalidSerialKey", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceNumber() As String
            Get
                Return ResourceManager.GetString("InvoiceNumber", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceReleaseBody() As String
            Get
                Return ResourceManager.GetString("InvoiceReleaseBody", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceReleaseBodyCopy() As String
            Get
                Return ResourceManager.GetString("InvoiceReleaseBodyCopy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceReleaseNotificationFailed() As String
            Get
                Return ResourceManager.GetString("InvoiceReleaseNotificationFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceReleaseNotificationFailedHeader() As String
            Get
                Return ResourceManager.GetString("InvoiceReleaseNotificationFailedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InvoiceReleaseSubject() As String
            Get
                Return ResourceManager.GetString("InvoiceReleaseSubject", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItemCodeEmptyErrorHeader() As String
            Get
                Return ResourceManager.GetString("ItemCodeEmptyErrorHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ItemCodeEmptyErrorMsg() As String
            Get
                Return ResourceManager.GetString("ItemCodeEmptyErrorMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EvlavelLocked() As String
            Get
                Return ResourceManager.GetString("EvlavelLocked", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EvlavelLockedHeader() As String
            Get
                Return ResourceManager.GetString("EvlavelLockedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LastActionWarning() As String
            Get
                Return ResourceManager.GetString("LastActionWarning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LinkedCases() As String
            Get
                Return ResourceManager.GetString("LinkedCases", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LinkedMatter() As String
            Get
                Return ResourceManager.GetString("LinkedMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LockupValueWarning() As String
            Get
                Return ResourceManager.GetString("LockupValueWarning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogonProblems() As String
            Get
                Return ResourceManager.GetString("LogonProblems", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogonProblemsHeader() As String
            Get
                Return ResourceManager.GetString("LogonProblemsHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogoutAndDisassociate() As String
            Get
                Return ResourceManager.GetString("LogoutAndDisassociate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogoutExitOnly() As String
            Get
                Return ResourceManager.GetString("LogoutExitOnly", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogoutMessage() As String
            Get
                Return ResourceManager.GetString("LogoutMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogoutMessageHeader() As String
            Get
                Return ResourceManager.GetString("LogoutMessageHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainEntryForm() As String
            Get
                Return ResourceManager.GetString("MaintainEntryForm", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainFlag() As String
            Get
                Return ResourceManager.GetString("MaintainFlag", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainHandler() As String
            Get
                Return ResourceManager.GetString("MaintainHandler", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MakeHandlerASupervisor() As String
            Get
                Return ResourceManager.GetString("MakeHandlerASupervisor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MakeHandlerNonSupervisor() As String
            Get
                Return ResourceManager.GetString("MakeHandlerNonSupervisor", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MakeSectionCover() As String
            Get
                Return ResourceManager.GetString("MakeSectionCover", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MakeSectionCoverShort() As String
            Get
                Return ResourceManager.GetString("MakeSectionCoverShort", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MakeSectionCoverTT() As String
            Get
                Return ResourceManager.GetString("MakeSectionCoverTT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MakeSectionMain() As String
            Get
                Return ResourceManager.GetString("MakeSectionMain", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MakeSectionMainShort() As String
            Get
                Return ResourceManager.GetString("MakeSectionMainShort", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MakeSectionMainTT() As String
            Get
                Return ResourceManager.GetString("MakeSectionMainTT", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MarkAsBilled() As String
            Get
                Return ResourceManager.GetString("MarkAsBilled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MarkAsUnBilled() As String
            Get
                Return ResourceManager.GetString("MarkAsUnBilled", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MatterCodeExceedLimit() As String
            Get
                Return ResourceManager.GetString("MatterCodeExceedLimit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MatterCodeNotMatched() As String
            Get
                Return ResourceManager.GetString("MatterCodeNotMatched", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaxClientCode() As String
            Get
                Return ResourceManager.GetString("MaxClientCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaxMatterCode() As String
            Get
                Return ResourceManager.GetString("MaxMatterCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaxResultsExceeded() As String
            Get
                Return ResourceManager.GetString("MaxResultsExceeded", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaxResultsExceededHeader() As String
            Get
                Return ResourceManager.GetString("MaxResultsExceededHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaxResultsNo() As String
            Get
                Return ResourceManager.GetString("MaxResultsNo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaxResultsRefine() As String
            Get
                Return ResourceManager.GetString("MaxResultsRefine", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoneyLaunderingWarning() As String
            Get
                Return ResourceManager.GetString("MoneyLaunderingWarning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveBriefDocument() As String
            Get
                Return ResourceManager.GetString("MoveBriefDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveBriefNothing() As String
            Get
                Return ResourceManager.GetString("MoveBriefNothing", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveBriefSection() As String
            Get
                Return ResourceManager.GetString("MoveBriefSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveMatter() As String
            Get
                Return ResourceManager.GetString("MoveMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveTimeEntry() As String
            Get
                Return ResourceManager.GetString("MoveTimeEntry", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MyDayBook() As String
            Get
                Return ResourceManager.GetString("MyDayBook", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoCaseToPost() As String
            Get
                Return ResourceManager.GetString("NoCaseToPost", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoColumnSelected() As String
            Get
                Return ResourceManager.GetString("NoColumnSelected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoDocClassSelected() As String
            Get
                Return ResourceManager.GetString("NoDocClassSelected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoDocClassSelectedHeader() As String
            Get
                Return ResourceManager.GetString("NoDocClassSelectedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoExpBillDateWarning() As String
            Get
                Return ResourceManager.GetString("NoExpBillDateWarning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NonSupervisorSharedView() As String
            Get
                Return ResourceManager.GetString("NonSupervisorSharedView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NonSupervisorSharedViewHeader() As String
            Get
                Return ResourceManager.GetString("NonSupervisorSharedViewHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoRecordFound() As String
            Get
                Return ResourceManager.GetString("NoRecordFound", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoRecordSelected() As String
            Get
                Return ResourceManager.GetString("NoRecordSelected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoResults() As String
            Get
                Return ResourceManager.GetString("NoResults", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoResultsHeader() As String
            Get
                Return ResourceManager.GetString("NoResultsHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NotAuthorizedAction() As String
            Get
                Return ResourceManager.GetString("NotAuthorizedAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoViewsAvailable() As String
            Get
                Return ResourceManager.GetString("NoViewsAvailable", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoViewSelected() As String
            Get
                Return ResourceManager.GetString("NoViewSelected", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoWorkshareDeltaView() As String
            Get
                Return ResourceManager.GetString("NoWorkshareDeltaView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property NoWorkshareDeltaViewHeader() As String
            Get
                Return ResourceManager.GetString("NoWorkshareDeltaViewHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OpenDocument() As String
            Get
                Return ResourceManager.GetString("OpenDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OpenFile() As String
            Get
                Return ResourceManager.GetString("OpenFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetails() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsAlreadyExist() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsAlreadyExist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherContact() As String
            Get
                Return ResourceManager.GetString("OtherContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherContactEdit() As String
            Get
                Return ResourceManager.GetString("OtherContactEdit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherContactFailedDelete() As String
            Get
                Return ResourceManager.GetString("OtherContactFailedDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherContactInsert() As String
            Get
                Return ResourceManager.GetString("OtherContactInsert", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OverwriteView() As String
            Get
                Return ResourceManager.GetString("OverwriteView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PartnerMandatory() As String
            Get
                Return ResourceManager.GetString("PartnerMandatory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PasswordBlank() As String
            Get
                Return ResourceManager.GetString("PasswordBlank", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PasswordBlankHeader() As String
            Get
                Return ResourceManager.GetString("PasswordBlankHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PasswordMismatch() As String
            Get
                Return ResourceManager.GetString("PasswordMismatch", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PasswordMismatchHeader() As String
            Get
                Return ResourceManager.GetString("PasswordMismatchHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PasteDocumentsAction() As String
            Get
                Return ResourceManager.GetString("PasteDocumentsAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PasteDocumentsActionQuestion() As String
            Get
                Return ResourceManager.GetString("PasteDocumentsActionQuestion", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PasteDocumentsCase() As String
            Get
                Return ResourceManager.GetString("PasteDocumentsCase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PasteDocumentsCaseQuestion() As String
            Get
                Return ResourceManager.GetString("PasteDocumentsCaseQuestion", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PasteDocumentsQuestion() As String
            Get
                Return ResourceManager.GetString("PasteDocumentsQuestion", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PasteDocumentsQuestionHeader() As String
            Get
                Return ResourceManager.GetString("PasteDocumentsQuestionHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PostDayBook() As String
            Get
                Return ResourceManager.GetString("PostDayBook", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PostTimeWriteOff() As String
            Get
                Return ResourceManager.GetString("PostTimeWriteOff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PrinCosInsEqualtoValue() As String
            Get
                Return ResourceManager.GetString("PrinCosInsEqualtoValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RegistrationSuccessful() As String
            Get
                Return ResourceManager.GetString("RegistrationSuccessful", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReopenFinalisedBrief() As String
            Get
                Return ResourceManager.GetString("ReopenFinalisedBrief", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReopenFinalisedBriefHeader() As String
            Get
                Return ResourceManager.GetString("ReopenFinalisedBriefHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReplaceFile() As String
            Get
                Return ResourceManager.GetString("ReplaceFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReportModulePermission() As String
            Get
                Return ResourceManager.GetString("ReportModulePermission", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReserveLedger() As String
            Get
                Return ResourceManager.GetString("ReserveLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResetHandlerPassword() As String
            Get
                Return ResourceManager.GetString("ResetHandlerPassword", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResetPasswordError() As String
            Get
                Return ResourceManager.GetString("ResetPasswordError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ResetPasswordErrorHeader() As String
            Get
                Return ResourceManager.GetString("ResetPasswordErrorHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RetiredClass() As String
            Get
                Return ResourceManager.GetString("RetiredClass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RetiredClassHeader() As String
            Get
                Return ResourceManager.GetString("RetiredClassHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RibbonOtherCaseClear() As String
            Get
                Return ResourceManager.GetString("RibbonOtherCaseClear", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RibbonOtherCaseDelete() As String
            Get
                Return ResourceManager.GetString("RibbonOtherCaseDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RibbonOtherCaseImport() As String
            Get
                Return ResourceManager.GetString("RibbonOtherCaseImport", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RightClickForOptions() As String
            Get
                Return ResourceManager.GetString("RightClickForOptions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SameCasesNotAllowed() As String
            Get
                Return ResourceManager.GetString("SameCasesNotAllowed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SameContactNotAllowed() As String
            Get
                Return ResourceManager.GetString("SameContactNotAllowed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ScanComponentMissing() As String
            Get
                Return ResourceManager.GetString("ScanComponentMissing", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ScreenPrompt() As String
            Get
                Return ResourceManager.GetString("ScreenPrompt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectActionType() As String
            Get
                Return ResourceManager.GetString("SelectActionType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectAdminCode() As String
            Get
                Return ResourceManager.GetString("SelectAdminCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectCase() As String
            Get
                Return ResourceManager.GetString("SelectCase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectCaseForChange() As String
            Get
                Return ResourceManager.GetString("SelectCaseForChange", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectCaseForDelete() As String
            Get
                Return ResourceManager.GetString("SelectCaseForDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectCaseForTimer() As String
            Get
                Return ResourceManager.GetString("SelectCaseForTimer", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectCategory() As String
            Get
                Return ResourceManager.GetString("SelectCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectCategoryType() As String
            Get
                Return ResourceManager.GetString("SelectCategoryType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectCommercialOrNon() As String
            Get
                Return ResourceManager.GetString("SelectCommercialOrNon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectContact() As String
            Get
                Return ResourceManager.GetString("SelectContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectContactOverride() As String
            Get
                Return ResourceManager.GetString("SelectContactOverride", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectDept() As String
            Get
                Return ResourceManager.GetString("SelectDept", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectField() As String
            Get
                Return ResourceManager.GetString("SelectField", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectFile() As String
            Get
                Return ResourceManager.GetString("SelectFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectForWho() As String
            Get
                Return ResourceManager.GetString("SelectForWho", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectFromDate() As String
            Get
                Return ResourceManager.GetString("SelectFromDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectGivenReceived() As String
            Get
                Return ResourceManager.GetString("SelectGivenReceived", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectHandler() As String
            Get
                Return ResourceManager.GetString("SelectHandler", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectItemType() As String
            Get
                Return ResourceManager.GetString("SelectItemType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectLocation() As String
            Get
                Return ResourceManager.GetString("SelectLocation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectMatter() As String
            Get
                Return ResourceManager.GetString("SelectMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectNextAction() As String
            Get
                Return ResourceManager.GetString("SelectNextAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectPeriod() As String
            Get
                Return ResourceManager.GetString("SelectPeriod", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectRecord() As String
            Get
                Return ResourceManager.GetString("SelectRecord", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectRecordDelete() As String
            Get
                Return ResourceManager.GetString("SelectRecordDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectSection() As String
            Get
                Return ResourceManager.GetString("SelectSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectSectionHeader() As String
            Get
                Return ResourceManager.GetString("SelectSectionHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectTaxHead() As String
            Get
                Return ResourceManager.GetString("SelectTaxHead", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectTeam() As String
            Get
                Return ResourceManager.GetString("SelectTeam", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectToDate() As String
            Get
                Return ResourceManager.GetString("SelectToDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectType() As String
            Get
                Return ResourceManager.GetString("SelectType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectWorkType() As String
            Get
                Return ResourceManager.GetString("SelectWorkType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SeqAlreadyExist() As String
            Get
                Return ResourceManager.GetString("SeqAlreadyExist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetBillingMatters() As String
            Get
                Return ResourceManager.GetString("SetBillingMatters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetHandlerGroupPrivileges() As String
            Get
                Return ResourceManager.GetString("SetHandlerGroupPrivileges", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetOverride() As String
            Get
                Return ResourceManager.GetString("SetOverride", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Settings() As String
            Get
                Return ResourceManager.GetString("Settings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SettingsAlreadyExists() As String
            Get
                Return ResourceManager.GetString("SettingsAlreadyExists", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SettingSaved() As String
            Get
                Return ResourceManager.GetString("SettingSaved", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SettingsUpdated() As String
            Get
                Return ResourceManager.GetString("SettingsUpdated", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ShouldIReleaseDraftHeader() As String
            Get
                Return ResourceManager.GetString("ShouldIReleaseDraftHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SMTPNotSavingError() As String
            Get
                Return ResourceManager.GetString("SMTPNotSavingError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SourceMatterCode() As String
            Get
                Return ResourceManager.GetString("SourceMatterCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StatuteLimitWarning() As String
            Get
                Return ResourceManager.GetString("StatuteLimitWarning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoom() As String
            Get
                Return ResourceManager.GetString("StrongRoom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomChangeDiary() As String
            Get
                Return ResourceManager.GetString("StrongRoomChangeDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomChangeFile() As String
            Get
                Return ResourceManager.GetString("StrongRoomChangeFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomDiary() As String
            Get
                Return ResourceManager.GetString("StrongRoomDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomFileAvailInLocationHeader() As String
            Get
                Return ResourceManager.GetString("StrongRoomFileAvailInLocationHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomFileAvailInLocationMsg() As String
            Get
                Return ResourceManager.GetString("StrongRoomFileAvailInLocationMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongroomHistory() As String
            Get
                Return ResourceManager.GetString("StrongroomHistory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomNewDiary() As String
            Get
                Return ResourceManager.GetString("StrongRoomNewDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomNewFile() As String
            Get
                Return ResourceManager.GetString("StrongRoomNewFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomNoFileSelectedHeader() As String
            Get
                Return ResourceManager.GetString("StrongRoomNoFileSelectedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomNoFileSelectedMsg() As String
            Get
                Return ResourceManager.GetString("StrongRoomNoFileSelectedMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomOutofLocationHeader() As String
            Get
                Return ResourceManager.GetString("StrongRoomOutofLocationHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomOutofLocationMsg() As String
            Get
                Return ResourceManager.GetString("StrongRoomOutofLocationMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Success() As String
            Get
                Return ResourceManager.GetString("Success", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SupervisorIsAlwaysAuthorised() As String
            Get
                Return ResourceManager.GetString("SupervisorIsAlwaysAuthorised", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SupervisorIsAlwaysAuthorisedHeader() As String
            Get
                Return ResourceManager.GetString("SupervisorIsAlwaysAuthorisedHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SystemField() As String
            Get
                Return ResourceManager.GetString("SystemField", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SystemLog() As String
            Get
                Return ResourceManager.GetString("SystemLog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TakeAlarm() As String
            Get
                Return ResourceManager.GetString("TakeAlarm", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TaskActionAssignHeader() As String
            Get
                Return ResourceManager.GetString("TaskActionAssignHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TaskList() As String
            Get
                Return ResourceManager.GetString("TaskList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Tasks() As String
            Get
                Return ResourceManager.GetString("Tasks", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TextCopiedPasteToEmail() As String
            Get
                Return ResourceManager.GetString("TextCopiedPasteToEmail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TimeEntry() As String
            Get
                Return ResourceManager.GetString("TimeEntry", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TimeLedger() As String
            Get
                Return ResourceManager.GetString("TimeLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TimeWriteOff() As String
            Get
                Return ResourceManager.GetString("TimeWriteOff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TotalDocs() As String
            Get
                Return ResourceManager.GetString("TotalDocs", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TTAdminLogonFailureCancel() As String
            Get
                Return ResourceManager.GetString("TTAdminLogonFailureCancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TTAdminLogonFailureDetails() As String
            Get
                Return ResourceManager.GetString("TTAdminLogonFailureDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TTAdminLogonFailureOK() As String
            Get
                Return ResourceManager.GetString("TTAdminLogonFailureOK", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TTAdminLogonFailureReset() As String
            Get
                Return ResourceManager.GetString("TTAdminLogonFailureReset", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TTLogoutAndDisassociate() As String
            Get
                Return ResourceManager.GetString("TTLogoutAndDisassociate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TTLogoutCancel() As String
            Get
                Return ResourceManager.GetString("TTLogoutCancel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TTLogoutExitOnly() As String
            Get
                Return ResourceManager.GetString("TTLogoutExitOnly", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UDF() As String
            Get
                Return ResourceManager.GetString("UDF", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UDFDOCExist() As String
            Get
                Return ResourceManager.GetString("UDFDOCExist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnableToCopyBriefDoc() As String
            Get
                Return ResourceManager.GetString("UnableToCopyBriefDoc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnableToCopyBriefHeader() As String
            Get
                Return ResourceManager.GetString("UnableToCopyBriefHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnableToCopyBriefPDF() As String
            Get
                Return ResourceManager.GetString("UnableToCopyBriefPDF", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnableToOpenIMDoc() As String
            Get
                Return ResourceManager.GetString("UnableToOpenIMDoc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnableToOpenIMDocHeader() As String
            Get
                Return ResourceManager.GetString("UnableToOpenIMDocHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnChangedTimeEntries() As String
            Get
                Return ResourceManager.GetString("UnChangedTimeEntries", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnDeletedTimeEntries() As String
            Get
                Return ResourceManager.GetString("UnDeletedTimeEntries", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UndertakingAddMsg() As String
            Get
                Return ResourceManager.GetString("UndertakingAddMsg", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UndertakingAlreadyExist() As String
            Get
                Return ResourceManager.GetString("UndertakingAlreadyExist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UndertakingCannotDelete() As String
            Get
                Return ResourceManager.GetString("UndertakingCannotDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Undertakings() As String
            Get
                Return ResourceManager.GetString("Undertakings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnexpectedApplicationError() As String
            Get
                Return ResourceManager.GetString("UnexpectedApplicationError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnexpectedApplicationErrorHeader() As String
            Get
                Return ResourceManager.GetString("UnexpectedApplicationErrorHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnexpectedApplicationErrorNoClose() As String
            Get
                Return ResourceManager.GetString("UnexpectedApplicationErrorNoClose", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnhandledErrorMail() As String
            Get
                Return ResourceManager.GetString("UnhandledErrorMail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnMarkedTimeEntries() As String
            Get
                Return ResourceManager.GetString("UnMarkedTimeEntries", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UnpostedTimeEntry() As String
            Get
                Return ResourceManager.GetString("UnpostedTimeEntry", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateCaseAssociate() As String
            Get
                Return ResourceManager.GetString("UpdateCaseAssociate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateCaseAssociateContact() As String
            Get
                Return ResourceManager.GetString("UpdateCaseAssociateContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateCaseAssociateType() As String
            Get
                Return ResourceManager.GetString("UpdateCaseAssociateType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateContactCategory() As String
            Get
                Return ResourceManager.GetString("UpdateContactCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateDocument() As String
            Get
                Return ResourceManager.GetString("UpdateDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateFailed() As String
            Get
                Return ResourceManager.GetString("UpdateFailed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateOtherTypes() As String
            Get
                Return ResourceManager.GetString("UpdateOtherTypes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateScriptError() As String
            Get
                Return ResourceManager.GetString("UpdateScriptError", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateScriptErrorDetail() As String
            Get
                Return ResourceManager.GetString("UpdateScriptErrorDetail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateScriptNote() As String
            Get
                Return ResourceManager.GetString("UpdateScriptNote", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatingTheWrongView() As String
            Get
                Return ResourceManager.GetString("UpdatingTheWrongView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdatingTheWrongViewHeader() As String
            Get
                Return ResourceManager.GetString("UpdatingTheWrongViewHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ViewAlreadyExist() As String
            Get
                Return ResourceManager.GetString("ViewAlreadyExist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property Warning() As String
            Get
                Return ResourceManager.GetString("Warning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WarningHeader() As String
            Get
                Return ResourceManager.GetString("WarningHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhatKindOfCheque() As String
            Get
                Return ResourceManager.GetString("WhatKindOfCheque", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhatKindOfChequeClt() As String
            Get
                Return ResourceManager.GetString("WhatKindOfChequeClt", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhatKindOfChequeHeader() As String
            Get
                Return ResourceManager.GetString("WhatKindOfChequeHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WhatKindOfChequeOfc() As String
            Get
                Return ResourceManager.GetString("WhatKindOfChequeOfc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WIPWarning() As String
            Get
                Return ResourceManager.GetString("WIPWarning", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WorkTypeMandatory() As String
            Get
                Return ResourceManager.GetString("WorkTypeMandatory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ZeroMatterAlreadyCreated() As String
            Get
                Return ResourceManager.GetString("ZeroMatterAlreadyCreated", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
