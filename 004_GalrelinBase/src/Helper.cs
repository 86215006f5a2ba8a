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
