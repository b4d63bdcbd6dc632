/*
 * Round-trips SMTP settings through a SystemConfigStore keyed with random bytes. WriteTo stores
 * the values, encrypts the password and records CRYPTO_TYPE, and ReadFrom restores the values into
 * a configuration object. The tests also pin how ReadFrom treats absent keys, empty strings and a
 * password stored without a crypto type.
 */
using System.Security.Cryptography;
using ElviRa;
using ElviRa.SystemConfig;
using Xunit;

public class SmtpConfigurationTests
{
    /// <summary>
    /// Each call fills a fresh 32-byte key from the random generator, so one test's encrypted
    /// values are never read with another test's key.
    /// </summary>
    private static SystemConfigStore Store()
    {
        var key = new byte[32];
        using (var rng = RandomNumberGenerator.Create())
            rng.GetBytes(key);
        return new SystemConfigStore(key);
    }

    [Fact]
    public void WrittenSettingsReadBackWithPasswordEncrypted()
    {
        var store = Store();
        new SmtpConfiguration
        {
            IsEmailEnabled = true, ServerHostName = "mail.example.test", ServerPort = 587, ClientUserName = "agent",
            ClientPassword = "s3cret", EnableSsl = true, AgentDisplayName = "Agent", AgentAddress = "agent@example.test",
            AlwaysSendFromSystem = true
        }.WriteTo(store);

        // The stored password differs from the plain text, and CRYPTO_TYPE holds Encrypted, which
        // tells ReadFrom to decrypt it.
        Assert.NotEqual("s3cret", store.GetString(SmtpConfiguration.SMTP_USER_PASSWORD, null));
        Assert.Equal((int)CryptoType.Encrypted, store.GetInt(SmtpConfiguration.CRYPTO_TYPE, 0));

        var read = new SmtpConfiguration().ReadFrom(store);
        Assert.True(read.IsEmailEnabled);
        Assert.Equal("mail.example.test", read.ServerHostName);
        Assert.Equal(587, read.ServerPort);
        Assert.Equal("agent", read.ClientUserName);
        Assert.Equal("s3cret", read.ClientPassword);
        Assert.True(read.EnableSsl);
        Assert.True(read.AlwaysSendFromSystem);
        var email = read.AgentEmail();
        Assert.Equal("agent@example.test", email.Address);
        Assert.Equal("Agent", email.DisplayName);
    }

    [Fact]
    public void MissingValuesKeepDefaultsAndEmptyStringsBecomeNull()
    {
        var store = Store();
        store.SetString("SmtpHostName", "");
        store.SetString("SmtpFromAddress", "");
        // ReadFrom leaves a property untouched when its key is absent, so the preset display name
        // and the default port 25 survive, while keys stored as empty strings come back null.
        var read = new SmtpConfiguration { AgentDisplayName = "Keep" }.ReadFrom(store);
        Assert.Equal(25, read.ServerPort);
        Assert.Null(read.ServerHostName);
        Assert.Null(read.AgentAddress);
        Assert.Equal("Keep", read.AgentDisplayName);
        Assert.Null(read.ClientPassword);
    }

    [Fact]
    public void PasswordWithoutCryptoTypeIsReadAsPlainText()
    {
        var store = Store();
        // With no CRYPTO_TYPE entry, the password is returned exactly as stored, with no
        // decryption.
        store.SetString(SmtpConfiguration.SMTP_USER_PASSWORD, "legacy");
        Assert.Equal("legacy", new SmtpConfiguration().ReadFrom(store).ClientPassword);
    }
}
