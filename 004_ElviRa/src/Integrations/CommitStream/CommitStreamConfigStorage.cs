/*
 * Reads and writes CommitStream integration settings through the config repository. Global
 * settings live in one realm and per-team-room settings in another. Every read combines the stored
 * values with live availability, which comes from a configuration flag and the service URL
 * captured at construction. GetTeamRoomConfig and GetAssetDetailConfig both build on
 * GetGlobalConfig, so its availability rules apply to them too.
 */
using System.Linq;
using ElviRa.DocumentStorage;
using ElviRa.ServiceLocator;
using ElviRa.Utility;

namespace ElviRa.Integrations.CommitStream
{
    public class CommitStreamConfigStorage : ICommitStreamConfigStorage
    {
        /// <summary>
        /// Read once in the constructor. It is null when the setting is absent, which makes the
        /// integration unavailable.
        /// </summary>
        private readonly string SERVICE_URL;

        private static readonly string TYPE_REALM_GLOBAL = "CommitStream.ConfigGlobal";
        private static readonly string TYPE_REALM_TEAMROOM = "CommitStream.ConfigTeamRoom";
        private static readonly string SERVICE_ADMIN_BOOTSTRAP_PATH = "/js/adminBootstrap2.js";

        private IConfigRepository _configRepository;
        private IProvideConfigurationData _configuration;

        /// <summary>
        /// The flag defaults to true when unset, so a missing or blank service URL is what turns
        /// the integration off by default.
        /// </summary>
        private bool IsCommitStreamAvailable()
        {
            return _configuration.GetBool("IsCommitStreamEnabled", true) && !string.IsNullOrWhiteSpace(SERVICE_URL);
        }

        public CommitStreamConfigStorage(IConfigRepository configRepository, IProvideConfigurationData configuration)
        {
            _configRepository = configRepository;
            _configuration = configuration;
            SERVICE_URL = _configuration.GetString("CommitStream.ServiceUrl", null);
        }

        public CommitStreamConfigDTO GetGlobalConfig()
        {
            // Takes the first stored global record, if there is one. If none is stored, a disabled
            // default pointing at the current service URL is used.
            var config = _configRepository.RetrieveGlobal<CommitStreamConfigDTO>(TYPE_REALM_GLOBAL).Select(keyValue => keyValue.Value).FirstOrDefault();

            if (config == null)
            {
                config = new CommitStreamConfigDTO {serviceUrl = SERVICE_URL, enabled = false, configMode = CommitStreamConfigModeDTO.CreateInstance()};
            }
            if (config.configMode == null)
            {
                config.configMode = CommitStreamConfigModeDTO.CreateInstance();
            }

            // Availability from storage is not used; it is recomputed here, and enabled is forced
            // false when the integration is unavailable. For example, a stored enabled=true with a
            // blank URL comes back as enabled=false.
            config.available = IsCommitStreamAvailable();
            config.enabled = config.available && config.enabled;

            return config;
        }

        public CommitStreamConfigDTO GetTeamRoomConfig(string teamRoomOidToken)
        {
            var config = GetGlobalConfig();
            // A team room without its own stored mode falls back to a digest mode created for that
            // room.
            var configMode = _configRepository.RetrieveGlobal<CommitStreamConfigModeDTO>(TYPE_REALM_TEAMROOM, teamRoomOidToken);

            if (configMode == null)
            {
                configMode = CommitStreamConfigModeDTO.CreateDigest(teamRoomOidToken);
            }

            config.configMode = configMode;

            return config;
        }

        public void Save(CommitStreamConfigDTO config)
        {
            // Marks the caller's object as configured before storing it under its instance id.
            config.configured = true;

            _configRepository.StoreGlobal(TYPE_REALM_GLOBAL, config.instanceId.ToString(), config);
        }

        public void SaveTeamRoomConfig(CommitStreamConfigModeDTO config)
        {
            _configRepository.StoreGlobal(TYPE_REALM_TEAMROOM, config.teamRoomOidToken, config);
        }

        /// <summary>
        /// With no service URL set, this returns just the relative script path, because a null
        /// string concatenates as empty.
        /// </summary>
        public string GetAdminBootstrapPath()
        {
            return SERVICE_URL + SERVICE_ADMIN_BOOTSTRAP_PATH;
        }

        public CommitStreamAssetDetailConfigDTO GetAssetDetailConfig()
        {
            var config = new CommitStreamAssetDetailConfigDTO();
            var globalConfig = GetGlobalConfig();

            // Display and the connection details are filled in only when the global config is
            // enabled. Otherwise only Display=false is set.
            if (globalConfig.enabled)
            {
                config.Display = true;
                config.AppUrl = SERVICE_URL + "/app?newStyling=true";
                config.InstanceId = globalConfig.instanceId.ToString();
                config.ApiKey = globalConfig.apiKey.ToString();
            }
            else
            {
                config.Display = false;
            }

            return config;
        }
    }
}
