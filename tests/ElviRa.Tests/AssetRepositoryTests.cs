/*
 * Drives the AssetRepository built by AssetHost, which xUnit creates anew for each test with no
 * data store. The repository creates assets by type and anonymous values, or from an asset built
 * with New. It runs YAML queries through QueryDirect and fluent queries through Query, answers a
 * member's effective role in a scope, and applies bulk YAML commands that move an asset's rank
 * before or after another.
 */
using System.Linq;
using ElviRa;
using ElviRa.AssetRepository;
using Newtonsoft.Json.Linq;
using Xunit;

[Collection("PostgreSQL")]
public class AssetRepositoryTests
{
    private readonly AssetHost _host = new AssetHost();

    [Fact]
    public void CreatesQueriesAndAnswersTheEffectiveRole()
    {
        var repository = _host.Repository;
        var role = repository.Create("Role", new { Name = "Developer" }).OidToken;
        var member = repository.Create("Member", new { Name = "Ann", DefaultRole = role }).OidToken;
        var scope = repository.Create(repository.New("Scope", new { Name = "Project", Owner = member })).OidToken;
        // Scope is given by name here. The later query filtered by the scope's oid finds this
        // story, so the name resolves to that scope.
        var story = repository.New("Story", new { Name = "First", Scope = "Project", Estimate = 3 });
        story.AddRelatedAssetByReference("Owners", member);
        var first = repository.Create(story);
        repository.Create("Story", new { Name = "Second", Scope = scope, Estimate = 1 });

        Assert.Matches("^Story:[0-9]+$", first.OidToken);
        Assert.Equal("First", first["Name"]);

        // QueryDirect returns a JSON array with one result set per query. The single YAML query
        // yields one set, checked next.
        var raw = JArray.Parse(repository.QueryDirect("from: Story\nselect: [Name, Owners]\nwhere:\n  Scope: " + scope + "\nsort: [Name]"));
        var rows = (JArray)Assert.Single(raw);
        Assert.Equal(new[] { "First", "Second" }, rows.Select(row => (string)row["Name"]));
        // Relation values come back as oid tokens.
        Assert.Equal(member, (string)rows[0]["Owners"].Single());

        // Only the story with estimate 3 passes the filter. Estimates are returned as doubles, so
        // the value is 3.0.
        var found = repository.Query("Story").Select("Name", "Estimate").Filter("Estimate>'2'").Retrieve();
        Assert.Equal(first.OidToken, Assert.Single(found).OidToken);
        Assert.Equal(3.0, found[0]["Estimate"]);
        // Sorted by descending name, "Second" comes first. With Page(1) the test expects only that
        // one row.
        var paged = repository.Query("Story").Select("Name").Sort("-Name").Page(1).Retrieve();
        Assert.Equal("Second", Assert.Single(paged)["Name"]);
        Assert.Equal("First", Assert.Single(repository.Query(first.OidToken).Select("Name").Retrieve())["Name"]);

        // The member has a default role and owns the scope. The effective role carries that role's
        // oid and marks the member as owner.
        var effective = repository.GetEffectiveRole(member, scope);
        Assert.Equal(role, effective.RoleID.Token);
        Assert.True(effective.Owner);
        // A member with no role and no ownership gets the shared Role.Null instance itself.
        Assert.Same(Role.Null, repository.GetEffectiveRole(repository.Create("Member", new { Name = "Bob" }).OidToken, scope));
    }

    [Fact]
    public void RankUpdatesPlaceAnAssetBeforeOrAfterAnother()
    {
        var repository = _host.Repository;
        var a = repository.Create("Story", new { Name = "A", Order = 10 }).OidToken;
        var b = repository.Create("Story", new { Name = "B", Order = 20 }).OidToken;
        var c = repository.Create("Story", new { Name = "C", Order = 30 }).OidToken;
        // Orders start at 10, 20, 30 for A, B, C. Placing C before A gives C, A, B. Then placing A
        // after B gives C, B, A.
        repository.ProcessBulkCommand("oid: " + c + "\nupdate:\n  Order:\n    before: " + a);
        repository.ProcessBulkCommand("oid: " + a + "\nupdate:\n  Order:\n    after: " + b);
        var ordered = repository.Query("Story").Select("Name").Sort("Order").Retrieve();
        Assert.Equal(new[] { "C", "B", "A" }, ordered.Select(asset => asset["Name"]));
    }
}
