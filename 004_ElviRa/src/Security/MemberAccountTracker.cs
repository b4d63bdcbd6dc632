using System.Collections.Concurrent;
using ElviRa.Data;
using ElviRa.Eventing;
using ElviRa.Meta;
using ElviRa.Utility;

namespace ElviRa.Security {
    public class MemberAccountTracker : IMemberAccountTracker {
        public MemberAccountTracker(IMetaModel meta, ILocatorFor<IDataStore> dataStoreLocator, IDomainEvents events) {
            _meta = meta;
            _dataStoreLocator = dataStoreLocator;
            _memberType = _meta.GetAssetType("Member");
            _loginDisabled = _memberType.GetAttributeDefinition("IsLoginDisabled");
            _defaultRole = _memberType.GetAttributeDefinition("DefaultRole.Name");
            _profileKey = _memberType.GetAttributeDefinition("ProfileKey");

            events.MemberChanged += Reset;
        }

        private void Reset(object sender, MemberEventArgs args) {
            MemberAccount account;
            _cache.TryRemove((int)args.MemberOid.Key, out account);
        }

        public bool IsLoginAllowed(int memberId) { return LocateAccount(memberId).IsLoginAllowed; }
        public string DefaultRoleName(int memberId) { return LocateAccount(memberId).DefaultRoleName; }
        public string ProfileKey(int memberId) { return LocateAccount(memberId).ProfileKey; }

        private MemberAccount RetrieveAccount(int memberId) {
            ISelectStatement select = _meta.GetSelectStatement(_memberType, true, DB.Null, Oid.Null, false);
            select.Select(_loginDisabled);
            select.Select(_defaultRole);
            select.Select(_profileKey);
            select.Where(true, _memberType.IDAttribute, new Oid(_memberType, memberId));

            AssetList members = select.Execute(_dataStoreLocator.Resolve());
            MemberAccount account = new MemberAccount();
            if (members.Count > 0) {
                Asset member = members[0];
                object isLoginDisabled = member.GetAttributeValue(_loginDisabled);
                account.IsLoginAllowed = !(isLoginDisabled.IfNull(true));
                object defaultRoleName = member.GetAttributeValue(_defaultRole);
                account.DefaultRoleName = defaultRoleName.IfNull<string>(null);
                object profileKey = member.GetAttributeValue(_profileKey);
                account.ProfileKey = profileKey.IfNull<string>(null);
            }
            return account;
        }

        private MemberAccount LocateAccount(int memberId) { return _cache.GetOrAdd(memberId, RetrieveAccount); }

        private struct MemberAccount {
            public bool IsLoginAllowed;
            public string DefaultRoleName;
            public string ProfileKey;
        }
        

        private readonly ConcurrentDictionary<int, MemberAccount> _cache = new ConcurrentDictionary<int, MemberAccount>();
        private readonly IMetaModel _meta;
        private readonly ILocatorFor<IDataStore> _dataStoreLocator;
        private readonly IAssetType _memberType;
        private readonly IAttributeDefinition _loginDisabled;
        private readonly IAttributeDefinition _defaultRole;
        private readonly IAttributeDefinition _profileKey;
    }
}
