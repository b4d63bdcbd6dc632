using ElviRa.AssetRepository.Helpers;
using YamlDotNet.RepresentationModel;

namespace ElviRa.AssetRepository.Bulk.YamlCommands
{
    /// <summary>
    /// Command for configuring Bulk Asset manipulation
    /// </summary>
    public partial class ConfigCommand : IYamlCommand, IConfigCommand
    {
        /// <summary>
        /// Basic constructor, initializing <see cref="IncludeOidTokens" /> to true
        /// </summary>
        public ConfigCommand()
        {
            // OID tokens are included in results unless the config turns them off.
            IncludeOidTokens = true;
        }

        /// <summary>
        /// Configuration for including Oid tokens in the Bulk Asset result
        /// </summary>
        public bool IncludeOidTokens { get; set; }
    }
}
