namespace ElviRa
{
    public interface IRole
    {
        Oid RoleID { get; }
        bool Owner { get; }
    }

    /// <summary>
    /// A member's role in a scope, and whether the member owns that scope. Null is no role.
    /// </summary>
    public class Role : IRole
    {
        public static readonly Role Null = new Role(Oid.Null, false);

        public Role(Oid roleid, bool owner)
        {
            RoleID = roleid;
            Owner = owner;
        }

        public Oid RoleID { get; }

        public bool Owner { get; }

        public override string ToString() => RoleID.Token + (Owner ? ",owner" : "");
    }
}
