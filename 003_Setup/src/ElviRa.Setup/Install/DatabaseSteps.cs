/*
 * Install steps that act on SQL Server through Connection.Server. A SqlStep carries a description,
 * a target database and optional T-SQL whose parameters are passed as alternating names and
 * values; its Execute sends that T-SQL. Database, login and catalog names travel as parameters and
 * become identifiers only through quotename inside dynamic SQL. Subclasses override Execute,
 * Rollback or Commit to create and drop databases, add and remove the instance's login, set
 * database options and write settings rows, and several follow their Send with a matching call on
 * Connection.Server. BuildDatabase and InstallSecureUser are sequences that group such steps with
 * others.
 */
using System;
using System.Collections;
using System.Collections.Generic;
using System.Linq;
using System.Security.Cryptography;
using System.Text;
using System.Xml.Linq;
using ElviRa.Setup.Utility;

namespace ElviRa.Setup.Install
{
    /// <summary>
    /// A step that sends T-SQL to the instance's database server (db null: the connection's
    /// database). Values go as parameters. Settings are rows of dbo.SystemConfig.
    /// </summary>
    public class SqlStep : InstallStep
    {
        const string SaveSettingSql = "update dbo.SystemConfig set Value = @Value where Name = @Name if @@rowcount = 0 insert dbo.SystemConfig(Name, Value) values(@Name, @Value)";

        readonly string _description, _sql;
        readonly object[] _parameters;

        protected SqlStep(string description, Connection connection, string db, string sql, params object[] parameters)
        {
            _description = description;
            Connection = connection;
            Db = db ?? connection.Database;
            _sql = sql;
            _parameters = parameters;
        }

        protected Connection Connection { get; private set; }
        protected string Db { get; private set; }

        /// <summary>
        /// For example, "Run SQL (Prod)".
        /// </summary>
        public override string Description { get { return _description + " (" + Db + ")"; } }

        protected override void Execute()
        {
            // Steps built with null SQL do nothing here unless they override Execute or Commit.
            if (_sql != null)
                Send(Db, _sql, _parameters);
        }

        /// <summary>
        /// Connection.Server is read again for every statement that is sent.
        /// </summary>
        protected void Send(string db, string sql, params object[] parameters) { Connection.Server.Execute(db, sql, parameters); }

        /// <summary>Saves a setting; a null value leaves the setting as it is.</summary>
        protected void Save(string name, string value)
        {
            // Null is skipped, so a SaveSettings pair given a null value leaves the existing row
            // unchanged. An empty string is still written.
            if (value == null)
                return;
            Send(Db, SaveSettingSql, "@Name", name, "@Value", value);
            // After the row is written, the same setting is also passed to the server object.
            Connection.Server.SetSetting(Db, name, value);
        }
    }

    public class InstallSql : SqlStep
    {
        public InstallSql(string sql, Connection connection, string db = null) : base("Run SQL", connection, db, sql) { }
    }

    public class CreateDatabase : SqlStep
    {
        public CreateDatabase(string server, string db, Connection connection)
            : base("Create database", connection, db, null) { }

        protected override void Execute()
        {
            // Sent with db null because the database does not exist yet. quotename brackets the
            // name, so names with spaces or brackets still work.
            Send(null, "declare @sql nvarchar(max) = N'create database ' + quotename(@Name); exec(@sql)", "@Name", Db);
            Connection.Server.CreateDatabase(Db);
        }

        protected override void Rollback()
        {
            // Drops the database only if it exists. It goes through UninstallDatabase's commit
            // path, so the drop happens right away.
            if (Connection.Server.DatabaseExists(Db))
                new UninstallDatabase(Db, Connection).DoCommit();
        }
    }

    /// <summary>Drops the database on commit, as it cannot be undone.</summary>
    public class UninstallDatabase : SqlStep
    {
        public UninstallDatabase(string db, Connection connection) : base("Delete database", connection, db, null) { }

        protected override void Commit()
        {
            Send(null, "declare @sql nvarchar(max) = N'drop database ' + quotename(@Name); exec(@sql)", "@Name", Db);
            Connection.Server.DropDatabase(Db);
        }
    }

    /// <summary>Creates a login and database user of the instance's own, with a new password, and records it as SecureUser.</summary>
    public class InstallSecureUser : InstallSequence
    {
        public InstallSecureUser(string instance, string server, string db, string instanceKey, out string connstring, Connection connection)
            : base("Install database user")
        {
            // The login is "ElviRa_" + instance + "_" + four random bytes from Hex.Encode, so a
            // repeat install of the same instance gets a different login. The password is 16
            // random bytes, encoded the same way.
            var login = "ElviRa_" + instance + "_" + Random(4);
            var password = Random(16);
            // The connection string is handed back to the caller when the sequence is built,
            // before the login exists.
            connstring = Database.BuildConnectionString("ElviRa", instance, server, db, login, password);
            // Order: the login is created first, and the SecureUser registry value is written
            // after it.
            Add(new SecureUserStep(db, connection, login, password));
            Add(new InstallReg(instanceKey, "SecureUser", login));
        }

        static string Random(int bytes)
        {
            var buffer = new byte[bytes];
            // RNGCryptoServiceProvider gives cryptographically strong random bytes, not
            // System.Random output.
            using (var generator = new RNGCryptoServiceProvider())
                generator.GetBytes(buffer);
            return Hex.Encode(buffer);
        }

        class SecureUserStep : SqlStep
        {
            readonly string _login;

            public SecureUserStep(string db, Connection connection, string login, string password)
                : base("Create login " + login, connection, db,
                    "declare @sql nvarchar(max) = N'create login ' + quotename(@Login) + N' with password = ' + quotename(@Password, '''') + N'; use ' + quotename(db_name())"
                    + " + N'; create user ' + quotename(@Login) + N' for login ' + quotename(@Login) + N'; alter role db_owner add member ' + quotename(@Login); exec(@sql)",
                    "@Login", login, "@Password", password)
            {
                _login = login;
            }

            protected override void Execute()
            {
                base.Execute();
                // The login is recorded on the server object only after the SQL has succeeded.
                Connection.Server.AddUser(Db, _login);
            }

            /// <summary>
            /// Removes the login by the name this step made rather than by reading SecureUser from
            /// the registry.
            /// </summary>
            protected override void Rollback() { new RemoveSecureUser(Db, _login, Connection, true).DoExecute(); }
        }
    }

    /// <summary>Uses the database user Setup was given; the instance then has no SecureUser of its own.</summary>
    public class InstallExistingUser : InstallSequence
    {
        public InstallExistingUser(string instance, string server, string db, string instanceKey, out string connstring) : base("Use existing database user")
        {
            // DbUser and DbPassword are read when the sequence is built, not when it runs.
            connstring = Database.BuildConnectionString("ElviRa", instance, server, db, GlobalSetupBase.DbUser, GlobalSetupBase.DbPassword);
            // Passes null as the SecureUser value, because this instance has no login of its own.
            Add(new InstallReg(instanceKey, "SecureUser", null));
        }
    }

    /// <summary>Drops the login recorded as SecureUser when the step is made, if there is one.</summary>
    public class RemoveSecureUser : SqlStep
    {
        readonly string _login;

        /// <summary>
        /// The registry is read when the step is built. A missing value gives a null login, and
        /// Execute then does nothing.
        /// </summary>
        public RemoveSecureUser(string db, string instanceKey, Connection connection)
            : this(db, (string)Reg.Default.GetValue(instanceKey, "SecureUser"), connection, true) { }

        internal RemoveSecureUser(string db, string login, Connection connection, bool byLogin) : base("Remove database user " + login, connection, db, null)
        {
            _login = login;
        }

        internal void DoExecute() { Execute(); }

        protected override void Execute()
        {
            // Returns early when there is no login or the user is not in Db, so running this more
            // than once sends the drop only once.
            if (_login == null || !Connection.Server.HasUser(Db, _login))
                return;
            // Drops the database user in Db first, then the server login with the same name.
            Send(Db, "declare @sql nvarchar(max) = N'drop user ' + quotename(@Login) + N'; drop login ' + quotename(@Login); exec(@sql)", "@Login", _login);
            Connection.Server.RemoveUser(Db, _login);
        }
    }

    public class SetDatabaseOptions : SqlStep
    {
        /// <summary>
        /// Sets simple recovery and turns read-committed snapshot on. "with rollback immediate"
        /// rolls back other sessions' open transactions so the change does not wait on them.
        /// </summary>
        public SetDatabaseOptions(string db, Connection connection)
            : base("Set database options", connection, db,
                "declare @sql nvarchar(max) = N'alter database ' + quotename(@Name) + N' set recovery simple, read_committed_snapshot on with rollback immediate'; exec(@sql)", "@Name", db) { }
    }

    public class SetHighestDatabaseCompatibilityLevel : SqlStep
    {
        /// <summary>
        /// The level is the server's major release times ten: ProductVersion "15.0.2000.5" gives
        /// Major 15 and level "150". The server is queried for its Info when the step is built.
        /// </summary>
        public SetHighestDatabaseCompatibilityLevel(string db, Connection connection)
            : base("Set database compatibility level", connection, db,
                "declare @sql nvarchar(max) = N'alter database ' + quotename(@Name) + N' set compatibility_level = ' + cast(@Level as nvarchar(10)); exec(@sql)",
                "@Name", db, "@Level", (new Version((string)connection.Server.Info["ProductVersion"]).Major * 10).ToString()) { }
    }

    public class SaveDatabaseVersionInfo : SqlStep
    {
        readonly Version _version;
        readonly string _product;

        public SaveDatabaseVersionInfo(string db, Connection connection, Version version, string product) : base("Save release " + version, connection, db, null)
        {
            _version = version;
            _product = product;
        }

        protected override void Execute()
        {
            // Product goes through Save, so a null product leaves the stored Product unchanged.
            Save("Version", _version.ToString());
            Save("Product", _product);
        }
    }

    public class SaveSchemaTags : SqlStep
    {
        readonly IEnumerable<string> _tags;

        public SaveSchemaTags(string db, Connection connection, StringList tags) : base("Save schema tags", connection, db, null) { _tags = tags; }

        /// <summary>
        /// Tags "a" and "b" are saved as "a,b". An empty list saves "".
        /// </summary>
        protected override void Execute() { Save("SchemaTags", string.Join(",", _tags)); }
    }

    /// <summary>Saves settings given as name/value pairs.</summary>
    public class SaveSettings : SqlStep
    {
        readonly string[] _settings;

        protected SaveSettings(string description, string db, Connection connection, params string[] settings) : base(description, connection, db, null)
        {
            _settings = settings;
        }

        protected override void Execute()
        {
            // Settings are read in pairs. Four entries give i = 0 and i = 2, and an odd trailing
            // name with no value is ignored.
            for (int i = 0; i + 1 < _settings.Length; i += 2)
                Save(_settings[i], _settings[i + 1]);
        }
    }

    public class SaveSmtpInfo : SaveSettings
    {
        public SaveSmtpInfo(string db, Connection connection, string from, string host)
            : base("Save SMTP settings", db, connection, "Smtp.FromAddress", from, "Smtp.HostName", host) { }
    }

    public class SaveServerInfo : SaveSettings
    {
        public SaveServerInfo(string db, Connection connection, string baseUrl) : base("Save server URL", db, connection, "ServerBaseUrl", baseUrl) { }
    }

    public class SaveInnovationsInfo : SaveSettings
    {
        public SaveInnovationsInfo(string db, Connection connection, string url, string secret)
            : base("Save Innovations settings", db, connection, "Innovations.Url", url, "Innovations.Secret", secret) { }
    }

    public class SaveAnalyticsIntegrationInfo : SaveSettings
    {
        public SaveAnalyticsIntegrationInfo(string db, Connection connection, string url, string key)
            : base("Save analytics settings", db, connection, "Analytics.Url", url, "Analytics.SigningKey", key) { }
    }

    public class SaveFeatureGuidanceInfo : SaveSettings
    {
        /// <summary>
        /// bool.ToString writes "True" or "False".
        /// </summary>
        public SaveFeatureGuidanceInfo(string db, Connection connection, bool enabled)
            : base("Save feature guidance setting", db, connection, "FeatureGuidance.Enabled", enabled.ToString()) { }
    }

    public class MarkLandingPageAsCompleted : SaveSettings
    {
        public MarkLandingPageAsCompleted(string db, Connection connection, string product, Func<bool> condition)
            : base("Mark landing page completed", db, connection, "LandingPage.Completed", product)
        {
            // Sets the inherited Condition to the caller's predicate.
            Condition = condition;
        }
    }

    public class SaveMethodology : SaveSettings
    {
        public SaveMethodology(string db, Connection connection, string editionKey) : base("Save methodology", db, connection, "Methodology", editionKey) { }
    }

    public class DropRetiredObjects : SqlStep
    {
        public DropRetiredObjects(string db, Connection connection)
            : base("Drop retired objects", connection, db, "if object_id(N'dbo.DropRetiredObjects') is not null exec dbo.DropRetiredObjects") { }
    }

    public class UpdateDatabaseStats : SqlStep
    {
        public UpdateDatabaseStats(string db, Connection connection) : base("Update statistics", connection, db, "exec sp_updatestats") { }
    }

    public class ConfigureFulltextSearch : SqlStep
    {
        public ConfigureFulltextSearch(string db, Connection connection, Func<bool> condition)
            : base("Configure full-text search", connection, db,
                "if not exists (select * from sys.fulltext_catalogs where name = @Catalog) begin declare @sql nvarchar(max) = N'create fulltext catalog ' + quotename(@Catalog) + N' as default'; exec(@sql) end",
                "@Catalog", "ElviRa")
        {
            Condition = condition;
        }
    }

    public class SetLegacyCardinalityEstimation : SqlStep
    {
        public SetLegacyCardinalityEstimation(string db, Connection connection)
            : base("Use legacy cardinality estimation", connection, db, "alter database scoped configuration set legacy_cardinality_estimation = on") { }
    }

    public class DisableFullTextIndexes : SqlStep
    {
        public DisableFullTextIndexes(Connection connection)
            : base("Disable full-text indexes", connection, null,
                "declare @sql nvarchar(max) = N''; select @sql += N'alter fulltext index on ' + quotename(schema_name(o.schema_id)) + N'.' + quotename(o.name) + N' disable; '"
                + " from sys.fulltext_indexes i join sys.objects o on o.object_id = i.object_id; exec(@sql)") { }
    }

    /// <summary>
    /// The database build of Upgrade.xml: its Script elements run in order, after the steps added
    /// with AddArbitraryDatabaseStep.
    /// </summary>
    public class BuildDatabase : InstallSequence
    {
        /// <summary>
        /// Added as the first member in the constructor, so steps given to AddArbitraryDatabaseStep
        /// later still sit ahead of every script.
        /// </summary>
        readonly InstallSequence _arbitrary = new InstallSequence("Convert data");

        public BuildDatabase(string sqlSource, string db, Connection connection) : base("Build database " + db)
        {
            Add(_arbitrary);
            // Upgrade.xml is loaded when the sequence is built, and each Script element's text
            // becomes one InstallSql on db.
            foreach (XElement script in XDocument.Load(sqlSource).Root.Elements("Script"))
                Add(new InstallSql(script.Value, connection, db));
        }

        public void AddArbitraryDatabaseStep(InstallStep step) { _arbitrary.Add(step); }
    }
}
