using System.Collections.Generic;
using ElviRa;
using ElviRa.AssetRepository;
using ElviRa.AssetRepository.Bulk.Updaters;
using ElviRa.AssetRepository.Bulk.YamlCommands;
using ElviRa.AssetRepository.YamlCommands;
using ElviRa.Data;
using ElviRa.EventTracing;
using ElviRa.Infrastructure.Messaging;
using ElviRa.Meta;
using ElviRa.Retrieval;
using ElviRa.ServiceLocator;

/// <summary>
/// Plays the host program: one metamodel with its services, registered in the service locator the
/// way the host registers them for the asset repository, the bulk commands and the activity
/// handlers. Tests that use it run in the PostgreSQL collection, apart from each other.
/// </summary>
public class AssetHost : IPublishInternalMessages, TransactionTrace
{
    public readonly IMetaModel Meta = new MetaModel();
    public readonly Services Services;
    public readonly YamlQueryProcessor Queries;
    public readonly AssetRepository Repository;
    public readonly List<object> Published = new List<object>();
    public readonly Dictionary<string, object> Traced = new Dictionary<string, object>();

    public AssetHost(IDataStore store = null)
    {
        Services = new Services(Meta, store, null, Oid.Null);
        Queries = new YamlQueryProcessor(Meta, Services);
        var resolver = new Resolver();
        Repository = new AssetRepository(Meta, Services, Queries, this, resolver, this);
        Locator.Register<IMetaModel>(() => Meta);
        if (store != null)
            Locator.Register(() => store);
        Locator.Register(() => Services);
        Locator.Register<IServices>(() => Services);
        Locator.Register<IRetrieveData>(() => Services);
        Locator.Register<IMappingBuilder>(() => new MappingBuilder(Services, Meta));
        Locator.Register<IProcessYamlQuery>(() => Queries);
        Locator.Register<IAssetRepository>(() => Repository);
        Locator.Register<IYamlCommandFactory>(() => new YamlCommandFactory(resolver));
        Locator.Register(() => new ProjectedCommand(new YamlCommandFactory(resolver), Meta, Services));
        Locator.Register(() => new CreateCommand(Repository, Queries));
        Locator.Register(() => new QueryCommand(Queries));
        Locator.Register(() => new UpdateCommand(Meta, Services, Queries));
        Locator.Register(() => new OperationCommand(Meta, Services, Queries));
        Locator.Register<IBulkAttributeTypeUpdater>(AttributeType.Rank.ToString(), () => new RankAttributeTypeUpdater(Meta, Services));
    }

    /// <summary>
    /// An unsaved asset of the type, with the values set.
    /// </summary>
    public static StandardAsset NewAsset(IMetaModel meta, string type, params (string name, object value)[] values)
    {
        var asset = new StandardAsset(meta.GetAssetType(type));
        foreach (var (name, value) in values)
            asset.SetAttributeValue(name, value);
        return asset;
    }

    public void Publish<T>(T message) where T : class => Published.Add(message);

    public void AddContext(string key, object value) => Traced[key] = value;
}
