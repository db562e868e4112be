/*
 * Hashes a login name and password together with SHA-1 and returns the 20-byte digest as Base64
 * text.
 */
using System;
using System.Text;
using System.Security;
using System.Security.Cryptography;

namespace HashHandler
{
    class ComputeHash
    {
        //compute password with SHA1 Cryptography
        public string ComputeHashSHA1(string LoginName, string Password)
        {
            HashAlgorithm mashAlgorithm = new SHA1Managed(); 
            UnicodeEncoding encoding = new UnicodeEncoding();
            // Lowercasing only the login name means names differing just in case hash alike while
            // passwords stay case-sensitive; a null login name throws here.
            byte[] byteConvertedLoginPassword = encoding.GetBytes(LoginName.ToLower() + "|" + Password);
            byte[] byteHashedPassword = mashAlgorithm.ComputeHash(byteConvertedLoginPassword);
            // Twenty digest bytes always encode to 28 Base64 characters.
            string strHashedPassword = Convert.ToBase64String(byteHashedPassword);

            return strHashedPassword;
        }//end method
        
    }//end class
}//end namespace
