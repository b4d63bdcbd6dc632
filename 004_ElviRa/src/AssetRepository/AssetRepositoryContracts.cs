using System;
using System.Collections.Generic;
using System.Diagnostics;

namespace ElviRa.AssetRepository
{
    public interface IAssetRepository
    {
        IAssetBase Create(IAssetBase asset);
        IAssetBase Create(string assetTypeName, object attributes);
        IAssetBase New(string assetTypeName, object attributes = null);
    }

    public interface IQuerySecurityRole
    {
        IRole GetEffectiveRole(string memberOidToken, string scopeOidToken);
    }

    public interface IFluentQueryBuilder
    {
        IFluentQueryBuilder From(object assetSource);
        IFluentQueryBuilder Select(params object[] selections);
        IFluentQueryBuilder Filter(params string[] filterTokens);
        IFluentQueryBuilder Include(string attributeName, object value);
        IFluentQueryBuilder Page(int size, int start = 0);
        IFluentQueryBuilder Sort(string attributeName);
        IList<IAssetBase> Retrieve();
    }

    public class InclusionTerm
    {
        public string AttributeName { get; set; }
        public object Value { get; set; }
    }

    /// <summary>
    /// The YAML query language: each document of a query is one query, whose results are assets.
    /// </summary>
    public interface IProcessYamlQuery
    {
        IEnumerable<object> Retrieve(string yaml);

        /// <summary>
        /// The results as JSON: an array per document, of an object per asset.
        /// </summary>
        string RetrieveRaw(string yaml);
    }

    /// <summary>
    /// Messages the repository publishes while it works through a bulk command.
    /// </summary>
    public static class Events
    {
        public class AssetRepositoryCommandCompleted
        {
            public ListProcessingItemProgress ItemProgress { get; set; }
        }

        public class AssetRepositoryJobCommandCompleted
        {
            public string JobId { get; set; }
            public ListProcessingItemProgress ItemProgress { get; set; }
        }
    }

    public class ListProcessingItemProgress
    {
        public int ItemNumber { get; set; }
        public int TotalItems { get; set; }
        public double PercentComplete { get; set; }
        public TimeSpan EstimatedTimeRemaining { get; set; }
    }

    /// <summary>
    /// Counts the items of a list as they complete and estimates the time left from the average
    /// so far. Items found on the way (a query's matches) lengthen the list.
    /// </summary>
    public class ListProcessingProgressEstimator
    {
        private readonly Stopwatch _watch = new Stopwatch();
        private int _total;
        private int _done;

        public void BeginList(int total)
        {
            _total = total;
            _done = 0;
            _watch.Restart();
        }

        public void Lengthen(int items)
        {
            _total += items;
        }

        public ListProcessingItemProgress ItemCompleted()
        {
            _done++;
            _total = Math.Max(_total, _done);
            var perItem = TimeSpan.FromTicks(_watch.Elapsed.Ticks / _done);
            return new ListProcessingItemProgress
            {
                ItemNumber = _done,
                TotalItems = _total,
                PercentComplete = 100.0 * _done / _total,
                EstimatedTimeRemaining = TimeSpan.FromTicks(perItem.Ticks * (_total - _done))
            };
        }
    }
}

namespace ElviRa.AssetRepository.Helpers
{
    using YamlDotNet.RepresentationModel;

    /// <summary>
    /// One asset of a create command, under the alias its attributes are known by.
    /// </summary>
    public class AssetAlias
    {
        public string Alias { get; set; }
        public YamlMappingNode Attributes { get; set; }
    }

    /// <summary>
    /// What one bulk command document did, by kind.
    /// </summary>
    public class ResultTracking
    {
        public List<string> CreatedOidTokens { get; } = new List<string>();
        public List<string> UpdatedOidTokens { get; } = new List<string>();
        public List<string> OperatedOidTokens { get; } = new List<string>();
        public List<IEnumerable<object>> QueryResults { get; } = new List<IEnumerable<object>>();
    }
}

namespace ElviRa.AssetRepository.Bulk.Updaters
{
    /// <summary>
    /// Applies an update given as an object, such as a rank "before: Story:1001", to one kind of
    /// attribute; registered under the attribute type's name.
    /// </summary>
    public interface IBulkAttributeTypeUpdater
    {
        void Update(Oid assetToUpdateOid, IAttributeDefinition attribDef, IDictionary<string, object> args);
    }
}
