/*
 * Encrypts the marked string property when JSON is written and decrypts it when JSON is read,
 * using AES-256 in CBC mode with PKCS7 padding and Base64 text; Encrypt and Decrypt set the same
 * key and IV, so WriteJson output is readable by ReadJson.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using Newtonsoft.Json;
using wiggly.lib;

namespace TalmeFen.Config
{
    public class SecretJsonConverter : JsonConverter
    {
        private string Decrypt(string input)
        {
            using (var aes = Aes.Create())
            {
                string result = null;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;
                aes.KeySize = 256;
                aes.Key = new HexString("YOUR_AES_256_KEY_AS_64_HEX_CHARS").Value;
                aes.IV = new HexString("000102030405060708090A0B0C0D0E0F").Value;
                var decryptor = aes.CreateDecryptor(aes.Key, aes.IV);
                MemoryStream msStreamReader = null;
                CryptoStream csStreamReader = null;
                try
                {
                    // Invalid Base64, or ciphertext that does not unpad, throws here or in
                    // ReadToEnd, and ReadJson turns that into an empty string.
                    msStreamReader = new MemoryStream(Convert.FromBase64String(input));
                    csStreamReader = new CryptoStream(msStreamReader, decryptor, CryptoStreamMode.Read);
                    using (var srDecrypt = new StreamReader(csStreamReader))
                    {
                        // The StreamReader now owns the CryptoStream, which owns the MemoryStream,
                        // so the locals are cleared to keep finally from disposing them twice;
                        // finally only cleans up if construction failed earlier.
                        msStreamReader = null;
                        csStreamReader = null;
                        result = srDecrypt.ReadToEnd();
                    }
                }
                finally
                {
                    msStreamReader?.Dispose();
                    csStreamReader?.Dispose();
                }
                return result;
            }
        }

        private string Encrypt(string input)
        {
            using (var aes = Aes.Create())
            {
                string result = null;
                aes.Mode = CipherMode.CBC;
                aes.Padding = PaddingMode.PKCS7;
                aes.KeySize = 256;
                aes.Key = new HexString("YOUR_AES_256_KEY_AS_64_HEX_CHARS").Value;
                aes.IV = new HexString("000102030405060708090A0B0C0D0E0F").Value;
                var encryptor = aes.CreateEncryptor(aes.Key, aes.IV);
                MemoryStream msStreamWriter = null;
                CryptoStream csStreamWriter = null;
                try
                {
                    msStreamWriter = new MemoryStream();
                    csStreamWriter = new CryptoStream(msStreamWriter, encryptor, CryptoStreamMode.Write);
                    // Disposing the writer flushes it and makes the CryptoStream write its final
                    // padded block, so ToArray must come after this block or the last block would
                    // be missing.
                    using (var swEncrypt = new StreamWriter(csStreamWriter))
                    {
                        swEncrypt.Write(input);
                    }
                    // ToArray still works on a disposed MemoryStream; a 5-character ASCII input
                    // pads to one 16-byte block and gives 24 Base64 characters.
                    result = Convert.ToBase64String(msStreamWriter.ToArray());
                    msStreamWriter = null;
                    csStreamWriter = null;
                }
                finally
                {
                    msStreamWriter?.Dispose();
                    csStreamWriter?.Dispose();
                }
                return result;
            }
        }

        public override void WriteJson(JsonWriter writer, object value, JsonSerializer serializer)
        {
            var model = (string)value;
            // Null and empty both serialize as JSON null, so an empty password is never written as
            // an empty string.
            if (string.IsNullOrEmpty(model))
            {
                writer.WriteNull();
            }
            else
            {
                writer.WriteValue(Encrypt(model));
            }
        }

        public override object ReadJson(JsonReader reader, Type objectType, object existingValue, JsonSerializer serializer)
        {
            var model = reader.Value as string;
            // A missing, null, empty or non-string token value is returned unchanged without
            // decrypting.
            if (string.IsNullOrEmpty(model))
            {
                return reader.Value;
            }
            try
            {
                return Decrypt(model);
            }
            catch
            {
                // A value that cannot be decrypted becomes an empty string, which
                // Agent.LoadFromString then copies over the current password because it is not
                // null.
                return string.Empty;
            }
        }

        public override bool CanConvert(Type objectType)
        {
            return objectType == typeof(string);
        }
    }
}
