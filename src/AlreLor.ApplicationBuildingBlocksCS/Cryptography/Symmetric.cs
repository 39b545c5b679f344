/*
 * The program's own symmetric encryption of its state and connection files: AES-256-CBC with a
 * key derived from the program's pass phrase (PBKDF2), a random IV in front, Base64 text out.
 * Empty text stays empty.
 */
using System;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace AlreLor.Cryptography
{
    public static class Symmetric
    {
        /// <summary>
        /// The salt is fixed, so every run derives the same key, and text encrypted in one run
        /// decrypts in another.
        /// </summary>
        private static readonly byte[] Salt = Encoding.UTF8.GetBytes("AlreLor.Cryptography.Symmetric");
        /// <summary>
        /// PBKDF2 with 10000 iterations runs only once, on first use. Lazy's default mode makes
        /// that first use thread-safe, and the 32 bytes form an AES-256 key.
        /// </summary>
        private static readonly Lazy<byte[]> Key = new Lazy<byte[]>(() =>
        {
            using (var kdf = new Rfc2898DeriveBytes("AlreLor application state", Salt, 10000))
                return kdf.GetBytes(32);
        });

        /// <summary>
        /// The output is the IV followed by the ciphertext, Base64-encoded. For example, 5 ASCII
        /// characters give 16 IV bytes plus one padded 16-byte block, which is 32 bytes or 44
        /// Base64 characters.
        /// </summary>
        public static string QuickEncrypt(string text)
        {
            if (string.IsNullOrEmpty(text)) return text;
            using (var aes = Aes.Create())
            {
                aes.Key = Key.Value;
                aes.GenerateIV();
                using (var ms = new MemoryStream())
                {
                    ms.Write(aes.IV, 0, aes.IV.Length);
                    // The CryptoStream must be disposed before ms.ToArray, because disposal writes
                    // the final padded block; reading the array earlier would lose it.
                    using (var cs = new CryptoStream(ms, aes.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                        var bytes = Encoding.UTF8.GetBytes(text);
                        cs.Write(bytes, 0, bytes.Length);
                    }
                    return Convert.ToBase64String(ms.ToArray());
                }
            }
        }

        /// <summary>
        /// Reverses QuickEncrypt. Bad Base64 throws FormatException. Input shorter than one block
        /// throws CryptographicException, and a wrong key or a corrupted body usually fails the
        /// padding check and also throws.
        /// </summary>
        public static string QuickDecrypt(string text)
        {
            if (string.IsNullOrEmpty(text)) return text;
            var data = Convert.FromBase64String(text.Trim());
            using (var aes = Aes.Create())
            {
                aes.Key = Key.Value;
                // BlockSize is 128 bits for AES, so the IV takes the first 16 bytes.
                var iv = new byte[aes.BlockSize / 8];
                if (data.Length < iv.Length) throw new CryptographicException("The encrypted text is too short.");
                Array.Copy(data, iv, iv.Length);
                aes.IV = iv;
                using (var dec = aes.CreateDecryptor())
                {
                    var plain = dec.TransformFinalBlock(data, iv.Length, data.Length - iv.Length);
                    return Encoding.UTF8.GetString(plain);
                }
            }
        }
    }
}
