/*
 * Checks how a role assigned to a member in a scope is stored and then read back as that member's
 * role, effective role, rights and privileges, using a PostgreSQL store shared through the test
 * collection. Each test seeds Role rows and a member through the schema fixture. It then writes
 * the assignment with one SecurityModel and reads it back with a second SecurityModel built on the
 * same store, so the reads go through a separate instance from the write.
 */
using System.Linq;
using ElviRa;
using ElviRa.Domain;
using ElviRa.Meta;
using Xunit;

[Collection("PostgreSQL")]
public class SecurityModelTests
{
    private readonly PostgreSqlSchema _db;
    private readonly IMetaModel _meta = new MetaModel();

    public SecurityModelTests(PostgreSqlSchema db)
    {
        _db = db;
    }

    /// <summary>
    /// ORs together the Mask of every bit whose Name is among names; names with no matching bit add
    /// nothing, and an empty list gives 0, so two bits with masks 1 and 4 both named give 5.
    /// </summary>
    private static long Mask(NamedBitCollection bits, params string[] names)
    {
        return bits.Where(bit => names.Contains(bit.Name)).Aggregate(0L, (mask, bit) => mask | bit.Mask);
    }

    /// <summary>
    /// Object ids of the Member, Scope and Role asset types from the meta model, used as keys both
    /// when seeding and when querying.
    /// </summary>
    private Oid Member(int id) { return new Oid(_meta.GetAssetType("Member"), id); }
    private Oid Scope(int id) { return new Oid(_meta.GetAssetType("Scope"), id); }
    private Oid Role(int id) { return new Oid(_meta.GetAssetType("Role"), id); }

    /// <summary>
    /// Seeds two roles at AuditBegin 1: Observer has the ManageTags privilege and only ViewScope,
    /// while Project Lead has no privileges but has ViewScope, EditScope and OwnAssets.
    /// </summary>
    private void AddRoles()
    {
        _db.Insert("Role", "ID", 1, "AuditBegin", 1, "Name", "Observer",
            "PrivilegesMask", Mask(_meta.AllPrivileges, Privileges.ManageTags), "RightsMask", Mask(_meta.AllRights, Rights.ViewScope));
        _db.Insert("Role", "ID", 2, "AuditBegin", 1, "Name", "Project Lead",
            "PrivilegesMask", 0L, "RightsMask", Mask(_meta.AllRights, Rights.ViewScope, Rights.EditScope, Rights.OwnAssets));
    }

    [Fact]
    public void RoleSetInAScopeGivesTheEffectiveRoleAndRights()
    {
        AddRoles();
        // Only role 1, the member's default, carries ManageTags, so the privilege check below
        // depends on that default while scope 1000 is given role 2.
        _db.AddMember(106, "erin", "erin", "erin@example.com", defaultRole: 1);
        new SecurityModel(_meta, _db.Store).SetRole(Member(106), Scope(1000), new Role(Role(2), true));

        var security = new SecurityModel(_meta, _db.Store);
        var role = security.GetRole(Member(106), Scope(1000));
        Assert.Equal(2, role.RoleID.Key);
        // Role 2 includes OwnAssets, so here the stored Owner flag and the effective role agree.
        Assert.True(role.Owner);
        Assert.True(security.GetEffectiveRole(Member(106), Scope(1000)).Owner);
        var rights = security.GetEffectiveRights(Member(106), Scope(1000));
        Assert.True(rights.Has(Rights.EditScope));
        // While a role applies, a right or privilege missing from its mask reads as Deny rather
        // than NotSet, unlike the case after removal in the next test.
        Assert.Equal(PermissionState.Deny, rights[Rights.ViewTasks]);
        var privileges = security.GetPrivileges(Member(106));
        Assert.True(privileges.Has(Privileges.ManageTags));
        Assert.Equal(PermissionState.Deny, privileges[Privileges.ManageMeta]);
    }

    [Fact]
    public void RoleReplacedOrRemovedChangesWhatTheScopeGives()
    {
        // Role 3 has ViewScope only, with no OwnAssets and no PrivilegesMask value given.
        _db.Insert("Role", "ID", 3, "AuditBegin", 1, "Name", "Viewer", "RightsMask", Mask(_meta.AllRights, Rights.ViewScope));
        _db.AddMember(107, "frank", "frank", "frank@example.com");
        new SecurityModel(_meta, _db.Store).SetRole(Member(107), Scope(1001), new Role(Role(3), true));

        var security = new SecurityModel(_meta, _db.Store);
        Assert.True(security.GetRole(Member(107), Scope(1001)).Owner);
        // Owning comes from the role's rights, not from the flag set with it.
        Assert.False(security.GetEffectiveRole(Member(107), Scope(1001)).Owner);

        // Setting Role.Null removes the assignment; afterwards both lookups return that same Null
        // instance and the rights fall back to NotSet.
        new SecurityModel(_meta, _db.Store).SetRole(Member(107), Scope(1001), ElviRa.Role.Null);
        security = new SecurityModel(_meta, _db.Store);
        Assert.Same(ElviRa.Role.Null, security.GetRole(Member(107), Scope(1001)));
        Assert.Same(ElviRa.Role.Null, security.GetEffectiveRole(Member(107), Scope(1001)));
        Assert.Equal(PermissionState.NotSet, security.GetEffectiveRights(Member(107), Scope(1001))[Rights.ViewScope]);
    }
}
