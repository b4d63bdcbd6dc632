namespace ElviRa.Domain
{
    /// <summary>
    /// A member's privileges, and the role and rights the member has in a scope.
    /// </summary>
    public interface IPermissionStore
    {
        PermissionSelection GetPrivileges(Oid useroid);
        PermissionSelection GetEffectiveRights(Oid useroid, Oid scopeoid);
        Role GetEffectiveRole(Oid useroid, Oid scopeoid);
        Role GetRole(Oid useroid, Oid scopeoid);
        void SetRole(Oid useroid, Oid scopeoid, Role role);
    }
}
