/*
 * Storage contract that reads and saves the global Delivery Insights configuration.
 */
namespace ElviRa.Integrations.DeliveryInsights
{
    public interface IDeliveryInsightsConfigStorage
    {
        DeliveryInsightsConfigDTO GetGlobalConfig();
        void Save(DeliveryInsightsConfigDTO config);
    }
}
