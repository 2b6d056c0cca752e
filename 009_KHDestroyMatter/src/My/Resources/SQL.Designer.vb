Namespace My.Resources
    
    '''<summary>
    '''  A strongly-typed resource class, for looking up localized strings, etc.
    '''</summary>
    <Global.System.CodeDom.Compiler.GeneratedCodeAttribute("System.Resources.Tools.StronglyTypedResourceBuilder", "15.0.0.0"),  _
     Global.System.Diagnostics.DebuggerNonUserCodeAttribute()>  _
    Friend Class SQL
        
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
                    Dim temp As Global.System.Resources.ResourceManager = New Global.System.Resources.ResourceManager("KHDestroyMatter.SQL", GetType(SQL).Assembly)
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
        
        Friend Shared ReadOnly Property AAFetchDocumentClass() As String
            Get
                Return ResourceManager.GetString("AAFetchDocumentClass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ACLedgerSetClientReserveInsert() As String
            Get
                Return ResourceManager.GetString("ACLedgerSetClientReserveInsert", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddAction() As String
            Get
                Return ResourceManager.GetString("AddAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddBillNarrative() As String
            Get
                Return ResourceManager.GetString("AddBillNarrative", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddMatterLedgerComment() As String
            Get
                Return ResourceManager.GetString("AddMatterLedgerComment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AddNewCaseType() As String
            Get
                Return ResourceManager.GetString("AddNewCaseType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AllNominals() As String
            Get
                Return ResourceManager.GetString("AllNominals", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ApplySecuirtyGroupSettingsToAllMatters() As String
            Get
                Return ResourceManager.GetString("ApplySecuirtyGroupSettingsToAllMatters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AssignedContactDetails() As String
            Get
                Return ResourceManager.GetString("AssignedContactDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AssignTemplateAction() As String
            Get
                Return ResourceManager.GetString("AssignTemplateAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property AssociateTypeLoadData() As String
            Get
                Return ResourceManager.GetString("AssociateTypeLoadData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BillColumns() As String
            Get
                Return ResourceManager.GetString("BillColumns", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefTemplates() As String
            Get
                Return ResourceManager.GetString("BriefTemplates", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property BriefTemplateSections() As String
            Get
                Return ResourceManager.GetString("BriefTemplateSections", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateFetchAddProfessionalLoadData() As String
            Get
                Return ResourceManager.GetString("CaseAssociateFetchAddProfessionalLoadData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateFetchLoadData() As String
            Get
                Return ResourceManager.GetString("CaseAssociateFetchLoadData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateImportCaseContact() As String
            Get
                Return ResourceManager.GetString("CaseAssociateImportCaseContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateImportCaseType() As String
            Get
                Return ResourceManager.GetString("CaseAssociateImportCaseType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateImportProfessionalDetails() As String
            Get
                Return ResourceManager.GetString("CaseAssociateImportProfessionalDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseAssociateLoadMainGrid() As String
            Get
                Return ResourceManager.GetString("CaseAssociateLoadMainGrid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseCheckImport() As String
            Get
                Return ResourceManager.GetString("CaseCheckImport", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseCheckRecentAction() As String
            Get
                Return ResourceManager.GetString("CaseCheckRecentAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CASEDIARYFetchActionTypes() As String
            Get
                Return ResourceManager.GetString("CASEDIARYFetchActionTypes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CASEDIARYFetchAttachments() As String
            Get
                Return ResourceManager.GetString("CASEDIARYFetchAttachments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CASEDIARYFetchTextField() As String
            Get
                Return ResourceManager.GetString("CASEDIARYFetchTextField", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseDiaryGetSettings() As String
            Get
                Return ResourceManager.GetString("CaseDiaryGetSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseDiaryImportUserSetting() As String
            Get
                Return ResourceManager.GetString("CaseDiaryImportUserSetting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseDiaryInsertAction() As String
            Get
                Return ResourceManager.GetString("CaseDiaryInsertAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseDiarySetSettings() As String
            Get
                Return ResourceManager.GetString("CaseDiarySetSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseExportAction() As String
            Get
                Return ResourceManager.GetString("CaseExportAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseGetActionCategory() As String
            Get
                Return ResourceManager.GetString("CaseGetActionCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseSummaryPageInsertComment() As String
            Get
                Return ResourceManager.GetString("CaseSummaryPageInsertComment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseSummaryPageLoad() As String
            Get
                Return ResourceManager.GetString("CaseSummaryPageLoad", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseSummaryUpdateEstimateFee() As String
            Get
                Return ResourceManager.GetString("CaseSummaryUpdateEstimateFee", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseSummaryUpdateExpBillD() As String
            Get
                Return ResourceManager.GetString("CaseSummaryUpdateExpBillD", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CaseWorkflowSetupUDFDelete() As String
            Get
                Return ResourceManager.GetString("CaseWorkflowSetupUDFDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CCDeleteDiaryDelegations() As String
            Get
                Return ResourceManager.GetString("CCDeleteDiaryDelegations", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CCFetchAllDiary() As String
            Get
                Return ResourceManager.GetString("CCFetchAllDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CCFetchDiaryAttachments() As String
            Get
                Return ResourceManager.GetString("CCFetchDiaryAttachments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CCFetchDiaryDelegations() As String
            Get
                Return ResourceManager.GetString("CCFetchDiaryDelegations", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CCGetCurrentDelegate() As String
            Get
                Return ResourceManager.GetString("CCGetCurrentDelegate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CCUpdateDiaryDelegations() As String
            Get
                Return ResourceManager.GetString("CCUpdateDiaryDelegations", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeApplytoAllProperty() As String
            Get
                Return ResourceManager.GetString("ChangeApplytoAllProperty", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeAttachmentPath() As String
            Get
                Return ResourceManager.GetString("ChangeAttachmentPath", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeContactPrivilegeGroup() As String
            Get
                Return ResourceManager.GetString("ChangeContactPrivilegeGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeDTIndex() As String
            Get
                Return ResourceManager.GetString("ChangeDTIndex", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeUDFTemplateOrder() As String
            Get
                Return ResourceManager.GetString("ChangeUDFTemplateOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChangeWorkActionTypeOrder() As String
            Get
                Return ResourceManager.GetString("ChangeWorkActionTypeOrder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CheckBriefTemplate() As String
            Get
                Return ResourceManager.GetString("CheckBriefTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CheckCurrentMatterIsClosed() As String
            Get
                Return ResourceManager.GetString("CheckCurrentMatterIsClosed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CheckDocumentAssistsIE() As String
            Get
                Return ResourceManager.GetString("CheckDocumentAssistsIE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CheckHandlerCodeExist() As String
            Get
                Return ResourceManager.GetString("CheckHandlerCodeExist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CheckMatterCode() As String
            Get
                Return ResourceManager.GetString("CheckMatterCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ChequeColumns() As String
            Get
                Return ResourceManager.GetString("ChequeColumns", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ClearAllHandlerControlSettings() As String
            Get
                Return ResourceManager.GetString("ClearAllHandlerControlSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ClearHandlerControlSettings() As String
            Get
                Return ResourceManager.GetString("ClearHandlerControlSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CompareDocumentAssist() As String
            Get
                Return ResourceManager.GetString("CompareDocumentAssist", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CompareDocumentClass() As String
            Get
                Return ResourceManager.GetString("CompareDocumentClass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONDeleteCategory() As String
            Get
                Return ResourceManager.GetString("CONDeleteCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONDeleteClientChargeOutRates() As String
            Get
                Return ResourceManager.GetString("CONDeleteClientChargeOutRates", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONDeleteCrossReference() As String
            Get
                Return ResourceManager.GetString("CONDeleteCrossReference", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONDeleteOtherContacts() As String
            Get
                Return ResourceManager.GetString("CONDeleteOtherContacts", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONFetchAllFeeEarners() As String
            Get
                Return ResourceManager.GetString("CONFetchAllFeeEarners", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONFetchCategory() As String
            Get
                Return ResourceManager.GetString("CONFetchCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONFetchCategoryDetails() As String
            Get
                Return ResourceManager.GetString("CONFetchCategoryDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONFetchContactCategory() As String
            Get
                Return ResourceManager.GetString("CONFetchContactCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONFetchContactPageLoad() As String
            Get
                Return ResourceManager.GetString("CONFetchContactPageLoad", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONFetchCrossReference() As String
            Get
                Return ResourceManager.GetString("CONFetchCrossReference", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONFetchMaritalStatus() As String
            Get
                Return ResourceManager.GetString("CONFetchMaritalStatus", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONFetchOldChargeOutRates() As String
            Get
                Return ResourceManager.GetString("CONFetchOldChargeOutRates", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONFetchOtherContactDetails() As String
            Get
                Return ResourceManager.GetString("CONFetchOtherContactDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONInsertCategory() As String
            Get
                Return ResourceManager.GetString("CONInsertCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONInsertClientChargeOutRates() As String
            Get
                Return ResourceManager.GetString("CONInsertClientChargeOutRates", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONInsertCrossRef() As String
            Get
                Return ResourceManager.GetString("CONInsertCrossRef", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONInsertOtherContactDetails() As String
            Get
                Return ResourceManager.GetString("CONInsertOtherContactDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONUpdateCrossRef() As String
            Get
                Return ResourceManager.GetString("CONUpdateCrossRef", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CONUpdateOtherContactDetails() As String
            Get
                Return ResourceManager.GetString("CONUpdateOtherContactDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyCaseAction() As String
            Get
                Return ResourceManager.GetString("CopyCaseAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyCaseCaseAssociates() As String
            Get
                Return ResourceManager.GetString("CopyCaseCaseAssociates", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyCaseDiaryAttachments() As String
            Get
                Return ResourceManager.GetString("CopyCaseDiaryAttachments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyCaseFetchCaseAction() As String
            Get
                Return ResourceManager.GetString("CopyCaseFetchCaseAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyCaseInsertOtherCase() As String
            Get
                Return ResourceManager.GetString("CopyCaseInsertOtherCase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CopyCaseMatterCheck() As String
            Get
                Return ResourceManager.GetString("CopyCaseMatterCheck", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CreateBriefSection() As String
            Get
                Return ResourceManager.GetString("CreateBriefSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CreateKHIndividualControlGroup() As String
            Get
                Return ResourceManager.GetString("CreateKHIndividualControlGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CreateNamedBriefSection() As String
            Get
                Return ResourceManager.GetString("CreateNamedBriefSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property CreateUser() As String
            Get
                Return ResourceManager.GetString("CreateUser", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DashBoard() As String
            Get
                Return ResourceManager.GetString("DashBoard", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DashboardCaseAlert() As String
            Get
                Return ResourceManager.GetString("DashboardCaseAlert", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DashboardMaxLimit() As String
            Get
                Return ResourceManager.GetString("DashboardMaxLimit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtFetchCourtFee() As String
            Get
                Return ResourceManager.GetString("DebtFetchCourtFee", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtGetDebtDetails() As String
            Get
                Return ResourceManager.GetString("DebtGetDebtDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtLedgerChargeArrangement() As String
            Get
                Return ResourceManager.GetString("DebtLedgerChargeArrangement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtLedgerDeleteCostingLedger() As String
            Get
                Return ResourceManager.GetString("DebtLedgerDeleteCostingLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtLedgerGetCollectingBalance() As String
            Get
                Return ResourceManager.GetString("DebtLedgerGetCollectingBalance", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtLedgerGetCostandPayment() As String
            Get
                Return ResourceManager.GetString("DebtLedgerGetCostandPayment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtLedgerUpdateDeleteCosting() As String
            Get
                Return ResourceManager.GetString("DebtLedgerUpdateDeleteCosting", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtLedgerUpdateDeletePayment() As String
            Get
                Return ResourceManager.GetString("DebtLedgerUpdateDeletePayment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtLedgerUpdateOriginalDebtAmount() As String
            Get
                Return ResourceManager.GetString("DebtLedgerUpdateOriginalDebtAmount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtSpGetCostingLedger() As String
            Get
                Return ResourceManager.GetString("DebtSpGetCostingLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtSpPostCosts() As String
            Get
                Return ResourceManager.GetString("DebtSpPostCosts", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtSpPostInterest() As String
            Get
                Return ResourceManager.GetString("DebtSpPostInterest", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DebtSpPostpayment() As String
            Get
                Return ResourceManager.GetString("DebtSpPostpayment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteAssociateAction() As String
            Get
                Return ResourceManager.GetString("DeleteAssociateAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteAssociateContact() As String
            Get
                Return ResourceManager.GetString("DeleteAssociateContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteBrief() As String
            Get
                Return ResourceManager.GetString("DeleteBrief", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteBriefSection() As String
            Get
                Return ResourceManager.GetString("DeleteBriefSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteBriefTemplate() As String
            Get
                Return ResourceManager.GetString("DeleteBriefTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteBrowseDocuments() As String
            Get
                Return ResourceManager.GetString("DeleteBrowseDocuments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteCaseAssociate() As String
            Get
                Return ResourceManager.GetString("DeleteCaseAssociate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteCaseType() As String
            Get
                Return ResourceManager.GetString("DeleteCaseType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteChargeArragement() As String
            Get
                Return ResourceManager.GetString("DeleteChargeArragement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteChargeCode() As String
            Get
                Return ResourceManager.GetString("DeleteChargeCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteChequeRequest() As String
            Get
                Return ResourceManager.GetString("DeleteChequeRequest", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteCommands() As String
            Get
                Return ResourceManager.GetString("DeleteCommands", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteContactType() As String
            Get
                Return ResourceManager.GetString("DeleteContactType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteControlView() As String
            Get
                Return ResourceManager.GetString("DeleteControlView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteDependentAction() As String
            Get
                Return ResourceManager.GetString("DeleteDependentAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteDiaryAttachment() As String
            Get
                Return ResourceManager.GetString("DeleteDiaryAttachment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteDocumentClass() As String
            Get
                Return ResourceManager.GetString("DeleteDocumentClass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteDraftBill() As String
            Get
                Return ResourceManager.GetString("DeleteDraftBill", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteDraftBillDetail() As String
            Get
                Return ResourceManager.GetString("DeleteDraftBillDetail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteDTIndex() As String
            Get
                Return ResourceManager.GetString("DeleteDTIndex", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteFileTypes() As String
            Get
                Return ResourceManager.GetString("DeleteFileTypes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteHandlerNETLogon() As String
            Get
                Return ResourceManager.GetString("DeleteHandlerNETLogon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteMaintain() As String
            Get
                Return ResourceManager.GetString("DeleteMaintain", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteMatterLinkbyRecordId() As String
            Get
                Return ResourceManager.GetString("DeleteMatterLinkbyRecordId", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteMyDayBook() As String
            Get
                Return ResourceManager.GetString("DeleteMyDayBook", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteProfessional() As String
            Get
                Return ResourceManager.GetString("DeleteProfessional", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteTemplateAction() As String
            Get
                Return ResourceManager.GetString("DeleteTemplateAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteTemplateLibrary() As String
            Get
                Return ResourceManager.GetString("DeleteTemplateLibrary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteUDFList() As String
            Get
                Return ResourceManager.GetString("DeleteUDFList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DeleteWorkFlowEmail() As String
            Get
                Return ResourceManager.GetString("DeleteWorkFlowEmail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DelteFollowupActions() As String
            Get
                Return ResourceManager.GetString("DelteFollowupActions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DependentActionInsert() As String
            Get
                Return ResourceManager.GetString("DependentActionInsert", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DFetchActioinID() As String
            Get
                Return ResourceManager.GetString("DFetchActioinID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DiaryCheckWorkType() As String
            Get
                Return ResourceManager.GetString("DiaryCheckWorkType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DiaryImportSettingsSave() As String
            Get
                Return ResourceManager.GetString("DiaryImportSettingsSave", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DiaryUpdateMatterWorkType() As String
            Get
                Return ResourceManager.GetString("DiaryUpdateMatterWorkType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentAssistsCheckIE() As String
            Get
                Return ResourceManager.GetString("DocumentAssistsCheckIE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentAssistsImport() As String
            Get
                Return ResourceManager.GetString("DocumentAssistsImport", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentAssistTree() As String
            Get
                Return ResourceManager.GetString("DocumentAssistTree", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentClassesLookup() As String
            Get
                Return ResourceManager.GetString("DocumentClassesLookup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DocumentClassIECheck() As String
            Get
                Return ResourceManager.GetString("DocumentClassIECheck", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DraftBillDetailLineDown() As String
            Get
                Return ResourceManager.GetString("DraftBillDetailLineDown", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property DraftBillDetailLineUp() As String
            Get
                Return ResourceManager.GetString("DraftBillDetailLineUp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property EditCtlGroup() As String
            Get
                Return ResourceManager.GetString("EditCtlGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchAllActions() As String
            Get
                Return ResourceManager.GetString("FetchAllActions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchAllDiary() As String
            Get
                Return ResourceManager.GetString("FetchAllDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchAssociateAction() As String
            Get
                Return ResourceManager.GetString("FetchAssociateAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchAssociateTypes() As String
            Get
                Return ResourceManager.GetString("FetchAssociateTypes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchBranch() As String
            Get
                Return ResourceManager.GetString("FetchBranch", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchBrowseDocuments() As String
            Get
                Return ResourceManager.GetString("FetchBrowseDocuments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchBrowseSubDocuments() As String
            Get
                Return ResourceManager.GetString("FetchBrowseSubDocuments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchCaseAssociateEditLoadData() As String
            Get
                Return ResourceManager.GetString("FetchCaseAssociateEditLoadData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchCaseAssociateTypeOnCode() As String
            Get
                Return ResourceManager.GetString("FetchCaseAssociateTypeOnCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchChargeArragement() As String
            Get
                Return ResourceManager.GetString("FetchChargeArragement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchChargeCode() As String
            Get
                Return ResourceManager.GetString("FetchChargeCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchClientBasedSettings() As String
            Get
                Return ResourceManager.GetString("FetchClientBasedSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchCommands() As String
            Get
                Return ResourceManager.GetString("FetchCommands", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchDependentAction() As String
            Get
                Return ResourceManager.GetString("FetchDependentAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchDocumentAssistValue() As String
            Get
                Return ResourceManager.GetString("FetchDocumentAssistValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchDocumentClass() As String
            Get
                Return ResourceManager.GetString("FetchDocumentClass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchFileTypes() As String
            Get
                Return ResourceManager.GetString("FetchFileTypes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchFollowup() As String
            Get
                Return ResourceManager.GetString("FetchFollowup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchFollowupNextAction() As String
            Get
                Return ResourceManager.GetString("FetchFollowupNextAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchHandlerChargeGroup() As String
            Get
                Return ResourceManager.GetString("FetchHandlerChargeGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchLicenseInformation() As String
            Get
                Return ResourceManager.GetString("FetchLicenseInformation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchLinkedMatters() As String
            Get
                Return ResourceManager.GetString("FetchLinkedMatters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchLoadUndertakings() As String
            Get
                Return ResourceManager.GetString("FetchLoadUndertakings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchMattersToPurge() As String
            Get
                Return ResourceManager.GetString("FetchMattersToPurge", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchNextRecordID() As String
            Get
                Return ResourceManager.GetString("FetchNextRecordID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchOfficersList() As String
            Get
                Return ResourceManager.GetString("FetchOfficersList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchOtherCase() As String
            Get
                Return ResourceManager.GetString("FetchOtherCase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchPhoneLog() As String
            Get
                Return ResourceManager.GetString("FetchPhoneLog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchTemplateLibrary() As String
            Get
                Return ResourceManager.GetString("FetchTemplateLibrary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchTimeEntry_Log() As String
            Get
                Return ResourceManager.GetString("FetchTimeEntry_Log", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchUNC() As String
            Get
                Return ResourceManager.GetString("FetchUNC", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchUpdateDocument() As String
            Get
                Return ResourceManager.GetString("FetchUpdateDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchWorkFlow() As String
            Get
                Return ResourceManager.GetString("FetchWorkFlow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetchWorkFlowEmail() As String
            Get
                Return ResourceManager.GetString("FetchWorkFlowEmail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FetechMattersbyClientCode() As String
            Get
                Return ResourceManager.GetString("FetechMattersbyClientCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FindKeyId() As String
            Get
                Return ResourceManager.GetString("FindKeyId", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FlagGetDetails() As String
            Get
                Return ResourceManager.GetString("FlagGetDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property FrameworkLicenseCount() As String
            Get
                Return ResourceManager.GetString("FrameworkLicenseCount", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenerateCaseAssociateCode() As String
            Get
                Return ResourceManager.GetString("GenerateCaseAssociateCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenerateKHCtlForms() As String
            Get
                Return ResourceManager.GetString("GenerateKHCtlForms", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenerateKHCtlGroups() As String
            Get
                Return ResourceManager.GetString("GenerateKHCtlGroups", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GenerateKHCtlMaster() As String
            Get
                Return ResourceManager.GetString("GenerateKHCtlMaster", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetActionCode() As String
            Get
                Return ResourceManager.GetString("GetActionCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetActiveHandlersLookupList() As String
            Get
                Return ResourceManager.GetString("GetActiveHandlersLookupList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetAdditionalInfoForLabel() As String
            Get
                Return ResourceManager.GetString("GetAdditionalInfoForLabel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetAdminCodebyRecordID() As String
            Get
                Return ResourceManager.GetString("GetAdminCodebyRecordID", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetAllHandlersLookupList() As String
            Get
                Return ResourceManager.GetString("GetAllHandlersLookupList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetAllTeamsLookupList() As String
            Get
                Return ResourceManager.GetString("GetAllTeamsLookupList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetBatchDetails() As String
            Get
                Return ResourceManager.GetString("GetBatchDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetBillDetails() As String
            Get
                Return ResourceManager.GetString("GetBillDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetBillingDetails() As String
            Get
                Return ResourceManager.GetString("GetBillingDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetBillingReports() As String
            Get
                Return ResourceManager.GetString("GetBillingReports", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetBriefSections() As String
            Get
                Return ResourceManager.GetString("GetBriefSections", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCaseAction() As String
            Get
                Return ResourceManager.GetString("GetCaseAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCaseActionsForCaseType() As String
            Get
                Return ResourceManager.GetString("GetCaseActionsForCaseType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCaseFolders() As String
            Get
                Return ResourceManager.GetString("GetCaseFolders", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCaseFoldersCSV() As String
            Get
                Return ResourceManager.GetString("GetCaseFoldersCSV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCaseTypeDetails() As String
            Get
                Return ResourceManager.GetString("GetCaseTypeDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCaseTypeLookupList() As String
            Get
                Return ResourceManager.GetString("GetCaseTypeLookupList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCaseTypeLookupListByHandlerCode() As String
            Get
                Return ResourceManager.GetString("GetCaseTypeLookupListByHandlerCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCaseUDFsForSearch() As String
            Get
                Return ResourceManager.GetString("GetCaseUDFsForSearch", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCaseUserSettings() As String
            Get
                Return ResourceManager.GetString("GetCaseUserSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetChargeArragement() As String
            Get
                Return ResourceManager.GetString("GetChargeArragement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GETChargeRate() As String
            Get
                Return ResourceManager.GetString("GETChargeRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCheque() As String
            Get
                Return ResourceManager.GetString("GetCheque", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCK() As String
            Get
                Return ResourceManager.GetString("GetCK", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetContact() As String
            Get
                Return ResourceManager.GetString("GetContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetContactPrivilegeGroups() As String
            Get
                Return ResourceManager.GetString("GetContactPrivilegeGroups", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetContactsByHandlerPrivilege() As String
            Get
                Return ResourceManager.GetString("GetContactsByHandlerPrivilege", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetControl() As String
            Get
                Return ResourceManager.GetString("GetControl", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetControlSettings() As String
            Get
                Return ResourceManager.GetString("GetControlSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetConversationIndex() As String
            Get
                Return ResourceManager.GetString("GetConversationIndex", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCtlGroups() As String
            Get
                Return ResourceManager.GetString("GetCtlGroups", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetCurrentMatterHeader() As String
            Get
                Return ResourceManager.GetString("GetCurrentMatterHeader", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetDairyInfoForOutLookTask() As String
            Get
                Return ResourceManager.GetString("GetDairyInfoForOutLookTask", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetDatabaseVersion() As String
            Get
                Return ResourceManager.GetString("GetDatabaseVersion", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetDefaultFeeEarnerBreakdown() As String
            Get
                Return ResourceManager.GetString("GetDefaultFeeEarnerBreakdown", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetDiaryAttachmentForCopy() As String
            Get
                Return ResourceManager.GetString("GetDiaryAttachmentForCopy", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetDocumentCode() As String
            Get
                Return ResourceManager.GetString("GetDocumentCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetDocumentPath() As String
            Get
                Return ResourceManager.GetString("GetDocumentPath", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetDraftBill() As String
            Get
                Return ResourceManager.GetString("GetDraftBill", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetExceptionInfo() As String
            Get
                Return ResourceManager.GetString("GetExceptionInfo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetFeeEarnerBreakdown() As String
            Get
                Return ResourceManager.GetString("GetFeeEarnerBreakdown", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetFileLocations() As String
            Get
                Return ResourceManager.GetString("GetFileLocations", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetGlobalOutlookSettings() As String
            Get
                Return ResourceManager.GetString("GetGlobalOutlookSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetHandlerActivations() As String
            Get
                Return ResourceManager.GetString("GetHandlerActivations", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetHandlerControlQueries() As String
            Get
                Return ResourceManager.GetString("GetHandlerControlQueries", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetHandlerControlSettings() As String
            Get
                Return ResourceManager.GetString("GetHandlerControlSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetHandlerControlViews() As String
            Get
                Return ResourceManager.GetString("GetHandlerControlViews", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetHandlerNETLogon() As String
            Get
                Return ResourceManager.GetString("GetHandlerNETLogon", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GETHandlerRate() As String
            Get
                Return ResourceManager.GetString("GETHandlerRate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GETHandlersAndGroups() As String
            Get
                Return ResourceManager.GetString("GETHandlersAndGroups", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetHandlersList() As String
            Get
                Return ResourceManager.GetString("GetHandlersList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetHandlersLookupList() As String
            Get
                Return ResourceManager.GetString("GetHandlersLookupList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetHandlersResource() As String
            Get
                Return ResourceManager.GetString("GetHandlersResource", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetHandlersTeam() As String
            Get
                Return ResourceManager.GetString("GetHandlersTeam", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetImanageActive() As String
            Get
                Return ResourceManager.GetString("GetImanageActive", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetIndexingStatus() As String
            Get
                Return ResourceManager.GetString("GetIndexingStatus", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetEvlavelDocProperties() As String
            Get
                Return ResourceManager.GetString("GetEvlavelDocProperties", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetKHGroupControls() As String
            Get
                Return ResourceManager.GetString("GetKHGroupControls", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetKHHandlerGroupMembership() As String
            Get
                Return ResourceManager.GetString("GetKHHandlerGroupMembership", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetLastTrackReferenceNoForAction() As String
            Get
                Return ResourceManager.GetString("GetLastTrackReferenceNoForAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetLocalDTSearch() As String
            Get
                Return ResourceManager.GetString("GetLocalDTSearch", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetMatterDatailsForTimeDayBook() As String
            Get
                Return ResourceManager.GetString("GetMatterDatailsForTimeDayBook", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetMatterLedger() As String
            Get
                Return ResourceManager.GetString("GetMatterLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetMatters() As String
            Get
                Return ResourceManager.GetString("GetMatters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetModuleGroupsAndUsers() As String
            Get
                Return ResourceManager.GetString("GetModuleGroupsAndUsers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetMyDayBook() As String
            Get
                Return ResourceManager.GetString("GetMyDayBook", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetMyDayBookProgress() As String
            Get
                Return ResourceManager.GetString("GetMyDayBookProgress", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetNextAssignNoInDiaryDelegations() As String
            Get
                Return ResourceManager.GetString("GetNextAssignNoInDiaryDelegations", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetNextMatter() As String
            Get
                Return ResourceManager.GetString("GetNextMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetNextTrackReferenceInDiaryAttachments() As String
            Get
                Return ResourceManager.GetString("GetNextTrackReferenceInDiaryAttachments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetOrphanedHandlers() As String
            Get
                Return ResourceManager.GetString("GetOrphanedHandlers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetPhoneNotify() As String
            Get
                Return ResourceManager.GetString("GetPhoneNotify", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetPreviousMatter() As String
            Get
                Return ResourceManager.GetString("GetPreviousMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetSCWPFolder() As String
            Get
                Return ResourceManager.GetString("GetSCWPFolder", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetStatusCode() As String
            Get
                Return ResourceManager.GetString("GetStatusCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetTeamLookupList() As String
            Get
                Return ResourceManager.GetString("GetTeamLookupList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetTemplateActions() As String
            Get
                Return ResourceManager.GetString("GetTemplateActions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetTimeAdminCodes() As String
            Get
                Return ResourceManager.GetString("GetTimeAdminCodes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetTimeDayBookDetails() As String
            Get
                Return ResourceManager.GetString("GetTimeDayBookDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetTimeEntryDetails() As String
            Get
                Return ResourceManager.GetString("GetTimeEntryDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetUserGroupPermission() As String
            Get
                Return ResourceManager.GetString("GetUserGroupPermission", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetUserSettings() As String
            Get
                Return ResourceManager.GetString("GetUserSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property GetWriteOff() As String
            Get
                Return ResourceManager.GetString("GetWriteOff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandlerGetDefaultResource() As String
            Get
                Return ResourceManager.GetString("HandlerGetDefaultResource", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HandlerRequestedCheques() As String
            Get
                Return ResourceManager.GetString("HandlerRequestedCheques", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property HasClosed() As String
            Get
                Return ResourceManager.GetString("HasClosed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IECheckAvailabilityforViewName() As String
            Get
                Return ResourceManager.GetString("IECheckAvailabilityforViewName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IEImportView() As String
            Get
                Return ResourceManager.GetString("IEImportView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IEListControlViews() As String
            Get
                Return ResourceManager.GetString("IEListControlViews", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IMGetDocInfo() As String
            Get
                Return ResourceManager.GetString("IMGetDocInfo", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImportActionDocuments() As String
            Get
                Return ResourceManager.GetString("ImportActionDocuments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImportAddCasePlan() As String
            Get
                Return ResourceManager.GetString("ImportAddCasePlan", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImportAddTemplateActions() As String
            Get
                Return ResourceManager.GetString("ImportAddTemplateActions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImportCaseUDF() As String
            Get
                Return ResourceManager.GetString("ImportCaseUDF", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImportDiaryFromExcel() As String
            Get
                Return ResourceManager.GetString("ImportDiaryFromExcel", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ImportFollowupActions() As String
            Get
                Return ResourceManager.GetString("ImportFollowupActions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertAssociateAction() As String
            Get
                Return ResourceManager.GetString("InsertAssociateAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertCaseAssociateType() As String
            Get
                Return ResourceManager.GetString("InsertCaseAssociateType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertCaseContact() As String
            Get
                Return ResourceManager.GetString("InsertCaseContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertCaseContactForProfessional() As String
            Get
                Return ResourceManager.GetString("InsertCaseContactForProfessional", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertCaseType() As String
            Get
                Return ResourceManager.GetString("InsertCaseType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertChargeArragement() As String
            Get
                Return ResourceManager.GetString("InsertChargeArragement", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertChargeCode() As String
            Get
                Return ResourceManager.GetString("InsertChargeCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertCommands() As String
            Get
                Return ResourceManager.GetString("InsertCommands", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertCreditNoteValues() As String
            Get
                Return ResourceManager.GetString("InsertCreditNoteValues", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertDependentAction() As String
            Get
                Return ResourceManager.GetString("InsertDependentAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertDependentActions() As String
            Get
                Return ResourceManager.GetString("InsertDependentActions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertDocumentAssistValue() As String
            Get
                Return ResourceManager.GetString("InsertDocumentAssistValue", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertDocumentClass() As String
            Get
                Return ResourceManager.GetString("InsertDocumentClass", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertDocuments() As String
            Get
                Return ResourceManager.GetString("InsertDocuments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertDocumentsFromCSV() As String
            Get
                Return ResourceManager.GetString("InsertDocumentsFromCSV", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertFileTypes() As String
            Get
                Return ResourceManager.GetString("InsertFileTypes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertFollowupActions() As String
            Get
                Return ResourceManager.GetString("InsertFollowupActions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertOfficers() As String
            Get
                Return ResourceManager.GetString("InsertOfficers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertPostTime() As String
            Get
                Return ResourceManager.GetString("InsertPostTime", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertUndertakings() As String
            Get
                Return ResourceManager.GetString("InsertUndertakings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InsertWorkFlowEmail() As String
            Get
                Return ResourceManager.GetString("InsertWorkFlowEmail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property InserUDFList() As String
            Get
                Return ResourceManager.GetString("InserUDFList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property IsSAM4() As String
            Get
                Return ResourceManager.GetString("IsSAM4", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LinkMatterInsert() As String
            Get
                Return ResourceManager.GetString("LinkMatterInsert", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LinkMatterUpdate() As String
            Get
                Return ResourceManager.GetString("LinkMatterUpdate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListAllBriefTemplates() As String
            Get
                Return ResourceManager.GetString("ListAllBriefTemplates", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListAllVATCodes() As String
            Get
                Return ResourceManager.GetString("ListAllVATCodes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListBillNarratives() As String
            Get
                Return ResourceManager.GetString("ListBillNarratives", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListDocumentClasses() As String
            Get
                Return ResourceManager.GetString("ListDocumentClasses", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListDTIndices() As String
            Get
                Return ResourceManager.GetString("ListDTIndices", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListHandlerPrivileges() As String
            Get
                Return ResourceManager.GetString("ListHandlerPrivileges", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListNarratives() As String
            Get
                Return ResourceManager.GetString("ListNarratives", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListSecurityNetGroups() As String
            Get
                Return ResourceManager.GetString("ListSecurityNetGroups", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ListSuppliers() As String
            Get
                Return ResourceManager.GetString("ListSuppliers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LoadCompositeMatters() As String
            Get
                Return ResourceManager.GetString("LoadCompositeMatters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LoadControlMaster() As String
            Get
                Return ResourceManager.GetString("LoadControlMaster", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LogDesktopMessage() As String
            Get
                Return ResourceManager.GetString("LogDesktopMessage", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property LoggingUserActions() As String
            Get
                Return ResourceManager.GetString("LoggingUserActions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainCheckChargeType() As String
            Get
                Return ResourceManager.GetString("MaintainCheckChargeType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainCheckMaster() As String
            Get
                Return ResourceManager.GetString("MaintainCheckMaster", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainDeleteMaster() As String
            Get
                Return ResourceManager.GetString("MaintainDeleteMaster", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainGetMasterDetails() As String
            Get
                Return ResourceManager.GetString("MaintainGetMasterDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainInsertBranch() As String
            Get
                Return ResourceManager.GetString("MaintainInsertBranch", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainInsertContactCategory() As String
            Get
                Return ResourceManager.GetString("MaintainInsertContactCategory", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainInsertFileColour() As String
            Get
                Return ResourceManager.GetString("MaintainInsertFileColour", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainInsertMaster() As String
            Get
                Return ResourceManager.GetString("MaintainInsertMaster", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainLoadMaster() As String
            Get
                Return ResourceManager.GetString("MaintainLoadMaster", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainSpDeleteChargeType() As String
            Get
                Return ResourceManager.GetString("MaintainSpDeleteChargeType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainSpInsertHandlerBudget() As String
            Get
                Return ResourceManager.GetString("MaintainSpInsertHandlerBudget", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MaintainSpLoadHandlerDrop() As String
            Get
                Return ResourceManager.GetString("MaintainSpLoadHandlerDrop", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATCreateZeroMatterForAllContacts() As String
            Get
                Return ResourceManager.GetString("MATCreateZeroMatterForAllContacts", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATDeleteCaseAssociateContact() As String
            Get
                Return ResourceManager.GetString("MATDeleteCaseAssociateContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATDeleteMatterChargeOutRateIndicator() As String
            Get
                Return ResourceManager.GetString("MATDeleteMatterChargeOutRateIndicator", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATFetchCasePlanbyMatterCode() As String
            Get
                Return ResourceManager.GetString("MATFetchCasePlanbyMatterCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATFetchDataMatterPageLoad() As String
            Get
                Return ResourceManager.GetString("MATFetchDataMatterPageLoad", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATFetchMatterChargeOutRates() As String
            Get
                Return ResourceManager.GetString("MATFetchMatterChargeOutRates", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATFetchMatterDetailsbyMatterCode() As String
            Get
                Return ResourceManager.GetString("MATFetchMatterDetailsbyMatterCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATFetchMatterTransactions() As String
            Get
                Return ResourceManager.GetString("MATFetchMatterTransactions", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATFetchOldChargeRates() As String
            Get
                Return ResourceManager.GetString("MATFetchOldChargeRates", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATFetchTrasanctionType() As String
            Get
                Return ResourceManager.GetString("MATFetchTrasanctionType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATFetchUserVariables() As String
            Get
                Return ResourceManager.GetString("MATFetchUserVariables", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATInsertCaseUDF() As String
            Get
                Return ResourceManager.GetString("MATInsertCaseUDF", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATInsertTransaction() As String
            Get
                Return ResourceManager.GetString("MATInsertTransaction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATSetClientToApprovedForMoneyLaundering() As String
            Get
                Return ResourceManager.GetString("MATSetClientToApprovedForMoneyLaundering", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MatterPopup() As String
            Get
                Return ResourceManager.GetString("MatterPopup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATUpdateTransaction() As String
            Get
                Return ResourceManager.GetString("MATUpdateTransaction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MATUpdateWorkActionType() As String
            Get
                Return ResourceManager.GetString("MATUpdateWorkActionType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ModuleGroupGetDetails() As String
            Get
                Return ResourceManager.GetString("ModuleGroupGetDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveAction() As String
            Get
                Return ResourceManager.GetString("MoveAction", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveActionAttachment() As String
            Get
                Return ResourceManager.GetString("MoveActionAttachment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveBriefDocuments() As String
            Get
                Return ResourceManager.GetString("MoveBriefDocuments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveBriefDocumentWithinSection() As String
            Get
                Return ResourceManager.GetString("MoveBriefDocumentWithinSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveBriefSectionBottom() As String
            Get
                Return ResourceManager.GetString("MoveBriefSectionBottom", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveBriefSectionDown() As String
            Get
                Return ResourceManager.GetString("MoveBriefSectionDown", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveBriefSectionTop() As String
            Get
                Return ResourceManager.GetString("MoveBriefSectionTop", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveBriefSectionUp() As String
            Get
                Return ResourceManager.GetString("MoveBriefSectionUp", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveCaseLoadData() As String
            Get
                Return ResourceManager.GetString("MoveCaseLoadData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MoveToNewCase() As String
            Get
                Return ResourceManager.GetString("MoveToNewCase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MyContactFetchContactList() As String
            Get
                Return ResourceManager.GetString("MyContactFetchContactList", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property MyContactFetchMatters() As String
            Get
                Return ResourceManager.GetString("MyContactFetchMatters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsDelete() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsDeleteAll() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsDeleteAll", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsFetchDocumentGrid() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsFetchDocumentGrid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsFetchEditDialog() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsFetchEditDialog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsFetchListOnly() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsFetchListOnly", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsFetchMainGrid() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsFetchMainGrid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsInsert() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsInsert", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsInsertDocument() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsInsertDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsloadCmb() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsloadCmb", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherCaseDetailsUpdate() As String
            Get
                Return ResourceManager.GetString("OtherCaseDetailsUpdate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OtherTypeDescription() As String
            Get
                Return ResourceManager.GetString("OtherTypeDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OutlayCodes() As String
            Get
                Return ResourceManager.GetString("OutlayCodes", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property OutstandingInvoices() As String
            Get
                Return ResourceManager.GetString("OutstandingInvoices", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property PostWriteOff() As String
            Get
                Return ResourceManager.GetString("PostWriteOff", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RebuildIndex() As String
            Get
                Return ResourceManager.GetString("RebuildIndex", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RecalculateDraftBillTotals() As String
            Get
                Return ResourceManager.GetString("RecalculateDraftBillTotals", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReclassifyDocManagerDoc() As String
            Get
                Return ResourceManager.GetString("ReclassifyDocManagerDoc", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReleaseChequeRequest() As String
            Get
                Return ResourceManager.GetString("ReleaseChequeRequest", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReleaseDraftBill() As String
            Get
                Return ResourceManager.GetString("ReleaseDraftBill", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RemoveMatterLedgerComment() As String
            Get
                Return ResourceManager.GetString("RemoveMatterLedgerComment", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RenameBriefSection() As String
            Get
                Return ResourceManager.GetString("RenameBriefSection", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReorderAllBriefDocuments() As String
            Get
                Return ResourceManager.GetString("ReorderAllBriefDocuments", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReorderDraftBillLines() As String
            Get
                Return ResourceManager.GetString("ReorderDraftBillLines", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReplaceFeeEarnerBreakdown() As String
            Get
                Return ResourceManager.GetString("ReplaceFeeEarnerBreakdown", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReportGetReportFilePath() As String
            Get
                Return ResourceManager.GetString("ReportGetReportFilePath", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ReportGetSettings() As String
            Get
                Return ResourceManager.GetString("ReportGetSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RevertDocVersion() As String
            Get
                Return ResourceManager.GetString("RevertDocVersion", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RLDeleteReserveLedger() As String
            Get
                Return ResourceManager.GetString("RLDeleteReserveLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RLFetchAllReserveLedger() As String
            Get
                Return ResourceManager.GetString("RLFetchAllReserveLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RLFetchReserveLedger() As String
            Get
                Return ResourceManager.GetString("RLFetchReserveLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property RLInsertReserveLedger() As String
            Get
                Return ResourceManager.GetString("RLInsertReserveLedger", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SaveBriefTemplate() As String
            Get
                Return ResourceManager.GetString("SaveBriefTemplate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SaveControlMaster() As String
            Get
                Return ResourceManager.GetString("SaveControlMaster", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SaveControlQuery() As String
            Get
                Return ResourceManager.GetString("SaveControlQuery", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SaveControlView() As String
            Get
                Return ResourceManager.GetString("SaveControlView", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SaveHandlerControlSettings() As String
            Get
                Return ResourceManager.GetString("SaveHandlerControlSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ScheduleDestroyMatters() As String
            Get
                Return ResourceManager.GetString("ScheduleDestroyMatters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SelectContacts() As String
            Get
                Return ResourceManager.GetString("SelectContacts", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetChequeRequest() As String
            Get
                Return ResourceManager.GetString("SetChequeRequest", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property setCompositeBilling() As String
            Get
                Return ResourceManager.GetString("setCompositeBilling", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property setCompositeBillingForAllMatters() As String
            Get
                Return ResourceManager.GetString("setCompositeBillingForAllMatters", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetCurrentMatter() As String
            Get
                Return ResourceManager.GetString("SetCurrentMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetDraftBillDetail() As String
            Get
                Return ResourceManager.GetString("SetDraftBillDetail", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetFormFriendlyName() As String
            Get
                Return ResourceManager.GetString("SetFormFriendlyName", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetGlobalOutlookSettings() As String
            Get
                Return ResourceManager.GetString("SetGlobalOutlookSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetHandlerPrivileges() As String
            Get
                Return ResourceManager.GetString("SetHandlerPrivileges", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetReindexingFlag() As String
            Get
                Return ResourceManager.GetString("SetReindexingFlag", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetReportPermission() As String
            Get
                Return ResourceManager.GetString("SetReportPermission", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetSettings() As String
            Get
                Return ResourceManager.GetString("SetSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetUserReportPermission() As String
            Get
                Return ResourceManager.GetString("SetUserReportPermission", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SetUserSettings() As String
            Get
                Return ResourceManager.GetString("SetUserSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ShowCommentInAlarm() As String
            Get
                Return ResourceManager.GetString("ShowCommentInAlarm", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SPChangeMatterPrivilegeGroup() As String
            Get
                Return ResourceManager.GetString("SPChangeMatterPrivilegeGroup", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SPGetMatterColumns() As String
            Get
                Return ResourceManager.GetString("SPGetMatterColumns", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SPGetMatterPrivilegeGroups() As String
            Get
                Return ResourceManager.GetString("SPGetMatterPrivilegeGroups", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StoreIMTrackRef() As String
            Get
                Return ResourceManager.GetString("StoreIMTrackRef", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomFetchClientProfilebyMatterCode() As String
            Get
                Return ResourceManager.GetString("StrongRoomFetchClientProfilebyMatterCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomFetchDiaryDetails() As String
            Get
                Return ResourceManager.GetString("StrongRoomFetchDiaryDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomFetchFileForEdit() As String
            Get
                Return ResourceManager.GetString("StrongRoomFetchFileForEdit", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property STRONGROOMFetchItem() As String
            Get
                Return ResourceManager.GetString("STRONGROOMFetchItem", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomFetchLocation() As String
            Get
                Return ResourceManager.GetString("StrongRoomFetchLocation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomFetchPageLoad() As String
            Get
                Return ResourceManager.GetString("StrongRoomFetchPageLoad", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomFileItemCodeAvailability() As String
            Get
                Return ResourceManager.GetString("StrongRoomFileItemCodeAvailability", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomGenerateItemCode() As String
            Get
                Return ResourceManager.GetString("StrongRoomGenerateItemCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomInsertDiary() As String
            Get
                Return ResourceManager.GetString("StrongRoomInsertDiary", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomInsertFileInformation() As String
            Get
                Return ResourceManager.GetString("StrongRoomInsertFileInformation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomReplaceFile() As String
            Get
                Return ResourceManager.GetString("StrongRoomReplaceFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property StrongRoomWithdrawFile() As String
            Get
                Return ResourceManager.GetString("StrongRoomWithdrawFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SYSCONFetchCategoryByCategoryType() As String
            Get
                Return ResourceManager.GetString("SYSCONFetchCategoryByCategoryType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SYSCONFetchConfigurationPageLoad() As String
            Get
                Return ResourceManager.GetString("SYSCONFetchConfigurationPageLoad", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SYSFetchSystemLog() As String
            Get
                Return ResourceManager.GetString("SYSFetchSystemLog", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SystemFieldsDelete() As String
            Get
                Return ResourceManager.GetString("SystemFieldsDelete", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SystemFieldsFetch() As String
            Get
                Return ResourceManager.GetString("SystemFieldsFetch", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SystemFieldsFetchGrid() As String
            Get
                Return ResourceManager.GetString("SystemFieldsFetchGrid", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SystemFileDeleteDocument() As String
            Get
                Return ResourceManager.GetString("SystemFileDeleteDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SystemFileInsertDocument() As String
            Get
                Return ResourceManager.GetString("SystemFileInsertDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property SystemFileUpdateCaseFlow() As String
            Get
                Return ResourceManager.GetString("SystemFileUpdateCaseFlow", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TaskAddFlag() As String
            Get
                Return ResourceManager.GetString("TaskAddFlag", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TaskCopyDetails() As String
            Get
                Return ResourceManager.GetString("TaskCopyDetails", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TaskGetDictationFile() As String
            Get
                Return ResourceManager.GetString("TaskGetDictationFile", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TaskGetNextActionCode() As String
            Get
                Return ResourceManager.GetString("TaskGetNextActionCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TaskGetTeamCode() As String
            Get
                Return ResourceManager.GetString("TaskGetTeamCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TaskPushDate() As String
            Get
                Return ResourceManager.GetString("TaskPushDate", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TaskUpdateFlagDescription() As String
            Get
                Return ResourceManager.GetString("TaskUpdateFlagDescription", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TimeChargeBalances() As String
            Get
                Return ResourceManager.GetString("TimeChargeBalances", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property TLFetchTimeEntry() As String
            Get
                Return ResourceManager.GetString("TLFetchTimeEntry", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ToggleBriefLock() As String
            Get
                Return ResourceManager.GetString("ToggleBriefLock", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ToggleBriefSectionType() As String
            Get
                Return ResourceManager.GetString("ToggleBriefSectionType", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ToggleMatterOpenClosed() As String
            Get
                Return ResourceManager.GetString("ToggleMatterOpenClosed", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateApproveMoneyLaundering() As String
            Get
                Return ResourceManager.GetString("UpdateApproveMoneyLaundering", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateBriefDocument() As String
            Get
                Return ResourceManager.GetString("UpdateBriefDocument", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateBriefSettings() As String
            Get
                Return ResourceManager.GetString("UpdateBriefSettings", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateDocumentAssistIE() As String
            Get
                Return ResourceManager.GetString("UpdateDocumentAssistIE", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateEstimateGiven() As String
            Get
                Return ResourceManager.GetString("UpdateEstimateGiven", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateImportsequence() As String
            Get
                Return ResourceManager.GetString("UpdateImportsequence", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateKHGroupControl() As String
            Get
                Return ResourceManager.GetString("UpdateKHGroupControl", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateKHHandlerGroupMembership() As String
            Get
                Return ResourceManager.GetString("UpdateKHHandlerGroupMembership", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateOfficers() As String
            Get
                Return ResourceManager.GetString("UpdateOfficers", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateTimeDayBook() As String
            Get
                Return ResourceManager.GetString("UpdateTimeDayBook", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateTimeDayBookMatter() As String
            Get
                Return ResourceManager.GetString("UpdateTimeDayBookMatter", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property UpdateValidLicenseInformation() As String
            Get
                Return ResourceManager.GetString("UpdateValidLicenseInformation", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValidateEnteredActionCode() As String
            Get
                Return ResourceManager.GetString("ValidateEnteredActionCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValidateEnteredCase() As String
            Get
                Return ResourceManager.GetString("ValidateEnteredCase", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property ValidateImportData() As String
            Get
                Return ResourceManager.GetString("ValidateImportData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WizFetchContactCode() As String
            Get
                Return ResourceManager.GetString("WizFetchContactCode", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WizFetchMatterWizardData() As String
            Get
                Return ResourceManager.GetString("WizFetchMatterWizardData", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WizInsertNewContact() As String
            Get
                Return ResourceManager.GetString("WizInsertNewContact", resourceCulture)
            End Get
        End Property
        
        Friend Shared ReadOnly Property WizUDFActions() As String
            Get
                Return ResourceManager.GetString("WizUDFActions", resourceCulture)
            End Get
        End Property
    End Class
End Namespace
