using System;
using System.Collections.Generic;
using System.Linq;
using System.Text.RegularExpressions;
using Setup.Host;

namespace ElviRa.Setup
{
    public class GlobalBase
    {
        static readonly Regex DomainUsername = new Regex(@"^[^\\\s]+\\[^\\\s][^\\]*$");

        /// <summary>True for a Windows account written as "domain\username".</summary>
        public static bool CheckDomainUsername(string username)
        {
            return username != null && DomainUsername.IsMatch(username);
        }
    }

    /// <summary>
    /// The command line: "/Name=value" or "/Name" (also with "-"), and one positional argument, read
    /// as this[null]. Names are not case-sensitive.
    /// </summary>
    public class CommandLine
    {
        readonly Dictionary<string, string> _args = new Dictionary<string, string>(StringComparer.OrdinalIgnoreCase);
        readonly string _positional;

        public CommandLine(IEnumerable<string> args)
        {
            foreach (string arg in args)
            {
                if (arg.StartsWith("/") || arg.StartsWith("-"))
                {
                    int eq = arg.IndexOf('=');
                    _args[eq < 0 ? arg.Substring(1) : arg.Substring(1, eq - 1)] = eq < 0 ? "" : arg.Substring(eq + 1);
                }
                else if (_positional == null)
                    _positional = arg;
            }
        }

        public string this[string name]
        {
            get
            {
                string value;
                return name == null ? _positional : _args.TryGetValue(name, out value) ? value : null;
            }
        }

        /// <summary>A switch given alone or as "true" is on, "false" is off, and an absent one keeps dflt.</summary>
        public bool Flag(string name, bool dflt = false)
        {
            string value = this[name];
            return value == null ? dflt : value == "" || bool.Parse(value);
        }
    }

    public interface ISetupContext
    {
        bool DoInstall { get; }
        bool DoUpgrade { get; }
        Product NewProduct { get; }
        string DbName { get; }
        bool DatabaseExists(string db);
    }

    /// <summary>A product; products are ranked, and an instance may move to a product of equal or higher rank.</summary>
    public class Product
    {
        public Product(string name, int rank)
        {
            Name = name;
            Rank = rank;
        }

        public string Name { get; private set; }
        public int Rank { get; private set; }

        public bool CanUpgradeFrom(Product old) { return old == null || Rank >= old.Rank; }

        public override string ToString() { return Name; }
    }

    /// <summary>Where the database steps send their statements: a server and the instance's database.</summary>
    public class Connection
    {
        public Connection(string server, string database, string user)
        {
            ServerName = server;
            Database = database;
            User = user;
        }

        public string ServerName { get; private set; }
        public string Database { get; private set; }
        public string User { get; private set; }
        public SqlServer Server { get { return SqlServer.Connect(ServerName); } }

        public override string ToString()
        {
            return ServerName + (string.IsNullOrEmpty(User) ? " (Windows authentication)" : " as " + User);
        }
    }

    public class DatabasePermissions
    {
        readonly SqlServer _server;

        public DatabasePermissions(Connection connection) { _server = connection.Server; }

        public bool CanCreateDatabase { get { return _server.HasPermission("CanCreateDatabase"); } }
        public bool CanExecuteDDL { get { return _server.HasPermission("CanExecuteDDL"); } }
        public bool CanAlterDatabase { get { return _server.HasPermission("CanAlterDatabase"); } }
        public bool CanAlterOfflineDatabase { get { return _server.HasPermission("CanAlterOfflineDatabase"); } }
    }
}
