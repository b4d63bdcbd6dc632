/*
 * Exercises Services built with no data store and acting as Oid.Null. The tests cover
 * QueryRunner's select, filter, order and existence checks; batch saves that give all their assets
 * one moment; historical versions that can be read but not saved; and MappingBuilder, which fills
 * DTOs from their attribute annotations. MappingBuilder also handles relation paths, paging with
 * totals, reads as of a moment, deleted assets and parent trees.
 */
using System.Collections.Generic;
using System.Linq;
using ElviRa;
using ElviRa.Meta;
using ElviRa.Querying;
using ElviRa.Retrieval;
using Xunit;

public class AssetServicesTests
{
    private readonly IMetaModel _meta = new MetaModel();
    private readonly Services _services;

    public AssetServicesTests()
    {
        _services = new Services(_meta, null, null, Oid.Null);
    }

    /// <summary>
    /// Returns the saved oid's Momentless form. Later filters, relation values and DoesExist use
    /// that form.
    /// </summary>
    private Oid Create(string type, params (string name, object value)[] values) => _services.Save(AssetHost.NewAsset(_meta, type, values)).Momentless;

    private IAttributeDefinition Def(string token) => _meta.GetAttributeDefinition(token);

    [Fact]
    public void QueryRunnerSelectsFiltersAndOrders()
    {
        Create("Story", ("Name", "B"), ("Estimate", 5));
        Create("Story", ("Name", "A"), ("Estimate", 3));
        var small = Create("Story", ("Name", "C"), ("Estimate", 1));

        var name = Def("Story.Name");
        var estimate = Def("Story.Estimate");
        // Estimates 5, 3 and 1 leave A and B after the ≥3 filter, ordered by name. Into adds one
        // list per asset holding only its name.
        var names = new QueryRunner(_services).Select(name, estimate).Where(estimate.GreaterThanOrEqualTo(3)).OrderBy(name)
            .Into<List<object>>((asset, row) => row.Add(asset.GetAttributeValue(name)));
        Assert.Equal(new[] { "A", "B" }, names.Select(row => row.Single()));

        Assert.True(new QueryRunner(_services).DoesExist(small));
        // No story with id 4711 was created, so DoesExist must report false.
        Assert.False(new QueryRunner(_services).DoesExist(new Oid(_meta.GetAssetType("Story"), 4711)));
        Assert.Single(new QueryRunner(_services).Select(name).Where(estimate.LessThanOrEqualTo(1)).Assets);
        // Excludes drops the one asset named C and keeps the other two.
        Assert.Equal(2, new QueryRunner(_services).Select(name).Where(name.Excludes("C")).Assets.Count);
    }

    [Fact]
    public void BatchSaveGivesEveryAssetOneMoment()
    {
        var story = Create("Story", ("Name", "S1"));
        var batch = _services.CreateBatchSave("two at once");
        var scope = new StandardAsset(_meta.GetAssetType("Scope"));
        scope.SetAttributeValue("Name", "Project");
        // The relation is set only from the scope's side through Workitems. The check at the end
        // reads it back from the story's Scope attribute.
        scope.SetAttributeValue("Workitems", new[] { story });
        var other = new StandardAsset(_meta.GetAssetType("Story"));
        other.SetAttributeValue("Name", "S2");
        batch.SaveAsset(scope);
        batch.SaveAsset(other);
        batch.Execute();

        Assert.False(scope.Oid.IsNull);
        // Both assets saved by one Execute share a single moment.
        Assert.Equal(scope.Oid.Moment, other.Oid.Moment);
        // After the batch runs, the saved value no longer counts as changed.
        Assert.False(scope.GetAttribute("Name").HasChanged);
        var query = new Query2(story);
        query.Select(Def("Story.Scope"));
        Assert.Equal(scope.Oid.Momentless, _services.Retrieve(query).GetOnlyAsset().GetAttributeValue("Scope"));
    }

    [Fact]
    public void VersionReadFromHistoryIsViewOnlyAndRefusedOnSave()
    {
        var story = Create("Story", ("Name", "Old"));
        var update = new StandardAsset(story);
        update.SetAttributeValue("Name", "New");
        _services.Save(update);

        // A historical query returns one asset per version, oldest first.
        var history = new Query2(story) { IsHistorical = true };
        history.Select(Def("Story.Name"));
        var versions = _services.Retrieve(history).Assets;
        Assert.Equal(new[] { "Old", "New" }, versions.Select(asset => asset.GetAttributeValue("Name")));
        var old = versions[0];
        old.SetAttributeValue("Name", "Again");
        // The old version can be changed in memory, but saving it throws DataException and leaves
        // the in-memory value as set.
        Assert.Throws<DataException>(() => _services.Save(old));
        Assert.Equal("Again", old.GetAttributeValue("Name"));
    }

    /// <summary>
    /// Maps Story assets by annotation. A bare AttributeDefinition uses the property name.
    /// "Scope.Name" reads through the Scope relation. The Oid property receives a token that starts
    /// with the asset's momentless token followed by a colon.
    /// </summary>
    [AssetType("Story")]
    public class StoryDto
    {
        [Oid] public string Id { get; set; }
        [AttributeDefinition] public string Name { get; set; }
        [AttributeDefinition("Scope.Name")] public string ScopeName { get; set; }
        [AttributeDefinition("Estimate")] public double? Estimate { get; set; }
        [AttributeDefinition("Owners")] public List<Oid> Owners { get; set; }
    }

    [Fact]
    public void MappingRetrievesDtosByTheirAttributes()
    {
        var scope = Create("Scope", ("Name", "Project"));
        var member = Create("Member", ("Name", "Ann"));
        var first = Create("Story", ("Name", "First"), ("Scope", scope), ("Estimate", 2));
        Create("Story", ("Name", "Second"), ("Scope", scope));
        Create("Story", ("Name", "Elsewhere"));
        var owned = new StandardAsset(first);
        owned.AddAttributeValue("Owners", member);
        _services.Save(owned);

        // Filtering on the scope token leaves out the story in no scope. The descending sort puts
        // "Second" before "First".
        var dtos = new MappingBuilder(_services, _meta).For<StoryDto>().Where("Scope", scope.Token).OrderBy("Name", Order.Descending).Retrieve();
        Assert.Equal(new[] { "Second", "First" }, dtos.Select(dto => dto.Name));
        Assert.All(dtos, dto => Assert.Equal("Project", dto.ScopeName));
        Assert.Equal(2.0, dtos[1].Estimate);
        // A story saved without an estimate maps to null in the nullable property.
        Assert.Null(dtos[0].Estimate);
        Assert.Equal(new[] { member }, dtos[1].Owners);
        Assert.StartsWith(first.Token + ":", dtos[1].Id);

        // The total counts all three stories, including the one outside the scope, while the page
        // holds one row.
        var page = new MappingBuilder(_services, _meta).For<StoryDto>().Paging(1, 1).IncludeTotalCount().RetrievePagedResult();
        Assert.Equal(3, page.Total);
        Assert.Equal("Second", Assert.Single(page.Rows).Name);
    }

    [Fact]
    public void MappingReadsAsOfAMomentAndDeletedOnlyWhenAsked()
    {
        var story = Create("Story", ("Name", "Before"));
        var renamed = new StandardAsset(story);
        renamed.SetAttributeValue("Name", "After");
        // The moment of the rename. One moment earlier the story still had its first name.
        var moment = (int)_services.Save(renamed).Moment;
        _meta.GetOperation("Story.Delete").Execute(story, _services, null, "gone");

        var mapping = new MappingBuilder(_services, _meta);
        // Deleted assets are left out unless IncludeDeleted is asked for, and then the latest name
        // is returned.
        Assert.Empty(mapping.For<StoryDto>().Retrieve());
        Assert.Equal("After", Assert.Single(mapping.For<StoryDto>().IncludeDeleted().Retrieve()).Name);
        Assert.Equal("Before", mapping.For<StoryDto>().AsOf(moment - 1).Retrieve(story.Token).Name);
        // Retrieving a deleted asset by token without IncludeDeleted throws AssetMissingException
        // instead of returning null.
        Assert.Throws<AssetMissingException>(() => mapping.For<StoryDto>().Retrieve(story.Token));
    }

    [Fact]
    public void MappingTreeVisitsChildrenBelowTheirParents()
    {
        var root = Create("Scope", ("Name", "Root"));
        var child = Create("Scope", ("Name", "Child"), ("Parent", root));
        Create("Scope", ("Name", "Grandchild"), ("Parent", child));
        var visits = new List<string>();
        // ScopeDto has no AssetType attribute, so the type is named here. The callback gets each
        // item, its parent (null for the root) and its depth, while Retrieve returns only the
        // root.
        var roots = new MappingBuilder(_services, _meta).For<ScopeDto>("Scope")
            .TreeBy("Parent", true, (item, parent, depth) => visits.Add(item.Name + "<" + parent?.Name + ":" + depth)).Retrieve();
        Assert.Equal("Root", Assert.Single(roots).Name);
        Assert.Equal(new[] { "Root<:0", "Child<Root:1", "Grandchild<Child:2" }, visits);
    }

    public class ScopeDto
    {
        [AttributeDefinition] public string Name { get; set; }
    }
}
