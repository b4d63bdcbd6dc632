// Stand-in for SQL Server (the database server Setup creates and upgrades the instance's database on).
// T-SQL is not run: every statement Setup sends is written, with its parameter values, to sqlserver.log
// under HostState.Folder. What later steps and later runs read is kept in sqlserver.xml: per server its
// databases, the logins and users Setup makes, the settings it saves, scalar functions created with a
// constant body ("create function dbo.X() returns ... as begin return N'...' end", read back by
// "select dbo.X()"), and the server's answers about itself (full-text installed, version, permissions),
// which a test or a user may change in the file. A database with a "sessions" count above 0 is in use
// and cannot be dropped.
using System;
using System.Collections;
using System.Linq;
using System.Text;
using System.Text.RegularExpressions;
using System.Xml.Linq;

namespace Setup.Host
{
    public class SqlServer
    {
        const string File = "sqlserver.xml";
        static readonly Regex ConstantFunction = new Regex(@"^\s*create function (\S+)\(\) returns .+? as begin return N'((?:[^']|'')*)' end\s*$", RegexOptions.IgnoreCase | RegexOptions.Singleline);
        static readonly Regex SelectFunction = new Regex(@"^\s*select (\S+)\(\)\s*$", RegexOptions.IgnoreCase);

        readonly string _name;

        SqlServer(string name) { _name = name; }

        public static SqlServer Connect(string name) { return new SqlServer(string.IsNullOrEmpty(name) ? "(local)" : name); }

        XDocument Load(out XElement server)
        {
            var doc = HostState.Load(File, "SqlServer");
            server = doc.Root.Elements("Server").FirstOrDefault(e => string.Equals((string)e.Attribute("name"), _name, StringComparison.OrdinalIgnoreCase));
            if (server == null)
                doc.Root.Add(server = new XElement("Server", new XAttribute("name", _name), new XAttribute("version", "15.0.2000.5"), new XAttribute("fulltext", 1)));
            return doc;
        }

        XElement Server { get { XElement s; Load(out s); return s; } }

        XElement Database(XElement server, string db)
        {
            var e = server.Elements("Database").FirstOrDefault(d => string.Equals((string)d.Attribute("name"), db, StringComparison.OrdinalIgnoreCase));
            if (e == null)
                throw new InvalidOperationException(string.Format("Database '{0}' does not exist on server '{1}'.", db, _name));
            return e;
        }

        void Change(Action<XElement> change)
        {
            XElement server;
            var doc = Load(out server);
            change(server);
            HostState.Save(File, doc);
        }

        /// <summary>ServerProperty values: ProductVersion, IsFulltextInstalled (an int, 1 when installed).</summary>
        public IDictionary Info
        {
            get
            {
                var s = Server;
                return new Hashtable { { "ProductVersion", (string)s.Attribute("version") }, { "IsFulltextInstalled", (int)s.Attribute("fulltext") } };
            }
        }

        /// <summary>Granted unless the server's state lists it in a Deny element.</summary>
        public bool HasPermission(string permission)
        {
            return !Server.Elements("Deny").Any(e => (string)e.Attribute("permission") == permission);
        }

        public bool DatabaseExists(string db)
        {
            return Server.Elements("Database").Any(d => string.Equals((string)d.Attribute("name"), db, StringComparison.OrdinalIgnoreCase));
        }

        /// <summary>Records a statement; db null means the server's default database.</summary>
        public void Execute(string db, string sql, params object[] parameters)
        {
            var log = new StringBuilder();
            log.AppendFormat("-- {0:s} [{1}].[{2}]{3}{4}{3}", DateTime.Now, _name, db ?? "master", Environment.NewLine, sql);
            for (int i = 0; i + 1 < parameters.Length; i += 2)
                log.AppendFormat("-- {0} = {1}{2}", parameters[i], parameters[i + 1] == null ? "NULL" : "N'" + parameters[i + 1] + "'", Environment.NewLine);
            HostState.Append("sqlserver.log", log.ToString());
            var function = ConstantFunction.Match(sql);
            if (db != null)
                Change(s => {
                    var d = Database(s, db);
                    if (!function.Success)
                        return;
                    d.Elements("Function").Where(f => (string)f.Attribute("name") == function.Groups[1].Value).Remove();
                    d.Add(new XElement("Function", new XAttribute("name", function.Groups[1].Value), new XAttribute("value", function.Groups[2].Value.Replace("''", "'"))));
                });
        }

        /// <summary>Answers "select dbo.X()" for a function kept by Execute.</summary>
        public object Scalar(string db, string sql)
        {
            Execute(db, sql);
            var m = SelectFunction.Match(sql);
            var f = m.Success ? Database(Server, db).Elements("Function").FirstOrDefault(e => (string)e.Attribute("name") == m.Groups[1].Value) : null;
            if (f == null)
                throw new InvalidOperationException("The stand-in cannot answer: " + sql);
            return (string)f.Attribute("value");
        }

        public void CreateDatabase(string db)
        {
            Change(s => s.Add(new XElement("Database", new XAttribute("name", db), new XAttribute("sessions", 0))));
        }

        public void DropDatabase(string db)
        {
            Change(s => {
                var d = Database(s, db);
                if ((int)d.Attribute("sessions") > 0)
                    throw new InvalidOperationException(string.Format("Cannot drop database \"{0}\" because it is currently in use.", db));
                d.Remove();
            });
        }

        public string GetSetting(string db, string name)
        {
            var e = Database(Server, db).Elements("Setting").FirstOrDefault(x => (string)x.Attribute("name") == name);
            return e == null ? null : (string)e.Attribute("value");
        }

        public void SetSetting(string db, string name, string value)
        {
            Change(s => {
                var d = Database(s, db);
                d.Elements("Setting").Where(x => (string)x.Attribute("name") == name).Remove();
                d.Add(new XElement("Setting", new XAttribute("name", name), new XAttribute("value", value)));
            });
        }

        public bool HasUser(string db, string login)
        {
            return DatabaseExists(db) && Database(Server, db).Elements("User").Any(u => (string)u.Attribute("login") == login);
        }

        public void AddUser(string db, string login)
        {
            Change(s => Database(s, db).Add(new XElement("User", new XAttribute("login", login))));
        }

        public void RemoveUser(string db, string login)
        {
            Change(s => Database(s, db).Elements("User").Where(u => (string)u.Attribute("login") == login).Remove());
        }
    }
}
