namespace addinCRM
{
	/// <summary>One field of the Notes mapping: the contact's field, the form's item it is read from and
	/// its type (Phone number, Email address, Address or none): frmFMField with the types to choose.</summary>
	public class frmNotesField : frmFMField
	{
		public frmNotesField() : base("Form field")
		{
			cmbType.Items.AddRange(new object[] { "", "Phone number", "Email address", "Address" });
		}
	}
}
