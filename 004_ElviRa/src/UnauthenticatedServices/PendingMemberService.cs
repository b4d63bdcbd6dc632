/*
 * Looks up and completes a Member that has no Username yet, identified by an Oid token. Both
 * methods parse the token and query through BackdoorServices; Get returns the member with
 * Nickname, Name and Phone selected, or null, and Complete requires exactly one such member and
 * then writes username, password, name, nickname and phone in one save.
 */
using System.Linq;
using ElviRa.Data;
using ElviRa.Meta;

namespace ElviRa.UnauthenticatedServices
{
    public class PendingMemberService : IPendingMemberService
    {
        private readonly IDataStore _dataStore;
        private readonly IMetaModel _meta;
     
        public PendingMemberService(IDataStore dataStore, IMetaModel meta)
        {
            _dataStore = dataStore;
            _meta = meta;
        }

        public Asset Get (string memberOid)
        {
            BackdoorServices services = new BackdoorServices(_meta, _dataStore);
            Oid memberAssetOid = Oid.FromToken(memberOid, _meta);

            IAssetType memberAsset = _meta.GetAssetType("Member");

            Query2 query = new Query2(memberAssetOid);
            query.Select("Nickname");
            query.Select("Name");
            query.Select("Phone");
            query.Filter.Include(memberAsset.GetAttributeDefinition("Username"), Relational.Expression.Null());
            // Extra token filter on IsCollaborator and AssetState, with the Dead state written as
            // its numeric byte value.
            query.Filter2.FromToken(string.Format("Member.IsCollaborator='true'|Member.AssetState!='{0}'", (byte)AssetState.Dead), _meta);
            var pendingMemberQueryResult = services.Retrieve(query);
            return pendingMemberQueryResult.Assets.FirstOrDefault();
        }

        public void Complete(string memberOid, string username, string password, string name, string nickname, string phoneNumber)
        {
            BackdoorServices services = new BackdoorServices(_meta, _dataStore);
            Oid memberAssetOid = Oid.FromToken(memberOid, _meta);

            Query2 query = new Query2(memberAssetOid);
            query.Filter.Include(_meta.GetAssetType("Member").GetAttributeDefinition("Username"), Relational.Expression.Null());
            // Unlike Get, only the Username-null filter applies here, so the collaborator and
            // state conditions are not rechecked.
            var result = services.Retrieve(query);

            // Zero means the token matches no Member without a Username, for instance one already
            // completed.
            if (result.TotalAvailable != 1)
            {
                throw new DataException("InviteMember'Token'NotValid");
            }

            StandardAsset asset = new StandardAsset(memberAssetOid);
            asset.SetAttributeValue("Username", username);
            asset.SetAttributeValue("Password", password);
            asset.SetAttributeValue("Nickname", nickname);
            asset.SetAttributeValue("Name", name);
            asset.SetAttributeValue("Phone", phoneNumber);
            services.Save(asset, "Completing Member Invitation");
        }
    }
}
