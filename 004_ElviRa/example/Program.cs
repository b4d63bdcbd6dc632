using System;
using System.Collections;
using System.IO;
using System.Linq;
using ElviRa.Profile;
using ElviRa.Profile.XML;
using ElviRa.AssetRepository;
using ElviRa.AssetRepository.Bulk;
using ElviRa.AssetRepository.Bulk.YamlCommands;
using ElviRa.AssetRepository.YamlCommands;
using ElviRa.EventTracing;
using ElviRa.Infrastructure.Messaging;
using ElviRa.Meta;
using ElviRa.ServiceLocator;
using ElviRa.Utility;
using Newtonsoft.Json.Linq;

namespace ElviRa.Example
{
    /// <summary>
    /// Usage: mono ElviRa.Example.exe [profile.xml]
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            var file = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "profile.xml");

            // A system profile: baseline values from XML, read and overridden by path.
            var store = new SystemProfileStore();
            store.LoadBaseline(new XmlProfileLoader(file, "/System"));
            var board = store.RootProfile["Board"];
            Console.WriteLine("Board: " + board.Value);
            foreach (IProfile column in new EnumeratedProfile(board["Columns"]))
                Console.WriteLine("  column " + column.Name + ": " + column.Value);
            board.Value = "Scrum";
            board.Value = null;
            Console.WriteLine("Board after override and clear: " + board.Value);

            // Lenient JSON: unquoted keys and single-quoted strings.
            var sprint = (IDictionary)Lson.Default.Parse("{ name: 'Sprint 7', days: 10, teams: [Red, 'Blue Team'] }");
            Console.WriteLine("Sprint: " + sprint["name"] + ", " + sprint["days"] + " days, teams " + string.Join(" and ", ((IList)sprint["teams"]).Cast<object>()));

            // Bulk YAML commands: create two assets, the second naming the first, and query them back.
            // The example plays the host: it registers the commands the repository resolves.
            var meta = new MetaModel();
            var services = new Services(meta, null, null, Oid.Null);
            var queries = new YamlQueryProcessor(meta, services);
            var resolver = new Resolver();
            var repository = new ElviRa.AssetRepository.AssetRepository(meta, services, queries, new InternalMessenger(), resolver, new NewRelicTransactionTrace());
            Locator.Register(() => new ProjectedCommand(new YamlCommandFactory(resolver), meta, services));
            Locator.Register(() => new CreateCommand(repository, queries));
            Locator.Register(() => new QueryCommand(queries));
            var summary = (ProcessBulkCommandResultSummary)repository.ProcessBulkCommand(
                "AssetType: Scope\nName: Project\n---\nAssetType: Story\nName: First story\nScope: Project\n---\nfrom: Story\nselect: [Name, Scope.Name]\n");
            Console.WriteLine("Created " + summary.AssetsCreated.Count + " assets");
            foreach (JObject row in summary.QueryResult.Results)
                Console.WriteLine("  " + row["_oid"] + ": " + row["Name"] + " in " + row["Scope.Name"]);
            return 0;
        }
    }
}
