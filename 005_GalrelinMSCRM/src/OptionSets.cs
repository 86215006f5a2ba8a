#pragma warning disable CS1591

namespace Galrelin.MSCRM;

[System.CodeDom.Compiler.GeneratedCodeAttribute("CrmSvcUtil", "5.0.9690.2727")]
[System.Runtime.Serialization.DataContractAttribute()]
public enum AccountAccountCategoryCode
{

	[System.Runtime.Serialization.EnumMemberAttribute()]
	PreferredCustomer = 1,

	[System.Runtime.Serialization.EnumMemberAttribute()]
	Standard = 2,
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("CrmSvcUtil", "5.0.9690.2727")]
[System.Runtime.Serialization.DataContractAttribute()]
public enum AccountAccountClassificationCode
{

	[System.Runtime.Serialization.EnumMemberAttribute()]
	DefaultValue = 1,
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("CrmSvcUtil", "5.0.9690.2727")]
[System.Runtime.Serialization.DataContractAttribute()]
public enum AccountAccountRatingCode
{

	[System.Runtime.Serialization.EnumMemberAttribute()]
	DefaultValue = 1,
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("CrmSvcUtil", "5.0.9690.2727")]
[System.Runtime.Serialization.DataContractAttribute()]
public enum AccountAddress1_AddressTypeCode
{

	[System.Runtime.Serialization.EnumMemberAttribute()]
	BillTo = 1,

	[System.Runtime.Serialization.EnumMemberAttribute()]
	ShipTo = 2,

	[System.Runtime.Serialization.EnumMemberAttribute()]
	Primary = 3,

	[System.Runtime.Serialization.EnumMemberAttribute()]
	Other = 4,
}

[System.CodeDom.Compiler.GeneratedCodeAttribute("CrmSvcUtil", "5.0.9690.2727")]
[System.Runtime.Serialization.DataContractAttribute()]
public enum AccountAddress1_FreightTermsCode
{

	[System.Runtime.Serialization.EnumMemberAttribute()]
	FOB = 1,

	[System.Runtime.Serialization.EnumMemberAttribute()]
	NoCharge = 2,
}
