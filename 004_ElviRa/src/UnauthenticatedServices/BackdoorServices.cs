/*
 * Services constructed with a null third argument and Oid.Null, adding nothing else.
 */
using ElviRa.Data;
using ElviRa.Meta;

namespace ElviRa.UnauthenticatedServices {
    public class BackdoorServices : Services {
        public BackdoorServices(IMetaModel metaModel, IDataStore dataStore)
            : base(metaModel, dataStore, null, Oid.Null) {}
    }
}
