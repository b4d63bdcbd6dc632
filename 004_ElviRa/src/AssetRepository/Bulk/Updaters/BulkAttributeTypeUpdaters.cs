/*
 * Looks up the bulk updater for an attribute type by resolving IBulkAttributeTypeUpdater from the
 * service locator under the type's name.
 */
using ElviRa.ServiceLocator;

namespace ElviRa.AssetRepository.Bulk.Updaters
{
    public static class BulkAttributeTypeUpdaters
    {
        public static IBulkAttributeTypeUpdater FindUpdaterForAttributeType(AttributeType attributeType)
        {
            var updater = Locator.Resolve<IBulkAttributeTypeUpdater>(attributeType.ToString());
            return updater;
        }
    }
}
