using System.Security.Cryptography;
using System.Text;

namespace Password2Encrypt
{
    public class Password
    {
        /// <summary>
        /// True only when encrypted is the upper-case hex of the SHA-256 of the password's UTF-8
        /// bytes. Both arguments are left as they are.
        /// </summary>
        public static bool PWD4Test(ref string password, ref string encrypted)
        {
            if (password == null || encrypted == null)
            {
                return false;
            }
            using (SHA256 sha = SHA256.Create())
            {
                byte[] hash = sha.ComputeHash(Encoding.UTF8.GetBytes(password));
                StringBuilder hex = new StringBuilder(hash.Length * 2);
                foreach (byte b in hash)
                {
                    hex.Append(b.ToString("X2"));
                }
                return hex.ToString() == encrypted;
            }
        }
    }
}
