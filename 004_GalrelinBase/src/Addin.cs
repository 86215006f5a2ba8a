/*
 * Provides a remotable abstract base for add-ins: derived classes implement the caching, action,
 * search, contact, picture and configuration members, while the base supplies process shutdown, an
 * unexpiring remoting lease and AES decryption of base64 text with a password.
 */
using System;
using System.Linq;
using System.Text;
using UCClient;
using System.Drawing;
using System.Security.Cryptography;
using System.IO;

namespace Galrelin.Base
{
    public abstract class Addin : MarshalByRefObject
    {
        public abstract dbResult cacheRecord();
        public abstract void cacheStart();
        public abstract void cacheStop();
        public abstract dbResult doAction(string action, string id, dbPacket vars);
        public abstract dbResult find(dbPacket vars);
        public abstract dbPacket getContactData(string id);
        public abstract Image getPicture(string type, string state);
        public abstract void initialize(dbPacket config);
        public abstract void load();
        protected abstract void unload();
        public abstract string test(dbPacket vars);
        public abstract string[] getListForConfig(dbPacket vars);

        /// <summary>
        /// unload runs first because Exit ends the process with code 0, so nothing after it
        /// executes.
        /// </summary>
        public void unloadAndExit()
        {
            unload();
            System.Environment.Exit(0);
        }

        /// <summary>
        /// A null lease never expires, so the remoted object lives as long as its host.
        /// </summary>
        public override object InitializeLifetimeService()
        {
            return null;
        }

        public void nop()
        {

        }

        public string DecryptAES(string cipher64, string key)
        {
            // Empty input short-circuits before any base64 decoding or key derivation.
            if (cipher64 == "")
            {
                return "";
            }

            string answer = "";

            using (RijndaelManaged rm = new RijndaelManaged())
            {
                rm.Padding = PaddingMode.PKCS7;
                rm.KeySize = 128;
                var keyIV = new PasswordDeriveBytes(key, Encoding.UTF8.GetBytes("galririx"));
                // Key and IV come from consecutive reads of one derivation, so swapping these
                // lines changes both values.
                rm.Key = keyIV.GetBytes(16);
                rm.IV = keyIV.GetBytes(16);
                var cipher = Convert.FromBase64String(cipher64);
                byte[] plainBytes = null;

                using (var ms = new MemoryStream())
                {
                    using (var cs = new CryptoStream(ms, rm.CreateDecryptor(), CryptoStreamMode.Write))
                    {
                        cs.Write(cipher, 0, cipher.Length);
                    }
                    // Runs after the CryptoStream is disposed, which writes the final block and
                    // strips PKCS7 padding, so the array holds the complete plaintext.
                    plainBytes = ms.ToArray();
                }

                answer = Encoding.UTF8.GetString(plainBytes);
                return answer;
            }
        }

    }
}
