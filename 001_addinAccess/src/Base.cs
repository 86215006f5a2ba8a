namespace addinAccess
{
	/// <summary>The add-ins' helper (Galrelin.Base.Contacts), by the name this assembly uses.</summary>
	internal abstract class Helper : Galrelin.Base.Contacts.Helper { }
}
