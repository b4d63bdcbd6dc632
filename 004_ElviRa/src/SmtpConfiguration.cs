/*
 * Holds SMTP mail settings and moves them to and from a configuration store. ReadFrom uses each
 * property's current value as the default for its key, so a missing key leaves the property
 * unchanged, and the port starts at 25. Empty strings that are read become null. WriteTo stores
 * the password through the encrypted setter and records the crypto type as Encrypted, which
 * ReadFrom passes to GetEncryptedString on the next read.
 */
using ElviRa.SystemConfig;

namespace ElviRa
{
    public class SmtpConfiguration
    {
        public const string SMTP_USER_PASSWORD = "SmtpUserPassword";
        public const string CRYPTO_TYPE = "SmtpCryptoType";

        private int _serverPort = 25;

        public bool IsEmailEnabled { get; set; }

        public string ServerHostName { get; set; }

        public int ServerPort
        {
            get { return _serverPort; }
            set { _serverPort = value; }
        }

        public string ClientUserName { get; set; }

        public string ClientPassword { get; set; }

        public bool EnableSsl { get; set; }

        public string AgentDisplayName { get; set; }

        public string AgentAddress { get; set; }

        public bool AlwaysSendFromSystem { get; set; }

        /// <summary>
        /// The address and the display name may both be null once ReadFrom has turned empty strings
        /// into null.
        /// </summary>
        public EmailAddress AgentEmail()
        {
            return new EmailAddress(AgentAddress, AgentDisplayName);
        }

        public SmtpConfiguration ReadFrom(IConfigReader reader)
        {
            IsEmailEnabled = reader.GetBool("SmtpEnabled", IsEmailEnabled);
            ServerHostName = reader.GetString("SmtpHostName", ServerHostName);
            ServerPort = reader.GetInt("SmtpHostPort", ServerPort);
            ClientUserName = reader.GetString("SmtpUserName", ClientUserName);
            // A missing crypto type key reads as 0, which is cast straight to CryptoType without a
            // range check.
            CryptoType crypto = (CryptoType) reader.GetInt(CRYPTO_TYPE, 0);
            ClientPassword = reader.GetEncryptedString(SMTP_USER_PASSWORD, ClientPassword, crypto);
            EnableSsl = reader.GetBool("SmtpSecure", EnableSsl);
            AgentDisplayName = reader.GetString("SmtpFromName", AgentDisplayName);
            AgentAddress = reader.GetString("SmtpFromAddress", AgentAddress);
            AlwaysSendFromSystem = reader.GetBool("AlwaysSendFromSystem", AlwaysSendFromSystem);

            // Only these five strings are normalized, so a key stored as empty reads back as null
            // and callers need to test for null alone.
            if (ServerHostName == string.Empty)
            {
                ServerHostName = null;
            }

            if (ClientUserName == string.Empty)
            {
                ClientUserName = null;
            }

            if (ClientPassword == string.Empty)
            {
                ClientPassword = null;
            }

            if (AgentDisplayName == string.Empty)
            {
                AgentDisplayName = null;
            }

            if (AgentAddress == string.Empty)
            {
                AgentAddress = null;
            }

            return this;
        }

        public void WriteTo(IConfigWriter writer)
        {
            writer.SetBool("SmtpEnabled", IsEmailEnabled);
            writer.SetString("SmtpHostName", ServerHostName);
            writer.SetInt("SmtpHostPort", ServerPort);
            writer.SetString("SmtpUserName", ClientUserName);
            writer.SetEncryptedString(SMTP_USER_PASSWORD, ClientPassword);
            // Always Encrypted, whatever crypto type was read, because the password above went
            // through SetEncryptedString.
            writer.SetInt(CRYPTO_TYPE, (int)CryptoType.Encrypted);
            writer.SetBool("SmtpSecure", EnableSsl);
            writer.SetString("SmtpFromName", AgentDisplayName);
            writer.SetString("SmtpFromAddress", AgentAddress);
            writer.SetBool("AlwaysSendFromSystem", AlwaysSendFromSystem);
        }
    }
}
