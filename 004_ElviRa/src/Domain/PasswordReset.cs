using System.Net.Mail;

namespace ElviRa.Domain
{
    public class PasswordReset
    {
        public PasswordReset(string email, string key)
        {
            Key = key;
            Email = email;
        }

        public string Email { get; private set; }
        public string Key { get; private set; }
    }
}
