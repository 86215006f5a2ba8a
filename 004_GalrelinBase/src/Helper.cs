using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace Galrelin.Base.Contacts
{
	/// <summary>
	/// The add-ins' helper: the stored passwords' AES (the scheme of Addin.DecryptAES) and the
	/// window calls. Each add-in assembly names it Helper in its own namespace. The user32 window
	/// calls have no counterpart on the X display here: the placement reads as normal and the
	/// calls do nothing.
	/// </summary>
	public abstract class Helper
	{
		public const int SW_SHOWNORMAL = 1;
		public const int SW_SHOWMINIMIZED = 2;
		public const int SW_MAXIMIZE = 3;
		public const int WPF_RESTORETOMAXIMIZED = 2;

		public struct WINDOWPLACEMENT
		{
			public int length;
			public int flags;
			public int showCmd;
		}

		public static bool GetWindowPlacement(int hWnd, ref WINDOWPLACEMENT wp)
		{
			wp.showCmd = SW_SHOWNORMAL;
			return hWnd != 0;
		}

		public static bool SetWindowPlacement(int hWnd, ref WINDOWPLACEMENT wp)
		{
			return hWnd != 0;
		}

		public static bool SetForegroundWindow(int hWnd)
		{
			return hWnd != 0;
		}

		public static bool SetForegroundWindow(IntPtr hWnd)
		{
			return hWnd != IntPtr.Zero;
		}

		public static void BringToFront(int hWnd)
		{
		}

		/// <summary>The window whose title matches, on the X display (UCClient.Win32); X windows have no
		/// Windows class, so a class pattern finds none.</summary>
		public static IntPtr FindWindowRegex(string titleRx, string classRx, IntPtr parent)
		{
			if (!string.IsNullOrEmpty(classRx)) return IntPtr.Zero;
			return new IntPtr(UCClient.Win32.FindWindowRegex(titleRx));
		}

		public const int WM_KEYDOWN = 0x100;
		public const int WM_KEYUP = 0x101;

		/// <summary>The top window of the class and title: none on the X display here.</summary>
		public static IntPtr FindWindow(string className, string title)
		{
			return IntPtr.Zero;
		}

		public static bool PostMessage(IntPtr hWnd, int msg, IntPtr wParam, IntPtr lParam)
		{
			return hWnd != IntPtr.Zero;
		}

		/// <summary>Types the keys ("{112}" a key code) into the window: none here.</summary>
		public static void SendDosKeys(IntPtr hWnd, string keys, bool shift, bool ctrl, bool alt, bool wait)
		{
		}

		/// <summary>Type.GetTypeFromProgID, which Mono lacks: without COM, the managed class that carries the
		/// ProgId in an Interop.*.dll beside the add-ins (a stand-in from stubs/); null when none does.</summary>
		public static Type GetTypeFromProgID(string progId)
		{
			try { return Type.GetTypeFromProgID(progId); }
			catch (NotImplementedException) { }
			foreach (string file in Directory.GetFiles(Path.GetDirectoryName(typeof(Helper).Assembly.Location), "Interop.*.dll"))
				foreach (Type t in System.Reflection.Assembly.LoadFrom(file).GetExportedTypes())
					foreach (System.Runtime.InteropServices.ProgIdAttribute a in t.GetCustomAttributes(typeof(System.Runtime.InteropServices.ProgIdAttribute), false))
						if (string.Equals(a.Value, progId, StringComparison.OrdinalIgnoreCase)) return t;
			return null;
		}

		[Flags] public enum EFileAccess : uint { GenericWrite = 0x40000000 }
		[Flags] public enum EFileShare : uint { Read = 1 }
		public enum ECreationDisposition : uint { OpenExisting = 3 }
		[Flags] public enum EFileAttributes : uint { Normal = 0x80 }

		/// <summary>kernel32's CreateFile of a named pipe: no Windows pipe here, the handle is invalid.</summary>
		public static Microsoft.Win32.SafeHandles.SafeFileHandle CreateFile(string name, EFileAccess access, EFileShare share, IntPtr security, ECreationDisposition disposition, EFileAttributes attributes, IntPtr template)
		{
			return new Microsoft.Win32.SafeHandles.SafeFileHandle(new IntPtr(-1), true);
		}

		public static class ClsLookupAccountName
		{
			/// <summary>The logon's security id as Windows names it; here the user's name.</summary>
			public static string GetLogonId()
			{
				return Environment.UserName;
			}
		}

		private static RijndaelManaged aes(string key)
		{
			RijndaelManaged rm = new RijndaelManaged();
			rm.Padding = PaddingMode.PKCS7;
			rm.KeySize = 128;
			PasswordDeriveBytes keyIV = new PasswordDeriveBytes(key, Encoding.UTF8.GetBytes("galririx"));
			rm.Key = keyIV.GetBytes(16);
			rm.IV = keyIV.GetBytes(16);
			return rm;
		}

		public static string DecryptAES(string cipher64, string key)
		{
			if (string.IsNullOrEmpty(cipher64)) return "";
			using (RijndaelManaged rm = aes(key))
			{
				byte[] cipher = Convert.FromBase64String(cipher64);
				byte[] plain = rm.CreateDecryptor().TransformFinalBlock(cipher, 0, cipher.Length);
				return Encoding.UTF8.GetString(plain);
			}
		}

		public static string EncryptAES(byte[] plain, string key)
		{
			using (RijndaelManaged rm = aes(key))
			{
				return Convert.ToBase64String(rm.CreateEncryptor().TransformFinalBlock(plain, 0, plain.Length));
			}
		}
	}
}
