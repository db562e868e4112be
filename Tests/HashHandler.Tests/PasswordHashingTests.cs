/*
 * Checks PasswordHashing.HashPassword, which reports success by its return value and passes back
 * either the hash or the error message through its ref parameters.
 */
using Hashing;
using Xunit;

namespace HashHandler.Tests
{
    public class PasswordHashingTests
    {
        [Fact]
        public void HashPassword_GivesBase64Sha1OfLowerCasedLoginAndPassword()
        {
            string hashed = null, error = null;

            bool ok = new PasswordHashing().HashPassword("Dr.Smith", "Secret1", ref hashed, ref error);

            Assert.True(ok);
            // SHA-1 over UTF-16LE "dr.smith|Secret1", base64 (worked out with Python's hashlib)
            Assert.Equal("cgGpn+43Flgz/5V9eVq/9qtCRSI=", hashed);
            Assert.Null(error);
        }

        [Fact]
        public void HashPassword_WithoutLogin_ReportsTheError()
        {
            string hashed = null, error = null;

            // A null login fails without throwing: the result is false, an error message is set
            // and the hash is left null.
            bool ok = new PasswordHashing().HashPassword(null, "Secret1", ref hashed, ref error);

            Assert.False(ok);
            Assert.NotNull(error);
            Assert.Null(hashed);
        }
    }
}
