using ElviRa.AssetRepository.Helpers;
using YamlDotNet.RepresentationModel;

namespace ElviRa.AssetRepository.Bulk.YamlCommands
{
    /// <summary>
    /// Process update commands aliased with "<<<"
    /// </summary>
    public partial class AliasedCommand : IYamlCommand
    {
    }
}
