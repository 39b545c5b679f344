/*
 * Bytes with their text (UTF-8) and hex forms, and hashing of them.
 */
using System;
using System.Security.Cryptography;
using System.Text;

namespace AlreLor.Cryptography
{
    /// <summary>
    /// Bytes is the only stored state; Text and Hex are computed from it on every read, so setting
    /// Text replaces Bytes with the UTF-8 encoding of the new text.
    /// </summary>
    public class Data
    {
        public Data() { Bytes = new byte[0]; }
        /// <summary>
        /// Goes through the Text setter, so a null string gives an empty byte array.
        /// </summary>
        public Data(string text) { Text = text; }
        public Data(byte[] bytes) { Bytes = bytes ?? new byte[0]; }

        public byte[] Bytes { get; set; }

        public string Text
        {
            get { return Encoding.UTF8.GetString(Bytes); }
            set { Bytes = Encoding.UTF8.GetBytes(value ?? ""); }
        }

        /// <summary>Upper-case hexadecimal digits of the bytes.</summary>
        public string Hex => BitConverter.ToString(Bytes).Replace("-", "");

        /// <summary>
        /// Decodes Bytes as UTF-8, so for hash output, which is arbitrary bytes, invalid sequences
        /// come out as replacement characters; Hex is the lossless text form.
        /// </summary>
        public override string ToString() => Text;
    }

    public class Hash
    {
        public enum Provider
        {
            MD5,
            SHA1,
            SHA256,
            SHA384,
            SHA512
        }

        private readonly Provider _provider;

        public Hash(Provider provider)
        {
            _provider = provider;
        }

        /// <summary>
        /// A fresh algorithm is created and disposed on each call. A null Data hashes as empty
        /// input. The digest length follows the provider: 16, 20, 32, 48 or 64 bytes for MD5, SHA1,
        /// SHA256, SHA384 and SHA512.
        /// </summary>
        public Data Calculate(Data d)
        {
            using (var algorithm = Create())
                return new Data(algorithm.ComputeHash(d?.Bytes ?? new byte[0]));
        }

        private HashAlgorithm Create()
        {
            switch (_provider)
            {
                case Provider.MD5: return MD5.Create();
                case Provider.SHA256: return SHA256.Create();
                case Provider.SHA384: return SHA384.Create();
                case Provider.SHA512: return SHA512.Create();
                // Serves Provider.SHA1 and also any integer cast to Provider that matches no named
                // case.
                default: return SHA1.Create();
            }
        }
    }
}
