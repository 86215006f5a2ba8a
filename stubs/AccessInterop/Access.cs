// The members of Microsoft.Office.Interop.Access that the Access add-in calls (the enums keep the
// Office values). The Access application is reached through Marshal.BindToMoniker, a COM call
// that Mono does not have: here the types only load and compile.
namespace Microsoft.Office.Interop.Access
{
	public enum AcFormView { acNormal = 0, acDesign = 1, acPreview = 2 }
	public enum AcFormOpenDataMode { acFormPropertySettings = -1, acFormAdd = 0, acFormEdit = 1, acFormReadOnly = 2 }
	public enum AcWindowMode { acWindowNormal = 0, acHidden = 1, acIcon = 2, acDialog = 3 }
	public enum AcFindMatch { acAnywhere = 0, acEntire = 1, acStart = 2 }
	public enum AcSearchDirection { acUp = 0, acDown = 1, acSearchAll = 2 }
	public enum AcFindField { acCurrent = -1, acAll = 0 }

	public interface DoCmd
	{
		void OpenForm(object FormName, AcFormView View, object FilterName, object WhereCondition, AcFormOpenDataMode DataMode, AcWindowMode WindowMode, object OpenArgs);
		void GoToControl(object ControlName);
		void FindRecord(object FindWhat, AcFindMatch Match, object MatchCase, AcSearchDirection Search, object SearchAsFormatted, AcFindField OnlyCurrentField, object FindFirst);
	}

	public interface Application
	{
		int hWndAccessApp();
		DoCmd DoCmd { get; }
		object Run(string Procedure, ref object Arg1, ref object Arg2, ref object Arg3, ref object Arg4, ref object Arg5, ref object Arg6, ref object Arg7, ref object Arg8, ref object Arg9, ref object Arg10,
			ref object Arg11, ref object Arg12, ref object Arg13, ref object Arg14, ref object Arg15, ref object Arg16, ref object Arg17, ref object Arg18, ref object Arg19, ref object Arg20,
			ref object Arg21, ref object Arg22, ref object Arg23, ref object Arg24, ref object Arg25, ref object Arg26, ref object Arg27, ref object Arg28, ref object Arg29, ref object Arg30);
	}
}
