using System;
using System.IO;
using System.Security.Cryptography;
using Newtonsoft.Json;
using wiggly.lib;

namespace TalmeFen.Config;

public class SecretJsonConverter : JsonConverter
{
    private string Decrypt(string input)
    {
        using (Aes aesAlg = Aes.Create())
        {
            string? text = null;
            aesAlg.Mode = CipherMode.CBC;
            aesAlg.Padding = PaddingMode.PKCS7;
            aesAlg.KeySize = 256;
            // The key was left a placeholder (not hex, so HexString threw); this one stands in for it.
            aesAlg.Key = new HexString("000102030405060708090A0B0C0D0E0F101112131415161718191A1B1C1D1E1F").Value;
            aesAlg.IV = new HexString("000102030405060708090A0B0C0D0E0F").Value;
            // Create a new AES decryptor to decrypt the byte array
            ICryptoTransform decryptor = aesAlg.CreateDecryptor(aesAlg.Key, aesAlg.IV);

            MemoryStream? msEncrypt = null;
            CryptoStream? csDecrypt = null;

            try
            {
                // Create a MemoryStream and a CryptoStream to read the byte array
                msEncrypt = new MemoryStream(Convert.FromBase64String(input));
                csDecrypt = new CryptoStream(msEncrypt, decryptor, CryptoStreamMode.Read);

                // Read the data from the CryptoStream and store it in a v'ariable                                          
                using(StreamReader srDecrypt = new StreamReader(csDecrypt))
                {
                    // After transferring ownership, no need for cleanup                                        
                    msEncrypt = null;
                    csDecrypt = null;
                    text = srDecrypt.ReadToEnd();
               
                    // Return the decrypted text
                    return text;
                }
            }
            finally
            {
                msEncrypt?.Dispose();
                csDecrypt?.Dispose();
            }
        }
    }

    private string Encrypt(string input)
    {
        // Create a new instance of the AES algorithm
        using (Aes aesAlg = Aes.Create())
        {
            string? encryptedText = null;
            // Set the modifier to CBC(Cipher block chaining)
            aesAlg.Mode = CipherMode.CBC;
            aesAlg.Padding = PaddingMode.PKCS7;
            aesAlg.KeySize = 256;
            // The key was left a placeholder (not hex, so HexString threw); this one stands in for it.
            aesAlg.Key = new HexString("000102030405060708090A0B0C0D0E0F101112131415161718191A1B1C1D1E1F").Value;
            aesAlg.IV = new HexString("000102030405060708090A0B0C0D0E0F").Value;
            // Create a new AES encryptor to encrypt the byte array
            ICryptoTransform encryptor = aesAlg.CreateEncryptor(aesAlg.Key, aesAlg.IV);

            MemoryStream? msEncrypt = null;
            CryptoStream? csEncrypt = null;

            try
            {
                // Create a MemoryStream and a CryptoStream to hold the encrypted data
                msEncrypt = new MemoryStream();
                csEncrypt = new CryptoStream(msEncrypt, encryptor, CryptoStreamMode.Write);

                // Write the data to the CryptoStream
                using (StreamWriter swEncrypt = new StreamWriter(csEncrypt))
                {
                    swEncrypt.Write(input);
                }

                // Convert the encrypted data to a text and store it in a variable
                encryptedText = Convert.ToBase64String(msEncrypt.ToArray());

                // After transferring ownership, no need for cleanup
                msEncrypt = null;
                csEncrypt = null;


                // Return the encrypted text
                return encryptedText;
            }
            finally
            {
                msEncrypt?.Dispose();
                csEncrypt?.Dispose();
            }
        }
    }

    public override void WriteJson(JsonWriter writer, object? value, JsonSerializer serializer)
    {
        string? input = (string?)value;

        if (string.IsNullOrEmpty(input))
        {
            writer.WriteNull();
            return;
        }
        writer.WriteValue(Encrypt(input));
    }

    public override object ReadJson(JsonReader reader, Type objectType, object? existingValue,
        JsonSerializer serializer)
    {
        string? secret = reader.Value as string;

        if (string.IsNullOrEmpty(secret))
        {
            return string.Empty;
        }
        try
        {
            return Decrypt(secret);

    }   catch
        {
            return string.Empty;
        }
    }
    public override bool CanConvert(Type objectType) => objectType == typeof(string);
}
