using System.Collections;
using ElviRa.Data;
using ElviRa.Meta;
using ElviRa.Relational;
using System.Data;

namespace ElviRa.Domain
{
    public class SecurityModel : IPermissionStore
    {
        private readonly NamedBitCollection _privilegesbits;
        private readonly NamedBitCollection _rightsbits;
        private readonly IDataStore _store;
        private readonly IAssetType _roletype;
        private readonly IDictionary _cache = new Hashtable();

        public SecurityModel(IMetaModel meta, IDataStore store)
        {
            _privilegesbits = meta.AllPrivileges;
            _rightsbits = meta.AllRights;
            _store = store;
            _roletype = meta.GetAssetType("Role");
        }

        public PermissionSelection GetPrivileges(Oid useroid)
        {
            PermissionSelection rights = (PermissionSelection)_cache[useroid];
            if (rights == null)
            {
                long privsmask = GetUserPrivileges(useroid.Key);
                rights = new PermissionSelection();
                foreach (NamedBit bit in _privilegesbits)
                {
                    rights[bit] = (privsmask & bit.Mask) != 0L ? PermissionState.Grant : PermissionState.Deny;
                }
                _cache[useroid] = rights;
            }
            return rights;
        }

        public PermissionSelection GetEffectiveRights(Oid useroid, Oid scopeoid)
        {
            return GetEffectiveSettings(useroid, scopeoid).Rights;
        }

        public Role GetEffectiveRole(Oid useroid, Oid scopeoid)
        {
            return GetEffectiveSettings(useroid, scopeoid).Role;
        }

        public Role GetRole(Oid useroid, Oid scopeoid)
        {
            object roleid;
            object owner;
            GetActualRole(useroid.Key, scopeoid.Key, out roleid, out owner);
            return MakeRole(roleid, owner);
        }

        public void SetRole(Oid useroid, Oid scopeoid, Role role)
        {
            SetRole(useroid.Key, scopeoid.Key, role.RoleID.Key, role.Owner);
        }

        private Role MakeRole(object roleid, object owner)
        {
            if (roleid != DB.Null)
                return new Role(new Oid(_roletype, (int)roleid), (bool)owner);
            return Role.Null;
        }

        private long GetUserPrivileges(object userid)
        {
            Batch batch = new Batch();

            Variable useridvar = batch.InputParameter("userid", DbType.Int32, userid);
            Variable privsvar = batch.OutputParameter("privileges", DbType.Int64);

            SimpleSelectStatement select = new SimpleSelectStatement();

            FromClause fromClause = select.From("Member_Now");
            fromClause.OnFieldEqual("ID", useridvar);
            JoinClause join = fromClause.Join("Role_Now");
            join.OnFieldsEqual("ID", "DefaultRoleID");
            select.Assign(privsvar, join["PrivilegesMask"]);

            batch.Statements.Add(select);

            _store.Execute(batch);

            return (long)privsvar.Value;
        }

        private EffectiveSettings GetEffectiveSettings(Oid useroid, Oid scopeoid)
        {
            System.Tuple<Oid, Oid> key = new System.Tuple<Oid, Oid>(useroid, scopeoid);
            EffectiveSettings settings = (EffectiveSettings)_cache[key];
            if (settings == null)
            {
                object roleid;
                object rightsmask;
                GetEffectiveACL(useroid.Key, scopeoid.Key, out roleid, out rightsmask);
                PermissionSelection rights = new PermissionSelection();
                if (rightsmask != DB.Null)
                {
                    long rmask = (long)rightsmask;
                    foreach (NamedBit bit in _rightsbits)
                    {
                        rights[bit] = (rmask & bit.Mask) != 0L ? PermissionState.Grant : PermissionState.Deny;
                    }
                }
                settings = new EffectiveSettings(MakeRole(roleid, rights.Has("OwnAssets")), rights);
                _cache[key] = settings;
            }
            return settings;
        }

        private void GetEffectiveACL(object userid, object scopeid, out object roleid, out object rights)
        {
            Batch batch = new Batch();

            Variable useridvar = batch.InputParameter("userid", DbType.Int32, userid);
            Variable scopeidvar = batch.InputParameter("scopeid", DbType.Int32, scopeid);
            Variable roleidvar = batch.OutputParameter("roleid", DbType.Int32);
            Variable rightsvar = batch.OutputParameter("rights", DbType.Int64);

            SimpleSelectStatement select = new SimpleSelectStatement();

            FromClause fromClause = select.From("EffectiveACL", "GetEffectiveACL");
            fromClause.OnFieldEqual("MemberID", useridvar);
            fromClause.OnFieldEqual("ScopeID", scopeidvar);
            select.Assign(roleidvar, fromClause["RoleID"]);
            select.Assign(rightsvar, fromClause["RightsMask"]);

            batch.Statements.Add(select);

            _store.Execute(batch);

            roleid = roleidvar.Value;
            rights = rightsvar.Value;
        }


        private void GetActualRole(object userid, object scopeid, out object roleid, out object owner)
        {
            Batch batch = new Batch();
            Variable useridvar = batch.InputParameter("userid", DbType.Int32, userid);
            Variable scopeidvar = batch.InputParameter("scopeid", DbType.Int32, scopeid);
            Variable roleidvar = batch.OutputParameter("roleid", DbType.Int32);
            Variable ownervar = batch.OutputParameter("owner", DbType.Boolean);

            SimpleSelectStatement select = new SimpleSelectStatement();
            FromClause fromClause = select.From("ScopeMemberACL");
            fromClause.OnFieldEqual("MemberID", useridvar);
            fromClause.OnFieldEqual("ScopeID", scopeidvar);
            select.Assign(roleidvar, fromClause["RoleID"]);
            select.Assign(ownervar, fromClause["Owner"]);

            batch.Statements.Add(select);

            _store.Execute(batch);

            roleid = roleidvar.Value;
            owner = ownervar.Value;
        }

        private void SetRole(object userid, object scopeid, object roleid, object owner)
        {
            Batch batch = new Batch();

            Variable useridvar = batch.InputParameter("userid", DbType.Int32, userid);
            Variable scopeidvar = batch.InputParameter("scopeid", DbType.Int32, scopeid);
            Variable roleidvar = batch.InputParameter("roleid", DbType.Int32, roleid);
            Variable ownervar = batch.InputParameter("owner", DbType.Boolean, owner);

            DeleteStatement delete = new DeleteStatement("ScopeMemberACL");
            delete.WhereFieldEqual("MemberID", useridvar);
            delete.WhereFieldEqual("ScopeID", scopeidvar);
            batch.Statements.Add(delete);

            InsertStatement insert = new InsertStatement("ScopeMemberACL");
            insert.Insert("MemberID", useridvar);
            insert.Insert("ScopeID", scopeidvar);
            insert.Insert("RoleID", roleidvar);
            insert.Insert("Owner", ownervar);

            IfStatement ifInsertRole = new IfStatement(Predicate.IsNotNull(roleidvar), insert);
            batch.Statements.Add(ifInsertRole);

            ProcedureStatement generate = new ProcedureStatement("Security_GenerateEffectiveACL");
            generate.Parameter(scopeidvar);
            generate.Parameter(useridvar);
            batch.Statements.Add(generate);

            _store.Execute(batch);
        }
        private class EffectiveSettings
        {
            public readonly Role Role;
            public readonly PermissionSelection Rights;

            public EffectiveSettings(Role role, PermissionSelection rights)
            {
                this.Role = role;
                this.Rights = rights;
            }
        }
    }
}
