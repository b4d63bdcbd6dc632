/*
 * Reads logins by username, email or ID, their count, and a stored reset key hash.
 */
namespace ElviRa.Domain
{
    public interface ILoginGetService
    {
        Login GetUserInfoForReset(string usernameOrEmail);
        int GetNumberOfLogins(string usernameOrEmail);
        Login GetUserById(int userId);
        byte[] GetResetKeyHash(int userId);
    }
}
