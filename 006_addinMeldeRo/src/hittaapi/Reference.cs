namespace addinMeldeRo.hittaapi {
    using System.Xml.Serialization;
    using System;
    
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://api.teleadress.se/")]
    public partial class @record {
        
        private string vkiidField;
        
        private string vkidField;
        
        private string firstNameField;
        
        private string middleNameField;
        
        private string lastNameField;
        
        private string genderField;
        
        private string sSNoField;
        
        private string titleField;
        
        private string coNameField;
        
        private string streetNameField;
        
        private string streetNumberField;
        
        private string streetSuffixField;
        
        private string textBeforeLocalityField;
        
        private string zipCodeField;
        
        private string localityField;
        
        private string countyCodeField;
        
        private string communityCodeField;
        
        private string parishCodeField;
        
        private string xCoordField;
        
        private string yCoordField;
        
        private string maxDiffField;
        
        private string countyNameField;
        
        private string communityNameField;
        
        private string parishNameField;
        
        private string telephonesField;
        
        private string telephoneTextsField;
        
        private string mobilesField;
        
        private string mobileTextsField;
        
        private string mobileUsageField;
        
        private string internetField;
        
        private string teleRestrictionField;
        
        private string mailRestrictionField;
        
        private string birthDateField;
        
        private string adRestrictionField;
        
        private string fb_FirstNameField;
        
        private string fb_GivenNameField;
        
        private string fb_MiddleNameField;
        
        private string fb_LastNameField;
        
        private string fb_CoNameField;
        
        private string fb_StreetNameField;
        
        private string fb_StreetNumberField;
        
        private string fb_StreetSuffixField;
        
        private string fb_ZipCodeField;
        
        private string fb_LocalityField;
        
        private string fb_CountyCodeField;
        
        private string fb_CommunityCodeField;
        
        private string fb_ParishCodeField;
        
        private string fb_XCoordField;
        
        private string fb_YCoordField;
        
        private string fb_MaxDiffField;
        
        private string fb_CountyNameField;
        
        private string fb_CommunityNameField;
        
        private string fb_ParishNameField;
        
        private string fb_MailRestrictionField;
        
        private int ratingField;
        
        private int hit_noField;
        
        private int numField;
        
        private int target_typeField;

        /// <remarks/>
        public string Vkiid {
            get {
                return this.vkiidField;
            }
            set {
                this.vkiidField = value;
            }
        }
        
        /// <remarks/>
        public string Vkid {
            get {
                return this.vkidField;
            }
            set {
                this.vkidField = value;
            }
        }
        
        /// <remarks/>
        public string FirstName {
            get {
                return this.firstNameField;
            }
            set {
                this.firstNameField = value;
            }
        }
        
        /// <remarks/>
        public string MiddleName {
            get {
                return this.middleNameField;
            }
            set {
                this.middleNameField = value;
            }
        }
        
        /// <remarks/>
        public string LastName {
            get {
                return this.lastNameField;
            }
            set {
                this.lastNameField = value;
            }
        }
        
        /// <remarks/>
        public string Gender {
            get {
                return this.genderField;
            }
            set {
                this.genderField = value;
            }
        }
        
        /// <remarks/>
        public string SSNo {
            get {
                return this.sSNoField;
            }
            set {
                this.sSNoField = value;
            }
        }
        
        /// <remarks/>
        public string Title {
            get {
                return this.titleField;
            }
            set {
                this.titleField = value;
            }
        }
        
        /// <remarks/>
        public string CoName {
            get {
                return this.coNameField;
            }
            set {
                this.coNameField = value;
            }
        }
        
        /// <remarks/>
        public string StreetName {
            get {
                return this.streetNameField;
            }
            set {
                this.streetNameField = value;
            }
        }
        
        /// <remarks/>
        public string StreetNumber {
            get {
                return this.streetNumberField;
            }
            set {
                this.streetNumberField = value;
            }
        }
        
        /// <remarks/>
        public string StreetSuffix {
            get {
                return this.streetSuffixField;
            }
            set {
                this.streetSuffixField = value;
            }
        }
        
        /// <remarks/>
        public string TextBeforeLocality {
            get {
                return this.textBeforeLocalityField;
            }
            set {
                this.textBeforeLocalityField = value;
            }
        }
        
        /// <remarks/>
        public string ZipCode {
            get {
                return this.zipCodeField;
            }
            set {
                this.zipCodeField = value;
            }
        }
        
        /// <remarks/>
        public string Locality {
            get {
                return this.localityField;
            }
            set {
                this.localityField = value;
            }
        }
        
        /// <remarks/>
        public string CountyCode {
            get {
                return this.countyCodeField;
            }
            set {
                this.countyCodeField = value;
            }
        }
        
        /// <remarks/>
        public string CommunityCode {
            get {
                return this.communityCodeField;
            }
            set {
                this.communityCodeField = value;
            }
        }
        
        /// <remarks/>
        public string ParishCode {
            get {
                return this.parishCodeField;
            }
            set {
                this.parishCodeField = value;
            }
        }
        
        /// <remarks/>
        public string XCoord {
            get {
                return this.xCoordField;
            }
            set {
                this.xCoordField = value;
            }
        }
        
        /// <remarks/>
        public string YCoord {
            get {
                return this.yCoordField;
            }
            set {
                this.yCoordField = value;
            }
        }
        
        /// <remarks/>
        public string MaxDiff {
            get {
                return this.maxDiffField;
            }
            set {
                this.maxDiffField = value;
            }
        }
        
        /// <remarks/>
        public string CountyName {
            get {
                return this.countyNameField;
            }
            set {
                this.countyNameField = value;
            }
        }
        
        /// <remarks/>
        public string CommunityName {
            get {
                return this.communityNameField;
            }
            set {
                this.communityNameField = value;
            }
        }
        
        /// <remarks/>
        public string ParishName {
            get {
                return this.parishNameField;
            }
            set {
                this.parishNameField = value;
            }
        }
        
        /// <remarks/>
        public string Telephones {
            get {
                return this.telephonesField;
            }
            set {
                this.telephonesField = value;
            }
        }
        
        /// <remarks/>
        public string TelephoneTexts {
            get {
                return this.telephoneTextsField;
            }
            set {
                this.telephoneTextsField = value;
            }
        }
        
        /// <remarks/>
        public string Mobiles {
            get {
                return this.mobilesField;
            }
            set {
                this.mobilesField = value;
            }
        }
        
        /// <remarks/>
        public string MobileTexts {
            get {
                return this.mobileTextsField;
            }
            set {
                this.mobileTextsField = value;
            }
        }
        
        /// <remarks/>
        public string MobileUsage {
            get {
                return this.mobileUsageField;
            }
            set {
                this.mobileUsageField = value;
            }
        }
        
        /// <remarks/>
        public string Internet {
            get {
                return this.internetField;
            }
            set {
                this.internetField = value;
            }
        }
        
        /// <remarks/>
        public string TeleRestriction {
            get {
                return this.teleRestrictionField;
            }
            set {
                this.teleRestrictionField = value;
            }
        }
        
        /// <remarks/>
        public string MailRestriction {
            get {
                return this.mailRestrictionField;
            }
            set {
                this.mailRestrictionField = value;
            }
        }
        
        /// <remarks/>
        public string BirthDate {
            get {
                return this.birthDateField;
            }
            set {
                this.birthDateField = value;
            }
        }
        
        /// <remarks/>
        public string AdRestriction {
            get {
                return this.adRestrictionField;
            }
            set {
                this.adRestrictionField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_FirstName {
            get {
                return this.fb_FirstNameField;
            }
            set {
                this.fb_FirstNameField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_GivenName {
            get {
                return this.fb_GivenNameField;
            }
            set {
                this.fb_GivenNameField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_MiddleName {
            get {
                return this.fb_MiddleNameField;
            }
            set {
                this.fb_MiddleNameField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_LastName {
            get {
                return this.fb_LastNameField;
            }
            set {
                this.fb_LastNameField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_CoName {
            get {
                return this.fb_CoNameField;
            }
            set {
                this.fb_CoNameField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_StreetName {
            get {
                return this.fb_StreetNameField;
            }
            set {
                this.fb_StreetNameField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_StreetNumber {
            get {
                return this.fb_StreetNumberField;
            }
            set {
                this.fb_StreetNumberField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_StreetSuffix {
            get {
                return this.fb_StreetSuffixField;
            }
            set {
                this.fb_StreetSuffixField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_ZipCode {
            get {
                return this.fb_ZipCodeField;
            }
            set {
                this.fb_ZipCodeField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_Locality {
            get {
                return this.fb_LocalityField;
            }
            set {
                this.fb_LocalityField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_CountyCode {
            get {
                return this.fb_CountyCodeField;
            }
            set {
                this.fb_CountyCodeField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_CommunityCode {
            get {
                return this.fb_CommunityCodeField;
            }
            set {
                this.fb_CommunityCodeField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_ParishCode {
            get {
                return this.fb_ParishCodeField;
            }
            set {
                this.fb_ParishCodeField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_XCoord {
            get {
                return this.fb_XCoordField;
            }
            set {
                this.fb_XCoordField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_YCoord {
            get {
                return this.fb_YCoordField;
            }
            set {
                this.fb_YCoordField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_MaxDiff {
            get {
                return this.fb_MaxDiffField;
            }
            set {
                this.fb_MaxDiffField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_CountyName {
            get {
                return this.fb_CountyNameField;
            }
            set {
                this.fb_CountyNameField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_CommunityName {
            get {
                return this.fb_CommunityNameField;
            }
            set {
                this.fb_CommunityNameField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_ParishName {
            get {
                return this.fb_ParishNameField;
            }
            set {
                this.fb_ParishNameField = value;
            }
        }
        
        /// <remarks/>
        public string Fb_MailRestriction {
            get {
                return this.fb_MailRestrictionField;
            }
            set {
                this.fb_MailRestrictionField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int rating {
            get {
                return this.ratingField;
            }
            set {
                this.ratingField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int hit_no {
            get {
                return this.hit_noField;
            }
            set {
                this.hit_noField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int num {
            get {
                return this.numField;
            }
            set {
                this.numField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int target_type {
            get {
                return this.target_typeField;
            }
            set {
                this.target_typeField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://api.teleadress.se/")]
    public partial class record_list {
        
        private @record[] recordField;
        
        private int start_posField;
        
        private int num_recordsField;
        
        private int target_typeField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("record")]
        public @record[] @record {
            get {
                return this.recordField;
            }
            set {
                this.recordField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int start_pos {
            get {
                return this.start_posField;
            }
            set {
                this.start_posField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int num_records {
            get {
                return this.num_recordsField;
            }
            set {
                this.num_recordsField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int target_type {
            get {
                return this.target_typeField;
            }
            set {
                this.target_typeField = value;
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://api.teleadress.se/")]
    public partial class api_result {
        
        private record_list[] record_listField;
        
        private string error_textField;
        
        private int count_privateField;
        
        private int count_companyField;
        
        private int rowcount_privateField;
        
        private int rowcount_companyField;
        
        private int rowcountField;
        
        private int response_timeField;
        
        private int error_codeField;
        
        /// <remarks/>
        [System.Xml.Serialization.XmlElementAttribute("record_list")]
        public record_list[] record_list {
            get {
                return this.record_listField;
            }
            set {
                this.record_listField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string error_text {
            get {
                return this.error_textField;
            }
            set {
                this.error_textField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int count_private {
            get {
                return this.count_privateField;
            }
            set {
                this.count_privateField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int count_company {
            get {
                return this.count_companyField;
            }
            set {
                this.count_companyField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int rowcount_private {
            get {
                return this.rowcount_privateField;
            }
            set {
                this.rowcount_privateField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int rowcount_company {
            get {
                return this.rowcount_companyField;
            }
            set {
                this.rowcount_companyField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int rowcount {
            get {
                return this.rowcountField;
            }
            set {
                this.rowcountField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int response_time {
            get {
                return this.response_timeField;
            }
            set {
                this.response_timeField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int error_code {
            get {
                return this.error_codeField;
            }
            set {
                this.error_codeField = value;
            }
        }
    }


    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://api.teleadress.se/FindPerson")]
    public partial class QueryColumnsClass {
        
        private int vkiidField;
        
        private int vkidField;
        
        private int firstNameField;
        
        private int middleNameField;
        
        private int lastNameField;
        
        private int genderField;
        
        private int coNameField;
        
        private int streetNameField;
        
        private int streetNumberField;
        
        private int streetSuffixField;
        
        private int zipCodeField;
        
        private int localityField;
        
        private int countyCodeField;
        
        private int communityCodeField;
        
        private int parishCodeField;
        
        private int countyNameField;
        
        private int communityNameField;
        
        private int parishNameField;
        
        private int xCoordField;
        
        private int yCoordField;
        
        private int maxDiffField;
        
        private int telephonesField;
        
        private int telephoneTextsField;
        
        private int mobilesField;
        
        private int mobileTextsField;
        
        private int mobileUsageField;
        
        private int teleRestrictionField;
        
        private int mailRestrictionField;
        
        private int adRestrictionField;
        
        private int sSNoField;
        
        private int birthDateField;
        
        private int internetRestrictionField;
        
        private int fb_FirstNameField;
        
        private int fb_GivenNameField;
        
        private int fb_MiddleNameField;
        
        private int fb_LastNameField;
        
        private int fb_CoNameField;
        
        private int fb_StreetNameField;
        
        private int fb_StreetNumberField;
        
        private int fb_StreetSuffixField;
        
        private int fb_ZipCodeField;
        
        private int fb_LocalityField;
        
        private int fb_CountyCodeField;
        
        private int fb_CommunityCodeField;
        
        private int fb_ParishCodeField;
        
        private int fb_CountyNameField;
        
        private int fb_CommunityNameField;
        
        private int fb_ParishNameField;
        
        private int fb_XCoordField;
        
        private int fb_YCoordField;
        
        private int fb_MaxDiffField;
        
        private int fb_MailRestrictionField;

        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Vkiid {
            get {
                return this.vkiidField;
            }
            set {
                this.vkiidField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Vkid {
            get {
                return this.vkidField;
            }
            set {
                this.vkidField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int FirstName {
            get {
                return this.firstNameField;
            }
            set {
                this.firstNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int MiddleName {
            get {
                return this.middleNameField;
            }
            set {
                this.middleNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int LastName {
            get {
                return this.lastNameField;
            }
            set {
                this.lastNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Gender {
            get {
                return this.genderField;
            }
            set {
                this.genderField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int CoName {
            get {
                return this.coNameField;
            }
            set {
                this.coNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int StreetName {
            get {
                return this.streetNameField;
            }
            set {
                this.streetNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int StreetNumber {
            get {
                return this.streetNumberField;
            }
            set {
                this.streetNumberField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int StreetSuffix {
            get {
                return this.streetSuffixField;
            }
            set {
                this.streetSuffixField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int ZipCode {
            get {
                return this.zipCodeField;
            }
            set {
                this.zipCodeField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Locality {
            get {
                return this.localityField;
            }
            set {
                this.localityField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int CountyCode {
            get {
                return this.countyCodeField;
            }
            set {
                this.countyCodeField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int CommunityCode {
            get {
                return this.communityCodeField;
            }
            set {
                this.communityCodeField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int ParishCode {
            get {
                return this.parishCodeField;
            }
            set {
                this.parishCodeField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int CountyName {
            get {
                return this.countyNameField;
            }
            set {
                this.countyNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int CommunityName {
            get {
                return this.communityNameField;
            }
            set {
                this.communityNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int ParishName {
            get {
                return this.parishNameField;
            }
            set {
                this.parishNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int XCoord {
            get {
                return this.xCoordField;
            }
            set {
                this.xCoordField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int YCoord {
            get {
                return this.yCoordField;
            }
            set {
                this.yCoordField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int MaxDiff {
            get {
                return this.maxDiffField;
            }
            set {
                this.maxDiffField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Telephones {
            get {
                return this.telephonesField;
            }
            set {
                this.telephonesField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int TelephoneTexts {
            get {
                return this.telephoneTextsField;
            }
            set {
                this.telephoneTextsField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Mobiles {
            get {
                return this.mobilesField;
            }
            set {
                this.mobilesField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int MobileTexts {
            get {
                return this.mobileTextsField;
            }
            set {
                this.mobileTextsField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int MobileUsage {
            get {
                return this.mobileUsageField;
            }
            set {
                this.mobileUsageField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int TeleRestriction {
            get {
                return this.teleRestrictionField;
            }
            set {
                this.teleRestrictionField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int MailRestriction {
            get {
                return this.mailRestrictionField;
            }
            set {
                this.mailRestrictionField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int AdRestriction {
            get {
                return this.adRestrictionField;
            }
            set {
                this.adRestrictionField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int SSNo {
            get {
                return this.sSNoField;
            }
            set {
                this.sSNoField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int BirthDate {
            get {
                return this.birthDateField;
            }
            set {
                this.birthDateField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int InternetRestriction {
            get {
                return this.internetRestrictionField;
            }
            set {
                this.internetRestrictionField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_FirstName {
            get {
                return this.fb_FirstNameField;
            }
            set {
                this.fb_FirstNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_GivenName {
            get {
                return this.fb_GivenNameField;
            }
            set {
                this.fb_GivenNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_MiddleName {
            get {
                return this.fb_MiddleNameField;
            }
            set {
                this.fb_MiddleNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_LastName {
            get {
                return this.fb_LastNameField;
            }
            set {
                this.fb_LastNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_CoName {
            get {
                return this.fb_CoNameField;
            }
            set {
                this.fb_CoNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_StreetName {
            get {
                return this.fb_StreetNameField;
            }
            set {
                this.fb_StreetNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_StreetNumber {
            get {
                return this.fb_StreetNumberField;
            }
            set {
                this.fb_StreetNumberField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_StreetSuffix {
            get {
                return this.fb_StreetSuffixField;
            }
            set {
                this.fb_StreetSuffixField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_ZipCode {
            get {
                return this.fb_ZipCodeField;
            }
            set {
                this.fb_ZipCodeField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_Locality {
            get {
                return this.fb_LocalityField;
            }
            set {
                this.fb_LocalityField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_CountyCode {
            get {
                return this.fb_CountyCodeField;
            }
            set {
                this.fb_CountyCodeField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_CommunityCode {
            get {
                return this.fb_CommunityCodeField;
            }
            set {
                this.fb_CommunityCodeField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_ParishCode {
            get {
                return this.fb_ParishCodeField;
            }
            set {
                this.fb_ParishCodeField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_CountyName {
            get {
                return this.fb_CountyNameField;
            }
            set {
                this.fb_CountyNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_CommunityName {
            get {
                return this.fb_CommunityNameField;
            }
            set {
                this.fb_CommunityNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_ParishName {
            get {
                return this.fb_ParishNameField;
            }
            set {
                this.fb_ParishNameField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_XCoord {
            get {
                return this.fb_XCoordField;
            }
            set {
                this.fb_XCoordField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_YCoord {
            get {
                return this.fb_YCoordField;
            }
            set {
                this.fb_YCoordField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_MaxDiff {
            get {
                return this.fb_MaxDiffField;
            }
            set {
                this.fb_MaxDiffField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Fb_MailRestriction {
            get {
                return this.fb_MailRestrictionField;
            }
            set {
                this.fb_MailRestrictionField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://api.teleadress.se/FindPerson")]
    public partial class QueryParamsClass {
        
        private string findNameField;
        
        private string findSSNoField;
        
        private string findBirthDateField;
        
        private string findStreetNameField;
        
        private string findStreetNumberField;
        
        private string findStreetSuffixField;
        
        private string findZipCodeField;
        
        private string findLocalityField;
        
        private string findCountyCodeField;
        
        private string findCommunityCodeField;
        
        private string findParishCodeField;
        
        private string findTelephoneField;
        
        private string findAddressField;
        
        private string genderField;
        
        private int internetField;
        
        private int hasTelephoneField;
        
        private int hasAddressField;
        
        private int hasMobileField;
        
        private int hiddenField;
        
        private int nameSearchField;
        
        private int sortingField;
        
        private int fromRecordField;
        
        private int toRecordField;
        
        private int countOnlyField;
        
        private int teleRestrictionField;
        
        private int mailRestrictionField;
        
        private int adRestrictionField;
        
        private int coordRequiredField;

        /// <remarks/>
        public string FindName {
            get {
                return this.findNameField;
            }
            set {
                this.findNameField = value;
            }
        }
        
        /// <remarks/>
        public string FindSSNo {
            get {
                return this.findSSNoField;
            }
            set {
                this.findSSNoField = value;
            }
        }
        
        /// <remarks/>
        public string FindBirthDate {
            get {
                return this.findBirthDateField;
            }
            set {
                this.findBirthDateField = value;
            }
        }
        
        /// <remarks/>
        public string FindStreetName {
            get {
                return this.findStreetNameField;
            }
            set {
                this.findStreetNameField = value;
            }
        }
        
        /// <remarks/>
        public string FindStreetNumber {
            get {
                return this.findStreetNumberField;
            }
            set {
                this.findStreetNumberField = value;
            }
        }
        
        /// <remarks/>
        public string FindStreetSuffix {
            get {
                return this.findStreetSuffixField;
            }
            set {
                this.findStreetSuffixField = value;
            }
        }
        
        /// <remarks/>
        public string FindZipCode {
            get {
                return this.findZipCodeField;
            }
            set {
                this.findZipCodeField = value;
            }
        }
        
        /// <remarks/>
        public string FindLocality {
            get {
                return this.findLocalityField;
            }
            set {
                this.findLocalityField = value;
            }
        }
        
        /// <remarks/>
        public string FindCountyCode {
            get {
                return this.findCountyCodeField;
            }
            set {
                this.findCountyCodeField = value;
            }
        }
        
        /// <remarks/>
        public string FindCommunityCode {
            get {
                return this.findCommunityCodeField;
            }
            set {
                this.findCommunityCodeField = value;
            }
        }
        
        /// <remarks/>
        public string FindParishCode {
            get {
                return this.findParishCodeField;
            }
            set {
                this.findParishCodeField = value;
            }
        }
        
        /// <remarks/>
        public string FindTelephone {
            get {
                return this.findTelephoneField;
            }
            set {
                this.findTelephoneField = value;
            }
        }
        
        /// <remarks/>
        public string FindAddress {
            get {
                return this.findAddressField;
            }
            set {
                this.findAddressField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Gender {
            get {
                return this.genderField;
            }
            set {
                this.genderField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Internet {
            get {
                return this.internetField;
            }
            set {
                this.internetField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int HasTelephone {
            get {
                return this.hasTelephoneField;
            }
            set {
                this.hasTelephoneField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int HasAddress {
            get {
                return this.hasAddressField;
            }
            set {
                this.hasAddressField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int HasMobile {
            get {
                return this.hasMobileField;
            }
            set {
                this.hasMobileField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Hidden {
            get {
                return this.hiddenField;
            }
            set {
                this.hiddenField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int NameSearch {
            get {
                return this.nameSearchField;
            }
            set {
                this.nameSearchField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int Sorting {
            get {
                return this.sortingField;
            }
            set {
                this.sortingField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int FromRecord {
            get {
                return this.fromRecordField;
            }
            set {
                this.fromRecordField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int ToRecord {
            get {
                return this.toRecordField;
            }
            set {
                this.toRecordField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int CountOnly {
            get {
                return this.countOnlyField;
            }
            set {
                this.countOnlyField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int TeleRestriction {
            get {
                return this.teleRestrictionField;
            }
            set {
                this.teleRestrictionField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int MailRestriction {
            get {
                return this.mailRestrictionField;
            }
            set {
                this.mailRestrictionField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int AdRestriction {
            get {
                return this.adRestrictionField;
            }
            set {
                this.adRestrictionField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int CoordRequired {
            get {
                return this.coordRequiredField;
            }
            set {
                this.coordRequiredField = value;
            }
        }
    }
    
    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://api.teleadress.se/FindPerson")]
    [System.Xml.Serialization.XmlIncludeAttribute(typeof(FindPersonClass))]
    public abstract partial class MarshalByRefObject {
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Xml", "2.0.50727.3053")]
    [System.SerializableAttribute()]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Xml.Serialization.XmlTypeAttribute(Namespace="http://api.teleadress.se/FindPerson")]
    public partial class FindPersonClass : MarshalByRefObject {
        
        private QueryParamsClass queryParamsField;
        
        private QueryColumnsClass queryColumnsField;
        
        private string userIdField;
        
        private string passwordField;
        
        private string accountIDField;
        
        private int targetTypeField;
        
        /// <remarks/>
        public QueryParamsClass QueryParams {
            get {
                return this.queryParamsField;
            }
            set {
                this.queryParamsField = value;
            }
        }
        
        /// <remarks/>
        public QueryColumnsClass QueryColumns {
            get {
                return this.queryColumnsField;
            }
            set {
                this.queryColumnsField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string UserId {
            get {
                return this.userIdField;
            }
            set {
                this.userIdField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string Password {
            get {
                return this.passwordField;
            }
            set {
                this.passwordField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public string AccountID {
            get {
                return this.accountIDField;
            }
            set {
                this.accountIDField = value;
            }
        }
        
        /// <remarks/>
        [System.Xml.Serialization.XmlAttributeAttribute()]
        public int TargetType {
            get {
                return this.targetTypeField;
            }
            set {
                this.targetTypeField = value;
            }
        }
    }

    /// <remarks/>
    [System.CodeDom.Compiler.GeneratedCodeAttribute("System.Web.Services", "2.0.50727.3053")]
    [System.ComponentModel.DesignerCategoryAttribute("code")]
    [System.Diagnostics.DebuggerStepThroughAttribute()]
    public partial class FindCompletedEventArgs : System.ComponentModel.AsyncCompletedEventArgs {
        private object[] results;
        
        internal FindCompletedEventArgs(object[] results, System.Exception exception, bool cancelled, object userState) : 
                base(exception, cancelled, userState) {
            this.results = results;
        }
        
        /// <remarks/>
        public api_result Result {
            get {
                this.RaiseExceptionIfNecessary();
                return ((api_result)(this.results[0]));
            }
        }
    }
}
