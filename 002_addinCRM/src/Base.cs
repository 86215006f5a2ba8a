namespace addinCRM
{
	/// <summary>The add-ins' template base (Galrelin.Base.Contacts), by the name this assembly's add-ins use.</summary>
	public abstract class ContactsBase : Galrelin.Base.Contacts.ContactsBase { }

	internal abstract class Helper : Galrelin.Base.Contacts.Helper { }
}
