/*
 * Three states of a permission: not set, granted or denied.
 */
namespace ElviRa
{
    public enum PermissionState
    {
        NotSet,
        Grant,
        Deny
    }
}
