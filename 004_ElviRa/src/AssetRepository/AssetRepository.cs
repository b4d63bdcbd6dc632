/*
 * Provides one service for creating assets, querying them directly or through a fluent builder,
 * looking up a member's effective role, and running bulk YAML command documents. A bulk request is
 * parsed into a YAML stream, and each document is projected into a ProjectedCommand against the
 * repository's shared AliasDict. The projected commands are then either turned into a JSON preview
 * or executed in document order. During execution their results are gathered into one traced
 * summary, and per-item progress is published as internal messages. Any exception during a bulk
 * request is returned as a failed CommandResult instead of being thrown.
 */
using System;
using System.Collections.Generic;
using ElviRa.Extensions;
using ElviRa.Utility.Extensions;
using ElviRa.Meta;
using ElviRa.AssetRepository.Bulk;
using ElviRa.AssetRepository.Helpers;
using ElviRa.ServiceLocator;
using ElviRa.EventTracing;
using ElviRa.Infrastructure.Messaging;

namespace ElviRa.AssetRepository
{
    public class AssetRepository : IAssetRepository, IQuerySecurityRole
    {
        private readonly IMetaModel _metaModel;
        private readonly IServices _services;
        private readonly IProcessYamlQuery _processYamlQuery;
        private readonly IPublishInternalMessages _messenger;
        /// <summary>
        /// A single estimator serves the repository instance, and ProcessProjectedCommands calls
        /// BeginList on it at the start of every bulk request.
        /// </summary>
        private readonly ListProcessingProgressEstimator _listProcessingProgressEstimator;
        private readonly IResolver _serviceLocator;
        /// <summary>
        /// Created once per repository and passed to every ProjectCommands call, so all documents
        /// of every bulk request handled by this instance are projected against the same AliasDict.
        /// </summary>
        private readonly AliasDict _aliasDict;
        private readonly TransactionTrace _transactionTrace;

        public AssetRepository(IMetaModel metaModel, IServices services, IProcessYamlQuery processYamlQuery, IPublishInternalMessages messenger, IResolver serviceLocator, TransactionTrace transactionTrace)
        {
            this._serviceLocator = serviceLocator;
            this._metaModel = metaModel;
            this._services = services;
            this._processYamlQuery = processYamlQuery;
            this._messenger = messenger;
            this._listProcessingProgressEstimator = new ListProcessingProgressEstimator();
            this._aliasDict = new AliasDict();
            this._transactionTrace = transactionTrace;
        }

        public IAssetBase Create(IAssetBase asset)
        {
            // Only the type name and attributes are forwarded; any OidToken already on the input
            // is not used, and a new AssetBase is returned.
            return Create(asset.AssetTypeName, asset.Attributes);
        }

        public IAssetBase Create(string assetTypeName, object attributes)
        {
            var output = CreateAssetsFromAttributes.Create(assetTypeName, attributes, _metaModel, _services);
            // The returned object carries the caller's attributes as given, not values read back
            // after saving; only OidToken comes from the created asset, in the momentless token
            // form.
            return new AssetBase(assetTypeName, attributes) { OidToken = output.Momentless.Token };
        }

        public string QueryDirect(string query)
        {
            return _processYamlQuery.RetrieveRaw(query);
        }

        /// <summary>
        /// Gets the effective role for a member in the scope.
        /// </summary>
        /// <param name="memberOidToken">the member Oid token</param>
        /// <param name="scopeOidToken">the scope Oid token</param>
        /// <returns>the highest role that the member has</returns>
        public IRole GetEffectiveRole(string memberOidToken, string scopeOidToken)
        {
            var services = ServiceLocator.Locator.Resolve<Services>();
            var memberOid = Oid.FromToken(memberOidToken, _metaModel);
            var scopeOid = Oid.FromToken(scopeOidToken, _metaModel);
            var effectiveRole = services.GetEffectiveRole(memberOid, scopeOid);
            return effectiveRole;
        }

        /// <summary>
        /// Builds an in-memory AssetBase only; unlike Create, nothing is sent to the services.
        /// </summary>
        public IAssetBase New(string assetTypeName, object attributes = null)
        {
            return new AssetBase(assetTypeName, attributes);
        }

        public IFluentQueryBuilder Query(object assetSource)
        {
            // Runs the built query through the services and converts each result into a detached
            // AssetBase keyed by the asset type token and the momentless Oid token.
            Func<IQuery2, IList<IAssetBase>> executeRetrieve = query =>
            {
                var assetList = _services.Retrieve(query);
                var result = new List<IAssetBase>(assetList.TotalAvailable);

                foreach (var asset in assetList.Assets)
                {
                    var assetBean = new AssetBase(asset.AssetType.Token, asset.Oid.Momentless.Token);
                    foreach (var attribute in asset.Attributes)
                    {
                        // Attributes are stored under their definition name, so if two attributes
                        // share a name, the later one in the sequence overwrites the earlier one.
                        assetBean[attribute.Definition.Name] = attribute.Value;
                    }

                    result.Add(assetBean);
                }

                return result;
            };

            // From validates and stores the source at once; the caller chains further calls on the
            // returned builder, and nothing is retrieved until Retrieve is called.
            return new FluentQueryBuilder<IQuery2>(_metaModel, executeRetrieve).From(assetSource);
        }

        /// <summary>
        /// Returns either a ProcessBulkCommandResultSummary or a failed CommandResult, so callers
        /// must check the runtime type.
        /// </summary>
        public object ProcessBulkCommand(object bulkCommands, string jobId = "")
        {
            try
            {
                var stream = YamlHelper.GetYamlStream(bulkCommands);

                // Every document is projected before any command runs, so a document that fails to
                // project aborts the whole request with no command executed.
                var projectedCommands = ProjectCommands(stream);

                return ProcessProjectedCommands(projectedCommands, DateTime.UtcNow, jobId);
            }
            catch (Exception ex)
            {
                return CommandResult.Failed(ex);
            }
        }

        public object ProcessBulkCommandForPreview(object bulkCommands)
        {
            try
            {
                var stream = YamlHelper.GetYamlStream(bulkCommands);

                var projectedCommands = ProjectCommands(stream);

                // Uses the same projection as ProcessBulkCommand but executes nothing; the
                // projected commands are only rendered as JSON.
                return GetProjectionsPreview(projectedCommands);
            }
            catch (Exception ex)
            {
                return CommandResult.Failed(ex);
            }
        }

        private IList<YamlCommands.ProjectedCommand> ProjectCommands(YamlDotNet.RepresentationModel.YamlStream stream)
        {
            var projectedCommands = new List<YamlCommands.ProjectedCommand>();
            stream.Documents.ForEach(item =>
            {
                // Each document's root must be a mapping node; a scalar or sequence root makes
                // this cast throw, which the calling method turns into a failed result.
                var rootNode = (YamlDotNet.RepresentationModel.YamlMappingNode)item.RootNode;
                var projectedCommand = _serviceLocator.Resolve<YamlCommands.ProjectedCommand>();
                projectedCommand.Project(rootNode, _aliasDict);
                projectedCommands.Add(projectedCommand);
            });
            return projectedCommands;
        }

        private static object GetProjectionsPreview(IEnumerable<YamlCommands.ProjectedCommand> projectedCommands)
        {
            var yamlString = YamlHelper.ConvertListOfYamlMappingNodesToYamlString(projectedCommands);

            var jsonString = YamlHelper.ConvertYamlStringToJsonString(yamlString);

            return jsonString;
        }

        private ProcessBulkCommandResultSummary ProcessProjectedCommands(IEnumerable<YamlCommands.ProjectedCommand> projectedCommands, DateTime createdDate, string jobId)
        {
            var totalOperations = 0;
            // The total number of operations across all documents is summed first so the estimator
            // can be started with the full size of the request.
            projectedCommands.ForEach(item => totalOperations += item.TotalOperations);

            var includeOidTokens = true;
            var createdOidTokens = new List<string>();
            var updatedOidTokens = new List<string>();
            var operatedOnOidTokens = new List<string>();
            var queryResultItems = new List<IEnumerable<object>>();
            var failedCommands = new List<Newtonsoft.Json.Linq.JObject>();

            _listProcessingProgressEstimator.BeginList(totalOperations);

            Action<ListProcessingItemProgress> publishMessage;
            // With no job id, progress is published as plain command-completed events; with a job
            // id, each event also carries that id so listeners can tie progress to the job.
            if (string.IsNullOrEmpty(jobId))
            {
                publishMessage = itemDetails => _messenger.Publish(new Events.AssetRepositoryCommandCompleted
                {
                    ItemProgress = itemDetails
                });
            }
            else
            {
                publishMessage = itemDetails => _messenger.Publish(new Events.AssetRepositoryJobCommandCompleted
                {
                    JobId = jobId,
                    ItemProgress = itemDetails
                });
            }

            // Zero-based position of the document within the stream; it is handed to each command
            // so its failures can report which document they came from.
            var sourceCommandIndex = 0;
            projectedCommands.ForEach(projectedCommand =>
            {
                projectedCommand.ProcessCommands(_listProcessingProgressEstimator, sourceCommandIndex, publishMessage);

                createdOidTokens.AddRange(projectedCommand.GetCreateCommandResults());
                updatedOidTokens.AddRange(projectedCommand.GetUpdateCommandResults());
                operatedOnOidTokens.AddRange(projectedCommand.GetOperationCommandResults());
                queryResultItems.AddRange(projectedCommand.GetResultsFromQueryCommands());
                failedCommands.AddRange(projectedCommand.GetFailedCommands());
                // The last document that has a config command decides includeOidTokens. For
                // example, if the second of three documents sets IncludeOidTokens to false, tokens
                // are left out of every category, including results from the first document.
                if (projectedCommand.ConfigCommand != null)
                {
                    includeOidTokens = projectedCommand.ConfigCommand.IncludeOidTokens;
                }

                sourceCommandIndex++;
            });

            // Result items are built only after all documents have run, so the final
            // includeOidTokens setting applies to the created, updated and operated-on categories
            // alike.
            var createdItems = YamlCommandResultHelper.CreateResultItem(createdOidTokens, includeOidTokens);
            var updatedItems = YamlCommandResultHelper.CreateResultItem(updatedOidTokens, includeOidTokens);
            var operatedItems = YamlCommandResultHelper.CreateResultItem(operatedOnOidTokens, includeOidTokens);
            var queryResultItem = new ProcessBulkCommandQueryResult(queryResultItems);
            var failedItems = YamlCommandResultHelper.CreateCommandFailuresResult(failedCommands);

            var processBulkCommandResultSummary = new ProcessBulkCommandResultSummary(createdDate, createdItems, updatedItems, operatedItems, queryResultItem, failedItems);

            processBulkCommandResultSummary.TraceProcessBulkCommandResultSummary(this._transactionTrace, "v1.bulk.result");

            return processBulkCommandResultSummary;
        }
    }
}
