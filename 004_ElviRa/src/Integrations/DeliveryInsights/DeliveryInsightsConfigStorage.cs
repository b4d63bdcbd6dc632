/*
 * Stores the global Delivery Insights settings as one document under a fixed key, and reports on
 * each read whether the integration may be used. Availability comes from a configuration flag and
 * overrides whatever availability was saved.
 */
using System;
using ElviRa.DocumentStorage;
using ElviRa.Utility;

namespace ElviRa.Integrations.DeliveryInsights
{
    public class DeliveryInsightsConfigDTO
    {
        /// <summary>
        /// Defaults to unavailable, disabled and invalid, with an empty URL and token.
        /// CanManageDeliveryInsights keeps the bool default of false.
        /// </summary>
        public DeliveryInsightsConfigDTO()
        {
            IsAvailable = false;
            IsEnabled = false;
            IsValid = false;
            ContinuumInstanceUrl = string.Empty;
            ContinuumInstanceToken = string.Empty;
        }

        public bool IsAvailable { get; set; }
        public bool IsEnabled { get; set; }
        public bool IsValid { get; set; }
        public string ContinuumInstanceUrl { get; set; }
        public string ContinuumInstanceToken { get; set; }
        public bool CanManageDeliveryInsights { get; set; }
    }

    public class DeliveryInsightsConfigStorage : IDeliveryInsightsConfigStorage
    {
        /// <summary>
        /// A single fixed key, so this class only ever reads and writes one record in the realm,
        /// and each Save overwrites it.
        /// </summary>
        private static readonly string Key = Guid.Empty.ToString();
        private static readonly string TYPE_REALM_GLOBAL = "DeliveryStream.ConfigGlobal";

        private readonly IConfigRepository _configRepository;
        private IProvideConfigurationData _configuration;

        public DeliveryInsightsConfigStorage(IConfigRepository configRepository, IProvideConfigurationData configuration)
        {
            _configRepository = configRepository;
            _configuration = configuration;
        }

        public DeliveryInsightsConfigDTO GetGlobalConfig()
        {
            var config = _configRepository.RetrieveGlobal<DeliveryInsightsConfigDTO>(TYPE_REALM_GLOBAL, Key);
            if (config == null)
            {
                config = new DeliveryInsightsConfigDTO { IsAvailable = IsDeliveryStreamAvailable(), IsEnabled = false, IsValid = false };
            }

            // This applies to stored and default configs alike. For example, with
            // IsDeliveryStreamEnabled set to false, a stored IsEnabled=true is returned as false.
            config.IsAvailable = IsDeliveryStreamAvailable();
            config.IsEnabled = config.IsAvailable && config.IsEnabled;
            return config;
        }

        public void Save(DeliveryInsightsConfigDTO config)
        {
            _configRepository.StoreGlobal(TYPE_REALM_GLOBAL, Key, config);
        }

        private bool IsDeliveryStreamAvailable()
        {
            // A missing setting counts as available.
            return _configuration.GetBool("IsDeliveryStreamEnabled", true);
        }
    }
}
