// Stand-in for the host's system configuration store (ElviRa.SystemConfig): named settings kept in
// memory, with encrypted strings kept AES-encrypted under a key of the store.
using System;
using System.Collections.Generic;
using System.Globalization;
using System.IO;
using System.Security.Cryptography;
using System.Text;

namespace ElviRa.SystemConfig
{
    public enum CryptoType
    {
        None = 0,
        Encrypted = 1
    }

    public interface IConfigReader
    {
        string GetString(string key, string defaultValue);
        int GetInt(string key, int defaultValue);
        bool GetBool(string key, bool defaultValue);
        string GetEncryptedString(string key, string defaultValue, CryptoType cryptoType);
    }

    public interface IConfigWriter
    {
        void SetString(string key, string value);
        void SetInt(string key, int value);
        void SetBool(string key, bool value);
        void SetEncryptedString(string key, string value);
    }

    public class EmailAddress
    {
        public EmailAddress(string address, string displayName)
        {
            Address = address;
            DisplayName = displayName;
        }

        public string Address { get; private set; }
        public string DisplayName { get; private set; }
    }

    /// <summary>
    /// A key that was never set, or was set to null, reads as the default.
    /// </summary>
    public class SystemConfigStore : IConfigReader, IConfigWriter
    {
        private readonly Dictionary<string, string> _values = new Dictionary<string, string>();
        private readonly byte[] _key;

        public SystemConfigStore(byte[] key)
        {
            _key = key;
        }

        public string GetString(string key, string defaultValue)
        {
            string value;
            return _values.TryGetValue(key, out value) ? value : defaultValue;
        }

        public int GetInt(string key, int defaultValue)
        {
            string value = GetString(key, null);
            return value == null ? defaultValue : int.Parse(value, CultureInfo.InvariantCulture);
        }

        public bool GetBool(string key, bool defaultValue)
        {
            string value = GetString(key, null);
            return value == null ? defaultValue : bool.Parse(value);
        }

        /// <summary>
        /// CryptoType tells how the stored value was written: None is plain text.
        /// </summary>
        public string GetEncryptedString(string key, string defaultValue, CryptoType cryptoType)
        {
            string value = GetString(key, null);
            if (value == null)
                return defaultValue;
            return cryptoType == CryptoType.Encrypted ? Decrypt(value) : value;
        }

        public void SetString(string key, string value)
        {
            if (value == null)
                _values.Remove(key);
            else
                _values[key] = value;
        }

        public void SetInt(string key, int value) { SetString(key, value.ToString(CultureInfo.InvariantCulture)); }

        public void SetBool(string key, bool value) { SetString(key, value.ToString()); }

        public void SetEncryptedString(string key, string value) { SetString(key, value == null ? null : Encrypt(value)); }

        private string Encrypt(string text)
        {
            using (Aes aes = Aes.Create())
            {
                aes.Key = _key;
                aes.GenerateIV();
                using (var output = new MemoryStream())
                {
                    output.Write(aes.IV, 0, aes.IV.Length);
                    using (var crypto = new CryptoStream(output, aes.CreateEncryptor(), CryptoStreamMode.Write))
                    {
                        byte[] bytes = Encoding.UTF8.GetBytes(text);
                        crypto.Write(bytes, 0, bytes.Length);
                    }
                    return Convert.ToBase64String(output.ToArray());
                }
            }
        }

        private string Decrypt(string stored)
        {
            byte[] data = Convert.FromBase64String(stored);
            using (Aes aes = Aes.Create())
            {
                aes.Key = _key;
                byte[] iv = new byte[aes.BlockSize / 8];
                Array.Copy(data, iv, iv.Length);
                aes.IV = iv;
                using (var input = new MemoryStream(data, iv.Length, data.Length - iv.Length))
                using (var crypto = new CryptoStream(input, aes.CreateDecryptor(), CryptoStreamMode.Read))
                using (var reader = new StreamReader(crypto, Encoding.UTF8))
                    return reader.ReadToEnd();
            }
        }
    }
}
