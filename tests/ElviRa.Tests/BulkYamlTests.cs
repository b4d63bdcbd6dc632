/*
 * Drives the repository's bulk YAML command processor end to end. Documents separated by ---
 * create assets that refer to each other through @-names, then update, operate on and query them.
 * The returned summary is inspected as JSON. Only reads each asset back by type and name,
 * including deleted ones, so later asserts see what earlier commands wrote. Further tests check
 * that a failing document is reported by its index while the rest still run, and that preview
 * returns projections without saving.
 */
using System.Linq;
using ElviRa;
using ElviRa.AssetRepository;
using ElviRa.AssetRepository.Bulk;
using ElviRa.AssetRepository.Helpers;
using Newtonsoft.Json.Linq;
using Xunit;

[Collection("PostgreSQL")]
public class BulkYamlTests
{
    private readonly AssetHost _host = new AssetHost();

    private JObject Run(string yaml)
    {
        // A well-formed run yields a ProcessBulkCommandResultSummary; turning it into a JObject
        // lets the tests index its counts by property name.
        var result = _host.Repository.ProcessBulkCommand(yaml);
        Assert.IsType<ProcessBulkCommandResultSummary>(result);
        return JObject.FromObject(result);
    }

    private Asset Only(string type, string name, params string[] select)
    {
        // ConsiderDeleted lets an asset deleted by a bulk execute still be found, so its
        // AssetState can be checked.
        var query = new Query2(_host.Meta.GetAssetType(type)) { ConsiderDeleted = true };
        query.Filter.Include(query.AssetType.GetAttributeDefinition("Name"), name);
        foreach (var attribute in select)
            query.Select(attribute);
        // GetOnlyAsset means each type and name pair used in these tests must match exactly one
        // asset.
        return _host.Services.Retrieve(query).GetOnlyAsset();
    }

    private const string Creates = @"
""@ann"":
  AssetType: Member
  Name: Ann
---
""@project"":
  AssetType: Scope
  Name: Project
---
""@story"":
  AssetType: Story
  Name: First
  Description: an old text
  Scope: ""@project""
  Owners: [""@ann""]
  Children:
    - AssetType: Task
      Name: Its task
---
AssetType: Story
Name: Second
Scope: Project
";

    [Fact]
    public void CreatesUpdatesOperatesAndQueriesInOneRun()
    {
        var created = Run(Creates);
        Assert.Equal(5, (int)created["AssetsCreated"]["Count"]);
        var first = Only("Story", "First", "Scope", "Owners", "Children", "Description");
        var ann = Only("Member", "Ann");
        Assert.Equal(Only("Scope", "Project").Oid.Momentless, first.GetAttributeValue("Scope"));
        Assert.Equal(new object[] { ann.Oid.Momentless }, first.GetAttributeValues("Owners").Cast<object>());
        Assert.Equal(Only("Task", "Its task").Oid.Momentless, Assert.Single(first.GetAttributeValues("Children")));
        Assert.Equal(Only("Scope", "Project").Oid.Momentless, Only("Story", "Second", "Scope").GetAttributeValue("Scope"));

        var changed = Run(@"
from: Story
where:
  Scope: ""@project""
update:
  Description:
    find: old
    replace: new
  Owners:
    remove: [""@ann""]
---
from: Story
where:
  Name: Second
execute:
  op: Delete
---
from: Story
select: [Name, Description]
sort: [-Name]
");
        Assert.Equal(2, (int)changed["AssetsModified"]["Count"]);
        Assert.Equal(1, (int)changed["AssetsOperatedOn"]["Count"]);
        // find/replace works on substrings, so "old" inside "an old text" becomes "new", giving
        // "an new text".
        Assert.Equal("an new text", Only("Story", "First", "Description").GetAttributeValue("Description"));
        Assert.Empty(Only("Story", "First", "Owners").GetAttributeValues("Owners"));
        Assert.Equal(AssetState.Deleted, Only("Story", "Second", "AssetState").GetAttributeValue("AssetState"));
        // The query sorts by Name descending, but Second was deleted by the previous document, so
        // only First comes back; each row carries its oid token as _oid.
        var row = (JObject)Assert.Single((JArray)changed["QueryResult"]["Results"]);
        Assert.Equal("First", (string)row["Name"]);
        Assert.Equal(first.Oid.Momentless.Token, (string)row["_oid"]);
        Assert.Equal(2, _host.Traced["v1.bulk.result.AssetsModified"]);
        // The last completion event published for the run must report full progress.
        var progress = _host.Published.OfType<Events.AssetRepositoryCommandCompleted>().Last().ItemProgress;
        Assert.Equal(4, progress.ItemNumber);
        Assert.Equal(100.0, progress.PercentComplete);
    }

    [Fact]
    public void PlainValuesInAnUpdateAreSet()
    {
        Run("AssetType: Story\nName: Plain\n");
        // A document keyed by oid targets that asset directly, and a plain scalar under update
        // sets the value instead of doing a find/replace.
        var result = Run("oid: " + Only("Story", "Plain").Oid.Momentless.Token + "\nupdate:\n  Description: set plainly\n");
        Assert.Equal(1, (int)result["AssetsModified"]["Count"]);
        Assert.Equal("set plainly", Only("Story", "Plain", "Description").GetAttributeValue("Description"));
    }

    [Fact]
    public void FailuresAreReportedPerCommandAndTheRestRuns()
    {
        var result = Run(@"
AssetType: Story
Name: Fine
---
AssetType: Story
Name: Broken
Nope: x
---
config:
  counts-only: true
");
        Assert.Equal(1, (int)result["AssetsCreated"]["Count"]);
        // The counts-only config document keeps the counts in the summary but leaves out the
        // OidTokens list.
        Assert.Null(result["AssetsCreated"]["OidTokens"]);
        var failure = (JObject)Assert.Single((JArray)result["CommandFailures"]["Commands"]);
        // sourceCommandIndex is zero-based: the Broken document is the second one, so its index is
        // 1, and the message must name the unknown attribute Nope.
        Assert.Equal(1, (int)failure["error"]["sourceCommandIndex"]);
        Assert.Contains("Nope", (string)failure["error"]["message"]);
        // A YAML sequence instead of a mapping yields a plain CommandResult rather than a summary.
        Assert.IsType<CommandResult>(_host.Repository.ProcessBulkCommand("- not: a mapping"));
    }

    [Fact]
    public void PreviewShowsTheProjectionWithoutSaving()
    {
        var preview = JArray.Parse((string)_host.Repository.ProcessBulkCommandForPreview(@"
""@story"":
  AssetType: Story
  Name: Parent
  Children:
    - AssetType: Task
      Name: Child
"));
        var projection = (JObject)Assert.Single(preview);
        Assert.Equal("Parent", (string)projection["@story"]["Name"]);
        // Preview does not inline children under their parent; the child becomes its own
        // projection, and its #ContextOid points back at @story.
        Assert.Null(projection["@story"]["Children"]);
        var child = projection.Properties().Single(property => property.Name != "@story").Value;
        Assert.Equal("@story", (string)child["#ContextOid"]);
        // Nothing can be queried afterwards, which shows that preview did not persist the
        // projection.
        Assert.Empty(_host.Queries.Retrieve("from: BaseAsset"));
    }
}
