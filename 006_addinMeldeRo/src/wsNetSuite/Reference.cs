#pragma warning disable 1591

namespace addinMeldeRo.wsNetSuite {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JobSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TransactionSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(OpportunitySearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(OpportunitySearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SiteCategorySearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SiteCategorySearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PhoneCallSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PhoneCallSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TaskSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TaskSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CalendarEventSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CalendarEventSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(EmployeeSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(EmployeeSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GroupMemberSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TimeBillSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TimeBillSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CustomRecordSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CustomRecordSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CustomRecordSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(IssueSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(IssueSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TopicSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TopicSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SolutionSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TopicSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SolutionSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SupportCaseSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TimeBillSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SupportCaseSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(MessageSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(MessageSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(NoteSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SolutionSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(IssueSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(NoteSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(FolderSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(FolderSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(FolderSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(FileSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(FileSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PromotionCodeSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PromotionCodeSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CampaignSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PromotionCodeSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CampaignSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JobSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(JobSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(EntityGroupSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(EntitySearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(EntityGroupSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(EntityGroupSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(VendorSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(VendorSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PartnerSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PartnerSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CustomerSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SiteCategorySearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(EmployeeSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CustomerSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ContactSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TaskSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PartnerSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(OpportunitySearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(MessageSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TransactionSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(FileSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CalendarEventSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SupportCaseSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CampaignSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(PhoneCallSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ContactSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ContactSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GiftCertificateSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GiftCertificateSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(GiftCertificateSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SubsidiarySearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SubsidiarySearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(SubsidiarySearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(BinSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(BinSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(BinSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ItemSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(NoteSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(TransactionSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(CustomerSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(VendorSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ItemSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ItemSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(LocationSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(LocationSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(LocationSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ClassificationSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ClassificationSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(ClassificationSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DepartmentSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DepartmentSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(DepartmentSearch))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(AccountSearchAdvanced))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(AccountSearchBasic))]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(AccountSearch))]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:core_2008_2.platform.webservices.netsuite.com")]
    public abstract class SearchRecord {
    }
}

namespace addinMeldeRo.wsNetSuite {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:sales_2008_2.transactions.webservices.netsuite.com")]
    public class TransactionSearchAdvanced : SearchRecord {
        
        private TransactionSearch criteriaField;
        
        private TransactionSearchRow columnsField;
        private string savedSearchIdField;
        private string savedSearchScriptIdField;
        
        public TransactionSearch criteria {
            get {
                return this.criteriaField;
            }
            set {
                this.criteriaField = value;
            }
        }
        
        public TransactionSearchRow columns {
            get {
                return this.columnsField;
            }
            set {
                this.columnsField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string savedSearchId {
            get {
                return this.savedSearchIdField;
            }
            set {
                this.savedSearchIdField = value;
            }
        }
        
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string savedSearchScriptId {
            get {
                return this.savedSearchScriptIdField;
            }
            set {
                this.savedSearchScriptIdField = value;
            }
        }
    }
}

namespace addinMeldeRo.wsNetSuite {
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="urn:sales_2008_2.transactions.webservices.netsuite.com")]
    public class TransactionSearch : SearchRecord {
        
        private TransactionSearchBasic basicField;
        
        private AccountSearchBasic accountJoinField;
        
        private TransactionSearchBasic appliedToTransactionJoinField;
        
        private TransactionSearchBasic applyingTransactionJoinField;
        
        private TransactionSearchBasic billingTransactionJoinField;
        
        private PhoneCallSearchBasic callJoinField;
        
        private ClassificationSearchBasic classJoinField;
        
        private ContactSearchBasic contactPrimaryJoinField;
        
        private TransactionSearchBasic createdFromJoinField;
        
        private CustomerSearchBasic customerJoinField;
        
        private DepartmentSearchBasic departmentJoinField;
        
        private EmployeeSearchBasic employeeJoinField;
        
        private CalendarEventSearchBasic eventJoinField;
        
        private FileSearchBasic fileJoinField;
        
        private TransactionSearchBasic fulfillingTransactionJoinField;
        
        private ItemSearchBasic itemJoinField;
        
        private JobSearchBasic jobJoinField;
        
        private CampaignSearchBasic leadSourceJoinField;
        
        private LocationSearchBasic locationJoinField;
        
        private MessageSearchBasic messagesJoinField;
        
        private OpportunitySearchBasic opportunityJoinField;
        
        private TransactionSearchBasic payingTransactionJoinField;
        
        private TransactionSearchBasic purchaseOrderJoinField;
        
        private EmployeeSearchBasic salesRepJoinField;
        
        private SubsidiarySearchBasic subsidiaryJoinField;
        
        private TaskSearchBasic taskJoinField;
        
        private NoteSearchBasic userNotesJoinField;
        
        private VendorSearchBasic vendorJoinField;
        
        public TransactionSearchBasic basic {
            get {
                return this.basicField;
            }
            set {
                this.basicField = value;
            }
        }
        
        public AccountSearchBasic accountJoin {
            get {
                return this.accountJoinField;
            }
            set {
                this.accountJoinField = value;
            }
        }
        
        public TransactionSearchBasic appliedToTransactionJoin {
            get {
                return this.appliedToTransactionJoinField;
            }
            set {
                this.appliedToTransactionJoinField = value;
            }
        }
        
        public TransactionSearchBasic applyingTransactionJoin {
            get {
                return this.applyingTransactionJoinField;
            }
            set {
                this.applyingTransactionJoinField = value;
            }
        }
        
        public TransactionSearchBasic billingTransactionJoin {
            get {
                return this.billingTransactionJoinField;
            }
            set {
                this.billingTransactionJoinField = value;
            }
        }
        
        public PhoneCallSearchBasic callJoin {
            get {
                return this.callJoinField;
            }
            set {
                this.callJoinField = value;
            }
        }
        
        public ClassificationSearchBasic classJoin {
            get {
                return this.classJoinField;
            }
            set {
                this.classJoinField = value;
            }
        }
        
        public ContactSearchBasic contactPrimaryJoin {
            get {
                return this.contactPrimaryJoinField;
            }
            set {
                this.contactPrimaryJoinField = value;
            }
        }
        public TransactionSearchBasic createdFromJoin {
            get {
                return this.createdFromJoinField;
            }
            set {
                this.createdFromJoinField = value;
            }
        }
        
        public CustomerSearchBasic customerJoin {
            get {
                return this.customerJoinField;
            }
            set {
                this.customerJoinField = value;
            }
        }
        
        public DepartmentSearchBasic departmentJoin {
            get {
                return this.departmentJoinField;
            }
            set {
                this.departmentJoinField = value;
            }
        }
        
        public EmployeeSearchBasic employeeJoin {
            get {
                return this.employeeJoinField;
            }
            set {
                this.employeeJoinField = value;
            }
        }
        
        public CalendarEventSearchBasic eventJoin {
            get {
                return this.eventJoinField;
            }
            set {
                this.eventJoinField = value;
            }
        }
        
        public FileSearchBasic fileJoin {
            get {
                return this.fileJoinField;
            }
            set {
                this.fileJoinField = value;
            }
        }
        
        public TransactionSearchBasic fulfillingTransactionJoin {
            get {
                return this.fulfillingTransactionJoinField;
            }
            set {
                this.fulfillingTransactionJoinField = value;
            }
        }
        
        public ItemSearchBasic itemJoin {
            get {
                return this.itemJoinField;
            }
            set {
                this.itemJoinField = value;
            }
        }
        
        public JobSearchBasic jobJoin {
            get {
                return this.jobJoinField;
            }
            set {
                this.jobJoinField = value;
            }
        }
        
        public CampaignSearchBasic leadSourceJoin {
            get {
                return this.leadSourceJoinField;
            }
            set {
                this.leadSourceJoinField = value;
            }
        }
        
        public LocationSearchBasic locationJoin {
            get {
                return this.locationJoinField;
            }
            set {
                this.locationJoinField = value;
            }
        }
        
        public MessageSearchBasic messagesJoin {
            get {
                return this.messagesJoinField;
            }
            set {
                this.messagesJoinField = value;
            }
        }
        
        public OpportunitySearchBasic opportunityJoin {
            get {
                return this.opportunityJoinField;
            }
            set {
                this.opportunityJoinField = value;
            }
        }
        
        public TransactionSearchBasic payingTransactionJoin {
            get {
                return this.payingTransactionJoinField;
            }
            set {
                this.payingTransactionJoinField = value;
            }
        }
        
        public TransactionSearchBasic purchaseOrderJoin {
            get {
                return this.purchaseOrderJoinField;
            }
            set {
                this.purchaseOrderJoinField = value;
            }
        }
        
        public EmployeeSearchBasic salesRepJoin {
            get {
                return this.salesRepJoinField;
            }
            set {
                this.salesRepJoinField = value;
            }
        }
        
        public SubsidiarySearchBasic subsidiaryJoin {
            get {
                return this.subsidiaryJoinField;
            }
            set {
                this.subsidiaryJoinField = value;
            }
        }
        
        public TaskSearchBasic taskJoin {
            get {
                return this.taskJoinField;
            }
            set {
                this.taskJoinField = value;
            }
        }
        
        public NoteSearchBasic userNotesJoin {
            get {
                return this.userNotesJoinField;
            }
            set {
                this.userNotesJoinField = value;
            }
        }
        
        public VendorSearchBasic vendorJoin {
            get {
                return this.vendorJoinField;
            }
            set {
                this.vendorJoinField = value;
            }
        }
    }
}

#pragma warning restore 1591
