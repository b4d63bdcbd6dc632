using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using ElviRa.AssetRepository.Bulk;
using ElviRa.AssetRepository.Bulk.YamlCommands;
using ElviRa.AssetRepository.Helpers;
using ElviRa.Meta;
using Newtonsoft.Json.Linq;
using YamlDotNet.RepresentationModel;

namespace ElviRa.AssetRepository.YamlCommands
{
    /// <summary>
    /// One document of a bulk command, as its command will see it (a create command flattened into
    /// its assets, by alias), then the results of running it.
    /// </summary>
    public class ProjectedCommand
    {
        private readonly IYamlCommandFactory _factory;
        private readonly IMetaModel _metaModel;
        private readonly IServices _services;
        private readonly ResultTracking _results = new ResultTracking();
        private readonly List<JObject> _failures = new List<JObject>();
        private IYamlCommand _command;
        private AliasDict _aliasDict;

        public ProjectedCommand(IYamlCommandFactory factory, IMetaModel metaModel, IServices services)
        {
            _factory = factory;
            _metaModel = metaModel;
            _services = services;
        }

        public YamlMappingNode Projection { get; private set; }

        public IConfigCommand ConfigCommand => _command as IConfigCommand;

        /// <summary>
        /// The asset-level commands known before running: one per asset of a create command, none
        /// for a configuration or for a command whose query finds its assets (each adds itself as
        /// it is found), else one.
        /// </summary>
        public int TotalOperations
        {
            get
            {
                if (_command is CreateCommand)
                    return Projection.Children.Count;
                var content = Projection.GetAliasedNodeContent();
                bool found = (_command is UpdateCommand && !content.IsUpdateProjection())
                    || (_command is OperationCommand && !content.MapContainsKey(AssetRepositoryConstants.AssetOidKey));
                return _command is ConfigCommand || found ? 0 : 1;
            }
        }

        public void Project(YamlMappingNode node, AliasDict aliasDict)
        {
            _aliasDict = aliasDict;
            _command = _factory.GetYamlCommand(node);
            Projection = (_command is CreateCommand ? ProjectAssetCreateCommands.Project(node, _metaModel, _services) : node).ApplyAliases(aliasDict);
        }

        /// <summary>
        /// Runs the command, with the aliases earlier documents made applied; each asset-level
        /// command reports its progress, and a failed one is kept, with the error and the
        /// document's index, instead of stopping the others.
        /// </summary>
        public void ProcessCommands(ListProcessingProgressEstimator estimator, int sourceCommandIndex, Action<ListProcessingItemProgress> publish)
        {
            _command.Handle((run, node, results, found) =>
            {
                if (found)
                    estimator.Lengthen(1);
                var result = run(node);
                if (result.Success == true)
                    results.Add(result.Result);
                else if (result.Success == false)
                    _failures.Add(YamlCommandResultHelper.CreateFailedCommandOutputNode(node, sourceCommandIndex, result.Exception));
                publish(estimator.ItemCompleted());
            }, Projection.ApplyAliases(_aliasDict), _aliasDict, _results);
        }

        public IEnumerable<string> GetCreateCommandResults() => _results.CreatedOidTokens;

        public IEnumerable<string> GetUpdateCommandResults() => _results.UpdatedOidTokens;

        public IEnumerable<string> GetOperationCommandResults() => _results.OperatedOidTokens;

        public IEnumerable<IEnumerable<object>> GetResultsFromQueryCommands() => _results.QueryResults;

        public IEnumerable<JObject> GetFailedCommands() => _failures;
    }
}
