/*
 * Chooses the command handler for a YAML node. It checks the unaliased node content against each
 * command kind in a fixed order and resolves the matching command type from the service locator.
 */
using ElviRa.AssetRepository.Helpers;
using ElviRa.ServiceLocator;
using YamlDotNet.RepresentationModel;

namespace ElviRa.AssetRepository.Bulk.YamlCommands
{
    public class YamlCommandFactory : IYamlCommandFactory
    {
        private readonly IResolver _serviceLocator;

        public YamlCommandFactory(IResolver serviceLocator)
        {
            _serviceLocator = serviceLocator;
        }

        public IYamlCommand GetYamlCommand(YamlMappingNode aliasedNode)
        {
            // QueryCommand is the default when no check matches. The first check that matches
            // wins, so config is tested before update, operation, query and create.
            IYamlCommand yamlCommand = _serviceLocator.Resolve<QueryCommand>();

            var node = aliasedNode.GetAliasedNodeContent();

            if (node.IsConfig())
            {
                yamlCommand = _serviceLocator.Resolve<ConfigCommand>();
            }
            else if (node.IsUpdateCommand())
            {
                yamlCommand = _serviceLocator.Resolve<UpdateCommand>();
            }
            else if (node.IsOperationCommand())
            {
                yamlCommand = _serviceLocator.Resolve<OperationCommand>();
            }
            else if (node.IsQuery())
            {
                yamlCommand = _serviceLocator.Resolve<QueryCommand>();
            }
            else if (node.IsCreateCommand())
            {
                yamlCommand = _serviceLocator.Resolve<CreateCommand>();
            }

            return yamlCommand;
        }
    }
}
