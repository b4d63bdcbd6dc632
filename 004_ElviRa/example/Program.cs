/*
 * Runs a console tour of the library in one pass: it reads a system profile from XML and overrides
 * a value, parses lenient JSON, and builds a time dimension from the parsed sprint. It then runs
 * bulk YAML commands against an asset repository, signs an administrator in against PostgreSQL,
 * and stores and reads back a blob. The repository commands and the data store are registered with
 * Locator before the code that resolves them runs. LoadSchema and AddAdministrator prepare the
 * database so that sign-in can succeed.
 */
using System;
using System.Collections;
using System.Data;
using System.IO;
using System.Linq;
using ElviRa.AssetRepository;
using ElviRa.AssetRepository.Bulk;
using ElviRa.AssetRepository.Bulk.YamlCommands;
using ElviRa.AssetRepository.YamlCommands;
using ElviRa.BlobStore;
using ElviRa.Data;
using ElviRa.Domain;
using ElviRa.EventTracing;
using ElviRa.Infrastructure.Messaging;
using ElviRa.Meta;
using ElviRa.Profile;
using ElviRa.Profile.XML;
using ElviRa.Relational;
using ElviRa.Security;
using ElviRa.ServiceLocator;
using ElviRa.Utility;
using Newtonsoft.Json.Linq;
using Npgsql;

namespace ElviRa.Example
{
    /// <summary>
    /// Usage: mono ElviRa.Example.exe [profile.xml]. The relational store is the PostgreSQL database
    /// named by ELVIRA_PG (default: database elvira_test on this machine); the schema is loaded there
    /// when it is missing.
    /// </summary>
    public static class Program
    {
        public static int Main(string[] args)
        {
            // With no argument, the profile is read from profile.xml beside the executable.
            var file = args.Length > 0 ? args[0] : Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "profile.xml");

            // A system profile: baseline values from XML, read and overridden by path.
            var store = new SystemProfileStore();
            // Only the "/System" branch of the XML becomes the baseline.
            store.LoadBaseline(new XmlProfileLoader(file, "/System"));
            var board = store.RootProfile["Board"];
            Console.WriteLine("Board: " + board.Value);
            foreach (IProfile column in new EnumeratedProfile(board["Columns"]))
                Console.WriteLine("  column " + column.Name + ": " + column.Value);
            // The override is set and then cleared, so the line printed next shows what the
            // profile gives once an override is removed.
            board.Value = "Scrum";
            board.Value = null;
            Console.WriteLine("Board after override and clear: " + board.Value);

            // Lenient JSON: unquoted keys and single-quoted strings.
            var sprint = (IDictionary)Lson.Default.Parse("{ name: 'Sprint 7', days: 10, teams: [Red, 'Blue Team'] }");
            // The teams come back as a list; its items are joined for display.
            Console.WriteLine("Sprint: " + sprint["name"] + ", " + sprint["days"] + " days, teams " + string.Join(" and ", ((IList)sprint["teams"]).Cast<object>()));

            // A time dimension: the sprint's working days as one-day slices; a Friday slice runs to Monday.
            var days = CubeQuery.CreateTimeDimension((string)sprint["name"], new DateTime(2024, 1, 1), new DateTime(2024, 1, 15), CubeQuery.TimeInterval.Day, 1, true, false);
            foreach (DataRow slice in days.Rows)
                Console.WriteLine("  day " + slice["Number"] + ": " + ((DateTime)slice["Begin"]).ToString("ddd d MMM") + " to " + ((DateTime)slice["End"]).ToString("ddd d MMM"));

            // Bulk YAML commands: create two assets, the second naming the first, and query them back.
            // The example plays the host: it registers the commands the repository resolves.
            var meta = new MetaModel();
            // The two services left null and Oid.Null are the only values the example passes;
            // nothing in it needs more.
            var services = new Services(meta, null, null, Oid.Null);
            var queries = new YamlQueryProcessor(meta, services);
            var resolver = new Resolver();
            var repository = new ElviRa.AssetRepository.AssetRepository(meta, services, queries, new InternalMessenger(), resolver, new NewRelicTransactionTrace());
            // Each lambda builds a new command on every resolve. The three must be registered
            // before ProcessBulkCommand runs, since the repository resolves them while processing.
            Locator.Register(() => new ProjectedCommand(new YamlCommandFactory(resolver), meta, services));
            Locator.Register(() => new CreateCommand(repository, queries));
            Locator.Register(() => new QueryCommand(queries));
            // Three YAML documents separated by "---": a Scope, a Story whose Scope names that
            // Scope by its Name, and a query selecting both names back.
            var summary = (ProcessBulkCommandResultSummary)repository.ProcessBulkCommand(
                "AssetType: Scope\nName: Project\n---\nAssetType: Story\nName: First story\nScope: Project\n---\nfrom: Story\nselect: [Name, Scope.Name]\n");
            Console.WriteLine("Created " + summary.AssetsCreated.Count + " assets");
            foreach (JObject row in summary.QueryResult.Results)
                Console.WriteLine("  " + row["_oid"] + ": " + row["Name"] + " in " + row["Scope.Name"]);

            // The relational store: the administrator (member 20) signs in and the ticket verifies.
            var connectionString = Environment.GetEnvironmentVariable("ELVIRA_PG") ?? "Host=localhost;Username=ci;Password=ci;Database=elvira_test";
            var dataStore = new PostgreSqlDataStore(connectionString);
            // Registered before the authenticator and blob store, which reach the store through
            // LocatorFor<IDataStore>.
            Locator.Register<IDataStore>(() => dataStore);
            LoadSchema(connectionString);
            // A second run finds member 20 already present and does not insert it again.
            if (new LoginGetService(dataStore).GetUserById(20).MemberId == null)
                AddAdministrator(dataStore, "admin", "admin-password");
            // The key is random for each run, so a ticket from one run does not verify in another.
            var signingKey = Guid.NewGuid().ToByteArray();
            var authenticator = new RelationalAuthenticator(new LocatorFor<IDataStore>(), "ElviRa.Example", signingKey, TimeSpan.FromMinutes(20));
            var ticket = authenticator.Authenticate("admin", "admin-password");
            // The ticket is turned into bytes and rebuilt before it is checked, so the check
            // covers its binary form.
            Console.WriteLine("Ticket for member " + ticket.MemberID + " (" + ticket.Principal + ") valid: " + authenticator.IsValid(new Ticket(ticket.ToBinary())));

            // The blob store: content saved under its SHA-1 hash and read back by it.
            var blobs = new RelationalBlobStore(new LocatorFor<IDataStore>());
            var content = System.Text.Encoding.UTF8.GetBytes("Hello from the blob store");
            // Save returns the content's identity; its hash, as hex, is the key Retrieve takes.
            var identity = blobs.Save(new MemoryStream(content), content.Length, "text/plain");
            var blob = blobs.Retrieve(System.Text.Hex.Encode(identity.Hash));
            Console.WriteLine("Blob " + System.Text.Hex.Encode(identity.Hash) + " (" + blob.ContentType + "): " + new StreamReader(blob.Data).ReadToEnd());
            return 0;
        }

        private static void LoadSchema(string connectionString)
        {
            using (var connection = new NpgsqlConnection(connectionString))
            {
                connection.Open();
                // PostgreSQL's to_regclass returns null when no "Login" table exists, and the
                // boxed bool is matched with "is true". Tables.sql runs before Procedures.sql.
                if (new NpgsqlCommand("SELECT to_regclass('\"Login\"') IS NULL", connection).ExecuteScalar() is true)
                    foreach (var file in new[] { "Tables.sql", "Procedures.sql" })
                        new NpgsqlCommand(File.ReadAllText(Path.Combine(AppDomain.CurrentDomain.BaseDirectory, "Schema", file)), connection).ExecuteNonQuery();
            }
        }

        private static void AddAdministrator(IDataStore dataStore, string username, string password)
        {
            // Member and Login share ID 20, the ID that Main looks up with GetUserById.
            var member = new InsertStatement("Member");
            member.Insert("ID", 20);
            member.Insert("AuditBegin", 1);
            member.Insert("Name", "Administrator");
            var login = new InsertStatement("Login");
            login.Insert("ID", 20);
            login.Insert("Username", username);
            // Only the hash of the password is stored.
            login.Insert("PasswordHash", new PasswordHash(password).Hash);
            // Both inserts go to the store in a single batch.
            dataStore.Execute(new Batch { Statements = { member, login } });
        }
    }
}
